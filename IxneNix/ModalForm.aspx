<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.ModalForm" %>
<html><head><title><%# strPageTitle %></title></head>
<body style="margin:0">
<iframe src="<%# strFormURL %>" style="width:<%# strWindowWidth %>;height:<%# strWindowHeight %>;border:0"></iframe>
</body></html>
