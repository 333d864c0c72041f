<%@ Page Language="C#" AutoEventWireup="false" Inherits="TestSite.NoConfirmEdit" %>
<html><body><form id="frmEntry" runat="server"></form></body></html>
