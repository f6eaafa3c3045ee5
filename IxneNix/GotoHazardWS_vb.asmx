<%@ WebService Language="C#" Class="IxneNix.GotoHazard" %>
