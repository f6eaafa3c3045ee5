Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient
Public Class VisualAlerts

    Private _strConnectionString As String
    Private _intRecordTypeID As Integer
    Private _intAlert1 As Integer
    Private _intAlert2 As Integer
    Private _intAlert3 As Integer
    Private _intAlert4 As Integer
    Private _intAlert5 As Integer
    Private _strAlert1Colour As String
    Private _strAlert2Colour As String
    Private _strAlert3Colour As String
    Private _strAlert4Colour As String
    Private _strAlert5Colour As String
    Public Property ConnectionString() As String
        Get
            Return _strConnectionString
        End Get
        Set(ByVal Value As String)
            _strConnectionString = Value
        End Set

    End Property
    Public Property RecordTypeID() As Integer
        Get
            Return _intRecordTypeID
        End Get
        Set(ByVal Value As Integer)
            _intRecordTypeID = Value
        End Set
    End Property
    Public Property Alert1() As Integer
        Get
            Return _intAlert1
        End Get
        Set(ByVal Value As Integer)
            _intAlert1 = Value
        End Set

    End Property
    Public Property Alert2() As Integer
        Get
            Return _intAlert2
        End Get
        Set(ByVal Value As Integer)
            _intAlert2 = Value
        End Set

    End Property
    Public Property Alert3() As Integer
        Get
            Return _intAlert3
        End Get
        Set(ByVal Value As Integer)
            _intAlert3 = Value
        End Set

    End Property
    Public Property Alert4() As Integer
        Get
            Return _intAlert4
        End Get
        Set(ByVal Value As Integer)
            _intAlert4 = Value
        End Set

    End Property
    Public Property Alert5() As Integer
        Get
            Return _intAlert5
        End Get
        Set(ByVal Value As Integer)
            _intAlert5 = Value
        End Set

    End Property
    Public Property Alert1Colour() As String
        Get
            Return _strAlert1Colour
        End Get
        Set(ByVal Value As String)
            _strAlert1Colour = Value
        End Set

    End Property
    Public Property Alert2Colour() As String
        Get
            Return _strAlert2Colour
        End Get
        Set(ByVal Value As String)
            _strAlert2Colour = Value
        End Set

    End Property
    Public Property Alert3Colour() As String
        Get
            Return _strAlert3Colour
        End Get
        Set(ByVal Value As String)
            _strAlert3Colour = Value
        End Set

    End Property
    Public Property Alert4Colour() As String
        Get
            Return _strAlert4Colour
        End Get
        Set(ByVal Value As String)
            _strAlert4Colour = Value
        End Set

    End Property
    Public Property Alert5Colour() As String
        Get
            Return _strAlert5Colour
        End Get
        Set(ByVal Value As String)
            _strAlert5Colour = Value
        End Set

    End Property


    '*********************************************************************************************************************
    '* GetVisualAlerts() - Function to retrieve visual alerts data from the database for a given recordtypeid.
    '*********************************************************************************************************************
    Public Function GetVisualAlerts() As Boolean

        Dim blnRetVal As Boolean = False
        Dim i As Integer
        Dim sSQL As String
        Dim objVisualAlertsReader As SqlDataReader

        'When executing the query, we want to get the result into a data reader object rather than a data
        'set in this particular case. This is because it's possible that no visual alert record is returned
        'in which case the colours returned in the fields would be undefined.

        'Setup SQL statement to execute.
        sSQL = "SELECT Alert1, Alert1Colour, Alert2, Alert2Colour, Alert3, Alert3Colour, Alert4, Alert4Colour, Alert5, Alert5Colour From tbl_VisualAlerts Where RecordTypeID = " & _intRecordTypeID.ToString()

        'Now, execute the query and store result in data reader.
        objVisualAlertsReader = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, sSQL)

        'Set up holding variables with default data in case no record is returned.
        i = 0
        _intAlert1 = 0
        _intAlert2 = 0
        _intAlert3 = 0
        _intAlert4 = 0
        _intAlert5 = 0
        _strAlert1Colour = ""
        _strAlert2Colour = ""
        _strAlert3Colour = ""
        _strAlert4Colour = ""
        _strAlert5Colour = ""

        'Get values from the database and load them into local variables. Note that we ignore all other records,
        'there should never be more than 1 record for this recordtypeid.  
        If objVisualAlertsReader.Read() Then

            blnRetVal = True
            i = i + 1

            If Not IsDBNull(objVisualAlertsReader("Alert1")) Then
                _intAlert1 = objVisualAlertsReader("Alert1")
            End If
            If Not IsDBNull(objVisualAlertsReader("Alert1Colour")) Then
                _strAlert1Colour = objVisualAlertsReader("Alert1Colour")
            End If
            If Not IsDBNull(objVisualAlertsReader("Alert2")) Then
                _intAlert2 = objVisualAlertsReader("Alert2")
            End If
            If Not IsDBNull(objVisualAlertsReader("Alert2Colour")) Then
                _strAlert2Colour = objVisualAlertsReader("Alert2Colour")
            End If
            If Not IsDBNull(objVisualAlertsReader("Alert3")) Then
                _intAlert3 = objVisualAlertsReader("Alert3")
            End If
            If Not IsDBNull(objVisualAlertsReader("Alert3Colour")) Then
                _strAlert3Colour = objVisualAlertsReader("Alert3Colour")
            End If
            If Not IsDBNull(objVisualAlertsReader("Alert4")) Then
                _intAlert4 = objVisualAlertsReader("Alert4")
            End If
            If Not IsDBNull(objVisualAlertsReader("Alert4Colour")) Then
                _strAlert4Colour = objVisualAlertsReader("Alert4Colour")
            End If
            If Not IsDBNull(objVisualAlertsReader("Alert5")) Then
                _intAlert5 = objVisualAlertsReader("Alert5")
            End If
            If Not IsDBNull(objVisualAlertsReader("Alert5Colour")) Then
                _strAlert5Colour = objVisualAlertsReader("Alert5Colour")
            End If

        End If

        'Release resources
        objVisualAlertsReader.Close()
        objVisualAlertsReader = Nothing

        Return blnRetVal

    End Function

End Class
