<%@ WebService Language="C#" Class="IxneNix.LevelOfRisk" %>
