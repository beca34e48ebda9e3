Imports SYSALIXCommDrv.CGDCComm

''' <summary>
''' Grid log of FDT calls and HART/SYSALIX traffic. Each Monitor method adds one row (No., Type, Name,
''' Status, Data) and colors it by type, or red on failure.
''' </summary>
Public Class CMonitor
    Inherits System.Windows.Forms.UserControl

    Private m_DtmContext As CDtmContext

    ''' <summary>
    ''' Standard constructor neede for interface
    ''' </summary>
    ''' <remarks>For all objects with interfaces no constructor with
    ''' parameters allowed</remarks>
    Public Sub New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Use this constructor for a working monitor. The parameterless one leaves m_DtmContext unset
    ''' and adds no row styles, so later style lookups by name would find nothing.
    ''' </summary>
    Public Sub New(ByVal a_DtmContext As CDtmContext)

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        MyInitialize(a_DtmContext)

    End Sub

    ''' <summary>
    ''' Initializes the monitor control
    ''' </summary>
    ''' <param name="a_DtmContext">The current DtmContext</param>
    ''' <remarks></remarks>
    Private Sub MyInitialize(ByVal a_DtmContext As CDtmContext)

        ' Must be set before SetLanguage, which reads the translator from this context.
        m_DtmContext = a_DtmContext

        'set reference to this Monitorcontrol
        m_DtmContext.MonitorCtrl = Me

        'Register Events
        AddHandler m_DtmContext.DtmEvent, AddressOf DtmEvent

        '***************************
        'Layout (Design)
        '***************************


        Me.btn_AutoSize.BackColor = ElvoVik.CDtmGUIControl.CJaldetoStyleGuideColors.COLOR_JALDETO_BTN_UNPRESSED
        Me.btn_Clear.BackColor = ElvoVik.CDtmGUIControl.CJaldetoStyleGuideColors.COLOR_JALDETO_BTN_UNPRESSED
        Me.btn_Save.BackColor = ElvoVik.CDtmGUIControl.CJaldetoStyleGuideColors.COLOR_JALDETO_BTN_UNPRESSED

        If m_DtmContext.PrivateDialogEnabled Then
            Me.tbx_Path.Visible = False
            Me.lbl_Path.Visible = False
        Else
            Me.tbx_Path.Visible = True
            Me.lbl_Path.Visible = True
        End If

        Call SetLanguage()

        ' These style names must match the strings looked up in the Monitor methods. A style that
        ' was never added here leaves the row without its color.
        Dim newStyle As C1.Win.C1FlexGrid.CellStyle
        'set text color
        newStyle = flxMonitorValues.Styles.Add("FDT")
        newStyle.ForeColor = Color.Blue

        newStyle = flxMonitorValues.Styles.Add("HART")
        newStyle.ForeColor = Color.Green

        newStyle = flxMonitorValues.Styles.Add("SYSALIX")
        newStyle.ForeColor = Color.Black

        newStyle = flxMonitorValues.Styles.Add("Error")
        newStyle.ForeColor = Color.Red

    End Sub

#Region " Access to the GUI "
    ''' <summary>
    ''' Method for monitor special parts of the function
    ''' </summary>
    ''' <param name="a_FdtInterfaceName">Name on the fdt interface</param>
    ''' <param name="a_Success">Fdt call success</param>
    ''' <param name="a_Data">Transfered data</param>
    ''' <remarks></remarks>
    Public Sub MonitorFDTCall(ByVal a_FdtInterfaceName As String, ByVal a_Success As Boolean, ByVal a_Data As String)
        'Monitor needed?
        If Not chk_FdtMess.Checked Then Exit Sub

        ' Row 0 is the header, so Rows.Count before AddItem is the new row's number. With only the
        ' header, Count is 1 and the first entry is numbered 1.
        Dim dataArray As String() = {flxMonitorValues.Rows.Count.ToString, "FDT", a_FdtInterfaceName, CStr(IIf(a_Success, "successful", "failed")), a_Data}
        Dim retRow As C1.Win.C1FlexGrid.Row
        retRow = flxMonitorValues.AddItem(dataArray)
        If a_Success Then
            retRow.Style = flxMonitorValues.Styles("FDT")
        Else
            retRow.Style = flxMonitorValues.Styles("Error")
        End If

        TablePrep()
    End Sub

    ''' <summary>
    ''' Method for monitor HART communication (Request)
    ''' </summary>
    ''' <param name="a_Request">The HART Request (Call)</param>
    ''' <param name="a_Success">Result of call</param>
    ''' <param name="a_ErrorData">Additional information in the error case</param>
    ''' <remarks></remarks>
    Public Sub MonitorHARTReq(ByVal a_Request As CHARTDataExchangeRequest, ByVal a_Success As Boolean, Optional ByVal a_ErrorData As String = "")
        'Monitor needed?
        If Not chk_HartMess.Checked Then Exit Sub

        Dim dataTXT As String
        ' Built before a_Success is checked, and IIf evaluates both branches, so a_Request must be
        ' non-null even when logging a failure.
        dataTXT = "InvokeId = """ & a_Request.InvokeId & """" & vbCrLf & _
                  "Command No. = """ & a_Request.CommandNo.ToString & """" & vbCrLf & _
                  "Communication Data = """ & a_Request.CommunicationData & """"
        Dim dataArray As String() = {flxMonitorValues.Rows.Count.ToString, "HART", "TransactionRequest()", CStr(IIf(a_Success, "successful", "failed")), CStr(IIf(a_Success, dataTXT, a_ErrorData))}
        Dim retRow As C1.Win.C1FlexGrid.Row
        retRow = flxMonitorValues.AddItem(dataArray)
        If a_Success Then
            retRow.Style = flxMonitorValues.Styles("HART")
        Else
            retRow.Style = flxMonitorValues.Styles("Error")
        End If

        TablePrep()
    End Sub

    ''' <summary>
    ''' Method for monitor HART communication (Response)
    ''' </summary>
    ''' <param name="a_Request">The HART Request (Call)</param>
    ''' <param name="a_Success">Result of call</param>
    ''' <param name="a_HARTRespData">The HART Response</param>
    ''' <param name="a_Status">The Transactionstatus</param>
    ''' <param name="a_RespCode">The Response Code of the HART Transaction</param>
    ''' <param name="a_ErrorData">Additional information in the error case</param>
    ''' <remarks></remarks>
    Public Sub MonitorHARTResp(ByVal a_Request As CHARTDataExchangeRequest, ByVal a_Success As Boolean, ByVal a_HARTRespData As String, ByVal a_Status As Integer, ByVal a_RespCode As Integer, Optional ByVal a_ErrorData As String = "")
        'Monitor needed?
        If Not chk_HartMess.Checked Then Exit Sub

        Dim dataTXT As String
        ' As in MonitorHARTReq, a_Request is read even on failure.
        dataTXT = "InvokeId = """ & a_Request.InvokeId & """" & vbCrLf & _
                  "Command No. = """ & a_Request.CommandNo.ToString & """" & vbCrLf & _
                  "Response Code = """ & a_RespCode.ToString & """" & vbTab & "Status = """ & a_Status.ToString & """" & vbCrLf & _
                  "Communication Data = """ & a_HARTRespData & """"
        Dim dataArray As String() = {flxMonitorValues.Rows.Count.ToString, "HART", "OnTransactionResponse()", CStr(IIf(a_Success, "successful", "failed")), CStr(IIf(a_Success, dataTXT, a_ErrorData))}
        Dim retRow As C1.Win.C1FlexGrid.Row
        retRow = flxMonitorValues.AddItem(dataArray)
        If a_Success Then
            retRow.Style = flxMonitorValues.Styles("HART")
        Else
            retRow.Style = flxMonitorValues.Styles("Error")
        End If

        TablePrep()
    End Sub

    ''' <summary>
    ''' Method for monitor SYSALIX communication (Request)
    ''' </summary>
    ''' <param name="a_Request">The SYSALIX Request (Call)</param>
    ''' <param name="a_Success">Result of call</param>
    ''' <param name="a_ErrorData">Additional information in the error case</param>
    ''' <remarks></remarks>
    Public Sub MonitorSYSALIXReq(ByVal a_Request As CGDCDataExchangeRequest, ByVal a_Success As Boolean, Optional ByVal a_ErrorData As String = "")
        'Monitor needed?
        If Not chk_SysalixMess.Checked Then Exit Sub

        Dim dataTXT As String
        ' Read from a_Request regardless of a_Success. The byte count is passed separately from
        ' the array to the hex conversion.
        dataTXT = "Obj. No.: " & a_Request.ObjectNo.ToString & vbTab & vbTab & "Sub No.: " & a_Request.SubNo.ToString & vbCrLf & _
                  "Msg Type: " & a_Request.MessageType.ToString & vbTab & vbTab & "Ctrl Byte: " & a_Request.ControlByte.ToString & vbCrLf & _
                  "No. of Bytes: " & a_Request.NoOfBytes.ToString & vbTab & vbTab & "Data: " & ByteArrayToHexString(a_Request.CommunicationData, a_Request.NoOfBytes)
        Dim dataArray As String() = {flxMonitorValues.Rows.Count.ToString, "SYSALIX", "TransactionRequest", CStr(IIf(a_Success, "successful", "failed")), CStr(IIf(a_Success, dataTXT, a_ErrorData))}
        Dim retRow As C1.Win.C1FlexGrid.Row
        retRow = flxMonitorValues.AddItem(dataArray)
        If a_Success Then
            retRow.Style = flxMonitorValues.Styles("SYSALIX")
        Else
            retRow.Style = flxMonitorValues.Styles("Error")
        End If

        TablePrep()
    End Sub

    ''' <summary>
    ''' Method for monitor SYSALIX communication (Response)
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub MonitorSysalixResp(ByVal a_Request As CGDCDataExchangeRequest, ByVal a_Success As Boolean, ByVal a_SysalixRespData As SYSALIXCommDrv.CGDCComm.TAcyclicResponse, Optional ByVal a_ErrorData As String = "")

        'Monitor needed?
        If Not chk_SysalixMess.Checked Then Exit Sub

        Dim dataArray As String()
        Dim dataTXT As String

        ' a_SysalixRespData is only read on success. On failure it can hold anything.
        If a_Success = True Then
            'on read requests
            If a_Request.MessageType = TAcyclicRequestType.STANDARD_REQUEST Then
                dataTXT = "Obj. No.: " & a_Request.ObjectNo.ToString & vbTab & vbTab & "Sub No.: " & a_Request.SubNo.ToString & vbCrLf & _
                          "Msg Type: " & a_Request.MessageType.ToString & vbTab & "Ctrl Byte: " & a_SysalixRespData.controlByte.ToString & vbCrLf & _
                          "No. of Bytes: " & a_SysalixRespData.dataCount.ToString & vbTab & "Data: " & ByteArrayToHexString(a_SysalixRespData.data, a_SysalixRespData.dataCount)
            Else
                'on broadcast request
                dataTXT = "Broadcast successfully send."
            End If


            ' Inside the success branch, so the status is always "successful".
            dataArray = New String() {flxMonitorValues.Rows.Count.ToString, "SYSALIX", "TransactionResponse", CStr(IIf(a_Success, "successful", "failed")), dataTXT}
            Dim retRow As C1.Win.C1FlexGrid.Row
            retRow = flxMonitorValues.AddItem(dataArray)

            retRow.Style = flxMonitorValues.Styles("SYSALIX")
        Else
            dataArray = New String() {flxMonitorValues.Rows.Count.ToString, "SYSALIX", "TransactionResponse", CStr(IIf(a_Success, "successful", "failed")), a_ErrorData}
            Dim retRow As C1.Win.C1FlexGrid.Row
            retRow = flxMonitorValues.AddItem(dataArray)

            retRow.Style = flxMonitorValues.Styles("Error")
        End If

        TablePrep()
    End Sub

    ''' <summary>
    ''' Method for monitor SYSALIX warmstart
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub MonitorSysalixWarmstart(ByVal a_success As Boolean)

        ' No checkbox filters this entry. It is logged even when SYSALIX messages are hidden.
        Dim dataArray As String() = {flxMonitorValues.Rows.Count.ToString, "SYSALIX", "Perform Warmstart", CStr(IIf(a_success, "successful", "failed")), ""}
        Dim retRow As C1.Win.C1FlexGrid.Row
        retRow = flxMonitorValues.AddItem(dataArray)

        ' Picks the SYSALIX or Error style by name in a single lookup.
        retRow.Style = flxMonitorValues.Styles(CStr(IIf(a_success, "SYSALIX", "Error")))

    End Sub

    Private Sub TablePrep()
    End Sub
#End Region

    ''' <summary>
    ''' Also called on the SetLanguage DTM event, so captions follow a language change at runtime.
    ''' </summary>
    Private Sub SetLanguage()
        Dim translator As CTranslator = m_DtmContext.Translator
        chk_FdtMess.Text = translator.GetEntry("lbl_ShowFdtMes")
        chk_SysalixMess.Text = translator.GetEntry("lbl_ShowSysalixMess")
        chk_HartMess.Text = translator.GetEntry("lbl_ShowHartMes")
        lbl_Path.Text = translator.GetEntry("lbl_Path")
        btn_AutoSize.Text = translator.GetEntry("btn_Autosize")
        btn_Clear.Text = translator.GetEntry("btn_Clear")
        btn_Save.Text = translator.GetEntry("btn_Save")
    End Sub

#Region " Eventhandler "

    Private Sub btn_AutoSize_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_AutoSize.Click
        ' Rows are sized before columns. Multi-line Data cells from the HART and SYSALIX entries need
        ' the taller rows.
        flxMonitorValues.AutoSizeRows()
        flxMonitorValues.AutoSizeCols()
    End Sub

    Private Sub btn_Clear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Clear.Click
        ' Keeps row 0, the header. On an empty log the count is 0 and nothing is removed.
        ' Numbering restarts at 1 afterwards, because it comes from Rows.Count.
        flxMonitorValues.Rows.RemoveRange(1, flxMonitorValues.Rows.Count - 1)
    End Sub

    Private Sub btn_Save_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Save.Click
        Dim SD As New SaveFileDialog
        ' Starts in the application path from the context, not the path in tbx_Path.
        SD.InitialDirectory = m_DtmContext.AppPath
        SD.Filter = "Excel files (*.xls)|*.xls"
        ' Cancelling the dialog writes nothing.
        If SD.ShowDialog = DialogResult.OK Then
            flxMonitorValues.SaveExcel(SD.FileName)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' DtmEvent
    ''' </summary>
    ''' <param name="a_Event">Der ausgelöste Event</param>
    ''' <remarks></remarks>
    Public Sub DtmEvent(ByVal a_Event As TDtmEvents)
        ' Only the language change is handled. All other DTM events are ignored here.
        Select Case a_Event
            Case TDtmEvents.SetLanguage
                Call SetLanguage()
        End Select

    End Sub

End Class
