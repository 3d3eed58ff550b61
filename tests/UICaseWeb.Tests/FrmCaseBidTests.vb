Imports Xunit

''' <summary>FrmCaseBid (決標): each task through the page as a user runs it, then the rules the tasks rest on.</summary>
Public Class FrmCaseBidTests
    Private Const Entry = "決標登錄", Accounting = "決標會計室結案"

    ''' <summary>The list's rows: cell 2 acmNo, 6 awarded money, 9 re-sign number, 10 closed text; cell 0 the select target.</summary>
    Private Shared Function Rows(b As Browser) As List(Of String())
        Return Grid(b, 11)
    End Function

    ''' <summary>A case of kind Case, work unit 03 unless told, in this month unless told (as the case page's), with a line per (unit, plan, outlay, money).</summary>
    Private Shared Function InsertCase(money As Integer, Optional unit As String = "03", Optional month As Integer = 0, Optional lines As (String, String, String, Integer)() = Nothing) As Integer
        Dim no = CInt(Row("INSERT INTO actmain (acmyear, acmno, acmkidnum, acmmonth, acmwordnum, acmmarkdate, acmworkunitno, acmmoney, acmmemo)" &
                          " SELECT @p0, n, 'Case', @p2, @p0::text || lpad(n::text, 5, '0'), make_date(@p0 + 1911, @p2, 1), @p1, @p3, 'm' || n" &
                          " FROM (SELECT COALESCE(MAX(acmno), 0) + 1 AS n FROM actmain WHERE acmyear=@p0) s RETURNING acmno", Year, unit, If(month = 0, Date.Today.Month, month), money)("acmno"))
        Dim i = 0
        For Each l In If(lines, {(unit, "P01", "2051", money)})
            i += 1
            Browser.Rows("INSERT INTO actvisa (acmyear, acmno, acvno, acvbgtdepcode, acvplancode, codcodever, ouloutlaycode, acvmemo, acvmoney) VALUES (@p0, @p1, @p2, @p3, @p4, 1, @p5, 'v' || @p2, @p6)",
                         Year, no, i, l.Item1, l.Item2, l.Item3, l.Item4)
        Next
        Return no
    End Function

    ''' <summary>A re-sign no1 of the case with one line on the case's line 1.</summary>
    Private Shared Sub InsertReSign(no As Integer, no1 As Integer, money As Integer)
        Browser.Rows("INSERT INTO actmain1 (acmyear, acmno, acmno1, acmwordnum, acmmonth, acmmarkdate, acmworkunitno, acmmoney, acmmemo)" &
                     " SELECT acmyear, acmno, @p2, acmwordnum, acmmonth, acmmarkdate, acmworkunitno, @p3, 'r' || acmno FROM actmain WHERE acmyear=@p0 AND acmno=@p1;" &
                     " INSERT INTO actvisa1 (acmyear, acmno, acmno1, acvno, acvbgtdepcode, acvplancode, codcodever, ouloutlaycode, acvmemo, acvmoney, acmnoprv)" &
                     " SELECT acmyear, acmno, @p2, acvno, acvbgtdepcode, acvplancode, codcodever, ouloutlaycode, 'r', @p3, acmno FROM actvisa WHERE acmyear=@p0 AND acmno=@p1 AND acvno=1",
                     Year, no, no1, money)
    End Sub

    ''' <summary>Adds an award under the chosen row: the amounts on the approved lines (line no, amount), then Save.</summary>
    Private Shared Function AddAward(b As Browser, ParamArray amounts() As (Integer, Integer)) As Browser
        b.Click("BtnAdd")
        For Each a In amounts
            b.Fields("UCActVisa2$DDLLine") = a.Item1.ToString() : b.Fields("UCActVisa2$TBAcvMoney") = a.Item2.ToString()
            b.Click("UCActVisa2$BtnAddVisa")
        Next
        Return b.Click("BtnSave")
    End Function

    Private Shared Function Award(no As Integer, no1 As Integer, no2 As Integer) As Dictionary(Of String, Object)
        Return Row("SELECT * FROM actmain2 WHERE acmyear=@p0 AND acmno=@p1 AND acmno1=@p2 AND acmno2=@p3", Year, no, no1, no2)
    End Function

    ''' <summary>What the case's awards have given back to the budget line of the plan, in the case's month.</summary>
    Private Shared Function Leftover(no As Integer, plan As String) As Decimal
        Return CDec(Row("SELECT COALESCE(SUM(gbgmoney), 0) AS m FROM gbgtbudget WHERE bgtyear=@p0 AND acmno=@p1 AND plncode=@p2 AND bgtmonth=@p3", Year, no, plan, Date.Today.Month)("m"))
    End Function

    ' ---- the tasks ----

    <Fact>
    Public Sub OpenListsTheCasesAndReSignsWithTheirAwardsByMonthAndUnitPagedAndSortedAndShowsTheChosenRow()
        AssertRefusedWithoutMenuEntry(Browser.SignIn(1), "FrmCaseBid")
        Dim nos = Enumerable.Range(1, 11).Select(Function(i) InsertCase(100 * i)).ToList()
        InsertReSign(nos(10), 1, 40)
        Browser.Rows("INSERT INTO actmain2 (acmyear, acmno, acmno1, acmno2, acmmoney, acmpassflag) VALUES (@p0, @p1, 0, 1, 90, '1')", Year, nos(9))
        Dim b = Browser.SignIn(1).OpenMenu(Entry)
        Assert.Equal({"03"}, b.Options("DDLSortDep").Select(Function(o) o.Value))
        Assert.Equal(Date.Today.Month.ToString(), b.Fields("DDLSortMonth"))
        Dim own = "SELECT (SELECT count(*) FROM actmain WHERE acmyear=@p0 AND acmkidnum='Case' AND acmworkunitno='03' AND acmmonth<=@p1) +" &
                  " (SELECT count(*) FROM actmain1 R JOIN actmain A USING (acmyear, acmno) WHERE acmyear=@p0 AND A.acmkidnum='Case' AND R.acmworkunitno='03' AND R.acmmonth<=@p1) AS n"
        Assert.Equal(CInt(Row(own, Year, Date.Today.Month)("n")), Count(b))
        ' Newest case first, its re-sign after it, with the awards' money and closed state.
        Dim top = Rows(b)
        Assert.Equal({nos(10) & "|0", nos(10) & "|1", nos(9) & "|0"}, top.Take(3).Select(Function(r) r(2) & "|" & r(9)))
        Assert.Equal(("40", "90", "已結案"), (top(1)(5), top(2)(6), top(2)(10)))
        ' Choosing the re-sign's row shows its case and the re-sign's awards.
        b.PostBack(top(1)(0))
        Assert.Equal(nos(10).ToString(), Current(b))
        Assert.Equal(WordNum(nos(10)) & "-1", b.Doc.GetElementbyId("UCActVisa2_LBWordNum").InnerText)
        b.PostBack(GridLink(b, "2"))
        Assert.Equal(nos(1).ToString(), Rows(b)(0)(2))
        b.PostBack(PostTarget(b.Doc.GetElementbyId("DataGrid1").SelectNodes(".//a").First(Function(a) a.InnerText.StartsWith("核定金額"))))
        Assert.Equal("M.acmMoney ASC", b.Fields("TBOrderTxt"))
        Dim money = Rows(b).Select(Function(r) CInt(r(5).Replace(",", ""))).ToList()
        Assert.Equal(money.OrderBy(Function(m) m), money)
        ' The accounting office starts on its own unit and may choose any; the month list keeps the months up to the one chosen.
        Dim jan = InsertCase(50, unit:="04", month:=1), feb = InsertCase(70, unit:="04", month:=2)
        b = Browser.SignIn(5).OpenMenu(Accounting)
        Assert.Equal(("", "02"), (b.Options("DDLSortDep")(0).Value, b.Fields("DDLSortDep")))
        b.Fields("DDLSortDep") = "04" : b.Fields("DDLSortMonth") = "1" : b.PostBack("DDLSortDep")
        Assert.Contains(jan.ToString(), Rows(b).Select(Function(r) r(2)))
        Assert.DoesNotContain(feb.ToString(), Rows(b).Select(Function(r) r(2)))
        Assert.DoesNotContain(nos(10).ToString(), Rows(b).Select(Function(r) r(2)))
        ' An entry that leaves a kind out lists nothing where a unit has only cases of that kind (the office's own unit).
        Browser.Rows("INSERT INTO sysmenu (pk_mnuno, mnuname, mnualias, mnuurl, mnumode) VALUES (62, '決標會計室結案(不含採購)', '決標', 'FrmCaseBid.aspx', 'mod=2&AcmKidNumNot=Prod') ON CONFLICT DO NOTHING")
        Browser.Rows("UPDATE actmain SET acmkidnum='Prod' WHERE acmyear=@p0 AND acmno=@p1", Year, InsertCase(80, unit:="02"))
        b = Browser.SignIn(5).OpenMenu("決標會計室結案(不含採購)")
        Assert.Equal(("02", 0), (b.Fields("DDLSortDep"), Count(b)))
    End Sub

    <Fact>
    Public Sub FindGoesToTheCaseOrItsReSignAndSearchFiltersThroughFrmSearch()
        Dim memo = Tag()
        Dim no = InsertCase(500)
        InsertReSign(no, 1, 60) : InsertReSign(no, 2, 80)
        Browser.Rows("INSERT INTO actmain2 (acmyear, acmno, acmno1, acmno2, acmmoney) VALUES (@p0, @p1, 0, 1, 400);" &
                     " INSERT INTO actvisa2 (acmyear, acmno, acmno1, acmno2, acvno, acvmemo, acvmoney) VALUES (@p0, @p1, 0, 1, 1, @p2, 400)", Year, no, memo)
        InsertCase(600)
        Dim b = Find(Browser.SignIn(1).OpenMenu(Entry), WordNum(no) & "-2")
        Assert.Equal((no.ToString(), "2"), (Current(b), Rows(b).Single(Function(r) r(0) = "V")(9)))
        Assert.Equal("尋找動支編號", b.Fields("TBSearchSql"))
        Find(b, WordNum(no))
        Assert.Equal((no.ToString(), "0"), (Current(b), Rows(b).Single(Function(r) r(0) = "V")(9)))
        Assert.Equal("400", Value(b, "UCActMain2_TBMoney"))
        Find(b, WordNum(no) & "-7")
        Assert.Equal({"找不到 " & WordNum(no) & "-7 這筆資料。"}, b.Alerts())
        ' The search button opens FrmSearch on the awards' lines; its OK hands the condition back.
        Dim ok = Search(b, Sub(d) d.Fields("TBAcvMemo") = memo)
        Assert.Equal("FrmSearch.aspx?mod=1&stageflag=2", ok.Opened)
        Assert.StartsWith("stageflag=2&", ok.FindSql)
        Assert.Equal({no & "|0", no & "|1", no & "|2"}, Rows(b).Select(Function(r) r(2) & "|" & r(9)))
        Assert.Equal(no.ToString(), Current(b))
    End Sub

    <Fact>
    Public Sub AddEditCancelAndDeleteAnAwardOrAreRefusedWithoutPowerOverTheFundingUnit()
        Dim no = InsertCase(800, lines:={("03", "P01", "2051", 500), ("03", "P02", "3030", 300)})
        Dim b = Find(Browser.SignIn(1).OpenMenu(Entry), WordNum(no))
        b.Click("BtnAdd")
        Assert.Equal({"1"}, b.Options("UCActMain2_DDLAcmNo2").Select(Function(o) o.Value))
        Assert.Equal("m" & no, b.Fields("UCActMain2$TBMemo"))
        Assert.Equal({"1", "2"}, b.Options("UCActVisa2_DDLLine").Select(Function(o) o.Value))
        b.Fields("UCActVisa2$DDLLine") = "1" : b.Fields("UCActVisa2$TBAcvMoney") = "450" : b.Click("UCActVisa2$BtnAddVisa")
        b.Click("BtnSave")
        Assert.Empty(b.Alerts())
        Assert.Equal("450|m" & no & "|03|" & WordNum(no) & "|0", Vals(Award(no, 0, 1), "acmmoney", "acmmemo", "acmworkunitno", "acmwordnum", "acmautobidflag"))
        Assert.Equal("450|500|P01|2051", Vals(Row("SELECT * FROM actvisa2 WHERE acmyear=@p0 AND acmno=@p1", Year, no), "acvmoney", "acvbgtmoney", "acvplancode", "ouloutlaycode"))
        Assert.Equal(("450", "未結案"), (Rows(b).Single(Function(r) r(0) = "V")(6), Rows(b).Single(Function(r) r(0) = "V")(10)))
        b.Click("BtnEdit")
        b.Fields("UCActMain2$TBMemo") = "改過"
        b.Fields("UCActVisa2$DDLLine") = "2" : b.Fields("UCActVisa2$TBAcvMoney") = "280" : b.Click("UCActVisa2$BtnAddVisa")
        b.Click("BtnSave")
        Assert.Equal("730|改過", Vals(Award(no, 0, 1), "acmmoney", "acmmemo"))
        Assert.Equal(2, Pages.Rows("actvisa2", no))
        b.Click("BtnEdit")
        b.Fields("UCActMain2$TBMemo") = "不存"
        b.Click("BtnCancel")
        Assert.Equal("改過", Value(b, "UCActMain2_TBMemo"))
        Assert.Equal("改過", Vals(Award(no, 0, 1), "acmmemo"))
        b.Click("BtnDelete")
        Assert.Empty(b.Alerts())
        Assert.Equal((0, 0), (Pages.Rows("actmain2", no), Pages.Rows("actvisa2", no)))
        ' A case with a line of a unit the clerk has no power over.
        Dim foreign = InsertCase(300, lines:={("03", "P01", "2051", 200), ("04", "P01", "2003", 100)})
        b = Find(b, WordNum(foreign))
        b.Click("BtnAdd")
        Assert.Equal({"本筆資料無經費單位的管理權限，故無法異動。"}, b.Alerts())
        Assert.True(Disabled(b, "BtnSave"))
    End Sub

    <Fact>
    Public Sub ClosingGivesTheLeftoverBackToTheBudgetAndReopeningOrDeletingTakesItOutUnlessTheLineWouldBeOverspent()
        Dim plan = Tag()
        Browser.Rows("INSERT INTO bgtbudget (bgtyear, bgtdepcode, plncode, codcodever, ouloutlaycode, bgtmonth, bgtmoney) VALUES (@p0, '03', @p1, 1, '2051', 1, 1000)", Year, plan)
        Dim no = InsertCase(1000, lines:={("03", plan, "2051", 1000)})
        ' Another case spends 300 more on the line: it is overspent unless a leftover comes back.
        Dim spent = InsertCase(300, lines:={("03", plan, "2051", 300)})
        Dim b = Find(Browser.SignIn(5).OpenMenu(Accounting), WordNum(no))
        b.Click("BtnAdd")
        Assert.Equal("on", b.Fields("CBAccPassFlag"))
        b.Fields("UCActVisa2$DDLLine") = "1" : b.Fields("UCActVisa2$TBAcvMoney") = "600" : b.Click("UCActVisa2$BtnAddVisa")
        b.Click("BtnSave")
        Assert.Empty(b.Alerts())
        Assert.Equal("1|張會計", Vals(Award(no, 0, 1), "acmpassflag", "acmpassuser"))
        Assert.Equal(400D, Leftover(no, plan))
        ' A later visit: the office's own unit lists nothing, then it finds the closed award.
        b = Find(Browser.SignIn(5).OpenMenu(Accounting), WordNum(no))
        Assert.Equal(("on", False), (b.Fields("CBAccPassFlag"), Disabled(b, "BtnDelete")))
        ' Reopening or deleting would take the 400 out of an overspent line: refused with the budget check's message.
        b.Check("CBAccPassFlag", False) : b.PostBack("CBAccPassFlag")
        Assert.StartsWith("預算不足，無法存檔：", b.Alerts().Single())
        Assert.Contains("計畫 " & plan, b.Alerts().Single())
        Assert.Equal("on", b.Fields("CBAccPassFlag"))
        b.Click("BtnDelete")
        Assert.StartsWith("預算不足，無法存檔：", b.Alerts().Single())
        Assert.Equal(("1", 400D), (Vals(Award(no, 0, 1), "acmpassflag"), Leftover(no, plan)))
        ' Without the other case's spending the award reopens, closes again and is deleted, the leftover following it.
        Browser.Rows("DELETE FROM actvisa WHERE acmyear=@p0 AND acmno=@p1", Year, spent)
        b.Check("CBAccPassFlag", False) : b.PostBack("CBAccPassFlag")
        Assert.Equal(("0", 0D), (Vals(Award(no, 0, 1), "acmpassflag"), Leftover(no, plan)))
        b.Check("CBAccPassFlag") : b.PostBack("CBAccPassFlag")
        Assert.Equal(("1", 400D), (Vals(Award(no, 0, 1), "acmpassflag"), Leftover(no, plan)))
        b.Click("BtnDelete")
        Assert.Equal((0, 0D), (Pages.Rows("actmain2", no), Leftover(no, plan)))
    End Sub

    ' ---- the rules the tasks rest on ----

    <Fact>
    Public Sub AnAwardCannotExceedTheApprovedMoneyLeftAndAClosedAwardLocksTheRowForTheClerk()
        Dim no = InsertCase(500)
        Dim b = AddAward(Find(Browser.SignIn(1).OpenMenu(Entry), WordNum(no)), (1, 600))
        Assert.Equal({"原簽證 1 的決標金額(600)不可大於核定金額餘額(500)。"}, b.Alerts())
        Assert.Equal(0, Pages.Rows("actmain2", no))
        Assert.False(Disabled(b, "BtnSave"))
        b.Fields("UCActVisa2$DDLLine") = "1" : b.Fields("UCActVisa2$TBAcvMoney") = "500" : b.Click("UCActVisa2$BtnAddVisa")
        b.Click("BtnSave")
        Assert.Equal(1, Pages.Rows("actmain2", no))
        ' Its approved money is all awarded: no further award; once closed, neither edit nor delete.
        Assert.Equal((True, False, False), (Disabled(b, "BtnAdd"), Disabled(b, "BtnEdit"), Disabled(b, "BtnDelete")))
        Browser.Rows("UPDATE actmain2 SET acmpassflag='1' WHERE acmyear=@p0 AND acmno=@p1", Year, no)
        Find(b, WordNum(no))
        Assert.Equal((True, True, True), (Disabled(b, "BtnAdd"), Disabled(b, "BtnEdit"), Disabled(b, "BtnDelete")))
    End Sub

    <Fact>
    Public Sub AReSignsAwardCoversTheReSignsMoneyAndDeletingItTakesOutItsOwnLeftoverOnly()
        Dim plan = Tag()
        Browser.Rows("INSERT INTO bgtbudget (bgtyear, bgtdepcode, plncode, codcodever, ouloutlaycode, bgtmonth, bgtmoney) VALUES (@p0, '03', @p1, 1, '2051', 1, 1200)", Year, plan)
        Dim no = InsertCase(1000, lines:={("03", plan, "2051", 1000)})
        InsertReSign(no, 1, 200)
        Dim b = Find(Browser.SignIn(5).OpenMenu(Accounting), WordNum(no))
        AddAward(b, (1, 900))
        AddAward(Find(b, WordNum(no) & "-1"), (1, 150))
        Dim left = "SELECT string_agg(acmno1 || ':' || acmno2 || '=' || gbgmoney::int, ',' ORDER BY acmno1) AS s FROM gbgtbudget WHERE bgtyear=@p0 AND acmno=@p1"
        Assert.Equal("0:1=100,1:1=50", CStr(Row(left, Year, no)("s")))
        b.Click("BtnDelete")
        Assert.Empty(b.Alerts())
        Assert.Equal("0:1=100", CStr(Row(left, Year, no)("s")))
        Assert.Equal(1, Pages.Rows("actmain2", no))
    End Sub
End Class
