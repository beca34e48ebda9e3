' Writes and reads the COM registry entries that mark a .NET class as an FDT DTM or as a DTM user
' control. Register sorts the type: subclasses of CFdtInterfaces get fixed DTM categories plus one
' category key per protocol bit through RegisterFdtCom, and UserControl subclasses get ActiveX
' control keys through RegisterFdtGUI. GetRegisteredCommProtocolId reverses the mapping by probing
' each category of m_CategoryTable under the class's key. Every path works on
' HKEY_CLASSES_ROOT\CLSID\{guid}, which must already exist. Register and Unregister also stamp a
' catalog update key when the setup environment variable is set.
Option Explicit On
Option Strict On

Imports System
Imports System.Type
Imports System.Diagnostics
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Windows.Forms

<ComVisible(False)> _
Public Class CFdtRegisterServices

    ''' <summary>
    ''' Flag values that are ORed together. Protocol bits sit in the low 16 bits and DTM category
    ''' bits start at &amp;H10000, so FdtDtmCategories (&amp;HFF0000) selects all category bits and
    ''' leaves the protocols out.
    ''' </summary>
    Public Enum RTCommProtocolId As Integer
        None = &H0
        Hart = &H1
        SYSALIX = &H2
        ProfibusDpv0 = &H10
        ProfibusDpv1 = &H20
        FFH1 = &H100
        FFHSE = &H200
        FdtDtm = &H10000
        FdtDeviceDtm = &H20000
        FdtModule = &H40000
        FdtChannel = &H80000
        FdtCommunicationDtm = &H100000
        FdtNETCLR20Dtm = &H200000
        ' Union of FdtDtm* Categories
        FdtDtmCategories = &HFF0000
    End Enum

    ''' <summary>
    ''' Category GUIDs are kept in "D" form without braces, and CreateCategoryKey and RegisterFdtCom
    ''' add the braces when they build key names.
    ''' </summary>
    Public Const PROTOCOL_SYSALIX_GUID As String = "81684E65-6385-4690-ACCF-49995B3B4E8B"
    Public Const PROTOCOL_HART_GUID As String = "036D1498-387B-11D4-86E1-00E0987270B9"
	Public Const PROTOCOL_DPV0_GUID As String = "036D1497-387B-11D4-86E1-00E0987270B9"
    Public Const PROTOCOL_DPV1_GUID As String = "036D1499-387B-11D4-86E1-00E0987270B9"
	Public Const PROTOCOL_FFH1_GUID As String = "036D1691-387B-11D4-86E1-00E0987270B9"
	Public Const PROTOCOL_FFHSE_GUID As String = "036D1692-387B-11D4-86E1-00E0987270B9"
	Public Const FDT_DTM_GUID As String = "036D1490-387B-11D4-86E1-00E0987270B9"
    Public Const FDT_DTM_DEVICE_GUID As String = "036D1491-387B-11D4-86E1-00E0987270B9"
    Public Const FDT_DTM_MODULE_GUID As String = "036D1492-387B-11D4-86E1-00E0987270B9"
    Public Const FDT_DTM_CHANNEL_GUID As String = "036D1493-387B-11D4-86E1-00E0987270B9"
    Public Const FDT_DTM_COMMUNICATION_GUID As String = "036D1494-387B-11D4-86E1-00E0987270B9"
    Public Const FDT_DTM_NET_CLR20_GUID As String = "15E5ED7E-7D14-4E1C-9F83-C5C07730153F"

    ''' <summary>
    ''' Pairs one enum bit with its component category GUID and description, and is the only link
    ''' between RTCommProtocolId and the registry.
    ''' </summary>
    Private Structure TCategoryEntry
        Public EnumId As RTCommProtocolId
        Public GUID As String
        Public Name As String

        Public Sub New(ByVal aEnumId As RTCommProtocolId, ByVal aGUID As String, ByVal aName As String)
            EnumId = aEnumId
            GUID = aGUID
            Name = aName
        End Sub
    End Structure

    ''' <summary>
    ''' Each flag except None and FdtDtmCategories has exactly one entry. Writing and parsing both
    ''' walk the whole table and OR or test bits, so the order of entries does not change any
    ''' result.
    ''' </summary>
    Private Shared m_CategoryTable As TCategoryEntry() = New TCategoryEntry() _
    { _
        New TCategoryEntry(RTCommProtocolId.FdtDtm, FDT_DTM_GUID, "FDT DTM"), _
        New TCategoryEntry(RTCommProtocolId.FdtDeviceDtm, FDT_DTM_DEVICE_GUID, "FDT DTM Device"), _
        New TCategoryEntry(RTCommProtocolId.FdtModule, FDT_DTM_MODULE_GUID, "FDT DTM Module"), _
        New TCategoryEntry(RTCommProtocolId.FdtChannel, FDT_DTM_CHANNEL_GUID, "FDT DTM Channel"), _
        New TCategoryEntry(RTCommProtocolId.FdtCommunicationDtm, FDT_DTM_COMMUNICATION_GUID, "FDT DTM Communication"), _
        New TCategoryEntry(RTCommProtocolId.Hart, PROTOCOL_HART_GUID, "FDT FIELDBUS Hart"), _
        New TCategoryEntry(RTCommProtocolId.ProfibusDpv0, PROTOCOL_DPV0_GUID, "FDT FIELDBUS Profibus DPV0"), _
        New TCategoryEntry(RTCommProtocolId.ProfibusDpv1, PROTOCOL_DPV1_GUID, "FDT FIELDBUS Profibus DPV1"), _
        New TCategoryEntry(RTCommProtocolId.FFH1, PROTOCOL_FFH1_GUID, "FDT FIELDBUS FFH1"), _
        New TCategoryEntry(RTCommProtocolId.FFHSE, PROTOCOL_FFHSE_GUID, "FDT FIELDBUS FFHSE"), _
        New TCategoryEntry(RTCommProtocolId.FdtNETCLR20Dtm, FDT_DTM_NET_CLR20_GUID, "FDT DTM .NET CLR2.0"), _
        New TCategoryEntry(RTCommProtocolId.SYSALIX, PROTOCOL_SYSALIX_GUID, "JALDETO SYSALIX Bus") _
    }
    ' General FDT registration
    Private Const DTMMASTER_CURRENT_SETUP_ACTION As String = "_DTMMASTER_CURRENT_SETUP_ACTION"

    ''' <summary>
    ''' Only types that derive from CFdtInterfaces or UserControl are registered, and other types
    ''' and Nothing are ignored. Any exception is traced and swallowed, so the caller never sees a
    ''' failure.
    ''' </summary>
    Public Shared Sub Register(ByVal t As Type, ByVal aDtmProtId As RTCommProtocolId)
        System.Diagnostics.Trace.WriteLine("Register class begin")
        Trace.Indent()
        Try
            If Not (t Is Nothing) Then
                If t.IsSubclassOf(GetType(CFdtInterfaces)) Then
                    ' When no category bit is set, the generic device DTM bits are added; for
                    ' example Hart (&H1) becomes &H30001.
                    If (aDtmProtId And RTCommProtocolId.FdtDtmCategories) = 0 Then
                        ' use default: generic FDT DTM
                        aDtmProtId = aDtmProtId Or RTCommProtocolId.FdtDtm Or RTCommProtocolId.FdtDeviceDtm
                    End If
                    ' RegisterFdtCom masks the category bits off again, so only the protocol bits
                    ' choose table entries. The catalog stamp comes second, so it is skipped when
                    ' writing the keys throws.
                    RegisterFdtCom(t, aDtmProtId)
                    WriteFDTCatalogUpdate(t, "registered")
                ElseIf t.IsSubclassOf(GetType(UserControl)) Then
                    ' Controls get no category keys, and aDtmProtId is not used on this path.
                    RegisterFdtGUI(t)
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine("Error catched: " & ex.Message)
        End Try
        Trace.Unindent()
        Trace.WriteLine("Register class end")
    End Sub

    ''' <summary>
    ''' Adds one extra implemented category to the class key. If the CLSID key is missing, the open
    ''' returns Nothing, CreateCategoryKey then throws, and the failure is only traced.
    ''' </summary>
    Public Shared Sub RegisterImplementedCategory(ByVal t As Type, ByVal aCatId As Guid, ByVal aCatDescription As String)
        System.Diagnostics.Trace.WriteLine("RegisterImplementedCategory begin")
        Trace.Indent()
        Dim dtmKey As RegistryKey = Nothing

        Try
            If Not (t Is Nothing) Then
                dtmKey = GetMyRegistryKey(t, True)
                CreateCategoryKey(dtmKey, aCatId.ToString("D"), aCatDescription)
            End If
        Catch ex As Exception
            Trace.WriteLine("Error catched: " & ex.Message)
        Finally
            If Not dtmKey Is Nothing Then
                dtmKey.Close()
            End If
        End Try
        Trace.Unindent()
        Trace.WriteLine("RegisterImplementedCategory end")
    End Sub

    Public Shared Sub Unregister(ByVal t As Type)
        System.Diagnostics.Trace.WriteLine("Unregister class begin")
        Trace.Indent()
        Try
            If Not (t Is Nothing) Then
                ' Removes the whole CLSID\{guid} tree, including every category written by
                ' Register. A missing key makes DeleteSubKeyTree throw, which also skips the
                ' catalog stamp.
                Registry.ClassesRoot.DeleteSubKeyTree(BuildMyRegGuid(t))
                WriteFDTCatalogUpdate(t, "unregistered")
            End If
        Catch ex As Exception
            Trace.WriteLine("Error catched: " & ex.Message)
        End Try
        Trace.Unindent()
        Trace.WriteLine("Unregister class end")
    End Sub

    ''' <summary>
    ''' Reports every table category found under the class key, not only protocols. After Register
    ''' with Hart, the keys it writes give FdtDtm Or FdtChannel Or FdtCommunicationDtm Or Hart =
    ''' &amp;H190001. A missing key or a type that is not a DTM yields None.
    ''' </summary>
    Public Shared Function GetRegisteredCommProtocolId(ByVal t As Type) As RTCommProtocolId
        System.Diagnostics.Trace.WriteLine("GetRegisteredCommProtocolId begin")
        Dim commProt As RTCommProtocolId = RTCommProtocolId.None
        Trace.Indent()
        Try
            If Not (t Is Nothing) Then
                If t.IsSubclassOf(GetType(CFdtInterfaces)) Then
                    Dim dtmKey As RegistryKey = Nothing
                    Try
                        dtmKey = GetMyRegistryKey(t, False)
                        commProt = ParseCategoryOfFdtDtm(dtmKey)
                    Finally
                        If Not dtmKey Is Nothing Then
                            dtmKey.Close()
                        End If
                    End Try
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine("Error catched: " & ex.Message)
        End Try
        Trace.Unindent()
        Trace.WriteLine("GetRegisteredCommProtocolId end, result=" & commProt.ToString)
        Return commProt
    End Function

    Private Shared Function BuildMyRegGuid(ByVal t As Type) As String
        ' The "B" format adds braces, giving CLSID\{...}, the key named after the type's GUID.
        Return ("CLSID\" & t.GUID.ToString("B"))
    End Function

    Private Shared Function GetMyRegistryKey(ByVal t As Type, ByVal aWritable As Boolean) As RegistryKey
        ' Opens the key rather than creating it, so Nothing comes back when the class key does not
        ' exist yet. Callers then fail on first use and rely on their catch blocks.
        Return (Registry.ClassesRoot.OpenSubKey(BuildMyRegGuid(t), aWritable))
    End Function

    ''' <summary>
    ''' Writes two keys: the per-class Implemented Categories marker and the machine-wide Component
    ''' Categories description. CreateSubKey opens keys that already exist, so registering again
    ''' only overwrites the description.
    ''' </summary>
    Private Shared Sub CreateCategoryKey(ByVal aDtmKey As RegistryKey, ByVal aCatId As String, ByVal aCatDescription As String)
        aCatId = "{" + aCatId + "}"
        aDtmKey.CreateSubKey("Implemented Categories\" & aCatId).Close()
        Dim catDescKey As RegistryKey = Registry.ClassesRoot.CreateSubKey("Component Categories\" & aCatId)
        catDescKey.SetValue("", aCatDescription)
        catDescKey.Close()
    End Sub

    ''' <summary>
    ''' A category counts as present when its subkey can be opened; the contents of the key are not
    ''' checked.
    ''' </summary>
    Private Shared Function IsCategoryRegistered(ByVal aDtmKey As RegistryKey, ByVal aCatId As String) As Boolean
        Dim catIdKey As RegistryKey = Nothing
        Dim found As Boolean = False
        aCatId = "{" + aCatId + "}"
        Try
            catIdKey = aDtmKey.OpenSubKey("Implemented Categories\" + aCatId)
        Finally
            If Not catIdKey Is Nothing Then
                catIdKey.Close()
                found = True
            End If
        End Try
        Return found
    End Function

    ''' <summary>
    ''' Creates one category key for each table entry whose bit is set in aDtmProtId; for example,
    ''' Hart Or ProfibusDpv1 gives two keys.
    ''' </summary>
    Private Shared Sub CreateCategoryForFdtDtm(ByVal aDtmKey As RegistryKey, ByVal aDtmProtId As RTCommProtocolId)
        Dim index As Integer
        For index = 0 To m_CategoryTable.Length - 1
            With m_CategoryTable(index)
                If (aDtmProtId And .EnumId) <> 0 Then
                    CreateCategoryKey(aDtmKey, .GUID, .Name)
                End If
            End With
        Next
    End Sub

    ' update FDT catalogue
    Private Shared Sub WriteFDTCatalogUpdate(ByVal t As Type, ByVal aAction As String)
        ' The stamp is written only while the setup environment variable exists. A blank value
        ' falls back to the action text, "registered" or "unregistered".
        Dim envValue As String = Environment.GetEnvironmentVariable(DTMMASTER_CURRENT_SETUP_ACTION)
        If envValue Is Nothing Then Exit Sub
        envValue = envValue.Trim
        If envValue.Length = 0 Then
            envValue = aAction
        End If
        ' Needs write access to HKEY_LOCAL_MACHINE. A failure here propagates to Register or
        ' Unregister, which trace it.
        Dim catKey As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\FDT\DTMCatalogUpdates")
        Try
            ' The comment is the local time in sortable format, the action and the assembly's full
            ' name, separated by spaces.
            catKey.SetValue("ModificationComment", Date.Now.ToString("s") & " " & envValue & " " & t.Assembly.FullName)
            ' A fresh GUID is written on every call, so the flag value always changes and readers
            ' of the key can detect a new modification.
            catKey.SetValue("ModificationFlag", System.Guid.NewGuid.ToString("B"))
        Finally
            If Not catKey Is Nothing Then
                catKey.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Inverse of CreateCategoryForFdtDtm: it ORs in the bit of every table entry whose category
    ''' key exists, so the result can mix protocol bits and category bits.
    ''' </summary>
    Private Shared Function ParseCategoryOfFdtDtm(ByVal aDtmKey As RegistryKey) As RTCommProtocolId
        Dim commProt As RTCommProtocolId = RTCommProtocolId.None
        Dim index As Integer
        For index = 0 To m_CategoryTable.Length - 1
            With m_CategoryTable(index)
                If IsCategoryRegistered(aDtmKey, .GUID) Then
                    commProt = commProt Or .EnumId
                End If
            End With
        Next
        Return commProt
    End Function

    Private Shared Sub RegisterFdtGUI(ByVal t As Type)

        System.Diagnostics.Trace.WriteLine("Register FDT control: " & t.FullName)

        Dim FdtUserCtlKey As RegistryKey = Nothing
        Dim SubKey As RegistryKey = Nothing

        Try
            ' The class key must already exist, because it is opened and not created.
            FdtUserCtlKey = GetMyRegistryKey(t, True)
            FdtUserCtlKey.CreateSubKey("Implemented Categories\{40FC6ED4-2438-11CF-A3DB-080036F12502}").Close()

            FdtUserCtlKey.CreateSubKey("Control").Close()

            SubKey = FdtUserCtlKey.CreateSubKey("TypeLib")
            ' Links the control to the type library GUID derived from its assembly, written in
            ' braced form.
            Dim iid As Guid = Marshal.GetTypeLibGuidForAssembly(t.Assembly)
            SubKey.SetValue("", iid.ToString("B"))
            SubKey.Close()

            SubKey = FdtUserCtlKey.CreateSubKey("Version")
            Dim ver As Version = t.Assembly.GetName.Version
            Dim strVer As String = ver.Major.ToString & "." & ver.Minor.ToString
            If strVer = "0.0" Then strVer = "1.0"
            SubKey.SetValue("", strVer)

            SubKey.Close()

            SubKey = FdtUserCtlKey.CreateSubKey("MiscStatus")
            SubKey.SetValue("", "131457")

        Finally

            ' Closes the last opened subkey (MiscStatus, or whichever was open when an exception
            ' occurred) and then the class key.
            If Not SubKey Is Nothing Then SubKey.Close()
            If Not FdtUserCtlKey Is Nothing Then FdtUserCtlKey.Close()

        End Try

    End Sub

    Private Shared Sub RegisterFdtCom(ByVal t As Type, ByVal aDtmProtId As RTCommProtocolId)
        System.Diagnostics.Trace.WriteLine("Register DTM class: " & t.FullName)
        Dim FdtDtmKey As RegistryKey = Nothing
        Dim SubKey As RegistryKey = Nothing
        Try
            ' As in RegisterFdtGUI, the class key must already exist.
            FdtDtmKey = GetMyRegistryKey(t, True)
            FdtDtmKey.CreateSubKey("Implemented Categories\{" & FDT_DTM_GUID & "}").Close()
            FdtDtmKey.CreateSubKey("Implemented Categories\{" & FDT_DTM_CHANNEL_GUID & "}").Close()
            FdtDtmKey.CreateSubKey("Implemented Categories\{" & FDT_DTM_COMMUNICATION_GUID & "}").Close()
            ' This fourth category has no table entry, so ParseCategoryOfFdtDtm never reports it.
            FdtDtmKey.CreateSubKey("Implemented Categories\{036D1495-387B-11D4-86E1-00E0987270B9}").Close()

            ' The DTM categories above are those of this communication DTM; the protocol categories
            ' are the requested ones.
            CreateCategoryForFdtDtm(FdtDtmKey, aDtmProtId And Not RTCommProtocolId.FdtDtmCategories)
            SubKey = FdtDtmKey.CreateSubKey("TypeLib")

            ' Same type library link as in RegisterFdtGUI; the TypeLib key is closed only in the
            ' Finally block.
            Dim iid As Guid = Marshal.GetTypeLibGuidForAssembly(t.Assembly)
            SubKey.SetValue("", iid.ToString("B"))

        Finally
            If Not SubKey Is Nothing Then SubKey.Close()
            If Not FdtDtmKey Is Nothing Then FdtDtmKey.Close()
        End Try
    End Sub
End Class
