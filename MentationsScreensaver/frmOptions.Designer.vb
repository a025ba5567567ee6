Partial Class frmOptions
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
    'It can be modified using the Windows Form Designer.  Do not modify it
    'using the code editor.
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents chkStartMentations As System.Windows.Forms.CheckBox
    Friend WithEvents lblMentationsLocation As System.Windows.Forms.Label
    Friend WithEvents btnMentationsLocation As System.Windows.Forms.Button
    Friend WithEvents lblMentationsLocationInput As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmOptions))
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.chkStartMentations = New System.Windows.Forms.CheckBox
        Me.lblMentationsLocation = New System.Windows.Forms.Label
        Me.btnMentationsLocation = New System.Windows.Forms.Button
        Me.lblMentationsLocationInput = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'btnCancel
        '
        Me.btnCancel.BackColor = System.Drawing.Color.Transparent
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(448, 72)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(56, 25)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Cancel"
        '
        'btnOK
        '
        Me.btnOK.BackColor = System.Drawing.Color.Transparent
        Me.btnOK.Location = New System.Drawing.Point(384, 72)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(56, 25)
        Me.btnOK.TabIndex = 2
        Me.btnOK.Text = "OK"
        '
        'chkStartMentations
        '
        Me.chkStartMentations.BackColor = System.Drawing.Color.Transparent
        Me.chkStartMentations.Location = New System.Drawing.Point(133, 42)
        Me.chkStartMentations.Name = "chkStartMentations"
        Me.chkStartMentations.Size = New System.Drawing.Size(265, 24)
        Me.chkStartMentations.TabIndex = 0
        Me.chkStartMentations.Text = "Start Mentations if it is not already running."
        '
        'lblMentationsLocation
        '
        Me.lblMentationsLocation.BackColor = System.Drawing.Color.Transparent
        Me.lblMentationsLocation.Location = New System.Drawing.Point(9, 19)
        Me.lblMentationsLocation.Name = "lblMentationsLocation"
        Me.lblMentationsLocation.Size = New System.Drawing.Size(119, 15)
        Me.lblMentationsLocation.TabIndex = 16
        Me.lblMentationsLocation.Text = "Mentations Location:"
        Me.lblMentationsLocation.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnMentationsLocation
        '
        Me.btnMentationsLocation.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnMentationsLocation.Location = New System.Drawing.Point(480, 14)
        Me.btnMentationsLocation.Name = "btnMentationsLocation"
        Me.btnMentationsLocation.Size = New System.Drawing.Size(24, 24)
        Me.btnMentationsLocation.TabIndex = 1
        Me.btnMentationsLocation.Text = "..."
        '
        'lblMentationsLocationInput
        '
        Me.lblMentationsLocationInput.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblMentationsLocationInput.Location = New System.Drawing.Point(132, 15)
        Me.lblMentationsLocationInput.Name = "lblMentationsLocationInput"
        Me.lblMentationsLocationInput.Size = New System.Drawing.Size(341, 22)
        Me.lblMentationsLocationInput.TabIndex = 0
        '
        'frmOptions
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 17)
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(518, 112)
        Me.Controls.Add(Me.lblMentationsLocationInput)
        Me.Controls.Add(Me.btnMentationsLocation)
        Me.Controls.Add(Me.lblMentationsLocation)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.chkStartMentations)
        Me.Font = New System.Drawing.Font("Lucida Sans Unicode", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmOptions"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Mentations Screensaver Options"
        Me.ResumeLayout(False)

    End Sub

End Class
