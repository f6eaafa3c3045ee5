<%@ Application Language="C#" Inherits="IxneNix.Global" %>
