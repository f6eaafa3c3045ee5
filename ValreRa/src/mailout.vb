' Periodic worker that reads its settings from the registry. On each pass it scans a SQL Server
' database for record actions whose escalation triggers have passed and for hazards or incidents
' nearing their due date, and records each as an audit-log entry. It then emails every audit row
' still flagged for sending, through the EasyMail SMTP library. Initialize must run first, because
' it fills the connection string, site, region, SMTP servers and temp folder fields that every
' other method reads. CheckForProcessing drives one pass, uses blnProcessing to turn away calls
' that overlap it, and runs the escalation, incident, hazard and audit checks in that order.
' Errors go to the debug log and set the shared blnCriticalError field, while flags written back
' to the database (TriggerStatusN, DueDateNotification, SendMail) keep rows from being handled
' again on later passes.
Imports Quiksoft.EasyMail.SMTP
Imports System.ServiceProcess
Imports System
Imports System.Data.SqlTypes
Imports System.Configuration.Install
Imports System.Collections
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Text
Imports System.IO
Imports System.Threading
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports Microsoft.ApplicationBlocks.Data
Imports ValreRa.AlreRen.Logging

''' <summary>
''' All state lives in private fields. Initialize fills them and every other method only reads them,
''' so Initialize must be called before CheckForProcessing or any of the check methods.
''' </summary>
Public Class MailOut

#Region " Class Level Declarations "

    ''' <summary>
    ''' Filled from the registry value DSN and passed as is to every SqlHelper call and to the
    ''' ConnectionString of each detail and audit object; it stays Nothing if the value is missing.
    ''' </summary>
    Private strConnect As String                    ' Defines the connection string to connect
    ' to an SQL database.
    Private strTempFolder As String
    ''' <summary>
    ''' Full path of the text log that every method writes to: the temp folder plus ValreRaLog.txt,
    ''' or the bare file name when no temp folder is set.
    ''' </summary>
    Private strDebugLogFileName As String
    ''' <summary>
    ''' Pass interval in milliseconds once Initialize has run; Initialize also returns it to its
    ''' caller.
    ''' </summary>
    Private intRefreshRate As Integer
    ''' <summary>
    ''' Limit in bytes handed to Check_LogFile at the start of every pass; Initialize guarantees it
    ''' is positive.
    ''' </summary>
    Private intMaxFileSize As Integer
    ''' <summary>
    ''' Limits the hazard and incident queries to one site and picks the bit written to
    ''' SysReplication (2 raised to this value).
    ''' </summary>
    Private intSiteID As Integer
    Private intMailFormat As Integer
    Private intRegionID As Integer
    ''' <summary>
    ''' Declared with upper bound 2, so it holds indices 0 to 2; Initialize fills only 1 and 2 and
    ''' index 0 stays Nothing. The whole array is handed to SendEmailObject.
    ''' </summary>
    Private strSMTPServers(2) As String
    ''' <summary>
    ''' Added as a blind copy to every outgoing mail before the row's own recipients; it may be
    ''' Nothing when the registry value is absent.
    ''' </summary>
    Private strLoggingBCCAddress As String
    ''' <summary>
    ''' Receives any mail whose audit row has no MailTo address; the subject of such a mail is
    ''' prefixed so it can be told apart.
    ''' </summary>
    Private strErrorEmail As String
    ''' <summary>
    ''' Left empty unless the SMTPLog registry value is 1; it is passed to SendEmailObject together
    ''' with blnSMTPLog.
    ''' </summary>
    Private strSMTPLogFileName As String
    ''' <summary>
    ''' Maps SystemLabel to CustomLabel from tbl_SystemLabels; it is cleared and reloaded on every
    ''' pass because Hashtable.Add rejects keys it already holds.
    ''' </summary>
    Private hshSysLabels As New Hashtable

    ''' <summary>
    ''' Re-entry guard: while it is True, CheckForProcessing returns without doing anything.
    ''' Initialize holds it True until it finishes, so a pass can't start against half-read
    ''' settings.
    ''' </summary>
    Private blnProcessing As Boolean
    ''' <summary>
    ''' Set from the ActionEscalation registry value; only an exact 1 enables the escalation check.
    ''' </summary>
    Private blnRecordActionEscalation As Boolean
    Private blnSMTPLog As Boolean
    ''' <summary>
    ''' Any helper sets this after it logs an exception. Each check method resets it on entry, so a
    ''' failure in one check does not stop the ones that follow it.
    ''' </summary>
    Private blnCriticalError As Boolean

#End Region

#Region " Service Properties "

    ''' <summary>
    ''' The assembly properties below read metadata of the running assembly; Version feeds the
    ''' startup line in the debug log.
    ''' </summary>
    ReadOnly Property AsmName() As String
        Get
            Return Assembly.GetExecutingAssembly.GetName().Name.ToString()
        End Get
    End Property

    ReadOnly Property AsmFQName() As String
        Get
            Return Assembly.GetExecutingAssembly.GetName().FullName.ToString()
        End Get
    End Property

    ReadOnly Property CodeBase() As String
        Get
            Return Assembly.GetExecutingAssembly.CodeBase
        End Get
    End Property

    ''' <summary>
    ''' Indexing (0) requires the attribute to be declared on the assembly; if it is absent,
    ''' GetCustomAttributes returns an empty array and the index throws. The same holds for Company,
    ''' Description, Product and Title.
    ''' </summary>
    ReadOnly Property Copyright() As String
        Get
            Dim objType As Type = GetType(AssemblyCopyrightAttribute)
            Dim attribute As AssemblyCopyrightAttribute = _
                CType(Assembly.GetExecutingAssembly.GetCustomAttributes(objType, False)(0), AssemblyCopyrightAttribute)
            Return attribute.Copyright
        End Get
    End Property

    ReadOnly Property Company() As String
        Get
            Dim objType As Type = GetType(AssemblyCompanyAttribute)
            Dim attribute As AssemblyCompanyAttribute = _
                CType(Assembly.GetExecutingAssembly.GetCustomAttributes(objType, False)(0), AssemblyCompanyAttribute)
            Return attribute.Company
        End Get
    End Property

    ReadOnly Property Description() As String
        Get
            Dim objType As Type = GetType(AssemblyDescriptionAttribute)
            Dim attribute As AssemblyDescriptionAttribute = _
                CType(Assembly.GetExecutingAssembly.GetCustomAttributes(objType, False)(0), AssemblyDescriptionAttribute)
            Return attribute.Description
        End Get
    End Property

    ReadOnly Property Product() As String
        Get
            Dim objType As Type = GetType(AssemblyProductAttribute)
            Dim attribute As AssemblyProductAttribute = _
                CType(Assembly.GetExecutingAssembly.GetCustomAttributes(objType, False)(0), AssemblyProductAttribute)
            Return attribute.Product
        End Get
    End Property

    ReadOnly Property Title() As String
        Get
            Dim objType As Type = GetType(AssemblyTitleAttribute)
            Dim attributes As Object() = Assembly.GetExecutingAssembly.GetCustomAttributes(objType, False)
            Dim attribute As AssemblyTitleAttribute = CType(attributes(0), AssemblyTitleAttribute)
            Return attribute.Title
        End Get
    End Property

    ReadOnly Property Version() As String
        Get
            Return Assembly.GetExecutingAssembly.GetName().Version.ToString()
        End Get
    End Property

#End Region

#Region " Service Functions "

    ''' <summary>
    ''' Reads every setting from a registry key under HKEY_LOCAL_MACHINE, applying defaults and
    ''' lower bounds to each. It prepares the temp folder, keeps the previous debug log as a .bak
    ''' file and starts a fresh one, then returns the refresh interval in milliseconds. If any step
    ''' throws, blnProcessing stays True and CheckForProcessing will not run a pass.
    ''' </summary>
    Public Function Initialize() As Integer

        Dim key As RegistryKey                              ' Declare RegistryKey variable.
        Dim strKeyName As String

        ' Reads the application configuration file; it only supplies the name of the registry key,
        ' and everything else comes from the registry.
        Dim objReg As New System.Configuration.AppSettingsReader

        ' Service is processing - Only set to True in the CheckForProcessing Function
        blnProcessing = True

        ' The RegistryKeyName app setting chooses which subkey holds the settings; when it is
        ' blank, the default key below is used.
        strKeyName = CType(objReg.GetValue("RegistryKeyName", GetType(System.String)), String)

        If strKeyName.Trim = "" Then
            ' If no KeyName specified - Use Master Key Name
            strKeyName = "SOFTWARE\AlreRen\IxneNix"
        End If

        ' Get Server (from Registry).
        key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(strKeyName)
        ' CreateSubKey opens the key, or creates it empty if it does not exist, so on a new key
        ' every GetValue below returns Nothing and the defaults apply; a missing DSN leaves
        ' strConnect Nothing.
        strConnect = CType(key.GetValue("DSN"), String)

        ' Set variables to contain Refresh, MailFormat & SiteID values from Registry.
        If IsNumeric(key.GetValue("REFRESH")) Then
            ' A non-numeric or missing REFRESH gives 60 seconds. Anything under 5 is raised to 5:
            ' a value of 2 becomes 5 and then 5000 ms, and the default becomes 60000 ms.
            intRefreshRate = key.GetValue("REFRESH")
        Else
            intRefreshRate = 60
        End If
        'Verify intRefreshRate is not less than 5
        If intRefreshRate < 5 Then intRefreshRate = 5
        intRefreshRate = intRefreshRate * 1000                  ' Convert to Milliseconds.

        ' MailFormat defaults to 1 when it is missing or not a number.
        If IsNumeric(key.GetValue("MailFormat")) Then              ' Get MailFormat from Regisrty.
            intMailFormat = key.GetValue("MailFormat")
        Else
            intMailFormat = 1
        End If
        ' SiteID defaults to 0, which makes the SysReplication value 2 raised to 0, that is 1, in
        ' the update methods.
        If IsNumeric(key.GetValue("SiteID")) Then
            intSiteID = key.GetValue("SiteID")                  ' Get SITEID from Registry.
        Else
            intSiteID = 0
        End If
        ' The region defaults to 1 and is passed to every MailUtil parse call when subject and
        ' body templates are filled in.
        If IsNumeric(key.GetValue("Region")) Then              ' Get REGION from Regisrty.
            intRegionID = key.GetValue("Region")
        Else
            intRegionID = 1
        End If
        ' Neither address has a default, so both can be Nothing; AddRecipients receives whatever
        ' is read here.
        strLoggingBCCAddress = key.GetValue("BCCAddress")
        strErrorEmail = key.GetValue("ErrorEmail")

        ' Get SMTP Servers from Registry
        strSMTPServers(1) = key.GetValue("SMTPServer")       ' Get SMTP Address from Registry.
        ' In VB, Nothing compares equal to "", so a missing SMTPServer value is also replaced by
        ' localhost, not only an empty one.
        If strSMTPServers(1) = "" Then
            strSMTPServers(1) = "localhost"
        End If

        ' The second server falls back to localhost on its own, so with neither value set both
        ' entries in the array are localhost.
        strSMTPServers(2) = key.GetValue("SMTPServer2")       ' Get SMTP Address from Registry.
        If strSMTPServers(2) = "" Then
            strSMTPServers(2) = "localhost"
        End If

        'Set ActionEscalation Flag
        blnRecordActionEscalation = False
        ' CInt runs only after IsNumeric has passed, so a text value cannot throw here; 0, 2 or
        ' any other number leaves escalation disabled.
        If IsNumeric(key.GetValue("ActionEscalation")) Then
            If CInt(key.GetValue("ActionEscalation")) = 1 Then
                blnRecordActionEscalation = True
            End If
        End If

        ' First reading of the folder. For example, C:\Temp becomes C:\Temp\, while an empty or
        ' missing value stays as it is so that file names built from it fall back to the current
        ' directory.
        strTempFolder = key.GetValue("TempFolder")          ' Get Temp Folder from Registry.
        If strTempFolder = "" Then
        Else
            ' TempFolder isn't empty - Check for trailing backslash -
            ' If necessary, add one.
            If Mid(strTempFolder, Len(strTempFolder), 1) = "\" Then
                ' Last character is a backslash - Do nothing.
            Else
                ' Last character isn't a backslash - Add one.
                strTempFolder = strTempFolder & "\"
            End If
        End If

        ' The size is in bytes. Zero, a negative number or a non-numeric value all give 20480.
        If IsNumeric(key.GetValue("MaxLogFileSize")) Then          ' Get Maximum Log File Size from Registry.
            intMaxFileSize = key.GetValue("MaxLogFileSize")         ' Represented in Bytes.
            If intMaxFileSize <= 0 Then
                intMaxFileSize = 20480
            End If
        Else
            intMaxFileSize = 20480         ' Set maximum log file size to 20K bytes.
        End If

        'Declare SMTP log file path - Actual file object is linked into Log Directory
        strSMTPLogFileName = ""

        'Turn on or off SMTPLog Tracing
        If IsNumeric(key.GetValue("SMTPLog")) Then
            ' Only an exact 1 turns SMTP tracing on, and only then is a log file name built;
            ' otherwise SendEmailObject receives an empty name.
            If CInt(key.GetValue("SMTPLog")) = 1 Then
                blnSMTPLog = True
                'Set SMTP log file name and path
                strSMTPLogFileName = strTempFolder & "ValreRaSMTPLog.txt"
            Else
                blnSMTPLog = False
            End If
        Else
            blnSMTPLog = False
        End If

        ' TempFolder is read and normalised a second time. The SMTP log path above used the first
        ' pass; the debug log path below uses this one. The directory is created here whenever a
        ' folder is set.
        strTempFolder = key.GetValue("TempFolder")          ' Get Temp Folder from Registry.
        ' Len of Nothing is 0, so a missing value skips the block. CreateDirectory does nothing
        ' when the folder already exists and creates any missing parent folders.
        If Len(strTempFolder) = 0 Then
        Else
            ' TempFolder isn't empty - Check for trailing backslash -
            ' If necessary, add one.
            If Mid(strTempFolder, Len(strTempFolder), 1) <> "\" Then
                ' Last character isn't a backslash - Add one.
                strTempFolder = strTempFolder & "\"
            End If
            ' Create the directory if it doesn't exist
            Directory.CreateDirectory(strTempFolder)
        End If

        ' Add Temp Folder to Debug Log File Name.
        strDebugLogFileName = strTempFolder & "ValreRaLog.txt"

        'Delete or Rename old log files
        If File.Exists(strDebugLogFileName) Then
            ' Only one previous log is kept. The name loses its last four characters and gains
            ' .bak, replacing any older .bak: ValreRaLog.txt becomes
            ' ValreRaLog.bak.
            If File.Exists(Left(strDebugLogFileName, Len(strDebugLogFileName) - 4) & ".bak") Then
                File.Delete(Left(strDebugLogFileName, Len(strDebugLogFileName) - 4) & ".bak")
            End If
            File.Move(strDebugLogFileName, Left(strDebugLogFileName, Len(strDebugLogFileName) - 4) & ".bak")
        End If

        ' The fresh log is created only after the old one has been moved to .bak, so the startup
        ' banner below opens an empty file.
        CreateLogFile(strDebugLogFileName)
        WriteToLogFile(strDebugLogFileName, Now & ">> ---- ValreRa Version " & Version & " Starting ----")

        'Service now finished initialising - No longer processing
        blnProcessing = False

        'Set to False to allow CheckForProcessing Function to run
        blnCriticalError = False

        ' The caller uses this value in milliseconds, for example 60000 for the default 60-second
        ' interval.
        Return intRefreshRate

    End Function

    ''' <summary>
    ''' Runs one full pass unless a previous pass or Initialize is still under way. Steps run in a
    ''' fixed order: log size check, system labels, escalations (if enabled), incidents, hazards,
    ''' then the audit mail queue, and finally the service time stamp. Running the audit step last
    ''' lets it send mail for audit rows the earlier checks wrote in this same pass, when those rows
    ''' carry SendMail = 1.
    ''' </summary>
    Public Function CheckForProcessing()
        ' Indicate that the service is starting your tasks.

        If blnProcessing = False Then

            ' Service is processing - Only set to False in the CheckForProcessing Function
            blnProcessing = True

            'Set to False to allow CheckForProcessing Function to run
            blnCriticalError = False

            'Check Log File Size
            WriteToLogFile(strDebugLogFileName, Now & ">> Checking size of log file")
            ' Runs before anything else on each pass, with the byte limit set in Initialize.
            Check_LogFile(strDebugLogFileName, intMaxFileSize)

            ' Empty the system labels table prior to reloading it.
            hshSysLabels.Clear()
            ' The Clear just above is needed because LoadSystemLabels uses Hashtable.Add, which
            ' throws on a key already in the table.
            LoadSystemLabels()

            ' Only a failure in the steps above stops the pass here. Later checks reset the flag
            ' themselves, so an error in one of them does not stop the next.
            If blnCriticalError = True Then
                'Exit Subroutine because a critical error has occurred
                blnProcessing = False
                Exit Function 'Exit Subroutine because a critical error has occurred
            End If

            'Check for Escalations
            If blnRecordActionEscalation = True Then
                WriteToLogFile(strDebugLogFileName, Now & ">> Checking Record Actions for Escalation Alerts - Enabled")
                ' Skipped entirely unless ActionEscalation was 1 at startup; the log line records
                ' which branch ran.
                CheckRecordActionsForEscalation()
            Else
                WriteToLogFile(strDebugLogFileName, Now & ">> Checking Record Actions for Escalation Alerts - Disabled")
            End If

            'Check for Incidents
            WriteToLogFile(strDebugLogFileName, Now & ">> Checking Incidents for Due Date Alerts")
            ' CheckIncidents reloads the record types itself, so it does not depend on what the
            ' escalation step read or on whether it succeeded.
            CheckIncidents()

            'Check for Hazards
            WriteToLogFile(strDebugLogFileName, Now & ">> Checking Hazards for Due Date Alerts")
            ' Hazards are checked after incidents; both methods walk the same record type table
            ' and each acts only on its own type ID.
            CheckHazards()

            'Check the Audit Log
            WriteToLogFile(strDebugLogFileName, Now & ">> Checking Record Audit Log")
            ' Sends the queued mail. Rows it fails to finish keep SendMail = 1 and are tried again
            ' on the next pass.
            CheckRecordAudit()

            'Update Processing Date / Time
            UpdateDTStamp(2)

            'Service has finished processing - Set falg to False
            blnProcessing = False

        End If

    End Function

    ''' <summary>
    ''' Writes only the stop banner to the debug log; it does not touch the database time stamp.
    ''' </summary>
    Public Function Shutdown()
        ' Indicate that the service is stopping your tasks.
        WriteToLogFile(strDebugLogFileName, ">> ---- ValreRa Stopping ----")
    End Function

#End Region

#Region " Check Database Functions "

    ''' <summary>
    ''' For each active record type and each of five escalation levels, finds open actions whose
    ''' level trigger time has passed and whose level status is not yet set. For each one it fills
    ''' the type's AEN templates, marks the level done and writes an audit entry with action ID 75,
    ''' which CheckRecordAudit later mails out. The Try covers one record type, so an exception
    ''' skips that type's remaining levels but the loop goes on with the next type.
    ''' </summary>
    Public Function CheckRecordActionsForEscalation()

        Dim i As Integer
        Dim lngRecordCount01, lngRecordCount02 As Integer
        Dim intParentID As Integer
        Dim intRecordTypeID As Integer
        Dim strRecordActionEmail As String
        Dim strMailSubject As String
        Dim strMailMessageStandard As String
        Dim sqlDsRecordTypes As New DataSet
        Dim objMailUtil As New MailUtil
        Dim objRecordAction As New RecordActionDetails
        Dim intAuditActionID As Integer
        Dim intSysSecurityLogType As Integer
        Dim strLogDesc As String
        Dim objAuditLog As New AuditLog
        Dim j As Integer
        Dim k As Integer
        Dim intEscalationLevel As Integer
        Dim objHazardDetails As HazardDetails
        Dim objIncidentDetails As IncidentDetails


        ' Reset before GetSystemRecordTypes so the test below reflects only that call.
        blnCriticalError = False

        objRecordAction.ConnectionString = strConnect
        objAuditLog.ConnectionString = strConnect

        'Load System Record Types
        sqlDsRecordTypes = GetSystemRecordTypes()

        Dim strSQL As String
        Dim sqlDsRecordActionEscalation As New DataSet
        Dim strPrimaryEmail As String
        Dim strSecondaryEmail As String

        ' On a failed load, GetSystemRecordTypes returns a DataSet with no tables, so this test
        ' keeps Tables(0) from being read.
        If blnCriticalError = False Then
            'Obtain record count from RecordTypes DataSet
            lngRecordCount01 = sqlDsRecordTypes.Tables(0).Rows.Count

            'Foreach RecordType
            For i = 0 To (lngRecordCount01 - 1)

                ' The record type ID is used as the ParentTypeID filter in the query, and it picks
                ' the type-specific parser further down.
                intRecordTypeID = CInt(sqlDsRecordTypes.Tables(0).Rows(i)("RecordTypeID"))

                'Set primary and secondary mail address fields
                If Not IsDBNull(sqlDsRecordTypes.Tables(0).Rows(i)("PrimaryAddress")) Then
                    strPrimaryEmail = CType(sqlDsRecordTypes.Tables(0).Rows(i)("PrimaryAddress"), String)
                Else
                    strPrimaryEmail = ""
                End If
                If Not IsDBNull(sqlDsRecordTypes.Tables(0).Rows(i)("SecondaryAddress")) Then
                    strSecondaryEmail = CType(sqlDsRecordTypes.Tables(0).Rows(i)("SecondaryAddress"), String)
                Else
                    strSecondaryEmail = ""
                End If

                ' The AEN subject and message are templates; a null column gives an empty template
                ' rather than skipping the type.
                If Not IsDBNull(sqlDsRecordTypes.Tables(0).Rows(i)("AENSubject")) Then
                    strMailSubject = CType(sqlDsRecordTypes.Tables(0).Rows(i)("AENSubject"), String)
                Else
                    strMailSubject = ""
                End If

                If Not IsDBNull(sqlDsRecordTypes.Tables(0).Rows(i)("AENMessage")) Then
                    strMailMessageStandard = CType(sqlDsRecordTypes.Tables(0).Rows(i)("AENMessage"), String)
                Else
                    strMailMessageStandard = ""
                End If

                'Loop through n times - One for each of the 5 Escalation Levels
                Try
                    ' Column names are built from j: for j = 3 the query reads Recipients3 and
                    ' tests Trigger3 and TriggerStatus3, and the update later sets TriggerStatus3.
                    For j = 1 To 5

                        ' The WHERE clause tests tbl_Actions columns, so escalation rows without a
                        ' matching action drop out despite the outer join. Only actions with
                        ' status 2 to 6 whose level trigger has passed and whose level status is 0
                        ' or null are returned.
                        sqlDsRecordActionEscalation.Clear()

                        'Check table tbl_ActionEscalations to determine if the time has passed (when a Action of the given type is opened)
                        strSQL = "SELECT tbl_ActionEscalations.RecordActionID, tbl_ActionEscalations.Recipients" & j.ToString & ", tbl_Actions.ParentID," & _
                            " tbl_Actions.ParentTypeID, tbl_Actions.ActionStatusID" & _
                            " FROM tbl_Actions RIGHT OUTER JOIN tbl_ActionEscalations ON tbl_Actions.RecordActionID = tbl_ActionEscalations.RecordActionID" & _
                            " WHERE tbl_Actions.ParentTypeID = @RecordTypeID" & _
                            " AND (tbl_Actions.ActionStatusID IN (2, 3, 4, 5, 6))" & _
                            " AND (DATEDIFF(minute, @Now, tbl_ActionEscalations.Trigger" & j.ToString & ") <= 0)" & _
                            " AND (tbl_ActionEscalations.TriggerStatus" & j.ToString & " = 0 OR tbl_ActionEscalations.TriggerStatus" & j.ToString & " IS NULL) "


                        ' @Now is sent as a date and time value rather than as text.
                        ' DATEDIFF counts whole minutes, so a trigger at or before the current
                        ' minute gives a result of 0 or less and is selected.
                        sqlDsRecordActionEscalation = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL, _
                            New SqlParameter("@RecordTypeID", intRecordTypeID), _
                            New SqlParameter("@Now", Now()))

                        'Obtain record count from RecordActions DataSet
                        lngRecordCount02 = sqlDsRecordActionEscalation.Tables(0).Rows.Count

                        'Foreach RecordAction
                        For k = 0 To (lngRecordCount02 - 1)

                            ' RecordActionID becomes the link ID of the audit entry, and ParentID
                            ' identifies the hazard or incident it belongs to.
                            intAuditActionID = CInt(sqlDsRecordActionEscalation.Tables(0).Rows(k)("RecordActionID"))
                            intParentID = CInt(sqlDsRecordActionEscalation.Tables(0).Rows(k)("ParentID"))
                            ' The recipient list for this level only, stored as the audit entry's
                            ' To address.
                            strRecordActionEmail = CType(sqlDsRecordActionEscalation.Tables(0).Rows(k)("Recipients" & j.ToString), String)

                            'Load Record Action Details
                            objRecordAction.Clear()
                            objRecordAction.RecordActionID = intAuditActionID
                            ' The shared objRecordAction is cleared and reloaded for each row, so
                            ' no fields carry over from the previous action.
                            objRecordAction.GetRecordActionDetails()
                            'Load object ListOfAttachments and Escalations
                            objRecordAction.GetRecordActionEscalations()

                            Dim strMailMessageStandardSearch As String
                            Dim strMailSubjectSearch As String

                            strMailMessageStandardSearch = ""
                            strMailSubjectSearch = ""

                            'Parse record Action Mail Text Standard
                            strMailSubjectSearch = objMailUtil.ParseRecordActionMailText(objRecordAction, strMailSubject, intRegionID, j)
                            ' The first parse fills action placeholders with the level number j;
                            ' its output is then passed through the type-specific parser below.
                            strMailMessageStandardSearch = objMailUtil.ParseRecordActionMailText(objRecordAction, strMailMessageStandard, intRegionID, j)

                            'Parse record Mail Text - Type Specific
                            Select Case intRecordTypeID
                                ' Only hazard and incident parents get a second parse. For other
                                ' record types, the text stays as the action parse left it.
                                Case RecordTypeEnum.hazard
                                    objHazardDetails = New HazardDetails
                                    objHazardDetails.ConnectionString = strConnect
                                    objHazardDetails.HazardID = intParentID
                                    objHazardDetails.GetHazardDetails()
                                    'Parse record Mail Text - Type Specific
                                    strMailSubjectSearch = objMailUtil.ParseHazardMailText(objHazardDetails, 0, strMailSubjectSearch, intRegionID)
                                    strMailMessageStandardSearch = objMailUtil.ParseHazardMailText(objHazardDetails, 0, strMailMessageStandardSearch, intRegionID)
                                    ' A new HazardDetails is created for each row and dropped
                                    ' here, unlike CheckHazards, which reuses one instance.
                                    objHazardDetails = Nothing
                                Case RecordTypeEnum.incident
                                    objIncidentDetails = New IncidentDetails
                                    objIncidentDetails.ConnectionString = strConnect
                                    objIncidentDetails.IncidentID = intParentID
                                    objIncidentDetails.GetIncidentDetails()
                                    'Parse record Mail Text - Type Specific
                                    strMailSubjectSearch = objMailUtil.ParseIncidentMailText(objIncidentDetails, 0, strMailSubjectSearch, intRegionID)
                                    strMailMessageStandardSearch = objMailUtil.ParseIncidentMailText(objIncidentDetails, 0, strMailMessageStandardSearch, intRegionID)
                                    objIncidentDetails = Nothing
                            End Select

                            'Set escalation status for this level to true
                            UpdateRecordActionEscalationStatus(intAuditActionID, j)

                            'Update Audit Trail
                            intSysSecurityLogType = 75 'Action Escalation
                            ' The level number goes into the description, for example "Action
                            ' escalation notification - level 2" when j = 2.
                            strLogDesc = "Action escalation notification" & " - " & "level " & j.ToString
                            intEscalationLevel = 1

                            ' The status update comes before this write, so once TriggerStatusN is
                            ' 1 the action is not selected again for that level, whatever happens
                            ' to the audit write.
                            objAuditLog.Update_AuditLog(intParentID, intRecordTypeID, intAuditActionID, intSiteID, intSysSecurityLogType, _
                                intEscalationLevel, strLogDesc, "", strRecordActionEmail, "", "", _
                                strMailSubjectSearch, strMailMessageStandardSearch, "", 0, 0, 1, 1)

                        Next

                    Next

                Catch exp As Exception

                    ' Logs the exception source and message and raises the flag. The next record
                    ' type still runs, because the Try sits inside the type loop.
                    WriteToLogFile(strDebugLogFileName, Now & ">> " & "Error Determining Record Action Escalation Notifications" & ": " & exp.Source & " - " & exp.Message)
                    blnCriticalError = True
                End Try

            Next

            ' Disposes the last result set and the record types together, only when the types
            ' loaded.
            sqlDsRecordActionEscalation.Dispose()
            sqlDsRecordActionEscalation = Nothing
            'Release the sqlDsRecordTypes DataSet
            sqlDsRecordTypes.Dispose()
            sqlDsRecordTypes = Nothing

        End If

    End Function

    ''' <summary>
    ''' Finds hazards at this site with status 1, 2, 4 or 7 that fall due within the record type's
    ''' DDAlert minutes and have not yet been notified. For each one it fills the DD templates, sets
    ''' DueDateNotification and writes an audit entry with action ID 124, which CheckRecordAudit
    ''' mails. Every active record type is read, but only type 1 is acted on.
    ''' </summary>
    Public Function CheckHazards()

        Dim i As Integer
        Dim lngRecordCount01 As Integer
        Dim sqlDsRecordTypes As DataSet
        Dim intDueDateAlert As Integer
        Dim j As Integer
        Dim lngRecordCount02 As Integer
        Dim strHazardSQL As String
        Dim sqlDsHazards As DataSet
        Dim intRecID As Integer
        Dim oHazardDetails As New HazardDetails
        Dim objMailUtil As New MailUtil
        Dim strPrimaryEmail As String
        Dim strSecondaryEmail As String
        Dim strMailSubject As String
        Dim strMailMessageStandard As String
        Dim strMailMessageStandardSearch As String
        Dim strMailSubjectSearch As String
        Dim intAuditActionID As Integer
        Dim intEscalationLevel As Integer
        Dim strLogDesc As String
        Dim objAuditLog As New AuditLog
        Dim intRecordTypeID As Integer

        sqlDsRecordTypes = New DataSet
        sqlDsHazards = New DataSet
        ' Reset before loading the record types so the guard below sees only this method's
        ' outcome.
        blnCriticalError = False

        oHazardDetails.ConnectionString = strConnect
        objAuditLog.ConnectionString = strConnect

        'Load System Record Types
        sqlDsRecordTypes = GetSystemRecordTypes()

        If blnCriticalError = False Then

            'Obtain record count from RecordTypes DataSet
            lngRecordCount01 = sqlDsRecordTypes.Tables(0).Rows.Count

            'Foreach RecordType
            For i = 0 To (lngRecordCount01 - 1)
                ' Reset for every record type so that a null DDAlert gives 0 and does not keep the
                ' previous type's value.
                intDueDateAlert = 0
                intRecordTypeID = CInt(sqlDsRecordTypes.Tables(0).Rows(i)("RecordTypeID"))

                'Set data field value for due date alert variable
                If Not IsDBNull(sqlDsRecordTypes.Tables(0).Rows(i)("DDAlert")) Then
                    intDueDateAlert = CType(sqlDsRecordTypes.Tables(0).Rows(i)("DDAlert"), Integer)
                End If

                'Set primary and secondary mail address fields
                If Not IsDBNull(sqlDsRecordTypes.Tables(0).Rows(i)("PrimaryAddress")) Then
                    strPrimaryEmail = CType(sqlDsRecordTypes.Tables(0).Rows(i)("PrimaryAddress"), String)
                Else
                    strPrimaryEmail = ""
                End If
                If Not IsDBNull(sqlDsRecordTypes.Tables(0).Rows(i)("SecondaryAddress")) Then
                    strSecondaryEmail = CType(sqlDsRecordTypes.Tables(0).Rows(i)("SecondaryAddress"), String)
                Else
                    strSecondaryEmail = ""
                End If

                ' The DD subject and message are the due-date templates of this record type; a
                ' null gives an empty template.
                If Not IsDBNull(sqlDsRecordTypes.Tables(0).Rows(i)("DDSubject")) Then
                    strMailSubject = CType(sqlDsRecordTypes.Tables(0).Rows(i)("DDSubject"), String)
                Else
                    strMailSubject = ""
                End If

                If Not IsDBNull(sqlDsRecordTypes.Tables(0).Rows(i)("DDMessage")) Then
                    strMailMessageStandard = CType(sqlDsRecordTypes.Tables(0).Rows(i)("DDMessage"), String)
                Else
                    strMailMessageStandard = ""
                End If

                Try

                    'Check the type of record
                    If intRecordTypeID = 1 Then ' Hazards

                        ' Hazard rows are read only for record type 1, using the settings taken
                        ' from that type's row just above.
                        sqlDsHazards.Clear()

                        strHazardSQL = "SELECT HazardID, OwnerID, DueDate, DueDateNotification, (select BEmail from tbl_Contacts where RecNum = tbl_Hazards.OwnerID) AS Email " & _
                            "FROM tbl_Hazards " & _
                            "WHERE (SiteID = @SiteID) AND (StatusID = 1 OR StatusID = 2 Or StatusID = 4 Or StatusID = 7) " & _
                            "AND (DATEDIFF(minute, @Now, DueDate) < @DueDateAlert) " & _
                            "AND (DueDateNotification = 0 OR DueDateNotification IS NULL)"
                        ' DATEDIFF counts whole minutes from now to DueDate. With DDAlert 1440, a
                        ' hazard due in 23 hours gives 1380, which is under 1440, and is picked;
                        ' overdue ones give negative values and are always picked. With DDAlert 0,
                        ' only due dates before the current minute match.
                        sqlDsHazards = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strHazardSQL, _
                            New SqlParameter("@SiteID", intSiteID), _
                            New SqlParameter("@Now", Now()), _
                            New SqlParameter("@DueDateAlert", intDueDateAlert))

                        'Obtain record count from Hazards DataSet
                        lngRecordCount02 = sqlDsHazards.Tables(0).Rows.Count

                        'Foreach Hazard
                        Dim strOwnerEmail As String
                        For j = 0 To (lngRecordCount02 - 1)

                            ' The shared oHazardDetails is pointed at each hazard in turn and
                            ' reloaded below.
                            intRecID = CInt(sqlDsHazards.Tables(0).Rows(j)("HazardID"))
                            oHazardDetails.HazardID = intRecID

                            strOwnerEmail = ""
                            strMailSubjectSearch = ""
                            strMailMessageStandardSearch = ""

                            'Get the Owner's email address
                            If Not IsDBNull(sqlDsHazards.Tables(0).Rows(j)("Email")) Then
                                ' The Email column comes from the subquery on tbl_Contacts by
                                ' OwnerID; a null result leaves the empty string set above.
                                strOwnerEmail = sqlDsHazards.Tables(0).Rows(j)("Email")
                            End If

                            'If no Owner email address is found then use the secondary address
                            If strOwnerEmail = "" Then
                                ' Falls back to the record type's secondary address; if that is
                                ' empty too, the audit entry gets an empty To address.
                                strOwnerEmail = strSecondaryEmail
                            End If

                            'Load Hazard Details
                            If oHazardDetails.GetHazardDetails() = True Then
                                'Parse record Mail Text
                                strMailSubjectSearch = objMailUtil.ParseHazardMailText(oHazardDetails, 0, strMailSubject, intRegionID)
                                ' If the details fail to load, subject and body stay empty.
                                ' CheckRecordAudit sends nothing when either is empty, but it
                                ' still clears the row's SendMail flag.
                                strMailMessageStandardSearch = objMailUtil.ParseHazardMailText(oHazardDetails, 0, strMailMessageStandard, intRegionID)
                            End If

                            'Set mailed flag
                            UpdateRecordFlag(intRecID, 1)

                            'Update Audit Trail
                            intAuditActionID = 124 'Due Date
                            ' The flag was set just before this, so the hazard is not selected
                            ' again even if the audit write below throws. The 124 in
                            ' intAuditActionID is one of the action IDs CheckRecordAudit mails.
                            strLogDesc = "Hazard due date notification"
                            intEscalationLevel = 1

                            ' The link ID is 0 here because a due-date entry belongs to the hazard
                            ' itself, not to an action.
                            objAuditLog.Update_AuditLog(intRecID, intRecordTypeID, 0, intSiteID, intAuditActionID, intEscalationLevel, strLogDesc, "", _
                                  strOwnerEmail, "", "", strMailSubjectSearch, strMailMessageStandardSearch, "", 0, 0, 1, 1)

                        Next

                    End If

                Catch exp As Exception

                    ' The failure is logged and flagged, and the loop goes on to the next record
                    ' type.
                    WriteToLogFile(strDebugLogFileName, Now & ">> " & "Error Determining Hazards Requiring Due Date Alert" & ": " & exp.Source & " - " & exp.Message)
                    blnCriticalError = True
                End Try

            Next

            ' Both DataSets are disposed only when the record types loaded; otherwise the method
            ' ends without reading them.
            sqlDsHazards.Dispose()
            sqlDsHazards = Nothing
            'Release the sqlDsRecordTypes DataSet
            sqlDsRecordTypes.Dispose()
            sqlDsRecordTypes = Nothing

        End If

    End Function

    ''' <summary>
    ''' Mirrors CheckHazards for record type 2: the same status set, the same DDAlert window and the
    ''' same owner email fallback, but against tbl_Incidents. It writes audit entries with action ID
    ''' 246, which CheckRecordAudit mails.
    ''' </summary>
    Public Function CheckIncidents()

        Dim i As Integer
        Dim lngRecordCount01 As Integer
        Dim sqlDsRecordTypes As DataSet
        Dim intDueDateAlert As Integer
        Dim j As Integer
        Dim lngRecordCount02 As Integer
        Dim strIncidentSQL As String
        Dim sqlDsIncidents As DataSet
        Dim intRecID As Integer
        Dim oIncidentDetails As New IncidentDetails
        Dim objMailUtil As New MailUtil
        Dim strPrimaryEmail As String
        Dim strSecondaryEmail As String
        Dim strMailSubject As String
        Dim strMailMessageStandard As String
        Dim strMailMessageStandardSearch As String
        Dim strMailSubjectSearch As String
        Dim intAuditActionID As Integer
        Dim intEscalationLevel As Integer
        Dim strLogDesc As String
        Dim objAuditLog As New AuditLog
        Dim intRecordTypeID As Integer

        sqlDsRecordTypes = New DataSet
        sqlDsIncidents = New DataSet
        blnCriticalError = False

        oIncidentDetails.ConnectionString = strConnect
        objAuditLog.ConnectionString = strConnect

        'Load System Record Types
        sqlDsRecordTypes = GetSystemRecordTypes()

        If blnCriticalError = False Then

            'Obtain record count from RecordTypes DataSet
            lngRecordCount01 = sqlDsRecordTypes.Tables(0).Rows.Count

            'Foreach RecordType
            For i = 0 To (lngRecordCount01 - 1)
                ' Starts each type at 0 so that a null DDAlert means only already-due incidents
                ' are matched.
                intDueDateAlert = 0
                intRecordTypeID = CInt(sqlDsRecordTypes.Tables(0).Rows(i)("RecordTypeID"))

                'Set data field value for due date alert variable
                If Not IsDBNull(sqlDsRecordTypes.Tables(0).Rows(i)("DDAlert")) Then
                    intDueDateAlert = CType(sqlDsRecordTypes.Tables(0).Rows(i)("DDAlert"), Integer)
                End If

                'Set primary and secondary mail address fields
                If Not IsDBNull(sqlDsRecordTypes.Tables(0).Rows(i)("PrimaryAddress")) Then
                    strPrimaryEmail = CType(sqlDsRecordTypes.Tables(0).Rows(i)("PrimaryAddress"), String)
                Else
                    strPrimaryEmail = ""
                End If
                If Not IsDBNull(sqlDsRecordTypes.Tables(0).Rows(i)("SecondaryAddress")) Then
                    strSecondaryEmail = CType(sqlDsRecordTypes.Tables(0).Rows(i)("SecondaryAddress"), String)
                Else
                    strSecondaryEmail = ""
                End If

                If Not IsDBNull(sqlDsRecordTypes.Tables(0).Rows(i)("DDSubject")) Then
                    strMailSubject = CType(sqlDsRecordTypes.Tables(0).Rows(i)("DDSubject"), String)
                Else
                    strMailSubject = ""
                End If

                If Not IsDBNull(sqlDsRecordTypes.Tables(0).Rows(i)("DDMessage")) Then
                    strMailMessageStandard = CType(sqlDsRecordTypes.Tables(0).Rows(i)("DDMessage"), String)
                Else
                    strMailMessageStandard = ""
                End If

                Try

                    'Check the type of record
                    If intRecordTypeID = 2 Then ' Incidents

                        ' Only record type 2 reaches the incident query; other types run through
                        ' the field reads above and stop here.
                        sqlDsIncidents.Clear()

                        strIncidentSQL = "SELECT IncidentID, OwnerID, DueDate, DueDateNotification, (select BEmail from tbl_Contacts where RecNum = tbl_Incidents.OwnerID) AS Email " & _
                            "FROM tbl_Incidents " & _
                            "WHERE (SiteID = @SiteID) AND (StatusID = 1 OR StatusID = 2 Or StatusID = 4 Or StatusID = 7) " & _
                            "AND (DATEDIFF(minute, @Now, DueDate) < @DueDateAlert) " & _
                            "AND (DueDateNotification = 0 OR DueDateNotification IS NULL)"
                        ' Same window rule as for hazards: for example, DDAlert 60 picks incidents
                        ' due within the next hour and all overdue ones.
                        sqlDsIncidents = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strIncidentSQL, _
                            New SqlParameter("@SiteID", intSiteID), _
                            New SqlParameter("@Now", Now()), _
                            New SqlParameter("@DueDateAlert", intDueDateAlert))

                        'Obtain record count from Incidents DataSet
                        lngRecordCount02 = sqlDsIncidents.Tables(0).Rows.Count

                        'Foreach Incident
                        Dim strOwnerEmail As String
                        For j = 0 To (lngRecordCount02 - 1)

                            intRecID = CInt(sqlDsIncidents.Tables(0).Rows(j)("IncidentID"))
                            oIncidentDetails.IncidentID = intRecID

                            strOwnerEmail = ""
                            strMailSubjectSearch = ""
                            strMailMessageStandardSearch = ""

                            'Get the Owner's email address
                            If Not IsDBNull(sqlDsIncidents.Tables(0).Rows(j)("Email")) Then
                                strOwnerEmail = sqlDsIncidents.Tables(0).Rows(j)("Email")
                            End If

                            'If no Owner email address is found then use the secondary address
                            If strOwnerEmail = "" Then
                                ' With neither an owner address nor a secondary address, the audit
                                ' entry is written with an empty To address, which
                                ' CheckRecordAudit later sends to strErrorEmail.
                                strOwnerEmail = strSecondaryEmail
                            End If

                            'Load Incident Details
                            If oIncidentDetails.GetIncidentDetails() = True Then
                                'Parse record Mail Text
                                strMailSubjectSearch = objMailUtil.ParseIncidentMailText(oIncidentDetails, 0, strMailSubject, intRegionID)
                                ' Parsing runs only when GetIncidentDetails returns True;
                                ' otherwise the audit entry carries empty text.
                                strMailMessageStandardSearch = objMailUtil.ParseIncidentMailText(oIncidentDetails, 0, strMailMessageStandard, intRegionID)
                            End If

                            'Set mailed flag
                            UpdateRecordFlag(intRecID, 2)

                            'Update Audit Trail
                            intAuditActionID = 246 'Due Date
                            ' UpdateRecordFlag with type 2 has already set DueDateNotification =
                            ' 1, so this incident drops out of later queries.
                            strLogDesc = "Incident due date notification"
                            intEscalationLevel = 1

                            ' The link ID is 0 because the entry belongs to the incident itself;
                            ' action ID 246 routes it to the incident branch of CheckRecordAudit.
                            objAuditLog.Update_AuditLog(intRecID, intRecordTypeID, 0, intSiteID, intAuditActionID, intEscalationLevel, strLogDesc, "", _
                                  strOwnerEmail, "", "", strMailSubjectSearch, strMailMessageStandardSearch, "", 0, 0, 1, 1)

                        Next

                    End If

                Catch exp As Exception

                    ' An exception ends the incidents of this record type only; rows already
                    ' flagged keep their flag.
                    WriteToLogFile(strDebugLogFileName, Now & ">> " & "Error Determining Incidents Requiring Due Date Alert" & ": " & exp.Source & " - " & exp.Message)
                    blnCriticalError = True
                End Try

            Next

            sqlDsIncidents.Dispose()
            sqlDsIncidents = Nothing
            'Release the sqlDsRecordTypes DataSet
            sqlDsRecordTypes.Dispose()
            sqlDsRecordTypes = Nothing

        End If

    End Function

    ''' <summary>
    ''' Sends one mail for each tbl_RecordAudit row with SendMail = 1, in ActionCount then
    ''' ActionDate order. For each row it loads the parent record and record type and extracts any
    ''' attachments to a per-row temp folder. The action ID picks one of three branches, each with
    ''' its own failure audit code, and SendMail is cleared once the row is done. Rows whose action
    ''' ID matches no branch, or whose subject, body or sender address is empty, are cleared without
    ''' any mail being sent.
    ''' </summary>
    Public Function CheckRecordAudit()

        Dim bolAttachments As Boolean
        Dim blnSendMail As Boolean
        Dim blnSuccess As Boolean
        Dim intAuditAction As Integer
        Dim intCount As Integer
        Dim intActionCount As Integer
        Dim intAttachCount As Integer
        Dim intAttachIndex As Integer
        Dim strAuditLogSQL As String
        Dim sqlDsAuditLog As New DataSet
        Dim sqlDsAttachments As New DataSet
        Dim strMailTo As String
        Dim strMailCC As String
        Dim strMailBCC As String
        Dim intParentID As Integer
        Dim intParentTypeID As Integer
        Dim intLinkID As Integer
        Dim strMailSubject As String
        Dim strMailMessageStandard As String
        Dim objEmailMessage As EmailMessage
        Dim objRecipient As Recipient
        Dim objIncidentDetails As IncidentDetails
        Dim objHazardDetails As HazardDetails
        Dim objLog As utils1
        Dim oRecordTypeDetail As RecordTypeDetails
        Dim strFileName As String
        Dim intSeqNum As Integer

        'Initialise code Variables
        blnCriticalError = False

        'Set connection properties
        objHazardDetails = New HazardDetails
        ' One hazard object and one incident object are reused for all rows; each row reloads
        ' whichever one its parent type needs.
        objHazardDetails.ConnectionString = strConnect
        objIncidentDetails = New IncidentDetails
        objIncidentDetails.ConnectionString = strConnect

        'Instantiate the RecordTypeDetails Class
        oRecordTypeDetail = New RecordTypeDetails
        ' This record type supplies the sender address and display name for each mail.
        oRecordTypeDetail.ConnectionString = strConnect

        'Declare and Initialise Error Logging Class
        objLog = New utils1
        ' utils1 provides the address decoding, recipient, HTML and sending helpers used below,
        ' and logs to the same debug file.
        objLog.LogFile = strDebugLogFileName

        'Load audit log dataset
        sqlDsAttachments.Clear()
        Try
            ' Only rows still flagged are read. The ORDER BY sends mail for older ActionCount
            ' values first.
            strAuditLogSQL = "SELECT ActionCount, ParentID, ParentTypeID, LinkID, ActionID, ActionDate, PerformedOn, TimeWorked, " & _
                "Description, Notes, Headers, Subject, ResUserID, SendMail, MailTo, MailCc, MailBcc " & _
                "FROM tbl_RecordAudit " & _
                "WHERE SendMail = 1 " & _
                "ORDER BY ActionCount, ActionDate"

            ' If the load fails, the method returns at once with the flag raised, before any
            ' DataSet table is read.
            sqlDsAuditLog = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strAuditLogSQL)

        Catch exp As Exception
            WriteToLogFile(strDebugLogFileName, Now & ">> Failed to load Audit Log: " & _
            exp.Source & " - " & exp.Message)
            blnCriticalError = True
            Exit Function 'Exit Subroutine because a critical error has occurred

        End Try

        'Set record counter to zero
        intCount = 0

        'Obtain record count from audit log DataSet
        intCount = sqlDsAuditLog.Tables(0).Rows.Count
        'Log audit log record count
        WriteToLogFile(strDebugLogFileName, Now & ">> Number Of Audit Logs To Process: " & intCount.ToString)

        ' This must occur before setting properties.
        License.Key = "YOUR-EASYMAIL-SMTP-LICENSE-KEY"

        ' A single message object is reused for every row and reset at the top of the loop.
        objEmailMessage = New EmailMessage()
        objRecipient = New Recipient()

        Dim i As Integer
        Dim strActionAttachmentFolder As String

        blnSendMail = True
        blnSuccess = True

        ' Process each audit log item.
        Try
            ' One Try covers the whole loop, so an exception stops all remaining rows. Those rows
            ' keep SendMail = 1 and are retried on the next pass.
            For i = 0 To (intCount - 1)

                'Reset objEmailMessage elements
                objEmailMessage.Reset()
                ' Reset alone is not relied on; recipients and body parts are cleared explicitly
                ' so that nothing from the previous row's mail remains.
                objEmailMessage.Recipients.Clear()
                objEmailMessage.BodyParts.Clear()

                'Reset Boolean Variables
                bolAttachments = False
                blnSuccess = True
                blnSendMail = True

                'Read data from the current record of the DataSet
                intParentID = CInt(sqlDsAuditLog.Tables(0).Rows(i)("ParentID"))
                ' The parent type chooses which detail object is loaded; a null LinkID becomes 0
                ' for any failure audit entry.
                intParentTypeID = CInt(sqlDsAuditLog.Tables(0).Rows(i)("ParentTypeID"))
                If Not IsDBNull(sqlDsAuditLog.Tables(0).Rows(i)("LinkID")) Then
                    intLinkID = CInt(sqlDsAuditLog.Tables(0).Rows(i)("LinkID"))
                Else
                    intLinkID = 0
                End If
                '--- Load object and properties ---'

                Select Case intParentTypeID
                    ' Parent types other than hazard and incident load no detail object.
                    Case RecordTypeEnum.hazard
                        objHazardDetails.HazardID = intParentID
                        objHazardDetails.GetHazardDetails()
                    Case RecordTypeEnum.incident
                        objIncidentDetails.IncidentID = intParentID
                        objIncidentDetails.GetIncidentDetails()
                End Select

                oRecordTypeDetail.RecordTypeID = intParentTypeID
                ' Reloaded for every row, because consecutive rows can belong to different record
                ' types.
                oRecordTypeDetail.GetRecordTypeDetails()

                ' Check for audit item containing attachments.
                intAuditAction = CInt(sqlDsAuditLog.Tables(0).Rows(i)("ActionID"))
                ' ActionCount identifies the audit row: it is the key for its attachments and for
                ' clearing its SendMail flag.
                intActionCount = CInt(sqlDsAuditLog.Tables(0).Rows(i)("ActionCount"))
                ' On a failed load the returned DataSet has no tables, so the Tables(0) read below
                ' throws and the outer handler ends the pass.
                sqlDsAttachments = GetAttachmentDetails(intActionCount)
                'Get Attachment Record Count
                intAttachCount = sqlDsAttachments.Tables(0).Rows.Count
                ' Attachments are cleared for every row, including rows that have none.
                objEmailMessage.Attachments.Clear()

                If intAttachCount <> 0 Then
                    bolAttachments = True
                    'Set Attachment Folder Name
                    strActionAttachmentFolder = strTempFolder & GUIDGen()
                    ' When GUIDGen fails it returns Nothing, which concatenates as an empty
                    ' string, so the folder name equals strTempFolder. Setting intAttachCount to 0
                    ' here also keeps the later Directory.Delete from removing the whole temp
                    ' folder.
                    If strActionAttachmentFolder = strTempFolder Then
                        ' No folder name was generated - Send without attachments.
                        intAttachCount = 0
                        bolAttachments = False
                    End If
                    ' If the folder cannot be created, the mail is still sent, without
                    ' attachments, and the folder is deleted later in the usual way.
                    Try
                        'Create temp attachment directory
                        Directory.CreateDirectory(strActionAttachmentFolder)
                    Catch exp As Exception
                        bolAttachments = False
                        WriteToLogFile(strDebugLogFileName, Now & ">> Igonoring all attachments: " & exp.Message.ToString)
                    End Try
                    ' Rows with a null SeqNum are skipped, as are attachments for which
                    ' GetAttachmentFromDB returns an empty name because of a zero size or an
                    ' error.
                    If bolAttachments = True Then
                        For intAttachIndex = 0 To (intAttachCount - 1)

                            If IsDBNull(sqlDsAttachments.Tables(0).Rows(intAttachIndex)("SeqNum")) Then
                            Else
                                intSeqNum = CInt(sqlDsAttachments.Tables(0).Rows(intAttachIndex)("SeqNum"))
                                'Save attachment to temp attachment folder
                                strFileName = GetAttachmentFromDB(strActionAttachmentFolder, intActionCount, intSeqNum)
                                If strFileName <> "" Then
                                    objEmailMessage.Attachments.Add(strFileName)
                                End If
                            End If

                        Next
                    End If


                End If

                ' Add subject and body.
                Select Case intAuditAction
                    ' Hazard-side actions, including 124, which CheckHazards writes for due dates.
                    Case 112, 115, 116, 117, 124
                        'Required Feilds
                        If Not IsDBNull(sqlDsAuditLog.Tables(0).Rows(i)("Subject")) Then
                            strMailSubject = CType(sqlDsAuditLog.Tables(0).Rows(i)("Subject"), String)
                        Else
                            strMailSubject = ""
                        End If
                        If Not IsDBNull(sqlDsAuditLog.Tables(0).Rows(i)("Notes")) Then
                            strMailMessageStandard = CType(sqlDsAuditLog.Tables(0).Rows(i)("Notes"), String)
                        Else
                            strMailMessageStandard = ""
                        End If

                        ' All three must be non-empty: a row with no subject, no body or no sender
                        ' address is not sent, but its flag is still cleared because blnSuccess
                        ' stays True.
                        If Not strMailSubject = "" And Not strMailMessageStandard = "" And Not oRecordTypeDetail.PrimaryAddress = "" Then
                            ' The primary address is decoded before use in this branch and the
                            ' incident branch, but not in the action branch.
                            objEmailMessage.From.Email = objLog.DecodeEmailAddress(oRecordTypeDetail.PrimaryAddress, False)
                            ' Passing an empty owner makes GetEmailFromName fall back to the
                            ' bracketed name inside the display name when it starts with
                            ' [OHSUSERNAME].
                            objEmailMessage.From.Name = GetEmailFromName("", oRecordTypeDetail.PrimaryDisplayName)
                            ' OrElse means the text comparison only runs on non-null values; when
                            ' MailTo is empty the mail goes to strErrorEmail with a prefixed
                            ' subject.
                            If IsDBNull(sqlDsAuditLog.Tables(0).Rows(i)("MailTo")) OrElse sqlDsAuditLog.Tables(0).Rows(i)("MailTo") = "" Then
                                strMailTo = strErrorEmail
                                strMailSubject = "No To: Address Specified - " & strMailSubject
                            Else
                                strMailTo = CType(sqlDsAuditLog.Tables(0).Rows(i)("MailTo"), String)
                            End If
                            ' In VB, concatenating a DBNull with a string gives the string, so
                            ' null Cc and Bcc columns become empty strings here.
                            strMailCC = "" & sqlDsAuditLog.Tables(0).Rows(i)("MailCc")
                            strMailBCC = "" & sqlDsAuditLog.Tables(0).Rows(i)("MailBcc")
                            ' The logging BCC is added first, on its own, and the row's own
                            ' recipients follow.
                            objLog.AddRecipients(objEmailMessage, "", "", strLoggingBCCAddress)
                            objLog.AddRecipients(objEmailMessage, strMailTo, strMailCC, strMailBCC)
                            objEmailMessage.Subject = strMailSubject
                            ' Text that HTMLCheck does not take for HTML has special characters
                            ' converted, and each carriage return becomes <br>, so "a" vbCrLf "b"
                            ' becomes "a<br>" then a line feed then "b".
                            If objLog.HTMLCheck(strMailMessageStandard) = False Then
                                'Add HTML Carraiage Returns
                                strMailMessageStandard = Replace(objLog.ConvertToSpecialChars(strMailMessageStandard), vbCr, "<br>")
                            End If
                            ' The body is always sent as HTML, because plain text was converted
                            ' just above.
                            objEmailMessage.BodyParts.Add(strMailMessageStandard, BodyPartFormat.HTML)

                            'Send E-mail Object Message
                            blnSuccess = objLog.SendEmailObject(objEmailMessage, strSMTPServers, blnSMTPLog, strSMTPLogFileName, True)

                            ' On a failed send, an audit entry with action ID 114 records the
                            ' error text above the original body.
                            If blnSuccess = False Then
                                'Log Record
                                Dim objAuditLog = New AuditLog
                                objAuditLog.ConnectionString = strConnect
                                Dim strLogDesc = ""
                                strLogDesc = "Mail Delivery Error"

                                strMailMessageStandard = objLog.SendMailErrorMessage & "<br><hr><br>" & strMailMessageStandard


                                ' blnSuccess is then set back to True, so the row's SendMail flag
                                ' is cleared and the mail is not resent on the next pass.
                                objAuditLog.Update_AuditLog(intParentID, intParentTypeID, intLinkID, intSiteID, 114, 1, strLogDesc, "", _
                                                       strMailTo, strMailCC, strMailBCC, strMailSubject, _
                                                       strMailMessageStandard, "", 0, 0, 0, 1)

                                objAuditLog = Nothing
                                strLogDesc = Nothing
                                'Set blnSuccess to true so that Set Send Mail Flag will execute
                                blnSuccess = True
                            End If

                        End If

                    ' Incident-side actions, including 246, which CheckIncidents writes for due
                    ' dates; send failures here are recorded under 239.
                    Case 237, 240, 241, 242, 246
                        'Incident Mail Tasks RIFR
                        'Required Feilds
                        If Not IsDBNull(sqlDsAuditLog.Tables(0).Rows(i)("Subject")) Then
                            strMailSubject = CType(sqlDsAuditLog.Tables(0).Rows(i)("Subject"), String)
                        Else
                            strMailSubject = ""
                        End If
                        If Not IsDBNull(sqlDsAuditLog.Tables(0).Rows(i)("Notes")) Then
                            strMailMessageStandard = CType(sqlDsAuditLog.Tables(0).Rows(i)("Notes"), String)
                        Else
                            strMailMessageStandard = ""
                        End If

                        If Not strMailSubject = "" And Not strMailMessageStandard = "" And Not oRecordTypeDetail.PrimaryAddress = "" Then
                            objEmailMessage.From.Email = objLog.DecodeEmailAddress(oRecordTypeDetail.PrimaryAddress, False)
                            ' The incident owner's name is passed, so a display name starting with
                            ' [OHSUSERNAME] shows the owner as the sender whenever the owner is
                            ' not blank.
                            objEmailMessage.From.Name = GetEmailFromName(objIncidentDetails.Owner, oRecordTypeDetail.PrimaryDisplayName)
                            If IsDBNull(sqlDsAuditLog.Tables(0).Rows(i)("MailTo")) OrElse sqlDsAuditLog.Tables(0).Rows(i)("MailTo") = "" Then
                                strMailTo = strErrorEmail
                                strMailSubject = "No To: Address Specified - " & strMailSubject
                            Else
                                strMailTo = CType(sqlDsAuditLog.Tables(0).Rows(i)("MailTo"), String)
                            End If
                            strMailCC = "" & sqlDsAuditLog.Tables(0).Rows(i)("MailCc")
                            strMailBCC = "" & sqlDsAuditLog.Tables(0).Rows(i)("MailBcc")
                            objLog.AddRecipients(objEmailMessage, "", "", strLoggingBCCAddress)
                            objLog.AddRecipients(objEmailMessage, strMailTo, strMailCC, strMailBCC)
                            objEmailMessage.Subject = strMailSubject
                            If objLog.HTMLCheck(strMailMessageStandard) = False Then
                                'Add HTML Carraiage Returns
                                strMailMessageStandard = Replace(objLog.ConvertToSpecialChars(strMailMessageStandard), vbCr, "<br>")
                            End If
                            objEmailMessage.BodyParts.Add(strMailMessageStandard, BodyPartFormat.HTML)

                            'Send E-mail Object Message
                            blnSuccess = objLog.SendEmailObject(objEmailMessage, strSMTPServers, blnSMTPLog, strSMTPLogFileName, True)

                            If blnSuccess = False Then
                                'Log Record
                                Dim objAuditLog = New AuditLog
                                objAuditLog.ConnectionString = strConnect
                                Dim strLogDesc = ""
                                strLogDesc = "Mail Delivery Error"

                                strMailMessageStandard = objLog.SendMailErrorMessage & "<br><hr><br>" & strMailMessageStandard


                                objAuditLog.Update_AuditLog(intParentID, intParentTypeID, intLinkID, intSiteID, 239, 1, strLogDesc, "", _
                                                       strMailTo, strMailCC, strMailBCC, strMailSubject, _
                                                       strMailMessageStandard, "", 0, 0, 0, 1)

                                objAuditLog = Nothing
                                strLogDesc = Nothing
                                'Set blnSuccess to true so that Set Send Mail Flag will execute
                                blnSuccess = True
                            End If

                        End If

                    ' Covers action notifications and the 75 entries written by
                    ' CheckRecordActionsForEscalation; failures here are recorded under 76.
                    Case AuditLogChangeType.ActionNotification, 75
                        'Required Feilds
                        If Not IsDBNull(sqlDsAuditLog.Tables(0).Rows(i)("Subject")) Then
                            strMailSubject = CType(sqlDsAuditLog.Tables(0).Rows(i)("Subject"), String)
                        Else
                            strMailSubject = ""
                        End If
                        If Not IsDBNull(sqlDsAuditLog.Tables(0).Rows(i)("Notes")) Then
                            strMailMessageStandard = CType(sqlDsAuditLog.Tables(0).Rows(i)("Notes"), String)
                        Else
                            strMailMessageStandard = ""
                        End If

                        If Not strMailSubject = "" And Not strMailMessageStandard = "" And Not oRecordTypeDetail.PrimaryAddress = "" Then
                            ' Unlike the other two branches, the primary address is used as
                            ' stored, without DecodeEmailAddress.
                            objEmailMessage.From.Email = oRecordTypeDetail.PrimaryAddress
                            objEmailMessage.From.Name = GetEmailFromName("", oRecordTypeDetail.PrimaryDisplayName)
                            If IsDBNull(sqlDsAuditLog.Tables(0).Rows(i)("MailTo")) OrElse sqlDsAuditLog.Tables(0).Rows(i)("MailTo") = "" Then
                                strMailTo = strErrorEmail
                                strMailSubject = "No To: Address Specified - " & strMailSubject
                            Else
                                strMailTo = CType(sqlDsAuditLog.Tables(0).Rows(i)("MailTo"), String)
                            End If
                            strMailCC = "" & sqlDsAuditLog.Tables(0).Rows(i)("MailCc")
                            strMailBCC = "" & sqlDsAuditLog.Tables(0).Rows(i)("MailBcc")
                            objLog.AddRecipients(objEmailMessage, "", "", strLoggingBCCAddress)
                            objLog.AddRecipients(objEmailMessage, strMailTo, strMailCC, strMailBCC)
                            objEmailMessage.Subject = strMailSubject
                            If objLog.HTMLCheck(strMailMessageStandard) = False Then
                                'Add HTML Carraiage Returns
                                strMailMessageStandard = Replace(objLog.ConvertToSpecialChars(strMailMessageStandard), vbCr, "<br>")
                            End If
                            objEmailMessage.BodyParts.Add(strMailMessageStandard, BodyPartFormat.HTML)

                            'Send E-mail Object Message
                            blnSuccess = objLog.SendEmailObject(objEmailMessage, strSMTPServers, blnSMTPLog, strSMTPLogFileName, True)

                            If blnSuccess = False Then
                                'Log Record
                                Dim objAuditLog = New AuditLog
                                objAuditLog.ConnectionString = strConnect
                                Dim strLogDesc = ""
                                strLogDesc = "Mail Delivery Error"

                                strMailMessageStandard = objLog.SendMailErrorMessage & "<br><hr><br>" & strMailMessageStandard


                                objAuditLog.Update_AuditLog(intParentID, intParentTypeID, intLinkID, intSiteID, 76, 1, strLogDesc, "", _
                                                       strMailTo, strMailCC, strMailBCC, strMailSubject, _
                                                       strMailMessageStandard, "", 0, 0, 0, 1)

                                objAuditLog = Nothing
                                strLogDesc = Nothing
                                'Set blnSuccess to true so that Set Send Mail Flag will execute
                                blnSuccess = True
                            End If
                        End If

                End Select

                'Delete temporary attachment folder and contents
                If intAttachCount <> 0 Then
                    ' Runs only when attachments were found and a folder name was generated;
                    ' delete errors are ignored and the folder is left behind.
                    Try
                        Directory.Delete(strActionAttachmentFolder, True)
                    Catch exp As Exception
                        bolAttachments = False
                    End Try
                End If

                ' blnSuccess is True in every branch by this point, including after a failed send,
                ' so every row that gets here is cleared.
                If blnSuccess = True Then
                    'Set send mail flag on record completion.
                    UpdateSendMailFlag(intActionCount)
                End If
            Next

        Catch exp As Exception
            ' Logged once for the pass; the rows that remain keep their flag for the next pass.
            WriteToLogFile(strDebugLogFileName, Now & ">> " & _
            "Error Processing Audit Log" & ": " & exp.Source & " - " & exp.Message)
            blnCriticalError = True
        End Try


        'Release the DataSets
        sqlDsAuditLog.Dispose()
        ' The DataSets and the message object are released after the loop, whether or not it ended
        ' early.
        sqlDsAuditLog = Nothing
        sqlDsAttachments.Dispose()
        sqlDsAttachments = Nothing
        objEmailMessage = Nothing

    End Function

    ''' <summary>
    ''' Sets TriggerStatusN = 1 for the given level and stamps SysReplication with this site's bit,
    ''' which removes the action from that level's escalation query. It returns True when the
    ''' statement runs without error, even if no row matched.
    ''' </summary>
    Public Function UpdateRecordActionEscalationStatus(ByVal intRecordActionID As Integer, ByVal intEscalationLevel As Integer) As Boolean

        Dim strSQL As String
        Dim lngRowsAffected As Integer
        Dim blnReturnValue As Boolean
        Dim lngSiteEncoding As Integer

        blnReturnValue = False

        ' Gives a single bit per site: SiteID 3 gives 2 raised to 3, that is 8, and SiteID 0 gives
        ' 1.
        lngSiteEncoding = 2 ^ intSiteID

        ' The level number becomes part of the column name, so level 5 updates TriggerStatus5.
        ' Callers only pass 1 to 5.
        strSQL = "UPDATE tbl_ActionEscalations SET TriggerStatus" & intEscalationLevel.ToString & " = 1, SysReplication = @SysReplication" & _
                 " WHERE RecordActionID=@RecordActionID"

        Try
            lngRowsAffected = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, _
                New SqlParameter("@SysReplication", lngSiteEncoding), _
                New SqlParameter("@RecordActionID", intRecordActionID))
            blnReturnValue = True
        Catch exp As Exception
            WriteToLogFile(strDebugLogFileName, Now & ">> " & _
                "Failed to update Action Escalation Status (level " & intEscalationLevel.ToString & ") for Action " & intRecordActionID.ToString & ": " & _
                exp.Source & " - " & exp.Message)
            blnCriticalError = True

        End Try

        ' False only after an exception, which is also logged and raises blnCriticalError.
        UpdateRecordActionEscalationStatus = blnReturnValue

    End Function

    ''' <summary>
    ''' Loads every active record type (Status = 1) in RecordTypeID order. On failure it logs,
    ''' raises blnCriticalError and returns an empty DataSet with no tables, which is why callers
    ''' test the flag before reading Tables(0).
    ''' </summary>
    Public Function GetSystemRecordTypes() As DataSet

        Dim strSQL As String
        Dim sqlDs As New DataSet

        ' SELECT * is used because the callers read different columns: AEN templates for
        ' escalations, and DD templates and DDAlert for due dates.
        strSQL = "SELECT * FROM tbl_RecordTypes WHERE Status = 1 " & _
            "ORDER BY RecordTypeID"

        Try
            sqlDs = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)
        Catch exp As Exception
            WriteToLogFile(strDebugLogFileName, Now & ">> " & _
                "Failed to load System Record Types DataSet" & ": " & exp.Source & " - " & exp.Message)
            blnCriticalError = True

        End Try

        GetSystemRecordTypes = sqlDs

    End Function

    ''' <summary>
    ''' Sets DueDateNotification = 1 on a hazard (type 1) or an incident (type 2), together with
    ''' this site's SysReplication bit. Any other type leaves the SQL empty, so nothing runs and
    ''' False is returned.
    ''' </summary>
    Public Function UpdateRecordFlag(ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer) As Boolean

        Dim strFlagType As String
        Dim strSQL As String
        Dim lngRowsAffected As Integer
        Dim blnReturnValue As Boolean
        Dim lngSiteEncoding As Integer

        blnReturnValue = False
        strFlagType = ""
        ' The same site bit as in the escalation update; for example, SiteID 2 gives 4.
        lngSiteEncoding = 2 ^ intSiteID
        strSQL = ""

        Select Case intRecordTypeID
            Case 1
                strSQL = "UPDATE tbl_Hazards SET DueDateNotification = 1, SysReplication = @SysReplication WHERE HazardID=@RecordID"
                strFlagType = "Due Date"
            Case 2
                strSQL = "UPDATE tbl_Incidents SET DueDateNotification = 1, SysReplication = @SysReplication WHERE IncidentID=@RecordID"
                strFlagType = "Due Date"
        End Select

        ' The empty check is what makes unknown record types a no-op rather than an error.
        If strSQL <> "" Then
            Try
                lngRowsAffected = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, _
                    New SqlParameter("@SysReplication", lngSiteEncoding), _
                    New SqlParameter("@RecordID", intRecordID))
                blnReturnValue = True
            Catch exp As Exception

                Select Case intRecordTypeID
                    Case 1
                        WriteToLogFile(strDebugLogFileName, Now & ">> Failed to update " & strFlagType & " flag for " & _
                            "Hazard No. " & intRecordID.ToString & ": " & _
                            exp.Source & " - " & exp.Message)
                    Case 2
                        WriteToLogFile(strDebugLogFileName, Now & ">> Failed to update " & strFlagType & " flag for " & _
                            "Incident No. " & intRecordID.ToString & ": " & _
                            exp.Source & " - " & exp.Message)
                End Select
                ' The log line names the hazard or incident number, so a failed flag can be
                ' traced; the caller still writes its audit entry.
                blnCriticalError = True

            End Try
        End If

        UpdateRecordFlag = blnReturnValue

    End Function

    ''' <summary>
    ''' Fills hshSysLabels from tbl_SystemLabels, skipping rows where either column is null. A
    ''' duplicate SystemLabel makes Add throw, which is caught: the labels read before it stay
    ''' loaded and blnCriticalError stops the current pass.
    ''' </summary>
    Public Function LoadSystemLabels()

        Dim sqlDr As SqlDataReader
        Dim strSQL As String

        strSQL = "SELECT SystemLabel, CustomLabel " & _
            "FROM tbl_SystemLabels"

        WriteToLogFile(strDebugLogFileName, Now & ">> " & "Loading System Labels")

        Try
            sqlDr = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
            With sqlDr
                'Read records into the system labels table.
                While sqlDr.Read = True
                    If Not IsDBNull(sqlDr("SystemLabel")) AndAlso Not IsDBNull(sqlDr("CustomLabel")) Then
                        ' Relies on CheckForProcessing having cleared the table, since each key
                        ' may be added only once.
                        hshSysLabels.Add(sqlDr("SystemLabel"), sqlDr("CustomLabel"))
                    End If
                End While
                sqlDr.Close()
            End With

            'Release the SqlDataReader
            sqlDr = Nothing

        Catch exp As Exception

            ' Closing the reader here releases its connection when an exception leaves it open.
            If Not sqlDr Is Nothing Then sqlDr.Close()
            WriteToLogFile(strDebugLogFileName, Now & ">> " & "Failed to load System Labels" & ": " & exp.Source & " - " & exp.Message)
            blnCriticalError = True

        End Try

    End Function

    ''' <summary>
    ''' Writes the current time into one column of tbl_ServiceState, row 1: service ID 1 and 2 each
    ''' have their own column. It returns the number of rows updated, which is 0 for an unknown ID
    ''' or on error.
    ''' </summary>
    Public Function UpdateDTStamp(ByVal intServiceID As Integer) As Integer

        'Update the date time stamp to indecate a functioning service
        Dim strSQL As String
        Dim lngRowsAffected As Integer = 0

        WriteToLogFile(strDebugLogFileName, Now & ">> " & "About To update Date / Time Stamp For Service ID: " & intServiceID.ToString)

        'Set SQL Statement to update appropriate service
        Select Case intServiceID
            ' Any other ID leaves strSQL Nothing, which VB compares equal to "", so the update
            ' below is skipped.
            Case 1
                strSQL = "UPDATE tbl_ServiceState SET MelleRio = @Stamp WHERE RecID = 1"
            Case 2
                strSQL = "UPDATE tbl_ServiceState SET ValreRa = @Stamp WHERE RecID = 1"
        End Select

        ' Run UPDATE action query.
        If strSQL <> "" Then
            Try
                lngRowsAffected = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, _
                    New SqlParameter("@Stamp", Now()))
            Catch exp As Exception

                WriteToLogFile(strDebugLogFileName, Now & ">> " & "Failed to update Service Date/Time Stamp" & ": " & exp.Source & " - " & exp.Message)
                blnCriticalError = True
            End Try
        End If

        ' A result of 0 can mean an unknown ID, a failed update or a missing row 1.
        UpdateDTStamp = lngRowsAffected

    End Function

    ''' <summary>
    ''' Chooses the sender display name. A display name that does not start with [OHSUSERNAME] is
    ''' returned unchanged. If it does and the owner name is not blank, the owner name is returned;
    ''' if the owner is blank, the text inside the next pair of brackets is returned, or an empty
    ''' string when there are none.
    ''' </summary>
    Public Function GetEmailFromName(ByVal strOwnerFullName As String, ByVal strRecordTypeDisplayName As String) As String

        Dim intFieldStart As Integer
        Dim intFieldEnd As Integer
        Dim strReturnValue As String

        intFieldStart = 0
        intFieldEnd = 0
        strReturnValue = strRecordTypeDisplayName

        Try

            ' The check is case-sensitive and only tests the start of the display name.
            If Left(strRecordTypeDisplayName, 13) = "[OHSUSERNAME]" Then

                'Replace Default String for User
                strRecordTypeDisplayName = Replace(strRecordTypeDisplayName, "[OHSUSERNAME]", " ")

                ' Example with a blank owner: "[OHSUSERNAME] [Safety Team]" becomes "  [Safety
                ' Team]" after the replace and "[Safety Team]" after the trim, with "[" at 1 and
                ' "]" at 13.
                If Trim(strOwnerFullName) = "" Then

                    strRecordTypeDisplayName = Trim(strRecordTypeDisplayName)

                    intFieldStart = InStr(strRecordTypeDisplayName, "[")
                    intFieldEnd = InStr(strRecordTypeDisplayName, "]")

                    ' With no opening or closing bracket left, the sender gets no display name.
                    If intFieldStart = 0 Or intFieldEnd = 0 Then
                        strReturnValue = ""
                    Else
                        ' Converts the closing position to a length: 13 - (1 + 1) = 11, and Mid
                        ' from position 2 for 11 characters gives "Safety Team".
                        intFieldEnd = intFieldEnd - (intFieldStart + 1)
                        strReturnValue = Trim(Mid(strRecordTypeDisplayName, intFieldStart + 1, intFieldEnd))
                    End If

                Else
                    ' The owner name is returned as given, without trimming.
                    strReturnValue = strOwnerFullName
                End If


            Else
                strReturnValue = strRecordTypeDisplayName

            End If

        Catch exp As Exception
            WriteToLogFile(strDebugLogFileName, Now & ">> " & _
            "GetEmailFromName generated an error" & ": " & exp.Source & " - " & exp.Message)

            blnCriticalError = True

        End Try

        Return strReturnValue

    End Function

    ''' <summary>
    ''' Lists the SeqNum of each attachment stored for one audit row. On failure it logs, raises the
    ''' flag and returns a DataSet with no tables.
    ''' </summary>
    Public Function GetAttachmentDetails(ByVal intActionCount As Integer) As DataSet

        Dim strSQL As String
        Dim sqlDs As New DataSet

        ' Only the sequence numbers are read here; the file data is fetched one attachment at a
        ' time by GetAttachmentFromDB.
        strSQL = "SELECT SeqNum FROM tbl_RecordAuditAttach " & _
           "WHERE ActionCount = @ActionCount"

        Try
            'Load the dataset with needed SQL data.
            sqlDs = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL, _
                New SqlParameter("@ActionCount", intActionCount))
        Catch exp As Exception
            WriteToLogFile(strDebugLogFileName, Now & ">> " & _
                "Failed to load Attachment DataSet" & ": " & exp.Source & " - " & exp.Message)

            blnCriticalError = True

        End Try

        'Return the dataset object containing the returned records
        GetAttachmentDetails = sqlDs

    End Function

    ''' <summary>
    ''' Clears SendMail on one audit row so the audit query skips it from then on. It returns True
    ''' only when at least one row was updated.
    ''' </summary>
    Public Function UpdateSendMailFlag(ByVal intActionCount As Integer) As Boolean

        Dim strSQL As String
        Dim lngRowsAffected As Integer
        Dim blnReturnValue As Boolean

        lngRowsAffected = 0
        blnReturnValue = False

        strSQL = "UPDATE tbl_RecordAudit SET SendMail = 0 WHERE ActionCount=@ActionCount"

        Try
            lngRowsAffected = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, _
                New SqlParameter("@ActionCount", intActionCount))
        Catch exp As Exception
            WriteToLogFile(strDebugLogFileName, Now & ">> " & _
                "Failed to set Send Mail flag for audit log item" & ": " & exp.Source & " - " & exp.Message)

            blnCriticalError = True

        End Try

        ' Zero rows, for example when the row has since been deleted, gives False, as an exception
        ' does.
        If lngRowsAffected > 0 Then
            blnReturnValue = True
        End If

        UpdateSendMailFlag = blnReturnValue

    End Function

    ''' <summary>
    ''' Writes one stored attachment into the given folder under its stored file name and returns
    ''' the full path. Rows with FileSize 0 are not selected, so such attachments give an empty
    ''' name. On any error the partly written file is closed, the error is logged and an empty name
    ''' is returned.
    ''' </summary>
    Public Function GetAttachmentFromDB(ByVal strTempAttachFolder As String, ByVal intActionCount As Integer, ByVal intSeqNum As Integer) As String

        ' The blob is copied in 100-byte chunks with GetBytes, so the whole file is never held in
        ' memory.
        Dim BUFFER_SIZE As Integer = 100
        Dim outFile As FileStream
        Dim outFileStream As BinaryWriter
        Dim outbyte(BUFFER_SIZE - 1) As [Byte]
        Dim bytesReturned As Long
        Dim startIndex As Long = 0
        Dim sqlDr As SqlDataReader

        Dim strFileName As String = ""
        Dim strSQL As String

        strSQL = "SELECT FileName, FileObject FROM tbl_RecordAuditAttach" & _
            " WHERE ActionCount=@ActionCount" & _
            " AND SeqNum=@SeqNum" & _
            " AND FileSize > 0"

        Try

            ' Pass the connection to a command object -
            'Create a SqlDataReader by calling ExecuteReader on the command object.
            sqlDr = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL, _
                New SqlParameter("@ActionCount", intActionCount), _
                New SqlParameter("@SeqNum", intSeqNum))

            'Call Read before accessing data.
            While sqlDr.Read() = True

                'Get filename
                strFileName = Path.GetFileName(sqlDr.GetString(0))
                ' GetFileName keeps only the last part of the stored name, so a name such as
                ' sub\report.pdf is written as report.pdf inside the folder.
                strFileName = strTempAttachFolder & "\" & strFileName
                ' Both sides are resolved with GetFullPath, and a name that still resolves outside
                ' the folder is rejected through the catch below.
                If Not Path.GetFullPath(strFileName).StartsWith(Path.GetFullPath(strTempAttachFolder & "\")) Then
                    Throw New ArgumentException("Invalid attachment file name: " & sqlDr.GetString(0))
                End If

                'Create a file to hold the output.
                outFile = New FileStream(strFileName, FileMode.OpenOrCreate, FileAccess.Write)
                ' OpenOrCreate opens the file if it is already there; each attachment normally
                ' gets a new per-row folder from CheckRecordAudit.
                outFileStream = New BinaryWriter(outFile)

                startIndex = 0

                'Read bytes into outByte() and retain the number of bytes returned.
                bytesReturned = sqlDr.GetBytes(1, startIndex, outbyte, 0, BUFFER_SIZE)

                ' A full chunk means more data may follow. For a 250-byte file, reads return 100,
                ' 100 and 50: the loop writes two full buffers and the final write adds 50 bytes.
                ' For exactly 200 bytes, the final read returns 0 and nothing more is written.
                While bytesReturned = BUFFER_SIZE
                    ' Write the output to the file.
                    outFileStream.Write(outbyte)
                    outFileStream.Flush()

                    ' Reposition start index to end of last buffer and fill buffer.
                    startIndex += BUFFER_SIZE
                    bytesReturned = sqlDr.GetBytes(1, startIndex, outbyte, 0, BUFFER_SIZE)

                End While

                ' Write the output to the file.
                outFileStream.Write(outbyte, 0, CInt(bytesReturned))
                ' Only the first bytesReturned bytes are written, so stale bytes left in the
                ' buffer from the previous chunk never reach the file.
                outFileStream.Flush()

                ' Clean up
                outFileStream.Close()
                outFile.Close()

            End While
            sqlDr.Close()
            'Release the SqlDataReader
            sqlDr = Nothing

        Catch exp As Exception
            ' Clearing the name makes the caller skip this attachment; the other attachments of
            ' the same mail are still processed.
            strFileName = ""
            If Not outFileStream Is Nothing Then outFileStream.Close()
            If Not outFile Is Nothing Then outFile.Close()
            If Not sqlDr Is Nothing Then sqlDr.Close()
            WriteToLogFile(strDebugLogFileName, Now & ">> " & _
                "Failed to retrieve attachment from database" & ": " & exp.Source & " - " & exp.Message)

            blnCriticalError = True
        End Try

        ' If the query matched no row, the initial empty name is returned.
        Return strFileName

    End Function

    ''' <summary>
    ''' Gets a new GUID from the stored procedure sp_guidgen1 through an output parameter and
    ''' returns its string form. On failure it logs, raises blnCriticalError and returns Nothing,
    ''' which CheckRecordAudit detects because the folder name then equals the temp folder.
    ''' </summary>
    Public Function GUIDGen() As String

        Dim strSPName As String
        Dim strValue As String
        Dim oParam As SqlParameter

        strSPName = "sp_guidgen1"

        Try

            oParam = New SqlParameter
            ' The output parameter must be typed as Guid so the procedure's value can be read back
            ' after the call.
            oParam.DbType = DbType.Guid
            oParam.ParameterName = "@myid"
            oParam.Direction = ParameterDirection.Output

            SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, strSPName, oParam)

            ' Read only after ExecuteNonQuery has returned; output values are available once the
            ' command completes.
            strValue = oParam.Value.ToString

        Catch exp As Exception
            WriteToLogFile(strDebugLogFileName, Now & ">> " & _
                "Failed to generate GUID" & ": " & exp.Source & " - " & exp.Message)

            blnCriticalError = True
        End Try

        ' On the error path strValue was never assigned, so Nothing is returned.
        Return strValue

    End Function

#End Region

End Class
