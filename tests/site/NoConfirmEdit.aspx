<%@ Page Language="C#" AutoEventWireup="false" Inherits="TestSite.NoConfirmEdit" %>
<html><body><form id="frmEntry" runat="server"><asp:Button ID="btnSave" runat="server" Text="Save" /></form></body></html>
