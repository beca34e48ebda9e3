Imports C1.Win.C1FlexGrid

''' <summary>The GUI control and its views shown in a window as a frame shows them.</summary>
Public Class Views
    Inherits DtmTest

    ''' <summary>
    ''' Hosts the control filling a 640 by 560 form and shows it. DoEvents then pumps the queued
    ''' messages once, so load and layout handlers have run before the caller asserts. The caller
    ''' closes the window.
    ''' </summary>
    Private Shared Function Shown(ByVal a_Control As Control) As Form
        Dim window As New Form With {.Width = 640, .Height = 560}
        window.Controls.Add(a_Control)
        a_Control.Dock = DockStyle.Fill
        window.Show()
        Application.DoEvents()
        Return window
    End Function

    ''' <summary>
    ''' Builds the function call document that both GetActiveXProgId and CDtmGUIControl.Init take,
    ''' with the function id as its only variable part.
    ''' </summary>
    Private Shared Function FunctionCallOf(ByVal a_FunctionId As Integer) As String
        Return "<FDT xmlns:func=""x-schema:FDTFunctionCallSchema.xml""><FDTFunctionCall func:functionId=""" & a_FunctionId & """/></FDT>"
    End Function

    <Fact>
    Public Sub GuiControl()
        ' Started through COM as a frame starts it, but without Config.
        Dim dtm As Object = CreateObject("ElvoVik.CDtmMain")
        CType(dtm, Jigfdt.COMInterop.UCOMIPersistStreamInit).InitNew()
        CType(dtm, IDtm).Environment(Tag, m_Frame)
        CType(dtm, IDtm).InitNew("")
        Dim functionCall As String = FunctionCallOf(FDTComRegUtil.FDT12.TFdtFunctionIds.FDTFuncIdParameters)
        ' The control is created from the ProgID the DTM gives for the Parameters function, the
        ' way a frame finds the control for a function call.
        Dim control As CDtmGUIControl = CType(CreateObject(CType(dtm, IDtmActiveXInformation).GetActiveXProgId(functionCall)), CDtmGUIControl)
        Assert.True(control.Init("inv1", functionCall, CType(dtm, IDtm)))
        Dim window As Form = Shown(control)
        Assert.Equal("SYSALIX Adapter Driver DTM", control.lblDeviceNameValue.Text)
        Assert.StartsWith("Communication DTM", control.lblDescriptionValue.Text)
        Assert.Equal("1.0.0.0", control.lblVersionValue.Text)
        Assert.NotNull(control.CompanyLogo.Image)
        Assert.NotNull(control.DeviceImage.Image)
        ' For the Parameters function the application area holds exactly one CParameter view.
        Assert.IsType(Of CParameter)(Assert.Single(control.ApplicationArea.Controls.Cast(Of Control)))
        Assert.Equal("Device name:", control.lblDeviceName.Text)
        ' SetLanguage on the DTM relabels the control that is already shown, without reopening it.
        Assert.True(CType(dtm, IDtm).SetLanguage(1031))
        Assert.Equal("Geraetename:", control.lblDeviceName.Text)
        Assert.Equal("Abbrechen", control.BtnCancel.Text)
        ' OK asks the frame, under the invoke id given to Init, to close the control.
        ' PrepareToRelease then reports OnApplicationClosed under the same id.
        control.BtnOK.PerformClick()
        Assert.True(m_Frame.HasEvent("CloseActiveXControlRequest inv1"))
        Assert.True(control.PrepareToRelease())
        Assert.True(m_Frame.HasEvent("OnApplicationClosed inv1"))
        window.Close()

        ' A function id without a view opens no view, and the control is still released.
        Dim other As CDtmGUIControl = CType(CreateObject("ElvoVik.CDtmGUIControl"), CDtmGUIControl)
        Assert.True(other.Init("inv2", FunctionCallOf(9), CType(dtm, IDtm)))
        Assert.True(other.PrepareToRelease())
        Assert.True(m_Frame.HasEvent("OnApplicationClosed inv2"))
    End Sub

    <Fact>
    Public Sub ParameterView()
        ' SYSALIX_ADAPTERS sets how many adapters a scan finds; DtmTest.Dispose clears it after
        ' the test.
        Environment.SetEnvironmentVariable("SYSALIX_ADAPTERS", "2")
        Dim dtm As CFdtInterfaces = StartDtm(m_Frame, m_Context)
        Dim view As New CParameter(m_Context)
        Dim window As Form = Shown(view)
        Assert.Equal({"USB/SYSALIX Adapter (USB: 0, HEX: 16)", "USB-Adapter Plus (USB: 1, HEX: 17)"}, view.cbxSelectedAdapter.Items.Cast(Of String))
        Assert.Equal("Communication retries", view.lblCommunicationRetries.Text)
        ' Each selection writes to the communication settings at once. Retries index 2 gives 2
        ' retries, warm start index 1 gives 2000 ms, and DR delay index 3 gives 2000 ms.
        view.cbxSelectedAdapter.SelectedIndex = 1
        view.cbxCommunicationRetries.SelectedIndex = 2
        view.cbxWarmstartTimeout.SelectedIndex = 1
        view.cbxDrDelay.SelectedIndex = 3
        Assert.Equal(1, m_Context.Communication.AdapterIndex)
        Assert.Equal(2, m_Context.Communication.CommunicationRetries)
        Assert.Equal(2000, m_Context.Communication.WarmstartDelay)
        Assert.Equal(2000, m_Context.Communication.DRDelay)
        ' OnApply fixes the values set above. The changes made after it are undone by OnCancel, so
        ' retries and DR delay return to 2 and 2000.
        view.OnApply()
        view.cbxCommunicationRetries.SelectedIndex = 0
        view.cbxDrDelay.SelectedIndex = 0
        view.OnCancel()
        Assert.Equal(2, m_Context.Communication.CommunicationRetries)
        Assert.Equal(2000, m_Context.Communication.DRDelay)

        ' The second adapter stays selected when the rescan finds none; a view opened then shows the placeholder.
        Environment.SetEnvironmentVariable("SYSALIX_ADAPTERS", "0")
        ' A rescan with no adapters keeps AdapterIndex at 1. Only a freshly created view shows the
        ' "No Adapter connected" placeholder.
        view.btnUpdate.PerformClick()
        Assert.Equal({"No Adapter connected"}, New CParameter(m_Context).cbxSelectedAdapter.Items.Cast(Of String))

        Environment.SetEnvironmentVariable("SYSALIX_ADAPTERS", "1")
        ' A rescan with one adapter shrinks the list, and the selection falls back to index 0.
        view.btnUpdate.PerformClick()
        Assert.Equal({"USB/SYSALIX Adapter (USB: 0, HEX: 16)"}, view.cbxSelectedAdapter.Items.Cast(Of String))
        Assert.Equal(0, m_Context.Communication.AdapterIndex)

        ' Once the communication is set, the adapter, timing and rescan controls are disabled, so
        ' the settings cannot change while the adapter is in use.
        Assert.True(dtm.SetCommunication(Nothing))
        Assert.False(view.cbxSelectedAdapter.Enabled)
        Assert.False(view.cbxDrDelay.Enabled)
        Assert.False(view.btnUpdate.Enabled)
        window.Close()
    End Sub

    <Fact>
    Public Sub DiagnosisView()
        Dim dtm As CFdtInterfaces = StartDtm(m_Frame, m_Context)
        ' The diagnosis view reads the adapter data, so the communication must be set before the
        ' view is created.
        dtm.SetCommunication(Nothing)
        Dim view As New CDiagnosis(m_Context)
        Dim window As Form = Shown(view)
        Assert.Equal("Firmware version", view.lblFwVersion.Text)
        ' The firmware version fills in after the view is shown, so it is polled first. The fields
        ' below are checked once it is there.
        Assert.True(WaitFor(Function() view.tbxFwVersion.Text = "1.07"))
        Assert.Equal("0", view.tbxUsbNo.Text)
        Assert.Equal("16", view.tbxHexPort.Text)
        Assert.Equal("USB/SYSALIX Adapter", view.tbxType.Text)
        Assert.Equal("SYSALIX-1", view.tbxUsbName.Text)
        Assert.True(view.CConnectionStatus1.cbxAdapterConnected.Checked)
        Assert.True(view.CConnectionStatus1.cbxFwDwnlDone.Checked)
        Assert.False(view.CConnectionStatus1.cbxAdapterLoggedIn.Checked)
        Dim child As New TestChild
        dtm.ConnectRequest(child, "c1", HartProtocol, "<FDT xmlns:fdt=""x-schema:FDTDataTypesSchema.xml""><ConnectRequest fdt:tag=""Device1""/></FDT>")
        child.Response(1)
        ' The logged-in box updates only after the connect completes, so it is polled as well.
        Assert.True(WaitFor(Function() view.CConnectionStatus1.cbxAdapterLoggedIn.Checked))
        window.Close()
    End Sub

    <Fact>
    Public Sub MonitorView()
        Dim child As New TestChild
        Dim dtm As CFdtInterfaces = StartDtm(m_Frame, m_Context)
        ' Private dialogs are disabled here, yet the monitor's path box stays visible.
        Assert.True(dtm.PrivateDialogEnabled(False))
        Dim view As New CMonitor(m_Context)
        Dim window As Form = Shown(view)
        Assert.True(view.tbx_Path.Visible)
        Assert.Equal("Show HART Messages", view.chk_HartMess.Text)
        Dim grid As C1FlexGrid = view.flxMonitorValues
        Connect(dtm, child)
        child.Response(1)
        dtm.TransactionRequest("t1", Transaction(128, "123601C000"))
        child.Response(2)
        ' Connecting and one transaction give 8 grid rows. Clear later leaves 1, so that count
        ' includes a row that is never cleared.
        Assert.True(WaitFor(Function() grid.Rows.Count = 8))
        Assert.Equal({"1", "FDT", "SetCommunication()", "successful"}, RowCells(grid, 1).Take(4))
        ' The row colour shows the message source: FDT rows blue, HART rows green, outgoing
        ' adapter requests black and adapter responses red.
        Assert.Equal(Color.Blue, GridRow(grid, 1).DefaultCellStyle.ForeColor)
        Assert.Equal(Color.Blue, RowOf(grid, "FDT", "ConnectRequest()").DefaultCellStyle.ForeColor)
        Assert.Equal(Color.Green, RowOf(grid, "HART", "TransactionRequest()").DefaultCellStyle.ForeColor)
        Assert.Equal(Color.Black, RowOf(grid, "SYSALIX", "TransactionRequest").DefaultCellStyle.ForeColor)
        Assert.Equal(Color.Red, RowOf(grid, "SYSALIX", "TransactionResponse").DefaultCellStyle.ForeColor)
        Assert.Equal("failed", CStr(RowOf(grid, "HART", "OnTransactionResponse()").Cells(3).Value))

        ' With the HART and adapter messages hidden, the next transaction may add only rows named
        ' "Perform Warmstart". Subtracting them must give the same 8 rows as before.
        view.chk_HartMess.Checked = False
        view.chk_SysalixMess.Checked = False
        dtm.TransactionRequest("t2", Transaction(0, ""))
        child.Response(3)
        Assert.Equal(8, grid.Rows.Count - CType(grid, DataGridView).Rows.Cast(Of DataGridViewRow).Count(Function(row) CStr(row.Cells(2).Value) = "Perform Warmstart"))
        Dim defaultHeight As Integer = RowOf(grid, "HART", "TransactionRequest()").Height
        ' AutoSize must make the rows taller than their default height.
        view.btn_AutoSize.PerformClick()
        Assert.True(RowOf(grid, "HART", "TransactionRequest()").Height > defaultHeight)
        ' A unique temporary name keeps parallel runs apart; the file is deleted right after it is
        ' read.
        Dim saved As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & ".xls")
        AnswerSaveDialog(saved, Sub() view.btn_Save.PerformClick())
        Dim lines As String() = File.ReadAllLines(saved)
        File.Delete(saved)
        ' The saved file is tab-separated, a header line first, then one line per row in grid
        ' order, 8 lines in all.
        Assert.Equal(8, lines.Length)
        Assert.StartsWith("No." & vbTab & "Type" & vbTab & "Name", lines(0))
        Assert.StartsWith("1" & vbTab & "FDT" & vbTab & "SetCommunication()" & vbTab & "successful", lines(1))
        view.btn_Clear.PerformClick()
        Assert.Equal(1, grid.Rows.Count)
        window.Close()
        ' The designer's monitor, without a context, is disposed as well.
        Call New CMonitor().Dispose()
    End Sub

    ''' <summary>Runs the action and answers the save dialog it opens with the file name.</summary>
    Private Shared Sub AnswerSaveDialog(ByVal a_FileName As String, ByVal a_Action As Action)
        ' The timer ticks on the UI thread while the Save dialog runs its own modal message loop,
        ' so it can fill in the dialog that blocks a_Action.
        Dim answer As New System.Windows.Forms.Timer With {.Interval = 200}
        AddHandler answer.Tick, Sub()
                                    For Each dialog As Form In Application.OpenForms.Cast(Of Form).Where(Function(form) form.Text = "Save As").ToArray()
                                        ' Stopped before acting, so a later tick cannot type or
                                        ' click again while the dialog closes.
                                        answer.Stop()
                                        ' The file name goes into the plain editable ComboBox; the
                                        ' exact type check skips derived combo boxes.
                                        dialog.Controls.OfType(Of ComboBox).First(Function(box) box.DropDownStyle = ComboBoxStyle.DropDown AndAlso box.GetType Is GetType(ComboBox)).Text = a_FileName
                                        dialog.Controls.OfType(Of Button).First(Function(button) button.Text = "Save").PerformClick()
                                    Next
                                End Sub
        answer.Start()
        Try
            a_Action()
        Finally
            ' Stopped in Finally, so a failing action leaves no timer running into later tests.
            answer.Stop()
        End Try
    End Sub

    Private Shared Function GridRow(ByVal a_Grid As DataGridView, ByVal a_Row As Integer) As DataGridViewRow
        ' Turns the 1-based row number used by the tests into the grid's 0-based row index.
        Return CType(a_Grid, DataGridView).Rows(a_Row - 1)
    End Function

    Private Shared Function RowOf(ByVal a_Grid As DataGridView, ByVal a_Type As String, ByVal a_Name As String) As DataGridViewRow
        ' Single throws when no row or more than one row matches, so each lookup also asserts that
        ' the source and name pair is unique.
        Return CType(a_Grid, DataGridView).Rows.Cast(Of DataGridViewRow).Single(Function(row) CStr(row.Cells(1).Value) = a_Type AndAlso CStr(row.Cells(2).Value) = a_Name)
    End Function

    Private Shared Function RowCells(ByVal a_Grid As DataGridView, ByVal a_Row As Integer) As String()
        Return GridRow(a_Grid, a_Row).Cells.Cast(Of DataGridViewCell).Select(Function(cell) CStr(cell.Value)).ToArray()
    End Function
End Class
