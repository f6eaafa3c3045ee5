<%@ WebService Language="C#" Class="IxneNix.PriorityService" %>
