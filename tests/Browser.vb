Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Drives the running site like a browser: GET a page, post its form back with __VIEWSTATE,
' __EVENTVALIDATION, the fields and the button pressed, cookies kept.
Public Class Browser
    ''' <summary>
    ''' Loopback address and port that Open resolves relative page paths against; the site must
    ''' already be listening there when a test runs.
    ''' </summary>
    Public Const Site As String = "http://127.0.0.1:8080/"
    Private ReadOnly Client As HttpClient
    Public Property Url As Uri
    Public Property Html As String = ""
    Public Property CharSet As String
    ''' <summary>
    ''' Refilled from every page that loads, so a test must set values after the Open or Click that
    ''' brought the page and before the next Click or PostBack.
    ''' </summary>
    Public ReadOnly Fields As New Dictionary(Of String, String)

    Public Sub New()
        ' The cookie container carries the session cookie from sign-in to every later request; the
        ' three-minute timeout covers slow pages.
        Client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()}) With {.Timeout = TimeSpan.FromMinutes(3)}
    End Sub

    ' A browser signed in through the sign-in stand-in as the given user.
    Public Shared Function SignedIn(Optional userNo As String = "A001", Optional year As Integer = 115, Optional month As Integer = 12) As Browser
        Dim B As New Browser()
        ' Open must come first: it reads the login form, and fields set before it would be wiped
        ' when that form is read.
        B.Open("Login.aspx")
        B.Fields("DDLUser") = userNo : B.Fields("TBYear") = year.ToString() : B.Fields("TBMonth") = month.ToString()
        B.Click("BtnLogin")
        Return B
    End Function

    Public Function Open(path As String) As String
        Return Load(Client.GetAsync(New Uri(New Uri(Site), path)).Result)
    End Function

    ' Posts the form back as a click of the named button.
    Public Function Click(button As String) As String
        Dim Values As New Dictionary(Of String, String)(Fields)
        ' A button found on the page posts its own value; for example, an input named BtnSave with
        ' value Save sends BtnSave=Save. A name not on the page posts the name itself as its
        ' value.
        Values(button) = If(ButtonValues.ContainsKey(button), ButtonValues(button), button)
        Return Submit(Values)
    End Function

    ' Posts the form back as __doPostBack(target, argument) does.
    Public Function PostBack(target As String, Optional argument As String = "") As String
        Dim Values As New Dictionary(Of String, String)(Fields)
        ' Overrides the hidden event fields read from the page, and no button entry is sent, as
        ' with a script-driven postback.
        Values("__EVENTTARGET") = target : Values("__EVENTARGUMENT") = argument
        Return Submit(Values)
    End Function

    ''' <summary>
    ''' Submit, button and image inputs are kept apart from Fields, so only the pressed one is
    ''' posted.
    ''' </summary>
    Private ReadOnly ButtonValues As New Dictionary(Of String, String)

    Private Function Submit(values As Dictionary(Of String, String)) As String
        ' Takes the first form's action attribute; when there is none, the empty value resolves to
        ' the current Url.
        Dim Action As String = Regex.Match(Html, "<form[^>]*action=""([^""]*)""").Groups(1).Value
        Dim Target As New Uri(Url, WebUtility.HtmlDecode(Action))
        Return Load(Client.PostAsync(Target, New FormUrlEncodedContent(values)).Result)
    End Function

    Private Function Load(response As HttpResponseMessage) As String
        ' After redirects the request message holds the final address, and later relative form
        ' actions resolve against it.
        Url = response.RequestMessage.RequestUri
        Html = response.Content.ReadAsStringAsync().Result
        CharSet = response.Content.Headers.ContentType?.CharSet
        ' Url and Html are already replaced at this point, but Fields still hold the previous page
        ' because ReadForm is not reached.
        If response.StatusCode <> HttpStatusCode.OK Then Throw New Exception($"HTTP {CInt(response.StatusCode)} for {Url}:{vbLf}{Html}")
        ReadForm()
        Return Html
    End Function

    Private Shared Function Attr(tag As String, name As String) As String
        ' Only double-quoted attributes preceded by whitespace are found; any other form gives
        ' Nothing.
        Dim M As Match = Regex.Match(tag, "\s" & name & "=""([^""]*)""", RegexOptions.IgnoreCase)
        Return If(M.Success, WebUtility.HtmlDecode(M.Groups(1).Value), Nothing)
    End Function

    ' The fields a browser would send: inputs (checked boxes only), selected options, text areas.
    Private Sub ReadForm()
        Fields.Clear() : ButtonValues.Clear()
        For Each M As Match In Regex.Matches(Html, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            Dim Name As String = Attr(M.Value, "name"), Type As String = (If(Attr(M.Value, "type"), "text")).ToLower()
            ' Inputs with no name or marked disabled are skipped, as a browser leaves them out of
            ' the post.
            If Name Is Nothing OrElse Attr(M.Value, "disabled") IsNot Nothing Then Continue For
            If Type = "submit" OrElse Type = "button" OrElse Type = "image" Then
                ButtonValues(Name) = If(Attr(M.Value, "value"), "")
            ElseIf (Type <> "checkbox" AndAlso Type <> "radio") OrElse Attr(M.Value, "checked") IsNot Nothing Then
                ' Unchecked boxes and radios are left out; a checked box with no value sends "on",
                ' and a radio with no value sends an empty string.
                Fields(Name) = If(Attr(M.Value, "value"), If(Type = "checkbox", "on", ""))
            End If
        Next
        For Each M As Match In Regex.Matches(Html, "(<select\b[^>]*>)(.*?)</select>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim Name As String = Attr(M.Groups(1).Value, "name")
            If Name Is Nothing OrElse Attr(M.Groups(1).Value, "disabled") IsNot Nothing Then Continue For
            Dim Options As MatchCollection = Regex.Matches(M.Groups(2).Value, "<option\b[^>]*>", RegexOptions.IgnoreCase)
            If Options.Count = 0 Then Continue For
            Dim Chosen As Match = Options.Cast(Of Match).FirstOrDefault(Function(o) Attr(o.Value, "selected") IsNot Nothing)
            ' The first option marked selected wins, otherwise the first option; only its value
            ' attribute is read.
            Fields(Name) = Attr(If(Chosen, Options(0)).Value, "value")
        Next
        For Each M As Match In Regex.Matches(Html, "(<textarea\b[^>]*>)(.*?)</textarea>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim Name As String = Attr(M.Groups(1).Value, "name")
            ' Leading line breaks are dropped, since HTML parsing ignores a newline right after
            ' the opening textarea tag.
            If Name IsNot Nothing Then Fields(Name) = WebUtility.HtmlDecode(M.Groups(2).Value.TrimStart(ChrW(13), ChrW(10)))
        Next
    End Sub

    ' The messages the page shows with alert().
    Public ReadOnly Property Alerts As List(Of String)
        Get
            ' Only double-quoted alert calls are found; Regex.Unescape turns escapes such as \n
            ' back into their characters.
            Return Regex.Matches(Html, "alert\(""((?:[^""\\]|\\.)*)""\)").Cast(Of Match).Select(Function(m) Regex.Unescape(m.Groups(1).Value)).ToList()
        End Get
    End Property

    ' The text of the element with the given id (tags taken out).
    Public Function Text(id As String) As String
        ' The captured text ends at the first closing tag of the same name, and Nothing comes back
        ' when no element has that id.
        Dim M As Match = Regex.Match(Html, "<(\w+)\b[^>]*\sid=""" & id & """[^>]*>(.*?)</\1>", RegexOptions.Singleline)
        Return If(M.Success, WebUtility.HtmlDecode(Regex.Replace(M.Groups(2).Value, "<[^>]+>", "")).Trim(), Nothing)
    End Function

    ' The rows of the table with the given id, as lists of cell texts.
    Public Function Rows(id As String) As List(Of List(Of String))
        ' A missing table gives an empty list; only td cells are read, so a header row made of th
        ' cells becomes an empty list.
        Dim Table As Match = Regex.Match(Html, "<table\b[^>]*\sid=""" & id & """[^>]*>(.*?)</table>", RegexOptions.Singleline)
        Dim Result As New List(Of List(Of String))
        For Each Tr As Match In Regex.Matches(Table.Groups(1).Value, "<tr\b[^>]*>(.*?)</tr>", RegexOptions.Singleline)
            Result.Add(Regex.Matches(Tr.Groups(1).Value, "<td\b[^>]*>(.*?)</td>", RegexOptions.Singleline).Cast(Of Match).Select(Function(c) WebUtility.HtmlDecode(Regex.Replace(c.Groups(1).Value, "<[^>]+>", "")).Trim()).ToList())
        Next
        Return Result
    End Function
End Class
