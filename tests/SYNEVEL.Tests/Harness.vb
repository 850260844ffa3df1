' Test helper: runs the program's own main window, the default instance My.Forms.Form1 that
' PingClass and the dialogs use, on one UI thread, answers the modal windows it opens and gives each
' test a fresh copy of the stand-in computers in data/.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Harness
    Public Main As Form1
    ''' <summary>Texts of the message boxes shown, "caption: text".</summary>
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>Answers for the next message boxes, in order; OK when empty.</summary>
    Public ReadOnly Replies As New Queue(Of DialogResult)
    ''' <summary>Handles the next modal window that is not a message box; Cancel when Nothing.</summary>
    Public OnDialog As Action(Of Form)
    Public CallsLog As String
    Private uiThread As Threading.Thread
    Private ReadOnly shown As New Threading.ManualResetEvent(False)
    Private ReadOnly here As String = Path.GetDirectoryName(GetType(Harness).Assembly.Location)

    ''' <summary>
    ''' Starts the window once, then clears it and lays out fresh stand-in computers for a test.
    ''' </summary>
    Public Sub Reset()
        Dim data As String = Path.Combine(Path.GetTempPath(), "synevel-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(data)
        For Each f As String In Directory.GetFiles(Path.Combine(here, "data"), "*.txt")
            File.Copy(f, Path.Combine(data, Path.GetFileName(f)))
            Directory.CreateDirectory("/" & Path.GetFileNameWithoutExtension(f) & "/c$/windows/system32")
        Next
        Environment.SetEnvironmentVariable("SYNEVEL_STANDINS", data)
        CallsLog = Path.Combine(data, "calls.log")
        Environment.SetEnvironmentVariable("SYNEVEL_CALLS", CallsLog)
        If uiThread Is Nothing Then StartWindow()
        Messages.Clear()
        Replies.Clear()
        OnDialog = Nothing
        Ui(Sub()
               If Main.ConnectionExists Then Main.ClearBoxes()
               Main.AltUserCheckBox.Checked = False
               Main.altusername_TextBox.Text = ""
               Main.SettingAltPass.Text = ""
           End Sub)
    End Sub

    ''' <summary>
    ''' The stand-in programs (laid out by tests/run.sh) go on PATH and become the working folder,
    ''' as the start command does.
    ''' </summary>
    Private Sub StartWindow()
        Dim programs As String = Path.Combine(here, "programs")
        Environment.SetEnvironmentVariable("PATH", programs & ":" & Environment.GetEnvironmentVariable("PATH"))
        Environment.CurrentDirectory = programs
        uiThread = New Threading.Thread(AddressOf UiLoop)
        uiThread.SetApartmentState(Threading.ApartmentState.STA)
        uiThread.IsBackground = True
        uiThread.Start()
        If Not shown.WaitOne(120000) OrElse startFailure IsNot Nothing Then Throw New Exception("the main window did not open", startFailure)
    End Sub

    Private startFailure As Exception

    Private Sub UiLoop()
        Try
            Main = SYNEVEL.My.MyProject.Forms.Form1
            Dim watcher As New Timer With {.Interval = 100}
            AddHandler watcher.Tick, AddressOf AnswerDialogs
            watcher.Start()
            AddHandler Main.Shown, Sub() shown.Set()
            Application.Run(Main)
        Catch ex As Exception
            startFailure = ex
            shown.Set()
        End Try
    End Sub

    Private Sub AnswerDialogs(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If f Is Main OrElse Not f.Modal OrElse Not f.Visible Then Continue For
            Dim textField = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            If textField IsNot Nothing Then
                Messages.Add(f.Text & ": " & CStr(textField.GetValue(f)))
                f.DialogResult = If(Replies.Count > 0, Replies.Dequeue(), DialogResult.OK)
            ElseIf OnDialog IsNot Nothing Then
                Dim handler As Action(Of Form) = OnDialog
                OnDialog = Nothing
                handler(f)
            Else
                f.DialogResult = DialogResult.Cancel
            End If
        Next
    End Sub

    Public Sub Ui(ByVal action As Action)
        Main.Invoke(action)
    End Sub

    Public Function Ui(Of T)(ByVal getter As Func(Of T)) As T
        Return CType(Main.Invoke(getter), T)
    End Function

    ''' <summary>
    ''' Raises a control's event the way Windows Forms does, through its protected On... method.
    ''' </summary>
    Public Sub Raise(ByVal c As Control, ByVal method As String, Optional ByVal e As EventArgs = Nothing)
        If e Is Nothing Then e = EventArgs.Empty
        Ui(Sub() c.GetType().GetMethod(method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {e.GetType()}, Nothing).Invoke(c, {e}))
    End Sub

    ''' <summary>A control the window keeps in a private field.</summary>
    Public Function Find(Of T As Control)(ByVal name As String) As T
        Return Ui(Function() CType(Main.Controls.Find(name, True)(0), T))
    End Function

    Public Sub WaitUntil(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 30)
        Dim until As Date = Now.AddSeconds(seconds)
        While Not Ui(condition)
            If Now > until Then Throw New TimeoutException("condition not met in " & seconds & " s")
            Threading.Thread.Sleep(100)
        End While
    End Sub

    Public Sub Connect(Optional ByVal computer As String = "localhost")
        Ui(Sub()
               Main.computername.Text = computer
               Main.GO_Button.PerformClick()
           End Sub)
    End Sub

    ''' <summary>The calls the stand-in programs recorded, "name arguments" each.</summary>
    Public Function Calls() As String()
        If Not File.Exists(CallsLog) Then Return New String() {}
        Return File.ReadAllLines(CallsLog).Select(Function(l) String.Join(" ", l.Split(ControlChars.Tab).Skip(1))).ToArray()
    End Function
End Module
