Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports HtmlAgilityPack
Imports Npgsql

''' <summary>
''' A browser over HTTP: keeps the cookie, reads the form of the page it is on (hidden fields,
''' inputs, checked boxes, selected options) and posts it back with a button or an __EVENTTARGET.
''' </summary>
Public Class Browser
    ''' <summary>
    ''' The port comes from UICASE_WEB_PORT and is 8080 when that variable is not set.
    ''' </summary>
    Public Shared ReadOnly Site As String = "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("UICASE_WEB_PORT"), "8080")
    ''' <summary>
    ''' One cookie container lives for the whole Browser, so the sign-in cookie set by SignIn is
    ''' sent with every later request.
    ''' </summary>
    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer})
    Public Property Url As String
    Public Property Html As String
    Public Property Doc As HtmlDocument
    Public Property Fields As New Dictionary(Of String, String)

    ''' <summary>Signs in through the sign-in stand-in as the seed user usrSysNo.</summary>
    Public Shared Function SignIn(usrSysNo As Integer) As Browser
        Dim b As New Browser
        b.Open("/stubs/SignIn/SignIn.aspx")
        b.Fields("DDLUser") = usrSysNo.ToString()
        b.Click("BtnSignIn")
        Return b
    End Function

    ''' <summary>Opens the menu entry the sign-in page lists under that name.</summary>
    Public Function OpenMenu(menuName As String) As Browser
        ' The link is matched on its decoded text, and First throws when no link matches. The href
        ' is resolved against the current page's Url, so relative links work.
        Dim link = Doc.DocumentNode.SelectNodes("//a").First(Function(a) HtmlEntity.DeEntitize(a.InnerText) = menuName)
        Return Open(New Uri(New Uri(Url), HtmlEntity.DeEntitize(link.GetAttributeValue("href", ""))).ToString())
    End Function

    Public Function Open(path As String) As Browser
        Return Load(client.GetAsync(New Uri(New Uri(Site), path)).Result)
    End Function

    ''' <summary>Posts the form back as a click on a submit button.</summary>
    Public Function Click(button As String) As Browser
        Dim form As New Dictionary(Of String, String)(Fields)
        ' The button is looked up by id, and its value is posted under that same string as the
        ' field name. The submitted name is therefore taken to equal the id.
        form(button) = Doc.GetElementbyId(button)?.GetAttributeValue("value", "")
        Return PostForm(form)
    End Function

    ''' <summary>Posts the form as a click on a button with a PostBackUrl, to the page that URL names (a cross-page post).</summary>
    Public Function CrossPost(button As String) As Browser
        Dim onclick = HtmlEntity.DeEntitize(Doc.GetElementbyId(button).GetAttributeValue("onclick", ""))
        ' Group 1 is the third quoted argument of the call in onclick. When nothing matches, it is
        ' an empty string, and the post goes to the current Url.
        Dim target = Regex.Match(onclick, "WebForm_DoPostback\(""[^""]*"",""[^""]*"",""([^""]*)""").Groups(1).Value
        Dim form As New Dictionary(Of String, String)(Fields)
        form(button) = Doc.GetElementbyId(button).GetAttributeValue("value", "")
        Return Load(client.PostAsync(New Uri(New Uri(Url), target), New FormUrlEncodedContent(form)).Result)
    End Function

    ''' <summary>Posts the form back the way __doPostBack(target, argument) does.</summary>
    Public Function PostBack(target As String, Optional argument As String = "") As Browser
        Dim form As New Dictionary(Of String, String)(Fields)
        form("__EVENTTARGET") = target
        form("__EVENTARGUMENT") = argument
        Return PostForm(form)
    End Function

    ''' <summary>
    ''' An unchecked box is removed rather than set to empty, because a browser leaves unchecked
    ''' boxes out of the post.
    ''' </summary>
    Public Sub Check(name As String, Optional checked As Boolean = True)
        If checked Then Fields(name) = "on" Else Fields.Remove(name)
    End Sub

    Private Function PostForm(form As Dictionary(Of String, String)) As Browser
        ' The action of the first form on the page is resolved against Url. An empty or missing
        ' action posts back to the current page.
        Dim action = HtmlEntity.DeEntitize(Doc.DocumentNode.SelectSingleNode("//form").GetAttributeValue("action", ""))
        Return Load(client.PostAsync(New Uri(New Uri(Url), action), New FormUrlEncodedContent(form)).Result)
    End Function

    Private Function Load(response As HttpResponseMessage) As Browser
        ' RequestUri is taken from the response, so after redirects followed by the handler, Url
        ' is the page finally shown. Relative links and form actions then resolve against that
        ' page.
        Url = response.RequestMessage.RequestUri.ToString()
        Html = response.Content.ReadAsStringAsync().Result
        Doc = New HtmlDocument()
        Doc.LoadHtml(Html)
        ' Fields is rebuilt from scratch for every page, so edits made to the previous page's
        ' fields do not carry over.
        Fields = New Dictionary(Of String, String)
        For Each node In If(Doc.DocumentNode.SelectNodes("//input|//select|//textarea"), Enumerable.Empty(Of HtmlNode)())
            Dim name = node.GetAttributeValue("name", "")
            ' Unnamed and disabled controls are skipped, as a browser does not submit them.
            If name = "" OrElse node.Attributes.Contains("disabled") Then Continue For
            Select Case node.Name
                Case "select"
                    ' A list with no selected option falls back to its first option, as browsers
                    ' do. An option without a value attribute posts its inner text.
                    Dim opt = If(node.SelectSingleNode(".//option[@selected]"), node.SelectSingleNode(".//option"))
                    If opt IsNot Nothing Then Fields(name) = HtmlEntity.DeEntitize(opt.GetAttributeValue("value", opt.InnerText))
                Case "textarea"
                    Fields(name) = HtmlEntity.DeEntitize(node.InnerText)
                Case Else
                    Select Case node.GetAttributeValue("type", "text").ToLower()
                        ' Buttons never enter Fields. Only the one passed to Click or CrossPost is
                        ' added to the post.
                        Case "submit", "button", "image", "reset"
                        Case "checkbox", "radio"
                            ' A checked box or radio without a value attribute posts "on".
                            If node.Attributes.Contains("checked") Then Fields(name) = HtmlEntity.DeEntitize(node.GetAttributeValue("value", "on"))
                        Case Else
                            Fields(name) = HtmlEntity.DeEntitize(node.GetAttributeValue("value", ""))
                    End Select
            End Select
        Next
        ' The check runs after parsing, so Html and Doc still hold the error page. The message
        ' quotes the text of its first h2.
        If response.StatusCode <> HttpStatusCode.OK Then Throw New Exception($"{CInt(response.StatusCode)} at {Url}: {Regex.Match(Html, "<h2[^>]*>(.*?)</h2>", RegexOptions.Singleline).Groups(1).Value}")
        Return Me
    End Function

    ''' <summary>Values and texts of a list's options.</summary>
    Public Function Options(id As String) As List(Of (Value As String, Text As String))
        Return Doc.GetElementbyId(id).SelectNodes(".//option").Select(Function(o) (HtmlEntity.DeEntitize(o.GetAttributeValue("value", "")), HtmlEntity.DeEntitize(o.InnerText).Trim())).ToList()
    End Function

    ''' <summary>The messages the page shows with alert().</summary>
    Public Function Alerts() As List(Of String)
        ' The pattern allows backslash escapes inside the quotes, for example alert('it\'s')
        ' yields it's after Regex.Unescape.
        Return Regex.Matches(Html, "alert\('((?:[^'\\]|\\.)*)'\)").Select(Function(m) Regex.Unescape(m.Groups(1).Value)).ToList()
    End Function

    ''' <summary>Rows of a query against the site's PostgreSQL database (names fold to lower case there).</summary>
    Public Shared Function Rows(sql As String, ParamArray values() As Object) As List(Of Dictionary(Of String, Object))
        ' The database name comes from UICASE_DB and is uicase when that variable is not set.
        Using cn As New NpgsqlConnection("Host=127.0.0.1;Port=5432;Username=uicase;Password=uicase;Database=" & If(Environment.GetEnvironmentVariable("UICASE_DB"), "uicase"))
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                For i = 0 To values.Length - 1
                    ' The values bind to @p0, @p1 and so on in order. For example, Rows("select *
                    ' from t where id = @p0", 5) passes 5 as p0.
                    cmd.Parameters.AddWithValue("p" & i, values(i))
                Next
                Dim list As New List(Of Dictionary(Of String, Object))
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        Dim row As New Dictionary(Of String, Object)
                        For c = 0 To rd.FieldCount - 1
                            ' Keys are the column names PostgreSQL returns. If two columns share a
                            ' name, the later one overwrites the earlier in the row.
                            row(rd.GetName(c)) = rd.GetValue(c)
                        Next
                        list.Add(row)
                    End While
                End Using
                Return list
            End Using
        End Using
    End Function
End Class
