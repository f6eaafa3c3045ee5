' Shows a contact search form whose nine search-area checkboxes are labelled and pre-ticked from
' an XML settings file, after a security check that may turn the user away. Page_Load resets the
' tick states, fills the column name for each area and runs the check. On first load it calls
' Get_Settings, which fills the shared arrays blnSearchAreaStatus and strSearchAreas from the
' file, and then copies those arrays onto the controls. Rows 1 to 9 of both arrays line up with
' cboxArea1 to cboxArea9 and lblArea1 to lblArea9. Mode and record numbers from the query string
' are kept in hidden fields.
Imports System.Web.UI
Imports System.Xml

Public Class CRM_Search
    Inherits System.Web.UI.Page

    Protected WithEvents txtMode As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtRec As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtKeyWords As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents btnSearch As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnClose As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnAdd As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents cboxArea1 As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents cboxArea2 As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents cboxArea3 As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents cboxArea4 As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents cboxArea5 As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents cboxArea6 As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents cboxArea7 As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents cboxArea8 As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents cboxArea9 As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents lblArea1 As System.Web.UI.WebControls.Label
    Protected WithEvents lblArea2 As System.Web.UI.WebControls.Label
    Protected WithEvents lblArea3 As System.Web.UI.WebControls.Label
    Protected WithEvents lblArea4 As System.Web.UI.WebControls.Label
    Protected WithEvents lblArea5 As System.Web.UI.WebControls.Label
    Protected WithEvents lblArea6 As System.Web.UI.WebControls.Label
    Protected WithEvents lblArea7 As System.Web.UI.WebControls.Label
    Protected WithEvents lblArea8 As System.Web.UI.WebControls.Label
    Protected WithEvents lblArea9 As System.Web.UI.WebControls.Label

    ''' <summary>
    ''' Rows 1 to 9 are used here: column 1 holds the label read from settings and column 2 the
    ''' table column for that area.
    ''' </summary>
    Dim strSearchAreas(12, 2) As String
    ''' <summary>
    ''' Index n says whether cboxArean starts ticked; index 0 is not used here.
    ''' </summary>
    Dim blnSearchAreaStatus(9) As Boolean
    ''' <summary>
    ''' Created with each page instance, so every request runs its own check in Page_Load.
    ''' </summary>
    Dim oSecurityCheck As New SecurityCheck

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim intSearchArea As Integer

        ' Reset before Get_Settings so an area starts ticked only when the settings file says so
        ' on this request.
        For intSearchArea = 1 To 9
            blnSearchAreaStatus(intSearchArea) = False
        Next

        ' Hidden by default; only a user who passes the check and is an administrator sees it.
        btnAdd.Visible = False

        ' Row numbers match the checkbox numbers, e.g. cboxArea3 maps to the Surname column.
        strSearchAreas(1, 2) = "tbl_Contacts.Company"
        strSearchAreas(2, 2) = "tbl_Contacts.FirstName"
        strSearchAreas(3, 2) = "tbl_Contacts.Surname"
        strSearchAreas(4, 2) = "tbl_Contacts.KnownAs"
        strSearchAreas(5, 2) = "tbl_Contacts.JobTitle"
        strSearchAreas(6, 2) = "tbl_Contacts.BDepartment"
        strSearchAreas(7, 2) = "tbl_Contacts.BPhone"
        strSearchAreas(8, 2) = "tbl_Contacts.BEmail"
        strSearchAreas(9, 2) = "tbl_Contacts.CID"

        If oSecurityCheck.RunCheck Then
            If oSecurityCheck.IsAdministrator Then
                btnAdd.Visible = True
            End If
        Else
            ' Server.Transfer ends this request, so the rest of Page_Load does not run after a
            ' failed check.
            Server.Transfer("../../denied.aspx")
        End If
        
        ' On postback the checkboxes and hidden fields keep their posted values, so settings are
        ' read only on first load.
        If Me.Page.IsPostBack = False Then
            
            ' Must run before the copies below, since it fills both arrays they read.
            Get_Settings()

            cboxArea1.Checked = blnSearchAreaStatus(1)
            cboxArea2.Checked = blnSearchAreaStatus(2)
            cboxArea3.Checked = blnSearchAreaStatus(3)
            cboxArea4.Checked = blnSearchAreaStatus(4)
            cboxArea5.Checked = blnSearchAreaStatus(5)
            cboxArea6.Checked = blnSearchAreaStatus(6)
            cboxArea7.Checked = blnSearchAreaStatus(7)
            cboxArea8.Checked = blnSearchAreaStatus(8)
            cboxArea9.Checked = blnSearchAreaStatus(9)

            ' An area with no label in the settings file loses its checkbox; e.g. if no child has
            ' id 4, row 4 stays empty and cboxArea4 is hidden.
            If strSearchAreas(1, 1) <> "" Then
                lblArea1.Text = strSearchAreas(1, 1)
            Else
                lblArea1.Text = ""
                cboxArea1.Visible = False
            End If

            If strSearchAreas(2, 1) <> "" Then
                lblArea2.Text = strSearchAreas(2, 1)
            Else
                lblArea2.Text = ""
                cboxArea2.Visible = False
            End If

            If strSearchAreas(3, 1) <> "" Then
                lblArea3.Text = strSearchAreas(3, 1)
            Else
                lblArea3.Text = ""
                cboxArea3.Visible = False
            End If

            If strSearchAreas(4, 1) <> "" Then
                lblArea4.Text = strSearchAreas(4, 1)
            Else
                lblArea4.Text = ""
                cboxArea4.Visible = False
            End If

            If strSearchAreas(5, 1) <> "" Then
                lblArea5.Text = strSearchAreas(5, 1)
            Else
                lblArea5.Text = ""
                cboxArea5.Visible = False
            End If

            If strSearchAreas(6, 1) <> "" Then
                lblArea6.Text = strSearchAreas(6, 1)
            Else
                lblArea6.Text = ""
                cboxArea6.Visible = False
            End If


            If strSearchAreas(7, 1) <> "" Then
                lblArea7.Text = strSearchAreas(7, 1)
            Else
                lblArea7.Text = ""
                cboxArea7.Visible = False
            End If

            If strSearchAreas(8, 1) <> "" Then
                lblArea8.Text = strSearchAreas(8, 1)
            Else
                lblArea8.Text = ""
                cboxArea8.Visible = False
            End If

            If strSearchAreas(9, 1) <> "" Then
                lblArea9.Text = strSearchAreas(9, 1)
            Else
                lblArea9.Text = ""
                cboxArea9.Visible = False
            End If

            Dim intMode As Integer
            Dim intRec As Integer

            ' Same rule as for rec below: "7" gives 7, while "abc" or a value beyond Integer range
            ' gives 0.
            If IsNumeric(Request.QueryString("mode")) = True AndAlso CDbl(Request.QueryString("mode")) >= Integer.MinValue AndAlso CDbl(Request.QueryString("mode")) <= Integer.MaxValue Then
                intMode = CInt(Request.QueryString("mode"))
            Else
                intMode = 0
            End If

            If IsNumeric(Request.QueryString("rec")) = True AndAlso CDbl(Request.QueryString("rec")) >= Integer.MinValue AndAlso CDbl(Request.QueryString("rec")) <= Integer.MaxValue Then
                ' IsNumeric also accepts decimals and large values. CInt rounds "2.5" to 2 and
                ' "3.5" to 4, and a value beyond Integer range falls back to 0.
                intRec = CInt(Request.QueryString("rec"))
            Else
                intRec = 0
            End If

            ' Hidden inputs post their values back, so mode and rec survive later postbacks
            ' without the query string.
            txtMode.Value = intMode.ToString
            txtRec.Value = intRec.ToString

            ' Bound only on first load, after the labels and hidden values are set.
            Page.DataBind()

        End If
    End Sub

    ''' <summary>
    ''' Reads each child of every CheckBoxes element in the settings file and stores the label and
    ''' tick state for children whose id is 1 to 9. Any exception, such as a missing file or
    ''' malformed XML, is caught and ignored. Every area is then left unticked and unlabelled, so
    ''' Page_Load hides all nine checkboxes.
    ''' </summary>
    Function Get_Settings()

        Dim intCounter As Integer = 0
        Dim oChildNode As XmlNode

        Dim oChildNodeList As XmlNodeList

        Try
            Dim x As New XmlDocument
            Dim strPath As String = Request.PhysicalApplicationPath
            Dim strSettingsFile As String

            Dim strCheckBoxTextStatus As String

            Dim strControlLabel As String

            ' The application folder plus the module path, with this platform's separator.
            strSettingsFile = IO.Path.Combine(strPath, "modules", "CRM_Contacts", "settings.xml")

            x.Load(strSettingsFile)

            ' CheckBoxes elements anywhere in the document are read in document order, so a later
            ' child with the same id overwrites an earlier label.
            Dim nodeList As XmlNodeList = x.GetElementsByTagName("CheckBoxes")

            Dim childNode As XmlNode
            Dim attributeList As XmlAttributeCollection
            Dim attribute As XmlAttribute
            Dim attributeID As Integer

            For Each childNode In nodeList

                oChildNodeList = childNode.ChildNodes

                For Each oChildNode In oChildNodeList

                    ' Every child node counts, including ones not named CheckBox.
                    intCounter = intCounter + 1

                    ' Reset per child so that one child's label or id never carries into the next.
                    strControlLabel = ""
                    attributeID = 0

                    ' The name compare is case-sensitive. Other nodes get no status and are never
                    ' ticked.
                    If 0 = String.Compare(oChildNode.Name, "CheckBox") Then
                        strCheckBoxTextStatus = oChildNode.InnerText
                    Else
                        strCheckBoxTextStatus = ""
                    End If

                    attributeList = oChildNode.Attributes

                    ' Text and comment nodes have no attribute collection and are skipped here.
                    If Not attributeList Is Nothing Then
                    For Each attribute In attributeList
                        If 0 = String.Compare(attribute.Name, "id") Then
                            ' An id such as "2.5" passes IsNumeric, and CInt rounds it to 2; "x"
                            ' gives 0 and is ignored.
                            If IsNumeric(attribute.InnerXml.ToString()) Then
                                attributeID = CInt(attribute.InnerXml.ToString)
                            Else
                                attributeID = 0
                            End If
                        End If

                        If 0 = String.Compare(attribute.Name, "label") Then
                            strControlLabel = attribute.InnerXml.ToString()
                        End If

                        ' This check runs after every attribute, so attribute order does not
                        ' matter. If id comes before label, the row is first written empty and
                        ' then rewritten when label is reached. Ids outside 1 to 9, such as 0 or
                        ' 10, are ignored.
                        If attributeID > 0 And attributeID < 10 Then
                            ' UCase makes this case-insensitive: "true", "True" and "TRUE" all
                            ' tick, but " true" with a space does not.
                            If (UCase(strCheckBoxTextStatus) = "TRUE") Then
                                ' Only ever set to True, so with duplicate ids a single ticked
                                ' child is enough to tick the area.
                                Me.blnSearchAreaStatus(attributeID) = True
                            End If
                            ' The label row is the child's id, the same as the tick.
                            strSearchAreas(attributeID, 1) = strControlLabel
                        End If
                    Next
                    End If

                Next

            Next

        Catch ex As Exception

        End Try

    End Function

End Class
