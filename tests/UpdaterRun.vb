Imports System.Diagnostics

' Runs the built Updater.exe under mono on the X display ($DISPLAY), as the calling application starts it,
' reads the screen with tesseract and answers the dialogs with xdotool.
Public Class UpdaterRun
    Implements IDisposable

    Public ReadOnly Proc As Process

    Public Sub New(commandLine As String)
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Updater.exe")
        Proc = Process.Start(New ProcessStartInfo("mono", """" & exe & """ """ & commandLine & """") With {.UseShellExecute = False})
    End Sub

    Public Shared Function Tool(file As String, args As String) As String
        Dim p As Process = Process.Start(New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        Dim output As String = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return output
    End Function

    ' The text on the screen, read again until it holds the expected text or 20 seconds have passed.
    Public Function ScreenShows(expected As String) As String
        Dim shot As String = Path.Combine(Path.GetTempPath(), "updater-test-screen.png")
        Dim text As String = ""
        Dim deadline As Date = Now.AddSeconds(20)
        Do
            Threading.Thread.Sleep(500)
            Tool("import", "-window root -resize 300% " & shot)
            text = Tool("tesseract", shot & " stdout --psm 6")
            If Flat(text).Contains(Flat(expected)) Then Return expected
        Loop While Now < deadline
        Return text
    End Function

    Private Shared Function Flat(value As String) As String
        Return Text.RegularExpressions.Regex.Replace(value, "[^A-Za-z0-9]", "")
    End Function

    Public Sub Click(button As String)
        Dim window As String = ""
        Dim deadline As Date = Now.AddSeconds(20)
        Do While window = "" AndAlso Now < deadline
            window = Tool("xdotool", "search --onlyvisible --name ""^" & button & "$""").Trim()
        Loop
        Tool("xdotool", "mousemove --window " & window.Split(CChar(vbLf))(0) & " 5 5 click 1")
    End Sub

    Public Function Ended() As Boolean
        Return Proc.WaitForExit(10000)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Proc.HasExited Then Proc.Kill()
    End Sub
End Class
