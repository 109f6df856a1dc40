' Shows a modal dialog that edits one profile's history-backup schedule and its retention limits.
' ShowForm stores the shared settings objects and opens the dialog. Load then formats the time
' pickers, fills in the captions, copies the stored schedule into the controls and copies the
' count and size limits into their boxes. The three schedule radio buttons switch which controls
' are visible, and the checkbox handlers keep at least one time slot and one weekday ticked. OK
' checks both limit boxes, builds a fresh schedule from the controls, writes it and the limits
' back into the profile and saves the general settings; Cancel closes without writing anything.
Imports JaldaRel.Settings
Imports JaldaRel.Log
Imports JaldaRel.Helpers
Imports SafePSTMonitor

Namespace Forms
Public Class FormHistory

#Region "Variables"

	''' <summary>
	''' Settings root whose Save persists every change made by this dialog, for both the schedule
	''' and the limits.
	''' </summary>
	Private _generalSettings As FTSettings
	''' <summary>
	''' The profile's history settings, read on Load and replaced on OK; SaveSchedulingSettings
	''' casts it to FTProfile, so the object passed in must be one.
	''' </summary>
	Private _historyBackupSettings As IFTSettings
	''' <summary>
	''' Owner of the modal dialog and the route to the help viewer used by ButtonHelpClick.
	''' </summary>
	Private _optionsForm As FormOptions

#End Region

#Region "Events"

	''' <summary>
	''' The fields must be assigned before ShowDialog, because ShowDialog raises Load and Load reads
	''' _historyBackupSettings at once; the call blocks until the dialog closes.
	''' </summary>
	Public Sub ShowForm(ByRef generalSettings As FTSettings, ByRef historySettings As IFTSettings, ByRef formOptions As FormOptions)
		_generalSettings = generalSettings
		_historyBackupSettings = historySettings
		_optionsForm = formOptions
		Me.ShowDialog(formOptions)
	End Sub

	''' <summary>
	''' MinDate is lowered to Date.MinValue first, because a DateTimePicker rejects values below its
	''' MinDate and the default times built here fall in year 1.
	''' </summary>
	Private Sub FormHistoryLoad(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Me.DateTimePickerTime1.MinDate = Date.MinValue
		Me.DateTimePickerTime1.Value = New Date(Me.DateTimePickerTime1.MinDate.Year, Me.DateTimePickerTime1.MinDate.Month, Me.DateTimePickerTime1.MinDate.Day, 8, 30, 0)
		Me.DateTimePickerTime2.MinDate = Date.MinValue
		Me.DateTimePickerTime2.Value = New Date(Me.DateTimePickerTime2.MinDate.Year, Me.DateTimePickerTime2.MinDate.Month, Me.DateTimePickerTime2.MinDate.Day, 13, 0, 0)
		Me.DateTimePickerTime3.MinDate = Date.MinValue
		Me.DateTimePickerTime3.Value = New Date(Me.DateTimePickerTime3.MinDate.Year, Me.DateTimePickerTime3.MinDate.Month, Me.DateTimePickerTime3.MinDate.Day, 17, 0, 0)
		' Every "s" is removed from the culture's short time pattern, so no picker shows seconds;
		' the three slot pickers share the month picker's format.
		Me.DateTimeAtTimeMonth.CustomFormat = System.Globalization.DateTimeFormatInfo.CurrentInfo.ShortTimePattern.Replace("s", "")
		Me.DateTimePickerTime1.CustomFormat = Me.DateTimeAtTimeMonth.CustomFormat
		Me.DateTimePickerTime2.CustomFormat = Me.DateTimeAtTimeMonth.CustomFormat
		Me.DateTimePickerTime3.CustomFormat = Me.DateTimeAtTimeMonth.CustomFormat
		' Captions are filled before the schedule is loaded; LoadSchedulingSettings overwrites the
		' default slot times above whenever a daily or weekly schedule is stored.
		Me.FillTexts()
		Me.LoadSchedulingSettings()
		' The limits are copied as stored; SaveHistorySettings later reads these boxes back with
		' Integer.Parse.
		Me.LimitQuantity.Checked = Me._historyBackupSettings.LimitBackupCount.Enabled
		Me.EditQuantity.Text = Me._historyBackupSettings.LimitBackupCount.Value.ToString()
		Me.LimitSpace.Checked = Me._historyBackupSettings.LimitBackupSpace.Enabled
		Me.EditSpace.Text = Me._historyBackupSettings.LimitBackupSpace.Value.ToString()
	End Sub

	''' <summary>
	''' Shared schedule captions come from the FormOptions texts and the dialog-specific ones from
	''' the FormHistory texts; if any lookup throws, the error is logged and the remaining controls
	''' keep their designer text.
	''' </summary>
	Private Sub FillTexts()
		Try
			Me.Text = Texts.FormHistory.MeText
			Me.ButtonHelp.Text = Texts.FormHistory.ButtonHelpText
			Me.ButtonOK.Text = Texts.FormHistory.ButtonOKText
			Me.ButtonCancel.Text = Texts.FormHistory.ButtonCancelText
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
			Me.GroupBoxSchedule.Text = Texts.FormHistory.GroupBoxScheduleText
			Me.RadioButtonDaily.Text = Texts.FormOptions.RadioButtonDailyText
			Me.RadioButtonWeekly.Text = Texts.FormOptions.RadioButtonWeeklyText
			Me.RadioButtonMonthly.Text = Texts.FormOptions.RadioButtonMonthlyText
			Me.LabelEvery.Text = Texts.FormOptions.LabelTab1EveryText
			Me.LabelAtTime.Text = Texts.FormOptions.LabelAtTimeText
			Me.GroupBoxRetention.Text = Texts.FormHistory.GroupBoxRetentionText
			Me.LimitQuantity.Text = Texts.FormHistory.LimitQuantityText
			Me.LimitSpace.Text = Texts.FormHistory.LimitSpaceText
			Me.lblQuantitySuffix.Text = Texts.FormHistory.lblQuantitySuffixText
			Me.lblSizeSuffix.Text = Texts.FormHistory.lblSizeSuffixText
		Catch exc As Exception
			FTLog.Error(exc)
		End Try
	End Sub

	''' <summary>
	''' Checking a radio button fires its CheckedChanged handler, which sets NumericUpDown1.Maximum
	''' and the visibility of the controls before the value is assigned below. If the stored type
	''' matches none of the three, no branch runs and the controls keep their Load defaults. An
	''' out-of-range value throws, is logged, and leaves the rest unloaded.
	''' </summary>
	Private Sub LoadSchedulingSettings()
		Try
			Me.RadioButtonDaily.Checked = Me._historyBackupSettings.HistoryScheduling.Type = Common.SpbClient.Data.Enums.ScheduleType.DAILY
			Me.RadioButtonWeekly.Checked = Me._historyBackupSettings.HistoryScheduling.Type = Common.SpbClient.Data.Enums.ScheduleType.WEEKLY
			Me.RadioButtonMonthly.Checked = Me._historyBackupSettings.HistoryScheduling.Type = Common.SpbClient.Data.Enums.ScheduleType.MONTHLY
			If RadioButtonDaily.Checked Then
				' Daily mode sets Maximum to 99, so a stored interval above that throws here and
				' the time slots stay at their Load defaults.
				NumericUpDown1.Value = Me._historyBackupSettings.HistoryScheduling.GetDailyEvery
				' The stored list may hold fewer than three slots; a missing slot is shown
				' unticked at the same default time used in Load. Because the slot checkbox
				' handlers re-tick a box when the other two are unticked, assigning False can be
				' reverted, depending on the state of the other boxes at that moment.
				If (Me._historyBackupSettings.HistoryScheduling.Times.Count > 0) Then
					CheckBoxTime1.Checked = Me._historyBackupSettings.HistoryScheduling.Times(0).Selected
					DateTimePickerTime1.Value = Me._historyBackupSettings.HistoryScheduling.Times(0).GetTime("08:30:00")
				Else
					CheckBoxTime1.Checked = False
					DateTimePickerTime1.Value = Date.Parse("08:30:00")
				End If
				If (Me._historyBackupSettings.HistoryScheduling.Times.Count > 1) Then
					CheckBoxTime2.Checked = Me._historyBackupSettings.HistoryScheduling.Times(1).Selected
					DateTimePickerTime2.Value = Me._historyBackupSettings.HistoryScheduling.Times(1).GetTime("13:00:00")
				Else
					CheckBoxTime2.Checked = False
					DateTimePickerTime2.Value = Date.Parse("13:00:00")
				End If
				If (Me._historyBackupSettings.HistoryScheduling.Times.Count > 2) Then
					CheckBoxTime3.Checked = Me._historyBackupSettings.HistoryScheduling.Times(2).Selected
					DateTimePickerTime3.Value = Me._historyBackupSettings.HistoryScheduling.Times(2).GetTime("17:00:00")
				Else
					CheckBoxTime3.Checked = False
					DateTimePickerTime3.Value = Date.Parse("17:00:00")
				End If
			ElseIf RadioButtonWeekly.Checked Then
				' Weekly mode caps the interval at 9, so larger stored values throw and are
				' logged.
				NumericUpDown1.Value = Me._historyBackupSettings.HistoryScheduling.GetWeeklyEvery
				If (Me._historyBackupSettings.HistoryScheduling.Times.Count > 0) Then
					CheckBoxTime1.Checked = Me._historyBackupSettings.HistoryScheduling.Times(0).Selected
					DateTimePickerTime1.Value = Me._historyBackupSettings.HistoryScheduling.Times(0).GetTime("08:30:00")
				Else
					CheckBoxTime1.Checked = False
					DateTimePickerTime1.Value = Date.Parse("08:30:00")
				End If
				If (Me._historyBackupSettings.HistoryScheduling.Times.Count > 1) Then
					CheckBoxTime2.Checked = Me._historyBackupSettings.HistoryScheduling.Times(1).Selected
					DateTimePickerTime2.Value = Me._historyBackupSettings.HistoryScheduling.Times(1).GetTime("13:00:00")
				Else
					CheckBoxTime2.Checked = False
					DateTimePickerTime2.Value = Date.Parse("13:00:00")
				End If
				If (Me._historyBackupSettings.HistoryScheduling.Times.Count > 2) Then
					CheckBoxTime3.Checked = Me._historyBackupSettings.HistoryScheduling.Times(2).Selected
					DateTimePickerTime3.Value = Me._historyBackupSettings.HistoryScheduling.Times(2).GetTime("17:00:00")
				Else
					CheckBoxTime3.Checked = False
					DateTimePickerTime3.Value = Date.Parse("17:00:00")
				End If
				' DAY is shown as the WEEKDAYS set. Each checkbox then tests its own bit of the
				' mask; for example, a mask of MONDAY Or FRIDAY ticks only Mon and Fri.
				Dim days As Common.SpbClient.Data.Enums.Days = Me._historyBackupSettings.HistoryScheduling.GetDays
				If (days = Common.SpbClient.Data.Enums.Days.DAY) Then
					days = Common.SpbClient.Data.Enums.Days.WEEKDAYS
				End If
				CheckBoxSun.Checked = ((days And Common.SpbClient.Data.Enums.Days.SUNDAY) = Common.SpbClient.Data.Enums.Days.SUNDAY)
				CheckBoxMon.Checked = ((days And Common.SpbClient.Data.Enums.Days.MONDAY) = Common.SpbClient.Data.Enums.Days.MONDAY)
				CheckBoxTue.Checked = ((days And Common.SpbClient.Data.Enums.Days.TUESDAY) = Common.SpbClient.Data.Enums.Days.TUESDAY)
				CheckBoxWed.Checked = ((days And Common.SpbClient.Data.Enums.Days.WEDNESDAY) = Common.SpbClient.Data.Enums.Days.WEDNESDAY)
				CheckBoxThu.Checked = ((days And Common.SpbClient.Data.Enums.Days.THURSDAY) = Common.SpbClient.Data.Enums.Days.THURSDAY)
				CheckBoxFri.Checked = ((days And Common.SpbClient.Data.Enums.Days.FRIDAY) = Common.SpbClient.Data.Enums.Days.FRIDAY)
				CheckBoxSat.Checked = ((days And Common.SpbClient.Data.Enums.Days.SATURDAY) = Common.SpbClient.Data.Enums.Days.SATURDAY)
			ElseIf RadioButtonMonthly.Checked Then
				' Monthly mode puts the day of the month (at most 31) in the shared spinner and
				' loads a single time, passing "16:00:00" as its default string.
				NumericUpDown1.Value = Me._historyBackupSettings.HistoryScheduling.GetMonthDay
				DateTimeAtTimeMonth.Value = Me._historyBackupSettings.HistoryScheduling.GetMonthlyTime("16:00:00")
			End If
		Catch exc As Exception
			FTLog.Error(exc)
		End Try
	End Sub

	''' <summary>
	''' Builds a new Scheduling object instead of editing the stored one, so only
	''' AttemptBackupWhenMissed is carried over from the old schedule. Any exception before the
	''' assignment near the end is logged and leaves the profile's schedule unchanged.
	''' </summary>
	Private Sub SaveSchedulingSettings()
		Try
			Dim scheduling As New Common.SpbClient.Data.Scheduling
			scheduling.AttemptBackupWhenMissed = Me._historyBackupSettings.HistoryScheduling.AttemptBackupWhenMissed
			If RadioButtonDaily.Checked Then
				scheduling.Type = Common.SpbClient.Data.Enums.ScheduleType.DAILY
			ElseIf RadioButtonWeekly.Checked Then
				scheduling.Type = Common.SpbClient.Data.Enums.ScheduleType.WEEKLY
			ElseIf RadioButtonMonthly.Checked Then
				scheduling.Type = Common.SpbClient.Data.Enums.ScheduleType.MONTHLY
			End If
			' The mode chosen here must match the Type set just above; exactly one radio button is
			' normally checked, because each handler unchecks the other two.
			If RadioButtonDaily.Checked Then
				scheduling.Every = Convert.ToInt32(NumericUpDown1.Value)
				' All three slots are written even when unticked, and the Selected flag keeps
				' their state, so a later load always finds three entries.
				Dim time1 As New Common.SpbClient.Data.time
				time1.Selected = CheckBoxTime1.Checked
				' The picker time is moved onto today's date with the seconds dropped; for
				' example, a year-1 value of 08:30:45 becomes today at 08:30:00.
				time1.SetTime(GetNormalizedDate(DateTimePickerTime1.Value))
				Dim time2 As New Common.SpbClient.Data.time
				time2.Selected = CheckBoxTime2.Checked
				time2.SetTime(GetNormalizedDate(DateTimePickerTime2.Value))
				Dim time3 As New Common.SpbClient.Data.time
				time3.Selected = CheckBoxTime3.Checked
				time3.SetTime(GetNormalizedDate(DateTimePickerTime3.Value))
				scheduling.Times.Add(time1)
				scheduling.Times.Add(time2)
				scheduling.Times.Add(time3)
			ElseIf RadioButtonWeekly.Checked Then
				scheduling.Every = Convert.ToInt32(NumericUpDown1.Value)
				Dim time1 As New Common.SpbClient.Data.time
				time1.Selected = CheckBoxTime1.Checked
				time1.SetTime(GetNormalizedDate(DateTimePickerTime1.Value))
				Dim time2 As New Common.SpbClient.Data.time
				time2.Selected = CheckBoxTime2.Checked
				time2.SetTime(GetNormalizedDate(DateTimePickerTime2.Value))
				Dim time3 As New Common.SpbClient.Data.time
				time3.Selected = CheckBoxTime3.Checked
				time3.SetTime(GetNormalizedDate(DateTimePickerTime3.Value))
				scheduling.Times.Add(time1)
				scheduling.Times.Add(time2)
				scheduling.Times.Add(time3)
				' The mask starts at the enum's zero value and gains one bit for each ticked box;
				' the weekday handlers normally keep at least one box ticked.
				Dim days As Common.SpbClient.Data.Enums.Days
				If (CheckBoxSun.Checked) Then
					days = days Or Common.SpbClient.Data.Enums.Days.SUNDAY
				End If
				If (CheckBoxMon.Checked) Then
					days = days Or Common.SpbClient.Data.Enums.Days.MONDAY
				End If
				If (CheckBoxTue.Checked) Then
					days = days Or Common.SpbClient.Data.Enums.Days.TUESDAY
				End If
				If (CheckBoxWed.Checked) Then
					days = days Or Common.SpbClient.Data.Enums.Days.WEDNESDAY
				End If
				If (CheckBoxThu.Checked) Then
					days = days Or Common.SpbClient.Data.Enums.Days.THURSDAY
				End If
				If (CheckBoxFri.Checked) Then
					days = days Or Common.SpbClient.Data.Enums.Days.FRIDAY
				End If
				If (CheckBoxSat.Checked) Then
					days = days Or Common.SpbClient.Data.Enums.Days.SATURDAY
				End If
				scheduling.SetDays(days)
			ElseIf RadioButtonMonthly.Checked Then
				scheduling.MonthDay = Convert.ToInt32(NumericUpDown1.Value)
				' The monthly time is passed as the picker holds it, without GetNormalizedDate.
				scheduling.SetMonthlyTime(DateTimeAtTimeMonth.Value)
			End If
			' The schedule is swapped into the profile first, then the profile's next run time is
			' recalculated by name, and then everything is saved.
			Me._historyBackupSettings.HistoryScheduling = scheduling
			ModuleMains.ResetScheduledTime(DirectCast(Me._historyBackupSettings, FTProfile).Name, True)
			Me._generalSettings.Save("", Nothing)
		Catch exc As Exception
			FTLog.Error(exc)
		End Try
	End Sub

	''' <summary>
	''' Integer.Parse throws on text that is not a number, so this must run only after ButtonOKClick
	''' has validated both boxes. A size of 0 is not stored: the previous size value is kept and the
	''' size limit is turned off. For example, "0" with its box ticked saves the old value with
	''' Enabled False.
	''' </summary>
	Private Sub SaveHistorySettings()
		Try
			Dim limitQuantity As New Common.SpbClient.Data.EnabledValue
			Dim limitSize As New Common.SpbClient.Data.EnabledValue

			limitQuantity.Enabled = Me.LimitQuantity.Checked
			limitQuantity.Value = Integer.Parse(Me.EditQuantity.Text)
			limitSize.Enabled = Me.LimitSpace.Checked
			limitSize.Value = Integer.Parse(Me.EditSpace.Text)
			If limitSize.Value = 0 Then
				limitSize.Value = Me._historyBackupSettings.LimitBackupSpace.Value
				limitSize.Enabled = False
			End If

			' Saves only when either limit differs from the stored one, as judged by
			' EnabledValue.Equals; SaveSchedulingSettings has already saved once before this runs.
			If Not Me._historyBackupSettings.LimitBackupCount.Equals(limitQuantity) _
												Or Not Me._historyBackupSettings.LimitBackupSpace.Equals(limitSize) Then
				Me._historyBackupSettings.LimitBackupCount = limitQuantity
				Me._historyBackupSettings.LimitBackupSpace = limitSize
				Me._generalSettings.Save("", Nothing)
			End If
		Catch exc As Exception
			FTLog.Error(exc)
		End Try
	End Sub

	''' <summary>
	''' Keeps only the hour and minute of the given value, placed on the current local date with the
	''' seconds set to zero.
	''' </summary>
	Public Function GetNormalizedDate(ByVal time As Date) As Date
		Return New Date(System.DateTime.Now.Year, System.DateTime.Now.Month, System.DateTime.Now.Day, time.Hour, time.Minute, 0)
	End Function

	''' <summary>
	''' The radio buttons are unchecked by hand to keep them exclusive. Lowering
	''' NumericUpDown1.Maximum clamps a larger current value, so switching from daily 15 to weekly
	''' shows 9.
	''' </summary>
	Private Sub RadioButtonDailyCheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles RadioButtonDaily.CheckedChanged
		Try
			If RadioButtonDaily.Checked Then
				' Daily mode allows up to 99 and shows the three time slots, with no weekday boxes
				' and no monthly time.
				NumericUpDown1.Maximum = 99
				RadioButtonMonthly.Checked = False
				RadioButtonWeekly.Checked = False
				LabelDay.Visible = True
				LabelDay1.Visible = False
				LabelEvery.Visible = True
				LabelMonth.Visible = False
				LabelWeek.Visible = False
				NumericUpDown1.Visible = True
				LabelAtTime.Visible = False
				DateTimeAtTimeMonth.Visible = False
				VisibleWeeks(False)
				CheckBoxTime1.Visible = True
				CheckBoxTime2.Visible = True
				CheckBoxTime3.Visible = True
				DateTimePickerTime1.Visible = True
				DateTimePickerTime2.Visible = True
				DateTimePickerTime3.Visible = True
			End If
		Catch exc As Exception
			FTLog.Error(exc)
		End Try
	End Sub

	Private Sub RadioButtonWeekly_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles RadioButtonWeekly.CheckedChanged
		Try
			If RadioButtonWeekly.Checked Then
				' Weekly mode allows up to 9 and is the only mode that shows the weekday
				' checkboxes alongside the three time slots.
				NumericUpDown1.Maximum = 9
				RadioButtonDaily.Checked = False
				RadioButtonMonthly.Checked = False
				LabelDay.Visible = False
				LabelDay1.Visible = False
				LabelEvery.Visible = True
				LabelMonth.Visible = False
				LabelWeek.Visible = True
				NumericUpDown1.Visible = True
				LabelAtTime.Visible = False
				DateTimeAtTimeMonth.Visible = False
				VisibleWeeks(True)
				CheckBoxTime1.Visible = True
				CheckBoxTime2.Visible = True
				CheckBoxTime3.Visible = True
				DateTimePickerTime1.Visible = True
				DateTimePickerTime2.Visible = True
				DateTimePickerTime3.Visible = True
			End If
		Catch exc As Exception
			FTLog.Error(exc)
		End Try
	End Sub

	Private Sub RadioButtonMonthly_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles RadioButtonMonthly.CheckedChanged
		Try
			If RadioButtonMonthly.Checked Then
				' Monthly mode reuses the spinner as the day of the month, up to 31, and replaces
				' the three slots with the single monthly time picker.
				NumericUpDown1.Maximum = 31
				RadioButtonDaily.Checked = False
				RadioButtonWeekly.Checked = False
				LabelDay.Visible = False
				LabelDay1.Visible = True
				LabelEvery.Visible = False
				LabelMonth.Visible = True
				LabelWeek.Visible = False
				NumericUpDown1.Visible = True
				LabelAtTime.Visible = True
				DateTimeAtTimeMonth.Visible = True
				VisibleWeeks(False)
				CheckBoxTime1.Visible = False
				CheckBoxTime2.Visible = False
				CheckBoxTime3.Visible = False
				DateTimePickerTime1.Visible = False
				DateTimePickerTime2.Visible = False
				DateTimePickerTime3.Visible = False
			End If
		Catch exc As Exception
			FTLog.Error(exc)
		End Try
	End Sub

	''' <summary>
	''' Shows or hides all seven weekday boxes together; only weekly mode shows them.
	''' </summary>
	Private Sub VisibleWeeks(ByVal value As Boolean)
		Try
			CheckBoxFri.Visible = value
			CheckBoxMon.Visible = value
			CheckBoxSat.Visible = value
			CheckBoxSun.Visible = value
			CheckBoxThu.Visible = value
			CheckBoxTue.Visible = value
			CheckBoxWed.Visible = value
		Catch exc As Exception
			FTLog.Error(exc)
		End Try
	End Sub

	''' <summary>
	''' Re-ticks this slot whenever the other two are unticked, so at least one time slot always
	''' stays selected. Setting Checked to True raises the event again, but the value no longer
	''' changes, so it does not loop.
	''' </summary>
	Private Sub CheckBoxTime1_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CheckBoxTime1.CheckedChanged
		Try
			If (Not Me.CheckBoxTime2.Checked And Not Me.CheckBoxTime3.Checked) Then
				Me.CheckBoxTime1.Checked = True
			End If
		Catch exc As Exception
			FTLog.Error(exc)
		End Try
	End Sub

	''' <summary>
	''' Same rule for the second slot: it cannot be the last one unticked.
	''' </summary>
	Private Sub CheckBoxTime2_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CheckBoxTime2.CheckedChanged
		Try
			If (Not Me.CheckBoxTime1.Checked And Not Me.CheckBoxTime3.Checked) Then
				Me.CheckBoxTime2.Checked = True
			End If
		Catch exc As Exception
			FTLog.Error(exc)
		End Try
	End Sub

	''' <summary>
	''' Same rule for the third slot.
	''' </summary>
	Private Sub CheckBoxTime3_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CheckBoxTime3.CheckedChanged
		Try
			If (Not Me.CheckBoxTime1.Checked And Not Me.CheckBoxTime2.Checked) Then
				Me.CheckBoxTime3.Checked = True
			End If
		Catch exc As Exception
			FTLog.Error(exc)
		End Try
	End Sub

	''' <summary>
	''' Re-ticks Sunday when every other weekday is unticked, so the saved weekly mask is never
	''' empty through the UI. Unlike the slot handlers, the weekday handlers have no Try block.
	''' </summary>
	Private Sub CheckBoxSun_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CheckBoxSun.CheckedChanged
		If (Not (CheckBoxMon.Checked Or CheckBoxTue.Checked Or CheckBoxWed.Checked Or CheckBoxThu.Checked Or CheckBoxFri.Checked Or CheckBoxSat.Checked)) Then
			CheckBoxSun.Checked = True
		End If
	End Sub

	''' <summary>
	''' Same at-least-one rule applied to Monday.
	''' </summary>
	Private Sub CheckBoxMon_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CheckBoxMon.CheckedChanged
		If (Not (CheckBoxSun.Checked Or CheckBoxTue.Checked Or CheckBoxWed.Checked Or CheckBoxThu.Checked Or CheckBoxFri.Checked Or CheckBoxSat.Checked)) Then
			CheckBoxMon.Checked = True
		End If
	End Sub

	''' <summary>
	''' Same at-least-one rule applied to Tuesday.
	''' </summary>
	Private Sub CheckBoxTue_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CheckBoxTue.CheckedChanged
		If (Not (CheckBoxSun.Checked Or CheckBoxMon.Checked Or CheckBoxWed.Checked Or CheckBoxThu.Checked Or CheckBoxFri.Checked Or CheckBoxSat.Checked)) Then
			CheckBoxTue.Checked = True
		End If
	End Sub

	''' <summary>
	''' Same at-least-one rule applied to Wednesday.
	''' </summary>
	Private Sub CheckBoxWed_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CheckBoxWed.CheckedChanged
		If (Not (CheckBoxSun.Checked Or CheckBoxMon.Checked Or CheckBoxTue.Checked Or CheckBoxThu.Checked Or CheckBoxFri.Checked Or CheckBoxSat.Checked)) Then
			CheckBoxWed.Checked = True
		End If
	End Sub

	''' <summary>
	''' Same at-least-one rule applied to Thursday.
	''' </summary>
	Private Sub CheckBoxThu_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CheckBoxThu.CheckedChanged
		If (Not (CheckBoxSun.Checked Or CheckBoxMon.Checked Or CheckBoxTue.Checked Or CheckBoxWed.Checked Or CheckBoxFri.Checked Or CheckBoxSat.Checked)) Then
			CheckBoxThu.Checked = True
		End If
	End Sub

	''' <summary>
	''' Same at-least-one rule applied to Friday.
	''' </summary>
	Private Sub CheckBoxFri_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CheckBoxFri.CheckedChanged
		If (Not (CheckBoxSun.Checked Or CheckBoxMon.Checked Or CheckBoxTue.Checked Or CheckBoxWed.Checked Or CheckBoxThu.Checked Or CheckBoxSat.Checked)) Then
			CheckBoxFri.Checked = True
		End If
	End Sub

	''' <summary>
	''' Same at-least-one rule applied to Saturday.
	''' </summary>
	Private Sub CheckBoxSat_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CheckBoxSat.CheckedChanged
		If (Not (CheckBoxSun.Checked Or CheckBoxMon.Checked Or CheckBoxTue.Checked Or CheckBoxWed.Checked Or CheckBoxThu.Checked Or CheckBoxFri.Checked)) Then
			CheckBoxSat.Checked = True
		End If
	End Sub

	''' <summary>
	''' Opens the help topic through the options form's chain of owners; any failure along that
	''' chain is ignored without logging.
	''' </summary>
	Private Sub ButtonHelpClick(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonHelp.Click
		Try
			Me._optionsForm.SettingsForm.mainForm.ProductLicensing.ShowContextHelp("Options_Window.htm")
		Catch
		End Try
	End Sub

	Private Sub ButtonOKClick(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonOK.Click
		' Both limit boxes must hold a valid whole number before anything is saved; otherwise
		' the dialog stays open with the invalid box focused.
		Dim parsedLimit As Integer
		If Not Integer.TryParse(Me.EditQuantity.Text, parsedLimit) Then
			Me.EditQuantity.Focus()
			Me.EditQuantity.SelectAll()
			Return
		End If
		If Not Integer.TryParse(Me.EditSpace.Text, parsedLimit) Then
			Me.EditSpace.Focus()
			Me.EditSpace.SelectAll()
			Return
		End If
		' The schedule is saved before the limits, and each method logs its own errors, so the
		' dialog closes even if a save fails.
		SaveSchedulingSettings()
		SaveHistorySettings()
		Me.Close()
	End Sub

	''' <summary>
	''' Closes without writing anything; the settings objects change only on OK, so all edits to the
	''' controls are discarded.
	''' </summary>
	Private Sub ButtonCancelClick(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonCancel.Click
		Me.Close()
	End Sub

	''' <summary>
	''' Blocks every printable character that is not a digit, while control characters such as
	''' Backspace (code 8) still pass. Pasted text can still bring in other characters, which
	''' ButtonOKClick rejects.
	''' </summary>
	Private Sub EditQuantity_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles EditQuantity.KeyPress
		If (Asc(e.KeyChar) > 31 And (e.KeyChar < "0" Or e.KeyChar > "9")) Then
			' В Windows.Forms обрабатывать символ не надо
			e.Handled = True
		End If
	End Sub

	''' <summary>
	''' Applies the same digit-only key filter to the size box.
	''' </summary>
	Private Sub EditSpace_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles EditSpace.KeyPress
		If (Asc(e.KeyChar) > 31 And (e.KeyChar < "0" Or e.KeyChar > "9")) Then
			' В Windows.Forms обрабатывать символ не надо
			e.Handled = True
		End If
	End Sub

#End Region

End Class
End Namespace
