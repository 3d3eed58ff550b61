<%@ Control AutoEventWireup="false" Inherits="AppCtrls.UCOtherMain" %>
<fieldset><legend>代支資料</legend>
  動支編號 <asp:TextBox ID="TBAcmWordNum" runat="server" ReadOnly="True" />
  報支日期 <asp:TextBox ID="TBAcmMarkDate" runat="server" Columns="10" />
  補原動支編號 <asp:TextBox ID="TBAcmTopWordNum" runat="server" /><br />
  承辦單位 <asp:DropDownList ID="DDLWorkDep" runat="server" AutoPostBack="True" />
  經辦 <asp:DropDownList ID="DDLStaff" runat="server" />
  金額 <asp:TextBox ID="TBAcmMoney" runat="server" Columns="10" /><br />
  事由 <asp:TextBox ID="TBAcmMemo" runat="server" Columns="60" />
  <div style="<%= strShowByPassFlag %>">單位審核 <asp:Label ID="LBUnitPass" runat="server" /> 會計審核 <asp:Label ID="LBAccPass" runat="server" /></div>
</fieldset>
