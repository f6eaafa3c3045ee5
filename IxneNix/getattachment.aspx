<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.getattachment" %>
