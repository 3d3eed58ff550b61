<%@ Control AutoEventWireup="false" Inherits="AppCtrls.UCOtherVisa" %>
<fieldset><legend>代支明細</legend>
  動支編號 <asp:Label ID="LBWordNum" runat="server" />
  預算單位 <asp:DropDownList ID="DDLBgtDep" runat="server" AutoPostBack="True" />
  <asp:DataGrid ID="DGVisa" runat="server" AutoGenerateColumns="False">
    <Columns>
      <asp:BoundColumn DataField="acvPlanCode" HeaderText="計畫" />
      <asp:BoundColumn DataField="OulName" HeaderText="用途別" />
      <asp:BoundColumn DataField="acvMemo" HeaderText="摘要" />
      <asp:BoundColumn DataField="acvMoney" HeaderText="金額" DataFormatString="{0:#,0}" />
      <asp:ButtonColumn Text="刪除" CommandName="Delete" />
    </Columns>
  </asp:DataGrid>
  計畫 <asp:DropDownList ID="DDLPlan" runat="server" /> 用途別 <asp:DropDownList ID="DDLOul" runat="server" />
  摘要 <asp:TextBox ID="TBAcvMemo" runat="server" /> 金額 <asp:TextBox ID="TBAcvMoney" runat="server" Columns="10" />
  <asp:Button ID="BtnAddVisa" runat="server" Text="加入明細" /> 合計 <asp:Label ID="LBTotal" runat="server" />
</fieldset>
