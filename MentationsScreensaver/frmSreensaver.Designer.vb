Partial Public Class frmSreensaver
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents picMentations As System.Windows.Forms.PictureBox
    Friend WithEvents tmrScreensaver As System.Timers.Timer
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmSreensaver))
        Me.picMentations = New System.Windows.Forms.PictureBox()
        Me.tmrScreensaver = New System.Timers.Timer()
        CType(Me.tmrScreensaver, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'picMentations
        '
        Me.picMentations.Image = CType(resources.GetObject("picMentations.Image"), System.Drawing.Image)
        Me.picMentations.Location = New System.Drawing.Point(38, 37)
        Me.picMentations.Name = "picMentations"
        Me.picMentations.Size = New System.Drawing.Size(296, 296)
        Me.picMentations.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picMentations.TabIndex = 0
        Me.picMentations.TabStop = False
        '
        'tmrScreensaver
        '
        Me.tmrScreensaver.Interval = 10000
        Me.tmrScreensaver.SynchronizingObject = Me
        '
        'frmSreensaver
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(374, 371)
        Me.Controls.Add(Me.picMentations)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSreensaver"
        Me.ShowInTaskbar = False
        Me.Text = "Mentations Screensaver"
        Me.TopMost = True
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        CType(Me.tmrScreensaver, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
