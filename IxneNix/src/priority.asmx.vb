Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data

''' <summary>
''' Returns the priority choices and calculated due dates for a record type as XML.
''' </summary>
<WebService(Namespace:="http://alreren.com/webservices/")> _
Public Class PriorityService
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
        components = New System.ComponentModel.Container
    End Sub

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

	Private strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
	Public oDateFormat As New DateFormat
	
	''' <summary>
	''' strLoggedDate must be accepted by CDate under the server culture, or the call throws. The
	''' due date element is empty when the record type's hours or the priority's minutes are null or
	''' have no row.
	''' </summary>
	<WebMethod()> Public Function Priority(ByVal intReqPriority As Integer, ByVal intRecordTypeID As Integer, ByVal strLoggedDate As String) As XmlDocument
		Dim doc As New XmlDocument
		Dim strXML As String
		Dim intPriority As Integer = 0
		Dim strDueDate As String = ""
		
		intPriority = intReqPriority
		
		strDueDate = CalcDueDate(intRecordTypeID, intPriority, CDate(strLoggedDate))
		
		strXML = "<prioritydata><priority>" & intPriority.ToString() & "</priority><duedate>" & strDueDate & "</duedate></prioritydata>"
		doc.LoadXml(strXML)	
		
		Return doc
	End Function

	''' <summary>
	''' Produces one listdata element per tbl_Priority row. The text is the id followed by this
	''' record type's label, or the id alone when no label row exists.
	''' </summary>
	<WebMethod()> Public Function PriorityList(ByVal intRecordTypeID As Integer) As XmlDocument
		Dim doc As New XmlDocument
		Dim strXML As String
		'Get a datareader for the currently available priorities
		Dim strSQL As String = "SELECT tbl_Priority.PriorityID, " & _
				"(Select tbl_RecordTypeDueDates.DisplayLabel From tbl_RecordTypeDueDates Where RecordTypeID = " & intRecordTypeID.ToString() & " And PriorityID = tbl_Priority.PriorityID) AS DisplayLabel " & _
				"From tbl_Priority Order By tbl_Priority.PriorityID"
		Dim drPriority As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
		'Now run through the field data
		strXML = ""
		While drPriority.Read()
			Dim strDataValue As String = ""
			Dim strDataText As String = ""
			If Not IsDBNull(drPriority("PriorityID")) Then
				strDataValue = CStr(drPriority("PriorityID"))
			End If
			If Not IsDBNull(drPriority("DisplayLabel")) Then
				strDataText = strDataValue & " " & System.Security.SecurityElement.Escape(CStr(drPriority("DisplayLabel")))
			Else
				strDataText = strDataValue
			End If
			' strDataText is never empty when strDataValue is set, so only rows with a null
			' PriorityID are dropped.
			If strDataValue <> "" And strDataText <> "" Then
				
				strXML = strXML & "<listdata><text>" & strDataText & "</text><value>" & strDataValue & "</value></listdata>"
			End If
		End While
		drPriority.Close()
		drPriority = Nothing
		strXML = "<prioritylist>" & strXML & "</prioritylist>"
		doc.LoadXml(strXML)	
		
		Return doc
	End Function

	''' <summary>
	''' In business mode, NumMins is counted in working minutes from the logged time, across
	''' weekdays only. In absolute mode, NumMins is added as clock minutes and the result is moved
	''' off weekends when OnlyWeekdays is set. Returns an empty string when any required value is
	''' null or missing.
	''' </summary>
	Private Function CalcDueDate(ByVal intRecordTypeID As Integer, ByVal intPriority As Integer, ByVal datLoggedDate As Date) As String
		Dim strDueDate As String = ""
		' -1 marks a value that was null or never read. intHoursStartInMins and intEndInMins hold
		' the hour columns, and intDueDateInHours holds NumMins as minutes.
		Dim intHoursStartInMins As Integer = -1
		Dim intStartMin As Integer = -1
		Dim intEndInMins As Integer = -1
		Dim intEndMin As Integer = -1
		Dim bOnlyWeekdays As Boolean = False
		Dim intDueDateInHours As Integer = -1
		Dim bAbsoluteHours As Boolean = False
		Dim strSQL As String
		
		strSQL = "SELECT StartHour, StartMin, EndHour, EndMin, OnlyWeekdays " & _
				"FROM tbl_RecordTypes " & _
				"WHERE RecordTypeID = " & intRecordTypeID.ToString()
				

		Dim drDueDateInfo As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
		' This should ONLY return one record
		' And it should always contain SOMETHING
		If drDueDateInfo.Read() Then
			If Not IsDBNull(drDueDateInfo("StartHour")) Then
				intHoursStartInMins = CInt(drDueDateInfo("StartHour"))
			End If
			If Not IsDBNull(drDueDateInfo("StartMin")) Then
				intStartMin = CInt(drDueDateInfo("StartMin"))
			End If
			If Not IsDBNull(drDueDateInfo("EndHour")) Then
				intEndInMins = CInt(drDueDateInfo("EndHour"))
			End If
			If Not IsDBNull(drDueDateInfo("EndMin")) Then
				intEndMin = CInt(drDueDateInfo("EndMin"))
			End If
			If Not IsDBNull(drDueDateInfo("OnlyWeekdays")) Then
				bOnlyWeekdays = CBool(drDueDateInfo("OnlyWeekdays"))
			End If
			

		End If		
		drDueDateInfo.Close()
		
		If intHoursStartInMins <> -1 And intStartMin <> -1 And intEndInMins <> -1 And intEndMin <> -1 Then
			strSQL = "SELECT NumMins, AbsoluteMins " & _
					"FROM tbl_RecordTypeDueDates " & _
					"WHERE PriorityID = " & intPriority.ToString() & " AND RecordTypeID = " & intRecordTypeID.ToString()

			drDueDateInfo = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
			' This should ONLY return one record
			' And it should always contain SOMETHING
			If drDueDateInfo.Read() Then
				If Not IsDBNull(drDueDateInfo("NumMins")) Then
					intDueDateInHours = CInt(drDueDateInfo("NumMins"))
				End If
				If Not IsDBNull(drDueDateInfo("AbsoluteMins")) Then
					bAbsoluteHours = CBool(drDueDateInfo("AbsoluteMins"))
				End If
			End If	
			drDueDateInfo.Close()

			If intDueDateInHours <> -1 Then
			' Now try to figure out the real duedate based on Hours per day, excluding weekends, etc
				Dim startInMins As Integer
				Dim endInMins As Integer
				Dim totalMins As Integer
				Dim HoursAvailPerDay As Integer
				Dim totalHours As Integer = intDueDateInHours
				Dim hourDD As Integer
				Dim nDays As Integer
				Dim bDone As Boolean	'Used for boolen loops
				Dim dNewDate As Date	' holds the updated due date			
				Dim intDay As Integer
				Dim logtimeinMins As Integer
				Dim intDueMins As Integer
	
				If Not bAbsoluteHours Then
					' All values here are minutes since midnight. With StartHour 9, StartMin 0,
					' EndHour 18 and EndMin 0, the start is 540, the end is 1080, and
					' HoursAvailPerDay is 540 minutes.
					startInMins = intHoursStartInMins * 60 + intStartMin ' Will be 9am
					endInMins = intEndInMins * 60 + intEndMin ' Will be 6pm 
					HoursAvailPerDay = endInMins - startInMins ' Will be 9 hours
					intDay = Weekday(datLoggedDate)

					hourDD = intDay
					' Check to see if a due date has been determined
					If totalHours > 0 Then
						'Cases: 1. In Hours,
						'		2. Before Hours - roll over
						'		3. After hours
						'Transform start and time into minute values
						Dim HoursDDTaken As Integer = 0
						' Only a weekday log strictly inside business hours uses up part of today.
						' Weekend, early and late logs leave HoursDDTaken at 0 and roll fully into
						' later days.
						If intDay >= 2 And intDay <= 6 Then ' 2=Monday, 3=Tuesday, ...
						' It is a start day, check the logged time
							Dim bSkipWeekend As Boolean = False
							Dim CurrHour As Integer, CurrMin As Integer
							' Current hour
							CurrHour = datLoggedDate.Hour
							' Current min
							CurrMin = datLoggedDate.Minute
							logtimeinMins = 0

							' The result always equals Hour * 60 + Minute. For example, 13:30
							' gives 60 + 30 + 720 = 810.
							If CurrHour > 12 Then
								CurrHour -= 12
								logtimeinMins += (12 * 60)
							End If
							logtimeinMins += (CurrHour * 60) + CurrMin
							
							
							' We have requirements for 9-6 business day
							' And we have collected the current time
							' Now, we must ensure that the current time is between
							If logtimeinMins > startInMins And logtimeinMins < endInMins Then
								' Say it's 1pm, starting at 9, ending at 6
								HoursDDTaken = endInMins - logtimeinMins
							End If
						End If
						' Calculate how much time remains in this business day for the due date
						totalMins = totalHours - HoursDDTaken
						' This is reached only for an in-hours log whose NumMins fits before
						' closing. The due time is the logged time plus NumMins on the same day.
						' Example: log 810, end 1080, NumMins 120 gives taken 270, remaining -150,
						' due 930, shown as 03:30:00 PM.
						If totalMins <= 0 Then
							' CASE: 3 - After closing time when the request comes in
							' possibly rollover to the next day
							intDueMins = logtimeinMins + totalHours
							strDueDate = datLoggedDate.Year() & "-" & datLoggedDate.Month().ToString("00") & "-" & datLoggedDate.Day.ToString("00") & " " & MinsToTime(intDueMins)
						End If
						' Each pass advances one calendar day and takes a full business day only
						' on weekdays. On the last day, totalMins is restored to the minutes used
						' that day. Example: Monday log 810, NumMins 600, 540 per day gives a
						' remaining 330 that fits Tuesday, so the due time is 540 + 330 = 870,
						' shown as 02:30:00 PM.
						If totalMins > 0 Then
							' CASE: 1&2 - In hours when the request comes in
							bDone = False
							nDays = 0
							' totalMins contains the remaining time still available for todays long day						
							Do
								intDay = intDay + 1
								nDays += 1
								If intDay = 8 Then ' 1=Sunday, 2=Monday, ...
									intDay = 1
								End If
								
								If intDay >= 2 And intDay <= 6 Then
									totalMins -= HoursAvailPerDay
									If totalMins <= 0 Then
										' We have finished with the last day
										totalMins += HoursAvailPerDay
										bDone = True
									End If
								End If
							Loop Until bDone = True
							intDueMins = startInMins + totalMins
							' nDays counts weekend days too, so the date lands on the actual
							' calendar day.
							dNewDate = DateAdd("d", nDays, datLoggedDate)
							
							strDueDate = dNewDate.Year() & "-" & dNewDate.Month.ToString("00") & "-" & dNewDate.Day.ToString("00") & " " & MinsToTime(intDueMins)
						End If
					End If
				Else
					
					' ABSOLUTE DUE DATES
					'=========================================================================
					' Calculate the resulting date

					dNewDate = DateAdd(DateInterval.Minute, intDueDateInHours, datLoggedDate)

					' Now that we have identified the initial due date
					' we must check to see if that day is a weekend or not
					If bOnlyWeekdays = True Then
						' Each weekend day pushes the date forward a whole day and keeps the time
						' of day. A Saturday 10:00 result becomes Monday 10:00.
						bDone = False
						Do
							'Now check to see if the day is valid if it is weekdays only
							intDay = Weekday(dNewDate)
							If intDay >= 2 And intDay <= 6 Then ' 2=Monday, 3=Tuesday, ...
								bDone = True
							Else
								' Not a weekday, so we must add another days
								dNewDate = DateAdd("d", 1, dNewDate)
							End If
						Loop Until bDone = True
					End If

					strDueDate = Format(dNewDate, "yyyy-MM-dd HH:mm:ss")
				End If   ' ABSOLUTE DUE DATES
				
				' The string is reformatted for the configured Region only when IsDate accepts it.
				' Otherwise it is returned as built.
				oDateFormat.Region = CInt(System.Configuration.ConfigurationSettings.AppSettings("Region"))
				If IsDate(strDueDate) Then
					strDueDate = oDateFormat.DisplayFormat(CDate(strDueDate))
				End If
			End If
		End If
		drDueDateInfo = Nothing
		
		CalcDueDate = strDueDate
			
	End Function
	
	''' <summary>
	''' Converts minutes since midnight to "hh:mm:00 AM/PM". 0 gives "00:00:00 AM", 720 gives
	''' "12:00:00 PM", and 810 gives "01:30:00 PM".
	''' </summary>
	Private Function MinsToTime(ByVal intNumMins As Integer) As String
		Dim hrs As Integer = 0
		Dim mins As Integer = 0
		Dim secs As Integer = 0
		hrs = Int(intNumMins / 60)
		mins = intNumMins - (hrs * 60)
		
		Dim strSuffix As String
		If hrs >= 12 Then
			strSuffix = "PM"
			If hrs > 12 Then
				hrs -= 12
			End If
		Else
			strSuffix = "AM"
		End If
		Return hrs.ToString("00") & ":" & mins.ToString("00") & ":00 " & strSuffix
		
	End Function

End Class
