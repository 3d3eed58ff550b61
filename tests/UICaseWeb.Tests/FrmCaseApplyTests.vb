Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>FrmCaseApply (簽案): each task through the page as a user runs it, then the rules the tasks rest on.</summary>
Public Class FrmCaseApplyTests
    ''' <summary>
    ''' The menu entries the page is opened through, one per stage. In these tests, users 1 and 2
    ''' open the clerk entry, user 3 the supervisor entry, user 4 the secretary entry and user 5 the
    ''' accounting entry.
    ''' </summary>
    Private Const Clerk = "簽案申請", Supervisor = "簽案單位主管審核", Secretary = "簽案秘書室確認", Accounting = "簽案會計室審核"

    ''' <summary>Adds a case on the open page: one product line and one visa line of the money, then Save.</summary>
    Private Shared Function AddCase(b As Browser, subject As String, money As Integer, Optional more As Action(Of Browser) = Nothing, Optional outlay As String = "1:2051") As Integer
        ' The product line and the visa line both carry the whole money, so the product total, the
        ' visa total and the case money agree. With money 500, the product line is 1 × 500, the
        ' visa line is 500 and TBAcmMoney is 500, so the totals check that SaveRefuses shows as
        ' message 4 does not fire.
        b.Click("BtnAdd")
        b.Fields("UCProdApply$TBName") = "品項" : b.Fields("UCProdApply$TBQty") = "1" : b.Fields("UCProdApply$TBPrice") = money.ToString()
        b.Click("UCProdApply$BtnAddItem")
        ' The outlay value is code version and outlay code joined by a colon. The saved visa row
        ' in the Add test reads codcodever 1 and ouloutlaycode 2051 for "1:2051". The approvals
        ' test passes "1:2003" to get a line that has no budget.
        b.Fields("UCActVisa$DDLPlan") = "P01" : b.Fields("UCActVisa$DDLOul") = outlay : b.Fields("UCActVisa$TBAcvMoney") = money.ToString()
        b.Click("UCActVisa$BtnAddVisa")
        b.Fields("TBAcmSubMemo") = subject : b.Fields("TBAcmMoney") = money.ToString()
        ' This runs after every field is set and before Save, so whatever the caller ticks or
        ' changes is saved in the same post.
        more?.Invoke(b)
        b.Click("BtnSave")
        ' The new number is read back by subject, so the caller must pass a subject that no other
        ' case carries, or Row would face more than one match.
        Return CInt(Row("SELECT acmno FROM actmain WHERE acmsubmemo=@p0", subject)("acmno"))
    End Function

    ''' <summary>A case written straight into the database, as other pages or earlier years leave them.</summary>
    Private Shared Function InsertCase(unit As String, month As Integer, money As Integer, Optional unitPass As String = "0", Optional pass As String = "0") As Integer
        ' The next acmno is the year's highest plus one, or 1 when the year has none. The word
        ' number is Year's text followed by that number padded to five digits: with Year 113 and n
        ' 7 it is 11300007. The mark date is the first of the month in Gregorian year Year + 1911.
        ' Subject and memo are 'm' followed by the number.
        Return CInt(Row("INSERT INTO actmain (acmyear, acmno, acmkidnum, acmmonth, acmwordnum, acmmarkdate, acmworkunitno, acmworkuserno, acmmoney, acmsubmemo, acmmemo, acmunitpassflag, acmpassflag)" &
                        " SELECT @p0, n, 'Case', @p2, @p0::text || lpad(n::text, 5, '0'), make_date(@p0 + 1911, @p2, 1), @p1, 'x', @p3, 'm' || n, 'm' || n, @p4, @p5" &
                        " FROM (SELECT COALESCE(MAX(acmno), 0) + 1 AS n FROM actmain WHERE acmyear=@p0) s RETURNING acmno", Year, unit, month, money, unitPass, pass)("acmno"))
    End Function

    ' ---- the tasks ----

    <Fact>
    Public Sub OpenListsTheYearsCasesAndRefusesWithoutAMenuEntry()
        Dim b = Browser.SignIn(1).OpenMenu(Clerk)
        ' The expected count covers every month up to the current one, because the month filter
        ' lists all months up to the chosen one, not that month alone.
        Dim expected = Row("SELECT count(*) AS n FROM actmain WHERE acmyear=@p0 AND acmkidnum='Case' AND acmworkunitno='03' AND acmmonth<=@p1", Year, Date.Today.Month)("n")
        Assert.Equal(CInt(expected), Count(b))
        Assert.Equal(Date.Today.Month.ToString(), b.Fields("DDLSortMonth"))
        ' User 1's unit choice offers unit 03 and nothing else, which is why the count above is
        ' limited to unit 03.
        Assert.Equal({"03"}, b.Options("DDLSortDep").Select(Function(o) o.Value))
        AssertRefusedWithoutMenuEntry(b, "FrmCaseApply")
    End Sub

    ''' <summary>
    ''' Twelve unit-04 cases: case i falls in month i mod 3 + 1 with money 100 × i, all
    ''' unit-approved, and only the first four approved by accounting.
    ''' </summary>
    <Fact>
    Public Sub ListFiltersByMonthUnitAndPassStatePagesSortsAndShowsTheChosenCase()
        ' Clears unit 04's visa lines and cases for the year, so the counts below see only the
        ' twelve inserted here.
        Browser.Rows("DELETE FROM actvisa WHERE acmyear=@p0 AND acvbgtdepcode='04'; DELETE FROM actmain WHERE acmyear=@p0 AND acmworkunitno='04'", Year)
        Dim nos = Enumerable.Range(1, 12).Select(Function(i) InsertCase("04", i Mod 3 + 1, 100 * i, "1", If(i <= 4, "1", "0"))).ToList()
        ' A single visa line on the seventh case, whose money is 100 × 7 = 700. It is the case
        ' picked out after the money sort.
        Browser.Rows("INSERT INTO actvisa (acmyear, acmno, acvno, acvbgtdepcode, acvplancode, codcodever, ouloutlaycode, acvmemo, acvmoney) VALUES (@p0, @p1, 1, '04', 'P01', 1, '2003', 'visa-line', 700)", Year, nos(6))
        Dim b = Browser.SignIn(5).OpenMenu(Accounting)
        ' Month 0 stands for every month here, so all twelve cases count.
        b.Fields("DDLSortDep") = "04" : b.Fields("DDLSortMonth") = "0"
        b.PostBack("DDLSortDep")
        Assert.Equal(12, Count(b))
        ' Ten rows to a page in number order. Page 2 holds the last two.
        Assert.Equal(nos.Take(10).Select(Function(n) n.ToString()), Grid(b).Select(Function(r) r(2)))
        b.PostBack(GridLink(b, "2"))
        Assert.Equal(nos.Skip(10).Select(Function(n) n.ToString()), Grid(b).Select(Function(r) r(2)))
        b.Fields("DDLSortMonth") = "2"
        b.PostBack("DDLSortMonth")
        Assert.Equal({0, 3, 6, 9}.Select(Function(i) nos(i).ToString()), Grid(b).Select(Function(r) r(2)))
        b.Fields("DDLSortMonth") = "0" : b.Fields("DDLSortPassFlag") = "1"
        b.PostBack("DDLSortPassFlag")
        ' Pass state 1 keeps the four cases inserted with pass "1".
        Assert.Equal(nos.Take(4).Select(Function(n) n.ToString()), Grid(b).Select(Function(r) r(2)))
        ' The empty pass state lists all twelve again before sorting.
        b.Fields("DDLSortPassFlag") = ""
        b.PostBack("DDLSortPassFlag")
        ' The first click on 金額 relabels the header 金額▲. Clicking that link turns the order to
        ' descending, which TBOrderTxt records as an SQL order clause.
        b.PostBack(GridLink(b, "金額"))
        b.PostBack(GridLink(b, "金額▲"))
        Assert.Equal("M.acmMoney DESC", b.Fields("TBOrderTxt"))
        Dim top = Grid(b)
        ' Descending by money, the rows run 1200, 1100, 1000, 900, 800, 700. Row 0 is nos(11), and
        ' row 5 is nos(6), the 700 case that carries the visa line.
        Assert.Equal(nos(11).ToString(), top(0)(2))
        ' Choosing a row shows that case and its visa lines.
        b.PostBack(top(5)(0))
        Assert.Equal(nos(6).ToString(), Current(b))
        ' The chosen row keeps its place at index 5 and is marked "V" in cell 0.
        Assert.Equal("V", Grid(b)(5)(0))
        Assert.Contains("visa-line", b.Doc.GetElementbyId("UCActVisa_DGVisa").InnerText)
    End Sub

    <Fact>
    Public Sub FindJumpsToAWordNumberAndSearchFiltersThroughFrmSearch()
        Dim b = Browser.SignIn(1).OpenMenu(Clerk)
        Dim subject = Tag()
        Dim no = AddCase(b, subject, 500)
        ' A second case in the unit, so the search below is seen narrowing the list to one row.
        InsertCase("03", Date.Today.Month, 1)
        Find(b, no)
        Assert.Equal(no.ToString(), Current(b))
        ' After a find, the search box holds the label "尋找動支編號" instead of a condition.
        Assert.Equal("尋找動支編號", b.Fields("TBSearchSql"))
        ' Word number 99999 of the year is taken to be unused, so the find ends in the not-found
        ' alert.
        Find(b, Year & "99999")
        Assert.Equal({"找不到 " & Year & "99999 該筆資料。"}, b.Alerts())
        ' The search button opens FrmSearch as its script does; FrmSearch's OK hands the condition back.
        Assert.Equal("FrmSearch.aspx?mod=1&stageflag=", Search(b, Sub(d) d.Fields("TBMemo") = subject).Opened)
        ' Saving copies the subject into the memo (see the Add test), so a memo condition equal to
        ' the subject matches only the new case.
        Assert.Equal({no.ToString()}, Grid(b).Select(Function(r) r(2)))
        Assert.Equal(no.ToString(), Current(b))
    End Sub

    <Fact>
    Public Sub AddSavesTheCaseAndItsSubFormsInOneGo()
        Dim b = Browser.SignIn(1).OpenMenu(Clerk)
        ' Computed before Add with the same max-plus-one rule the page uses for the number it
        ' shows.
        Dim nextNo = CInt(Row("SELECT COALESCE(MAX(acmno), 0) + 1 AS n FROM actmain WHERE acmyear=@p0", Year)("n"))
        b.Click("BtnAdd")
        Assert.Equal(nextNo.ToString(), Current(b))
        ' The mark date defaults to today, written with Year as the year part.
        Assert.Equal($"{Year}/{Date.Today:MM/dd}", b.Fields("TBAcmMarkDate"))
        Assert.Equal("A001", b.Fields("DDLStaffName"))
        Assert.Equal("2301", b.Fields("TBTel"))
        ' Two product lines, 10 × 150 = 1500 and 4 × 25 = 100, totalling 1600. This matches the
        ' visa line and the case money.
        For Each p In {("紙", "10", "150"), ("筆", "4", "25")}
            b.Fields("UCProdApply$TBName") = p.Item1 : b.Fields("UCProdApply$TBQty") = p.Item2 : b.Fields("UCProdApply$TBPrice") = p.Item3
            b.Click("UCProdApply$BtnAddItem")
        Next
        b.Fields("UCProdApply$TBFac1") = "大成文具行"
        b.Fields("UCActVisa$DDLPlan") = "P01" : b.Fields("UCActVisa$DDLOul") = "1:2051" : b.Fields("UCActVisa$TBAcvMemo") = "文具" : b.Fields("UCActVisa$TBAcvMoney") = "1600"
        b.Click("UCActVisa$BtnAddVisa")
        b.Fields("UCActMainProd$TBQuotDate") = $"{Year}/01/15" : b.Fields("UCActMainProd$TBQuotMoney") = "1,600"
        ' Item value "2" of the pay-group list becomes actpaygrpitem's atino 2.
        b.Fields("CtrlPayGrpItemData$CBLItem$1") = "2"
        b.Fields("DDLAcmProdDepCode") = "01:02"
        Dim subject = Tag()
        b.Fields("TBAcmSubMemo") = subject : b.Fields("TBAcmMoney") = "1,600"
        b.Click("BtnSave")
        Assert.Empty(b.Alerts())
        Dim c = CaseRow(nextNo)
        Assert.Equal(subject, Vals(c, "acmsubmemo"))
        Assert.Equal(subject, Vals(c, "acmmemo"))
        Assert.Matches("^" & Year & "\d{5}$", CStr(c("acmwordnum")))
        Assert.Equal("1600", Vals(c, "acmmoney"))
        Assert.Equal($"03|A001|王小明|{Date.Today.Month}|01|02", Vals(c, "acmworkunitno", "acmempno", "acmworkuserno", "acmmonth", "acmbaseitemskindcode", "acmproddepcode"))
        Assert.Equal({"紙:1500", "筆:100"}, Browser.Rows("SELECT apdname || ':' || apdmoney::int AS x FROM actmainproddtl WHERE acmyear=@p0 AND acmno=@p1 ORDER BY apdno", Year, nextNo).Select(Function(r) CStr(r("x"))))
        Assert.Equal("03 P01 1 2051 文具 1600", Vals(Row("SELECT concat_ws(' ', acvbgtdepcode, acvplancode, codcodever, ouloutlaycode, acvmemo, acvmoney::int) AS x FROM actvisa WHERE acmyear=@p0 AND acmno=@p1", Year, nextNo), "x"))
        Dim prod = Row("SELECT * FROM actmainprod WHERE acmyear=@p0 AND acmno=@p1", Year, nextNo)
        Assert.Equal("大成文具行|1600|0", Vals(prod, "acmprodfac1", "acmquotmoney", "acmprodassflag"))
        Assert.Equal(New Date(Year + 1911, 1, 15), CDate(prod("acmquotdate")))
        Assert.Equal("2", Vals(Row("SELECT atino FROM actpaygrpitem WHERE acmyear=@p0 AND acmno=@p1", Year, nextNo), "atino"))
        ' The saved case is the one the list and the form show.
        Assert.Equal(nextNo.ToString(), Current(b))
        ' After saving, the new case is the selected row and can be edited.
        Assert.Equal("V", Grid(b).Single(Function(r) r(2) = nextNo.ToString())(0))
        Assert.False(Disabled(b, "BtnEdit"))
    End Sub

    <Fact>
    Public Sub EditSavesTheChangesAndCancelReturnsToTheSavedCase()
        ' A case of an earlier month sits in the list (every month up to the chosen one) before the new one.
        If Date.Today.Month > 1 Then InsertCase("03", Date.Today.Month - 1, 5)
        Dim b = Browser.SignIn(1).OpenMenu(Clerk)
        ' Starts from a one-product, one-visa case of 500.
        Dim no = AddCase(b, Tag(), 500)
        b.Click("BtnEdit")
        Dim subject = Tag()
        b.Fields("TBAcmSubMemo") = subject
        ' Adds 2 × 50 = 100, so the products total 600.
        b.Fields("UCProdApply$TBName") = "加購" : b.Fields("UCProdApply$TBQty") = "2" : b.Fields("UCProdApply$TBPrice") = "50"
        b.Click("UCProdApply$BtnAddItem")
        b.Click("BtnSave")
        Assert.Equal(no.ToString(), Current(b))
        ' With one visa line, the amount follows the product lines and so does the line.
        Assert.Equal(subject & "|600", Vals(CaseRow(no), "acmsubmemo", "acmmoney"))
        ' With a single visa line, Save moves that line to the new total of 600 as well.
        Assert.Equal("600", Vals(Row("SELECT acvmoney FROM actvisa WHERE acmyear=@p0 AND acmno=@p1", Year, no), "acvmoney"))
        Assert.Equal(2, Rows("actmainproddtl", no))
        b.Click("BtnEdit")
        b.Fields("TBAcmSubMemo") = "不存"
        ' Posts the first postback target in the product grid's HTML, where quotes appear escaped
        ' as &#39;. This changes the product lines in edit mode, unsaved.
        b.PostBack(Regex.Match(b.Doc.GetElementbyId("UCProdApply_DGProd").InnerHtml, "__doPostBack\(&#39;([^&]*)&#39;").Groups(1).Value)
        b.Click("BtnCancel")
        Assert.Equal(subject, b.Doc.GetElementbyId("TBAcmSubMemo").GetAttributeValue("value", ""))
        ' A header row plus two lines: Cancel has undone the unsaved row command.
        Assert.Equal(3, b.Doc.GetElementbyId("UCProdApply_DGProd").SelectNodes("tr").Count)
        Assert.Equal(subject, Vals(CaseRow(no), "acmsubmemo"))
        ' Neither the subject "不存" nor the row change reached the database.
        Assert.Equal(2, Rows("actmainproddtl", no))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheCaseItsSubFormsAndItsAutomaticBidAndPayment()
        Dim b = Browser.SignIn(2).OpenMenu(Clerk)
        ' The automatic bid, the automatic payment and pay-group item 0 are chosen together, so
        ' the single save writes one row into each of the nine tables below.
        Dim no = AddCase(b, Tag(), 800, Sub(x)
                                              x.Check("CBAutoBid") : x.Check("CBAutoTempPay")
                                              x.Fields("CtrlPayGrpItemData$CBLItem$0") = "1"
                                          End Sub)
        Dim tables = {"actmain", "actvisa", "actmainprod", "actmainproddtl", "actmain2", "actvisa2", "actpay", "actpayvisa", "actpaygrpitem"}
        Assert.All(tables, Sub(t) Assert.Equal(1, Rows(t, no)))
        ' The automatic bid row is flagged and the automatic payment carries the whole 800.
        Assert.Equal("1|800", Vals(Row("SELECT acmautobidflag, acpmoney FROM actmain2, actpay WHERE actmain2.acmyear=@p0 AND actmain2.acmno=@p1 AND actpay.acmno=@p1", Year, no), "acmautobidflag", "acpmoney"))
        Assert.Equal(no.ToString(), Current(b))
        b.Click("BtnDelete")
        ' Delete clears every one of the nine tables for the case, not only actmain.
        Assert.All(tables, Sub(t) Assert.Equal(0, Rows(t, no)))
        Assert.DoesNotContain(no.ToString(), Grid(b).Select(Function(r) r(2)))
    End Sub

    <Fact>
    Public Sub ApprovalsSetAndClearTheirFlagsAlongTheChain()
        Dim no = AddCase(Browser.SignIn(1).OpenMenu(Clerk), Tag(), 700)
        Dim b = Browser.SignIn(3).OpenMenu(Supervisor)
        Find(b, no)
        ' Ticking the box and posting it back saves the approval at once, without Save.
        b.Check("CBAcmUnitPassFlag") : b.PostBack("CBAcmUnitPassFlag")
        Assert.Equal("1|李主任", Vals(CaseRow(no), "acmunitpassflag", "acmunitpassuser"))
        Assert.Equal(Date.Today, CDate(CaseRow(no)("acmunitpassdate")))
        ' The list pages past 10 rows once earlier runs left cases: the case is found by its word number.
        b = Browser.SignIn(4).OpenMenu(Secretary)
        ' The empty unit choice lists every unit, so a unit-03 case is reachable from the
        ' secretary's and accounting's entries.
        b.Fields("DDLSortDep") = "" : b.PostBack("DDLSortDep")
        Find(b, no)
        ' The secretary's confirmation is stored on actmainprod, not on actmain.
        b.Check("CBSecrearyFlag") : b.PostBack("CBSecrearyFlag")
        Assert.Equal("1|林秘書", Vals(Row("SELECT * FROM actmainprod WHERE acmyear=@p0 AND acmno=@p1", Year, no), "acmprodassflag", "acmprodassuser"))
        b = Browser.SignIn(5).OpenMenu(Accounting)
        b.Fields("DDLSortDep") = "" : b.PostBack("DDLSortDep")
        Find(b, no)
        ' The memo typed before the tick is saved with the approval.
        b.Fields("TBAcmPassMemo") = "核准" : b.Check("CBAccPassFlag") : b.PostBack("CBAccPassFlag")
        Assert.Equal("1|張會計|核准", Vals(CaseRow(no), "acmpassflag", "acmpassuser", "acmpassmemo"))
        ' Accounting's approval also marks the case ready in actmainstage.
        Assert.Equal("1", Vals(Row("SELECT amsreadyflag FROM actmainstage WHERE acmyear=@p0 AND acmno=@p1", Year, no), "amsreadyflag"))
        ' Withdrawing the accounting approval leaves the approvals the others made themselves.
        b.Check("CBAccPassFlag", False) : b.PostBack("CBAccPassFlag")
        Assert.Equal("0|1", Vals(CaseRow(no), "acmpassflag", "acmunitpassflag"))
        Assert.Equal("1", Vals(Row("SELECT acmprodassflag FROM actmainprod WHERE acmyear=@p0 AND acmno=@p1", Year, no), "acmprodassflag"))
        Assert.Equal("0", Vals(Row("SELECT amsreadyflag FROM actmainstage WHERE acmyear=@p0 AND acmno=@p1", Year, no), "amsreadyflag"))
    End Sub

    <Fact>
    Public Sub HandOverOpensAddWithTheHandedAmountAndLinksTheTransferRecord()
        ' Clears transfer record 1's link to a case, so the hand-over starts from an unlinked
        ' record.
        Browser.Rows("UPDATE actmaintrl SET acmno=NULL WHERE acmyear=@p0 AND acmtrlno=1", Year)
        Dim b = Browser.SignIn(1).Open("/stubs/HandOver/HandOver.aspx")
        Dim trlNo = CInt(b.Fields("txt_acmTrlNo"))
        Dim trl = Row("SELECT * FROM actmaintrl WHERE acmyear=@p0 AND acmtrlno=@p1", Year, trlNo)
        ' The cross-post opens the case page in Add with the transfer's money and memo already
        ' filled.
        b.CrossPost("BtnSend")
        Assert.Equal(CInt(trl("acmtrlmoney")).ToString(), b.Fields("TBAcmMoney"))
        Assert.Equal(Vals(trl, "acmtrlmemo"), b.Fields("TBAcmMemo"))
        Assert.False(Disabled(b, "BtnSave"))
        Dim no = CInt(Current(b))
        ' The product price equals the handed money, so the product total matches the case money
        ' when saved.
        b.Fields("UCProdApply$TBName") = "轉入" : b.Fields("UCProdApply$TBQty") = "1" : b.Fields("UCProdApply$TBPrice") = b.Fields("TBAcmMoney")
        b.Click("UCProdApply$BtnAddItem")
        b.Fields("TBAcmSubMemo") = Tag()
        b.Click("BtnSave")
        Assert.Equal(Vals(trl, "acmtrlmoney"), Vals(CaseRow(no), "acmmoney"))
        ' Saving writes the new case number back onto the transfer record.
        Assert.Equal(no.ToString(), Vals(Row("SELECT acmno FROM actmaintrl WHERE acmyear=@p0 AND acmtrlno=@p1", Year, trlNo), "acmno"))
        Assert.Equal("", b.Fields("TBOtherUnitFlag"))
    End Sub

    ' ---- the rules the tasks rest on ----

    <Fact>
    Public Sub TheAccountingOfficeCannotPassACaseWhoseLinesDoNotAddUpToItsMoney()
        Dim no = AddCase(Browser.SignIn(1).OpenMenu(Clerk), Tag(), 300)
        ' Raises the case money above its 300 of lines and marks it unit-approved, so the
        ' line-total check is what stands in accounting's way.
        Browser.Rows("UPDATE actmain SET acmmoney=400, acmunitpassflag='1' WHERE acmyear=@p0 AND acmno=@p1", Year, no)
        Dim b = Browser.SignIn(5).OpenMenu(Accounting)
        b.Fields("DDLSortDep") = "" : b.PostBack("DDLSortDep")
        Find(b, no)
        b.Check("CBAccPassFlag") : b.PostBack("CBAccPassFlag")
        Assert.Equal({"簽證金額(300)與動支金額(400)不符。"}, b.Alerts())
        Assert.Equal("0", Vals(CaseRow(no), "acmpassflag"))
    End Sub

    <Fact>
    Public Sub SaveRefusesWithEveryCheckNumberedAndKeepsTheNewCase()
        Dim b = Browser.SignIn(1).OpenMenu(Clerk)
        b.Click("BtnAdd")
        Dim no = Current(b)
        ' Products total 500, while the two visa lines below total 300 and the case money is 300.
        ' The 500 against 300 mismatch yields message 4.
        b.Fields("UCProdApply$TBName") = "紙" : b.Fields("UCProdApply$TBQty") = "1" : b.Fields("UCProdApply$TBPrice") = "500"
        b.Click("UCProdApply$BtnAddItem")
        For Each m In {"100", "200"}
            b.Fields("UCActVisa$TBAcvMoney") = m : b.Click("UCActVisa$BtnAddVisa")
        Next
        ' Year followed by 99998 is taken to be an unused word number (message 1), and February 30
        ' is not a date (message 5). The empty subject and memo give messages 2 and 3.
        b.Fields("TBAcmTopWordNum") = Year & "99998" : b.Fields("TBAcmMoney") = "300" : b.Fields("TBAcmMarkDate") = $"{Year}/02/30"
        ' An allowance case with automatic payment ticked gives message 6.
        b.Check("CBAllowanceFlag") : b.Check("CBAutoTempPay")
        b.Click("BtnSave")
        ' All failed checks come back in one alert, numbered in order and joined by CR LF.
        Assert.Equal({"1.補原動支號錯誤，請重新輸入。", "2.請輸入事由(名稱)。", "3.請輸入事由。", "4.簽證金額與請購金額不相等。", "5.請示日期日期格式錯誤。",
                      "6.零用金不得逕行暫付，零用金如需借錢，請自行填寫零用金借款單。"}, b.Alerts().Single().Split(vbCrLf))
        ' Nothing is written, yet the form keeps the new number and Save stays enabled, so the
        ' user can correct and save again.
        Assert.Empty(Browser.Rows("SELECT * FROM actmain WHERE acmyear=@p0 AND acmno=@p1", Year, CInt(no)))
        Assert.Equal(no, Current(b))
        Assert.False(Disabled(b, "BtnSave"))
    End Sub

    <Fact>
    Public Sub APriorCaseMustShareTheUnitAndLinksTheVisaLines()
        Dim b = Browser.SignIn(1).OpenMenu(Clerk)
        Dim prior = AddCase(b, Tag(), 300)
        Dim priorWord = CStr(CaseRow(prior)("acmwordnum"))
        ' A case of unit 04, used as a prior case for a unit-03 clerk.
        Dim other = CStr(CaseRow(InsertCase("04", Date.Today.Month, 1))("acmwordnum"))
        b.Click("BtnAdd")
        b.Fields("TBAcmTopWordNum") = other : b.Fields("TBAcmSubMemo") = "x"
        b.Click("BtnSave")
        ' Only the unit message returns, even though the form holds no lines and no money.
        Assert.Equal({"1.補原動支承辦單位(社會局) 和此筆補簽的承辦單位不同，請重新輸入。"}, b.Alerts())
        b.Click("BtnCancel")
        ' The prior's word number is saved as both acmtopwordnum and acmsourwordnum, and the visa
        ' line records the prior case number in acmnoprv.
        Dim no = AddCase(b, Tag(), 200, Sub(x) x.Fields("TBAcmTopWordNum") = priorWord)
        Assert.Equal(priorWord & "|" & priorWord, Vals(CaseRow(no), "acmtopwordnum", "acmsourwordnum"))
        Assert.Equal(prior.ToString(), Vals(Row("SELECT acmnoprv FROM actvisa WHERE acmyear=@p0 AND acmno=@p1", Year, no), "acmnoprv"))
        ' The prior case's number shows beside its word number.
        Assert.Equal(prior.ToString(), Value(b, "TBAcmNoPrv"))
        Assert.True(Checked(b, "CBAddVisa"))
    End Sub

    <Fact>
    Public Sub EditingWithoutTheAutomaticOptionsRemovesTheirRowsAndSavingTwiceKeepsOne()
        Dim b = Browser.SignIn(1).OpenMenu(Clerk)
        Dim no = AddCase(b, Tag(), 400, Sub(x) x.Check("CBAutoBid"))
        ' Saving an unchanged edit again leaves one bid row and one bid visa row, with no payment.
        b.Click("BtnEdit") : b.Click("BtnSave")
        Assert.Equal((1, 1, 0), (Rows("actmain2", no), Rows("actvisa2", no), Rows("actpay", no)))
        b.Click("BtnEdit")
        ' Dropping the automatic bid deletes its two rows. Adding the automatic payment creates
        ' the payment and its visa row.
        b.Check("CBAutoBid", False) : b.Check("CBAutoTempPay")
        b.Click("BtnSave")
        Assert.Equal((0, 0, 1, 1), (Rows("actmain2", no), Rows("actvisa2", no), Rows("actpay", no), Rows("actpayvisa", no)))
        Assert.Equal("0|1", Vals(CaseRow(no), "acmautobidflag", "acmautoprepayflag"))
    End Sub

    <Fact>
    Public Sub TheUnitSupervisorEditingACaseKeepsItsStaffMember()
        Dim no = AddCase(Browser.SignIn(2).OpenMenu(Clerk), Tag(), 100)
        Dim b = Browser.SignIn(3).OpenMenu(Supervisor)
        Find(b, no)
        b.Click("BtnEdit")
        Dim subject = Tag()
        b.Fields("TBAcmSubMemo") = subject
        b.Click("BtnSave")
        ' The staff member stays A002, user 2's entry, and does not become the supervisor's.
        Assert.Equal(subject & "|A002", Vals(CaseRow(no), "acmsubmemo", "acmempno"))
    End Sub

    <Fact>
    Public Sub AnApprovedPaidOrLockedCaseCannotBeEditedOrDeletedByTheClerk()
        ' Three cases of this month: one unit-approved, one with a payment row, and one open.
        Dim approved = InsertCase("03", Date.Today.Month, 10, unitPass:="1")
        Dim paid = InsertCase("03", Date.Today.Month, 20)
        Browser.Rows("INSERT INTO actpay (acmyear, acmno, acppayyear, acppayno, acpmoney) VALUES (@p0, @p1, @p0, 1, 20);" &
                     " INSERT INTO actpayvisa (acmyear, acmno, acppayyear, acppayno, acvno, acvmoney) VALUES (@p0, @p1, @p0, 1, 1, 20)", Year, paid)
        Dim open = InsertCase("03", Date.Today.Month, 30)
        Dim b = Browser.SignIn(1).OpenMenu(Clerk)
        Dim rowsNow = Grid(b)
        ' For each case: the expected state of Edit and Delete, both disabled or both enabled.
        For Each c In {(approved, True), (paid, True), (open, False)}
            Dim r = rowsNow.FindIndex(Function(x) x(2) = c.Item1.ToString())
            ' A listed row not yet chosen is chosen through its select target, and an unlisted
            ' case is reached by Find. The grid is read again because choosing re-renders it.
            If r >= 0 AndAlso rowsNow(r)(0) <> "V" Then b.PostBack(rowsNow(r)(0))
            If r < 0 Then Find(b, c.Item1)
            rowsNow = Grid(b)
            Assert.Equal(c.Item1.ToString(), Current(b))
            Assert.Equal((c.Item2, c.Item2), (Disabled(b, "BtnEdit"), Disabled(b, "BtnDelete")))
        Next
        ' A unit whose books are closed up to the mark date locks the case too.
        Browser.Rows("UPDATE coddepartname SET dptlockdate=now() + interval '1 day' WHERE dptcode='03'")
        ' Finally puts unit 03's lock date back in the past, so a failed assertion cannot leave
        ' the unit locked for later tests.
        Try
            b = Browser.SignIn(1).OpenMenu(Clerk)
            Find(b, open)
            Assert.Equal(open.ToString(), Current(b))
            Assert.True(Disabled(b, "BtnEdit") AndAlso Disabled(b, "BtnDelete"))
        Finally
            Browser.Rows("UPDATE coddepartname SET dptlockdate='2000-01-01' WHERE dptcode='03'")
        End Try
    End Sub

    <Fact>
    Public Sub ApprovalsOnBehalfAreMarkedAndApprovalsStopOnBudgetAndApprovedPayments()
        ' Accounting adding a case approves all three; those it made for the others carry "-(代)" and go when it withdraws.
        Dim b = Browser.SignIn(5).OpenMenu(Accounting)
        ' Accounting adds the case, choosing work unit 03 first so that the staff list and the
        ' budget unit follow it.
        Dim no = AddCase(b, Tag(), 900, Sub(x)
                                            ' Choosing the work unit moves the budget unit and the staff list with it.
                                            x.Fields("DDLWorkDep") = "03" : x.PostBack("DDLWorkDep")
                                            Assert.Equal({"A001", "A002", "A010"}, x.Options("DDLStaffName").Select(Function(o) o.Value))
                                            Assert.Equal("03", x.Fields("UCActVisa$DDLBgtDep"))
                                        End Sub)
        ' Accounting's own add sets its approval and also the unit approval, the latter recorded
        ' under its user with "-(代)".
        Assert.Equal("1|張會計-(代)|1", Vals(CaseRow(no), "acmpassflag", "acmunitpassuser", "acmunitpassflag"))
        Assert.Equal("張會計-(代)", Vals(Row("SELECT acmprodassuser FROM actmainprod WHERE acmyear=@p0 AND acmno=@p1", Year, no), "acmprodassuser"))
        b.Check("CBAccPassFlag", False) : b.PostBack("CBAccPassFlag")
        Assert.Equal("0|0", Vals(CaseRow(no), "acmpassflag", "acmunitpassflag"))
        Assert.Equal("0", Vals(Row("SELECT acmprodassflag FROM actmainprod WHERE acmyear=@p0 AND acmno=@p1", Year, no), "acmprodassflag"))
        ' The unit supervisor cannot approve a case whose visa line has no budget.
        Dim noBudget = AddCase(Browser.SignIn(1).OpenMenu(Clerk), Tag(), 100, outlay:="1:2003")
        ' Outlay 2051 under 2003 has no budget for this line, so the supervisor's approval is
        ' refused.
        b = Browser.SignIn(3).OpenMenu(Supervisor)
        Find(b, noBudget)
        b.Check("CBAcmUnitPassFlag") : b.PostBack("CBAcmUnitPassFlag")
        ' The message names the case by word number and the line by its position, 1.
        Assert.Equal({"動支編號 " & CStr(CaseRow(noBudget)("acmwordnum")) & " 第 1 筆簽證的單位、計畫、用途別沒有預算，無法審核。"}, b.Alerts())
        Assert.Equal("0", Vals(CaseRow(noBudget), "acmunitpassflag"))
        ' Accounting cannot change its approval once a payment of the case is approved.
        Dim paid = InsertCase("03", Date.Today.Month, 50, "1", "1")
        Browser.Rows("INSERT INTO actpay (acmyear, acmno, acppayyear, acppayno, acpmoney, acppassflag) VALUES (@p0, @p1, @p0, 1, 50, '1')", Year, paid)
        b = Browser.SignIn(5).OpenMenu(Accounting)
        Find(b, paid)
        b.Check("CBAccPassFlag", False) : b.PostBack("CBAccPassFlag")
        Assert.Equal({"本筆資料已有核銷資料被會計室審核，無法取消審核。"}, b.Alerts())
        ' The refusal leaves the accounting approval in place.
        Assert.Equal("1", Vals(CaseRow(paid), "acmpassflag"))
    End Sub
End Class
