''' <summary>The jobs of add.aspx, through the started site (bash start.sh dotnet test tests).</summary>
Public Class AddPageTests
    ''' <summary>
    ''' The shared constructor grants this role to 'tester' only, so any other signed-in ID, such as
    ''' "norole", has no row in SecurityAdmins.
    ''' </summary>
    Private Const Role As String = "PS Privileged Account Credentials"
    ''' <summary>
    ''' xUnit makes a new class instance for each test, so each test starts with its own browser and
    ''' sign-in state.
    ''' </summary>
    Private ReadOnly browser As New Browser

    ''' <summary>
    ''' Runs once, before the first test. The delete before the insert keeps 'tester' at one role
    ''' row on every run, and INSERT OR REPLACE with the fixed 9001-9003 keys overwrites rows left
    ''' by earlier runs instead of failing on duplicate keys. Of the three Passwords rows, 9002
    ''' shares 9001's user and 9003 has another user, so the reset-enabled listing can show it
    ''' excludes both.
    ''' </summary>
    Shared Sub New()
        Browser.Sql("DELETE FROM SecurityAdmins WHERE UserID = 'tester'; INSERT INTO SecurityAdmins VALUES ('tester', @p0);" &
            "INSERT OR REPLACE INTO SiteLocations VALUES (9001, 'Test Site');" &
            "INSERT OR REPLACE INTO ADDomains VALUES (9001, 'LOCAL', 'localhost', 'DC=localhost');" &
            "INSERT OR REPLACE INTO Passwords VALUES (9001, '\Tests', 'Reset Enabled', 'tests\linked', 'linked', '', 1)," &
            "(9002, '\Tests', 'Not Reset Enabled', 'tests\linked', 'unlinked', '', 0), (9003, '\Tests', 'Other User', 'tests\other', 'other', '', 1);", Role)
    End Sub

    ''' <summary>
    ''' Takes name/value pairs: ("A", "1", "B", "2") gives A=1 and B=2. An odd count throws on
    ''' pairs(i + 1), and a repeated name keeps its last value.
    ''' </summary>
    Private Function Fields(ParamArray pairs As String()) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        For i As Integer = 0 To pairs.Length - 1 Step 2
            result(pairs(i)) = pairs(i + 1)
        Next
        Return result
    End Function

    <Fact>
    Public Sub SigningInOpensThePageWithItsListsAndFieldsOfBothTabs()
        browser.Get("/add.aspx")
        ' HttpUtility.UrlEncode writes lower-case escapes, so "/add.aspx" arrives as %2fadd.aspx.
        Assert.Contains("/logon.aspx?ReturnUrl=%2fadd.aspx", browser.Url)
        ' Posting the logon form with only UserID stores it in the session, and the redirect to
        ' ReturnUrl lands back on add.aspx.
        Dim page As String = browser.Post(Fields("UserID", "tester"))
        Assert.EndsWith("/add.aspx", browser.Url)
        Assert.Matches("<option value=""0"" selected=""selected"">\s*Internal", page)
        Assert.Contains("9001=Test Site", browser.Options("Sites"))
        Assert.Equal("=- Select Account Type -", browser.Options("AccountTypes")(0))
        Assert.Contains("1=Active Directory", browser.Options("AccountTypes"))
        Assert.Equal({"0=-- Not Required --"}, browser.Options("PasswordsComboBox"))
        For Each field As String In {"Description", "UserName", "Password", "ConfirmPassword", "PassPhrase", "ConfirmPassPhrase", "PrivateKey", "KeyType", "SaveButton", "CancelButton"}
            Assert.Contains("id=""" & field & """", page)
        Next
        ' The second tab's view is rendered hidden because the multi page sets display:none on
        ' every page view except the one at SelectedIndex.
        Assert.Contains("<div id=""PublicKeyPage"" style=""display:none;"">", page)
    End Sub

    <Fact>
    Public Sub UserWithoutTheRoleLandsOnTheErrorPage()
        browser.SignIn("norole")
        Assert.EndsWith("/error/nonsecurityadmin.aspx", browser.Url)
    End Sub

    <Fact>
    Public Sub ChangingUserNameListsOnlyResetEnabledPasswordsOfThatUser()
        browser.SignIn("tester")
        ' The name is upper case but must still find the row seeded as tests\linked. Row 9002
        ' (resets off) and row 9003 (another user) must stay out.
        browser.Post(Fields("UserName", "TESTS\linked"), "UserName")
        Assert.Equal({"0=-- Not Required --", "9001=\Tests\tests\linked (Reset Enabled -> linked)"}, browser.Options("PasswordsComboBox"))
    End Sub

    <Fact>
    Public Sub SaveStoresEveryFieldOfBothTabsAndOpensDefault()
        browser.SignIn("tester")
        browser.Post(Fields("UserName", "tests\linked"), "UserName")
        ' A fresh GUID makes the description unique, so Single() finds this run's row even when
        ' earlier runs left rows in the same database.
        Dim description As String = "Saved " & Guid.NewGuid().ToString
        browser.Post(Fields("Description", description, "Password", "Secret1", "ConfirmPassword", "Secret1", "AccountTypes", "1", "Sites", "9001",
            "PasswordsComboBox", "9001", "KeyType", "Putty", "PassPhrase", "phrase", "ConfirmPassPhrase", "phrase", "PrivateKey", "KEY"), "SaveButton")
        Assert.EndsWith("/default.aspx", browser.Url)
        Dim row As Object() = Browser.Sql("SELECT UserName, Password, AccountTypeID, PasswordID, KeyType, PassPhrase, PrivateKey, SiteID FROM PrivilegedAccounts WHERE Description = @p0", description).Single()
        ' SQLite integers come back as Long, and Assert.Equal compares the arrays element by
        ' element, including type, so 1L is needed where 1 would fail.
        Assert.Equal(New Object() {"tests\linked", "Secret1", 1L, 9001L, "Putty", "phrase", "KEY", 9001L}, row)
    End Sub

    <Fact>
    Public Sub SaveWithNeitherPasswordNorPassPhraseAlertsAndStoresNothing()
        browser.SignIn("tester")
        Dim description As String = "Refused " & Guid.NewGuid().ToString
        browser.Post(Fields("Description", description, "UserName", "tests\linked", "PrivateKey", "KEY"), "SaveButton")
        ' The stub's RadAjaxManager.Alert emits exactly this alert('...'); startup script, so the
        ' page's own wording is checked here.
        Assert.Contains("alert('You must either being specifying a Password or PassPhrase value.');", browser.Page)
        Assert.Empty(Browser.Sql("SELECT * FROM PrivilegedAccounts WHERE Description = @p0", description))
    End Sub

    <Fact>
    Public Sub PassiveNodeSettingDisablesSave()
        ' web.config lies one folder above the database's folder. ASP.NET restarts the site when
        ' web.config changes, and the sleeps give it time to come back. The session copies
        ' PassiveNode only when it is absent, so the change is seen by a session started after it.
        Dim config As String = IO.Path.Combine(IO.Path.GetDirectoryName(Environment.GetEnvironmentVariable("SITE_DATABASE")), "..", "web.config")
        Dim original As String = IO.File.ReadAllText(config)
        IO.File.WriteAllText(config, original.Replace("key=""PassiveNode"" value=""False""", "key=""PassiveNode"" value=""True"""))
        Try
            Threading.Thread.Sleep(3000)
            Assert.Contains("<a id=""SaveButton"" class=""aspNetDisabled stLink2_Disabled"">", browser.SignIn("tester"))
        Finally
            ' The config is restored in Finally so later tests run with PassiveNode False even if
            ' the assertion fails.
            IO.File.WriteAllText(config, original)
            Threading.Thread.Sleep(3000)
        End Try
    End Sub

    <Fact>
    Public Sub CancelOpensDefault()
        browser.SignIn("tester")
        Assert.Contains("href=""add.aspx""", browser.Post(Fields(), "CancelButton"))
        Assert.EndsWith("/default.aspx", browser.Url)
    End Sub

    <Fact>
    Public Sub CheckButtonShowsOnlyForActiveDirectoryOnTheInternalSite()
        browser.SignIn("tester")
        ' Each postback keeps the earlier choice, because the combo boxes save their items in view
        ' state. Traced: type 1 with site 0 shows the button, site 9001 hides it, site 0 shows it
        ' again, and type 2 hides it.
        Assert.Contains("id=""CheckPasswordButton""", browser.Post(Fields("AccountTypes", "1"), "AccountTypes"))
        Assert.DoesNotContain("id=""CheckPasswordButton""", browser.Post(Fields("Sites", "9001"), "Sites"))
        Assert.Contains("id=""CheckPasswordButton""", browser.Post(Fields("Sites", "0"), "Sites"))
        Assert.DoesNotContain("id=""CheckPasswordButton""", browser.Post(Fields("AccountTypes", "2"), "AccountTypes"))
    End Sub

    <Fact>
    Public Sub FailingAccountTypeQueryStillShowsThePromptAndLeavesADebugRecord()
        ' Renaming the table makes the account type query fail inside the page. Finally renames it
        ' back even if SignIn throws, so other tests keep the table.
        Dim before As Long = Browser.Sql("SELECT COUNT(*) FROM DebugInfo")(0)(0)
        Browser.Sql("ALTER TABLE AccountTypes RENAME TO AccountTypesAway")
        Try
            browser.SignIn("tester")
        Finally
            Browser.Sql("ALTER TABLE AccountTypesAway RENAME TO AccountTypes")
        End Try
        Assert.Equal({"=- Select Account Type -"}, browser.Options("AccountTypes"))
        Assert.Equal(before + 1, Browser.Sql("SELECT COUNT(*) FROM DebugInfo")(0)(0))
        Assert.Equal(New Object() {"General Error", "Error"}, Browser.Sql("SELECT Category, Level FROM DebugInfo ORDER BY DebugID DESC LIMIT 1").Single())
    End Sub

    <Fact>
    Public Sub PageLoadsInChromiumWithNoMissingFileOrScriptError()
        ' --dump-dom prints the loaded DOM to stdout. The logon URL signs in by query string,
        ' since context.Request("UserID") also searches the query string.
        Dim info As New Diagnostics.ProcessStartInfo("chromium", Browser.ChromiumFlags & IO.Directory.CreateTempSubdirectory().FullName &
            " --enable-logging=stderr --v=0 --dump-dom " & Browser.Site & "/logon.aspx?UserID=tester&ReturnUrl=/add.aspx") With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        Using chromium As Diagnostics.Process = Diagnostics.Process.Start(info)
            ' Reading stderr asynchronously before draining stdout keeps either full pipe from
            ' blocking chromium.
            Dim errors As Threading.Tasks.Task(Of String) = chromium.StandardError.ReadToEndAsync()
            Assert.Contains("Add Privileged Account Details", chromium.StandardOutput.ReadToEnd())
            chromium.WaitForExit()
            Assert.DoesNotContain("Uncaught", errors.Result)
        End Using
        browser.SignIn("tester")
        ' The class [^"#j] skips empty, fragment-only and javascript: links. Each remaining link
        ' is HTML-decoded (&amp; in a query string, for example), resolved against the page URL
        ' and fetched.
        For Each link As Match In Regex.Matches(browser.Page, "(?:src|href)=""([^""#j][^""]*)""")
            Dim response = New Http.HttpClient().GetAsync(New Uri(New Uri(browser.Url), WebUtility.HtmlDecode(link.Groups(1).Value))).Result
            Assert.True(response.IsSuccessStatusCode, link.Value)
        Next
    End Sub

    <Fact>
    Public Sub SaveWithEmptyDescriptionOrUnmatchedPasswordShowsTheSummaryAndPostsNothing()
        ' alert is replaced so that messages collect in window.alerts. 'tests\\linked' is a
        ' JavaScript escape that fills in one backslash. The field is filled, so only the
        ' description and password-match validators should fire.
        Dim alerts As String = Browser.InChromium("/logon.aspx?UserID=tester&ReturnUrl=/add.aspx", "SaveButton",
            "window.alerts = ''; window.alert = function (m) { window.alerts += m; }; document.getElementById('UserName').value = 'tests\\linked';" &
            "document.getElementById('Password').value = 'a'; document.getElementById('ConfirmPassword').value = 'b'; document.getElementById('SaveButton').click();", "window.alerts")
        Assert.Contains("Description is a required field", alerts)
        Assert.Contains("The Password and Confirm Password fields must match.", alerts)
        Assert.DoesNotContain("UserName is a required field", alerts)
    End Sub

    ''' <summary>
    ''' Only LOCAL is seeded in ADDomains, so NOWHERE has no domain to look up. The UPN form
    ''' jsmith@localhost must match as well as LOCAL\jsmith.
    ''' </summary>
    <Theory>
    <InlineData("LOCAL\jsmith", "Secret1", "checkpassword_ok.png", "UserName and Password matches")>
    <InlineData("jsmith@localhost", "Secret1", "checkpassword_ok.png", "UserName and Password matches")>
    <InlineData("LOCAL\jsmith", "wrong", "checkpassword_error.png", "Domain or Account not found")>
    <InlineData("NOWHERE\jsmith", "Secret1", "checkpassword_error.png", "Domain or Account not found")>
    Public Sub CheckPasswordAsksActiveDirectory(userName As String, password As String, image As String, message As String)
        browser.SignIn("tester")
        ' Account type 1 is chosen first because the check button shows only for that type on the
        ' internal site.
        browser.Post(Fields("AccountTypes", "1"), "AccountTypes")
        browser.Click("CheckPasswordButton", Fields("UserName", userName, "Password", password))
        Assert.Contains("src=""images/" & image & """", browser.Page)
        Assert.Contains("ShowVerifyStatus('" & message, browser.Page)
    End Sub

    <Theory>
    <InlineData("", "field is blank, so account validation cannot occur.")>
    <InlineData("jsmith", "Could not determine FQDN for")>
    Public Sub CheckPasswordAlertsWhenUserNameCannotBeChecked(userName As String, message As String)
        browser.SignIn("tester")
        browser.Click("CheckPasswordButton", Fields("UserName", userName, "Password", "Secret1"))
        Assert.Contains("alert('", browser.Page)
        Assert.Contains(message, browser.Page)
        Assert.Contains("src=""images/checkpassword.png""", browser.Page)
    End Sub
End Class
