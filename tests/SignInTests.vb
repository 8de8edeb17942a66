' The jobs through the running site (./start.sh dotnet test tests): each test writes its own HR person,
' department mapping and portal key into the stand-ins' files in run/.
Public Class SignInTests
    ''' <summary>
    ''' Four levels up from the test output folder, as in tests/bin/Debug/&lt;framework&gt;, is the
    ''' repository root that holds run/ and src/.
    ''' </summary>
    Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../.."))
    ''' <summary>
    ''' Redirects are not followed, so the 302 to Default.aspx can be asserted; the cookie container
    ''' carries the session, so the later Default.aspx request is signed in.
    ''' </summary>
    ReadOnly Site As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .CookieContainer = New CookieContainer}) With
        {.BaseAddress = New Uri("http://127.0.0.1:8080/")}
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own Id, and its rows and
    ''' keys cannot collide with another test's.
    ''' </summary>
    ReadOnly Id As String = Guid.NewGuid().ToString("N").Substring(0, 8)

    Shared Function Db(name As String, sql As String) As String
        Using cn As New SqliteConnection("Data Source=" & Path.Combine(Root, "run", name & ".db")), cm = cn.CreateCommand()
            cn.Open()
            cm.CommandText = sql
            ' Appending "" turns no row (Nothing) or a NULL into "".
            Return cm.ExecuteScalar() & ""
        End Using
    End Function

    ' An HR person "p<Id>" in HR department "h<Id>" with a portal key "k<Id>"; mapped to budget unit "u<Id>" when asked
    Sub Person(Optional mapped As Boolean = True)
        Db("HR", $"Insert Into view_photomember Values ('p{Id}@agency.example', 'h{Id}', 'Name {Id}')")
        ' The 42 in the mapping is the group that a newly created user receives; see the PK_grpNo
        ' check in the first sign-in test.
        If mapped Then Db("tmAct", $"Insert Into codExchangeDepCode Values ('h{Id}', 'u{Id}', 42); Insert Into basDep Values ('u{Id}', 'Unit {Id}')")
        Key()
    End Sub

    Sub Key()
        ' The portal splits the line at its first space and answers with Base64 of "p<Id>|ID<Id>":
        ' the alias, then the user ID.
        File.AppendAllText(Path.Combine(Root, "run", "keys.txt"), $"k{Id} p{Id}|ID{Id}" & vbLf)
    End Sub

    Sub BudgetUser(depCode As String)
        ' The key is the largest PK_usrNo plus one; no user ID or password is set.
        Db("tmAct", $"Insert Into sysBaseUser (PK_usrNo, usrAlias, usrName, depCode) Select Max(PK_usrNo) + 1, 'p{Id}', 'Name {Id}', '{depCode}' From sysBaseUser")
    End Sub

    Function SignIn(key As String) As HttpResponseMessage
        Return Site.GetAsync("AutoLogin.aspx?ssokey=" & key).Result
    End Function

    Sub AssertSignedIn()
        Dim response = SignIn("k" & Id)
        Assert.Equal(HttpStatusCode.Found, response.StatusCode)
        Assert.EndsWith("Default.aspx", response.Headers.Location.ToString())
        ' The page shows the user's name and the name of the unit from basDep, which proves the
        ' department was joined.
        Assert.Contains($"Name {Id} (Unit {Id})", Site.GetStringAsync("Default.aspx").Result)
    End Sub

    <Fact>
    Sub ExistingUserWithoutTeamSignsIn()
        Person()
        BudgetUser("u" & Id)
        AssertSignedIn()
        Assert.Equal("1", Db("tmAct", $"Select Count(*) From sysBaseUser Where usrAlias='p{Id}'"))
    End Sub

    <Fact>
    Sub FirstSignInCreatesUserWithDepartmentAndDefaultGroup()
        Person()
        AssertSignedIn()
        ' payKind 2, usrLevel 9 and group 42 are what a first sign-in must store for a mapped
        ' department.
        Assert.Equal($"ID{Id}|u{Id}|2|9|42", Db("tmAct", "Select u.usrUserID || '|' || u.depCode || '|' || u.payKind || '|' || u.usrLevel || '|' || p.PK_grpNo" &
                                             $" From sysBaseUser u Join sysUserPower p On p.PK_usrNo=u.PK_usrNo Where u.usrAlias='p{Id}'"))
        Assert.NotEqual($"ID{Id}", Db("tmAct", $"Select usrPwd From sysBaseUser Where usrAlias='p{Id}'"))
    End Sub

    <Fact>
    Sub ChangedHrDepartmentMovesUser()
        Person()
        BudgetUser("old")
        AssertSignedIn()
        Assert.Equal("u" & Id, Db("tmAct", $"Select depCode From sysBaseUser Where usrAlias='p{Id}'"))
    End Sub

    <Theory>
    <InlineData("unknown key", "無此帳號和密碼")>
    <InlineData("no HR record", "本帳號無法找到人事基本資料")>
    <InlineData("unmapped department", "在預算控管系統設定檔內，找不到 h")>
    Sub RefusalIsShownAndLogged(refusal As String, message As String)
        ' An unknown key writes nothing; "no HR record" writes only the portal key; "unmapped
        ' department" writes the HR person and the key but no mapping.
        If refusal = "unmapped department" Then Person(False)
        If refusal = "no HR record" Then Key()
        Dim log = Path.Combine(Root, "src", "SQL.txt")
        ' The log's length before the request, so that only what this sign-in appends is searched.
        Dim before = If(File.Exists(log), File.ReadAllText(log).Length, 0)
        Dim response = SignIn("k" & Id)
        ' A refusal answers 200 with an alert script instead of a redirect.
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.Contains("alert('" & message, response.Content.ReadAsStringAsync().Result)
        Assert.Contains("ssokey=k" & Id, File.ReadAllText(log).Substring(before))
        Assert.Equal("0", Db("tmAct", $"Select Count(*) From sysBaseUser Where usrAlias='p{Id}'"))
    End Sub
End Class
