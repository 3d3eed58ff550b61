Imports Xunit

''' <summary>FrmCaseSubApply (再簽): each task through the page as a user runs it, then the rules the tasks rest on.</summary>
Public Class FrmCaseSubApplyTests
    ''' <summary>
    ''' Menu entries for the four roles the page plays: applicant, unit accountant, supervisor and
    ''' accounting office.
    ''' </summary>
    Private Const Entry = "再簽申請", UnitAcc = "再簽單位會計審核", Supervisor = "再簽主管審核", Accounting = "再簽會計室審核"

    ''' <summary>
    ''' The case numbers in column 2 of the list's current page.
    ''' </summary>
    Private Shared Function Nos(b As Browser) As List(Of String)
        Return Grid(b).Select(Function(r) r(2)).ToList()
    End Function

    Private Shared Function ReSign(no As Integer, no1 As Integer) As Dictionary(Of String, Object)
        Return Row("SELECT * FROM actmain1 WHERE acmyear=@p0 AND acmno=@p1 AND acmno1=@p2", Year, no, no1)
    End Function

    ''' <summary>Rows of the table under the case's re-sign no1 (0: the case itself).</summary>
    Private Shared Function SubRows(table As String, no As Integer, no1 As Integer) As Integer
        ' COALESCE counts rows with a null acmno1 as number 0, so no1 0 covers the case itself.
        Return CInt(Row("SELECT count(*) AS n FROM " & table & " WHERE acmyear=@p0 AND acmno=@p1 AND COALESCE(acmno1,0)=@p2", Year, no, no1)("n"))
    End Function

    ''' <summary>A procurement case (kind Prod, which the case page's entries do not list) of unit 03, approved by its unit, with one visa line (P02, 3030: a budget line the other pages' tests leave alone).</summary>
    Private Shared Function InsertCase(emp As String, money As Integer, Optional month As Integer = 1, Optional markDate As Date? = Nothing) As Integer
        ' The next free number is taken in the same statement, and the word number is the year
        ' text plus that number padded to five digits; for example, 42 gives Year & "00042".
        ' Without markDate, the mark date is the 1st of the month in year Year+1911.
        Dim no = CInt(Row("INSERT INTO actmain (acmyear, acmno, acmkidnum, acmmonth, acmwordnum, acmmarkdate, acmworkunitno, acmworkuserno, acmempno, acmmoney, acmmemo, acmunitpassflag)" &
                          " SELECT @p0, n, 'Prod', @p2, @p0::text || lpad(n::text, 5, '0'), @p4, '03', 'x', @p1, @p3, 'm' || n, '1'" &
                          " FROM (SELECT COALESCE(MAX(acmno), 0) + 1 AS n FROM actmain WHERE acmyear=@p0) s RETURNING acmno",
                          Year, emp, month, money, If(markDate, New Date(Year + 1911, month, 1)))("acmno"))
        ' The visa line carries the whole case money.
        Browser.Rows("INSERT INTO actvisa (acmyear, acmno, acvno, acvbgtdepcode, acvplancode, codcodever, ouloutlaycode, acvmemo, acvmoney) VALUES (@p0, @p1, 1, '03', 'P02', 1, '3030', 'v', @p2)", Year, no, money)
        Return no
    End Function

    ''' <summary>A re-sign written straight into the database, with one line on the case's line 1.</summary>
    Private Shared Sub InsertReSign(no As Integer, no1 As Integer, money As Integer, Optional unitPass As String = "0", Optional memo As String = "r")
        ' The re-sign copies the case's word number, month, mark date, unit and memo. Its line
        ' repeats the case's budget line and points back through acmnoprv.
        Browser.Rows("INSERT INTO actmain1 (acmyear, acmno, acmno1, acmwordnum, acmmonth, acmmarkdate, acmworkunitno, acmworkuserno, acmmoney, acmmemo, acmunitpassflag)" &
                     " SELECT acmyear, acmno, @p2, acmwordnum, acmmonth, acmmarkdate, acmworkunitno, 'x', @p3, acmmemo, @p4 FROM actmain WHERE acmyear=@p0 AND acmno=@p1;" &
                     " INSERT INTO actvisa1 (acmyear, acmno, acmno1, acvno, acvbgtdepcode, acvplancode, codcodever, ouloutlaycode, acvmemo, acvmoney, acmnoprv)" &
                     " VALUES (@p0, @p1, @p2, 1, '03', 'P02', 1, '3030', @p5, @p3, @p1)", Year, no, no1, money, unitPass, memo)
    End Sub

    ''' <summary>Adds a re-sign under the case the page shows: the money on the case's line 1, then Save. Its acmNo1.</summary>
    Private Shared Function AddReSign(b As Browser, money As Integer, Optional more As Action(Of Browser) = Nothing) As Integer
        b.Click("BtnAdd")
        b.Fields("UCActVisa1$DDLLine") = "1" : b.Fields("UCActVisa1$TBAcvMoney") = money.ToString()
        b.Click("UCActVisa1$BtnAddVisa")
        more?.Invoke(b)
        b.Click("BtnSave")
        ' The highest acmno1 of the current case after Save. If the save was refused, this is the
        ' earlier highest, or 0 when there is none.
        Return CInt(Row("SELECT COALESCE(MAX(acmno1), 0) AS n FROM actmain1 WHERE acmyear=@p0 AND acmno=@p1", Year, CInt(Current(b)))("n"))
    End Function

    ' ---- the tasks ----

    <Fact>
    Public Sub OpenRefusesWithoutAMenuEntryAndListsTheUsersCasesByMonthAndPassStateAndShowsTheChosenOnesReSigns()
        ' A case of another employee and a month-2 case show the owner and month filters; the
        ' eleven month-1 cases give two pages.
        Dim other = InsertCase("A002", 50)
        Dim later = InsertCase("A001", 70, month:=2)
        Dim mine = Enumerable.Range(1, 11).Select(Function(i) InsertCase("A001", 100 * i)).ToList()
        ' mine(3) gets a unit-passed re-sign, and mine(5) gets two open re-signs.
        InsertReSign(mine(3), 1, 10, unitPass:="1")
        InsertReSign(mine(5), 1, 20) : InsertReSign(mine(5), 2, 30)
        Dim b = Browser.SignIn(1).OpenMenu(Entry)
        ' The expected count is this user's cases up to the chosen month, so cases from other test
        ' runs of the same year are included.
        Dim own = "SELECT count(*) AS n FROM actmain WHERE acmyear=@p0 AND acmempno='A001' AND acmmonth<=@p1"
        Assert.Equal(CInt(Row(own, Year, Date.Today.Month)("n")), Count(b))
        ' The list is newest first, so the first page is mine(10) down to mine(1), and mine(10)
        ' starts current.
        Assert.Equal(mine.AsEnumerable().Reverse().Take(10).Select(Function(n) n.ToString()), Nos(b))
        Assert.Equal(mine(10).ToString(), Current(b))
        b.PostBack(GridLink(b, "2"))
        ' mine(0) opens page 2.
        Assert.Equal(mine(0).ToString(), Nos(b)(0))
        Assert.DoesNotContain(other.ToString(), Nos(b))
        b.Fields("DDLSortMonth") = "1" : b.PostBack("DDLSortMonth")
        Assert.Equal(CInt(Row(own, Year, 1)("n")), Count(b))
        Assert.DoesNotContain(later.ToString(), Nos(b))
        b.Fields("DDLSortPassFlag") = "1" : b.PostBack("DDLSortPassFlag")
        ' Every case is inserted unit-passed, yet among this user's cases only mine(3), whose
        ' re-sign is passed, survives pass filter "1".
        Assert.Equal({mine(3)}, mine.Where(Function(n) Nos(b).Contains(n.ToString())))
        ' Choosing a case shows its re-signs, the newest chosen, and that one's lines.
        b.Fields("DDLSortPassFlag") = "" : b.PostBack("DDLSortPassFlag")
        b.PostBack(Grid(b).Single(Function(r) r(2) = mine(5).ToString())(0))
        Assert.Equal(mine(5).ToString(), Current(b))
        ' The case offers re-signs 1 and 2 and chooses the newest; the line total follows the
        ' chosen one (30, then 20).
        Assert.Equal({"1", "2"}, b.Options("UCActMain1_DDLAcmNo1").Select(Function(o) o.Value))
        Assert.Equal("2", b.Fields("UCActMain1$DDLAcmNo1"))
        Assert.Equal("30", b.Doc.GetElementbyId("UCActVisa1_LBTotal").InnerText)
        b.Fields("UCActMain1$DDLAcmNo1") = "1" : b.PostBack("UCActMain1$DDLAcmNo1")
        Assert.Equal("20", b.Doc.GetElementbyId("UCActVisa1_LBTotal").InnerText)
        ' The accounting office starts on its own unit and may choose any.
        b = Browser.SignIn(5).OpenMenu(Accounting)
        ' The first option is empty, so any unit may be chosen, but the list starts on the
        ' office's own unit, 02. Cases of unit 03 appear only after switching to it.
        Assert.Equal(("", "02"), (b.Options("DDLSortDep")(0).Value, b.Fields("DDLSortDep")))
        Assert.DoesNotContain(mine(10).ToString(), Nos(b))
        b.Fields("DDLSortDep") = "03" : b.PostBack("DDLSortDep")
        Assert.Equal(mine(10).ToString(), Nos(b)(0))
        AssertRefusedWithoutMenuEntry(b, "FrmCaseSubApply")
    End Sub

    <Fact>
    Public Sub FindGoesToTheWordNumberOrItsReSignAndSearchFiltersThroughFrmSearch()
        Dim memo = Tag()
        Dim no = InsertCase("A001", 500)
        InsertReSign(no, 1, 40, memo:=memo) : InsertReSign(no, 2, 60)
        InsertCase("A001", 600)
        Dim b = Browser.SignIn(1).OpenMenu(Entry)
        Find(b, WordNum(no))
        Assert.Equal(no.ToString(), Current(b))
        ' The bare word number chooses the newest re-sign, and a "-1" suffix chooses re-sign 1.
        Assert.Equal("2", b.Fields("UCActMain1$DDLAcmNo1"))
        Find(b, WordNum(no) & "-1")
        Assert.Equal("1", b.Fields("UCActMain1$DDLAcmNo1"))
        Assert.Equal("尋找動支編號", b.Fields("TBSearchSql"))
        Find(b, WordNum(no) & "-7")
        ' A re-sign number that does not exist is reported with the typed text.
        Assert.Equal({"找不到 " & WordNum(no) & "-7 該筆資料。"}, b.Alerts())
        ' The search button opens FrmSearch on the re-signs' lines; its OK hands the condition back.
        Dim ok = Search(b, Sub(d) d.Fields("TBAcvMemo") = memo)
        ' The dialog opens in mode 1 on stage 1, and the condition returned keeps that prefix.
        Assert.Equal("FrmSearch.aspx?mod=1&stageflag=1", ok.Opened)
        Assert.StartsWith("stageflag=1&", ok.FindSql)
        Assert.Equal({no.ToString()}, Nos(b))
        Assert.Equal(no.ToString(), Current(b))
    End Sub

    <Fact>
    Public Sub AddWritesTheReSignWithItsAutomaticBidAndPaymentOrIsRefusedOnceTheCaseHasLaterStages()
        Dim no = InsertCase("A001", 800)
        Dim b = Browser.SignIn(1).OpenMenu(Entry)
        ' The newest case, the only one without re-signs, starts current.
        Assert.Equal(no.ToString(), Current(b))
        b.Click("BtnAdd")
        ' The first re-sign is numbered 1, and its memo is prefilled from the case memo ("m" plus
        ' the number).
        Assert.Equal({"1"}, b.Options("UCActMain1_DDLAcmNo1").Select(Function(o) o.Value))
        Assert.Equal("m" & no, b.Fields("UCActMain1$TBMemo"))
        Assert.False(Disabled(b, "BtnSave"))
        b.Fields("UCActVisa1$DDLLine") = "1" : b.Fields("UCActVisa1$TBAcvMemo") = "加購" : b.Fields("UCActVisa1$TBAcvMoney") = "250"
        b.Click("UCActVisa1$BtnAddVisa")
        b.Fields("UCProdApply$TBName") = "紙" : b.Fields("UCProdApply$TBQty") = "1" : b.Fields("UCProdApply$TBPrice") = "250"
        b.Click("UCProdApply$BtnAddItem")
        ' Auto bid and auto temp pay together make the save write procurement, bid and payment
        ' rows for the re-sign.
        b.Check("CBAutoBid") : b.Check("CBAutoTempPay") : b.Fields("CtrlPayGrpItemData$CBLItem$1") = "2"
        b.Click("BtnSave")
        Assert.Empty(b.Alerts())
        ' The re-sign keeps the case's word number and unit, with the signed-in user as worker and
        ' both auto flags set.
        Assert.Equal("250|03|王小明|m" & no & "|1|1|" & WordNum(no), Vals(ReSign(no, 1), "acmmoney", "acmworkunitno", "acmworkuserno", "acmmemo", "acmautobidflag", "acmautoprepayflag", "acmwordnum"))
        Assert.Equal("1|加購|250|P02|3030|" & no, Vals(Row("SELECT * FROM actvisa1 WHERE acmyear=@p0 AND acmno=@p1", Year, no), "acvno", "acvmemo", "acvmoney", "acvplancode", "ouloutlaycode", "acmnoprv"))
        ' Exactly one row lands in each of the seven tables under re-sign 1.
        Assert.Equal((1, 1, 1, 1, 1, 1, 1), (SubRows("actmainprod", no, 1), SubRows("actmainproddtl", no, 1), SubRows("actmain2", no, 1), SubRows("actvisa2", no, 1),
                                             SubRows("actpay", no, 1), SubRows("actpayvisa", no, 1), SubRows("actpaygrpitem", no, 1)))
        ' The re-sign's payment takes a number after the case's own (1).
        Assert.Equal("2|250|1", Vals(Row("SELECT * FROM actpay WHERE acmyear=@p0 AND acmno=@p1", Year, no), "acppayno", "acpmoney", "acpautoflag"))
        ' After the save, the case stays current with re-sign 1 chosen.
        Assert.Equal(no.ToString(), Current(b))
        Assert.Equal("1", b.Fields("UCActMain1$DDLAcmNo1"))
        ' Bid or payment rows of the case itself stop a re-sign.
        Dim bid = InsertCase("A001", 300)
        ' A bid row under acmno1 0 belongs to the case itself; that alone makes Add refuse with
        ' the later-stage alert.
        Browser.Rows("INSERT INTO actvisa2 (acmyear, acmno, acmno1, acmno2, acvno, acvmoney) VALUES (@p0, @p1, 0, 1, 1, 300)", Year, bid)
        Find(b, WordNum(bid))
        b.Click("BtnAdd")
        Assert.Equal({"此筆動支不可進行再簽。原因為決標或報支階段已經有資料存在。"}, b.Alerts())
        Assert.True(Disabled(b, "BtnSave"))
        ' Save stays disabled and no re-sign is written.
        Assert.Equal(0, SubRows("actmain1", bid, 1))
        ' With no case listed (the accounting office's own unit) there is nothing to add a re-sign to.
        b = Browser.SignIn(5).OpenMenu(Accounting)
        ' The office's own unit lists no case, so Add asks for a row to be chosen.
        Assert.Equal(0, Count(b))
        b.Click("BtnAdd")
        Assert.Equal({"請點選一筆資料。"}, b.Alerts())
        Assert.True(Disabled(b, "BtnSave"))
    End Sub

    <Fact>
    Public Sub EditSavesCancelKeepsAndDeleteRemovesTheReSignWithItsAutomaticRows()
        Dim no = InsertCase("A001", 900)
        Dim b = Browser.SignIn(1).OpenMenu(Entry)
        ' AddReSign returns 1 and then 2; only the second re-sign gets an automatic payment and a
        ' group item.
        Assert.Equal(1, AddReSign(b, 100, Sub(x) x.Check("CBAutoBid")))
        Assert.Equal(2, AddReSign(b, 200, Sub(x)
                                                x.Check("CBAutoBid") : x.Check("CBAutoTempPay")
                                                x.Fields("CtrlPayGrpItemData$CBLItem$0") = "1"
                                            End Sub))
        ' Edit works on re-sign 2, the one chosen after the last add.
        b.Click("BtnEdit")
        b.Fields("UCActMain1$TBMemo") = "改過"
        b.Fields("UCActVisa1$DDLLine") = "1" : b.Fields("UCActVisa1$TBAcvMoney") = "260"
        b.Click("UCActVisa1$BtnAddVisa")
        ' Unticking auto bid on save removes re-sign 2's bid row and keeps its payment, and the
        ' payment follows the new 260.
        b.Check("CBAutoBid", False)
        b.Click("BtnSave")
        Assert.Equal("改過|260|0", Vals(ReSign(no, 2), "acmmemo", "acmmoney", "acmautobidflag"))
        ' The acpmoney query needs no acmno1 filter: re-sign 1 has no auto payment, so the case's
        ' only payment row is re-sign 2's.
        Assert.Equal((0, 1, 260D), (SubRows("actmain2", no, 2), SubRows("actpay", no, 2), CDec(Row("SELECT acpmoney FROM actpay WHERE acmyear=@p0 AND acmno=@p1", Year, no)("acpmoney"))))
        b.Click("BtnEdit")
        b.Fields("UCActMain1$TBMemo") = "不存"
        ' Cancel restores the saved memo on the page and writes nothing.
        b.Click("BtnCancel")
        Assert.Equal("改過", Value(b, "UCActMain1_TBMemo"))
        Assert.Equal("改過", Vals(ReSign(no, 2), "acmmemo"))
        b.Click("BtnDelete")
        Assert.Empty(b.Alerts())
        ' Deleting re-sign 2 removes its rows in every table listed.
        For Each t In {"actmain1", "actvisa1", "actmainprod", "actpay", "actpayvisa", "actpaygrpitem"}
            Assert.Equal(0, SubRows(t, no, 2))
        Next
        ' Re-sign 1 and its bid stay, and it becomes the chosen re-sign.
        Assert.Equal((1, 1), (SubRows("actmain1", no, 1), SubRows("actmain2", no, 1)))
        Assert.Equal("1", b.Fields("UCActMain1$DDLAcmNo1"))
        b.Click("BtnDelete")
        ' Deleting re-sign 1 takes its bid header and bid lines with it.
        Assert.Equal((0, 0, 0), (SubRows("actmain1", no, 1), SubRows("actmain2", no, 1), SubRows("actvisa2", no, 1)))
    End Sub

    <Fact>
    Public Sub ApprovalsSetAndClearTheirFlagsOnTheReSignItsBidAndPaymentAndItsReadyFlag()
        Dim no = InsertCase("A001", 700)
        Dim b = Browser.SignIn(1).OpenMenu(Entry)
        ' A re-sign with automatic bid and payment, so the approvals can be traced onto both.
        AddReSign(b, 150, Sub(x)
                              x.Check("CBAutoBid") : x.Check("CBAutoTempPay")
                          End Sub)
        ' The supervisor approving before the unit accountant approves for it, marked "-(代)", on the bid and payment too.
        b = Find(Browser.SignIn(3).OpenMenu(Supervisor), WordNum(no) & "-1")
        ' The supervisor's check box, used before the unit accountant has approved, sets the unit
        ' pass on the accountant's behalf.
        b.Check("CBSecrearyFlag") : b.PostBack("CBSecrearyFlag")
        Assert.Equal("1|李主任-(代)", Vals(ReSign(no, 1), "acmunitpassflag", "acmunitpassuser"))
        ' The procurement form's flag takes the supervisor without the suffix, while the bid and
        ' payment get the suffixed user.
        Assert.Equal("1|李主任", Vals(Row("SELECT * FROM actmainprod WHERE acmyear=@p0 AND acmno=@p1 AND acmno1=1", Year, no), "acmprodassflag", "acmprodassuser"))
        ' The join has no acmno1 filter because this case has a single bid and a single payment.
        Assert.Equal("1|李主任-(代)|1|李主任-(代)", Vals(Row("SELECT B.acmunitpassflag, B.acmunitpassuser, P.acpunitpassflag, P.acpunitpassuser FROM actmain2 B, actpay P" &
                                                       " WHERE B.acmyear=@p0 AND B.acmno=@p1 AND P.acmyear=@p0 AND P.acmno=@p1", Year, no), "acmunitpassflag", "acmunitpassuser", "acpunitpassflag", "acpunitpassuser"))
        ' The unit accountant cannot change an approval the supervisor's stands on; withdrawing the supervisor's clears the one made for it.
        b = Find(Browser.SignIn(2).OpenMenu(UnitAcc), WordNum(no) & "-1")
        ' While the supervisor's approval stands, the unit accountant's check box and Edit are
        ' disabled.
        Assert.Equal((True, True), (Disabled(b, "CBAcmUnitPassFlag"), Disabled(b, "BtnEdit")))
        b = Find(Browser.SignIn(3).OpenMenu(Supervisor), WordNum(no) & "-1")
        ' Withdrawing the supervisor's approval clears the unit pass made for it and the
        ' procurement flag.
        b.Check("CBSecrearyFlag", False) : b.PostBack("CBSecrearyFlag")
        Assert.Equal("0|0", Vals(Row("SELECT M1.acmunitpassflag, P.acmprodassflag FROM actmain1 M1 JOIN actmainprod P USING (acmyear, acmno, acmno1) WHERE acmyear=@p0 AND acmno=@p1", Year, no),
                                 "acmunitpassflag", "acmprodassflag"))
        b = Find(Browser.SignIn(2).OpenMenu(UnitAcc), WordNum(no) & "-1")
        ' The unit accountant's own pass records their name and today's date.
        b.Check("CBAcmUnitPassFlag") : b.PostBack("CBAcmUnitPassFlag")
        Assert.Equal("1|陳大同", Vals(ReSign(no, 1), "acmunitpassflag", "acmunitpassuser"))
        Assert.Equal(Date.Today, CDate(ReSign(no, 1)("acmunitpassdate")))
        ' The accounting office's approval on a date it types, carried to the bid and payment; the ready flag follows.
        b = Find(Browser.SignIn(5).OpenMenu(Accounting), WordNum(no) & "-1")
        ' The typed date is stored as 20 January of Year+1911.
        b.Fields("TBAcmPassDate") = $"{Year}/01/20" : b.Check("CBAccPassFlag") : b.PostBack("CBAccPassFlag")
        ' The accounting pass leaves the unit accountant's pass untouched, and the procurement
        ' form records the office with "-(代)".
        Assert.Equal("1|張會計|1|陳大同", Vals(ReSign(no, 1), "acmpassflag", "acmpassuser", "acmunitpassflag", "acmunitpassuser"))
        Assert.Equal(New Date(Year + 1911, 1, 20), CDate(ReSign(no, 1)("acmpassdate")))
        Assert.Equal("張會計-(代)", Vals(Row("SELECT acmprodassuser FROM actmainprod WHERE acmyear=@p0 AND acmno=@p1 AND acmno1=1", Year, no), "acmprodassuser"))
        ' Bid and payment are passed, and the re-sign's stage becomes ready.
        Assert.Equal("1|1|1", Vals(Row("SELECT B.acmpassflag, P.acppassflag, S.amsreadyflag FROM actmain2 B, actpay P, actmain1stage S WHERE B.acmyear=@p0 AND B.acmno=@p1" &
                                       " AND P.acmyear=@p0 AND P.acmno=@p1 AND S.acmyear=@p0 AND S.acmno=@p1 AND S.acmno1=1", Year, no), "acmpassflag", "acppassflag", "amsreadyflag"))
        ' Withdrawing clears the pass, the payment's pass, the ready flag and the procurement
        ' flag, but the unit pass stays.
        b.Check("CBAccPassFlag", False) : b.PostBack("CBAccPassFlag")
        Assert.Equal("0|1", Vals(ReSign(no, 1), "acmpassflag", "acmunitpassflag"))
        Assert.Equal("0|0", Vals(Row("SELECT P.acppassflag, S.amsreadyflag FROM actpay P, actmain1stage S WHERE P.acmyear=@p0 AND P.acmno=@p1 AND S.acmyear=@p0 AND S.acmno=@p1", Year, no), "acppassflag", "amsreadyflag"))
        Assert.Equal("0", Vals(Row("SELECT acmprodassflag FROM actmainprod WHERE acmyear=@p0 AND acmno=@p1 AND acmno1=1", Year, no), "acmprodassflag"))
        ' A supervisor's entry of another kind than Prod (so without the procurement form) approves too.
        Browser.Rows("INSERT INTO sysmenu (pk_mnuno, mnuname, mnualias, mnuurl, mnumode) VALUES (34, '再簽主管審核(一般)', '簽案', 'FrmCaseSubApply.aspx', 'mod=3&AcmKidNum=Case&HisListFlag=0') ON CONFLICT DO NOTHING")
        Dim plain = InsertCase("A001", 300)
        InsertReSign(plain, 1, 30)
        ' A re-sign under that entry is approved without any procurement form, with no alert.
        b = Find(Browser.SignIn(3).OpenMenu("再簽主管審核(一般)"), WordNum(plain) & "-1")
        b.Check("CBSecrearyFlag") : b.PostBack("CBSecrearyFlag")
        Assert.Empty(b.Alerts())
        Assert.Equal("1|李主任-(代)", Vals(ReSign(plain, 1), "acmunitpassflag", "acmunitpassuser"))
    End Sub

    ' ---- the rules the tasks rest on ----

    <Fact>
    Public Sub AnApprovedLaterStageOrLockedReSignCannotBeEditedOrDeletedByTheApplicant()
        ' Four cases: one with a unit-passed re-sign, one with a bid row under its re-sign, one
        ' with a mark date long past, and one left open.
        Dim approved = InsertCase("A001", 10) : InsertReSign(approved, 1, 5, unitPass:="1")
        Dim later = InsertCase("A001", 20) : InsertReSign(later, 1, 5)
        Browser.Rows("INSERT INTO actmain2 (acmyear, acmno, acmno1, acmno2, acmmoney) VALUES (@p0, @p1, 1, 1, 5)", Year, later)
        Dim locked = InsertCase("A001", 30, markDate:=New Date(1999, 12, 31)) : InsertReSign(locked, 1, 5)
        Dim open = InsertCase("A001", 40) : InsertReSign(open, 1, 5)
        Dim b = Browser.SignIn(1).OpenMenu(Entry)
        ' Each tuple pairs a case with whether Edit and Delete must both be disabled. Only the
        ' open case keeps them enabled.
        For Each c In {(approved, True), (later, True), (locked, True), (open, False)}
            Find(b, WordNum(c.Item1))
            Assert.Equal(c.Item1.ToString(), Current(b))
            Assert.Equal((c.Item2, c.Item2), (Disabled(b, "BtnEdit"), Disabled(b, "BtnDelete")))
        Next
    End Sub

    <Fact>
    Public Sub ARefusedSaveKeepsNothingAndWithoutAReSignNothingOfTheCaseIsTouched()
        ' A re-sign may take money back, but not more than the unit has on the word number.
        Dim no = InsertCase("A001", 100)
        Dim b = Browser.SignIn(1).OpenMenu(Entry)
        AddReSign(b, -150, Sub(x) x.Check("CBAutoBid"))
        Assert.Equal({"動支編號 " & WordNum(no) & " 承辦單位的動支金額合計(-50)不可小於 0。"}, b.Alerts())
        ' The refused save wrote no re-sign, line or bid, and Save stays enabled for a retry.
        Assert.Equal((0, 0, 0), (SubRows("actmain1", no, 1), SubRows("actvisa1", no, 1), SubRows("actmain2", no, 1)))
        Assert.False(Disabled(b, "BtnSave"))
        ' -100 brings the total to exactly 0, which is allowed.
        b.Fields("UCActVisa1$TBAcvMoney") = "-100" : b.Click("UCActVisa1$BtnAddVisa")
        b.Click("BtnSave")
        Assert.Equal("-100", Vals(ReSign(no, 1), "acmmoney"))
        ' The accounting office may edit and delete any case; with no re-sign chosen, the case's own automatic rows stay.
        Dim bare = InsertCase("A001", 100)
        Browser.Rows("INSERT INTO actmain2 (acmyear, acmno, acmno1, acmno2, acmmoney, acmautobidflag) VALUES (@p0, @p1, 0, 1, 100, '1');" &
                     " INSERT INTO actpay (acmyear, acmno, acppayyear, acppayno, acmno1, acpmoney, acpautoflag) VALUES (@p0, @p1, @p0, 1, 0, 100, '1')", Year, bare)
        b = Find(Browser.SignIn(5).OpenMenu(Accounting), WordNum(bare))
        ' The re-sign list is empty, so Delete asks for a re-sign number and the case's own
        ' automatic rows stay.
        Assert.Null(b.Doc.GetElementbyId("UCActMain1_DDLAcmNo1").SelectSingleNode("option"))
        b.Click("BtnDelete")
        Assert.Equal({"請先選擇再簽次號。"}, b.Alerts())
        Assert.Equal((1, 1), (SubRows("actmain2", bare, 0), SubRows("actpay", bare, 0)))
    End Sub
End Class
