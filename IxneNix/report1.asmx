<%@ WebService Language="C#" Class="IxneNix.Report1" %>
