' Writes a script that closes the browser's top window, ignoring any error.
Imports System

Public Class ClientUtils
    Public Function CloseThisWindow(ByVal tmpPage) As Object

        Try

            tmpPage.Response.Write("<script>top.window.close();</script>")

        Catch

        End Try

    End Function

End Class
