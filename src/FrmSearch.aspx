<%@ Page AutoEventWireup="false" Inherits="UI.Case.Web.FrmSearch" %>
<!DOCTYPE html>
<html>
<head>
  <meta charset="utf-8" />
  <title>查詢條件</title>
  <base target="_self" />
  <script type="text/javascript">
    // Hands the chosen values (by control ID, URL-encoded) with the stageflag the opener gave to the opener's
    // TBFindSql and starts the opener's search; the opener turns them into its conditions (FrmSearch.FindWhere).
    function fnV(id) { var o = document.getElementById(id); return o ? o.value.replace(/^\s+|\s+$/g, "") : ""; }
    function fnBuildFind() {
      var ids = ["DDLBgtDep", "DDLWorkDep", "DDLMonth", "TBStaff", "TBMemo", "TBMoney", "DDLAccKind", "DDLBgtSource",
                 "DDLWorkUnit", "DDLPlan", "DDLOul", "TBAcvMemo", "TBacvMoney"], q = "", s;
      for (var i = 0; i < ids.length; i++)
        if ((s = fnV(ids[i])) != "") q += "&" + ids[i] + "=" + encodeURIComponent(s);
      return q == "" ? "" : "stageflag=" + encodeURIComponent("<%= strStageFlag %>") + q;
    }
    function fnOK() {
      var w = fnBuildFind();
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
