Imports JaldaRel.Settings
Imports JaldaRel.Log
Imports JaldaRel.Helpers
Imports JaldaRel.StoreProvider
Imports Redemption
Imports SafePSTMonitor.Common.SpbClient.Data
Imports SafePSTMonitor.Common.SpbClient.Data.Enums

Namespace Forms
''' <summary>
''' Modal dialog with the options of one backup (a profile, or the general settings when there is
''' none): its schedule, the history backup, the PST files and what of them is backed up. The caller
''' makes the form once and shows it again for every edit, so ShowForm loads the values anew each
''' time. OK writes the changed values into the settings object passed to ShowForm; Cancel discards
''' them.
''' </summary>
Public Class FormOptions

#Region "Variables"

    Private _generalSettings As FTSettings
    Private _backupSettings As IFTSettings
    Private _settingsForm As FormSettings
    Private _newProfile As Boolean
    ''' <summary>
    ''' The first items of ListViewPst are the PST stores of the Outlook profile; the ones after
    ''' them are files that PSTToBackup names besides.
    ''' </summary>
    Private _profileStoreCount As Integer
    Private _pstChecksChanged As Boolean

    Private Shared ReadOnly DefaultTimes() As String = {"08:30:00", "13:00:00", "17:00:00"}
    Private Shared ReadOnly DayFlags() As Enums.Days = {Enums.Days.SUNDAY, Enums.Days.MONDAY, Enums.Days.TUESDAY,
                                                      Enums.Days.WEDNESDAY, Enums.Days.THURSDAY, Enums.Days.FRIDAY, Enums.Days.SATURDAY}

#End Region

#Region "Public"

    ''' <summary>
    ''' The settings window the dialog was opened from; FormHistory reaches the help through it.
    ''' </summary>
    Public ReadOnly Property SettingsForm() As FormSettings
        Get
            Return _settingsForm
        End Get
    End Property

    ''' <summary>
    ''' Options of the backup settings of the settings window. OK saves the settings file.
    ''' </summary>
    Public Sub ShowForm(ByRef generalSettings As FTSettings, ByRef backupSettings As IFTSettings, ByRef settingsForm As FormSettings)
        ShowOptions(generalSettings, backupSettings, settingsForm, False)
    End Sub

    ''' <summary>
    ''' Options of a profile of the profile management. For a new profile OK only writes the values
    ''' into it: the profile management saves the file after the dialog, and removes the profile
    ''' again when the result is not OK.
    ''' </summary>
    Public Function ShowForm(ByRef generalSettings As FTSettings, ByRef profile As FTProfile, ByRef settingsForm As FormSettings, ByVal newProfile As Boolean) As DialogResult
        Return ShowOptions(generalSettings, profile, settingsForm, newProfile)
    End Function

#End Region

#Region "Private Procedures"

    Private Function ShowOptions(ByVal generalSettings As FTSettings, ByVal backupSettings As IFTSettings, ByVal settingsForm As FormSettings, ByVal newProfile As Boolean) As DialogResult
        _generalSettings = generalSettings
        _backupSettings = backupSettings
        _settingsForm = settingsForm
        _newProfile = newProfile

        FillTexts()
        LoadSchedulingSettings()
        LoadBackupSettings()
        LoadPstList()
        TabControlOptions.SelectedIndex = 0

        ' ShowDialog throws on a form that is already visible, so the form is hidden first. With no
        ' owner given, the active window (the settings window or the profile management) owns it.
        Me.Visible = False
        Return Me.ShowDialog()
    End Function

    Private Sub FillTexts()
        Try
            Me.CheckBoxTime1.Text = Texts.FormOptions.CheckBoxTime1Text
            Me.CheckBoxTime2.Text = Texts.FormOptions.CheckBoxTime2Text
            Me.CheckBoxTime3.Text = Texts.FormOptions.CheckBoxTime3Text
            Me.LabelDay1.Text = Texts.FormOptions.LabelDay1Text
            Me.LabelWeek.Text = Texts.FormOptions.LabelWeekText
            Me.LabelDay.Text = Texts.FormOptions.LabelDayText
            Me.LabelMonth.Text = Texts.FormOptions.LabelMonthText
            Me.CheckBoxFri.Text = Texts.FormOptions.CheckBoxFriText
            Me.CheckBoxMon.Text = Texts.FormOptions.CheckBoxMonText
            Me.CheckBoxSat.Text = Texts.FormOptions.CheckBoxSatText
            Me.CheckBoxSun.Text = Texts.FormOptions.CheckBoxSunText
            Me.CheckBoxThu.Text = Texts.FormOptions.CheckBoxThuText
            Me.CheckBoxTue.Text = Texts.FormOptions.CheckBoxTueText
            Me.CheckBoxWed.Text = Texts.FormOptions.CheckBoxWedText
            Me.RadioButtonDaily.Text = Texts.FormOptions.RadioButtonDailyText
            Me.RadioButtonWeekly.Text = Texts.FormOptions.RadioButtonWeeklyText
            Me.RadioButtonMonthly.Text = Texts.FormOptions.RadioButtonMonthlyText
            Me.LabelTab1Every.Text = Texts.FormOptions.LabelTab1EveryText
            Me.LabelAtTime.Text = Texts.FormOptions.LabelAtTimeText
        Catch exc As Exception
            FTLog.Error(exc)
        End Try
    End Sub

    Private Function TimeBoxes() As CheckBox()
        Return {CheckBoxTime1, CheckBoxTime2, CheckBoxTime3}
    End Function

    Private Function TimePickers() As DateTimePicker()
        Return {DateTimePickerTime1, DateTimePickerTime2, DateTimePickerTime3}
    End Function

    ''' <summary>
    ''' In the order of DayFlags.
    ''' </summary>
    Private Function DayBoxes() As CheckBox()
        Return {CheckBoxSun, CheckBoxMon, CheckBoxTue, CheckBoxWed, CheckBoxThu, CheckBoxFri, CheckBoxSat}
    End Function

    ''' <summary>
    ''' An hourly schedule (the built-in default) checks none of the three types; it is then kept as
    ''' it is unless the user picks one.
    ''' </summary>
    Private Sub LoadSchedulingSettings()
        Try
            Dim scheduling As Scheduling = _backupSettings.Scheduling
            ' Checking a radio button runs ScheduleTypeCheckedChanged, which sets the visible
            ' controls and NumericUpDown1.Maximum before the value is loaded.
            RadioButtonDaily.Checked = scheduling.Type = ScheduleType.Daily
            RadioButtonWeekly.Checked = scheduling.Type = ScheduleType.Weekly
            RadioButtonMonthly.Checked = scheduling.Type = ScheduleType.Monthly
            ShowScheduleControls()

            ' Every box is checked first: the handlers keep one time and one day checked, so the
            ' stored states are then set one by one without being turned back.
            For Each box As CheckBox In TimeBoxes().Concat(DayBoxes())
                box.Checked = True
            Next
            ' Missing slots get their default time and are unchecked.
            For i As Integer = 0 To 2
                If i < scheduling.Times.Count Then
                    TimeBoxes(i).Checked = scheduling.Times(i).Selected
                    TimePickers(i).Value = scheduling.Times(i).GetTime(DefaultTimes(i))
                Else
                    TimeBoxes(i).Checked = False
                    TimePickers(i).Value = Date.Parse(DefaultTimes(i))
                End If
            Next
            ' No day stored is shown as the weekdays.
            Dim storedDays As Enums.Days = scheduling.GetDays()
            If storedDays = Enums.Days.DAY Then
                storedDays = Enums.Days.WEEKDAYS
            End If
            For i As Integer = 0 To 6
                DayBoxes(i).Checked = (storedDays And DayFlags(i)) = DayFlags(i)
            Next
            DateTimeAtTimeMonth.Value = scheduling.GetMonthlyTime("16:00:00")

            ' A stored value outside 1..Maximum makes the Value setter throw; it is logged and the
            ' box keeps its value.
            If RadioButtonDaily.Checked Then
                NumericUpDown1.Value = scheduling.GetDailyEvery()
            ElseIf RadioButtonWeekly.Checked Then
                NumericUpDown1.Value = scheduling.GetWeeklyEvery()
            ElseIf RadioButtonMonthly.Checked Then
                NumericUpDown1.Value = scheduling.GetMonthDay()
            End If
        Catch exc As Exception
            FTLog.Error(exc)
        End Try
    End Sub

    ''' <summary>
    ''' A new Scheduling replaces the old one, keeping only AttemptBackupWhenMissed. It is written
    ''' only when it differs from the stored one, so a profile that follows the general schedule
    ''' keeps following it; the next backup time is then computed anew.
    ''' </summary>
    Private Sub SaveSchedulingSettings()
        If Not (RadioButtonDaily.Checked OrElse RadioButtonWeekly.Checked OrElse RadioButtonMonthly.Checked) Then
            Exit Sub
        End If

        Dim scheduling As New Scheduling
        scheduling.AttemptBackupWhenMissed = _backupSettings.Scheduling.AttemptBackupWhenMissed
        If RadioButtonMonthly.Checked Then
            scheduling.Type = ScheduleType.Monthly
            scheduling.MonthDay = Convert.ToInt32(NumericUpDown1.Value)
            scheduling.SetMonthlyTime(DateTimeAtTimeMonth.Value)
        Else
            scheduling.Type = If(RadioButtonDaily.Checked, ScheduleType.Daily, ScheduleType.Weekly)
            scheduling.Every = Convert.ToInt32(NumericUpDown1.Value)
            ' All three slots are written in order, the unselected ones too, because loading reads
            ' them by index.
            For i As Integer = 0 To 2
                Dim slot As New time With {.Selected = TimeBoxes(i).Checked}
                slot.SetTime(TimePickers(i).Value)
                scheduling.Times.Add(slot)
            Next
            If RadioButtonWeekly.Checked Then
                Dim chosenDays As Enums.Days = Enums.Days.DAY
                For i As Integer = 0 To 6
                    If DayBoxes(i).Checked Then
                        chosenDays = chosenDays Or DayFlags(i)
                    End If
                Next
                scheduling.SetDays(chosenDays)
            End If
        End If

        If ScheduleKey(scheduling) = ScheduleKey(_backupSettings.Scheduling) Then
            Exit Sub
        End If
        _backupSettings.Scheduling = scheduling
        ' The general settings keep their schedule under the empty name.
        If TypeOf _backupSettings Is FTProfile Then
            ModuleMains.ResetScheduledTime(DirectCast(_backupSettings, FTProfile).Name, False)
        Else
            ModuleMains.ResetScheduledTime(String.Empty, False)
        End If
    End Sub

    Private Shared Function ScheduleKey(ByVal scheduling As Scheduling) As String
        Return String.Join("|", scheduling.Type, scheduling.Every, scheduling.MonthDay, scheduling.GetDays(),
                           String.Join(",", scheduling.Times.Select(Function(x) x.Selected & " " & x.Value)))
    End Function

    ''' <summary>
    ''' IFTSettings reads most of these values only; both the general settings and a profile are an
    ''' FTSettingsBase, which sets them. The two delete boxes show the general settings' values, where
    ''' the backup of every profile reads them.
    ''' </summary>
    Private Sub LoadBackupSettings()
        Try
            Dim settings As FTSettingsBase = DirectCast(_backupSettings, FTSettingsBase)
            CheckBoxEnableHistory.Checked = settings.EnableHistoryBackup
            CheckBoxSavePassword.Checked = settings.PasswordMode = PasswordMode.Save
            CheckBoxSyncPrivateItems.Checked = settings.SyncPrivateItems
            CheckBoxSyncCustomForms.Checked = settings.SyncCustomForms
            CheckBoxDeleteDeletedItems.Checked = _generalSettings.DeleteDeletedItems
            CheckBoxDeleteDeletedFolders.Checked = _generalSettings.DeleteDeletedFolders
            NumericMonthsAll.Value = settings.SyncInLastMonths
            NumericMonthsMails.Value = settings.SyncInLastMonthsMails
            NumericMonthsCalendar.Value = settings.SyncInLastMonthsCalendar
            NumericMonthsTasks.Value = settings.SyncInLastMonthsTasks
            NumericMonthsJournal.Value = settings.SyncInLastMonthsJournal
        Catch exc As Exception
            FTLog.Error(exc)
        End Try
    End Sub

    ''' <summary>
    ''' Only a changed value is written, so the values a profile takes from the general settings
    ''' (and the general settings from the defaults) keep following them.
    ''' </summary>
    Private Sub SaveBackupSettings()
        Dim settings As FTSettingsBase = DirectCast(_backupSettings, FTSettingsBase)
        Dim mode As PasswordMode = If(CheckBoxSavePassword.Checked, PasswordMode.Save, PasswordMode.AskAndStore)

        If settings.EnableHistoryBackup <> CheckBoxEnableHistory.Checked Then settings.EnableHistoryBackup = CheckBoxEnableHistory.Checked
        If settings.PasswordMode <> mode Then settings.PasswordMode = mode
        If settings.SyncPrivateItems <> CheckBoxSyncPrivateItems.Checked Then settings.SyncPrivateItems = CheckBoxSyncPrivateItems.Checked
        If settings.SyncCustomForms <> CheckBoxSyncCustomForms.Checked Then settings.SyncCustomForms = CheckBoxSyncCustomForms.Checked
        If _generalSettings.DeleteDeletedItems <> CheckBoxDeleteDeletedItems.Checked Then _generalSettings.DeleteDeletedItems = CheckBoxDeleteDeletedItems.Checked
        If _generalSettings.DeleteDeletedFolders <> CheckBoxDeleteDeletedFolders.Checked Then _generalSettings.DeleteDeletedFolders = CheckBoxDeleteDeletedFolders.Checked
        If settings.SyncInLastMonths <> NumericMonthsAll.Value Then settings.SyncInLastMonths = Convert.ToInt32(NumericMonthsAll.Value)
        If settings.SyncInLastMonthsMails <> NumericMonthsMails.Value Then settings.SyncInLastMonthsMails = Convert.ToInt32(NumericMonthsMails.Value)
        If settings.SyncInLastMonthsCalendar <> NumericMonthsCalendar.Value Then settings.SyncInLastMonthsCalendar = Convert.ToInt32(NumericMonthsCalendar.Value)
        If settings.SyncInLastMonthsTasks <> NumericMonthsTasks.Value Then settings.SyncInLastMonthsTasks = Convert.ToInt32(NumericMonthsTasks.Value)
        If settings.SyncInLastMonthsJournal <> NumericMonthsJournal.Value Then settings.SyncInLastMonthsJournal = Convert.ToInt32(NumericMonthsJournal.Value)
    End Sub

    ''' <summary>
    ''' Lists the PST stores of the Outlook profile, checked when PSTToBackup holds "*" or their
    ''' path, then the other files PSTToBackup names. Without Outlook only the latter are listed.
    ''' </summary>
    Private Sub LoadPstList()
        Dim pstToBackup As List(Of String) = DirectCast(_backupSettings.PSTToBackup, List(Of String))
        ListViewPst.Items.Clear()
        Try
            Dim session As New RDOSession
            session.Logon()
            For Each store As RDOStore In session.Stores
                If TypeOf store Is RDOPstStore Then
                    Dim path As String = DirectCast(store, RDOPstStore).PstPath
                    AddPstItem(store.Name, path, pstToBackup.Contains("*") OrElse pstToBackup.Contains(path, StringComparer.OrdinalIgnoreCase))
                End If
                FTComObjects.ReleaseComObject(store)
            Next
            session.Logoff()
        Catch exc As Exception
            FTLog.Error(exc)
        End Try

        _profileStoreCount = ListViewPst.Items.Count
        For Each path As String In pstToBackup
            ' Item keys are compared without case.
            If path <> "*" AndAlso Not ListViewPst.Items.ContainsKey(path) Then
                AddPstItem(IO.Path.GetFileNameWithoutExtension(path), path, True)
            End If
        Next
        If ListViewPst.Items.Count > 0 Then
            ListViewPst.Items(0).Selected = True
        End If
        ' Adding checked items may raise ItemChecked; only the user's changes count.
        _pstChecksChanged = False
    End Sub

    Private Sub AddPstItem(ByVal name As String, ByVal path As String, ByVal backedUp As Boolean)
        Dim item As ListViewItem = ListViewPst.Items.Add(path, name, -1)
        item.SubItems.Add(path)
        item.Tag = path
        item.Checked = backedUp
    End Sub

    ''' <summary>
    ''' Written only after the user changed a check. Every store of the Outlook profile checked, and
    ''' no other file listed, is "*", which also takes in stores added to the profile later.
    ''' </summary>
    Private Sub SavePstList()
        If Not _pstChecksChanged Then
            Exit Sub
        End If

        Dim checkedPaths As List(Of String) = (From item As ListViewItem In ListViewPst.Items
                                               Where item.Checked Select CStr(item.Tag)).ToList()
        If checkedPaths.Count = ListViewPst.Items.Count AndAlso _profileStoreCount = ListViewPst.Items.Count Then
            checkedPaths = New List(Of String) From {"*"}
        End If
        ' IFTSettings and FTSettingsBase read PSTToBackup only, so it is set on the stored data.
        If TypeOf _backupSettings Is FTProfile Then
            DirectCast(_backupSettings, FTProfile).Profile.PSTToBackup = checkedPaths
        Else
            DirectCast(_backupSettings, FTSettings).GetSettings.General.PSTToBackup = checkedPaths
        End If
    End Sub

    Private Sub ShowScheduleControls()
        Dim daily As Boolean = RadioButtonDaily.Checked
        Dim weekly As Boolean = RadioButtonWeekly.Checked
        Dim monthly As Boolean = RadioButtonMonthly.Checked

        ' Setting Maximum clamps the current value, so 40 days becomes 9 after a switch to weekly.
        If daily Then NumericUpDown1.Maximum = 99
        If weekly Then NumericUpDown1.Maximum = 9
        If monthly Then NumericUpDown1.Maximum = 31
        NumericUpDown1.Visible = daily OrElse weekly OrElse monthly
        LabelTab1Every.Visible = daily OrElse weekly
        LabelDay.Visible = daily
        LabelWeek.Visible = weekly
        LabelDay1.Visible = monthly
        LabelMonth.Visible = monthly
        LabelAtTime.Visible = monthly
        DateTimeAtTimeMonth.Visible = monthly
        For i As Integer = 0 To 2
            TimeBoxes(i).Visible = daily OrElse weekly
            TimePickers(i).Visible = daily OrElse weekly
        Next
        For Each box As CheckBox In DayBoxes()
            box.Visible = weekly
        Next
    End Sub

#End Region

#Region "Event Handlers"

    Private Sub ScheduleTypeCheckedChanged(ByVal sender As Object, ByVal e As EventArgs) _
        Handles RadioButtonDaily.CheckedChanged, RadioButtonWeekly.CheckedChanged, RadioButtonMonthly.CheckedChanged
        ShowScheduleControls()
    End Sub

    ''' <summary>
    ''' Unchecking the last checked time checks it again, so at least one time is always selected.
    ''' </summary>
    Private Sub CheckBoxTimeCheckedChanged(ByVal sender As Object, ByVal e As EventArgs) _
        Handles CheckBoxTime1.CheckedChanged, CheckBoxTime2.CheckedChanged, CheckBoxTime3.CheckedChanged
        If Not TimeBoxes().Any(Function(x) x.Checked) Then
            DirectCast(sender, CheckBox).Checked = True
        End If
    End Sub

    ''' <summary>
    ''' The same rule for the days of a weekly schedule.
    ''' </summary>
    Private Sub CheckBoxDayCheckedChanged(ByVal sender As Object, ByVal e As EventArgs) _
        Handles CheckBoxSun.CheckedChanged, CheckBoxMon.CheckedChanged, CheckBoxTue.CheckedChanged, CheckBoxWed.CheckedChanged,
                CheckBoxThu.CheckedChanged, CheckBoxFri.CheckedChanged, CheckBoxSat.CheckedChanged
        If Not DayBoxes().Any(Function(x) x.Checked) Then
            DirectCast(sender, CheckBox).Checked = True
        End If
    End Sub

    Private Sub ListViewPstItemChecked(ByVal sender As Object, ByVal e As ItemCheckedEventArgs) Handles ListViewPst.ItemChecked
        _pstChecksChanged = True
    End Sub

    ''' <summary>
    ''' FormHistory saves its own values on its OK, whatever this dialog's result.
    ''' </summary>
    Private Sub ButtonHistoryClick(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonHistory.Click
        Using history As New FormHistory()
            history.ShowForm(_generalSettings, _backupSettings, Me)
        End Using
    End Sub

    ''' <summary>
    ''' Shows the folders of the selected PST file and the ones skipped in its backup; the check of
    ''' its list item tells whether the file is backed up at all.
    ''' </summary>
    Private Sub ButtonFoldersClick(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonFolders.Click
        If ListViewPst.SelectedItems.Count = 0 Then
            Exit Sub
        End If
        Dim item As ListViewItem = ListViewPst.SelectedItems(0)
        Using folderList As New FormOutlookFolderList() With {.ProfileName = If(TypeOf _backupSettings Is FTProfile, DirectCast(_backupSettings, FTProfile).Name, String.Empty)}
            folderList.Initialize(New FTStoreAgent.PstStore With {.Name = item.Text, .Path = CStr(item.Tag)},
                                  If(item.Checked, CheckState.Checked, CheckState.Unchecked))
            folderList.ShowDialog(Me)
            ' Set when every folder of the file was unchecked.
            If folderList.RemovePST Then
                item.Checked = False
            End If
        End Using
    End Sub

    Private Sub ButtonHelpClick(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonHelp.Click
        Try
            ' Help errors are ignored without logging.
            _settingsForm.mainForm.ProductLicensing.ShowContextHelp("Options_Window.htm")
        Catch
        End Try
    End Sub

    Private Sub ButtonOKClick(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonOK.Click
        Try
            SaveSchedulingSettings()
            SaveBackupSettings()
            SavePstList()
            If Not _newProfile Then
                _generalSettings.Save("", Nothing)
            End If
        Catch exc As Exception
            FTLog.Error(exc)
        End Try
        Me.DialogResult = Global.System.Windows.Forms.DialogResult.OK
    End Sub

#End Region

End Class
End Namespace
