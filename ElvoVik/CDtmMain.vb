Imports SYSALIXCommDrv
Imports System.Runtime.InteropServices
Imports System.Reflection

''' <summary>
''' ComClass takes class, interface and event GUIDs; the class GUID is the class id, and changing
''' any of them makes COM see a new, unregistered class.
''' </summary>
<ComClass("FAB5F8F5-26E4-4EF9-A983-05DF343B9D79", "2826FBB4-9A64-43F2-BCD8-8B03A3FF74FB", "14F0F2BF-FC52-4F03-B719-1ED9177A5DC9"), _
 ComVisible(True), _
 ProgId("ElvoVik.CDtmMain")> _
Public Class CDtmMain
    Inherits CFdtInterfaces

    ''' <summary>
    ''' Evaluation version: configuration is refused after the expiry date.
    ''' </summary>
    Private m_TimeRestricted As Boolean = True
    Private m_ExpiryDate As Date = New Date(2026, 8, 1)

    ''' <summary>
    ''' The start a frame reaches through the ProgId: the context works on the install folder.
    ''' </summary>
    Public Sub New()
        MyBase.New(New CDtmContext(GetInstallationPath()))
    End Sub

#Region " FDT implementation "

    ''' <summary>
    ''' OPTIONAL: This method is an extension to the FDT Dtm interface to be able
    '''           to show some information to it.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AboutDialog()
        Dim appInfo As String = "Developer DTM Version: "
        ' The version comes from the assembly of the runtime type, so a derived class in another
        ' assembly would show that assembly's version.
        Dim appVersion As Version = System.Reflection.Assembly.GetAssembly(Me.GetType).GetName.Version
        If appVersion IsNot Nothing Then
            ' Shows all four parts as Major.Minor.Build.Revision.
            Dim dtmVersion As String = String.Format("{0}.{1}.{2}.{3}", appVersion.Major, appVersion.Minor, appVersion.Build, appVersion.Revision)
            appInfo += dtmVersion
        Else
            appInfo += "not yet accessible"
        End If
        MessageBox.Show(appInfo, "About SYSALIX Adapter Driver DTM")
    End Sub

    Private Shared Function GetInstallationPath() As String
        ' CodeBase is a file URI; LocalPath turns it into a normal path so GetDirectoryName
        ' returns the folder of the DLL.
        Dim uri As Uri = New Uri(MethodBase.GetCurrentMethod().DeclaringType.Assembly.CodeBase)
        Return System.IO.Path.GetDirectoryName(uri.LocalPath)
    End Function

    ''' <summary>
    ''' Configures the DTM; a time restricted DTM refuses the configuration after its expiry date
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Config(ByVal userInfo As String) As Boolean
        Try
            ' The base configuration runs first; if it fails, False is returned without the expiry
            ' message.
            If m_TimeRestricted = True Then 'Restrict the dtm execution for evaluation and safety reasons
                If (MyBase.Config(userInfo) = True) Then
                    'Check if valid
                    If (DateTime.Now < m_ExpiryDate) Then
                        Return True
                    Else
                        ' Chr(13) & Chr(10) puts the second sentence on its own line.
                        MessageBox.Show("The evaluation time has expired for safety reasons." & Chr(13) & Chr(10) & "Contact the manufacturer to get a released version.", "SYSALIX Adapter Drv DTM 2 Betaversion!")
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return MyBase.Config(userInfo)
            End If
        Catch ex As Exception
            ' Exceptions are not passed on; the host only sees a refused configuration.
            Config = False
            Call DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod(), ex, True)
        Finally
            ' Runs on every path, so the trace records each exit from this method.
            DtmContext.Tracer.LeaveMethod(MethodBase.GetCurrentMethod, Config)
        End Try
    End Function

#End Region

#Region "Register Service"
    ''' <summary>
    ''' This sub registers the current DTM to the FDT as DeviceType DTM
    ''' </summary>
    ''' <param name="t"></param>
    ''' <remarks></remarks>
    <ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal t As Type)
        ' Called by COM registration (regasm) with the type being registered.
        CFdtRegisterServices.Register(t, CFdtRegisterServices.RTCommProtocolId.Hart)
    End Sub

    ''' <summary>
    ''' This sub unregisters the current DTM from the FDT
    ''' </summary>
    ''' <param name="t"></param>
    ''' <remarks></remarks>
    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal t As Type)
        ' Counterpart of RegisterFunction, called when the assembly is unregistered.
        CFdtRegisterServices.Unregister(t)
    End Sub

#End Region


End Class
