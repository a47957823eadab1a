' Runs Form1 as the program does, in a fresh working folder holding what stubs/layout.sh laid out
' in run/, and answers each message box it shows. One class, so that no two forms run at once.
Public Class Form1Tests
    Private Const IniName As String = "c:\program files\sims\sims .net\simsload.ini"
    Private Const SetupName As String = "s:\sims\setups\simsapplicationsetup.exe"
    Private Const Pulsar As String = "/Program Files/SIMS/SIMS .net/Pulsar.exe"
    Private Const SimsLoad As String = "/program files/sims/sims .net/simsload.exe"
    ''' <summary>
    ''' Each test gets a new class instance, so each run gets its own empty folder under the temp
    ''' path.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        ' Four levels up from the test binaries is the run folder whose files are copied in.
        Dim laidOut = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "run")
        Directory.CreateDirectory(Folder)
        ' Neither name starts with a slash, so under mono Path.Combine treats each one as a single
        ' file name inside Folder rather than as a drive path.
        For Each name In {IniName, SetupName}
            File.Copy(Path.Combine(laidOut, name), Path.Combine(Folder, name))
        Next
        ' Relative names such as IniName now resolve to the copies in Folder, so each test changes
        ' only its own files.
        Environment.CurrentDirectory = Folder
    End Sub

    ' Runs Form1 until it closes; gives "caption: message" for each message box, answered in turn.
    Private Function RunForm(ParamArray answers As DialogResult()) As List(Of String)
        Dim shown As New List(Of String)
        ' If a box is never answered or the form never closes, ExitThread ends Application.Run
        ' after 30 seconds, so the test fails instead of hanging.
        Dim deadline = Now.AddSeconds(30)
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    If Now > deadline Then Application.ExitThread()
                    For Each box In Application.OpenForms.Cast(Of Form)().ToArray()
                        ' A box already given a result is skipped while it closes, so it is
                        ' recorded once.
                        If box.GetType().Name = "MessageBoxForm" AndAlso box.DialogResult = DialogResult.None Then
                            ' The message text is read from the private field msgbox_text, since
                            ' the box's Text holds only the caption.
                            shown.Add(box.Text & ": " & box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
                            ' Answers are used in order, and any extra box gets OK. For example,
                            ' with RunForm(Yes) and two boxes, the first gets Yes and the second
                            ' gets OK because shown.Count is 2 and answers.Length is 1.
                            box.DialogResult = If(shown.Count <= answers.Length, answers(shown.Count - 1), DialogResult.OK)
                        End If
                    Next
                End Sub
            timer.Start()
            ' This blocks until Form1 closes. The timer ticks on this same thread, so it can close
            ' modal boxes shown from inside Form1.
            Application.Run(New Form1())
        End Using
        Return shown
    End Function

    ' What the client and upgrade loader stand-ins recorded, once they have had time to start.
    Private Function Started() As String
        Dim log = Path.Combine(Folder, "started.log")
        ' Polls for about two seconds. A test that expects nothing to start relies on the empty
        ' result after the full wait.
        For i = 1 To 20
            If File.Exists(log) Then Return File.ReadAllText(log)
            Threading.Thread.Sleep(100)
        Next
        Return ""
    End Function

    Private Sub WriteIni(contents As String)
        File.WriteAllText(Path.Combine(Folder, IniName), contents)
    End Sub

    <Fact>
    Public Sub ProgramStartsTheClientAndEnds()
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SimsUpgradeHandler.exe")
        ' The exe path is quoted so a folder with spaces stays one argument, and the working
        ' folder makes the program see the copied files.
        Using program = Process.Start(New ProcessStartInfo("mono", """" & exe & """") With {.UseShellExecute = False, .WorkingDirectory = Folder})
            Assert.True(program.WaitForExit(30000))
            Assert.Equal(0, program.ExitCode)
        End Using
        Assert.Equal("Pulsar.exe" & vbLf, Started())
    End Sub

    <Fact>
    Public Sub UpToDateStartsTheClientWithoutAsking()
        Assert.Empty(RunForm())
        Assert.Equal("Pulsar.exe" & vbLf, Started())
    End Sub

    <Fact>
    Public Sub ConfirmedUpgradeStartsTheLoaderWithTheClientPath()
        ' A local version that differs from the setup file's version leads to the upgrade prompts.
        WriteIni("SIMSApplicationSetup=7.100.0.0" & vbCrLf)
        Dim shown = RunForm(DialogResult.Yes, DialogResult.Yes)
        Assert.Equal(2, shown.Count)
        Assert.StartsWith("SIMS Upgrade Check: An upgrade is required", shown(0))
        Assert.StartsWith("SIMS Update Confirm: Are you sure", shown(1))
        Assert.Equal("simsload.exe [C:\Program Files\SIMS\SIMS .net\Pulsar.exe]" & vbLf, Started())
    End Sub

    <Theory>
    <InlineData("SIMS Upgrade", DialogResult.No)>
    <InlineData("SIMS Upgrade Confirmation", DialogResult.Yes, DialogResult.No)>
    Public Sub DeclinedUpgradeStartsNothing(caption As String, ParamArray answers As DialogResult())
        WriteIni("SIMSApplicationSetup=7.100.0.0" & vbCrLf)
        ' Only the last box is checked, because a first No aborts at the first prompt and a Yes
        ' then No aborts at the confirmation.
        Assert.Equal(caption & ": Sims upgrade aborted.", RunForm(answers).Last())
        Assert.Equal("", Started())
    End Sub

    <Fact>
    Public Sub MissingIniIsALocalError()
        File.Delete(Path.Combine(Folder, IniName))
        Assert.Equal("Local Error: Sims not installed or required local file not found.", Assert.Single(RunForm()))
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("[Setup]" & vbCrLf & "Version=7.200.0.0" & vbCrLf)>
    <InlineData("SIMSApplicationSetup" & vbCrLf)>
    Public Sub IniWithoutTheVersionIsALocalError(contents As String)
        WriteIni(contents)
        Assert.StartsWith("Local Error: Unable to find local version number in file.", Assert.Single(RunForm()))
    End Sub

    <Fact>
    Public Sub IniThatCannotBeOpenedIsALocalError()
        ' The lock holds for the whole run, so the form cannot open the file.
        Using File.Open(Path.Combine(Folder, IniName), FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            Assert.StartsWith("Local Error: Unable to retrieve local version info file.", Assert.Single(RunForm()))
        End Using
    End Sub

    <Fact>
    Public Sub MissingSetupProgramIsARemoteError()
        File.Delete(Path.Combine(Folder, SetupName))
        Assert.StartsWith("Remote Error: Not connected to network or required server file not found.", Assert.Single(RunForm()))
        Assert.Equal("", Started())
    End Sub

    <Theory>
    <InlineData(Pulsar, "7.200.0.0", "SIMS.Net: Unable to start SIMS please try again or contact ICT Services")>
    <InlineData(SimsLoad, "7.100.0.0", "SIMS Upgrade Info: Unable to start Upgrade please try again")>
    Public Sub LaunchFailureIsShown(standIn As String, localVersion As String, message As String)
        WriteIni("SIMSApplicationSetup=" & localVersion & vbCrLf)
        ' Pulsar and SimsLoad are absolute paths, so this renames the real files. Finally restores
        ' them even when the assertion fails, so later tests can still launch them.
        File.Move(standIn, standIn & ".off")
        Try
            Assert.StartsWith(message, RunForm(DialogResult.Yes, DialogResult.Yes).Last())
        Finally
            File.Move(standIn & ".off", standIn)
        End Try
    End Sub

    <Fact>
    Public Sub Button1ClosesTheForm()
        Dim form As New Form1()
        Dim button = form.Controls("Button1")
        ' OnClick is protected, so it is invoked by reflection to raise Click without showing the
        ' form.
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(button, {EventArgs.Empty})
        Assert.True(form.IsDisposed)
    End Sub
End Class
