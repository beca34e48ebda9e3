' Holds the DTM parameter document loaded from DtmParameters.xml and keeps its storage state and
' data set state attributes in step with the matching fields. The channel reference read at load
' time is exposed as ChannelUUID, which CFdtBasicChannelParameter copies into its channel element.
Option Strict On

Imports System.IO
Imports System.Xml

Public Class CDtmParameters
    Private m_DtmContext As CDtmContext
    Private m_DtmParametersXml As XmlDocument = New XmlDocument()
    Private m_StorageState As TFdtStorageState = TFdtStorageState.fss_persistent
    Private m_DataSetState As TFdtDataSetStaate = TFdtDataSetStaate.dss_default
    Private m_ChannelUUID As String

    Public Sub New(ByVal a_DtmContext As CDtmContext)
        m_DtmContext = a_DtmContext

        LoadDtmParameters()
    End Sub

    Private Sub LoadDtmParameters()
        Dim sr As StreamReader
        Dim lst As XmlNodeList

        sr = New StreamReader(m_DtmContext.AppPath + "\XMLData\DtmParameters.xml")
        m_DtmParametersXml.LoadXml(sr.ReadToEnd())
        sr.Close()

        'Set default storage state and dataset state
        lst = m_DtmParametersXml.GetElementsByTagName("FDT")
        ' Forced to persistent and default so the document matches the initial values of
        ' m_StorageState and m_DataSetState.
        lst(0).Attributes.GetNamedItem("fdt:storageState").Value = "persistent"
        lst(0).Attributes.GetNamedItem("fdt:dataSetState").Value = "default"

        lst = m_DtmParametersXml.GetElementsByTagName("fdt:ChannelReference")
        ' Only the first fdt:ChannelReference element is read.
        m_ChannelUUID = lst(0).Attributes.GetNamedItem("idref").Value
        'Don't assign any content to channel parameter xml => has to be done as initiated by the host in reading according to SYSALIX scenarios
    End Sub

    ''' <summary>
    ''' The field is updated for any value, but the attribute is rewritten only for the two listed
    ''' states.
    ''' </summary>
    Public Sub SetStorageState(ByVal a_StorageState As TFdtStorageState)
        m_StorageState = a_StorageState
        Dim lst As XmlNodeList
        lst = m_DtmParametersXml.GetElementsByTagName("FDT")
        Select Case a_StorageState
            Case TFdtStorageState.fss_persistent
                lst(0).Attributes.GetNamedItem("fdt:storageState").Value = "persistent"
            Case TFdtStorageState.fss_transient
                lst(0).Attributes.GetNamedItem("fdt:storageState").Value = "transient"
        End Select

    End Sub

    ''' <summary>
    ''' Same rule as SetStorageState: a value outside the four listed cases changes the field but
    ''' leaves the attribute as it was.
    ''' </summary>
    Public Sub SetDataSetState(ByVal a_DataSetState As TFdtDataSetStaate)
        m_DataSetState = a_DataSetState
        Dim lst As XmlNodeList
        lst = m_DtmParametersXml.GetElementsByTagName("FDT")
        Select Case a_DataSetState
            Case TFdtDataSetStaate.dss_default
                lst(0).Attributes.GetNamedItem("fdt:dataSetState").Value = "default"
            Case TFdtDataSetStaate.dss_validModified
                lst(0).Attributes.GetNamedItem("fdt:dataSetState").Value = "validModified"
            Case TFdtDataSetStaate.dss_invalidModified
                lst(0).Attributes.GetNamedItem("fdt:dataSetState").Value = "invalidModified"
            Case TFdtDataSetStaate.dss_allDataLoaded
                lst(0).Attributes.GetNamedItem("fdt:dataSetState").Value = "allDataLoaded"
        End Select
    End Sub

    Public ReadOnly Property StorageState() As TFdtStorageState
        Get
            Return m_StorageState
        End Get
    End Property

    Public ReadOnly Property DataSetState() As TFdtDataSetStaate
        Get
            Return m_DataSetState
        End Get
    End Property

    ''' <summary>
    ''' Serialized from the current document on each read, so it includes the latest state changes.
    ''' </summary>
    Public ReadOnly Property DtmParametersXml() As String
        Get
            Return m_DtmParametersXml.OuterXml
        End Get
    End Property

    Public ReadOnly Property ChannelUUID() As String
        Get
            Return m_ChannelUUID
        End Get
    End Property
End Class
