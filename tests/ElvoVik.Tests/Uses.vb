Imports System.Xml
Imports Microsoft.Win32

''' <summary>One test per use of the DTM, each from its start.</summary>
Public Class Uses
    Inherits DtmTest

    ''' <summary>
    ''' Creates the DTM through COM by its ProgID instead of constructing CFdtInterfaces directly.
    ''' It then runs the start sequence a frame uses: persistence InitNew, then Environment with the
    ''' test frame under Tag, then IDtm.InitNew. It stops before Config, so callers get a started
    ''' but unconfigured DTM. Each step is asserted, so a failing start names its step.
    ''' </summary>
    Private Shared Function NewDtmMain(ByVal a_Frame As TestFrame) As Object
        Dim dtm As Object = CreateObject("ElvoVik.CDtmMain")
        CType(dtm, Jigfdt.COMInterop.UCOMIPersistStreamInit).InitNew()
        Assert.True(CType(dtm, IDtm).Environment(Tag, a_Frame))
        Assert.True(CType(dtm, IDtm).InitNew(""))
        Return dtm
    End Function

    <Fact>
    Public Sub CreateAndStart()
        ' The first InitNew ran inside NewDtmMain, so the InitNew below is a repeat, and the DTM
        ' must refuse it by returning False.
        Dim dtm As IDtm = CType(NewDtmMain(m_Frame), IDtm)
        Assert.NotEqual("", dtm.GetFunctions(""))
        Assert.False(dtm.InitNew(""))
    End Sub

    <Fact>
    Public Sub Configure()
        Dim dtmMain As IDtm = CType(NewDtmMain(m_Frame), IDtm)
        ' result starts True, so the False asserted below proves that Config itself returned False
        ' and not merely that the lambda never ran.
        Dim result As Boolean = True
        ' The expiry box is modal; WithMessageBoxes closes it from its timer, otherwise Config
        ' would block the test.
        Dim shown As List(Of String) = WithMessageBoxes(Sub() result = dtmMain.Config(UserInfo))
        Assert.False(result)
        Assert.Contains("The evaluation time has expired", Assert.Single(shown))

        ' The CFdtInterfaces started directly accepts Config, unlike the CDtmMain above. Passing
        ' False leaves it unconfigured, so the state before and after Config can be compared.
        Dim dtm As CFdtInterfaces = StartDtm(m_Frame, m_Context, False)
        ' Before Config, GetParameters yields an empty string rather than a parameter document.
        Assert.Equal("", dtm.GetParameters(""))
        Assert.True(dtm.Config("<FDT><FDTUserInformation userLevel=""operator"" administrator=""true""/></FDT>"))
        Assert.Equal(TFdtUserlevel.Administrator, m_Context.UserLevel)
        Assert.NotEqual("", dtm.GetParameters(""))
    End Sub

    <Fact>
    Public Sub Information()
        Dim info As String = StartDtm(m_Frame, m_Context, False).GetInformation()
        Assert.Contains("name=""SYSALIX Adapter Driver DTM"" vendor=""Jaldeto"" version=""1.0.0.0"" date=""2026-08-01"" descriptor=""Communication DTM", info)
        ' 1033 and 1031 are the English and German language identifiers; the information must list
        ' both supported languages.
        Assert.Contains("languageId=""1033""", info)
        Assert.Contains("languageId=""1031""", info)
    End Sub

    <Fact>
    Public Sub Functions()
        Dim dtm As CFdtInterfaces = StartDtm(m_Frame, m_Context, False)
        Assert.Contains("fdt:name=""Diagnosis"" fdt:functionId=""2"" fdt:label=""Diagnosis""><Status enabled=""1""", dtm.GetFunctions(""))
        Dim changed As Integer = 0
        ' Counts DtmFunctionsChanged raises, so the test can tell a real change from a call that
        ' only returns a result.
        AddHandler m_Context.DtmFunctions.DtmFunctionsChanged, Sub() changed += 1
        Assert.True(m_Context.DtmFunctions.SetEnabled("Diagnosis", False))
        Assert.Equal(1, changed)
        Assert.Contains("fdt:label=""Diagnosis""><Status enabled=""0""", dtm.GetFunctions(""))
        ' SetEnabled with the optional argument left out returns False for "Print", and the count
        ' below stays at 1, so no event is raised for it.
        Assert.False(m_Context.DtmFunctions.SetEnabled("Print"))
        Assert.Equal(1, changed)
    End Sub

    <Fact>
    Public Sub Language()
        Dim dtm As CFdtInterfaces = StartDtm(m_Frame, m_Context)
        ' Switching to 1031 must relabel both the information name and the function labels;
        ' switching back to 1033 must restore the English labels.
        Assert.True(dtm.SetLanguage(1031))
        Assert.Contains("name=""SYSALIX-Adapter-Treiber-DTM""", dtm.GetInformation())
        Assert.Contains("fdt:label=""Diagnose""", dtm.GetFunctions(""))
        Assert.True(dtm.SetLanguage(1033))
        Assert.Contains("fdt:label=""Diagnosis""", dtm.GetFunctions(""))
    End Sub

    <Fact>
    Public Sub Persistence()
        Dim dtm As CFdtInterfaces = StartDtm(m_Frame, m_Context)
        ' Three communication settings and one child are set so that a Save/Load round trip has
        ' non-default values to carry.
        m_Context.Communication.CommunicationRetries = 2
        m_Context.Communication.WarmstartDelay = 3000
        m_Context.Communication.DRDelay = 1500
        dtm.OnAddChild("{11111111-2222-3333-4444-555555555555}")
        Dim stream As New TestStream
        dtm.Save(stream, True)
        ' Pins the saved byte layout: its first three bytes, a total length of 42 and its last
        ' byte. Any change to Save's format must update these three assertions together.
        Assert.Equal(New Byte() {0, 2, 3}, stream.Data.ToArray().Take(3).ToArray())
        Assert.Equal(42, stream.Data.Length)
        Assert.Equal(3, stream.Data.ToArray()(41))

        Dim loadedContext As New CDtmContext(InstallFolder)
        Dim loaded As New CFdtInterfaces(loadedContext)
        ' Save leaves the MemoryStream at its end, and TestStream.Read reads from the current
        ' position, so without this rewind Load would read nothing.
        stream.Data.Position = 0
        ' Load runs on a fresh context before Environment, the order a frame uses when restoring a
        ' stored DTM.
        loaded.Load(stream)
        Assert.True(loaded.Environment(Tag, m_Frame))
        Assert.Equal(2, loadedContext.Communication.CommunicationRetries)
        Assert.Equal(3000, loadedContext.Communication.WarmstartDelay)
        Assert.Equal(1500, loadedContext.Communication.DRDelay)
        ' Refusing a second child while accepting removal of the saved one shows that the child
        ' list came back from the stream; as ChildTopology shows, only one child is allowed at a
        ' time.
        Assert.False(loaded.ValidateAddChild("{99999999-2222-3333-4444-555555555555}"))
        Assert.True(loaded.ValidateRemoveChild("{11111111-2222-3333-4444-555555555555}"))

        Dim size As Long
        dtm.GetSizeMax(size)
        ' GetSizeMax reports 128, not the 42 bytes actually written, so the reported size is a
        ' maximum.
        Assert.Equal(128, size)
        Assert.Equal(0, dtm.IsDirty())
        Dim classId As Guid
        ' The class ID is read from a fresh CDtmMain, so it is the COM identity under which stored
        ' projects are found again.
        CType(CreateObject("ElvoVik.CDtmMain"), Jigfdt.COMInterop.UCOMIPersistStreamInit).GetClassID(classId)
        Assert.Equal(New Guid("FAB5F8F5-26E4-4EF9-A983-05DF343B9D79"), classId)
    End Sub

    <Fact>
    Public Sub Channel()
        Dim dtm As CFdtInterfaces = StartDtm(m_Frame, m_Context, False)
        ' The DTM is its own single channel: it is found by name "SYSALIXChannel1" or by 1-based
        ' index 1. Index 0 and unknown names throw ArgumentOutOfRangeException.
        Dim channels As IFdtChannelCollection = dtm.GetChannels()
        Assert.Equal(1, channels.Count)
        Assert.Same(dtm, channels.get_Item(CObj("SYSALIXChannel1")))
        Assert.Same(dtm, channels.get_Item(CObj(1)))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() channels.get_Item(CObj(0)))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() channels.get_Item(CObj("SYSALIXChannel2")))
        Dim enumerator As IEnumerator = channels.GetEnumerator()
        Assert.True(enumerator.MoveNext())
        Assert.Same(dtm, enumerator.Current)
        Assert.Contains("fdt:id=""43AB130F-B0D3-4446-AF42-F7775E8F13B3""", dtm.GetChannelParameters("", ""))
        Assert.Contains("name=""SYSALIX Adapter Driver DTM"" vendor=""Jaldeto"" version=""1.0.0.0""", dtm.GetChannelParameters("", ""))
        ' The channel path is Tag, a slash and the channel id that also appears in
        ' GetChannelParameters.
        Assert.Equal(Tag & "/43AB130F-B0D3-4446-AF42-F7775E8F13B3", dtm.GetChannelPath())
        Assert.True(dtm.SetChannelParameters("", "", "<FDT/>"))
    End Sub

    <Fact>
    Public Sub ChildTopology()
        Dim dtm As CFdtInterfaces = StartDtm(m_Frame, m_Context)
        ' Only one child can exist at a time: while Device1 is attached, Device2 is refused, and
        ' removing a non-child is refused. After Device1 is removed, Device2 is accepted.
        Assert.True(dtm.ValidateAddChild("Device1"))
        dtm.OnAddChild("Device1")
        Assert.False(dtm.ValidateAddChild("Device2"))
        Assert.False(dtm.ValidateRemoveChild("Device2"))
        Assert.True(dtm.ValidateRemoveChild("Device1"))
        dtm.OnRemoveChild("Device1")
        Assert.True(dtm.ValidateAddChild("Device2"))
    End Sub

    <Fact>
    Public Sub Parameters()
        Dim dtm As CFdtInterfaces = StartDtm(m_Frame, m_Context, False)
        ' SetParameters is refused before Config; the same call succeeds afterwards.
        Assert.False(dtm.SetParameters("", "<FDT/>"))
        dtm.Config(UserInfo)
        ' Marks the data set modified so GetParameters must report storageState persistent
        ' together with dataSetState validModified.
        m_Context.DtmParameters.SetDataSetState(TFdtDataSetStaate.dss_validModified)
        Assert.Contains("fdt:storageState=""persistent"" fdt:dataSetState=""validModified""", dtm.GetParameters(""))
        Assert.True(dtm.SetParameters("", "<FDT/>"))
    End Sub

    <Fact>
    Public Sub GuiIdentity()
        Dim dtm As CFdtInterfaces = StartDtm(m_Frame, m_Context, False)
        ' Both the ActiveX GUID and the ProgID must name CDtmGUIControl, the class the frame
        ' creates for the DTM's views.
        Assert.Equal(GetType(CDtmGUIControl).GUID, New Guid(dtm.GetActiveXGuid("")))
        Assert.Equal("ElvoVik.CDtmGUIControl", dtm.GetActiveXProgId(""))
    End Sub

    <Fact>
    Public Sub SupportedProtocols()
        Assert.Contains("fdt:protocolId=""" & HartProtocol & """", StartDtm(m_Frame, m_Context).GetSupportedProtocols())
    End Sub

    <Fact>
    Public Sub SetAndReleaseCommunication()
        Dim dtm As CFdtInterfaces = StartDtm(m_Frame, m_Context)
        ' SetCommunication accepts Nothing. The state moves to dsCommunicationSet and the adapter
        ' diagnosis then reports the adapter as connected.
        Assert.True(dtm.SetCommunication(Nothing))
        Assert.Equal(TDtmState.dsCommunicationSet, m_Context.DtmState)
        Assert.True(m_Context.Communication.GetAdapterDiagnosis().ConnectionStatus.AdapterConnected)
        Assert.True(dtm.PrepareToReleaseCommunication())
        ' The frame event may arrive after the call returns, so HasEvent polls for it instead of
        ' checking once.
        Assert.True(m_Frame.HasEvent("OnPreparedToReleaseCommunication " & Tag))
        Assert.True(dtm.ReleaseCommunication())
        ' Releasing the communication returns the DTM to dsConfigured, the state it had before
        ' SetCommunication.
        Assert.Equal(TDtmState.dsConfigured, m_Context.DtmState)
    End Sub

    <Fact>
    Public Sub ConnectRequest()
        Dim child As New TestChild
        Dim dtm As CFdtInterfaces = StartDtm(m_Frame, m_Context)
        Connect(dtm, child)
        ' The first response recorded by the child must be the connect response carrying the
        ' device tag Device1.
        Assert.Contains("<ConnectResponse fdt:tag=""Device1""", child.Response(1))
        Assert.True(m_Frame.HasEvent("OnOnlineStateChanged " & Tag & " True"))
        ' The frame event and the dsOnline state need not coincide, so the state is polled with
        ' WaitFor before the logged-in flag is checked.
        Assert.True(WaitFor(Function() m_Context.DtmState = TDtmState.dsOnline))
        Assert.True(m_Context.Communication.GetAdapterDiagnosis().ConnectionStatus.AdapterLoggedIn)
    End Sub

    <Fact>
    Public Sub Transactions()
        Dim child As New TestChild
        Dim dtm As CFdtInterfaces = StartDtm(m_Frame, m_Context)
        ' A 1000 ms warm start delay keeps the sleep further below short.
        m_Context.Communication.WarmstartDelay = 1000
        ' The first request is a write, answered while a monitor is attached.
        Dim monitor As New CMonitor(m_Context)
        Connect(dtm, child)
        child.Response(1)
        ' The six requests go out without waiting; the child records responses in arrival order,
        ' so Response(n) must match the nth request here.
        Assert.True(dtm.TransactionRequest("t129", Transaction(129, "123401C002ABCD")))
        Assert.True(dtm.TransactionRequest("t0", Transaction(0, "")))
        Assert.True(dtm.TransactionRequest("t59", Transaction(59, "0102")))
        Assert.True(dtm.TransactionRequest("t128", Transaction(128, "123401C000")))
        Assert.True(dtm.TransactionRequest("t7", Transaction(7, "")))
        Assert.True(dtm.TransactionRequest("warm", Transaction(128, "800000C000")))
        Assert.Equal("123401C002", ByteArray(child.Response(2), "t129", 0))
        Assert.Equal("FE26A5050501021000123456", ByteArray(child.Response(3), "t0", 0))
        Assert.Equal("0102", ByteArray(child.Response(4), "t59", 0))
        Assert.Equal("123401C002ABCD", ByteArray(child.Response(5), "t128", 0))
        Assert.Equal("", ByteArray(child.Response(6), "t7", 50))
        Assert.Equal("", ByteArray(child.Response(7), "warm", 1))
        ' The warm start, a write of object 32768, follows the batch after the warm start delay.
        Thread.Sleep(1600)
        Assert.True(dtm.TransactionRequest("warm", Transaction(128, "800000C000")))
        Assert.Equal("800000C000", ByteArray(child.Response(8), "warm", 0))
    End Sub

    <Fact>
    Public Sub Disconnect()
        Dim child As New TestChild
        Dim dtm As CFdtInterfaces = StartDtm(m_Frame, m_Context)
        Connect(dtm, child)
        child.Response(1)
        Assert.True(dtm.DisconnectRequest("d1", "<FDT><DisconnectRequest/></FDT>"))
        ' TestChild prefixes each response with its kind and invoke id, so the text must begin
        ' "Disconnect d1" followed by the XML declaration.
        Assert.Contains("Disconnect d1 <?xml", child.Response(2))
        Assert.Contains("<DisconnectResponse", child.Response(2))
        Assert.True(m_Frame.HasEvent("OnOnlineStateChanged " & Tag & " False"))
        ' After a disconnect the DTM falls back to dsCommunicationSet, not dsConfigured, and the
        ' adapter is no longer logged in.
        Assert.True(WaitFor(Function() m_Context.DtmState = TDtmState.dsCommunicationSet))
        Assert.False(m_Context.Communication.GetAdapterDiagnosis().ConnectionStatus.AdapterLoggedIn)
    End Sub

    <Fact>
    Public Sub DeleteAndRelease()
        Dim dtm As CFdtInterfaces = StartDtm(m_Frame, m_Context)
        ' PrepareToDelete leads to dsDestroyed. PrepareToRelease then leads to dsZombie and tells
        ' the frame OnPreparedToRelease with the tag.
        Assert.True(dtm.PrepareToDelete())
        Assert.Equal(TDtmState.dsDestroyed, m_Context.DtmState)
        Assert.True(dtm.PrepareToRelease())
        Assert.Equal(TDtmState.dsZombie, m_Context.DtmState)
        Assert.True(m_Frame.HasEvent("OnPreparedToRelease " & Tag))
    End Sub

    <Fact>
    Public Sub PrivateDialogsFlag()
        Dim dtm As CFdtInterfaces = StartDtm(m_Frame, m_Context)
        Assert.True(m_Context.PrivateDialogEnabled)
        ' Disabling returns True and clears the context flag, which starts out enabled after
        ' StartDtm.
        Assert.True(dtm.PrivateDialogEnabled(False))
        Assert.False(m_Context.PrivateDialogEnabled)
    End Sub

    <Fact>
    Public Sub FrameEvents()
        Dim dtm As CFdtInterfaces = StartDtm(m_Frame, m_Context)
        ' These frame notifications must be accepted without error on a configured DTM.
        ' OnUnlockDataSet returns True before PrepareToDelete and False after it.
        dtm.OnChildParameterChanged("Device1")
        dtm.OnLockDataSet("Device1", "user")
        dtm.OnParameterChanged("Device1", "p")
        Assert.True(dtm.OnUnlockDataSet("Device1", "user"))
        dtm.PrepareToDelete()
        Assert.False(dtm.OnUnlockDataSet("Device1", "user"))
    End Sub

    <Fact>
    Public Sub MessagesThroughTheFrame()
        StartDtm(m_Frame, m_Context, False)
        ' The frame answers every dialog with buttonNo, which ShowMessage must turn into
        ' DialogResult.No.
        m_Frame.Answer = "buttonNo"
        Assert.Equal(DialogResult.No, m_Context.ShowMessage("Go on?", "Question", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2))
        ' Exactly one user dialog reaches the frame. Its XML carries the title, a question type,
        ' YesNo buttons, the default taken from Button2 as buttonNo, and the text.
        Dim message As String = Assert.Single(m_Frame.Dialogs)
        Assert.Contains("title=""Question"" messageType=""messageQuestion"" messageButtons=""buttonsYesNo"" messageDefault=""buttonNo""", message)
        Assert.Contains("fdt:string=""Go on?""", message)
    End Sub

    <Fact>
    Public Sub TraceLog()
        Dim log As String = Path.Combine(InstallFolder, "ElvoVik.log")
        Dim dtm As CFdtInterfaces = StartDtm(m_Frame, m_Context)
        ' This InitNew comes after Config, so it does not fit the DTM's state and must be written
        ' to the log as such.
        dtm.InitNew()
        ' The log appears and fills after the calls return, so both checks poll with WaitFor
        ' instead of reading once.
        Assert.True(WaitFor(Function() File.Exists(log) AndAlso ReadShared(log).Contains("Leave Method: ElvoVik.CFdtInterfaces.Config, Return value: System.Boolean = True, SystemTag: " & Tag)))
        Assert.True(WaitFor(Function() ReadShared(log).Contains("Call of method does not fit to FDT state.")))
    End Sub

    <Fact>
    Public Sub About()
        Dim dtm As CDtmMain = CType(CreateObject("ElvoVik.CDtmMain"), CDtmMain)
        Dim shown As List(Of String) = WithMessageBoxes(Sub() dtm.AboutDialog())
        ' WithMessageBoxes joins caption and text with ": ", so the caption is the About title and
        ' the text ends with the assembly version.
        Assert.Equal("About SYSALIX Adapter Driver DTM: Developer DTM Version: " & GetType(CDtmMain).Assembly.GetName.Version.ToString, Assert.Single(shown))
    End Sub

    <Fact>
    Public Sub ComRegistration()
        Dim key As String = "CLSID\" & GetType(CDtmMain).GUID.ToString("B")
        ' The test creates the CLSID key itself before RegisterFunction runs. Unregistering must
        ' remove this whole key again.
        Registry.ClassesRoot.CreateSubKey(key).Close()
        CDtmMain.RegisterFunction(GetType(CDtmMain))
        ' Registration records HART together with three fixed FDT flags, and unregistering reads
        ' back as None.
        Assert.Equal(CFdtRegisterServices.RTCommProtocolId.Hart Or CFdtRegisterServices.RTCommProtocolId.FdtDtm Or
                     CFdtRegisterServices.RTCommProtocolId.FdtChannel Or CFdtRegisterServices.RTCommProtocolId.FdtCommunicationDtm,
                     CFdtRegisterServices.GetRegisteredCommProtocolId(GetType(CDtmMain)))
        CDtmMain.UnregisterFunction(GetType(CDtmMain))
        Assert.Null(Registry.ClassesRoot.OpenSubKey(key))
        Assert.Equal(CFdtRegisterServices.RTCommProtocolId.None, CFdtRegisterServices.GetRegisteredCommProtocolId(GetType(CDtmMain)))
        ' Another protocol is registered in place of HART.
        Registry.ClassesRoot.CreateSubKey(key).Close()
        ' Registering another protocol replaces the HART flag but keeps the three fixed flags.
        CFdtRegisterServices.Register(GetType(CDtmMain), CFdtRegisterServices.RTCommProtocolId.ProfibusDpv1)
        Assert.Equal(CFdtRegisterServices.RTCommProtocolId.ProfibusDpv1 Or CFdtRegisterServices.RTCommProtocolId.FdtDtm Or
                     CFdtRegisterServices.RTCommProtocolId.FdtChannel Or CFdtRegisterServices.RTCommProtocolId.FdtCommunicationDtm,
                     CFdtRegisterServices.GetRegisteredCommProtocolId(GetType(CDtmMain)))
        CDtmMain.UnregisterFunction(GetType(CDtmMain))

        Dim controlKey As String = "CLSID\" & GetType(CDtmGUIControl).GUID.ToString("B")
        Registry.ClassesRoot.CreateSubKey(controlKey).Close()
        ' The GUI control's registration adds a Control subkey under its CLSID key; its
        ' unregistration removes the key.
        CDtmGUIControl.RegisterFunction(GetType(CDtmGUIControl))
        Assert.NotNull(Registry.ClassesRoot.OpenSubKey(controlKey & "\Control"))
        CDtmGUIControl.UnregisterFunction(GetType(CDtmGUIControl))
        Assert.Null(Registry.ClassesRoot.OpenSubKey(controlKey))
    End Sub
End Class
