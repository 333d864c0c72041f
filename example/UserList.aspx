<%@ Page Language="C#" AutoEventWireup="false" Inherits="Example.UserList" %>
<%@ Register TagPrefix="sharc" Namespace="WELMERIA.Web.ServerControls" Assembly="WELMERIAWebLibraries" %>
<html>
<body>
  <form id="frmList" runat="server">
    <sharc:SHARCLabel ID="lblTitle" runat="server" TranslationKey="UsersTitle" Text="Users" />
    <sharc:SHARCDataGrid ID="grdUsers" runat="server" TranslationKey="Users" AutoGenerateColumns="false" DataKeyField="User_ID" OnItemCommand="grdUsers_ItemCommand">
      <Columns>
        <asp:BoundColumn DataField="UserName" HeaderText="Name" />
        <asp:BoundColumn DataField="Email" HeaderText="Email" />
        <asp:BoundColumn DataField="Designation" HeaderText="Role" />
        <asp:EditCommandColumn EditText="Edit" />
        <asp:ButtonColumn CommandName="Delete" Text="Delete" />
      </Columns>
    </sharc:SHARCDataGrid>
    <sharc:SHARCButton ID="btnAdd" runat="server" TranslationKey="New" Text="New" OnClick="btnAdd_Click" />
  </form>
</body>
</html>
