Imports System.Diagnostics

' The application being updated (App_Dir) and the update server's files (a file:// URL_Root), in a folder of the
' test's own, with the command line that the application starts the updater with.
Public Class AppFolder
    Implements IDisposable

    ''' <summary>
    ''' A new GUID gives each instance its own folder, and Root ends in "/" so the other paths are
    ''' built by plain concatenation.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "updater-test-" & Guid.NewGuid().ToString("N")) & "/"
    Public ReadOnly AppDir As String = Root & "app/"
    Public ReadOnly TempDir As String = Root & "temp_update/"
    Public ReadOnly ServerUrl As String = "file://" & Root & "server/"

    Public Sub New(newestVersion As String)
        Directory.CreateDirectory(Root & "server/update")
        Directory.CreateDirectory(AppDir)
        ' The first line of info.txt is the version the server offers: tests pass "1.0.0" to be up
        ' to date, and "1.0.1" or "1.1" to get an offer.
        File.WriteAllText(Root & "server/info.txt", newestVersion & vbLf & "Faster start." & vbLf)
        File.WriteAllText(Root & "server/update/version.txt", "1.0.1")
        File.WriteAllText(Root & "server/update/Updater.exe", "new updater")
        File.WriteAllText(AppDir & "version.txt", "1.0.0")
        ' This file exists only in the app folder, so a test can check that updating leaves it in
        ' place.
        File.WriteAllText(AppDir & "notes.txt", "not on the server")
        File.WriteAllText(AppDir & "Updater.exe", "this updater")
        ' The script writes the version installed at that moment into started.txt, which shows
        ' whether the app was started and after which update.
        File.WriteAllText(AppDir & "demoapp", "#!/bin/sh" & vbLf & "cd ""$(dirname ""$0"")"" && cat version.txt > started.txt" & vbLf)
        UpdaterRun.Tool("chmod", "+x " & AppDir & "demoapp")
    End Sub

    Public Function CommandLine(Optional urlRoot As String = Nothing, Optional askRun As Integer = 0, Optional silent As Integer = 0) As String
        Return "*" & If(urlRoot, ServerUrl) & "*info.txt*update/*" & AppDir & "*Demo App*" & TempDir & "*" & AppDir & "demoapp*1.0.0.0*" & askRun & "*" & silent & "*"
    End Function

    Public Function Read(name As String) As String
        Return File.ReadAllText(AppDir & name)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub
End Class
