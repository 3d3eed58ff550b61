<%@ Control AutoEventWireup="false" Inherits="AppCtrls.UCProdApply" %>
<fieldset><legend>請購品項</legend>
  <asp:DataGrid ID="DGProd" runat="server" AutoGenerateColumns="False">
    <Columns>
      <asp:BoundColumn DataField="apdName" HeaderText="品名" />
      <asp:BoundColumn DataField="apdQty" HeaderText="數量" DataFormatString="{0:#,0.##}" />
      <asp:BoundColumn DataField="apdPrice" HeaderText="單價" DataFormatString="{0:#,0.##}" />
      <asp:BoundColumn DataField="apdMoney" HeaderText="金額" DataFormatString="{0:#,0}" />
      <asp:ButtonColumn Text="刪除" CommandName="Delete" />
    </Columns>
  </asp:DataGrid>
  品名 <asp:TextBox ID="TBName" runat="server" /> 數量 <asp:TextBox ID="TBQty" runat="server" Columns="5" />
  單價 <asp:TextBox ID="TBPrice" runat="server" Columns="8" /> <asp:Button ID="BtnAddItem" runat="server" Text="加入品項" />
  合計 <asp:Label ID="LBTotal" runat="server" /><br />
  報價廠商 <asp:TextBox ID="TBFac1" runat="server" /> <asp:TextBox ID="TBFac2" runat="server" /> <asp:TextBox ID="TBFac3" runat="server" />
  得標廠商 <asp:TextBox ID="TBFac" runat="server" />
</fieldset>
