<%@ Control AutoEventWireup="false" Inherits="AppCtrls.UCActVisa2" %>
<fieldset><legend>決標簽證</legend>
  動支編號 <asp:Label ID="LBWordNum" runat="server" /> 決標合計 <asp:Label ID="LBTotal" runat="server" />
  <asp:DataGrid ID="DGVisa" runat="server" AutoGenerateColumns="False">
    <Columns>
      <asp:BoundColumn DataField="acvNo" HeaderText="原簽證" />
      <asp:BoundColumn DataField="acvPlanCode" HeaderText="計畫" />
      <asp:BoundColumn DataField="OulName" HeaderText="用途別" />
      <asp:BoundColumn DataField="acvMemo" HeaderText="摘要" />
      <asp:BoundColumn DataField="acvBgtMoney" HeaderText="核定金額" DataFormatString="{0:#,0}" />
      <asp:BoundColumn DataField="acvMoney" HeaderText="決標金額" DataFormatString="{0:#,0}" />
      <asp:ButtonColumn Text="刪除" CommandName="Delete" />
    </Columns>
  </asp:DataGrid>
  原簽證 <asp:DropDownList ID="DDLLine" runat="server" />
  決標金額 <asp:TextBox ID="TBAcvMoney" runat="server" Columns="10" />
  <asp:Button ID="BtnAddVisa" runat="server" Text="加入決標" />
</fieldset>
