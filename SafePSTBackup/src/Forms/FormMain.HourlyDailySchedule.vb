' Decides, for one backup profile's schedule, whether a backup should start now and when the next
' one falls, and gives a timer interval to wait until then. GetNextBackupTime picks a path by
' schedule type: ReadyRunBackupHourly, ReadyRunBackupDaily or the weekly check once per selected
' time slot, or the monthly check. For daily and weekly schedules it then keeps the earliest slot
' candidate. When no slot fires and missed backups are allowed, MissedBackup compares the last
' scheduled start with the latest slot time before now, using GetLatestBeforeThisDateTime and
' DaysToPreviousBackupDay. The hourly and daily checks call ResetScheduledTime in most branches
' and clear the caller's saved nextScheduledBackupTime through ByRef, so a saved time is normally
' used only once.
Option Strict On
Imports JaldaRel.CustomUI
Imports JaldaRel.Log
Imports SafePSTMonitor.Common.SpbClient.Data.Enums
Imports SafePSTMonitor.Common.SpbClient.Data
Imports Microsoft.Win32
Imports JaldaRel.Helpers
Imports JaldaRel.Settings
Imports System.Globalization
Imports System.Threading
Imports System.Xml.Serialization

Namespace Forms
Partial Public Class FormMain
    Inherits Form


#Region " Fields "

#End Region

#Region " Backup time method "

    ''' <summary>
    ''' Returns True when a backup should start now and writes the next run time and timer interval
    ''' through ByRef. An hourly schedule with isHistory set matches no branch. That case, an
    ''' unmatched type, or a caught exception falls through and returns False, leaving the outputs
    ''' as any callee last set them.
    ''' </summary>
    Private Function GetNextBackupTime(ByVal profileName As String, ByVal scheduling As Scheduling, ByVal lastScheduledSyncStart As DateTime, ByRef nextScheduledBackupTime As DateTime, ByVal tmpDate As DateTime, ByRef nextBackupTime As DateTime, ByRef syncTimerInterval As Integer, Optional ByVal isHistory As Boolean = False) As Boolean
        Try
            Dim checkForMissed As Boolean = True
            ' AttemptBackupWhenMissed is nullable, so only an explicit False turns the missed
            ' check off; Nothing keeps it on.
            If scheduling.AttemptBackupWhenMissed IsNot Nothing AndAlso Not scheduling.AttemptBackupWhenMissed Then checkForMissed = False

            If scheduling.Type = ScheduleType.Hourly And Not isHistory Then
                ' This is only an initial value, because ReadyRunBackupHourly assigns
                ' nextBackupTime on every path.
                Dim lowTime = New DateTime(2050, 1, 1)
                Dim secondsLeftToNextSync As Long
                ' we need to know next backup's scheduled time even if it's not going to run
                If (ReadyRunBackupHourly(profileName, nextScheduledBackupTime, lastScheduledSyncStart, scheduling.Every.Value, lowTime, secondsLeftToSync:=secondsLeftToNextSync)) Then
                    ' Both outcomes produce the same next time and interval; only the return value
                    ' says whether to run now.
                    nextBackupTime = lowTime
                    syncTimerInterval = CalculateTimerIntervalBasedOnTimeLeft(secondsLeftToNextSync)
                    Return True
                Else
                    nextBackupTime = lowTime
                    syncTimerInterval = CalculateTimerIntervalBasedOnTimeLeft(secondsLeftToNextSync)
                    Return False
                End If
            ElseIf scheduling.Type = ScheduleType.Daily Then
                ' Slots that are not selected keep this far-future placeholder, so they never win
                ' the earliest-time comparison below, and MissedBackup discards them by their
                ' year.
                Dim time1ScheduledBackupTime = New DateTime(2050, 1, 1)
                Dim time2ScheduledBackupTime = New DateTime(2050, 1, 1)
                Dim time3ScheduledBackupTime = New DateTime(2050, 1, 1)
                Dim syncPerformed As Boolean = False
                Dim timer1Interval As Long
                Dim timer2Interval As Long
                Dim timer3Interval As Long

                ' Each of the three slots is checked on its own, with its own default time string
                ' passed to GetTime. When several slots fire, the last one written wins here, but
                ' the selection below overwrites these outputs anyway.
                If scheduling.Times.Count > 0 AndAlso scheduling.Times(0).Selected Then
                    If ReadyRunBackupDaily(profileName, isHistory, nextScheduledBackupTime, lastScheduledSyncStart, every:=scheduling.Every.Value, dateNow:=tmpDate, backupTimeOfDay:=scheduling.Times(0).GetTime("08:30:00"), timerInterval:=timer1Interval, nextBackupTime:=time1ScheduledBackupTime) Then
                        nextBackupTime = time1ScheduledBackupTime
                        syncTimerInterval = CalculateTimerIntervalBasedOnTimeLeft(timer1Interval)
                        syncPerformed = True
                    End If
                End If
                If scheduling.Times.Count > 1 AndAlso scheduling.Times(1).Selected Then
                    If ReadyRunBackupDaily(profileName, isHistory, nextScheduledBackupTime, lastScheduledSyncStart, every:=scheduling.Every.Value, dateNow:=tmpDate, backupTimeOfDay:=scheduling.Times(1).GetTime("13:00:00"), timerInterval:=timer2Interval, nextBackupTime:=time2ScheduledBackupTime) Then
                        nextBackupTime = time2ScheduledBackupTime
                        syncTimerInterval = CalculateTimerIntervalBasedOnTimeLeft(timer2Interval)
                        syncPerformed = True
                    End If
                End If
                If scheduling.Times.Count > 2 AndAlso scheduling.Times(2).Selected Then
                    If ReadyRunBackupDaily(profileName, isHistory, nextScheduledBackupTime, lastScheduledSyncStart, every:=scheduling.Every.Value, dateNow:=tmpDate, backupTimeOfDay:=scheduling.Times(2).GetTime("17:00:00"), timerInterval:=timer3Interval, nextBackupTime:=time3ScheduledBackupTime) Then
                        nextBackupTime = time3ScheduledBackupTime
                        syncTimerInterval = CalculateTimerIntervalBasedOnTimeLeft(timer3Interval)
                        syncPerformed = True
                    End If
                End If

                ' The missed-backup check runs only when no slot fired in this pass, and it can
                ' only turn the result to True.
                If (checkForMissed And Not syncPerformed) Then
                    If MissedBackup(scheduling, time1ScheduledBackupTime, time2ScheduledBackupTime, time3ScheduledBackupTime, lastScheduledSyncStart, tmpDate) Then
                        syncPerformed = True
                    End If
                End If

                ' Picks the earliest candidate that is still after tmpDate; on ties the lower slot
                ' wins. Example: slot 1 is 08:30 tomorrow, slot 2 is 13:00 today, slot 3 is the
                ' placeholder, and it is now 10:00. Slot 2 is earliest and in the future, so it is
                ' chosen.
                If (time1ScheduledBackupTime <= time2ScheduledBackupTime And
                    time1ScheduledBackupTime <= time3ScheduledBackupTime And
                    time1ScheduledBackupTime > tmpDate) Then

                    nextBackupTime = time1ScheduledBackupTime
                    syncTimerInterval = CalculateTimerIntervalBasedOnTimeLeft(timer1Interval)
                    Return syncPerformed
                ElseIf (time2ScheduledBackupTime <= time1ScheduledBackupTime And
                        time2ScheduledBackupTime <= time3ScheduledBackupTime And
                         time2ScheduledBackupTime > tmpDate) Then

                    nextBackupTime = time2ScheduledBackupTime
                    syncTimerInterval = CalculateTimerIntervalBasedOnTimeLeft(timer2Interval)
                    Return syncPerformed
                ElseIf (time3ScheduledBackupTime <= time1ScheduledBackupTime And
                         time3ScheduledBackupTime <= time2ScheduledBackupTime And
                         time3ScheduledBackupTime > tmpDate) Then

                    nextBackupTime = time3ScheduledBackupTime
                    syncTimerInterval = CalculateTimerIntervalBasedOnTimeLeft(timer3Interval)
                    Return syncPerformed
                Else
                    ' Reached when the earliest candidate is not after tmpDate, or when no slot
                    ' was selected. Slot 1 is then used, even if it is only the placeholder.
                    nextBackupTime = time1ScheduledBackupTime
                    syncTimerInterval = CalculateTimerIntervalBasedOnTimeLeft(timer1Interval)
                    Return syncPerformed
                End If

            ElseIf scheduling.Type = ScheduleType.Weekly Then
                ' Same placeholder scheme as the daily branch, so unselected slots lose the
                ' comparison and are dropped by MissedBackup.
                Dim time1ScheduledBackupTime = New DateTime(2050, 1, 1)
                Dim time2ScheduledBackupTime = New DateTime(2050, 1, 1)
                Dim time3ScheduledBackupTime = New DateTime(2050, 1, 1)
                Dim syncPerformed As Boolean = False
                Dim timer1Interval As Long
                Dim timer2Interval As Long
                Dim timer3Interval As Long

                If scheduling.Times.Count > 0 AndAlso scheduling.Times(0).Selected Then
                    ' Unlike the daily branch, a firing slot does not write nextBackupTime here;
                    ' the comparison below alone sets the outputs.
                    If ReadyRunBackupWeekly(profileName, isHistory, nextScheduledBackupTime, lastScheduledSyncStart, scheduling.Every.Value, scheduling.GetDays, tmpDate, scheduling.Times(0).GetTime("08:30:00"), timer1Interval, time1ScheduledBackupTime) Then
                        syncPerformed = True
                    End If
                End If
                If scheduling.Times.Count > 1 AndAlso scheduling.Times(1).Selected Then
                    If ReadyRunBackupWeekly(profileName, isHistory, nextScheduledBackupTime, lastScheduledSyncStart, scheduling.Every.Value, scheduling.GetDays, tmpDate, scheduling.Times(1).GetTime("13:00:00"), timer2Interval, time2ScheduledBackupTime) Then
                        syncPerformed = True
                    End If
                End If
                If scheduling.Times.Count > 2 AndAlso scheduling.Times(2).Selected Then
                    If ReadyRunBackupWeekly(profileName, isHistory, nextScheduledBackupTime, lastScheduledSyncStart, scheduling.Every.Value, scheduling.GetDays, tmpDate, scheduling.Times(2).GetTime("17:00:00"), timer3Interval, time3ScheduledBackupTime) Then
                        syncPerformed = True
                    End If
                End If

                If (checkForMissed And Not syncPerformed) Then
                    If MissedBackup(scheduling, time1ScheduledBackupTime, time2ScheduledBackupTime, time3ScheduledBackupTime, lastScheduledSyncStart, tmpDate) Then
                        syncPerformed = True
                    End If
                End If


                ' Unlike the daily branch, the earliest weekly candidate is taken without
                ' requiring it to be after tmpDate.
                If time1ScheduledBackupTime <= time2ScheduledBackupTime And
                    time1ScheduledBackupTime <= time3ScheduledBackupTime Then

                    nextBackupTime = time1ScheduledBackupTime
                    syncTimerInterval = CalculateTimerIntervalBasedOnTimeLeft(timer1Interval)
                    Return syncPerformed
                ElseIf time2ScheduledBackupTime <= time1ScheduledBackupTime And
                        time2ScheduledBackupTime <= time3ScheduledBackupTime Then

                    nextBackupTime = time2ScheduledBackupTime
                    syncTimerInterval = CalculateTimerIntervalBasedOnTimeLeft(timer2Interval)
                    Return syncPerformed
                ElseIf time3ScheduledBackupTime <= time1ScheduledBackupTime And
                         time3ScheduledBackupTime <= time2ScheduledBackupTime Then

                    nextBackupTime = time3ScheduledBackupTime
                    syncTimerInterval = CalculateTimerIntervalBasedOnTimeLeft(timer3Interval)
                    Return syncPerformed
                Else
                    nextBackupTime = time1ScheduledBackupTime
                    syncTimerInterval = CalculateTimerIntervalBasedOnTimeLeft(timer1Interval)
                    Return syncPerformed
                End If

            ElseIf scheduling.Type = ScheduleType.Monthly Then

                ' The monthly check writes syncTimerInterval and nextBackupTime directly, and its
                ' True result is returned at once.
                If ReadyRunBackupMonthly(profileName, isHistory, nextScheduledBackupTime, lastScheduledSyncStart, tmpDate, scheduling.GetMonthDay, scheduling.GetMonthlyTime("16:00:00"), syncTimerInterval, nextBackupTime) Then
                    Return True
                End If

                If checkForMissed Then
                    ' A run counts as missed when the last scheduled start is before the same time
                    ' one month earlier. Example: next run on day 15 of next month at 16:00 gives
                    ' day 15 of this month at 16:00; a last start before that returns True.
                    Dim tmpLastMonthTime = nextBackupTime.AddMonths(-1)
                    If lastScheduledSyncStart < tmpLastMonthTime Then
                        Return True
                    End If
                End If

                Return False
            End If
        Catch ex As Exception
            ' After logging, control falls out of the Try and the function returns False.
            FTLog.Error(String.Format(Texts.Errors.CouldNotSchedule, ex.ToString), ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the latest time strictly earlier than thisDateTime, or DateTime.MinValue when the
    ''' list is empty or no time qualifies. Example: 08:30, 13:00 and 17:00 today with thisDateTime
    ''' at 14:00 gives 13:00.
    ''' </summary>
    Private Function GetLatestBeforeThisDateTime(ByVal thisDateTime As DateTime,
            ByVal aTimes As List(Of DateTime)) As DateTime
        Dim recentTimes As New List(Of DateTime)
        For Each var In aTimes
            If var < thisDateTime Then
                recentTimes.Add(var)
            End If
        Next
        If recentTimes.Count > 0 Then
            Dim lastTime As DateTime = recentTimes.Item(0)
            For Each var In recentTimes
                If (lastTime < var) Then
                    lastTime = var
                End If
            Next
            Return lastTime
        Else
            Return DateTime.MinValue
        End If
    End Function

    ''' <summary>
    ''' Counts the days from thisDate back to the previous day that IsBackupDay accepts for
    ''' scheduling.GetDays. Weeks start on Sunday because DayOfWeek numbers Sunday as 0.
    ''' </summary>
    Private Function DaysToPreviousBackupDay(ByVal scheduling As Scheduling,
                    ByVal thisDate As DateTime) As Integer
        Dim firstDayOfWeek As DateTime = DateAdd("d",
            -CInt(thisDate.DayOfWeek), thisDate)
        Dim tmpDays As Integer = (thisDate - firstDayOfWeek).Days
        ' First scans the earlier days of the same week. Example: a Wednesday gives tmpDays 3, so
        ' Tuesday, Monday and Sunday are tried, in that order.
        For i = 1 To tmpDays
            If IsBackupDay(thisDate.AddDays(-i), scheduling.GetDays) = True Then
                Return i
            End If
        Next
        ' With no match this week, moves back Every weeks and scans that week from its Saturday
        ' down to thisDate's weekday.
        thisDate = thisDate.AddDays(-7 * scheduling.Every.Value)
        firstDayOfWeek = DateAdd("d", -CInt(thisDate.DayOfWeek), thisDate)
        Dim lastDayOfWeek As DateTime = DateAdd("d", (6 - thisDate.DayOfWeek), thisDate)
        Dim tmpDays2 As Integer = (lastDayOfWeek - thisDate).Days
        For i = 0 To tmpDays2
            If IsBackupDay(lastDayOfWeek.AddDays(-i), scheduling.GetDays) = True Then
                ' Converts the position back into a distance from the original date. Example:
                ' Wednesday with Every 1, matching that earlier Saturday at i 0, gives -3 + 0 + 7
                ' = 4 days back.
                Return -(lastDayOfWeek - thisDate).Days + i + 7 * scheduling.Every.Value
            End If
        Next
        ' No backup day was found in either range.
        Return -1
    End Function

    ''' <summary>
    ''' Returns True when the most recent slot time before thisDateTime is later than the last
    ''' scheduled start, meaning a run was missed while nothing ran.
    ''' </summary>
    Private Function MissedBackup(ByVal scheduling As Scheduling,
                                    ByVal nextBackupTime1 As DateTime,
                                    ByVal nextBackupTime2 As DateTime,
                                    ByVal nextBackupTime3 As DateTime,
                                    ByVal lastScheduledSyncStart As DateTime,
                                    ByVal thisDateTime As DateTime) As Boolean
        Dim nextBackupTimes As New List(Of DateTime) From {nextBackupTime1,
            nextBackupTime2,
            nextBackupTime3}
        ' Drops the far-future placeholders for unselected slots, recognised by their year; with
        ' none left there is nothing to miss.
        nextBackupTimes.RemoveAll(Function(x) x.Year = 2050)
        If nextBackupTimes.Count = 0 Then Return False
        Dim lastTime As DateTime = _
            GetLatestBeforeThisDateTime(thisDateTime, nextBackupTimes)
        ' All candidates lie in the future, so each is projected back one period. Daily goes back
        ' Every days; weekly goes back to the previous backup day. Other schedule types leave the
        ' list empty, and the result stays MinValue.
        If lastTime = DateTime.MinValue Then
            Dim previousNextBackupTimes As New List(Of DateTime)
            If scheduling.Type = ScheduleType.Daily Then
                For Each var In nextBackupTimes
                    ' Example with Every 1: candidates 08:30 and 13:00 tomorrow at 10:00 today
                    ' become 08:30 and 13:00 today, and 08:30 today is then the latest time before
                    ' now.
                    previousNextBackupTimes.Add(var.AddDays(-scheduling.Every.Value))
                Next
            ElseIf scheduling.Type = ScheduleType.Weekly Then
                For Each var In nextBackupTimes
                    Dim tmpInt As Integer = DaysToPreviousBackupDay(scheduling, var)
                    previousNextBackupTimes.Add(var.AddDays(-tmpInt))
                Next
            End If
            lastTime = GetLatestBeforeThisDateTime(thisDateTime, previousNextBackupTimes)
        End If
        If lastTime <> DateTime.MinValue Then
            If lastScheduledSyncStart < lastTime Then
                'this is a missed backup, do the backup now
                Return True
            Else
                'this is not a missed backup, wait for the normal timer
                Return False
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Compares only the hour and minute, so 13:00:05 equals 13:00:59 but not 13:01:00. With
    ''' useDates the calendar dates must match as well.
    ''' </summary>
    Private Function TimesEqualIgnoreSecs(ByVal t1 As DateTime,
            ByVal t2 As DateTime, Optional ByVal useDates As Boolean = False) As Boolean
        If useDates = True And t1.Date.Equals(t2.Date) = False Then
            Return False
        End If
        If t1.Hour = t2.Hour And t1.Minute = t2.Minute Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Hourly check, with two regimes: intervals under 60 minutes count from the last start or the
    ''' saved time, and longer ones also force a run on a new day. Returns True to run now and sets
    ''' the next time and seconds left.
    ''' </summary>
    Private Function ReadyRunBackupHourly(ByVal profileName As String, ByRef nextScheduledBackupTime As DateTime, _
        ByVal lastScheduledSyncStart As DateTime, ByVal minutesInterval As Integer, _
        ByRef nextBackupTime As DateTime, _
        ByRef secondsLeftToSync As Long) As Boolean

        Dim hrInterval As Boolean
        If minutesInterval >= 60 Then hrInterval = True
        ' Copies the incoming saved time before the branches below clear the caller's value
        ' through ByRef.
        Dim savedNextScheduledBackupTime As DateTime = _
         New DateTime(nextScheduledBackupTime.Ticks)

        'use original logic
        If Not hrInterval Then
            ' When a previous scheduled start is recorded (its year passes this check), the saved
            ' schedule is discarded and the interval counts from that start.
            If lastScheduledSyncStart.Year > 2000 Then
                'clear current schedule, use current sync start + interval
                ResetScheduledTime(profileName, False)
                nextScheduledBackupTime = DateTime.MinValue
                ' Example with interval 30 and last start 09:00. At 09:40, 09:00 is not after
                ' 09:10, so the backup runs now and the next is 10:10. At 09:20 the next is 09:30
                ' with 600 seconds left.
                If lastScheduledSyncStart <= DateTime.Now.AddMinutes(-minutesInterval) Then
                    'current scheduled time passed.  Backup now.
                    nextBackupTime = DateTime.Now.AddMinutes(minutesInterval)
                    secondsLeftToSync = DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime)
                    Return True
                Else
                    nextBackupTime = lastScheduledSyncStart.AddMinutes(minutesInterval)
                    secondsLeftToSync = DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime)
                    Return False
                End If
            ElseIf savedNextScheduledBackupTime <> DateTime.MinValue Then
                'recovering from minutes service restart...
                'next scheduled backup time is already known... use it
                Dim possibleNextBackupTime = savedNextScheduledBackupTime
                ' A saved time already in the past means the run was due, so it runs now and
                ' restarts the interval.
                If possibleNextBackupTime < DateTime.Now Then
                    ResetScheduledTime(profileName, False)
                    nextScheduledBackupTime = DateTime.MinValue
                    nextBackupTime = DateTime.Now.AddMinutes(minutesInterval)
                    ' Uses the full interval in seconds directly rather than measuring against the
                    ' clock again.
                    secondsLeftToSync = minutesInterval * 60
                    Return True
                Else
                    ResetScheduledTime(profileName, False)
                    nextScheduledBackupTime = DateTime.MinValue
                    nextBackupTime = possibleNextBackupTime
                    secondsLeftToSync = DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime)
                    Return False
                End If
            Else
                'this is the first scheduled backup.  
                'It should be now + minutes interval
                nextBackupTime = DateTime.Now.AddMinutes(minutesInterval)
                ' No last start and no saved time: the first run waits one interval and is not
                ' started now.
                secondsLeftToSync = DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime)
                Return False
            End If
        Else
            'use new hour logic to detect a backup started while the service 
            'was not running.

            Dim hrInt As Double = minutesInterval / 60

            ' Runs at once when the last start is on a different calendar day than today, a
            ' default last start included, but only if _autoStart is set. This path returns before
            ' ResetScheduledTime, so the saved time is kept.
            If lastScheduledSyncStart.DayOfYear <> DateTime.Now.DayOfYear OrElse
                lastScheduledSyncStart.Year <> DateTime.Now.Year Then
                If _autoStart Then
                    nextBackupTime = DateTime.Now.AddHours(hrInt)
                    secondsLeftToSync = DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime)
                    Return True
                End If
            End If


            If lastScheduledSyncStart.Year > 2000 Then
                'clear current schedule, use current sync start + interval
                ResetScheduledTime(profileName, False)
                nextScheduledBackupTime = DateTime.MinValue
                ' Example with interval 120 and last start 08:00. At 10:30, 08:00 is not after
                ' 08:30, so the backup runs now and the next is 12:30.
                If lastScheduledSyncStart <= DateTime.Now.AddHours(-hrInt) Then
                    'current scheduled time passed.  Backup now.
                    nextBackupTime = DateTime.Now.AddHours(hrInt)
                    secondsLeftToSync = minutesInterval * 60
                    Return True
                Else
                    nextBackupTime = lastScheduledSyncStart.AddHours(hrInt)
                    secondsLeftToSync = DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime)
                    Return False
                End If
            ElseIf savedNextScheduledBackupTime <> DateTime.MinValue Then
                'recovering from minutes service restart...
                'next scheduled backup time is already known... use it
                Dim possibleNextBackupTime = savedNextScheduledBackupTime
                ' Same handling of a saved time as for short intervals, but stepped in fractional
                ' hours, so 90 minutes gives 1.5 hours.
                If possibleNextBackupTime < DateTime.Now Then
                    ResetScheduledTime(profileName, False)
                    nextScheduledBackupTime = DateTime.MinValue
                    nextBackupTime = DateTime.Now.AddHours(hrInt)
                    secondsLeftToSync = minutesInterval * 60
                    Return True
                Else
                    ResetScheduledTime(profileName, False)
                    nextScheduledBackupTime = DateTime.MinValue
                    nextBackupTime = possibleNextBackupTime
                    secondsLeftToSync = DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime)
                    Return False
                End If
            Else
                'this is the first scheduled backup.  
                'It should be 1 hour from now
                Dim nextHourTime As DateTime = DateTime.Now.AddHours(1)
                ' The first run is placed on the next whole hour: 10:20 gives 11:00, and 23:20
                ' gives 00:00 of the next day because AddHours rolls the date. Date.Parse must
                ' read back the current culture's short date.
                Dim nextHour As String = nextHourTime.Hour.ToString & ":00:00"
                Dim mybackupTime As DateTime = _
                    Date.Parse(nextHourTime.ToShortDateString & " " & nextHour)
                nextBackupTime = mybackupTime
                secondsLeftToSync = DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime)
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Daily check for one time slot: returns True when this slot should run now and sets the next
    ''' run time and its distance in seconds. Each time is rebuilt by formatting a date and a short
    ''' time and parsing them against every current-culture pattern. Seconds therefore usually come
    ''' out as zero.
    ''' </summary>
    Private Function ReadyRunBackupDaily(ByVal profileName As String, ByVal historyBackup As Boolean,
                                           ByRef nextScheduledBackupTime As DateTime,
                                           ByVal lastScheduledSyncStart As DateTime,
                                         ByVal every As Integer, ByVal dateNow As DateTime,
                                         ByVal backupTimeOfDay As DateTime, ByRef timerInterval As Long,
                                         ByRef nextBackupTime As DateTime) As Boolean

        Dim savedNextScheduledBackupTime As DateTime = _
             New DateTime(nextScheduledBackupTime.Ticks)
        ' DateTimeFormatInfo.CurrentInfo is a shared property, so the parse patterns come from the
        ' current culture, not from this new instance.
        Dim curCultureInfo As New DateTimeFormatInfo

        If lastScheduledSyncStart.Year > 2000 Then
            'clear current schedule, use current sync start + interval
            ResetScheduledTime(profileName, historyBackup)
            nextScheduledBackupTime = DateTime.MinValue
            Dim tmpDif As TimeSpan = dateNow.Date - lastScheduledSyncStart.Date
            ' Enters when at least every days have passed since the last start, or when it was
            ' today. Example with every 2: a start two days ago enters, while a start yesterday
            ' goes to the last-start branch below.
            If (dateNow.Date - lastScheduledSyncStart.Date).Days >= every OrElse
                                                   (dateNow.Date - lastScheduledSyncStart.Date).Days = 0 Then
                ' Runs only when the current minute equals the slot's minute and the last start
                ' was not in that same minute today. This stops a second run within one minute.
                If TimesEqualIgnoreSecs(dateNow, backupTimeOfDay, False) = True And
                    TimesEqualIgnoreSecs(dateNow, lastScheduledSyncStart, True) = False Then

                    nextBackupTime = DateTime.ParseExact(dateNow.AddDays(every).ToShortDateString &
                        " " & backupTimeOfDay.ToShortTimeString, curCultureInfo.CurrentInfo.GetAllDateTimePatterns, Nothing, Globalization.DateTimeStyles.None)
                    ' The interval is measured from the real clock, not from dateNow, so a dateNow
                    ' that differs from the clock shifts the wait.
                    timerInterval = DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime)
                    Return True
                ElseIf dateNow.TimeOfDay < backupTimeOfDay.TimeOfDay Then
                    nextBackupTime = DateTime.ParseExact(dateNow.ToShortDateString &
                        " " & backupTimeOfDay.ToShortTimeString, curCultureInfo.CurrentInfo.GetAllDateTimePatterns, Nothing, Globalization.DateTimeStyles.None)
                    timerInterval = DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime)
                    Return False
                Else
                    ' Today's slot has passed, so the next run is every days ahead at the slot
                    ' time.
                    nextBackupTime = DateTime.ParseExact(dateNow.AddDays(every).ToShortDateString &
                        " " & backupTimeOfDay.ToShortTimeString, curCultureInfo.CurrentInfo.GetAllDateTimePatterns, Nothing, Globalization.DateTimeStyles.None)
                    timerInterval = DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime)
                    Return False
                End If
            Else
                ' Too few days since the last start: the next run is the last start's date plus
                ' every days at the slot time. It returns True only if that moment has already
                ' arrived.
                nextBackupTime = DateTime.ParseExact(lastScheduledSyncStart.AddDays(every).ToShortDateString &
                    " " & backupTimeOfDay.ToShortTimeString, curCultureInfo.CurrentInfo.GetAllDateTimePatterns, Nothing, Globalization.DateTimeStyles.None)
                timerInterval = DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime)
                Return timerInterval <= 0
            End If

        ElseIf savedNextScheduledBackupTime <> DateTime.MinValue Then
            'recovering from minutes service restart...
            'next scheduled backup time is already known... use it
            Dim possibleNextBackupTime = savedNextScheduledBackupTime


            Dim tmpDif As TimeSpan = dateNow.Date - possibleNextBackupTime.Date

            ' The day difference is taken as an absolute value, so a saved time that many days in
            ' the future or in the past both enter here.
            If Math.Abs((dateNow.Date - possibleNextBackupTime.Date).Days) >= every OrElse
                                                   Math.Abs((dateNow.Date - possibleNextBackupTime.Date).Days) = 0 Then
                ResetScheduledTime(profileName, historyBackup)
                nextScheduledBackupTime = DateTime.MinValue
                ' Matches only on hour and minute against the saved time, without checking its
                ' date.
                If TimesEqualIgnoreSecs(dateNow, possibleNextBackupTime) = True Then
                    nextBackupTime = DateTime.ParseExact(dateNow.AddDays(every).ToShortDateString &
                           " " & backupTimeOfDay.ToShortTimeString, curCultureInfo.CurrentInfo.GetAllDateTimePatterns, Nothing, Globalization.DateTimeStyles.None)
                    timerInterval = DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime)
                    Return True
                ElseIf dateNow.TimeOfDay < possibleNextBackupTime.TimeOfDay Then
                    ' Keeps the saved time's clock time on today's date rather than the slot time.
                    nextBackupTime = DateTime.ParseExact(dateNow.ToShortDateString &
                           " " & possibleNextBackupTime.ToShortTimeString, curCultureInfo.CurrentInfo.GetAllDateTimePatterns, Nothing, Globalization.DateTimeStyles.None)
                    timerInterval = DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime)
                    Return False
                Else
                    nextBackupTime = DateTime.ParseExact(dateNow.AddDays(every).ToShortDateString &
                           " " & backupTimeOfDay.ToShortTimeString, curCultureInfo.CurrentInfo.GetAllDateTimePatterns, Nothing, Globalization.DateTimeStyles.None)
                    timerInterval = DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime)
                    Return False
                End If
            Else
                ' Otherwise the saved time is kept. If its date is before today and the last start
                ' came before it, it moves ahead every days; with every 3, a time saved two days
                ' ago becomes tomorrow.
                nextBackupTime = possibleNextBackupTime
                If tmpDif.Days > 0 AndAlso lastScheduledSyncStart < possibleNextBackupTime Then
                    nextBackupTime = nextBackupTime.AddDays(every)
                End If
                timerInterval = DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime)
                Return False
            End If
        Else
            'this is the first scheduled backup.  
            If dateNow.TimeOfDay < backupTimeOfDay.TimeOfDay Then
                'backup time is later today, do it then
                nextBackupTime = DateTime.ParseExact(dateNow.ToShortDateString &
                        " " & backupTimeOfDay.ToShortTimeString, curCultureInfo.CurrentInfo.GetAllDateTimePatterns, Nothing, Globalization.DateTimeStyles.None)
            Else
                'backup time needs to be tomorrow
                nextBackupTime = DateTime.ParseExact(dateNow.AddDays(1).ToShortDateString &
                        " " & backupTimeOfDay.ToShortTimeString, curCultureInfo.CurrentInfo.GetAllDateTimePatterns, Nothing, Globalization.DateTimeStyles.None)
            End If
            ' No last start and no saved time: the first run is today if the slot is still ahead,
            ' otherwise tomorrow, regardless of every. It never runs at once.
            timerInterval = DateDiff(DateInterval.Second, DateTime.Now, nextBackupTime)
            Return False
        End If
    End Function

#End Region

End Class
End Namespace
