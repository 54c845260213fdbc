Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Shows the login form on the test's thread as the program does, pumps its messages, and answers
' each message box with OK, keeping its text. The stand-ins run around the tests
' (stubs/with-stand-ins.sh): STORELAUNCHER_HOME names their folder.
Friend Class LauncherRun
    Implements IDisposable

    Shared Sub New()
        ' The program's folder ends in a separator, and the launcher joins its client paths to it;
        ' Mono leaves the separator off the test domain's base, so it is put back here.
        Dim setup = CType(GetType(AppDomain).GetProperty("SetupInformationNoCopy", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(AppDomain.CurrentDomain), AppDomainSetup)
        If Not setup.ApplicationBase.EndsWith("/") Then setup.ApplicationBase &= "/"
        ClientFolder = AppDomain.CurrentDomain.BaseDirectory & "motorcade/"
        ' A control used from another thread than its own throws, as under a debugger on Windows.
        Control.CheckForIllegalCrossThreadCalls = True
    End Sub

    Public Shared ReadOnly Home As String = Environment.GetEnvironmentVariable("STORELAUNCHER_HOME")
    Public Shared ReadOnly Store As String = Path.Combine(Home, "store")
    Public Shared ReadOnly ClientFolder As String

    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Form As Launcher
    Private ReadOnly answered As New HashSet(Of Form)
    Private WithEvents answerer As New System.Windows.Forms.Timer With {.Interval = 50}

    Public Sub New()
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        answerer.Start()
        Form = New Launcher()
        Form.Show()
        Pump(Function() False, 1)
    End Sub

    ' Pumps messages until done() holds or the time runs out; tells whether done() holds.
    Public Function Pump(done As Func(Of Boolean), Optional seconds As Double = 30) As Boolean
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        While Not done() AndAlso DateTime.Now < deadline
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        Return done()
    End Function

    Public Sub Login(username As String, password As String)
        Form.txtUsername.Text = username
        Form.txtPassword.Text = password
        Form.chkAgree.Checked = True
        Form.btnLogin.PerformClick()
        Pump(Function() Not Form.StoreLoginWorker.IsBusy AndAlso Not Form.pbWait.Visible)
    End Sub

    Public Shared Sub ClickLink(link As LinkLabel)
        GetType(LinkLabel).GetMethod("OnLinkClicked", BindingFlags.NonPublic Or BindingFlags.Instance).
            Invoke(link, {New LinkLabelLinkClickedEventArgs(link.Links(0))})
    End Sub

    Public Shared Function Lines(file As String) As String()
        Return If(IO.File.Exists(file), IO.File.ReadAllLines(file), New String() {})
    End Function

    Private Sub answerer_Tick(sender As Object, e As EventArgs) Handles answerer.Tick
        For Each box In Application.OpenForms.OfType(Of Form)().ToList()
            If box.GetType().Name = "MessageBoxForm" AndAlso box.Visible AndAlso answered.Add(box) Then
                SyncLock Messages
                    Messages.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                End SyncLock
                box.BeginInvoke(New MethodInvoker(Sub() box.DialogResult = DialogResult.OK))
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Form.IsDisposed Then Form.Close()
        answerer.Dispose()
    End Sub
End Class
