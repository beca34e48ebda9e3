' Wraps one HART DataExchangeRequest XML frame and builds the matching response. The constructor
' parses the frame and keeps the command number, communication reference and hex payload.
' GetHARTResponse later copies the first two into a fresh copy of the response template read from
' the application's XMLData folder. It then fills in the payload, the device status and the
' response code.
Imports System
Imports System.Xml
Imports System.IO

Public Class CHARTDataExchangeRequest
    Dim m_DtmContext As CDtmContext

    Dim m_InvokeId As String
    Dim m_TransactionReq As XmlDocument
    Dim m_CommandNo As Integer
    Dim m_CommunicationReference As String

    Dim m_CommunicationData As String
   
    Public Sub New(ByVal a_DtmContext As CDtmContext, ByVal a_InvokeId As String, ByVal a_FieldbusFrame As String)
        Dim nodes As XmlNodeList
        m_DtmContext = a_DtmContext
        m_InvokeId = a_InvokeId

        m_TransactionReq = New XmlDocument
        ' External resources referenced in the frame are not resolved while it loads.
        m_TransactionReq.XmlResolver = Nothing
        m_TransactionReq.LoadXml(a_FieldbusFrame)
        nodes = m_TransactionReq.GetElementsByTagName("DataExchangeRequest")
        ' Throws if the frame has no DataExchangeRequest element or its commandNumber is not an
        ' integer.
        m_CommandNo = Int32.Parse(nodes(0).Attributes.GetNamedItem("commandNumber").Value)
        m_CommunicationReference = nodes(0).Attributes.GetNamedItem("communicationReference").Value

        ' This is matched by qualified name, so the element must use the prefix "fdt". When the
        ' element is absent, m_CommunicationData stays Nothing.
        nodes = m_TransactionReq.GetElementsByTagName("fdt:CommunicationData")
        If nodes.Count > 0 Then
            '' Not available with Connect
            m_CommunicationData = nodes(0).Attributes.GetNamedItem("byteArray").Value

        End If

    End Sub
    Public Function GetHARTResponse(ByVal a_ResponseData As String, ByVal a_Status As Integer, ByVal a_RespCode As Integer) As String
        Dim nodes As XmlNodeList

        Dim HartResponse As XmlDocument = New XmlDocument
        ' The template is read from disk on every call, so each response starts from unmodified
        ' values.
        Dim FileInput As StreamReader = New StreamReader(m_DtmContext.AppPath & "\XMLData\HARTDataExchangeResponse.xml")
        HartResponse.LoadXml(FileInput.ReadToEnd())
        FileInput.Close()
        nodes = HartResponse.GetElementsByTagName("DataExchangeResponse")
        nodes(0).Attributes.GetNamedItem("commandNumber").Value = m_CommandNo.ToString
        nodes(0).Attributes.GetNamedItem("communicationReference").Value = m_CommunicationReference

        nodes = HartResponse.GetElementsByTagName("fdt:CommunicationData")
        ' An empty payload removes the CommunicationData element rather than writing an empty
        ' byteArray.
        If a_ResponseData = String.Empty Then
            Dim CommunicationRoot As XmlNodeList = HartResponse.GetElementsByTagName("DataExchangeResponse")
            CommunicationRoot(0).RemoveChild(nodes(0))
        Else
            nodes(0).Attributes.GetNamedItem("byteArray").Value = a_ResponseData
        End If


        nodes = HartResponse.GetElementsByTagName("Status")
        ' Status and response code are written as decimal text; for example, 0 and 5 give
        ' deviceStatus="0" and value="5".
        nodes(0).Attributes.GetNamedItem("deviceStatus").Value = a_Status.ToString

        nodes = HartResponse.GetElementsByTagName("CommandResponse")
        nodes(0).Attributes.GetNamedItem("value").Value = a_RespCode.ToString


        Return HartResponse.OuterXml

    End Function

	
    Public ReadOnly Property CommandNo() As Integer
        Get
            Return m_CommandNo
        End Get

    End Property
    Public ReadOnly Property CommunicationReference() As String
        Get
            Return m_CommunicationReference
        End Get

    End Property

    Public ReadOnly Property InvokeId() As String
        Get
            Return m_InvokeId
        End Get

    End Property

    Public ReadOnly Property CommunicationData() As String
        Get
            Return m_CommunicationData
        End Get
    End Property

    Public ReadOnly Property HARTRequestXml() As String
        Get
            ' Returns the stored request document passed through AddCrLf.
            Return AddCrLf(m_TransactionReq.OuterXml())
        End Get
    End Property
	
End Class
