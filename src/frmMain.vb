Imports System.Net
Imports System.Windows.Forms
Imports System.IO
Imports System.Threading
Imports System.Diagnostics.Process

Public Class frmMain

    ''' <summary>
    ''' When True, an up-to-date result or any error ends the process without showing anything; it
    ''' is set back to False once a newer version is found.
    ''' </summary>
    Private Silent_Update As Boolean
    ''' <summary>
    ''' Holds the last status text, which the panel's Paint handler draws.
    ''' </summary>
    Private UpdateAction As String

    ''' <summary>
    ''' The command line is split on '*' and must give exactly 12 pieces. Piece 0 is ignored, pieces
    ''' 1 to 10 fill the module fields, and piece 11 is never read, so "*a*b*c*d*e*f*g*h*1*0*" is
    ''' valid: a leading empty piece, ten values and a trailing empty piece.
    ''' </summary>
    Public Sub ReadCommands()

        Dim cmd As String = Command.Trim
        Dim cmd_args As String() = cmd.Split("*"c)

        ' A command line with no '*' gives a single piece, so the program warns and ends.
        If cmd_args.Length <= 1 Then
            MsgBox("Can not be run seperately!", MsgBoxStyle.Exclamation)
            End
        End If

        ' Any other wrong count ends the program without a message.
        If cmd_args.Length <> 12 Then 'If the parameters are not equal to 12, then the updater was not called properly
            End
        End If

        Try 'if Wrong type of parameters are given
            URL_Root = cmd_args(1)
            URL_INFO = cmd_args(2)
            URL_Update_Dir = cmd_args(3)
            App_Dir = cmd_args(4)
            AppName = cmd_args(5)
            Temp_Update_Dir = cmd_args(6)
            Exec_File = cmd_args(7)
            Version = cmd_args(8)
            ' A non-numeric value makes CType throw, which lands in the "Wrong Parameters" branch.
            Ask_Run_Exec_File = CType(cmd_args(9), Integer)
            Run_SILENT = CType(cmd_args(10), Integer)
        Catch ex As Exception
            MsgBox("Wrong Parameters!", MsgBoxStyle.Critical)
            End
        End Try

    End Sub

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ReadCommands()
        ' Opacity 0 keeps the form invisible in silent mode. Run_SILENT converts to Boolean for
        ' thread_Update, so any nonzero value counts as silent there.
        If Run_SILENT = 1 Then Opacity = 0
        thread_Update(Run_SILENT)
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It reads the newest version from the first line of the info URL
    ''' and compares it with the installed one. If newer, it suspends itself until the user clicks
    ''' Update (Resume) or Cancel (Abort), then downloads every file currently present in App_Dir,
    ''' kills the running program and calls UpdateFiles.
    ''' </summary>
    Public Sub Check_Update()
        Dim DirectoryFiles() As String
        Dim Temp_Update_Dir2 As String
        Dim UpdateFilename As String
        Dim WC As New WebClient
        Dim URI As String
        Dim URI_FILE As String
        Dim File_URI As String
        Dim Updater_File As String
        Dim ProcName As String
        Dim procList() As System.Diagnostics.Process
        URI = URL_Root + URL_INFO
        URI_FILE = URL_Root + URL_Update_Dir
        Temp_Update_Dir2 = Temp_Update_Dir 'The variable Temp_Update_Dir2 is for when the program fell into the finally then it can delete the temporary directory 
        ' The download list comes from the local directory listing, so only file names already
        ' installed are fetched from the server.
        DirectoryFiles = Directory.GetFiles(App_Dir)
        Updater_File = Path.GetFileName(Application.ExecutablePath)
        Try
            panel_update.Tag = Me.Icon
            Me.Invoke(New MethodInvoker(Sub() cmd_update_now.Text = "Cancel"))
            ' The button's DialogResult serves as a state flag that cmd_update_now_Click reads to
            ' decide what a click means.
            cmd_update_now.DialogResult = DialogResult.Cancel
            'Connect
            ShowUpdateStatus(Msg_Connecting)
            Dim stream As Stream = WC.OpenRead(URI)
            ShowUpdateStatus(Msg_LookUp)
            Dim stream_reader As New StreamReader(stream)
            Dim info_current_str As String = Mid(Version, 1, 5)
            Dim info_new_str As String = stream_reader.ReadLine
            ShowUpdateStatus(Msg_LookUpComplete)
            ' Version compares part by part as numbers, so 1.2.10 counts as newer than 1.2.3.
            If New System.Version(info_current_str.Trim("."c)) < New System.Version(info_new_str.Trim("."c)) Then 'Compares the installed and the current version
                ' AppActivate raises the window titled "Auto Updater" and throws if no such window
                ' exists.
                AppActivate("Auto Updater")
                Me.Invoke(New MethodInvoker(Sub() cmd_update_now.Text = "Update"))
                cmd_update_now.DialogResult = DialogResult.OK
                Silent_Update = False
                panel_update.Tag = SystemIcons.Question
                ' The second line of the info file is shown as extra detail between the version
                ' lines and the question.
                ShowUpdateStatus(Msg_Old + vbCrLf & "Installed Version: " & info_current_str & vbCrLf & "Current Version: " & info_new_str & vbCrLf & stream_reader.ReadLine + vbCrLf + Msg_UpdateNow) 'Get the information from the URL then shows it
                stream_reader.Close()
                Me.Invoke(New MethodInvoker(Sub() Me.Opacity = 1))
                ' The thread stops here; the download below runs only after the Update button
                ' calls upt.Resume.
                upt.Suspend()
                panel_update.Tag = Me.Icon
                ShowUpdateStatus(Msg_Downloading)
                cmd_update_now.DialogResult = DialogResult.Cancel
                Me.Invoke(New MethodInvoker(Sub() cmd_update_now.Text = "Cancel"))
                'Continue
                'Download
                Directory.CreateDirectory(Temp_Update_Dir2)
                ' Each download has its own Try, so one failed file does not stop the others;
                ' failures with Err.Number 5 are not reported.
                For Each File_To_Update As String In DirectoryFiles
                    UpdateFilename = Path.GetFileName(File_To_Update)
                    File_URI = URI_FILE & UpdateFilename
                    ShowUpdateStatus("Downloading '" + UpdateFilename + "'...")
                    Try
                        ' The updater's own executable is skipped, comparing names
                        ' case-insensitively.
                        If UpdateFilename.ToLower <> Updater_File.ToLower Then 'Main Updater file cannot be downloaded
                            WC.DownloadFile(File_URI, Temp_Update_Dir2 + UpdateFilename) 'Downloads
                        End If
                    Catch ex As Exception
                        If Err.Number <> 5 Then ShowUpdateStatus(Msg_Error + File_To_Update & " could not be downloaded." + vbCrLf & ex.Message)
                        'If it gets an error, a message is shown together with the error message
                    End Try
                Next
                panel_update.Tag = SystemIcons.Information
                ShowUpdateStatus(Msg_Complete)
                Me.Invoke(New MethodInvoker(Sub() cmd_update_now.Enabled = False))
                ProcName = Path.GetFileNameWithoutExtension(Exec_File) 'The ProcName is a variable to hold the name of the process
                ' Matching processes are looked up before the form hides, and only the first match
                ' is killed.
                procList = GetProcessesByName(ProcName)
                Me.Invoke(New MethodInvoker(AddressOf Me.Hide))
                MsgBox(Msg_Restart.Replace("%s", AppName), MsgBoxStyle.Information)
                'If the program is running then close it
                If procList.Length > 0 Then
                    Dim proc As Process = procList(0)
                    proc.Kill()
                    ' Waiting for the exit lets the process release its files before UpdateFiles
                    ' overwrites them.
                    proc.WaitForExit()
                End If
                ' On success UpdateFiles ends the process; if it fails it returns, and the Finally
                ' still removes the temp folder.
                UpdateFiles()
            Else
                stream_reader.Close()
                If Silent_Update = False Then
                    Me.Invoke(New MethodInvoker(Sub() Opacity = 1))
                    panel_update.Tag = SystemIcons.Information
                    ShowUpdateStatus(Msg_UpToDate)
                    cmd_update_now.DialogResult = DialogResult.Abort
                    Me.Invoke(New MethodInvoker(Sub() cmd_update_now.Text = "Close"))
                    ' The thread is parked until the user clicks Close, whose Abort result ends
                    ' the application.
                    upt.Suspend()
                Else
                    End
                End If
            End If
        Catch ex As Exception 'Error if Update cannot Be proccesed
            ' In silent mode any error ends quietly, but only before a newer version was found,
            ' since Silent_Update is cleared then.
            If Silent_Update Then End
            Me.Invoke(New MethodInvoker(Sub() cmd_update_now.Text = "Close"))
            cmd_update_now.DialogResult = DialogResult.Abort
            panel_update.Tag = SystemIcons.Warning
            ShowUpdateStatus(Msg_Error + vbCrLf + ex.Message)
            ' After Cancel aborts the thread, the abort state replaces the generic error with the
            ' abort message.
            If upt.ThreadState = ThreadState.AbortRequested Then
                panel_update.Tag = SystemIcons.Exclamation
                ShowUpdateStatus(Msg_Abort)
            End If
        Finally 'Delete the temporary dirctorey again
            WC.Dispose()
            ' The temp folder is removed after an error, an abort or a finished run.
            If Directory.Exists(Temp_Update_Dir2) Then Directory.Delete(Temp_Update_Dir2, True)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the silent flag and creates the worker thread. Outside silent mode, the user must
    ''' confirm first, and No ends the application.
    ''' </summary>
    Public Sub thread_Update(ByVal SilentUpdate As Boolean)
        Silent_Update = SilentUpdate
        upt = New Thread(AddressOf Check_Update)
        If Not Silent_Update Then
            If MsgBox(Msg_CheckNow, MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                upt.Start()
            Else
                End
            End If
        Else
            upt.Start()
        End If
    End Sub

    Public Sub ShowUpdateStatus(ByVal Text As String)
        ' Calls from the worker thread are passed to the UI thread, and Invoke waits until the
        ' update has been done there.
        If InvokeRequired Then Me.Invoke(New Action(Of String)(AddressOf ShowUpdateStatus), Text) : Return
        If Text = "" = False Then Text = Text.Replace("%s", AppName) 'Insert the application name
        ' The panel is hidden for empty text and shown otherwise.
        panel_update.Visible = Text = "" = False
        UpdateAction = Text
        ' Refresh repaints at once, so panel_update_Paint draws the new UpdateAction right away.
        panel_update.Refresh()
    End Sub

    Private Sub frmMain_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        DrawFormBackground(Me, e.Graphics, "")
    End Sub

    Private Sub panel_update_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles panel_update.Paint
        DrawUpdateStatus(panel_update, e.Graphics, UpdateAction)
    End Sub

    Private Sub cmd_update_now_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_update_now.Click
        ' The DialogResult set by Check_Update picks the action: OK resumes the worker, Cancel
        ' aborts it, and Abort hides the form and ends.
        Select Case cmd_update_now.DialogResult
            Case DialogResult.OK : upt.Resume()
            Case DialogResult.Cancel : upt.Abort()
            Case DialogResult.Abort : Me.Hide() : End
        End Select
    End Sub

    ''' <summary>
    ''' Closing the form ends the whole process, including the worker thread.
    ''' </summary>
    Private Sub frmMain_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        End
    End Sub


    ''' <summary>
    ''' A named mutex allows only one running instance; a second instance exits without showing a
    ''' form.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main()
        Dim mu As Mutex
        Dim createdNew As Boolean
        mu = New Mutex(True, "Auto_Updater_{0820E593-0F3A-4c55-A3D1-3C23EB4FBC92}", createdNew) 'prevents multiply runs of the same process
        If createdNew Then
            Dim frm As New frmMain
            With frm
                ' SetStyle is a protected member, reachable here because Main belongs to the form
                ' class; it turns on double-buffered user painting for the form.
                .SetStyle(ControlStyles.DoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
            End With
            Application.EnableVisualStyles()
            ' KeepAlive keeps the mutex from being collected while Application.Run is still
            ' running.
            GC.KeepAlive(mu)
            Application.Run(frm)
            mu.ReleaseMutex()
        Else
            Application.Exit()
        End If
    End Sub

End Class
