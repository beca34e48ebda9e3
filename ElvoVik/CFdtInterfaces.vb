' Exposes one device object to an FDT frame application through the COM interfaces it implements,
' and checks the DTM state held in the shared CDtmContext before acting. The persistence methods
' move a 42-byte record between a COM stream and the context's Communication settings plus a
' single child system tag. The IDtm methods walk the state machine from dsUp through the created,
' enabled, running, configured and communication-set states to dsZombie. The information,
' communication, channel, sub-topology and parameter methods hand out or forward data only in the
' states they list. Most methods answer a call in the wrong state by tracing an error and
' returning False, an empty string or Nothing, and they trace caught exceptions rather than
' passing them to the host.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Jigfdt.Fdt100

''' <summary>
''' A single instance acts as the DTM, as its own only channel and as that channel's sub-topology,
''' so every interface the host obtains reaches the same m_DtmContext and m_ChildSystemTag.
''' </summary>
Public Class CFdtInterfaces
  Implements Jigfdt.COMInterop.UCOMIPersistStreamInit, IDtm, IDtmInformation, IFdtEvents, IDtmActiveXInformation, IFdtCommunication, IDtmChannel, IFdtChannel, IFdtChannelSubTopology, IDtmParameter

  ''' <summary>
  ''' The context must be supplied before any interface call, since nearly every member dereferences
  ''' m_DtmContext. Moving it to dsUp puts the instance in one of the two states from which InitNew
  ''' or Load is accepted.
  ''' </summary>
  Public Sub New(ByVal a_DtmContext As CDtmContext)
    Try
      ' Set context
      m_DtmContext = a_DtmContext

      ' Set DtmContext to state DtmUp
      m_DtmContext.SetDtmState(TDtmState.dsUp)

      ' Create channel collection with one channel
      m_ChannelCollection = New CFdtChannelCollection()
      ' The collection is built with this object registered as its one channel under a fixed name,
      ' and GetChannels returns this same collection instance on every successful call.
      m_ChannelCollection.AddChannel(Me, "SYSALIXChannel1")

    Catch ex As Exception
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
    End Try
  End Sub

  ''' <summary>
  ''' Gives other classes in the assembly read access to the shared context without letting them
  ''' replace it.
  ''' </summary>
  Friend ReadOnly Property DtmContext() As CDtmContext
    Get
      DtmContext = m_DtmContext
    End Get
  End Property

#Region " UCOMIPersistStreamInit interface implementation"
  ''' <summary>
  ''' Type.GUID yields the GuidAttribute value of the runtime type, so a class derived from this one
  ''' reports its own class ID rather than this class's.
  ''' </summary>
  Public Sub UComIPersistStreamInit_GetClassID(ByRef pClassID As System.Guid) Implements Jigfdt.COMInterop.UCOMIPersistStreamInit.GetClassID
    ' Each method that calls EnterMethod pairs it with LeaveMethod in its Finally block, so the
    ' trace stays balanced even when an exception is caught.
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      ' Return the classID of this DTM
      pClassID = Me.GetType.GUID

    Catch ex As Exception
      ' The exception is traced and swallowed, so the host sees a normal return; pClassID then
      ' keeps the value it came in with.
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod())
    End Try
  End Sub

  ''' <summary>
  ''' Reports 128 bytes as the size bound for saved data; Save writes a 42-byte record, so any
  ''' change to the record layout must stay within this figure or update it.
  ''' </summary>
  Public Sub GetSizeMax(ByRef pcbSize As Long) Implements Jigfdt.COMInterop.UCOMIPersistStreamInit.GetSizeMax
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      'Define stream buffert size
      pcbSize = 128

    Catch ex As Exception
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod())
    End Try
  End Sub

  ''' <summary>
  ''' Start of the new-instance path: only dsUp or dsZombie may move to dsNewCreated, after which
  ''' Environment leads to dsNewEnabled and IDtm.InitNew to dsRunning. In any other state nothing
  ''' changes and an error is traced.
  ''' </summary>
  Public Sub InitNew() Implements Jigfdt.COMInterop.UCOMIPersistStreamInit.InitNew
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      If (m_DtmContext.DtmState = TDtmState.dsUp) Or (m_DtmContext.DtmState = TDtmState.dsZombie) Then
        m_DtmContext.SetDtmState(TDtmState.dsNewCreated)
      Else
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
      End If

    Catch ex As Exception
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod())
    End Try
  End Sub

  ''' <summary>
  ''' Under IPersistStreamInit a result of 0 (S_OK) reports the object as changed since its last
  ''' save, so the host is told there is unsaved data on every query.
  ''' </summary>
  Public Function IsDirty() As Integer Implements Jigfdt.COMInterop.UCOMIPersistStreamInit.IsDirty
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      Return 0
    Catch ex As Exception
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod())
    End Try
  End Function

  ''' <summary>
  ''' Restores the DTM from the 42-byte record Save writes: byte 0 adapter index, byte 1 retry
  ''' count, byte 2 warm-start delay divided by 1000, bytes 3 to 40 the 38 characters of the child
  ''' system tag, and byte 41 the DR delay divided by 500.
  ''' </summary>
  Public Sub Load(ByVal pStm As System.Runtime.InteropServices.UCOMIStream) Implements Jigfdt.COMInterop.UCOMIPersistStreamInit.Load
    Dim bytesRead As Object
    Dim gHandle As GCHandle
    Dim buffer() As Byte
    Dim childTag As String = ""
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)

    Try
      ' Load uses the same two-state gate as the persistence InitNew, so an instance left in
      ' dsZombie by PrepareToRelease can be loaded again.
      If (m_DtmContext.DtmState = TDtmState.dsUp) Or (m_DtmContext.DtmState = TDtmState.dsZombie) Then
        bytesRead = 0
        ' The boxed zero is pinned so that its native address can be handed to the stream as the
        ' place where Read stores its byte count.
        gHandle = GCHandle.Alloc(bytesRead, GCHandleType.Pinned)

        ' The state changes before the read, so if Read or decoding throws, the instance is still
        ' in dsExistingCreated with only the fields assigned before the exception updated.
        m_DtmContext.SetDtmState(TDtmState.dsExistingCreated)

        ' Read Properties from Stream
        ReDim buffer(41)
        pStm.Read(buffer, buffer.Length, gHandle.AddrOfPinnedObject)
        ' Each byte is copied straight into the context, so adapter index and retry count arrive
        ' in the range 0 to 255.
        m_DtmContext.Communication.AdapterIndex = buffer(0)
        m_DtmContext.Communication.CommunicationRetries = buffer(1)
        ' Scaling reverses Save: a stored 5 becomes 5000, and the largest byte, 255, gives 255000.
        m_DtmContext.Communication.WarmstartDelay = buffer(2) * 1000
        ' Chr turns each byte into one character, building a 38-character string from indices 3
        ' through 40.
        For i As Integer = 3 To 40
          childTag &= Chr(buffer(i))
        Next
        ' When the bytes spell the same literal Save writes for an empty tag, m_ChildSystemTag
        ' keeps its prior value, which is empty on a fresh instance, so ValidateAddChild will
        ' accept a child.
        If childTag <> "{00000000-0000-0000-0000-000000000000}" Then
          m_ChildSystemTag = childTag
        End If
        ' A stored 4 becomes 2000; the full range is 0 to 127500 in steps of 500.
        m_DtmContext.Communication.DRDelay = buffer(41) * 500

      Else
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
      End If

    Catch ex As Exception
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
    Finally
      ' In a wrong state the If branch never allocates the handle, so the IsAllocated test keeps
      ' Free from being called on an unallocated GCHandle.
      If gHandle.IsAllocated Then gHandle.Free()
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod())
    End Try
  End Sub

  ''' <summary>
  ''' Writes the record Load reads, but only from dsConfigured onward; a DTM that is merely running
  ''' or still being created is refused and nothing reaches the stream.
  ''' </summary>
  Public Sub Save(ByVal pStm As System.Runtime.InteropServices.UCOMIStream, ByVal fClearDirty As Boolean) Implements Jigfdt.COMInterop.UCOMIPersistStreamInit.Save
    Dim bytesWritten As Object
    Dim gHandle As GCHandle
    Dim buffer() As Byte
    ' Default written when no child is attached; it supplies exactly the 38 characters the loop
    ' below indexes.
    Dim childTag As String = "{00000000-0000-0000-0000-000000000000}"

    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      If (m_DtmContext.DtmState = TDtmState.dsConfigured Or m_DtmContext.DtmState = TDtmState.dsGoingOffline _
      Or m_DtmContext.DtmState = TDtmState.dsOnline Or m_DtmContext.DtmState = TDtmState.dsGoingOnline _
      Or m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then

        bytesWritten = 0
        ' The pinned box gives Write a native address for its written-byte count, as Read has in
        ' Load; Finally frees it.
        gHandle = GCHandle.Alloc(bytesWritten, GCHandleType.Pinned)

        ReDim buffer(41)
        ' Write Properties on Stream
        buffer(0) = m_DtmContext.Communication.AdapterIndex
        buffer(1) = m_DtmContext.Communication.CommunicationRetries
        ' VB division gives a Double that is rounded on conversion to Byte with banker's rounding:
        ' 2500 gives 2.5, stored as 2 and reloaded as 2000. A quotient that rounds above 255
        ' throws OverflowException, which is traced, and the stream is left untouched.
        buffer(2) = m_DtmContext.Communication.WarmstartDelay / 1000
        ' An attached tag replaces the default. It needs at least 38 characters or Chars throws
        ' before anything is written; characters beyond the 38th are not stored.
        If m_ChildSystemTag <> String.Empty Then
          childTag = m_ChildSystemTag
        End If
        For i As Integer = 3 To 40
          ' Asc gives the character code stored at offsets 3 to 40, the mirror of Chr in Load, so
          ' a 38-character tag survives a Save and Load round trip.
          buffer(i) = Asc(childTag.Chars(i - 3))
        Next
        ' DRDelay 2000 stores 4; 750 gives 1.5, which rounds to 2 and reloads as 1000.
        buffer(41) = m_DtmContext.Communication.DRDelay / 500
        ' Write runs only after the whole buffer is built, so an exception at any earlier step
        ' leaves the stream untouched.
        pStm.Write(buffer, buffer.Length, gHandle.AddrOfPinnedObject)
      Else
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
      End If

    Catch ex As Exception
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
    Finally
      If gHandle.IsAllocated Then gHandle.Free()
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod())
    End Try
  End Sub
#End Region

#Region " IDtm interface implementation"
  ''' <summary>
  ''' Only dsRunning may become dsConfigured, a state reached by both the new path (IDtm.InitNew)
  ''' and the loaded path (Environment). The user information is stored before the state changes; in
  ''' any other state or on an exception the result is False and the state is unchanged.
  ''' </summary>
  Public Overridable Function Config(ByVal userInfo As String) As Boolean Implements IDtm.Config
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod())
    Try
      If m_DtmContext.DtmState = TDtmState.dsRunning Then
        m_DtmContext.SetFdtUserInformation(userInfo)
        m_DtmContext.SetDtmState(TDtmState.dsConfigured)
        Config = True
      Else
        Config = False
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
      End If

    Catch ex As Exception
      Config = False
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod(), Config)
    End Try
  End Function

  ''' <summary>
  ''' Binds the host container and system tag, then branches on which creation path ran: instances
  ''' started by the persistence InitNew go to dsNewEnabled and still need IDtm.InitNew, while
  ''' loaded ones go straight to dsRunning.
  ''' </summary>
  Public Overridable Function Environment(ByVal systemTag As String, ByVal container As Jigfdt.Fdt100.IFdtContainer) As Boolean Implements IDtm.Environment
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      If (m_DtmContext.DtmState = TDtmState.dsNewCreated) Or (m_DtmContext.DtmState = TDtmState.dsExistingCreated) Then
        ' Container and tag are set before the state moves, since PrepareToRelease later notifies
        ' this container with this tag and GetChannelPath prefixes the tag to the channel path.
        m_DtmContext.SetFdtContainer(container, systemTag)
        Select Case m_DtmContext.DtmState
          Case TDtmState.dsNewCreated
            m_DtmContext.SetDtmState(TDtmState.dsNewEnabled)
          Case TDtmState.dsExistingCreated
            m_DtmContext.SetDtmState(TDtmState.dsRunning)
        End Select
        Environment = True
      Else
        Environment = False
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
      End If

    Catch ex As Exception
      Environment = False
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod(), Environment)
    End Try
  End Function

  Public Overridable Function GetFunctions(ByVal operationState As String) As String Implements IDtm.GetFunctions
    'The operation state makes it possible to adapt the FDT functions to the 
    'current operationstate of the DTM. In online states only DTM functions 
    'are returned which may create communication traffic on the communication
    'path. Moreover it is possible to return a locked function state if a called
    'function is currently locked by the FDT host. 
    'An invocation of functions which are not part of the returned set are likely
    'to block the call. But the decision is up to the Device Type Manager. For
    'that reason the return value assigns also unlocked functions as locked.
    'The following table contains the operation state set.
    'ValueDescription
    'unlockedThe method may return all functions. 
    '   If no operation state is provided in the parameter operationState this is the 
    'default state.
    'offlineReturn only the set of the device type manager calls which do not create 
    '   communication traffic on the communication path.
    'onlineReturn only the set of the device type manager calls which may create 
    '   communication traffic on the communication path.
    'lockedReturn the device type manager calls which are currently locked.

    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try

      ' Served in dsRunning and every later working state; the XML returned is whatever the
      ' context's DtmFunctions object holds at the time.
      If (m_DtmContext.DtmState = TDtmState.dsRunning) _
      Or (m_DtmContext.DtmState = TDtmState.dsConfigured) _
      Or (m_DtmContext.DtmState = TDtmState.dsGoingOffline) _
      Or (m_DtmContext.DtmState = TDtmState.dsOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsGoingOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then

        ' Return DTM functions
        GetFunctions = m_DtmContext.DtmFunctions.DtmFunctionsXml
      Else
        GetFunctions = String.Empty
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
      End If

    Catch ex As Exception
      GetFunctions = String.Empty
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod(), GetFunctions)
    End Try
  End Function

  ''' <summary>
  ''' Completes the new-instance path: only dsNewEnabled, reached through the persistence InitNew
  ''' and then Environment, moves to dsRunning.
  ''' </summary>
  Public Overridable Function InitNew(ByVal deviceType As String) As Boolean Implements IDtm.InitNew
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      If m_DtmContext.DtmState = TDtmState.dsNewEnabled Then
        m_DtmContext.SetDtmState(TDtmState.dsRunning)
        InitNew = True
      Else
        InitNew = False
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
      End If

    Catch ex As Exception
      InitNew = False
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod(), InitNew)
    End Try
  End Function

  'In the event Config has been called and returned true
  Public Overridable Function InvokeFunctionRequest(ByVal invokeId As String, ByVal functionCall As String) As Boolean Implements IDtm.InvokeFunctionRequest
    Try
      If (m_DtmContext.DtmState = TDtmState.dsConfigured) _
      Or (m_DtmContext.DtmState = TDtmState.dsGoingOffline) _
      Or (m_DtmContext.DtmState = TDtmState.dsOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsGoingOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then

        Return False
      Else
        Return False
      End If

    Catch ex As Exception
    End Try
  End Function

  ''' <summary>
  ''' Only a configured DTM may be marked dsDestroyed. Among the state checks in this class, only
  ''' PrepareToRelease lists dsDestroyed, so release is the remaining step.
  ''' </summary>
  Public Overridable Function PrepareToDelete() As Boolean Implements IDtm.PrepareToDelete
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      If m_DtmContext.DtmState = TDtmState.dsConfigured Then
        m_DtmContext.SetDtmState(TDtmState.dsDestroyed)
        PrepareToDelete = True
      Else
        PrepareToDelete = False
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
      End If

    Catch ex As Exception
      PrepareToDelete = False
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod(), PrepareToDelete)
    End Try
  End Function

  ''' <summary>
  ''' Moves to dsZombie first, then notifies the container with the system tag bound in Environment;
  ''' dsZombie is one of the two states from which InitNew or Load can restart the instance.
  ''' </summary>
  Public Overridable Function PrepareToRelease() As Boolean Implements IDtm.PrepareToRelease
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      If m_DtmContext.DtmState = TDtmState.dsNewEnabled Or _
      m_DtmContext.DtmState = TDtmState.dsConfigured Or _
      m_DtmContext.DtmState = TDtmState.dsDestroyed Then
        m_DtmContext.SetDtmState(TDtmState.dsZombie)
        ' If this notification throws, the state is already dsZombie while the method still
        ' returns False.
        m_DtmContext.FdtContainer.OnPreparedToRelease(m_DtmContext.SystemTag)
        PrepareToRelease = True
      Else
        PrepareToRelease = False
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
      End If

    Catch ex As Exception
      PrepareToRelease = False
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod(), PrepareToRelease)
    End Try
  End Function

  ''' <summary>
  ''' Accepted only while communication is set or in an online state. No state is set here, so the
  ''' result and any change of state come from the Communication object.
  ''' </summary>
  Public Overridable Function PrepareToReleaseCommunication() As Boolean Implements IDtm.PrepareToReleaseCommunication
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      If (m_DtmContext.DtmState = TDtmState.dsGoingOffline) _
      Or (m_DtmContext.DtmState = TDtmState.dsOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsGoingOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then

        'Close the communication
        PrepareToReleaseCommunication = m_DtmContext.Communication.PrepareToReleaseCommunication
      Else
        PrepareToReleaseCommunication = False
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
      End If

    Catch ex As Exception
      PrepareToReleaseCommunication = False
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod(), PrepareToReleaseCommunication)
    End Try
  End Function

  ''' <summary>
  ''' From dsConfigured onward the flag is stored on the context and True is returned; the previous
  ''' value of the flag is not reported.
  ''' </summary>
  Public Overridable Function PrivateDialogEnabled(ByVal enabled As Boolean) As Boolean Implements IDtm.PrivateDialogEnabled
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      If (m_DtmContext.DtmState = TDtmState.dsConfigured _
      Or m_DtmContext.DtmState = TDtmState.dsGoingOffline _
      Or m_DtmContext.DtmState = TDtmState.dsOnline _
      Or m_DtmContext.DtmState = TDtmState.dsGoingOnline _
      Or m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then
        ' Set PrivateDialogEnabled flag
        m_DtmContext.SetPrivateDialogEnabledFlag(enabled)
        PrivateDialogEnabled = True
      Else
        PrivateDialogEnabled = False
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
      End If

    Catch ex As Exception
      PrivateDialogEnabled = False
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod(), PrivateDialogEnabled)
    End Try
  End Function

  ''' <summary>
  ''' Only dsCommunicationSet or dsOnline qualify, and the state returns to dsConfigured only when
  ''' the Communication object reports success, so a failed release leaves the DTM where it was.
  ''' </summary>
  Public Overridable Function ReleaseCommunication() As Boolean Implements IDtm.ReleaseCommunication
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      If (m_DtmContext.DtmState = TDtmState.dsCommunicationSet _
      Or m_DtmContext.DtmState = TDtmState.dsOnline) Then
        ReleaseCommunication = m_DtmContext.Communication.ReleaseCommunication
        ' Here ReleaseCommunication is the function's own return variable, already holding the
        ' Communication object's answer.
        If ReleaseCommunication Then
          m_DtmContext.SetDtmState(TDtmState.dsConfigured)
        End If

      Else
        ReleaseCommunication = False
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
      End If

    Catch ex As Exception
      ReleaseCommunication = False
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod(), ReleaseCommunication)
    End Try
  End Function

  ''' <summary>
  ''' Only dsConfigured can move to dsCommunicationSet, and only when the Communication object's
  ''' SetCommunication reports success; in this class this is the only transition into that state.
  ''' </summary>
  Public Overridable Function SetCommunication(ByVal communication As Jigfdt.Fdt100.IFdtCommunication) As Boolean Implements IDtm.SetCommunication
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      If (m_DtmContext.DtmState = TDtmState.dsConfigured) Then

        SetCommunication = m_DtmContext.Communication.SetCommunication
        If SetCommunication Then
          m_DtmContext.SetDtmState(TDtmState.dsCommunicationSet)
        End If
      Else
        SetCommunication = False
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
      End If

    Catch ex As Exception
      SetCommunication = False
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod(), SetCommunication)
    End Try
  End Function

  ''' <summary>
  ''' Allowed in dsRunning, dsConfigured and dsCommunicationSet only, so online and transition
  ''' states refuse a language change. The context decides whether the ID is accepted, and its
  ''' answer is returned as is.
  ''' </summary>
  Public Overridable Function SetLanguage(ByVal languageId As Integer) As Boolean Implements IDtm.SetLanguage
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      If (m_DtmContext.DtmState = TDtmState.dsRunning _
      Or m_DtmContext.DtmState = TDtmState.dsConfigured _
      Or m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then

        SetLanguage = m_DtmContext.SetLanguage(languageId)
      Else
        SetLanguage = False
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
      End If

    Catch ex As Exception
      SetLanguage = False
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod(), SetLanguage)
    End Try
  End Function
#End Region

#Region " IDtmInformation interface implementation"
  ''' <summary>
  ''' Served from dsNewEnabled onward, one state earlier than GetFunctions, so a host can read the
  ''' information before IDtm.InitNew runs.
  ''' </summary>
  Public Overridable Function GetInformation() As String Implements IDtmInformation.GetInformation
    'The operation state makes it possible to adapt the DTM information to the 
    'current operation state of the DTM.
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try

      If (m_DtmContext.DtmState = TDtmState.dsNewEnabled) _
      Or (m_DtmContext.DtmState = TDtmState.dsRunning) _
      Or (m_DtmContext.DtmState = TDtmState.dsConfigured) _
      Or (m_DtmContext.DtmState = TDtmState.dsGoingOffline) _
      Or (m_DtmContext.DtmState = TDtmState.dsOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsGoingOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then

        ' Return DTM information
        GetInformation = m_DtmContext.DtmInformation.DtmInformationXml
      Else
        GetInformation = String.Empty
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
      End If

    Catch ex As Exception
      GetInformation = String.Empty
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod(), GetInformation)
    End Try
  End Function
#End Region

#Region " IFdtEvents interface implementation"
  ''' <summary>
  ''' Checks that the notification arrives in dsRunning or a later working state and traces an error
  ''' otherwise; no state or field changes here.
  ''' </summary>
  Public Overridable Sub OnChildParameterChanged(ByVal systemTag As String) Implements Jigfdt.Fdt100.IFdtEvents.OnChildParameterChanged
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      If (m_DtmContext.DtmState = TDtmState.dsRunning) Or _
      (m_DtmContext.DtmState = TDtmState.dsConfigured) Or _
      (m_DtmContext.DtmState = TDtmState.dsGoingOffline) Or _
      (m_DtmContext.DtmState = TDtmState.dsOnline) Or _
      (m_DtmContext.DtmState = TDtmState.dsGoingOnline) Or _
      (m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then

      Else
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
      End If

    Catch ex As Exception
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod())
    End Try
  End Sub

  ''' <summary>
  ''' Same state check as OnChildParameterChanged; the lock notification changes no state or field.
  ''' </summary>
  Public Overridable Sub OnLockDataSet(ByVal systemTag As String, ByVal userName As String) Implements Jigfdt.Fdt100.IFdtEvents.OnLockDataSet
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      If (m_DtmContext.DtmState = TDtmState.dsRunning) Or _
      (m_DtmContext.DtmState = TDtmState.dsConfigured) Or _
      (m_DtmContext.DtmState = TDtmState.dsGoingOffline) Or _
      (m_DtmContext.DtmState = TDtmState.dsOnline) Or _
      (m_DtmContext.DtmState = TDtmState.dsGoingOnline) Or _
      (m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then

      Else
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
      End If

    Catch ex As Exception
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod())
    End Try
  End Sub

  ''' <summary>
  ''' Same state check as the other event handlers; the parameter change notification changes no
  ''' state or field.
  ''' </summary>
  Public Overridable Sub OnParameterChanged(ByVal systemTag As String, ByVal parameter As String) Implements Jigfdt.Fdt100.IFdtEvents.OnParameterChanged
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      If (m_DtmContext.DtmState = TDtmState.dsRunning) Or _
      (m_DtmContext.DtmState = TDtmState.dsConfigured) Or _
      (m_DtmContext.DtmState = TDtmState.dsGoingOffline) Or _
      (m_DtmContext.DtmState = TDtmState.dsOnline) Or _
      (m_DtmContext.DtmState = TDtmState.dsGoingOnline) Or _
      (m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then

      Else
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
      End If

    Catch ex As Exception
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod())
    End Try
  End Sub

  ''' <summary>
  ''' Acknowledges the unlock with True in dsRunning and later working states; False means the call
  ''' came in a state outside that list or an exception occurred.
  ''' </summary>
  Public Overridable Function OnUnlockDataSet(ByVal systemTag As String, ByVal userName As String) As Boolean Implements Jigfdt.Fdt100.IFdtEvents.OnUnlockDataSet
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      If (m_DtmContext.DtmState = TDtmState.dsRunning) Or _
      (m_DtmContext.DtmState = TDtmState.dsConfigured) Or _
      (m_DtmContext.DtmState = TDtmState.dsGoingOffline) Or _
      (m_DtmContext.DtmState = TDtmState.dsOnline) Or _
      (m_DtmContext.DtmState = TDtmState.dsGoingOnline) Or _
      (m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then

        OnUnlockDataSet = True
      Else
        OnUnlockDataSet = False
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
      End If

    Catch ex As Exception
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
      OnUnlockDataSet = False
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod(), OnUnlockDataSet)
    End Try
  End Function
#End Region

#Region " IDtmActiveXInformation"
  ''' <summary>
  ''' Returns the fixed class identifier of the user interface control in the same states
  ''' GetInformation serves. The value is declared before Try so that the Finally trace and the
  ''' final Return see the same string.
  ''' </summary>
  Public Overridable Function GetActiveXGuid(ByVal functionCall As String) As String Implements Jigfdt.Fdt100.IDtmActiveXInformation.GetActiveXGuid
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Dim activeXGuid As String = ""
    Try
      If (m_DtmContext.DtmState = TDtmState.dsNewEnabled) _
      Or (m_DtmContext.DtmState = TDtmState.dsRunning) _
      Or (m_DtmContext.DtmState = TDtmState.dsConfigured) _
      Or (m_DtmContext.DtmState = TDtmState.dsGoingOffline) _
      Or (m_DtmContext.DtmState = TDtmState.dsOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsGoingOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then
        activeXGuid = "A42581B1-408A-49ba-B67D-0C87D692A186"
      Else
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
        activeXGuid = String.Empty
      End If

    Catch ex As Exception
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
      activeXGuid = String.Empty
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod(), activeXGuid)
    End Try
    Return activeXGuid
  End Function

  ''' <summary>
  ''' Same state list as GetActiveXGuid; the ProgID names the control class in this assembly, and an
  ''' empty string signals a refused call.
  ''' </summary>
  Public Overridable Function GetActiveXProgId(ByVal functionCall As String) As String Implements Jigfdt.Fdt100.IDtmActiveXInformation.GetActiveXProgId
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Dim activeXProgId As String = ""
    Try
      If (m_DtmContext.DtmState = TDtmState.dsNewEnabled) _
      Or (m_DtmContext.DtmState = TDtmState.dsRunning) _
      Or (m_DtmContext.DtmState = TDtmState.dsConfigured) _
      Or (m_DtmContext.DtmState = TDtmState.dsGoingOffline) _
      Or (m_DtmContext.DtmState = TDtmState.dsOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsGoingOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then
        activeXProgId = "ElvoVik.CDtmGUIControl"
      Else
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
        activeXProgId = String.Empty
      End If

    Catch ex As Exception
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
      activeXProgId = String.Empty
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod(), activeXProgId)
    End Try
    Return activeXProgId
  End Function
#End Region

#Region " IFdtCommunication"
  ''' <summary>
  ''' Checks that the abort arrives while communication is set or online and traces an error
  ''' otherwise; no state changes here.
  ''' </summary>
  Public Overridable Sub Abort(ByVal fieldbusFrame As String) Implements Jigfdt.Fdt100.IFdtCommunication.Abort
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      If (m_DtmContext.DtmState = TDtmState.dsGoingOffline) Or _
      (m_DtmContext.DtmState = TDtmState.dsOnline) Or _
      (m_DtmContext.DtmState = TDtmState.dsGoingOnline) Or _
      (m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then

      Else
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
      End If

    Catch ex As Exception
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod())
    End Try
  End Sub

  ''' <summary>
  ''' Passes the callback, invoke ID, protocol ID and frame unchanged to the context's Communication
  ''' object and returns its answer; the gate admits only dsCommunicationSet and the online states.
  ''' </summary>
  Public Overridable Function ConnectRequest(ByVal callBack As Jigfdt.Fdt100.IFdtCommunicationEvents, ByVal invokeId As String, ByVal protocolId As String, ByVal fieldbusFrame As String) As Boolean Implements Jigfdt.Fdt100.IFdtCommunication.ConnectRequest
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      If (m_DtmContext.DtmState = TDtmState.dsGoingOffline) Or _
      (m_DtmContext.DtmState = TDtmState.dsOnline) Or _
      (m_DtmContext.DtmState = TDtmState.dsGoingOnline) Or _
      (m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then

        ConnectRequest = m_DtmContext.Communication.ConnectRequest(callBack, invokeId, protocolId, fieldbusFrame)
      Else
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
        ConnectRequest = False
      End If

    Catch ex As Exception
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
      ConnectRequest = False
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod(), ConnectRequest)
    End Try
  End Function

  ''' <summary>
  ''' Same gate as ConnectRequest; the invoke ID and frame go unchanged to the Communication object,
  ''' whose answer is returned.
  ''' </summary>
  Public Overridable Function DisconnectRequest(ByVal invokeId As String, ByVal fieldbusFrame As String) As Boolean Implements Jigfdt.Fdt100.IFdtCommunication.DisconnectRequest
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      If (m_DtmContext.DtmState = TDtmState.dsGoingOffline) Or _
      (m_DtmContext.DtmState = TDtmState.dsOnline) Or _
      (m_DtmContext.DtmState = TDtmState.dsGoingOnline) Or _
      (m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then

        DisconnectRequest = m_DtmContext.Communication.DisconnectRequest(invokeId, fieldbusFrame)
      Else
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
        DisconnectRequest = False
      End If

    Catch ex As Exception
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
      DisconnectRequest = False
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod(), DisconnectRequest)
    End Try
  End Function

  ''' <summary>
  ''' Unlike the other IFdtCommunication methods, dsConfigured is accepted here as well. The list is
  ''' read fresh on each call from AppPath plus \XMLData\SupportedProtocols.xml; a missing or
  ''' unreadable file throws, and the exception is traced and turned into an empty string.
  ''' </summary>
  Public Overridable Function GetSupportedProtocols() As String Implements Jigfdt.Fdt100.IFdtCommunication.GetSupportedProtocols
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      If (m_DtmContext.DtmState = TDtmState.dsConfigured) _
      Or (m_DtmContext.DtmState = TDtmState.dsGoingOffline) _
      Or (m_DtmContext.DtmState = TDtmState.dsOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsGoingOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then
        Dim sr As System.IO.StreamReader = New System.IO.StreamReader(m_DtmContext.AppPath & "\XMLData\" & "SupportedProtocols.xml")
        Dim strXml As String = sr.ReadToEnd()
        ' On the success path the reader is closed before returning, so the file is not held open
        ' between calls.
        sr.Close()
        GetSupportedProtocols = strXml
      Else
        GetSupportedProtocols = String.Empty
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
      End If

    Catch ex As Exception
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
      GetSupportedProtocols = String.Empty
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod(), GetSupportedProtocols)
    End Try
  End Function

  Public Overridable Function SequenceBegin(ByVal fieldbusFrame As String) As Boolean Implements Jigfdt.Fdt100.IFdtCommunication.SequenceBegin
    Try
      If (m_DtmContext.DtmState = TDtmState.dsGoingOffline) _
      Or (m_DtmContext.DtmState = TDtmState.dsOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsGoingOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then

        Return False
      Else
        Return False
      End If

    Catch ex As Exception
    End Try
  End Function

  Public Overridable Function SequenceEnd(ByVal fieldbusFrame As String) As Boolean Implements Jigfdt.Fdt100.IFdtCommunication.SequenceEnd
    Try
      If (m_DtmContext.DtmState = TDtmState.dsGoingOffline) _
      Or (m_DtmContext.DtmState = TDtmState.dsOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsGoingOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then

        Return False
      Else
        Return False
      End If

    Catch ex As Exception
    End Try
  End Function

  Public Overridable Function SequenceStart(ByVal fieldbusFrame As String) As Boolean Implements Jigfdt.Fdt100.IFdtCommunication.SequenceStart
    Try
      If (m_DtmContext.DtmState = TDtmState.dsGoingOffline) _
      Or (m_DtmContext.DtmState = TDtmState.dsOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsGoingOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then

        Return False
      Else
        Return False
      End If

    Catch ex As Exception
    End Try
  End Function

  ''' <summary>
  ''' Passes the invoke ID and frame to the Communication object and returns its answer; any later
  ''' reply is handled by that object, not by this class.
  ''' </summary>
  Public Overridable Function TransactionRequest(ByVal invokeId As String, ByVal fieldbusFrame As String) As Boolean Implements Jigfdt.Fdt100.IFdtCommunication.TransactionRequest
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      If (m_DtmContext.DtmState = TDtmState.dsGoingOffline) Or _
      (m_DtmContext.DtmState = TDtmState.dsOnline) Or _
      (m_DtmContext.DtmState = TDtmState.dsGoingOnline) Or _
      (m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then

        TransactionRequest = m_DtmContext.Communication.TransactionRequest(invokeId, fieldbusFrame)
      Else
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
        TransactionRequest = False
      End If

    Catch ex As Exception
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
      TransactionRequest = False
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod(), TransactionRequest)
    End Try
  End Function
#End Region

#Region " IDtmChannel interface implementation"
  ''' <summary>
  ''' Nothing is preset before Try so that the Finally trace always sees a defined value, even if
  ''' reading the state throws.
  ''' </summary>
  Public Overridable Function GetChannels() As Jigfdt.Fdt100.IFdtChannelCollection Implements Jigfdt.Fdt100.IDtmChannel.GetChannels
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    GetChannels = Nothing
    Try
      If (m_DtmContext.DtmState = TDtmState.dsRunning) _
      Or (m_DtmContext.DtmState = TDtmState.dsConfigured) _
      Or (m_DtmContext.DtmState = TDtmState.dsGoingOffline) _
      Or (m_DtmContext.DtmState = TDtmState.dsOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsGoingOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then
        ' Return channel
        GetChannels = m_ChannelCollection
      Else
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
        GetChannels = Nothing
      End If

    Catch ex As Exception
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
      GetChannels = Nothing
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod(), GetChannels)
    End Try
  End Function
#End Region

#Region " IFdtChannel"
  ''' <summary>
  ''' Returns the context's channel parameter XML in dsRunning and later working states, one state
  ''' earlier than GetParameters.
  ''' </summary>
  Public Overridable Function GetChannelParameters(ByVal parameterPath As String, ByVal protocolId As String) As String Implements Jigfdt.Fdt100.IFdtChannel.GetChannelParameters
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      If (m_DtmContext.DtmState = TDtmState.dsRunning) _
      Or (m_DtmContext.DtmState = TDtmState.dsConfigured) _
      Or (m_DtmContext.DtmState = TDtmState.dsGoingOffline) _
      Or (m_DtmContext.DtmState = TDtmState.dsOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsGoingOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then

        ' Return Channel parameters
        GetChannelParameters = m_DtmContext.ChannelParameter.ChannelParameterXml
      Else
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
        GetChannelParameters = String.Empty
      End If

    Catch ex As Exception
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
      GetChannelParameters = String.Empty
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod(), GetChannelParameters)
    End Try
  End Function

  ''' <summary>
  ''' Combines the system tag bound in Environment with the channel UUID: a tag "Dtm1" and UUID "U1"
  ''' give "Dtm1/U1".
  ''' </summary>
  Public Overridable Function GetChannelPath() As String Implements Jigfdt.Fdt100.IFdtChannel.GetChannelPath
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Dim channelPath As String = ""
    Try
      If (m_DtmContext.DtmState = TDtmState.dsRunning) _
      Or (m_DtmContext.DtmState = TDtmState.dsConfigured) _
      Or (m_DtmContext.DtmState = TDtmState.dsGoingOffline) _
      Or (m_DtmContext.DtmState = TDtmState.dsOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsGoingOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then
        ' Get channel path
        channelPath = m_DtmContext.SystemTag & "/" & m_DtmContext.DtmParameters.ChannelUUID
      Else
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
        channelPath = String.Empty
      End If

    Catch ex As Exception
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
      channelPath = String.Empty
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod(), channelPath)
    End Try
    Return channelPath
  End Function

  ''' <summary>
  ''' Returns True in the same states GetChannelParameters serves, and False with a traced error
  ''' otherwise.
  ''' </summary>
  Public Overridable Function SetChannelParameters(ByVal parameterPath As String, ByVal protocolId As String, ByVal XmlDocument As String) As Boolean Implements Jigfdt.Fdt100.IFdtChannel.SetChannelParameters
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      If (m_DtmContext.DtmState = TDtmState.dsRunning) _
      Or (m_DtmContext.DtmState = TDtmState.dsConfigured) _
      Or (m_DtmContext.DtmState = TDtmState.dsGoingOffline) _
      Or (m_DtmContext.DtmState = TDtmState.dsOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsGoingOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then
        SetChannelParameters = True
      Else
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
        SetChannelParameters = False
      End If

    Catch ex As Exception
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
      SetChannelParameters = False
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod(), SetChannelParameters)
    End Try
  End Function
#End Region

#Region " IFdtChannelSubTopology"
  ''' <summary>
  ''' Records the child in the single slot and overwrites any earlier tag without checking;
  ''' ValidateAddChild is where a second child is refused.
  ''' </summary>
  Public Overridable Sub OnAddChild(ByVal childsystemTag As String) Implements Jigfdt.Fdt100.IFdtChannelSubTopology.OnAddChild
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      If (m_DtmContext.DtmState = TDtmState.dsRunning) Or _
      (m_DtmContext.DtmState = TDtmState.dsConfigured) Or _
      (m_DtmContext.DtmState = TDtmState.dsGoingOffline) Or _
      (m_DtmContext.DtmState = TDtmState.dsOnline) Or _
      (m_DtmContext.DtmState = TDtmState.dsGoingOnline) Or _
      (m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then

        m_ChildSystemTag = childsystemTag

      Else
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
      End If

    Catch ex As Exception
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod())
    End Try
  End Sub

  ''' <summary>
  ''' Empties the slot whatever tag is passed, so the next ValidateAddChild succeeds and the next
  ''' Save writes the default tag.
  ''' </summary>
  Public Overridable Sub OnRemoveChild(ByVal childsystemTag As String) Implements Jigfdt.Fdt100.IFdtChannelSubTopology.OnRemoveChild
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      If (m_DtmContext.DtmState = TDtmState.dsRunning) Or _
      (m_DtmContext.DtmState = TDtmState.dsConfigured) Or _
      (m_DtmContext.DtmState = TDtmState.dsGoingOffline) Or _
      (m_DtmContext.DtmState = TDtmState.dsOnline) Or _
      (m_DtmContext.DtmState = TDtmState.dsGoingOnline) Or _
      (m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then

        m_ChildSystemTag = ""

      Else
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
      End If

    Catch ex As Exception
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod())
    End Try
  End Sub

  ''' <summary>
  ''' Scan requests are refused outright, with no state check and no trace.
  ''' </summary>
  Public Overridable Function ScanRequest(ByVal invokeId As String) As Boolean Implements Jigfdt.Fdt100.IFdtChannelSubTopology.ScanRequest
    Return False
  End Function

  ''' <summary>
  ''' Allows one child at most: True only while no tag is held, for example after construction,
  ''' after OnRemoveChild, or after a Load whose stored tag was the default.
  ''' </summary>
  Public Overridable Function ValidateAddChild(ByVal childsystemTag As String) As Boolean Implements Jigfdt.Fdt100.IFdtChannelSubTopology.ValidateAddChild
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      If (m_DtmContext.DtmState = TDtmState.dsRunning) Or _
      (m_DtmContext.DtmState = TDtmState.dsConfigured) Or _
      (m_DtmContext.DtmState = TDtmState.dsGoingOffline) Or _
      (m_DtmContext.DtmState = TDtmState.dsOnline) Or _
      (m_DtmContext.DtmState = TDtmState.dsGoingOnline) Or _
      (m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then

        If m_ChildSystemTag = "" Then
          Return True
        Else
          Return False
        End If

      Else
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
        Return False
      End If

    Catch ex As Exception
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
      Return False
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod, ValidateAddChild)
    End Try
  End Function

  ''' <summary>
  ''' True only when the tag passed equals the stored one; any other tag, including any tag while
  ''' the slot is empty, is refused.
  ''' </summary>
  Public Overridable Function ValidateRemoveChild(ByVal childsystemTag As String) As Boolean Implements Jigfdt.Fdt100.IFdtChannelSubTopology.ValidateRemoveChild
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      If (m_DtmContext.DtmState = TDtmState.dsRunning) Or _
      (m_DtmContext.DtmState = TDtmState.dsConfigured) Or _
      (m_DtmContext.DtmState = TDtmState.dsGoingOffline) Or _
      (m_DtmContext.DtmState = TDtmState.dsOnline) Or _
      (m_DtmContext.DtmState = TDtmState.dsGoingOnline) Or _
      (m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then

        If m_ChildSystemTag = childsystemTag Then
          Return True
        Else
          Return False
        End If

      Else
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
        Return False
      End If

    Catch ex As Exception
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
      Return False
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod, ValidateRemoveChild)
    End Try
  End Function
#End Region

#Region " IDtmParameter"
  ''' <summary>
  ''' Served only from dsConfigured onward, later than the channel getters that accept dsRunning.
  ''' The XML comes from the context's DtmParameters object, whose ChannelUUID also forms
  ''' GetChannelPath.
  ''' </summary>
  Public Overridable Function GetParameters(ByVal parameterPath As String) As String Implements Jigfdt.Fdt100.IDtmParameter.GetParameters
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Dim parameters As String = ""
    Try
      If (m_DtmContext.DtmState = TDtmState.dsConfigured) _
      Or (m_DtmContext.DtmState = TDtmState.dsGoingOffline) _
      Or (m_DtmContext.DtmState = TDtmState.dsOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsGoingOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then

        ' Return DTM parameters
        parameters = m_DtmContext.DtmParameters.DtmParametersXml
      Else
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
        parameters = String.Empty
      End If

    Catch ex As Exception
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
      parameters = String.Empty
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod(), parameters)
    End Try
    Return parameters
  End Function

  ''' <summary>
  ''' Same state list as GetParameters: True in those states, and False with a traced error
  ''' otherwise.
  ''' </summary>
  Public Overridable Function SetParameters(ByVal parameterPath As String, ByVal FdtXmlDocument As String) As Boolean Implements Jigfdt.Fdt100.IDtmParameter.SetParameters
    m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
    Try
      If (m_DtmContext.DtmState = TDtmState.dsConfigured) _
      Or (m_DtmContext.DtmState = TDtmState.dsGoingOffline) _
      Or (m_DtmContext.DtmState = TDtmState.dsOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsGoingOnline) _
      Or (m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then

        SetParameters = True
      Else
        m_DtmContext.Tracer.TraceError(MethodInfo.GetCurrentMethod, "Call of method does not fit to FDT state.", True)
        SetParameters = False
      End If

    Catch ex As Exception
      m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)
      SetParameters = False
    Finally
      m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod(), SetParameters)
    End Try
  End Function
#End Region

  ''' <summary>
  ''' Shared holder of the DTM state, tracer, communication settings and XML sources; it is set once
  ''' in the constructor, and nearly every method reads it first.
  ''' </summary>
  Private m_DtmContext As CDtmContext
  ''' <summary>
  ''' Built in the constructor with this object as its only channel and returned by GetChannels.
  ''' </summary>
  Private m_ChannelCollection As CFdtChannelCollection
  ''' <summary>
  ''' Single child slot shared by the sub-topology methods and persistence; an empty string means no
  ''' child, which is the condition both Save and ValidateAddChild test.
  ''' </summary>
  Private m_ChildSystemTag As String = String.Empty
End Class
