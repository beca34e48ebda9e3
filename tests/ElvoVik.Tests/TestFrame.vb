Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' The example's frame, recording every event it gets and answering each user dialog with the
''' button in Answer.
''' </summary>
Public Class TestFrame
    Inherits FrameExample.ExampleFrame

    Public ReadOnly Events As New List(Of String)
    Public ReadOnly Dialogs As New List(Of String)
    Public Answer As String = "buttonOk"

    Protected Overrides Sub Tell(ByVal a_Event As String)
        SyncLock Events
            Events.Add(a_Event)
        End SyncLock
    End Sub

    Protected Overrides Function Ask(ByVal a_Text As String, ByVal a_Title As String, ByVal a_Buttons As String) As String
        Return Answer
    End Function

    Public Overrides Function UserDialog(ByVal systemTag As String, ByVal userMessage As String) As String
        SyncLock Dialogs
            Dialogs.Add(userMessage)
        End SyncLock
        Return MyBase.UserDialog(systemTag, userMessage)
    End Function

    Public Function HasEvent(ByVal a_Event As String) As Boolean
        Return WaitFor(Function() Events.Contains(a_Event))
    End Function
End Class

''' <summary>Plays the child device DTM: collects the communication responses in order.</summary>
Public Class TestChild
    Implements IFdtCommunicationEvents

    Public ReadOnly Responses As New List(Of String)

    Private Sub Record(ByVal a_Response As String)
        SyncLock Responses
            Responses.Add(a_Response)
        End SyncLock
    End Sub

    ''' <summary>The response number a_Count (1-based), waited for up to the given seconds.</summary>
    Public Function Response(ByVal a_Count As Integer, Optional ByVal a_Seconds As Integer = 5) As String
        Assert.True(WaitFor(Function() Responses.Count >= a_Count, a_Seconds), "response " & a_Count & " did not come")
        Return Responses(a_Count - 1)
    End Function

    Public Sub OnConnectResponse(ByVal invokeId As String, ByVal response As String) Implements IFdtCommunicationEvents.OnConnectResponse
        Record("Connect " & invokeId & " " & response)
    End Sub
    Public Sub OnDisconnectResponse(ByVal invokeId As String, ByVal response As String) Implements IFdtCommunicationEvents.OnDisconnectResponse
        Record("Disconnect " & invokeId & " " & response)
    End Sub
    Public Sub OnTransactionResponse(ByVal invokeId As String, ByVal response As String) Implements IFdtCommunicationEvents.OnTransactionResponse
        Record("Transaction " & invokeId & " " & response)
    End Sub
End Class

''' <summary>An in-memory stream for the DTM's Save and Load.</summary>
Public Class TestStream
    Implements UCOMIStream

    Public ReadOnly Data As New MemoryStream

    Public Sub Read(ByVal pv() As Byte, ByVal cb As Integer, ByVal pcbRead As IntPtr) Implements UCOMIStream.Read
        Dim count As Integer = Data.Read(pv, 0, cb)
        If pcbRead <> IntPtr.Zero Then Marshal.WriteInt32(pcbRead, count)
    End Sub
    Public Sub Write(ByVal pv() As Byte, ByVal cb As Integer, ByVal pcbWritten As IntPtr) Implements UCOMIStream.Write
        Data.Write(pv, 0, cb)
        If pcbWritten <> IntPtr.Zero Then Marshal.WriteInt32(pcbWritten, cb)
    End Sub
    Public Sub Seek(ByVal dlibMove As Long, ByVal dwOrigin As Integer, ByVal plibNewPosition As IntPtr) Implements UCOMIStream.Seek
        Data.Seek(dlibMove, CType(dwOrigin, SeekOrigin))
    End Sub
    Public Sub SetSize(ByVal libNewSize As Long) Implements UCOMIStream.SetSize
    End Sub
    Public Sub CopyTo(ByVal pstm As UCOMIStream, ByVal cb As Long, ByVal pcbRead As IntPtr, ByVal pcbWritten As IntPtr) Implements UCOMIStream.CopyTo
    End Sub
    Public Sub Commit(ByVal grfCommitFlags As Integer) Implements UCOMIStream.Commit
    End Sub
    Public Sub Revert() Implements UCOMIStream.Revert
    End Sub
    Public Sub LockRegion(ByVal libOffset As Long, ByVal cb As Long, ByVal dwLockType As Integer) Implements UCOMIStream.LockRegion
    End Sub
    Public Sub UnlockRegion(ByVal libOffset As Long, ByVal cb As Long, ByVal dwLockType As Integer) Implements UCOMIStream.UnlockRegion
    End Sub
    Public Sub Stat(ByRef pstatstg As STATSTG, ByVal grfStatFlag As Integer) Implements UCOMIStream.Stat
    End Sub
    Public Sub Clone(ByRef ppstm As UCOMIStream) Implements UCOMIStream.Clone
    End Sub
End Class

''' <summary>
''' A test on a DTM of its own. Afterwards the driver stand-in's settings return to their defaults
''' and the adapter is released, so that a warm start timer the test left running can no longer
''' reach the adapter of a later test; its monitor, closed with the test's window, is detached
''' first.
''' </summary>
Public MustInherit Class DtmTest
    Implements IDisposable

    Protected ReadOnly m_Frame As New TestFrame
    Protected m_Context As CDtmContext

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("SYSALIX_ADAPTERS", Nothing)
        Environment.SetEnvironmentVariable("SYSALIX_DELAYED_OBJECTS", Nothing)
        If m_Context Is Nothing Then Return
        m_Context.MonitorCtrl = Nothing
        m_Context.Communication.ReleaseCommunication()
    End Sub
End Class

Public Module Fixture
    Public ReadOnly InstallFolder As String = Path.GetDirectoryName(GetType(CDtmContext).Assembly.Location)
    Public Const Tag As String = "Adapter1"
    Public Const UserInfo As String = "<FDT><FDTUserInformation userLevel=""maintenance"" projectName=""P1""/></FDT>"
    Public Const HartProtocol As String = "036D1498-387B-11D4-86E1-00E0987270B9"

    ''' <summary>Polls the condition every 50 ms for up to the given seconds.</summary>
    Public Function WaitFor(ByVal a_Condition As Func(Of Boolean), Optional ByVal a_Seconds As Integer = 5) As Boolean
        Dim deadline As DateTime = DateTime.Now.AddSeconds(a_Seconds)
        Do
            If a_Condition() Then Return True
            Thread.Sleep(50)
            Application.DoEvents()
        Loop While DateTime.Now < deadline
        Return a_Condition()
    End Function

    ''' <summary>
    ''' The DTM as CDtmMain joins it, on a context on the install folder, started the way a frame
    ''' starts it; configured (behind the evaluation check) unless told otherwise.
    ''' </summary>
    Public Function StartDtm(ByVal a_Frame As TestFrame, ByRef a_Context As CDtmContext, Optional ByVal a_Configure As Boolean = True) As CFdtInterfaces
        a_Context = New CDtmContext(InstallFolder)
        Dim dtm As New CFdtInterfaces(a_Context)
        dtm.InitNew()
        Assert.True(dtm.Environment(Tag, a_Frame))
        Assert.True(CType(dtm, IDtm).InitNew(""))
        If a_Configure Then Assert.True(dtm.Config(UserInfo))
        Return dtm
    End Function

    ''' <summary>Runs the action and closes each message box it shows, returning caption and text.</summary>
    Public Function WithMessageBoxes(ByVal a_Action As Action) As List(Of String)
        Dim shown As New List(Of String)
        Dim closer As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler closer.Tick, Sub()
                                    For Each form As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                        If form.GetType.Name.Contains("MessageBox") Then
                                            Dim message As Reflection.FieldInfo = form.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                            shown.Add(form.Text & ": " & CStr(message.GetValue(form)))
                                            form.Close()
                                        End If
                                    Next
                                End Sub
        closer.Start()
        Try
            a_Action()
        Finally
            closer.Stop()
        End Try
        Return shown
    End Function
End Module
