Imports System.Threading
Imports System.Xml

Public Module Helpers
    Public Sub Connect(ByVal a_Dtm As CFdtInterfaces, ByVal a_Child As TestChild)
        ' SetCommunication must succeed before ConnectRequest, and a failure of either one stops
        ' the test here; callers then read the connect answer as the child's first response.
        Assert.True(a_Dtm.SetCommunication(Nothing))
        Assert.True(a_Dtm.ConnectRequest(a_Child, "c1", HartProtocol, "<FDT xmlns:fdt=""x-schema:FDTDataTypesSchema.xml""><ConnectRequest fdt:tag=""Device1""/></FDT>"))
    End Sub

    Public Function Transaction(ByVal a_Command As Integer, ByVal a_Data As String) As String
        ' The communication reference is always r1, and a_Data goes verbatim into byteArray; for
        ' example, Transaction(128, "123401C000") gives commandNumber="128"
        ' byteArray="123401C000".
        Return "<FDT xmlns:fdt=""x-schema:FDTDataTypesSchema.xml""><DataExchangeRequest commandNumber=""" & a_Command &
               """ communicationReference=""r1""><fdt:CommunicationData byteArray=""" & a_Data & """/></DataExchangeRequest></FDT>"
    End Function

    ''' <summary>Checks the invoke id and response code of a transaction response and returns its data.</summary>
    Public Function ByteArray(ByVal a_Response As String, ByVal a_InvokeId As String, ByVal a_ResponseCode As Integer) As String
        Assert.StartsWith("Transaction " & a_InvokeId & " ", a_Response)
        Dim doc As New XmlDocument
        ' The response is "Transaction <id> " followed by the XML, so everything before the first
        ' "<" is cut off before parsing.
        doc.LoadXml(a_Response.Substring(a_Response.IndexOf("<"c)))
        Assert.Equal(a_ResponseCode.ToString, doc.GetElementsByTagName("CommandResponse")(0).Attributes("value").Value)
        Dim data As XmlNodeList = doc.GetElementsByTagName("fdt:CommunicationData")
        ' A response without CommunicationData gives "", as with the read of an unknown object in
        ' Rules.
        Return If(data.Count = 0, "", data(0).Attributes("byteArray").Value)
    End Function

    Public Function ReadShared(ByVal a_Path As String) As String
        ' FileShare.ReadWrite lets the file be read while another handle still has it open for
        ' writing.
        Using reader As New StreamReader(New FileStream(a_Path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return reader.ReadToEnd()
        End Using
    End Function
End Module
