' Starts the site with start.sh on a port of its own, with the users and passwords that the tests use; stops it after.
Public Class Site
    Implements IDisposable

    Public Const Address = "http://127.0.0.1:18080/"
    ''' <summary>
    ''' Goes four folders up from the test binaries to reach the folder that holds start.sh and src.
    ''' </summary>
    Shared ReadOnly Root As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    ''' <summary>
    ''' The server process starts when the fixture is constructed, before the wait loop in New
    ''' begins.
    ''' </summary>
    ReadOnly Server As Process = Process.Start(New ProcessStartInfo("bash", "start.sh 18080") With {.WorkingDirectory = Root, .UseShellExecute = False})

    Public Sub New()
        Dim Started = Stopwatch.StartNew()
        Do
            Try
                ' While the server is starting, failed requests surface from .Result as
                ' AggregateException and are retried each second. After 300 seconds the server is
                ' stopped and a TimeoutException is thrown.
                If New Browser().Open("SignIn.aspx").Contains("User ID") Then Exit Do
            Catch NotYet As AggregateException
            End Try
            If Started.Elapsed.TotalSeconds > 300 Then Dispose() : Throw New TimeoutException("The site did not start.")
            Threading.Thread.Sleep(1000)
        Loop
        ' INSERT OR REPLACE lets this setup run again on each start. The VALUES are positional, so
        ' they depend on each table's column order. test.nokey has an empty API key.
        Sql("INSERT OR REPLACE INTO Users VALUES ('test.user', 'Test', 'User', 1, 'TestKey'), ('test.nokey', 'No', 'Key', 1, '');" &
            "INSERT OR REPLACE INTO PasswordLists VALUES (901, '\Tests\Allowed', 1), (902, '\Tests\Not allowed', 1), (903, '\Tests\Other site', 2);" &
            "INSERT OR REPLACE INTO PasswordListUsers VALUES (901, 'test.user'), (903, 'test.user');" &
            "INSERT OR REPLACE INTO Passwords VALUES (901, 901, 'SQL login', 'sa', '', 'Secret1', ''), (902, 901, 'AD login', 'dbadmin', '', 'Secret2', 'CORP'), (903, 902, 'Not offered', 'sa', '', 'x', ''), (904, 903, 'Not offered', 'sa', '', 'x', '');")
    End Sub

    ' Runs SQL on the site's database with sqlite3, and returns what it prints.
    Public Shared Function Sql(Text As String) As String
        ' The database file path is sqlite3's argument, and the SQL goes in on standard input.
        Using Tool = Process.Start(New ProcessStartInfo("sqlite3", IO.Path.Combine(Root, "src", "App_Data", "Data.db")) With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
            Tool.StandardInput.Write(Text)
            ' Closing standard input lets sqlite3 finish, so ReadToEnd can return. Trim removes
            ' the trailing newline from the printed output.
            Tool.StandardInput.Close()
            Return Tool.StandardOutput.ReadToEnd().Trim()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Sends kill to the bash process started in the field, then waits until that process has
        ' exited.
        Process.Start("kill", Server.Id.ToString()).WaitForExit()
        Server.WaitForExit()
    End Sub

End Class

' A browser's requests: cookies, redirects, and the form's own fields on postback.
Public Class Browser
    ''' <summary>
    ''' The cookie container keeps SignIn's session cookie for every later request, and the handler
    ''' follows redirects.
    ''' </summary>
    ReadOnly Client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer}) With {.BaseAddress = New Uri(Site.Address)}
    Public Page As String, Url As Uri

    Public Function Open(Path As String) As String
        Return Read(Client.GetAsync(Path).Result)
    End Function

    ' Posts the form back for Target's event, with Fields (name, value, ...) over the form's own inputs.
    Public Function PostBack(Target As String, ParamArray Fields() As String) As String
        Dim Form As New Dictionary(Of String, String)
        ' Inputs from the last page are sent back, including ASP.NET's hidden fields. The regexes
        ' only read double-quoted name and value attributes.
        For Each Input As Match In Regex.Matches(Page, "<input [^>]*>")
            Dim Name = Regex.Match(Input.Value, "name=""([^""]*)""").Groups(1).Value
            If Name <> "" Then Form(Name) = WebUtility.HtmlDecode(Regex.Match(Input.Value, "value=""([^""]*)""").Groups(1).Value)
        Next
        Form("__EVENTTARGET") = Target
        ' Fields are name, value pairs that overwrite any value read from the page.
        For i = 0 To Fields.Length - 1 Step 2
            Form(Fields(i)) = Fields(i + 1)
        Next
        Return Read(Client.PostAsync(Url, New FormUrlEncodedContent(Form)).Result)
    End Function

    Function Read(Response As HttpResponseMessage) As String
        ' After redirects this holds the final address, which PostBack then posts to.
        Url = Response.RequestMessage.RequestUri
        Page = Response.Content.ReadAsStringAsync().Result
        Return Page
    End Function

End Class
