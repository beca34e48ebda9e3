' Shows adapter diagnostics in a panel built by InitializeComponent and driven by a shared
' CDtmContext. The context constructor stores the context, subscribes to its DtmEvent, translates
' all captions and colours the header labels. Each tick of tmrUpdate asks the context's
' communication object for an adapter diagnosis and copies it into the text boxes and the two
' status child controls. A SetLanguage event runs the caption translation again, so the labels
' follow language changes at run time.
Option Explicit On
Option Strict On
Imports SYSALIXCommDrv.CGDCComm
Imports System.Timers

Public Class CDiagnosis
    ''' <summary>
    ''' Set only by the context constructor; the timer handler, SetLanguage and the event
    ''' subscription all read through it.
    ''' </summary>
    Dim m_DtmContext As CDtmContext

#Region "constructors"

    Public Sub New()
        MyBase.New()

        InitializeComponent()
    End Sub

    Public Sub New(ByVal a_DtmContext As CDtmContext)
        MyBase.New()

        InitializeComponent()
        ' Must run after InitializeComponent, because it writes to the labels the designer code
        ' creates.
        MyInitialize(a_DtmContext)
    End Sub

#End Region

    Private Sub MyInitialize(ByVal a_DtmContext As CDtmContext)
        m_DtmContext = a_DtmContext
        'Register for Language change event
        AddHandler m_DtmContext.DtmEvent, AddressOf DtmEvent

        ' Sets the initial captions once here; later language changes arrive through DtmEvent.
        Me.SetLanguage()

        'Init. white background for whole plugin
        Me.BackColor = Color.White
        'Set orientation background color in header areas
        lblDiagnosis.BackColor = CDtmGUIControl.CJaldetoStyleGuideColors.COLOR_JALDETO_BACK_ORIENTATION
        lblAdapterInfo.BackColor = CDtmGUIControl.CJaldetoStyleGuideColors.COLOR_JALDETO_BACK_ORIENTATION
        lblConnectionStatus.BackColor = CDtmGUIControl.CJaldetoStyleGuideColors.COLOR_JALDETO_BACK_ORIENTATION
        lblCommStatus.BackColor = CDtmGUIControl.CJaldetoStyleGuideColors.COLOR_JALDETO_BACK_ORIENTATION

    End Sub

    Private Sub SetLanguage()

        'Short cut
        Dim translator As CTranslator = m_DtmContext.Translator

        lblAdapterInfo.Text = translator.GetEntry("lbl_AdapterInformation")
        lblCommStatus.Text = translator.GetEntry("lbl_CommunicationStatus")
        lblConnectionStatus.Text = translator.GetEntry("lbl_ConnectionStatus")
        lblDiagnosis.Text = translator.GetEntry("lbl_Diagnosis")
        lblFwVersion.Text = translator.GetEntry("lbl_FwVersion")
        lblHexPort.Text = translator.GetEntry("lbl_HexPort")
        lblType.Text = translator.GetEntry("lbl_Type")
        lblUsbName.Text = translator.GetEntry("lbl_UsbName")
        lblUsbNo.Text = translator.GetEntry("lbl_UsbNo")

        ' The child status controls translate their own captions from the same translator.
        CCommStatus1.SetLanguage(translator)
        CConnectionStatus1.SetLanguage(translator)
    End Sub

    Private Sub tmrUpdate_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrUpdate.Elapsed
        Dim AdapterDiagnosis As CCommunicator.TAdapterDiagnosis

        ' No diagnosis is requested until adapter information exists; until then the text boxes
        ' keep whatever they last held.
        If m_DtmContext.Communication.AdapterInfo IsNot Nothing Then

            AdapterDiagnosis = m_DtmContext.Communication.GetAdapterDiagnosis()

            'fill GUI Elements
            tbxUsbNo.Text = AdapterDiagnosis.AdapterInformation.usbNo.ToString
            tbxHexPort.Text = AdapterDiagnosis.AdapterInformation.hexPort.ToString

            ' Every type other than CyUSB (the USB-Adapter Plus) is shown as the USB/SYSALIX adapter.
            If AdapterDiagnosis.AdapterInformation.type = TAdapterInterface.CyUSB Then
                tbxType.Text = "USB-Adapter Plus"
            Else
                tbxType.Text = "USB/SYSALIX Adapter"
            End If

            tbxUsbName.Text = AdapterDiagnosis.AdapterInformation.usbName
            tbxFwVersion.Text = AdapterDiagnosis.AdapterFirmwareVersion


            ' Both child controls receive the same diagnosis structure read on this tick, so they
            ' show a consistent snapshot.
            Me.CConnectionStatus1.SetValues(AdapterDiagnosis)
            Me.CCommStatus1.SetValues(AdapterDiagnosis)

        End If
    End Sub

    Public Sub DtmEvent(ByVal a_Event As TDtmEvents)
        Select Case a_Event
            Case TDtmEvents.SetLanguage
                Me.SetLanguage()
            Case Else
                'Ignore
        End Select
    End Sub


End Class
