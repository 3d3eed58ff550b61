<%@ Page AutoEventWireup="false" Inherits="UI.Case.Web.FrmCysalinOther" %>
<%@ Register Assembly="ComponentArt.Web.UI" Namespace="ComponentArt.Web.UI" TagPrefix="ComponentArt" %>
<!DOCTYPE html>
<html>
<head>
  <meta charset="utf-8" />
  <title>其他-代支</title>
  <script type="text/javascript">
    // The search button opens the criteria dialog on the payments' visa lines (stageflag P); its OK
    // puts the chosen values into TBFindSql and posts back BtnSearch. Modes 2 and 3 see every unit.
    function fnCallSearchDialog() {
      var e = window.event;
      if (e) { if (e.preventDefault) e.preventDefault(); e.returnValue = false; }
      var mod = document.getElementById("TBModFlag").value;
      window.open("FrmSearch.aspx?mod=" + (mod == "2" || mod == "3" ? "2" : mod) + "&stageflag=P", "FrmSearch", "width=720,height=420,resizable=yes");
    }
    // Save turns itself off once its postback has started, so a second click cannot post the case twice.
    function DisableAfterSubmit() {
      setTimeout(function () { document.getElementById("BtnSave").disabled = true; }, 0);
    }
    // The report chosen in DDLReport, for the case the query string names.
    function fnCallReportMenu(qs) {
      window.open("../UI.Comm.Web/FrmReportMenu.aspx?report=" + document.getElementById("DDLReport").value + qs, "FrmReportMenu", "width=800,height=600,resizable=yes");
    }
    // The payment's detail dialog; what it returns is kept in TBPayDtlData.
    function fnCallPayDtlDialog(qs) {
      var w = window.open("../UI.Comm.Web/FrmPayDtlData.aspx?" + qs.substring(1), "FrmPayDtlData", "width=800,height=600,resizable=yes");
      if (w) w.onunload = function () { if (w.returnValue) document.getElementById("TBPayDtlData").value = w.returnValue; };
    }
  </script>
</head>
<body>
  <form id="form1" runat="server">
    <input type="hidden" id="TBOtherUnitFlag" runat="server" />
    <input type="hidden" id="TBFindSql" runat="server" />
    <input type="hidden" id="TBOrderTxt" runat="server" />
    <input type="hidden" id="TBModFlag" runat="server" />
    <input type="hidden" id="TBPayDtlData" runat="server" />
    <div>
      月份 <asp:DropDownList ID="DDLSortMonth" runat="server" AutoPostBack="True">
        <asp:ListItem Value="0">全部</asp:ListItem><asp:ListItem>1</asp:ListItem><asp:ListItem>2</asp:ListItem><asp:ListItem>3</asp:ListItem>
        <asp:ListItem>4</asp:ListItem><asp:ListItem>5</asp:ListItem><asp:ListItem>6</asp:ListItem><asp:ListItem>7</asp:ListItem>
        <asp:ListItem>8</asp:ListItem><asp:ListItem>9</asp:ListItem><asp:ListItem>10</asp:ListItem><asp:ListItem>11</asp:ListItem>
        <asp:ListItem>12</asp:ListItem></asp:DropDownList>
      單位 <asp:DropDownList ID="DDLSortDep" runat="server" AutoPostBack="True" />
      審核 <asp:DropDownList ID="DDLSortAccPassFlag" runat="server" AutoPostBack="True">
        <asp:ListItem Value="0">未審核</asp:ListItem><asp:ListItem Value="1">已審核</asp:ListItem>
        <asp:ListItem Value="" Selected="True">全部</asp:ListItem></asp:DropDownList>
      <asp:TextBox ID="TBSearchSql" runat="server" AutoPostBack="True" Text="尋找動支編號" onfocus="this.select();" />
      <asp:Button ID="BtnSearch" runat="server" Text="查詢" />
      共 <asp:Label ID="LBRecordCnt" runat="server" /> 筆 <asp:Label ID="Label1" runat="server" />
    </div>
    <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False" AllowPaging="True" AllowSorting="True" PageSize="10" CellPadding="3">
      <PagerStyle Mode="NumericPages" Position="TopAndBottom" />
      <SelectedItemStyle BackColor="#FFEEBB" />
      <Columns>
        <asp:ButtonColumn Text="選" CommandName="Select" />
        <asp:BoundColumn DataField="acmMonth" HeaderText="月份" SortExpression="M.acmMonth" />
        <asp:BoundColumn DataField="acmNo" HeaderText="案號" SortExpression="M.acmNo" />
        <asp:BoundColumn DataField="acmMarkDate" HeaderText="報支日期" SortExpression="M.acmMarkDate" />
        <asp:BoundColumn DataField="acmWordNum" HeaderText="動支編號" SortExpression="M.acmWordNum" />
        <asp:BoundColumn DataField="acmMoney" HeaderText="金額" SortExpression="M.acmMoney" DataFormatString="{0:#,0}" />
        <asp:BoundColumn DataField="acmSubMemo" HeaderText="事由" SortExpression="M.acmSubMemo" />
        <asp:BoundColumn DataField="DepName" HeaderText="承辦單位" SortExpression="M.acmWorkUnitNo" />
        <asp:BoundColumn DataField="PassText" HeaderText="審核" />
        <asp:BoundColumn DataField="acmYear" Visible="False" />
        <asp:BoundColumn DataField="acmNoParent" Visible="False" />
      </Columns>
    </asp:DataGrid>
    <asp:PlaceHolder ID="PlaceHolder1" runat="server" />
    <table>
      <tr><td>基本項目</td><td><asp:DropDownList ID="DDLAcmProdDepCode" runat="server" Enabled="False" /></td>
          <td>簽證種類</td><td><asp:DropDownList ID="DDLAcmVisaKind" runat="server" Enabled="False" /> 採購方式 <asp:DropDownList ID="DDLAcmProdMethod" runat="server" Enabled="False" /></td></tr>
      <tr><td>註記</td><td colspan="3">
            <asp:CheckBox ID="CBAllowanceFlag" runat="server" Text="零用金" /> <asp:CheckBox ID="CBSeparateFlag" runat="server" Text="分段請款" />
            <asp:CheckBox ID="CBEPayment" runat="server" Text="等值付款" /> <asp:CheckBox ID="CBDocFlag" runat="server" Text="公文" />
            <asp:CheckBox ID="CBAutoTempPay" runat="server" Text="自動代收付" /> <asp:CheckBox ID="CBAddVisa" runat="server" Text="補簽" /></td></tr>
      <tr><td>審核</td><td colspan="3"><asp:CheckBox ID="CBAcmUnitPassFlag" runat="server" Text="單位主管審核" />
            <asp:CheckBox ID="CBSecrearyFlag" runat="server" Text="秘書室確認" /> <asp:CheckBox ID="CBAccPassFlag" runat="server" Text="會計室審核" /></td></tr>
    </table>
    <table id="TablePass" runat="server">
      <tr><td><asp:Label ID="LBPassDate" runat="server" Text="審核日期" /></td>
          <td><asp:TextBox ID="TBAcmPassDate" runat="server" Columns="10" /><ComponentArt:Calendar ID="UCPassDate" runat="server" /></td>
          <td>審核意見</td><td><asp:TextBox ID="TBAcmPassMemo" runat="server" Columns="40" /></td></tr>
    </table>
    <div id="divdatamsg" runat="server"><asp:Label ID="LBDataMsg" runat="server" ForeColor="Red" /></div>
    <asp:PlaceHolder ID="PlaceHolder2" runat="server" />
    <asp:PlaceHolder ID="PlaceHolder6" runat="server" />
    <div style="<%= strShowFlagByAcmKidNum %>">
      <asp:PlaceHolder ID="PlaceHolder3" runat="server" />
      <asp:PlaceHolder ID="PlaceHolder4" runat="server" />
    </div>
    <asp:PlaceHolder ID="PlaceHolder5" runat="server" />
    <asp:PlaceHolder ID="PlaceHolder7" runat="server" />
    <asp:PlaceHolder ID="PlaceHolder8" runat="server" />
    <asp:PlaceHolder ID="PlaceHolder9" runat="server" />
    <iframe src="<%= strPassFrameSrc %>" width="100%" height="120"></iframe>
    <div>
      <asp:Button ID="BtnAdd" runat="server" Text="新增" /> <asp:Button ID="BtnEdit" runat="server" Text="修改" />
      <asp:Button ID="BtnDelete" runat="server" Text="刪除" /> <asp:Button ID="BtnSave" runat="server" Text="儲存" />
      <asp:Button ID="BtnCancel" runat="server" Text="取消" />
      <asp:DropDownList ID="DDLReport" runat="server">
        <asp:ListItem Value="1">報支單</asp:ListItem><asp:ListItem Value="2">黏貼憑證</asp:ListItem></asp:DropDownList>
      <input type="button" id="BtnPrint1" runat="server" value="列印" />
      <input type="button" id="BtnPayDtlData" runat="server" value="付款明細" />
    </div>
  </form>
</body>
</html>
