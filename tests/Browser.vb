' Drives the started site over HTTP as a browser does: pages, form posts, and the UpdatePanel's partial postbacks.
Public Class Browser
    ''' <summary>
    ''' A single client with a cookie container keeps the session cookie, so a sign-in carries over
    ''' to later requests. Relative URLs resolve against /PP/: "Login.aspx" gives /PP/Login.aspx,
    ''' and "../Radiology/…" gives /Radiology/….
    ''' </summary>
    Private ReadOnly _http As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer}) With
        {.BaseAddress = New Uri("http://127.0.0.1:8080/PP/")}
    ''' <summary>
    ''' Holds the last page loaded, or after a partial postback only the updated panel's markup.
    ''' </summary>
    Public Html As String
    ''' <summary>
    ''' These are the form values the next post sends, rebuilt after each page or partial postback.
    ''' </summary>
    Public Fields As Dictionary(Of String, String)

    ' Signed in as the user, on the page.
    Public Shared Function SignedIn(userName As String) As Browser
        Dim portal As New Browser
        ' Every user in the test data signs in with "secret".
        portal.SignIn(userName, "secret")
        Return portal
    End Function

    Public Function SignIn(userName As String, password As String) As Uri
        ' The page is fetched first so that its hidden fields (view state and the like) go back
        ' with the post.
        Open("Login.aspx")
        Fields("txtUserName") = userName
        Fields("txtPassword") = password
        ' Submit buttons are left out by FormFields, so the pressed button is added by hand for
        ' the server to raise its click.
        Fields("btnLogin") = "Sign In"
        ' The client follows redirects, so the Uri returned is where the post ended:
        ' RadResultView.aspx on success, Login.aspx on failure.
        Return Load(_http.PostAsync("Login.aspx", New FormUrlEncodedContent(Fields)).Result)
    End Function

    Public Function Open(url As String) As Uri
        Return Load(_http.GetAsync(url).Result)
    End Function

    Private Function Load(response As HttpResponseMessage) As Uri
        Html = response.Content.ReadAsStringAsync.Result
        Fields = FormFields(Html)
        Return response.RequestMessage.RequestUri
    End Function

    ' A partial postback from the control; answers the scripts that it registers.
    Public Function PostBack(target As String) As String
        ' The form is copied because Fields is cleared below and rebuilt from the response.
        Dim form As New Dictionary(Of String, String)(Fields)
        ' This tells the ScriptManager which panel and which control caused the partial postback.
        form("ScriptManager1") = "UpdatePanel1|" & target
        form("__EVENTTARGET") = target
        form("__ASYNCPOST") = "true"
        Dim request As New HttpRequestMessage(HttpMethod.Post, "RadResultView.aspx") With {.Content = New FormUrlEncodedContent(form)}
        ' This header makes the server answer in the delta format that the loop below parses.
        request.Headers.Add("X-MicrosoftAjax", "Delta=true")
        Dim delta = _http.SendAsync(request).Result.Content.ReadAsStringAsync.Result
        Dim scripts = "", i = 0
        Fields.Clear()
        While i < delta.Length ' length|type|id|content|
            ' Splitting into at most 4 parts keeps any pipes inside the content in the last part.
            Dim parts = delta.Substring(i).Split("|"c, 4)
            ' Content is cut by the length field, not at the next pipe.
            Dim content = parts(3).Substring(0, CInt(parts(0)))
            Select Case parts(1)
                ' Html becomes just the panel's markup, and the panel's inputs refill Fields;
                ' fields outside the panel come back only as hiddenField records.
                Case "updatePanel"
                    Html = content
                    For Each field In FormFields(content)
                        Fields(field.Key) = field.Value
                    Next
                Case "hiddenField"
                    Fields(parts(2)) = content
                Case "scriptStartupBlock"
                    scripts &= content
            End Select
            ' The step is the three header fields, the content and 4 pipes. For example,
            ' "5|hiddenField|__VIEWSTATE|abcde|" is 1+11+11+5+4 = 32 characters.
            i += parts(0).Length + parts(1).Length + parts(2).Length + content.Length + 4
        End While
        ' Scripts from all the startup blocks are joined in the order they arrived.
        Return scripts
    End Function

    ' What the browser posts of the form: its inputs, checked boxes and the selected options.
    Private Shared Function FormFields(page As String) As Dictionary(Of String, String)
        Dim fields As New Dictionary(Of String, String)
        For Each tag As Match In Regex.Matches(page, "<input\b[^>]*>")
            ' Only double-quoted attributes are read; values are HTML-decoded.
            Dim attrs = Regex.Matches(tag.Value, "([\w-]+)=""([^""]*)""").ToDictionary(Function(m) m.Groups(1).Value, Function(m) WebUtility.HtmlDecode(m.Groups(2).Value))
            ' An input with no type counts as text, as in a browser.
            Dim type = If(attrs.ContainsKey("type"), attrs("type"), "text")
            ' Buttons and submits are skipped, and so are unchecked checkboxes.
            If attrs.ContainsKey("name") AndAlso type <> "button" AndAlso type <> "submit" AndAlso (type <> "checkbox" OrElse attrs.ContainsKey("checked")) Then
                ' A checked box without a value posts "on"; any other input without a value posts
                ' "". A repeated name keeps the last value.
                fields(attrs("name")) = If(attrs.ContainsKey("value"), attrs("value"), If(type = "checkbox", "on", ""))
            End If
        Next
        ' Singleline lets options span lines, and the lazy match stops at the first closing tag.
        For Each list As Match In Regex.Matches(page, "<select\b[^>]*name=""([^""]+)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            ' Options match only when a selected attribute, if present, comes directly before
            ' value.
            Dim options = Regex.Matches(list.Groups(2).Value, "<option( selected=""selected"")? value=""([^""]*)""")
            ' The selected option wins, otherwise the first one; a list with no options posts
            ' nothing.
            Dim selected = If(options.FirstOrDefault(Function(o) o.Groups(1).Success), options.FirstOrDefault)
            If selected IsNot Nothing Then fields(list.Groups(1).Value) = WebUtility.HtmlDecode(selected.Groups(2).Value)
        Next
        Return fields
    End Function
End Class
