Imports System.ComponentModel
Imports SYSALIXCommDrv
Imports ElvoVik.CDtmGUIControl.CJaldetoStyleGuideColors

Partial Public Class CParameter

    ''' <summary>
    ''' Stays Nothing when the designer constructor is used, which is why Dispose checks it before
    ''' removing the handler.
    ''' </summary>
    Private m_DtmContext As CDtmContext
    'buffering values
    Private m_bufAdapterIdx As Integer
    Private m_bufCommRetries As Integer
    Private m_bufWarmstartDelay As Integer
    Private m_bufDrDelay As Integer

#Region " Some initialization Code "
    ''' <summary>
    ''' Needed if you want to use this control in the designer
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' If you use this control you will call this constructor
    ''' </summary>
    ''' <param name="a_DtmContext"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal a_DtmContext As CDtmContext)
        MyBase.New()
        InitializeComponent()
        MyInitialize(a_DtmContext)
    End Sub

#End Region

    ''' <summary>
    ''' Initialization of the Dtm Dialog Component
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub MyInitialize(ByVal a_DtmContext As CDtmContext)
        ''------------------------- Variables -------------------------------------
        '
        'assign the DtmContext (shared Data and Methods between root and sub-elements
        ' within the DTM
        m_DtmContext = a_DtmContext
        '
        'registrate for the FDT Event
        AddHandler m_DtmContext.DtmEvent, AddressOf DtmEvent

        ' set the controls to initial state --------------------------------------
        Me.BackColor = System.Drawing.Color.White
        lblParameter.BackColor = COLOR_JALDETO_BACK_ORIENTATION
        lblAdapterSettings.BackColor = COLOR_JALDETO_BACK_ORIENTATION
        btnUpdate.BackColor = COLOR_JALDETO_BACK_ORIENTATION

        ' filling the adapter combobox
        InitCbxSelectedAdapter()

        'cbx Communication Retries
        cbxCommunicationRetries.SelectedIndex = m_DtmContext.Communication.CommunicationRetries

        ' Setting SelectedIndex fires the change handlers, which write the same value back to
        ' Communication. Without adapters the placeholder chosen above stays selected.
        If m_DtmContext.Communication.AdapterInfo IsNot Nothing Then cbxSelectedAdapter.SelectedIndex = m_DtmContext.Communication.AdapterIndex
        ' Delay must be 1000 to 5000 ms in 1000 steps: 3000 / 1000 - 1 = index 2 ("3000"). The
        ' Double result is rounded to Integer, and anything outside 0..4 is rejected by the
        ' ComboBox.
        cbxWarmstartTimeout.SelectedIndex = m_DtmContext.Communication.WarmstartDelay / 1000 - 1
        ' Delay must be 500 to 3000 ms in 500 steps: 1500 / 500 - 1 = index 2 ("1500").
        cbxDrDelay.SelectedIndex = m_DtmContext.Communication.DRDelay / 500 - 1

        'set language
        SetLanguage()

        ' apply changes
        OnApply()

        'set enabled state of controls
        SetEnabledStateOfControls()


    End Sub

#Region " Controls Enable/Disable"

    ''' <summary>
    ''' sets the cbxSelectedAdapter with the available adapters
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitCbxSelectedAdapter()
        'get act. selected index
        Dim selectedIdx As Integer = m_DtmContext.Communication.AdapterIndex
        'clear combobox
        cbxSelectedAdapter.Items.Clear()
        ' fill selected adapter combo
        If m_DtmContext.Communication.AdapterInfo IsNot Nothing Then
            ' Exactly one item is added per adapter, even an empty one for an unknown type, so
            ' combo index i-1 always matches AdapterInfo(i-1).
            For i As Integer = 1 To m_DtmContext.Communication.AdapterInfo.Length
                Dim adapterName As String = ""
                If (m_DtmContext.Communication.AdapterInfo(i - 1).type = CGDCComm.TAdapterInterface.CyUSB) Then
                    adapterName = "USB-Adapter Plus (USB: " & m_DtmContext.Communication.AdapterInfo(i - 1).usbNo.ToString & ", HEX: " & m_DtmContext.Communication.AdapterInfo(i - 1).hexPort.ToString & ")"
                ElseIf (m_DtmContext.Communication.AdapterInfo(i - 1).type = CGDCComm.TAdapterInterface.EzUSB) Then
                    adapterName = "USB/SYSALIX Adapter (USB: " & m_DtmContext.Communication.AdapterInfo(i - 1).usbNo.ToString & ", HEX: " & m_DtmContext.Communication.AdapterInfo(i - 1).hexPort.ToString & ")"
                End If
                cbxSelectedAdapter.Items.Add(adapterName)
            Next

            ' A stored index past the list falls back to the first adapter; the change handler
            ' then writes 0 back to AdapterIndex.
            If selectedIdx <= m_DtmContext.Communication.AdapterInfo.Length - 1 Then
                'sel last active
                cbxSelectedAdapter.SelectedIndex = selectedIdx
            Else
                'sel first index
                cbxSelectedAdapter.SelectedIndex = 0
            End If
            '
        Else
            'no Adapters found
            cbxSelectedAdapter.Items.Add("No Adapter connected")
            'sel first index
            cbxSelectedAdapter.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Enables/disables controls 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetEnabledStateOfControls()
        'set only certain DtmStates
        If m_DtmContext.DtmState = TDtmState.dsCommunicationSet Or _
           m_DtmContext.DtmState = TDtmState.dsGoingOnline Or _
           m_DtmContext.DtmState = TDtmState.dsGoingOffline Or _
           m_DtmContext.DtmState = TDtmState.dsOnline Then
            'connection not possible
            cbxSelectedAdapter.Enabled = False
            cbxCommunicationRetries.Enabled = False
            btnUpdate.Enabled = False
            cbxWarmstartTimeout.Enabled = False
            cbxDrDelay.Enabled = False
        Else
            ' With no adapters the only entry is the placeholder, so the combo stays disabled
            ' while Update stays enabled to rescan.
            If m_DtmContext.Communication.AdapterInfo IsNot Nothing Then
                'connection possible
                cbxSelectedAdapter.Enabled = True
            Else
                'no adapter connected
                cbxSelectedAdapter.Enabled = False
            End If
            'connection possible
            cbxCommunicationRetries.Enabled = True
            btnUpdate.Enabled = True
            cbxWarmstartTimeout.Enabled = True
            cbxDrDelay.Enabled = True
        End If


    End Sub

#End Region

#Region "Apply/Cancel"
    ''' <summary>
    ''' This method has to be called when the PropertyBox-Applybutton is pressed.
    ''' All data are transfered from the GUI (PropertyBox) to the root DTM
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub OnApply()

        'Variables to Buffer
        m_bufAdapterIdx = m_DtmContext.Communication.AdapterIndex
        ' The change handlers already write into Communication; applying only moves the baseline
        ' that OnCancel restores. It runs at the end of MyInitialize, so the baseline matches the
        ' values shown after the combos were filled.
        m_bufCommRetries = m_DtmContext.Communication.CommunicationRetries
        m_bufWarmstartDelay = m_DtmContext.Communication.WarmstartDelay
        m_bufDrDelay = m_DtmContext.Communication.DRDelay

    End Sub

    ''' <summary>
    ''' This method is used to cancel all changes that have not been applied so far.
    ''' So the last saved state of the DTM is restored.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub OnCancel()
        'Reload of Variables from Buffer
        m_DtmContext.Communication.AdapterIndex = m_bufAdapterIdx
        ' Restores the snapshot from the last OnApply.
        m_DtmContext.Communication.CommunicationRetries = m_bufCommRetries
        m_DtmContext.Communication.WarmstartDelay = m_bufWarmstartDelay
        m_DtmContext.Communication.DRDelay = m_bufDrDelay

    End Sub
#End Region

    ''' <summary>
    ''' Changes the language of the device according to the language settings of the FDT
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetLanguage()

        'Language
        lblAdapterSettings.Text = m_DtmContext.Translator.GetEntry("lbl_AdapterSettings")
        lblCommunicationRetries.Text = m_DtmContext.Translator.GetEntry("lbl_CommRetries")
        lblSelectedAdapter.Text = m_DtmContext.Translator.GetEntry("lbl_SelectedAdapter")
        lblWarmstartTimeout.Text = m_DtmContext.Translator.GetEntry("lbl_WarmstartTimeout")
        lblDrDelay.Text = m_DtmContext.Translator.GetEntry("lbl_DrDelay")

    End Sub

#Region "DTM EVENT"

    ''' <summary>
    ''' This method is used to force Language change and Enable/Disable controls
    ''' How to use: Register in initialize method -> "AddHandler m_DtmContext.DtmEvent, AddressOf DtmEvent"
    '''              unregister in Dispose method -> "RemoveHandler m_DtmContext.DtmEvent, AddressOf DtmEvent"
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DtmEvent(ByVal a_Event As TDtmEvents)
        ' Other events are ignored.
        Select Case a_Event
            'Language Changed
            Case TDtmEvents.SetLanguage
                SetLanguage()
                'FDT State has changed
            Case TDtmEvents.FdtStateChanged
                SetEnabledStateOfControls()
        End Select
    End Sub

#End Region

#Region " Eventhandler "

    'eventhandler --------------------------------------------------------------------------


    Private Sub cbxSelectedAdapter_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxSelectedAdapter.SelectedIndexChanged
        'CommunicationParameters --> CommunicationInterface (USB-Adapter)

        If m_DtmContext.Communication.AdapterInfo IsNot Nothing Then
            'SubItem 1: AdapterInterface
            m_DtmContext.Communication.AdapterIndex = cbxSelectedAdapter.SelectedIndex
        End If
    End Sub

    ''' <summary>
    ''' Items are "0" to "3", so the index equals the retry count.
    ''' </summary>
    Private Sub cbxCommunicationRetries_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxCommunicationRetries.SelectedIndexChanged
        'CommunicationParameters --> CommunicationRetries
        m_DtmContext.Communication.CommunicationRetries = cbxCommunicationRetries.SelectedIndex
    End Sub

    ''' <summary>
    ''' Index 0..4 maps to 1000..5000 ms; index 2 gives 3000.
    ''' </summary>
    Private Sub cbxWarmstartTimeout_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxWarmstartTimeout.SelectedIndexChanged
        'CommunicationParameters --> WarmstartDelay (in sec pattern)
        m_DtmContext.Communication.WarmstartDelay = (cbxWarmstartTimeout.SelectedIndex + 1) * 1000
    End Sub

    ''' <summary>
    ''' Index 0..5 maps to 500..3000 ms; index 3 gives 2000.
    ''' </summary>
    Private Sub cbxDrDelay_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxDrDelay.SelectedIndexChanged
        'CommunicationParameters --> DrDelayChanged (in half sec pattern)
        m_DtmContext.Communication.DRDelay = (cbxDrDelay.SelectedIndex + 1) * 500
    End Sub

    ''' <summary>
    ''' The selection is read before the rescan because clearing the list drops it.
    ''' </summary>
    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        'Update available adapters
        'get act. selected index

        Dim selectedIdx As Integer = cbxSelectedAdapter.SelectedIndex
        ' Disabled during the rescan so no selection change or second click can run in between.
        Me.Enabled = False
        'refresh the adapter info
        m_DtmContext.Communication.UpdateAdapterInfo()
        'Re-initialize cbxAdapter
        InitCbxSelectedAdapter()
        'set select old index if possible
        If selectedIdx > cbxSelectedAdapter.Items.Count - 1 Then
            ' Fewer entries now than the old index needs, so the first entry is used.
            cbxSelectedAdapter.SelectedIndex = 0
        Else
            cbxSelectedAdapter.SelectedIndex = selectedIdx
        End If
        Me.Enabled = True

    End Sub


#End Region

End Class
