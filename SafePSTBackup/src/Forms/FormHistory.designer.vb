Namespace Forms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormHistory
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormHistory))
        Me.ButtonHelp = New System.Windows.Forms.Button
        Me.ButtonOK = New System.Windows.Forms.Button
        Me.ButtonCancel = New System.Windows.Forms.Button
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.GroupBoxSchedule = New System.Windows.Forms.GroupBox
        Me.LabelAtTime = New System.Windows.Forms.Label
        Me.DateTimeAtTimeMonth = New System.Windows.Forms.DateTimePicker
        Me.CheckBoxWed = New System.Windows.Forms.CheckBox
        Me.CheckBoxSat = New System.Windows.Forms.CheckBox
        Me.CheckBoxTue = New System.Windows.Forms.CheckBox
        Me.CheckBoxFri = New System.Windows.Forms.CheckBox
        Me.CheckBoxMon = New System.Windows.Forms.CheckBox
        Me.CheckBoxThu = New System.Windows.Forms.CheckBox
        Me.CheckBoxSun = New System.Windows.Forms.CheckBox
        Me.LabelDay1 = New System.Windows.Forms.Label
        Me.LabelMonth = New System.Windows.Forms.Label
        Me.LabelWeek = New System.Windows.Forms.Label
        Me.LabelDay = New System.Windows.Forms.Label
        Me.LabelEvery = New System.Windows.Forms.Label
        Me.CheckBoxTime3 = New System.Windows.Forms.CheckBox
        Me.CheckBoxTime2 = New System.Windows.Forms.CheckBox
        Me.CheckBoxTime1 = New System.Windows.Forms.CheckBox
        Me.DateTimePickerTime3 = New System.Windows.Forms.DateTimePicker
        Me.DateTimePickerTime2 = New System.Windows.Forms.DateTimePicker
        Me.DateTimePickerTime1 = New System.Windows.Forms.DateTimePicker
        Me.NumericUpDown1 = New System.Windows.Forms.NumericUpDown
        Me.Label3 = New System.Windows.Forms.Label
        Me.RadioButtonMonthly = New System.Windows.Forms.RadioButton
        Me.RadioButtonWeekly = New System.Windows.Forms.RadioButton
        Me.RadioButtonDaily = New System.Windows.Forms.RadioButton
        Me.GroupBoxRetention = New System.Windows.Forms.GroupBox
        Me.lblSizeSuffix = New System.Windows.Forms.Label
        Me.lblQuantitySuffix = New System.Windows.Forms.Label
        Me.EditSpace = New System.Windows.Forms.TextBox
        Me.EditQuantity = New System.Windows.Forms.TextBox
        Me.LimitSpace = New System.Windows.Forms.CheckBox
        Me.LimitQuantity = New System.Windows.Forms.CheckBox
        Me.Panel1.SuspendLayout()
        Me.GroupBoxSchedule.SuspendLayout()
        CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBoxRetention.SuspendLayout()
        Me.SuspendLayout()
        '
        'ButtonHelp
        '
        Me.ButtonHelp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonHelp.Location = New System.Drawing.Point(12, 385)
        Me.ButtonHelp.Name = "ButtonHelp"
        Me.ButtonHelp.Size = New System.Drawing.Size(75, 23)
        Me.ButtonHelp.TabIndex = 12
        Me.ButtonHelp.Text = "<Help>"
        Me.ButtonHelp.UseVisualStyleBackColor = True
        '
        'ButtonOK
        '
        Me.ButtonOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonOK.Location = New System.Drawing.Point(361, 385)
        Me.ButtonOK.Name = "ButtonOK"
        Me.ButtonOK.Size = New System.Drawing.Size(75, 23)
        Me.ButtonOK.TabIndex = 13
        Me.ButtonOK.Text = "<OK>"
        Me.ButtonOK.UseVisualStyleBackColor = True
        '
        'ButtonCancel
        '
        Me.ButtonCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonCancel.Location = New System.Drawing.Point(442, 385)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(75, 23)
        Me.ButtonCancel.TabIndex = 14
        Me.ButtonCancel.Text = "<Cancel>"
        Me.ButtonCancel.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.GroupBoxSchedule)
        Me.Panel1.Controls.Add(Me.GroupBoxRetention)
        Me.Panel1.Location = New System.Drawing.Point(12, 12)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(507, 355)
        Me.Panel1.TabIndex = 15
        '
        'GroupBoxSchedule
        '
        Me.GroupBoxSchedule.BackColor = System.Drawing.Color.Transparent
        Me.GroupBoxSchedule.Controls.Add(Me.LabelAtTime)
        Me.GroupBoxSchedule.Controls.Add(Me.DateTimeAtTimeMonth)
        Me.GroupBoxSchedule.Controls.Add(Me.CheckBoxWed)
        Me.GroupBoxSchedule.Controls.Add(Me.CheckBoxSat)
        Me.GroupBoxSchedule.Controls.Add(Me.CheckBoxTue)
        Me.GroupBoxSchedule.Controls.Add(Me.CheckBoxFri)
        Me.GroupBoxSchedule.Controls.Add(Me.CheckBoxMon)
        Me.GroupBoxSchedule.Controls.Add(Me.CheckBoxThu)
        Me.GroupBoxSchedule.Controls.Add(Me.CheckBoxSun)
        Me.GroupBoxSchedule.Controls.Add(Me.LabelDay1)
        Me.GroupBoxSchedule.Controls.Add(Me.LabelMonth)
        Me.GroupBoxSchedule.Controls.Add(Me.LabelWeek)
        Me.GroupBoxSchedule.Controls.Add(Me.LabelDay)
        Me.GroupBoxSchedule.Controls.Add(Me.LabelEvery)
        Me.GroupBoxSchedule.Controls.Add(Me.CheckBoxTime3)
        Me.GroupBoxSchedule.Controls.Add(Me.CheckBoxTime2)
        Me.GroupBoxSchedule.Controls.Add(Me.CheckBoxTime1)
        Me.GroupBoxSchedule.Controls.Add(Me.DateTimePickerTime3)
        Me.GroupBoxSchedule.Controls.Add(Me.DateTimePickerTime2)
        Me.GroupBoxSchedule.Controls.Add(Me.DateTimePickerTime1)
        Me.GroupBoxSchedule.Controls.Add(Me.NumericUpDown1)
        Me.GroupBoxSchedule.Controls.Add(Me.Label3)
        Me.GroupBoxSchedule.Controls.Add(Me.RadioButtonMonthly)
        Me.GroupBoxSchedule.Controls.Add(Me.RadioButtonWeekly)
        Me.GroupBoxSchedule.Controls.Add(Me.RadioButtonDaily)
        Me.GroupBoxSchedule.Location = New System.Drawing.Point(3, 3)
        Me.GroupBoxSchedule.Name = "GroupBoxSchedule"
        Me.GroupBoxSchedule.Size = New System.Drawing.Size(499, 176)
        Me.GroupBoxSchedule.TabIndex = 13
        Me.GroupBoxSchedule.TabStop = False
        Me.GroupBoxSchedule.Text = "<Schedule creating new full backup:>"
        '
        'LabelAtTime
        '
        Me.LabelAtTime.AutoSize = True
        Me.LabelAtTime.Location = New System.Drawing.Point(325, 53)
        Me.LabelAtTime.Name = "LabelAtTime"
        Me.LabelAtTime.Size = New System.Drawing.Size(39, 13)
        Me.LabelAtTime.TabIndex = 27
        Me.LabelAtTime.Text = "Label1"
        '
        'DateTimeAtTimeMonth
        '
        Me.DateTimeAtTimeMonth.CustomFormat = "hh:mm tt"
        Me.DateTimeAtTimeMonth.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.DateTimeAtTimeMonth.Location = New System.Drawing.Point(402, 49)
        Me.DateTimeAtTimeMonth.Name = "DateTimeAtTimeMonth"
        Me.DateTimeAtTimeMonth.ShowUpDown = True
        Me.DateTimeAtTimeMonth.Size = New System.Drawing.Size(87, 20)
        Me.DateTimeAtTimeMonth.TabIndex = 26
        Me.DateTimeAtTimeMonth.Value = New Date(2008, 5, 30, 16, 0, 0, 0)
        Me.DateTimeAtTimeMonth.Visible = False
        '
        'CheckBoxWed
        '
        Me.CheckBoxWed.AutoSize = True
        Me.CheckBoxWed.Checked = True
        Me.CheckBoxWed.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxWed.Location = New System.Drawing.Point(405, 109)
        Me.CheckBoxWed.Name = "CheckBoxWed"
        Me.CheckBoxWed.Size = New System.Drawing.Size(81, 17)
        Me.CheckBoxWed.TabIndex = 25
        Me.CheckBoxWed.Text = "CheckBox7"
        Me.CheckBoxWed.UseVisualStyleBackColor = True
        '
        'CheckBoxSat
        '
        Me.CheckBoxSat.AutoSize = True
        Me.CheckBoxSat.Checked = True
        Me.CheckBoxSat.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxSat.Location = New System.Drawing.Point(318, 141)
        Me.CheckBoxSat.Name = "CheckBoxSat"
        Me.CheckBoxSat.Size = New System.Drawing.Size(81, 17)
        Me.CheckBoxSat.TabIndex = 24
        Me.CheckBoxSat.Text = "CheckBox6"
        Me.CheckBoxSat.UseVisualStyleBackColor = True
        '
        'CheckBoxTue
        '
        Me.CheckBoxTue.AutoSize = True
        Me.CheckBoxTue.Checked = True
        Me.CheckBoxTue.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxTue.Location = New System.Drawing.Point(318, 109)
        Me.CheckBoxTue.Name = "CheckBoxTue"
        Me.CheckBoxTue.Size = New System.Drawing.Size(81, 17)
        Me.CheckBoxTue.TabIndex = 23
        Me.CheckBoxTue.Text = "CheckBox5"
        Me.CheckBoxTue.UseVisualStyleBackColor = True
        '
        'CheckBoxFri
        '
        Me.CheckBoxFri.AutoSize = True
        Me.CheckBoxFri.Checked = True
        Me.CheckBoxFri.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxFri.Location = New System.Drawing.Point(231, 141)
        Me.CheckBoxFri.Name = "CheckBoxFri"
        Me.CheckBoxFri.Size = New System.Drawing.Size(81, 17)
        Me.CheckBoxFri.TabIndex = 22
        Me.CheckBoxFri.Text = "CheckBox4"
        Me.CheckBoxFri.UseVisualStyleBackColor = True
        '
        'CheckBoxMon
        '
        Me.CheckBoxMon.AutoSize = True
        Me.CheckBoxMon.Checked = True
        Me.CheckBoxMon.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxMon.Location = New System.Drawing.Point(231, 109)
        Me.CheckBoxMon.Name = "CheckBoxMon"
        Me.CheckBoxMon.Size = New System.Drawing.Size(81, 17)
        Me.CheckBoxMon.TabIndex = 21
        Me.CheckBoxMon.Text = "CheckBox3"
        Me.CheckBoxMon.UseVisualStyleBackColor = True
        '
        'CheckBoxThu
        '
        Me.CheckBoxThu.AutoSize = True
        Me.CheckBoxThu.Checked = True
        Me.CheckBoxThu.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxThu.Location = New System.Drawing.Point(144, 141)
        Me.CheckBoxThu.Name = "CheckBoxThu"
        Me.CheckBoxThu.Size = New System.Drawing.Size(81, 17)
        Me.CheckBoxThu.TabIndex = 20
        Me.CheckBoxThu.Text = "CheckBox2"
        Me.CheckBoxThu.UseVisualStyleBackColor = True
        '
        'CheckBoxSun
        '
        Me.CheckBoxSun.AutoSize = True
        Me.CheckBoxSun.Checked = True
        Me.CheckBoxSun.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxSun.Location = New System.Drawing.Point(144, 109)
        Me.CheckBoxSun.Name = "CheckBoxSun"
        Me.CheckBoxSun.Size = New System.Drawing.Size(81, 17)
        Me.CheckBoxSun.TabIndex = 19
        Me.CheckBoxSun.Text = "CheckBox1"
        Me.CheckBoxSun.UseVisualStyleBackColor = True
        '
        'LabelDay1
        '
        Me.LabelDay1.AutoSize = True
        Me.LabelDay1.Location = New System.Drawing.Point(133, 53)
        Me.LabelDay1.Name = "LabelDay1"
        Me.LabelDay1.Size = New System.Drawing.Size(34, 13)
        Me.LabelDay1.TabIndex = 18
        Me.LabelDay1.Text = "Every"
        '
        'LabelMonth
        '
        Me.LabelMonth.AutoSize = True
        Me.LabelMonth.Location = New System.Drawing.Point(242, 53)
        Me.LabelMonth.Name = "LabelMonth"
        Me.LabelMonth.Size = New System.Drawing.Size(39, 13)
        Me.LabelMonth.TabIndex = 17
        Me.LabelMonth.Text = "Label2"
        '
        'LabelWeek
        '
        Me.LabelWeek.AutoSize = True
        Me.LabelWeek.Location = New System.Drawing.Point(242, 53)
        Me.LabelWeek.Name = "LabelWeek"
        Me.LabelWeek.Size = New System.Drawing.Size(39, 13)
        Me.LabelWeek.TabIndex = 16
        Me.LabelWeek.Text = "Label2"
        '
        'LabelDay
        '
        Me.LabelDay.AutoSize = True
        Me.LabelDay.Location = New System.Drawing.Point(242, 53)
        Me.LabelDay.Name = "LabelDay"
        Me.LabelDay.Size = New System.Drawing.Size(39, 13)
        Me.LabelDay.TabIndex = 15
        Me.LabelDay.Text = "Label2"
        '
        'LabelEvery
        '
        Me.LabelEvery.AutoSize = True
        Me.LabelEvery.Location = New System.Drawing.Point(133, 53)
        Me.LabelEvery.Name = "LabelEvery"
        Me.LabelEvery.Size = New System.Drawing.Size(34, 13)
        Me.LabelEvery.TabIndex = 14
        Me.LabelEvery.Text = "Every"
        '
        'CheckBoxTime3
        '
        Me.CheckBoxTime3.AutoSize = True
        Me.CheckBoxTime3.Checked = True
        Me.CheckBoxTime3.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxTime3.Location = New System.Drawing.Point(297, 79)
        Me.CheckBoxTime3.Name = "CheckBoxTime3"
        Me.CheckBoxTime3.Size = New System.Drawing.Size(81, 17)
        Me.CheckBoxTime3.TabIndex = 13
        Me.CheckBoxTime3.Text = "CheckBox3"
        Me.CheckBoxTime3.UseVisualStyleBackColor = True
        Me.CheckBoxTime3.Visible = False
        '
        'CheckBoxTime2
        '
        Me.CheckBoxTime2.AutoSize = True
        Me.CheckBoxTime2.Checked = True
        Me.CheckBoxTime2.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxTime2.Location = New System.Drawing.Point(297, 52)
        Me.CheckBoxTime2.Name = "CheckBoxTime2"
        Me.CheckBoxTime2.Size = New System.Drawing.Size(81, 17)
        Me.CheckBoxTime2.TabIndex = 12
        Me.CheckBoxTime2.Text = "CheckBox2"
        Me.CheckBoxTime2.UseVisualStyleBackColor = True
        Me.CheckBoxTime2.Visible = False
        '
        'CheckBoxTime1
        '
        Me.CheckBoxTime1.AutoSize = True
        Me.CheckBoxTime1.Checked = True
        Me.CheckBoxTime1.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxTime1.Location = New System.Drawing.Point(297, 26)
        Me.CheckBoxTime1.Name = "CheckBoxTime1"
        Me.CheckBoxTime1.Size = New System.Drawing.Size(81, 17)
        Me.CheckBoxTime1.TabIndex = 11
        Me.CheckBoxTime1.Text = "CheckBox1"
        Me.CheckBoxTime1.UseVisualStyleBackColor = True
        Me.CheckBoxTime1.Visible = False
        '
        'DateTimePickerTime3
        '
        Me.DateTimePickerTime3.CustomFormat = "hh:mm tt"
        Me.DateTimePickerTime3.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.DateTimePickerTime3.Location = New System.Drawing.Point(402, 76)
        Me.DateTimePickerTime3.Name = "DateTimePickerTime3"
        Me.DateTimePickerTime3.ShowUpDown = True
        Me.DateTimePickerTime3.Size = New System.Drawing.Size(87, 20)
        Me.DateTimePickerTime3.TabIndex = 10
        Me.DateTimePickerTime3.Value = New Date(2008, 5, 30, 17, 0, 0, 0)
        Me.DateTimePickerTime3.Visible = False
        '
        'DateTimePickerTime2
        '
        Me.DateTimePickerTime2.CustomFormat = "hh:mm tt"
        Me.DateTimePickerTime2.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.DateTimePickerTime2.Location = New System.Drawing.Point(402, 49)
        Me.DateTimePickerTime2.Name = "DateTimePickerTime2"
        Me.DateTimePickerTime2.ShowUpDown = True
        Me.DateTimePickerTime2.Size = New System.Drawing.Size(87, 20)
        Me.DateTimePickerTime2.TabIndex = 9
        Me.DateTimePickerTime2.Value = New Date(2008, 5, 30, 13, 0, 0, 0)
        Me.DateTimePickerTime2.Visible = False
        '
        'DateTimePickerTime1
        '
        Me.DateTimePickerTime1.CustomFormat = "hh:mm tt"
        Me.DateTimePickerTime1.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.DateTimePickerTime1.Location = New System.Drawing.Point(402, 23)
        Me.DateTimePickerTime1.Name = "DateTimePickerTime1"
        Me.DateTimePickerTime1.ShowUpDown = True
        Me.DateTimePickerTime1.Size = New System.Drawing.Size(87, 20)
        Me.DateTimePickerTime1.TabIndex = 8
        Me.DateTimePickerTime1.TabStop = False
        Me.DateTimePickerTime1.Value = New Date(2009, 1, 12, 8, 30, 0, 0)
        Me.DateTimePickerTime1.Visible = False
        '
        'NumericUpDown1
        '
        Me.NumericUpDown1.Location = New System.Drawing.Point(198, 50)
        Me.NumericUpDown1.Maximum = New Decimal(New Integer() {31, 0, 0, 0})
        Me.NumericUpDown1.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDown1.Name = "NumericUpDown1"
        Me.NumericUpDown1.Size = New System.Drawing.Size(38, 20)
        Me.NumericUpDown1.TabIndex = 7
        Me.NumericUpDown1.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.SystemColors.InactiveBorder
        Me.Label3.Location = New System.Drawing.Point(130, 30)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(1, 87)
        Me.Label3.TabIndex = 4
        '
        'RadioButtonMonthly
        '
        Me.RadioButtonMonthly.AutoSize = True
        Me.RadioButtonMonthly.Location = New System.Drawing.Point(15, 76)
        Me.RadioButtonMonthly.Name = "RadioButtonMonthly"
        Me.RadioButtonMonthly.Size = New System.Drawing.Size(62, 17)
        Me.RadioButtonMonthly.TabIndex = 3
        Me.RadioButtonMonthly.Text = "Monthly"
        Me.RadioButtonMonthly.UseVisualStyleBackColor = True
        '
        'RadioButtonWeekly
        '
        Me.RadioButtonWeekly.AutoSize = True
        Me.RadioButtonWeekly.Location = New System.Drawing.Point(15, 53)
        Me.RadioButtonWeekly.Name = "RadioButtonWeekly"
        Me.RadioButtonWeekly.Size = New System.Drawing.Size(61, 17)
        Me.RadioButtonWeekly.TabIndex = 2
        Me.RadioButtonWeekly.Text = "Weekly"
        Me.RadioButtonWeekly.UseVisualStyleBackColor = True
        '
        'RadioButtonDaily
        '
        Me.RadioButtonDaily.AutoSize = True
        Me.RadioButtonDaily.Location = New System.Drawing.Point(15, 30)
        Me.RadioButtonDaily.Name = "RadioButtonDaily"
        Me.RadioButtonDaily.Size = New System.Drawing.Size(48, 17)
        Me.RadioButtonDaily.TabIndex = 1
        Me.RadioButtonDaily.Text = "Daily"
        Me.RadioButtonDaily.UseVisualStyleBackColor = True
        '
        'GroupBoxRetention
        '
        Me.GroupBoxRetention.BackColor = System.Drawing.Color.Transparent
        Me.GroupBoxRetention.Controls.Add(Me.lblSizeSuffix)
        Me.GroupBoxRetention.Controls.Add(Me.lblQuantitySuffix)
        Me.GroupBoxRetention.Controls.Add(Me.EditSpace)
        Me.GroupBoxRetention.Controls.Add(Me.EditQuantity)
        Me.GroupBoxRetention.Controls.Add(Me.LimitSpace)
        Me.GroupBoxRetention.Controls.Add(Me.LimitQuantity)
        Me.GroupBoxRetention.Location = New System.Drawing.Point(3, 185)
        Me.GroupBoxRetention.Name = "GroupBoxRetention"
        Me.GroupBoxRetention.Size = New System.Drawing.Size(499, 165)
        Me.GroupBoxRetention.TabIndex = 12
        Me.GroupBoxRetention.TabStop = False
        Me.GroupBoxRetention.Text = "<Retention options:>"
        '
        'lblSizeSuffix
        '
        Me.lblSizeSuffix.AutoSize = True
        Me.lblSizeSuffix.Location = New System.Drawing.Point(131, 130)
        Me.lblSizeSuffix.Name = "lblSizeSuffix"
        Me.lblSizeSuffix.Size = New System.Drawing.Size(22, 13)
        Me.lblSizeSuffix.TabIndex = 5
        Me.lblSizeSuffix.Text = "GB"
        '
        'lblQuantitySuffix
        '
        Me.lblQuantitySuffix.AutoSize = True
        Me.lblQuantitySuffix.Location = New System.Drawing.Point(131, 64)
        Me.lblQuantitySuffix.Name = "lblQuantitySuffix"
        Me.lblQuantitySuffix.Size = New System.Drawing.Size(51, 13)
        Me.lblQuantitySuffix.TabIndex = 4
        Me.lblQuantitySuffix.Text = "backups."
        '
        'EditSpace
        '
        Me.EditSpace.Location = New System.Drawing.Point(90, 127)
        Me.EditSpace.Name = "EditSpace"
        Me.EditSpace.Size = New System.Drawing.Size(35, 20)
        Me.EditSpace.TabIndex = 3
        Me.EditSpace.Text = "30"
        Me.EditSpace.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'EditQuantity
        '
        Me.EditQuantity.Location = New System.Drawing.Point(90, 61)
        Me.EditQuantity.MaxLength = 5
        Me.EditQuantity.Name = "EditQuantity"
        Me.EditQuantity.Size = New System.Drawing.Size(35, 20)
        Me.EditQuantity.TabIndex = 2
        Me.EditQuantity.Text = "10"
        Me.EditQuantity.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'LimitSpace
        '
        Me.LimitSpace.CheckAlign = System.Drawing.ContentAlignment.TopLeft
        Me.LimitSpace.Location = New System.Drawing.Point(15, 91)
        Me.LimitSpace.Name = "LimitSpace"
        Me.LimitSpace.Size = New System.Drawing.Size(471, 30)
        Me.LimitSpace.TabIndex = 1
        Me.LimitSpace.Text = "Limit backup space to GB. After exceeding this limit the oldest backup will be de" & _
            "leted."
        Me.LimitSpace.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.LimitSpace.UseVisualStyleBackColor = True
        '
        'LimitQuantity
        '
        Me.LimitQuantity.CheckAlign = System.Drawing.ContentAlignment.TopLeft
        Me.LimitQuantity.Location = New System.Drawing.Point(15, 25)
        Me.LimitQuantity.Name = "LimitQuantity"
        Me.LimitQuantity.Size = New System.Drawing.Size(471, 30)
        Me.LimitQuantity.TabIndex = 0
        Me.LimitQuantity.Text = "Keep the last backups (the oldest will be deleted)."
        Me.LimitQuantity.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.LimitQuantity.UseVisualStyleBackColor = True
        '
        'FormHistory
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(527, 420)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.ButtonOK)
        Me.Controls.Add(Me.ButtonHelp)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormHistory"
        Me.Padding = New System.Windows.Forms.Padding(5, 5, 5, 0)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Safe PST Backup Free History Options"
        Me.Panel1.ResumeLayout(False)
        Me.GroupBoxSchedule.ResumeLayout(False)
        Me.GroupBoxSchedule.PerformLayout()
        CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxRetention.ResumeLayout(False)
        Me.GroupBoxRetention.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ButtonHelp As System.Windows.Forms.Button
    Friend WithEvents ButtonOK As System.Windows.Forms.Button
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents GroupBoxSchedule As System.Windows.Forms.GroupBox
    Friend WithEvents LabelAtTime As System.Windows.Forms.Label
    Friend WithEvents DateTimeAtTimeMonth As System.Windows.Forms.DateTimePicker
    Friend WithEvents CheckBoxWed As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxSat As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxTue As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxFri As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxMon As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxThu As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxSun As System.Windows.Forms.CheckBox
    Friend WithEvents LabelDay1 As System.Windows.Forms.Label
    Friend WithEvents LabelMonth As System.Windows.Forms.Label
    Friend WithEvents LabelWeek As System.Windows.Forms.Label
    Friend WithEvents LabelDay As System.Windows.Forms.Label
    Friend WithEvents LabelEvery As System.Windows.Forms.Label
    Friend WithEvents CheckBoxTime3 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxTime2 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxTime1 As System.Windows.Forms.CheckBox
    Friend WithEvents DateTimePickerTime3 As System.Windows.Forms.DateTimePicker
    Friend WithEvents DateTimePickerTime2 As System.Windows.Forms.DateTimePicker
    Friend WithEvents DateTimePickerTime1 As System.Windows.Forms.DateTimePicker
    Friend WithEvents NumericUpDown1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents RadioButtonMonthly As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonWeekly As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonDaily As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBoxRetention As System.Windows.Forms.GroupBox
    Friend WithEvents EditSpace As System.Windows.Forms.TextBox
    Friend WithEvents EditQuantity As System.Windows.Forms.TextBox
    Friend WithEvents LimitSpace As System.Windows.Forms.CheckBox
    Friend WithEvents LimitQuantity As System.Windows.Forms.CheckBox
    Friend WithEvents lblSizeSuffix As System.Windows.Forms.Label
    Friend WithEvents lblQuantitySuffix As System.Windows.Forms.Label
End Class
End Namespace
