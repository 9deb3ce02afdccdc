<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ColdTurkey
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ColdTurkey))
        Me.web = New System.Windows.Forms.WebBrowser()
        Me.tray = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.trayMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.trayOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.trayAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.trayExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.feedbackTimer = New System.Timers.Timer()
        Me.alertTimer = New System.Timers.Timer()
        Me.timeWatchdog = New System.Timers.Timer()
        Me.trayMenu.SuspendLayout()
        CType(Me.feedbackTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.alertTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.timeWatchdog, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'web
        '
        Me.web.Dock = System.Windows.Forms.DockStyle.Fill
        Me.web.IsWebBrowserContextMenuEnabled = False
        Me.web.Location = New System.Drawing.Point(0, 0)
        Me.web.MinimumSize = New System.Drawing.Size(1022, 698)
        Me.web.Name = "web"
        Me.web.ScriptErrorsSuppressed = True
        Me.web.ScrollBarsEnabled = False
        Me.web.Size = New System.Drawing.Size(1022, 700)
        Me.web.TabIndex = 0
        '
        'tray
        '
        Me.tray.ContextMenuStrip = Me.trayMenu
        Me.tray.Icon = CType(resources.GetObject("tray.Icon"), System.Drawing.Icon)
        Me.tray.Text = "Cold Turkey"
        Me.tray.Visible = True
        '
        'trayMenu
        '
        Me.trayMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.trayOpen, Me.ToolStripSeparator1, Me.trayAbout, Me.trayExit})
        Me.trayMenu.Name = "ContextMenuStrip1"
        Me.trayMenu.Size = New System.Drawing.Size(114, 76)
        '
        'trayOpen
        '
        Me.trayOpen.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.trayOpen.Name = "trayOpen"
        Me.trayOpen.Size = New System.Drawing.Size(113, 22)
        Me.trayOpen.Text = "Open..."
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(110, 6)
        '
        'trayAbout
        '
        Me.trayAbout.Name = "trayAbout"
        Me.trayAbout.Size = New System.Drawing.Size(113, 22)
        Me.trayAbout.Text = "About"
        '
        'trayExit
        '
        Me.trayExit.Name = "trayExit"
        Me.trayExit.Size = New System.Drawing.Size(113, 22)
        Me.trayExit.Text = "Exit"
        '
        'feedbackTimer
        '
        Me.feedbackTimer.Enabled = True
        Me.feedbackTimer.Interval = 1000.0R
        Me.feedbackTimer.SynchronizingObject = Me
        '
        'alertTimer
        '
        Me.alertTimer.Enabled = True
        Me.alertTimer.Interval = 1000.0R
        Me.alertTimer.SynchronizingObject = Me
        '
        'timeWatchdog
        '
        Me.timeWatchdog.Enabled = True
        Me.timeWatchdog.Interval = 120000.0R
        Me.timeWatchdog.SynchronizingObject = Me
        '
        'ColdTurkey
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1008, 700)
        Me.Controls.Add(Me.web)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(1024, 700)
        Me.Name = "ColdTurkey"
        Me.Text = "Cold Turkey"
        Me.trayMenu.ResumeLayout(False)
        CType(Me.feedbackTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.alertTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.timeWatchdog, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents web As System.Windows.Forms.WebBrowser
    Friend WithEvents tray As System.Windows.Forms.NotifyIcon
    Friend WithEvents trayMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents trayExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents trayOpen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents feedbackTimer As System.Timers.Timer
    Friend WithEvents alertTimer As System.Timers.Timer
    Friend WithEvents timeWatchdog As System.Timers.Timer
    Friend WithEvents trayAbout As System.Windows.Forms.ToolStripMenuItem
End Class
