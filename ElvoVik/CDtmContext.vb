' Holds the shared state of one DTM instance and builds the helper objects that read their XML
' data from the XMLData folder under the install path. The constructor reads the trace settings
' first. It then creates the tracer, translator, DTM information, functions, parameters, channel
' parameter and communicator in a fixed order, because later objects read earlier ones back
' through this context. The host then supplies the container and system tag, the user information
' and the language. SetLanguage and SetDtmState raise DtmEvent, which CDtmInformation and
' CDtmFunctions subscribe to, and ShowMessage turns a message box request into an XML user dialog
' sent through the container.
Option Strict On

Imports System.Xml
Imports System.IO
Imports TorroRo
Imports SYSALIXCommDrv
Imports Jigfdt.Fdt100

Public Class CDtmContext

#Region "Members"
    ''' <summary>
    ''' Dictionary file name and default language code, handed to the translator when it is created.
    ''' </summary>
    Private Const DICT_FILENAME As String = "DtmDictionary"
    Private Const DEFAULT_LANGUAGE As String = "eng"

    Private m_AppPath As String
    ''' <summary>
    ''' Changed only through SetDtmState, so every change raises FdtStateChanged.
    ''' </summary>
    Private m_DtmState As TDtmState
    Private m_FdtContainer As CFdtContainer
    ''' <summary>
    ''' Set by the host in SetFdtContainer and Nothing until then; it is sent with every user dialog
    ''' request.
    ''' </summary>
    Private m_systemTag As String
    Private m_Translator As CTranslator
    Private m_DtmInformation As CDtmInformation
    Private m_FdtUserInformation As CFdtUserInformation
    Private m_DtmFunctions As CDtmFunctions
    ''' <summary>
    ''' Starts True; only SetPrivateDialogEnabledFlag changes it.
    ''' </summary>
    Private m_PrivateDialogEnabled As Boolean = True
    Private m_DtmParameters As CDtmParameters
    Private m_ChannelParameters As CFdtBasicChannelParameter
    Private m_Communication As CCommunicator
    Private m_Tracer As CTrace
    ''' <summary>
    ''' Never assigned inside this class; it is filled in from outside through the MonitorCtrl
    ''' property.
    ''' </summary>
    Private m_MonitorCtrl As CMonitor

#End Region

    Public Sub New(ByVal a_InstPath As String)
        Dim dest As CTrace.TDestination
        Dim filter As CTrace.TTraceFilter

        ' The install path must be stored first, because GetTraceSettings and every loader below
        ' build their file paths from it.
        Me.m_AppPath = a_InstPath
        ' Trace settings are read before the tracer exists, so a read failure is reported in a
        ' message box instead of a trace, and dest and filter keep their default values.
        GetTraceSettings(dest, filter)
        m_Tracer = New CTrace(Me, dest, filter)
        ' The translator is created before the data objects because CDtmInformation and
        ' CDtmFunctions resolve translation entries while they load, and the tracer already exists
        ' for CDtmInformation's error handling.
        m_Translator = New CTranslator(Me, DICT_FILENAME, DEFAULT_LANGUAGE)
        'Inittialize fdt related classes
        m_DtmInformation = New CDtmInformation(Me)
        m_DtmFunctions = New CDtmFunctions(Me)
        m_DtmParameters = New CDtmParameters(Me)
        ' Built after DtmInformation and DtmParameters because its loader copies version
        ' information and the channel UUID from them; SystemTag is still Nothing at this point.
        m_ChannelParameters = New CFdtBasicChannelParameter(Me)
        m_Communication = New CCommunicator(Me)
    End Sub

    ''' <summary>
    ''' Stores the state, then raises FdtStateChanged; CDtmInformation handles every DtmEvent, so
    ''' this also makes it retranslate its XML.
    ''' </summary>
    Friend Sub SetDtmState(ByVal a_state As TDtmState)
        m_DtmState = a_state

        RaiseEvent DtmEvent(TDtmEvents.FdtStateChanged)
    End Sub

#Region "FdtDataChannel"

    ''' <summary>
    ''' Must be called before ShowMessage, which sends its dialogs through the container wrapped
    ''' here.
    ''' </summary>
    Public Sub SetFdtContainer(ByVal a_IFdtContainer As Jigfdt.Fdt100.IFdtContainer, ByVal a_SystemTag As String)
        m_FdtContainer = New CFdtContainer(Me, a_IFdtContainer)
        m_systemTag = a_SystemTag
    End Sub

#End Region

#Region "FdtUserInformation"
    ''' <summary>
    ''' Must be called before UserLevel is read, since that property reads the object created here.
    ''' </summary>
    Public Sub SetFdtUserInformation(ByVal a_UserInfo As String)
        m_FdtUserInformation = New CFdtUserInformation(a_UserInfo)
    End Sub
#End Region

#Region "FdtUserDialog"
    ''' <summary>
    ''' This method is called to show a message from the fdt system
    ''' </summary>
    ''' <param name="a_message">Message text to show</param>
    ''' <param name="a_caption">Message caption</param>
    ''' <param name="a_button">Buttons to add to the message</param>
    ''' <param name="a_icon">An icon to show in the message</param>
    ''' <param name="a_defaultButton">Sets the default button of the message (shows which button has the focus)</param>
    ''' <returns>The button pressed by the user as a dialog result</returns>
    ''' <remarks>should be used to interact with the user in fdt like defined</remarks>
    Public Function ShowMessage(ByVal a_message As String, ByVal a_caption As String, _
                                ByVal a_button As MessageBoxButtons, ByVal a_icon As MessageBoxIcon, _
                                ByVal a_defaultButton As MessageBoxDefaultButton) As System.Windows.Forms.DialogResult
        ' Starts empty and is sized by the button case below; its entries are the button names
        ' used to choose messageDefault.
        Dim buttons() As String = New String() {}
        Dim doc As XmlDocument
        Dim nodes As XmlNodeList
        ' The template is reloaded from disk on each call, so values written below never carry
        ' over to the next message.
        Dim sr As New StreamReader(m_AppPath + "\XMLData\UserMessage.xml")
        Dim xmldoc As New XmlDocument

        xmldoc.LoadXml(sr.ReadToEnd())
        sr.Close()

        nodes = xmldoc.GetElementsByTagName("TextLine")
        ' Only the first TextLine element and the first FDTUserMessage element of the template are
        ' filled in.
        nodes.Item(0).Attributes.GetNamedItem("fdt:string").Value = a_message

        nodes = xmldoc.GetElementsByTagName("FDTUserMessage")
        nodes.Item(0).Attributes.GetNamedItem("title").Value = a_caption

        ' Error, Information and Question each get their own message type; every other icon value,
        ' including none, becomes messageExclamation.
        Select Case a_icon
            Case MessageBoxIcon.Error
                nodes.Item(0).Attributes.GetNamedItem("messageType").Value = "messageStop"
            Case MessageBoxIcon.Information
                nodes.Item(0).Attributes.GetNamedItem("messageType").Value = "messageInformation"
            Case MessageBoxIcon.Question
                nodes.Item(0).Attributes.GetNamedItem("messageType").Value = "messageQuestion"
            Case Else
                nodes.Item(0).Attributes.GetNamedItem("messageType").Value = "messageExclamation"
        End Select

        Select Case a_button
            Case MessageBoxButtons.AbortRetryIgnore
                nodes.Item(0).Attributes.GetNamedItem("messageButtons").Value = "buttonsAbortRetryIgnore"
                ReDim buttons(2)
                buttons(0) = "buttonAbort"
                buttons(1) = "buttonRetry"
                buttons(2) = "buttonIgnore"
            Case MessageBoxButtons.OKCancel
                nodes.Item(0).Attributes.GetNamedItem("messageButtons").Value = "buttonsOkCancel"
                ReDim buttons(1)
                buttons(0) = "buttonOk"
                buttons(1) = "buttonCancel"
            Case MessageBoxButtons.RetryCancel
                nodes.Item(0).Attributes.GetNamedItem("messageButtons").Value = "buttonsRetryCancel"
                ReDim buttons(1)
                buttons(0) = "buttonRetry"
                buttons(1) = "buttonCancel"
            Case MessageBoxButtons.YesNo
                nodes.Item(0).Attributes.GetNamedItem("messageButtons").Value = "buttonsYesNo"
                ReDim buttons(1)
                buttons(0) = "buttonYes"
                buttons(1) = "buttonNo"
            Case MessageBoxButtons.YesNoCancel
                nodes.Item(0).Attributes.GetNamedItem("messageButtons").Value = "buttonsYesNoCancel"
                ReDim buttons(2)
                buttons(0) = "buttonYes"
                buttons(1) = "buttonNo"
                buttons(2) = "buttonCancel"
            ' Any value not listed above gives a single OK button.
            Case Else   'MessageBoxButtons.OK
                nodes.Item(0).Attributes.GetNamedItem("messageButtons").Value = "buttonsOk"
                ReDim buttons(0)
                buttons(0) = "buttonOk"
        End Select

        ' A default button beyond the number of buttons falls back to the first one: for YesNo
        ' with Button3, buttons.Length is 2, not 3, so messageDefault becomes buttonYes.
        Select Case a_defaultButton
            Case MessageBoxDefaultButton.Button1
                nodes.Item(0).Attributes.GetNamedItem("messageDefault").Value = buttons(0)
            Case MessageBoxDefaultButton.Button2
                If buttons.Length >= 2 Then
                    nodes.Item(0).Attributes.GetNamedItem("messageDefault").Value = buttons(1)
                Else
                    nodes.Item(0).Attributes.GetNamedItem("messageDefault").Value = buttons(0)
                End If
            Case MessageBoxDefaultButton.Button3
                If buttons.Length = 3 Then
                    nodes.Item(0).Attributes.GetNamedItem("messageDefault").Value = buttons(2)
                Else
                    nodes.Item(0).Attributes.GetNamedItem("messageDefault").Value = buttons(0)
                End If
        End Select

        doc = New XmlDocument
        ' With no resolver set, the container's reply is parsed without fetching any external
        ' resource it refers to.
        doc.XmlResolver = Nothing
        ' The filled template goes to the container together with the system tag, and the returned
        ' string is the answered user message.
        doc.LoadXml(m_FdtContainer.UserDialog(Me.SystemTag, xmldoc.OuterXml))
        nodes = doc.GetElementsByTagName("FDTUserMessage")

        ' The resultMessage attribute of the reply names the pressed button; nobutton is reported
        ' as DialogResult.No.
        Select Case nodes(0).Attributes.GetNamedItem("resultMessage").Value
            Case "nobutton" : Return DialogResult.No
            Case "buttonAbort" : Return DialogResult.Abort
            Case "buttonRetry" : Return DialogResult.Retry
            Case "buttonIgnore" : Return DialogResult.Ignore
            Case "buttonOk" : Return DialogResult.OK
            Case "buttonCancel" : Return DialogResult.Cancel
            Case "buttonYes" : Return DialogResult.Yes
            Case "buttonNo" : Return DialogResult.No
        End Select

    End Function

#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Returns False and changes nothing when the LCID is not among the languages read from
    ''' DtmInformation.xml.
    ''' </summary>
    Public Function SetLanguage(ByVal a_LCID As Integer) As Boolean
        ' The translator's language is set before the event is raised, so handlers retranslate
        ' using the new language; CDtmFunctions answers the event by raising DtmFunctionsChanged.
        If LanguageSupported(a_LCID) Then
            'Change language property of the translator 
            m_Translator.SetLanguage(a_LCID)
            'Fire the language changed event
            RaiseEvent DtmEvent(TDtmEvents.SetLanguage)
            Return True
        Else
            Return False
        End If
    End Function
    Public Sub SetPrivateDialogEnabledFlag(ByVal a_Enabled As Boolean)
        m_PrivateDialogEnabled = a_Enabled
    End Sub
#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Linear search of the supported language IDs; if DtmInformation.xml failed to load, the list
    ''' is empty and every ID is rejected.
    ''' </summary>
    Private Function LanguageSupported(ByVal a_languageId As Integer) As Boolean
        'Check if language id is provided by dtm - we have to look at the dtm information xml which is part of the dict
        'the supported languages collection is member of the dtm information
        Dim language As Integer
        For Each language In m_DtmInformation.SupportedLanguages
            If language = a_languageId Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Reads the destination and filter attributes of the first Trace element in ElvoVik.xml. An
    ''' attribute value other than the listed ones leaves the matching ByRef argument unchanged.
    ''' </summary>
    Private Sub GetTraceSettings(ByRef a_dest As CTrace.TDestination, ByRef a_filter As CTrace.TTraceFilter)
        Dim doc As Xml.XmlDocument
        Dim nodes As Xml.XmlNodeList
        Dim sr As StreamReader = Nothing

        Try
            Dim filename As String = m_AppPath + "\XMLData\ElvoVik.xml"
            sr = New StreamReader(filename)
            doc = New XmlDocument()
            doc.LoadXml(sr.ReadToEnd())
            nodes = doc.GetElementsByTagName("Trace")
            Select Case nodes(0).Attributes.GetNamedItem("destination").Value
                Case "NoOutput" : a_dest = CTrace.TDestination.NoOutput
                Case "DebugOut" : a_dest = CTrace.TDestination.DebugOutput
                Case "ExternalFile" : a_dest = CTrace.TDestination.ExternalFile
            End Select
            Select Case nodes(0).Attributes.GetNamedItem("filter").Value
                Case "All" : a_filter = CTrace.TTraceFilter.All
                Case "Warning" : a_filter = CTrace.TTraceFilter.Warnings
                Case "Error" : a_filter = CTrace.TTraceFilter.Errors
            End Select
        Catch ex As Exception
            ' Any failure, such as a missing file or a missing Trace element, goes to a message
            ' box because the tracer does not exist yet.
            Dim msg As String = "An Exception occured in Method CDtmContext.GetTraceSettings. " + vbNewLine + _
                                "Source: " + ex.Source + vbNewLine + _
                                "Message: " + ex.Message
            Dim caption As String = "An exception occured"
            MessageBox.Show(msg, caption, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        Finally
            ' The reader is closed on every path, including after an exception.
            If sr IsNot Nothing Then sr.Close()
        End Try

    End Sub

#End Region

#Region " properties "
    Public ReadOnly Property AppPath() As String
        Get
            Return m_AppPath
        End Get
    End Property
    Public ReadOnly Property DtmState() As TDtmState
        Get
            Return m_DtmState
        End Get
    End Property
    Public ReadOnly Property FdtContainer() As CFdtContainer
        Get
            Return m_FdtContainer
        End Get
    End Property
    Public ReadOnly Property SystemTag() As String
        Get
            Return m_systemTag
        End Get
    End Property
    Public ReadOnly Property Translator() As CTranslator
        Get
            Return m_Translator
        End Get
    End Property
    ''' <summary>
    ''' Needs SetFdtUserInformation to have run first; before that m_FdtUserInformation is Nothing.
    ''' </summary>
    Public ReadOnly Property UserLevel() As TFdtUserlevel
        Get
            Return m_FdtUserInformation.UserLevel
        End Get
    End Property
    Public ReadOnly Property DtmInformation() As CDtmInformation
        Get
            Return m_DtmInformation
        End Get
    End Property
    Public ReadOnly Property DtmFunctions() As CDtmFunctions
        Get
            Return m_DtmFunctions
        End Get
    End Property
    Public ReadOnly Property PrivateDialogEnabled() As Boolean
        Get
            Return m_PrivateDialogEnabled
        End Get
    End Property
    Public ReadOnly Property DtmParameters() As CDtmParameters
        Get
            Return m_DtmParameters
        End Get
    End Property
    Public ReadOnly Property ChannelParameter() As CFdtBasicChannelParameter
        Get
            Return m_ChannelParameters
        End Get
    End Property
    Public ReadOnly Property Communication() As CCommunicator
        Get
            Return m_Communication
        End Get
    End Property
    Public ReadOnly Property Tracer() As CTrace
        Get
            Return m_Tracer
        End Get
    End Property
    Public Property MonitorCtrl() As CMonitor
        Get
            Return m_MonitorCtrl
        End Get
        Set(ByVal value As CMonitor)
            m_MonitorCtrl = value
        End Set
    End Property
    ''' <summary>
    ''' Raised with FdtStateChanged by SetDtmState and with SetLanguage by SetLanguage.
    ''' </summary>
    Public Event DtmEvent(ByVal a_Event As TDtmEvents)
#End Region

End Class
