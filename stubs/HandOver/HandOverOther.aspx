<%@ Page AutoEventWireup="false" Inherits="HandOver.HandOverOtherPage" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>轉入報支 (hand-over stand-in)</title></head>
<body>
  <form id="form1" runat="server">
    <p>Hand-over stand-in: records of another subsystem, sent to the payment page to be paid.</p>
    <p><asp:DropDownList ID="DDLKind" runat="server" AutoPostBack="True">
         <asp:ListItem Value="Extra">值班費</asp:ListItem><asp:ListItem Value="STrl">短差費</asp:ListItem>
         <asp:ListItem Value="Travel">差旅費</asp:ListItem></asp:DropDownList>
       <asp:CheckBoxList ID="CBLRecord" runat="server" RepeatLayout="Flow" />
       <asp:Button ID="BtnSend" runat="server" Text="轉入報支" /></p>
  </form>
</body>
</html>
