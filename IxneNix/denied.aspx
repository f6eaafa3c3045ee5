<%@ Page Language="C#" %>
<html><head><title>Access denied</title></head>
<body><h3>Access denied</h3><p>You are not signed on, or you may not open this record. <a href="logon1.aspx" target="_top">Sign on</a></p></body></html>
