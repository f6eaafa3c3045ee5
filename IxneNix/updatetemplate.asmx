<%@ WebService Language="C#" Class="IxneNix.updatetemplate" %>
