' The Miberix.Guestbook control on its example page, Miberix/Default.aspx in the root site, started
' from a fresh layout by sites.sh on a port of its own. Its postbacks are sent as its scripts send them.
Public Class Site
    Implements IDisposable

    ''' <summary>
    ''' Dir is in the temp folder and named by Port; sites.sh gets both as PORT and SITE_DIR, and
    ''' Sql opens the database under Dir.
    ''' </summary>
    Public Const Port As Integer = 18180
    Public ReadOnly Dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "guestbook-tests-" & Port)
    Private ReadOnly Server As Process

    Public Sub New()
        ' Climbs from the test assembly's folder until one holds sites.sh. The trailing slash is
        ' trimmed first because GetDirectoryName of /r/bin/ gives /r/bin, while /r/bin gives /r.
        Dim repo As String = AppDomain.CurrentDomain.BaseDirectory
        While Not IO.File.Exists(IO.Path.Combine(repo, "sites.sh"))
            repo = IO.Path.GetDirectoryName(repo.TrimEnd("/"c))
        End While
        Dim start As New ProcessStartInfo("bash", IO.Path.Combine(repo, "sites.sh")) With {.UseShellExecute = False}
        start.EnvironmentVariables("PORT") = Port.ToString()
        start.EnvironmentVariables("SITE_DIR") = Dir
        Server = Process.Start(start)
        ' Polls up to 240 times, 500 ms apart (about two minutes), until the page holds
        ' Guestbook1. Errors while the server starts are ignored, and the loop ends quietly if the
        ' server never answers.
        For i As Integer = 1 To 240
            Try
                If Open(New HttpClient()).Contains("Guestbook1") Then Exit For
            Catch e As Exception
            End Try
            Threading.Thread.Sleep(500)
        Next
    End Sub

    ''' <summary>
    ''' Each test keeps one HttpClient per visitor, since its default handler carries the session
    ''' cookie from call to call.
    ''' </summary>
    Public Function Open(ByVal browser As HttpClient) As String
        Return browser.GetStringAsync("http://127.0.0.1:" & Port & "/Miberix/Default.aspx").Result
    End Function

    ' A postback from page: its hidden fields, then the given ones.
    Public Function Post(ByVal browser As HttpClient, ByVal page As String, ByVal ParamArray fields() As String) As String
        Dim form As New Dictionary(Of String, String)
        ' Only hidden inputs whose attributes come in the order type, name, value are taken. Their
        ' values are HTML-decoded because the page renders them encoded.
        For Each hidden As Match In Regex.Matches(page, "<input[^>]*type=""hidden""[^>]*name=""([^""]*)""[^>]*value=""([^""]*)""")
            form(hidden.Groups(1).Value) = WebUtility.HtmlDecode(hidden.Groups(2).Value)
        Next
        ' Given fields come as name, value pairs and overwrite hidden fields of the same name,
        ' such as an empty __EVENTTARGET.
        For i As Integer = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Dim body As String = String.Join("&", form.Select(Function(f) WebUtility.UrlEncode(f.Key) & "=" & WebUtility.UrlEncode(f.Value)))
        Dim content As New StringContent(body, Text.Encoding.UTF8, "application/x-www-form-urlencoded")
        Return browser.PostAsync("http://127.0.0.1:" & Port & "/Miberix/Default.aspx", content).Result.Content.ReadAsStringAsync().Result
    End Function

    Public Function Sql(ByVal query As String) As String
        Dim start As New ProcessStartInfo("sqlite3", """" & IO.Path.Combine(Dir, "root/Miberix/Database/GuestbookDB.mdb") & """ """ & query & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using sqlite As Process = Process.Start(start)
            Return sqlite.StandardOutput.ReadToEnd().Trim()
        End Using
    End Function

    Public Shared Function Topics(ByVal page As String) As List(Of String)
        Return Regex.Matches(page, "class=""PostTopic"">([^<]*)<").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToList()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Sends SIGTERM to the bash process, then waits at most ten seconds for it to exit.
        Process.Start("kill", "-TERM " & Server.Id).WaitForExit()
        Server.WaitForExit(10000)
    End Sub
End Class

''' <summary>
''' xUnit makes one Site for all tests here and disposes it after them, so the tests share one
''' database and each test's writes stay for later tests.
''' </summary>
Public Class GuestbookTests
    Implements IClassFixture(Of Site)

    Private ReadOnly Site As Site

    Public Sub New(ByVal site As Site)
        Me.Site = site
    End Sub

    Private Function AdminLogin(ByVal browser As HttpClient, ByVal password As String) As String
        ' A button click posts the button's name with its caption, here Login, next to the
        ' password field.
        Return Site.Post(browser, Site.Open(browser), "Guestbook1$ctl01$ctl00", password, "Guestbook1$ctl01$ctl01", "Login")
    End Function

    <Fact>
    Public Sub PostsAreLatestFirstTenAPageWithTheirReplies()
        Dim browser As New HttpClient()
        Dim first As String = Site.Open(browser)
        Dim posts As Integer = CInt(Site.Sql("select count(*) from Posts"))
        Assert.Equal(10, Site.Topics(first).Count)
        Assert.Equal(Site.Sql("select MessageTopic from Posts order by LastReplyTime desc limit 1"), Site.Topics(first)(0))
        Assert.Contains("Reply to the first post", first)
        Dim second As String = Site.Post(browser, first, "__EVENTTARGET", "Guestbook1$ctl13$ctl01")
        ' The second page holds what the first did not, so for 15 posts it lists 5, ending with
        ' the oldest LastReplyTime.
        Assert.Equal(posts - 10, Site.Topics(second).Count)
        Assert.Equal(Site.Sql("select MessageTopic from Posts order by LastReplyTime limit 1"), Site.Topics(second).Last())
    End Sub

    <Fact>
    Public Sub ANewPostIsSavedAndListedFirst()
        Dim browser As New HttpClient()
        Dim page As String = Site.Post(browser, Site.Open(browser), "__EVENTTARGET", "Guestbook1_SubmitPost",
            "Guestbook1_NewName", "Ann", "Guestbook1_NewEmail", "ann@example.com", "Guestbook1_NewMessageTopic", "Hello", "Guestbook1_NewMessage", "A <b>new</b> post")
        Assert.Equal("Hello", Site.Topics(page)(0))
        ' The message is stored encoded, as the next assertion shows, and is rendered without
        ' being encoded twice.
        Assert.Contains(">A &lt;b&gt;new&lt;/b&gt; post<", page)
        Assert.Equal("Ann|ann@example.com|A &lt;b&gt;new&lt;/b&gt; post", Site.Sql("select Name, Email, Message from Posts where MessageTopic = 'Hello'"))
        ' A new client has a new session, so here the post must come from the database.
        Assert.Equal("Hello", Site.Topics(Site.Open(New HttpClient()))(0))
    End Sub

    <Fact>
    Public Sub AReplyFormOpensSendsAndCancels()
        Dim browser As New HttpClient()
        Dim page As String = Site.Open(browser)
        Dim topic As String = Site.Topics(page)(1)
        Dim id As String = Site.Sql("select ID from Posts where MessageTopic = '" & topic & "'")
        ' a postback works on the data set kept in the session, not on a new read of the database
        Site.Sql("insert into Posts (Name, Email, MessageTopic, Message, MessageTime, LastReplyTime) values ('Dan', '', 'Unread', 'x', datetime('now', 'localtime'), datetime('now', 'localtime'))")
        ' ShowReply takes list position 1, where topic was read, while SendReply below takes the
        ' post's database ID.
        Dim opened As String = Site.Post(browser, page, "__EVENTTARGET", "Guestbook1_ShowReply", "__EVENTARGUMENT", "1")
        Assert.Equal(Site.Topics(page), Site.Topics(opened))
        Assert.DoesNotContain("Unread", opened)
        Assert.Contains("class='ReplyName'", opened)
        ' The Cancel result is dropped; the send is posted from opened, whose hidden state still
        ' has the reply form open.
        Assert.DoesNotContain("class='ReplyName'", Site.Post(browser, opened, "__EVENTTARGET", "Guestbook1_Cancel", "__EVENTARGUMENT", "0"))
        Dim sent As String = Site.Post(browser, opened, "__EVENTTARGET", "Guestbook1_SendReply", "__EVENTARGUMENT", id,
            "Guestbook1_ReplyName", "Bob", "Guestbook1_ReplyEmail", "bob@example.com", "Guestbook1_ReplyMessage", "Thanks")
        Assert.Equal(topic, Site.Topics(sent)(0))
        Assert.Contains("Thanks", sent)
        Assert.DoesNotContain("class='ReplyName'", sent)
        Assert.Equal("Bob|Thanks", Site.Sql("select Name, Message from Replies where ReplyTo = " & id))
    End Sub

    <Fact>
    Public Sub TheAdminDeletesAReplyAndAPostThenLogsOut()
        ' a guest's delete of a reply deletes nothing
        Dim guest As New HttpClient()
        Site.Post(guest, Site.Open(guest), "__EVENTTARGET", "Guestbook1_DeleteReply", "__EVENTARGUMENT", Site.Sql("select ID from Replies where Message = 'Reply to the first post'"))
        Assert.Equal("1", Site.Sql("select count(*) from Replies where Message = 'Reply to the first post'"))

        Dim browser As New HttpClient()
        Assert.Contains("Wrong Password!!", AdminLogin(browser, "wrong"))
        Dim page As String = AdminLogin(browser, "miberix")
        Assert.Contains("Log out", page)
        Dim post As String = Site.Sql("select ID from Posts where MessageTopic = 'Topic 1'")
        page = Site.Post(browser, page, "__EVENTTARGET", "Guestbook1_DeleteReply", "__EVENTARGUMENT", Site.Sql("select ID from Replies where Message = 'Reply to the first post'"))
        Assert.DoesNotContain("Reply to the first post", page)
        ' With the reply deleted, the post's LastReplyTime must equal its MessageTime.
        Assert.Equal(Site.Sql("select MessageTime from Posts where ID = " & post), Site.Sql("select LastReplyTime from Posts where ID = " & post))

        Dim deleted As String = Site.Topics(page)(0)
        ' Gives the first listed post a reply, so deleting the post must remove that reply too.
        page = Site.Post(browser, page, "__EVENTTARGET", "Guestbook1_SendReply", "__EVENTARGUMENT", Site.Sql("select ID from Posts where MessageTopic = '" & deleted & "'"),
            "Guestbook1_ReplyName", "Carl", "Guestbook1_ReplyEmail", "", "Guestbook1_ReplyMessage", "Gone too")
        Assert.Equal(deleted, Site.Topics(page)(0))
        ' The assertions show this button removed the first listed post and its reply.
        page = Site.Post(browser, page, "Guestbook1$ctl02$ctl03", "Delete")
        Assert.DoesNotContain(deleted, Site.Topics(page))
        Assert.Equal("0", Site.Sql("select count(*) from Posts where MessageTopic = '" & deleted & "'"))
        Assert.Equal("0", Site.Sql("select count(*) from Replies where Message = 'Gone too'"))

        ' When logged in, the name that held the password at login is posted with Log out as its
        ' value.
        page = Site.Post(browser, page, "Guestbook1$ctl01$ctl00", "Log out")
        Assert.Contains("Admin Login", page)
        Assert.DoesNotContain("Log out", page)
    End Sub
End Class
