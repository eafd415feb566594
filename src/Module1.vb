Imports System.Threading
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms


Public Module Module1

    ''' <summary>
    ''' These fields are filled from the command line by ReadCommands in frmMain before any update
    ''' work starts. App_Dir and Temp_Update_Dir are joined to file names by plain concatenation, so
    ''' each needs a trailing path separator.
    ''' </summary>
    Public URL_Root As String
    Public URL_INFO As String
    Public URL_Update_Dir As String
    Public App_Dir As String
    Public AppName As String
    Public Temp_Update_Dir As String
    Public Exec_File As String
    Public Version As String
    ''' <summary>
    ''' Ask_Run_Exec_File and Run_SILENT switch their behaviour on only when the parsed value is 1.
    ''' </summary>
    Public Ask_Run_Exec_File As Integer
    Public Run_SILENT As Integer


    ''' <summary>
    ''' upt is the worker thread that runs Check_Update; the button handler in frmMain resumes or
    ''' aborts it.
    ''' </summary>
    Public upt As System.Threading.Thread

    Public Const Msg_CheckNow As String = "Check for Updates now?"
    Public Const Msg_Abort As String = "Update process has been aborted by the user."
    Public Const Msg_Downloading As String = "Downloading..."
    Public Const Msg_Complete As String = "Download complete."
    Public Const Msg_Connecting As String = "Connecting to server..."
    Public Const Msg_LookUp As String = "Looking up information..."
    Public Const Msg_LookUpComplete As String = "Look up complete."
    ''' <summary>
    ''' Messages containing %s get AppName put in their place, either by ShowUpdateStatus or by an
    ''' explicit Replace.
    ''' </summary>
    Public Const Msg_Old As String = "A new version of '%s' is out!"
    Public Const Msg_UpToDate As String = "'%s' is up to date."
    Public Const Msg_UpdateNow As String = "Do you want to update '%s' now?"
    Public Const Msg_Error As String = "An error has occured during update process."
    Public Const Msg_Restart As String = "Download complete. '%s' will restart now..."


    ''' <summary>
    ''' Moves the downloaded files into App_Dir, deletes the temp folder, optionally asks the user,
    ''' starts Exec_File and ends the process. Any exception shows a message box and returns to the
    ''' caller instead of ending.
    ''' </summary>
    Public Sub UpdateFiles()
        Try
            Dim Update_Files() As String = Directory.GetFiles(Temp_Update_Dir)
            Dim UpdateFilename As String
            For Each UpdateFiles_Item As String In Update_Files
                UpdateFilename = Path.GetFileName(UpdateFiles_Item)
                ' Only top-level files are copied, and True overwrites the installed copies.
                File.Copy(UpdateFiles_Item, App_Dir + UpdateFilename, True)
            Next

            Directory.Delete(Temp_Update_Dir, True)
            ' End terminates the whole application when the user answers No, so Exec_File is never
            ' started.
            If Ask_Run_Exec_File = 1 Then If MsgBox("Run '" + Path.GetFileName(Exec_File) + "'?", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = vbNo Then End
            Process.Start(Exec_File)
            End
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Empty text makes the panel transparent and draws nothing; otherwise the icon stored in the
    ''' panel's Tag, vertically centred text and a rounded border are drawn.
    ''' </summary>
    Public Sub DrawUpdateStatus(ByVal frm As Panel, ByVal g As Graphics, ByVal text As String)

        Dim w As Integer = frm.ClientRectangle.Width
        Dim h As Integer = frm.ClientRectangle.Height

        Dim leftPos As Integer = frm.ClientRectangle.Left + 10

        Dim textLayout As New StringFormat
        If text = "" = False Then
            ' The icon is placed at x=14 with its top at h/2-16, centring a 32-pixel icon, and the
            ' text start moves from 10 to 58 to clear it; for a panel 100 high the icon's top is
            ' at y=34.
            If frm.Tag Is Nothing = False Then g.DrawIcon(CType(frm.Tag, Icon), 14, h / 2 - 16) : leftPos += 48

            ' The text is measured while wrapped to the available width so that its rectangle can
            ' be centred vertically; for w=300 and an icon, the width is 300-58-10=232.
            Dim sF As SizeF = g.MeasureString(text, frm.Font, w - leftPos - 10)
            Dim rectF1 As New RectangleF(leftPos, h / 2 - sF.Height / 2, w - leftPos - 10, h - 20)

            Dim textFont As New Font(frm.Font, FontStyle.Regular), textBrush As New SolidBrush(Color.FromArgb(50, 50, 50)), borderPen As New Pen(Color.FromArgb(190, 190, 190))
            g.DrawString(text, textFont, textBrush, rectF1, textLayout)
            ' The border ends one pixel short of Right and Bottom so that its right and bottom
            ' edges fall inside the panel.
            DrawRoundRect(g, borderPen, 0, 0, frm.ClientRectangle.Right - 1, frm.ClientRectangle.Bottom - 1, 8)
            textFont.Dispose() : textBrush.Dispose() : borderPen.Dispose() : textLayout.Dispose()
        Else
            frm.BackColor = Color.Transparent
            textLayout.Dispose()
            Return
        End If
    End Sub

    ''' <summary>
    ''' Builds one closed path from four straight edges and four 90-degree corner arcs, each arc
    ''' inside a square of side 2*radius. The start angles 270, 0, 90 and 180 give the top-right,
    ''' bottom-right, bottom-left and top-left corners in clockwise order.
    ''' </summary>
    Public Sub DrawRoundRect(ByVal g As Graphics, ByVal p As Pen, ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single, ByVal radius As Single)
        Dim rr As New Drawing2D.GraphicsPath

        rr.AddLine(x + radius, y, x + width - (radius * 2), y)
        rr.AddArc(x + width - (radius * 2), y, radius * 2, radius * 2, 270, 90)
        rr.AddLine(x + width, y + radius, x + width, y + height - (radius * 2))
        rr.AddArc(x + width - (radius * 2), y + height - (radius * 2), radius * 2, radius * 2, 0, 90)
        rr.AddLine(x + width - (radius * 2), y + height, x + radius, y + height)
        rr.AddArc(x, y + height - (radius * 2), radius * 2, radius * 2, 90, 90)
        rr.AddLine(x, y + height - (radius * 2), x, y + radius)
        rr.AddArc(x, y, radius * 2, radius * 2, 180, 90)
        rr.CloseFigure()

        g.DrawPath(p, rr)
        rr.Dispose()
    End Sub

    ''' <summary>
    ''' Fills the client area with a diagonal gradient from white to pale blue, then draws Text at
    ''' (10,10); frmMain passes an empty string.
    ''' </summary>
    Public Sub DrawFormBackground(ByVal frm As Form, ByVal g As Graphics, ByVal Text As String)
        Dim w As Integer = frm.ClientRectangle.Width
        Dim h As Integer = frm.ClientRectangle.Height
        Dim Rect As New Rectangle(0, 0, w, h)
        Dim myLGB As New System.Drawing.Drawing2D.LinearGradientBrush(Rect, Color.White, Color.FromArgb(234, 238, 255), System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal)
        g.FillRectangle(myLGB, frm.ClientRectangle)
        Dim textBrush As New SolidBrush(Color.FromArgb(64, 64, 64))
        g.DrawString(Text, frm.Font, textBrush, 10, 10)
        myLGB.Dispose()
        textBrush.Dispose()
    End Sub
  
End Module
