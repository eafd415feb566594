Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets

Public Class UpdateTests
    ''' <summary>
    ''' The offer expected for 1.0.0 installed and 1.0.1 on the server; ScreenShows matches letters
    ''' and digits only, so the line breaks and spacing here don't matter.
    ''' </summary>
    Private Const Offer As String = "Installed Version: 1.0.0" & vbLf & "Current Version: 1.0.1" & vbLf & "Faster start." & vbLf & "Do you want to update"

    <Fact>
    Public Sub NewVersion_IsOffered_Fetched_Replaced_AndTheAppRestarted()
        Using app As New AppFolder("1.0.1")
            ' A copy of sleep, named like Exec_File, stands for the application that is still running.
            Directory.CreateDirectory(app.Root & "running")
            ' It runs from another folder, so only its name links it to Exec_File; the test
            ' expects it to end within five seconds of the updater.
            File.Copy("/bin/sleep", app.Root & "running/demoapp")
            Dim running As Process = Process.Start(app.Root & "running/demoapp", "60")
            Try
                Using run As New UpdaterRun(app.CommandLine())
                    run.Click("Yes")
                    Assert.Equal(Offer, run.ScreenShows(Offer))
                    run.Click("Update")
                    Assert.Equal("will restart now...", run.ScreenShows("will restart now..."))
                    run.Click("OK")
                    Assert.True(run.Ended())
                End Using
                Assert.True(running.WaitForExit(5000))
                ' The server's version.txt replaced the app's, yet notes.txt, which the server
                ' lacks, stays, and the updater's own file keeps its old content.
                Assert.Equal("1.0.1", app.Read("version.txt"))
                Assert.Equal("not on the server", app.Read("notes.txt"))
                Assert.Equal("this updater", app.Read("Updater.exe"))
                ' The temporary download folder must be gone once the updater has ended.
                Assert.False(Directory.Exists(app.TempDir))
                ' The restarted demoapp writes started.txt on its own schedule, so the pause gives
                ' it time before the file is read.
                Threading.Thread.Sleep(2000)
                Assert.Equal("1.0.1", app.Read("started.txt"))
            Finally
                ' Kills the sleep copy if the updater left it running, so a failing test leaves no
                ' stray process.
                If Not running.HasExited Then running.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AskedToRunTheApp_No_KeepsTheNewFiles_AndEndsWithoutStartingIt()
        ' askRun:=1 adds a question before the app is started, and answering No must still leave
        ' the new version installed.
        Using app As New AppFolder("1.0.1"), run As New UpdaterRun(app.CommandLine(askRun:=1))
            run.Click("Yes")
            run.ScreenShows(Offer)
            run.Click("Update")
            run.Click("OK")
            Assert.Equal("Run 'demoapp'?", run.ScreenShows("Run 'demoapp'?"))
            run.Click("No")
            Assert.True(run.Ended())
            Assert.Equal("1.0.1", app.Read("version.txt"))
            ' Waiting first means that a demoapp started by mistake would have written started.txt
            ' before the check.
            Threading.Thread.Sleep(1000)
            Assert.False(File.Exists(app.AppDir & "started.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub UpToDate_SaysSo_AndCloseEnds_WhileNoToTheQuestionEndsAtOnce()
        Using app As New AppFolder("1.0.0")
            ' Two runs on the same folder: one declines the first question, and the other checks
            ' and finds 1.0.0 current.
            Using run As New UpdaterRun(app.CommandLine())
                Assert.Equal("Check for Updates now?", run.ScreenShows("Check for Updates now?"))
                run.Click("No")
                Assert.True(run.Ended())
            End Using
            Using run As New UpdaterRun(app.CommandLine())
                run.Click("Yes")
                Assert.Equal("is up to date.", run.ScreenShows("is up to date."))
                run.Click("Close")
                Assert.True(run.Ended())
            End Using
            Assert.Equal("1.0.0", app.Read("version.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub Silent_EndsWithNoWindowWhenUpToDateOrUnreachable_AndOffersANewVersion()
        Using app As New AppFolder("1.0.0")
            ' A silent run with nothing newer, or with an unreachable server, must end without any
            ' click.
            Using run As New UpdaterRun(app.CommandLine(silent:=1))
                Assert.True(run.Ended())
            End Using
            Using run As New UpdaterRun(app.CommandLine(ClosedServer(), silent:=1))
                Assert.True(run.Ended())
            End Using
        End Using
        Using app As New AppFolder("1.0.1"), run As New UpdaterRun(app.CommandLine(silent:=1))
            Assert.Equal(Offer, run.ScreenShows(Offer))
        End Using
        Using app As New AppFolder("1.1"), run As New UpdaterRun(app.CommandLine(silent:=1))
            Assert.Equal("Current Version: 1.1", run.ScreenShows("Current Version: 1.1"))
        End Using
    End Sub

    <Fact>
    Public Sub Unreachable_ShowsTheErrorAndItsReason_AndCloseEnds()
        Using app As New AppFolder("1.0.1"), run As New UpdaterRun(app.CommandLine(ClosedServer()))
            run.Click("Yes")
            ' The second line is the reason the test expects for a refused connection to the
            ' closed port.
            Dim expected As String = "An error has occured during update process." & vbLf & "Error: ConnectFailure (Connection refused)"
            Assert.Equal(expected, run.ScreenShows(expected))
            run.Click("Close")
            Assert.True(run.Ended())
        End Using
    End Sub

    <Fact>
    Public Sub Cancel_WhileTheServerNeverAnswers_AbortsAndCloseEnds_LeavingNoTemporaryFolder()
        ' The system accepts its connections; nothing ever answers them.
        Dim silentServer As New TcpListener(IPAddress.Loopback, 0)
        ' The listener is started but never accepts, so the system completes the connection and
        ' the updater waits for a reply that never comes.
        silentServer.Start()
        Try
            Using app As New AppFolder("1.0.1"), run As New UpdaterRun(app.CommandLine(Url(silentServer)))
                run.Click("Yes")
                ' Cancel is clicked only once connecting has begun, so it interrupts that wait and
                ' not an earlier step.
                run.ScreenShows("Connecting to server...")
                run.Click("Cancel")
                Assert.Equal("Update process has been aborted by the user.", run.ScreenShows("Update process has been aborted by the user."))
                run.Click("Close")
                Assert.True(run.Ended())
                ' Aborting must also remove the temporary folder.
                Assert.False(Directory.Exists(app.TempDir))
            End Using
        Finally
            silentServer.Stop()
        End Try
    End Sub

    Private Shared Function ClosedServer() As String
        ' Port 0 makes the system pick a free port, and stopping the listener at once leaves that
        ' port closed, so connecting to it is refused.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        listener.Stop()
        Return Url(listener)
    End Function

    Private Shared Function Url(listener As TcpListener) As String
        Return "http://127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port & "/"
    End Function
End Class
