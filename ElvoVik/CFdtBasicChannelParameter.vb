Imports System.Xml
Imports System.IO

''' <summary>
''' used to access the fdt data chanel parameter data and the fdt user information data
''' and provide this data to the dtm/hmi
''' </summary>
''' <remarks></remarks>
Public Class CFdtBasicChannelParameter
    ''' <summary>
    ''' Channel document built once in the constructor. Later changes to the tag, version or UUID
    ''' are not copied into it.
    ''' </summary>
    Private m_DtmContext As CDtmContext
    Private m_ChannelParameterXml As New XmlDocument()
    Public Sub New(ByVal a_dtmcontext As CDtmContext)
        m_DtmContext = a_dtmcontext
        LoadChannelParameterXml()
    End Sub
    Private Sub LoadChannelParameterXml()
        Dim sr As StreamReader
        Dim nodes As XmlNodeList

        'load xml file
        sr = New StreamReader(m_DtmContext.AppPath + "\XMLData\FDTBasicChannelParameter.xml")
        m_ChannelParameterXml.LoadXml(sr.ReadToEnd())
        sr.Close()

        'Set version information 
        'localtag not set because not known at startup
        nodes = m_ChannelParameterXml.GetElementsByTagName("fdt:VersionInformation")
        ' The descriptor is not copied; only these four version fields are.
        nodes(0).Attributes.GetNamedItem("name").Value = m_DtmContext.DtmInformation.VersionInfoName
        nodes(0).Attributes.GetNamedItem("vendor").Value = m_DtmContext.DtmInformation.VersionInfoVendor
        nodes(0).Attributes.GetNamedItem("version").Value = m_DtmContext.DtmInformation.VersionInfoVersion
        nodes(0).Attributes.GetNamedItem("date").Value = m_DtmContext.DtmInformation.VersionInfoDate

        nodes = m_ChannelParameterXml.GetElementsByTagName("FDTBasicChannel")
        ' Taken at construction, when SetFdtContainer has not yet been called.
        nodes(0).Attributes.GetNamedItem("fdt:tag").Value = m_DtmContext.SystemTag
        nodes(0).Attributes.GetNamedItem("fdt:id").Value = m_DtmContext.DtmParameters.ChannelUUID
    End Sub

    Public ReadOnly Property ChannelParameterXml() As String
        Get
            Return m_ChannelParameterXml.OuterXml
        End Get
    End Property
End Class
