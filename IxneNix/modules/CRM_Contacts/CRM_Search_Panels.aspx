<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.CRM_Search_Panels" %>
<html><head><title>Contacts</title></head>
<frameset rows="190,*">
<frame name="frmSearch" src="CRM_Search.aspx<%= Server.HtmlEncode(Request.Url.Query) %>" />
<frameset cols="40%,*">
<frame name="frmPanel1" src="Dialog_Panel1.aspx<%= Server.HtmlEncode(Request.Url.Query) %>" />
<frame name="frmPanel2" src="CRM_Search_Panel2.aspx<%= Server.HtmlEncode(Request.Url.Query) %>" />
</frameset>
</frameset>
</html>
