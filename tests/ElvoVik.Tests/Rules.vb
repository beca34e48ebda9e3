Imports System.Xml

''' <summary>The rules, branches and error paths that the uses of the DTM rest on.</summary>
Public Class Rules
    Inherits DtmTest

    <Fact>
    Public Sub CallsOutsideTheirStatesAreRefused()
        Dim context As New CDtmContext(InstallFolder)
        Dim dtm As New CFdtInterfaces(context)
        ' Environment is refused until the persistence InitNew has run.
        Assert.False(dtm.Environment(Tag, m_Frame))
        dtm.InitNew()
        Assert.True(dtm.Environment(Tag, m_Frame))
        ' Until IDtm.InitNew has run, GetFunctions answers empty and Config is refused.
        Assert.Equal("", dtm.GetFunctions(""))
        Assert.False(dtm.Config(UserInfo))
        Assert.True(CType(dtm, IDtm).InitNew(""))
        ' After IDtm.InitNew but without Config, setting communication, deleting and transactions
        ' are all refused.
        Assert.False(dtm.SetCommunication(Nothing))
        Assert.False(dtm.PrepareToDelete())
        Assert.False(dtm.TransactionRequest("t1", Transaction(0, "")))
        ' A fresh object that never had any InitNew answers Nothing for its channels.
        Assert.Null(CType(New CFdtInterfaces(New CDtmContext(InstallFolder)), IDtmChannel).GetChannels())
        Dim stream As New TestStream
        ' In this state Save writes no bytes at all, even though the context has already reached
        ' dsRunning.
        dtm.Save(stream, True)
        Assert.Equal(0, stream.Data.Length)
        Assert.Equal(TDtmState.dsRunning, context.DtmState)
    End Sub

    <Fact>
    Public Sub SaveRoundsDelaysAndWritesTheEmptyChildAsZeroGuid()
        Dim dtm As CFdtInterfaces = StartDtm(m_Frame, m_Context)
        ' Both bytes come out as 2 and load back as 2000 and 1000, so one delay is kept in steps
        ' of 1000 ms and the other in steps of 500 ms, with the half step dropped (2500 and 1250
        ' are each 2.5 steps).
        m_Context.Communication.WarmstartDelay = 2500
        m_Context.Communication.DRDelay = 1250
        Dim stream As New TestStream
        dtm.Save(stream, True)
        Dim record As Byte() = stream.Data.ToArray()
        Assert.Equal(2, record(2))
        Assert.Equal(2, record(41))
        ' Bytes 3 to 40 hold the child tag as 38 ASCII characters, and with no child they hold the
        ' zero GUID.
        Assert.Equal("{00000000-0000-0000-0000-000000000000}", Text.Encoding.ASCII.GetString(record, 3, 38))

        Dim loadedContext As New CDtmContext(InstallFolder)
        Dim loaded As New CFdtInterfaces(loadedContext)
        stream.Data.Position = 0
        loaded.Load(stream)
        loaded.Environment(Tag, m_Frame)
        Assert.Equal(2000, loadedContext.Communication.WarmstartDelay)
        Assert.Equal(1000, loadedContext.Communication.DRDelay)
        ' The reloaded DTM accepts a child again, so the zero GUID reads back as having no child.
        Assert.True(loaded.ValidateAddChild("Device1"))

        ' A child tag shorter than the 38 characters of the record is not written at all.
        dtm.OnAddChild("Device1")
        Dim refused As New TestStream
        dtm.Save(refused, True)
        Assert.Equal(0, refused.Data.Length)
    End Sub

    <Fact>
    Public Sub ReadWhileNotLoggedInIsRetriedThenAnsweredWithAnError()
        Dim child As New TestChild
        Dim dtm As CFdtInterfaces = StartDtm(m_Frame, m_Context)
        Connect(dtm, child)
        child.Response(1)
        ' The disconnect is answered as response 2 and leaves the adapter no longer logged in,
        ' which is the case the following read tests.
        dtm.DisconnectRequest("d1", "<FDT/>")
        child.Response(2)
        Dim started As DateTime = DateTime.Now
        Assert.True(dtm.TransactionRequest("t1", Transaction(128, "123401C000")))
        Dim response As String = child.Response(3, 12)
        ' The 100108 error comes only after retries that last more than five seconds from the
        ' request.
        Assert.True(DateTime.Now - started > TimeSpan.FromSeconds(5))
        Assert.Contains("communicationError=""dtmSpecific"" errorReason=""Error Code = 100108 (Adapter not logged in)""", response)
        Assert.Contains("fdt:tag=""Device1""", response)
    End Sub

    <Fact>
    Public Sub ReadAndDisconnectAfterAnotherDtmReleasedTheDriverGetCommunicationErrors()
        Dim child As New TestChild
        Dim dtm As CFdtInterfaces = StartDtm(m_Frame, m_Context)
        Connect(dtm, child)
        child.Response(1)
        Dim otherContext As CDtmContext = Nothing
        ' A second DTM with its own context takes communication and then releases it; that release
        ' leaves the first DTM's adapter not ready, as the next two errors show.
        Dim other As CFdtInterfaces = StartDtm(New TestFrame, otherContext)
        Assert.True(other.SetCommunication(Nothing))
        Assert.True(other.ReleaseCommunication())
        ' The first read gets no adapter reply at all.
        Assert.True(dtm.TransactionRequest("t1", Transaction(128, "123401C000")))
        Assert.Contains("errorReason=""Error Code = 100109 (Adapter not ready for use)""", child.Response(2))
        Assert.True(dtm.DisconnectRequest("d1", "<FDT/>"))
        Dim response As String = child.Response(3, 15)
        Assert.StartsWith("Disconnect d1 ", response)
        Assert.Contains("errorReason=""CGDCComm.DisconnectAdapter failed. Error code = 100006", response)
    End Sub

    <Fact>
    Public Sub ReadOfAnUnknownObjectAndADelayedResponse()
        Environment.SetEnvironmentVariable("SYSALIX_DELAYED_OBJECTS", "100,4661")
        Dim child As New TestChild
        Dim dtm As CFdtInterfaces = StartDtm(m_Frame, m_Context)
        m_Context.Communication.DRDelay = 500
        Connect(dtm, child)
        child.Response(1)
        dtm.TransactionRequest("unknown", Transaction(128, "123501C000"))
        ' Reading an object the DTM does not know gives response code 1 and no byteArray.
        Assert.Equal("", ByteArray(child.Response(2), "unknown", 1))
        dtm.TransactionRequest("write", Transaction(129, "123501C003A1B2C3"))
        dtm.TransactionRequest("delayed", Transaction(128, "123501C000"))
        dtm.TransactionRequest("early", Transaction(131, ""))
        ' Response 3 answers the write and is not checked.
        child.Response(3)
        Assert.Equal("1235010100", ByteArray(child.Response(4), "delayed", 13))
        ' Command 131 sent while the delayed response is still pending answers with different data
        ' from the 131 sent after the wait ends, whose data ends with the written A1B2C3.
        Assert.Equal("A00000000000", ByteArray(child.Response(5), "early", 0))
        ' WaitFor polls until the adapter's diagnosis stops waiting for a delayed response, which
        ' DRDelay 500 above keeps short.
        Assert.True(WaitFor(Function() Not m_Context.Communication.GetAdapterDiagnosis().CommunicationStatus.WaitDelayedResponse))
        dtm.TransactionRequest("data", Transaction(131, ""))
        Assert.Equal("40123501" & "0A" & "05" & "C0" & "00" & "A1B2C3", ByteArray(child.Response(6), "data", 0))
    End Sub

    <Fact>
    Public Sub ConnectRequestWithoutItsElementGetsACommunicationError()
        Dim child As New TestChild
        Dim dtm As CFdtInterfaces = StartDtm(m_Frame, m_Context)
        dtm.SetCommunication(Nothing)
        ' "<FDT/>" has no ConnectRequest element, so the answer is "Unknown error" and the state
        ' stays at dsCommunicationSet instead of moving to connected.
        dtm.ConnectRequest(child, "c1", HartProtocol, "<FDT/>")
        Assert.Contains("communicationError=""dtmSpecific"" errorReason=""Unknown error""", child.Response(1))
        Assert.Equal(TDtmState.dsCommunicationSet, m_Context.DtmState)
    End Sub

    <Fact>
    Public Sub SetCommunicationWithoutAdapterTellsTheUser()
        ' With no adapter, SetCommunication fails, shows exactly one dialog through the frame and
        ' leaves the state at dsConfigured.
        Environment.SetEnvironmentVariable("SYSALIX_ADAPTERS", "0")
        Dim dtm As CFdtInterfaces = StartDtm(m_Frame, m_Context)
        Assert.False(dtm.SetCommunication(Nothing))
        Assert.Contains("fdt:string=""Unable to set communication. No SYSALIX Adapter connected!""", Assert.Single(m_Frame.Dialogs))
        Assert.Equal(TDtmState.dsConfigured, m_Context.DtmState)
    End Sub

    <Fact>
    Public Sub UnlistedLanguageAndUnknownKey()
        Dim dtm As CFdtInterfaces = StartDtm(m_Frame, m_Context)
        ' This language id is not listed, so SetLanguage fails and the information keeps its
        ' default text.
        Assert.False(dtm.SetLanguage(1036))
        Assert.Contains("name=""SYSALIX Adapter Driver DTM""", dtm.GetInformation())
        ' An unknown key gives "" and one dialog that names the key, with its quotes escaped as
        ' &quot; in the XML.
        Assert.Equal("", m_Context.Translator.GetEntry("lbl_Unknown"))
        Assert.Contains("fdt:string=""Key &quot;lbl_Unknown&quot; not found.""", Assert.Single(m_Frame.Dialogs))
    End Sub

    <Fact>
    Public Sub MessageDefaultButtonAndAnswerMapping()
        StartDtm(m_Frame, m_Context, False)
        m_Frame.Answer = "nobutton"
        ' An answer that names no button maps to No; an OK-only box with Button3 as default sends
        ' buttonOk as the default, while an AbortRetryIgnore box sends buttonIgnore. The Error and
        ' Warning icons map to messageStop and messageExclamation.
        Assert.Equal(DialogResult.No, m_Context.ShowMessage("m", "t", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button3))
        m_Frame.Answer = "buttonIgnore"
        Assert.Equal(DialogResult.Ignore, m_Context.ShowMessage("m", "t", MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button3))
        Assert.Contains("messageType=""messageStop"" messageButtons=""buttonsOk"" messageDefault=""buttonOk""", m_Frame.Dialogs(0))
        Assert.Contains("messageType=""messageExclamation"" messageButtons=""buttonsAbortRetryIgnore"" messageDefault=""buttonIgnore""", m_Frame.Dialogs(1))
    End Sub

    <Fact>
    Public Sub UserLevelRanksOemServiceOverAdministratorOverUserLevel()
        ' Flags match in any case (TRUE, True); oemService ranks over administrator, which ranks
        ' over userLevel, and userLevel "Operator" gives Observer.
        Assert.Equal(TFdtUserlevel.OEM, New CFdtUserInformation("<FDTUserInformation oemService=""TRUE"" administrator=""true"" userLevel=""operator""/>").UserLevel)
        Assert.Equal(TFdtUserlevel.Administrator, New CFdtUserInformation("<FDTUserInformation oemService=""false"" administrator=""True"" userLevel=""operator""/>").UserLevel)
        Assert.Equal(TFdtUserlevel.PlanningEngineer, New CFdtUserInformation("<FDTUserInformation userLevel=""planningEngineer""/>").UserLevel)
        Assert.Equal(TFdtUserlevel.Observer, New CFdtUserInformation("<FDTUserInformation userLevel=""Operator""/>").UserLevel)
    End Sub

    <Fact>
    Public Sub HexHelpers()
        ' The length 2 limits the output to the first two bytes; a hex string of odd length gives
        ' an empty array rather than a partial one; AddCrLf breaks the line between <a> and <b/>
        ' but not before the text or the closing tag.
        Assert.Equal("0AFF", ByteArrayToHexString(New Byte() {&HA, &HFF, &H1}, 2))
        Assert.Equal(New Byte() {&HA, &HFF}, HexStringToByteArray("0AFF"))
        Assert.Empty(HexStringToByteArray("0AF"))
        Assert.Equal("<a>" & vbCrLf & "<b/>text</a>", AddCrLf("<a><b/>text</a>"))
    End Sub
End Class
