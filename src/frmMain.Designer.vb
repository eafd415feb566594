<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents cmd_update_now As System.Windows.Forms.Button

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Friend WithEvents panel_update As System.Windows.Forms.Panel

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmMain))
        Me.cmd_update_now = New System.Windows.Forms.Button
        Me.panel_update = New System.Windows.Forms.Panel
        Me.SuspendLayout()
        '
        'cmd_update_now
        '
        Me.cmd_update_now.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmd_update_now.Location = New System.Drawing.Point(145, 104)
        Me.cmd_update_now.Name = "cmd_update_now"
        Me.cmd_update_now.Size = New System.Drawing.Size(80, 24)
        Me.cmd_update_now.TabIndex = 4
        Me.cmd_update_now.Text = "Update"
        '
        'panel_update
        '
        Me.panel_update.BackColor = System.Drawing.Color.Transparent
        Me.panel_update.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.panel_update.Location = New System.Drawing.Point(8, 8)
        Me.panel_update.Name = "panel_update"
        Me.panel_update.Size = New System.Drawing.Size(354, 88)
        Me.panel_update.TabIndex = 5
        '
        'frmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(370, 136)
        Me.Controls.Add(Me.panel_update)
        Me.Controls.Add(Me.cmd_update_now)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Auto Updater"
        Me.ResumeLayout(False)

    End Sub

End Class
