' Starts the site with start.sh, as a user does, and stops it by its process id.
Public Class Site
    Implements IDisposable

    ''' <summary>
    ''' Four levels up from the test binaries is the folder that holds start.sh and src/web.config,
    ''' which the constructor and SetDialogOptions both resolve against Root.
    ''' </summary>
    Public ReadOnly Root As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
    Public ReadOnly Server As Process
    Public Address As String

    Public Sub New()
        ' Standard output is redirected so the start-up line with the address can be read, and
        ' UseShellExecute must be False for redirection to work.
        Server = Process.Start(New ProcessStartInfo("bash", "start.sh") With {
            .WorkingDirectory = Root, .UseShellExecute = False, .RedirectStandardOutput = True})
        Dim ready As New Threading.ManualResetEventSlim
        AddHandler Server.OutputDataReceived,
            Sub(sender, e)
                If e.Data IsNot Nothing AndAlso e.Data.Contains("http://") Then
                    Address = e.Data.Substring(e.Data.IndexOf("http://"))
                    ready.Set()
                End If
            End Sub
        ' Reading starts only after the handler is attached so no line is missed, and the
        ' constructor throws if no address appears within five minutes.
        Server.BeginOutputReadLine()
        If Not ready.Wait(TimeSpan.FromMinutes(5)) Then Throw New Exception("The site did not start.")
    End Sub

    ''' <summary>
    ''' Writes both options straight into the database the site reads, using the connection string
    ''' from src/web.config. The UPDATE has no WHERE clause, so every SystemSettings row changes.
    ''' </summary>
    Public Sub SetDialogOptions(title As String, logoFileName As String)
        Dim config = XDocument.Load(IO.Path.Combine(Root, "src/web.config"))
        Using connection As New NpgsqlConnection(config.<configuration>.<connectionStrings>.<add>.@connectionString)
            connection.Open()
            Using command As New NpgsqlCommand("UPDATE SystemSettings SET DialogTitle = @title, DialogLogoFileName = @logo", connection)
                command.Parameters.AddWithValue("title", title)
                command.Parameters.AddWithValue("logo", logoFileName)
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Signals the bash process by id with kill, waits for kill itself to finish, then waits
        ' for the server process to exit.
        Process.Start("kill", Server.Id.ToString()).WaitForExit()
        Server.WaitForExit()
    End Sub

End Class

Public Class PopupTests
    Implements IClassFixture(Of Site)

    Private ReadOnly site As Site
    ''' <summary>
    ''' The cookie container carries the session cookie from the GET into the later POST, as a
    ''' browser would.
    ''' </summary>
    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New Net.CookieContainer})

    Public Sub New(site As Site)
        Me.site = site
    End Sub

    ''' <summary>
    ''' Any status outside 2xx throws here, so each test fails at the request rather than at a
    ''' parse.
    ''' </summary>
    Private Function Open() As HttpResponseMessage
        Dim response = client.GetAsync(site.Address).Result
        response.EnsureSuccessStatusCode()
        Return response
    End Function

    Private Shared Function Body(response As HttpResponseMessage) As String
        Return response.Content.ReadAsStringAsync().Result
    End Function

    Private Shared Function Label(html As String, number As Integer) As String
        ' A missing span gives an empty string, because a failed match's group value is empty.
        Return Regex.Match(html, "<span id=""BrandingLabel" & number & """>([^<]*)</span>").Groups(1).Value
    End Function

    Private Shared Function LogoSource(html As String) As String
        Return Regex.Match(html, "<img src=""([^""]*)"" id=""Logo""").Groups(1).Value
    End Function

    ''' <summary>
    ''' True only when a Set-Cookie header for ASP.NET_SessionId has an expires date already past,
    ''' which removes the session cookie. With no Set-Cookie header it is false.
    ''' </summary>
    Private Shared Function SessionCookieExpired(response As HttpResponseMessage) As Boolean
        Dim cookies As IEnumerable(Of String) = Nothing
        If Not response.Headers.TryGetValues("Set-Cookie", cookies) Then Return False
        Return cookies.Any(
            Function(cookie)
                Dim expires = Regex.Match(cookie, "^ASP\.NET_SessionId=[^;]*;.*expires=([^;]+)")
                Return expires.Success AndAlso DateTime.Parse(expires.Groups(1).Value) < DateTime.Now
            End Function)
    End Function

    <Fact>
    Public Sub OpeningShowsTheBrandingAndSignsOut()
        ' Options are set first because every test in the class shares the one Site and its
        ' database.
        site.SetDialogOptions("Acme Vault", "acme.png")
        Dim response = Open()
        Dim html = Body(response)
        For number = 1 To 3
            Assert.Equal("Acme Vault", Label(html, number))
        Next
        Assert.Equal("/images/logos/acme.png", LogoSource(html))
        Assert.True(SessionCookieExpired(response))
    End Sub

    <Fact>
    Public Sub EmptyOptionsGiveTheFallbackNameAndTheDefaultLogo()
        ' Empty options must still give the same non-empty name in all three labels and the
        ' default logo.
        site.SetDialogOptions("", "")
        Dim html = Body(Open())
        Assert.NotEqual("", Label(html, 1))
        Assert.Equal(Label(html, 1), Label(html, 2))
        Assert.Equal(Label(html, 1), Label(html, 3))
        Assert.Equal("/images/logos/default.png", LogoSource(html))
    End Sub

    <Fact>
    Public Sub LogBackInRegistersTheStartupScript()
        ' Every hidden input, such as view state, is gathered by name for the postback. The
        ' pattern matches only attributes in the order type, name, id, value.
        Dim form = Regex.Matches(Body(Open()), "<input type=""hidden"" name=""(\w+)"" id=""\w+"" value=""([^""]*)""").
            Cast(Of Match).ToDictionary(Function(field) field.Groups(1).Value, Function(field) field.Groups(2).Value)
        ' Naming LoginButton as the event target makes ASP.NET raise that control's postback
        ' handler.
        form("__EVENTTARGET") = "LoginButton"
        Dim response = client.PostAsync(site.Address, New FormUrlEncodedContent(form)).Result
        response.EnsureSuccessStatusCode()
        Assert.Contains("LogBackIn();", Body(response))
        Assert.False(SessionCookieExpired(response))
    End Sub

End Class
