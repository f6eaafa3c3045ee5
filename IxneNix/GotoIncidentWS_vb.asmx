<%@ WebService Language="C#" Class="IxneNix.GotoIncident" %>
