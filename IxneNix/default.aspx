<%@ Page Language="C#" %>
<html><head><title>IxneNix</title><meta http-equiv="refresh" content="0; url=main.aspx"></head>
<body><a href="main.aspx">IxneNix</a></body></html>
