Imports System.IO
Imports System.Reflection
Imports System.Xml

''' <summary>
''' Builds the communication error telegram sent back to the device DTM in place of a response:
''' the template from XMLData, filled with the tag, the error's name and the reason.
''' </summary>
Public Class CCommunicationError
    Dim m_DtmContext As CDtmContext
    ''' <summary>
    ''' Loaded once by the constructor and reused for every call; GetCommError overwrites its
    ''' attributes in place, so each result carries only that call's values. If loading failed it
    ''' stays Nothing, and GetCommError then returns an empty string.
    ''' </summary>
    Dim m_CommunicationError As XmlDocument

    Public Sub New(ByVal a_DtmContext As CDtmContext)
        m_DtmContext = a_DtmContext
        LoadCommunicationError()
    End Sub

    Private Sub LoadCommunicationError()
        Try
            Dim FileInput As StreamReader = New StreamReader(m_DtmContext.AppPath & "\XMLData\CommunicationError.xml")
            m_CommunicationError = New XmlDocument
            m_CommunicationError.LoadXml(FileInput.ReadToEnd())
            FileInput.Close()
        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod(), ex, True)
        End Try
    End Sub

    Public Function GetCommError(ByVal a_FdtTag As String, ByVal a_Error As TFdtCommunicationError, ByVal a_Reason As String) As String
        Try
            ' Only the first fdt:CommunicationError element is filled. The template must carry all
            ' three attributes; a missing one makes GetNamedItem return Nothing, which throws and
            ' leads to the empty-string return.
            Dim CommunicationError As XmlNode = m_CommunicationError.GetElementsByTagName("fdt:CommunicationError")(0)
            CommunicationError.Attributes.GetNamedItem("fdt:tag").Value = a_FdtTag
            ' Enum ToString writes the member's name, not its number.
            CommunicationError.Attributes.GetNamedItem("communicationError").Value = a_Error.ToString
            CommunicationError.Attributes.GetNamedItem("errorReason").Value = a_Reason
            ' The whole document is returned, not just the edited element.
            Return AddCrLf(m_CommunicationError.OuterXml)
        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod(), ex, True)
            Return String.Empty
        End Try
    End Function
End Class
