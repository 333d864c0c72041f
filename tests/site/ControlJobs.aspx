<%@ Page Language="C#" AutoEventWireup="false" Inherits="TestSite.ControlHost" %>
<%@ Register TagPrefix="test" TagName="Jobs" Src="~/Jobs.ascx" %>
<html><body><form id="frmHost" runat="server">
  <asp:TextBox ID="txt_db_s_UserName" runat="server" Text="kept" />
  <test:Jobs ID="jobs" runat="server" />
</form></body></html>
