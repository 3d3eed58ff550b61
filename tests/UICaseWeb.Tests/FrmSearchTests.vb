Imports Jint
Imports Xunit

''' <summary>FrmSearch: the criteria dialog of the case pages' search button.</summary>
Public Class FrmSearchTests
    ''' <summary>
    ''' Option values in page order, blank first option included.
    ''' </summary>
    Private Shared Function Codes(b As Browser, id As String) As List(Of String)
        Return b.Options(id).Select(Function(o) o.Value).ToList()
    End Function

    ''' <summary>
    ''' Units in effect now: started on or before now and not yet stopped, ordered by code as the
    ''' lists are.
    ''' </summary>
    Private Shared Function ValidUnits() As List(Of String)
        Return Browser.Rows("SELECT dptcode FROM coddepartname WHERE dptstartdate <= now() AND (dptstopdate IS NULL OR dptstopdate >= now()) ORDER BY 1").Select(Function(r) CStr(r("dptcode"))).ToList()
    End Function

    <Fact>
    Public Sub Mod2ListsEveryUnitAndTheOtherListsComeFromTheDatabase()
        Dim b = Browser.SignIn(1).Open("/src/FrmSearch.aspx?mod=2")
        ' mod=2 offers a blank choice, shown as "......", followed by every current unit.
        Assert.Equal({""}.Concat(ValidUnits()), Codes(b, "DDLBgtDep"))
        Assert.Equal("......", b.Options("DDLBgtDep")(0).Text)
        Assert.Equal({""}.Concat(ValidUnits()), Codes(b, "DDLWorkDep"))
        Assert.Equal({"", "1", "2"}, Codes(b, "DDLAccKind"))
        ' Concatenating with "" turns each value into a string, so the lists compare as strings;
        ' each list is limited to Year.
        Assert.Equal(Browser.Rows("SELECT bgscode FROM codbgtsource WHERE bgsyear=@p0 ORDER BY 1", Year).Select(Function(r) "" & r("bgscode")).Prepend(""), Codes(b, "DDLBgtSource"))
        Assert.Equal(Browser.Rows("SELECT bizcode FROM codbizname WHERE bizyear=@p0 ORDER BY 1", Year).Select(Function(r) "" & r("bizcode")).Prepend(""), Codes(b, "DDLWorkUnit"))
        Assert.Equal(Browser.Rows("SELECT plncode FROM codplan WHERE plnyear=@p0 ORDER BY 1", Year).Select(Function(r) "" & r("plncode")).Prepend(""), Codes(b, "DDLPlan"))
        ' Outlays with budget lines of any unit, as "version:code" with "code   name".
        Dim budgeted = Browser.Rows("SELECT DISTINCT codcodever || ':' || ouloutlaycode AS c FROM bgtbudget").Select(Function(r) CStr(r("c")))
        Assert.Equal(budgeted.OrderBy(Function(c) c), Codes(b, "DDLOul").Skip(1).OrderBy(Function(c) c))
        ' Value is version:code, and the text is the code, three spaces, then the name.
        Assert.Contains(b.Options("DDLOul"), Function(o) o.Value = "1:2051" AndAlso o.Text = "2051   物品")
    End Sub

    <Fact>
    Public Sub WithoutModOnlyTheUsersUnitAndItsOutlays()
        Dim b = Browser.SignIn(1).Open("/src/FrmSearch.aspx")
        ' Without mod, sign-in 1 sees only unit 03, and the outlays come from unit 03's budget
        ' lines.
        Assert.Equal({"03"}, Codes(b, "DDLBgtDep"))
        Dim budgeted = Browser.Rows("SELECT DISTINCT codcodever || ':' || ouloutlaycode AS c FROM bgtbudget WHERE bgtdepcode='03'").Select(Function(r) CStr(r("c")))
        Assert.Equal(budgeted.OrderBy(Function(c) c), Codes(b, "DDLOul").Skip(1).OrderBy(Function(c) c))
    End Sub

    <Fact>
    Public Sub PlanChangeReloadsThePlansOutlays()
        Dim b = Browser.SignIn(1).Open("/src/FrmSearch.aspx?mod=2")
        ' Outlays budgeted for the given plan in Year.
        Dim planned = Function(plan As String) Browser.Rows("SELECT DISTINCT codcodever || ':' || ouloutlaycode AS c FROM bgtbudget WHERE bgtyear=@p0 AND plncode=@p1", Year, plan).Select(Function(r) CStr(r("c"))).OrderBy(Function(c) c)
        b.Fields("DDLPlan") = "P02"
        b.PostBack("DDLPlan")
        Assert.Equal(planned("P02"), Codes(b, "DDLOul").Skip(1).OrderBy(Function(c) c))
        ' A chosen outlay does not narrow the list another plan reloads; "......" lists the outlays in use in the year.
        b.Fields("DDLOul") = "1:2054"
        b.Fields("DDLPlan") = "P01"
        b.PostBack("DDLPlan")
        Assert.Equal(planned("P01"), Codes(b, "DDLOul").Skip(1).OrderBy(Function(c) c))
        b.Fields("DDLPlan") = ""
        b.PostBack("DDLPlan")
        ' Outlays whose year range covers Year.
        Dim inUse = Browser.Rows("SELECT codcodever || ':' || ouloutlaycode AS c FROM codoutlay WHERE @p0 BETWEEN oulbeginyear AND oulendyear", Year).Select(Function(r) CStr(r("c")))
        Assert.Equal(inUse.OrderBy(Function(c) c), Codes(b, "DDLOul").Skip(1).OrderBy(Function(c) c))
    End Sub

    ''' <summary>Runs the page's own script for its OK button against the chosen values and an opener page.</summary>
    Friend Shared Function RunOK(b As Browser) As (FindSql As String, PostBack As String)
        ' Joining every script block makes fnOK and whatever it calls defined in one run.
        Dim script = String.Join(vbLf, b.Doc.DocumentNode.SelectNodes("//script").Select(Function(s) s.InnerText))
        ' The opener's TBFindSql as a dictionary with a value key; the script's assignment to its
        ' value ends up here and is returned.
        Dim openerFindSql As New Dictionary(Of String, Object) From {{"value", ""}}
        Dim postedTo As String = Nothing
        Dim engine As New Engine()
        ' Known fields come back as objects with a value; unknown ids give null, as getElementById
        ' would.
        engine.SetValue("fnField", New Func(Of String, Object)(Function(id) If(b.Fields.ContainsKey(id), CObj(New Dictionary(Of String, Object) From {{"value", b.Fields(id)}}), Nothing)))
        engine.SetValue("fnOpenerField", New Func(Of String, Object)(Function(id) If(id = "TBFindSql", openerFindSql, Nothing)))
        ' Only the postback target is recorded; the argument is dropped.
        engine.SetValue("fnOpenerPostBack", New Action(Of String, String)(Sub(t, a) postedTo = t))
        ' A minimal document and window: getElementById, a close that does nothing, and an open
        ' opener with its own document and __doPostBack.
        engine.Execute("var document = { getElementById: fnField };" &
                       "var window = { close: function () {}, opener: { closed: false, document: { getElementById: fnOpenerField }, __doPostBack: fnOpenerPostBack } };")
        engine.Execute(script)
        ' Calls fnOK the way the OK button does, after the page script has defined it.
        engine.Execute("fnOK();")
        Return (CStr(openerFindSql("value")), postedTo)
    End Function

    <Fact>
    Public Sub OKHandsTheConditionsToTheOpenerAndStartsItsSearch()
        Dim b = Browser.SignIn(1).Open("/src/FrmSearch.aspx?mod=2")
        b.Fields("DDLWorkDep") = "03"
        ' A memo with a non-ASCII character and an apostrophe tests the encoding of the result.
        b.Fields("TBMemo") = "王's"
        b.Fields("DDLPlan") = "P01"
        b.Fields("DDLOul") = "1:2051"
        Dim r = RunOK(b)
        Assert.Equal("BtnSearch", r.PostBack)
        ' The chosen values, not SQL: the opener builds its conditions from them.
        Assert.Equal("stageflag=&DDLWorkDep=03&TBMemo=%E7%8E%8B's&DDLPlan=P01&DDLOul=1%3A2051", r.FindSql)
        ' Nothing chosen: no condition.
        Assert.Equal("", RunOK(Browser.SignIn(1).Open("/src/FrmSearch.aspx?mod=2")).FindSql)
    End Sub
End Class
