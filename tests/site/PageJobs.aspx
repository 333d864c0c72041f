<%@ Page Language="C#" AutoEventWireup="false" Inherits="TestSite.PageJobs" %>
<%@ Register TagPrefix="sharc" Namespace="WELMERIA.Web.ServerControls" Assembly="WELMERIAWebLibraries" %>
<html>
<body>
  <form id="frmEntry" runat="server">
    <asp:TextBox ID="txt_db_s_UserName" runat="server" Text="kept" />
    <asp:Literal ID="litOut" runat="server" EnableViewState="false" />
    <sharc:SHARCLabel ID="lblName" runat="server" TranslationKey="UsersTitle" Text="untranslated" />
    <sharc:SHARCDropDownList ID="ddlFixed" runat="server" />
    <sharc:SHARCDropDownList ID="ddlQuery" runat="server" />
    <sharc:SHARCDropDownList ID="ddlReader" runat="server" />
    <sharc:SHARCDataGrid ID="grdRows" runat="server" />
    <asp:Panel ID="pnlUser" runat="server">
      <sharc:SHARCTextBox ID="txtUserId" runat="server" FieldName="USER_ID" TableName="[User]" DataType="sdtDecimal" />
      <sharc:SHARCLabel ID="lblUserName" runat="server" Text="Name of the user" />
      <sharc:SHARCTextBox ID="txtUserName" runat="server" FieldName="UserName" TableName="[User]" AssociatedLabel="lblUserName" filterGroupName="g1" />
      <sharc:SHARCTextBox ID="txtEmail" runat="server" FieldName="Email" TableName="[User]" TextMode="MultiLine" filterGroupName="g1" />
      <sharc:SHARCTextBox ID="txtBirthDate" runat="server" FieldName="BirthDate" TableName="[User]" DataType="sdtDate" />
      <sharc:SHARCTextBox ID="txtGroupId" runat="server" FieldName="GroupId" TableName="[User]" DataType="sdtDecimal" filterGroupName="g2" />
      <sharc:SHARCDropDownList ID="ddlRole" runat="server" FieldName="Role" TableName="[User]" filterGroupName="g3" />
      <sharc:SHARCCheckBox ID="chkActive" runat="server" FieldName="Active" TableName="[User]" DataType="sdtDecimal" Text="Is active" filterGroupName="g4" />
      <sharc:SHARCCheckBox ID="chkName" runat="server" FieldName="u.UserName" filterGroupName="g5" />
      <sharc:SHARCRadioButton ID="rdoMail" runat="server" FieldName="Email" filterGroupName="g5" />
    </asp:Panel>
    <asp:Panel ID="pnlGrid" runat="server">
      <sharc:SHARCTextBox ID="txtKey" runat="server" OperationGroup="grid" FieldName="User_ID" TableName="[User]" DataType="sdtDecimal" PrimaryKeyColumn="true" />
      <sharc:SHARCTextBox ID="txtValue" runat="server" OperationGroup="grid" FieldName="UserName" TableName="[User]" />
      <sharc:SHARCTextBox ID="txtDate" runat="server" OperationGroup="grid" FieldName="BirthDate" TableName="[User]" DataType="sdtDate" />
    </asp:Panel>
    <input type="file" id="fileUp" runat="server" />
  </form>
</body>
</html>
