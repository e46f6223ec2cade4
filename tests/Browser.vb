''' <summary>
''' Drives the started site over HTTP as a browser would: cookies kept, and each postback carries the form's
''' fields as the last page gave them (hidden view state and event validation, inputs, chosen options).
''' </summary>
Public Class Browser
    Public Const Site As String = "http://127.0.0.1:8080"
    Private ReadOnly client As New Http.HttpClient(New Http.HttpClientHandler With {.CookieContainer = New CookieContainer})
    Public Property Page As String = ""
    Public Property Url As String = ""

    Public Function [Get](ByVal path As String) As String
        Return Load(client.GetAsync(Site & path).Result)
    End Function

    Public Function SignIn(ByVal userID As String) As String
        ' SignIn loads add.aspx first so that Post has that page's form, hidden view state and
        ' validation fields to send back; only UserID is changed from what the page gave.
        [Get]("/add.aspx")
        Return Post(New Dictionary(Of String, String) From {{"UserID", userID}})
    End Function

    ''' <summary>Posts the page's form with the given fields changed; eventTarget is what __doPostBack names.</summary>
    Public Function Post(ByVal changes As Dictionary(Of String, String), Optional ByVal eventTarget As String = "") As String
        Dim fields As New Dictionary(Of String, String)
        ' A radio is skipped unless it is checked, so only the chosen member of each group is
        ' posted. Submit and image inputs are left out because a browser sends only the button
        ' that was clicked, which Click adds.
        For Each input As Match In Regex.Matches(Page, "<input [^>]*>")
            Dim type As String = Attribute(input.Value, "type")
            If type = "radio" And Not input.Value.Contains("checked=") Then Continue For
            If type <> "image" And type <> "submit" Then fields(Attribute(input.Value, "name")) = Attribute(input.Value, "value")
        Next
        For Each list As Match In Regex.Matches(Page, "<select name=""([^""]+)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            ' The posted value is the one on the option marked selected, as the page rendered it.
            fields(list.Groups(1).Value) = Attribute(Regex.Match(list.Groups(2).Value, "<option [^>]*selected[^>]*>").Value, "value")
        Next
        For Each text As Match In Regex.Matches(Page, "<textarea [^>]*name=""([^""]+)""[^>]*>(.*?)</textarea>", RegexOptions.Singleline)
            ' HTML drops a newline right after the opening textarea tag, so leading CR and LF are
            ' trimmed to post the text as a browser would.
            fields(text.Groups(1).Value) = WebUtility.HtmlDecode(text.Groups(2).Value).TrimStart(ChrW(13), ChrW(10))
        Next
        ' __EVENTTARGET is only set when the page has that hidden field. Left at its empty
        ' default, the post is an ordinary submit rather than a named control's event.
        If fields.ContainsKey("__EVENTTARGET") Then fields("__EVENTTARGET") = eventTarget
        ' Changes are applied last, so they override any field read from the page and can add
        ' fields the page lacks.
        For Each change In changes
            fields(change.Key) = change.Value
        Next
        ' The action is HTML-decoded because attributes encode ampersands as &amp;. It is then
        ' resolved against the current Url, so relative actions post to the right place.
        Dim action As String = WebUtility.HtmlDecode(Attribute(Regex.Match(Page, "<form [^>]*>").Value, "action"))
        Return Load(client.PostAsync(New Uri(New Uri(Url), action), New Http.FormUrlEncodedContent(fields)).Result)
    End Function

    ''' <summary>Clicks an image button such as CheckPasswordButton.</summary>
    Public Function Click(ByVal imageButton As String, ByVal changes As Dictionary(Of String, String)) As String
        ' The site only sees an image button as clicked when its name.x and name.y coordinates
        ' arrive. Any values do; 5,5 stands for a click inside it.
        changes(imageButton & ".x") = "5"
        changes(imageButton & ".y") = "5"
        Return Post(changes)
    End Function

    Private Function Load(ByVal response As Http.HttpResponseMessage) As String
        ' The request message HttpClient reports is the last one sent, so after a redirect Url is
        ' the page that was finally reached. Post resolves relative actions against it.
        Url = response.RequestMessage.RequestUri.ToString
        Page = response.Content.ReadAsStringAsync().Result
        Return Page
    End Function

    Public Shared Function Attribute(ByVal tag As String, ByVal name As String) As String
        ' The leading \s stops a longer attribute ending in the same name from matching. For
        ' example, Attribute("<input type=""hidden"" value=""a&amp;b"">", "value") gives "a&b",
        ' and a missing attribute gives an empty string.
        Return WebUtility.HtmlDecode(Regex.Match(tag, "\s" & name & "=""([^""]*)""").Groups(1).Value)
    End Function

    ''' <summary>The options of a select, as value=text.</summary>
    Public Function Options(ByVal name As String) As List(Of String)
        Dim list As String = Regex.Match(Page, "<select name=""" & name & """.*?</select>", RegexOptions.Singleline).Value
        ' For example, <option value="3">Red &amp; Blue</option> becomes "3=Red & Blue".
        Return Regex.Matches(list, "<option [^>]*value=""([^""]*)""[^>]*>\s*(.*?)\s*</option>", RegexOptions.Singleline).Select(Function(m) m.Groups(1).Value & "=" & WebUtility.HtmlDecode(m.Groups(2).Value)).ToList()
    End Function

    ''' <summary>
    ''' The flags end in --user-data-dir= so that InChromium can append a fresh temporary directory,
    ''' giving each run its own empty profile.
    ''' </summary>
    Public Const ChromiumFlags As String = "--headless --no-sandbox --disable-gpu --disable-quic --no-first-run --disable-background-networking " &
        "--disable-component-update --disable-sync --user-data-dir="

    ''' <summary>
    ''' Opens the path in headless Chromium and, once the loaded page holds the element, runs the script in it;
    ''' a second later returns what the expression gives there, as JSON.
    ''' </summary>
    Public Shared Function InChromium(ByVal path As String, ByVal element As String, ByVal script As String, ByVal expression As String) As String
        Using chromium As Diagnostics.Process = Diagnostics.Process.Start("chromium", ChromiumFlags & IO.Directory.CreateTempSubdirectory().FullName &
                " --remote-debugging-port=9222 " & Site & path), socket As New WebSockets.ClientWebSocket
            Try
                Dim target As String = ""
                ' This polls the DevTools list for up to 30 seconds while Chromium starts. A
                ' failed request counts as an empty list. A missing page yields Nothing, which VB
                ' compares equal to "", so polling continues.
                For i As Integer = 1 To 30
                    Threading.Thread.Sleep(1000)
                    Dim pages = Text.Json.JsonDocument.Parse(New Http.HttpClient().GetStringAsync("http://127.0.0.1:9222/json/list").ContinueWith(Function(t) If(t.IsFaulted, "[]", t.Result)).Result)
                    target = pages.RootElement.EnumerateArray().Where(Function(p) p.GetProperty("type").GetString() = "page").Select(Function(p) p.GetProperty("webSocketDebuggerUrl").GetString()).FirstOrDefault()
                    If target <> "" Then Exit For
                Next
                socket.ConnectAsync(New Uri(target), Nothing).Wait()
                Dim id As Integer = 0
                ' Each call takes the next id and skips replies until one carries that id. It
                ' returns result.result as JSON text, e.g. {"type":"boolean","value":true}, which
                ' is why the readiness check looks for "true".
                Dim evaluate = Function(code As String) As String
                                   id += 1
                                   Dim request = Text.Json.JsonSerializer.SerializeToUtf8Bytes(New With {.id = id, .method = "Runtime.evaluate", .params = New With {.expression = code, .returnByValue = True}})
                                   socket.SendAsync(request, WebSockets.WebSocketMessageType.Text, True, Nothing).Wait()
                                   Dim buffer(65535) As Byte
                                   Do
                                       Dim received = socket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), Nothing).Result
                                       Dim reply = Text.Json.JsonDocument.Parse(New ReadOnlyMemory(Of Byte)(buffer, 0, received.Count)).RootElement
                                       If reply.GetProperty("id").GetInt32() = id Then Return reply.GetProperty("result").GetProperty("result").ToString()
                                   Loop
                               End Function
                For i As Integer = 1 To 30
                    If evaluate("document.readyState == 'complete' && !!document.getElementById('" & element & "')").Contains("true") Then Exit For
                    Threading.Thread.Sleep(1000)
                Next
                evaluate(script)
                ' The script's own result is discarded. The one-second pause lets whatever it set
                ' off settle before the expression is read.
                Threading.Thread.Sleep(1000)
                Return evaluate(expression)
            Finally
                ' This runs in Finally, so the whole process tree is killed even when a step
                ' throws, and the next call can take debugging port 9222 again.
                chromium.Kill(True)
            End Try
        End Using
    End Function

    ''' <summary>Runs SQL with its values as parameters @p0, @p1... on the site's database, and returns the rows.</summary>
    Public Shared Function Sql(ByVal statement As String, ByVal ParamArray values As Object()) As List(Of Object())
        Using conn As New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & Environment.GetEnvironmentVariable("SITE_DATABASE"))
            conn.Open()
            Dim cmd As Microsoft.Data.Sqlite.SqliteCommand = conn.CreateCommand()
            cmd.CommandText = statement
            For i As Integer = 0 To values.Length - 1
                ' The index of each value gives its name, so values(0) binds to @p0, values(1) to
                ' @p1, and so on.
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim rows As New List(Of Object())
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    Dim row(reader.FieldCount - 1) As Object
                    ' GetValues fills the row in column order.
                    reader.GetValues(row)
                    rows.Add(row)
                End While
            End Using
            Return rows
        End Using
    End Function
End Class
