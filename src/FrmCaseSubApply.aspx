<%@ Page AutoEventWireup="false" Inherits="UI.Case.Web.FrmCaseSubApply" %>
<!DOCTYPE html>
<html>
<head>
  <meta charset="utf-8" />
  <title>再簽</title>
  <script type="text/javascript">
    // The search button opens the criteria dialog over the re-signs' lines (stageflag 1); its OK puts the
    // chosen values into TBFindSql and posts back BtnSearch. Mode 2 sees every unit, so the dialog does too.
    function fnCallSearchDialog() {
      var e = window.event;
      if (e) { if (e.preventDefault) e.preventDefault(); e.returnValue = false; }
      var mod = "<%= strModFlag %>";
      window.open("FrmSearch.aspx?mod=" + mod + "&stageflag=1", "FrmSearch", "width=720,height=420,resizable=yes");
    }
    // Save turns itself off once its postback has started, so a second click cannot post the re-sign twice.
    function DisableAfterSubmit() {
      setTimeout(function () { document.getElementById("BtnSave").disabled = true; }, 0);
    }
    // The report menu of the reports subsystem (not part of this program), for the case and re-sign in qs.
    function fnCallReportMenu(qs) {
      window.open("../UI.Report.Web/FrmReportMenu.aspx?" + qs.substring(1), "ReportMenu", "width=720,height=480,resizable=yes");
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
      審核 <asp:DropDownList ID="DDLSortPassFlag" runat="server" AutoPostBack="True">
        <asp:ListItem Value="0">未審核</asp:ListItem><asp:ListItem Value="1">已審核</asp:ListItem>
        <asp:ListItem Value="" Selected="True">全部</asp:ListItem></asp:DropDownList>
      <asp:TextBox ID="TBSearchSql" runat="server" AutoPostBack="True" Text="尋找動支編號" onfocus="this.select();" />
      <asp:Button ID="BtnSearch" runat="server" Text="查詢" />
      共 <asp:Label ID="LBRecordCnt" runat="server" /> 筆
    </div>
    <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="10" CellPadding="3">
      <PagerStyle Mode="NumericPages" Position="TopAndBottom" />
      <SelectedItemStyle BackColor="#FFEEBB" />
      <Columns>
        <asp:ButtonColumn Text="選" CommandName="Select" />
        <asp:BoundColumn DataField="ReSignCnt" HeaderText="再簽數" />
        <asp:BoundColumn DataField="acmNo" HeaderText="案號" />
        <asp:BoundColumn DataField="acmMarkDate" HeaderText="請示日期" />
        <asp:BoundColumn DataField="acmWordNum" HeaderText="動支編號" />
        <asp:BoundColumn DataField="acmMoney" HeaderText="金額" DataFormatString="{0:#,0}" />
        <asp:BoundColumn DataField="DepName" HeaderText="承辦單位" />
        <asp:BoundColumn DataField="acmWorkUserNo" HeaderText="經辦" />
        <asp:BoundColumn DataField="acmMemo" HeaderText="事由" />
        <asp:BoundColumn DataField="acmYear" Visible="False" />
        <asp:BoundColumn DataField="BidCnt" Visible="False" />
        <asp:BoundColumn DataField="PayCnt" Visible="False" />
      </Columns>
    </asp:DataGrid>
    <table>
      <tr><td>動支編號</td><td><asp:TextBox ID="TBAcmWordNum" runat="server" ReadOnly="True" /> 子號 <asp:TextBox ID="TBWordSubNum" runat="server" ReadOnly="True" Columns="4" /></td>
          <td>請示日期</td><td><asp:TextBox ID="TBAcmMarkDate" runat="server" ReadOnly="True" Columns="10" /></td>
          <td>金額</td><td><asp:TextBox ID="TBAcmMoney" runat="server" ReadOnly="True" Columns="10" /></td></tr>
      <tr><td>註記</td><td colspan="5">
            <asp:CheckBox ID="CBAllowanceFlag" runat="server" Text="零用金" /> <asp:CheckBox ID="CBSeparateFlag" runat="server" Text="分段請款" />
            <asp:CheckBox ID="CBEPayment" runat="server" Text="電子支付" /> <asp:CheckBox ID="CBDocFlag" runat="server" Text="公文" />
            <asp:CheckBox ID="CBAutoBid" runat="server" Text="自動開標" /> <asp:CheckBox ID="CBAutoTempPay" runat="server" Text="自動暫付" /></td></tr>
      <tr><td>審核</td><td colspan="5"><asp:CheckBox ID="CBAcmUnitPassFlag" runat="server" Text="單位會計審核" />
            <asp:CheckBox ID="CBSecrearyFlag" runat="server" Text="主管審核" /> <asp:CheckBox ID="CBAccPassFlag" runat="server" Text="會計室審核" /></td></tr>
    </table>
    <table id="TablePass" runat="server">
      <tr><td><asp:Label ID="LBPassDate" runat="server" Text="審核日期" /></td><td><asp:TextBox ID="TBAcmPassDate" runat="server" Columns="10" /></td></tr>
    </table>
    <asp:PlaceHolder ID="PlaceHolder1" runat="server" />
    <asp:PlaceHolder ID="PlaceHolder2" runat="server" />
    <asp:PlaceHolder ID="PlaceHolder3" runat="server" />
    <asp:PlaceHolder ID="PlaceHolder4" runat="server" />
    <asp:PlaceHolder ID="PlaceHolder7" runat="server" />
    <div>
      <asp:Button ID="BtnAdd" runat="server" Text="新增再簽" /> <asp:Button ID="BtnEdit" runat="server" Text="修改" />
      <asp:Button ID="BtnDelete" runat="server" Text="刪除" /> <asp:Button ID="BtnSave" runat="server" Text="儲存" />
      <asp:Button ID="BtnCancel" runat="server" Text="取消" />
      <input type="button" id="BtnPrint1" runat="server" value="列印" />
      <asp:Button ID="BtnPrint" runat="server" Text="列印清單" OnClientClick="window.print(); return false;" />
    </div>
  </form>
</body>
</html>
