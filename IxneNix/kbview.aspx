<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.kbview" %>
<html>
<head><title><%# Title %> - <%# oKnowledgeBase.ArticleTitle %></title></head>
<body>
<form id="Form1" runat="server">
<h3><%# Title %></h3>
<h2><%# oKnowledgeBase.ArticleTitle %></h2>
<p><%# oKnowledgeBase.ArticleNum %> &middot; <%# oKnowledgeBase.Category %></p>
<p>Applies to:</p><ul><asp:Literal id="ltAppliesTo" runat="server" /></ul>
<div id="divSection1" runat="server"><h4><%# oKnowledgeBase.Heading1 %></h4><%# oKnowledgeBase.Section1 %></div>
<div id="divSection2" runat="server"><h4><%# oKnowledgeBase.Heading2 %></h4><%# oKnowledgeBase.Section2 %></div>
<div id="divSection3" runat="server"><h4><%# oKnowledgeBase.Heading3 %></h4><%# oKnowledgeBase.Section3 %></div>
<div id="divSection4" runat="server"><h4><%# oKnowledgeBase.Heading4 %></h4><%# oKnowledgeBase.Section4 %></div>
<div id="divSection5" runat="server"><h4><%# oKnowledgeBase.Heading5 %></h4><%# oKnowledgeBase.Section5 %></div>
<div id="divSection6" runat="server"><h4><%# oKnowledgeBase.Heading6 %></h4><%# oKnowledgeBase.Section6 %></div>
<div id="divSection7" runat="server"><h4><%# oKnowledgeBase.Heading7 %></h4><%# oKnowledgeBase.Section7 %></div>
<div id="divVote" runat="server">Did this article help?
<input type="radio" id="rbRadio1" name="rbVote" runat="server" /> Yes
<input type="radio" id="rbRadio2" name="rbVote" runat="server" /> No
<input type="radio" id="rbRadio3" name="rbVote" runat="server" /> Does not apply
<input type="submit" value="Send" /></div>
<div id="divVoteComplete" runat="server">Thank you for your feedback.</div>
<input type="hidden" id="kbaid" runat="server" />
<p>Provided by <a href="mailto:<%# ProvidedByEmail %>"><%# ProvidedBy %></a> &middot; Powered by <a href="<%# PoweredByURL %>"><%# PoweredBy %></a></p>
</form>
</body>
</html>
