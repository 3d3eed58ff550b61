Imports System.Text.RegularExpressions
Imports HtmlAgilityPack
Imports Jint
Imports Xunit

''' <summary>
''' What the case pages' tests read the same way on every page: the list (DataGrid1), a control's
''' state and the rows in PostgreSQL.
''' </summary>
Friend Module Pages
    Friend ReadOnly Year As Integer = Date.Today.Year - 1911

    ''' <summary>A text no other test uses.</summary>
    Friend Function Tag() As String
        Return "T" & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    Friend Function PostTarget(a As HtmlNode) As String
        Return Regex.Match(HtmlEntity.DeEntitize(a.GetAttributeValue("href", "")), "__doPostBack\('([^']*)'").Groups(1).Value
    End Function

    ''' <summary>The grid's case rows (9 visible cells unless told, acmNo in the third) as cell texts; a row's select link gives its postback target instead.</summary>
    Friend Function Grid(b As Browser, Optional visible As Integer = 9) As List(Of String())
        Dim rows As New List(Of String())
        For Each tr In b.Doc.GetElementbyId("DataGrid1").SelectNodes("tr")
            Dim cells = tr.SelectNodes("td")
            If cells Is Nothing OrElse cells.Count <> visible OrElse Not Integer.TryParse(cells(2).InnerText, Nothing) Then Continue For
            rows.Add(cells.Select(Function(c) If(c.SelectSingleNode("a") Is Nothing, HtmlEntity.DeEntitize(c.InnerText).Trim(), PostTarget(c.SelectSingleNode("a")))).ToArray())
        Next
        Return rows
    End Function

    ''' <summary>Opening the page without a menu entry, or with one that does not exist, is refused.</summary>
    Friend Sub AssertRefusedWithoutMenuEntry(b As Browser, page As String)
        For Each path In {"/src/" & page & ".aspx", "/src/" & page & ".aspx?MenuID=999"}
            b.Open(path)
            Assert.Equal({"您沒有權限進入此單元。"}, b.Alerts())
            Assert.Null(b.Doc.GetElementbyId("DataGrid1"))
        Next
    End Sub

    ''' <summary>The postback target of the grid's link (a pager number, a sortable header) with the text.</summary>
    Friend Function GridLink(b As Browser, text As String) As String
        Return PostTarget(b.Doc.GetElementbyId("DataGrid1").SelectNodes(".//a").First(Function(a) HtmlEntity.DeEntitize(a.InnerText) = text))
    End Function

    ''' <summary>The acmNo of the case the form shows (TBAcmWordNum's tooltip).</summary>
    Friend Function Current(b As Browser) As String
        Return b.Doc.GetElementbyId("TBAcmWordNum").GetAttributeValue("title", "")
    End Function

    ''' <summary>Jumps through the page's 尋找動支編號 box to the word number typed (with "-n" to a re-sign's).</summary>
    Friend Function Find(b As Browser, text As String) As Browser
        b.Fields("TBSearchSql") = text
        Return b.PostBack("TBSearchSql")
    End Function

    ''' <summary>Jumps to the case through the page's 尋找動支編號 box.</summary>
    Friend Function Find(b As Browser, no As Integer) As Browser
        Return Find(b, WordNum(no))
    End Function

    ''' <summary>
    ''' Searches as the page's search button does: runs its script (fnCallSearchDialog), opens the FrmSearch dialog it
    ''' opens (signed in as user 1), fills it, runs its OK and posts the condition back to the page. The dialog's
    ''' address and the condition.
    ''' </summary>
    Friend Function Search(b As Browser, fill As Action(Of Browser)) As (Opened As String, FindSql As String)
        Dim opened As String = Nothing
        Dim engine As New Engine()
        engine.SetValue("fnOpen", New Action(Of String, String, String)(Sub(u, n, f) opened = u))
        engine.SetValue("fnField", New Func(Of String, Object)(Function(id) New Dictionary(Of String, Object) From {{"value", b.Fields(id)}}))
        engine.Execute("var window = { open: fnOpen, event: null }; var document = { getElementById: fnField };")
        engine.Execute(String.Join(vbLf, b.Doc.DocumentNode.SelectNodes("//head/script").Select(Function(s) s.InnerText)))
        engine.Execute("fnCallSearchDialog();")
        Dim dialog = Browser.SignIn(1).Open(New Uri(New Uri(b.Url), opened).PathAndQuery)
        fill(dialog)
        Dim ok = FrmSearchTests.RunOK(dialog)
        b.Fields("TBFindSql") = ok.FindSql
        b.PostBack(ok.PostBack)
        Return (opened, ok.FindSql)
    End Function

    ''' <summary>The value a control shows (also when it is disabled and so not among the form's fields).</summary>
    Friend Function Value(b As Browser, id As String) As String
        Return HtmlEntity.DeEntitize(b.Doc.GetElementbyId(id).GetAttributeValue("value", ""))
    End Function

    Friend Function Count(b As Browser) As Integer
        Return CInt(b.Doc.GetElementbyId("LBRecordCnt").InnerText)
    End Function

    Friend Function Disabled(b As Browser, id As String) As Boolean
        Return b.Doc.GetElementbyId(id).Attributes.Contains("disabled")
    End Function

    Friend Function Checked(b As Browser, id As String) As Boolean
        Return b.Doc.GetElementbyId(id).Attributes.Contains("checked")
    End Function

    Friend Function Row(sql As String, ParamArray values() As Object) As Dictionary(Of String, Object)
        Return Browser.Rows(sql, values).Single()
    End Function

    ''' <summary>The row's values of the columns as text, joined by "|" (amounts without trailing zeros).</summary>
    Friend Function Vals(r As Dictionary(Of String, Object), ParamArray cols() As String) As String
        Return String.Join("|", cols.Select(Function(c) If(TypeOf r(c) Is Decimal, CDec(r(c)).ToString("0.##"), Convert.ToString(r(c)))))
    End Function

    Friend Function CaseRow(no As Integer) As Dictionary(Of String, Object)
        Return Row("SELECT * FROM actmain WHERE acmyear=@p0 AND acmno=@p1", Year, no)
    End Function

    Friend Function WordNum(no As Integer) As String
        Return CStr(CaseRow(no)("acmwordnum"))
    End Function

    ''' <summary>How many rows of the table belong to the case.</summary>
    Friend Function Rows(table As String, no As Integer) As Integer
        Return CInt(Row("SELECT count(*) AS n FROM " & table & " WHERE acmyear=@p0 AND acmno=@p1", Year, no)("n"))
    End Function
End Module
