Imports FDTComRegUtil.FDT12
Imports Jigfdt.Fdt100
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Reflection
Imports ElvoVik.Global

<ComClass(CDtmGUIControl.ClassId, CDtmGUIControl.InterfaceId, CDtmGUIControl.EventsId)> _
<ComVisible(True)> _
<ProgId(CDtmGUIControl.ProgIdId)> _
Partial Public Class CDtmGUIControl
    Implements IDtmActiveXControl
    ''' <summary>
    ''' Changing any of these gives the class a new COM identity, so it has to be registered again.
    ''' </summary>
    Public Const ClassId As String = "A42581B1-408A-49ba-B67D-0C87D692A186"
    Public Const InterfaceId As String = "609AE5C9-F3A5-49a0-ABA9-39A3710008B0"
    Public Const EventsId As String = "DCE8270E-CB6A-47e6-9B8E-E06ED78562D8"
    Public Const ProgIdId As String = "ElvoVik.CDtmGUIControl"

    Private m_InvokeId As String
    Private m_IDtm As IDtm
    Private m_AppCtrl As UserControl

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    '*********************************************************************************
    'FDT 1.2 Interface
    '*********************************************************************************

    ' The Init procedure is the first one which will be called by an FDT Frame 
    ' application and the arguments are:
    ' invokeID - Reference to the invoker object used to invoke the control.
    '   This parameter can be used as a parameter on the CloseActiveXControlRequest
    '   method call on the FdtContainer to e.g. close the control
    ' functionCall - XML structure containing the function call parameters.
    '   This parameter will at least contain the FDTFunctionID.
    ' dtm - Reference to the DtmContext object and thus will give access to 
    '   all DTM specific objects.
    ' This function will return True if the function is successful and False if not.

    Public Function Init(ByVal invokeId As String, ByVal functionCall As String, ByVal dtm As Jigfdt.Fdt100.IDtm) As Boolean _
    Implements Jigfdt.Fdt100.IDtmActiveXControl.Init

        ' Both fields are stored before InitializeCtrl, which casts m_IDtm to CDtmMain on every
        ' step.
        m_InvokeId = invokeId
        m_IDtm = dtm

        'Initialize controls of this usercontrol
        ' If init is successful return true; a function call that cannot be read returns False.
        Try
            Return InitializeCtrl(GetFunctionId(functionCall))
        Catch ex As Exception
            CType(m_IDtm, CDtmMain).DtmContext.Tracer.TraceException(System.Reflection.MethodBase.GetCurrentMethod, ex, True)
            Return False
        End Try

    End Function

    Public Function PrepareToRelease() As Boolean _
   Implements Jigfdt.Fdt100.IDtmActiveXControl.PrepareToRelease

        ' Do any cleanup actions like removing all event handlers, closing form 
        ' windows created on the context, disposing own objects, closing any
        ' references to FDT interface (eg SD, DI Device objects) etc.

        RemoveHandler CType(m_IDtm, CDtmMain).DtmContext.DtmEvent, AddressOf DtmEvent
        'IMPORTANT:set MonitorCtrl of DtmContext to null, because C++ Builder is raising an error
        'in MonitorCtrl destructor. Dispose isn't working otherwise
        'because of this error the private fields mCommand and mConnector in class CMonitor of
        'DtmContext.MonitorCtrl are not disposed and Dispose() doesn't work getting a c++ error
        If TypeOf (m_AppCtrl) Is CMonitor Then
            CType(m_IDtm, CDtmMain).DtmContext.MonitorCtrl = Nothing
        End If

        ' The view, if one was opened, is disposed before the frame is told the application closed.
        If Me.m_AppCtrl IsNot Nothing Then Me.m_AppCtrl.Dispose()

        CType(m_IDtm, CDtmMain).DtmContext.FdtContainer.OnApplicationClosed(Me.m_InvokeId)
        ' m_IDtm is cleared last because every earlier step casts it.
        Me.m_IDtm = Nothing
        Return True

    End Function

#Region "Initialize Control"

    'Initialize all controls of this usercontrol
    Private Function InitializeCtrl(ByVal a_FunctionId As Integer) As Boolean
        ' Any exception from here on is traced and makes Init return False.
        Try

            ' This handler must be paired with the RemoveHandler in PrepareToRelease, or the
            ' DtmContext keeps this control alive and keeps calling it.
            AddHandler CType(m_IDtm, CDtmMain).DtmContext.DtmEvent, AddressOf Me.DtmEvent


            'Color
            Me.BackColor = CJaldetoStyleGuideColors.COLOR_JALDETO_BACKGROUND
            IdentificationArea.BackColor = Color.White

            'Set the company logo
            Dim imagePath As String
            ' If this file is missing, Image.FromFile throws and the labels, the application
            ' control and the translations are all skipped, and Init returns False.
            imagePath = IO.Path.Combine(CType(m_IDtm, CDtmMain).DtmContext.AppPath, "Resources", "krohnelogo.jpg")

            CompanyLogo.Image = Image.FromFile(imagePath)

            'Set the device image
            imagePath = IO.Path.Combine(CType(m_IDtm, CDtmMain).DtmContext.AppPath, "Resources", "device.gif")

            DeviceImage.Image = Image.FromFile(imagePath)


            'Set the device name, version and description
            lblDeviceNameValue.Text = CType(m_IDtm, CDtmMain).DtmContext.DtmInformation.VersionInfoName
            ' These overwrite the designer placeholder texts with the values from the DTM
            ' information.
            lblDescriptionValue.Text = CType(m_IDtm, CDtmMain).DtmContext.DtmInformation.VersionInfoDescriptor
            lblVersionValue.Text = CType(m_IDtm, CDtmMain).DtmContext.DtmInformation.VersionInfoVersion

            'Set background colors of all panels
            ApplicationArea.BackColor = Color.White
            ActionArea.BackColor = CJaldetoStyleGuideColors.COLOR_JALDETO_BACK_ORIENTATION
            StatusBar.BackColor = CJaldetoStyleGuideColors.COLOR_JALDETO_BACK_ORIENTATION

            'Create the application control for the requested function
            Select Case CType(a_FunctionId, FDT12.TFdtFunctionIds)
                ' Any other function id leaves m_AppCtrl as Nothing and ApplicationArea empty, so
                ' Apply and Cancel only close or do nothing.
                Case FDT12.TFdtFunctionIds.FDTFuncIdParameters
                    m_AppCtrl = New CParameter(CType(m_IDtm, CDtmMain).DtmContext)
                    ApplicationArea.Controls.Add(m_AppCtrl)
                    ' Docking after adding makes the view fill ApplicationArea and follow its
                    ' anchors on resize.
                    m_AppCtrl.Dock = DockStyle.Fill
                Case FDT12.TFdtFunctionIds.FDTFuncIdDiagnosis
                    m_AppCtrl = New CDiagnosis(CType(m_IDtm, CDtmMain).DtmContext)
                    ApplicationArea.Controls.Add(m_AppCtrl)
                    m_AppCtrl.Dock = DockStyle.Fill
                Case FDT12.TFdtFunctionIds.FDTFuncIdMonitor
                    m_AppCtrl = New CMonitor(CType(m_IDtm, CDtmMain).DtmContext)
                    ApplicationArea.Controls.Add(m_AppCtrl)
                    m_AppCtrl.Dock = DockStyle.Fill
            End Select

            'Set the language of all UI elements
            SetLanguage()
            Return True

        Catch ex As Exception
            CType(m_IDtm, CDtmMain).DtmContext.Tracer.TraceException(System.Reflection.MethodBase.GetCurrentMethod, ex, True)
            Return False
        End Try
    End Function

    'Obtain the fdtFunctionId from the XML structure of the function call
    Private Function GetFunctionId(ByVal a_FunctionCall As String) As Integer

        ' Only the first FDTFunctionCall element is read, and the attribute is matched by its
        ' qualified name, so the prefix must be "func". For example, func:functionId="12" gives
        ' 12.
        Dim xmlDoc As XmlDocument
        Dim xmlNodes As Xml.XmlNodeList
        Dim functionIdText As String

        xmlDoc = New System.Xml.XmlDocument()
        xmlDoc.LoadXml(a_FunctionCall)
        xmlNodes = xmlDoc.GetElementsByTagName("FDTFunctionCall")

        'Get FdtFunctionId
        functionIdText = xmlNodes(0).Attributes.GetNamedItem("func:functionId").Value
        ' GetFunctionId runs outside the Try in InitializeCtrl, so malformed XML, a missing
        ' FDTFunctionCall element or functionId attribute, or a non-numeric id throws to Init,
        ' which returns False.
        Return Integer.Parse(functionIdText)

    End Function

    'Obtain the string representation of all gui elements
    Private Sub SetLanguage()

        ' Called at init and again on every SetLanguage event, so the texts follow a language
        ' switch at runtime.
        Dim translator As CTranslator
        translator = CType(m_IDtm, CDtmMain).DtmContext.Translator
        Me.BtnApply.Text = translator.GetEntry("btn_Apply")
        Me.BtnCancel.Text = translator.GetEntry("btn_Cancel")
        Me.BtnOK.Text = translator.GetEntry("btn_OK")
        Me.lblDescription.Text = translator.GetEntry("lbl_Description")
        Me.lblDeviceName.Text = translator.GetEntry("lbl_DeviceName")
        Me.lblVersion.Text = translator.GetEntry("lbl_Version")

    End Sub

#End Region

#Region "Registration Handling"

    ''' <summary>
    ''' Background colors for the panels come from these shared values.
    ''' </summary>
    Public Class CJaldetoStyleGuideColors
        Public Shared COLOR_JALDETO_BTN_PRESSED As Color = Color.FromArgb(75, 115, 188)
        Public Shared COLOR_JALDETO_BTN_UNPRESSED As Color = Color.FromArgb(230, 241, 250)
        Public Shared COLOR_JALDETO_BTN_DISABLED As Color = Color.FromArgb(203, 225, 241)
        Public Shared COLOR_JALDETO_LOGO As Color = Color.FromArgb(0, 62, 162)
        Public Shared COLOR_JALDETO_BACKGROUND As Color = Color.FromArgb(57, 115, 188)
        Public Shared COLOR_JALDETO_NAVIGATION As Color = Color.FromArgb(203, 225, 241)
        Public Shared COLOR_JALDETO_BACK_ORIENTATION As Color = Color.FromArgb(216, 233, 245)
    End Class
    ' The Register function is invoked when this assembly is registered for COM
    ' and registers it to the FDT frame application to be shown.  It 
    ' should be customized for the appropriate ComProtocol name.  
  
    <ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal t As Type)
        ' The DTM is registered under the HART communication protocol id.
        CFdtRegisterServices.Register(t, CFdtRegisterServices.RTCommProtocolId.Hart)

    End Sub

    'The Unregister function unregisters this object from the appropriate category.  
    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal t As Type)
        CFdtRegisterServices.Unregister(t)

    End Sub

#End Region

#Region "User Actions"

    Private Sub BtnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnOK.Click
        ' OK only asks the frame to close; unlike Apply it does not call OnApply.
        CType(m_IDtm, CDtmMain).DtmContext.FdtContainer.CloseActiveXControlRequest(m_InvokeId)
    End Sub

    Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        ' Only the parameter view gets a chance to discard edits before closing.
        If TypeOf (m_AppCtrl) Is CParameter Then
            CType(m_AppCtrl, CParameter).OnCancel()
        End If
        CType(m_IDtm, CDtmMain).DtmContext.FdtContainer.CloseActiveXControlRequest(m_InvokeId)

    End Sub

    Private Sub BtnApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnApply.Click
        If TypeOf (m_AppCtrl) Is CParameter Then
            CType(m_AppCtrl, CParameter).OnApply()
        End If
    End Sub

    ''' <summary>
    ''' Handles DTM events invoked by CDtMMain object
    ''' </summary>
    ''' <param name="a_Event"></param>
    ''' <remarks></remarks>
    Public Sub DtmEvent(ByVal a_Event As TDtmEvents)

        ' All other DTM events are ignored here.
        Select Case a_Event
            Case TDtmEvents.SetLanguage
                SetLanguage()
        End Select
    End Sub
#End Region
End Class
