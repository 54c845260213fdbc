Imports System.ComponentModel

Partial Public Class Launcher

    ''' <summary>
    ''' Holds the four values read from the launcher info file. A field stays empty when its line is
    ''' missing or does not carry its key, and callers treat an empty field as "change nothing".
    ''' </summary>
    Public Class MotorcadeConfig
        Public lversion As String = ""
        Public lreleasedate As String = ""
        Public lupdateurl As String = ""
        Public llaunchurl As String = ""
    End Class

    ''' <summary>
    ''' Read once in Launcher_Load and passed with every login request, so it is fixed for the life
    ''' of the form.
    ''' </summary>
    Private _serialkey As String = ""
    ''' <summary>
    ''' Written by the worker thread and read by RunWorkerCompleted on the UI thread. It is cleared
    ''' on each click and again at the start of DoWork, so a failed attempt never reopens the page
    ''' for an earlier token.
    ''' </summary>
    Private _storelogintoken As String = ""
    ''' <summary>
    ''' One helper instance serves every call here: settings, the serial key, store requests and
    ''' opening links in the browser.
    ''' </summary>
    Dim wb As New WebCodeStoreLauncher
    ''' <summary>
    ''' Becomes True only after a check that threw nothing, so CheckConfigForLauncher skips any
    ''' later fetch once a check has succeeded.
    ''' </summary>
    Dim _loginConfigChecked As Boolean = False
    ''' <summary>
    ''' Stays empty until the config supplies an update URL. lblUpdateMsg_LinkClicked then falls
    ''' back to the portal home page.
    ''' </summary>
    Dim _loginConfigUpdateURL As String = ""

    ''' <summary>
    ''' The grey pair is for the idle look and the blue/white pair for the ready look. Only
    ''' updateLoginButtonBackgroundColor chooses between them.
    ''' </summary>
    Private _loginBackColor As Color = Color.Gainsboro
    Private _loginForeColor As Color = Color.DarkGray
    Private _loginBackColorEnabled As Color = Color.FromArgb(17, 58, 138)
    Private _loginForeColorEnabled As Color = Color.White

    ''' <summary>
    ''' Restores the saved fields first. Checking chkAgree raises CheckedChanged, which enables the
    ''' login button. The config check runs last, on the UI thread, before the form is first shown.
    ''' </summary>
    Private Sub Launcher_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        lblUpdateMsg.Visible = False
        wb.InitSettingsFile()
        Dim settings As Hashtable = wb.GetSettingsData
        ' A missing Hashtable key yields Nothing, which IsNullOrEmpty treats like an empty value.
        ' A first start therefore leaves every field blank.
        If (Not String.IsNullOrEmpty(settings.Item("username"))) Then
            txtUsername.Text = CStr(settings.Item("username"))
        End If
        If (Not String.IsNullOrEmpty(settings.Item("password"))) Then
            txtPassword.Text = CStr(settings.Item("password"))
        End If
        ' Any non-empty value counts as agreed. Launcher_Closing writes either "set" or "".
        If (Not String.IsNullOrEmpty(settings.Item("agreed"))) Then
            chkAgree.Checked = True
        End If
        _storelogintoken = ""
        _serialkey = wb.GetSystemSerialKey

        CheckConfigForLauncher()
    End Sub

    ''' <summary>
    ''' The checks run in a fixed order. The first one that fails shows exactly one message, focuses
    ''' the field and returns, so nothing is sent to the store.
    ''' </summary>
    Private Sub btnLogin_Clicked(sender As Object, e As EventArgs) Handles btnLogin.Click
        _storelogintoken = ""

        ' This catches the empty box. The trimmed-length check below catches whitespace-only input
        ' such as "   ".
        If String.IsNullOrEmpty(txtUsername.Text) Then
            MessageBox.Show("Please enter a username", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtUsername.Focus()
            Return
        End If

        Dim username = txtUsername.Text.Trim()

        If username.Length = 0 Then
            MessageBox.Show("Please enter a username", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtUsername.Focus()
            Return
        End If


        ' Length is counted after trimming. Twenty characters pass and 21 fail, e.g.
        ' "alice42alice42alice42".
        If username.Length > 20 Then
            MessageBox.Show("Username must be less than 20 characters", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtUsername.Focus()
            txtUsername.SelectAll()
            Return
        End If

        ' The test runs on the trimmed name, so an inner space as in "alice 42" fails here.
        ' Leading and trailing spaces are simply dropped before sending.
        If Not wb.IsAlphaNumeric(username) Then
            MessageBox.Show("Please enter an alphanumeric username only", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtUsername.Focus()
            txtUsername.SelectAll()
            Return
        End If

        '//validate password
        If String.IsNullOrEmpty(txtPassword.Text) Then
            MessageBox.Show("Please enter a password", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtPassword.Focus()
            Return
        End If

        ' Surrounding spaces are removed before the password is sent. No character rule applies to
        ' it.
        Dim password = txtPassword.Text.Trim()

        If password.Length = 0 Then
            MessageBox.Show("Please enter a password", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtPassword.Focus()
            Return
        End If


        If password.Length > 20 Then
            MessageBox.Show("Password must be less than 20 characters", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtPassword.Focus()
            txtPassword.SelectAll()
            Return
        End If

        ' The wait image is hidden again only in RunWorkerCompleted. A click while the worker is
        ' busy starts nothing new, and the image stays up until the running login ends.
        pbWait.Visible = True
        If Not StoreLoginWorker.IsBusy Then
            ' The array order matters: DoWork reads the username from index 0 and the password
            ' from index 1.
            StoreLoginWorker.RunWorkerAsync({username, password})
        End If
    End Sub

    ''' <summary>
    ''' Runs on a pool thread and touches no control. A failure is reported as an e.Result message,
    ''' and success as a Nothing result plus a stored token. Every exception is caught here, so
    ''' RunWorkerCompleted sees the failure as text rather than in e.Error.
    ''' </summary>
    Private Sub StoreLoginWorker_DoWork(sender As Object, e As DoWorkEventArgs) Handles StoreLoginWorker.DoWork
        Try
            _storelogintoken = ""

            Dim username As String = e.Argument(0)
            Dim password As String = e.Argument(1)

            Dim stoken As String = wb.GetLoginTokenFromStore(username, password, _serialkey)
            If String.IsNullOrEmpty(stoken) Then
                e.Result = "Communication Error: Login Token not found"
                Return
            End If
            If Not stoken.Contains("LOGIN_") Then
                e.Result = "Communication Error: Unable to fetch Login Token"
                Return
            End If
            ' The token is kept only after both checks pass. The user and the token are then also
            ' put into My.Settings.
            _storelogintoken = stoken
            My.Settings.loginUsername = username
            My.Settings.loginUserKey = stoken
        Catch ex As Exception
            e.Result = "Communication Error: " & ex.Message()
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread. Any error text is shown first, and the browser opens only when DoWork
    ''' stored a token.
    ''' </summary>
    Private Sub StoreLoginWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles StoreLoginWorker.RunWorkerCompleted
        pbWait.Visible = False

        If e.Result IsNot Nothing Then
            MessageBox.Show(e.Result, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        If Not String.IsNullOrEmpty(_storelogintoken) Then
            ' The token goes into the portal's external login page as its ltoken query value.
            Dim logonurl = "https://www.store-portal.example/portal/login/LoginExternal.jsp?ltoken=" + _storelogintoken
            wb.OpenLinkInBrowser(logonurl)
        End If

    End Sub

    Private Function GetMotorcadeConfigInfo() As MotorcadeConfig
        Dim motorcadeconfig As New MotorcadeConfig
        ' The request is made outside this Try, so anything it throws is caught by
        ' CheckConfigForLauncher instead.
        Dim resp As String = WebCodeStoreLauncher.WRequest("https://launcher-config.example/launcherinfo.dat", "GET", "")
        Try
            If Not String.IsNullOrEmpty(resp) Then
                Dim lines = resp.Split(vbCrLf)
                ' A reply with fewer than four lines leaves every field empty, so the caller
                ' changes nothing.
                If lines.Length >= 4 Then
                    Dim line = ""
                    Dim i = 0

                    '//First line should be version
                    line = lines(i)
                    If line.Contains("lversion") Then
                        motorcadeconfig.lversion = line.Replace("lversion=", "").Trim()
                    End If
                    i = i + 1

                    '//Second line should be release date
                    line = lines(i)
                    If line.Contains("lreleasedate") Then
                        motorcadeconfig.lreleasedate = line.Replace("lreleasedate=", "").Trim()
                    End If
                    i = i + 1

                    line = lines(i)
                    If line.Contains("lupdateurl") Then
                        motorcadeconfig.lupdateurl = line.Replace("lupdateurl=", "").Trim()
                    End If
                    i = i + 1

                    line = lines(i)
                    If line.Contains("llaunchurl") Then
                        motorcadeconfig.llaunchurl = line.Replace("llaunchurl=", "").Trim()
                    End If
                    i = i + 1

                End If
            End If
        Catch ex As Exception
            ' After a parse failure, the fields filled so far are still returned.
            MessageBox.Show("Failed to fetch latest configuration info:" & ex.Message())
        End Try
        Return motorcadeconfig

    End Function

    ''' <summary>
    ''' Applies the config in three independent parts. It keeps the update URL, shows the update
    ''' link when the versions differ, and redirects the store login to llaunchurl when one is
    ''' given.
    ''' </summary>
    Private Sub CheckConfigForLauncher()
        If Not _loginConfigChecked Then
            Try
                Dim lc = GetMotorcadeConfigInfo()
                Dim updateurl As String = lc.lupdateurl
                If Not String.IsNullOrEmpty(updateurl) Then
                    _loginConfigUpdateURL = updateurl
                End If
                Dim lversion = lc.lversion
                If Not String.IsNullOrEmpty(lversion) Then
                    ' The test is plain inequality, ignoring case. Any other version, older or
                    ' newer, shows the link, while an empty version shows nothing.
                    If Not lversion.ToLower().Equals(WebCodeStoreLauncher.LAUNCHER_VERSION.ToLower()) Then
                        ShowUpdateLabelMessage()
                    End If
                End If

                Dim launchurl = lc.llaunchurl
                If Not String.IsNullOrEmpty(launchurl) Then
                    wb.SetLoginURLForStoreAlternate(launchurl)
                End If

                ' Reached only when nothing threw. Because Launcher_Load is the sole caller here,
                ' a failed check is not retried during this run.
                _loginConfigChecked = True
            Catch ex As Exception
                MessageBox.Show("Config exception :" + ex.Message())
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Opens the update URL from the config, or the portal home page when the config gave none.
    ''' </summary>
    Private Sub lblUpdateMsg_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lblUpdateMsg.LinkClicked
        If Not String.IsNullOrEmpty(_loginConfigUpdateURL) Then
            wb.OpenLinkInBrowser(_loginConfigUpdateURL)
        Else
            wb.OpenLinkInBrowser("https://www.store-portal.example/portal/")
        End If

    End Sub

    Public Sub ShowUpdateLabelMessage()
        lblUpdateMsg.Visible = True
    End Sub

    ''' <summary>
    ''' Saves whatever the fields hold at close, whether or not a login happened. The agreed flag is
    ''' "set" or "", matching the non-empty test in Launcher_Load.
    ''' </summary>
    Private Sub Launcher_Closing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        Dim checkagreed As String = ""
        If chkAgree.Checked = True Then
            checkagreed = "set"
        End If
        wb.SaveSettingsData(txtUsername.Text, txtPassword.Text, checkagreed)
    End Sub

    Private Sub lnklblSAA_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
    End Sub

    Private Sub PictureBox1_Click(sender As Object, e As EventArgs) Handles PictureBox1.Click
        wb.OpenLinkInBrowser("https://www.store-portal.example/portal/")
    End Sub

    ''' <summary>
    ''' This is the only place here that enables the button. The tests expect it to be disabled
    ''' until the box is checked.
    ''' </summary>
    Private Sub chkAgree_CheckedChanged(sender As Object, e As EventArgs) Handles chkAgree.CheckedChanged
        If chkAgree.Checked = True Then
            btnLogin.Enabled = True
        Else
            btnLogin.Enabled = False
        End If
        updateLoginButtonBackgroundColor()
    End Sub

    Private Sub lblAgreeLink_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lblAgreeLink.LinkClicked
        wb.OpenLinkInBrowser("https://www.store-portal.example/portal/pages/?id=User-Agreement")
    End Sub

    Private Sub txtPassword_TextChanged(sender As Object, e As EventArgs) Handles txtPassword.TextChanged
        updateLoginButtonBackgroundColor()
    End Sub

    Private Sub txtUsername_TextChanged(sender As Object, e As EventArgs) Handles txtUsername.TextChanged
        updateLoginButtonBackgroundColor()
    End Sub

    ''' <summary>
    ''' Changes colour only, never Enabled. The ready colours need both boxes non-empty, untrimmed,
    ''' and the agreement checked, so an enabled button can still look grey.
    ''' </summary>
    Private Sub updateLoginButtonBackgroundColor()
        If Not String.IsNullOrEmpty(txtUsername.Text) AndAlso Not String.IsNullOrEmpty(txtPassword.Text) Then
            If chkAgree.Checked = True Then
                btnLogin.BackColor = _loginBackColorEnabled
                btnLogin.ForeColor = _loginForeColorEnabled
            Else
                btnLogin.BackColor = _loginBackColor
                btnLogin.ForeColor = _loginForeColor
            End If
        Else
            btnLogin.BackColor = _loginBackColor
            btnLogin.ForeColor = _loginForeColor
        End If
    End Sub

End Class
