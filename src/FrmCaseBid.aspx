<%@ Page AutoEventWireup="false" Inherits="UI.Case.Web.FrmCaseBid" %>
<%@ Register Assembly="ComponentArt.Web.UI" Namespace="ComponentArt.Web.UI" TagPrefix="ComponentArt" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
  <meta charset="utf-8" />
  <title>決標</title>
  <script type="text/javascript">
    // The search button opens the criteria dialog over the awards' lines (stageflag 2); its OK puts the
    // chosen values into TBFindSql and posts back BtnSearch. Mode 2 sees every unit, so the dialog does too.
    function fnCallSearchDialog() {
      var e = window.event;
      if (e) { if (e.preventDefault) e.preventDefault(); e.returnValue = false; }
      window.open("FrmSearch.aspx?mod=<%= strModFlag %>&stageflag=2", "FrmSearch", "width=720,height=420,resizable=yes");
    }
    // Save turns itself off once its postback has started, so a second click cannot post the award twice.
    function DisableAfterSubmit() {
      setTimeout(function () { document.getElementById("BtnSave").disabled = true; }, 0);
    }
  </script>
</head>
<body>
  <form id="form1" runat="server">
    <input type="hidden" id="TBFindSql" runat="server" />
    <input type="hidden" id="TBOrderTxt" runat="server" />
    <input type="hidden" id="TBModFlag" runat="server" />
    <div>
      月份 <asp:DropDownList ID="DDLSortMonth" runat="server" AutoPostBack="True">
        <asp:ListItem Value="0">全部</asp:ListItem><asp:ListItem>1</asp:ListItem><asp:ListItem>2</asp:ListItem><asp:ListItem>3</asp:ListItem>
        <asp:ListItem>4</asp:ListItem><asp:ListItem>5</asp:ListItem><asp:ListItem>6</asp:ListItem><asp:ListItem>7</asp:ListItem>
        <asp:ListItem>8</asp:ListItem><asp:ListItem>9</asp:ListItem><asp:ListItem>10</asp:ListItem><asp:ListItem>11</asp:ListItem>
        <asp:ListItem>12</asp:ListItem></asp:DropDownList>
      單位 <asp:DropDownList ID="DDLSortDep" runat="server" AutoPostBack="True" />
      結案 <asp:DropDownList ID="DDLSortPassFlag" runat="server">
        <asp:ListItem Value="0">未結案</asp:ListItem><asp:ListItem Value="1">已結案</asp:ListItem>
        <asp:ListItem Value="" Selected="True">全部</asp:ListItem></asp:DropDownList>
      <asp:TextBox ID="TBSearchSql" runat="server" AutoPostBack="True" Text="尋找動支編號" onfocus="this.select();" />
      <asp:Button ID="BtnSearch" runat="server" Text="查詢" />
      共 <asp:Label ID="LBRecordCnt" runat="server" /> 筆
    </div>
    <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False" AllowPaging="True" AllowSorting="True" PageSize="10" CellPadding="3">
      <PagerStyle Mode="NumericPages" Position="TopAndBottom" />
      <SelectedItemStyle BackColor="#FFEEBB" />
      <Columns>
        <asp:ButtonColumn Text="選" CommandName="Select" />
        <asp:BoundColumn DataField="acmMonth" HeaderText="月份" SortExpression="M.acmMonth" />
        <asp:BoundColumn DataField="acmNo" HeaderText="案號" SortExpression="M.acmNo" />
        <asp:BoundColumn DataField="acmMarkDate" HeaderText="決行日期" SortExpression="M.acmMarkDate" />
        <asp:BoundColumn DataField="acmWordNum" HeaderText="動支編號" SortExpression="M.acmWordNum" />
        <asp:BoundColumn DataField="acmMoney" HeaderText="核定金額" SortExpression="M.acmMoney" DataFormatString="{0:#,0}" />
        <asp:BoundColumn DataField="BidMoney" HeaderText="決標金額" SortExpression="BidMoney" DataFormatString="{0:#,0}" />
        <asp:BoundColumn DataField="DepName" HeaderText="承辦單位" SortExpression="M.acmWorkUnitNo" />
        <asp:BoundColumn DataField="acmMemo" HeaderText="事由" SortExpression="M.acmMemo" />
        <asp:BoundColumn DataField="acmNo1" HeaderText="再簽" SortExpression="M.acmNo1" />
        <asp:TemplateColumn HeaderText="結案">
          <ItemTemplate><%# Eval("PassText") %><asp:Label ID="LBdgAcmCateGrpFlag" runat="server" Visible="False" Text='<%# Eval("acmCateGrpFlag") %>' />
            <asp:Label ID="LBdgAcmNo1" runat="server" Visible="False" Text='<%# Eval("acmNo1") %>' /></ItemTemplate>
        </asp:TemplateColumn>
        <asp:BoundColumn DataField="acmNo1" Visible="False" />
        <asp:BoundColumn DataField="CkLevel" Visible="False" />
      </Columns>
    </asp:DataGrid>
    <table>
      <tr><td>動支編號</td><td><asp:TextBox ID="TBAcmWordNum" runat="server" ReadOnly="True" /> 子號 <asp:TextBox ID="TBWordSubNum" runat="server" ReadOnly="True" Columns="4" /></td>
          <td>決行日期</td><td><asp:TextBox ID="TBAcmMarkDate" runat="server" ReadOnly="True" Columns="10" /><ComponentArt:Calendar ID="UCDate" runat="server" /></td>
          <td>金額</td><td><asp:TextBox ID="TBAcmMoney" runat="server" ReadOnly="True" Columns="10" /></td></tr>
      <tr><td>註記</td><td colspan="5">
            <asp:CheckBox ID="CBAllowanceFlag" runat="server" Text="零用金" /> <asp:CheckBox ID="CBSeparateFlag" runat="server" Text="分段請款" />
            <asp:CheckBox ID="CBDocFlag" runat="server" Text="公文" /></td></tr>
      <tr><td>審核</td><td colspan="5"><asp:CheckBox ID="CBSecrearyFlag" runat="server" Text="秘書室確認" />
            <asp:CheckBox ID="CBAccPassFlag" runat="server" Text="會計室結案" /></td></tr>
    </table>
    <asp:PlaceHolder ID="PlaceHolder1" runat="server" />
    <asp:PlaceHolder ID="PlaceHolder3" runat="server" />
    <div>
      <asp:Button ID="BtnAdd" runat="server" Text="新增決標" /> <asp:Button ID="BtnEdit" runat="server" Text="修改" />
      <asp:Button ID="BtnDelete" runat="server" Text="刪除" /> <asp:Button ID="BtnSave" runat="server" Text="儲存" />
      <asp:Button ID="BtnCancel" runat="server" Text="取消" />
      <input type="button" id="BtnPrint1" runat="server" value="列印" />
      <asp:Button ID="BtnPrint" runat="server" Text="列印清單" OnClientClick="window.print(); return false;" />
    </div>
  </form>
</body>
</html>
