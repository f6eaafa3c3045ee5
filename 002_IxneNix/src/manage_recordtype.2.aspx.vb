Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient


Partial Public Class manage_recordtype
    Inherits System.Web.UI.Page

End Class
