' Displays a single knowledge-base article and collects a helpfulness vote for it. On the first
' request, Page_Load loads the article named by the "kbaid" query value into a KnowledgeBase
' object. It then reads display settings from an XML file through Get_Settings, builds the
' "applies to" list, hides empty sections, and only then data-binds so bound expressions see the
' loaded values. The article ID is stored in a hidden field, so a postback can record the chosen
' response through SetFeedback without reloading the article.
Imports System.Xml

Public Class kbview
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Region ID from app settings, passed to the KnowledgeBase object before the article is
    ''' fetched.
    ''' </summary>
    Dim intRegionID As Integer = System.Configuration.ConfigurationSettings.AppSettings("Region")

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following procedure is required by the Web Form Designer
    'It can be modified using the Web Form Designer.  
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub
#End Region

    'Variables from Settings Page
    Private strTitle As String
    Private strProvidedBy As String
    Private strProvidedByEmail As String
    Private strPoweredBy As String
    Private strPoweredByURL As String

    ''' <summary>
    ''' A fresh instance is created per request; on a postback it is only used for SetFeedback.
    ''' </summary>
    Public oKnowledgeBase As New KnowledgeBase

    ''' <summary>
    ''' These properties expose the settings that Get_Settings reads. They stay Nothing on
    ''' postbacks, when Get_Settings is not called.
    ''' </summary>
    Public Property Title() As String
        Get
            Return strTitle
        End Get
        Set(ByVal Value As String)
            strTitle = Value
        End Set
    End Property
    Public Property ProvidedBy() As String
        Get
            Return strProvidedBy
        End Get
        Set(ByVal Value As String)
            strProvidedBy = Value
        End Set
    End Property
    Public Property ProvidedByEmail() As String
        Get
            Return strProvidedByEmail
        End Get
        Set(ByVal Value As String)
            strProvidedByEmail = Value
        End Set
    End Property
    Public Property PoweredBy() As String
        Get
            Return strPoweredBy
        End Get
        Set(ByVal Value As String)
            strPoweredBy = Value
        End Set
    End Property
    Public Property PoweredByURL() As String
        Get
            Return strPoweredByURL
        End Get
        Set(ByVal Value As String)
            strPoweredByURL = Value
        End Set
    End Property

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim intKBArticleID As Integer
        Dim sbAppliesTo As New System.Text.StringBuilder
        If Page.IsPostBack = False Then
            divVote.Visible = True
            divVoteComplete.Visible = False
            ' A missing or non-numeric kbaid skips loading and data-binding entirely.
            If IsNumeric(Request.QueryString("kbaid")) Then
                intKBArticleID = Request.QueryString("kbaid")
                oKnowledgeBase.ArticleID = intKBArticleID
                oKnowledgeBase.Region = intRegionID
                oKnowledgeBase.GetKnowledgeBaseArticle()
                Get_Settings()

                ' Only non-empty groups become list items; if just Group1 and Group3 are set, the
                ' list has two items.
                If oKnowledgeBase.ArticleGroup1 <> "" Then
                    sbAppliesTo.Append("<li>" & oKnowledgeBase.ArticleGroup1 & "</li>")
                End If
                If oKnowledgeBase.ArticleGroup2 <> "" Then
                    sbAppliesTo.Append("<li>" & oKnowledgeBase.ArticleGroup2 & "</li>")
                End If
                If oKnowledgeBase.ArticleGroup3 <> "" Then
                    sbAppliesTo.Append("<li>" & oKnowledgeBase.ArticleGroup3 & "</li>")
                End If
                If oKnowledgeBase.ArticleGroup4 <> "" Then
                    sbAppliesTo.Append("<li>" & oKnowledgeBase.ArticleGroup4 & "</li>")
                End If
                If oKnowledgeBase.ArticleGroup5 <> "" Then
                    sbAppliesTo.Append("<li>" & oKnowledgeBase.ArticleGroup5 & "</li>")
                End If

                ' Each empty section's container is hidden so no blank heading shows.
                If oKnowledgeBase.Section1 = "" Then
                    divSection1.Visible = False
                End If
                If oKnowledgeBase.Section2 = "" Then
                    divSection2.Visible = False
                End If
                If oKnowledgeBase.Section3 = "" Then
                    divSection3.Visible = False
                End If
                If oKnowledgeBase.Section4 = "" Then
                    divSection4.Visible = False
                End If
                If oKnowledgeBase.Section5 = "" Then
                    divSection5.Visible = False
                End If
                If oKnowledgeBase.Section6 = "" Then
                    divSection6.Visible = False
                End If
                If oKnowledgeBase.Section7 = "" Then
                    divSection7.Visible = False
                End If

                ' Round-trips the article ID in a hidden field for the vote postback below.
                kbaid.Value = intKBArticleID.ToString

                ltAppliesTo.Text = sbAppliesTo.ToString

                Page.DataBind()
            End If
        Else
            divVote.Visible = False
            divVoteComplete.Visible = True
            ' The response is 0 when no option is checked; if several are checked, the last test
            ' wins (3 over 2 over 1).
            Dim intResponse As Integer = 0
            If rbRadio1.Checked = True Then
                intResponse = 1
            End If
            If rbRadio2.Checked = True Then
                intResponse = 2
            End If
            If rbRadio3.Checked = True Then
                intResponse = 3
            End If

            ' Feedback is recorded only when the hidden field still holds a number.
            If IsNumeric(kbaid.Value) Then
                intKBArticleID = kbaid.Value
                oKnowledgeBase.SetFeedback(intKBArticleID, intResponse)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads every Settings element in modules/helpdesk_kb/kbsettings.xml under the application
    ''' root and copies matching child elements into the fields. Names are matched case-sensitively,
    ''' and InnerXml keeps any markup inside an element. A later Settings element overwrites values
    ''' from an earlier one. Any load or parse exception is swallowed, leaving the fields unchanged.
    ''' </summary>
    Function Get_Settings()

        Try
            ' Open the XML document
            Dim xmlDoc As XmlDocument = New XmlDocument()
            ' With no resolver, external DTDs and entities referenced by the file are not fetched.
            xmlDoc.XmlResolver = Nothing

            Dim phypath As String = Request.PhysicalApplicationPath
            Dim path As String = System.IO.Path.Combine(phypath, "modules", "helpdesk_kb", "kbsettings.xml")

            xmlDoc.Load(path)
            Dim ndList As XmlNodeList

            ndList = xmlDoc.GetElementsByTagName("Settings")
            ' Process the list

            Dim xNode As XmlNode
            Dim xNodeChild As XmlNode

            For Each xNode In ndList
                Dim nodeList As XmlNodeList
                nodeList = xNode.ChildNodes

                For Each xNodeChild In nodeList
                    If (0 = String.Compare(xNodeChild.Name, "Title")) Then
                        strTitle = xNodeChild.InnerXml
                    End If
                    If (0 = String.Compare(xNodeChild.Name, "ProvidedBy")) Then
                        strProvidedBy = xNodeChild.InnerXml
                    End If
                    If (0 = String.Compare(xNodeChild.Name, "ProvidedByEmail")) Then
                        strProvidedByEmail = xNodeChild.InnerXml
                    End If
                    If (0 = String.Compare(xNodeChild.Name, "PoweredBy")) Then
                        strPoweredBy = xNodeChild.InnerXml
                    End If
                    If (0 = String.Compare(xNodeChild.Name, "PoweredByURL")) Then
                        strPoweredByURL = xNodeChild.InnerXml
                    End If
                Next
            Next
        Catch e As Exception
        End Try

    End Function

End Class
