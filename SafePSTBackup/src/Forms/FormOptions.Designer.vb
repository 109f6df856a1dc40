Namespace Forms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormOptions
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
        Me.ButtonHelp = New System.Windows.Forms.Button
        Me.ButtonOK = New System.Windows.Forms.Button
        Me.ButtonCancel = New System.Windows.Forms.Button
        Me.TabControlOptions = New System.Windows.Forms.TabControl
        Me.TabPageSchedule = New System.Windows.Forms.TabPage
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
        Me.LabelTab1Every = New System.Windows.Forms.Label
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
        Me.GroupBoxHistory = New System.Windows.Forms.GroupBox
        Me.ButtonHistory = New System.Windows.Forms.Button
        Me.CheckBoxEnableHistory = New System.Windows.Forms.CheckBox
        Me.TabPageOutlook = New System.Windows.Forms.TabPage
        Me.CheckBoxSavePassword = New System.Windows.Forms.CheckBox
        Me.ButtonFolders = New System.Windows.Forms.Button
        Me.ListViewPst = New System.Windows.Forms.ListView
        Me.ColumnHeaderName = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeaderPath = New System.Windows.Forms.ColumnHeader
        Me.LabelPst = New System.Windows.Forms.Label
        Me.TabPageFilters = New System.Windows.Forms.TabPage
        Me.CheckBoxDeleteDeletedFolders = New System.Windows.Forms.CheckBox
        Me.CheckBoxDeleteDeletedItems = New System.Windows.Forms.CheckBox
        Me.GroupBoxMonths = New System.Windows.Forms.GroupBox
        Me.NumericMonthsJournal = New System.Windows.Forms.NumericUpDown
        Me.NumericMonthsTasks = New System.Windows.Forms.NumericUpDown
        Me.NumericMonthsCalendar = New System.Windows.Forms.NumericUpDown
        Me.NumericMonthsMails = New System.Windows.Forms.NumericUpDown
        Me.NumericMonthsAll = New System.Windows.Forms.NumericUpDown
        Me.LabelMonthsJournal = New System.Windows.Forms.Label
        Me.LabelMonthsTasks = New System.Windows.Forms.Label
        Me.LabelMonthsCalendar = New System.Windows.Forms.Label
        Me.LabelMonthsMails = New System.Windows.Forms.Label
        Me.LabelMonthsAll = New System.Windows.Forms.Label
        Me.CheckBoxSyncCustomForms = New System.Windows.Forms.CheckBox
        Me.CheckBoxSyncPrivateItems = New System.Windows.Forms.CheckBox
        Me.TabControlOptions.SuspendLayout()
        Me.TabPageSchedule.SuspendLayout()
        Me.GroupBoxSchedule.SuspendLayout()
        CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBoxHistory.SuspendLayout()
        Me.TabPageOutlook.SuspendLayout()
        Me.TabPageFilters.SuspendLayout()
        Me.GroupBoxMonths.SuspendLayout()
        CType(Me.NumericMonthsJournal, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericMonthsTasks, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericMonthsCalendar, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericMonthsMails, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericMonthsAll, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ButtonHelp
        '
        Me.ButtonHelp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonHelp.Location = New System.Drawing.Point(12, 385)
        Me.ButtonHelp.Name = "ButtonHelp"
        Me.ButtonHelp.Size = New System.Drawing.Size(75, 23)
        Me.ButtonHelp.TabIndex = 1
        Me.ButtonHelp.Text = "&Help"
        Me.ButtonHelp.UseVisualStyleBackColor = True
        '
        'ButtonOK
        '
        Me.ButtonOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonOK.Location = New System.Drawing.Point(363, 385)
        Me.ButtonOK.Name = "ButtonOK"
        Me.ButtonOK.Size = New System.Drawing.Size(75, 23)
        Me.ButtonOK.TabIndex = 2
        Me.ButtonOK.Text = "OK"
        Me.ButtonOK.UseVisualStyleBackColor = True
        '
        'ButtonCancel
        '
        Me.ButtonCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonCancel.Location = New System.Drawing.Point(444, 385)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(75, 23)
        Me.ButtonCancel.TabIndex = 3
        Me.ButtonCancel.Text = "Cancel"
        Me.ButtonCancel.UseVisualStyleBackColor = True
        '
        'TabControlOptions
        '
        Me.TabControlOptions.Controls.Add(Me.TabPageSchedule)
        Me.TabControlOptions.Controls.Add(Me.TabPageOutlook)
        Me.TabControlOptions.Controls.Add(Me.TabPageFilters)
        Me.TabControlOptions.Location = New System.Drawing.Point(12, 12)
        Me.TabControlOptions.Name = "TabControlOptions"
        Me.TabControlOptions.SelectedIndex = 0
        Me.TabControlOptions.Size = New System.Drawing.Size(507, 360)
        Me.TabControlOptions.TabIndex = 0
        '
        'TabPageSchedule
        '
        Me.TabPageSchedule.Controls.Add(Me.GroupBoxSchedule)
        Me.TabPageSchedule.Controls.Add(Me.GroupBoxHistory)
        Me.TabPageSchedule.Location = New System.Drawing.Point(4, 22)
        Me.TabPageSchedule.Name = "TabPageSchedule"
        Me.TabPageSchedule.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageSchedule.Size = New System.Drawing.Size(499, 334)
        Me.TabPageSchedule.TabIndex = 0
        Me.TabPageSchedule.Text = "Schedule"
        Me.TabPageSchedule.UseVisualStyleBackColor = True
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
        Me.GroupBoxSchedule.Controls.Add(Me.LabelTab1Every)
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
        Me.GroupBoxSchedule.Location = New System.Drawing.Point(6, 6)
        Me.GroupBoxSchedule.Name = "GroupBoxSchedule"
        Me.GroupBoxSchedule.Size = New System.Drawing.Size(487, 176)
        Me.GroupBoxSchedule.TabIndex = 0
        Me.GroupBoxSchedule.TabStop = False
        Me.GroupBoxSchedule.Text = "Backup schedule:"
        '
        'LabelAtTime
        '
        Me.LabelAtTime.AutoSize = True
        Me.LabelAtTime.Location = New System.Drawing.Point(315, 53)
        Me.LabelAtTime.Name = "LabelAtTime"
        Me.LabelAtTime.Size = New System.Drawing.Size(16, 13)
        Me.LabelAtTime.TabIndex = 27
        Me.LabelAtTime.Text = "at"
        Me.LabelAtTime.Visible = False
        '
        'DateTimeAtTimeMonth
        '
        Me.DateTimeAtTimeMonth.CustomFormat = "HH:mm"
        Me.DateTimeAtTimeMonth.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.DateTimeAtTimeMonth.Location = New System.Drawing.Point(390, 49)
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
        Me.CheckBoxWed.Location = New System.Drawing.Point(395, 109)
        Me.CheckBoxWed.Name = "CheckBoxWed"
        Me.CheckBoxWed.Size = New System.Drawing.Size(81, 17)
        Me.CheckBoxWed.TabIndex = 25
        Me.CheckBoxWed.Text = "Wednesday"
        Me.CheckBoxWed.UseVisualStyleBackColor = True
        Me.CheckBoxWed.Visible = False
        '
        'CheckBoxSat
        '
        Me.CheckBoxSat.AutoSize = True
        Me.CheckBoxSat.Checked = True
        Me.CheckBoxSat.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxSat.Location = New System.Drawing.Point(310, 141)
        Me.CheckBoxSat.Name = "CheckBoxSat"
        Me.CheckBoxSat.Size = New System.Drawing.Size(81, 17)
        Me.CheckBoxSat.TabIndex = 24
        Me.CheckBoxSat.Text = "Saturday"
        Me.CheckBoxSat.UseVisualStyleBackColor = True
        Me.CheckBoxSat.Visible = False
        '
        'CheckBoxTue
        '
        Me.CheckBoxTue.AutoSize = True
        Me.CheckBoxTue.Checked = True
        Me.CheckBoxTue.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxTue.Location = New System.Drawing.Point(310, 109)
        Me.CheckBoxTue.Name = "CheckBoxTue"
        Me.CheckBoxTue.Size = New System.Drawing.Size(81, 17)
        Me.CheckBoxTue.TabIndex = 23
        Me.CheckBoxTue.Text = "Tuesday"
        Me.CheckBoxTue.UseVisualStyleBackColor = True
        Me.CheckBoxTue.Visible = False
        '
        'CheckBoxFri
        '
        Me.CheckBoxFri.AutoSize = True
        Me.CheckBoxFri.Checked = True
        Me.CheckBoxFri.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxFri.Location = New System.Drawing.Point(225, 141)
        Me.CheckBoxFri.Name = "CheckBoxFri"
        Me.CheckBoxFri.Size = New System.Drawing.Size(81, 17)
        Me.CheckBoxFri.TabIndex = 22
        Me.CheckBoxFri.Text = "Friday"
        Me.CheckBoxFri.UseVisualStyleBackColor = True
        Me.CheckBoxFri.Visible = False
        '
        'CheckBoxMon
        '
        Me.CheckBoxMon.AutoSize = True
        Me.CheckBoxMon.Checked = True
        Me.CheckBoxMon.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxMon.Location = New System.Drawing.Point(225, 109)
        Me.CheckBoxMon.Name = "CheckBoxMon"
        Me.CheckBoxMon.Size = New System.Drawing.Size(81, 17)
        Me.CheckBoxMon.TabIndex = 21
        Me.CheckBoxMon.Text = "Monday"
        Me.CheckBoxMon.UseVisualStyleBackColor = True
        Me.CheckBoxMon.Visible = False
        '
        'CheckBoxThu
        '
        Me.CheckBoxThu.AutoSize = True
        Me.CheckBoxThu.Checked = True
        Me.CheckBoxThu.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxThu.Location = New System.Drawing.Point(140, 141)
        Me.CheckBoxThu.Name = "CheckBoxThu"
        Me.CheckBoxThu.Size = New System.Drawing.Size(81, 17)
        Me.CheckBoxThu.TabIndex = 20
        Me.CheckBoxThu.Text = "Thursday"
        Me.CheckBoxThu.UseVisualStyleBackColor = True
        Me.CheckBoxThu.Visible = False
        '
        'CheckBoxSun
        '
        Me.CheckBoxSun.AutoSize = True
        Me.CheckBoxSun.Checked = True
        Me.CheckBoxSun.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxSun.Location = New System.Drawing.Point(140, 109)
        Me.CheckBoxSun.Name = "CheckBoxSun"
        Me.CheckBoxSun.Size = New System.Drawing.Size(81, 17)
        Me.CheckBoxSun.TabIndex = 19
        Me.CheckBoxSun.Text = "Sunday"
        Me.CheckBoxSun.UseVisualStyleBackColor = True
        Me.CheckBoxSun.Visible = False
        '
        'LabelDay1
        '
        Me.LabelDay1.AutoSize = True
        Me.LabelDay1.Location = New System.Drawing.Point(133, 53)
        Me.LabelDay1.Name = "LabelDay1"
        Me.LabelDay1.Size = New System.Drawing.Size(26, 13)
        Me.LabelDay1.TabIndex = 18
        Me.LabelDay1.Text = "Day"
        Me.LabelDay1.Visible = False
        '
        'LabelMonth
        '
        Me.LabelMonth.AutoSize = True
        Me.LabelMonth.Location = New System.Drawing.Point(242, 53)
        Me.LabelMonth.Name = "LabelMonth"
        Me.LabelMonth.Size = New System.Drawing.Size(67, 13)
        Me.LabelMonth.TabIndex = 17
        Me.LabelMonth.Text = "of the month"
        Me.LabelMonth.Visible = False
        '
        'LabelWeek
        '
        Me.LabelWeek.AutoSize = True
        Me.LabelWeek.Location = New System.Drawing.Point(242, 53)
        Me.LabelWeek.Name = "LabelWeek"
        Me.LabelWeek.Size = New System.Drawing.Size(62, 13)
        Me.LabelWeek.TabIndex = 16
        Me.LabelWeek.Text = "week(s) on:"
        Me.LabelWeek.Visible = False
        '
        'LabelDay
        '
        Me.LabelDay.AutoSize = True
        Me.LabelDay.Location = New System.Drawing.Point(242, 53)
        Me.LabelDay.Name = "LabelDay"
        Me.LabelDay.Size = New System.Drawing.Size(39, 13)
        Me.LabelDay.TabIndex = 15
        Me.LabelDay.Text = "day(s)"
        Me.LabelDay.Visible = False
        '
        'LabelTab1Every
        '
        Me.LabelTab1Every.AutoSize = True
        Me.LabelTab1Every.Location = New System.Drawing.Point(133, 53)
        Me.LabelTab1Every.Name = "LabelTab1Every"
        Me.LabelTab1Every.Size = New System.Drawing.Size(34, 13)
        Me.LabelTab1Every.TabIndex = 14
        Me.LabelTab1Every.Text = "Every"
        Me.LabelTab1Every.Visible = False
        '
        'CheckBoxTime3
        '
        Me.CheckBoxTime3.AutoSize = True
        Me.CheckBoxTime3.Checked = True
        Me.CheckBoxTime3.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxTime3.Location = New System.Drawing.Point(316, 79)
        Me.CheckBoxTime3.Name = "CheckBoxTime3"
        Me.CheckBoxTime3.Size = New System.Drawing.Size(63, 17)
        Me.CheckBoxTime3.TabIndex = 13
        Me.CheckBoxTime3.Text = "Time 3:"
        Me.CheckBoxTime3.UseVisualStyleBackColor = True
        Me.CheckBoxTime3.Visible = False
        '
        'CheckBoxTime2
        '
        Me.CheckBoxTime2.AutoSize = True
        Me.CheckBoxTime2.Checked = True
        Me.CheckBoxTime2.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxTime2.Location = New System.Drawing.Point(316, 52)
        Me.CheckBoxTime2.Name = "CheckBoxTime2"
        Me.CheckBoxTime2.Size = New System.Drawing.Size(63, 17)
        Me.CheckBoxTime2.TabIndex = 12
        Me.CheckBoxTime2.Text = "Time 2:"
        Me.CheckBoxTime2.UseVisualStyleBackColor = True
        Me.CheckBoxTime2.Visible = False
        '
        'CheckBoxTime1
        '
        Me.CheckBoxTime1.AutoSize = True
        Me.CheckBoxTime1.Checked = True
        Me.CheckBoxTime1.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxTime1.Location = New System.Drawing.Point(316, 26)
        Me.CheckBoxTime1.Name = "CheckBoxTime1"
        Me.CheckBoxTime1.Size = New System.Drawing.Size(63, 17)
        Me.CheckBoxTime1.TabIndex = 11
        Me.CheckBoxTime1.Text = "Time 1:"
        Me.CheckBoxTime1.UseVisualStyleBackColor = True
        Me.CheckBoxTime1.Visible = False
        '
        'DateTimePickerTime3
        '
        Me.DateTimePickerTime3.CustomFormat = "HH:mm"
        Me.DateTimePickerTime3.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.DateTimePickerTime3.Location = New System.Drawing.Point(390, 76)
        Me.DateTimePickerTime3.Name = "DateTimePickerTime3"
        Me.DateTimePickerTime3.ShowUpDown = True
        Me.DateTimePickerTime3.Size = New System.Drawing.Size(87, 20)
        Me.DateTimePickerTime3.TabIndex = 10
        Me.DateTimePickerTime3.Value = New Date(2008, 5, 30, 17, 0, 0, 0)
        Me.DateTimePickerTime3.Visible = False
        '
        'DateTimePickerTime2
        '
        Me.DateTimePickerTime2.CustomFormat = "HH:mm"
        Me.DateTimePickerTime2.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.DateTimePickerTime2.Location = New System.Drawing.Point(390, 49)
        Me.DateTimePickerTime2.Name = "DateTimePickerTime2"
        Me.DateTimePickerTime2.ShowUpDown = True
        Me.DateTimePickerTime2.Size = New System.Drawing.Size(87, 20)
        Me.DateTimePickerTime2.TabIndex = 9
        Me.DateTimePickerTime2.Value = New Date(2008, 5, 30, 13, 0, 0, 0)
        Me.DateTimePickerTime2.Visible = False
        '
        'DateTimePickerTime1
        '
        Me.DateTimePickerTime1.CustomFormat = "HH:mm"
        Me.DateTimePickerTime1.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.DateTimePickerTime1.Location = New System.Drawing.Point(390, 23)
        Me.DateTimePickerTime1.Name = "DateTimePickerTime1"
        Me.DateTimePickerTime1.ShowUpDown = True
        Me.DateTimePickerTime1.Size = New System.Drawing.Size(87, 20)
        Me.DateTimePickerTime1.TabIndex = 8
        Me.DateTimePickerTime1.Value = New Date(2008, 5, 30, 8, 30, 0, 0)
        Me.DateTimePickerTime1.Visible = False
        '
        'NumericUpDown1
        '
        Me.NumericUpDown1.Location = New System.Drawing.Point(198, 50)
        Me.NumericUpDown1.Maximum = New Decimal(New Integer() {99, 0, 0, 0})
        Me.NumericUpDown1.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDown1.Name = "NumericUpDown1"
        Me.NumericUpDown1.Size = New System.Drawing.Size(38, 20)
        Me.NumericUpDown1.TabIndex = 7
        Me.NumericUpDown1.Value = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDown1.Visible = False
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.SystemColors.InactiveBorder
        Me.Label3.Location = New System.Drawing.Point(120, 30)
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
        'GroupBoxHistory
        '
        Me.GroupBoxHistory.BackColor = System.Drawing.Color.Transparent
        Me.GroupBoxHistory.Controls.Add(Me.ButtonHistory)
        Me.GroupBoxHistory.Controls.Add(Me.CheckBoxEnableHistory)
        Me.GroupBoxHistory.Location = New System.Drawing.Point(6, 188)
        Me.GroupBoxHistory.Name = "GroupBoxHistory"
        Me.GroupBoxHistory.Size = New System.Drawing.Size(487, 85)
        Me.GroupBoxHistory.TabIndex = 1
        Me.GroupBoxHistory.TabStop = False
        Me.GroupBoxHistory.Text = "History backup:"
        '
        'ButtonHistory
        '
        Me.ButtonHistory.Location = New System.Drawing.Point(15, 50)
        Me.ButtonHistory.Name = "ButtonHistory"
        Me.ButtonHistory.Size = New System.Drawing.Size(100, 23)
        Me.ButtonHistory.TabIndex = 1
        Me.ButtonHistory.Text = "H&istory..."
        Me.ButtonHistory.UseVisualStyleBackColor = True
        '
        'CheckBoxEnableHistory
        '
        Me.CheckBoxEnableHistory.Location = New System.Drawing.Point(15, 25)
        Me.CheckBoxEnableHistory.Name = "CheckBoxEnableHistory"
        Me.CheckBoxEnableHistory.Size = New System.Drawing.Size(460, 17)
        Me.CheckBoxEnableHistory.TabIndex = 0
        Me.CheckBoxEnableHistory.Text = "Make a new full backup on the history schedule"
        Me.CheckBoxEnableHistory.UseVisualStyleBackColor = True
        '
        'TabPageOutlook
        '
        Me.TabPageOutlook.Controls.Add(Me.CheckBoxSavePassword)
        Me.TabPageOutlook.Controls.Add(Me.ButtonFolders)
        Me.TabPageOutlook.Controls.Add(Me.ListViewPst)
        Me.TabPageOutlook.Controls.Add(Me.LabelPst)
        Me.TabPageOutlook.Location = New System.Drawing.Point(4, 22)
        Me.TabPageOutlook.Name = "TabPageOutlook"
        Me.TabPageOutlook.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageOutlook.Size = New System.Drawing.Size(499, 334)
        Me.TabPageOutlook.TabIndex = 1
        Me.TabPageOutlook.Text = "Outlook Data"
        Me.TabPageOutlook.UseVisualStyleBackColor = True
        '
        'CheckBoxSavePassword
        '
        Me.CheckBoxSavePassword.Location = New System.Drawing.Point(9, 292)
        Me.CheckBoxSavePassword.Name = "CheckBoxSavePassword"
        Me.CheckBoxSavePassword.Size = New System.Drawing.Size(480, 17)
        Me.CheckBoxSavePassword.TabIndex = 3
        Me.CheckBoxSavePassword.Text = "Save the passwords of protected PST files"
        Me.CheckBoxSavePassword.UseVisualStyleBackColor = True
        '
        'ButtonFolders
        '
        Me.ButtonFolders.Location = New System.Drawing.Point(9, 256)
        Me.ButtonFolders.Name = "ButtonFolders"
        Me.ButtonFolders.Size = New System.Drawing.Size(120, 23)
        Me.ButtonFolders.TabIndex = 2
        Me.ButtonFolders.Text = "&Skip Folders..."
        Me.ButtonFolders.UseVisualStyleBackColor = True
        '
        'ListViewPst
        '
        Me.ListViewPst.CheckBoxes = True
        Me.ListViewPst.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeaderName, Me.ColumnHeaderPath})
        Me.ListViewPst.FullRowSelect = True
        Me.ListViewPst.HideSelection = False
        Me.ListViewPst.Location = New System.Drawing.Point(9, 28)
        Me.ListViewPst.MultiSelect = False
        Me.ListViewPst.Name = "ListViewPst"
        Me.ListViewPst.Size = New System.Drawing.Size(481, 220)
        Me.ListViewPst.TabIndex = 1
        Me.ListViewPst.UseCompatibleStateImageBehavior = False
        Me.ListViewPst.View = System.Windows.Forms.View.Details
        '
        'ColumnHeaderName
        '
        Me.ColumnHeaderName.Text = "Name"
        Me.ColumnHeaderName.Width = 150
        '
        'ColumnHeaderPath
        '
        Me.ColumnHeaderPath.Text = "File"
        Me.ColumnHeaderPath.Width = 305
        '
        'LabelPst
        '
        Me.LabelPst.AutoSize = True
        Me.LabelPst.Location = New System.Drawing.Point(6, 9)
        Me.LabelPst.Name = "LabelPst"
        Me.LabelPst.Size = New System.Drawing.Size(110, 13)
        Me.LabelPst.TabIndex = 0
        Me.LabelPst.Text = "PST files to back up:"
        '
        'TabPageFilters
        '
        Me.TabPageFilters.Controls.Add(Me.CheckBoxDeleteDeletedFolders)
        Me.TabPageFilters.Controls.Add(Me.CheckBoxDeleteDeletedItems)
        Me.TabPageFilters.Controls.Add(Me.GroupBoxMonths)
        Me.TabPageFilters.Controls.Add(Me.CheckBoxSyncCustomForms)
        Me.TabPageFilters.Controls.Add(Me.CheckBoxSyncPrivateItems)
        Me.TabPageFilters.Location = New System.Drawing.Point(4, 22)
        Me.TabPageFilters.Name = "TabPageFilters"
        Me.TabPageFilters.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageFilters.Size = New System.Drawing.Size(499, 334)
        Me.TabPageFilters.TabIndex = 2
        Me.TabPageFilters.Text = "Filters"
        Me.TabPageFilters.UseVisualStyleBackColor = True
        '
        'CheckBoxDeleteDeletedFolders
        '
        Me.CheckBoxDeleteDeletedFolders.Location = New System.Drawing.Point(9, 247)
        Me.CheckBoxDeleteDeletedFolders.Name = "CheckBoxDeleteDeletedFolders"
        Me.CheckBoxDeleteDeletedFolders.Size = New System.Drawing.Size(480, 17)
        Me.CheckBoxDeleteDeletedFolders.TabIndex = 4
        Me.CheckBoxDeleteDeletedFolders.Text = "Delete from the backup the folders deleted in Outlook"
        Me.CheckBoxDeleteDeletedFolders.UseVisualStyleBackColor = True
        '
        'CheckBoxDeleteDeletedItems
        '
        Me.CheckBoxDeleteDeletedItems.Location = New System.Drawing.Point(9, 224)
        Me.CheckBoxDeleteDeletedItems.Name = "CheckBoxDeleteDeletedItems"
        Me.CheckBoxDeleteDeletedItems.Size = New System.Drawing.Size(480, 17)
        Me.CheckBoxDeleteDeletedItems.TabIndex = 3
        Me.CheckBoxDeleteDeletedItems.Text = "Delete from the backup the items deleted in Outlook"
        Me.CheckBoxDeleteDeletedItems.UseVisualStyleBackColor = True
        '
        'GroupBoxMonths
        '
        Me.GroupBoxMonths.BackColor = System.Drawing.Color.Transparent
        Me.GroupBoxMonths.Controls.Add(Me.NumericMonthsJournal)
        Me.GroupBoxMonths.Controls.Add(Me.NumericMonthsTasks)
        Me.GroupBoxMonths.Controls.Add(Me.NumericMonthsCalendar)
        Me.GroupBoxMonths.Controls.Add(Me.NumericMonthsMails)
        Me.GroupBoxMonths.Controls.Add(Me.NumericMonthsAll)
        Me.GroupBoxMonths.Controls.Add(Me.LabelMonthsJournal)
        Me.GroupBoxMonths.Controls.Add(Me.LabelMonthsTasks)
        Me.GroupBoxMonths.Controls.Add(Me.LabelMonthsCalendar)
        Me.GroupBoxMonths.Controls.Add(Me.LabelMonthsMails)
        Me.GroupBoxMonths.Controls.Add(Me.LabelMonthsAll)
        Me.GroupBoxMonths.Location = New System.Drawing.Point(6, 62)
        Me.GroupBoxMonths.Name = "GroupBoxMonths"
        Me.GroupBoxMonths.Size = New System.Drawing.Size(487, 152)
        Me.GroupBoxMonths.TabIndex = 2
        Me.GroupBoxMonths.TabStop = False
        Me.GroupBoxMonths.Text = "Back up only the items of the last months (0: all items):"
        '
        'NumericMonthsJournal
        '
        Me.NumericMonthsJournal.Location = New System.Drawing.Point(120, 123)
        Me.NumericMonthsJournal.Maximum = New Decimal(New Integer() {9999, 0, 0, 0})
        Me.NumericMonthsJournal.Name = "NumericMonthsJournal"
        Me.NumericMonthsJournal.Size = New System.Drawing.Size(60, 20)
        Me.NumericMonthsJournal.TabIndex = 9
        '
        'NumericMonthsTasks
        '
        Me.NumericMonthsTasks.Location = New System.Drawing.Point(120, 98)
        Me.NumericMonthsTasks.Maximum = New Decimal(New Integer() {9999, 0, 0, 0})
        Me.NumericMonthsTasks.Name = "NumericMonthsTasks"
        Me.NumericMonthsTasks.Size = New System.Drawing.Size(60, 20)
        Me.NumericMonthsTasks.TabIndex = 7
        '
        'NumericMonthsCalendar
        '
        Me.NumericMonthsCalendar.Location = New System.Drawing.Point(120, 73)
        Me.NumericMonthsCalendar.Maximum = New Decimal(New Integer() {9999, 0, 0, 0})
        Me.NumericMonthsCalendar.Name = "NumericMonthsCalendar"
        Me.NumericMonthsCalendar.Size = New System.Drawing.Size(60, 20)
        Me.NumericMonthsCalendar.TabIndex = 5
        '
        'NumericMonthsMails
        '
        Me.NumericMonthsMails.Location = New System.Drawing.Point(120, 48)
        Me.NumericMonthsMails.Maximum = New Decimal(New Integer() {9999, 0, 0, 0})
        Me.NumericMonthsMails.Name = "NumericMonthsMails"
        Me.NumericMonthsMails.Size = New System.Drawing.Size(60, 20)
        Me.NumericMonthsMails.TabIndex = 3
        '
        'NumericMonthsAll
        '
        Me.NumericMonthsAll.Location = New System.Drawing.Point(120, 23)
        Me.NumericMonthsAll.Maximum = New Decimal(New Integer() {9999, 0, 0, 0})
        Me.NumericMonthsAll.Name = "NumericMonthsAll"
        Me.NumericMonthsAll.Size = New System.Drawing.Size(60, 20)
        Me.NumericMonthsAll.TabIndex = 1
        '
        'LabelMonthsJournal
        '
        Me.LabelMonthsJournal.AutoSize = True
        Me.LabelMonthsJournal.Location = New System.Drawing.Point(15, 125)
        Me.LabelMonthsJournal.Name = "LabelMonthsJournal"
        Me.LabelMonthsJournal.Size = New System.Drawing.Size(44, 13)
        Me.LabelMonthsJournal.TabIndex = 8
        Me.LabelMonthsJournal.Text = "Journal:"
        '
        'LabelMonthsTasks
        '
        Me.LabelMonthsTasks.AutoSize = True
        Me.LabelMonthsTasks.Location = New System.Drawing.Point(15, 100)
        Me.LabelMonthsTasks.Name = "LabelMonthsTasks"
        Me.LabelMonthsTasks.Size = New System.Drawing.Size(39, 13)
        Me.LabelMonthsTasks.TabIndex = 6
        Me.LabelMonthsTasks.Text = "Tasks:"
        '
        'LabelMonthsCalendar
        '
        Me.LabelMonthsCalendar.AutoSize = True
        Me.LabelMonthsCalendar.Location = New System.Drawing.Point(15, 75)
        Me.LabelMonthsCalendar.Name = "LabelMonthsCalendar"
        Me.LabelMonthsCalendar.Size = New System.Drawing.Size(52, 13)
        Me.LabelMonthsCalendar.TabIndex = 4
        Me.LabelMonthsCalendar.Text = "Calendar:"
        '
        'LabelMonthsMails
        '
        Me.LabelMonthsMails.AutoSize = True
        Me.LabelMonthsMails.Location = New System.Drawing.Point(15, 50)
        Me.LabelMonthsMails.Name = "LabelMonthsMails"
        Me.LabelMonthsMails.Size = New System.Drawing.Size(34, 13)
        Me.LabelMonthsMails.TabIndex = 2
        Me.LabelMonthsMails.Text = "Mails:"
        '
        'LabelMonthsAll
        '
        Me.LabelMonthsAll.AutoSize = True
        Me.LabelMonthsAll.Location = New System.Drawing.Point(15, 25)
        Me.LabelMonthsAll.Name = "LabelMonthsAll"
        Me.LabelMonthsAll.Size = New System.Drawing.Size(51, 13)
        Me.LabelMonthsAll.TabIndex = 0
        Me.LabelMonthsAll.Text = "All items:"
        '
        'CheckBoxSyncCustomForms
        '
        Me.CheckBoxSyncCustomForms.Location = New System.Drawing.Point(9, 35)
        Me.CheckBoxSyncCustomForms.Name = "CheckBoxSyncCustomForms"
        Me.CheckBoxSyncCustomForms.Size = New System.Drawing.Size(480, 17)
        Me.CheckBoxSyncCustomForms.TabIndex = 1
        Me.CheckBoxSyncCustomForms.Text = "Back up the custom forms of the folders"
        Me.CheckBoxSyncCustomForms.UseVisualStyleBackColor = True
        '
        'CheckBoxSyncPrivateItems
        '
        Me.CheckBoxSyncPrivateItems.Location = New System.Drawing.Point(9, 12)
        Me.CheckBoxSyncPrivateItems.Name = "CheckBoxSyncPrivateItems"
        Me.CheckBoxSyncPrivateItems.Size = New System.Drawing.Size(480, 17)
        Me.CheckBoxSyncPrivateItems.TabIndex = 0
        Me.CheckBoxSyncPrivateItems.Text = "Back up the items marked as private"
        Me.CheckBoxSyncPrivateItems.UseVisualStyleBackColor = True
        '
        'FormOptions
        '
        Me.AcceptButton = Me.ButtonOK
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.CancelButton = Me.ButtonCancel
        Me.ClientSize = New System.Drawing.Size(531, 420)
        Me.Controls.Add(Me.TabControlOptions)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.ButtonOK)
        Me.Controls.Add(Me.ButtonHelp)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = Global.SafePSTBackup.My.Resources.Resources._16
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormOptions"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Safe PST Backup Free Options"
        Me.TabControlOptions.ResumeLayout(False)
        Me.TabPageSchedule.ResumeLayout(False)
        Me.GroupBoxSchedule.ResumeLayout(False)
        Me.GroupBoxSchedule.PerformLayout()
        CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxHistory.ResumeLayout(False)
        Me.TabPageOutlook.ResumeLayout(False)
        Me.TabPageOutlook.PerformLayout()
        Me.TabPageFilters.ResumeLayout(False)
        Me.GroupBoxMonths.ResumeLayout(False)
        Me.GroupBoxMonths.PerformLayout()
        CType(Me.NumericMonthsJournal, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericMonthsTasks, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericMonthsCalendar, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericMonthsMails, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericMonthsAll, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ButtonHelp As System.Windows.Forms.Button
    Friend WithEvents ButtonOK As System.Windows.Forms.Button
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button
    Friend WithEvents TabControlOptions As System.Windows.Forms.TabControl
    Friend WithEvents TabPageSchedule As System.Windows.Forms.TabPage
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
    Friend WithEvents LabelTab1Every As System.Windows.Forms.Label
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
    Friend WithEvents GroupBoxHistory As System.Windows.Forms.GroupBox
    Friend WithEvents ButtonHistory As System.Windows.Forms.Button
    Friend WithEvents CheckBoxEnableHistory As System.Windows.Forms.CheckBox
    Friend WithEvents TabPageOutlook As System.Windows.Forms.TabPage
    Friend WithEvents CheckBoxSavePassword As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonFolders As System.Windows.Forms.Button
    Friend WithEvents ListViewPst As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeaderName As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeaderPath As System.Windows.Forms.ColumnHeader
    Friend WithEvents LabelPst As System.Windows.Forms.Label
    Friend WithEvents TabPageFilters As System.Windows.Forms.TabPage
    Friend WithEvents CheckBoxDeleteDeletedFolders As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxDeleteDeletedItems As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBoxMonths As System.Windows.Forms.GroupBox
    Friend WithEvents NumericMonthsJournal As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumericMonthsTasks As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumericMonthsCalendar As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumericMonthsMails As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumericMonthsAll As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelMonthsJournal As System.Windows.Forms.Label
    Friend WithEvents LabelMonthsTasks As System.Windows.Forms.Label
    Friend WithEvents LabelMonthsCalendar As System.Windows.Forms.Label
    Friend WithEvents LabelMonthsMails As System.Windows.Forms.Label
    Friend WithEvents LabelMonthsAll As System.Windows.Forms.Label
    Friend WithEvents CheckBoxSyncCustomForms As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxSyncPrivateItems As System.Windows.Forms.CheckBox
End Class
End Namespace
