Imports System.IO
Imports System.Threading

' The Lib jobs that call Windows DLLs or an outside program, run through the stand-ins of stubs/.
Public Class WindowsStandInTests

    ''' <summary>
    ''' Both LR5000Help and LR5000Viewer are given this directory, and the viewer test expects its
    ''' args file to appear here.
    ''' </summary>
    Private Shared ReadOnly BinDir As String = AppDomain.CurrentDomain.BaseDirectory

    ' A copy of sleep under a name that no other process of the machine has.
    Private Shared Function uniqueSleep(ByVal name As String) As String
        Dim exe As String = Path.Combine(Path.GetTempPath(), name)
        If Not File.Exists(exe) Then File.Copy("/bin/sleep", exe)
        Return exe
    End Function

    <Fact>
    Public Sub MyDoEventsPumpsNothingAndReturns()
        ' Passes if the call returns without throwing.
        Tool.MyDoEvents()
    End Sub

    <Fact>
    Public Sub ExternalAppStartsReportsAndClosesAProgramAndTellsWhenItEnds()
        ' The program writes a file when asked to close, so a kill shows as a missing file.
        Dim closed As String = Path.Combine(Path.GetTempPath(), "lr-closed.txt")
        ' Removes any file left by an earlier run, so only this run's close can make it.
        File.Delete(closed)
        Dim app As New ExternalApp("/bin/", "sh")
        Dim exited As New ManualResetEvent(False)
        ' The event can arrive on another thread, so a ManualResetEvent lets the test wait for it
        ' with a time limit.
        AddHandler app.ApplicationExited, Sub(sender) exited.Set()
        ' The shell traps TERM, writes the file, kills its background sleep and exits. Meanwhile,
        ' wait keeps it alive until then, so the file proves CloseApp sent TERM.
        Assert.True(app.OpenApp("-c ""trap 'echo closed > " & closed & "; kill $!; exit' TERM; sleep 30 & wait""", False))
        Assert.True(app.GetAppExist())
        ' Gives the shell time to set its trap; a TERM sent sooner would end it without writing
        ' the file.
        Thread.Sleep(300)
        app.CloseApp()
        Assert.True(exited.WaitOne(10000))
        Assert.False(app.GetAppExist())
        Assert.Equal("closed", File.ReadAllText(closed).Trim())

        ' The same ExternalApp is reused, so the event is cleared to make the next wait see only
        ' the second program's exit.
        exited.Reset()
        Assert.True(app.OpenApp("-c ""sleep 0.2""", False))
        Assert.True(exited.WaitOne(10000))
        Assert.False(app.GetAppExist())
        app.Dispose()

        Dim missing As New ExternalApp("/bin/", "lr-no-such-program")
        Assert.Throws(Of Exception)(Function() missing.OpenApp("", False))
        Assert.False(missing.GetAppExist())
    End Sub

    <Fact>
    Public Sub FileOpenThrowsTheFileNotFoundMessageForAMissingFile()
        Dim existing As String = Path.GetTempFileName()
        ' An existing file opens without an exception.
        ExternalApp.FileOpen(0, existing)
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() ExternalApp.FileOpen(0, existing & ".missing"))
        ' The message must equal what GetFileOpenError returns for code 2.
        Assert.Equal(ExternalApp.GetFileOpenError(2), ex.Message)
        Assert.NotEqual("", ex.Message)
    End Sub

    <Fact>
    Public Sub WakeupProcessWindowStartsAProgramOnceThenBringsItForward()
        Dim exe As String = uniqueSleep("lrwakeuptest")
        Dim name As String = Path.GetFileName(exe)
        Assert.False(ExternalApp.ProcessExists(name))
        Assert.Null(ExternalApp.GetPreviousProcess(name))
        ' "30" is passed to the program as its argument, so the sleep copy runs for 30 s.
        ExternalApp.WakeupProcessWindow(name, exe, "30")
        Dim deadline As Date = Now.AddSeconds(10)
        Do Until ExternalApp.ProcessExists(name) OrElse Now > deadline
            Thread.Sleep(50)
        Loop
        Dim proc As Process = ExternalApp.GetPreviousProcess(name)
        Assert.NotNull(proc)
        Try
            ' The process is already running now, so this call must not start a second one;
            ' Assert.Single checks that exactly one remains.
            ExternalApp.WakeupProcessWindow(name, exe, "30")
            Thread.Sleep(300)
            Assert.Single(Process.GetProcessesByName(name))
        Finally
            ' Kills the process even when an assertion fails, so no sleep copy outlives the test.
            proc.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub HelpShowsTheTopicOfAScreenKind()
        Dim help As New LR5000Help(BinDir)
        Assert.Equal("_RESOURCE/viewer.html", help.HelpTopicID(LR5000Help.UtilityScreenKind.Viewer))
        Assert.Equal("", help.HelpTopicID(LR5000Help.UtilityScreenKind.EndOfScreen))
        ' Passes if ShowHelp returns without throwing.
        help.ShowHelp(LR5000Help.UtilityScreenKind.SeeData)
    End Sub

    <Fact>
    Public Sub ViewerRunStartsTheViewerWithTheQuotedRecordFile()
        Dim argsFile As String = Path.Combine(BinDir, "LR5000Viewer.args")
        File.Delete(argsFile)
        Dim record As String = Path.Combine(Path.GetTempPath(), "rec 0001.hrp2")
        File.WriteAllText(record, "")
        Dim viewer As New LR5000Viewer(BinDir)
        ' An empty path and a missing file are both refused before any program starts.
        Assert.False(viewer.Run("", False))
        Assert.False(viewer.Run(record & ".missing", False))
        ' The path is given without its five-character ".hrp2" ending. The args file still shows
        ' the full name, so Run completes it.
        Assert.True(viewer.Run(record.Substring(0, record.Length - 5), False))
        Dim deadline As Date = Now.AddSeconds(10)
        Do Until File.Exists(argsFile) OrElse Now > deadline
            Thread.Sleep(50)
        Loop
        Thread.Sleep(100)
        ' The bracketed full path shows that the name with its space arrives as one argument,
        ' followed by /table.
        Assert.Equal("[" & record & "] [/table]", File.ReadAllText(argsFile).TrimEnd())
    End Sub

End Class
