' Serves one knowledge base article, fetched by ID through the KnowledgeBase object, as an XML
' document to web service callers. The web method loads the article, escapes ampersands in the
' plain-text fields, then concatenates an XML string in which short fields are written as escaped
' text and the headings and sections are wrapped in CDATA blocks. CDataText keeps any "]]>" inside
' that content from closing its block early. The finished string is parsed by XmlDocument.LoadXml,
' so any field that slips past the escaping surfaces as a parse error rather than as bad output.
Imports versatility
Imports System.Web.Services
Imports System.Xml

<WebService(Namespace:="http://alreren.com/webservices/")> _
Public Class knowledgebase1
    Inherits System.Web.Services.WebService

#Region " Web Services Designer Generated Code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()

        'Add your own initialization code after the InitializeComponent() call

    End Sub

    'Required by the Web Services Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Web Services Designer
    'It can be modified using the Web Services Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    ''' <summary>
    ''' Releases the container made in InitializeComponent only on an explicit dispose, not when
    ''' called with disposing False, then lets the base class clean up.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        'CODEGEN: This procedure is required by the Web Services Designer
        'Do not modify it using the code editor.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

    ''' <summary>
    ''' Returns a single Article element inside a KB root; the ID is handed straight to the
    ''' KnowledgeBase object with no check here, so what an unknown ID yields depends on what that
    ''' object leaves in its fields.
    ''' </summary>
    <WebMethod()> Public Function GetKnowledgeBaseArticleByID(ByVal intArticleID As Integer) As XmlDocument

        'Variable Declarations
        Dim KnowledgeBase As New KnowledgeBase
        Dim xmlDocOutput As New XmlDocument()                   'XML Document to hold the XML data.
        Dim boolSecurityPass As Boolean                         'Boolean value used to store the results of the security check.

        'Configure the KnowledgeBase object.
        boolSecurityPass = False
        ' The ID has to be set before GetKnowledgeBaseArticle is called, and every field read
        ' below comes from the object as that call leaves it.
        KnowledgeBase.ArticleID = intArticleID
        KnowledgeBase.GetKnowledgeBaseArticle()

        ' Ampersands are escaped here, before the "<" replacements in the XML string, so that the
        ' "&" of each "&lt;" added later is not itself turned into "&amp;". Example: "R&D <x>"
        ' becomes "R&amp;D <x>" here and "R&amp;D &lt;x>" below; the ">" is left as it is, which
        ' XML allows in text.
        KnowledgeBase.ArticleTitle = Replace(KnowledgeBase.ArticleTitle, "&", "&amp;")
        KnowledgeBase.Category = Replace(KnowledgeBase.Category, "&", "&amp;")
        KnowledgeBase.ArticleGroup1 = Replace(KnowledgeBase.ArticleGroup1, "&", "&amp;")
        KnowledgeBase.ArticleGroup2 = Replace(KnowledgeBase.ArticleGroup2, "&", "&amp;")
        KnowledgeBase.ArticleGroup3 = Replace(KnowledgeBase.ArticleGroup3, "&", "&amp;")
        KnowledgeBase.ArticleGroup4 = Replace(KnowledgeBase.ArticleGroup4, "&", "&amp;")
        KnowledgeBase.ArticleGroup5 = Replace(KnowledgeBase.ArticleGroup5, "&", "&amp;")
        KnowledgeBase.RecordType = Replace(KnowledgeBase.RecordType, "&", "&amp;")
        KnowledgeBase.Section1 = Replace(KnowledgeBase.Section1, "&", "&amp;")
        KnowledgeBase.Section2 = Replace(KnowledgeBase.Section2, "&", "&amp;")
        KnowledgeBase.Section3 = Replace(KnowledgeBase.Section3, "&", "&amp;")
        KnowledgeBase.Section4 = Replace(KnowledgeBase.Section4, "&", "&amp;")
        KnowledgeBase.Section5 = Replace(KnowledgeBase.Section5, "&", "&amp;")
        KnowledgeBase.Section6 = Replace(KnowledgeBase.Section6, "&", "&amp;")
        KnowledgeBase.Section7 = Replace(KnowledgeBase.Section7, "&", "&amp;")

        'Build up the XML string.
        Dim strOutput As String = "<Article>" _
                                    & "<ArticleNum>" & System.Security.SecurityElement.Escape(CStr(KnowledgeBase.ArticleNum)) & "</ArticleNum>" _
                                    & "<ArticleID>" & KnowledgeBase.ArticleID.ToString


        ' The string is split from strOutput only at the ArticleID value. Numeric IDs go in bare,
        ' the URL goes through SecurityElement.Escape, which also covers quotes and ">", and the
        ' headings and sections are put in CDATA via CDataText so their markup passes through as
        ' text.
        Dim strOutput2 As String = "</ArticleID>" _
                                   & "<ArticleRecordTypeID>" & KnowledgeBase.RecordTypeID.ToString _
                                   & "</ArticleRecordTypeID>" _
                                   & "<ArticleRecordType>" & Replace(KnowledgeBase.RecordType, "<", "&lt;") _
                                   & "</ArticleRecordType>" _
                                   & "<ArticleURL>" & System.Security.SecurityElement.Escape(KnowledgeBase.ArticleURL) _
                                   & "</ArticleURL>" _
                                   & "<ArticleTitle>" & Replace(KnowledgeBase.ArticleTitle, "<", "&lt;") _
                                   & "</ArticleTitle>" _
                                   & "<CategoryID>" & CStr(KnowledgeBase.CategoryID) _
                                   & "</CategoryID>" _
                                   & "<Category>" & Replace(KnowledgeBase.Category, "<", "&lt;") _
                                   & "</Category>" _
                                   & "<ArticleGroup1>" & Replace(KnowledgeBase.ArticleGroup1, "<", "&lt;") _
                                   & "</ArticleGroup1>" _
                                   & "<ArticleGroup2>" & Replace(KnowledgeBase.ArticleGroup2, "<", "&lt;") _
                                   & "</ArticleGroup2>" _
                                   & "<ArticleGroup3>" & Replace(KnowledgeBase.ArticleGroup3, "<", "&lt;") _
                                   & "</ArticleGroup3>" _
                                   & "<ArticleGroup4>" & Replace(KnowledgeBase.ArticleGroup4, "<", "&lt;") _
                                   & "</ArticleGroup4>" _
                                   & "<ArticleGroup5>" & Replace(KnowledgeBase.ArticleGroup5, "<", "&lt;") _
                                   & "</ArticleGroup5>" _
                                   & "<Heading1><![CDATA[" & CDataText(KnowledgeBase.Heading1) _
                                   & "]]></Heading1>" _
                                   & "<Heading2><![CDATA[" & CDataText(KnowledgeBase.Heading2) _
                                   & "]]></Heading2>" _
                                   & "<Heading3><![CDATA[" & CDataText(KnowledgeBase.Heading3) _
                                   & "]]></Heading3>" _
                                   & "<Heading4><![CDATA[" & CDataText(KnowledgeBase.Heading4) _
                                   & "]]></Heading4>" _
                                   & "<Heading5><![CDATA[" & CDataText(KnowledgeBase.Heading5) _
                                   & "]]></Heading5>" _
                                   & "<Heading6><![CDATA[" & CDataText(KnowledgeBase.Heading6) _
                                   & "]]></Heading6>" _
                                   & "<Heading7><![CDATA[" & CDataText(KnowledgeBase.Heading7) _
                                   & "]]></Heading7>" _
                                   & "<Section1><![CDATA[" & CDataText(KnowledgeBase.Section1) _
                                   & "]]></Section1>" _
                                   & "<Section2><![CDATA[" & CDataText(KnowledgeBase.Section2) _
                                   & "]]></Section2>" _
                                   & "<Section3><![CDATA[" & CDataText(KnowledgeBase.Section3) _
                                   & "]]></Section3>" _
                                   & "<Section4><![CDATA[" & CDataText(KnowledgeBase.Section4) _
                                   & "]]></Section4>" _
                                   & "<Section5><![CDATA[" & CDataText(KnowledgeBase.Section5) _
                                   & "]]></Section5>" _
                                   & "<Section6><![CDATA[" & CDataText(KnowledgeBase.Section6) _
                                   & "]]></Section6>" _
                                   & "<Section7><![CDATA[" & CDataText(KnowledgeBase.Section7) _
                                   & "]]></Section7>" _
                                 & "</Article>"

        ' Joining the two halves closes the ArticleID element, and the KB wrapper gives the
        ' document its single root element.
        strOutput = "<KB>" & strOutput & strOutput2 & "</KB>"

        xmlDocOutput.LoadXml(strOutput)
        Return xmlDocOutput

    End Function

    ''' <summary>
    ''' Splits each "]]&gt;" across two CDATA sections so the text survives intact. Example:
    ''' "a]]&gt;b" becomes "a]]]]&gt;&lt;![CDATA[&gt;b", which is read back as "a]]" then "&gt;b",
    ''' giving "a]]&gt;b".
    ''' </summary>
    Private Function CDataText(ByVal strValue As String) As String
        Return Replace(strValue, "]]>", "]]]]><![CDATA[>")
    End Function

End Class
