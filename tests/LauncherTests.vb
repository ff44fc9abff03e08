Public Class LauncherTests
    Implements IClassFixture(Of Site)

    Const Launcher = "ManualLaunchSQL.aspx?HostID={0}&HostName=sql01&RemoteConnectionPortNumber=1433"
    ''' <summary>
    ''' The database survives between runs, and Launch expects the audit query to print exactly one
    ''' row. A random host ID gives each launch its own row.
    ''' </summary>
    Shared ReadOnly Hosts As New Random

    Shared Function SignedIn(UserID As String, HostID As Integer) As Browser
        Dim Browser As New Browser
        Browser.Open("SignIn.aspx?UserID=" & UserID)
        Browser.Open(String.Format(Launcher, HostID))
        Return Browser
    End Function

    ' XORs the link's hexadecimal part back with the key.
    Shared Function Decode(Hex As String, Key As String) As String
        ' Two hex digits make one byte. AscW uses the key's characters as byte values, which
        ' equals their UTF-8 bytes for the ASCII keys used here.
        Dim Bytes(Hex.Length \ 2 - 1) As Byte
        For i = 0 To Bytes.Length - 1
            Bytes(i) = Convert.ToByte(Hex.Substring(i * 2, 2), 16) Xor AscW(Key(i Mod Key.Length))
        Next
        Return Text.Encoding.UTF8.GetString(Bytes)
    End Function

    ' Launches as test.user to a host of its own; checks the link of openConnection and the one audit row.
    Shared Sub Launch(Arguments As String, Credentials As String, ParamArray Fields() As String)
        Dim HostID = Hosts.Next()
        Dim Page = SignedIn("test.user", HostID).PostBack("LaunchButton", Fields)
        ' Part 0 is the connection text XORed with the user's API key, part 1 is the user ID XORed
        ' with "9119", and part 2 is the URL-encoded base address. The split on ':' works because
        ' the encoded address contains no ':'.
        Dim Link = Regex.Match(Page, "openConnection\('psrsl://([^']*)'").Groups(1).Value.Split(":"c)
        ' The expected text is SQL, host name and port, then an empty field, then Arguments.
        Assert.Equal("SQL~sql01~1433~~" & Arguments, Decode(Link(0), "TestKey"))
        Assert.Equal("test.user", Decode(Link(1), "9119"))
        Assert.Equal(Site.Address, Uri.UnescapeDataString(Link(2)))
        Assert.Equal("Test User (test.user) initiated a Remote Session connection to Host 'sql01' " & Credentials, Site.Sql("SELECT Description FROM AuditingHosts WHERE HostID = " & HostID))
    End Sub

    <Fact>
    Public Sub OpenNamesTheHostAndOffersOnlyTheUsersPasswordsOfTheSite()
        Dim Page = SignedIn("test.user", 1).Page
        Assert.Contains("Host <strong>'sql01'</strong>", Page)
        ' Of the lists that test.user is assigned, only 901 is on site 1. List 903 belongs to site
        ' 2 and list 902 is not assigned, so neither "Not offered" row may appear.
        Assert.Contains("value=""\Tests\Allowed\SQL login (sa) "" data-value=""901"" data-keys=""{&quot;PasswordListID&quot;:901}""", Page)
        Assert.Contains("\Tests\Allowed\AD login (dbadmin)", Page)
        Assert.DoesNotContain("Not offered", Page)
    End Sub

    <Fact>
    Public Sub OpenWithoutApiKeyDisablesLaunch()
        Dim Page = SignedIn("test.nokey", 1).Page
        Assert.Contains("you need to go to your Preferences page and create an API Key", Page)
        Assert.DoesNotContain("id=""UserName""", Page)
        Assert.Matches("class=""[^""]*stLink2_Disabled""[^>]*>Launch", Page)
    End Sub

    <Fact>
    Public Sub OpenSignedOutGoesToSignIn()
        Dim Browser As New Browser
        Browser.Open(String.Format(Launcher, 1))
        Assert.Equal("/SignIn.aspx?ReturnUrl=%2fManualLaunchSQL.aspx", Browser.Url.PathAndQuery)
    End Sub

    <Fact>
    Public Sub LaunchWithoutCredentialsUsesSingleSignOn()
        Launch("SQL Server~~~", "using currently logged in Active Directory account credentials.")
        ' A user name typed without a password still leads to single sign-on.
        Launch("SQL Server~~~", "using currently logged in Active Directory account credentials.", "UserName", "sa")
    End Sub

    <Fact>
    Public Sub LaunchWithTypedCredentials()
        Launch("SQL Server~~sa~pw", "using the manual credentials of 'sa'.", "UserName", "sa", "Password", "pw")
        Launch("Active Directory~~CORP\bob~pw", "using the manual credentials of 'CORP\bob'.", "UserName", "CORP\bob", "Password", "pw")
    End Sub

    <Fact>
    Public Sub LaunchWithStoredCredential()
        Launch("SQL Server~~sa~Secret1", "using the manual credentials of 'sa'.", "PasswordListID", "901", "PasswordID", "901")
        ' Password 902 stores the domain CORP, so its user name is prefixed with "CORP\".
        Launch("Active Directory~~CORP\dbadmin~Secret2", "using the manual credentials of 'CORP\dbadmin'.", "PasswordListID", "901", "PasswordID", "902")
    End Sub

End Class
