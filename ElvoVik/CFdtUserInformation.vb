' Parses an FDT user information XML string into read-only session values and a TFdtUserlevel, all
' within the constructor. Attributes of the first FDTUserInformation element are read by exact
' name, and the two boolean flags then override the textual user level.
Imports System.Xml

Public Class CFdtUserInformation
    Private m_loginLocation As String = ""
    Private m_loginTime As String = ""
    Private m_projectName As String = ""
    Private m_sessionDescription As String = ""

    Private m_userLevel As TFdtUserlevel = TFdtUserlevel.Observer

    Public Sub New(ByVal a_UserInfo As String)

        Dim userLevelText As String = ""

        Dim isAdmin As Boolean = False
        Dim isOemService As Boolean = False

        Dim userInfoDocument As New XmlDocument
        ' External resources referenced by the XML are not resolved while it loads.
        userInfoDocument.XmlResolver = Nothing
        userInfoDocument.LoadXml(a_UserInfo)

        ' Throws when no FDTUserInformation element exists, because the first item of the empty
        ' list is Nothing. Attributes with other names are ignored.
        For Each attribute As XmlNode In userInfoDocument.GetElementsByTagName("FDTUserInformation")(0).Attributes

            Select Case attribute.Name
                Case "administrator"
                    ' The comparison ignores case, so "true" and "True" both set the flag, and any
                    ' other value leaves it False.
                    If attribute.Value.ToUpper = "TRUE" Then
                        isAdmin = True
                    End If
                Case "loginLocation"
                    m_loginLocation = attribute.Value
                Case "loginTime"
                    m_loginTime = attribute.Value
                Case "oemService"
                    If attribute.Value.ToUpper = "TRUE" Then
                        isOemService = True
                    End If
                Case "projectName"
                    m_projectName = attribute.Value
                Case "sessionDescription"
                    m_sessionDescription = attribute.Value
                Case "userLevel"
                    userLevelText = attribute.Value
            End Select
        Next

        ' Precedence is oemService, then administrator, then userLevel; for example,
        ' administrator="true" with userLevel="operator" yields Administrator.
        If isOemService Then
            m_userLevel = TFdtUserlevel.OEM
        ElseIf isAdmin Then
            m_userLevel = TFdtUserlevel.Administrator
        Else
            ' Matched case-sensitively, so a missing or unknown value leaves the initial Observer.
            Select Case userLevelText
                Case "observer"
                    m_userLevel = TFdtUserlevel.Observer
                Case "operator"
                    m_userLevel = TFdtUserlevel.Operator
                Case "maintenance"
                    m_userLevel = TFdtUserlevel.Maintenance
                Case "planningEngineer"
                    m_userLevel = TFdtUserlevel.PlanningEngineer
            End Select
        End If

    End Sub

    Public ReadOnly Property UserLevel() As TFdtUserlevel
        Get
            Return m_userLevel
        End Get
    End Property

    Public ReadOnly Property LoginTime() As String
        Get
            Return m_loginTime
        End Get
    End Property
    Public ReadOnly Property LoginLocation() As String
        Get
            Return m_loginLocation
        End Get
    End Property

    Public Property ProjectName() As String
        Get
            Return (m_projectName)
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    Public ReadOnly Property SessionDescription() As String
        Get
            Return (m_sessionDescription)
        End Get
    End Property
End Class
