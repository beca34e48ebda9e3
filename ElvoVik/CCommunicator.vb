Option Strict On
Option Explicit On 

Imports System
Imports System.Threading
Imports System.Xml
Imports System.IO
Imports System.Reflection
Imports System.Collections
Imports System.Timers
Imports System.Windows.Forms
Imports System.Runtime
Imports SYSALIXCommDrv
Imports Jigfdt.Fdt100
Imports TorroRo
Imports SYSALIXCommDrv.CGDCComm

''' <summary>
''' Contains the implementation of the communication interface to SYSALIX Adapter
''' </summary>
Public Class CCommunicator

    ''' <summary>
    ''' Locally produced result codes. They travel the same paths as adapter error codes and are
    ''' looked up in Translator the same way.
    ''' </summary>
    Private Const REQUEST_TIMED_OUT As Integer = 100000
    Private Const UNKNOWN_ERROR As Integer = 100001
    Private Const DELAYED_RESP As Integer = 100002

    '*** Private Variables
    Private m_DtmContext As CDtmContext

    '*** Communication object of SYSALIX Adapter
    Private m_SysalixComm As CGDCComm

    '*** Actual used SYSALIX-Adapter
    Private m_AdapterIndex As Integer = 0

    '*** Number of communication retries on communication errors
    Private m_CommRetries As Integer = 3

    '*** The time (in ms) between Coldstart and Warmstart during power up
    Private m_WarmstartDelay As Integer = 5000

    '*** The delay (in ms) to wait for answer from field device in case of DR
    Private m_DRDelay As Integer = 2000

    '*** Callback interface to the DTM
    Private m_DeviceCallbackInterface As IFdtCommunicationEvents

    '*** Tag of the DTM connected to the field device
    Private m_FdtTag As String

    '*** Contains the thread that is started to run the session tasks association
    Private m_DoConnect As Thread

    '*** Data of Connect Request
    Private m_ConnectReqInvokeId As String
    Private m_ConnectReqFieldbusFrame As String

    '*** Contains the thread that is started to run the tasks of Disonnect Request
    Private m_DoDisconnect As Thread

    '*** Data of Disconnect Request
    Private m_DisconnectReqInvokeId As String
    Private m_DisconnectReqFieldbusFrame As String

    '*** Contains queue with transaction Requests
    Private m_TransactionReqQueue As New Queue

    '*** Contains acyclic communication server thread 
    Private m_AcyclicCommThread As Thread

    '*** Running state acyclic communication server thread
    Private m_AcyclicCommThreadRunning As Boolean = False

    '*** The current active request from the FDT-Container
    Private m_ActualRequest As CHARTDataExchangeRequest

    '*** A buffer for the complete response buffer from a 'Read-Cmd0 or 3 multiple reads'
    Private m_RequestData() As Byte

    '*** A flag to indicate a response from SYSALIX Adapter
    Private m_ResponseReceived As Boolean

    '*** The response value for the next process cycle
    Private m_ResponseValue As AcyclicResponseEventArgs

    '*** Flag to indicate that we DR handling running on request from device
    Private m_WaitForDelayedResponse As Boolean = False

    '*** The object to handle a delayed response sequence
    Private m_DelayedRespReq As CGDCDataExchangeRequest

    ''' <summary>
    ''' Field initialisers run in declaration order, so the timer takes the 5000 ms from
    ''' m_WarmstartDelay above. It is not started here; the first start is at the end of a
    ''' transaction batch.
    ''' </summary>
    Private m_WarmstartTmr As New System.Timers.Timer(m_WarmstartDelay)

    Private m_LockObj As New Object

#Region "Public interface"

    ''' <summary>Used to initialise a new instance of the class CCommunicator</summary>
    ''' <param name="a_DtmContext">The DTM context object</param>
    Public Sub New(ByVal a_DtmContext As CDtmContext)
        m_DtmContext = a_DtmContext

        '*** Create a new SYSALIXComm object
        m_SysalixComm = New CGDCComm

        '*** Get the available adapters
        UpdateAdapterInfo()

        '*** Add event handler for AcyclicResponse event
        AddHandler m_SysalixComm.AcyclicResponse, AddressOf OnAcyclicResponse

        AddHandler m_WarmstartTmr.Elapsed, AddressOf OnTimerElapsed
    End Sub

    ''' <summary>Tries to initialize the SYSALIX Adapter using the AdapterInfo of the actual used adapter</summary>
    ''' <returns>True by success, else False</returns>
    Public Function SetCommunication() As Boolean
        ' Return assigns the function-name variable before Finally runs, so the monitor call
        ' below sees the value actually returned.
        Dim strMsg As String = ""
        Try

            '*** Is at least one SYSALIX Adapter connected to PC ?
            If m_DtmContext.Communication.AdapterInfo IsNot Nothing Then

                '*** Yes. Now try to initialize ...
                Dim intResult As Integer = m_SysalixComm.InitializeAdapter(m_SysalixComm.AdapterInfo(m_AdapterIndex))
                ' 0 means success. Any other code is traced with its Translator text and False
                ' is returned without a message box.
                If intResult = 0 Then

                    '*** Initializing adapter successfull done
                    Return True
                Else

                    '*** Error initializing adapter
                    strMsg = "Error initializing SYSALIX-Adapter. Error Code = " & intResult.ToString & _
                             vbNewLine & m_DtmContext.Translator.GetEntry(intResult.ToString)
                    m_DtmContext.Tracer.TraceError(MethodBase.GetCurrentMethod, strMsg, True)
                    Return False
                End If
            Else
                '*** No SYSALIX Adapter connected to PC. So we cannot communicate with any devices!
                SetCommunication = False
                ' Only this branch shows a message box; initialisation errors and exceptions
                ' are only traced.
                strMsg = "Unable to set communication. No SYSALIX Adapter connected!"
                m_DtmContext.Tracer.TraceError(MethodBase.GetCurrentMethod, strMsg, False)

                '*** Display information about the error
                m_DtmContext.ShowMessage(strMsg, "Set communication failed", _
                                         MessageBoxButtons.OK, MessageBoxIcon.Error, _
                                         MessageBoxDefaultButton.Button1)

            End If

        Catch ex As Exception

            SetCommunication = False
            strMsg = "Exception occured" & vbNewLine & _
                     "Source:  " & ex.Source & vbNewLine & _
                     "Message: " & ex.Message

            '*** Trace the exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod, ex, True)

        Finally

            '*** Monitor the Call of this FDT function
            If Not m_DtmContext.MonitorCtrl Is Nothing Then _
                m_DtmContext.MonitorCtrl.MonitorFDTCall("SetCommunication()", SetCommunication, strMsg)

        End Try
    End Function

    ''' <summary>When this method is called the FDT frame has performed the following operations to close existing connections</summary>
    Public Function ReleaseCommunication() As Boolean
        Dim strMsg As String = ""
        Try
            '*** Release the used SYSALIX adapter
            m_SysalixComm.UninitializeAdapter()
            ' Exceptions here are not traced, only reported to the monitor with False.
            Return True

        Catch ex As Exception
            ReleaseCommunication = False
            strMsg = "Exception occured" & vbNewLine & _
                     "Source:  " & ex.Source & vbNewLine & _
                     "Message: " & ex.Message

        Finally
            '*** Monitor the Call of this FDT function
            If Not m_DtmContext.MonitorCtrl Is Nothing Then _
                m_DtmContext.MonitorCtrl.MonitorFDTCall("ReleaseCommunication()", _
                                                         ReleaseCommunication, strMsg)

        End Try
    End Function

    ''' <summary>FDT specific - Send the PreparedToRelease event</summary>
    Public Function PrepareToReleaseCommunication() As Boolean
        Dim strMsg As String = ""
        Try

            '*** Send the PreparedToRelease event
            m_DtmContext.FdtContainer.OnPreparedToReleaseCommunication(m_DtmContext.SystemTag)

            '*** Disconnect the callback interface
            m_DeviceCallbackInterface = Nothing

            PrepareToReleaseCommunication = True

        Catch ex As Exception
            PrepareToReleaseCommunication = False
            strMsg = "Exception occured" & vbNewLine & _
                     "Source:  " & ex.Source & vbNewLine & _
                     "Message: " & ex.Message

            '*** Trace the exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod, ex, True)

        Finally
            '*** Monitor the Call of this FDT function
            If Not m_DtmContext.MonitorCtrl Is Nothing Then
                m_DtmContext.MonitorCtrl.MonitorFDTCall("PrepareToReleaseCommunication()", _
                                                         PrepareToReleaseCommunication, strMsg)

                '*** Monitor the Raisen Event of this FDT function
                If PrepareToReleaseCommunication = True Then
                    ' The raised event is reported to the monitor only when the call
                    ' succeeded.
                    strMsg = "System Tag = " & m_DtmContext.SystemTag
                    m_DtmContext.MonitorCtrl.MonitorFDTCall("OnPreparedToReleaseCommunication()", True, strMsg)
                End If

            End If
        End Try
    End Function

    ''' <summary>Creates as an asynchronous operation the association to a session of communication to query a block of data to a device</summary>
    ''' <param name="callBack">Interface to send back a response</param>
    ''' <param name="invokeId">Identifier of the request</param>
    ''' <param name="protocolId">Genuine protocol of the field device</param>
    ''' <param name="fieldbusFrame">Request telegram</param>
    ''' <returns>True by success, else False</returns>
    Public Function ConnectRequest(ByVal callBack As IFdtCommunicationEvents, _
                                   ByVal invokeId As String, _
                                   ByVal protocolId As String, _
                                   ByVal fieldbusFrame As String) As Boolean
        Dim strMsg As String = ""
        Try

            '*** Inform the attached HART device about the FDT interface that the DTM is connected to
            m_DeviceCallbackInterface = callBack

            '*** Save the parameters and start an async process to do the request
            m_ConnectReqInvokeId = invokeId
            ' The worker thread reads the invoke id and frame from these fields, not from
            ' parameters, so they must be set before Start.
            m_ConnectReqFieldbusFrame = fieldbusFrame

            '*** Delegate the connect request
            m_DoConnect = New Thread(AddressOf Me.DoConnectRequest)
            m_DoConnect.Name = "DoConnectRequest"

            '*** Start the thread
            m_DoConnect.Start()

            strMsg = "InvokeId = " & invokeId & vbNewLine & _
                     "ProtocolId = " & protocolId & vbNewLine & _
                     "Fieldbusframe: " & vbNewLine & fieldbusFrame
            ' True only means the thread was started; the result reaches the container later
            ' through OnConnectResponse.
            Return True

        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod, ex, True)

            strMsg = "Exception occured" & vbNewLine & _
                     "Source:  " & ex.Source & vbNewLine & _
                     "Message: " & ex.Message
            Return False

        Finally

            '*** Monitor the Call of this FDT function
            If Not m_DtmContext.MonitorCtrl Is Nothing Then

                '*** Monitor the FDT call
                m_DtmContext.MonitorCtrl.MonitorFDTCall("ConnectRequest()", ConnectRequest, strMsg)
            End If
        End Try
    End Function

    ''' <summary>Create as an asynchronous operation the disassociation from a session of communication</summary>
    ''' <param name="invokeId">Identifier of the request</param>
    ''' <param name="fieldbusFrame">Request telegram</param>
    ''' <returns>True by success, else False</returns>
    Public Function DisconnectRequest(ByVal invokeId As String, _
                                      ByVal fieldbusFrame As String) As Boolean
        Dim strMsg As String = ""
        Try

            '*** Save the parameters and start an async process to do the request
            m_DisconnectReqInvokeId = invokeId
            ' The worker thread reads these fields, so they must be set before Start.
            m_DisconnectReqFieldbusFrame = fieldbusFrame

            '*** Delegate the connect request
            m_DoDisconnect = New Thread(AddressOf Me.DoDisconnectRequest)
            m_DoDisconnect.Name = "DoDisconnectRequest"

            '*** Start the thread
            m_DoDisconnect.Start()

            strMsg = "InvokeId = " & invokeId & vbNewLine & _
                     "Fieldbusframe: " & vbNewLine & fieldbusFrame
            Return True

        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod, ex, True)

            strMsg = "Exception occured" & vbNewLine & _
                     "Source:  " & ex.Source & vbNewLine & _
                     "Message: " & ex.Message
            Return False

        Finally

            '*** Monitor the Call of this FDT function
            If Not m_DtmContext.MonitorCtrl Is Nothing Then

                '*** Monitor the FDT call
                m_DtmContext.MonitorCtrl.MonitorFDTCall("DisonnectRequest()", DisconnectRequest, strMsg)
            End If
        End Try
    End Function

    ''' <summary>Creates as an asynchronous operation a communication to a device ("Transparent commands").</summary>
    ''' <param name="invokeId">Identifier of the request</param>
    ''' <param name="fieldbusFrame">Request telegram</param>
    ''' <returns>True by success, else False</returns>
    Public Function TransactionRequest(ByVal invokeId As String, _
                                       ByVal fieldbusFrame As String) As Boolean
        Dim strMsg As String = ""
        Dim request As CHARTDataExchangeRequest = Nothing
        Try

            '*** Get a new transaction request
            request = New CHARTDataExchangeRequest(m_DtmContext, invokeId, fieldbusFrame)

            '*** Remember it our request queue
            SyncLock m_TransactionReqQueue
                m_TransactionReqQueue.Enqueue(request)

                ' The request is queued before the running flag is checked, so a server loop still
                ' running picks it up. A new thread is started only while the flag is False; the flag
                ' is set here, before the start, so a request right behind this one starts no second
                ' server. AcyclicTransactionServer clears it under the same lock as it finds the
                ' queue empty, so no request is left behind in between.
                If Not m_AcyclicCommThreadRunning Then
                    m_AcyclicCommThreadRunning = True

                    '*** ... and if not, start an acyclic communication thread
                    m_AcyclicCommThread = New Thread(AddressOf Me.AcyclicTransactionServer)
                    m_AcyclicCommThread.Name = "Acyclic communication thread"

                    '*** Start the thread
                    m_AcyclicCommThread.Start()
                End If
            End SyncLock

            Return True

        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod, ex, True)

            strMsg = "Exception occured" & vbNewLine & _
                     "Source:  " & ex.Source & vbNewLine & _
                     "Message: " & ex.Message
            Return False

        Finally

            '*** Monitor the Call of this FDT function
            If Not m_DtmContext.MonitorCtrl Is Nothing Then

                '*** Monitor the FDT call
                m_DtmContext.MonitorCtrl.MonitorHARTReq(request, TransactionRequest, strMsg)
            End If
        End Try
    End Function

    ''' <summary>A structure to hold the Diagnosis Information of the SYSALIX Adapter</summary>
    Public Structure TAdapterDiagnosis
        Public AdapterInformation As TAdapterInfo
        Public ConnectionStatus As TConnectionStatus
        Public CommunicationStatus As TCommunicationStatus
        Public AdapterFirmwareVersion As String
    End Structure

    ''' <summary>Get the diagnosis information of the SYSALIX Adapter</summary>
    ''' <returns>A structure with the requested informations</returns>
    Public Function GetAdapterDiagnosis() As TAdapterDiagnosis
        Try
            ' If any query throws, the exception is traced and the function returns a default
            ' TAdapterDiagnosis with all fields empty.
            Dim AdapterDiagnosis As TAdapterDiagnosis

            AdapterDiagnosis.ConnectionStatus = m_SysalixComm.GetConnectionStatus
            AdapterDiagnosis.CommunicationStatus = m_SysalixComm.GetCommunicationStatus
            AdapterDiagnosis.AdapterFirmwareVersion = m_SysalixComm.GetAdapterFirmwareVersion
            AdapterDiagnosis.AdapterInformation = m_SysalixComm.AdapterInfo(m_AdapterIndex)
            Return AdapterDiagnosis

        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod, ex, True)
        End Try
    End Function

    ''' <summary>Update the available SYSALIX adapter infos</summary>
    ''' <remarks>
    ''' When other SYSALIX adapters are connected to the PC this infos will give us the possibility to
    ''' detect this and try to start communication to these adapters
    ''' </remarks>
    Public Sub UpdateAdapterInfo()
        m_SysalixComm.UpdateConnectedAdapterInfos()
    End Sub

#End Region

#Region "Private Functions"

    ''' <summary>This work will done in a separate thread</summary>
    Private Sub DoConnectRequest()
        ' Runs on the thread started by ConnectRequest. The success, error and exception paths
        ' each send one OnConnectResponse, with the connect response or a communication error
        ' telegram.
        Dim blnResult As Boolean = True
        Dim strMsg As String = ""
        Dim blnFDTMonCall As Boolean = False
        Try
            '*** Get the requested data from the fieldbusFrame
            Dim xmlConnectReqXmlDoc As XmlDocument = New XmlDocument()
            ' No external resources referenced by the frame are resolved while it is parsed.
            xmlConnectReqXmlDoc.XmlResolver = Nothing
            xmlConnectReqXmlDoc.LoadXml(m_ConnectReqFieldbusFrame)
            Dim xmlConnectReqNode As XmlNodeList = xmlConnectReqXmlDoc.GetElementsByTagName("ConnectRequest")
            ' Takes fdt:tag from the first ConnectRequest element. Without such an element or
            ' attribute this throws, and the Catch sends the "Unknown error" reply with
            ' m_FdtTag still holding its previous value.
            m_FdtTag = xmlConnectReqNode(0).Attributes.GetNamedItem("fdt:tag").Value

            Dim intResult As Integer = m_SysalixComm.ConnectAdapter

            If intResult = 0 Then

                '*** Get the ConnectResponse from the field device.
                Dim connectResp As CHARTConnectResponse = New CHARTConnectResponse(m_DtmContext)
                Dim strConnectResp As String = connectResp.GetHARTConnectResponse(m_ConnectReqFieldbusFrame)

                '*** Inform the device manager (container for DTMs) about the online state
                m_DtmContext.FdtContainer.OnOnlineStateChanged(m_DtmContext.SystemTag, True)

                '*** Successfully done
                m_DtmContext.SetDtmState(TDtmState.dsOnline)
                blnResult = True

                strMsg = "InvokeId = " & m_ConnectReqInvokeId & vbNewLine & _
                         "Fieldbusframe: " & vbNewLine & strConnectResp

                If Not m_DtmContext.MonitorCtrl Is Nothing Then
                    ' Set once OnConnectResponse has been monitored here; Finally also runs
                    ' after the Exit Sub below and would otherwise log it twice.
                    blnFDTMonCall = True

                    '*** Monitor this fdt call
                    m_DtmContext.MonitorCtrl.MonitorFDTCall("OnConnectResponse()", blnResult, strMsg)
                End If

                m_DeviceCallbackInterface.OnConnectResponse(m_ConnectReqInvokeId, strConnectResp)

                '*** Exit this subroutine
                Exit Sub

            Else
                'SYSALIXComm returned an error: Return a communication error.
                Dim strErrReason As String = "Error code = " & intResult.ToString & _
                                             "(" & m_DtmContext.Translator.GetEntry(intResult.ToString) & ")"
                Dim commErr As CCommunicationError = New CCommunicationError(m_DtmContext)
                Dim strFdtCommErr As String = commErr.GetCommError(m_FdtTag, TFdtCommunicationError.dtmSpecific, strErrReason)

                '*** Send the error response
                m_DeviceCallbackInterface.OnConnectResponse(m_ConnectReqInvokeId, strFdtCommErr)
                blnResult = False

                strMsg = "InvokeId = " & m_ConnectReqInvokeId & vbNewLine & _
                         "Fieldbusframe: " & vbNewLine & strFdtCommErr

                '*** Trace the error
                m_DtmContext.Tracer.TraceError(MethodBase.GetCurrentMethod, strErrReason, True)
            End If

        Catch ex As Exception
            'SYSALIXComm returned an exception
            Dim commErr As CCommunicationError = New CCommunicationError(m_DtmContext)
            Dim strFdtCommErr As String = commErr.GetCommError(m_FdtTag, TFdtCommunicationError.dtmSpecific, "Unknown error")

            '*** Send the error response
            m_DeviceCallbackInterface.OnConnectResponse(m_ConnectReqInvokeId, strFdtCommErr)

            '*** Trace the exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod, ex, True)
            blnResult = False

            strMsg = "Exception occured" & vbNewLine & _
                     "Source:  " & ex.Source & vbNewLine & _
                     "Message: " & ex.Message

        Finally
            '*** Monitor the Call of this FDT function
            If Not m_DtmContext.MonitorCtrl Is Nothing And Not blnFDTMonCall Then
                m_DtmContext.MonitorCtrl.MonitorFDTCall("OnConnectResponse()", blnResult, strMsg)

            End If
        End Try
    End Sub

    ''' <summary>To be started in a own thread</summary>
    Private Sub DoDisconnectRequest()
        Dim blnResult As Boolean = True
        Dim strMsg As String = ""
        ' The warm start goes out while the adapter is still connected, before
        ' DisconnectAdapter; its result is not checked.
        Try
            '*** Perform a WarmStart
            PerformWarmStart()

            Dim strDiscRespTelegram As String
            Dim intResult As Integer

            '*** Read the response telegram
            Dim disconnRespFile As StreamReader = New StreamReader(m_DtmContext.AppPath & "\" & _
                            "XMLData\HARTDisconnectResponse.xml")
            ' The disconnect reply is read from XMLData\HARTDisconnectResponse.xml under
            ' AppPath and sent unchanged on success.
            strDiscRespTelegram = disconnRespFile.ReadToEnd()
            disconnRespFile.Close()

            'All acyclic operations needs to be completed before disconnect is granted
            Do While (m_SysalixComm.AcyclicOperationPending)
            Loop

            intResult = m_SysalixComm.DisconnectAdapter()

            If intResult = 0 Then
                m_DeviceCallbackInterface.OnDisconnectResponse(m_DisconnectReqInvokeId, strDiscRespTelegram)

                ' Online state and DTM state change only when DisconnectAdapter returns 0.
                m_DtmContext.FdtContainer.OnOnlineStateChanged(m_DtmContext.SystemTag, False)
                m_DtmContext.SetDtmState(TDtmState.dsCommunicationSet)

                blnResult = True

                strMsg = "InvokeId = " & m_DisconnectReqInvokeId & vbNewLine & _
                         "Fieldbusframe: " & vbNewLine & strDiscRespTelegram
            Else
                'SYSALIXComm returned an error: Return a communication error.
                Dim errMsg As String = "CGDCComm.DisconnectAdapter failed. Error code = " & _
                                        intResult.ToString & vbNewLine & _
                                        m_DtmContext.Translator.GetEntry(intResult.ToString)
                Dim commErr As CCommunicationError = New CCommunicationError(m_DtmContext)
                strDiscRespTelegram = commErr.GetCommError(m_FdtTag, TFdtCommunicationError.dtmSpecific, errMsg)

                '*** Send the error response
                m_DeviceCallbackInterface.OnDisconnectResponse(m_DisconnectReqInvokeId, strDiscRespTelegram)

                '*** Trace the error
                m_DtmContext.Tracer.TraceError(MethodBase.GetCurrentMethod, errMsg, True)
                blnResult = False
                strMsg = "InvokeId = " & m_DisconnectReqInvokeId & vbNewLine & _
                         "Fieldbusframe: " & vbNewLine & strDiscRespTelegram
            End If

        Catch ex As Exception
            'SYSALIXComm returned an exception
            Dim commErr As CCommunicationError = New CCommunicationError(m_DtmContext)

            '*** Send the error response, unless the callback interface is already released
            If Not m_DeviceCallbackInterface Is Nothing Then _
                m_DeviceCallbackInterface.OnDisconnectResponse(m_DisconnectReqInvokeId, commErr.GetCommError(m_FdtTag, TFdtCommunicationError.dtmSpecific, "Unknown error"))

            '*** Trace the exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod, ex, True)
            blnResult = False
            strMsg = "Exception occured" & vbNewLine & _
                     "Source:  " & ex.Source & vbNewLine & _
                     "Message: " & ex.Message

        Finally
            '*** Monitor the Call of this FDT function
            If Not m_DtmContext.MonitorCtrl Is Nothing Then
                m_DtmContext.MonitorCtrl.MonitorFDTCall("OnDisconnectResponse()", blnResult, strMsg)
            End If
        End Try
    End Sub

#Region "Functions for the Acyclic communication thread"

    ''' <summary>Reads acyclic requests from the requestQueue and starts the communication to the field device</summary>
    ''' <remarks>This work is done in a separate thread</remarks>
    Private Sub AcyclicTransactionServer()

        Dim intResult As Integer
        Dim strErrorMsg As String = ""
        Dim strResponse As String = ""
        Dim byDataStatus As Integer
        Dim byCodeStatus As Integer
        Dim strData As String = ""

        Dim blnFDTMonCall As Boolean = False

        '*** Inform the thread that it is running
        m_AcyclicCommThreadRunning = True

        '*** No warmstart while requests are processed
        m_WarmstartTmr.Stop()

        ' Requests are answered one at a time in queue order, and each dequeued request gets
        ' one OnTransactionResponse call, with data or an error telegram. The queue's lock is
        ' held while the queue is looked at, and from its last look until the flag is cleared.
        Monitor.Enter(m_TransactionReqQueue)
        Do While m_TransactionReqQueue.Count > 0

            '*** Get the first request in the queue
            m_ActualRequest = CType(m_TransactionReqQueue.Dequeue, CHARTDataExchangeRequest)
            Monitor.Exit(m_TransactionReqQueue)
            ' Command 0 is read through ReadCmd0, 59 is echoed, 128 is a SYSALIX read with retry,
            ' 129 a SYSALIX write and 131 a delayed-response poll. Any other number gets an empty
            ' reply.
            Select Case m_ActualRequest.CommandNo

                Case 0
                    '*** Read command 0
                    intResult = ReadCmd0(strData)
                    If intResult = 0 Then

                        '*** Get the response
                        byDataStatus = 0
                        byCodeStatus = 0
                        blnFDTMonCall = True

                        '*** Convert the response to a HART response telegram
                        strResponse = m_ActualRequest.GetHARTResponse(strData, byCodeStatus, byDataStatus)
                    Else
                        blnFDTMonCall = False
                        strErrorMsg = "Error Code = " & intResult.ToString & " (" & _
                                      m_DtmContext.Translator.GetEntry(intResult.ToString) & ")"

                        ''*** Error response
                        Dim commErr As CCommunicationError = New CCommunicationError(m_DtmContext)
                        strResponse = commErr.GetCommError(m_FdtTag, TFdtCommunicationError.dtmSpecific, strErrorMsg)
                    End If
                ' Command 59 causes no adapter traffic; the request's own CommunicationData is
                ' returned with zero statuses.
                Case 59

                    'This is a WakeUp command.
                    '*** Get the response
                    byDataStatus = 0
                    byCodeStatus = 0
                    blnFDTMonCall = True

                    '*** Convert the response to a HART response telegram
                    strResponse = m_ActualRequest.GetHARTResponse(m_ActualRequest.CommunicationData, byCodeStatus, byDataStatus)

                Case 128

                    '*** Standard SYSALIX read command
                    Dim sysalixReq As CGDCDataExchangeRequest = New CGDCDataExchangeRequest(m_ActualRequest)

                    '*** Clear the response string
                    strData = ""

                    'Some devices on some objects aren't responding but an Acyclic state ...

                    Dim retryCounter As Integer = 0
                    Do While True
                        intResult = PerformSysalixRequest(sysalixReq, strData)

                        If intResult = 0 Then
                            '*** Get the response
                            byDataStatus = 0
                            byCodeStatus = 0
                            blnFDTMonCall = True

                            '*** Convert the response to a HART response telegram
                            strResponse = m_ActualRequest.GetHARTResponse(strData, byCodeStatus, byDataStatus)
                            ' Exit Select leaves both the retry loop and the Select, so the
                            ' error reply after Loop is built only when the retries run out.
                            Exit Select
                        End If

                        ' Only 100108 is retried; every other nonzero code is turned into a
                        ' reply here, and the Select is left without retrying.
                        If intResult <> SysalixEventCode.SYSALIX_ERROR_ADAPTER_NOT_LOGGED_IN Then

                            ' 100208 gives an empty reply with data status 1 instead of a
                            ' communication error telegram.
                            If intResult = SysalixEventCode.SYSALIX_ERROR_ACYCLIC_OPERATION Then

                                '*** Vendor specific error in response code
                                byDataStatus = 1
                                byCodeStatus = 0
                                strData = ""
                                blnFDTMonCall = False

                                '*** Convert the response to a HART response telegram
                                strResponse = m_ActualRequest.GetHARTResponse(strData, byCodeStatus, byDataStatus)

                            ElseIf intResult = 100212 AndAlso m_ResponseValue.Response.controlByte = 136 Then

                                '*** Invalid object data
                                byDataStatus = 0
                                byCodeStatus = 0

                                '*** Convert the response to a HART response telegram
                                strData = GetInvalidObjData(sysalixReq.ObjectNo, sysalixReq.SubNo)
                                blnFDTMonCall = True
                                strResponse = m_ActualRequest.GetHARTResponse(strData, byCodeStatus, byDataStatus)

                            ElseIf intResult = DELAYED_RESP Then

                                '*** The response is not delivered yet.
                                byDataStatus = 13
                                byCodeStatus = 0
                                blnFDTMonCall = True
                                ' The flag and the stored request tie this reply to a later
                                ' command 131. While the flag stays set, PerformSysalixRequest
                                ' also sleeps before each request.
                                m_WaitForDelayedResponse = True
                                m_DelayedRespReq = sysalixReq

                                '*** Convert the response to a HART response telegram
                                strResponse = m_ActualRequest.GetHARTResponse(strData, byCodeStatus, byDataStatus)

                            ElseIf intResult = SysalixEventCode.SYSALIX_WARNING_ERROR_CODE_IN_RESPONSE AndAlso m_ResponseValue.Response.controlByte = 130 Then

                                ' 200212 with control byte 130 gives empty data with data
                                ' status 6.
                                byDataStatus = 6
                                byCodeStatus = 0
                                strData = ""
                                blnFDTMonCall = False

                                '*** Convert the response to a HART response telegram
                                strResponse = m_ActualRequest.GetHARTResponse(strData, byCodeStatus, byDataStatus)
                            Else
                                blnFDTMonCall = False
                                strErrorMsg = "Error Code = " & intResult.ToString & " (" & _
                                            m_DtmContext.Translator.GetEntry(intResult.ToString) & ")"

                                ''*** Error response
                                Dim commError As CCommunicationError = New CCommunicationError(m_DtmContext)
                                strResponse = commError.GetCommError(m_FdtTag, TFdtCommunicationError.dtmSpecific, strErrorMsg)
                            End If
                            Exit Select
                        Else
                            ' The device is asked up to seven times in all: the first try plus
                            ' six retries, each after a 1000 ms pause. A device that keeps
                            ' answering 100108 therefore holds this thread for at least six
                            ' seconds before the error reply after the loop is built.
                            If retryCounter > 5 Then
                                Exit Do
                            End If
                            retryCounter += 1
                            Thread.Sleep(1000)
                        End If
                    Loop

                    ' Reached only when the retries are exhausted, so intResult still holds
                    ' 100108 here.
                    blnFDTMonCall = False
                    strErrorMsg = "Error Code = " & intResult.ToString & " (" & _
                                m_DtmContext.Translator.GetEntry(intResult.ToString) & ")"

                    '*** Error response
                    Dim commErr As CCommunicationError = New CCommunicationError(m_DtmContext)
                    strResponse = commErr.GetCommError(m_FdtTag, TFdtCommunicationError.dtmSpecific, strErrorMsg)

                Case 129

                    '*** Standard SYSALIX write command
                    Dim sysalixReq As CGDCDataExchangeRequest = New CGDCDataExchangeRequest(m_ActualRequest)

                    '*** Clear the response string
                    strData = ""
                    ' Writes go through PerformSysalixBroadcast, so the reply data is an echo of
                    ' the request.
                    intResult = PerformSysalixBroadcast(sysalixReq, strData)
                    If intResult = 0 Then

                        '*** Get the response
                        byDataStatus = 0
                        byCodeStatus = 0
                        blnFDTMonCall = True

                        '*** Convert the response to a HART response telegram
                        strResponse = m_ActualRequest.GetHARTResponse(strData, byCodeStatus, byDataStatus)
                    Else
                        blnFDTMonCall = False
                        strErrorMsg = "Error Code = " & intResult.ToString & " (" & _
                                      m_DtmContext.Translator.GetEntry(intResult.ToString) & ")"
                        ''*** Error response
                        Dim commErr As CCommunicationError = New CCommunicationError(m_DtmContext)
                        strResponse = commErr.GetCommError(m_FdtTag, TFdtCommunicationError.dtmSpecific, strErrorMsg)
                    End If
                Case 131
                    ' While m_WaitForDelayedResponse is still True, no adapter reply has
                    ' arrived since the delayed request, so a fixed placeholder is returned
                    ' with zero statuses.
                    If m_WaitForDelayedResponse = True Then
                        byDataStatus = 0
                        byCodeStatus = 0
                        blnFDTMonCall = True

                        strData = "A00000000000"

                        '*** Convert the response to a HART response telegram
                        strResponse = m_ActualRequest.GetHARTResponse(strData, byCodeStatus, byDataStatus)
                    Else
                        '*** Standard SYSALIX delayd response command
                        byDataStatus = 0
                        byCodeStatus = 0
                        blnFDTMonCall = True
                        'Need the Object and Subnumber to form a response.
                        Dim strObject As String = Hex(m_DelayedRespReq.ObjectNo).PadLeft(4, "0"c)
                        Dim strSubNo As String = Hex(m_DelayedRespReq.SubNo).PadLeft(2, "0"c)
                        Dim strControl As String = Hex(m_ResponseValue.Response.controlByte).PadLeft(2, "0"c)
                        Dim strNoOfBytes As String = Hex(m_ResponseValue.Response.dataCount + 2).PadLeft(2, "0"c)
                        Dim strRespData As String = ByteArrayToHexString(m_ResponseValue.Response.data, m_ResponseValue.Response.dataCount)

                        ' The telegram is 40, object, subindex, 0A, byte count, control byte,
                        ' 00, then data. The count is dataCount + 2, covering the control byte
                        ' and the 00 before the data, so three data bytes give "05".
                        strData = "40" & strObject & strSubNo & "0A" & strNoOfBytes & strControl & "00" & strRespData

                        '*** Convert the response to a HART response telegram
                        strResponse = m_ActualRequest.GetHARTResponse(strData, byCodeStatus, byDataStatus)
                    End If

                Case Else

                    '*** Default. Can not inform where there is an error in the response
                    strData = ""
                    ' No adapter traffic; empty data with data status 50.
                    byDataStatus = 50
                    byCodeStatus = 0
                    blnFDTMonCall = True

                    '*** Convert the response to a HART response telegram
                    strResponse = m_ActualRequest.GetHARTResponse(strData, byCodeStatus, byDataStatus)
            End Select

            If Not m_DtmContext.MonitorCtrl Is Nothing Then
                m_DtmContext.MonitorCtrl.MonitorHARTResp(m_ActualRequest, blnFDTMonCall, strData, byCodeStatus, byDataStatus, strErrorMsg)
            End If

            '****** Send answer to device ..... here the write response value must be sent to the device manager
            m_DeviceCallbackInterface.OnTransactionResponse(m_ActualRequest.InvokeId, strResponse)
            Monitor.Enter(m_TransactionReqQueue)
        Loop

        ' While the adapter reports WaitDelayedResponse, the timer stays stopped and no warm
        ' start follows this batch. Otherwise the warm start comes WarmstartDelay ms after the
        ' last reply, unless a new batch stops the timer first.
        If Not m_SysalixComm.GetCommunicationStatus.WaitDelayedResponse Then m_WarmstartTmr.Start()

        '*** The thead has ended. No more acyclic requests in the queue
        m_AcyclicCommThreadRunning = False
        Monitor.Exit(m_TransactionReqQueue)
    End Sub

#Region "Functions to perform a read/write request"

    ''' <summary>
    ''' Reads command0 from field device. If the device is in acyclic state, multiple reads are used instead
    ''' </summary>
    ''' <param name="a_Cmd0Data">Hex-string with result data of read DiviceVar_with_status (command 0)</param>
    ''' <returns>Error code</returns>
    Private Function ReadCmd0(ByRef a_Cmd0Data As String) As Integer
        ' Six elements, indexes 0 to 5, all filled before the loop.
        Dim readReq(5) As CGDCDataExchangeRequest
        Dim readCmd0Req As CGDCDataExchangeRequest
        Dim acyclicRequestStart, acyclicRequestEnd As DateTime
        Dim retVal As Integer

        Dim strResponse As String = ""
        Dim byData() As Byte

        Try
            'read command 0
            readCmd0Req = New CGDCDataExchangeRequest(CGDCComm.TAcyclicRequestType.STANDARD_REQUEST, 14033, _
            29, 192, 0, "")

            '*** Reset flag for a response from the SYSALIX-Adapter
            m_ResponseReceived = False

            If Not m_DtmContext.MonitorCtrl Is Nothing Then m_DtmContext.MonitorCtrl.MonitorSYSALIXReq(readCmd0Req, True, "")

            ' m_ResponseReceived was cleared before AcyclicRequest is called, so a reply
            ' raised before the wait loop starts is still seen.
            retVal = (m_SysalixComm.AcyclicRequest(readCmd0Req.MessageType, readCmd0Req.ObjectNo, readCmd0Req.SubNo, _
                                                         readCmd0Req.ControlByte, readCmd0Req.NoOfBytes, readCmd0Req.CommunicationData))

            '*** write error ?
            If retVal <> 0 Then
                a_Cmd0Data = ""
                ReadCmd0 = retVal
                If Not m_DtmContext.MonitorCtrl Is Nothing Then m_DtmContext.MonitorCtrl.MonitorSysalixResp(readCmd0Req, False, _
                                                        Nothing, "Error Code = " & retVal.ToString & " (" & _
                                                        m_DtmContext.Translator.GetEntry(retVal.ToString) & ")")
                Exit Function
            End If

            '*** Get actual time
            acyclicRequestStart = DateTime.Now

            '*** Wait for response or timeout
            While Not m_ResponseReceived
                System.Threading.Thread.Sleep(50)
                '*** timed out ?
                acyclicRequestEnd = DateTime.Now
                ' Polls every 50 ms and gives up 5000 ms after AcyclicRequest returned, about
                ' 100 polls.
                If acyclicRequestEnd > acyclicRequestStart.AddMilliseconds(5000) Then
                    a_Cmd0Data = ""
                    ReadCmd0 = REQUEST_TIMED_OUT
                    If Not m_DtmContext.MonitorCtrl Is Nothing Then m_DtmContext.MonitorCtrl.MonitorSysalixResp(readCmd0Req, False, _
                                                        Nothing, "Error Code = " & REQUEST_TIMED_OUT.ToString & " (" & _
                                                        m_DtmContext.Translator.GetEntry(REQUEST_TIMED_OUT.ToString) & ")")
                    Exit Function
                End If
            End While

            'Device will Acyclic before giving a comm response... So wait..
            If m_ResponseValue.Response.error <> SysalixEventCode.SYSALIX_WARNING_ERROR_CODE_IN_RESPONSE And m_ResponseValue.Response.controlByte <> 136 Then
                If m_ResponseValue.Response.error <> 0 Then
                    a_Cmd0Data = ""
                    ReadCmd0 = m_ResponseValue.Response.error
                    If Not m_DtmContext.MonitorCtrl Is Nothing Then m_DtmContext.MonitorCtrl.MonitorSysalixResp(readCmd0Req, False, _
                                                         Nothing, "Error Code = " & m_ResponseValue.Response.error.ToString & " (" & _
                                                        m_DtmContext.Translator.GetEntry(m_ResponseValue.Response.error.ToString) & ")")
                    Exit Function
                Else
                    '*** Device responded to ReadCmd0
                    If Not m_DtmContext.MonitorCtrl Is Nothing Then m_DtmContext.MonitorCtrl.MonitorSysalixResp(readCmd0Req, True, _
                                                             m_ResponseValue.Response, "")
                    'Build response string..R
                    strResponse = strResponse & ByteArrayToHexString(m_ResponseValue.Response.data, m_ResponseValue.Response.dataCount)
                    '*** all done
                    a_Cmd0Data = strResponse
                    Return 0
                End If
            End If

            'Else the Device is in AcyState and will Not answer command0
            'Fall back to a sequence of single reads

            readReq(0) = New CGDCDataExchangeRequest(CGDCComm.TAcyclicRequestType.STANDARD_REQUEST, 14002, _
             33, 192, 0, "")

            readReq(1) = New CGDCDataExchangeRequest(CGDCComm.TAcyclicRequestType.STANDARD_REQUEST, 14000, _
                33, 192, 0, "")

            readReq(2) = New CGDCDataExchangeRequest(CGDCComm.TAcyclicRequestType.STANDARD_REQUEST, 14016, _
             33, 192, 0, "")

            readReq(3) = New CGDCDataExchangeRequest(CGDCComm.TAcyclicRequestType.STANDARD_REQUEST, 14015, _
             33, 192, 0, "")

            readReq(4) = New CGDCDataExchangeRequest(CGDCComm.TAcyclicRequestType.STANDARD_REQUEST, 14014, _
             33, 192, 0, "")

            'Read out objectno 0x7F04
            readReq(5) = New CGDCDataExchangeRequest(CGDCComm.TAcyclicRequestType.STANDARD_REQUEST, 32516, _
                        29, 192, 0, "")

            ' The six reads run in array order and their data is concatenated into one command
            ' 0 string. The first read that fails or times out ends the function with its own
            ' code and empty data.
            For Each req As CGDCDataExchangeRequest In readReq
                '*** Reset flag for a response from the SYSALIX-Adapter
                m_ResponseReceived = False

                If Not m_DtmContext.MonitorCtrl Is Nothing Then m_DtmContext.MonitorCtrl.MonitorSYSALIXReq(req, True, "")

                retVal = (m_SysalixComm.AcyclicRequest(req.MessageType, req.ObjectNo, req.SubNo, _
                                                             req.ControlByte, req.NoOfBytes, req.CommunicationData))

                '*** write error ?
                If retVal <> 0 Then
                    a_Cmd0Data = ""
                    ReadCmd0 = retVal
                    If Not m_DtmContext.MonitorCtrl Is Nothing Then m_DtmContext.MonitorCtrl.MonitorSysalixResp(req, False, _
                                                            Nothing, "Error Code = " & retVal.ToString & " (" & _
                                                            m_DtmContext.Translator.GetEntry(retVal.ToString) & ")")
                    Exit Function
                End If

                '*** Get actual time
                acyclicRequestStart = DateTime.Now

                '*** Wait for response or timeout
                While Not m_ResponseReceived
                    System.Threading.Thread.Sleep(50)
                    '*** timed out ?
                    acyclicRequestEnd = DateTime.Now
                    If acyclicRequestEnd > acyclicRequestStart.AddMilliseconds(5000) Then
                        a_Cmd0Data = ""
                        ReadCmd0 = REQUEST_TIMED_OUT
                        If Not m_DtmContext.MonitorCtrl Is Nothing Then m_DtmContext.MonitorCtrl.MonitorSysalixResp(req, False, _
                                                            Nothing, "Error Code = " & REQUEST_TIMED_OUT.ToString & " (" & _
                                                            m_DtmContext.Translator.GetEntry(REQUEST_TIMED_OUT.ToString) & ")")
                        Exit Function
                    End If
                End While

                '*** Check the response
                If m_ResponseValue.Response.error <> 0 Then
                    a_Cmd0Data = ""
                    ReadCmd0 = m_ResponseValue.Response.error
                    If Not m_DtmContext.MonitorCtrl Is Nothing Then m_DtmContext.MonitorCtrl.MonitorSysalixResp(req, False, _
                                                            Nothing, "Error Code = " & m_ResponseValue.Response.error.ToString & " (" & _
                                                            m_DtmContext.Translator.GetEntry(m_ResponseValue.Response.error.ToString) & ")")
                    Exit Function
                Else
                    '*** Device responded to the request
                    If Not m_DtmContext.MonitorCtrl Is Nothing Then m_DtmContext.MonitorCtrl.MonitorSysalixResp(req, True, _
                                                             m_ResponseValue.Response, "")
                    ' The 0x7F04 read is the only one whose bytes are reordered: its first
                    ' three bytes are used in reverse order. A reply shorter than three bytes
                    ' throws and ends in UNKNOWN_ERROR through the Catch below. All other
                    ' reads are appended as received.
                    If req.ObjectNo <> 32516 Then
                        'Build response string..R
                        strResponse = strResponse & ByteArrayToHexString(m_ResponseValue.Response.data, m_ResponseValue.Response.dataCount)
                    Else
                        'We need to reverse the AdapterInformation.
                        ReDim byData(2)
                        byData(2) = m_ResponseValue.Response.data(0)
                        byData(1) = m_ResponseValue.Response.data(1)
                        byData(0) = m_ResponseValue.Response.data(2)
                        strResponse = strResponse & ByteArrayToHexString(byData, 3)

                    End If
                End If
            Next


            'Build command0 string
            strResponse = strResponse.Insert(0, "FE")
            strResponse = strResponse.Insert(6, NO_OF_REQ_PREAMBLES)
            strResponse = strResponse.Insert(8, UNIV_CMD_REV)
            strResponse = strResponse.Insert(16, "00")


            '*** all done
            a_Cmd0Data = strResponse
            Return 0

        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod, ex, True)
            ReadCmd0 = UNKNOWN_ERROR
            a_Cmd0Data = ""
        End Try
    End Function


    ''' <summary>Performs a request to the SYSALIX Adapter</summary>
    ''' <param name="a_SysalixReq">The AcyclicReques to send to the SYSALIX Adapter</param>
    ''' <param name="a_ResponseTelegram">Hex-string with the SYSALIXRespone to SYSALIXReq</param>
    ''' <returns>Error code</returns>
    Private Function PerformSysalixRequest(ByVal a_SysalixReq As CGDCDataExchangeRequest, _
                                       ByRef a_ResponseTelegram As String) As Integer
        Try
            Dim retVal As Integer
            Dim acyclicRequestStart, acyclicRequestEnd As DateTime
            Dim strControl As String
            Dim strNoOfBytes As String
            Dim strData As String

            '*** Reset flag for a response from the SYSALIX-Adapter
            m_ResponseReceived = False

            ' m_ResponseReceived is cleared before the request is sent, for the same reason as
            ' in ReadCmd0.
            If Not m_DtmContext.MonitorCtrl Is Nothing Then m_DtmContext.MonitorCtrl.MonitorSYSALIXReq(a_SysalixReq, True, "")


            With a_SysalixReq

                'If we are in waiting state, then give a delay so that windows will Thread
                If m_WaitForDelayedResponse Then
                    ' While a delayed response is pending, every request is held back by the
                    ' DRDelay value read through m_DtmContext.Communication.
                    Thread.Sleep(m_DtmContext.Communication.DRDelay)
                    ' OnAcyclicResponse clears the wait flag and sets m_ResponseReceived when
                    ' the delayed reply arrives during the sleep. The flag is cleared again
                    ' here so the wait below holds out for the reply to the request sent next,
                    ' not the delayed one.
                    If m_WaitForDelayedResponse = False Then
                        m_ResponseReceived = False
                    End If
                End If

                '*** do request on SYSALIX Adapter
                retVal = (m_SysalixComm.AcyclicRequest(.MessageType, .ObjectNo, .SubNo, _
                                                           .ControlByte, .NoOfBytes, .CommunicationData))
            End With

            If retVal <> 0 Then
                '*** write error ?
                a_ResponseTelegram = ""
                PerformSysalixRequest = retVal
                If Not m_DtmContext.MonitorCtrl Is Nothing Then m_DtmContext.MonitorCtrl.MonitorSysalixResp(a_SysalixReq, False, _
                                                        Nothing, "Error Code = " & retVal.ToString & " (" & _
                                                        m_DtmContext.Translator.GetEntry(retVal.ToString) & ")")
                Exit Function

            Else
                '*** Get actual time
                acyclicRequestStart = DateTime.Now

                '*** Wait for response or timeout
                While Not m_ResponseReceived
                    System.Threading.Thread.Sleep(50)
                    '*** timed out ?
                    acyclicRequestEnd = DateTime.Now
                    ' Same 5000 ms limit and 50 ms polling as in ReadCmd0.
                    If acyclicRequestEnd > acyclicRequestStart.AddMilliseconds(5000) Then
                        a_ResponseTelegram = ""
                        PerformSysalixRequest = REQUEST_TIMED_OUT
                        If Not m_DtmContext.MonitorCtrl Is Nothing Then m_DtmContext.MonitorCtrl.MonitorSysalixResp(a_SysalixReq, False, _
                                                            Nothing, "Error Code = " & REQUEST_TIMED_OUT.ToString & " (" & _
                                                            m_DtmContext.Translator.GetEntry(REQUEST_TIMED_OUT.ToString) & ")")
                        Exit Function
                    End If
                End While

                '*** write error ?
                If m_ResponseValue.Response.error <> 0 Then
                    ' A nonzero error in the reply becomes the result code, which
                    ' AcyclicTransactionServer matches against 100108, 100208, 100212 and
                    ' 200212.
                    a_ResponseTelegram = ""
                    PerformSysalixRequest = m_ResponseValue.Response.error
                    If Not m_DtmContext.MonitorCtrl Is Nothing Then m_DtmContext.MonitorCtrl.MonitorSysalixResp(a_SysalixReq, False, _
                                                            Nothing, "Error Code = " & m_ResponseValue.Response.error.ToString & " (" & _
                                                            m_DtmContext.Translator.GetEntry(m_ResponseValue.Response.error.ToString) & ")")
                    Exit Function
                Else

                    '*** Device responded to request
                    If Not m_DtmContext.MonitorCtrl Is Nothing Then m_DtmContext.MonitorCtrl.MonitorSysalixResp(a_SysalixReq, True, _
                                                             m_ResponseValue.Response, "")

                    strControl = Hex(m_ResponseValue.Response.controlByte).PadLeft(2, "0"c)
                    strNoOfBytes = Hex(m_ResponseValue.Response.dataCount).PadLeft(2, "0"c)
                    Dim strObject As String = Hex(a_SysalixReq.ObjectNo).PadLeft(4, "0"c)
                    Dim strSubNo As String = Hex(a_SysalixReq.SubNo).PadLeft(2, "0"c)
                    strData = ByteArrayToHexString(m_ResponseValue.Response.data, m_ResponseValue.Response.dataCount)

                    ' Layout is object (4 hex digits), subindex (2), control byte (2), data
                    ' count (2), then data. For example, object 14000, subindex 33, control
                    ' 192 and two data bytes 12h 34h give "36B021C0021234". PadLeft only
                    ' widens, so values above 0xFFFF or 0xFF take more digits and shift
                    ' everything after them.
                    a_ResponseTelegram = strObject & strSubNo & strControl & strNoOfBytes & strData

                    '******* Check if we have a delayed Response
                    If m_ResponseValue.Response.controlByte = 1 Then
                        PerformSysalixRequest = DELAYED_RESP
                    Else
                        '*** Ok, all fine
                        PerformSysalixRequest = 0
                    End If

                    Exit Function
                End If
            End If

        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod, ex, True)
            PerformSysalixRequest = UNKNOWN_ERROR
            a_ResponseTelegram = ""
        End Try
    End Function

    ''' <summary>Performs a write response of a SYSALIX Adapter.</summary>
    ''' <param name="a_SysalixReq">>The AcyclicRequest which holds the data</param>
    ''' <param name="a_ResponseTelegram">The SYSALIXResponse</param>
    ''' <returns>Error code</returns>
    Private Function PerformSysalixBroadcast(ByVal a_SysalixReq As CGDCDataExchangeRequest, _
                                         ByRef a_ResponseTelegram As String) As Integer

        Dim strControl As String
        Dim strNoOfBytes As String
        Dim strObject As String
        Dim strSubNo As String
        Dim retVal As Integer

        Try
            If Not m_DtmContext.MonitorCtrl Is Nothing Then m_DtmContext.MonitorCtrl.MonitorSYSALIXReq(a_SysalixReq, True, "")

            '*** perform a Broadcast (write) to field device
            With a_SysalixReq
                ' A write does not wait on m_ResponseReceived. Completion is taken from
                ' AcyclicOperationPending, polled without a pause and with no time limit.
                retVal = (m_SysalixComm.AcyclicRequest(.MessageType, .ObjectNo, .SubNo, _
                                                   .ControlByte, .NoOfBytes, .CommunicationData))
            End With

            '***Check for errors 
            If retVal <> 0 Then
                '*** write error ?
                PerformSysalixBroadcast = retVal
                If Not m_DtmContext.MonitorCtrl Is Nothing Then m_DtmContext.MonitorCtrl.MonitorSysalixResp(a_SysalixReq, False, _
                                                        Nothing, "Error Code = " & retVal.ToString & " (" & _
                                                        m_DtmContext.Translator.GetEntry(retVal.ToString) & ")")
                Exit Function
            Else
                'Wait until the operation is finished
                Do While m_SysalixComm.AcyclicOperationPending
                Loop

                ' A write has no reply; the monitor shows a broadcast without response data.
                If Not m_DtmContext.MonitorCtrl Is Nothing Then m_DtmContext.MonitorCtrl.MonitorSysalixResp(a_SysalixReq, True, _
                                                         Nothing, "")
                strObject = Hex(a_SysalixReq.ObjectNo).PadLeft(4, "0"c)
                strSubNo = Hex(a_SysalixReq.SubNo).PadLeft(2, "0"c)
                strControl = Hex(a_SysalixReq.ControlByte).PadLeft(2, "0"c)
                strNoOfBytes = Hex(a_SysalixReq.NoOfBytes).PadLeft(2, "0"c)

                ' The reply echoes the request's own object, subindex, control byte and byte
                ' count, not data from the device. Object 32768, subindex 0, control 3 and
                ' count 0 give "8000000300".
                a_ResponseTelegram = strObject & strSubNo & strControl & strNoOfBytes

                PerformSysalixBroadcast = 0
                Exit Function
            End If
        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod, ex, True)
            PerformSysalixBroadcast = UNKNOWN_ERROR
        End Try
    End Function

    ''' <summary>Make a warmstart of the connected field device</summary>
    Private Function PerformWarmStart() As Integer
        Dim retVal As Integer
        Dim acyclicRequestStart, acyclicRequestEnd As DateTime

        Try
            ' Stopping here keeps the timer from starting another warm start while this one
            ' waits, also when called from DoDisconnectRequest.
            m_WarmstartTmr.Stop()
            '*** Send a write warmstart to SYSALIX Adapter
            Dim warmStartReq As CGDCDataExchangeRequest

            warmStartReq = New CGDCDataExchangeRequest(CGDCComm.TAcyclicRequestType.BROADCAST, _
                                                        32768, 0, 3, 0, Nothing)


            retVal = (m_SysalixComm.AcyclicRequest(warmStartReq.MessageType, warmStartReq.ObjectNo, warmStartReq.SubNo, _
                                                         warmStartReq.ControlByte, warmStartReq.NoOfBytes, warmStartReq.CommunicationData))
            If retVal <> 0 Then
                '*** write error ?
                PerformWarmStart = retVal
                If Not m_DtmContext.MonitorCtrl Is Nothing Then m_DtmContext.MonitorCtrl.MonitorSysalixWarmstart(False)
                Exit Function
            Else
                'Wait for response or timeout
                acyclicRequestStart = DateTime.Now
                ' No reply is awaited; completion is taken from AcyclicOperationPending,
                ' polled without a pause for up to 5000 ms.
                While m_SysalixComm.AcyclicOperationPending
                    acyclicRequestEnd = DateTime.Now
                    If acyclicRequestEnd > acyclicRequestStart.AddMilliseconds(5000) Then
                        PerformWarmStart = REQUEST_TIMED_OUT
                        If Not m_DtmContext.MonitorCtrl Is Nothing Then m_DtmContext.MonitorCtrl.MonitorSysalixWarmstart(False)
                        Exit Function
                    End If
                End While

                If Not m_DtmContext.MonitorCtrl Is Nothing Then m_DtmContext.MonitorCtrl.MonitorSysalixWarmstart(True)

                PerformWarmStart = 0
                Exit Function
            End If

        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod, ex, True)
            PerformWarmStart = UNKNOWN_ERROR
            If Not m_DtmContext.MonitorCtrl Is Nothing Then m_DtmContext.MonitorCtrl.MonitorSysalixWarmstart(False)
        End Try
    End Function

    ''' <summary>Create a telegram for invalid object data</summary>
    ''' <param name="a_ObjNo">The object number of the request</param>
    ''' <param name="a_SubNo">The subindex of the request</param>
    ''' <returns>Response telegram with invalid object data</returns>
    Private Function GetInvalidObjData(ByVal a_ObjNo As Integer, ByVal a_SubNo As Integer) As String
        ' The object (4 hex digits) and subindex (2) are followed by "8800", 10 characters in
        ' all. Object 14000 with subindex 33 gives "36B0218800", subindex 5 "36B0058800".
        ' Longer results are not shortened.
        GetInvalidObjData = Hex(a_ObjNo).PadLeft(4, "0"c) & Hex(a_SubNo).PadLeft(2, "0"c) & "8800"
        While GetInvalidObjData.Length < 10
            GetInvalidObjData = "0" + GetInvalidObjData
        End While
    End Function

#End Region

#End Region

#End Region

#Region "Public communication properties"

    ''' <summary>The index of the actually used SYSALIX-Adapter to connect the HART device</summary>
    Public Property AdapterIndex() As Integer
        Get
            Return m_AdapterIndex
        End Get
        Set(ByVal value As Integer)
            If Not m_SysalixComm.AdapterInfo Is Nothing Then

                '*** Set the new index only, if it is in range
                If value <= (m_SysalixComm.AdapterInfo.Length - 1) Then
                    m_AdapterIndex = value
                End If
            End If
        End Set
    End Property

    ''' <summary>Get an array with the actually connected SYSALIX adapters (infos)</summary>
    Public ReadOnly Property AdapterInfo() As TAdapterInfo()
        Get
            Return m_SysalixComm.AdapterInfo
        End Get
    End Property

    ''' <summary>The number of repetitions after a communication error</summary>
    Public Property CommunicationRetries() As Integer
        Get
            Return m_CommRetries
        End Get
        Set(ByVal value As Integer)
            ' Also passed on to CGDCComm.AcyclicRetries. The 100108 retry loop in
            ' AcyclicTransactionServer keeps its own fixed count.
            m_CommRetries = value

            '*** Also set the retries at the SYSALIX Adapter communication interface
            m_SysalixComm.AcyclicRetries = value
        End Set
    End Property

    ''' <summary>The time (in ms) between Coldstart and Warmstart during power up</summary>
    Public Property WarmstartDelay() As Integer
        Get
            Return m_WarmstartDelay
        End Get
        Set(ByVal value As Integer)
            m_WarmstartDelay = value
            ' A running System.Timers.Timer restarts its count when Interval changes, and zero
            ' or negative values throw ArgumentException.
            m_WarmstartTmr.Interval = m_WarmstartDelay
        End Set
    End Property

    ''' <summary>The time (in ms) to wait before trying to poll delayed response</summary>
    Public Property DRDelay() As Integer
        Get
            Return m_DRDelay
        End Get
        Set(ByVal value As Integer)
            ' Only stored here; PerformSysalixRequest takes its delay from
            ' m_DtmContext.Communication.DRDelay.
            m_DRDelay = value
        End Set
    End Property

#End Region

#Region "Event handler for SYSALIX Adapter communication"

    ''' <summary>
    ''' Handle an response from the SYSALIX-Adapter
    ''' </summary>
    ''' <param name="sender">who raise this event</param>
    ''' <param name="e">the response for the next process cycle</param>
    Public Sub OnAcyclicResponse(ByVal sender As Object, ByVal e As CGDCComm.AcyclicResponseEventArgs)

        m_DtmContext.Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
        ' Any adapter reply ends the delayed-response wait: both branches store the reply and
        ' set m_ResponseReceived, and the second also clears m_WaitForDelayedResponse. The
        ' wait loops in ReadCmd0 and PerformSysalixRequest depend on this handler to set the flag.
        Try
            '*** Flag a response from the SYSALIX-Adapter
            If m_WaitForDelayedResponse = False Then
                m_ResponseReceived = True
                m_ResponseValue = e
            Else
                m_WaitForDelayedResponse = False
                m_ResponseReceived = True
                m_ResponseValue = e
            End If

        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodInfo.GetCurrentMethod, ex, True)

        Finally
            m_DtmContext.Tracer.LeaveMethod(MethodInfo.GetCurrentMethod, Nothing)

        End Try
    End Sub
#End Region

    Public Sub OnTimerElapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        ' Stopping first makes the timer fire once per Start even though it would otherwise
        ' repeat. The handler runs on a thread-pool thread, not the UI thread, and the warm
        ' start is skipped when the adapter is not logged in.
        m_WarmstartTmr.Stop()

        If m_SysalixComm.GetConnectionStatus().AdapterLoggedIn = True Then PerformWarmStart()

    End Sub

End Class
