<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class TTManager
    Inherits System.Windows.Forms.Form

    'Форма переопределяет dispose для очистки списка компонентов.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Является обязательной для конструктора форм Windows Forms
    Private components As System.ComponentModel.IContainer

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TTManager))
        Me.TrayIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.MyContextMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ServiceOperation = New System.Windows.Forms.ToolStripMenuItem()
        Me.LaunchWebConsoleToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CreateCountersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.Timer = New System.Windows.Forms.Timer(Me.components)
        Me.ServiceController = New System.ServiceProcess.ServiceController()
        Me.ImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.MyContextMenuStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'TrayIcon
        '
        Me.TrayIcon.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.TrayIcon.ContextMenuStrip = Me.MyContextMenuStrip
        Me.TrayIcon.Icon = CType(resources.GetObject("TrayIcon.Icon"), System.Drawing.Icon)
        Me.TrayIcon.Text = "TekTape"
        '
        'MyContextMenuStrip
        '
        Me.MyContextMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ServiceOperation, Me.LaunchWebConsoleToolStripMenuItem, Me.CreateCountersToolStripMenuItem, Me.ExitMenu})
        Me.MyContextMenuStrip.Name = "ContextMenuStrip"
        Me.MyContextMenuStrip.Size = New System.Drawing.Size(183, 114)
        '
        'ServiceOperation
        '
        Me.ServiceOperation.Image = CType(resources.GetObject("ServiceOperation.Image"), System.Drawing.Image)
        Me.ServiceOperation.Name = "ServiceOperation"
        Me.ServiceOperation.Size = New System.Drawing.Size(182, 22)
        Me.ServiceOperation.Text = "Start Service"
        '
        'LaunchWebConsoleToolStripMenuItem
        '
        Me.LaunchWebConsoleToolStripMenuItem.Enabled = False
        Me.LaunchWebConsoleToolStripMenuItem.Image = Global.TTManager.My.Resources.Resources.Web
        Me.LaunchWebConsoleToolStripMenuItem.Name = "LaunchWebConsoleToolStripMenuItem"
        Me.LaunchWebConsoleToolStripMenuItem.Size = New System.Drawing.Size(182, 22)
        Me.LaunchWebConsoleToolStripMenuItem.Text = "&Launch web console"
        '
        'CreateCountersToolStripMenuItem
        '
        Me.CreateCountersToolStripMenuItem.Image = Global.TTManager.My.Resources.Resources.NewDocumentHS
        Me.CreateCountersToolStripMenuItem.Name = "CreateCountersToolStripMenuItem"
        Me.CreateCountersToolStripMenuItem.Size = New System.Drawing.Size(182, 22)
        Me.CreateCountersToolStripMenuItem.Text = "Rebuild Counters"
        '
        'ExitMenu
        '
        Me.ExitMenu.Name = "ExitMenu"
        Me.ExitMenu.Size = New System.Drawing.Size(182, 22)
        Me.ExitMenu.Text = "E&xit"
        '
        'Timer
        '
        Me.Timer.Interval = 1000
        '
        'ServiceController
        '
        Me.ServiceController.ServiceName = "TekTape"
        '
        'ImageList
        '
        Me.ImageList.ImageStream = CType(resources.GetObject("ImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList.Images.SetKeyName(0, "PlayHS.png")
        Me.ImageList.Images.SetKeyName(1, "StopHS.png")
        '
        'TTManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(217, 94)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "TTManager"
        Me.Text = "TekTape Manager"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.MyContextMenuStrip.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents TrayIcon As NotifyIcon
    Friend WithEvents MyContextMenuStrip As ContextMenuStrip
    Friend WithEvents ServiceOperation As ToolStripMenuItem
    Friend WithEvents ExitMenu As ToolStripMenuItem
    Friend WithEvents Timer As Timer
    Friend WithEvents ServiceController As ServiceProcess.ServiceController
    Friend WithEvents LaunchWebConsoleToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ImageList As ImageList
    Friend WithEvents CreateCountersToolStripMenuItem As ToolStripMenuItem
End Class
