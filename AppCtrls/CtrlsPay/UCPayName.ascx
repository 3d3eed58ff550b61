<%@ Control AutoEventWireup="false" Inherits="AppCtrls.UCPayName" %>
<fieldset><legend>受款人</legend>
  <asp:DataGrid ID="DGPayName" runat="server" AutoGenerateColumns="False">
    <Columns>
      <asp:BoundColumn DataField="payCode" HeaderText="代號" />
      <asp:BoundColumn DataField="payName" HeaderText="受款人" />
      <asp:BoundColumn DataField="apnMoney" HeaderText="金額" DataFormatString="{0:#,0}" />
      <asp:ButtonColumn Text="刪除" CommandName="Delete" />
    </Columns>
  </asp:DataGrid>
  <asp:DropDownList ID="DDLPayKind" runat="server" AutoPostBack="True">
    <asp:ListItem Value="1">員工</asp:ListItem><asp:ListItem Value="2">廠商</asp:ListItem></asp:DropDownList>
  <asp:DropDownList ID="DDLPayName" runat="server" /> 金額 <asp:TextBox ID="TBPayMoney" runat="server" Columns="10" />
  <asp:Button ID="BtnAddPayName" runat="server" Text="加入受款人" />
</fieldset>
