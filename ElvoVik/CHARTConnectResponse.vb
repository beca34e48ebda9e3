Imports System
Imports System.Xml
Imports System.IO

Imports System.Reflection

''' -----------------------------------------------------------------------------
''' <remarks>
''' in order to send the HART Connect response exactly as it was expected, the complete
''' request and response were recorded with a HHT and the response will be send
''' back as it is. If for any reason we need to create data or modify data this class
''' will take care of it.
''' </remarks>
''' -----------------------------------------------------------------------------
Public Class CHARTConnectResponse
    Dim m_DtmContext As CDtmContext
    Dim m_HARTConnectResp As XmlDocument
    Dim m_FdtTag As String

    ''' <summary>
    ''' The template is loaded only once, here. If loading fails the error is only traced, and every
    ''' later GetHARTConnectResponse returns String.Empty.
    ''' </summary>
    Public Sub New(ByVal a_DtmContext As CDtmContext)
        m_DtmContext = a_DtmContext
        LoadConnectResponse()
    End Sub
    Private Sub LoadConnectResponse()
      
        Dim HartBaseResponseFile As String

        Try
            Dim FileInput As StreamReader = New StreamReader(m_DtmContext.AppPath & "\XMLData\HARTConnectResponse.xml")
            HartBaseResponseFile = FileInput.ReadToEnd()
            FileInput.Close()

            m_HARTConnectResp = New XmlDocument
            m_HARTConnectResp.LoadXml(HartBaseResponseFile)

        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod(), ex, True)
        End Try
    End Sub
    Public Function GetHARTConnectResponse(ByVal a_FieldbusFrame As String) As String

        Dim ConnectRequest As XmlNodeList
        Dim ConnectResponse As XmlNodeList


        Try

            Dim ConnectReq As XmlDocument = New XmlDocument
            ConnectReq.XmlResolver = Nothing
            ConnectReq.LoadXml(a_FieldbusFrame)
            ConnectRequest = ConnectReq.GetElementsByTagName("ConnectRequest")

            ' The same recorded document is changed in place on every call. Only fdt:tag differs
            ' between replies, and it keeps the tag of the last request.
            ConnectResponse = m_HARTConnectResp.GetElementsByTagName("ConnectResponse")

            ConnectResponse(0).Attributes.GetNamedItem("fdt:tag").Value = ConnectRequest(0).Attributes.GetNamedItem("fdt:tag").Value
            Return AddCrLf(m_HARTConnectResp.OuterXml)
        Catch ex As Exception

            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod(), ex, True)
            ' Any failure, including a request without ConnectRequest or fdt:tag, yields an empty
            ' string instead of an exception.
            Return String.Empty
        End Try

    End Function
	
End Class
