''' <summary>
''' The frame's part for the DTM: its container, event sink, user dialog and ActiveX host. It tells
''' each event it gets, shows the DTM's messages to the user and closes the window of the GUI
''' control when the DTM asks.
''' </summary>
Public Class ExampleFrame
    Implements IFdtContainer, IDtmEvents, IFdtDialog, IFdtActiveX

    ''' <summary>The window that shows the DTM's GUI control.</summary>
    Public Window As Form

    ''' <summary>
    ''' Each IDtmEvents callback and the close request log through here, so a derived frame can
    ''' override this one method to record or show events instead of printing them to the console.
    ''' </summary>
    Protected Overridable Sub Tell(ByVal a_Event As String)
        Console.WriteLine("Frame got " & a_Event)
    End Sub

    ''' <summary>Shows the message and returns the FDT name of the button pressed.</summary>
    Protected Overridable Function Ask(ByVal a_Text As String, ByVal a_Title As String, ByVal a_Buttons As String) As String
        ' Starts at OK so that buttonsOk, a missing messageButtons attribute (GetAttribute gives
        ' "") or any unknown name all show a single OK button.
        Dim buttons As MessageBoxButtons = MessageBoxButtons.OK
        Select Case a_Buttons
            Case "buttonsOkCancel" : buttons = MessageBoxButtons.OKCancel
            Case "buttonsYesNo" : buttons = MessageBoxButtons.YesNo
            Case "buttonsYesNoCancel" : buttons = MessageBoxButtons.YesNoCancel
            Case "buttonsRetryCancel" : buttons = MessageBoxButtons.RetryCancel
            Case "buttonsAbortRetryIgnore" : buttons = MessageBoxButtons.AbortRetryIgnore
        End Select
        Dim pressed As DialogResult = MessageBox.Show(a_Text, a_Title, buttons)
        ' The FDT name is "button" plus the DialogResult name, so Yes gives "buttonYes" and Ignore
        ' gives "buttonIgnore"; OK is handled apart because its enum name would give "buttonOK"
        ' instead of "buttonOk".
        Return "button" & If(pressed = DialogResult.OK, "Ok", pressed.ToString)
    End Function

    ''' <summary>
    ''' The container answers are fixed: no schema path, and every lock, save and unlock request is
    ''' granted whatever the system tag.
    ''' </summary>
    Public Function GetXmlSchemaPath() As String Implements IFdtContainer.GetXmlSchemaPath
        Return ""
    End Function
    Public Function LockDataSet(ByVal systemTag As String) As Boolean Implements IFdtContainer.LockDataSet
        Return True
    End Function
    Public Function SaveRequest(ByVal systemTag As String) As Boolean Implements IFdtContainer.SaveRequest
        Return True
    End Function
    Public Function UnlockDataSet(ByVal systemTag As String) As Boolean Implements IFdtContainer.UnlockDataSet
        Return True
    End Function

    Public Sub OnApplicationClosed(ByVal invokeId As String) Implements IDtmEvents.OnApplicationClosed
        Tell("OnApplicationClosed " & invokeId)
    End Sub
    Public Sub OnChannelFunctionChanged(ByVal systemTag As String, ByVal channelPath As String) Implements IDtmEvents.OnChannelFunctionChanged
        Tell("OnChannelFunctionChanged " & systemTag & " " & channelPath)
    End Sub
    Public Sub OnDownloadFinished(ByVal invokeId As String, ByVal success As Boolean) Implements IDtmEvents.OnDownloadFinished
        Tell("OnDownloadFinished " & invokeId & " " & success.ToString)
    End Sub
    Public Sub OnErrorMessage(ByVal systemTag As String, ByVal errorMessage As String) Implements IDtmEvents.OnErrorMessage
        Tell("OnErrorMessage " & systemTag & " " & errorMessage)
    End Sub
    Public Sub OnFunctionChanged(ByVal systemTag As String) Implements IDtmEvents.OnFunctionChanged
        Tell("OnFunctionChanged " & systemTag)
    End Sub
    Public Sub OnInvokedFunctionFinished(ByVal invokeId As String, ByVal success As Boolean) Implements IDtmEvents.OnInvokedFunctionFinished
        Tell("OnInvokedFunctionFinished " & invokeId & " " & success.ToString)
    End Sub
    Public Sub OnNavigation(ByVal systemTag As String) Implements IDtmEvents.OnNavigation
        Tell("OnNavigation " & systemTag)
    End Sub
    Public Sub OnOnlineStateChanged(ByVal systemTag As String, ByVal onlineState As Boolean) Implements IDtmEvents.OnOnlineStateChanged
        Tell("OnOnlineStateChanged " & systemTag & " " & onlineState.ToString)
    End Sub
    Public Sub OnParameterChanged(ByVal systemTag As String, ByVal parameter As String) Implements IDtmEvents.OnParameterChanged
        Tell("OnParameterChanged " & systemTag & " " & parameter)
    End Sub
    Public Sub OnPreparedToRelease(ByVal systemTag As String) Implements IDtmEvents.OnPreparedToRelease
        Tell("OnPreparedToRelease " & systemTag)
    End Sub
    Public Sub OnPreparedToReleaseCommunication(ByVal systemTag As String) Implements IDtmEvents.OnPreparedToReleaseCommunication
        Tell("OnPreparedToReleaseCommunication " & systemTag)
    End Sub
    ''' <summary>
    ''' Only the system tag is logged; the function call is not shown.
    ''' </summary>
    Public Sub OnPrint(ByVal systemTag As String, ByVal functionCall As String) Implements IDtmEvents.OnPrint
        Tell("OnPrint " & systemTag)
    End Sub
    ''' <summary>
    ''' The show flag is not logged, so a request to hide the progress looks the same as one to show
    ''' it.
    ''' </summary>
    Public Sub OnProgress(ByVal systemTag As String, ByVal title As String, ByVal percent As Short, ByVal show As Boolean) Implements IDtmEvents.OnProgress
        Tell("OnProgress " & systemTag & " " & title & " " & percent)
    End Sub
    ''' <summary>
    ''' Only the invoke id is logged; the response XML is dropped.
    ''' </summary>
    Public Sub OnScanResponse(ByVal invokeId As String, ByVal response As String) Implements IDtmEvents.OnScanResponse
        Tell("OnScanResponse " & invokeId)
    End Sub
    Public Sub OnUploadFinished(ByVal invokeId As String, ByVal success As Boolean) Implements IDtmEvents.OnUploadFinished
        Tell("OnUploadFinished " & invokeId & " " & success.ToString)
    End Sub

    ''' <summary>
    ''' Only the first FDTUserMessage and the first TextLine are used, so further text lines are
    ''' never shown, and the message must contain both elements; the same document comes back with
    ''' the chosen button added.
    ''' </summary>
    Public Overridable Function UserDialog(ByVal systemTag As String, ByVal userMessage As String) As String Implements IFdtDialog.UserDialog
        Dim doc As New XmlDocument
        ' Input that is not well-formed XML makes LoadXml throw, and the exception goes back to
        ' the caller.
        doc.LoadXml(userMessage)
        Dim message As XmlElement = CType(doc.GetElementsByTagName("FDTUserMessage")(0), XmlElement)
        Dim text As String = CType(doc.GetElementsByTagName("TextLine")(0), XmlElement).GetAttribute("fdt:string")
        ' A resultMessage already in the message is overwritten; Ask is overridable, so a derived
        ' frame can answer without showing a message box.
        message.SetAttribute("resultMessage", Ask(text, message.GetAttribute("title"), message.GetAttribute("messageButtons")))
        Return doc.OuterXml
    End Function

    Public Function CloseActiveXControlRequest(ByVal invokeId As String) As Boolean Implements IFdtActiveX.CloseActiveXControlRequest
        Tell("CloseActiveXControlRequest " & invokeId)
        ' Program sets Window before Application.Run; closing it ends the message loop, so Main
        ' goes on to release the control and the DTM. When no window is set, the request is still
        ' granted.
        If Window IsNot Nothing Then Window.Close()
        Return True
    End Function
    Public Function OpenActiveXControlRequest(ByVal systemTag As String, ByVal functionCall As String) As Boolean Implements IFdtActiveX.OpenActiveXControlRequest
        ' Open requests from the DTM are always refused; Program creates and hosts the GUI control
        ' itself.
        Return False
    End Function
End Class
