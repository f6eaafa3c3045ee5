' Stand-in for the <select runat="server"> control of ASP.NET on .NET Framework, where DataBind on
' an HtmlSelect with no DataSource keeps the items the code added. Mono's HtmlSelect empties them
' (the pages add their day, month, year and type options that way, then call DataBind or
' Page.DataBind). This one puts the items back when there was nothing to bind. Pages use it in
' place of HtmlSelect, e.g. through <pages><tagMapping> in Web.config.
Public Class HtmlSelect
    Inherits System.Web.UI.HtmlControls.HtmlSelect

    Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
        Dim arrItems(Items.Count - 1) As ListItem
        Items.CopyTo(arrItems, 0)
        MyBase.OnDataBinding(e)
        If DataSource Is Nothing AndAlso DataSourceID = "" AndAlso Items.Count = 0 Then Items.AddRange(arrItems)
    End Sub

End Class
