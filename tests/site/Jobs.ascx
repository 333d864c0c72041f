<%@ Control Language="C#" AutoEventWireup="false" Inherits="TestSite.ControlJobs" %>
<%@ Register TagPrefix="sharc" Namespace="WELMERIA.Web.ServerControls" Assembly="WELMERIAWebLibraries" %>
<asp:Literal ID="litOut" runat="server" EnableViewState="false" />
<sharc:SHARCLabel ID="lblTitle" runat="server" TranslationKey="UsersTitle" Text="untranslated" />
<sharc:SHARCButton ID="btnGo" runat="server" TranslationKey="New" Text="untranslated" />
<sharc:SHARCLinkButton ID="lnkGo" runat="server" TranslationKey="Back" Text="untranslated" />
<sharc:SHARCLINK ID="lnkTo" runat="server" TranslationKey="M:Save/Delete/OK" Text="untranslated" />
<sharc:SHARCDataGrid ID="grdRows" runat="server" TranslationKey="Users" AutoGenerateColumns="false">
  <Columns>
    <asp:BoundColumn DataField="UserName" HeaderText="Name" />
    <asp:EditCommandColumn EditText="Edit" />
    <asp:ButtonColumn CommandName="Delete" Text="Delete" />
  </Columns>
</sharc:SHARCDataGrid>
<sharc:SHARCTextBox ID="txtUserId" runat="server" FieldName="USER_ID" TableName="[User]" DataType="sdtDecimal" />
<sharc:SHARCTextBox ID="txtUserName" runat="server" FieldName="UserName" TableName="[User]" />
<sharc:SHARCTextBox ID="txtEmail" runat="server" FieldName="Email" TableName="[User]" QueryComparisionSymbol="<>" />
<sharc:SHARCTextBox ID="txtGroupId" runat="server" FieldName="GroupId" TableName="[User]" DataType="sdtDecimal" QueryComparisionSymbol=">" />
<sharc:SHARCTextBox ID="txtBirthDate" runat="server" FieldName="BirthDate" TableName="[User]" DataType="sdtDate" QueryComparisionSymbol=">=" />
<sharc:SHARCDropDownList ID="ddlRole" runat="server" FieldName="Role" TableName="[User]" />
<sharc:SHARCCheckBox ID="chkActive" runat="server" FieldName="Active" TableName="[User]" DataType="sdtDecimal" />
<sharc:SHARCDropDownList ID="ddlFixed" runat="server" />
<sharc:SHARCDropDownList ID="ddlQuery" runat="server" />
<sharc:SHARCDropDownList ID="ddlReader" runat="server" />
<asp:Panel ID="pnlGrid" runat="server">
  <sharc:SHARCTextBox ID="txtKey" runat="server" OperationGroup="grid" FieldName="User_ID" TableName="[User]" DataType="sdtDecimal" PrimaryKeyColumn="true" />
  <sharc:SHARCTextBox ID="txtValue" runat="server" OperationGroup="grid" FieldName="UserName" TableName="[User]" />
</asp:Panel>
