Imports System.Diagnostics, System.Net, System.IO

Partial Public Class Launcher
    Dim WithEvents provGeo As New System.Device.Location.GeoCoordinateWatcher
    Private libPath As String
    Private csArgs As String
    Private uname As String
    Dim win32 As Integer

    Private Sub setDefaultAppSettings()
        'Default current user settings to those from previous version during upgrade or new install
        If My.Settings.loginUsername = "" Then
            ' Earlier user settings are copied only for deployed installs with no saved username.
            If System.Deployment.Application.ApplicationDeployment.IsNetworkDeployed _
            AndAlso System.Deployment.Application.ApplicationDeployment.CurrentDeployment.CurrentVersion IsNot Nothing _
            AndAlso System.Deployment.Application.ApplicationDeployment.CurrentDeployment.UpdatedVersion IsNot Nothing Then
                My.Settings.Upgrade()
            End If
        End If
    End Sub

    Private Sub runMotorcade()
        ' display a message
        Dim win32 = 0
        If ((MsgBox("Motorcade is now launching", vbOKOnly, "Launching Motorcade")) = vbOK) Then
            If System.Environment.OSVersion.ToString().Contains("Windows NT 10") Then
                Dim ua_version As String = getUserAgent("11")
                If ua_version = "unset" Then
                    win32 = "11"
                ElseIf ua_version > "49" Then
                    win32 = "11"
                End If
            End If
            ' and now launch the java wedge to handle Motorcade POS directives etc.
            If win32 = "11" Then
                System.Diagnostics.Process.Start(libPath & "motorcade/bin/Motorcade.exe", csArgs)
            Else
                System.Diagnostics.Process.Start(libPath & "motorcade/bin/Motorcade.exe", csArgs)
            End If
            logProgress("Logging in " + uname + " at " + System.DateTime.Now)
            Return
        Else
            Return
        End If
    End Sub
    Private Sub Launcher_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Try
            ' No permission prompt and at most one second of waiting; failures are ignored so
            ' startup continues.
            provGeo.TryStart(False, TimeSpan.FromMilliseconds(1000))
        Catch ex As Exception
        End Try

        Me.Text += " : " & Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString 'Displays the Version in the form caption
        setDefaultAppSettings()
        uname = My.Settings.loginUsername
        Dim uIP = My.Settings.loginUserIP
        Dim uKey = My.Settings.loginUserKey
        Dim status = "Unknown"

        ' check if user is already authenticated for this login

        Dim realPath = AppDomain.CurrentDomain.BaseDirectory
        ' Every "LauncherFiles\" in the path is removed, so client paths resolve from the parent
        ' folder.
        libPath = realPath.Replace("LauncherFiles\", "")
        Dim authFile As String = libPath & "motorcade/login/authenticated.txt"
        Dim motorString As String
        If File.Exists(authFile) Then
            Dim read = New StreamReader(authFile)
            motorString = If(read.ReadLine, "")
            read.Close()
            ' Only the first line is used; with the prefix stripped, the remaining text becomes
            ' the -authstatus value.
            motorString = motorString.Replace("status=authenticated login='", "")
            status = motorString
        End If
        ' A missing file or empty status stops before any launch and before Close.
        If status = "Unknown" Or status.Equals("") Then
            ' user may be an imposter who is directly launching agenda hack that should not be logged.
            ' Since Launch only allowed via Login-JS we can safely assume we are dealing with an hacker
            logProgress("banditry alert hacking login desk with expired token.")
            Exit Sub
        End If
        csArgs = "-authtoken " & quoteArg(uKey) & " -authuserid " & quoteArg(uname) & " -authstatus " & quoteArg(status)

        ' either way now RUN (files gone)
        ' activate the environment
        ' and run Motorcade

        runMotorcade()

        Close()
    End Sub

    Private Shared Function quoteArg(value As String) As String
        ' Nothing turns into "" so every flag is still followed by a quoted value.
        If value Is Nothing Then value = ""
        ' A run of backslashes before a quote is doubled and the quote escaped, so Windows
        ' argument parsing gives back the original text: a\"b becomes a\\\"b.
        Dim escaped = System.Text.RegularExpressions.Regex.Replace(value, "(\\*)""", "$1$1\""")
        ' Trailing backslashes are doubled so they cannot escape the closing quote added next:
        ' C:\dir\ becomes "C:\dir\\".
        escaped = System.Text.RegularExpressions.Regex.Replace(escaped, "(\\+)$", "$1$1")
        Return """" & escaped & """"
    End Function

    Private Sub logProgress(message As String)
        Dim logFolder = libPath & "motorcade/login/"
        Directory.CreateDirectory(logFolder)
        File.AppendAllText(logFolder & "launcher.log", System.DateTime.Now & " " & message & vbCrLf)
    End Sub

    Private Shared Function getUserAgent(version As String) As String

        Dim value = "unset"
        Dim path1 = "SOFTWARE\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION"
        Dim path1Wow = "SOFTWARE\Wow6432Node\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION"
        Return value

    End Function
End Class
