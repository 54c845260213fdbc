Imports System.Reflection
Imports System.Security.Cryptography

Public Class LauncherTests
    ''' <summary>
    ''' Deleted before each test, so every start begins with no saved login.
    ''' </summary>
    Private Shared ReadOnly SettingsFile As String = Path.Combine(LauncherRun.Home, "StoreLauncher", "settings.xml")
    Private Shared ReadOnly BrowserLog As String = Environment.GetEnvironmentVariable("BROWSER_LOG")
    Private Shared ReadOnly ReceivedLog As String = Path.Combine(LauncherRun.Store, "received.log")
    Private Shared ReadOnly AuthFile As String = LauncherRun.ClientFolder & "login/authenticated.txt"
    Private Shared ReadOnly LaunchLog As String = LauncherRun.ClientFolder & "login/launcher.log"
    Private Shared ReadOnly MotorcadeArgs As String = LauncherRun.ClientFolder & "bin/Motorcade.args.txt"

    ''' <summary>
    ''' xUnit builds a new instance per test, so this resets the shared state each time. It removes
    ''' the saved login and the auth file, and restores the info file that the update test
    ''' overwrites.
    ''' </summary>
    Public Sub New()
        File.Delete(SettingsFile)
        File.Delete(AuthFile)
        File.Copy(AppDomain.CurrentDomain.BaseDirectory & "../../../../stubs/StoreServer/launcherinfo.dat", Path.Combine(LauncherRun.Store, "launcherinfo.dat"), True)
    End Sub

    <Fact>
    Public Sub Start_OpensTheLoginWindowWithItsVersionAndImages()
        Using run As New LauncherRun()
            ' The title ends with the assembly version.
            Assert.Equal("Motorcade - Secure Login : " & GetType(Launcher).Assembly.GetName().Version.ToString(), run.Form.Text)
            Assert.True(run.Form.Visible)
            Assert.NotNull(run.Form.PictureBox1.Image)
            Assert.NotNull(run.Form.pbWait.Image)
            Assert.NotNull(run.Form.Icon)
        End Using
    End Sub

    <Fact>
    Public Sub SavedLogin_WhatTheFormHeldOnCloseFillsTheNextStart()
        Using run As New LauncherRun()
            Assert.True(File.Exists(SettingsFile))
            run.Form.txtUsername.Text = "alice42"
            run.Form.txtPassword.Text = "Secret42"
            run.Form.chkAgree.Checked = True
        End Using
        Assert.DoesNotContain("Secret42", File.ReadAllText(SettingsFile))
        Using run As New LauncherRun()
            Assert.Equal("alice42", run.Form.txtUsername.Text)
            Assert.Equal("Secret42", run.Form.txtPassword.Text)
            Assert.True(run.Form.chkAgree.Checked)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateCheck_AnOlderVersionShowsTheLinkAndItsLaunchUrlTakesTheLogin()
        Using run As New LauncherRun()
            Assert.True(run.Form.lblUpdateMsg.Visible)
            Dim opened = LauncherRun.Lines(BrowserLog).Length
            LauncherRun.ClickLink(run.Form.lblUpdateMsg)
            Assert.True(run.Pump(Function() LauncherRun.Lines(BrowserLog).Length > opened))
            Assert.Equal("https://www.store-portal.example/portal/downloads/launcher", LauncherRun.Lines(BrowserLog).Last())
            run.Login("alice42", "Secret42")
            Assert.StartsWith("url=https://dev-login.launchhost.example/roadparts/login/LoginExternal.jsp ", LauncherRun.Lines(ReceivedLog).Last())
        End Using
        ' Here v7 equals the launcher's version, as the v= field checked in the token test shows.
        ' With both URLs empty, the link stays hidden and the login falls back to the default
        ' host.
        File.WriteAllText(Path.Combine(LauncherRun.Store, "launcherinfo.dat"), "lversion=v7" & vbCrLf & "lreleasedate=2026-12-01" & vbCrLf & "lupdateurl=" & vbCrLf & "llaunchurl=" & vbCrLf)
        Using run As New LauncherRun()
            Assert.False(run.Form.lblUpdateMsg.Visible)
            run.Login("alice42", "Secret42")
            Assert.StartsWith("url=https://www.roadparts.example/roadparts/login/LoginExternal.jsp ", LauncherRun.Lines(ReceivedLog).Last())
        End Using
    End Sub

    <Fact>
    Public Sub Agreement_EnablesAndColoursLoginAndTheLinksOpenTheirPages()
        Using run As New LauncherRun()
            run.Form.txtUsername.Text = "alice42"
            run.Form.txtPassword.Text = "Secret42"
            Assert.False(run.Form.btnLogin.Enabled)
            run.Form.chkAgree.Checked = True
            Assert.True(run.Form.btnLogin.Enabled)
            Assert.Equal(Drawing.Color.FromArgb(17, 58, 138), run.Form.btnLogin.BackColor)
            run.Form.chkAgree.Checked = False
            Assert.False(run.Form.btnLogin.Enabled)
            Assert.Equal(Drawing.Color.Gainsboro, run.Form.btnLogin.BackColor)

            Dim opened = LauncherRun.Lines(BrowserLog).Length
            LauncherRun.ClickLink(run.Form.lblAgreeLink)
            Assert.True(run.Pump(Function() LauncherRun.Lines(BrowserLog).Length > opened))
            ' OnClick is invoked through reflection because a PictureBox has no PerformClick.
            GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(run.Form.PictureBox1, {EventArgs.Empty})
            Assert.True(run.Pump(Function() LauncherRun.Lines(BrowserLog).Length > opened + 1))
            Assert.Equal({"https://www.store-portal.example/portal/pages/?id=User-Agreement", "https://www.store-portal.example/portal/"},
                         LauncherRun.Lines(BrowserLog).Skip(opened))
        End Using
    End Sub

    <Fact>
    Public Sub LoginChecks_EachBadInputSaysWhyAndSendsNothing()
        Dim cases = {
            ({"", "Secret42"}, "Please enter a username"),
            ({"   ", "Secret42"}, "Please enter a username"),
            ({"alice42alice42alice42", "Secret42"}, "Username must be less than 20 characters"),
            ({"alice 42", "Secret42"}, "Please enter an alphanumeric username only"),
            ({"alice42", ""}, "Please enter a password"),
            ({"alice42", "   "}, "Please enter a password"),
            ({"alice42", "Secret42Secret42Secret42"}, "Password must be less than 20 characters")}
        Dim received = LauncherRun.Lines(ReceivedLog).Length
        Using run As New LauncherRun()
            For Each c In cases
                run.Messages.Clear()
                run.Login(c.Item1(0), c.Item1(1))
                Assert.Equal({c.Item2}, run.Messages)
            Next
        End Using
        Assert.Equal(received, LauncherRun.Lines(ReceivedLog).Length)
    End Sub

    <Fact>
    Public Sub StoreLogin_AKnownUserOpensThePortalWithTheStoresToken()
        Using run As New LauncherRun()
            run.Login("alice42", "Secret42")
            Assert.Empty(run.Messages)
            Dim request = LauncherRun.Lines(ReceivedLog).Last()
            Dim token = request.Substring(request.IndexOf("reply=") + 6)
            Assert.StartsWith("LOGIN_", token)
            Assert.True(run.Pump(Function() LauncherRun.Lines(BrowserLog).LastOrDefault() = "https://www.store-portal.example/portal/login/LoginExternal.jsp?ltoken=" & token))
            Assert.Equal("alice42", Global.StoreLauncher.My.MySettings.Default.loginUsername)
            Assert.Equal(token, Global.StoreLauncher.My.MySettings.Default.loginUserKey)
            ' The request names the launcher's version and carries the SHA-1 of the store login URL's length.
            Dim init = String.Concat(SHA1.Create().ComputeHash(Text.Encoding.ASCII.GetBytes("63")).Select(Function(b) b.ToString("x2")))
            Assert.Contains(" u=alice42 ", request)
            Assert.Contains(" v=v7 LauncherInit=" & init & " ", request)
            ' The serial key is expected as 40 lowercase hex digits.
            Assert.Matches(" s=[0-9a-f]{40} ", request)
        End Using
    End Sub

    <Fact>
    Public Sub StoreLogin_AWrongPasswordOrNoServerGivesTheErrorAndOpensNothing()
        Dim opened = LauncherRun.Lines(BrowserLog).Length
        Using run As New LauncherRun()
            run.Login("alice42", "Wrong42")
            Assert.Equal({"Communication Error: Unable to fetch Login Token"}, run.Messages)
            Assert.EndsWith(" reply=DENIED", LauncherRun.Lines(ReceivedLog).Last())
        End Using
        Dim proxy = Net.WebRequest.DefaultWebProxy
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:9")
        Try
            Using run As New LauncherRun()
                run.Login("alice42", "Secret42")
                Assert.Equal({"Communication Error: Unable to fetch Login Token"}, run.Messages)
            End Using
        Finally
            Net.WebRequest.DefaultWebProxy = proxy
        End Try
        Assert.Equal(opened, LauncherRun.Lines(BrowserLog).Length)
    End Sub

    <Fact>
    Public Sub AuthenticatedLaunch_StartsMotorcadeWithTheSavedUserAndToken()
        Directory.CreateDirectory(Path.GetDirectoryName(AuthFile))
        File.WriteAllText(AuthFile, "status=authenticated login='alice42'" & vbCrLf)
        File.Delete(MotorcadeArgs)
        Global.StoreLauncher.My.MySettings.Default.loginUsername = "alice42"
        Global.StoreLauncher.My.MySettings.Default.loginUserKey = "LOGIN_ABC123"
        Try
            Using run As New LauncherRun()
                Assert.True(run.Pump(Function() run.Form.IsDisposed AndAlso LauncherRun.Lines(MotorcadeArgs).Length = 6))
                Assert.Equal({"Motorcade is now launching"}, run.Messages)
            End Using
            Assert.Equal({"-authtoken", "LOGIN_ABC123", "-authuserid", "alice42", "-authstatus", "alice42'"}, LauncherRun.Lines(MotorcadeArgs))
            Assert.Matches(" Logging in alice42 at ", LauncherRun.Lines(LaunchLog).Last())
        Finally
            File.Delete(AuthFile)
        End Try
    End Sub

    <Fact>
    Public Sub UnauthenticatedStart_LogsTheAlertAndLaunchesNothing()
        File.Delete(MotorcadeArgs)
        Using run As New LauncherRun()
            Assert.EndsWith(" banditry alert hacking login desk with expired token.", LauncherRun.Lines(LaunchLog).Last())
            Assert.True(run.Form.Visible)
            Assert.Empty(run.Messages)
        End Using
        Assert.False(File.Exists(MotorcadeArgs))
    End Sub

    <Fact>
    Public Sub QuoteArg_KeepsEachValueWholeForTheClient()
        Dim quoteArg = GetType(Launcher).GetMethod("quoteArg", BindingFlags.NonPublic Or BindingFlags.Static)
        Assert.Equal("""""", quoteArg.Invoke(Nothing, {Nothing}))
        Assert.Equal("""alice42""", quoteArg.Invoke(Nothing, {"alice42"}))
        Assert.Equal("""a\""b""", quoteArg.Invoke(Nothing, {"a""b"}))
        Assert.Equal("""a\\\""b""", quoteArg.Invoke(Nothing, {"a\""b"}))
        Assert.Equal("""C:\dir\\""", quoteArg.Invoke(Nothing, {"C:\dir\"}))
    End Sub
End Class
