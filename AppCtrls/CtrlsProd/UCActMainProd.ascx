<%@ Control AutoEventWireup="false" Inherits="AppCtrls.UCActMainProd" %>
<fieldset><legend>原預算及報價</legend>
  原預算金額 <asp:TextBox ID="TBBgtMoney" runat="server" Columns="10" />
  報價日期 <asp:TextBox ID="TBQuotDate" runat="server" Columns="10" />
  報價金額 <asp:TextBox ID="TBQuotMoney" runat="server" Columns="10" />
  廠商 <asp:Label ID="LBFac" runat="server" />
</fieldset>
