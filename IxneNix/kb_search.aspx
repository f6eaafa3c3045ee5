<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.kb_search" %>
<html>
<head><title>Knowledge Base search</title>
<script type="text/javascript">
// Insert mode (kbmode=1): hands the article and the choice (1 solution, 2 link) back to the caller
function cmdUpdate(intArticleID, intMode) {
    top.returnValue = intArticleID + ',' + intMode;
    top.close();
}
</script>
</head>
<body>
<asp:Literal id="ltResults" runat="server" />
</body>
</html>
