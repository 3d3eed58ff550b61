<%@ Page AutoEventWireup="false" Inherits="UI.Case.Web.FrmCaseApply" %>
<%@ Register Assembly="ComponentArt.Web.UI" Namespace="ComponentArt.Web.UI" TagPrefix="ComponentArt" %>
<!DOCTYPE html>
<html>
<head>
  <meta charset="utf-8" />
  <title>簽案</title>
  <script type="text/javascript">
    // The search button opens the criteria dialog; its OK puts the chosen values into TBFindSql and
    // posts back BtnSearch. Modes 2 and 3 see every unit, so the dialog then lists every unit too.
    function fnCallSearchDialog() {
      var e = window.event;
      if (e) { if (e.preventDefault) e.preventDefault(); e.returnValue = false; }
      var mod = "<%= strModFlag %>";
      window.open("FrmSearch.aspx?mod=" + (mod == "2" || mod == "3" ? "2" : mod) + "&stageflag=", "FrmSearch", "width=720,height=420,resizable=yes");
    }
    // Save turns itself off once its postback has started, so a second click cannot post the case twice.
    function DisableAfterSubmit() {
      setTimeout(function () { document.getElementById("BtnSave").disabled = true; }, 0);
    }
    // Adds a phrase the user types to a text box.
    function fnPhrase(id) {
      var s = prompt("片語", "");
      if (s) document.getElementById(id).value += s;
    }
  </script>
</head>
<body>
  <form id="form1" runat="server">
    <input type="hidden" id="TBOtherUnitFlag" runat="server" />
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
    <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False" AllowPaging="True" AllowSorting="True" PageSize="10" CellPadding="3">
      <PagerStyle Mode="NumericPages" Position="TopAndBottom" />
      <SelectedItemStyle BackColor="#FFEEBB" />
      <Columns>
        <asp:ButtonColumn Text="選" CommandName="Select" />
        <asp:BoundColumn DataField="acmWordNum" HeaderText="動支編號" SortExpression="M.acmWordNum" />
        <asp:BoundColumn DataField="acmNo" HeaderText="案號" SortExpression="M.acmNo" />
        <asp:BoundColumn DataField="acmMarkDate" HeaderText="請示日期" SortExpression="M.acmMarkDate" />
        <asp:BoundColumn DataField="acmMoney" HeaderText="金額" SortExpression="M.acmMoney" DataFormatString="{0:#,0}" />
        <asp:BoundColumn DataField="acmSubMemo" HeaderText="事由" SortExpression="M.acmSubMemo" />
        <asp:BoundColumn DataField="DepName" HeaderText="承辦單位" SortExpression="M.acmWorkUnitNo" />
        <asp:BoundColumn DataField="acmWorkUserNo" HeaderText="經辦" SortExpression="M.acmWorkUserNo" />
        <asp:BoundColumn DataField="PassText" HeaderText="審核" />
        <asp:BoundColumn DataField="acmYear" Visible="False" />
        <asp:BoundColumn DataField="BidMoney" Visible="False" />
        <asp:BoundColumn DataField="TmpPayMoney" Visible="False" />
        <asp:BoundColumn DataField="PayMoney" Visible="False" />
        <asp:BoundColumn DataField="acmKidNum" Visible="False" />
        <asp:BoundColumn DataField="acmWordNum" Visible="False" />
        <asp:BoundColumn DataField="acmAutoPrePayFlag" Visible="False" />
      </Columns>
    </asp:DataGrid>
    <table>
      <tr><td>動支編號</td><td><asp:TextBox ID="TBAcmWordNum" runat="server" ReadOnly="True" /> 同號案件 <asp:Label ID="LBShowAllAcmWord" runat="server" /></td>
          <td>請示日期</td><td><asp:TextBox ID="TBAcmMarkDate" runat="server" Columns="10" /><ComponentArt:Calendar ID="UCDate" runat="server" /></td></tr>
      <tr><td>補原動支號</td><td><asp:TextBox ID="TBAcmTopWordNum" runat="server" /> 案號 <asp:TextBox ID="TBAcmNoPrv" runat="server" ReadOnly="True" Columns="5" /></td>
          <td>金額</td><td><asp:TextBox ID="TBAcmMoney" runat="server" /></td></tr>
      <tr><td>承辦單位</td><td><asp:DropDownList ID="DDLWorkDep" runat="server" AutoPostBack="True" /></td>
          <td>經辦</td><td><asp:TextBox ID="TBEmpName" runat="server" Columns="10" /> 承辦人 <asp:DropDownList ID="DDLStaffName" runat="server" />
            電話 <asp:TextBox ID="TBTel" runat="server" Columns="12" /><input type="button" id="BtnTel" runat="server" value="清除" onclick="document.getElementById('TBTel').value='';" /></td></tr>
      <tr><td>事由</td><td colspan="3"><asp:TextBox ID="TBAcmSubMemo" runat="server" Columns="60" />
            <input type="button" id="BtnSubPhrase" runat="server" value="片語" onclick="fnPhrase('TBAcmSubMemo');" /></td></tr>
      <tr><td>說明</td><td colspan="3"><asp:TextBox ID="TBAcmMemo" runat="server" Columns="60" />
            <input type="button" id="BtnPhrase" runat="server" value="片語" onclick="fnPhrase('TBAcmMemo');" /></td></tr>
      <tr><td>受款人</td><td><asp:TextBox ID="TBAcmPayName" runat="server" /></td>
          <td>需求單位</td><td><asp:DropDownList ID="DDLRequireDep" runat="server" /> 請購人 <asp:TextBox ID="TBRequireUserName" runat="server" Columns="10" />
            <ComponentArt:Calendar ID="UCNeedDate" runat="server" /></td></tr>
      <tr><td>基本項目</td><td><asp:DropDownList ID="DDLAcmProdDepCode" runat="server" /></td>
          <td>簽證種類</td><td><asp:DropDownList ID="DDLAcmVisaKind" runat="server" /> 採購方式 <asp:DropDownList ID="DDLAcmProdMethod" runat="server" /></td></tr>
      <tr><td>預付日期</td><td><asp:TextBox ID="TBAcpPrePayDate" runat="server" Columns="10" /><ComponentArt:Calendar ID="UCPrePayDate" runat="server" /></td>
          <td>繳回期程(時)</td><td><asp:TextBox ID="TBAcpPayHour" runat="server" Columns="4" />
            繳回日期 <asp:TextBox ID="TBAcpReturnDate" runat="server" Columns="10" /><ComponentArt:Calendar ID="UCReturnDate" runat="server" /></td></tr>
      <tr><td>註記</td><td colspan="3">
            <asp:CheckBox ID="CBAllowanceFlag" runat="server" Text="零用金" /> <asp:CheckBox ID="CBSeparateFlag" runat="server" Text="分段請款" />
            <asp:CheckBox ID="CBEPayment" runat="server" Text="電子支付" /> <asp:CheckBox ID="CBDocFlag" runat="server" Text="公文" />
            <asp:CheckBox ID="CBAutoBid" runat="server" Text="自動開標" /> <asp:CheckBox ID="CBAutoTempPay" runat="server" Text="自動暫付" />
            <asp:CheckBox ID="CBAddVisa" runat="server" Text="補簽" /> <asp:CheckBox ID="CBSelfProdFlag" runat="server" Text="自辦" />
            <asp:Literal ID="ltCateGrpText" runat="server" Text="案件分類" Visible="False" />
            <asp:DropDownList ID="CBCateGrpFlag" runat="server" AutoPostBack="True" Visible="False">
              <asp:ListItem Value="0">一般</asp:ListItem><asp:ListItem Value="1">案分</asp:ListItem></asp:DropDownList>
            <asp:TextBox ID="TBCateGrpFlag" runat="server" style="display:none" /></td></tr>
      <tr><td>審核</td><td colspan="3"><asp:CheckBox ID="CBAcmUnitPassFlag" runat="server" Text="單位主管審核" />
            <asp:CheckBox ID="CBSecrearyFlag" runat="server" Text="秘書室確認" /> <asp:CheckBox ID="CBAccPassFlag" runat="server" Text="會計室審核" /></td></tr>
    </table>
    <table id="TablePass" runat="server">
      <tr><td><asp:Label ID="LBPassDate" runat="server" Text="審核日期" /></td>
          <td><asp:TextBox ID="TBAcmPassDate" runat="server" Columns="10" /><ComponentArt:Calendar ID="UCPassDate" runat="server" /></td>
          <td>審核意見</td><td><asp:TextBox ID="TBAcmPassMemo" runat="server" Columns="40" /></td></tr>
    </table>
    <asp:PlaceHolder ID="PlaceHolder1" runat="server" />
    <asp:PlaceHolder ID="PlaceHolder2" runat="server" />
    <asp:PlaceHolder ID="PlaceHolder3" runat="server" />
    <asp:PlaceHolder ID="PlaceHolder4" runat="server" />
    <asp:PlaceHolder ID="PlaceHolder5" runat="server" />
    <asp:PlaceHolder ID="PlaceHolder7" runat="server" />
    <div style="<%= strShowFlag %>"><iframe src="<%= strPassFrameSrc %>" width="100%" height="120"></iframe></div>
    <div>
      <asp:Button ID="BtnAdd" runat="server" Text="新增" /> <asp:Button ID="BtnEdit" runat="server" Text="修改" />
      <asp:Button ID="BtnDelete" runat="server" Text="刪除" /> <asp:Button ID="BtnSave" runat="server" Text="儲存" />
      <asp:Button ID="BtnCancel" runat="server" Text="取消" />
      <input type="button" id="BtnPrint1" runat="server" value="列印" onclick="window.print();" />
      <asp:Button ID="BtnPrint" runat="server" Text="列印清單" OnClientClick="window.print(); return false;" />
    </div>
  </form>
</body>
</html>
