''' <summary>
''' Checks whether the locally installed application matches the setup program on a network share,
''' then either starts it or offers an upgrade, all while the form stays hidden. The load handler
''' reads the local settings file as key=value lines, takes the SIMSApplicationSetup value and
''' compares it with the file version of the share's setup executable. An exact match launches the
''' application through runSims; any difference asks twice before runSimsLoad starts the loader.
''' Each failure stage reports through its own nested Try with a distinct title, and every path ends
''' by closing the form.
''' </summary>
Public Class Form1
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Hiding first means only message boxes are seen while the checks run.
        Me.Hide()
        Dim localVersion As String = ""

        Dim iniPath As String = "c:\program files\sims\sims .net\simsload.ini"
        Dim setupPath As String = "s:\sims\setups\simsapplicationsetup.exe"

        If IO.File.Exists(iniPath) Then
            Try
                Dim sr As New IO.StreamReader(iniPath)
                ' The array starts with one slot and each ReDim Preserve grows it by one, so after
                ' n lines the upper bound is n-1; an empty file leaves slot 0 as Nothing, which
                ' makes the loop below throw into the "Local Error" handler.
                Dim words(0)() As Object
                Dim rowcount As Integer = 0
                While Not sr.EndOfStream
                    ReDim Preserve words(rowcount)

                    ' Splitting on "=" turns "key=value" into a two-element array, while a line
                    ' without "=" yields a one-element array.
                    words(rowcount) = sr.ReadLine.Split("=")

                    rowcount = rowcount + 1
                End While
                sr.Close()
                Try
                    Dim row As Integer
                    For row = 0 To words.GetUpperBound(0)

                        ' The key match is exact and case-sensitive; if the key appears more than
                        ' once the last value wins, and if it has no "=" reading index 1 throws
                        ' into the "Local Error" handler.
                        Select Case CStr(words(row)(0))

                            Case "SIMSApplicationSetup"
                                localVersion = words(row)(1)

                        End Select

                    Next

                    ' Raising an exception routes a missing key into the same "Local Error"
                    ' message as other parsing failures.
                    If localVersion = "" Then Throw New ArgumentException("Parameter not found exception")

                    Try

                        ' An unreachable share makes this throw, which lands in the "Remote Error"
                        ' handler rather than the local ones.
                        Dim serverVersion As String = System.Diagnostics.FileVersionInfo.GetVersionInfo(setupPath).FileVersion
                        ' Only an exact string match skips the upgrade, so a local value older or
                        ' newer than the server's both lead to the prompt.
                        If String.Compare(localVersion, serverVersion) = 0 Then
                            Button1.Text = "No upgrade required"
                            runSims()
                            Me.Close()

                        Else
                            Dim response As Object = MsgBox("An upgrade is required before you can use SIMS." & vbCr & _
                                             "This is very slow on wireless. You can plug in a network cable now to save time." & vbCr & _
                                             "Click YES to start SIMS update." & vbCr & _
                                             "Clicking NO will cancel loading SIMS.", MsgBoxStyle.YesNo, "SIMS Upgrade Check")
                            If response = MsgBoxResult.Yes Then
                                Button1.Text = "SIMS needs Upgrade"
                                ' start upgrade process but confirm first
                                Dim resp As Object = MsgBox("Are you sure you want to run the SIMS update?" & vbCr & _
                                                 "This can take upto 30 mins on wireless and seriously slow down computer performance." & vbCr & _
                                                 "If you have plugged in a network cable this should be done in 5-10 mins.", MsgBoxStyle.YesNo, "SIMS Update Confirm")
                                If resp = MsgBoxResult.Yes Then
                                    Button1.Text = "SIMS Upgrade Initiated"
                                    runSimsLoad()
                                    Me.Close()
                                Else
                                    Button1.Text = "Upgrade aborted"
                                    MsgBox("Sims upgrade aborted.", MsgBoxStyle.Information, "SIMS Upgrade Confirmation")
                                    Me.Close()
                                End If

                            Else
                                Button1.Text = "Upgrade later"
                                MsgBox("Sims upgrade aborted.", MsgBoxStyle.Information, "SIMS Upgrade")
                                Me.Close()
                            End If

                        End If
                        ' Leaving here keeps control from falling through to the outer handlers
                        ' once a branch has closed the form.
                        Exit Sub
                    Catch ex As Exception
                        MsgBox("Not connected to network or required server file not found." & vbCr & _
                        ex.Message, MsgBoxStyle.Critical, "Remote Error")
                        Me.Close()
                        Exit Sub
                    End Try
                Catch ex As Exception
                    MsgBox("Unable to find local version number in file." & vbCr & _
                    ex.Message, MsgBoxStyle.Critical, "Local Error")
                    Me.Close()
                    Exit Sub
                End Try
            Catch ex As Exception
                MsgBox("Unable to retrieve local version info file." & vbCr & _
                ex.Message, MsgBoxStyle.Critical, "Local Error")
                Me.Close()
                Exit Sub
            End Try

        Else
            MsgBox("Sims not installed or required local file not found.", MsgBoxStyle.Critical, "Local Error")
            Me.Close()
        End If
        Exit Sub
    End Sub

    ''' <summary>
    ''' Button1's text records the last outcome, but clicking it only closes the form.
    ''' </summary>
    Public Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()

    End Sub

    Private Sub runSimsLoad()
        Try
            Dim myProcess As New Process
            myProcess.StartInfo.FileName = "c:\program files\sims\sims .net\simsload.exe"
            ' The application path is wrapped in quotes because it contains spaces, so the loader
            ' receives it as a single argument.
            myProcess.StartInfo.Arguments = """" & "C:\Program Files\SIMS\SIMS .net\Pulsar.exe" & """"
            myProcess.Start()
        Catch ex As Exception
            MsgBox("Unable to start Upgrade please try again" & vbCr & _
            ex.Message, MsgBoxStyle.Information, "SIMS Upgrade Info")
            Me.Close()

        End Try
    End Sub
    ''' <summary>
    ''' On failure this only reports the error; the caller closes the form after it returns.
    ''' </summary>
    Private Sub runSims()
        Try
            Dim myProcess As New Process
            myProcess.StartInfo.FileName = "C:\Program Files\SIMS\SIMS .net\Pulsar.exe"
            myProcess.Start()
        Catch ex As Exception
            MsgBox("Unable to start SIMS please try again or contact ICT Services" & vbCr & _
            ex.Message, MsgBoxStyle.Information, "SIMS.Net")
        End Try
    End Sub

End Class
