' Loads and saves one tbl_Assets row through the public properties, keyed by AssetID. Both methods
' walk the shared strFields list and reach each property by name with CallByName, so every name
' there must match a property and, after ColumnName, a column. GetAssetDetails turns database
' NULLs into the property type's empty value. SetAssetDetails turns an unset date back into NULL,
' so a round trip keeps NULL dates NULL. SetAssetDetails updates the row when AssetID already
' exists; otherwise it inserts one and stores the new identity in AssetID.
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports System.Configuration

Public Class AssetDetails

    'Manifest
    Public Property AssetID As Integer
    ''' <summary>
    ''' SiteID and SysReplication are not in strFields, so GetAssetDetails never fills them, yet
    ''' SetAssetDetails always writes them. Set SiteID on a loaded asset before saving it, or the
    ''' row's site is overwritten with whatever the property holds.
    ''' </summary>
    Public Property SiteID As Integer
    Public Property SysReplication As Integer

    'Atributes (each is stored in the tbl_Assets column of the same name; Department in BDepartment)
    Public Property AssetPID As Integer
    Public Property AssetTypeID As Integer
    Public Property AssetManufacturerID As Integer
    Public Property AssetStatusID As Integer
    Public Property WarrantyTypeID As Integer
    Public Property SupplierID As Integer
    Public Property SolToID As Integer
    Public Property CompanyID As Integer
    Public Property ContactID As Integer
    Public Property AssetDisplayID As String = ""
    Public Property ComputerName As String = ""
    Public Property SerialNumber As String = ""
    Public Property Model As String = ""
    Public Property AssetTag As String = ""
    Public Property AssetLocation As String = ""
    Public Property Configuration As String = ""
    Public Property PurchaseInvoice As String = ""
    Public Property SaleInvoice As String = ""
    Public Property WarrantyDetails As String = ""
    Public Property LeasedFrom As String = ""
    Public Property LeaseSchedule As String = ""
    Public Property Supplier As String = ""
    Public Property SoldTo As String = ""
    Public Property Title As String = ""
    Public Property Company As String = ""
    Public Property FirstName As String = ""
    Public Property MiddleName As String = ""
    Public Property Surname As String = ""
    Public Property KnownAs As String = ""
    Public Property Position As String = ""
    Public Property Division As String = ""
    Public Property Department As String = ""
    Public Property Location As String = ""
    Public Property Phone As String = ""
    Public Property Fax As String = ""
    Public Property Mobile As String = ""
    Public Property Email As String = ""
    Public Property Notes As String = ""
    Public Property IsComputer As Boolean
    Public Property IsUnderWarranty As Boolean
    Public Property PurchaseDate As Date
    Public Property SaleDate As Date
    Public Property WarrantyStartDate As Date
    Public Property WarrantyExpiryDate As Date
    Public Property LeaseStartDate As Date
    Public Property LeaseExpiryDate As Date
    Public Property PurchasePrice As Double
    Public Property SalePrice As Double
    Public Property CurrentValue As Double
    Public Property TotalServiceCost As Double
    Public Property TotalDepreciation As Double

    ''' <summary>
    ''' The order here fixes the order of the parameters, the SET pairs and the INSERT columns. A
    ''' new column needs its property name added here, spelled as the property, because CallByName
    ''' looks it up by that name at run time and fails on a name that has no property.
    ''' </summary>
    Private Shared ReadOnly strFields() As String = {"AssetPID", "AssetTypeID", "AssetManufacturerID", "AssetStatusID", _
        "WarrantyTypeID", "SupplierID", "SolToID", "CompanyID", "ContactID", "AssetDisplayID", "ComputerName", _
        "SerialNumber", "Model", "AssetTag", "AssetLocation", "Configuration", "PurchaseInvoice", "SaleInvoice", _
        "WarrantyDetails", "LeasedFrom", "LeaseSchedule", "Supplier", "SoldTo", "Title", "Company", "FirstName", _
        "MiddleName", "Surname", "KnownAs", "Position", "Division", "Department", "Location", "Phone", "Fax", _
        "Mobile", "Email", "Notes", "IsComputer", "IsUnderWarranty", "PurchaseDate", "SaleDate", "WarrantyStartDate", _
        "WarrantyExpiryDate", "LeaseStartDate", "LeaseExpiryDate", "PurchasePrice", "SalePrice", "CurrentValue", _
        "TotalServiceCost", "TotalDepreciation"}

    ''' <summary>
    ''' Only Department differs from its column: it reads and writes BDepartment, and every other
    ''' name passes through unchanged.
    ''' </summary>
    Private Shared Function ColumnName(ByVal strField As String) As String
        If strField = "Department" Then Return "BDepartment"
        Return strField
    End Function

    'Methods
    Public Function GetAssetDetails() As Boolean
        'Populates the properties from the tbl_Assets row of AssetID; returns False if there is none
        Dim vsvDatabase As String = ConfigurationSettings.AppSettings("DSN")   'web.config pointer
        Dim blnRecordExists As Boolean = False
        Dim dtrDataReader As SqlDataReader
        Dim strField As String
        Dim objValue As Object

        ' SELECT * lets each strFields entry be read by column name. A name that has no column
        ' makes Item throw IndexOutOfRangeException.
        dtrDataReader = SqlHelper.ExecuteReader(vsvDatabase, CommandType.Text, _
            "SELECT * FROM tbl_Assets WHERE AssetID = @AssetID", New SqlParameter("@AssetID", AssetID))
        ' Only the first row is read, since AssetID picks a single row.
        If dtrDataReader.Read() Then
            blnRecordExists = True
            For Each strField In strFields
                objValue = dtrDataReader.Item(ColumnName(strField))
                If IsDBNull(objValue) Then
                    'NULL comes back as "", 0, False or Date.MinValue
                    objValue = CallByName(Me, strField, CallType.Get)
                    ' The property's current value supplies the type. A String gives "", and a
                    ' value type gets its default from Activator.CreateInstance, so a NULL
                    ' PurchaseDate becomes Date.MinValue, a NULL PurchasePrice 0.0 and a NULL
                    ' IsComputer False.
                    If TypeOf objValue Is String Then objValue = "" Else objValue = Activator.CreateInstance(objValue.GetType())
                End If
                ' The late-bound Let converts the reader value to the property's type, for example
                ' a bit column to Boolean.
                CallByName(Me, strField, CallType.Let, objValue)
            Next
        End If
        dtrDataReader.Close()
        dtrDataReader = Nothing

        Return blnRecordExists
    End Function

    Public Function SetAssetDetails() As Integer
        'Tries to UPDATE first, then performs an INSERT; returns the AssetID
        Dim vsvDatabase As String = ConfigurationSettings.AppSettings("DSN")   'web.config pointer
        Dim arParms As New ArrayList
        Dim strSets As String = ""
        Dim strColumns As String = ""
        Dim strValues As String = ""
        Dim strField As String
        Dim objValue As Object

        For Each strField In strFields
            objValue = CallByName(Me, strField, CallType.Get)
            ' Date.MinValue is what GetAssetDetails gives a NULL date, so it is sent back as NULL.
            ' SQL Server's datetime cannot hold year 1, so sending it unchanged would fail.
            If TypeOf objValue Is Date AndAlso CDate(objValue) = Date.MinValue Then objValue = DBNull.Value
            arParms.Add(New SqlParameter("@" & strField, objValue))
            ' Each field leaves a trailing ", " on all three lists. The fixed SiteID,
            ' SysReplication and LastUpdated parts appended in the statements end each list, so no
            ' dangling comma reaches the SQL.
            strSets &= ColumnName(strField) & " = @" & strField & ", "
            strColumns &= ColumnName(strField) & ", "
            strValues &= "@" & strField & ", "
        Next
        arParms.Add(New SqlParameter("@AssetID", AssetID))
        arParms.Add(New SqlParameter("@SiteID", SiteID))
        arParms.Add(New SqlParameter("@SysReplication", SysReplication))
        ' One timestamp serves LastUpdated and, on insert, DateEntered as well, so a new row gets
        ' both values equal.
        arParms.Add(New SqlParameter("@LastUpdated", Now()))

        ' A new object with AssetID 0 finds no row and takes the INSERT branch, as long as no row
        ' has AssetID 0.
        If CInt(SqlHelper.ExecuteDataset(vsvDatabase, CommandType.Text, "SELECT COUNT(*) FROM tbl_Assets WHERE AssetID = @AssetID", _
                New SqlParameter("@AssetID", AssetID)).Tables(0).Rows(0)(0)) > 0 Then
            'record exists, do an UPDATE
            SqlHelper.ExecuteNonQuery(vsvDatabase, CommandType.Text, "UPDATE tbl_Assets SET " & strSets & _
                "SiteID = @SiteID, SysReplication = @SysReplication, LastUpdated = @LastUpdated WHERE AssetID = @AssetID", _
                CType(arParms.ToArray(GetType(SqlParameter)), SqlParameter()))
        Else
            ' SCOPE_IDENTITY returns the identity this INSERT generated, read from the result's
            ' first cell. Storing it in AssetID makes the next SetAssetDetails call on this object
            ' update that row rather than insert another.
            AssetID = CInt(SqlHelper.ExecuteDataset(vsvDatabase, CommandType.Text, "INSERT INTO tbl_Assets (" & strColumns & _
                "SiteID, SysReplication, DateEntered, LastUpdated) VALUES (" & strValues & _
                "@SiteID, @SysReplication, @LastUpdated, @LastUpdated); SELECT CAST(SCOPE_IDENTITY() AS int)", _
                CType(arParms.ToArray(GetType(SqlParameter)), SqlParameter())).Tables(0).Rows(0)(0))
        End If

        ' On the update path this is the caller's AssetID, unchanged.
        Return AssetID
    End Function

End Class
