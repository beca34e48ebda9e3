' Loads DtmInformation.xml once, keeps both the raw text and a translated copy, and extracts the
' supported language IDs and version fields from the translated copy. The context uses the
' language list to accept or reject SetLanguage, and CFdtBasicChannelParameter copies the version
' fields. Every context event retranslates the copy returned by DtmInformationXml.
Option Strict On

Imports System.IO
Imports System.Xml

Public Class CDtmInformation

    Private m_DtmContext As CDtmContext
    Private m_DtmInformation As String
    Private m_DtmInformationResolved As String
    ''' <summary>
    ''' Declared with upper bound -1, so it starts as an empty array rather than Nothing.
    ''' </summary>
    Private m_SupportedLanguages(-1) As Integer
    Private m_Name As String
    Private m_Vendor As String
    Private m_Version As String
    Private m_Date As String
    Private m_Descriptor As String

    Public Sub New(ByVal a_DtmContext As CDtmContext)
        m_DtmContext = a_DtmContext
        ' Load dtm information xml
        LoadDtmInformation()
        AddHandler m_DtmContext.DtmEvent, AddressOf DtmEvent
    End Sub

    Private Sub LoadDtmInformation()
        Dim supportedLanguageNodes As XmlNodeList
        Dim sr As StreamReader

        Dim doc As XmlDocument
        Dim lst As XmlNodeList

        Try
            Dim filename As String = m_DtmContext.AppPath + "\XMLData\DtmInformation.xml"
            sr = New StreamReader(filename)
            m_DtmInformation = sr.ReadToEnd()
            sr.Close()

            m_DtmInformationResolved = m_DtmContext.Translator.ResolveTranslationEntries(m_DtmInformation)

            doc = New XmlDocument()
            doc.LoadXml(m_DtmInformationResolved)

            supportedLanguageNodes = doc.GetElementsByTagName("fdt:LanguageId")
            For Each node As XmlNode In supportedLanguageNodes
                ' Grows the array by one slot per node: a length of 2 becomes upper bound 2, which
                ' gives three slots, and the new last slot receives the parsed languageId.
                ReDim Preserve m_SupportedLanguages(m_SupportedLanguages.Length)
                m_SupportedLanguages(m_SupportedLanguages.Length - 1) = Integer.Parse(node.Attributes.GetNamedItem("languageId").Value)
            Next

            'Extract the Version information from the Dtm Information
            lst = doc.GetElementsByTagName("fdt:VersionInformation")
            ' Taken from the first fdt:VersionInformation element only, and not refreshed when the
            ' language changes.
            m_Name = lst(0).Attributes.GetNamedItem("name").Value
            m_Vendor = lst(0).Attributes.GetNamedItem("vendor").Value
            m_Version = lst(0).Attributes.GetNamedItem("version").Value
            m_Date = lst(0).Attributes.GetNamedItem("date").Value
            m_Descriptor = lst(0).Attributes.GetNamedItem("descriptor").Value
        Catch ex As Exception
            ' Any failure is traced; fields set before the failure keep their values and the rest
            ' stay unset.
            m_DtmContext.Tracer.TraceException(System.Reflection.MethodBase.GetCurrentMethod(), ex, True)
        End Try
    End Sub

    Public ReadOnly Property DtmInformationXml() As String
        Get
            Return m_DtmInformationResolved
        End Get
    End Property

    ''' <summary>
    ''' Returns the field array itself, not a copy.
    ''' </summary>
    Public ReadOnly Property SupportedLanguages() As Integer()
        Get
            Return m_SupportedLanguages
        End Get
    End Property

    Public ReadOnly Property VersionInfoName() As String
        Get
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property VersionInfoVendor() As String
        Get
            Return m_Vendor
        End Get
    End Property

    Public ReadOnly Property VersionInfoVersion() As String
        Get
            Return m_Version
        End Get
    End Property

    Public ReadOnly Property VersionInfoDate() As String
        Get
            Return m_Date
        End Get
    End Property

    Public ReadOnly Property VersionInfoDescriptor() As String
        Get
            Return m_Descriptor
        End Get
    End Property

    ''' <summary>
    ''' Runs on every context event, not only language changes, and always starts again from the
    ''' untranslated text.
    ''' </summary>
    Public Sub DtmEvent(ByVal a_event As TDtmEvents)
        'Retranslate dtm information
        m_DtmInformationResolved = m_DtmContext.Translator.ResolveTranslationEntries(m_DtmInformation)
    End Sub
End Class
