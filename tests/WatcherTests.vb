' Runs the built AutoUnzipWrapper.exe under mono, in a fresh working folder, as a user does.
Public Class WatcherTests
    ''' <summary>
    ''' Reads the program's path from an assembly metadata entry keyed "Exe"; First throws if no
    ''' such entry exists.
    ''' </summary>
    Private Shared ReadOnly Exe As String = GetType(WatcherTests).Assembly.GetCustomAttributes(Of AssemblyMetadataAttribute)().First(Function(a) a.Key = "Exe").Value
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own temporary working
    ''' folder.
    ''' </summary>
    Private ReadOnly Work As String = Directory.CreateTempSubdirectory().FullName
    Private ReadOnly Recorded As String = Path.Combine(Work, "watchresult.txt")

    ' Starts the program in Work with this watchlist (none when Nothing), hands it to check, and ends it whatever happens.
    Private Sub Run(watchlist() As String, check As Action(Of Process))
        ' An empty array still writes an empty watchlist file; only Nothing leaves the program
        ' with no watchlist at all.
        If watchlist IsNot Nothing Then File.WriteAllLines(Path.Combine(Work, "watchlist.txt"), watchlist)
        Dim info As New ProcessStartInfo("mono", Exe) With {.WorkingDirectory = Work, .RedirectStandardOutput = True}
        ' MONO_IOMAP=all lets mono resolve Windows-style paths, such as backslashes and differing
        ' letter case, on this file system.
        info.Environment("MONO_IOMAP") = "all"
        Dim program = Process.Start(info)
        Try
            check(program)
        Finally
            ' The program is killed before waiting, so WaitForExit cannot block on a watcher that
            ' never ends; Work is deleted only after exit.
            If Not program.HasExited Then program.Kill()
            program.WaitForExit()
            Directory.Delete(Work, True)
        End Try
    End Sub

    Private Shared Function Within(condition As Func(Of Boolean), Optional seconds As Double = 20) As Boolean
        Dim clock = Stopwatch.StartNew()
        ' The condition is checked before the timeout, so it is tried at least once even when
        ' seconds is 0, and it is polled every 20 ms until it holds.
        Do Until condition()
            If clock.Elapsed.TotalSeconds > seconds Then Return False
            Thread.Sleep(20)
        Loop
        Return True
    End Function

    Private Function Result() As String
        ' A missing result file reads as "", so callers compare text instead of handling a missing
        ' file.
        Return If(File.Exists(Recorded), File.ReadAllText(Recorded), "")
    End Function

    ' Drops a new archive and tells whether it becomes the whole recorded result in time.
    Private Function Drop(archive As String, Optional seconds As Double = 20) As Boolean
        File.WriteAllText(archive, "")
        ' The file must equal exactly this one line, so a recorded archive has to replace earlier
        ' content rather than append to it.
        Return Within(Function() Result() = archive & ControlChars.NewLine, seconds)
    End Function

    ' Drops probe archives into folder until one is recorded: by then the program watches every folder listed before it.
    Private Sub Arm(folder As String)
        Dim n = 0
        ' Each attempt drops a new name, such as probe1.zip and then probe2.zip, and waits 0.5 s
        ' for it, retrying for up to 20 s in all.
        Assert.True(Within(Function()
                               n += 1
                               Return Drop(Path.Combine(folder, "probe" & n & ".zip"), 0.5)
                           End Function))
    End Sub

    <Fact>
    Public Sub StartPrintsBanner()
        Run({},
            Sub(program)
                ' The lines are read on another task so that a program printing fewer than two
                ' lines cannot hang the test.
                Dim lines = Task.Run(Function() New String() {program.StandardOutput.ReadLine(), program.StandardOutput.ReadLine()})
                Assert.True(lines.Wait(20000))
                Assert.Equal({"AutoUnzip Wrapper v1.0", "Created By Jane Doe (jdoe@mail.example)"}, lines.Result)
            End Sub)
    End Sub

    <Fact>
    Public Sub WithoutWatchlistSaysSoAndEnds()
        Run(Nothing,
            Sub(program)
                Assert.True(program.WaitForExit(20000))
                Assert.Contains(Work & "\watchlist.txt does not exists.", program.StandardOutput.ReadToEnd())
            End Sub)
    End Sub

    <Fact>
    Public Sub WatchesListedFoldersForNewArchivesOnly()
        Dim flat = Path.Combine(Work, "flat"), deep = Path.Combine(Work, "deep")
        Directory.CreateDirectory(Path.Combine(flat, "sub"))
        Directory.CreateDirectory(Path.Combine(deep, "sub"))
        ' Blank, whitespace-only and missing-folder entries sit before deep, so deep being watched
        ' shows that they were passed over.
        Run({flat & "|0", "", "  ", Path.Combine(Work, "missing") & "|1", deep & "|1"},
            Sub(program)
                Arm(deep)
                Assert.True(Drop(Path.Combine(deep, "sub", "in.zip")))
                Assert.True(Drop(Path.Combine(flat, "in.zip")))
                File.WriteAllText(Path.Combine(flat, "sub", "out.zip"), "")
                File.WriteAllText(Path.Combine(deep, "out.txt"), "")
                ' False means the result stayed exactly flat's in.zip for a full second, so
                ' neither the subfolder zip nor the .txt file was recorded.
                Assert.False(Within(Function() Result() <> Path.Combine(flat, "in.zip") & ControlChars.NewLine, 1))
            End Sub)
    End Sub

    <Fact>
    Public Sub RecordReplacesResultAndGoesOnWhenItCannotWrite()
        Dim folder = Directory.CreateDirectory(Path.Combine(Work, "in")).FullName
        File.WriteAllText(Recorded, "old" & ControlChars.NewLine)
        Run({folder & "|0"},
            Sub(program)
                Arm(folder)
                File.Delete(Recorded)
                ' A folder at the result path makes writing the result fail.
                Directory.CreateDirectory(Recorded)
                File.WriteAllText(Path.Combine(folder, "blocked.zip"), "")
                ' Gives the failed write time to happen while the folder still blocks it.
                Assert.False(Within(Function() program.HasExited, 1))
                Directory.Delete(Recorded)
                ' Recording this drop shows the program kept running after the failed write.
                Assert.True(Drop(Path.Combine(folder, "after.zip")))
            End Sub)
    End Sub

    <Fact>
    Public Sub EndsWhenOkTmpAppears()
        Run({Work & "|0"},
            Sub(program)
                Arm(Work)
                Assert.False(program.HasExited)
                File.WriteAllText(Path.Combine(Work, "ok.tmp"), "")
                Assert.True(program.WaitForExit(20000))
            End Sub)
    End Sub
End Class
