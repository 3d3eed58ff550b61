Imports Xunit

''' <summary>FrmCysalinOther (其他-代支): each task through the page as a user runs it, then the rules the tasks rest on; editing, cancelling and deleting, the procurement kind and the rules both payment pages share are in PayPageTests.</summary>
Public Class FrmCysalinOtherTests
    Inherits PayPageTests
    ''' <summary>
    ''' Menu entry titles passed to OpenMenu; Clerk is also handed to the base constructor, so the
    ''' shared PayPageTests rules run against the clerk's entry.
    ''' </summary>
    Private Const Clerk = "其他代支", Supervisor = "其他代支單位主管審核", Secretary = "其他代支秘書室確認", Accounting = "其他代支會計室審核"

    Public Sub New()
        ' TOther is the acmkidnum value that cases of this page carry, as the DELETE below and the
        ' saved row in the add test show; the two prefixes name the user controls whose fields the
        ' tests fill.
        MyBase.New("UCOtherMain", "UCOtherVisa", "TOther", Clerk, "採購代支")
    End Sub

    ' ---- the tasks ----

    <Fact>
    Public Sub OpenListsTheYearsCasesOfTheKindFilteredPagedSortedAndShowsTheChosenOne()
        ' Runs before any data is reset; sign-in 4 is afterwards used only through menu entries.
        AssertRefusedWithoutMenuEntry(Browser.SignIn(4), "FrmCysalinOther")
        ' Clearing the year's TOther cases of unit 01 makes the counts, pages and order below
        ' depend only on the eleven cases inserted next.
        Browser.Rows("DELETE FROM actmain WHERE acmyear=@p0 AND acmworkunitno='01' AND acmkidnum='TOther'", Year)
        ' For i = 1 to 11, i Mod 2 + 1 puts even i in month 1, so nos(1), nos(3), nos(5), nos(7)
        ' and nos(9) are month 1; money is 100 * i, so nos(6) has 700; only i <= 3, which is
        ' nos(0) to nos(2), gets "1", which the accounting-pass filter later selects.
        Dim nos = Enumerable.Range(1, 11).Select(Function(i) InsertCase("01", i Mod 2 + 1, 100 * i, If(i <= 3, "1", "0"))).ToList()
        ' A case of another kind in the same unit; the count of 11 shows that the list leaves it
        ' out.
        InsertCase("01", 2, 5, kind:="Other")
        Assert.True(Disabled(Browser.SignIn(4).OpenMenu(Secretary), "BtnAdd"))
        Dim b = Browser.SignIn(4).OpenMenu(Clerk)
        ' This sign-in's unit filter offers unit 01 only.
        Assert.Equal({"01"}, b.Options("DDLSortDep").Select(Function(o) o.Value))
        ' Month 0 lists the whole year: eleven cases, with the first ten in insertion order on
        ' page one.
        b.Fields("DDLSortMonth") = "0" : b.PostBack("DDLSortMonth")
        Assert.Equal(11, Count(b))
        Assert.Equal(nos.Take(10).Select(Function(n) n.ToString()), Grid(b).Select(Function(r) r(2)))
        ' The page-2 pager link leaves just the eleventh case.
        b.PostBack(GridLink(b, "2"))
        Assert.Equal({nos(10).ToString()}, Grid(b).Select(Function(r) r(2)))
        ' Month 1 keeps the even i, as traced at the insert.
        b.Fields("DDLSortMonth") = "1" : b.PostBack("DDLSortMonth")
        Assert.Equal({1, 3, 5, 7, 9}.Select(Function(i) nos(i).ToString()), Grid(b).Select(Function(r) r(2)))
        ' The month is reset to 0 together with the pass filter, so only the three flagged cases
        ' remain.
        b.Fields("DDLSortMonth") = "0" : b.Fields("DDLSortAccPassFlag") = "1" : b.PostBack("DDLSortAccPassFlag")
        Assert.Equal(nos.Take(3).Select(Function(n) n.ToString()), Grid(b).Select(Function(r) r(2)))
        ' Clearing the pass filter brings all eleven back before sorting.
        b.Fields("DDLSortAccPassFlag") = "" : b.PostBack("DDLSortAccPassFlag")
        For i = 1 To 2
            ' The header link is found by its text each time because every postback rebuilds the
            ' grid; after the second click the order is money descending.
            b.PostBack(PostTarget(b.Doc.GetElementbyId("DataGrid1").SelectNodes(".//a").First(Function(a) a.InnerText.StartsWith("金額"))))
        Next
        Assert.Equal("M.acmMoney DESC", b.Fields("TBOrderTxt"))
        Dim top = Grid(b)
        ' Descending money puts nos(10), with 1100, first.
        Assert.Equal(nos(10).ToString(), top(0)(2))
        ' With 1100, 1000, 900, 800, 700 at the top, the fifth row is nos(6); clicking its first
        ' cell makes it current, marks the row with V and fills its 700 and its payment line.
        b.PostBack(top(4)(0))
        Assert.Equal((nos(6).ToString(), "V", "700"), (Current(b), Grid(b)(4)(0), Value(b, "UCOtherMain_TBAcmMoney")))
        Assert.Contains("line" & nos(6), b.Doc.GetElementbyId("UCOtherVisa_DGVisa").InnerText)
    End Sub

    <Fact>
    Public Sub FindByWordNumberAndSearchThroughFrmSearch()
        Dim b = Browser.SignIn(1).OpenMenu(Clerk)
        ' Tag gives a subject unique to this run, used later as the memo criterion.
        Dim subject = Tag()
        Dim no = AddCase(b, subject, 300)
        ' The month filter does not stop Find from reaching the case by its number.
        b.Fields("DDLSortMonth") = "1" : b.PostBack("DDLSortMonth")
        Assert.Equal(no.ToString(), Current(Find(b, no)))
        Assert.Equal("尋找動支編號", b.Fields("TBSearchSql"))
        ' A case of kind Other in unit 03; Find names its word number in an alert and points to
        ' that page instead of showing it.
        Dim other = InsertCase("03", Date.Today.Month, 5, kind:="Other")
        Assert.Equal({"動支編號：" & CStr(CaseRow(other)("acmwordnum")) & " 是《其他報支》的資料，請至該單元尋找。"}, Find(b, other).Alerts())
        ' A number built from the year and 99999 that no case holds gives a not-found alert.
        b.Fields("TBSearchSql") = Year & "99999" : b.PostBack("TBSearchSql")
        Assert.Equal({"找不到 " & Year & "99999 該筆資料。"}, b.Alerts())
        ' The search button opens FrmSearch on the payments' lines; its OK hands the condition back.
        Dim ok = Search(b, Sub(d)
                               ' The unique subject alone singles out the case; plan and outlay
                               ' must also match its lines for it to stay in the grid.
                               d.Fields("TBMemo") = subject : d.Fields("DDLPlan") = "P01" : d.Fields("DDLOul") = "1:2051"
                           End Sub)
        ' mod=1 and stageflag=P reach FrmSearch as the opened address.
        Assert.Equal("FrmSearch.aspx?mod=1&stageflag=P", ok.Opened)
        Assert.Equal({no.ToString()}, Grid(b).Select(Function(r) r(2)))
        Assert.Equal(no.ToString(), Current(b))
    End Sub

    <Fact>
    Public Sub AddSavesTheCaseItsPaymentLinesAndPayeesInOneGo()
        Dim b = Browser.SignIn(1).OpenMenu(Clerk)
        ' Add assigns a case number and makes it current before anything is saved.
        b.Click("BtnAdd")
        Dim no = CInt(Current(b))
        ' Lines of 200 and 150 make 350; the first keeps the default outlay, which the saved rows
        ' show as 2051.
        AddLine(b, 200) : AddLine(b, 150, outlay:="1:2054")
        b.Fields("UCPayName$DDLPayName") = "A002" : b.Fields("UCPayName$TBPayMoney") = "350"
        b.Click("UCPayName$BtnAddPayName")
        ' Checking the third item with value 3 is saved as atkcode A3, atino 3.
        b.Fields("CtrlPayGrpItemData$CBLItem$2") = "3"
        ' The total matches the lines, and the January mark date becomes acmmonth 1.
        b.Fields("UCOtherMain$TBAcmMoney") = "350" : b.Fields("UCOtherMain$TBAcmMarkDate") = $"{Year}/01/20"
        b.Click("BtnSave")
        ' Without a subject the save is refused with a single alert, the same case number stays
        ' current and Save stays enabled so the user can finish.
        Assert.Equal(("請輸入事由。", no.ToString(), False), (b.Alerts().Single(), Current(b), Disabled(b, "BtnSave")))
        Dim subject = Tag()
        b.Fields("UCOtherMain$TBAcmMemo") = subject
        b.Click("BtnSave")
        Assert.Empty(b.Alerts())
        ' Unit 03 and employee A001 come from sign-in 1; the subject is stored in acmsubmemo and
        ' both pass flags start at 0.
        Assert.Equal($"TOther|1|03|A001|350|{subject}|0|0", Vals(CaseRow(no), "acmkidnum", "acmmonth", "acmworkunitno", "acmempno", "acmmoney", "acmsubmemo", "acmpassflag", "acmunitpassflag"))
        ' One payment row, numbered 0, carries the full amount.
        Assert.Equal($"0|350|{subject}", Vals(Pay(no), "acmno1", "acpmoney", "acpmemo"))
        ' Lines come back in entry order by acvno, each with budget unit 03 and plan P01.
        Assert.Equal({"03 P01 2051 200", "03 P01 2054 150"}, Browser.Rows("SELECT concat_ws(' ', acvbgtdepcode, acvplancode, ouloutlaycode, acvmoney::int) AS x" &
                     " FROM actpayvisa WHERE acmyear=@p0 AND acmno=@p1 ORDER BY acvno", Year, no).Select(Function(r) CStr(r("x"))))
        Assert.Equal("A002|350", Vals(Row("SELECT * FROM actpayname WHERE acmyear=@p0 AND acmno=@p1", Year, no), "paycode", "apnmoney"))
        Assert.Equal("A3|3", Vals(Row("SELECT * FROM actpaygrpitem WHERE acmyear=@p0 AND acmno=@p1", Year, no), "atkcode", "atino"))
        Assert.Equal((no.ToString(), "V"), (Current(b), Grid(b).Single(Function(r) r(2) = no.ToString())(0)))
    End Sub

    <Fact>
    Public Sub UnitAndAccountingPassSetAndClearTheirFlagsAndTheOldAccountingRows()
        Dim no = AddCase(Browser.SignIn(1).OpenMenu(Clerk), Tag(), 600)
        Dim b = Find(Browser.SignIn(3).OpenMenu(Supervisor), no)
        ' Checking the unit pass writes the flag and the user into both actmain and actpay;
        ' unchecking clears both flags; it is checked again so the accounting pass can follow.
        b.Check("CBAcmUnitPassFlag") : b.PostBack("CBAcmUnitPassFlag")
        Assert.Equal("1|李主任|1|李主任", Vals(CaseRow(no), "acmunitpassflag", "acmunitpassuser") & "|" & Vals(Pay(no), "acpunitpassflag", "acpunitpassuser"))
        b.Check("CBAcmUnitPassFlag", False) : b.PostBack("CBAcmUnitPassFlag")
        Assert.Equal("0|0", Vals(CaseRow(no), "acmunitpassflag") & "|" & Vals(Pay(no), "acpunitpassflag"))
        b.Check("CBAcmUnitPassFlag") : b.PostBack("CBAcmUnitPassFlag")
        ' Unit-passed: the clerk can no longer change it.
        Assert.True(Disabled(Find(Browser.SignIn(1).OpenMenu(Clerk), no), "BtnEdit"))
        b = Find(Browser.SignIn(5).OpenMenu(Accounting), no)
        ' Memo and date are entered before ticking, because the tick's postback saves them.
        b.Fields("TBAcmPassMemo") = "核准" : b.Fields("TBAcmPassDate") = $"{Year}/01/05"
        b.Check("CBAccPassFlag") : b.PostBack("CBAccPassFlag")
        Assert.Equal("1|張會計|核准|1", Vals(CaseRow(no), "acmpassflag", "acmpassuser", "acmpassmemo", "acmfinalflag"))
        ' The date entered with Year is stored in today's calendar year, since Year plus 1911 is
        ' that year, as the make_date in the supervisor test also uses.
        Assert.Equal(New Date(Date.Today.Year, 1, 5), CDate(CaseRow(no)("acmpassdate")))
        AssertPassShown(b, no, $"{Year}/01/05")
        Assert.Equal("1|張會計", Vals(Pay(no), "acppassflag", "acppassuser"))
        ' The accounting pass also readies actpaystage and writes an accexchvisa row for the 600.
        Assert.Equal("1", Vals(Row("SELECT apsreadyflag FROM actpaystage WHERE acmyear=@p0 AND acmno=@p1", Year, no), "apsreadyflag"))
        Assert.Equal("600", Vals(Row("SELECT acvmoney FROM accexchvisa WHERE acmyear=@p0 AND acmno=@p1", Year, no), "acvmoney"))
        ' Sent to the old accounting system: not even the accounting office may change it; petty cash locks the buttons.
        b.Click("BtnDelete")
        Assert.Equal({"資料已到下個關卡，無法編輯或刪除。"}, b.Alerts())
        ' With acccashflag set, even the supervisor's page shows the petty-cash message and
        ' disables Edit.
        Browser.Rows("UPDATE accexchvisa SET acccashflag='1' WHERE acmyear=@p0 AND acmno=@p1", Year, no)
        Dim c = Find(Browser.SignIn(3).OpenMenu(Supervisor), no)
        Assert.Equal(("本案已由零用金付款，無法修改或刪除。", True), (c.Doc.GetElementbyId("LBDataMsg").InnerText, Disabled(c, "BtnEdit")))
        ' The flag is cleared again so the accounting pass can be undone.
        Browser.Rows("UPDATE accexchvisa SET acccashflag=NULL WHERE acmyear=@p0 AND acmno=@p1", Year, no)
        b.Check("CBAccPassFlag", False) : b.PostBack("CBAccPassFlag")
        ' Unpassing clears the flag, the pass date and the final flag, and actpay's flag as well.
        Assert.Equal("0||0|0", Vals(CaseRow(no), "acmpassflag", "acmpassdate", "acmfinalflag") & "|" & Vals(Pay(no), "acppassflag"))
        AssertPassShown(b, no, "")
        ' An edit and save after unpassing leaves both flags at 0, and no accexchvisa row remains
        ' for the case.
        b.Click("BtnEdit") : b.Click("BtnSave")
        Assert.Equal("0|0", Vals(CaseRow(no), "acmpassflag") & "|" & Vals(Pay(no), "acppassflag"))
        Assert.Equal(0, Rows("accexchvisa", no))
    End Sub

    <Fact>
    Public Sub HandOverStartsAddWithTheAmountLinksTheHandedRowsAndDeleteFreesThem()
        ' Reads the link columns of record S001 as one string; Single requires exactly one such
        ' row.
        Dim linked = Function() Browser.Rows("SELECT concat_ws(' ', acmno, acmno1, acppayyear, acppayno) AS x FROM actpaydtlextratrl WHERE acmyear=@p0 AND acpextno='S001'", Year).Single()("x").ToString()
        ' Unlinking the year's rows first makes linked start empty whatever earlier runs left.
        Browser.Rows("UPDATE actpaydtlextratrl SET acmno=NULL, acmno1=NULL, acppayyear=NULL, acppayno=NULL WHERE acmyear=@p0", Year)
        Dim b = Browser.SignIn(1).Open("/stubs/HandOver/HandOverOther.aspx?page=FrmCysalinOther")
        b.Fields("DDLKind") = "STrl" : b.PostBack("DDLKind")
        b.Fields("CBLRecord$0") = "S001"
        b.Click("BtnSend")
        Assert.Contains("FrmCysalinOther.aspx", b.Url)
        Dim handed = New Uri(b.Url).PathAndQuery
        ' The handed 800 fills both the case total and the line amount.
        Assert.Equal(("800", "800"), (b.Fields("UCOtherMain$TBAcmMoney"), b.Fields("UCOtherVisa$TBAcvMoney")))
        Dim no = CInt(Current(b))
        b.Fields("UCOtherMain$TBAcmMemo") = Tag()
        AddLine(b, 700)
        b.Click("BtnSave")
        ' The handed total is checked against the sum of the lines: 700 of 800 is refused, and the
        ' extra 100 line makes it pass.
        Assert.Equal({"短差費資料總金額($800)，與報支總金額($700)不相符，請確認金額。"}, b.Alerts())
        AddLine(b, 100)
        b.Click("BtnSave")
        Assert.Empty(b.Alerts())
        ' The case takes the handed kind STrl instead of TOther.
        Assert.Equal("STrl|800", Vals(CaseRow(no), "acmkidnum", "acmmoney"))
        ' S001 now holds the case number, payment number 0, the year and pay number 1.
        Assert.Equal($"{no} 0 {Year} 1", linked())
        ' Deleting the case frees the rows it had taken.
        b.Click("BtnDelete")
        Assert.Equal(0, Rows("actmain", no))
        ' concat_ws skips NULLs, so a fully unlinked row reads as an empty string.
        Assert.Equal("", linked())
        ' Opening the handed address again, its hand-over already taken, opens the page as the menu entry does.
        b.Open(handed)
        ' Add is enabled and Save disabled, so no add is pending.
        Assert.Equal((False, True), (Disabled(b, "BtnAdd"), Disabled(b, "BtnSave")))
    End Sub

    <Fact>
    Public Sub DeletingAHandedCaseOnALaterVisitFreesItsRows()
        Dim linked = Function() Browser.Rows("SELECT concat_ws(' ', acmno, acmno1, acppayyear, acppayno) AS x FROM actpaydtlextra WHERE acmyear=@p0 AND acpextno='E002'", Year).Single()("x").ToString()
        Browser.Rows("UPDATE actpaydtlextra SET acmno=NULL, acmno1=NULL, acppayyear=NULL, acppayno=NULL WHERE acmyear=@p0", Year)
        Dim b = Browser.SignIn(1).Open("/stubs/HandOver/HandOverOther.aspx?page=FrmCysalinOther")
        ' E002 is the second record of the default kind's list.
        b.Fields("CBLRecord$1") = "E002"
        b.Click("BtnSend")
        Dim no = CInt(Current(b))
        b.Fields("UCOtherMain$TBAcmMemo") = Tag()
        AddLine(b, 2200)
        b.Click("BtnSave")
        Assert.Equal($"{no} 0 {Year} 1", linked())
        ' The case is found and deleted through another menu entry in a later visit, and the link
        ' to E002 is still freed.
        b = Find(Browser.SignIn(1).OpenMenu("值班費代支"), no)
        Assert.Equal(no.ToString(), Current(b))
        b.Click("BtnDelete")
        Assert.Equal(0, Rows("actmain", no))
        Assert.Equal("", linked())
    End Sub

    <Fact>
    Public Sub HandedTravelRowsAreCheckedAgainstTheirTotalAndLinkedToTheCase()
        ' One handed record can have several travel rows; they are joined in apdno order.
        Dim linked = Function() String.Join(",", Browser.Rows("SELECT concat_ws(' ', acmno, acmno1, acppayyear, acppayno) AS x FROM actpaydtltrl WHERE acmyear=@p0 AND acpextno='T001' ORDER BY apdno", Year).Select(Function(r) r("x").ToString()))
        ' The travel table also has line and sub numbers, which are cleared as well.
        Browser.Rows("UPDATE actpaydtltrl SET acmno=NULL, acvno=NULL, acmno1=NULL, acvno1=NULL, acppayyear=NULL, acppayno=NULL, acvsubno=NULL WHERE acmyear=@p0", Year)
        Dim b = Browser.SignIn(1).Open("/stubs/HandOver/HandOverOther.aspx?page=FrmCysalinOther")
        b.Fields("DDLKind") = "Travel" : b.PostBack("DDLKind")
        b.Fields("CBLRecord$0") = "T001"
        b.Click("BtnSend")
        Assert.Equal("500", b.Fields("UCOtherMain$TBAcmMoney"))
        Dim no = CInt(Current(b))
        b.Fields("UCOtherMain$TBAcmMemo") = Tag()
        AddLine(b, 500)
        b.Click("BtnSave")
        Assert.Empty(b.Alerts())
        Assert.Equal("Travel|500", Vals(CaseRow(no), "acmkidnum", "acmmoney"))
        ' Both rows of T001 are linked to the case, payment 0, pay number 1.
        Assert.Equal($"{no} 0 {Year} 1,{no} 0 {Year} 1", linked())
        b.Click("BtnDelete")
        ' After the delete both rows read empty, leaving only the separator.
        Assert.Equal(",", linked())
    End Sub

    ' ---- the rules the tasks rest on ----

    <Fact>
    Public Sub ApproversAddingACasePassItTheAccountingOfficeTheUnitPassOnBehalf()
        ' A supervisor's new case is unit-passed at once in the supervisor's own name, while
        ' accounting stays at 0.
        Dim unitNo = AddCase(Browser.SignIn(3).OpenMenu(Supervisor), Tag(), 70)
        Assert.Equal("1|李主任|0", Vals(CaseRow(unitNo), "acmunitpassflag", "acmunitpassuser", "acmpassflag"))
        Dim accNo = AddCase(Browser.SignIn(5).OpenMenu(Accounting), Tag(), 80, Sub(x)
                                                                                 ' Changing the work unit also sets the budget unit
                                                                                 ' of the line to the same code before saving.
                                                                                 x.Fields("UCOtherMain$DDLWorkDep") = "03" : x.PostBack("UCOtherMain$DDLWorkDep")
                                                                                 Assert.Equal("03", x.Fields("UCOtherVisa$DDLBgtDep"))
                                                                             End Sub)
        ' The accounting office's new case passes both stages; the unit pass user is the
        ' accounting user with a "-(代)" suffix, and its accexchvisa row is written straight away.
        Assert.Equal("1|張會計|1|張會計-(代)", Vals(CaseRow(accNo), "acmpassflag", "acmpassuser", "acmunitpassflag", "acmunitpassuser"))
        Assert.Equal(1, Rows("accexchvisa", accNo))
    End Sub

    <Fact>
    Public Sub ASaveIsRefusedWhenTheCaseWasPassedMeanwhileExceptForTheAccountingOffice()
        Dim b = Browser.SignIn(1).OpenMenu(Clerk)
        Dim no = AddCase(b, Tag(), 90)
        b.Click("BtnEdit")
        ' The flag is set in the database after editing has started, so the refusal comes from the
        ' stored flags read at save time, not from the loaded page.
        Browser.Rows("UPDATE actmain SET acmunitpassflag='1' WHERE acmyear=@p0 AND acmno=@p1", Year, no)
        b.Fields("UCOtherMain$TBAcmMemo") = "x1" : b.Click("BtnSave")
        Assert.Equal({"資料已被審核，無法變更。"}, b.Alerts())
        Dim s = Find(Browser.SignIn(3).OpenMenu(Supervisor), no)
        s.Click("BtnEdit")
        ' Both actmain and actpay are marked accounting-passed; the supervisor is refused too.
        Browser.Rows("UPDATE actmain SET acmpassflag='1' WHERE acmyear=@p0 AND acmno=@p1; UPDATE actpay SET acppassflag='1' WHERE acmyear=@p0 AND acmno=@p1", Year, no)
        s.Fields("UCOtherMain$TBAcmMemo") = "x2" : s.Click("BtnSave")
        Assert.Equal({"資料已被審核，無法變更。"}, s.Alerts())
        ' The accounting office saves despite both passes, and the new memo is stored.
        Dim a = Find(Browser.SignIn(5).OpenMenu(Accounting), no)
        a.Click("BtnEdit")
        a.Fields("UCOtherMain$TBAcmMemo") = "x3" : a.Click("BtnSave")
        Assert.Empty(a.Alerts())
        Assert.Equal("x3", Vals(CaseRow(no), "acmsubmemo"))
    End Sub

    <Fact>
    Public Sub TheSupervisorsSaveKeepsTheDayTheCaseWasUnitPassed()
        Dim s = Browser.SignIn(3).OpenMenu(Supervisor)
        Dim no = AddCase(s, Tag(), 60)
        ' Backdates the unit pass to 5 January of the calendar year in both tables; the
        ' supervisor's later save must keep that day instead of stamping today.
        Browser.Rows("UPDATE actmain SET acmunitpassdate=make_date(@p0 + 1911, 1, 5) WHERE acmyear=@p0 AND acmno=@p1;" &
                     " UPDATE actpay SET acpunitpassdate=make_date(@p0 + 1911, 1, 5) WHERE acmyear=@p0 AND acmno=@p1", Year, no)
        s = Find(Browser.SignIn(3).OpenMenu(Supervisor), no)
        s.Click("BtnEdit")
        s.Fields("UCOtherMain$TBAcmMemo") = Tag() : s.Click("BtnSave")
        Assert.Empty(s.Alerts())
        Assert.Equal((New Date(Date.Today.Year, 1, 5), New Date(Date.Today.Year, 1, 5)), (CDate(CaseRow(no)("acmunitpassdate")), CDate(Pay(no)("acpunitpassdate"))))
    End Sub
End Class
