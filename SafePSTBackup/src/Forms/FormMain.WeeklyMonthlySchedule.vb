' Works out the weekly and monthly backup schedule: for each check it decides whether a backup is
' due now, when the next one falls, and how long the timer should wait. Both schedulers give
' precedence to a recorded last scheduled run, then to a pending one-off scheduled time, and
' otherwise pick a first-run default. Once either of the first two is acted on, the stored
' scheduled time is cleared through ModuleMains.ResetScheduledTime. The remaining helpers test
' week and month windows, map the Days flags to weekdays and find the nearest backup day. The file
' also counts failures, writes sync statistics to the server log and stores progress reported by
' the main synchronizer.
Imports System.Globalization
Imports System.ServiceProcess
Imports AuthorizationManager
Imports CustomMessageBox
Imports JaldaRel.BrowseForFolderImproved
Imports JaldaRel.CustomUI
Imports JaldaRel.CustomUI.Constants
Imports JaldaRel.Events
Imports JaldaRel.FileSystem
Imports JaldaRel.Helpers
Imports JaldaRel.Log
Imports JaldaRel.Network
Imports JaldaRel.Network.User
Imports JaldaRel.OutlookFilters
Imports JaldaRel.Settings
Imports JaldaRel.StoreProvider
Imports JaldaRel.Users.AuthorizationManager
Imports JaldaRel.Utils.SystemMonitor
Imports Redemption
Imports SafePSTBackup.Forms.FormFileManager
Imports SafePSTBackup.Properties
Imports SafePSTBackup.Resources
Imports SafePSTBackup.Synchronization.FTMainSync
Imports SafePSTBackup.Watchdog
Imports SafePSTMonitor.Common.SpbClient
Imports SafePSTMonitor.Common.SpbClient.Data.ClientWSCalls
Imports SafePSTMonitor.Common.SpbClient.Data.Enums
Imports JaldaRel.Helpers.Texts
Imports JaldaRel.Stats
Imports System.ComponentModel
Imports JaldaRel.OutlookFilters.FilterDefinitions
Imports System.IO.Path

Namespace Forms
    Partial Public Class FormMain
        Inherits Form

        Private t As Integer

        ''' <summary>
        ''' Returns True only when the current minute matches the backup time on a due day. It
        ''' always sets nextBackupTime and timerInterval, where timerInterval is a raw count of
        ''' seconds until nextBackupTime, unlike the monthly scheduler, which returns milliseconds.
        ''' A last run with a year above 2000 counts as a real previous run. Otherwise a
        ''' non-MinValue nextScheduledBackupTime is used as a one-off time, and failing both, the
        ''' next backup day from now is chosen.
        ''' </summary>
        Private Function ReadyRunBackupWeekly(profileName As String, historyBackup As Boolean,
                                              ByRef nextScheduledBackupTime As DateTime,
                                              lastScheduledSyncStart As DateTime, every As Integer,
                                              backupDays As Days, dateNow As DateTime,
                                              backupTimeOfDay As DateTime, ByRef timerInterval As Long,
                                              ByRef nextBackupTime As DateTime) As Boolean
            Dim ready As Boolean
            ' The copy keeps the pending time available after the ByRef argument is cleared in the
            ' branches below.
            Dim scheduledTime As New DateTime(nextScheduledBackupTime.Ticks)
            Dim formatInfo As New DateTimeFormatInfo()

            If lastScheduledSyncStart.Year > 2000 Then
                ' A real last run takes priority, so any pending one-off time is discarded both in
                ' storage and in the caller's variable.
                ModuleMains.ResetScheduledTime(profileName, historyBackup)
                nextScheduledBackupTime = DateTime.MinValue
                If ThisIsBackupWeek(dateNow, lastScheduledSyncStart, every) Then
                    ' The second test keeps a run that started in this same minute from firing
                    ' again on the next timer tick.
                    If TimesEqualIgnoreSecs(dateNow, backupTimeOfDay, False) And Not TimesEqualIgnoreSecs(dateNow, lastScheduledSyncStart, True) Then
                        If IsBackupDay(dateNow, backupDays) Then
                            ' The next time is searched from tomorrow, so today's slot, which is
                            ' running now, is not returned again.
                            nextBackupTime = GetClosestBackupDay(backupDays, dateNow.AddDays(1), backupTimeOfDay, every, False)
                            timerInterval = DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime)
                            ready = True
                        Else
                            ' The time matches but today is not a flagged day, so the search
                            ' starts from today and finds the first flagged day later this week or
                            ' in the week every weeks ahead.
                            nextBackupTime = GetClosestBackupDay(backupDays, dateNow, backupTimeOfDay, every, False)
                            timerInterval = DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime)
                            ready = False
                        End If
                    ElseIf IsBackupDay(dateNow, backupDays) And dateNow.TimeOfDay < backupTimeOfDay.TimeOfDay Then
                        ' Joining the short date and short time strings and parsing them back with
                        ' every current-culture pattern drops the seconds. For example, now
                        ' 10:15:42 on a backup day with backupTimeOfDay 18:30 gives today at
                        ' 18:30:00.
                        nextBackupTime = DateTime.ParseExact(dateNow.ToShortDateString() & " " & backupTimeOfDay.ToShortTimeString(),
                            DateTimeFormatInfo.CurrentInfo.GetAllDateTimePatterns(), Nothing, DateTimeStyles.None)
                        timerInterval = DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime)
                        ready = False
                    Else
                        nextBackupTime = GetClosestBackupDay(backupDays, dateNow.AddDays(1), backupTimeOfDay, every, False)
                        timerInterval = DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime)
                        ready = False
                    End If
                ElseIf DateDiff(DateInterval.Day, lastScheduledSyncStart, dateNow) > every * 7 Then
                    nextBackupTime = GetClosestBackupDay(backupDays, dateNow.AddDays(1), backupTimeOfDay, every, False)
                    timerInterval = DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime)
                    ready = False
                Else
                    ' With skipThisWeek True the search jumps every*7 days past the last run. For
                    ' example, a last run on Tuesday the 3rd with every=1 and Tuesday|Thursday
                    ' flagged gives Tuesday the 10th.
                    nextBackupTime = GetClosestBackupDay(backupDays, lastScheduledSyncStart, backupTimeOfDay, every, True)
                    timerInterval = DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime)
                    ready = False
                End If
            ElseIf DateTime.Compare(scheduledTime, DateTime.MinValue) <> 0 Then
                Dim scheduled As DateTime = scheduledTime
                ' This handles a pending time dated today or already past, for example one from an
                ' earlier day that was missed. A time on a later day falls to the Else branch and
                ' is kept as it is.
                If Math.Abs((dateNow.Date - scheduled.Date).Days) = 0 Or DateTime.Compare(scheduled, dateNow) < 0 Then
                    ModuleMains.ResetScheduledTime(profileName, historyBackup)
                    nextScheduledBackupTime = DateTime.MinValue
                    ' Matching only to the minute means the backup fires on any tick within that
                    ' minute.
                    If TimesEqualIgnoreSecs(dateNow, scheduled, False) Then
                        nextBackupTime = GetClosestBackupDay(backupDays, dateNow, backupTimeOfDay, every, False)
                        timerInterval = DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime)
                        ready = True
                    ElseIf dateNow.TimeOfDay < scheduled.TimeOfDay Then
                        ' A missed time from an earlier day still runs today if its time of day
                        ' has not yet passed.
                        nextBackupTime = DateTime.ParseExact(dateNow.ToShortDateString() & " " & scheduled.ToShortTimeString(),
                            DateTimeFormatInfo.CurrentInfo.GetAllDateTimePatterns(), Nothing, DateTimeStyles.None)
                        timerInterval = DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime)
                        ready = False
                    Else
                        nextBackupTime = GetClosestBackupDay(backupDays, dateNow.AddDays(1), backupTimeOfDay, every, False)
                        timerInterval = DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime)
                        ready = False
                    End If
                Else
                    ' A pending time on a later day is neither cleared nor recomputed, so it wins
                    ' over the weekly pattern until that day.
                    nextBackupTime = scheduled
                    timerInterval = DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime)
                    ready = False
                End If
            Else
                ' This is the first-run case: today counts only while the backup time is still
                ' ahead, otherwise the search starts tomorrow.
                If dateNow.TimeOfDay < backupTimeOfDay.TimeOfDay Then
                    nextBackupTime = GetClosestBackupDay(backupDays, dateNow, backupTimeOfDay, every, False)
                Else
                    nextBackupTime = GetClosestBackupDay(backupDays, dateNow.AddDays(1), backupTimeOfDay, every, False)
                End If
                timerInterval = DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime)
                ready = False
            End If
            Return ready
        End Function

        ''' <summary>
        ''' Works the same way as the weekly scheduler but on a day of the month. When monthDay
        ''' exceeds the month's length, the last day of that month is used instead. timerInterval
        ''' comes back in milliseconds from CalculateTimerIntervalBasedOnTimeLeft. Only the
        ''' first-run case writes a new value into nextScheduledBackupTime.
        ''' </summary>
        Private Function ReadyRunBackupMonthly(profileName As String, historyBackup As Boolean,
                                               ByRef nextScheduledBackupTime As DateTime,
                                               lastScheduledSyncStart As DateTime, dateNow As DateTime,
                                               monthDay As Integer, backupTimeOfDay As DateTime,
                                               ByRef timerInterval As Integer,
                                               ByRef nextBackupTime As DateTime) As Boolean
            Dim ready As Boolean
            ' The day count for the current month is used to clamp monthDay. For example, a
            ' monthDay of 31 in April means the 30th.
            Dim daysInMonth As Integer = DateTime.DaysInMonth(dateNow.Year, dateNow.Month)
            Dim scheduledTime As New DateTime(nextScheduledBackupTime.Ticks)
            Dim formatInfo As New DateTimeFormatInfo()

            If lastScheduledSyncStart.Year > 2000 Then
                ModuleMains.ResetScheduledTime(profileName, historyBackup)
                nextScheduledBackupTime = DateTime.MinValue
                ' In VB, And binds tighter than Or, so this reads as "day equals monthDay, or the
                ' month is too short and today is its last day".
                If dateNow.Day = monthDay Or daysInMonth < monthDay And dateNow.Day = daysInMonth Then
                    If TimesEqualIgnoreSecs(dateNow, backupTimeOfDay, False) And Not TimesEqualIgnoreSecs(dateNow, lastScheduledSyncStart, True) Then
                        ' AddMonths(1) keeps the day number and clamps it to the next month's
                        ' length. For example, 31 January becomes 28 or 29 February.
                        nextBackupTime = DateTime.ParseExact(dateNow.AddMonths(1).ToShortDateString() & " " & backupTimeOfDay.ToShortTimeString(),
                            DateTimeFormatInfo.CurrentInfo.GetAllDateTimePatterns(), Nothing, DateTimeStyles.None)
                        timerInterval = CalculateTimerIntervalBasedOnTimeLeft(DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime))
                        ready = True
                    ElseIf dateNow.TimeOfDay < backupTimeOfDay.TimeOfDay Then
                        nextBackupTime = DateTime.ParseExact(dateNow.ToShortDateString() & " " & backupTimeOfDay.ToShortTimeString(),
                            DateTimeFormatInfo.CurrentInfo.GetAllDateTimePatterns(), Nothing, DateTimeStyles.None)
                        timerInterval = CalculateTimerIntervalBasedOnTimeLeft(DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime))
                        ready = False
                    Else
                        nextBackupTime = DateTime.ParseExact(dateNow.AddMonths(1).ToShortDateString() & " " & backupTimeOfDay.ToShortTimeString(),
                            DateTimeFormatInfo.CurrentInfo.GetAllDateTimePatterns(), Nothing, DateTimeStyles.None)
                        timerInterval = CalculateTimerIntervalBasedOnTimeLeft(DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime))
                        ready = False
                    End If
                ElseIf AlreadyBackedUpThisMonth(lastScheduledSyncStart, dateNow) Then
                    Dim nextMonthDay As New DateTime(dateNow.AddMonths(1).Year, dateNow.AddMonths(1).Month,
                        Math.Min(monthDay, DateTime.DaysInMonth(dateNow.AddMonths(1).Year, dateNow.AddMonths(1).Month)))
                    nextBackupTime = DateTime.ParseExact(nextMonthDay.ToShortDateString() & " " & backupTimeOfDay.ToShortTimeString(),
                        DateTimeFormatInfo.CurrentInfo.GetAllDateTimePatterns(), Nothing, DateTimeStyles.None)
                    timerInterval = CalculateTimerIntervalBasedOnTimeLeft(DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime))
                    ready = False
                ElseIf MoreThanMonth(lastScheduledSyncStart, dateNow) Or dateNow.Day > monthDay Then
                    Dim nextMonthDay As New DateTime(dateNow.AddMonths(1).Year, dateNow.AddMonths(1).Month,
                        Math.Min(monthDay, DateTime.DaysInMonth(dateNow.AddMonths(1).Year, dateNow.AddMonths(1).Month)))
                    nextBackupTime = DateTime.ParseExact(nextMonthDay.ToShortDateString() & " " & backupTimeOfDay.ToShortTimeString(),
                        DateTimeFormatInfo.CurrentInfo.GetAllDateTimePatterns(), Nothing, DateTimeStyles.None)
                    timerInterval = CalculateTimerIntervalBasedOnTimeLeft(DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime))
                    ready = False
                ElseIf dateNow.Day < monthDay Then
                    Dim thisMonthDay As New DateTime(dateNow.Year, dateNow.Month, Math.Min(monthDay, daysInMonth))
                    nextBackupTime = DateTime.ParseExact(thisMonthDay.ToShortDateString() & " " & backupTimeOfDay.ToShortTimeString(),
                        DateTimeFormatInfo.CurrentInfo.GetAllDateTimePatterns(), Nothing, DateTimeStyles.None)
                    timerInterval = CalculateTimerIntervalBasedOnTimeLeft(DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime))
                    ready = False
                End If
            ElseIf DateTime.Compare(scheduledTime, DateTime.MinValue) <> 0 Then
                Dim scheduled As DateTime = scheduledTime
                ' This has the same rule as the weekly scheduler: a pending time dated today or in
                ' the past is consumed and cleared, while a later one is kept.
                If Math.Abs((dateNow.Date - scheduled.Date).Days) = 0 Or DateTime.Compare(scheduled, dateNow) < 0 Then
                    ModuleMains.ResetScheduledTime(profileName, historyBackup)
                    nextScheduledBackupTime = DateTime.MinValue
                    If TimesEqualIgnoreSecs(dateNow, scheduled, False) Then
                        nextBackupTime = DateTime.ParseExact(dateNow.AddMonths(1).ToShortDateString() & " " & backupTimeOfDay.ToShortTimeString(),
                            DateTimeFormatInfo.CurrentInfo.GetAllDateTimePatterns(), Nothing, DateTimeStyles.None)
                        timerInterval = CalculateTimerIntervalBasedOnTimeLeft(DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime))
                        ready = True
                    ElseIf dateNow.TimeOfDay < scheduled.TimeOfDay Then
                        nextBackupTime = DateTime.ParseExact(dateNow.ToShortDateString() & " " & scheduled.ToShortTimeString(),
                            DateTimeFormatInfo.CurrentInfo.GetAllDateTimePatterns(), Nothing, DateTimeStyles.None)
                        timerInterval = CalculateTimerIntervalBasedOnTimeLeft(DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime))
                        ready = False
                    Else
                        Dim nextMonthDay As New DateTime(dateNow.AddMonths(1).Year, dateNow.AddMonths(1).Month,
                            Math.Min(monthDay, DateTime.DaysInMonth(dateNow.AddMonths(1).Year, dateNow.AddMonths(1).Month)))
                        nextBackupTime = DateTime.ParseExact(nextMonthDay.ToShortDateString() & " " & backupTimeOfDay.ToShortTimeString(),
                            DateTimeFormatInfo.CurrentInfo.GetAllDateTimePatterns(), Nothing, DateTimeStyles.None)
                        timerInterval = CalculateTimerIntervalBasedOnTimeLeft(DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime))
                        ready = False
                    End If
                Else
                    nextBackupTime = scheduled
                    timerInterval = CalculateTimerIntervalBasedOnTimeLeft(DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime))
                    ready = False
                End If
            Else
                ' With no last run and no pending time, the first backup is set for the top of the
                ' next hour. For example, 14:37 gives 15:00 today, and 23:20 gives 00:00 the next
                ' day, because AddHours moves both the date and the hour.
                nextBackupTime = DateTime.Parse(dateNow.AddHours(1).ToShortDateString() & " " & dateNow.AddHours(1).Hour.ToString() & ":00:00")
                timerInterval = CalculateTimerIntervalBasedOnTimeLeft(DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime))
                ' This default is handed back through the ByRef argument, so the next call takes
                ' the pending-time branch rather than recomputing it.
                nextScheduledBackupTime = nextBackupTime
                ready = False
            End If
            Return ready
        End Function

        ''' <summary>
        ''' Tests whether lastBackup falls strictly inside dateNow's calendar month, from 00:00:00
        ''' on the first day to 23:59:59 on the last. A backup at exactly those two bounds, or
        ''' during the final second, does not count.
        ''' </summary>
        Private Function AlreadyBackedUpThisMonth(lastBackup As DateTime, dateNow As DateTime) As Boolean
            Dim firstDay As DateTime = dateNow.AddDays(-(dateNow.Day - 1))
            Dim lastDay As DateTime = dateNow.AddMonths(1)
            ' Stepping one month ahead and subtracting that date's day number lands on the last
            ' day of the current month. For example, 15 March becomes 15 April and then 31 March,
            ' and 31 January becomes 28 February and then 31 January.
            lastDay = lastDay.AddDays(-lastDay.Day)
            firstDay = DateTime.Parse(firstDay.ToShortDateString() & " 00:00:00")
            lastDay = DateTime.Parse(lastDay.ToShortDateString() & " 23:59:59")
            Return DateTime.Compare(lastBackup, firstDay) > 0 And DateTime.Compare(lastBackup, lastDay) < 0
        End Function

        ''' <summary>
        ''' Weeks run Sunday to Saturday, because DayOfWeek counts Sunday as 0. The result is True
        ''' when dateNow falls in the week of the last run or in the week everyWeeks*7 days later.
        ''' For example, a last run on Wednesday the 10th with everyWeeks=2 accepts Sunday 7th to
        ''' Saturday 13th and Sunday 21st to Saturday 27th.
        ''' </summary>
        Private Function ThisIsBackupWeek(dateNow As DateTime, lastScheduledSyncStart As DateTime, everyWeeks As Integer) As Boolean
            Dim weekStart As DateTime = DateAdd("d", -lastScheduledSyncStart.DayOfWeek, lastScheduledSyncStart)
            weekStart = weekStart.Date
            Dim weekEnd As DateTime = DateAdd("d", 6 - lastScheduledSyncStart.DayOfWeek, lastScheduledSyncStart)
            ' Adding one day and removing one tick makes the window end on the last tick of
            ' Saturday, so the whole of Saturday is inside the week.
            weekEnd = weekEnd.Date.AddDays(1).AddTicks(-1)

            If weekStart.CompareTo(dateNow) <= 0 And dateNow.CompareTo(weekEnd) <= 0 Then
                Return True
            Else
                weekStart = DateAdd("d", 0 - lastScheduledSyncStart.AddDays(everyWeeks * 7).DayOfWeek, lastScheduledSyncStart.AddDays(everyWeeks * 7)).Date
                weekEnd = DateAdd("d", 6 - lastScheduledSyncStart.AddDays(everyWeeks * 7).DayOfWeek, lastScheduledSyncStart.AddDays(everyWeeks * 7)).Date.AddDays(1).AddTicks(-1)
                If weekStart.CompareTo(dateNow) <= 0 And dateNow.CompareTo(weekEnd) <= 0 Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Function

        ''' <summary>
        ''' Decides whether more than a month separates the two dates. In the same year it needs
        ''' both a later month and a later day number, so 10 March to 11 April is True while 10
        ''' March to 10 April is False.
        ''' </summary>
        Private Function MoreThanMonth(startDate As DateTime, endDate As DateTime) As Boolean
            If startDate.Year = endDate.Year Then
                Return startDate.Day < endDate.Day And endDate.Month > startDate.Month
            ElseIf endDate.Year - startDate.Year >= 1 Then
                ' DateDiff with DateInterval.Month counts calendar month boundaries crossed. For
                ' example, 31 December to 1 January counts as 1.
                If startDate.Day < endDate.Day And DateDiff(DateInterval.Month, startDate, endDate) = 1 Then
                    Return True
                ElseIf DateDiff(DateInterval.Month, startDate, endDate) > 1 Then
                    Return True
                ElseIf endDate.Year > startDate.Year Then
                    Return DateDiff(DateInterval.Month, startDate, endDate) > 1
                Else
                    Return True
                End If
            Else
                Return endDate.Month - startDate.Month > 1
            End If
        End Function

        ''' <summary>
        ''' Returns the first flagged weekday at the given TimeOfDay. It first searches from today
        ''' through Saturday of the same week, unless skipThisWeek is set. It then searches the
        ''' whole Sunday-to-Saturday week that contains today plus everyWeeks*7 days, so the weeks
        ''' in between are skipped. With no flags set, it falls back to today at TimeOfDay.
        ''' </summary>
        Private Function GetClosestBackupDay(backupDays As Days, today As DateTime, TimeOfDay As DateTime, everyWeeks As Integer,
                                             Optional skipThisWeek As Boolean = False) As DateTime
            Dim formatInfo As New DateTimeFormatInfo()

            If Not skipThisWeek Then
                ' The upper bound is the number of days left until Saturday. Today is included
                ' even if its time has passed, which is why callers pass tomorrow when today must
                ' be excluded.
                For dayIndex As Integer = 0 To (DateAdd("d", 6 - today.DayOfWeek, today) - today).Days
                    If IsBackupDay(today.AddDays(dayIndex), backupDays) Then
                        Return DateTime.ParseExact(today.AddDays(dayIndex).ToShortDateString() & " " & TimeOfDay.ToShortTimeString(),
                            DateTimeFormatInfo.CurrentInfo.GetAllDateTimePatterns(), Nothing, DateTimeStyles.None)
                    End If
                Next
            End If

            ' For example, on a Thursday with only Monday flagged and everyWeeks=2, the first loop
            ' finds nothing. This week then starts on the Sunday two weeks ahead and its Monday is
            ' returned.
            Dim weekStart As DateTime = DateAdd("d", 0 - today.AddDays(7 * everyWeeks).DayOfWeek, today.AddDays(7 * everyWeeks))
            For dayIndex As Integer = 0 To (DateAdd("d", 6 - today.AddDays(7 * everyWeeks).DayOfWeek, today.AddDays(7 * everyWeeks)) - weekStart).Days
                If IsBackupDay(weekStart.AddDays(dayIndex), backupDays) Then
                    Return DateTime.ParseExact(weekStart.AddDays(dayIndex).ToShortDateString() & " " & TimeOfDay.ToShortTimeString(),
                        DateTimeFormatInfo.CurrentInfo.GetAllDateTimePatterns(), Nothing, DateTimeStyles.None)
                End If
            Next

            Return DateTime.ParseExact(today.ToShortDateString() & " " & TimeOfDay.ToShortTimeString(),
                DateTimeFormatInfo.CurrentInfo.GetAllDateTimePatterns(), Nothing, DateTimeStyles.None)
        End Function

        ''' <summary>
        ''' Each weekday is tested against its own Days flag by name, so the method does not depend
        ''' on the numeric values of Days matching those of DayOfWeek.
        ''' </summary>
        Private Function IsBackupDay(timeOfWeek As DateTime, backupDays As Days) As Boolean
            If timeOfWeek.DayOfWeek = DayOfWeek.Friday And (backupDays And Days.Friday) = Days.Friday Then
                Return True
            ElseIf timeOfWeek.DayOfWeek = DayOfWeek.Monday And (backupDays And Days.Monday) = Days.Monday Then
                Return True
            ElseIf timeOfWeek.DayOfWeek = DayOfWeek.Saturday And (backupDays And Days.Saturday) = Days.Saturday Then
                Return True
            ElseIf timeOfWeek.DayOfWeek = DayOfWeek.Sunday And (backupDays And Days.Sunday) = Days.Sunday Then
                Return True
            ElseIf timeOfWeek.DayOfWeek = DayOfWeek.Thursday And (backupDays And Days.Thursday) = Days.Thursday Then
                Return True
            ElseIf timeOfWeek.DayOfWeek = DayOfWeek.Tuesday And (backupDays And Days.Tuesday) = Days.Tuesday Then
                Return True
            ElseIf timeOfWeek.DayOfWeek = DayOfWeek.Wednesday And (backupDays And Days.Wednesday) = Days.Wednesday Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Turns the seconds left into a polling interval in milliseconds of about a tenth of the
        ''' remaining time, kept between 5 seconds and 1 hour.
        ''' </summary>
        Private Function CalculateTimerIntervalBasedOnTimeLeft(secondsInterval As Long) As Integer
            ' Integer division truncates, so less than a minute left, or a time already passed
            ' that gives a negative value, ends in the 5-second interval.
            Dim minutesLeft As Long = secondsInterval \ 60
            If minutesLeft = 0 Then
                Return 5000
            Else
                ' The base is 12 seconds per minute left and the offset is 6, so the difference is
                ' 6 seconds per minute. For example, 100 minutes left gives 1200 - 600 = 600
                ' seconds, or 600000 ms. The 1-hour cap applies from 600 minutes upward.
                Dim baseSeconds As Long = CLng(60 * minutesLeft / 5)
                Dim offsetSeconds As Long = CLng(3600 * minutesLeft / 600)
                If baseSeconds - offsetSeconds < 5 Then
                    Return 5000
                ElseIf baseSeconds - offsetSeconds > 3600 Then
                    Return 3600000
                Else
                    Return CInt((baseSeconds - offsetSeconds) * 1000)
                End If
            End If
        End Function

        ''' <summary>
        ''' Increments the caller's counter in place until a positive FailuresLimit is reached. A
        ''' limit of zero or below leaves the counter without an upper bound.
        ''' </summary>
        Public Sub IncreaseErrorCounter(ByRef errorCounter As Integer, errorText As String,
                                        profileName As String)
            Try
                Dim failuresLimit As Integer = BackupSettings.Default.FailuresLimit
                If failuresLimit > 0 And errorCounter >= failuresLimit Then Return
                errorCounter = errorCounter + 1
            Catch ex As Exception
                FTLog.Error(ex)
            End Try
        End Sub

        Private Shared Sub ResetErrorCounter(ByRef counter As Integer)
            counter = 0
        End Sub

        ''' <summary>
        ''' Writes one statistics line for a finished sync to the server log, under the profile name
        ''' when settings is an FTProfile and with an empty name otherwise, followed by a blank
        ''' line.
        ''' </summary>
        Private Sub FlushSyncInformation(ByRef syncErrors As FTSyncErrors, ByRef settings As IFTSettings)
            Try
                Dim failuresLimit As Integer = settings.Default.FailuresLimit
                Dim startOfLog As String
                With syncErrors
                    ' The resource text holds a literal "\t" that is turned into a real tab. Its
                    ' six placeholders take the counts in this order: Succeed, Failed, NewFiles,
                    ' DeletedFiles, SkippedFiles, Errors.
                    startOfLog = String.Format(Errors.Stats1.Replace("\t", vbTab), .Succeed, .Failed, .NewFiles,
                        .DeletedFiles, .SkippedFiles, .Errors)
                End With

                If TypeOf settings Is FTProfile Then
                    FTLog.ServerInformation(startOfLog, settings.DestinationPath, CType(settings, FTProfile).Name,
                        settings.TruncateLogsWhenExceed, settings.TruncateLogsTo)
                Else
                    FTLog.ServerInformation(startOfLog, settings.DestinationPath, String.Empty,
                        settings.TruncateLogsWhenExceed, settings.TruncateLogsTo)
                End If
                FTLog.EmptyLine()
            Catch ex As Exception
                ' A logging failure counts as an error on the shared counter, which is saved
                ' straight away so the count survives a restart.
                FTLog.Error(ex)
                If TypeOf settings Is FTProfile Then
                    IncreaseErrorCounter(FTErrorCounter.Default.ErrorCount, ex.Message, CType(settings, FTProfile).Name)
                Else
                    IncreaseErrorCounter(FTErrorCounter.Default.ErrorCount, ex.Message, String.Empty)
                End If
                FTErrorCounter.Default.Save()
            End Try
        End Sub

#Region "ProgressBar"

        ''' <summary>
        ''' The synchronizer's UserState has to be an FTSyncStatus, because CType throws for any
        ''' other reference type.
        ''' </summary>
        Private Sub MainSynchronizerProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles _mainSynchronizer.ProgressChanged
            SyncStatus = CType(e.UserState, FTSyncStatus)
        End Sub

#End Region

    End Class
End Namespace
