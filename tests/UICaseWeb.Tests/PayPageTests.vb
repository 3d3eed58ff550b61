Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The payment pages' test classes (FrmCaseOther, FrmCysalinOther): their pages differ only in the IDs of the case's
''' main sub-form and of its payment lines, in the kind of their main menu entry and in the menu entries' names. The
''' tasks and rules that read the same on both pages are here, run for each.
''' </summary>
Public MustInherit Class PayPageTests
    Private ReadOnly strMain, strVisa, strKind, strClerk, strProdMenu As String

    Protected Sub New(main As String, visa As String, kind As String, clerk As String, prodMenu As String)
        strMain = main : strVisa = visa : strKind = kind : strClerk = clerk : strProdMenu = prodMenu
    End Sub

    ''' <summary>The acmNo of the case the main sub-form shows.</summary>
    Protected Function Current(b As Browser) As String
        Return b.Doc.GetElementbyId(strMain & "_TBAcmWordNum").GetAttributeValue("title", "")
    End Function

    Protected Shared Function Pay(no As Integer) As Dictionary(Of String, Object)
        Return Row("SELECT * FROM actpay WHERE acmyear=@p0 AND acmno=@p1", Year, no)
    End Function

    Protected Sub AddLine(b As Browser, money As Integer, Optional plan As String = "P01", Optional outlay As String = "1:2051")
        b.Fields(strVisa & "$DDLPlan") = plan : b.Fields(strVisa & "$DDLOul") = outlay : b.Fields(strVisa & "$TBAcvMoney") = money.ToString()
        b.Click(strVisa & "$BtnAddVisa")
    End Sub

    ''' <summary>Adds a case on the open page: one payment line of the money, then Save; its acmNo (0 when it was not saved).</summary>
    Protected Function AddCase(b As Browser, subject As String, money As Integer, Optional more As Action(Of Browser) = Nothing,
                               Optional plan As String = "P01", Optional outlay As String = "1:2051") As Integer
        b.Click("BtnAdd")
        AddLine(b, money, plan, outlay)
        b.Fields(strMain & "$TBAcmMemo") = subject : b.Fields(strMain & "$TBAcmMoney") = money.ToString()
        more?.Invoke(b)
        b.Click("BtnSave")
        Dim r = Browser.Rows("SELECT acmno FROM actmain WHERE acmsubmemo=@p0", subject)
        Return If(r.Count = 0, 0, CInt(r.Single()("acmno")))
    End Function

    ''' <summary>A case of the kind (by default the main menu entry's) written straight into the database, with its payment of one line.</summary>
    Protected Function InsertCase(unit As String, month As Integer, money As Integer, Optional unitPass As String = "0", Optional kind As String = Nothing,
                                  Optional lineUnit As String = Nothing, Optional empNo As String = "x") As Integer
        Dim no = CInt(Row("INSERT INTO actmain (acmyear, acmno, acmkidnum, acmmonth, acmwordnum, acmmarkdate, acmworkunitno, acmempno, acmmoney, acmsubmemo, acmunitpassflag)" &
                          " SELECT @p0, n, @p5, @p2, @p0::text || lpad(n::text, 5, '0'), make_date(@p0 + 1911, @p2, 1), @p1, @p6, @p3, 'm' || n, @p4" &
                          " FROM (SELECT COALESCE(MAX(acmno), 0) + 1 AS n FROM actmain WHERE acmyear=@p0) s RETURNING acmno", Year, unit, month, money, unitPass, If(kind, strKind), empNo)("acmno"))
        Browser.Rows("INSERT INTO actpay (acmyear, acmno, acppayyear, acppayno, acmno1, acpmoney) VALUES (@p0, @p1, @p0, 1, 0, @p2);" &
                     " INSERT INTO actpayvisa (acmyear, acmno, acppayyear, acppayno, acvno, acvbgtdepcode, acvplancode, codcodever, ouloutlaycode, acvmemo, acvmoney, acmnoprv)" &
                     " VALUES (@p0, @p1, @p0, 1, 1, @p3, 'P01', 1, '2051', 'line' || @p1, @p2, @p1)", Year, no, money, If(lineUnit, unit))
        Return no
    End Function

    ''' <summary>
    ''' After a pass or an unpass the page shows what the database holds (the box, 審核日期 and the main sub-form's 會計審核
    ''' label, passDate "" for none), and the final date is the pass date.
    ''' </summary>
    Protected Sub AssertPassShown(b As Browser, no As Integer, passDate As String)
        Assert.Equal((passDate <> "", passDate, If(passDate = "", "", "張會計 " & passDate)),
                     (Checked(b, "CBAccPassFlag"), Value(b, "TBAcmPassDate"), b.Doc.GetElementbyId(strMain & "_LBAccPass").InnerText.Trim()))
        Assert.Equal(CaseRow(no)("acmpassdate"), CaseRow(no)("acmfinaldate"))
    End Sub

    ' ---- the tasks both pages share ----

    <Fact>
    Public Sub EditCancelAndDeleteAfterTwoConfirmations()
        Dim b = Browser.SignIn(1).OpenMenu(strClerk)
        Dim no = AddCase(b, Tag(), 400)
        b.Click("BtnEdit")
        Dim subject = Tag()
        b.Fields(strMain & "$TBAcmMemo") = subject : b.Fields(strMain & "$TBAcmMoney") = "500" : b.Check("CBDocFlag")
        AddLine(b, 100)
        b.Click("BtnSave")
        Assert.Equal(subject & "|500|1|500", Vals(CaseRow(no), "acmsubmemo", "acmmoney", "acmprodlevelkind") & "|" & Vals(Pay(no), "acpmoney"))
        Assert.Equal(2, Rows("actpayvisa", no))
        ' The page shows the case as saved, and a second save in the same visit keeps it.
        Assert.Equal((subject, "500", True), (Value(b, strMain & "_TBAcmMemo"), Value(b, strMain & "_TBAcmMoney"), Checked(b, "CBDocFlag")))
        b.Click("BtnEdit")
        subject = Tag()
        b.Fields(strMain & "$TBAcmMemo") = subject
        b.Click("BtnSave")
        Assert.Equal(subject & "|500|1", Vals(CaseRow(no), "acmsubmemo", "acmmoney", "acmprodlevelkind"))
        b.Click("BtnEdit")
        b.Fields(strMain & "$TBAcmMemo") = "不存"
        b.Click("BtnCancel")
        Assert.Equal((subject, subject), (Value(b, strMain & "_TBAcmMemo"), Vals(CaseRow(no), "acmsubmemo")))
        Assert.Equal(2, Regex.Matches(b.Doc.GetElementbyId("BtnDelete").GetAttributeValue("onclick", ""), "confirm\(").Count)
        b.Click("BtnDelete")
        Assert.All({"actmain", "actpay", "actpayvisa", "actpaystage", "actpayname"}, Sub(t) Assert.Equal(0, Rows(t, no)))
        Assert.DoesNotContain(no.ToString(), Grid(b).Select(Function(r) r(2)))
    End Sub

    <Fact>
    Public Sub ProdExShowsAndSavesTheProcurementAndProductSubForms()
        Dim b = Browser.SignIn(1).OpenMenu(strProdMenu)
        Assert.Contains("display:block", b.Doc.GetElementbyId("UCProdApply_DGProd").ParentNode.ParentNode.OuterHtml)
        Dim no = AddCase(b, Tag(), 300, Sub(x)
                                            x.Fields("UCProdApply$TBName") = "紙" : x.Fields("UCProdApply$TBQty") = "3" : x.Fields("UCProdApply$TBPrice") = "100"
                                            x.Click("UCProdApply$BtnAddItem")
                                            x.Fields("UCProdApply$TBFac1") = "大成文具行" : x.Fields("UCProdApply$TBFac") = "大成文具行"
                                            x.Fields("UCActMainProd$TBQuotMoney") = "300"
                                        End Sub)
        Assert.Equal("ProdEx", Vals(CaseRow(no), "acmkidnum"))
        Assert.Equal("紙|300", Vals(Row("SELECT * FROM actmainproddtl WHERE acmyear=@p0 AND acmno=@p1", Year, no), "apdname", "apdmoney"))
        Assert.Equal("大成文具行|大成文具行|300", Vals(Row("SELECT * FROM actmainprod WHERE acmyear=@p0 AND acmno=@p1", Year, no), "acmprodfac1", "acmprodfac", "acmquotmoney"))
        Assert.Contains("紙", b.Doc.GetElementbyId("UCProdApply_DGProd").InnerText)
    End Sub

    ' ---- the rules both pages share ----

    <Fact>
    Public Sub AfterASearchTheFormAndButtonsFollowTheFoundCase()
        Dim passed = InsertCase("03", Date.Today.Month, 10, unitPass:="1")
        Dim b = Find(Browser.SignIn(1).OpenMenu(strClerk), passed)
        Assert.True(Disabled(b, "BtnEdit"))
        Dim subject = Tag()
        Dim open = InsertCase("03", Date.Today.Month, 20)
        Browser.Rows("UPDATE actmain SET acmsubmemo=@p2, acmmemo=@p2 WHERE acmyear=@p0 AND acmno=@p1", Year, open, subject)
        b.Fields("TBFindSql") = "TBMemo=" & subject
        b.PostBack("BtnSearch")
        Assert.Equal(open.ToString(), Current(b))
        Assert.False(Checked(b, "CBAcmUnitPassFlag"))
        Assert.False(Disabled(b, "BtnEdit"))
    End Sub

    <Fact>
    Public Sub ABudgetLineRefusesWhatItHasNotGotUpToEachMonthFromTheCasesMonthOn()
        Browser.Rows("DELETE FROM actpayvisa WHERE acmyear=@p0 AND acvplancode='P02' AND ouloutlaycode='2054'", Year)
        Dim m = Date.Today.Month, budget = 3000 * m
        Dim b = Browser.SignIn(1).OpenMenu(strClerk)
        Assert.Equal(0, AddCase(b, Tag(), budget + 1, plan:="P02", outlay:="1:2054"))
        Assert.Equal({$"預算不足，無法存檔：{vbCrLf}{Year}年度 單位 03 計畫 P02 用途別 2054 截至 {m} 月預算 {budget:#,0} 元，已用 {budget + 1:#,0} 元，超出 1 元。"}, b.Alerts())
        b.Click("BtnCancel")
        Assert.NotEqual(0, AddCase(b, Tag(), budget, plan:="P02", outlay:="1:2054"))
        ' One more in January fits January's amount but not what is left up to this month.
        Assert.Equal(0, AddCase(b, Tag(), 1, Sub(x) x.Fields(strMain & "$TBAcmMarkDate") = $"{Year}/01/02", "P02", "1:2054"))
        Assert.Contains($"截至 {m} 月", b.Alerts().Single())
    End Sub

    <Fact>
    Public Sub APaymentDrawingOnAnotherCaseCannotBeChangedOrDeleted()
        Dim parent = InsertCase("03", Date.Today.Month, 10, kind:="Case")
        Dim no = InsertCase("03", Date.Today.Month, 10)
        Browser.Rows("UPDATE actpayvisa SET acmnoprv=@p2 WHERE acmyear=@p0 AND acmno=@p1", Year, no, parent)
        Dim b = Find(Browser.SignIn(1).OpenMenu(strClerk), no)
        Assert.Equal((no.ToString(), True, True), (Current(b), Disabled(b, "BtnEdit"), Disabled(b, "BtnDelete")))
    End Sub

    <Fact>
    Public Sub WhileEditingNoOtherRowOfTheListCanBeChosen()
        InsertCase("03", Date.Today.Month, 50)
        Dim b = Find(Browser.SignIn(1).OpenMenu(strClerk), InsertCase("03", Date.Today.Month, 70))
        b.Click("BtnEdit")
        Assert.False(Disabled(b, "BtnSave"))
        Assert.True(Grid(b).Count > 1)
        Assert.All(Grid(b), Sub(r) Assert.Contains(r(0), {"V", ""}))
    End Sub

    <Fact>
    Public Sub TheSecretarysBoxShowsTheStoredConfirmationNotTheSeparatePaymentFlag()
        Dim no = AddCase(Browser.SignIn(1).OpenMenu(strClerk), Tag(), 20, Sub(x) x.Check("CBSeparateFlag"))
        Assert.Equal("1", Vals(CaseRow(no), "acmprodkind"))
        Dim b = Find(Browser.SignIn(1).OpenMenu(strClerk), no)
        Assert.Equal((no.ToString(), True, False), (Current(b), Checked(b, "CBSeparateFlag"), Checked(b, "CBSecrearyFlag")))
    End Sub
End Class
