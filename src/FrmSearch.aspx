<%@ Page AutoEventWireup="false" Inherits="UI.Case.Web.FrmSearch" %>
<!DOCTYPE html>
<html>
<head>
  <meta charset="utf-8" />
  <title>查詢條件</title>
  <base target="_self" />
  <script type="text/javascript">
    // Builds the chosen conditions into a WHERE fragment on the opener's alias M (actMain), puts it
    // into the opener's TBFindSql and starts the opener's search. Conditions on budget lines look
    // into the visa table of the stage the opener gives in stageflag.
    function fnQ(s) { return "'" + s.replace(/'/g, "''") + "'"; }
    function fnV(id) { var o = document.getElementById(id); return o ? o.value.replace(/^\s+|\s+$/g, "") : ""; }
    function fnNum(s) { s = s.replace(/,/g, ""); return isNaN(parseFloat(s)) ? "" : String(parseFloat(s)); }
    function fnBuildWhere() {
      var w = "", x = "", s;
      var tbl = { "1": "actVisa1", "2": "actVisa2", "P": "actPayVisa" }["<%= strStageFlag %>"] || "actVisa";
      if ((s = fnV("DDLBgtDep")) != "") w += " And IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)=" + fnQ(s);
      if ((s = fnV("DDLWorkDep")) != "") w += " And M.acmWorkUnitNo=" + fnQ(s);
      if ((s = fnV("DDLMonth")) != "") w += " And M.acmMonth=" + parseInt(s, 10);
      if ((s = fnV("TBStaff")) != "") w += " And M.acmWorkUserNo Like " + fnQ("%" + s + "%");
      if ((s = fnV("TBMemo")) != "") w += " And M.acmMemo Like " + fnQ("%" + s + "%");
      if ((s = fnNum(fnV("TBMoney"))) != "") w += " And M.acmMoney=" + s;
      if ((s = fnV("DDLAccKind")) != "") x += " And P.ackCode=" + fnQ(s);
      if ((s = fnV("DDLBgtSource")) != "") x += " And P.bgsCode=" + fnQ(s);
      if ((s = fnV("DDLWorkUnit")) != "") x += " And P.bizCode=" + fnQ(s);
      if ((s = fnV("DDLPlan")) != "") x += " And V.acvPlanCode=" + fnQ(s);
      if ((s = fnV("DDLOul")).indexOf(":") > 0) x += " And V.codCodeVer=" + parseInt(s.split(":")[0], 10) + " And V.oulOutlayCode=" + fnQ(s.split(":")[1]);
      if ((s = fnV("TBAcvMemo")) != "") x += " And V.acvMemo Like " + fnQ("%" + s + "%");
      if ((s = fnNum(fnV("TBacvMoney"))) != "") x += " And V.acvMoney=" + s;
      if (x != "") w += " And Exists (Select * From " + tbl + " V Left Join codPlan P On P.plnYear=V.acmYear And P.plnCode=V.acvPlanCode" +
                        " Where V.acmYear=M.acmYear And V.acmNo=M.acmNo" + x + ")";
      return w;
    }
    function fnOK() {
      var w = fnBuildWhere();
      if (window.opener && !window.opener.closed) {
        window.opener.document.getElementById("TBFindSql").value = w;
        window.opener.__doPostBack("BtnSearch", "");
      }
      window.close();
    }
  </script>
</head>
<body>
  <form id="form1" runat="server">
    <table>
      <tr><td>預算單位</td><td><asp:DropDownList ID="DDLBgtDep" runat="server" /></td>
          <td>承辦單位</td><td><asp:DropDownList ID="DDLWorkDep" runat="server" /></td></tr>
      <tr><td>科目種類</td><td><asp:DropDownList ID="DDLAccKind" runat="server" /></td>
          <td>預算來源</td><td><asp:DropDownList ID="DDLBgtSource" runat="server" /></td></tr>
      <tr><td>業務單位</td><td><asp:DropDownList ID="DDLWorkUnit" runat="server" /></td>
          <td>月份</td><td><asp:DropDownList ID="DDLMonth" runat="server">
            <asp:ListItem Value="">......</asp:ListItem><asp:ListItem>1</asp:ListItem><asp:ListItem>2</asp:ListItem>
            <asp:ListItem>3</asp:ListItem><asp:ListItem>4</asp:ListItem><asp:ListItem>5</asp:ListItem><asp:ListItem>6</asp:ListItem>
            <asp:ListItem>7</asp:ListItem><asp:ListItem>8</asp:ListItem><asp:ListItem>9</asp:ListItem><asp:ListItem>10</asp:ListItem>
            <asp:ListItem>11</asp:ListItem><asp:ListItem>12</asp:ListItem></asp:DropDownList></td></tr>
      <tr><td>計畫</td><td><asp:DropDownList ID="DDLPlan" runat="server" AutoPostBack="True" /></td>
          <td>用途別</td><td><asp:DropDownList ID="DDLOul" runat="server" /></td></tr>
      <tr><td>支付方式</td><td><asp:DropDownList ID="DDLPayKind" runat="server"><asp:ListItem Value="">......</asp:ListItem></asp:DropDownList></td>
          <td>承辦人</td><td><asp:TextBox ID="TBStaff" runat="server" /></td></tr>
      <tr><td>摘要</td><td><asp:TextBox ID="TBMemo" runat="server" /></td>
          <td>金額</td><td><asp:TextBox ID="TBMoney" runat="server" /></td></tr>
      <tr><td>預算摘要</td><td><asp:TextBox ID="TBAcvMemo" runat="server" /></td>
          <td>預算金額</td><td><asp:TextBox ID="TBacvMoney" runat="server" /></td></tr>
    </table>
    <input type="button" id="BtnOK" runat="server" value="確定" onclick="fnOK();" />
  </form>
</body>
</html>
