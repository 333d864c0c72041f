<%@ Page Language="C#" AutoEventWireup="false" Inherits="TestSite.ListJobs" %>
<%@ Register TagPrefix="sharc" Namespace="WELMERIA.Web.ServerControls" Assembly="WELMERIAWebLibraries" %>
<html><body><form id="frmList" runat="server"><sharc:SHARCDataGrid ID="grdRows" runat="server" /></form></body></html>
