<%@ WebService Language="C#" Class="IxneNix.GotoMail" %>
