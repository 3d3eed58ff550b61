<%@ Control AutoEventWireup="false" Inherits="AppCtrls.UCActMain2" %>
<fieldset><legend>決標</legend>
  決標次號 <asp:DropDownList ID="DDLAcmNo2" runat="server" AutoPostBack="True" />
  決標日期 <asp:TextBox ID="TBMarkDate" runat="server" Columns="10" />
  決標金額 <asp:TextBox ID="TBMoney" runat="server" Columns="10" ReadOnly="True" /><br />
  事由 <asp:TextBox ID="TBMemo" runat="server" Columns="60" />
</fieldset>
