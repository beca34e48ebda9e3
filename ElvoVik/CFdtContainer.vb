' Wraps a container reference supplied from outside and forwards container, DTM event, dialog and
' ActiveX calls to it unchanged. Each member checks that the stored reference is set, casts it to
' the interface it needs and calls the same member on it. Any exception goes to the tracer of the
' shared context, and if that call returns, the caller gets a default value: Nothing, False or an
' empty string. The three data set methods also require the context's DTM state to be one of five
' listed states before they forward. Both fields are set only in the constructor, so every later
' call depends on what was passed there.
Imports System.Reflection
Imports Jigfdt.Fdt100

Public Class CFdtContainer
    Implements IFdtContainer
    Implements IDtmEvents
    Implements IFdtDialog
    Implements IFdtActiveX

    ''' <summary>
    ''' Message for calls made while the wrapped reference is Nothing; every forwarding member
    ''' throws it before touching the reference.
    ''' </summary>
    Private Const FDT_CONTAINER_REF_NOT_SET As String = "FDT Container reference is not set!"
    ''' <summary>
    ''' Message thrown by the three data set methods when the context's DtmState is outside their
    ''' allowed set.
    ''' </summary>
    Private Const INVALID_FDT_CALL As String = "FDT call doesn't match FDT State"

    ''' <summary>
    ''' Target of all forwarding. It is typed as IFdtContainer but cast to IDtmEvents, IFdtDialog or
    ''' IFdtActiveX on each call, so the object must implement whichever interface is used, or CType
    ''' throws InvalidCastException into that member's catch.
    ''' </summary>
    Private m_FdtContainer As IFdtContainer
    ''' <summary>
    ''' Supplies DtmState for the data set checks and the Tracer used in every catch block.
    ''' </summary>
    Private m_DtmContext As CDtmContext

    ''' <summary>
    ''' Stores both arguments exactly as given, with no null check. A Nothing container is only
    ''' noticed later, when a forwarding member is called.
    ''' </summary>
    Public Sub New(ByVal a_DtmContext As CDtmContext, ByVal a_IFdtContainer As IFdtContainer)
        Try
            m_FdtContainer = a_IFdtContainer
            m_DtmContext = a_DtmContext
        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod(), ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the data set methods, this forwards in any DTM state.
    ''' </summary>
    Public Function GetXmlSchemaPath() As String Implements Jigfdt.Fdt100.IFdtContainer.GetXmlSchemaPath
        Try
            If m_FdtContainer IsNot Nothing Then
                Return m_FdtContainer.GetXmlSchemaPath()
            Else
                Throw New InvalidOperationException(FDT_CONTAINER_REF_NOT_SET)
            End If
        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod(), ex, True)
            ' Reached when the reference is missing or the wrapped call throws. Callers get
            ' Nothing in either case.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Starts from False, so a state failure, a missing reference and an exception from the wrapped
    ''' call all return False, just as a real False from the container would.
    ''' </summary>
    Public Function LockDataSet(ByVal systemTag As String) As Boolean Implements Jigfdt.Fdt100.IFdtContainer.LockDataSet
        Dim success As Boolean = False

        Try
            ' Allowed states are dsConfigured, dsGoingOffline, dsOnline, dsGoingOnline and
            ' dsCommunicationSet. Or is not short-circuiting, so DtmState is read for all five
            ' comparisons. For example, in dsOnline the third comparison is true and the call goes
            ' ahead. Any state not in this list throws INVALID_FDT_CALL and the method returns
            ' False. This check comes before the reference check, so a wrong state is reported
            ' even when the reference is also missing.
            If Not (m_DtmContext.DtmState = TDtmState.dsConfigured Or m_DtmContext.DtmState = TDtmState.dsGoingOffline Or m_DtmContext.DtmState = TDtmState.dsOnline Or m_DtmContext.DtmState = TDtmState.dsGoingOnline Or m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then
                Throw New InvalidOperationException(INVALID_FDT_CALL)
            End If

            If Not (m_FdtContainer Is Nothing) Then
                success = m_FdtContainer.LockDataSet(systemTag)
            Else
                Throw New InvalidOperationException(FDT_CONTAINER_REF_NOT_SET)
            End If

        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod(), ex, True)
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Uses the same five-state gate and default False as LockDataSet. The state lists in all three
    ''' data set methods must be changed together to stay the same.
    ''' </summary>
    Public Function SaveRequest(ByVal systemTag As String) As Boolean Implements Jigfdt.Fdt100.IFdtContainer.SaveRequest
        Dim success As Boolean = False

        Try
            ' Same allowed states as the other data set methods; the state is checked before the
            ' reference.
            If Not (m_DtmContext.DtmState = TDtmState.dsConfigured Or m_DtmContext.DtmState = TDtmState.dsGoingOffline Or m_DtmContext.DtmState = TDtmState.dsOnline Or m_DtmContext.DtmState = TDtmState.dsGoingOnline Or m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then
                Throw New InvalidOperationException(INVALID_FDT_CALL)
            End If

            If Not (m_FdtContainer Is Nothing) Then
                success = m_FdtContainer.SaveRequest(systemTag)
            Else
                Throw New InvalidOperationException(FDT_CONTAINER_REF_NOT_SET)
            End If

        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod(), ex, True)
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Same gate and False default as LockDataSet and SaveRequest, so an unlock attempted in a
    ''' disallowed state fails quietly with False after tracing.
    ''' </summary>
    Public Function UnlockDataSet(ByVal systemTag As String) As Boolean Implements Jigfdt.Fdt100.IFdtContainer.UnlockDataSet
        Dim success As Boolean = False

        Try
            If Not (m_DtmContext.DtmState = TDtmState.dsConfigured Or m_DtmContext.DtmState = TDtmState.dsGoingOffline Or m_DtmContext.DtmState = TDtmState.dsOnline Or m_DtmContext.DtmState = TDtmState.dsGoingOnline Or m_DtmContext.DtmState = TDtmState.dsCommunicationSet) Then
                Throw New InvalidOperationException(INVALID_FDT_CALL)
            End If

            If Not (m_FdtContainer Is Nothing) Then
                success = m_FdtContainer.UnlockDataSet(systemTag)
            Else
                Throw New InvalidOperationException(FDT_CONTAINER_REF_NOT_SET)
            End If

        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod(), ex, True)
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Each event forwarder below follows the same pattern: no state check, a reference check, a
    ''' cast to IDtmEvents, then a pass-through call. Failures are only traced, because a Sub has no
    ''' result to report them through.
    ''' </summary>
    Public Sub OnApplicationClosed(ByVal invokeId As String) Implements Jigfdt.Fdt100.IDtmEvents.OnApplicationClosed
        Try
            If m_FdtContainer Is Nothing Then Throw New InvalidOperationException(FDT_CONTAINER_REF_NOT_SET)
            ' The cast is done on every call rather than cached, so a reference that lacks
            ' IDtmEvents fails here each time.
            CType(m_FdtContainer, IDtmEvents).OnApplicationClosed(invokeId)
        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod(), ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Passes both the system tag and the channel path through unchanged.
    ''' </summary>
    Public Sub OnChannelFunctionChanged(ByVal systemTag As String, ByVal channelPath As String) Implements Jigfdt.Fdt100.IDtmEvents.OnChannelFunctionChanged
        Try
            If m_FdtContainer Is Nothing Then Throw New InvalidOperationException(FDT_CONTAINER_REF_NOT_SET)
            CType(m_FdtContainer, IDtmEvents).OnChannelFunctionChanged(systemTag, channelPath)
        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod(), ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the invoke id and success flag through as received.
    ''' </summary>
    Public Sub OnDownloadFinished(ByVal invokeId As String, ByVal success As Boolean) Implements Jigfdt.Fdt100.IDtmEvents.OnDownloadFinished
        Try
            If m_FdtContainer Is Nothing Then Throw New InvalidOperationException(FDT_CONTAINER_REF_NOT_SET)
            CType(m_FdtContainer, IDtmEvents).OnDownloadFinished(invokeId, success)
        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod(), ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' The error text is relayed as received. A failure while relaying it is traced, not returned.
    ''' </summary>
    Public Sub OnErrorMessage(ByVal systemTag As String, ByVal errorMessage As String) Implements Jigfdt.Fdt100.IDtmEvents.OnErrorMessage
        Try
            If m_FdtContainer Is Nothing Then Throw New InvalidOperationException(FDT_CONTAINER_REF_NOT_SET)
            CType(m_FdtContainer, IDtmEvents).OnErrorMessage(systemTag, errorMessage)
        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod(), ex, True)
        End Try
    End Sub

    Public Sub OnFunctionChanged(ByVal systemTag As String) Implements Jigfdt.Fdt100.IDtmEvents.OnFunctionChanged
        Try
            If m_FdtContainer Is Nothing Then Throw New InvalidOperationException(FDT_CONTAINER_REF_NOT_SET)
            CType(m_FdtContainer, IDtmEvents).OnFunctionChanged(systemTag)
        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod(), ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Completion notice keyed by invoke id, forwarded like the upload and download notices.
    ''' </summary>
    Public Sub OnInvokedFunctionFinished(ByVal invokeId As String, ByVal success As Boolean) Implements Jigfdt.Fdt100.IDtmEvents.OnInvokedFunctionFinished
        Try
            If m_FdtContainer Is Nothing Then Throw New InvalidOperationException(FDT_CONTAINER_REF_NOT_SET)
            CType(m_FdtContainer, IDtmEvents).OnInvokedFunctionFinished(invokeId, success)
        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod(), ex, True)
        End Try
    End Sub

    Public Sub OnNavigation(ByVal systemTag As String) Implements Jigfdt.Fdt100.IDtmEvents.OnNavigation
        Try
            If m_FdtContainer Is Nothing Then Throw New InvalidOperationException(FDT_CONTAINER_REF_NOT_SET)
            CType(m_FdtContainer, IDtmEvents).OnNavigation(systemTag)
        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod(), ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' The online flag is passed through as given. This method does not change the context's
    ''' DtmState.
    ''' </summary>
    Public Sub OnOnlineStateChanged(ByVal systemTag As String, ByVal onlineState As Boolean) Implements Jigfdt.Fdt100.IDtmEvents.OnOnlineStateChanged
        Try
            If m_FdtContainer Is Nothing Then Throw New InvalidOperationException(FDT_CONTAINER_REF_NOT_SET)
            CType(m_FdtContainer, IDtmEvents).OnOnlineStateChanged(systemTag, onlineState)
        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod(), ex, True)
        End Try
    End Sub

    Public Sub OnParameterChanged(ByVal systemTag As String, ByVal parameter As String) Implements Jigfdt.Fdt100.IDtmEvents.OnParameterChanged
        Try
            If m_FdtContainer Is Nothing Then Throw New InvalidOperationException(FDT_CONTAINER_REF_NOT_SET)
            CType(m_FdtContainer, IDtmEvents).OnParameterChanged(systemTag, parameter)
        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod(), ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Forwarded in any DTM state; the state gate only guards the three data set methods.
    ''' </summary>
    Public Sub OnPreparedToRelease(ByVal systemTag As String) Implements Jigfdt.Fdt100.IDtmEvents.OnPreparedToRelease
        Try
            If m_FdtContainer Is Nothing Then Throw New InvalidOperationException(FDT_CONTAINER_REF_NOT_SET)
            CType(m_FdtContainer, IDtmEvents).OnPreparedToRelease(systemTag)
        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod(), ex, True)
        End Try
    End Sub

    Public Sub OnPreparedToReleaseCommunication(ByVal systemTag As String) Implements Jigfdt.Fdt100.IDtmEvents.OnPreparedToReleaseCommunication
        Try
            If m_FdtContainer Is Nothing Then Throw New InvalidOperationException(FDT_CONTAINER_REF_NOT_SET)
            CType(m_FdtContainer, IDtmEvents).OnPreparedToReleaseCommunication(systemTag)
        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod(), ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the system tag and function call string through without checking them.
    ''' </summary>
    Public Sub OnPrint(ByVal systemTag As String, ByVal functionCall As String) Implements Jigfdt.Fdt100.IDtmEvents.OnPrint
        Try
            If m_FdtContainer Is Nothing Then Throw New InvalidOperationException(FDT_CONTAINER_REF_NOT_SET)
            CType(m_FdtContainer, IDtmEvents).OnPrint(systemTag, functionCall)
        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod(), ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Percent is passed through as a Short with no range check, so values outside 0 to 100 reach
    ''' the container unchanged.
    ''' </summary>
    Public Sub OnProgress(ByVal systemTag As String, ByVal title As String, ByVal percent As Short, ByVal [show] As Boolean) Implements Jigfdt.Fdt100.IDtmEvents.OnProgress
        Try
            If m_FdtContainer Is Nothing Then Throw New InvalidOperationException(FDT_CONTAINER_REF_NOT_SET)
            CType(m_FdtContainer, IDtmEvents).OnProgress(systemTag, title, percent, [show])
        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod(), ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' The scan response string is relayed as received, keyed by invoke id.
    ''' </summary>
    Public Sub OnScanResponse(ByVal invokeId As String, ByVal response As String) Implements Jigfdt.Fdt100.IDtmEvents.OnScanResponse
        Try
            If m_FdtContainer Is Nothing Then Throw New InvalidOperationException(FDT_CONTAINER_REF_NOT_SET)
            CType(m_FdtContainer, IDtmEvents).OnScanResponse(invokeId, response)
        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod(), ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as OnDownloadFinished, with the invoke id and success flag passed through.
    ''' </summary>
    Public Sub OnUploadFinished(ByVal invokeId As String, ByVal success As Boolean) Implements Jigfdt.Fdt100.IDtmEvents.OnUploadFinished
        Try
            If m_FdtContainer Is Nothing Then Throw New InvalidOperationException(FDT_CONTAINER_REF_NOT_SET)
            CType(m_FdtContainer, IDtmEvents).OnUploadFinished(invokeId, success)
        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod(), ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the function-name return variable to String.Empty before the try block. If the
    ''' reference is missing or the cast or call fails, that empty string is what the caller gets.
    ''' </summary>
    Function UserDialog(ByVal systemTag As String, ByVal userMessage As String) As String Implements Jigfdt.Fdt100.IFdtDialog.UserDialog
        UserDialog = String.Empty

        Try
            If m_FdtContainer Is Nothing Then Throw New InvalidOperationException(FDT_CONTAINER_REF_NOT_SET)
            ' The dialog result replaces the empty default only when the call completes.
            UserDialog = CType(m_FdtContainer, IFdtDialog).UserDialog(systemTag, userMessage)
        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod(), ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Defaults to False before the try block, so a missing reference, a failed cast to IFdtActiveX
    ''' or an exception in the call all report that the close request was not accepted.
    ''' </summary>
    Function CloseActiveXControlRequest(ByVal invokeId As String) As Boolean Implements Jigfdt.Fdt100.IFdtActiveX.CloseActiveXControlRequest
        CloseActiveXControlRequest = False
        Try
            If m_FdtContainer Is Nothing Then Throw New InvalidOperationException(FDT_CONTAINER_REF_NOT_SET)
            CloseActiveXControlRequest = CType(m_FdtContainer, IFdtActiveX).CloseActiveXControlRequest(invokeId)
        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod(), ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as CloseActiveXControlRequest. The container's answer is returned only when the
    ''' cast and call both succeed; otherwise the result stays False.
    ''' </summary>
    Function OpenActiveXControlRequest(ByVal systemTag As String, ByVal functionCall As String) As Boolean Implements Jigfdt.Fdt100.IFdtActiveX.OpenActiveXControlRequest
        OpenActiveXControlRequest = False

        Try
            If m_FdtContainer Is Nothing Then Throw New InvalidOperationException(FDT_CONTAINER_REF_NOT_SET)
            OpenActiveXControlRequest = CType(m_FdtContainer, IFdtActiveX).OpenActiveXControlRequest(systemTag, functionCall)
        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod(), ex, True)
        End Try
    End Function


End Class
