Imports System.Xml

Public Class MailIn
    '---------------------------------------------------------------------------------------
    ' Module       : MelleRio
    ' DateTime     : 29/09/2005 16:01
    ' Purpose      : Receives mail from a POP3 server and loads it based on the subject line
    '                of the mail. 
    '---------------------------------------------------------------------------------------

    '---------------------------------------------------------------------------------------
    ' The following variables are used throughout the service
    '   strConnect
    '               - Holds the Database Connection String, set from the registry
    '
    '   strTempFolder      
    '               - Holds the Temporary Folder for processing, set from the registry
    '
    '   strDebugLogFileName
    '               - Holds the Logfile name that we'll constantly update
    '
    '   intRefreshRate
    '               - Holds the next process time, set from the registry
    '
    '   intMaxFileSize
    '               - Holds the maximum size of the debug log in bytes
    '
    '   intSiteID       
    '               - holds our default site ID for logging
    '  
    '   intRegionID       
    '               - holds our Query Region for NLS Reasons
    '
    '   strErrorEmail
    '               - Holds the Email Address for Error Notification (Can be made more fancy)
    '
    '   strPOP3Server
    '   strPOP3Profile
    '   strPOP3Password
    '               - Load Default POP3 Values to members of class
    '               - Logon if no dataset
    '
    '   intMultiPOP3
    '               - Multiple POP3 or default values
    '                
    '   hshSysLabels
    '               - Hashtable Containing System Label Mappings
    '                
    '----------------------------------------------------------------------------------------

    Private strConnect As String
    Private strTempFolder As String
    Private strDebugLogFileName As String
    Private intRefreshRate As Int32
    Private intMaxFileSize As Int32
    Private intSiteID As Integer
    Private intRegionID As Integer
    Private intProcessMailBody As Integer
    Private intMultiPOP3 As Integer
    Private strErrorEmail As String
    Private strPOP3Server As String
    Private strPOP3Profile As String
    Private strPOP3Password As String
    Private hshSysLabels As New Hashtable
    Private blnProcessing As Boolean
    Private blnAppendAction As Boolean
    Private Utils As New utils1
    Private oAuditLog As New AuditLog
    Private oRecordActionDetails1 As New RecordActionDetails
    Private oRecordActionDetails2 As New RecordActionDetails
    Private objPOP3AccountsDataSet As New DataSet

    Public ReadOnly Property AsmName() As String
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly().GetName.Name.ToString
        End Get
    End Property

    Public ReadOnly Property AsmFQName() As String
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly().GetName.FullName.ToString
        End Get
    End Property

    Public ReadOnly Property CodeBase() As String
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly().CodeBase
        End Get
    End Property

    Public ReadOnly Property Copyright() As String
        Get
            Dim objAttr As Object()

            'Get copyright attribute
            objAttr = System.Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(System.Reflection.AssemblyCopyrightAttribute), False)
            'Return attribute
            Return CType(objAttr(0), System.Reflection.AssemblyCopyrightAttribute).Copyright
        End Get
    End Property

    Public ReadOnly Property Company() As String
        Get
            Dim objAttr As Object()

            'Get company attribute
            objAttr = System.Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(System.Reflection.AssemblyCompanyAttribute), False)
            'Return attribute
            Return CType(objAttr(0), System.Reflection.AssemblyCompanyAttribute).Company
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Dim objAttr As Object()

            'Get description attribute
            objAttr = System.Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(System.Reflection.AssemblyDescriptionAttribute), False)
            'Return attribute
            Return CType(objAttr(0), System.Reflection.AssemblyDescriptionAttribute).Description
        End Get
    End Property

    Public ReadOnly Property Product() As String
        Get
            Dim objAttr As Object()

            'Get product attribute
            objAttr = System.Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(System.Reflection.AssemblyProductAttribute), False)
            'Return attribute
            Return CType(objAttr(0), System.Reflection.AssemblyProductAttribute).Product
        End Get
    End Property

    Public ReadOnly Property Title() As String
        Get
            Dim objAttr As Object()

            'Get title attribute
            objAttr = System.Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(System.Reflection.AssemblyTitleAttribute), False)
            'Return attribute
            Return CType(objAttr(0), System.Reflection.AssemblyTitleAttribute).Title
        End Get
    End Property

    Public ReadOnly Property Version() As String
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly().GetName.Version.ToString
        End Get
    End Property

    Public Function Initialize() As Int32
        ' We will put some code to read our setting from the registry
        ' After loading all our settings, we will set our refresh rate 
        ' and maximum log file size
        '--------------------------------------------------------------------------------------
        Dim objAppReader As System.Configuration.AppSettingsReader
        Dim RegistryKeyName As String


        blnProcessing = True

        objAppReader = New System.Configuration.AppSettingsReader
        RegistryKeyName = CType(objAppReader.GetValue("RegistryKeyName", GetType(System.String)), String)

        If RegistryKeyName.Trim = "" Then RegistryKeyName = "SOFTWARE\AlreRen\IxneNix"
        strConnect = CType(Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryKeyName).GetValue("DSN"), String)

        If IsNumeric(Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryKeyName).GetValue("REFRESH")) Then
            intRefreshRate = CType(Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryKeyName).GetValue("REFRESH"), Int32)
        Else
            intRefreshRate = 60
        End If
        If intRefreshRate < 5 Then intRefreshRate = 5
        intRefreshRate = intRefreshRate * 1000

        If IsNumeric(Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryKeyName).GetValue("SiteID")) Then
            intSiteID = CType(Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryKeyName).GetValue("SiteID"), Int32)
        Else
            intSiteID = 0
        End If

        If IsNumeric(Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryKeyName).GetValue("Region")) Then
            intRegionID = CType(Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryKeyName).GetValue("Region"), Int32)
        Else
            intRegionID = 1
        End If

        strPOP3Server = CType(Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryKeyName).GetValue("POP3Server"), String)
        strPOP3Profile = CType(Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryKeyName).GetValue("POP3Profile"), String)
        strPOP3Password = CType(Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryKeyName).GetValue("POP3Password"), String)

        If IsNumeric(Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryKeyName).GetValue("MultiPOP3")) Then
            intMultiPOP3 = CType(Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryKeyName).GetValue("MultiPOP3"), Int32)
            If intMultiPOP3 <> 1 Then intMultiPOP3 = 0
        Else
            intMultiPOP3 = 0
        End If

        If IsNumeric(Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryKeyName).GetValue("ProcessMailBody")) Then
            intProcessMailBody = CType(Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryKeyName).GetValue("ProcessMailBody"), Int32)
        Else
            intProcessMailBody = 0
        End If

        strErrorEmail = CType(Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryKeyName).GetValue("ErrorEmail"), String)

        strTempFolder = CType(Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryKeyName).GetValue("TempFolder"), String)

        If strTempFolder <> "" Then
            If Mid(strTempFolder, Len(strTempFolder), 1) <> "\" Then strTempFolder = strTempFolder & "\"
        End If

        ' get the maximum size of the log file in bytes
        ' no value or a value of zero or less will default to 20Kb (20480)
        If IsNumeric(Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryKeyName).GetValue("MaxLogFileSize")) Then
            intMaxFileSize = CType(Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryKeyName).GetValue("MaxLogFileSize"), Int32)
            If intMaxFileSize <= 0 Then
                intMaxFileSize = 20480
            End If
        Else
            intMaxFileSize = 20480
        End If

        ' Reset Action Append Flag - based on Registry Settings
        ' If default or zero then always overwrite
        blnAppendAction = False
        If IsNumeric(Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryKeyName).GetValue("AppendAction")) Then
            If Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryKeyName).GetValue("AppendAction") = 1 Then
                blnAppendAction = True
            Else
                blnAppendAction = False
            End If
        End If

        ' just make sure we set a temp folder name for saving our attachments
        strTempFolder = CType(Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryKeyName).GetValue("TempFolder"), String)
        If Len(strTempFolder) <> 0 Then
            If Mid(strTempFolder, Len(strTempFolder), 1) <> "\" Then
                strTempFolder = strTempFolder & "\"
            End If
            ' create the temp folder just to make sure it's there
            System.IO.Directory.CreateDirectory(strTempFolder)
        End If

        ' Set log file name and create log file
        strDebugLogFileName = strTempFolder & "MelleRioLog.txt"
        If System.IO.File.Exists(strDebugLogFileName) = True Then
            If System.IO.File.Exists(Left(strDebugLogFileName, Len(strDebugLogFileName) - 4) & ".bak") = True Then
                System.IO.File.Delete(Left(strDebugLogFileName, Len(strDebugLogFileName) - 4) & ".bak")
            End If
            System.IO.File.Move(strDebugLogFileName, Left(strDebugLogFileName, Len(strDebugLogFileName) - 4) & ".bak")
        End If
        AlreRen.Logging.CreateLogFile(strDebugLogFileName)

        ' set the log file name
        Utils.LogFile = strDebugLogFileName

        'EasyMail POP3 Component initialization
        Quiksoft.EasyMail.POP3.License.Key = "YOUR-EASYMAIL-LICENSE-KEY"
        Quiksoft.EasyMail.Parse.License.Key = "YOUR-EASYMAIL-LICENSE-KEY"

        oAuditLog.ConnectionString = strConnect
        oRecordActionDetails1.ConnectionString = strConnect
        oRecordActionDetails2.ConnectionString = strConnect


        ' All initial set up should now be complete
        ' We can now begin recording actions in the log file
        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> ---- MelleRio Version " & Version & " Starting ----")

        'Initialisation complete
        blnProcessing = False

        ' return back to the core code
        Initialize = intRefreshRate
    End Function

    Public Function CheckForProcessing()
        ' This Function Is Called By The Core Code
        ' Here we will perform all our operations
        '--------------------------------------------------------------------------------------
        Dim i As Integer

        If Not blnProcessing Then

            blnProcessing = True
            Try

            ' Check the log file size
            ' The log file can grow at a rapid rate if the refresh rate
            ' is more the five seconds
            AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Checking size of log file")
            AlreRen.Logging.Check_LogFile(strDebugLogFileName, intMaxFileSize)
            hshSysLabels.Clear()
            LoadSystemLabels()

            AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> About to start processing")
            If intMultiPOP3 = 1 Then
                AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Multiple POP3 Account Processing Enabled")
                objPOP3AccountsDataSet.Clear()
                objPOP3AccountsDataSet = Get_POP3Accounts()
                If objPOP3AccountsDataSet.Tables.Count = 0 Then objPOP3AccountsDataSet.Tables.Add()
                For i = 0 To objPOP3AccountsDataSet.Tables(0).Rows.Count - 1
                    If IsDBNull(objPOP3AccountsDataSet.Tables(0).Rows(i).Item("POP3Server")) = False Then
                        strPOP3Server = CType(objPOP3AccountsDataSet.Tables(0).Rows(i).Item("POP3Server"), String)
                    Else
                        strPOP3Server = ""
                    End If

                    If IsDBNull(objPOP3AccountsDataSet.Tables(0).Rows(i).Item("POP3Profile")) = False Then
                        strPOP3Profile = CType(objPOP3AccountsDataSet.Tables(0).Rows(i).Item("POP3Profile"), String)
                    Else
                        strPOP3Profile = ""
                    End If

                    If IsDBNull(objPOP3AccountsDataSet.Tables(0).Rows(i).Item("POP3Password")) = False Then
                        strPOP3Password = CType(objPOP3AccountsDataSet.Tables(0).Rows(i).Item("POP3Password"), String)
                    Else
                        strPOP3Password = ""
                    End If
                    System.IO.Directory.CreateDirectory(strTempFolder)
                    Process_Email(strPOP3Server, strPOP3Profile, strPOP3Password, strTempFolder, strErrorEmail)
                Next i

            Else
                System.IO.Directory.CreateDirectory(strTempFolder)
                Process_Email(strPOP3Server, strPOP3Profile, strPOP3Password, strTempFolder, strErrorEmail)
            End If

            UpdateDTStamp(1)

            Finally
            blnProcessing = False
            End Try

        End If
    End Function

    Public Function Shutdown()
        ' This Function Is Called By The Core As A Result Of A Service Stop.
        ' Do Not Remove This Function - Shutdown Procedures Can Be Placed Here.
        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, ">> ---- MelleRio Stopping ----")
    End Function

    Public Sub Process_Email(ByVal strPOP3Server, ByVal strPOP3Profile, ByVal strPOP3Password, ByVal strTempFolder, ByVal strErrorEmail)
        '------------------------------------------------------------------------------------------------------
        'In this function we will load the emails provided by a POP3 Server one at a time, we will copy each
        'email to a temporary file. Once an email has been loaded, we will extract the 
        'subject line. Depending on the subject line, we will decide whether and how
        'the mail is added
        '
        Dim objPOP3 As New Quiksoft.EasyMail.POP3.POP3
        Dim intPos As Integer
        Dim strMessageID As String
        Dim strLastMessageID As String
        Dim blnNew As Boolean
        Dim blnLookForMail As Boolean
        Dim blnOnline As Boolean
        Dim blnError As Boolean
        Dim blnDownloadSuccessful As Boolean
        Dim blnUndeliverable As Boolean

        Dim Email As Quiksoft.EasyMail.Parse.EmailMessage
        Dim objFileStream As System.IO.FileStream
        Dim intMessageCount As Int32
        Dim strSubject As String
        Dim strSubject2 As String
        Dim strQSTempFilename As String

        ' here we're going to do our actual processing
        '
        blnOnline = True
        blnError = False
        blnLookForMail = True

        While blnLookForMail = True
            AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Logging on to POP3 Server " & strPOP3Profile)
            Try
                ' Attempt to log on to the POP3 server
                objPOP3.Connect(strPOP3Server)
                AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> POP3 server connected successfully")
                objPOP3.Login(strPOP3Profile, strPOP3Password, CType(2, Quiksoft.EasyMail.POP3.AuthMode))
                AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> POP3 server logged on successfully")
            Catch objException As Exception
                blnError = True
                blnLookForMail = False
                AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Unable to logon to POP3 server: " & objException.Source & " - " & objException.Message)
            End Try

            ' if we didn't have an error, continue
            If blnError = False Then
                Try
                    intMessageCount = objPOP3.GetMessageCount
                    'Check if there are any messages to process
                    If intMessageCount < 1 Then
                        blnLookForMail = False
                    End If
                Catch objException As Exception
                    AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Current POP3 server contains no messages")
                    blnError = True
                    blnLookForMail = False
                    SendErrorEmail(objException.Message & " - " & objException.Source, strErrorEmail)
                End Try
            End If

            AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> " & intMessageCount.ToString & " email(s) from server waiting to be processed")

            If blnError = False And blnLookForMail = True Then
                ' here we should have a valid message to process

                blnNew = True
                strMessageID = objPOP3.GetMessageID(1)

                If strLastMessageID = strMessageID Then
                    blnNew = False
                    blnLookForMail = False
                Else
                    strLastMessageID = strMessageID
                End If
                ' If blnNew = false then we don't want to process it at all!
                If blnNew = True Then
                    blnDownloadSuccessful = True

                    AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Start processing mail " & strMessageID)

                    Try
                        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Downloading email")
                        ' Save the message to a temporary file
                        ' Correct_Filename makes the filename valid before generating it. 
                        strQSTempFilename = Correct_Filename("message_" & strMessageID & ".eml")
                        objFileStream = New System.IO.FileStream(strTempFolder & strQSTempFilename, IO.FileMode.Create, IO.FileAccess.ReadWrite)
                        objPOP3.DownloadMessage(1, objFileStream)

                        ' Move the file pointer back to the beginning and load the
                        ' temporary email file in memory.
                        objFileStream.Position = 0
                        Email = New Quiksoft.EasyMail.Parse.EmailMessage(objFileStream)
                    Catch objException As Exception
                        ' set the download success flag to false since there was an error
                        blnDownloadSuccessful = False
                        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Unable to download message " & strMessageID & ", It will be deleted from the server!")
                    End Try

                    ' only process the mail if it was downloaded successfully
                    Try
                    If blnDownloadSuccessful = True Then

                        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Message " & strMessageID & " has been downloaded. Checking fields")

                        ' First we need to check if this is an undeliverable message.
                        ' An undeliverable message is only processed if its subject still
                        ' refers to a hazard or incident record, otherwise it is junk mail.
                        strSubject = Email.Subject
                        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Mail Subject: " & strSubject)

                        blnUndeliverable = False
                        strSubject2 = Trim(Mid(strSubject, 1, 14))
                        If strSubject2 = "Undeliverable:" Then
                            blnUndeliverable = True
                            intPos = InStr(strSubject, "[Hazard #")
                            If intPos = 0 Then intPos = InStr(strSubject, "[Incident #")
                            If intPos <> 0 Then
                                ' the subject line still includes a record number
                                ' so we're assuming that this is still a valid email to be used 
                                ' for the current record
                                Process_StandardMail(Email, strTempFolder, strSubject, blnUndeliverable)
                            Else
                                AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> This is junk mail and does not need processing!")
                            End If
                        Else
                            Process_StandardMail(Email, strTempFolder, strSubject, blnUndeliverable)
                        End If
                    End If
                    Catch objException As Exception
                        objFileStream.Close()
                        Throw
                    End Try

                    ' We must now delete the mail from the server
                    AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> About to delete the email from the POP3 server")

                    Try
                        objPOP3.DeleteMessage(1)
                        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Current email has been processed and deleted from the POP3 server")
                    Catch objException As Exception
                        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Failed to delete the email from the POP3 server: " & objException.Source & " - " & objException.Message)
                    End Try

                    ' Close the temp file
                    objFileStream.Close()

                    ' Delete the temporary file from the disk now
                    Try
                        While System.IO.File.Exists(strTempFolder & strQSTempFilename)
                            AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> File " & strTempFolder & strQSTempFilename & " still exists")
                            System.IO.File.Delete(strTempFolder & strQSTempFilename)
                        End While
                        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Temporary file has been deleted")
                    Catch objException As Exception
                    End Try
                End If
            End If
            Try
                objPOP3.Disconnect()
                AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Disconnect from the POP3 server")
            Catch objException As Exception
                AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Error disconnecting from POP3 server: " & objException.Source & " - " & objException.Message)
            End Try
        End While

        ' finally, delete the temp directory if no files remain
        Try
            System.IO.Directory.Delete(strTempFolder)
        Catch objException As Exception
        End Try

    End Sub

    Private Sub Process_StandardMail(ByVal objMail As Quiksoft.EasyMail.Parse.EmailMessage, ByVal strTempAttFolder As String, ByVal strSubject As String, ByVal blnUndeliverable As Boolean)
        '------------------------------------------------------------------------------------------------------
        'In this function we will process a standard email. We will first determine from the subject
        'whether the mail belongs to an existing hazard, incident or record action. After
        'extracting the information, we will post it to the database
        Dim i As Integer
        Dim y As Integer
        Dim x As Integer
        Dim blnNew As Boolean
        Dim blnExistingAction As Boolean
        Dim blnOnline As Boolean
        Dim intRecordTypeID As Integer
        Dim strTemp As String
        Dim intResult As Integer
        Dim lngCount As Integer
        Dim intActionCount As Integer
        Dim strMailTo As String
        Dim strCc As String
        Dim strBcc As String
        Dim strBodyStart As String
        Dim strBodyText As String
        Dim strBodyHtml As String
        Dim strBodyRTF As String
        Dim strBodyEnriched As String
        Dim strBodyXML As String
        Dim strBodyUnknown As String
        Dim strBodyError As String
        Dim strObjBody As String
        Dim strMailFrom As String
        Dim strUserLastName As String
        Dim lngSysRepAudit As Integer
        Dim lngActionID As Integer
        Dim strAction As String
        Dim intSysReplicationType As Integer
        Dim strUpdateGUID As String
        Dim objHazard As New HazardDetails
        Dim objIncident As New IncidentDetails

        intResult = 0
        intRecordTypeID = 0
        intActionCount = 0
        x = 0

        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Starting to process Standard Mail")

        objHazard.ConnectionString = strConnect
        objIncident.ConnectionString = strConnect
        oRecordActionDetails1.Clear()
        oRecordActionDetails2.Clear()

        ' Get the To recipient, only the first one is used
        lngCount = objMail.To.Count
        If lngCount <> 0 Then
            strMailTo = CType(objMail.To.Item(0).EmailAddress, String)
            AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Message is To:" & strMailTo)
        Else
            strMailTo = ""
            AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Message has no To Address")
        End If

        ' Get the Cc recipients
        strCc = ""
        lngCount = CType(objMail.Cc.Count.ToString, Integer)
        If lngCount <> 0 Then
            For i = 0 To lngCount - 1
                If i = 0 Then
                    strCc = strCc & CType(objMail.Cc.Item(i).EmailAddress, String)
                Else
                    strCc = strCc & "; " & CType(objMail.Cc.Item(i).EmailAddress, String)
                End If
            Next i
            AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Message Cc Recipients:" & strCc)
        Else
            AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Message has no Cc Recipients")
        End If

        ' Get the Bcc recipients
        strBcc = ""
        lngCount = CType(objMail.Bcc.Count.ToString, Integer)
        If lngCount <> 0 Then
            For i = 0 To lngCount - 1
                If i = 0 Then
                    strBcc = strBcc & CType(objMail.Bcc.Item(i).EmailAddress, String)
                Else
                    strBcc = strBcc & "; " & CType(objMail.Bcc.Item(i).EmailAddress, String)
                End If
            Next i
            AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Message Bcc Recipients:" & strBcc)
        Else
            AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Message has no Bcc Recipients")
        End If

        ' Check body format and process accordingly
        Dim body As Quiksoft.EasyMail.Parse.BodyPartCollection
        body = objMail.BodyParts
        strBodyStart = ""
        strBodyText = ""
        strBodyHtml = ""
        strBodyRTF = ""
        strBodyEnriched = ""
        strBodyXML = ""
        strBodyUnknown = ""
        strBodyError = ""
        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Message has " & body.Count.ToString & " body parts")
        For y = 0 To body.Count - 1
            Select Case body.Item(y).Format
                Case Quiksoft.EasyMail.Parse.BodyPartFormat.Html
                    AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">>>> Message part " & (y + 1).ToString & " is HTML")
                    strBodyHtml = objMail.BodyParts.GetBodyPart(Quiksoft.EasyMail.Parse.BodyPartFormat.Html).BodyText
                Case Quiksoft.EasyMail.Parse.BodyPartFormat.Text
                    AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">>>> Message part " & (y + 1).ToString & " is TEXT - Converting to HTML")
                    strBodyText = Replace(Utils.ConvertToSpecialChars(objMail.BodyParts.GetBodyPart(Quiksoft.EasyMail.Parse.BodyPartFormat.Text).BodyText), Chr(13), "<br>")
                Case Quiksoft.EasyMail.Parse.BodyPartFormat.Enriched
                    AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">>>> Message part " & (y + 1).ToString & " is ENRICHED")
                    strBodyEnriched = "<BR><B>Enriched Email Body Format Not Supported:</B><BR>Set your POP3 server to deliver HTML or Plain Text<BR>" & objMail.BodyParts.GetBodyPart(Quiksoft.EasyMail.Parse.BodyPartFormat.Enriched).BodyText
                Case Quiksoft.EasyMail.Parse.BodyPartFormat.Rtf
                    AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">>>> Message part " & (y + 1).ToString & " is RTF")
                    strBodyRTF = "<BR><B>RTF Email Body Format Not Supported:</B><BR>Set your POP3 server to deliver HTML or Plain Text<BR>" & objMail.BodyParts.GetBodyPart(Quiksoft.EasyMail.Parse.BodyPartFormat.Rtf).BodyText
                Case Quiksoft.EasyMail.Parse.BodyPartFormat.XML
                    AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">>>> Message part " & (y + 1).ToString & " is XML")
                    strBodyXML = "<BR><B>XML Email Body Format Not Supported:</B><BR>Set your POP3 server to deliver HTML or Plain Text<BR>" & objMail.BodyParts.GetBodyPart(Quiksoft.EasyMail.Parse.BodyPartFormat.XML).BodyText
                Case Quiksoft.EasyMail.Parse.BodyPartFormat.Unknown
                    strBodyUnknown = "<BR><B>Unknown Email Body Format Not Supported:</B><BR>Set your POP3 server to deliver HTML or Plain Text<BR>" & objMail.BodyParts.GetBodyPart(Quiksoft.EasyMail.Parse.BodyPartFormat.Unknown).BodyText
                Case Else
                    strBodyError = "<BR><B>Error Determining Email Body Format Not Supported:</B><BR>Set your POP3 server to deliver HTML or Plain Text<BR>"
            End Select
        Next

        ' Combine the bodies depending on the ProcessMailBody setting
        Select Case intProcessMailBody
            Case 0
                ' Process HTML and TEXT
                strBodyStart = strBodyHtml + strBodyText

            Case 1
                ' Process HTML only 
                strBodyStart = strBodyHtml

            Case 2
                ' Process TEXT only
                strBodyStart = strBodyText

            Case 3
                ' Process HTML if not empty, else Text
                If strBodyHtml <> "" And strBodyText <> "" Then
                    strBodyStart = strBodyHtml
                Else
                    If strBodyHtml <> "" Then strBodyStart = strBodyHtml
                    If strBodyText <> "" Then strBodyStart = strBodyText
                End If

            Case Else
                strBodyStart = strBodyHtml + strBodyText

        End Select
        strObjBody = strBodyStart + strBodyEnriched + strBodyRTF + strBodyXML + strBodyUnknown + strBodyError

        ' Get From Details
        Try
            strMailFrom = objMail.From.Item(0).EmailAddress
        Catch objException As Exception
            strMailFrom = ""
        End Try
        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Email From: " & strMailFrom)
        If Len(strMailFrom) > 100 Then
            strMailFrom = Mid(strMailFrom, 1, 100)
        End If

        ' Get From Name
        Try
            strTemp = objMail.From.Item(0).Name
            strUserLastName = ""

            If strTemp = "" Then
                strTemp = strMailFrom
            Else
                ProcessReqName(strTemp, strUserLastName)
            End If
        Catch objException As Exception
            strTemp = ""
        End Try

        ' Determine if we're dealing with a new or existing record
        ' If x = 0 then we're logging a new record
        ' If x <> 0 then we're updating an existing record
        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Determining if we are dealing with a new or existing record")
        blnNew = True
        blnExistingAction = False
        intResult = 0
        x = 0
        Check_Subject(strSubject, intResult, x)
        intActionCount = Check_SubjectForRecordAction(strSubject)

        ' Now depending on the information that's been found in the Subject Line, we should now know whether or not this email 
        ' is a new or updated Record Type detail.  
        ' An Incident may be updated, or such that an existing Action is being updated.
        Select Case x
            Case 0
                blnNew = True
            Case 1
                objHazard.HazardID = intResult
                If objHazard.GetHazardDetails Then
                    blnNew = False
                End If
                AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Hazard Already Exists")
            Case 2
                objIncident.IncidentID = intResult
                If objIncident.GetIncidentDetails Then
                    blnNew = False
                End If
                AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Incident Already Exists")
        End Select

        ' Perform More Checking on Actions
        If blnNew = False Then
            If intActionCount <> -99 Then

                ' Initialise Action Details Object
                oRecordActionDetails2.RecordActionID = intActionCount
                ' Load Record Action Details
                ' Verify Record ID And Record Type ID To Ensure Record Action Belongs To Specified Record.
                If oRecordActionDetails2.GetRecordActionDetails AndAlso (oRecordActionDetails2.ParentID = intResult And oRecordActionDetails2.ParentTypeID = x) Then
                    ' Change Processing Method To Update An Existing Record Action
                    blnExistingAction = True
                    ' Object 1 is loaded as well so that it can store the updated values coming in through the email 
                    ' Both objects are then used to generate the required audit logs

                    oRecordActionDetails1.RecordActionID = intActionCount
                    If oRecordActionDetails1.GetRecordActionDetails = False Then
                        blnExistingAction = False
                        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Failed to load second set of Record Action Details to support Audit Log creation.")
                    End If
                End If
            End If
        End If

        If blnNew Then
            ' Here we log the Standard Mail as a new mail and record the audit log and attachments

            AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Message is a new record")
            x = 0
            blnOnline = False
            strObjBody = Utils.RemoveNulls(strObjBody)

            Dim objMail_Details As New MailDetails
            objMail_Details.ConnectionString = strConnect

            Dim objTools As New SystemTools
            objTools.ConnectionString = strConnect

            ' Log Email As Standard Mail

            intResult = objTools.Get_NewMail()
            objMail_Details.MailID = intResult
            objMail_Details.SiteID = intSiteID
            objMail_Details.MailFrom = strMailFrom
            objMail_Details.MailTo = strMailTo
            objMail_Details.MailCc = strCc
            objMail_Details.MailBcc = strBcc
            objMail_Details.Subject = strSubject
            objMail_Details.Body = strObjBody
            objMail_Details.IsUnread = 1
            objMail_Details.Headers = ""
            objMail_Details.LoggedByID = 1
            objMail_Details.UpdatedByID = 1
            objMail_Details.Set_Details()

            AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Logged Generic Email,  Email #: " & intResult.ToString)

            '******************* AUDIT LOGGING ********************************

            AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Update the audit log - Email Received")
            lngActionID = 300
            strAction = "Email Received"
            lngSysRepAudit = oAuditLog.Update_AuditLog(intResult, x, 0, intSiteID, lngActionID, 1, strAction, strMailFrom, strMailTo, strCc, strBcc, strSubject, strObjBody, "", 0, 0, intSysReplicationType, 1)
            strUpdateGUID = GUIDGen()


            '******************* ATTACHMENTS ********************************

            Process_Attachments(objMail, intSiteID, intResult, x, lngSysRepAudit, strUpdateGUID, strTempAttFolder)

            objMail_Details = Nothing
            objTools = Nothing

            blnOnline = True

        Else
            ' This code is run after an existing record has been located via the subject line.

            If blnUndeliverable = True Then
                ' An undeliverable message is logged with replication type 0
                intSysReplicationType = 0
            Else
                intSysReplicationType = 1
            End If

            If blnExistingAction = False Then

                Select Case x
                    Case 1
                        lngActionID = 114
                        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Existing Hazard, Hazard No.: " & intResult.ToString)
                    Case 2
                        lngActionID = 239
                        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Existing Incident, Incident No.: " & intResult.ToString)
                End Select
                ' We simply log the update to the record.
                strObjBody = Utils.RemoveNulls(strObjBody)
                AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Update the audit log - Email update from requestor")
                strAction = "Email update from requestor"
                lngSysRepAudit = oAuditLog.Update_AuditLog(intResult, x, 0, intSiteID, lngActionID, 1, strAction, strMailFrom, strMailTo, strCc, strBcc, strSubject, strObjBody, "", 0, 0, intSysReplicationType, 1)

                strUpdateGUID = GUIDGen()
                Process_Attachments(objMail, intSiteID, intResult, x, lngSysRepAudit, strUpdateGUID, strTempAttFolder)
            Else
                ' Processing Action Email Updates 
                ' Unless the email contains an ActionUpdate XML String the action details are not changed
                Select Case x
                    Case 1
                        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Record Action Update for existing Hazard: Hazard No. " & intResult.ToString & " Action # " & intActionCount.ToString)
                    Case 2
                        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Record Action Update for existing Incident: Incident No. " & intResult.ToString & " Action # " & intActionCount.ToString)
                End Select

                strObjBody = Utils.RemoveNulls(strObjBody)

                lngActionID = 76
                strAction = "Action Email Update"
                lngSysRepAudit = oAuditLog.Update_AuditLog(intResult, x, intActionCount, intSiteID, lngActionID, 1, strAction, strMailFrom, strMailTo, strCc, strBcc, strSubject, strObjBody, "", 0, 0, intSysReplicationType, 1)

                ' This Function Returns A Boolean Flag As To Whether The Process Was Successful Or Not
                If Process_RecordActionXML(strObjBody, oRecordActionDetails1) Then
                    ' XML Has Been Processed 
                    ' Successfully. Proceed To Update Record Information And 
                    ' Generate Audit Log If Any Changes Have Been Effected To 
                    ' The Record Action Details 
                    If oRecordActionDetails1.SetRecordActionDetails Then
                        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Updated Record Action Details")
                    Else
                        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Failed to update Record Action Details")
                    End If

                    AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Record Action Email Update Resulted In Changes To Action Details - Now Generating Appropriate Audit Logs")
                    oRecordActionDetails1.GenerateAuditLogs(oRecordActionDetails2, oRecordActionDetails1, oAuditLog, hshSysLabels)

                Else
                    ' XML Was Not Processed Successfully Or Nothing Was Sent To Be Processed 
                    AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Invalid XML Or Nothing To Process For Record Action Update")
                End If

            End If

        End If


        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Finished processing standard mail")

        objHazard = Nothing
        objIncident = Nothing

    End Sub

    Public Function LoadSystemLabels()
        '---------------------------------------------------------------------------------------
        ' Procedure     - Load System Label Mappings
        ' Parameters    - None
        ' Return        - None
        '
        ' Dependencies  - Requires Ref to ADO.Net and the Data Access Application Block
        '
        ' Error Handler - If any errors occur then the code will log the error.
        '
        ' Remarks       - Label Mapping is essential to maintaining tailored systems,
        '               - Tailored to a specific business or company.
        '               - Hence Default system labels ALWAYS translated using this function.
        '---------------------------------------------------------------------------------------

        Dim objReader As System.Data.SqlClient.SqlDataReader
        Dim strSQL As String

        strSQL = "SELECT " & _
                    "SystemLabel, " & _
                    "CustomLabel " & _
                    "FROM " & _
                    "tbl_SystemLabels"

        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Loading System Labels")
        Try
            objReader = Microsoft.ApplicationBlocks.Data.SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
            While objReader.Read
                If IsDBNull(objReader.Item("SystemLabel")) = False AndAlso IsDBNull(objReader.Item("CustomLabel")) = False Then
                    hshSysLabels.Add(objReader.Item("SystemLabel"), objReader.Item("CustomLabel"))
                End If
            End While
            objReader.Close()
            objReader = Nothing

        Catch objException As Exception
            AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Failed to load System Labels: " & objException.Source & " - " & objException.Message)
            If Not objReader Is Nothing Then objReader.Close()
        End Try
    End Function

    Public Function Correct_Filename(ByVal strFilename As String) As String
        '--------------------------------------------------------------------------------------
        ' Here we remove all characters within the filename that are not allowed
        ' in a file name or could cause problems (simply deletes these characters if found)
        '--------------------------------------------------------------------------------------

        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Remove special characters from the filename")
        strFilename = Replace(strFilename, "[", "")
        strFilename = Replace(strFilename, "]", "")
        strFilename = Replace(strFilename, "#", "")
        strFilename = Replace(strFilename, "/", "")
        strFilename = Replace(strFilename, "\", "")
        strFilename = Replace(strFilename, ":", "")
        strFilename = Replace(strFilename, "*", "")
        strFilename = Replace(strFilename, "?", "")
        strFilename = Replace(strFilename, """", "")
        strFilename = Replace(strFilename, "<", "")
        strFilename = Replace(strFilename, ">", "")
        strFilename = Replace(strFilename, "|", "")

        Correct_Filename = strFilename

    End Function

    Public Function SendErrorEmail(ByVal strErrorMsg As String, ByVal strEmail As String)
        '-------------------------------------------------------------------------------------
        ' Purpose       : Sends an auto generated error message to the current admin
        '-------------------------------------------------------------------------------------
        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Sending an error message via email to: " & strEmail)
        Try
            Dim objMessage As New System.Web.Mail.MailMessage
            If strEmail <> "" Then
                objMessage.To = strEmail
                objMessage.From = strEmail
                objMessage.BodyFormat = Web.Mail.MailFormat.Text
                objMessage.Subject = "MelleRio Error Notification"
                objMessage.Body = strErrorMsg
                System.Web.Mail.SmtpMail.Send(objMessage)
            End If
            objMessage = Nothing
        Catch objException As Exception
            AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> SendErrorEmail Failed: " & objException.Source & " - " & objException.Message)
        End Try
    End Function

    Public Sub ProcessReqName(ByRef strFirstName As String, ByRef strLastName As String)
        '--------------------------------------------------------------------------------------
        ' Here we simply process the user's name, if the name contains 
        ' anything in brackets inside the name, we remove it and everything after it. 
        '--------------------------------------------------------------------------------------
        Dim intPos As Integer
        Dim strFullname As String

        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Process the requestor's name appropriately")

        strFullname = strFirstName
        ' If we have a name, proceed with this procedure
        If Len(strFullname) Then

            ' remove anything within brackets 
            intPos = InStr(strFullname, "(")
            If intPos Then
                strFullname = Mid(strFullname, 1, intPos - 1)
            End If

            intPos = InStr(strFullname, "[")
            If intPos Then
                strFullname = Mid(strFullname, 1, intPos - 1)
            End If

            intPos = InStr(strFullname, "\")
            If intPos Then
                strFullname = Mid(strFullname, 1, intPos - 1)
            End If

            strFullname = Trim(strFullname)
            intPos = InStr(strFullname, ",")
            If intPos Then
                strFirstName = Trim(Mid(strFullname, intPos + 1, Len(strFullname) - intPos))
                strLastName = Trim(Mid(strFullname, 1, intPos - 1))
            Else
                intPos = InStr(strFullname, " ")
                If intPos Then
                    strLastName = Trim(Mid(strFullname, intPos + 1, Len(strFullname) - intPos))
                    strFirstName = Trim(Mid(strFullname, 1, intPos - 1))
                End If
            End If
        End If
    End Sub
    Public Sub Check_Subject(ByVal strSubject As String, ByRef intRecordID As Integer, ByRef intRecordTypeID As Integer)
        '---------------------------------------------------------------------------
        ' In this function we check the subject line of the email. We will scan the
        ' subject for a string starting with "[Hazard #" or "[Incident #" and
        ' extract the record number. Depending on the tag found, we will determine
        ' the record type (1 = Hazard, 2 = Incident)

        ' The format of the invalid email recipient message subject is as follows ...
        ' Undeliverable: [Recovery Plan #2, Hazard #2]
        '--------------------------------------------------------------------------
        Dim intStartPos As Integer
        Dim intPos As Integer
        Dim strResult As String
        Dim strStartTag As String
        Dim strEndTag As String

        intRecordID = 0
        ' Reset the Record Type ID
        intRecordTypeID = 0

        '-------------------------------------------------------------------------------
        ' See if the subject contains a reference to a Hazard
        '-------------------------------------------------------------------------------

        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Checking The Subject Field Of The Message For Hazard #")
        strStartTag = "[Hazard #"
        strEndTag = "]"

        strResult = ""
        intStartPos = InStr(strSubject, strStartTag, CompareMethod.Text)

        Try
            If intStartPos <> 0 Then
                ' We've got a hazard
                For intPos = intStartPos + Len(strStartTag) To Len(strSubject)

                    If Mid(strSubject, intPos, 1).ToUpper <> strEndTag.ToUpper Then
                        If IsNumeric(Mid(strSubject, intPos, 1)) Then
                            strResult = strResult & Mid(strSubject, intPos, 1)
                        End If
                    Else
                        ' We've reached the end of the hazard string, now check if
                        ' the intermediate value (record number) is valid
                        If IsNumeric(strResult) Then
                            intRecordID = CType(strResult, Integer)
                        End If
                        Exit For
                    End If
                Next
            End If
        Catch objException As Exception
            AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Check_Subject - Error when processing subject " & objException.Source & " - " & objException.Message)
        End Try

        If intRecordID <> 0 Then
            intRecordTypeID = 1
            AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> A Hazard # Was Found: " & intRecordID.ToString)
        Else
            '-------------------------------------------------------------------------------
            ' See if the subject contains a reference to an Incident
            '-------------------------------------------------------------------------------
            AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Checking The Subject Field Of The Message For Incident #")
            strStartTag = "[Incident #"
            strEndTag = "]"

            strResult = ""
            intStartPos = InStr(strSubject, strStartTag, CompareMethod.Text)

            Try
                If intStartPos <> 0 Then
                    ' We've got an incident
                    For intPos = intStartPos + Len(strStartTag) To Len(strSubject)

                        If Mid(strSubject, intPos, 1).ToUpper <> strEndTag.ToUpper Then
                            If IsNumeric(Mid(strSubject, intPos, 1)) Then
                                strResult = strResult & Mid(strSubject, intPos, 1)
                            End If
                        Else
                            ' We've reached the end of the incident string, now check if
                            ' the intermediate value (record number) is valid
                            If IsNumeric(strResult) Then
                                intRecordID = CType(strResult, Integer)
                            End If
                            Exit For
                        End If
                    Next
                End If
            Catch objException As Exception
                AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Check_Subject - Error when processing subject " & objException.Source & " - " & objException.Message)
            End Try

            If intRecordID <> 0 Then
                intRecordTypeID = 2
                AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> An Incident # Was Found: " & intRecordID.ToString)
            Else
                AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> No Valid Record Types Detected Within The Subject Field")
            End If

        End If

    End Sub

    Public Function Check_SubjectForRecordAction(ByVal strSubject As String) As Integer
        '--------------------------------------------------------------------------------------
        ' In this function we check the subject line of the email. We will scan the
        ' subject for a string starting with "[Action #".
        ' If it is present and a valid number follows the "[Action #", the action
        ' number is returned, otherwise -99 is returned.
        '--------------------------------------------------------------------------------------
        Dim intStartPos As Int32
        Dim intPos As Int32
        Dim strValidation As String
        Dim strStartTag As String
        Dim strEndTag As String

        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Checking The Subject Field Of The Message For Record Action")
        strStartTag = "[Action #"
        strEndTag = "]"

        ' Initialise To Show No Record Action
        Check_SubjectForRecordAction = -99

        strValidation = ""

        ' Find the position of the strStartTag with-in the message subject
        intStartPos = InStr(strSubject, strStartTag, CompareMethod.Text)

        Try
            If intStartPos <> 0 Then
                ' An action has been mentioned
                For intPos = intStartPos + Len(strStartTag) To Len(strSubject)

                    If Mid(strSubject, intPos, 1).ToUpper() <> strEndTag.ToUpper Then
                        If IsNumeric(Mid(strSubject, intPos, 1)) Then
                            strValidation = strValidation & Mid(strSubject, intPos, 1)
                        End If
                    Else
                        ' We've reached the end of the action string, now check if
                        ' the intermediate value (action number) is valid
                        If IsNumeric(strValidation) Then
                            Check_SubjectForRecordAction = CType(strValidation, Integer)
                        End If
                        ' If the endtag is found then simply leave the for Loop.
                        Exit For
                    End If
                Next
            End If
        Catch objException As Exception
            AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Check_SubjectForRecordAction - Error when processing subject " & objException.Source & " - " & objException.Message)
        End Try

        If Check_SubjectForRecordAction <> -99 Then
            AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> The Record Action ID Is " & CType(Check_SubjectForRecordAction, String))
        Else
            AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Record Action Update Was Not Detected")
        End If

    End Function

    Public Function Process_Attachments(ByVal objMail As Quiksoft.EasyMail.Parse.EmailMessage, ByVal intSiteID As Integer, ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer, ByVal intActionCount As Integer, ByVal strUpdateGUID As String, ByVal strTempAttFolder As String) As Integer
        '------------------------------------------------------------------------------------------------------
        ' In this function we will extract all the attachments in an email. After extracting
        ' the attachments we will save them to the temporary folder.
        ' After saving an attachment we will read it into an array of bytes and
        ' add it to the database.
        Dim objAttachment As Quiksoft.EasyMail.Parse.Attachment
        Dim lngFileLen As Long
        Dim AttachArray As Array
        Dim tempAtt As String
        Dim strTempFilename As String
        Dim i As Integer
        Dim objFile As IO.FileStream
        Dim objReader As IO.BinaryReader
        Dim objException As Exception
        Dim intAttachIndex As Integer
        Dim blnError As Boolean

        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Checking for email attachments")

        blnError = False

        ' Process the attachment, now we need to exract the list of attachments
        ' a message can contain multiple attachments.

        If objMail.Attachments.Count > 0 Then

            For i = 1 To objMail.Attachments.Count
                AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Process attachment number " & i.ToString)

                intAttachIndex = i
                objAttachment = objMail.Attachments.Item(i - 1)

                Try
                    ' Generating the Attachment file name
                    strTempFilename = Correct_Filename(objAttachment.Filename)
                    If strTempFilename = "" Then
                        strTempFilename = "Msg_" & intRecordID & "_Att_" & i & ".txt"
                    End If

                    tempAtt = strTempAttFolder & "OHS" & Trim(intRecordID.ToString) & "_" & Trim(intRecordTypeID.ToString) & "_" & intAttachIndex.ToString & "_" & strTempFilename
                    AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Generated attachment file path " & tempAtt)
                    'Save the Attachment to Disk
                    objAttachment.Save(tempAtt, True, True)

                    ' Read the saved file back as binary data
                    objFile = New IO.FileStream(tempAtt, IO.FileMode.Open, IO.FileAccess.Read)
                    objReader = New IO.BinaryReader(objFile)

                    AttachArray = objReader.ReadBytes(objFile.Length)

                    lngFileLen = objFile.Length
                    objReader.Close()

                    ' Add the attachment to the database
                    Add_Attachment(intSiteID, strTempFilename, lngFileLen, AttachArray, intRecordID, intRecordTypeID, intActionCount, strUpdateGUID, intAttachIndex)

                    While System.IO.File.Exists(tempAtt)
                        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> File " & tempAtt & " still exists")
                        System.IO.File.Delete(tempAtt)
                    End While
                    AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Temporary file has been deleted")
                Catch objException
                    AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Process_Attachments Failed: " & objException.Source & " - " & objException.Message)
                    blnError = True
                End Try
            Next
        End If

        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Finished checking attachments")

        Return i
    End Function

    Public Function Add_Attachment(ByVal intSiteID, ByVal strFilename, ByVal intFileLen, ByVal bytearray, ByVal intRecordID, ByVal intRecordTypeID, ByVal intActionCount, ByVal strUpdateGUID, ByVal intSeqNum) As Integer
        '------------------------------------------------------------------
        ' Inserts the attachment and its parameters into tbl_RecordAuditAttach.
        '------------------------------------------------------------------
        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Proceed to add the attachment")


        Dim strSQLStatement As String
        Dim strSQLHead As String
        Dim strSQLTail As String
        Dim intSysReplication As Integer
        Dim intResult As Integer

        intSysReplication = 2 ^ intSiteID

        Dim objParameters(9) As SqlClient.SqlParameter

        'Set up Parameters
        objParameters(0) = New SqlClient.SqlParameter("@ParentID", SqlDbType.Int, 4, "ParentID")
        objParameters(0).Value = intRecordID
        objParameters(1) = New SqlClient.SqlParameter("@ParentTypeID", SqlDbType.Int, 4, "ParentTypeID")
        objParameters(1).Value = intRecordTypeID
        objParameters(2) = New SqlClient.SqlParameter("@ActionCount", SqlDbType.Int, 4, "ActionCount")
        objParameters(2).Value = intActionCount
        objParameters(3) = New SqlClient.SqlParameter("@SeqNum", SqlDbType.Int, 4, "SeqNum")
        objParameters(3).Value = intSeqNum
        objParameters(4) = New SqlClient.SqlParameter("@Filename", SqlDbType.NVarChar, 250, "Filename")
        objParameters(4).Value = strFilename
        objParameters(5) = New SqlClient.SqlParameter("@FileSize", SqlDbType.Int, 4, "FileSize")
        objParameters(5).Value = intFileLen
        objParameters(6) = New SqlClient.SqlParameter("@FileObject", SqlDbType.Image, 2147483647, "FileObject")
        objParameters(6).Value = bytearray
        objParameters(7) = New SqlClient.SqlParameter("@UpdateGUID", SqlDbType.UniqueIdentifier, 16, "UpdateGUID")
        If strUpdateGUID = "" Then
            objParameters(7).Value = System.DBNull.Value
        Else
            objParameters(7).Value = New System.Guid(CStr(strUpdateGUID))
        End If
        objParameters(8) = New SqlClient.SqlParameter("@SiteID", SqlDbType.Int, 4, "SiteID")
        objParameters(8).Value = intSiteID
        objParameters(9) = New SqlClient.SqlParameter("@SysReplication", SqlDbType.Int, 4, "SysReplication")
        objParameters(9).Value = intSysReplication

        'Set up the SQL Statement
        strSQLHead = "(ParentID, ParentTypeID, ActionCount, SeqNum, Filename, FileSize, FileObject, UpdateGUID, SiteID, SysReplication)"
        strSQLTail = "(@ParentID, @ParentTypeID, @ActionCount, @SeqNum, @Filename, @FileSize, @FileObject, @UpdateGUID, @SiteID, @SysReplication)"

        strSQLStatement = "Insert Into" & _
                        " tbl_RecordAuditAttach " & _
                        strSQLHead & " Values " & strSQLTail

        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Finished adding the attachment")
        intResult = Microsoft.ApplicationBlocks.Data.SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQLStatement, objParameters)

    End Function

    Public Function GUIDGen() As String
        '---------------------------------------------------------------------------------------
        ' Procedure     - Generate GUID
        ' Parameters    - None
        ' Return        - Newly Generated GUID as a string, Nothing on failure
        '
        ' Dependencies  - Requires Ref to ADO.Net and the Data Access Application Block
        '               - Requires SP: sp_guidgen1
        '
        ' Error Handler - If any errors occur then the code will log the error.
        '---------------------------------------------------------------------------------------

        Dim strSQLTask As String
        Dim strNewID As String
        Dim objParameter As SqlClient.SqlParameter

        strSQLTask = "sp_guidgen1"
        Try
            objParameter = New SqlClient.SqlParameter()
            objParameter.DbType = DbType.Guid
            objParameter.ParameterName = "@myid"
            objParameter.Direction = ParameterDirection.Output
            Microsoft.ApplicationBlocks.Data.SqlHelper.ExecuteNonQuery(strConnect, CommandType.StoredProcedure, strSQLTask, objParameter)

            strNewID = objParameter.Value.ToString
            Return (strNewID)
        Catch objException As Exception
            AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Failed to generate GUID: " & objException.Source & " - " & objException.Message)
        End Try

    End Function

    Public Function UpdateDTStamp(ByVal intServiceID As Integer) As Integer
        '------------------------------------------------------------------
        ' Here we will update the Date / Time Stamp for Active Service
        ' 
        '------------------------------------------------------------------
        Dim objException As Exception
        Dim intResult As Integer
        Dim strSql As String

        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> About To update Date / Time Stamp For Service ID: " & intServiceID.ToString)
        intResult = 0

        Select Case intServiceID
            Case 1
                strSql = "UPDATE tbl_ServiceState " & _
                        "SET MelleRio = " & "'" & Now.ToString("yyyy/MM/dd hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "' " & _
                        "WHERE RecID = 1"
            Case 2
                strSql = "UPDATE tbl_ServiceState " & _
                        "SET ValreRa = " & "'" & Now.ToString("yyyy/MM/dd hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "' " & _
                        "WHERE RecID = 1"
        End Select

        If strSql <> "" Then
            Try
                intResult = Microsoft.ApplicationBlocks.Data.SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSql)
            Catch objException
                AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Failed to update Service Date/Time Stamp: " & objException.Source & " - " & objException.Message)
            End Try

        End If

        Return intResult
    End Function

    Public Function Process_RecordActionXML(ByVal strBody As String, ByRef oRecordActionDetails1 As RecordActionDetails) As Boolean
        '--------------------------------------------------------------------------------------
        ' Reads the raw xml within the ActionUpdate tags of the body. If the XML string
        ' is not found, the function returns False. Values that are not found or not
        ' numeric are set to -99 (or empty) and are not applied. Otherwise, the action
        ' details are assigned the value found in the corresponding xml node.
        '--------------------------------------------------------------------------------------
        Dim blnParse As Boolean
        Dim xmlData As New System.Xml.XmlDocument
        Dim objFormat As New DateFormat
        Dim intStatusID As Integer
        Dim intPercent As Integer
        Dim intRiskID As Integer
        Dim strNotes As String
        Dim strResolution As String
        Dim strTempXML As String

        blnParse = True

        intStatusID = -99
        intPercent = -99
        intRiskID = -99
        strNotes = ""
        strResolution = ""

        objFormat.Region = intRegionID

        Try
            Dim intStartTagPos As Integer
            Dim intEndTagPos As Integer

            intStartTagPos = InStr(strBody, "<ActionUpdate>", CompareMethod.Text)
            intEndTagPos = InStr(strBody, "</ActionUpdate>", CompareMethod.Text)

            strTempXML = ""
            If intStartTagPos <> 0 And intEndTagPos <> 0 Then
                ' Retrieve the XML
                strTempXML = Mid(strBody, intStartTagPos, intEndTagPos + 15 - intStartTagPos)
            End If

            If strTempXML <> "" Then
                ' Load the XML into the DOM, without resolving external entities
                xmlData.XmlResolver = Nothing
                xmlData.LoadXml(strTempXML)

                ' Get Action Update Details
                Try
                    If IsNumeric(xmlData.GetElementsByTagName("StatusID").Item(0).InnerText) Then
                        intStatusID = CType(xmlData.GetElementsByTagName("StatusID").Item(0).InnerText, Integer)
                    End If
                Catch
                    intStatusID = -99
                End Try

                Try
                    If IsNumeric(xmlData.GetElementsByTagName("PercentComplete").Item(0).InnerText) Then
                        intPercent = CType(xmlData.GetElementsByTagName("PercentComplete").Item(0).InnerText, Integer)
                    End If
                Catch
                    intPercent = -99
                End Try

                Try
                    If IsNumeric(xmlData.GetElementsByTagName("RiskID").Item(0).InnerText) Then
                        intRiskID = CType(xmlData.GetElementsByTagName("RiskID").Item(0).InnerText, Integer)
                    End If
                Catch
                    intRiskID = -99
                End Try
                Try
                    strNotes = xmlData.GetElementsByTagName("Notes").Item(0).InnerText
                Catch
                    strNotes = ""
                End Try
                Try
                    strResolution = xmlData.GetElementsByTagName("Resolution").Item(0).InnerText
                Catch
                    strResolution = ""
                End Try
            Else
                ' We were unable to extract an update XML string

                blnParse = False
            End If

        Catch objException As Exception
            blnParse = False
            AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Error Processing Record Action XML: " _
                                       & objException.Source & " - " & objException.Message)
        End Try

        ' Update variables in object based on action details sent in email
        If blnParse = True Then
            If intStatusID <> -99 Then
                ' Update the status id
                oRecordActionDetails1.ActionStatusID = intStatusID
            End If

            If intPercent <> -99 Then
                ' Update the percentage complete amount
                oRecordActionDetails1.PercentComplete = intPercent
            End If

            If intRiskID <> -99 Then
                ' Update the risk id
                oRecordActionDetails1.RiskID = intRiskID
            End If

            If strNotes <> "" Then
                ' Update the notes
                If blnAppendAction Then
                    oRecordActionDetails1.Notes = objFormat.DisplayFormat(Now) & ": " & strNotes & vbCrLf & vbCrLf & oRecordActionDetails1.Notes
                Else
                    oRecordActionDetails1.Notes = strNotes
                End If
            End If

            If strResolution <> "" Then
                ' Update the resolution
                If blnAppendAction Then
                    oRecordActionDetails1.Resolution = objFormat.DisplayFormat(Now) & ": " & strResolution & vbCrLf & vbCrLf & oRecordActionDetails1.Resolution
                Else
                    oRecordActionDetails1.Resolution = strResolution
                End If
            End If
        End If

        Process_RecordActionXML = blnParse
    End Function

    Public Function Get_POP3Accounts() As DataSet
        '-------------------------------------------------------------------------------
        ' Returns a DataSet populated with all the active POP3 Accounts
        '-------------------------------------------------------------------------------
        Dim strSQL As String
        Dim objDataSet As New DataSet

        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Get_POP3Accounts - Loading POP3 Accounts")

        ' Set the SQL for the command
        AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Populating the POP3 Accounts dataset")

        Try
            strSQL = "SELECT POP3ID, POP3Server, POP3Profile, POP3Password FROM tbl_POP3 WHERE Status = 1 ORDER BY POP3ID"
            objDataSet = Microsoft.ApplicationBlocks.Data.SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)
        Catch objException As Exception
            AlreRen.Logging.WriteToLogFile(strDebugLogFileName, Now & ">> Failed to load POP3 Accounts DataSet: " & objException.Source & " - " & objException.Message)
        End Try

        Return objDataSet

    End Function

End Class
