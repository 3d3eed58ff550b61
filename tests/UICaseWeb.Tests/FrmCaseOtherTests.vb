Imports Xunit

''' <summary>FrmCaseOther (報支): each task through the page as a user runs it, then the rules the tasks rest on; editing, cancelling and deleting, the procurement kind and the rules both payment pages share are in PayPageTests.</summary>
Public Class FrmCaseOtherTests
    Inherits PayPageTests
    ''' <summary>
    ''' Menu entries the tests open the page through; which entry is opened decides the role the
    ''' page plays in a test. For example, Own lists and finds only the signed-in user's cases, and
    ''' Supervisor and Accounting expose the pass check boxes.
    ''' </summary>
    Private Const Clerk = "其他報支", Supervisor = "其他報支單位主管審核", Accounting = "其他報支會計室審核", Own = "其他報支(本人)"

    Public Sub New()
        ' Gives the shared payment-page tests this page's main and visa-line control prefixes, the
        ' case kind Other, the clerk's entry and a second menu name the base class uses.
        MyBase.New("UCActMain", "UCActPayVisa", "Other", Clerk, "採購報支")
    End Sub

    ' ---- the tasks ----

    <Fact>
    Public Sub OpenListsTheYearsCasesOfTheKindFilteredPagedSortedAndShowsTheChosenOne()
        ' The refusal is checked first, before any data is set up, with a user whose menu has no
        ' entry for FrmCaseOther.
        AssertRefusedWithoutMenuEntry(Browser.SignIn(4), "FrmCaseOther")
        ' Clears this year's unit-01 cases so that the counts, pages and sort positions below are
        ' exact.
        Browser.Rows("DELETE FROM actmain WHERE acmyear=@p0 AND acmworkunitno='01'", Year)
        ' Twelve cases, where case i has month i Mod 3 + 1, money 100*i and the pass flag only for
        ' i<=4. So i=1,4,7,10 (indexes 0,3,6,9) fall in month 2, and index 6 carries 700.
        Dim nos = Enumerable.Range(1, 12).Select(Function(i) InsertCase("01", i Mod 3 + 1, 100 * i, If(i <= 4, "1", "0"))).ToList()
        ' A Case-kind case of the same unit is inserted so that the list can be shown to leave it
        ' out: the count below stays 12, not 13.
        InsertCase("01", 2, 5, kind:="Case")
        Dim b = Browser.SignIn(4).OpenMenu(Clerk)
        Assert.Equal({"01"}, b.Options("DDLSortDep").Select(Function(o) o.Value))
        ' The month filter starts on the current month, and "0" lists every month.
        Assert.Equal(Date.Today.Month.ToString(), b.Fields("DDLSortMonth"))
        b.Fields("DDLSortMonth") = "0" : b.PostBack("DDLSortMonth")
        Assert.Equal(12, Count(b))
        ' The first page shows 10 rows in insertion order, and column 2 holds the case number.
        Assert.Equal(nos.Take(10).Select(Function(n) n.ToString()), Grid(b).Select(Function(r) r(2)))
        b.PostBack(GridLink(b, "2"))
        ' Page 2 holds the remaining two cases.
        Assert.Equal(nos.Skip(10).Select(Function(n) n.ToString()), Grid(b).Select(Function(r) r(2)))
        b.Fields("DDLSortMonth") = "2" : b.PostBack("DDLSortMonth")
        ' Month 2 leaves the cases with i Mod 3 = 1, which are indexes 0, 3, 6 and 9.
        Assert.Equal({0, 3, 6, 9}.Select(Function(i) nos(i).ToString()), Grid(b).Select(Function(r) r(2)))
        b.Fields("DDLSortMonth") = "0" : b.Fields("DDLSortAccPassFlag") = "1" : b.PostBack("DDLSortAccPassFlag")
        ' With all months and pass flag "1", only the first four cases (i<=4) remain.
        Assert.Equal(nos.Take(4).Select(Function(n) n.ToString()), Grid(b).Select(Function(r) r(2)))
        b.Fields("DDLSortAccPassFlag") = "" : b.PostBack("DDLSortAccPassFlag")
        ' The money header link is clicked twice; after the second click the hidden order text
        ' reads descending money.
        For i = 1 To 2
            b.PostBack(PostTarget(b.Doc.GetElementbyId("DataGrid1").SelectNodes(".//a").First(Function(a) a.InnerText.StartsWith("金額"))))
        Next
        Assert.Equal("M.acmMoney DESC", b.Fields("TBOrderTxt"))
        Dim top = Grid(b)
        ' In descending order the first row is the largest amount, 1200, which is index 11.
        Assert.Equal(nos(11).ToString(), top(0)(2))
        ' Row 5 in descending order is 1200, 1100, 1000, 900, 800, then 700. That row is index 6,
        ' and column 0 holds its select link.
        b.PostBack(top(5)(0))
        Assert.Equal(nos(6).ToString(), Current(b))
        ' The chosen row is marked "V" in column 0.
        Assert.Equal("V", Grid(b)(5)(0))
        ' The visa control's grid shows the line inserted with the case.
        Assert.Contains("line" & nos(6), b.Doc.GetElementbyId("UCActPayVisa_DGVisa").InnerText)
        Assert.Equal("700", Value(b, "UCActMain_TBAcmMoney"))
    End Sub

    ''' <summary>
    ''' Covers finding by word number, the refusals for another kind and for another user's case,
    ''' and the FrmSearch round trip.
    ''' </summary>
    <Fact>
    Public Sub FindByWordNumberAndSearchThroughFrmSearch()
        Dim b = Browser.SignIn(1).OpenMenu(Clerk)
        Dim subject = Tag()
        Dim no = AddCase(b, subject, 300)
        b.Fields("DDLSortMonth") = "1" : b.PostBack("DDLSortMonth")
        ' Find moves to the case, and afterwards the search box shows its prompt text again.
        Assert.Equal(no.ToString(), Current(Find(b, no)))
        Assert.Equal("尋找動支編號", b.Fields("TBSearchSql"))
        ' A Case-kind case is found but refused with a message naming the other unit, not treated
        ' as missing.
        Dim other = InsertCase("03", Date.Today.Month, 5, kind:="Case")
        Assert.Equal({"動支編號：" & CStr(CaseRow(other)("acmwordnum")) & " 是《簽案》的資料，請至該單元尋找。"}, Find(b, other).Alerts())
        ' A number past any inserted case gives the not-found alert with the typed text echoed.
        b.Fields("TBSearchSql") = Year & "99999" : b.PostBack("TBSearchSql")
        Assert.Equal({"找不到 " & Year & "99999 該筆資料。"}, b.Alerts())
        ' Under HisListFlag=9 only one's own cases are listed and found.
        Dim mine = Browser.SignIn(2).OpenMenu(Own)
        ' Under the Own entry a second user does not see the first user's case, and Find names it
        ' as not theirs.
        Assert.DoesNotContain(no.ToString(), Grid(mine).Select(Function(r) r(2)))
        Assert.Equal({"動支編號：" & CStr(CaseRow(no)("acmwordnum")) & " 不是您本人的資料。"}, Find(mine, no).Alerts())
        ' The search button opens FrmSearch on the payments' lines; its OK hands the condition back.
        Dim ok = Search(b, Sub(d)
                               d.Fields("TBMemo") = subject : d.Fields("DDLPlan") = "P01" : d.Fields("DDLOul") = "1:2051"
                           End Sub)
        ' The dialog opens in mode 1 on stage P, and the condition it hands back keeps that stage
        ' prefix.
        Assert.Equal("FrmSearch.aspx?mod=1&stageflag=P", ok.Opened)
        Assert.StartsWith("stageflag=P&", ok.FindSql)
        ' The list is filtered to just the new case, which becomes the current one.
        Assert.Equal({no.ToString()}, Grid(b).Select(Function(r) r(2)))
        Assert.Equal(no.ToString(), Current(b))
    End Sub

    <Fact>
    Public Sub AddSavesTheCaseItsPaymentLinesAndPayeesInOneGo()
        Dim b = Browser.SignIn(1).OpenMenu(Clerk)
        ' The expected number is read before Add, because Add is expected to take this year's
        ' highest number plus one.
        Dim nextNo = CInt(Row("SELECT COALESCE(MAX(acmno), 0) + 1 AS n FROM actmain WHERE acmyear=@p0", Year)("n"))
        b.Click("BtnAdd")
        Assert.Equal(nextNo.ToString(), Current(b))
        ' The mark date defaults to today in the page's year, and the staff defaults to the
        ' signed-in user.
        Assert.Equal($"{Year}/{Date.Today:MM/dd}", b.Fields("UCActMain$TBAcmMarkDate"))
        Assert.Equal("A001", b.Fields("UCActMain$DDLStaff"))
        ' Two lines of 200 and 150 on different outlays sum to 350, which matches both the single
        ' payee and the case money set below.
        AddLine(b, 200) : AddLine(b, 150, outlay:="1:2054")
        b.Fields("UCPayName$DDLPayName") = "A002" : b.Fields("UCPayName$TBPayMoney") = "350"
        b.Click("UCPayName$BtnAddPayName")
        b.Fields("CtrlPayGrpItemData$CBLItem$1") = "2"
        Dim subject = Tag()
        ' A January mark date is why acmmonth is saved as 1 below, whatever today's month is.
        b.Fields("UCActMain$TBAcmMemo") = subject : b.Fields("UCActMain$TBAcmMoney") = "350" : b.Fields("UCActMain$TBAcmMarkDate") = $"{Year}/01/20"
        b.Click("BtnSave")
        ' No alert means every save check passed.
        Assert.Empty(b.Alerts())
        Dim c = CaseRow(nextNo)
        ' The word number is the year followed by five digits.
        Assert.Matches("^" & Year & "\d{5}$", CStr(c("acmwordnum")))
        ' The new case is saved as kind Other with both pass flags 0.
        Assert.Equal($"Other|1|03|A001|王小明|350|{subject}|0|0", Vals(c, "acmkidnum", "acmmonth", "acmworkunitno", "acmempno", "acmworkuserno", "acmmoney", "acmsubmemo", "acmpassflag", "acmunitpassflag"))
        ' The case gets payment number 1 with acmno1 0, carrying the money and subject.
        Assert.Equal($"0|350|{subject}", Vals(Row("SELECT * FROM actpay WHERE acmyear=@p0 AND acmno=@p1 AND acppayyear=@p0 AND acppayno=1", Year, nextNo), "acmno1", "acpmoney", "acpmemo"))
        ' Each visa line keeps its budget unit, plan, outlay and amount, and points back to the
        ' case through acmnoprv.
        Assert.Equal({$"03 P01 2051 200 {nextNo}", $"03 P01 2054 150 {nextNo}"}, Browser.Rows("SELECT concat_ws(' ', acvbgtdepcode, acvplancode, ouloutlaycode, acvmoney::int, acmnoprv) AS x" &
                     " FROM actpayvisa WHERE acmyear=@p0 AND acmno=@p1 ORDER BY acvno", Year, nextNo).Select(Function(r) CStr(r("x"))))
        Assert.Equal("1|A002|陳大同|350", Vals(Row("SELECT * FROM actpayname WHERE acmyear=@p0 AND acmno=@p1", Year, nextNo), "paykind", "paycode", "payname", "apnmoney"))
        Assert.Equal("2", Vals(Row("SELECT atino FROM actpaygrpitem WHERE acmyear=@p0 AND acmno=@p1", Year, nextNo), "atino"))
        Assert.Equal(nextNo.ToString(), Current(b))
        ' After saving, the new case is current and marked in the list.
        Assert.Equal("V", Grid(b).Single(Function(r) r(2) = nextNo.ToString())(0))
    End Sub

    ''' <summary>
    ''' Follows a case through unit pass and accounting pass, including their withdrawal and the
    ''' locks a pass puts on editing.
    ''' </summary>
    <Fact>
    Public Sub UnitAndAccountingPassSetAndClearTheirFlagsAndTheOldAccountingRows()
        Dim no = AddCase(Browser.SignIn(1).OpenMenu(Clerk), Tag(), 600)
        Dim b = Find(Browser.SignIn(3).OpenMenu(Supervisor), no)
        ' The unit pass writes its flag and user both to the case and to its payment, and
        ' unticking clears both.
        b.Check("CBAcmUnitPassFlag") : b.PostBack("CBAcmUnitPassFlag")
        Assert.Equal("1|李主任", Vals(CaseRow(no), "acmunitpassflag", "acmunitpassuser"))
        Assert.Equal("1|李主任", Vals(Pay(no), "acpunitpassflag", "acpunitpassuser"))
        b.Check("CBAcmUnitPassFlag", False) : b.PostBack("CBAcmUnitPassFlag")
        Assert.Equal("0|0", Vals(CaseRow(no), "acmunitpassflag") & "|" & Vals(Pay(no), "acpunitpassflag"))
        ' The case is passed again for the rest of the test.
        b.Check("CBAcmUnitPassFlag") : b.PostBack("CBAcmUnitPassFlag")
        ' Saving the case again on a later day keeps the day it was passed.
        Browser.Rows("UPDATE actmain SET acmunitpassdate=CURRENT_DATE - 10 WHERE acmyear=@p0 AND acmno=@p1", Year, no)
        Find(b, no).Click("BtnEdit") : b.Click("BtnSave")
        Assert.Equal(Date.Today.AddDays(-10), CDate(CaseRow(no)("acmunitpassdate")))
        b = Browser.SignIn(5).OpenMenu(Accounting)
        ' The accounting user clears the department filter, because the case belongs to unit 03.
        b.Fields("DDLSortDep") = "" : b.PostBack("DDLSortDep")
        Find(b, no)
        ' The memo and the typed date are set before ticking. The typed date (5 January) is stored
        ' as the pass date.
        b.Fields("TBAcmPassMemo") = "核准" : b.Fields("TBAcmPassDate") = $"{Year}/01/05"
        b.Check("CBAccPassFlag") : b.PostBack("CBAccPassFlag")
        ' The accounting pass also sets the final flag.
        Assert.Equal("1|張會計|核准|1", Vals(CaseRow(no), "acmpassflag", "acmpassuser", "acmpassmemo", "acmfinalflag"))
        Assert.Equal(New Date(Date.Today.Year, 1, 5), CDate(CaseRow(no)("acmpassdate")))
        AssertPassShown(b, no, $"{Year}/01/05")
        Assert.Equal("1|張會計", Vals(Pay(no), "acppassflag", "acppassuser"))
        ' The payment stage becomes ready.
        Assert.Equal("1", Vals(Row("SELECT apsreadyflag FROM actpaystage WHERE acmyear=@p0 AND acmno=@p1", Year, no), "apsreadyflag"))
        ' The accounting exchange row carries the case's 600, and its month is today's, not the
        ' typed date's.
        Dim sent = Row("SELECT V.acvmoney, E.accmonth FROM accexchvisa V JOIN accexch E ON E.accyear=V.accyear AND E.accexchno=V.accexchno WHERE V.acmyear=@p0 AND V.acmno=@p1", Year, no)
        Assert.Equal($"600|{Date.Today.Month}", Vals(sent, "acvmoney", "accmonth"))
        ' Approved: the clerk can no longer change it; paid by petty cash: not even the accounting office.
        Dim c = Find(Browser.SignIn(1).OpenMenu(Clerk), no)
        ' Once approved, the clerk's Edit and Delete are disabled, and the accounting office's
        ' Delete is refused with the next-stage alert.
        Assert.True(Disabled(c, "BtnEdit") AndAlso Disabled(c, "BtnDelete"))
        b.Click("BtnDelete")
        Assert.Equal({"資料已到下個關卡，無法編輯或刪除。"}, b.Alerts())
        ' Marking the exchange row as paid by petty cash gives a different alert, plus a message
        ' on the page.
        Browser.Rows("UPDATE accexchvisa SET acccashflag='1' WHERE acmyear=@p0 AND acmno=@p1", Year, no)
        b.Click("BtnEdit")
        Assert.Equal({"資料已到零用金系統，無法編輯或刪除。"}, b.Alerts())
        Assert.Equal("本案已由零用金付款，無法修改或刪除。", b.Doc.GetElementbyId("LBDataMsg").InnerText)
        ' The petty-cash mark is cleared so that the withdrawal below is allowed.
        Browser.Rows("UPDATE accexchvisa SET acccashflag=NULL WHERE acmyear=@p0 AND acmno=@p1", Year, no)
        b.Check("CBAccPassFlag", False) : b.PostBack("CBAccPassFlag")
        ' The withdrawal empties the pass date and clears the final flag.
        Assert.Equal("0||0", Vals(CaseRow(no), "acmpassflag", "acmpassdate", "acmfinalflag"))
        AssertPassShown(b, no, "")
        ' Editing and saving after the withdrawal keeps both flags at 0, and no exchange row is
        ' left.
        b.Click("BtnEdit") : b.Click("BtnSave")
        Assert.Equal("0|0", Vals(CaseRow(no), "acmpassflag") & "|" & Vals(Pay(no), "acppassflag"))
        Assert.Equal(0, Rows("accexchvisa", no))
    End Sub

    <Fact>
    Public Sub HandOverStartsAddWithTheAmountAndLinksTheHandedRows()
        ' Frees all of this year's extra rows so that the hand-over stub lists them.
        Browser.Rows("UPDATE actpaydtlextra SET acmno=NULL, acmno1=NULL, acppayyear=NULL, acppayno=NULL WHERE acmyear=@p0", Year)
        Dim b = Browser.SignIn(1).Open("/stubs/HandOver/HandOverOther.aspx")
        b.Fields("CBLRecord$0") = "E001" : b.Fields("CBLRecord$1") = "E002"
        b.Click("BtnSend")
        ' The address the hand-over lands on is kept so it can be opened again after the rows are
        ' taken.
        Dim handed = b.Url
        ' The main money field shows the total with a thousands separator, and the visa field
        ' shows the raw amount.
        Assert.Equal("5,200", b.Fields("UCActMain$TBAcmMoney"))
        Assert.Equal("5200", b.Fields("UCActPayVisa$TBAcvMoney"))
        Assert.False(Disabled(b, "BtnSave"))
        Dim no = CInt(Current(b))
        b.Fields("UCActMain$TBAcmMemo") = Tag()
        ' A single line of 5000 leaves the total 200 short of the handed 5,200, so Save is refused
        ' with both totals in the alert.
        AddLine(b, 5000)
        b.Click("BtnSave")
        Assert.Equal({"值班費資料總金額($5,200)，與報支總金額($5,000)不相符，請確認金額。"}, b.Alerts())
        ' Adding 200 brings the lines to 5200 and the save goes through.
        AddLine(b, 200)
        b.Click("BtnSave")
        Assert.Empty(b.Alerts())
        ' A case started from the hand-over is saved as kind Extra.
        Assert.Equal("Extra|5200", Vals(CaseRow(no), "acmkidnum", "acmmoney"))
        ' E001 appears twice because it has two detail rows. Each handed row now points to the
        ' case, with acmno1 0 and payment number 1.
        Assert.Equal({$"E001 {no} 0 {Year} 1", $"E001 {no} 0 {Year} 1", $"E002 {no} 0 {Year} 1"},
                     Browser.Rows("SELECT concat_ws(' ', acpextno, acmno, acmno1, acppayyear, acppayno) AS x FROM actpaydtlextra WHERE acmyear=@p0 ORDER BY acpextno, apdno", Year).Select(Function(r) CStr(r("x"))))
        ' Handed rows are not listed again.
        Assert.Null(Browser.SignIn(1).Open("/stubs/HandOver/HandOverOther.aspx").Doc.DocumentNode.SelectNodes("//input[@type='checkbox']"))
        ' Opening the hand-over's address again, once its rows were taken, opens the page to browse.
        b.Open(handed)
        ' The pair reads (Save disabled, Add disabled): browsing only, with Add still available.
        Assert.Equal((True, False), (Disabled(b, "BtnSave"), Disabled(b, "BtnAdd")))
        ' Deleting the case on a later visit frees the rows it had taken.
        Find(Browser.SignIn(1).OpenMenu("值班費報支"), no).Click("BtnDelete")
        Assert.Equal(0, Rows("actmain", no))
        ' After the delete, no extra row references the case.
        Assert.Empty(Browser.Rows("SELECT * FROM actpaydtlextra WHERE acmyear=@p0 AND acmno=@p1", Year, no))
    End Sub

    ' ---- the rules the tasks rest on ----

    <Fact>
    Public Sub SaveChecksAnswerWithTheirMessagesAndKeepTheNewCase()
        ' Checks the order of the save checks, each with its own alert, and shows that a refused
        ' save keeps the unsaved case open.
        Dim b = Browser.SignIn(2).OpenMenu(Clerk)
        b.Click("BtnAdd")
        Dim no = Current(b)
        AddLine(b, 300)
        b.Fields("UCActMain$TBAcmMoney") = "500"
        b.Click("BtnSave")
        ' The missing subject is reported first, even though the 300 of lines does not match the
        ' 500 either.
        Assert.Equal({"請輸入事由。"}, b.Alerts())
        Dim subject = Tag()
        b.Fields("UCActMain$TBAcmMemo") = subject
        b.Click("BtnSave")
        ' With the subject in place, the line total is checked against the case money.
        Assert.Equal({"報支明細合計(300)與金額(500)不符。"}, b.Alerts())
        AddLine(b, 200)
        ' Switching the payee kind posts back before a payee code of that kind is chosen.
        b.Fields("UCPayName$DDLPayKind") = "2" : b.PostBack("UCPayName$DDLPayKind")
        b.Fields("UCPayName$DDLPayName") = "12345678" : b.Fields("UCPayName$TBPayMoney") = "100"
        b.Click("UCPayName$BtnAddPayName")
        b.Click("BtnSave")
        ' The payee total (100) is checked against the case money (500) only after the lines
        ' match.
        Assert.Equal({"受款人金額合計(100)與報支金額(500)不符。"}, b.Alerts())
        ' No refused save has written anything.
        Assert.Empty(Browser.Rows("SELECT * FROM actmain WHERE acmsubmemo=@p0", subject))
        ' The case keeps the number it took on Add, and Save stays enabled.
        Assert.Equal((no, False), (Current(b), Disabled(b, "BtnSave")))
        ' A second payee of 400 brings the payees to 500.
        b.Fields("UCPayName$DDLPayName") = "87654321" : b.Fields("UCPayName$TBPayMoney") = "400"
        b.Click("UCPayName$BtnAddPayName")
        b.Click("BtnSave")
        Assert.Empty(b.Alerts())
        ' The staff saved is A002 for this user, the second payee row is kept, and two payees are
        ' stored.
        Assert.Equal(subject & "|A002", Vals(CaseRow(CInt(no)), "acmsubmemo", "acmempno"))
        Assert.Equal(2, Rows("actpayname", CInt(no)))
    End Sub

    <Fact>
    Public Sub ChangesNeedPowerOverEveryBudgetUnitOfTheCase()
        ' The case's unit is 03, but its line sits under budget unit 04, which this clerk has no
        ' power over.
        Dim no = InsertCase("03", Date.Today.Month, 10, lineUnit:="04", empNo:="A001")
        Dim b = Find(Browser.SignIn(1).OpenMenu(Clerk), no)
        ' Edit and Delete are refused with the same alert.
        For Each btn In {"BtnEdit", "BtnDelete"}
            b.Click(btn)
            Assert.Equal({"本筆資料無經費單位的管理權限，故無法異動。"}, b.Alerts())
        Next
        ' The refused delete left the case in place.
        Assert.Equal(1, Rows("actmain", no))
        ' Once every line is under unit 03, Edit is allowed.
        Browser.Rows("UPDATE actpayvisa SET acvbgtdepcode='03' WHERE acmyear=@p0 AND acmno=@p1", Year, no)
        b.Click("BtnEdit")
        Assert.False(Disabled(b, "BtnSave"))
    End Sub

    ''' <summary>
    ''' Shows that a case added by the accounting office is passed at both levels at once, and that
    ''' withdrawing the pass clears both.
    ''' </summary>
    <Fact>
    Public Sub AccountingAddingACaseApprovesItAndTheUnitPassOnBehalf()
        Dim b = Browser.SignIn(5).OpenMenu(Accounting)
        ' Its own unit has no budget: choosing the work unit moves the budget unit and the staff list with it.
        Dim no = AddCase(b, Tag(), 700, Sub(x)
                                            ' Choosing work unit 03 moves the budget unit to 03
                                            ' and reloads the staff list with that unit's staff.
                                            x.Fields("UCActMain$DDLWorkDep") = "03" : x.PostBack("UCActMain$DDLWorkDep")
                                            Assert.Equal("03", x.Fields("UCActPayVisa$DDLBgtDep"))
                                            Assert.Equal({"A001", "A002", "A010"}, x.Options("UCActMain_DDLStaff").Select(Function(o) o.Value))
                                        End Sub)
        ' The accounting user's add also passes the unit on its behalf, with "-(代)" appended to
        ' the user.
        Assert.Equal("1|張會計|1|張會計-(代)", Vals(CaseRow(no), "acmpassflag", "acmpassuser", "acmunitpassflag", "acmunitpassuser"))
        Assert.Equal("1|張會計", Vals(Pay(no), "acppassflag", "acppassuser"))
        ' Exactly one exchange row is created on add.
        Assert.Equal(1, Rows("accexchvisa", no))
        ' Withdrawing clears both flags and removes the exchange row.
        b.Check("CBAccPassFlag", False) : b.PostBack("CBAccPassFlag")
        Assert.Equal("0|0", Vals(CaseRow(no), "acmpassflag", "acmunitpassflag"))
        Assert.Equal(0, Rows("accexchvisa", no))
    End Sub
End Class
