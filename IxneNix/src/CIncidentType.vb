' Loads and saves one detail row per incident, for three incident-type tables, with each class
' mapping its table's columns onto private fields exposed as properties. A caller sets
' ConnectionString and the IncidentTypeID and IncidentID key. It then calls Get_Details to fill
' the other fields from the row with that key, or sets the fields and calls Set_Details.
' Set_Details counts the matching rows, then issues an INSERT when there are none or an UPDATE
' otherwise. Both functions return True only when the database reports a row read or affected, and
' Set_Details stores 2 raised to the SiteID as SysReplication rather than the SysReplication
' property's value.
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports CustomItemHandler.CItemHandler

''' <summary>
''' Holds the environmental-damage detail for one incident; the two key fields choose the row, and
''' every other field is filled by Get_Details or written by Set_Details.
''' </summary>
Public Class IncidentTypeEnvironmentalDamage
#Region "Declarations"
  ''' <summary>
  ''' Handed to every SqlHelper call as it stands, so it must hold a usable connection string before
  ''' Get_Details or Set_Details runs.
  ''' </summary>
  Private _strConnectionString As String
  ''' <summary>
  ''' With the incident ID this forms the key in every WHERE clause; both go into the SQL text as
  ''' plain numbers, and neither function ever changes them.
  ''' </summary>
  Private _intIncidentTypeID As Integer
  Private _intIncidentID As Integer
  ''' <summary>
  ''' Besides being stored, this drives the replication value, since Set_Details writes 2 to the
  ''' power of this number.
  ''' </summary>
  Private _intSiteID As Integer
  Private _intLoggedByID As Integer
  Private _intUpdatedByID As Integer
  ''' <summary>
  ''' Get_Details fills this from the stored column, but Set_Details never reads it and computes its
  ''' own value from the site ID.
  ''' </summary>
  Private _intSysReplication As Integer

  ' tbl_IncidentType_EnvironmentalDamage
  Private _strNotes As String
  ''' <summary>
  ''' Get_Details sets both dates from the row; Set_Details ignores them and stamps the local clock
  ''' instead.
  ''' </summary>
  Private _datDateEntered As Date
  Private _datLastUpdated As Date
#End Region

#Region "Public Properties"

  Public Property ConnectionString() As String
    Get
      Return _strConnectionString
    End Get
    Set(ByVal Value As String)
      _strConnectionString = Value
    End Set
  End Property
  Public Property IncidentTypeID() As Integer
    Get
      Return _intIncidentTypeID
    End Get
    Set(ByVal Value As Integer)
      _intIncidentTypeID = Value
    End Set
  End Property
  Public Property IncidentID() As Integer
    Get
      Return _intIncidentID
    End Get
    Set(ByVal Value As Integer)
      _intIncidentID = Value
    End Set
  End Property
  Public Property SiteID() As Integer
    Get
      Return _intSiteID
    End Get
    Set(ByVal Value As Integer)
      _intSiteID = Value
    End Set
  End Property
  Public Property LoggedByID() As Integer
    Get
      Return _intLoggedByID
    End Get
    Set(ByVal Value As Integer)
      _intLoggedByID = Value
    End Set
  End Property
  Public Property UpdatedByID() As Integer
    Get
      Return _intUpdatedByID
    End Get
    Set(ByVal Value As Integer)
      _intUpdatedByID = Value
    End Set
  End Property
  Public Property SysReplication() As Integer
    Get
      Return _intSysReplication
    End Get
    Set(ByVal Value As Integer)
      _intSysReplication = Value
    End Set
  End Property

  ''' <summary>
  ''' After a successful Get_Details this is never Nothing, and a Nothing set by a caller is saved
  ''' as an empty string.
  ''' </summary>
  Public Property Notes() As String
    Get
      Return _strNotes
    End Get
    Set(ByVal Value As String)
      _strNotes = Value
    End Set
  End Property
  Public Property DateEntered() As Date
    Get
      Return _datDateEntered
    End Get
    Set(ByVal Value As Date)
      _datDateEntered = Value
    End Set
  End Property
  Public Property LastUpdated() As Date
    Get
      Return _datLastUpdated
    End Get
    Set(ByVal Value As Date)
      _datLastUpdated = Value
    End Set
  End Property
#End Region

#Region "Public Functions"
  ''' <summary>
  ''' Reads the row for the current key and copies its columns into the fields, returning True when
  ''' a row was found; with no match every field keeps its earlier value and False comes back.
  ''' </summary>
  Public Function Get_Details() As Boolean
    Dim blnOK As Boolean = False
    Dim strSQL As String
    Dim sdtr As SqlDataReader

    ' populate from  tbl_IncidentType_EnvironmentalDamage
    strSQL = "SELECT SiteID, DateEntered, LastUpdated, LoggedByID, UpdatedByID, Notes, SysReplication " & _
             "FROM tbl_IncidentType_EnvironmentalDamage " & _
             "WHERE IncidentTypeID = " & _intIncidentTypeID.ToString & " " & _
             "AND IncidentID = " & _intIncidentID.ToString
    sdtr = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)
    ' Only the first row is read, so if the key were stored twice, any extra rows would be
    ' ignored.
    If sdtr.Read() Then
      blnOK = True
      ' Each nullable integer column becomes 0 when NULL, so a stored zero and a NULL look the
      ' same afterwards.
      If IsDBNull(sdtr("SiteID")) = False Then
        _intSiteID = CType(sdtr("SiteID"), Integer)
      Else
        _intSiteID = 0
      End If
      If IsDBNull(sdtr("LoggedByID")) = False Then
        _intLoggedByID = CType(sdtr("LoggedByID"), Integer)
      Else
        _intLoggedByID = 0
      End If
      If IsDBNull(sdtr("UpdatedByID")) = False Then
        _intUpdatedByID = CType(sdtr("UpdatedByID"), Integer)
      Else
        _intUpdatedByID = 0
      End If
      If IsDBNull(sdtr("SysReplication")) = False Then
        _intSysReplication = CType(sdtr("SysReplication"), Integer)
      Else
        _intSysReplication = 0
      End If
      If IsDBNull(sdtr("DateEntered")) = False Then
        _datDateEntered = CType(sdtr("DateEntered"), Date)
      Else
        ' A NULL date leaves the field at the default Date value, Date.MinValue, which is what
        ' callers see for a missing date.
        _datDateEntered = CType(Nothing, Date)
      End If
      If IsDBNull(sdtr("LastUpdated")) = False Then
        _datLastUpdated = CType(sdtr("LastUpdated"), Date)
      Else
        _datLastUpdated = CType(Nothing, Date)
      End If
      ' Concatenating onto an empty string turns a NULL Notes column into an empty string instead
      ' of failing on conversion.
      _strNotes = "" & sdtr("Notes")
    End If
    ' The reader is closed on both the found and the not-found path before the result is returned.
    sdtr.Close()
    sdtr = Nothing

    Return blnOK

  End Function


  ''' <summary>
  ''' Saves the fields for the current key in two steps: a count query picks INSERT or UPDATE, then
  ''' one statement writes the row, and True comes back when at least one row was affected.
  ''' </summary>
  Public Function Set_Details() As Boolean
    Dim blnOK As Boolean = False
    Dim blnNewRecord As Boolean = True
    Dim intNumRec As Integer
    ' Example: SiteID 3 gives 2^3 = 8 and SiteID 0 gives 1; a site ID of 31 or more produces a
    ' Double beyond Integer range, so CType raises OverflowException, and negative IDs give
    ' fractions that round to 0.
    Dim intSysReplication As Integer = CType(Math.Pow(2, _intSiteID), Integer)
    Dim strSQL, strFields, strValues As String
    Dim intRecsAffected As Integer
    Dim sdtr As SqlDataReader

    ' save  tbl_IncidentType_EnvironmentalDamage
    strSQL = "SELECT COUNT(IncidentID) AS NumRec FROM tbl_IncidentType_EnvironmentalDamage " & _
             "WHERE IncidentTypeID = " & _intIncidentTypeID.ToString & " AND IncidentID = " & _intIncidentID.ToString
    ' The count and the later write are two separate SqlHelper calls, so the INSERT-or-UPDATE
    ' choice reflects the table as it stood at the count.
    sdtr = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)
    intNumRec = 0
    ' COUNT returns one row even when nothing matches, so Read normally succeeds; the 0 set just
    ' before covers a read that does not.
    If sdtr.Read() Then intNumRec = CType(sdtr("NumRec"), Integer)

    ' Any count above zero, including a key stored more than once, selects the UPDATE path, which
    ' then rewrites every matching row.
    If intNumRec <> 0 Then blnNewRecord = False
    sdtr.Close()
    sdtr = Nothing

    If blnNewRecord Then
      ' The INSERT writes all nine columns, taking both LoggedByID and UpdatedByID from the
      ' properties.
      strFields = "(IncidentTypeID, IncidentID, SiteID, SysReplication, DateEntered, LastUpdated, LoggedByID, UpdatedByID, Notes)"
      ' HH is a 24-hour clock, so 14:05:00 is written as 14:05:00 with no day-half designator.
      ' The time comes from this machine's clock, not the database server's. Now()
      ' is read twice, so DateEntered and LastUpdated can differ if a second boundary falls
      ' between the reads.
      strValues = "(" & _intIncidentTypeID.ToString & ", " & _intIncidentID.ToString & ", " & _intSiteID.ToString & ", " & intSysReplication.ToString & _
                  ", '" & Format(Now(), "yyyy/MM/dd HH:mm:ss") & "', '" & Format(Now(), "yyyy/MM/dd HH:mm:ss") & "', " & _
                  _intLoggedByID.ToString & ", " & _intUpdatedByID.ToString & _
                  ", @Notes )"
      strSQL = "INSERT INTO tbl_IncidentType_EnvironmentalDamage " & strFields & " VALUES " & strValues
    Else
      ' The UPDATE leaves SiteID, LoggedByID and DateEntered as stored, yet recomputes
      ' SysReplication from this object's SiteID, which can differ from the row's own SiteID if
      ' that property was never loaded.
      strSQL = "UPDATE tbl_IncidentType_EnvironmentalDamage Set " & _
               "SysReplication = " & intSysReplication.ToString & ", " & _
               "LastUpdated = '" & Format(Now(), "yyyy/MM/dd HH:mm:ss") & "', " & _
               "UpdatedByID = " & _intUpdatedByID.ToString & ", " & _
               "Notes = @Notes " & _
               "WHERE IncidentTypeID = " & _intIncidentTypeID.ToString & " AND IncidentID = " & _intIncidentID.ToString
    End If
    intRecsAffected = 0
    ' Notes travels as the @Notes parameter on both paths while every number is written into the
    ' SQL text; a Nothing Notes is sent as an empty string, so this method never sets the column
    ' to NULL.
    intRecsAffected = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQL, _
                                                New SqlParameter("@Notes", If(_strNotes, "")))
    ' False comes back when the statement touched no rows, for example an UPDATE whose row was
    ' removed after the count.
    If intRecsAffected > 0 Then blnOK = True

    Return blnOK

  End Function

#End Region

#Region "Private Functions"


#End Region

End Class

'======================================================================================================================
'======================================================================================================================
'======================================================================================================================
Public Class IncidentTypeEquipmentDamage
#Region "Declarations"
  ''' <summary>
  ''' Same fields and behaviour as the environmental-damage class, but every statement in this class
  ''' targets the equipment-damage table.
  ''' </summary>
  Private _strConnectionString As String
  Private _intIncidentTypeID As Integer
  Private _intIncidentID As Integer
  Private _intSiteID As Integer
  Private _intLoggedByID As Integer
  Private _intUpdatedByID As Integer
  ''' <summary>
  ''' Loaded by Get_Details for display only; Set_Details writes 2 to the power of the site ID in
  ''' its place.
  ''' </summary>
  Private _intSysReplication As Integer

  ' tbl_IncidentType_EquipmentDamage
  Private _strNotes As String
  ''' <summary>
  ''' Only Get_Details fills the two dates; saving uses the local clock rather than these values.
  ''' </summary>
  Private _datDateEntered As Date
  Private _datLastUpdated As Date
#End Region

#Region "Public Properties"

  Public Property ConnectionString() As String
    Get
      Return _strConnectionString
    End Get
    Set(ByVal Value As String)
      _strConnectionString = Value
    End Set
  End Property
  Public Property IncidentTypeID() As Integer
    Get
      Return _intIncidentTypeID
    End Get
    Set(ByVal Value As Integer)
      _intIncidentTypeID = Value
    End Set
  End Property
  Public Property IncidentID() As Integer
    Get
      Return _intIncidentID
    End Get
    Set(ByVal Value As Integer)
      _intIncidentID = Value
    End Set
  End Property
  Public Property SiteID() As Integer
    Get
      Return _intSiteID
    End Get
    Set(ByVal Value As Integer)
      _intSiteID = Value
    End Set
  End Property
  Public Property LoggedByID() As Integer
    Get
      Return _intLoggedByID
    End Get
    Set(ByVal Value As Integer)
      _intLoggedByID = Value
    End Set
  End Property
  Public Property UpdatedByID() As Integer
    Get
      Return _intUpdatedByID
    End Get
    Set(ByVal Value As Integer)
      _intUpdatedByID = Value
    End Set
  End Property
  Public Property SysReplication() As Integer
    Get
      Return _intSysReplication
    End Get
    Set(ByVal Value As Integer)
      _intSysReplication = Value
    End Set
  End Property

  Public Property Notes() As String
    Get
      Return _strNotes
    End Get
    Set(ByVal Value As String)
      _strNotes = Value
    End Set
  End Property
  Public Property DateEntered() As Date
    Get
      Return _datDateEntered
    End Get
    Set(ByVal Value As Date)
      _datDateEntered = Value
    End Set
  End Property
  Public Property LastUpdated() As Date
    Get
      Return _datLastUpdated
    End Get
    Set(ByVal Value As Date)
      _datLastUpdated = Value
    End Set
  End Property
#End Region

#Region "Public Functions"
  ''' <summary>
  ''' Reads the equipment-damage row for the key, returning True only when one exists; NULL integers
  ''' become 0 and NULL dates the default Date.
  ''' </summary>
  Public Function Get_Details() As Boolean
    Dim blnOK As Boolean = False
    Dim strSQL As String
    Dim sdtr As SqlDataReader

    ' populate from  tbl_IncidentType_EquipmentDamage
    strSQL = "SELECT SiteID, DateEntered, LastUpdated, LoggedByID, UpdatedByID, Notes, SysReplication " & _
             "FROM tbl_IncidentType_EquipmentDamage " & _
             "WHERE IncidentTypeID = " & _intIncidentTypeID.ToString & " " & _
             "AND IncidentID = " & _intIncidentID.ToString
    sdtr = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)
    If sdtr.Read() Then
      blnOK = True
      If IsDBNull(sdtr("SiteID")) = False Then
        _intSiteID = CType(sdtr("SiteID"), Integer)
      Else
        _intSiteID = 0
      End If
      If IsDBNull(sdtr("LoggedByID")) = False Then
        _intLoggedByID = CType(sdtr("LoggedByID"), Integer)
      Else
        _intLoggedByID = 0
      End If
      If IsDBNull(sdtr("UpdatedByID")) = False Then
        _intUpdatedByID = CType(sdtr("UpdatedByID"), Integer)
      Else
        _intUpdatedByID = 0
      End If
      If IsDBNull(sdtr("SysReplication")) = False Then
        _intSysReplication = CType(sdtr("SysReplication"), Integer)
      Else
        _intSysReplication = 0
      End If
      If IsDBNull(sdtr("DateEntered")) = False Then
        _datDateEntered = CType(sdtr("DateEntered"), Date)
      Else
        _datDateEntered = CType(Nothing, Date)
      End If
      If IsDBNull(sdtr("LastUpdated")) = False Then
        _datLastUpdated = CType(sdtr("LastUpdated"), Date)
      Else
        _datLastUpdated = CType(Nothing, Date)
      End If
      ' A NULL Notes column comes back as an empty string through the concatenation.
      _strNotes = "" & sdtr("Notes")
    End If
    sdtr.Close()
    sdtr = Nothing

    Return blnOK

  End Function


  ''' <summary>
  ''' Picks INSERT or UPDATE from a count of rows with the current key, then reports True when the
  ''' chosen statement affected a row.
  ''' </summary>
  Public Function Set_Details() As Boolean
    Dim blnOK As Boolean = False
    Dim blnNewRecord As Boolean = True
    Dim intNumRec As Integer
    ' Example: SiteID 5 gives 2^5 = 32 written as SysReplication on either path.
    Dim intSysReplication As Integer = CType(Math.Pow(2, _intSiteID), Integer)
    Dim strSQL, strFields, strValues As String
    Dim intRecsAffected As Integer
    Dim sdtr As SqlDataReader

    ' save  tbl_IncidentType_EquipmentDamage
    strSQL = "SELECT COUNT(IncidentID) AS NumRec FROM tbl_IncidentType_EquipmentDamage " & _
             "WHERE IncidentTypeID = " & _intIncidentTypeID.ToString & " AND IncidentID = " & _intIncidentID.ToString
    sdtr = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)
    intNumRec = 0
    ' The COUNT query yields a single row, so NumRec is read once; 0 stays when no row is
    ' returned.
    If sdtr.Read() Then intNumRec = CType(sdtr("NumRec"), Integer)

    If intNumRec <> 0 Then blnNewRecord = False
    sdtr.Close()
    sdtr = Nothing

    ' No matching row means an INSERT that also sets SiteID, LoggedByID and DateEntered, which the
    ' UPDATE path never touches.
    If blnNewRecord Then
      strFields = "(IncidentTypeID, IncidentID, SiteID, SysReplication, DateEntered, LastUpdated, LoggedByID, UpdatedByID, Notes)"
      ' The timestamps go into the statement as quoted literals in year/month/day order, leaving
      ' the server to convert them to the column type.
      strValues = "(" & _intIncidentTypeID.ToString & ", " & _intIncidentID.ToString & ", " & _intSiteID.ToString & ", " & intSysReplication.ToString & _
                  ", '" & Format(Now(), "yyyy/MM/dd HH:mm:ss") & "', '" & Format(Now(), "yyyy/MM/dd HH:mm:ss") & "', " & _
                  _intLoggedByID.ToString & ", " & _intUpdatedByID.ToString & _
                  ", @Notes )"
      strSQL = "INSERT INTO tbl_IncidentType_EquipmentDamage " & strFields & " VALUES " & strValues
    Else
      ' Only SysReplication, LastUpdated, UpdatedByID and Notes change here; the rest of the
      ' stored row stays as it was.
      strSQL = "UPDATE tbl_IncidentType_EquipmentDamage Set " & _
               "SysReplication = " & intSysReplication.ToString & ", " & _
               "LastUpdated = '" & Format(Now(), "yyyy/MM/dd HH:mm:ss") & "', " & _
               "UpdatedByID = " & _intUpdatedByID.ToString & ", " & _
               "Notes = @Notes " & _
               "WHERE IncidentTypeID = " & _intIncidentTypeID.ToString & " AND IncidentID = " & _intIncidentID.ToString
    End If
    intRecsAffected = 0
    ' @Notes is bound on both paths, and a Nothing value is replaced by an empty string before
    ' sending.
    intRecsAffected = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQL, _
                                                New SqlParameter("@Notes", If(_strNotes, "")))
    ' An UPDATE that matches no row returns 0 affected rows, so the function reports False.
    If intRecsAffected > 0 Then blnOK = True

    Return blnOK

  End Function

#End Region

#Region "Private Functions"

#End Region

End Class

'======================================================================================================================
'======================================================================================================================
'======================================================================================================================
Public Class IncidentTypeInjuryIllness
#Region "Declarations"
  ''' <summary>
  ''' Same pattern as the other two classes, extended with five lookup IDs and a second free-text
  ''' note, all stored in the injury-illness table.
  ''' </summary>
  Private _strConnectionString As String
  Private _intIncidentTypeID As Integer
  Private _intIncidentID As Integer
  Private _intSiteID As Integer
  Private _intLoggedByID As Integer
  Private _intUpdatedByID As Integer
  Private _intSysReplication As Integer

  ' tbl_IncidentType_InjuryIllness
  Private _intMedicalAttentionID As Integer
  Private _intNatureOfInjuryDiseaseID As Integer
  Private _intBodilyLocationID As Integer
  Private _intAgencyOfInjuryDiseaseID As Integer
  Private _intMechanismOfInjuryDiseaseID As Integer
  Private _strNotes As String
  ''' <summary>
  ''' Handled exactly like Notes: NULL reads as an empty string, and Nothing is saved as an empty
  ''' string.
  ''' </summary>
  Private _strAdditionalNotes As String
  Private _datDateEntered As Date
  Private _datLastUpdated As Date
#End Region

#Region "Public Properties"

  Public Property ConnectionString() As String
    Get
      Return _strConnectionString
    End Get
    Set(ByVal Value As String)
      _strConnectionString = Value
    End Set
  End Property
  Public Property IncidentTypeID() As Integer
    Get
      Return _intIncidentTypeID
    End Get
    Set(ByVal Value As Integer)
      _intIncidentTypeID = Value
    End Set
  End Property
  Public Property IncidentID() As Integer
    Get
      Return _intIncidentID
    End Get
    Set(ByVal Value As Integer)
      _intIncidentID = Value
    End Set
  End Property
  Public Property SiteID() As Integer
    Get
      Return _intSiteID
    End Get
    Set(ByVal Value As Integer)
      _intSiteID = Value
    End Set
  End Property
  Public Property MedicalAttentionID() As Integer
    Get
      Return _intMedicalAttentionID
    End Get
    Set(ByVal Value As Integer)
      _intMedicalAttentionID = Value
    End Set
  End Property
  Public Property NatureOfInjuryDiseaseID() As Integer
    Get
      Return _intNatureOfInjuryDiseaseID
    End Get
    Set(ByVal Value As Integer)
      _intNatureOfInjuryDiseaseID = Value
    End Set
  End Property
  Public Property BodilyLocationID() As Integer
    Get
      Return _intBodilyLocationID
    End Get
    Set(ByVal Value As Integer)
      _intBodilyLocationID = Value
    End Set
  End Property
  Public Property AgencyOfInjuryDiseaseID() As Integer
    Get
      Return _intAgencyOfInjuryDiseaseID
    End Get
    Set(ByVal Value As Integer)
      _intAgencyOfInjuryDiseaseID = Value
    End Set
  End Property
  Public Property MechanismOfInjuryDiseaseID() As Integer
    Get
      Return _intMechanismOfInjuryDiseaseID
    End Get
    Set(ByVal Value As Integer)
      _intMechanismOfInjuryDiseaseID = Value
    End Set
  End Property
  Public Property LoggedByID() As Integer
    Get
      Return _intLoggedByID
    End Get
    Set(ByVal Value As Integer)
      _intLoggedByID = Value
    End Set
  End Property
  Public Property UpdatedByID() As Integer
    Get
      Return _intUpdatedByID
    End Get
    Set(ByVal Value As Integer)
      _intUpdatedByID = Value
    End Set
  End Property
  Public Property SysReplication() As Integer
    Get
      Return _intSysReplication
    End Get
    Set(ByVal Value As Integer)
      _intSysReplication = Value
    End Set
  End Property

  Public Property Notes() As String
    Get
      Return _strNotes
    End Get
    Set(ByVal Value As String)
      _strNotes = Value
    End Set
  End Property
  Public Property AdditionalNotes() As String
    Get
      Return _strAdditionalNotes
    End Get
    Set(ByVal Value As String)
      _strAdditionalNotes = Value
    End Set
  End Property
  Public Property DateEntered() As Date
    Get
      Return _datDateEntered
    End Get
    Set(ByVal Value As Date)
      _datDateEntered = Value
    End Set
  End Property
  Public Property LastUpdated() As Date
    Get
      Return _datLastUpdated
    End Get
    Set(ByVal Value As Date)
      _datLastUpdated = Value
    End Set
  End Property
#End Region

#Region "Public Functions"
  ''' <summary>
  ''' Reads the injury-illness row for the key, returning True when found; it fills the five lookup
  ''' IDs and both notes along with the shared columns.
  ''' </summary>
  Public Function Get_Details() As Boolean
    Dim blnOK As Boolean = False
    Dim strSQL As String
    Dim sdtr As SqlDataReader

    ' populate from  tbl_IncidentType_InjuryIllness
    strSQL = "SELECT SiteID, DateEntered, LastUpdated, LoggedByID, UpdatedByID, Notes, AdditionalNotes, MedicalAttentionID, " & _
                    "BodilyLocationID, NatureOfInjuryDiseaseID, AgencyOfInjuryDiseaseID, MechanismOfInjuryDiseaseID, SysReplication " & _
             "FROM tbl_IncidentType_InjuryIllness " & _
             "WHERE IncidentTypeID = " & _intIncidentTypeID.ToString & " " & _
             "AND IncidentID = " & _intIncidentID.ToString
    sdtr = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)
    ' With no matching row nothing below runs, so every field, lookup IDs included, keeps whatever
    ' it held before the call.
    If sdtr.Read() Then
      blnOK = True
      If IsDBNull(sdtr("SiteID")) = False Then
        _intSiteID = CType(sdtr("SiteID"), Integer)
      Else
        _intSiteID = 0
      End If
      If IsDBNull(sdtr("LoggedByID")) = False Then
        _intLoggedByID = CType(sdtr("LoggedByID"), Integer)
      Else
        _intLoggedByID = 0
      End If
      If IsDBNull(sdtr("UpdatedByID")) = False Then
        _intUpdatedByID = CType(sdtr("UpdatedByID"), Integer)
      Else
        _intUpdatedByID = 0
      End If
      ' Each lookup ID follows the same rule as the other integers, with 0 whenever the column is
      ' NULL.
      If IsDBNull(sdtr("MedicalAttentionID")) = False Then
        _intMedicalAttentionID = CType(sdtr("MedicalAttentionID"), Integer)
      Else
        _intMedicalAttentionID = 0
      End If
      If IsDBNull(sdtr("NatureOfInjuryDiseaseID")) = False Then
        _intNatureOfInjuryDiseaseID = CType(sdtr("NatureOfInjuryDiseaseID"), Integer)
      Else
        _intNatureOfInjuryDiseaseID = 0
      End If
      If IsDBNull(sdtr("BodilyLocationID")) = False Then
        _intBodilyLocationID = CType(sdtr("BodilyLocationID"), Integer)
      Else
        _intBodilyLocationID = 0
      End If
      If IsDBNull(sdtr("AgencyOfInjuryDiseaseID")) = False Then
        _intAgencyOfInjuryDiseaseID = CType(sdtr("AgencyOfInjuryDiseaseID"), Integer)
      Else
        _intAgencyOfInjuryDiseaseID = 0
      End If
      If IsDBNull(sdtr("MechanismOfInjuryDiseaseID")) = False Then
        _intMechanismOfInjuryDiseaseID = CType(sdtr("MechanismOfInjuryDiseaseID"), Integer)
      Else
        _intMechanismOfInjuryDiseaseID = 0
      End If
      If IsDBNull(sdtr("SysReplication")) = False Then
        _intSysReplication = CType(sdtr("SysReplication"), Integer)
      Else
        _intSysReplication = 0
      End If
      If IsDBNull(sdtr("DateEntered")) = False Then
        _datDateEntered = CType(sdtr("DateEntered"), Date)
      Else
        _datDateEntered = CType(Nothing, Date)
      End If
      If IsDBNull(sdtr("LastUpdated")) = False Then
        _datLastUpdated = CType(sdtr("LastUpdated"), Date)
      Else
        _datLastUpdated = CType(Nothing, Date)
      End If
      _strNotes = "" & sdtr("Notes")
      ' The second note uses the same concatenation so that a NULL becomes an empty string.
      _strAdditionalNotes = "" & sdtr("AdditionalNotes")
    End If
    sdtr.Close()
    sdtr = Nothing

    Return blnOK

  End Function


  ''' <summary>
  ''' Saves the injury-illness row for the current key, inserting when the count finds none and
  ''' updating otherwise; True means the database reported at least one affected row.
  ''' </summary>
  Public Function Set_Details() As Boolean
    Dim blnOK As Boolean = False
    Dim blnNewRecord As Boolean = True
    Dim intNumRec As Integer
    ' Example: SiteID 10 gives 2^10 = 1024; the same overflow and rounding rules as in the other
    ' classes apply.
    Dim intSysReplication As Integer = CType(Math.Pow(2, _intSiteID), Integer)
    Dim strSQL, strFields, strValues As String
    Dim intRecsAffected As Integer
    Dim sdtr As SqlDataReader

    ' save  tbl_IncidentType_InjuryIllness
    strSQL = "SELECT COUNT(IncidentID) AS NumRec FROM tbl_IncidentType_InjuryIllness " & _
             "WHERE IncidentTypeID = " & _intIncidentTypeID.ToString & " AND IncidentID = " & _intIncidentID.ToString
    sdtr = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)
    intNumRec = 0
    ' NumRec is the only column the count query returns, and any value other than 0 selects the
    ' UPDATE below.
    If sdtr.Read() Then intNumRec = CType(sdtr("NumRec"), Integer)

    If intNumRec <> 0 Then blnNewRecord = False
    sdtr.Close()
    sdtr = Nothing

    If blnNewRecord Then
      ' Fifteen columns; the value list built next must follow this order position by position,
      ' ending with the two note parameters.
      strFields = "(IncidentTypeID, IncidentID, SiteID, SysReplication, DateEntered, LastUpdated, LoggedByID, UpdatedByID, MedicalAttentionID, NatureOfInjuryDiseaseID, BodilyLocationID, AgencyOfInjuryDiseaseID, MechanismOfInjuryDiseaseID, Notes, AdditionalNotes)"
      ' The timestamp uses the same 24-hour format as the other classes. Now() is read
      ' twice, so DateEntered and LastUpdated can differ by a second.
      strValues = "(" & _intIncidentTypeID.ToString & ", " & _intIncidentID.ToString & ", " & _intSiteID.ToString & ", " & intSysReplication.ToString & _
                  ", '" & Format(Now(), "yyyy/MM/dd HH:mm:ss") & "', '" & Format(Now(), "yyyy/MM/dd HH:mm:ss") & "', " & _
                  _intLoggedByID.ToString & ", " & _intUpdatedByID.ToString & _
                  ", " & _intMedicalAttentionID.ToString & ", " & _intNatureOfInjuryDiseaseID.ToString & ", " & _
                  _intBodilyLocationID.ToString & ", " & _intAgencyOfInjuryDiseaseID.ToString & ", " & _
                  _intMechanismOfInjuryDiseaseID.ToString & _
                  ", @Notes, @AdditionalNotes )"
      strSQL = "INSERT INTO tbl_IncidentType_InjuryIllness " & strFields & " VALUES " & strValues
    Else
      ' Unlike the INSERT, this leaves SiteID, LoggedByID and DateEntered untouched but rewrites
      ' all five lookup IDs and both notes.
      strSQL = "UPDATE tbl_IncidentType_InjuryIllness Set " & _
               "SysReplication = " & intSysReplication.ToString & ", " & _
               "LastUpdated = '" & Format(Now(), "yyyy/MM/dd HH:mm:ss") & "', " & _
               "UpdatedByID = " & _intUpdatedByID.ToString & ", " & _
               "MedicalAttentionID = " & _intMedicalAttentionID.ToString & ", " & _
               "NatureOfInjuryDiseaseID = " & _intNatureOfInjuryDiseaseID.ToString & ", " & _
               "BodilyLocationID = " & _intBodilyLocationID.ToString & ", " & _
               "AgencyOfInjuryDiseaseID = " & _intAgencyOfInjuryDiseaseID.ToString & ", " & _
               "MechanismOfInjuryDiseaseID = " & _intMechanismOfInjuryDiseaseID.ToString & ", " & _
               "Notes = @Notes, " & _
               "AdditionalNotes = @AdditionalNotes " & _
               "WHERE IncidentTypeID = " & _intIncidentTypeID.ToString & " AND IncidentID = " & _intIncidentID.ToString
    End If
    intRecsAffected = 0
    ' Both parameters are passed on either path because the INSERT and the UPDATE each reference
    ' @Notes and @AdditionalNotes, and a Nothing in either is sent as an empty string.
    intRecsAffected = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQL, _
                                                New SqlParameter("@Notes", If(_strNotes, "")), _
                                                New SqlParameter("@AdditionalNotes", If(_strAdditionalNotes, "")))
    ' True only when the statement reports a changed row; zero affected rows leaves the result
    ' False.
    If intRecsAffected > 0 Then blnOK = True

    Return blnOK

  End Function

#End Region

#Region "Private Functions"

#End Region

End Class

'======================================================================================================================
'======================================================================================================================
'======================================================================================================================
