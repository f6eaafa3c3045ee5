' Loads and saves one row of tbl_Contacts, keyed by RecNum, through a class that holds one private
' field per column plus a few derived values. Get_ContactDetails reads the row for the current ID
' into the fields, turns nulls into defaults and builds FullName and TextCID from the loaded
' parts. Set_ContactDetails writes the fields back: an UPDATE when a row with that RecNum exists,
' otherwise an INSERT under a new ID taken from a counter row in tbl_Counters. Both methods read
' the connection string from the "DSN" app setting on each call. Both also use intID as the shared
' key, so set ID before either call.
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports System.Configuration

''' <summary>
''' No connection string is held here, so setting ID is the only step needed before loading. A new
''' contact can leave ID at a value with no row and let Set_ContactDetails assign one.
''' </summary>
Public Class OHSContacts

    'Manifest
    Private intID As Integer            'Unique identifier for this module's instance
    ''' <summary>
    ''' Loaded as 0 when the column is null, and written back unchanged on both save paths.
    ''' </summary>
    Private intCID As Integer           'Unique identifier for this Contact
    ''' <summary>
    ''' Every save stores 2 raised to this value in SysReplication. A null SiteID column on load
    ''' leaves whatever value this already held.
    ''' </summary>
    Private intSiteID As Integer        'Unique identifier for this Contact's SiteID

    'Atributes
    Private datDateEntered As Date
    ''' <summary>
    ''' Filled only by a load. Saving ignores it and stamps the current time instead.
    ''' </summary>
    Private datLastUpdated As Date
    Private strUsername As String
    ''' <summary>
    ''' Read and written through the same quote-doubling path as the other text columns.
    ''' </summary>
    Private strPassword As String
    ''' <summary>
    ''' Text form of intCID, set only by Get_ContactDetails: empty for a CID of 0 or null, otherwise
    ''' its digits. Set_ContactDetails never reads it.
    ''' </summary>
    Private strTextCID As String
    Private strTitle As String
    ''' <summary>
    ''' Not a column. Get_ContactDetails builds it from the name parts, and Set_ContactDetails does
    ''' not write it.
    ''' </summary>
    Private strFullName As String
    Private strFirstName As String
    Private strMiddleName As String
    Private strSurname As String
    ''' <summary>
    ''' After a load this falls back to the first name when the column is empty, so saving that
    ''' object stores the first name into KnownAs.
    ''' </summary>
    Private strKnownAs As String
    Private strJobTitle As String
    Private strCompany As String
    Private strSite As String
    Private strCostCentre As String
    ''' <summary>
    ''' Business address and contact fields map to columns with a B prefix, such as BOrg1 and
    ''' BPhone.
    ''' </summary>
    Private strOrg1 As String
    Private strOrg2 As String
    Private strOrg3 As String
    Private strOrg4 As String
    Private strComputerNumber As String
    Private strEmployeeNumber As String
    Private strPhone As String
    Private strFax As String
    Private strMobile As String
    Private strEmail As String
    Private strEmailSignature As String
    Private strWeb As String
    Private strStreet As String
    Private strCity As String
    Private strState As String
    Private strCountry As String
    Private strZip As String
    ''' <summary>
    ''' Home fields map to columns with an H prefix, such as HPhone and HStreet.
    ''' </summary>
    Private strHomePhone As String
    Private strHomeFax As String
    Private strHomeMobile As String
    Private strHomeEmail As String
    Private strHomeEmailSignature As String
    Private strHomeWeb As String
    Private strHomeStreet As String
    Private strHomeCity As String
    Private strHomeState As String
    Private strHomeCountry As String
    Private strHomeZip As String
    Private strNotes As String
    Private strTCustom1 As String
    Private strTCustom2 As String
    Private strTCustom3 As String

    ''' <summary>
    ''' Each flag loads as False when its column is null, and is saved as the literal 1 or 0 through
    ''' DBBoolean.
    ''' </summary>
    Private blnIsUser As Boolean
    Private blnIsAdministrator As Boolean
    Private blnLogonStatus As Boolean
    Private blnStatus As Boolean
    Private blnCanRunReports As Boolean
    Private blnCanRunAdminReports As Boolean
    Private blnBCustom1 As Boolean
    Private blnBCustom2 As Boolean
    Private blnBCustom3 As Boolean


    'Instance variables (from Manifest)
    Public Property ID() As Integer
        Get
            ' ID is the RecNum both database methods match on. After an insert it holds the ID
            ' taken from the counter.
            Return intID
        End Get
        Set(ByVal Value As Integer)
            intID = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting CID leaves TextCID unchanged. Only a load keeps the two in step.
    ''' </summary>
    Public Property CID() As Integer
        Get
            Return intCID
        End Get
        Set(ByVal Value As Integer)
            intCID = Value
        End Set
    End Property

    Public Property SiteID() As Integer
        Get
            Return intSiteID
        End Get
        Set(ByVal Value As Integer)
            intSiteID = Value
        End Set
    End Property

    Public Property TextCID() As String
        Get
            ' Writing this property changes nothing stored, because no save statement uses it.
            Return strTextCID
        End Get
        Set(ByVal Value As String)
            strTextCID = Value
        End Set
    End Property

    'Attributes
    Public Property DateEntered() As DateTime
        Get
            ' Changing this has no effect on the database. An insert stamps the current time, and
            ' an update leaves the stored value alone.
            Return datDateEntered
        End Get
        Set(ByVal Value As DateTime)
            datDateEntered = Value
        End Set
    End Property
    Public Property LastUpdated() As DateTime
        Get
            ' Overwritten only by a load. Each save writes the time of the save, not this value.
            Return datLastUpdated
        End Get
        Set(ByVal Value As DateTime)
            datLastUpdated = Value
        End Set
    End Property

    Public Property IsUser() As Boolean
        Get
            Return blnIsUser
        End Get
        Set(ByVal Value As Boolean)
            blnIsUser = Value
        End Set
    End Property

    Public Property IsAdministrator() As Boolean
        Get
            Return blnIsAdministrator
        End Get
        Set(ByVal Value As Boolean)
            blnIsAdministrator = Value
        End Set
    End Property


    Public Property LogonStatus() As Boolean
        Get
            Return blnLogonStatus
        End Get
        Set(ByVal Value As Boolean)
            blnLogonStatus = Value
        End Set
    End Property
    
    Public Property Status() As Boolean
        Get
            Return blnStatus
        End Get
        Set(ByVal Value As Boolean)
            blnStatus = Value
        End Set
    End Property

    Public Property BCustom1() As Boolean
        Get
            Return blnBCustom1
        End Get
        Set(ByVal Value As Boolean)
            blnBCustom1 = Value
        End Set
    End Property

    Public Property BCustom2() As Boolean
        Get
            Return blnBCustom2
        End Get
        Set(ByVal Value As Boolean)
            blnBCustom2 = Value
        End Set
    End Property

    Public Property BCustom3() As Boolean
        Get
            Return blnBCustom3
        End Get
        Set(ByVal Value As Boolean)
            blnBCustom3 = Value
        End Set
    End Property
    Public Property CanRunReports() As Boolean
        Get
            Return blnCanRunReports
        End Get
        Set(ByVal Value As Boolean)
            blnCanRunReports = Value
        End Set
    End Property
    Public Property CanRunAdminReports() As Boolean
        Get
            Return blnCanRunAdminReports
        End Get
        Set(ByVal Value As Boolean)
            blnCanRunAdminReports = Value
        End Set
    End Property

    Public Property TCustom1() As String
        Get
            Return strTCustom1
        End Get
        Set(ByVal Value As String)
            strTCustom1 = Value
        End Set
    End Property

    Public Property TCustom2() As String
        Get
            Return strTCustom2
        End Get
        Set(ByVal Value As String)
            strTCustom2 = Value
        End Set
    End Property

    Public Property TCustom3() As String
        Get
            Return strTCustom3
        End Get
        Set(ByVal Value As String)
            strTCustom3 = Value
        End Set
    End Property

    Public Property Username() As String
        Get
            Return strUsername
        End Get
        Set(ByVal Value As String)
            strUsername = Value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return strPassword
        End Get
        Set(ByVal Value As String)
            strPassword = Value
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return strNotes
        End Get
        Set(ByVal Value As String)
            strNotes = Value
        End Set
    End Property

    Public Property Email() As String
        Get
            Return strEmail
        End Get
        Set(ByVal Value As String)
            strEmail = Value
        End Set
    End Property

    Public Property EmailSignature() As String
        Get
            Return strEmailSignature
        End Get
        Set(ByVal Value As String)
            strEmailSignature = Value
        End Set
    End Property

    Public Property Fax() As String
        Get
            Return strFax
        End Get
        Set(ByVal Value As String)
            strFax = Value
        End Set
    End Property

    Public Property Mobile() As String
        Get
            Return strMobile
        End Get
        Set(ByVal Value As String)
            strMobile = Value
        End Set
    End Property

    Public Property Phone() As String
        Get
            Return strPhone
        End Get
        Set(ByVal Value As String)
            strPhone = Value
        End Set
    End Property

    Public Property Web() As String
        Get
            Return strWeb
        End Get
        Set(ByVal Value As String)
            strWeb = Value
        End Set
    End Property

    Public Property HomeEmail() As String
        Get
            Return strHomeEmail
        End Get
        Set(ByVal Value As String)
            strHomeEmail = Value
        End Set
    End Property

    Public Property HomeEmailSignature() As String
        Get
            Return strHomeEmailSignature
        End Get
        Set(ByVal Value As String)
            strHomeEmailSignature = Value
        End Set
    End Property

    Public Property HomeFax() As String
        Get
            Return strHomeFax
        End Get
        Set(ByVal Value As String)
            strHomeFax = Value
        End Set
    End Property

    Public Property HomeMobile() As String
        Get
            Return strHomeMobile
        End Get
        Set(ByVal Value As String)
            strHomeMobile = Value
        End Set
    End Property

    Public Property HomePhone() As String
        Get
            Return strHomePhone
        End Get
        Set(ByVal Value As String)
            strHomePhone = Value
        End Set
    End Property

    Public Property HomeWeb() As String
        Get
            Return strHomeWeb
        End Get
        Set(ByVal Value As String)
            strHomeWeb = Value
        End Set
    End Property

    Public Property Title() As String
        Get
            Return strTitle
        End Get
        Set(ByVal Value As String)
            strTitle = Value
        End Set
    End Property

    Public Property FullName() As String
        Get
            ' Setting FullName is kept only in memory. The next load rebuilds it from Title,
            ' KnownAs or FirstName, MiddleName and Surname.
            Return strFullName
        End Get
        Set(ByVal Value As String)
            strFullName = Value
        End Set
    End Property

    Public Property FirstName() As String
        Get
            Return strFirstName
        End Get
        Set(ByVal Value As String)
            strFirstName = Value
        End Set
    End Property

    Public Property MiddleName() As String
        Get
            Return strMiddleName
        End Get
        Set(ByVal Value As String)
            strMiddleName = Value
        End Set
    End Property

    Public Property Surname() As String
        Get
            Return strSurname
        End Get
        Set(ByVal Value As String)
            strSurname = Value
        End Set
    End Property

    Public Property KnownAs() As String
        Get
            ' A load puts FirstName here when the KnownAs column is empty, so this rarely comes
            ' back empty after Get_ContactDetails.
            Return strKnownAs
        End Get
        Set(ByVal Value As String)
            strKnownAs = Value
        End Set
    End Property

    Public Property JobTitle() As String
        Get
            Return strJobTitle
        End Get
        Set(ByVal Value As String)
            strJobTitle = Value
        End Set
    End Property

    Public Property Company() As String
        Get
            Return strCompany
        End Get
        Set(ByVal Value As String)
            strCompany = Value
        End Set
    End Property

    Public Property Site() As String
        Get
            Return strSite
        End Get
        Set(ByVal Value As String)
            strSite = Value
        End Set
    End Property

    Public Property CostCentre() As String
        Get
            Return strCostCentre
        End Get
        Set(ByVal Value As String)
            strCostCentre = Value
        End Set
    End Property

    Public Property Org1() As String
        Get
            Return strOrg1
        End Get
        Set(ByVal Value As String)
            strOrg1 = Value
        End Set
    End Property

    Public Property Org2() As String
        Get
            Return strOrg2
        End Get
        Set(ByVal Value As String)
            strOrg2 = Value
        End Set
    End Property

    Public Property Org3() As String
        Get
            Return strOrg3
        End Get
        Set(ByVal Value As String)
            strOrg3 = Value
        End Set
    End Property

    Public Property Org4() As String
        Get
            Return strOrg4
        End Get
        Set(ByVal Value As String)
            strOrg4 = Value
        End Set
    End Property

    Public Property ComputerNumber() As String
        Get
            Return strComputerNumber
        End Get
        Set(ByVal Value As String)
            strComputerNumber = Value
        End Set
    End Property

    Public Property EmployeeNumber() As String
        Get
            Return strEmployeeNumber
        End Get
        Set(ByVal Value As String)
            strEmployeeNumber = Value
        End Set
    End Property

    Public Property Street() As String
        Get
            Return strStreet
        End Get
        Set(ByVal Value As String)
            strStreet = Value
        End Set
    End Property

    Public Property City() As String
        Get
            Return strCity
        End Get
        Set(ByVal Value As String)
            strCity = Value
        End Set
    End Property

    Public Property State() As String
        Get
            Return strState
        End Get
        Set(ByVal Value As String)
            strState = Value
        End Set
    End Property

    Public Property Zip() As String
        Get
            Return strZip
        End Get
        Set(ByVal Value As String)
            strZip = Value
        End Set
    End Property

    Public Property Country() As String
        Get
            Return strCountry
        End Get
        Set(ByVal Value As String)
            strCountry = Value
        End Set
    End Property

    Public Property HomeStreet() As String
        Get
            Return strHomeStreet
        End Get
        Set(ByVal Value As String)
            strHomeStreet = Value
        End Set
    End Property

    Public Property HomeCity() As String
        Get
            Return strHomeCity
        End Get
        Set(ByVal Value As String)
            strHomeCity = Value
        End Set
    End Property

    Public Property HomeState() As String
        Get
            Return strHomeState
        End Get
        Set(ByVal Value As String)
            strHomeState = Value
        End Set
    End Property

    Public Property HomeZip() As String
        Get
            Return strHomeZip
        End Get
        Set(ByVal Value As String)
            strHomeZip = Value
        End Set
    End Property

    Public Property HomeCountry() As String
        Get
            Return strHomeCountry
        End Get
        Set(ByVal Value As String)
            strHomeCountry = Value
        End Set
    End Property

    'Methods
    Public Function Get_ContactDetails() As Boolean
        'Populates local data with info from db given an intID
        'Returns True if successful

        Dim vsvDatabase As String = ConfigurationSettings.AppSettings("DSN")   'web.config pointer
        ' Stays False unless the query returns a row, and becomes the return value.
        Dim blnRecordExists As Boolean
        Dim dtrDataReader As SqlDataReader
        Dim strSQL As String

        blnRecordExists = False

        ' Each column listed here is read below by name, so renaming or dropping one here makes
        ' the matching Item lookup fail. intID is spliced in as a number; with ID left at its
        ' default of 0 the query looks for RecNum 0.
        strSQL = "SELECT " & _
        "CID, SiteID, " & _
        "DateEntered, " & _
        "LastUpdated, " & _
        "Username, " & _
        "Password, " & _
        "Title, " & _
        "FirstName, " & _
        "MiddleName, " & _
        "Surname, " & _
        "KnownAs, " & _
        "JobTitle, " & _
        "EmployeeNumber, " & _
        "Company, " & _
        "Site, " & _
        "CostCentre, " & _
        "BOrg1, " & _
        "BOrg2, " & _
        "BOrg3, " & _
        "BOrg4, " & _
        "BComputerNumber, " & _
        "BPhone, " & _
        "BFax, " & _
        "BMobile, " & _
        "BEmail, " & _
        "BEmailSignature, " & _
        "BWeb, " & _
        "BStreet, " & _
        "BCity, " & _
        "BState, " & _
        "BZip, " & _
        "BCountry, " & _
        "HPhone, " & _
        "HFax, " & _
        "HMobile, " & _
        "HEmail, " & _
        "HEmailSignature, " & _
        "HWeb, " & _
        "HStreet, " & _
        "HCity, " & _
        "HState, " & _
        "HZip, " & _
        "HCountry, " & _
        "Notes, " & _
        "Status, " & _
        "IsUser, " & _
        "IsAdministrator, " & _
        "LogonStatus, " & _
        "CanRunReports, " & _
        "CanRunAdminReports, " & _
        "bCustom1, " & _
        "bCustom2, " & _
        "bCustom3, " & _
        "tCustom1, " & _
        "tCustom2, " & _
        "tCustom3 " & _
        "FROM tbl_Contacts " & _
        "WHERE RecNum = " & intID.ToString

        ' The setting value from the "DSN" key is passed straight to SqlHelper as the connection
        ' string.
        dtrDataReader = SqlHelper.ExecuteReader(vsvDatabase, CommandType.Text, strSQL)


        ' Only the first row is read. When no row matches, no field is touched and the method
        ' returns False, so values from an earlier load or assignment stay in place.
        If dtrDataReader.Read() Then
            blnRecordExists = True

            ' CID is both stored as a number and mirrored in strTextCID, so a CID of 42 gives
            ' "42".
            If Not IsDbNull(dtrDataReader.Item("CID")) Then
                intCID = CInt(dtrDataReader.Item("CID"))
                strTextCID = intCID.ToString
                ' A CID of 0 is treated like a missing one, so TextCID is empty rather than "0".
                If intCID = 0 Then
                    strTextCID = ""
                End If
            Else
                intCID = 0
                strTextCID = ""
            End If

            ' Unlike CID, a null SiteID has no Else branch, so the previous value is kept rather
            ' than reset to 0.
            If Not IsDBNull(dtrDataReader.Item("SiteID")) Then intSiteID = CInt(dtrDataReader.Item("SiteID"))
            ' A null date column leaves the field at its previous value, which is the minimum Date
            ' for a fresh object.
            If Not IsDbNull(dtrDataReader.Item("DateEntered")) Then
                datDateEntered = CDate(dtrDataReader.Item("DateEntered"))
            End If

            If Not IsDbNull(dtrDataReader.Item("LastUpdated")) Then
                datLastUpdated = CDate(dtrDataReader.Item("LastUpdated"))
            End If

            ' Joining a column value onto "" turns a database null into an empty string. All the
            ' text fields below load this way, so none of them is Nothing after a successful load.
            strUsername = "" & dtrDataReader.Item("Username")
            strPassword = "" & dtrDataReader.Item("Password")
            strTitle = "" & dtrDataReader.Item("Title")
            strFirstName = "" & dtrDataReader.Item("FirstName")
            strMiddleName = "" & dtrDataReader.Item("MiddleName")
            strSurname = "" & dtrDataReader.Item("Surname")
            strKnownAs = "" & dtrDataReader.Item("KnownAs")

            ' FullName joins Title, then KnownAs or else FirstName, then MiddleName, then Surname,
            ' with one space between the non-empty parts. For example, Title "Dr", KnownAs "",
            ' FirstName "Ann", MiddleName "" and Surname "Lee" give "Dr Ann Lee".
            strFullName = ""
            If Not strTitle = "" Then
                strFullName = strTitle
            End If
            ' KnownAs takes the place of FirstName, not both. Title "Mr", KnownAs "Bob", FirstName
            ' "Robert" and Surname "Hill" give "Mr Bob Hill".
            If Not strKnownAs = "" Then
                If Not strFullName = "" Then
                    strFullName = strFullName & " " & strKnownAs
                Else
                    strFullName = strKnownAs
                End If
            Else
                ' Reached only when KnownAs is empty. If FirstName is also empty, this part is
                ' skipped and no extra space is added.
                If Not strFirstName = "" Then
                    If Not strFullName = "" Then
                        strFullName = strFullName & " " & strFirstName
                    Else
                        strFullName = strFirstName
                    End If
                End If
            End If
            ' Each step checks whether FullName is still empty, so a name with only a middle name
            ' and surname starts with the middle name and has no leading space.
            If Not strMiddleName = "" Then
                If Not strFullName = "" Then
                    strFullName = strFullName & " " & strMiddleName
                Else
                    strFullName = strMiddleName
                End If
            End If
            ' With every name part empty, FullName stays "".
            If Not strSurname = "" Then
                If Not strFullName = "" Then
                    strFullName = strFullName & " " & strSurname
                Else
                    strFullName = strSurname
                End If
            End If

            ' Runs after FullName is built, so it only changes what KnownAs reports and what a
            ' later save writes to the KnownAs column. With KnownAs empty and FirstName "Ann",
            ' both FullName and KnownAs use "Ann".
            If strKnownAs = "" Then
                strKnownAs = strFirstName
            End If
            strCompany = "" & dtrDataReader.Item("Company")
            strSite = "" & dtrDataReader.Item("Site")
            strCostCentre = "" & dtrDataReader.Item("CostCentre")
            strJobTitle = "" & dtrDataReader.Item("JobTitle")
            ' Column names and field names differ here: BComputerNumber loads into
            ' strComputerNumber, and EmployeeNumber has no prefix.
            strComputerNumber = "" & dtrDataReader.Item("BComputerNumber")
            strEmployeeNumber = "" & dtrDataReader.Item("EmployeeNumber")
            ' The four BOrg columns load into strOrg1 to strOrg4 in the same order, and the save
            ' statements write them back to the same columns.
            strOrg1 = "" & dtrDataReader.Item("BOrg1")
            strOrg2 = "" & dtrDataReader.Item("BOrg2")
            strOrg3 = "" & dtrDataReader.Item("BOrg3")
            strOrg4 = "" & dtrDataReader.Item("BOrg4")
            strPhone = "" & dtrDataReader.Item("BPhone")
            strFax = "" & dtrDataReader.Item("BFax")
            strMobile = "" & dtrDataReader.Item("BMobile")
            strEmail = "" & dtrDataReader.Item("BEmail")
            strEmailSignature = "" & dtrDataReader.Item("BEmailSignature")
            strWeb = "" & dtrDataReader.Item("BWeb")
            strStreet = "" & dtrDataReader.Item("BStreet")
            strCity = "" & dtrDataReader.Item("BCity")
            strState = "" & dtrDataReader.Item("BState")
            strZip = "" & dtrDataReader.Item("BZip")
            strCountry = "" & dtrDataReader.Item("BCountry")
            ' The H-prefixed columns fill the Home properties in the same order as the business
            ' block above.
            strHomePhone = "" & dtrDataReader.Item("HPhone")
            strHomeFax = "" & dtrDataReader.Item("HFax")
            strHomeMobile = "" & dtrDataReader.Item("HMobile")
            strHomeEmail = "" & dtrDataReader.Item("HEmail")
            strHomeEmailSignature = "" & dtrDataReader.Item("HEmailSignature")
            strHomeWeb = "" & dtrDataReader.Item("HWeb")
            strHomeStreet = "" & dtrDataReader.Item("HStreet")
            strHomeCity = "" & dtrDataReader.Item("HCity")
            strHomeState = "" & dtrDataReader.Item("HState")
            strHomeZip = "" & dtrDataReader.Item("HZip")
            strHomeCountry = "" & dtrDataReader.Item("HCountry")
            ' Notes is loaded like the other text, so a null column reads back as "".
            strNotes = "" & dtrDataReader.Item("Notes")

            ' CBool turns a bit value of 1 into True and 0 into False. A null column becomes False
            ' rather than keeping the old value.
            If Not IsDBNull(dtrDataReader.Item("Status")) Then
                blnStatus = CBool(dtrDataReader.Item("Status"))
            Else
                blnStatus = False
            End If

            If Not IsDBNull(dtrDataReader.Item("IsUser")) Then
                blnIsUser = CBool(dtrDataReader.Item("IsUser"))
            Else
                blnIsUser = False
            End If

            If Not IsDBNull(dtrDataReader.Item("IsAdministrator")) Then
                blnIsAdministrator = CBool(dtrDataReader.Item("IsAdministrator"))
            Else
                blnIsAdministrator = False
            End If

            ' LogonStatus follows the same null-to-False rule, so a contact with no stored value
            ' reads as logged off.
            If Not IsDbNull(dtrDataReader.Item("LogonStatus")) Then
                blnLogonStatus = CBool(dtrDataReader.Item("LogonStatus"))
            Else
                blnLogonStatus = False
            End If

            If Not IsDBNull(dtrDataReader.Item("CanRunReports")) Then
                blnCanRunReports = CBool(dtrDataReader.Item("CanRunReports"))
            Else
                blnCanRunReports = False
            End If

            If Not IsDBNull(dtrDataReader.Item("CanRunAdminReports")) Then
                blnCanRunAdminReports = CBool(dtrDataReader.Item("CanRunAdminReports"))
            Else
                blnCanRunAdminReports = False
            End If

            ' The three custom flags follow the same null-to-False rule as the named flags.
            If Not IsDbNull(dtrDataReader.Item("bCustom1")) Then
                blnBCustom1 = CBool(dtrDataReader.Item("bCustom1"))
            Else
                blnBCustom1 = False
            End If
            If Not IsDbNull(dtrDataReader.Item("bCustom2")) Then
                blnBCustom2 = CBool(dtrDataReader.Item("bCustom2"))
            Else
                blnBCustom2 = False
            End If
            If Not IsDbNull(dtrDataReader.Item("bCustom3")) Then
                blnBCustom3 = CBool(dtrDataReader.Item("bCustom3"))
            Else
                blnBCustom3 = False
            End If
            ' The custom text columns load with the same null-to-empty join as the other strings.
            strTCustom1 = "" & dtrDataReader.Item("tCustom1")
            strTCustom2 = "" & dtrDataReader.Item("tCustom2")
            strTCustom3 = "" & dtrDataReader.Item("tCustom3")

        End If
        ' The reader is closed whether or not a row was found, before the result is returned.
        dtrDataReader.Close()
        dtrDataReader = Nothing

        ' True only when the RecNum query returned a row. The field values themselves are not
        ' checked.
        Return blnRecordExists

    End Function


    ''' <summary>
    ''' Returns intID in both cases: the same ID when a row already existed, or the newly assigned
    ''' ID after an insert. The return value does not show whether a row was changed.
    ''' </summary>
    Public Function Set_ContactDetails() As Integer
        'Tries to UPDATE first, then performs an INSERT
        'Returns the newly assigned intID

        Dim vsvDatabase As String = ConfigurationSettings.AppSettings("DSN")   'web.config pointer
        Dim strFields As String = ""
        Dim strValues As String = ""
        Dim strSQL As String
        Dim NewID As Integer
        ' Holds the SysReplication value written on both save paths. The SysReplication column is
        ' never read back into this class.
        Dim NewReplicationValue As Integer
        Dim dtrDataReader As SqlDataReader
        Dim blnRecExists As Boolean
        Dim intRowCount As Integer
        Dim intResult As Integer

        blnRecExists = False
        ' SiteID 4 gives 2 ^ 4 = 16 and SiteID 0 gives 1. From SiteID 31 up, the power passes
        ' Integer.MaxValue and CInt raises an OverflowException before any SQL runs.
        NewReplicationValue = CInt(System.Math.Pow(2, Me.SiteID))

        'first: check whether the record exists
        strSQL = "SELECT COUNT(*) AS NumRec FROM tbl_Contacts WHERE RecNum = " & intID.ToString

        ' Counting rows avoids loading the whole record just to choose between UPDATE and INSERT.
        dtrDataReader = SqlHelper.ExecuteReader(vsvDatabase, CommandType.Text, strSQL)
        If dtrDataReader.Read Then

            ' If the reader returns no row, intRowCount keeps its default of 0 and the insert path
            ' runs.
            intRowCount = CInt(dtrDataReader.Item("NumRec"))
        End If
        ' Any count other than zero chooses the update path. If several rows shared a RecNum, the
        ' UPDATE would change all of them.
        If Not intRowCount = 0 Then
            blnRecExists = True
        End If
        ' The count reader must be closed here, because the insert path reuses the same variable
        ' for a second reader.
        dtrDataReader.Close()

        ' The update writes every stored column except RecNum and DateEntered. Fields that were
        ' never loaded or set go in as empty text or 0 and replace what the row held.
        If blnRecExists Then
            'record exists, do an UPDATE
            strSQL = "UPDATE tbl_Contacts Set " & _
            "CID = " & intCID.ToString & ", " & _
            "SiteID = " & intSiteID.ToString & ", " & _
            "LastUpdated = '" & Format(Now(), "yyyy/MM/dd HH:mm:ss") & "', " & _
            "Username = '" & Replace(strUsername, "'", "''") & "', " & _
            "Password = '" & Replace(strPassword, "'", "''") & "', " & _
            "Title = '" & Replace(strTitle, "'", "''") & "', " & _
            "FirstName = '" & Replace(strFirstName, "'", "''") & "', " & _
             "MiddleName = '" & Replace(strMiddleName, "'", "''") & "', " & _
            "Surname = '" & Replace(strSurname, "'", "''") & "', " & _
            "KnownAs = '" & Replace(strKnownAs, "'", "''") & "', " & _
            "JobTitle = '" & Replace(strJobTitle, "'", "''") & "', " & _
            "Company = '" & Replace(strCompany, "'", "''") & "', " & _
            "Site = '" & Replace(strSite, "'", "''") & "', " & _
            "CostCentre = '" & Replace(strCostCentre, "'", "''") & "', " & _
            "EmployeeNumber = '" & Replace(strEmployeeNumber, "'", "''") & "', " & _
            "BOrg1 = '" & Replace(strOrg1, "'", "''") & "', " & _
            "BOrg2 = '" & Replace(strOrg2, "'", "''") & "', " & _
            "BOrg3 = '" & Replace(strOrg3, "'", "''") & "', " & _
            "BOrg4 = '" & Replace(strOrg4, "'", "''") & "', " & _
            "BComputerNumber = '" & Replace(strComputerNumber, "'", "''") & "', " & _
            "BPhone = '" & Replace(strPhone, "'", "''") & "', " & _
            "BFax = '" & Replace(strFax, "'", "''") & "', " & _
            "BMobile = '" & Replace(strMobile, "'", "''") & "', " & _
            "BEmail = '" & Replace(strEmail, "'", "''") & "', " & _
            "BEmailSignature = '" & Replace(strEmailSignature, "'", "''") & "', " & _
            "BWeb = '" & Replace(strWeb, "'", "''") & "', " & _
            "BStreet = '" & Replace(strStreet, "'", "''") & "', " & _
            "BCity = '" & Replace(strCity, "'", "''") & "', " & _
            "BState = '" & Replace(strState, "'", "''") & "', " & _
            "BZip = '" & Replace(strZip, "'", "''") & "', " & _
            "BCountry = '" & Replace(strCountry, "'", "''") & "', " & _
            "HPhone = '" & Replace(strHomePhone, "'", "''") & "', " & _
            "HFax = '" & Replace(strHomeFax, "'", "''") & "', " & _
            "HMobile = '" & Replace(strHomeMobile, "'", "''") & "', " & _
            "HEmail = '" & Replace(strHomeEmail, "'", "''") & "', " & _
            "HEmailSignature = '" & Replace(strHomeEmailSignature, "'", "''") & "', " & _
            "HWeb = '" & Replace(strHomeWeb, "'", "''") & "', " & _
            "HStreet = '" & Replace(strHomeStreet, "'", "''") & "', " & _
            "HCity = '" & Replace(strHomeCity, "'", "''") & "', " & _
            "HState = '" & Replace(strHomeState, "'", "''") & "', " & _
            "HZip = '" & Replace(strHomeZip, "'", "''") & "', " & _
            "HCountry = '" & Replace(strHomeCountry, "'", "''") & "', " & _
            "Notes = '" & Replace(strNotes, "'", "''") & "', " & _
            "Status = " & DBBoolean(blnStatus) & ", " & _
            "IsUser = " & DBBoolean(blnIsUser) & ", " & _
            "IsAdministrator = " & DBBoolean(blnIsAdministrator) & ", " & _
            "LogonStatus = " & DBBoolean(blnLogonStatus) & ", " & _
            "CanRunReports = " & DBBoolean(blnCanRunReports) & ", " & _
            "CanRunAdminReports = " & DBBoolean(blnCanRunAdminReports) & ", " & _
            "bCustom1 = " & DBBoolean(blnBCustom1) & ", " & _
            "bCustom2 = " & DBBoolean(blnBCustom2) & ", " & _
            "bCustom3 = " & DBBoolean(blnBCustom3) & ", " & _
            "tCustom1 = '" & Replace(strTCustom1, "'", "''") & "', " & _
            "tCustom2 = '" & Replace(strTCustom2, "'", "''") & "', " & _
            "tCustom3 = '" & Replace(strTCustom3, "'", "''") & "', " & _
            "SysReplication = " & NewReplicationValue.ToString & _
            " WHERE RecNum = " & intID.ToString
            ' The rows-affected count returned here is kept in intResult but does not change what
            ' the method returns.
            intResult = SqlHelper.ExecuteNonQuery(vsvDatabase, CommandType.Text, strSQL)

        Else
            'make a unique Tbl_COunter for a new record
            strSQL = "BEGIN TRAN; UPDATE tbl_Counters SET UnmanagedContacts = UnmanagedContacts - 1 Where RecID = 1; " & _
            "SELECT UnmanagedContacts + 1 AS UnmanagedContacts FROM tbl_Counters Where RecID = 1; COMMIT TRAN"
            ' One batch inside a transaction lowers the counter by 1, then selects the value it
            ' had before the change (the lowered value plus 1). Running both in a single command
            ' keeps another caller's update from landing between the two statements.
            dtrDataReader = SqlHelper.ExecuteReader(vsvDatabase, CommandType.Text, strSQL)
            If dtrDataReader.Read Then
                ' If the counter held -5 before this call, the UPDATE stores -6 and the SELECT
                ' returns -6 + 1 = -5.
                NewID = CInt(dtrDataReader.Item("UnmanagedContacts"))
                ' Subtracting 1 gives back the new counter value, -6 in that example, which
                ' becomes the new RecNum. A counter starting at 0 hands out -1, then -2, and so
                ' on.
                NewID = NewID - 1
            End If
            ' If the batch returned no row, NewID is still 0 and the insert goes ahead with RecNum
            ' 0.
            intID = NewID
            dtrDataReader.Close()

            ' The columns here must stay in the same order as the values built below. RecNum comes
            ' first, because the ID is supplied here rather than generated by the table.
            strFields = "(RecNum, SiteID, CID, " & _
            "DateEntered, " & _
            "LastUpdated, " & _
            "Username, " & _
            "Password, " & _
            "Title, " & _
            "FirstName, " & _
            "MiddleName, " & _
            "Surname, " & _
            "KnownAs, " & _
            "JobTitle, " & _
            "Company, " & _
            "Site, " & _
            "CostCentre, " & _
            "EmployeeNumber, " & _
            "BOrg1, " & _
            "BOrg2, " & _
            "BOrg3, " & _
            "BOrg4, " & _
            "BComputerNumber, " & _
            "BPhone, " & _
            "BFax, " & _
            "BMobile, " & _
            "BEmail, " & _
            "BEmailSignature, " & _
            "BWeb, " & _
            "BStreet, " & _
            "BCity, " & _
            "BState, " & _
            "BZip, " & _
            "BCountry, " & _
            "HPhone, " & _
            "HFax, " & _
            "HMobile, " & _
            "HEmail, " & _
            "HEmailSignature, " & _
            "HWeb, " & _
            "HStreet, " & _
            "HCity, " & _
            "HState, " & _
            "HZip, " & _
            "HCountry, " & _
            "Notes, " & _
            "Status, " & _
            "IsUser, " & _
            "IsAdministrator, " & _
            "LogonStatus, " & _
            "CanRunReports, " & _
            "CanRunAdminReports, " & _
            "bCustom1, " & _
            "bCustom2, " & _
            "bCustom3, " & _
            "tCustom1, " & _
            "tCustom2, " & _
            "tCustom3, " & _
            "SysReplication )"

            ' Each text value has every single quote doubled before it is wrapped in quotes, so
            ' "St Mary's" is sent as 'St Mary''s'. DateEntered and LastUpdated each come from
            ' their own call to Now(), so the two stamps can differ if a second ticks over between
            ' them. Format treats "/" as the current culture's date separator.
            strValues = "(" & intID.ToString & ", " & intSiteID.ToString & ", " & intCID.ToString & _
            ", '" & Format(Now(), "yyyy/MM/dd HH:mm:ss") & _
            "', '" & Format(Now(), "yyyy/MM/dd HH:mm:ss") & _
            "', '" & Replace(strUsername, "'", "''") & _
            "', '" & Replace(strPassword, "'", "''") & _
            "', '" & Replace(strTitle, "'", "''") & _
            "', '" & Replace(strFirstName, "'", "''") & _
            "', '" & Replace(strMiddleName, "'", "''") & _
            "', '" & Replace(strSurname, "'", "''") & _
            "', '" & Replace(strKnownAs, "'", "''") & _
            "', '" & Replace(strJobTitle, "'", "''") & _
            "', '" & Replace(strCompany, "'", "''") & _
             "', '" & Replace(strSite, "'", "''") & _
            "', '" & Replace(strCostCentre, "'", "''") & _
            "', '" & Replace(strEmployeeNumber, "'", "''") & _
            "', '" & Replace(strOrg1, "'", "''") & _
            "', '" & Replace(strOrg2, "'", "''") & _
            "', '" & Replace(strOrg3, "'", "''") & _
            "', '" & Replace(strOrg4, "'", "''") & _
            "', '" & Replace(strComputerNumber, "'", "''") & _
            "', '" & Replace(strPhone, "'", "''") & _
            "', '" & Replace(strFax, "'", "''") & _
            "', '" & Replace(strMobile, "'", "''") & _
            "', '" & Replace(strEmail, "'", "''") & _
            "', '" & Replace(strEmailSignature, "'", "''") & _
            "', '" & Replace(strWeb, "'", "''") & _
            "', '" & Replace(strStreet, "'", "''") & _
            "', '" & Replace(strCity, "'", "''") & _
            "', '" & Replace(strState, "'", "''") & _
            "', '" & Replace(strZip, "'", "''") & _
            "', '" & Replace(strCountry, "'", "''") & _
            "', '" & Replace(strHomePhone, "'", "''") & _
            "', '" & Replace(strHomeFax, "'", "''") & _
            "', '" & Replace(strHomeMobile, "'", "''") & _
            "', '" & Replace(strHomeEmail, "'", "''") & _
            "', '" & Replace(strHomeEmailSignature, "'", "''") & _
            "', '" & Replace(strHomeWeb, "'", "''") & _
            "', '" & Replace(strHomeStreet, "'", "''") & _
            "', '" & Replace(strHomeCity, "'", "''") & _
            "', '" & Replace(strHomeState, "'", "''") & _
            "', '" & Replace(strHomeZip, "'", "''") & _
            "', '" & Replace(strHomeCountry, "'", "''") & _
            "', '" & Replace(strNotes, "'", "''") & _
            "', " & DBBoolean(blnStatus) & _
            ", " & DBBoolean(blnIsUser) & _
            ", " & DBBoolean(blnIsAdministrator) & _
            ", " & DBBoolean(blnLogonStatus) & _
            ", " & DBBoolean(blnCanRunReports) & _
            ", " & DBBoolean(blnCanRunAdminReports) & _
            ", " & DBBoolean(blnBCustom1) & _
            ", " & DBBoolean(blnBCustom2) & _
            ", " & DBBoolean(blnBCustom3) & _
            ", '" & Replace(strTCustom1, "'", "''") & _
            "', '" & Replace(strTCustom2, "'", "''") & _
            "', '" & Replace(strTCustom3, "'", "''") & _
            "', " & NewReplicationValue.ToString & _
            ")"


            ' Unlike the update, the insert also writes DateEntered, and SysReplication goes last
            ' to match the field list.
            strSQL = "INSERT INTO tbl_Contacts " & strFields & " VALUES " & strValues
            intResult = SqlHelper.ExecuteNonQuery(vsvDatabase, CommandType.Text, strSQL)

        End If

        ' Both readers were closed before this point. This line only drops the reference.
        dtrDataReader = Nothing
        ' On the insert path this is the counter-derived ID, so callers should keep it for later
        ' loads and updates.
        Return intID

    End Function

    ''' <summary>
    ''' Shared, so it can be called without an instance. It turns True into the SQL literal 1 and
    ''' False into 0 for the bit columns, without quotes.
    ''' </summary>
    Public Shared Function DBBoolean(ByVal blnIn As Boolean) As String
        'boolean SQL
        If blnIn Then
            Return "1"
        Else
            Return "0"
        End If
    End Function
End Class
