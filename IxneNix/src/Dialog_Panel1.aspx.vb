' Lists contacts from tbl_Contacts in a grid, either by surname initial or by a keyword search
' over chosen columns. A request with no body reads alpha, mode and rec from the query string and
' browses by letter. A request with a body reads the txtFRM2 form fields and runs a keyword search
' instead. Both paths end in Show_Contacts, which queries through SqlHelper and binds dgContacts,
' and CheckContact then formats each grid row and adds its click handler. Page_Load fills
' strSearchAreas first, because Contact_Search reads column names from it.
Imports System.Configuration.ConfigurationSettings
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class CRM_Search_Panel1
    Inherits System.Web.UI.Page

    Dim strSQL As String
    ''' <summary>
    ''' The connection string comes from the DSN app setting and is used for every query the page
    ''' runs.
    ''' </summary>
    Dim strConnect As String = AppSettings("DSN")
    ''' <summary>
    ''' Rows 1 to 9 are filled on each load: column 1 holds the display label and column 2 the SQL
    ''' column that a search area number selects.
    ''' </summary>
    Dim strSearchAreas(12, 2) As String
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strAlpha As String
        Dim intMode As Integer
        Dim intRec As Integer
        Dim intSearchUsing As Integer
        Dim strKeyWords As String
        Dim strReqSearchAreas As String

        ' These are filled before either branch runs, because Contact_Search reads column 2 of
        ' this table.
        strSearchAreas(1, 1) = "Company"
        strSearchAreas(2, 1) = "First Name"
        strSearchAreas(3, 1) = "Last Name"
        strSearchAreas(4, 1) = "KnownAs"
        strSearchAreas(5, 1) = "Job Title"
        strSearchAreas(6, 1) = "Division"
        strSearchAreas(7, 1) = "Phone"
        strSearchAreas(8, 1) = "Email"
        strSearchAreas(9, 1) = "Employee ID"

        strSearchAreas(1, 2) = "tbl_Contacts.Company"
        strSearchAreas(2, 2) = "tbl_Contacts.FirstName"
        strSearchAreas(3, 2) = "tbl_Contacts.Surname"
        strSearchAreas(4, 2) = "tbl_Contacts.KnownAs"
        strSearchAreas(5, 2) = "tbl_Contacts.JobTitle"
        strSearchAreas(6, 2) = "tbl_Contacts.BOrg1"
        strSearchAreas(7, 2) = "tbl_Contacts.BPhone"
        strSearchAreas(8, 2) = "tbl_Contacts.BEmail"
        strSearchAreas(9, 2) = "tbl_Contacts.CID"

        ' An empty request body means a plain GET, so the page browses by letter; a posted form
        ' means a keyword search.
        If Request.TotalBytes = 0 Then


            strAlpha = UCase(Trim(Request.QueryString("alpha")))
            ' With no letter given, the list opens at surnames starting with A.
            If strAlpha = "" Then
                strAlpha = "A"
            End If
            txtHeader.Text = "&nbsp;Contact - " & Server.HtmlEncode(strAlpha)
            ' The number is range-checked as a Double before the implicit conversion, so a value
            ' outside the Integer range becomes 0 rather than overflowing.
            If IsNumeric(Request.QueryString("mode")) AndAlso CDbl(Request.QueryString("mode")) >= Integer.MinValue AndAlso CDbl(Request.QueryString("mode")) <= Integer.MaxValue Then
                intMode = Request.QueryString("mode")
            Else
                intMode = 0
            End If
            If IsNumeric(Request.QueryString("rec")) AndAlso CDbl(Request.QueryString("rec")) >= Integer.MinValue AndAlso CDbl(Request.QueryString("rec")) <= Integer.MaxValue Then
                intRec = Request.QueryString("rec")
            Else
                intRec = 0
            End If
            ' Mode and rec go back into hidden fields so the next request from the page carries
            ' them again.
            txtMode.Value = intMode.ToString()
            txtRec.Value = intRec.ToString()

            Show_Contacts(strAlpha, "")
        Else
            txtHeader.Text = "&nbsp;Contact - Search"
            If IsNumeric(Request.Form("txtFRM2Mode")) AndAlso CDbl(Request.Form("txtFRM2Mode")) >= Integer.MinValue AndAlso CDbl(Request.Form("txtFRM2Mode")) <= Integer.MaxValue Then
                intMode = Request.Form("txtFRM2Mode")
            Else
                intMode = 0
            End If
            If IsNumeric(Request.Form("txtFRM2Rec")) AndAlso CDbl(Request.Form("txtFRM2Rec")) >= Integer.MinValue AndAlso CDbl(Request.Form("txtFRM2Rec")) <= Integer.MaxValue Then
                intRec = Request.Form("txtFRM2Rec")
            Else
                intRec = 0
            End If
            txtMode.Value = intMode.ToString()
            txtRec.Value = intRec.ToString()

            strKeyWords = Request.Form("txtFRM2KeyWords")
            strReqSearchAreas = Request.Form("txtFRM2SearchAreas")
            If IsNumeric(Request.Form("txtFRM2SearchUsing")) Then
                intSearchUsing = Request.Form("txtFRM2SearchUsing")
            Else
                ' A missing or non-numeric choice falls back to any-words matching.
                intSearchUsing = 1
            End If

            Contact_Search(strKeyWords, strReqSearchAreas, intSearchUsing)
        End If

        Me.DataBind()
    End Sub
    Function Contact_Search(ByVal strKeyWords As String, ByVal strReqSearchAreas As String, ByVal intSearchUsing As Integer)
        Dim tmpKeyWords() As String
        Dim tmpSearchAreas() As String
        Dim strFilter As String
        Dim y As Integer
        Dim x As Integer
        Dim intXMax As Integer
        Dim intYMax As Integer
        ' 1=Any words
        ' 2=Exact phrase
        Dim blnAll As Boolean


        ' Each single quote is doubled so a keyword can sit inside the quoted LIKE literals built
        ' below.
        strKeyWords = Replace(strKeyWords, "'", "''") ' makes sure that quotes dont stop access
        ' Any value other than 2 is treated the same as 1.
        Select Case intSearchUsing
            Case 1
                blnAll = True
            Case 2
                blnAll = False
            Case Else
                blnAll = True
        End Select
        If blnAll = True Then
            ' Words are split on single spaces, so two spaces in a row give an empty word, and its
            ' pattern '%%' matches every non-null value.
            tmpKeyWords = Split(strKeyWords, " ")
            intXMax = UBound(tmpKeyWords)
        Else
            intXMax = 0
            ReDim tmpKeyWords(0)
            tmpKeyWords(0) = strKeyWords
        End If
        ' With no areas chosen, the filter stays empty and Show_Contacts uses the letter query
        ' with an empty letter, which gives LIKE '%' and so matches every non-null surname.
        If Trim(strReqSearchAreas & "") = "" Then
            tmpSearchAreas = New String() {}
        Else
            tmpSearchAreas = Split(strReqSearchAreas, ",")
        End If
        intYMax = UBound(tmpSearchAreas)
        strFilter = ""
        For y = 0 To intYMax
            Dim intCurrentSearchArea As Integer
            ' Each comma-separated entry is turned into a row number of strSearchAreas; only rows
            ' 1 to 9 hold a column name.
            intCurrentSearchArea = Int(tmpSearchAreas(y))
            For x = 0 To intXMax
                ' Every keyword is tested against every chosen column and all the terms are joined
                ' with Or. For example, keywords "acme ltd" with areas "1,8" give Company Like
                ' '%acme%' Or Company Like '%ltd%' Or BEmail Like '%acme%' Or BEmail Like '%ltd%'.
                strFilter &= strSearchAreas(intCurrentSearchArea, 2) & " Like '%" & tmpKeyWords(x) & "%'"
                If x <> intXMax And intXMax <> 0 Then
                    strFilter &= " Or "
                End If
            Next
            If y <> intYMax And intYMax <> 0 Then
                strFilter &= " Or "
            End If
        Next
        Call Show_Contacts("", strFilter)
    End Function

    Function Show_Contacts(ByVal strAlpha As String, ByVal strFilter As String)
        Dim myDataSet As DataSet

        ' A non-empty filter is placed straight into the WHERE clause; otherwise the surname
        ' prefix goes in through the @Alpha parameter.
        If strFilter <> "" Then
            strSQL = "SELECT tbl_Contacts.RecNum, tbl_Contacts.Title, tbl_Contacts.FirstName, tbl_Contacts.Surname, tbl_Contacts.KnownAs, tbl_Contacts.Company FROM tbl_Contacts WHERE " & strFilter & " ORDER BY Surname, KnownAs, FirstName"
        Else
            strSQL = "SELECT tbl_Contacts.RecNum, tbl_Contacts.Title, tbl_Contacts.FirstName, tbl_Contacts.Surname, tbl_Contacts.KnownAs, tbl_Contacts.Company FROM tbl_Contacts WHERE Surname LIKE @Alpha + '%' ORDER BY Surname, KnownAs, FirstName"
        End If
        myDataSet = New DataSet()
        ' @Alpha is passed on both branches, but only the letter query refers to it; appending ""
        ' turns a Nothing letter into an empty string.
        myDataSet = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL, New SqlParameter("@Alpha", strAlpha & ""))
        dgContacts.DataSource = myDataSet.Tables(0).DefaultView()
        dgContacts.DataBind()
        ' The grid has already been bound, so the DataSet is released at once.
        myDataSet.Dispose()
        myDataSet = Nothing
    End Function
    ''' <summary>
    ''' Rows and alternating rows get a display name and an onclick handler; other item types, such
    ''' as the header, are left as they are.
    ''' </summary>
    Sub CheckContact(ByVal objSender As Object, ByVal objArgs As System.Web.UI.WebControls.DataGridItemEventArgs)
        Dim intContact As Integer = 0
        Dim strContact As String = ""
        Dim strFirstName As String = ""
        Dim strSurname As String = ""
        Dim strKnownAs As String = ""
        Dim intRecNum As Integer = 0
        Dim Cnt As Label

        If objArgs.Item.ItemType = ListItemType.Item Or objArgs.Item.ItemType = ListItemType.AlternatingItem Then
            Dim drv As DataRowView = objArgs.Item.DataItem

            Cnt = CType(objArgs.Item.FindControl("lblContact"), Label)
            strFirstName = "" & drv("FirstName")
            strSurname = "" & drv("Surname")
            strKnownAs = "" & drv("KnownAs")
            ' KnownAs takes the place of FirstName when it is set. For example, Surname "Smith",
            ' FirstName "John", no KnownAs and Company "Acme" display as "Smith John (Acme)".
            If strKnownAs = "" Then
                strContact = strSurname & " " & strFirstName
            Else
                strContact = strSurname & " " & strKnownAs
            End If
            If Not IsDBNull(drv("Company")) Then strContact = strContact & " (" & drv("Company") & ")"

            ' The name is HTML-encoded because it comes from stored data and is written into the
            ' page as markup.
            Cnt.Text = Server.HtmlEncode(strContact)

            If Not IsDBNull(drv("RecNum")) Then intRecNum = drv("RecNum")
            ' The click passes the row element, intContact and the record number to the
            ' client-side cmdSelect; a null RecNum is sent as 0.
            CType(objArgs.Item, WebControls.WebControl).Attributes("onclick") = "cmdSelect(this, '" & intContact.ToString() & "', '" & intRecNum.ToString() & "');"
        End If
    End Sub

End Class
