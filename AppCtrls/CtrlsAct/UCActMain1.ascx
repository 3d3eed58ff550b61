<%@ Control AutoEventWireup="false" Inherits="AppCtrls.UCActMain1" %>
<fieldset><legend>再簽</legend>
  再簽次號 <asp:DropDownList ID="DDLAcmNo1" runat="server" AutoPostBack="True" />
  再簽日期 <asp:TextBox ID="TBMarkDate" runat="server" Columns="10" />
  承辦單位 <asp:DropDownList ID="DDLWorkDep" runat="server" />
  經辦 <asp:TextBox ID="TBWorkUser" runat="server" Columns="10" />
  金額 <asp:TextBox ID="TBMoney" runat="server" Columns="10" ReadOnly="True" /><br />
  事由 <asp:TextBox ID="TBMemo" runat="server" Columns="60" />
</fieldset>
