<%@ Page AutoEventWireup="false" Inherits="SignIn.SignInPage" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>登入 (sign-in stand-in)</title></head>
<body>
  <form id="form1" runat="server">
    <p>Sign-in stand-in: choose a user.
      <asp:DropDownList ID="DDLUser" runat="server" />
      <asp:Button ID="BtnSignIn" runat="server" Text="登入" />
      <asp:Label ID="LBUser" runat="server" /></p>
    <ul>
      <asp:Repeater ID="RPMenu" runat="server">
        <ItemTemplate><li><a href="../../src/<%# Eval("mnuUrl") %>?MenuID=<%# Eval("PK_MnuNo") %>"><%# Eval("mnuName") %></a></li></ItemTemplate>
      </asp:Repeater>
    </ul>
  </form>
</body>
</html>
