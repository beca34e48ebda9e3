' Keeps the DTM function list from DtmFunctions.xml as an editable XmlDocument, lets callers
' enable or disable functions by their fdt:name, and hands out the list with translation entries
' resolved. Changes made through SetEnabled raise DtmFunctionsChanged. A language change reported
' by the context raises it too, so listeners know to re-read DtmFunctionsXml.
Option Strict On

Imports System.IO
Imports System.Xml

Public Class CDtmFunctions
    Private m_DtmContext As CDtmContext
    Private m_DtmFunctionsXml As String
    Private m_DtmFunctions As System.Xml.XmlDocument
    Private m_DtmFunctionsResolved As String

    Public Sub New(ByVal a_DtmContext As CDtmContext)
        m_DtmContext = a_DtmContext

        LoadDtmFunctions()

        AddHandler m_DtmContext.DtmEvent, AddressOf DtmEvent
    End Sub

    Private Sub LoadDtmFunctions()
        Dim sr As New StreamReader(m_DtmContext.AppPath + "\XMLData\DtmFunctions.xml")
        m_DtmFunctionsXml = sr.ReadToEnd()
        sr.Close()

        m_DtmFunctions = New XmlDocument
        m_DtmFunctions.LoadXml(m_DtmFunctionsXml)
        m_DtmFunctionsResolved = m_DtmContext.Translator.ResolveTranslationEntries(m_DtmFunctionsXml)
    End Sub

    ''' <summary>
    ''' Applies each name with the flag at the same index, suppressing per-item events, then raises
    ''' one DtmFunctionsChanged at the end. It stops at the first name that fails and returns False
    ''' without raising the event, and earlier items stay changed.
    ''' </summary>
    Public Function SetEnabled(ByVal a_FdtNames As String(), ByVal a_Enabled As Boolean()) As Boolean
        'if more than one function to change
        Dim i As Integer

        For i = 0 To a_FdtNames.Length - 1
            'set next functions state
            If Not SetEnabled(a_FdtNames(i), a_Enabled(i), True) Then Return False
        Next i

        'now raise event
        RaiseEvent DtmFunctionsChanged()

        Return True
    End Function

    ''' <summary>
    ''' Writes 1 or 0 to the enabled attribute of the first Status child of the named function.
    ''' Returns False when the function is not found, has no children, or has no Status child.
    ''' </summary>
    Public Function SetEnabled(ByVal a_FdtName As String, Optional ByVal a_Enabled As Boolean = True, Optional ByVal a_SuppressEvent As Boolean = False) As Boolean
        'Get the function node from xml
        Dim funcnode As XmlNode = GetFunctionNode(a_FdtName)

        'if there is no function, there can't be a status node
        If funcnode Is Nothing OrElse funcnode.ChildNodes.Count = 0 Then
            Return False
        End If

        'Look for the status element
        For Each node As XmlNode In funcnode.ChildNodes
            If node.Name = "Status" Then
                'change enabled state
                If a_Enabled Then
                    node.Attributes.GetNamedItem("enabled").Value = "1"
                Else
                    node.Attributes.GetNamedItem("enabled").Value = "0"
                End If
                'Fire event if needed
                If Not a_SuppressEvent Then RaiseEvent DtmFunctionsChanged()
                Return True
            End If
        Next
        'status node not found => return false
        Return False
    End Function

    ''' <summary>
    ''' StandardFunction elements are searched before Function elements, and the first element whose
    ''' fdt:name matches is returned.
    ''' </summary>
    Private Function GetFunctionNode(ByVal a_FdtName As String) As XmlNode
        Dim functypes As String()
        functypes = New String() {"StandardFunction", "Function"}
        For Each functype As String In functypes
            Dim lst As XmlNodeList = m_DtmFunctions.GetElementsByTagName(functype)
            If lst.Count > 0 Then
                For i As Integer = 0 To lst.Count - 1
                    If lst(i).Attributes.GetNamedItem("fdt:name").Value = a_FdtName Then
                        Return lst(i)
                    End If
                Next
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Resolved on every read from the live document, so the result reflects both enabled changes
    ''' and the current language.
    ''' </summary>
    Public ReadOnly Property DtmFunctionsXml() As String
        Get
            Return m_DtmContext.Translator.ResolveTranslationEntries(m_DtmFunctions.OuterXml)
        End Get
    End Property

    Public Event DtmFunctionsChanged()


    ''' <summary>
    ''' Only SetLanguage is handled; state change events are ignored here.
    ''' </summary>
    Public Sub DtmEvent(ByVal a_Event As TDtmEvents)
        If a_Event = TDtmEvents.SetLanguage Then
            RaiseEvent DtmFunctionsChanged()
        End If
    End Sub
End Class
