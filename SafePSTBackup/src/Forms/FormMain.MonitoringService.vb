' Connects the main form to a monitoring service and keeps that service informed about each backup
' profile. ConnectToService creates the client and registers form methods as the callbacks the
' service invokes: starting a backup, returning status, monitor data, log reports or the log file,
' activation, and profile settings. It then opens the connection with a client ID kept in the
' registry. When the Connected event fires, monitor data for all profiles is built, its sizes are
' filled from stored unreported log reports, and the data and then the pending reports are
' submitted. Finished runs are stored in the database as unreported reports and are marked
' reported only once they have been submitted or handed to the service.
Imports JaldaRel.Database
Imports JaldaRel.FileSystem
Imports JaldaRel.Helpers
Imports JaldaRel.Helpers.Texts
Imports JaldaRel.Log
Imports JaldaRel.Network
Imports JaldaRel.ServiceClient
Imports JaldaRel.Settings
Imports JaldaRel.Stats
Imports JaldaRel.StoreProvider
Imports SafePSTBackup.Synchronization
Imports SafePSTMonitor.Common
Imports SafePSTMonitor.Common.Classes
Imports SafePSTMonitor.Common.Data
Imports SafePSTMonitor.Common.SpbClient.Data
Imports SafePSTMonitor.Common.SpbClient.Data.Enums
Imports System.IO

Namespace Forms
    Partial Public Class FormMain
        Inherits System.Windows.Forms.Form

#Region "Fields"

#End Region

        ''' <summary>
        ''' Builds a Scheduling from the legacy interval settings. Minutes take priority over hours.
        ''' A start time makes the hour interval apply even when it is zero. For example,
        ''' SyncIntervalMinutes = 90 gives Every 90 of Minutes, and SyncInterval = 48 with no
        ''' minutes gives 2880 minutes, which the day rule below turns into Every 2 of Days.
        ''' </summary>
        Private Sub ConvertScheduling()
            Dim interval As Integer = GeneralSettings.SyncInterval
            Dim minutes As Integer = GeneralSettings.SyncIntervalMinutes
            Dim start As DateTime? = GeneralSettings.SyncStartTime

            Dim scheduling As New Scheduling

            ' Stays at zero when no branch matches. In that case write stays False and
            ' BackupSettings.Scheduling is left untouched.
            Dim length As TimeSpan = Nothing
            Dim write As Boolean

            If minutes > 0 Then
                length = TimeSpan.FromMinutes(minutes)
                write = True
            ElseIf start Is Nothing = False Then
                length = TimeSpan.FromHours(interval)
                write = True
            ElseIf interval > 0 Then
                length = TimeSpan.FromHours(interval)
                write = True
            End If

            If write Then
                ' Minutes is the default unit. The length is rounded to whole minutes, so 90
                ' minutes gives Every = 90.
                scheduling.Every = CInt(length.TotalMinutes)
                scheduling.Type = ScheduleType.Minutes
                ' At 24 hours or more the schedule switches to whole days, taken from the schedule
                ' length. Math.Round rounds halves to even, so 36 hours gives 2 days and 60
                ' hours gives 2 days.
                If length.TotalHours >= 24 Then
                    Dim Days As Integer = CInt(Math.Round(length.TotalHours / 24, 0))
                    scheduling.Type = ScheduleType.Days
                    scheduling.Every = Days
                    ' The times list is filled only for day schedules that come with a start time.
                    ' The legacy start time is the selected entry. The two fixed afternoon times
                    ' are added unselected, so they are listed but not active.
                    If start Is Nothing = False Then

                        Dim time1 As New time
                        time1.Selected = True
                        time1.SetTime(start.Value)

                        Dim time2 As New time
                        time2.Selected = False
                        time2.SetTime(Date.Parse("13:00:00"))

                        Dim time3 As New time
                        time3.Selected = False
                        time3.SetTime(Date.Parse("17:00:00"))

                        scheduling.Times.Add(time1)
                        scheduling.Times.Add(time2)
                        scheduling.Times.Add(time3)
                    End If
                End If

                Me.BackupSettings.Scheduling = scheduling

            End If

            ' The legacy values are reset and saved whether or not a schedule was written.
            GeneralSettings.SyncInterval = Nothing
            GeneralSettings.SyncIntervalMinutes = Nothing
            GeneralSettings.SyncStartTime = Nothing
            GeneralSettings.Save()
        End Sub

        ''' <summary>
        ''' The client is made from the ServiceHost and ServicePort settings; without a host it
        ''' stays unconnected. What the service asks is answered by the handlers below.
        ''' </summary>
        Private Sub ConnectToService()
            ' The final False argument and the Logger instance are passed straight to the client
            ' constructor. Creating a new client replaces any earlier one held in Client.
            Client = New Global.ServiceClient.ServiceClient.ServiceClient(GeneralSettings.ServiceHost, GeneralSettings.ServicePort, Logger, False)
            Client.ParentForm = Me
            Client.StartBackupCallback = AddressOf StartBackup
            Client.GetLogReportCallback = AddressOf GetLogReport
            Client.GetClientStatusCallback = AddressOf GetStatus
            Client.GetMonitorDataCallback = AddressOf GetMonitorData
            Client.GetLogFileCallback = AddressOf GetLogFile
            Client.ActivateClientCallback = AddressOf ActivateClient
            Client.DeactivateClientCallback = AddressOf DeactivateClient
            Client.GetSpbSettingsCallback = AddressOf GetSpbSettings
            Client.SetSpbSettingsCallback = AddressOf SetSpbSettings
            Client.Open(GetClientId(), GetInstanceName())
        End Sub

        ''' <summary>
        ''' Overwrites the -1 size placeholders from GetMonitorData with the figures of the first
        ''' stored unreported report of each profile. The logs are only read here and are not marked
        ''' reported. A fresh dictionary is used per monitor, so First() picks that profile's entry.
        ''' </summary>
        Private Sub UpdateMonitorDataFromUnreported(ByVal monitorData As Dictionary(Of String, MonitorData))
            For Each monitor As KeyValuePair(Of String, MonitorData) In monitorData
                Dim reportData As New Dictionary(Of String, List(Of LogReport))
                Dim reportIDs As New List(Of Integer)

                If FTDbProvider.GetUnreportedCount(monitor.Value.ProfileName) > 0 Then
                    FTDbProvider.GetUnreportedLogs(monitor.Value.ProfileName, reportData, reportIDs)

                    ' This is reached only when the count is above zero, so at least one list and
                    ' one report are expected to exist.
                    Dim log As KeyValuePair(Of String, List(Of LogReport)) = reportData.First()
                    Dim report As LogReport = log.Value.First()

                    monitor.Value.BackupStorageUsed = report.BackupSize
                    monitor.Value.PSTFilesBackedUp = report.FilesTotal
                End If
            Next
        End Sub

        ''' <summary>
        ''' Runs when the client raises Connected. Licensing is initialised through InvokeEx so that
        ''' it runs on the form's thread.
        ''' </summary>
        Private Sub ConnectedToService() Handles Client.Connected
            If NotActivated Then
                Me.InvokeEx(Function(x)
                                InitProductLicensing()
                            End Function)
            End If
            If Client.IsConnected Then
                Dim monitorData As Dictionary(Of String, MonitorData) = GetMonitorData(GeneralSettings.Profiles.Select(Function(x) x.Name).ToList())
                ' Must run before SendLogReportUnreported, because that call marks the logs
                ' reported and they would then no longer supply the sizes.
                UpdateMonitorDataFromUnreported(monitorData)
                LogClientInstance(Client.ClientId, monitorData)
                Client.SubmitClientInstance(Client.ClientId, monitorData)
                SendLogReportUnreported()
            End If
        End Sub

        ''' <summary>
        ''' Persists a non-empty ID returned by the service. Per-user licensing writes to registry
        ''' root 1, otherwise root 0. The value name carries the machine name, so each machine keeps
        ''' its own ID. Guid.Empty is ignored and the stored value is kept.
        ''' </summary>
        Private Sub client_ClientIdChanged(ByVal clientId As Guid) Handles Client.ClientIdChanged
            FTLog.Debug("Client ID returned from Service: " & clientId.ToString())
            If clientId <> Guid.Empty Then
                Dim value As Object
                If ProductLicensing.IsLicensePerUser Then
                    value = clientId.ToString()
                    If Not RegistryHelper.WriteRegistryValue(1, "Software\braveBex\" & ProductShortname, "ClientID_" & Environment.MachineName, value) Then
                        FTLog.Error(Errors.CouldNotSaveClientID)
                    End If
                Else
                    value = clientId.ToString()
                    If Not RegistryHelper.WriteRegistryValue(0, "Software\braveBex\" & ProductShortname, "ClientID_" & Environment.MachineName, value) Then
                        FTLog.Error(Errors.CouldNotSaveClientID)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Reads the stored ID from the same root choice as client_ClientIdChanged. When the
        ''' per-machine value is empty and no value starting with ClientID_ exists, an older plain
        ''' ClientID value is moved to the new name and deleted. That value is still held in value
        ''' and is parsed below. Returns Guid.Empty when nothing is stored or the text is not a
        ''' GUID.
        ''' </summary>
        Private Function GetClientId() As Guid
            Dim value As Object = ""
            Dim result As Guid
            Dim i As Short = 0
            If ProductLicensing.IsLicensePerUser Then
                i = 1
            End If
            RegistryHelper.ReadRegistryValue(i, "Software\braveBex\" & ProductShortname, "ClientID_" & Environment.MachineName, value)
            If String.IsNullOrEmpty(CStr(value)) Then
                If Not RegistryHelper.FindKeyStartsWith(i, "Software\braveBex\" & ProductShortname, "ClientID_") Then
                    'Deprecated ClientID conversion
                    RegistryHelper.ReadRegistryValue(i, "Software\braveBex\" & ProductShortname, "ClientID", value)
                    If Not String.IsNullOrEmpty(CStr(value)) Then
                        ' Writes the legacy ID under the per-machine name before the old value is
                        ' removed.
                        client_ClientIdChanged(New Guid(CStr(value).Trim()))
                        RegistryHelper.DeleteRegistryKey(i, "Software\braveBex\" & ProductShortname, "ClientID")
                    End If
                End If
            End If

            If Not String.IsNullOrEmpty(CStr(value)) Then
                Try
                    ' Trim drops surrounding whitespace before parsing. A malformed string throws
                    ' and is turned into Guid.Empty by the Catch.
                    result = New Guid(CStr(value).Trim())
                    FTLog.Debug("Client ID: " & result.ToString())
                    Return result
                Catch ex As Exception
                    FTLog.Error(Errors.CouldNotParseClientID)
                    Return Guid.Empty
                End Try
            Else
                FTLog.Debug("Client ID could not be read and is empty.")
                Return Guid.Empty
            End If
        End Function

        ''' <summary>
        ''' Sends the monitor data of one profile, or of all when none is given, with the files
        ''' backed up and storage used (-1 when not known). After a backup (noEventReport False)
        ''' the profile's status is sent too.
        ''' </summary>
        Public Sub SendClientInfo(Optional ByVal profileToSend As FTProfile = Nothing, Optional ByVal noEventReport As Boolean = True, Optional ByVal filesBackedUp As Integer = -1, Optional ByVal storageUsed As Long = -1)
            ' Returns without sending anything when no client exists or it is disconnected.
            If Client Is Nothing OrElse Not Client.IsConnected Then Return
            Dim monitorData As Dictionary(Of String, MonitorData) = GetMonitorData(If(profileToSend Is Nothing, GeneralSettings.Profiles.Select(Function(x) x.Name).ToList(), New List(Of String) From {profileToSend.Name}))
            For Each data As MonitorData In monitorData.Values
                ' Replaces every profile's values with the arguments. Called with the defaults,
                ' both stay at -1.
                data.PSTFilesBackedUp = filesBackedUp
                data.BackupStorageUsed = storageUsed
                LogSentMonitoringData(data)
            Next
            Client.SubmitClientInstance(Client.ClientId, monitorData)
            If Not noEventReport Then
                ' Each profile name is mapped to the ClientStatus that GetMonitorData obtained
                ' from GetStatus.
                Client.SubmitClientStatus(Client.ClientId, monitorData.ToDictionary(Function(x) x.Key, Function(x) x.Value.ClientStatus))
            End If
        End Sub

        ''' <summary>
        ''' Writes one debug line per profile before the instance data is submitted on connect.
        ''' </summary>
        Private Sub LogClientInstance(ByVal clientId As Guid, ByVal monitorData As Dictionary(Of String, MonitorData))
            For Each monitor As KeyValuePair(Of String, MonitorData) In monitorData
                FTLog.Debug(
                    String.Format("Sending client instance. [ClientId: {0}] - [ProfileName: {1}] - [InstanceName: {2}]",
                                  clientId, monitor.Value.ProfileName, monitor.Value.InstanceName))
            Next
        End Sub

        ''' <summary>
        ''' Sends the same status for every configured profile. It checks only that a client exists,
        ''' not that it is connected.
        ''' </summary>
        Public Sub SendClientStatus(ByVal status As ClientStatus)
            If Client IsNot Nothing Then Client.SubmitClientStatus(Client.ClientId, GeneralSettings.Profiles.ToDictionary(Function(x) x.Name, Function(x) status))
        End Sub

        Public Sub SendClientStatus(ByVal profileName As String, ByVal status As ClientStatus)
            ' Single-profile form: the dictionary holds just the given name and status.
            If Client IsNot Nothing Then Client.SubmitClientStatus(Client.ClientId, New Dictionary(Of String, ClientStatus) From {{profileName, status}})
        End Sub

        ''' <summary>
        ''' The run is kept as an unreported log of its profile, then every unreported log is sent.
        ''' Sizes are in KiB, as in the monitor data.
        ''' </summary>
        Public Sub SendLogReport(ByVal ftSyncStatus As FTMainSync.FTSyncStatus, ByVal ftSyncErrors As FTSyncErrors, ByRef settings As IFTSettings)
            Dim report As New LogReport
            ' settings must be an FTProfile, otherwise the CType cast throws InvalidCastException.
            report.ProfileName = CType(settings, FTProfile).Name
            report.ReportTime = DateTime.Now
            ' Only files that still exist on disk count. The total is rounded to KiB by
            ' GetStorageUsed.
            report.BackupSize = GetStorageUsed(ftSyncErrors.BackupFiles)
            report.FilesTotal = ftSyncErrors.BackupFiles.Count
            ' Taken from the shared FTStatistics, so the statistics must still hold this run's
            ' start, finish and item totals.
            report.Duration = FTStatistics.SyncFinish - FTStatistics.SyncStart
            report.NewItems = FTStatistics.Totals.NewItemsCount
            report.ModifiedItems = FTStatistics.Totals.ChangedItemsCount
            report.DeletedItems = FTStatistics.Totals.DeletedItemsCount
            report.BackupStatus = ClientStatusOf(ftSyncStatus)
            ' The final False argument stores the report as unreported. It is then sent by the
            ' call below, or later on the next connect if the client is offline now.
            FTDbProvider.SetReport(report.ProfileName, report, False)
            SendLogReportUnreported()
        End Sub

        ''' <summary>
        ''' Sends the unreported logs of all profiles and marks them reported.
        ''' </summary>
        Public Sub SendLogReportUnreported()
            ' Offline calls return early. The reports stay in the database and are picked up again
            ' on the next connect.
            If Client Is Nothing OrElse Not Client.IsConnected Then Return
            Dim reportData As New Dictionary(Of String, List(Of LogReport))
            Dim reportIDs As New List(Of Integer)
            ' All profiles are gathered into one dictionary and one ID list so that they go out in
            ' a single SubmitLogReport call.
            For Each profile As FTProfile In GeneralSettings.Profiles
                FTDbProvider.GetUnreportedLogs(profile.Name, reportData, reportIDs)
            Next
            If reportIDs.Count = 0 Then Return
            LogSentLogReports(reportData)
            Client.SubmitLogReport(Client.ClientId, reportData)
            ' Marking happens only after SubmitLogReport returns. If the submit throws, the logs
            ' stay unreported and are sent again later.
            FTDbProvider.SetReported(reportIDs)
        End Sub

        ''' <summary>
        ''' Sums the byte lengths of the listed files that exist and converts the total to KiB.
        ''' Math.Round rounds halves to even, so 1536 bytes gives 2 and 2560 bytes also gives 2. An
        ''' empty list gives 0.
        ''' </summary>
        Private Function GetStorageUsed(ByVal files As List(Of String)) As Long
            Dim size As Long = 0

            size += files.Where(Function(s) File.Exists(s)).Select(Function(s) New FileInfo(s)).Sum(Function(finfo) finfo.Length)

            Return CType(Math.Round(size / 1024), Long)
        End Function

        ''' <summary>
        ''' Logs every monitor field on one debug line, including the -1 placeholders when sizes are
        ''' unknown.
        ''' </summary>
        Private Sub LogSentMonitoringData(ByVal data As MonitorData)
            FTLog.Debug(
                String.Format(
                    "[Sending Monitoring Data] " &
                    "[InstanceName: {0}], " &
                    "[ProfileName: {1}], " &
                    "[ClientStatus: {2}], " &
                    "[BackupLocation: {3}], " &
                    "[BackupStorageUsed: {4}], " &
                    "[PSTFilesBackedUp: {5}], " &
                    "[LastBackupStart: {6}], " &
                    "[LastSuccessfulBackup: {7}], " &
                    "[NextScheduledBackup: {8}]",
                    data.InstanceName,
                    data.ProfileName,
                    data.ClientStatus.ToString(),
                    data.BackupLocation,
                    data.BackupStorageUsed,
                    data.PSTFilesBackedUp,
                    data.LastBackupStart,
                    data.LastSuccessfulBackup,
                    data.NextScheduledBackup
                )
            )
        End Sub

        ''' <summary>
        ''' Logs one header line per profile, then one line per report in that profile's list.
        ''' </summary>
        Private Sub LogSentLogReports(ByVal data As Dictionary(Of String, List(Of LogReport)))
            For Each report As KeyValuePair(Of String, List(Of LogReport)) In data
                FTLog.Debug(String.Format("[Sending Log Reports for Profile: {0}]", report.Key))

                For Each reportEntry As LogReport In report.Value
                    FTLog.Debug(
                        String.Format(
                            "[Sending LogReport] " &
                            "[ProfileName: {0}], " &
                            "[ReportTime: {1}], " &
                            "[BackupStatus: {2}], " &
                            "[BackupSize: {3}], " &
                            "[Duration: {4}], " &
                            "[FilesTotal: {5}], " &
                            "[ModifiedItems: {6}], " &
                            "[NewItems: {7}], " &
                            "[DeletedItems: {8}]",
                            reportEntry.ProfileName,
                            reportEntry.ReportTime,
                            reportEntry.BackupStatus.ToString(),
                            reportEntry.BackupSize,
                            reportEntry.Duration,
                            reportEntry.FilesTotal,
                            reportEntry.ModifiedItems,
                            reportEntry.NewItems,
                            reportEntry.DeletedItems
                        )
                    )
                Next
            Next
        End Sub

#Region "[CLIENT EVENT HANDLERS]"
        ''' <summary>
        ''' Any change to the general settings resends monitor data for all profiles. The status
        ''' event is not sent with it.
        ''' </summary>
        Private Sub SettingsSettingsChanged() Handles _generalSettings.SettingsChanged
            SendClientInfo(Nothing, True)
        End Sub

        Private Sub StartBackup(ByVal profileName As String, ByVal requestStatus As BackupRequestStatus)

            FTLog.Debug("Backup operation invoked from Service.")
            ' First throws InvalidOperationException when no profile has this name.
            Dim profile As FTProfile = GeneralSettings.Profiles.First(Function(p) p.Name = profileName)
            ' The profile is queued as the exact profile together with the service's request
            ' status. Synchronization starts only when the enqueue reports success.
            If EnqueueBackupProfiles(EnqueueProfileType.ExactProfile, False, False, requestStatus, profile) Then
                StartSynchronization()
            End If
        End Sub
#End Region

        ''' <summary>
        ''' Activates licensing with the GUID the service supplies and returns whether the product
        ''' ends up activated. An already activated product returns False at once. On success of
        ''' InitProductLicensing, monitor data is resent from the form's thread.
        ''' </summary>
        Private Function ActivateClient(ByVal result As Guid) As Boolean
            FTLog.Information("Activating client from Monitor Service...")

            If ProductLicensing.ActivationState() = Activationstatus.Activated Then
                Return False
            End If

            If ProductLicensing IsNot Nothing AndAlso ProductLicensing.InitiationSuccessful Then
                ProductLicensing.Activate(result.ToString())
            End If

            Me.InvokeEx(Function(x)
                            If InitProductLicensing() Then
                                SendClientInfo(Nothing, True)
                            End If
                        End Function)
            ' The locally stored activation code is cleared and saved after every activation
            ' attempt that gets past the first check.
            GeneralSettings.ActivationCode = String.Empty
            GeneralSettings.Save()

            If ProductLicensing.ActivationState() = Activationstatus.Activated Then
                FTLog.Information(String.Format("Safe PST Backup Client has been activated by the Monitoring Service Module ({0}, {1}).", GeneralSettings.ServiceHost, GeneralSettings.ServicePort))
                Return True
            Else
                FTLog.Information(String.Format("Safe PST Backup Client has FAILED to be activated by the Monitoring Service Module ({0}, {1}).", GeneralSettings.ServiceHost, GeneralSettings.ServicePort))
                Return False
            End If
        End Function

        ''' <summary>
        ''' Mirror of ActivateClient. It returns False when the product is not activated, and True
        ''' only when activation is gone afterwards.
        ''' </summary>
        Private Function DeactivateClient() As Boolean
            If ProductLicensing.ActivationState() <> Activationstatus.Activated Then
                Return False
            End If

            If ProductLicensing IsNot Nothing AndAlso ProductLicensing.InitiationSuccessful Then
                ProductLicensing.Deactivate()
            End If

            Me.InvokeEx(Function(x)
                            ' The backup queue is emptied before licensing is reinitialised, so no
                            ' backups queued earlier remain queued after deactivation.
                            BackupItemQueue.Clear()
                            If InitProductLicensing() Then
                                SendClientInfo(Nothing, True)
                            End If
                        End Function)

            If ProductLicensing.ActivationState() <> Activationstatus.Activated Then
                FTLog.Information(String.Format("Safe PST Backup Client has been deactivated by the Monitoring Service Module ({0}, {1}).", GeneralSettings.ServiceHost, GeneralSettings.ServicePort))
                Return True
            Else
                FTLog.Information(String.Format("Safe PST Backup Client has FAILED to be deactivated by the Monitoring Service Module ({0}, {1}).", GeneralSettings.ServiceHost, GeneralSettings.ServicePort))
                Return False
            End If

        End Function

        ''' <summary>
        ''' Returns the whole text of the local log file, or Nothing when the file does not exist.
        ''' </summary>
        Private Function GetLogFile() As String
            Dim logFile As String = Nothing
            If File.Exists(FTLog.LocalLogFile) Then
                Using fs As New FileStream(FTLog.LocalLogFile, FileMode.Open, FileAccess.Read)
                    Using sr As New StreamReader(fs)
                        logFile = sr.ReadToEnd()
                    End Using
                End Using
            End If
            Return logFile
        End Function

#Region "[SETTINGS]"

        ''' <summary>
        ''' Builds a settings copy for every enabled profile whose name is in the list. Disabled
        ''' profiles and unknown names are omitted. Each pair's Boolean is True when
        ''' GeneralSettings.ConfigPath is set.
        ''' </summary>
        Private Function GetSpbSettings(ByVal profileNameList As List(Of String)) As Dictionary(Of String, KeyValuePair(Of Profile, Boolean))
            Dim result As New Dictionary(Of String, KeyValuePair(Of Profile, Boolean))
            For Each profile As FTProfile In GeneralSettings.Profiles
                If profile.Disabled = False AndAlso profileNameList.Contains(profile.Name) Then
                    Dim spbProfile As New Profile
                    spbProfile.Name = profile.Name
                    spbProfile.BackupType = profile.BackupType
                    ' spbProfile is new, so each of these copies happens whenever the Profile
                    ' constructor leaves that member Nothing. The history flag is copied only
                    ' together with the history schedule.
                    If spbProfile.Scheduling Is Nothing Then
                        spbProfile.Scheduling = profile.Scheduling
                    End If
                    If spbProfile.HistoryScheduling Is Nothing Then
                        spbProfile.HistoryScheduling = profile.HistoryScheduling
                        spbProfile.EnableHistoryBackup = profile.EnableHistoryBackup
                    End If
                    If spbProfile.LimitBackupCount Is Nothing Then
                        spbProfile.LimitBackupCount = profile.LimitBackupCount
                    End If
                    If spbProfile.LimitBackupSpace Is Nothing Then
                        spbProfile.LimitBackupSpace = profile.LimitBackupSpace
                    End If

                    result.Add(profile.Name, New KeyValuePair(Of Profile, Boolean)(spbProfile, Not String.IsNullOrEmpty(GeneralSettings.ConfigPath)))
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Delegate used to marshal UpdateSpbSettingsUi onto the form's thread.
        ''' </summary>
        Private Delegate Sub UpdateSpbSettingsUiDelagate(ByVal profileNameList As List(Of String))

        Private Sub UpdateSpbSettingsUi(ByVal profileNameList As List(Of String))
            ' Calls from another thread are queued with BeginInvoke and return immediately. The
            ' reset itself then runs on the form's thread.
            If Me.InvokeRequired Then
                Me.BeginInvoke(New UpdateSpbSettingsUiDelagate(AddressOf UpdateSpbSettingsUi), profileNameList)
            Else
                For Each profileName As String In profileNameList
                    ' Both ResetScheduledTime variants (True and False) are recalculated for each
                    ' profile before the timer is set once for all of them.
                    ResetScheduledTime(profileName, True)
                    ResetScheduledTime(profileName, False)
                Next
                SetTimer(True, False)
            End If
        End Sub

        ''' <summary>
        ''' Merges the received scheduling into each named profile and saves after each merge.
        ''' Backup-type profiles are resent to the service. Names with no profile are skipped. One
        ''' result is shared across the loop. SavedSuccessfully reflects the last profile processed,
        ''' and an exception from an earlier profile stays set, so if A fails and B succeeds the
        ''' result is True and still carries A's error.
        ''' </summary>
        Private Function SetSpbSettings(ByVal profileNameList As List(Of String), ByVal changedSettings As Profile) As SetSpbResult
            Dim result As New SetSpbResult

            For Each profileName As String In profileNameList
                Dim profile As FTProfile = GeneralSettings.Profiles.FirstOrDefault(Function(p) p.Name = profileName)
                If profile IsNot Nothing Then

                    Try
                        profile.Profile.SchedulingMerge(changedSettings)
                        GeneralSettings.Save()

                        If profile.BackupType = SafePSTMonitor.Common.SpbClient.Data.Enums.BackupType.Backup Then
                            SendClientInfo(profile)
                        End If
                        result.SavedSuccessfully = True
                    Catch ex As Exception
                        result.Exception = New SafePSTMonitor.Common.Classes.Error(ex)
                        result.SavedSuccessfully = False
                    End Try
                End If
            Next
            ' Runs whether the saves succeeded or not, and for names that matched no profile as
            ' well.
            UpdateSpbSettingsUi(profileNameList)
            Return result
        End Function

#End Region

        ''' <summary>
        ''' Identifies this running instance as machine name and user name joined by a backslash.
        ''' </summary>
        Private Function GetInstanceName() As String
            Return Environment.MachineName & "\" & Environment.UserName
        End Function

        ''' <summary>
        ''' Names with no profile are left out. Storage used and files backed up are not known here
        ''' and stay -1.
        ''' </summary>
        Private Function GetMonitorData(ByVal profileNameList As List(Of String)) As Dictionary(Of String, MonitorData)
            Dim result As New Dictionary(Of String, MonitorData)
            ' GetStatus decides which names take part. Profiles are then visited in
            ' GeneralSettings order, and only those present in the status dictionary are kept.
            Dim status As Dictionary(Of String, ClientStatus) = GetStatus(profileNameList)
            For Each profile As FTProfile In GeneralSettings.Profiles.Where(Function(p) status.ContainsKey(p.Name))
                Dim hasValue As Boolean
                Dim data As New MonitorData
                data.InstanceName = GetInstanceName()
                data.ProfileName = profile.Name
                data.ClientStatus = status(profile.Name)
                data.BackupLocation = profile.DestinationPath
                data.BackupStorageUsed = -1
                data.PSTFilesBackedUp = -1
                data.LastBackupStart = FTDbProvider.GetLastBackupStartTime(profile.Name)
                data.LastSuccessfulBackup = FTDbProvider.GetLastBackupFinishTime(profile.Name, False)
                ' hasValue receives an output flag from GetSyncSchedule that this method does not
                ' use.
                data.NextScheduledBackup = FTDbProvider.GetSyncSchedule(profile.Name, False, hasValue)
                result.Add(profile.Name, data)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Answers the service's request for reports. Unreported logs are marked reported as soon
        ''' as they are handed back, before the service has received them. Profiles with nothing
        ''' pending are returned with a Nothing list.
        ''' </summary>
        Private Function GetLogReport(ByVal profileNameList As List(Of String)) As Dictionary(Of String, List(Of LogReport))
            FTLog.Debug("Service is asking for Log Reports")

            Dim result As New Dictionary(Of String, List(Of LogReport))

            For Each profileName As String In profileNameList
                If FTDbProvider.GetUnreportedCount(profileName) > 0 Then
                    Dim reportIDs As New List(Of Integer)
                    FTDbProvider.GetUnreportedLogs(profileName, result, reportIDs)
                    FTDbProvider.SetReported(reportIDs)

                    FTLog.Debug("Returning " & result.Count.ToString() & " Log Reports")
                Else
                    ' Dictionary.Add throws ArgumentException when the same name appears twice in
                    ' the list.
                    result.Add(profileName, Nothing)
                End If
            Next

            Return result
        End Function

    End Class
End Namespace
