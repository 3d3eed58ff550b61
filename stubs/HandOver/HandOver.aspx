<%@ Page AutoEventWireup="false" Inherits="HandOver.HandOverPage" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>轉入簽案 (hand-over stand-in)</title></head>
<body>
  <form id="form1" runat="server">
    <p>Hand-over stand-in: a transfer record of another subsystem, sent to the case page to become a case.</p>
    <p>案號 <asp:TextBox ID="txt_acmNo" runat="server" /> 轉入編號 <asp:TextBox ID="txt_acmTrlNo" runat="server" />
       金額 <asp:TextBox ID="txt_TotalMoney" runat="server" /> 事由 <asp:TextBox ID="txt_acmTrlMemo" runat="server" />
       <asp:Button ID="BtnSend" runat="server" Text="轉入簽案" /></p>
  </form>
</body>
</html>
