''' <summary>
''' Collects trace lines in a queue and writes them to a log file in the application path from a
''' background thread. Lines are queued only when the destination is ExternalFile.
''' </summary>
Public Class CTrace

  Private m_DtmContext As CDtmContext
  Private m_Destination As TDestination
  Private m_TraceFilter As TTraceFilter
  Private m_TraceFile As System.IO.StreamWriter
  Private m_TracerRunning As Boolean = False
  Private m_TraceQueue As New Queue
  Private m_DoTrace As Threading.Thread
  ''' <summary>
  ''' Every instance writes the same log file, so one writer at a time opens it.
  ''' </summary>
  Private Shared ReadOnly m_LogFileLock As New Object

#Region " Public Types "

  Public Enum TDestination
    NoOutput
    DebugOutput
    ExternalFile
  End Enum

  Public Enum TTraceFilter
    All
    Warnings
    Errors
  End Enum

#End Region

#Region " Construction destruction "

  Public Sub New(ByVal a_DtmContext As CDtmContext, Optional ByVal a_Destination As TDestination = TDestination.NoOutput, Optional ByVal a_TraceFilter As TTraceFilter = TTraceFilter.All)

    m_DtmContext = a_DtmContext
    m_Destination = a_Destination
    m_TraceFilter = a_TraceFilter

    ' The header lines are only queued here. They reach the file with the first later trace
    ' message, because only Trace starts the writer thread.
    If m_Destination = TDestination.ExternalFile Then
      m_TraceQueue.Enqueue("" & vbCrLf)
      m_TraceQueue.Enqueue("Trace started at: " & System.DateTime.Now.ToShortDateString & ", " & System.DateTime.Now.ToShortTimeString)
    End If

  End Sub


#End Region

#Region " Public Methods "

  Public Sub EnterMethod(ByVal a_Method As System.Reflection.MethodBase)

    Dim oMsg As String = "Enter Method: " & a_Method.ReflectedType.ToString & "." & a_Method.Name & ", SystemTag: " & m_DtmContext.SystemTag

    Select Case m_Destination
      Case TDestination.NoOutput
        ' Do nothing
      Case TDestination.DebugOutput
      Case TDestination.ExternalFile
        Trace(oMsg)
    End Select

  End Sub

  Public Sub LeaveMethod(ByVal a_Method As System.Reflection.MethodBase, Optional ByVal a_RetVal As Object = Nothing)

    Dim oMsg As String

    ' A return value adds its type name and ToString text. Nothing gives the shorter form.
    If a_RetVal Is Nothing = False Then
      oMsg = "Leave Method: " & a_Method.ReflectedType.ToString & "." & a_Method.Name & ", Return value: " & a_RetVal.GetType.ToString & " = " & a_RetVal.ToString & ", SystemTag: " & m_DtmContext.SystemTag
    Else
      oMsg = "Leave Method: " & a_Method.ReflectedType.ToString & "." & a_Method.Name & ", SystemTag: " & m_DtmContext.SystemTag
    End If

    Select Case m_Destination
      Case TDestination.NoOutput
        ' Do nothing
      Case TDestination.DebugOutput
      Case TDestination.ExternalFile
        Trace(oMsg)
    End Select

  End Sub

  Public Sub TraceException(ByVal a_Method As System.Reflection.MethodBase, ByVal a_Exception As System.Exception, Optional ByVal a_ReportToFrame As Boolean = False)

    ' Only Source and Message are recorded. The stack trace and inner exceptions are not written.
    Dim oMsg As String = "An Exception occured in Method " & a_Method.ReflectedType.ToString & "." & a_Method.Name & vbCrLf & "Source: " & a_Exception.Source & vbCrLf & "Message: " & a_Exception.Message


    Select Case m_Destination
      Case TDestination.NoOutput
        ' Do nothing
      Case TDestination.DebugOutput
      Case TDestination.ExternalFile
        Trace(oMsg)
    End Select

  End Sub

  Public Sub TraceInfo(ByVal a_Method As System.Reflection.MethodBase, ByVal a_InfoMsg As String, Optional ByVal a_ReportToFrame As Boolean = False)

    Select Case m_Destination
      Case TDestination.NoOutput
        ' Do nothing
      Case TDestination.DebugOutput
      Case TDestination.ExternalFile
        Trace(a_InfoMsg)
    End Select

  End Sub

  Public Sub TraceWarning(ByVal a_Method As System.Reflection.MethodBase, ByVal a_WarningMsg As String, Optional ByVal a_ReportToFrame As Boolean = False)

    Select Case m_Destination
      Case TDestination.NoOutput
        ' Do nothing
      Case TDestination.DebugOutput
      Case TDestination.ExternalFile
        Trace(a_WarningMsg)
    End Select

  End Sub

  Public Sub TraceError(ByVal a_Method As System.Reflection.MethodBase, ByVal a_ErrorMsg As String, Optional ByVal a_ReportToFrame As Boolean = False)

    Select Case m_Destination
      Case TDestination.NoOutput
        ' Do nothing
      Case TDestination.DebugOutput
      Case TDestination.ExternalFile
        Trace(a_ErrorMsg)
    End Select

  End Sub

#End Region

#Region " Private Methods "

  ''' <summary>
  ''' Enqueues the message and starts a writer thread unless one is marked as running. The queue's
  ''' lock covers the flag too: the writer clears it under that lock once the queue is empty, so
  ''' a writer that is still closing the file takes no more lines and a new one is started.
  ''' </summary>
  Private Sub Trace(ByVal a_Msg As String)

    SyncLock m_TraceQueue
      m_TraceQueue.Enqueue(a_Msg)

      If m_TracerRunning = False Then
        m_TracerRunning = True
        If m_DoTrace Is Nothing Then
          m_DoTrace = New Threading.Thread(New Threading.ThreadStart(AddressOf DoTracing))
          m_DoTrace.Name = "TraceThread"
          m_DoTrace.Start()
        Else
          m_DoTrace = New Threading.Thread(New Threading.ThreadStart(AddressOf DoTracing))
          m_DoTrace.Name = "TraceThread"
          m_DoTrace.Start()
        End If
      End If
    End SyncLock

  End Sub

  ''' <summary>
  ''' The log is opened for each run: appended to if it exists, created otherwise.
  ''' </summary>
  Private Sub DoTracing()

    m_TracerRunning = True

    SyncLock m_LogFileLock
      If System.IO.File.Exists(m_DtmContext.AppPath & "\ElvoVik.log") = True Then
        m_TraceFile = System.IO.File.AppendText(m_DtmContext.AppPath & "\ElvoVik.log")
      Else
        m_TraceFile = System.IO.File.CreateText(m_DtmContext.AppPath & "\ElvoVik.log")
      End If

      ' Drains everything queued, then clears the running flag under the queue's lock, so a line
      ' queued afterwards starts a new writer. The file is then closed, so it is not held open
      ' between bursts.
      SyncLock m_TraceQueue
        Do While m_TraceQueue.Count > 0

          m_TraceFile.WriteLine(CStr(m_TraceQueue.Dequeue))

        Loop
        m_TracerRunning = False
      End SyncLock
      m_TraceFile.Close()
    End SyncLock

  End Sub

#End Region

End Class
