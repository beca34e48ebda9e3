Imports System.IO

Imports System.Reflection
Imports System.Xml

Public Class CGDCAbort
    Dim m_DtmContext As CDtmContext
    Dim m_SysalixAbort As XmlDocument

    ''' <summary>
    ''' The abort template is loaded once. A load failure is only traced, and SysalixAbort then throws
    ''' because the document stays Nothing.
    ''' </summary>
    Public Sub New(ByVal a_DtmContext As CDtmContext)
       m_DtmContext = a_DtmContext

        LoadAbort()
    End Sub
    Private Sub LoadAbort()

        Dim SysalixAbortFile As String

        Try
            Dim FileInput As StreamReader = New StreamReader(m_DtmContext.AppPath & "\XMLData\SYSALIXAbort.xml")
            SysalixAbortFile = FileInput.ReadToEnd()
            FileInput.Close()

            m_SysalixAbort = New XmlDocument
            m_SysalixAbort.LoadXml(SysalixAbortFile)

        Catch ex As Exception
            m_DtmContext.Tracer.TraceException(MethodBase.GetCurrentMethod(), ex, True)
        End Try
    End Sub

    Public ReadOnly Property SysalixAbort() As String
        Get
            ' Every call returns the same unmodified template.
            Return m_SysalixAbort.OuterXml()
        End Get

    End Property

End Class
