Imports System.Text.RegularExpressions
Imports HtmlAgilityPack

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

    ''' <summary>How many rows of the table belong to the case.</summary>
    Friend Function Rows(table As String, no As Integer) As Integer
        Return CInt(Row("SELECT count(*) AS n FROM " & table & " WHERE acmyear=@p0 AND acmno=@p1", Year, no)("n"))
    End Function
End Module

''' <summary>
''' The payment pages' test classes (FrmCaseOther, FrmCysalinOther): their pages differ only in the IDs of the case's
''' main sub-form and of its payment lines, and in the kind of their main menu entry.
''' </summary>
Public MustInherit Class PayPageTests
    Private ReadOnly strMain, strVisa, strKind As String

    Protected Sub New(main As String, visa As String, kind As String)
        strMain = main : strVisa = visa : strKind = kind
    End Sub

    ''' <summary>The acmNo of the case the main sub-form shows.</summary>
    Protected Function Current(b As Browser) As String
        Return b.Doc.GetElementbyId(strMain & "_TBAcmWordNum").GetAttributeValue("title", "")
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

    ''' <summary>Jumps to the case through the page's 尋找動支編號 box.</summary>
    Protected Shared Function Find(b As Browser, no As Integer) As Browser
        b.Fields("TBSearchSql") = CStr(CaseRow(no)("acmwordnum"))
        Return b.PostBack("TBSearchSql")
    End Function
End Class
