' Exercises assets, CRM contacts and users through the running site, then checks the results in
' the page HTML and in the tables. Records are created by posting the site's own forms, via
' `CreateAsset`, `CreateUser` and the CRM contact page. Their keys are then looked up with `Row`
' by unique display IDs, usernames or surnames made by `Unique`, because the pages do not return
' them. Later steps reuse those keys to open edit pages, lists, searches and links, sometimes
' through a second session signed on as the created user to check rights. List pages encode their
' script quotes, so `Decoded` is applied before matching onclick text.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Microsoft.ApplicationBlocks.Data

' Assets, contacts (CRM) and users through the running site.
Public Class AssetContactUserTests

    Private Shared ReadOnly DSN As String = System.Configuration.ConfigurationManager.AppSettings("DSN")
    ''' <summary>
    ''' Path prefix of the CRM contact pages, which sit under a module folder rather than beside the
    ''' other pages.
    ''' </summary>
    Private Const CRM As String = "modules/CRM_Contacts/"

    ''' <summary>
    ''' First row of the first result table; a query that returns no rows makes this fail, which the
    ''' tests use as an implicit existence check.
    ''' </summary>
    Private Shared Function Row(ByVal strSQL As String, ByVal ParamArray arrParams() As SqlParameter) As DataRow
        Return SqlHelper.ExecuteDataset(DSN, CommandType.Text, strSQL, arrParams).Tables(0).Rows(0)
    End Function

    ' A page as its script reads it (the server encodes the quotes of onclick attributes)
    Private Shared Function Decoded(ByVal strPage As String) As String
        Return Net.WebUtility.HtmlDecode(strPage)
    End Function

    Private Shared Function Unique(ByVal strPrefix As String) As String
        ' Ten uppercase hex digits of a new GUID after the prefix, so a "Q" prefix gives display
        ' IDs like "Q3FA91C0B2D" that always start with Q.
        Return strPrefix & Guid.NewGuid().ToString("N").Substring(0, 10).ToUpper()
    End Function

    ' Saves a new asset through manage_asset.aspx; returns its AssetID
    Private Shared Function CreateAsset(ByVal oSite As Site, ByVal hshFields As Hashtable) As Integer
        oSite.GetPage("manage_asset.aspx?assetid=0")
        oSite.PostBack(hshFields)
        ' The closing script in the response is how a successful save is recognised; a page that
        ' returns with validation errors fails here.
        Assert.Contains("top.window.close()", oSite.LastPage)
        ' The asset number is found by display ID, so callers must pass a unique
        ' `txtAssetDisplayID` or the lookup may return another asset.
        Return CInt(Row("SELECT AssetID FROM tbl_Assets WHERE AssetDisplayID = @ID", New SqlParameter("@ID", hshFields("txtAssetDisplayID")))(0))
    End Function

    ' Saves a new user through manage_user_details.aspx; returns his RecNum
    Private Shared Function CreateUser(ByVal oSite As Site, ByVal strUsername As String, ByVal strPassword As String) As Integer
        oSite.GetPage("manage_user_details.aspx")
        ' `pwdupdate` "1" marks the password box as changed so the password is stored.
        ' `lstUserType` "2" gives a user the later tests treat as not an administrator.
        oSite.PostBack(New Hashtable From {{"txtUsername", strUsername}, {"txtPassword", strPassword}, {"pwdupdate", "1"},
            {"txtFirstName", "Pat"}, {"txtLastName", strUsername}, {"lstUserType", "2"}, {"cbLog", "on"}})
        ' A successful save redirects to close.htm; any other final URL means the save did not go
        ' through.
        Assert.EndsWith("/close.htm", oSite.LastURL)
        Return CInt(Row("SELECT RecNum FROM tbl_Contacts WHERE Username = @U", New SqlParameter("@U", strUsername))(0))
    End Function

    <Fact>
    Public Sub AssetSavedInManageAssetIsListedByLetterAndFoundBySearch()
        Dim oSite As Site = Site.SignedOn()
        Dim strDisplayID As String = Unique("Q"), strSerial As String = Unique("SN")
        Dim intAssetID As Integer = CreateAsset(oSite, New Hashtable From {{"txtAssetDisplayID", strDisplayID}, {"txtModel", "Latitude"},
            {"txtSerialNumber", strSerial}, {"txtDepartment", "Stores"}, {"txtPurchaseDate", "03/15/2024"}})
        Dim oAsset As DataRow = Row("SELECT * FROM tbl_Assets WHERE AssetID = " & intAssetID)
        ' The department is stored in the `BDepartment` column, and the purchase date posted month
        ' first is read back as 15 March.
        Assert.Equal("Stores", oAsset("BDepartment")) : Assert.Equal(New Date(2024, 3, 15), CDate(oAsset("PurchaseDate")))
        Assert.True(IsDBNull(oAsset("SaleDate")))
        Assert.Contains(strSerial, oSite.GetPage("manage_asset.aspx?assetid=" & intAssetID))

        ' Display IDs start with Q, so the asset appears on the `alpha=17` letter page and not on
        ' `alpha=1`.
        Dim strList As String = Decoded(oSite.GetPage("asset_list.aspx?alpha=17"))
        Assert.Contains("cmdRecordClick(this, '" & intAssetID & "', '" & strDisplayID & "')", strList)
        Assert.DoesNotContain(strDisplayID, oSite.GetPage("asset_list.aspx?alpha=1"))

        ' any word of the keywords finds it; the exact phrase of two words does not
        oSite.GetPage("asset_search.aspx")
        ' The decoy word has no match, so the hit comes from the serial number alone under
        ' `lstSearchUsing` 1.
        oSite.PostBack(New Hashtable From {{"txtKeywords", "NOSUCHASSET " & strSerial}, {"lstSearchUsing", "1"}, {"lstSearchWithin", "0"}})
        Assert.Contains(strDisplayID, oSite.LastPage)
        Assert.Contains(">1</span> records", oSite.LastPage)
        ' Only the search mode is posted; the keywords are expected to carry over from the page
        ' just returned.
        oSite.PostBack(New Hashtable From {{"lstSearchUsing", "2"}})
        Assert.DoesNotContain(strDisplayID, oSite.LastPage)
        Assert.Contains("No Records To Display", oSite.LastPage)
    End Sub

    <Fact>
    Public Sub AssetListSortsByStatusBothWays()
        Dim oSite As Site = Site.SignedOn()
        Dim strFirst As String = Unique("Q"), strSecond As String = Unique("Q")
        ' Statuses sorted by name: the last row gives the alphabetically latest status and row 0
        ' the earliest.
        Dim tblStatus As DataTable = SqlHelper.ExecuteDataset(DSN, CommandType.Text, "SELECT AssetStatusID FROM tbl_AssetStatus ORDER BY AssetStatus").Tables(0)
        ' The assets are created in reverse order, so a correct sort cannot come from insertion
        ' order.
        CreateAsset(oSite, New Hashtable From {{"txtAssetDisplayID", strSecond}, {"lstAssetStatus", tblStatus.Rows(tblStatus.Rows.Count - 1)(0).ToString}})
        CreateAsset(oSite, New Hashtable From {{"txtAssetDisplayID", strFirst}, {"lstAssetStatus", tblStatus.Rows(0)(0).ToString}})
        Dim strList As String = oSite.GetPage("asset_list.aspx?alpha=17&orderbyid=8")
        ' Checking that `IndexOf` is above 0 also proves the first ID is on the page; without it,
        ' a missing ID would give -1 and the ordering test would pass.
        Assert.True(strList.IndexOf(strFirst) < strList.IndexOf(strSecond) AndAlso strList.IndexOf(strFirst) > 0)
        ' The sorted header offers the same column with the opposite sign, so clicking it reverses
        ' the order.
        Assert.Contains("cmdSort(-8);", strList)
        strList = oSite.GetPage("asset_list.aspx?alpha=17&orderbyid=-8")
        Assert.True(strList.IndexOf(strSecond) < strList.IndexOf(strFirst) AndAlso strList.IndexOf(strSecond) > 0)
    End Sub

    <Fact>
    Public Sub OnlyAnAdministratorDeletesAnAssetFromTheList()
        Dim oAdmin As Site = Site.SignedOn()
        Dim strDisplayID As String = Unique("Q"), strUsername As String = Unique("u"), strPassword As String = Unique("p")
        Dim intAssetID As Integer = CreateAsset(oAdmin, New Hashtable From {{"txtAssetDisplayID", strDisplayID}})
        CreateUser(oAdmin, strUsername, strPassword)
        ' The delete request from the non-administrator leaves the asset in the list. The
        ' administrator's identical request then removes it, and the table count confirms the row
        ' is gone.
        Assert.Contains(strDisplayID, Site.SignedOn(strUsername, strPassword).GetPage("asset_list.aspx?alpha=17&del=1&assetid=" & intAssetID))
        Assert.DoesNotContain(strDisplayID, oAdmin.GetPage("asset_list.aspx?alpha=17&del=1&assetid=" & intAssetID))
        Assert.Equal(0, CInt(Row("SELECT COUNT(*) FROM tbl_Assets WHERE AssetID = " & intAssetID)(0)))
    End Sub

    <Fact>
    Public Sub AssetFoundByTagIsLinkedToAHazardAndSeenFromBothSides()
        Dim oSite As Site = Site.SignedOn()
        Dim strDisplayID As String = Unique("Q"), strTag As String = Unique("TAG")
        Dim intAssetID As Integer = CreateAsset(oSite, New Hashtable From {{"txtAssetDisplayID", strDisplayID}, {"txtAssetTag", strTag}})
        Dim intOtherID As Integer = CreateAsset(oSite, New Hashtable From {{"txtAssetDisplayID", Unique("Q")}})
        Dim strDescription As String = Unique("Frayed lead ")
        oSite.GetPage("manage_hazard.aspx?hazardid=0")
        ' The new hazard's number is read from the hidden `hdnHazardID` input on the empty form,
        ' because it is allotted before the first save.
        Dim intHazardID As Integer = CInt(Site.Attribute(Regex.Match(oSite.LastPage, "<input[^>]*id=""hdnHazardID""[^>]*>").Value, "value"))
        oSite.PostBack(New Hashtable From {{"txtDescription", strDescription}, {"hdnSaveMode", "0"}})

        oSite.GetPage("record_assets.aspx?recordid=" & intHazardID & "&recordtypeid=1")
        ' An asset number of -99 with the tag in `txtAssetHandle` asks the page to find the asset
        ' by the handle text. The returned list must then show the tagged asset.
        oSite.PostBack(New Hashtable From {{"hdnAssetID", "-99"}, {"lstAssetHandle", "3"}, {"txtAssetHandle", strTag}})
        Assert.Contains("cmdRecordClick(this, '" & intAssetID & "', '" & strDisplayID & "')", Decoded(oSite.LastPage))
        Dim strAssetSide As String = oSite.GetPage("record_assets.aspx?assetid=" & intAssetID)
        Assert.Contains("Hazard", strAssetSide) : Assert.Contains(strDescription, strAssetSide)
        ' The second asset was never linked, so the hazard must not appear on its side.
        Assert.DoesNotContain(strDescription, oSite.GetPage("record_assets.aspx?assetid=" & intOtherID))

        oSite.GetPage("record_assets.aspx?recordid=" & intHazardID & "&recordtypeid=1")
        ' Posting the asset number with `hdnRemove` "1" unlinks it from the hazard; afterwards it
        ' is gone from both the record's list and the asset's list.
        oSite.PostBack(New Hashtable From {{"hdnAssetID", intAssetID.ToString}, {"hdnRemove", "1"}})
        Assert.DoesNotContain(strDisplayID, oSite.LastPage)
        Assert.DoesNotContain(strDescription, oSite.GetPage("record_assets.aspx?assetid=" & intAssetID))
    End Sub

    <Fact>
    Public Sub ContactAddedIsFoundByLetterAndByKeyword()
        Dim oSite As Site = Site.SignedOn()
        Dim strSearch As String = oSite.GetPage(CRM & "CRM_Search.aspx?mode=1&rec=0")
        ' The search page opens with the Last Name area already ticked, and checks that the
        ' checkbox precedes its label.
        Assert.Matches("<input[^>]*id=""cboxArea3""[^>]*checked[^>]*/?>\s*<span id=""lblArea3"">Last Name</span>", strSearch)
        Assert.Contains("id=""btnAdd""", strSearch)

        Dim strSurname As String = Unique("Qz"), strCompany As String = Unique("Co")
        oSite.GetPage(CRM & "CRM_Contact.aspx?recnum=0")
        ' The close.htm redirect confirms the save, and the contact's RecNum is then found by its
        ' unique surname.
        oSite.PostBack(New Hashtable From {{"txtFirst", "Robin"}, {"txtLast", strSurname}, {"txtCompany", strCompany}, {"txtEmail", "robin@localhost"}})
        Assert.EndsWith("/close.htm", oSite.LastURL)
        Dim intRecNum As Integer = CInt(Row("SELECT RecNum FROM tbl_Contacts WHERE Surname = @S", New SqlParameter("@S", strSurname))(0))

        ' Surnames start with "Qz", so the contact is listed on the q letter page, with a select
        ' script carrying its RecNum.
        Assert.Contains("cmdSelect(this, '0', '" & intRecNum & "')", Decoded(oSite.GetPage(CRM & "Dialog_Panel1.aspx?alpha=q&mode=1")))
        ' A keyword post straight to the dialog panel: "nobody" matches nothing, so the contact is
        ' found through its company name within search areas 1 and 3.
        Dim strFound As String = oSite.Post(CRM & "Dialog_Panel1.aspx", New Hashtable From {{"txtFRM2Mode", "1"}, {"txtFRM2Rec", "0"},
            {"txtFRM2KeyWords", "nobody " & strCompany}, {"txtFRM2SearchAreas", "1,3"}, {"txtFRM2SearchUsing", "1"}})
        ' Results show surname, first name and the company in brackets.
        Assert.Contains(strSurname & " Robin (" & strCompany & ")", strFound)
        ' With mode 4 and a chosen contact, the panel shows the contact's details and offers the
        ' asset button in place of the add button.
        Dim strChosen As String = oSite.GetPage(CRM & "CRM_Search_Panel2.aspx?mode=4&rec=0&contactid=" & intRecNum)
        Assert.Contains("robin@localhost", strChosen) : Assert.Contains("id=""btnAddAsset""", strChosen)
        Assert.DoesNotContain("id=""btnAdd1""", strChosen)
    End Sub

    <Fact>
    Public Sub UserCreatedInManageUserDetailsSignsOnAndKeepsHisPasswordOnEdit()
        Dim oAdmin As Site = Site.SignedOn()
        Dim strUsername As String = Unique("u"), strPassword As String = Unique("p")
        Dim intRecNum As Integer = CreateUser(oAdmin, strUsername, strPassword)
        ' A successful logon ends on default.aspx, which is how each sign-on below is judged.
        Assert.EndsWith("/default.aspx", Site.SignedOn(strUsername, strPassword).LastURL)

        ' saved again without touching the password box, the password stays
        oAdmin.GetPage("manage_user_details.aspx?recnum=" & intRecNum)
        ' The post sends only the job title and leaves the password box untouched; the new user's
        ' logon afterwards shows the password was not overwritten.
        oAdmin.PostBack(New Hashtable From {{"txtJobTitle", "Fitter"}})
        Assert.Equal("Fitter", Row("SELECT JobTitle FROM tbl_Contacts WHERE RecNum = " & intRecNum)("JobTitle"))
        Assert.EndsWith("/default.aspx", Site.SignedOn(strUsername, strPassword).LastURL)
        ' a signed-on user who is not an administrator cannot change it
        Dim oUser As Site = Site.SignedOn(strUsername, strPassword)
        oUser.GetPage("manage_user_details.aspx?recnum=" & intRecNum)
        ' The save from the user's own session leaves the job title at "Fitter", so the edit is
        ' refused for a non-administrator.
        oUser.PostBack(New Hashtable From {{"txtJobTitle", "Boss"}})
        Assert.Equal("Fitter", Row("SELECT JobTitle FROM tbl_Contacts WHERE RecNum = " & intRecNum)("JobTitle"))
    End Sub

    <Fact>
    Public Sub EditingAUsersContactCardKeepsHisLogonAndRights()
        Dim oAdmin As Site = Site.SignedOn()
        Dim strUsername As String = Unique("u"), strPassword As String = Unique("p")
        Dim intRecNum As Integer = CreateUser(oAdmin, strUsername, strPassword)
        oAdmin.GetPage(CRM & "CRM_Contact.aspx?recnum=" & intRecNum)
        ' The contact card shows the username in its form, so saving it posts the logon fields
        ' back unchanged.
        Assert.Contains("value=""" & strUsername & """", oAdmin.LastPage)
        oAdmin.PostBack(New Hashtable From {{"txtPhone", "555 0101"}})
        Dim oContact As DataRow = Row("SELECT * FROM tbl_Contacts WHERE RecNum = " & intRecNum)
        Assert.Equal("555 0101", oContact("BPhone")) : Assert.Equal(strUsername, oContact("Username"))
        ' After a phone-only edit the logon fields, user flags and site stay as set on creation,
        ' and the user can still sign on.
        Assert.True(CBool(oContact("IsUser"))) : Assert.True(CBool(oContact("LogonStatus"))) : Assert.Equal(1, CInt(oContact("SiteID")))
        Assert.EndsWith("/default.aspx", Site.SignedOn(strUsername, strPassword).LastURL)
    End Sub

End Class
