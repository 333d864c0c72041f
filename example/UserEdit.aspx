<%@ Page Language="C#" AutoEventWireup="false" Inherits="Example.UserEdit" %>
<%@ Register TagPrefix="sharc" Namespace="WELMERIA.Web.ServerControls" Assembly="WELMERIAWebLibraries" %>
<html>
<body>
  <form id="frmEntry" runat="server">
    <sharc:SHARCTextBox ID="txtUserId" runat="server" FieldName="USER_ID" TableName="[User]" DataType="sdtDecimal" />
    <sharc:SHARCLabel ID="lblUserName" runat="server" TranslationKey="UserName" Text="User name" />
    <sharc:SHARCTextBox ID="txtUserName" runat="server" FieldName="UserName" TableName="[User]" />
    <sharc:SHARCLabel ID="lblEmail" runat="server" TranslationKey="Email" Text="Email" />
    <sharc:SHARCTextBox ID="txtEmail" runat="server" FieldName="Email" TableName="[User]" />
    <sharc:SHARCLabel ID="lblBirthDate" runat="server" TranslationKey="BirthDate" Text="Birth date" />
    <sharc:SHARCTextBox ID="txtBirthDate" runat="server" FieldName="BirthDate" TableName="[User]" DataType="sdtDate" />
    <sharc:SHARCLabel ID="lblRole" runat="server" TranslationKey="Role" Text="Role" />
    <sharc:SHARCDropDownList ID="ddlRole" runat="server" FieldName="Role" TableName="[User]" />
    <sharc:SHARCCheckBox ID="chkActive" runat="server" FieldName="Active" TableName="[User]" DataType="sdtDecimal" Text="Active" />
    <sharc:SHARCButton ID="btnSave" runat="server" TranslationKey="M:Save/Delete/OK" Text="Save" OnClick="btnSave_Click" />
    <sharc:SHARCLINK ID="lnkBack" runat="server" TranslationKey="Back" NavigateUrl="UserList.aspx" Text="Back" />
  </form>
</body>
</html>
