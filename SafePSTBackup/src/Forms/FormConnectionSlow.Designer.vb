Namespace Forms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormConnectionSlow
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormConnectionSlow))
        Me.lblBody = New System.Windows.Forms.Label()
        Me.iconBox = New System.Windows.Forms.PictureBox()
        Me.btnContinue = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.doNotShowAgain = New System.Windows.Forms.CheckBox()
        Me.lblAutoClose = New System.Windows.Forms.Label()
        Me.timeoutTimer = New System.Windows.Forms.Timer(Me.components)
        Me.lblNote = New System.Windows.Forms.Label()
        CType(Me.iconBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblBody
        '
        Me.lblBody.Location = New System.Drawing.Point(57, 16)
        Me.lblBody.MaximumSize = New System.Drawing.Size(400, 180)
        Me.lblBody.Name = "lblBody"
        Me.lblBody.Size = New System.Drawing.Size(388, 51)
        Me.lblBody.TabIndex = 0
        Me.lblBody.Text = "It seems that connection required to perform backup is slow.  This might take a l" & _
            "ong time for the backup to finish. Do you want to continue the backup anyway?"
        '
        'iconBox
        '
        Me.iconBox.Location = New System.Drawing.Point(16, 16)
        Me.iconBox.Name = "iconBox"
        Me.iconBox.Size = New System.Drawing.Size(32, 32)
        Me.iconBox.TabIndex = 1
        Me.iconBox.TabStop = False
        '
        'btnContinue
        '
        Me.btnContinue.AutoSize = True
        Me.btnContinue.Location = New System.Drawing.Point(121, 70)
        Me.btnContinue.Name = "btnContinue"
        Me.btnContinue.Size = New System.Drawing.Size(102, 23)
        Me.btnContinue.TabIndex = 2
        Me.btnContinue.Text = "Continue Anyway"
        Me.btnContinue.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.AutoSize = True
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(272, 70)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(86, 23)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Cancel Backup"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'doNotShowAgain
        '
        Me.doNotShowAgain.AutoSize = True
        Me.doNotShowAgain.Location = New System.Drawing.Point(60, 107)
        Me.doNotShowAgain.Name = "doNotShowAgain"
        Me.doNotShowAgain.Size = New System.Drawing.Size(310, 17)
        Me.doNotShowAgain.TabIndex = 4
        Me.doNotShowAgain.Text = "Do not show this dialog again, apply selected action always"
        Me.doNotShowAgain.UseVisualStyleBackColor = True
        '
        'lblAutoClose
        '
        Me.lblAutoClose.AutoSize = True
        Me.lblAutoClose.Location = New System.Drawing.Point(57, 159)
        Me.lblAutoClose.Name = "lblAutoClose"
        Me.lblAutoClose.Size = New System.Drawing.Size(0, 13)
        Me.lblAutoClose.TabIndex = 6
        '
        'timeoutTimer
        '
        Me.timeoutTimer.Interval = 1000
        '
        'lblNote
        '
        Me.lblNote.AutoSize = True
        Me.lblNote.Location = New System.Drawing.Point(60, 131)
        Me.lblNote.Name = "lblNote"
        Me.lblNote.Size = New System.Drawing.Size(300, 13)
        Me.lblNote.TabIndex = 7
        Me.lblNote.Text = "You will be able to change this option from ""Options"" window."
        '
        'FormConnectionSlow
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(457, 181)
        Me.Controls.Add(Me.lblNote)
        Me.Controls.Add(Me.lblAutoClose)
        Me.Controls.Add(Me.doNotShowAgain)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnContinue)
        Me.Controls.Add(Me.iconBox)
        Me.Controls.Add(Me.lblBody)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormConnectionSlow"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "FormConnectionSlow"
        CType(Me.iconBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblBody As System.Windows.Forms.Label
    Friend WithEvents iconBox As System.Windows.Forms.PictureBox
    Friend WithEvents btnContinue As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents doNotShowAgain As System.Windows.Forms.CheckBox
    Friend WithEvents lblAutoClose As System.Windows.Forms.Label
    Friend WithEvents timeoutTimer As System.Windows.Forms.Timer
    Friend WithEvents lblNote As System.Windows.Forms.Label
End Class
End Namespace
