' Reads and writes one row of tbl_RecordUpdateTemplates, which holds the recipients, subject,
' body, update type and signature of an e-mail template. The row is kept in private fields behind
' plain properties. SetTemplateDetails chooses INSERT or UPDATE by whether TemplateID is zero.
' GetUpdateTemplateDetails fills the fields from the row that TemplateID names. ConnectionString
' must be set before either method is called, and TemplateID must be set before a load or an
' update.
Option Strict Off
Option Explicit On 

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Mail
Imports System.Math
Imports System.Globalization
Imports Microsoft.ApplicationBlocks.Data

''' <summary>
''' An in-memory copy of one template row. The properties only hold values; nothing reaches the
''' database until one of the two methods runs.
''' </summary>
Public Class RecordUpdateTemplateDetails

    ''' <summary>
    ''' Passed unchanged to SqlHelper by both methods, so it must be set first.
    ''' </summary>
    Private strConnectionString As String
    ''' <summary>
    ''' Zero marks a template not yet stored. After SetTemplateDetails inserts the row, this field
    ''' holds the new TemplateID.
    ''' </summary>
    Private intTemplateID As Integer
    Private strTemplateName As String
    ''' <summary>
    ''' Only GetUpdateTemplateDetails fills these two dates. SetTemplateDetails ignores them and
    ''' writes the server's current time.
    ''' </summary>
    Private datDateEntered As Date
    Private datLastUpdated As Date
    Private strMailTo As String
    Private strMailCc As String
    Private strMailBcc As String
    Private strSubject As String
    Private strBody As String
    ''' <summary>
    ''' UpdateTypeID and SignatureID go into the SQL text as numbers, not as parameters. With the
    ''' default of 0 they are written as 0.
    ''' </summary>
    Private intUpdateTypeID As Integer
    Private intSignatureID As Integer

    Property ConnectionString() As String

        Get
            Return strConnectionString
        End Get
        Set(ByVal Value As String)
            strConnectionString = Value
        End Set

    End Property

    Property TemplateID() As Integer

        Get
            Return intTemplateID
        End Get
        Set(ByVal Value As Integer)
            intTemplateID = Value
        End Set

    End Property

    Property TemplateName() As String

        Get
            Return strTemplateName
        End Get
        Set(ByVal Value As String)
            strTemplateName = Value
        End Set

    End Property

    Property MailTo() As String

        Get
            Return strMailTo
        End Get
        Set(ByVal Value As String)
            strMailTo = Value
        End Set

    End Property

    Property MailCc() As String

        Get
            Return strMailCc
        End Get
        Set(ByVal Value As String)
            strMailCc = Value
        End Set

    End Property

    Property MailBcc() As String

        Get
            Return strMailBcc
        End Get
        Set(ByVal Value As String)
            strMailBcc = Value
        End Set

    End Property

    Property Subject() As String

        Get
            Return strSubject
        End Get
        Set(ByVal Value As String)
            strSubject = Value
        End Set

    End Property

    Property Body() As String

        Get
            Return strBody
        End Get
        Set(ByVal Value As String)
            strBody = Value
        End Set

    End Property

    Property UpdateTypeID() As Integer

        Get
            Return intUpdateTypeID
        End Get
        Set(ByVal Value As Integer)
            intUpdateTypeID = Value
        End Set

    End Property

    Property SignatureID() As Integer

        Get
            Return intSignatureID
        End Get
        Set(ByVal Value As Integer)
            intSignatureID = Value
        End Set

    End Property

    Property DateEntered() As DateTime

        Get
            Return datDateEntered
        End Get
        Set(ByVal Value As DateTime)
            datDateEntered = Value
        End Set

    End Property

    Property LastUpdated() As DateTime

        Get
            Return datLastUpdated
        End Get
        Set(ByVal Value As DateTime)
            datLastUpdated = Value
        End Set

    End Property


    ''' <summary>
    ''' Saves the fields and returns the template's ID. An insert returns the new ID; an update
    ''' returns the unchanged ID. It builds one SQL batch, passes the six text fields as parameters
    ''' and runs the batch through a reader.
    ''' </summary>
    Public Function SetTemplateDetails() As Integer


        Dim strFields As String
        Dim strValues As String
        Dim strSQL As String
        Dim strSQL1 As String
        Dim rdrData As SqlDataReader

        ' A TemplateID of 0 means insert. Any other value updates the row with that ID.
        If intTemplateID = 0 Then

            strFields = "(TemplateName, DateEntered, LastUpdated, UpdateTypeID, MailTo, MailCc, MailBcc, Subject, Body, SignatureID )"
            ' Times come from the web server's clock and are written as text. The 24-hour "HH"
            ' field and the invariant culture keep 1 AM and 1 PM distinct and the text the same
            ' under any server culture.
            strValues = "(@TemplateName, '" & Now.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture)
            strValues = strValues & "', '" & Now.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture) & "', " & intUpdateTypeID.ToString()
            strValues = strValues & ", @MailTo, @MailCc, @MailBcc, @Subject, @Body, " & intSignatureID.ToString() & " )"
            ' The SELECT after the INSERT runs in the same batch. It gives the reader one row that
            ' holds the identity value just generated.
            strSQL1 = "INSERT INTO tbl_RecordUpdateTemplates " & strFields & " VALUES " & strValues & "; SELECT TemplateID FROM tbl_RecordUpdateTemplates WHERE (TemplateID = @@IDENTITY)"

        Else

            ' The update sets LastUpdated but never DateEntered, so the date the template was
            ' first saved stays as it was.
            strSQL1 = "UPDATE tbl_RecordUpdateTemplates Set TemplateName = @TemplateName, LastUpdated = '" & Now.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture)
            strSQL1 = strSQL1 & "', UpdateTypeID = " & intUpdateTypeID.ToString() & ", MailTo = @MailTo, MailCc = @MailCc, MailBcc = @MailBcc, Subject = @Subject, Body = @Body, SignatureID = " & intSignatureID.ToString()
            strSQL1 = strSQL1 & " WHERE TemplateID = " & intTemplateID.ToString()

        End If

        ' Appending "" turns any text field that was never set (Nothing) into an empty string, so
        ' each parameter gets a string value.
        rdrData = SqlHelper.ExecuteReader(strConnectionString, CommandType.Text, strSQL1, _
            New SqlParameter("@TemplateName", strTemplateName & ""), _
            New SqlParameter("@MailTo", strMailTo & ""), _
            New SqlParameter("@MailCc", strMailCc & ""), _
            New SqlParameter("@MailBcc", strMailBcc & ""), _
            New SqlParameter("@Subject", strSubject & ""), _
            New SqlParameter("@Body", strBody & ""))

        ' Only the insert batch returns a row, so on an update Read is False and intTemplateID
        ' stays as it was. Example: inserting into a table whose next identity is 57 sets
        ' intTemplateID to 57 and returns 57.
        If (rdrData.Read()) Then

            intTemplateID = rdrData("TemplateID")

        End If

        rdrData.Close()
        rdrData = Nothing

        Return intTemplateID

    End Function

    ''' <summary>
    ''' Loads the row whose ID is intTemplateID and returns True if it exists. When no row matches,
    ''' it returns False and every field keeps its earlier value.
    ''' </summary>
    Public Function GetUpdateTemplateDetails() As Boolean

        Dim rdrData As SqlDataReader
        Dim strSQL As String
       
        Dim blnFound As Boolean = False

        strSQL = "SELECT TemplateName, DateEntered, LastUpdated, UpdateTypeID, MailTo, MailCc, MailBcc, Subject, Body, SignatureID FROM tbl_RecordUpdateTemplates WHERE TemplateID = " & intTemplateID.ToString()
        rdrData = SqlHelper.ExecuteReader(strConnectionString, CommandType.Text, strSQL)

        If (rdrData.Read()) Then

            blnFound = True

            ' A NULL TemplateName or UpdateTypeID leaves the earlier field value in place. The
            ' other columns are reset to an empty string, the default Date or 0.
            If Not (IsDBNull(rdrData("TemplateName"))) Then

                strTemplateName = rdrData("TemplateName")

            End If

            If Not (IsDBNull(rdrData("DateEntered"))) Then

                datDateEntered = rdrData("DateEntered")

            Else

                ' Assigning Nothing to a Date gives the type's default value, which callers can
                ' test for in place of NULL.
                datDateEntered = Nothing

            End If

            If Not (IsDBNull(rdrData("LastUpdated"))) Then

                datLastUpdated = rdrData("LastUpdated")

            Else

                datLastUpdated = Nothing

            End If

            If Not (IsDBNull(rdrData("UpdateTypeID"))) Then

                intUpdateTypeID = rdrData("UpdateTypeID")

            End If

            If Not (IsDBNull(rdrData("MailTo"))) Then

                strMailTo = rdrData("MailTo")

            Else

                strMailTo = ""

            End If

            If Not (IsDBNull(rdrData("MailCc"))) Then

                strMailCc = rdrData("MailCc")

            Else

                strMailCc = ""

            End If

            If Not (IsDBNull(rdrData("MailBcc"))) Then

                strMailBcc = rdrData("MailBcc")

            Else

                strMailBcc = ""

            End If

            If Not (IsDBNull(rdrData("Subject"))) Then

                strSubject = rdrData("Subject")

            Else

                strSubject = ""

            End If

            If Not (IsDBNull(rdrData("Body"))) Then

                strBody = rdrData("Body")

            Else

                strBody = ""

            End If

            If Not (IsDBNull(rdrData("SignatureID"))) Then

                intSignatureID = rdrData("SignatureID")

            Else

                ' A NULL signature is read as 0, the same value an unset SignatureID writes back.
                intSignatureID = 0

            End If

        End If

        rdrData.Close()
        rdrData = Nothing

        Return blnFound

    End Function

End Class
