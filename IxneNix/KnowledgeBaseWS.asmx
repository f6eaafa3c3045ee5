<%@ WebService Language="C#" Class="IxneNix.knowledgebase1" %>
