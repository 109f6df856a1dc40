' Startup and shutdown of the main tray form: on load it checks that Outlook and Redemption work,
' opens the local database and tray icon, runs licensing, connects to the service, builds the
' backup menu and decides whether to start a backup or show the settings window. Most helpers are
' lazily created properties, so the first reader creates the shared instance and later readers
' reuse it. Licensing results flow through _activationError and NotActivated, which the load
' handler reads to close or carry on. Closing reverses this: it stops synchronization, tears down
' the UI and client, waits briefly for busy synchronizers, then ends the process.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports JaldaRel.CustomUI
Imports JaldaRel.Database
Imports JaldaRel.Helpers
Imports JaldaRel.Helpers.Texts
Imports JaldaRel.Log
Imports JaldaRel.Network
Imports JaldaRel.Settings
Imports JaldaRel.Utils
Imports JaldaRel.Utils.SystemMonitor
Imports SafePSTBackup.Synchronization
Imports SafePSTMonitor.Common.SpbClient.Commands

Imports SafePSTMonitor.Common.SpbClient.Data.Exchange.Response
Imports SafePSTMonitor.Common.SpbClient.Data.Enums
Imports SafePSTMonitor.Common.SpbClient.Data.DataContract
Imports SafePSTMonitor.Common.SpbClient.DbContext
Imports System.IO
Imports Redemption

Namespace Forms
Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

#Region " Attributes "

    '********************************************************************************************
    '*   A T T R I B U T E S
    '********************************************************************************************

    Public ReadOnly Property NewsDownloader() As FTNewsDownloader
        Get
            ' Created on first read; the assignment to the event-bound field is what wires
            ' NewsReceived to the downloader's data event.
            If _newsDownloader Is Nothing Then
                _newsDownloader = New FTNewsDownloader
            End If
            Return _newsDownloader
        End Get
    End Property

    Public ReadOnly Property GeneralSettings() As FTSettings
        Get
            'Get general general information
            If (_generalSettings Is Nothing) Then _generalSettings = New FTSettings(ModuleMains.ProductShortname, False)
            Return _generalSettings
        End Get
    End Property

    Friend ReadOnly Property BackupSettings() As IFTSettings
        Get
            ' Chosen once and cached: the first enabled profile that is an Exchange backup or
            ' keeps history and has a destination, else the first enabled profile, else the
            ' general settings themselves. For example, with profiles A (disabled, Exchange), B
            ' (enabled, file, no history) and C (enabled, Exchange, path set), C is chosen.
            If (_backupSettings Is Nothing) Then
                'Load general options
                'or on startup, if default options (profile) is not backup
                If (GeneralSettings.Profiles IsNot Nothing) Then
                    _backupSettings = GeneralSettings.Profiles.FirstOrDefault(
                                                Function(x) _
                                                    Not x.Disabled AndAlso _
                                                      (x.BackupType = BackupType.Exchange OrElse x.EnableHistoryBackup) AndAlso _
                                                      Not String.IsNullOrEmpty(x.DestinationPath))
                    If (_backupSettings Is Nothing) Then
                        _backupSettings = GeneralSettings.Profiles.FirstOrDefault(Function(x) _
                          Not x.Disabled)
                    End If
                End If

                ' Falling back to the general settings means callers such as SetActivationError
                ' and the load handler always get a non-null object here.
                If (_backupSettings Is Nothing) Then
                    _backupSettings = GeneralSettings
                End If
            End If

            Return _backupSettings
        End Get
    End Property

    Public Property FormSettings() As FormSettings
        Get
            If _formSettings Is Nothing Then
                _formSettings = New FormSettings(GeneralSettings, Me)
            End If
            Return _formSettings
        End Get
        Set(ByVal value As FormSettings)
            _formSettings = value
        End Set
    End Property
    Public Property NextSyncTime() As DateTime
        Get
            Return _NextSyncTime
        End Get
        Set(ByVal value As Date)
            ' The value is mirrored into the settings window only when it changes; reading
            ' FormSettings here creates that window if it does not exist yet.
            If Me._NextSyncTime <> value Then
                Me._NextSyncTime = value
                Me.FormSettings.NextSyncTime = value
            End If
        End Set
    End Property

    Public Shared Property StartImmediately() As Boolean
        Get
            Return _startImmediately
        End Get
        Set(ByVal value As Boolean)
            _startImmediately = value
        End Set
    End Property

    Public Property BackupItemQueue() As Queue(Of SyncItem)
        Get
            If _backupItemQueue Is Nothing Then
                _backupItemQueue = New Queue(Of SyncItem)
            End If
            Return _backupItemQueue
        End Get
        Set(ByVal value As Queue(Of SyncItem))
            _backupItemQueue = value
        End Set
    End Property

    Protected Friend Property MainSynchronizer() As FTMainSync
        Get
            If _mainSynchronizer Is Nothing Then
                _mainSynchronizer = New FTMainSync
            End If
            Return _mainSynchronizer
        End Get
        Set(ByVal value As FTMainSync)
            _mainSynchronizer = value
        End Set
    End Property

    Protected Friend Property FileSynchronizer() As FTFileSync
        Get
            If _fileSynchronizer Is Nothing Then
                _fileSynchronizer = New FTFileSync
            End If
            Return _fileSynchronizer
        End Get
        Set(ByVal value As FTFileSync)
            _fileSynchronizer = value
        End Set
    End Property

    Public ReadOnly Property IsBusy() As Boolean
        Get
            ' Or evaluates all three operands, so reading IsBusy also creates both synchronizers
            ' if they are still missing.
            If MainSynchronizer.IsBusy Or FileSynchronizer.IsBusy Or Synchronizing Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

#End Region

#Region " Methods "

    '********************************************************************************************
    '*   M E T H O D S
    '********************************************************************************************

#Region " Initialization "

    ''' <summary>
    ''' Inicialize Product Licensing
    ''' </summary>
    ''' <returns>Success?</returns>
    ''' <remarks></remarks>
    Private Function InitProductLicensing() As Boolean

        ' Reset before anything else so a failure anywhere below leaves the status as "not
        ' initiated" and NotActivated false, which the load handler reads as "close the app".
        _activationError = ActivationErrorStatus.AppNotInititated
        Me.NotActivated = False
        Try
            If Me.ProductLicensing Is Nothing Then
                Dim LoggingSDK = True


                Dim logFileName As String = String.Empty

                'Try to get most newest log file
                Try
                    ' Takes the first .log file that Directory.GetFiles returns; any I/O failure
                    ' is ignored and the licensing library then gets an empty file name.
                    If Directory.Exists(FTLog.LogFolder) AndAlso Directory.GetFiles(FTLog.LogFolder, "*.log").Length > 0 Then
                        logFileName = Directory.GetFiles(FTLog.LogFolder, "*.log")(0)
                    End If
                Catch
                End Try

                ' The icon is cloned before its handle is passed, and the logo bitmaps are handed
                ' over as GDI bitmap handles.
                Me.ProductLicensing = New ProductLicensing(Assembly.GetExecutingAssembly().Location.ToString, CType(My.Resources._16.Clone(), System.Drawing.Icon).Handle,
                                            My.Resources.SafePSTBackup_Lib4Team_Logo.GetHbitmap(), My.Resources.SafePSTBackup_Lib4Team_About.GetHbitmap(), LoggingSDK, logFileName)
            End If

        ' No usable activation record: this returns False with NotActivated still False, so the
        ' load handler closes the form.
        If Me.ProductLicensing.InitiationSuccessful = False Then
            'Activation record is missing
            SetActivationError()
            Return False
        End If
        If Me.ProductLicensing.InitiationSuccessful = True Then
            _activationError = ActivationErrorStatus.Success
        End If
        ' Initiated but not activated: NotActivated becomes True, so the caller keeps running even
        ' though this returns False.
        If Me.ProductLicensing.ActivationState() <> ActivationStatus.Activated Then
            'Not valid activation record
            Me.NotActivated = True
            SetActivationError()
            Return False
        End If
        Return True

        Catch ex As Exception
            FTLog.Error(ex)
            SetActivationError()
            ' After an exception the function falls through to its end and yields False, and the
            ' form is closed here as well.
            Close()
        Finally
            ' Runs on every path, including the early returns, so the menus and tray state reflect
            ' the activation result.
            UpdateUserInterface()
        End Try

    End Function


    ''' <summary>
    ''' Is application activated (license)
    ''' </summary>
    ''' <returns>True if app is activated, false overwise</returns>
    Private Function IsActivated() As Boolean
        ' With the 14-day option on, an active trial counter counts as activated before the
        ' license itself is consulted.
        If GeneralSettings.ActivationIn14Days AndAlso SmartTrialCounter.IsTrialActive("Software\braveBex\" & ModuleMains.ProductShortname, 14) Then
            Return True
        End If

        If ProductLicensing.InitiationSuccessful Then
            Return (ProductLicensing.ActivationState() = ActivationStatus.Activated)
        End If
        Return False
    End Function

#End Region

#Region " Activation Error "

    Private Sub SetActivationError(Optional ByVal message As String = "")

        ' These two statuses are skipped so the same activation failure is not logged and counted
        ' again.
        Try
            'Log activation error in case it was not already reported
            If _activationError = ActivationErrorStatus.AppLocalMachine Or _activationError = ActivationErrorStatus.AppProductCode Then
                Exit Sub
            End If

            ' needed to perform action with old config
            ConfigureServerLog(BackupSettings.TruncateLogsWhenExceed, BackupSettings.TruncateLogsTo)

            ' A non-empty message is logged as given; an empty one (the default used by
            ' InitProductLicensing) builds the text from the licensing error code instead.
            If Not String.IsNullOrEmpty(message) Then
                'Activation code missing
                message = String.Format(message)
                ' Each branch writes the error twice: once to the server log beside the backup
                ' destination, once, with the installation ID added, to the local log. It then
                ' bumps and saves the activation error counter.
                FTLog.ServerError(message, BackupSettings.DestinationPath, Nothing, BackupSettings.TruncateLogsWhenExceed, BackupSettings.TruncateLogsTo)
                message = String.Format(Errors.Act1, message, GetInstallationID())
                FTLog.Error(message)

                IncreaseErrorCounter(FTErrorCounter.Default.Activation, message, Nothing)
                FTErrorCounter.Default.Save()
            Else
                'Activation code specified, but not valid
                Dim errorCode As ActivationErrorStatus = GetActivationErrorCode()
                Dim errorDescription As String = GetActivationErrorDescription(errorCode)
                errorDescription = String.Format(Errors.Act2, errorDescription)
                FTLog.ServerError(errorDescription, BackupSettings.DestinationPath, Nothing, BackupSettings.TruncateLogsWhenExceed, BackupSettings.TruncateLogsTo)
                errorDescription = String.Format(Errors.Act1, errorDescription, GetInstallationID)
                FTLog.Error(errorDescription)

                IncreaseErrorCounter(FTErrorCounter.Default.Activation, errorDescription, Nothing)
                FTErrorCounter.Default.Save()
            End If
        Catch ex As Exception
            FTLog.Error(ex)
        End Try
    End Sub

    Private Function GetInstallationID() As String
        ' Starts as an empty string so a failed registry read still returns "" rather than
        ' throwing on ToString.
        Dim wsID As Object = ""
        Try
            RegistryHelper.ReadRegistryValue(CType(1, Short), "Software\braveBex\" & ModuleMains.ProductShortname, "GUID", wsID)
        Catch ex As Exception
            FTLog.Error(ex)
        End Try
        Return wsID.ToString()
    End Function

    Private Function GetActivationCode(Optional ByVal encrypted As Boolean = True) As String
        Try
            Dim wsCode As String
            ' Returns an empty string when no code is stored or when encryption fails; otherwise
            ' the code, encrypted unless the caller passes False.
            If Not String.IsNullOrEmpty(GeneralSettings.ActivationCode) Then
                If encrypted Then
                    wsCode = FTEncryption.EncryptActCode(GeneralSettings.ActivationCode)
                Else
                    wsCode = GeneralSettings.ActivationCode
                End If
            Else
                Return String.Empty
            End If
            Return wsCode
        Catch ex As Exception
            FTLog.Error(ex)
            Return ""
        End Try
    End Function

    Private Function GetActivationErrorDescription(ByVal errorCode As ActivationErrorStatus) As String
        Dim errCd As Integer = CType(errorCode, Integer)
        Dim errDesc As String = String.Empty
        Try
            ' Four known statuses get their own text and every other status shares a fifth. The
            ' result is then wrapped by Errors.Act3 together with the status's numeric value.
            Select Case errorCode
                Case ActivationErrorStatus.KeyNotPresent
                    errDesc = Errors.ActErrCode1
                Case ActivationErrorStatus.RegistrationFailed
                    errDesc = Errors.ActErrCode2
                Case ActivationErrorStatus.InvalidKey
                    errDesc = Errors.ActErrCode3
                Case ActivationErrorStatus.AppNotInititated
                    errDesc = Errors.ActErrCode4
                Case Else
                    errDesc = Errors.ActErrCode5
            End Select
            errDesc = String.Format(Errors.Act3, errDesc, errCd)

            Return errDesc
        Catch ex As Exception
        End Try
    End Function

#End Region

#Region " Close "

    ''' <summary>
    ''' Form closing
    ''' </summary>
    Private Sub FormNewMainFormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            ' Synchronization is stopped first so no backup keeps using the settings window, tray
            ' icon or client torn down below.
            StopSynchronization()

            If FormSettings IsNot Nothing Then
                FormSettings.Visible = False
                FormSettings.formOptions.Visible = False
                FormSettings.Close()
            End If

            NotifyIconTray.Visible = False
            NotifyIconTray.Dispose()
            If _trayIcon IsNot Nothing Then _trayIcon = Nothing

            ' When connected, it waits five seconds, then sends final client info and any
            ' unreported log entries before closing the connection.
            If Client.IsConnected Then
                Thread.Sleep(5000)
                SendClientInfo(Nothing, True, -1, -1L)
                SendLogReportUnreported()
                Client.Close()
            End If

            ' Each image received from the news downloader is disposed before the form goes away.
            For Each object_A As FTAdStruct In ImageList
                object_A.Image.Dispose()
            Next


            Me.ProductLicensing = Nothing

        Catch
        Finally
            FTLog.Information(String.Format(Errors.ApplicationClosed, DateTime.Now))
            FTLog.FlushAndDispose()
            Dim seconds As Integer = 1
            ' Waits at most about ten seconds for busy synchronizers: seconds goes 1 to 10 with
            ' one sleep each, and the loop exits after the tenth sleep. End then terminates the
            ' process whether or not they have finished.
            Do While Me.IsBusy
                Thread.Sleep(1000)
                If seconds = 10 Then Exit Do
                seconds += 1
            Loop
            End
        End Try
    End Sub

#End Region


    Private Sub NewsReceived(sender As Object, e As NewsDownloaderEventArgs) Handles _newsDownloader.OnDataReceived
        ' The received images replace the form's list and are pushed into the settings window.
        ImageList = e.ImageList
        FormSettings.SetImageList()
    End Sub

    Private Sub FormNewMainLoad(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Try
            ' Language is set before any text is shown or logged, so messages use the chosen
            ' language.
            LanguageHelper.SetLanguage()

            Me.Visible = False

            ' The local log is configured from the general settings before the first log entry
            ' below is written.
            DefaultsManager.Initialize(True)
            ' get default settings (old config location)
            Me.ConfigureLocalLog(GeneralSettings.TruncateLogsWhenExceed, GeneralSettings.TruncateLogsTo)


            FTLog.Information(String.Format(Errors.ApplicationStarted, DateTime.Now))
            LogSystemInfo()

            'Check that Outllok is installed
            If RegistryHelper.OutlookFound = False Then
                FTLog.Error(Errors.NoOutlookOrNotDefault)
                MessageBox.Show(Errors.NoOutlookOrNotDefaultMsgBox, Errors.NoOutlookOrNotDefaultMsgBoxTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' Closing the main form ends the program. Application.Exit would raise FormClosing
                ' while it holds the list of open forms, and the End there waits for finalizers
                ' of forms that need that list.
                Close()
                Exit Sub
            End If

            'Check that Redemption is registred
            Try
                ' Logging on and off an RDO session proves Redemption is registered and usable.
                ' Only COMException is treated as "missing"; other errors fall to the outer Catch
                ' and leave the form loaded.
                globalRdoSession = New RDOSessionClass
                globalRdoSession.Logon(Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value)
                globalRdoSession.Logoff()
            Catch ex As COMException
                FTLog.Error(Errors.NoRedemption)
                MessageBox.Show(Errors.NoRedemptionMsgBox, Errors.NoRedemptionMsgBoxTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Close()
                Exit Sub
            End Try

            'Monitoring events
            AddHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf Me.SystemEventsPowerModeChanged

            'Settings
            RegistryHelper.ReadRegistryValue(0, "Software\braveBex\" & ModuleMains.ProductShortname, "ThreadSleep", ModuleMains.ThreadSleepTime)

            'App data
            FTDbProvider.InitDB((Path.Combine(System.IO.Path.Combine(System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), "braveBex"), ModuleMains.ProductShortname), ProductShortname + ".db")))

            'Requested setup
            _trayIcon = New FTTrayIcon
            _trayIcon.Init()

            'Init license
            If Not InitProductLicensing() Then
                'not activated
                If NotActivated = False Then
                    Close()
                    Exit Sub
                End If
            End If

            ' These steps depend on licensing having run, and the menu is built from the profiles
            ' present at this point.
            ConvertScheduling()

            GetLastSyncTime()
            ConnectToService()
            RefreshStartBackupProfiles()

            ChangeStartWithWindowsStatus(GeneralSettings.StartWithWindows)

            'Monitoring
            FTSystemTimeMonitor.StartMonitoring(200L)

            HandleCommandLineParams(My.Application.CommandLineArgs, True)

            ' A fresh settings window is made here, replacing any instance the lazy FormSettings
            ' property may already have created.
            _formSettings = New FormSettings(GeneralSettings, Me)

            ' An interval of one millisecond makes the first news tick fire almost at once.
            NewsTimer.Interval = 1
            NewsTimer.Start()

            NotifyIconTray.Visible = True
            FillTexts()
            UpdateUserInterface()

            GoEnterpriseMenuItem.Visible = True

            'First backup if backup path is empty
            'User haven't defined options before
            If String.IsNullOrEmpty(BackupSettings.DestinationPath) Then
                ShowSettings()
            Else
                ' The timer is set before any immediate start. Settings open only when neither
                ' autostart nor any command-line argument asked for a silent run.
                SetTimer(False, False)

                'Start autobackup (at /options or by GUI)
                If StartImmediately And (IsBusy = False) Then StartSynchronization()

                'No autostart & no command params => open options
                If (_autoStart = False) And (My.Application.CommandLineArgs.Count = 0) Then
                    ShowSettings()
                End If
            End If
            ' Cleared after use so a later pass through this logic does not treat the app as
            ' autostarted.
            _autoStart = False
        Catch ex As Exception
            FTLog.Error(ex)
        End Try
    End Sub

    Friend Sub RefreshStartBackupProfiles()
        ' The parent's click handler is removed first so that, when a submenu is built, clicking
        ' the parent only opens the submenu and does not also start a backup.
        RemoveHandler StartBackupMenuItem.Click, AddressOf StartBackupMenuItemClick

        StartBackupMenuItem.DropDownItems.Clear()

        If GeneralSettings.Profiles IsNot Nothing Then
            ' A submenu is built only when more than one profile is enabled and defined. For
            ' example, with A enabled with a path, B disabled and C enabled without a path, the
            ' count is 2, so A is enabled, B and C are greyed out, and "Start all" is enabled
            ' because of A.
            If GeneralSettings.Profiles.Where(Function(profile) Not profile.Disabled AndAlso Not profile.IsProfileUndefined).Count > 1 Then
                Dim isProfileActive As Boolean = False

                For Each item As FTProfile In GeneralSettings.Profiles
                    If Not item.IsProfileUndefined Then
                        Dim mnuItem As New ToolStripMenuItem(item.Name)
                        mnuItem.Tag = item

                        If Not item.Disabled AndAlso Not String.IsNullOrEmpty(item.DestinationPath) Then
                            mnuItem.Enabled = True
                            isProfileActive = True
                        Else
                            mnuItem.Enabled = False
                        End If

                        AddHandler mnuItem.Click, AddressOf StartBackupMenuItemClick
                        StartBackupMenuItem.DropDownItems.Add(mnuItem)
                    End If
                Next

                StartBackupMenuItem.DropDownItems.Add(New ToolStripSeparator)
                Dim mnuStartAll As New ToolStripMenuItem("Start all")
                mnuStartAll.Enabled = isProfileActive
                ' A Boolean Tag marks the "Start all" entry, while profile entries carry their
                ' FTProfile in Tag.
                mnuStartAll.Tag = True
                AddHandler mnuStartAll.Click, AddressOf StartBackupMenuItemClick
                StartBackupMenuItem.DropDownItems.Add(mnuStartAll)
            End If
        End If

        ' With no submenu the parent item starts the backup itself. The handler check avoids a
        ' second subscription that would start the backup twice per click.
        If Not StartBackupMenuItem.HasDropDownItems Then
            ' make sure that we will not add already added handler
            If Not StartBackupMenuItem.HasEventHandler(ControlExtensions.EventName.Click) Then
                AddHandler StartBackupMenuItem.Click, AddressOf StartBackupMenuItemClick
            End If
            ' Exactly one enabled, defined profile is attached to the parent item; with none, the
            ' Tag is left unchanged.
            If GeneralSettings.Profiles IsNot Nothing AndAlso GeneralSettings.Profiles.Where(Function(profile) Not profile.Disabled AndAlso Not profile.IsProfileUndefined).Count = 1 Then
                StartBackupMenuItem.Tag = GeneralSettings.Profiles.First(Function(profile) Not profile.Disabled AndAlso Not profile.IsProfileUndefined)
            End If
        End If

    End Sub

#Region " System Info "

    Private Sub LogSystemInfo()
        Dim objOutlook As RDOSession = Nothing
        Dim wsOlVersion As String = "Not found"
        Try
            ' A temporary RDO session is created only to read the Outlook version; any failure
            ' leaves "Not found", and the session is released in every case.
            objOutlook = New RDOSessionClass
            wsOlVersion = objOutlook.OutlookVersion
        Catch ex As Exception
        Finally
            FTComObjects.ReleaseComObject(objOutlook)
        End Try

        FTLog.Information(String.Format("System Information: {0} {1} {2} {3} {4}, Outlook {5}, Application runs on {6}", OSVersionInfo.Name, OSVersionInfo.Edition, OSVersionInfo.ServicePack, OSVersionInfo.VersionString, OSVersionInfo.OSBits, wsOlVersion, OSVersionInfo.ProgramBits))
    End Sub

#End Region

#End Region

End Class
End Namespace
