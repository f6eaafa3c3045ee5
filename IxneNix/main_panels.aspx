<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.main_panels" %>
<html><head><title>Panels</title></head>
<frameset rows="50%,50%">
<frame name="listPanel" src="hazards.aspx">
<frame name="previewPanel" src="about:blank">
</frameset></html>
