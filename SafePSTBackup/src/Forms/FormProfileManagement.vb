' Shows a modal dialog that lists the backup profiles held in the shared FTSettings and lets the
' user add, retarget, enable or disable, remove, reorder and open the options of each one.
' ShowForm is the entry point: it stores the settings objects in fields, fills the ListView with
' one row per defined profile, keeps that FTProfile in the row's Tag, and then blocks in
' ShowDialog. The editing handlers read the selected row's Tag and change both the underlying
' settings list and the ListView so the two stay in step. They then persist the change with Save.
' The folder dialog helper serves both adding and browsing, and one FormOptions instance is
' created on first use and reused.
Imports JaldaRel.Helpers
Imports JaldaRel.Settings
Imports JaldaRel.CustomUI
Imports JaldaRel.FileSystem
Imports SafePSTMonitor.Common.SpbClient.Data
Imports SafePSTMonitor.Common.Data


Namespace Forms
Public Class FormProfileManagement

#Region "Fields"
    
    ''' <summary>
    ''' Shared with the caller: handlers change its profile lists in place and persist them through
    ''' Save.
    ''' </summary>
    Dim generalSettings As FTSettings 'keep current settings
    Dim formSettings As FormSettings
    ''' <summary>
    ''' Created on first use by either the add path or the settings path, then reused for every
    ''' later options dialog.
    ''' </summary>
    Dim formOptions As FormOptions

#End Region

#Region "Public Procedures"

    ''' <summary>
    ''' With no defined profiles the selection-dependent buttons are disabled; otherwise the first
    ''' row is selected. ShowDialog blocks until the form closes.
    ''' </summary>
    Public Sub ShowForm(ByRef generalSettings As FTSettings, ByRef formSettings As FormSettings)

        LoadTexts()
        Me.generalSettings = generalSettings
        Me.formSettings = formSettings

        Call FillProfileList(generalSettings.Profiles)

        If lvProfiles.Items.Count > 0 Then
            lvProfiles.Items(0).Selected = True
        Else
            Call DisableControls()
        End If

        DestinationDialog.Description = Texts.FormSettings.DestinationPathDialogDescription

        lvProfiles.Select()

        ' The settings form becomes the owner, so this dialog stays tied to it.
        Me.Owner = formSettings
        tsManageBar.Renderer = New FTToolStripRenderer()
        Me.ShowDialog()

    End Sub

#End Region

#Region "Private Procedures"

    Private Sub LoadTexts()
        'Fill all texts with values from resources
        Me.Text = Texts.FormProfileManagement.Title
        lblSelectDestination.Text = Texts.FormProfileManagement.Description

        tsBtnAdd.Text = Texts.FormProfileManagement.ToolStripAdd
        tsBtnBrowse.Text = Texts.FormProfileManagement.ToolStripBrowse
        tsBtnRemove.Text = Texts.FormProfileManagement.ToolStripDelete
        tsBtnSettings.Text = Texts.FormProfileManagement.ToolStripSettings
        tsBtnStatusChange.Text = Texts.FormProfileManagement.ToolStripEnable

        lvProfiles.Columns(0).Text = Texts.FormProfileManagement.ListColumnName
        lvProfiles.Columns(1).Text = Texts.FormProfileManagement.ListColumnStatus

        btnClose.Text = Texts.FormProfileManagement.ButtonClose
        btnHelp.Text = Texts.FormProfileManagement.ButtonHelp

    End Sub

    ''' <summary>
    ''' Add, close and help are left alone, so a profile can still be added when the list is empty.
    ''' </summary>
    Private Sub EnableControls()
        tsBtnSettings.Enabled = True
        tsBtnBrowse.Enabled = True
        tsBtnStatusChange.Enabled = True
        tsBtnRemove.Enabled = True
        tsBtnMoveUp.Enabled = True
        tsBtnMoveDown.Enabled = True
    End Sub

    Private Sub DisableControls()
        tsBtnSettings.Enabled = False
        tsBtnBrowse.Enabled = False
        tsBtnStatusChange.Enabled = False
        tsBtnRemove.Enabled = False
        tsBtnMoveUp.Enabled = False
        tsBtnMoveDown.Enabled = False
    End Sub

    ''' <summary>
    ''' Builds a row whose Tag is the FTProfile itself; every handler later casts the Tag back to
    ''' reach the profile. The tooltip shows the destination path and the second column shows the
    ''' enabled or disabled text.
    ''' </summary>
    Private Function AddListViewItem(ByRef profile As FTProfile) As ListViewItem
        'add new item to list
        Dim lvItem As New ListViewItem(profile.Name) With {.Tag = profile, .ToolTipText = profile.DestinationPath}
        If profile.Disabled Then
            lvItem.SubItems.Add(New ListViewItem.ListViewSubItem(lvItem, Texts.FormProfileManagement.ItemStatusDisabled))
        Else
            lvItem.SubItems.Add(New ListViewItem.ListViewSubItem(lvItem, Texts.FormProfileManagement.ItemStatusEnabled))
        End If
        Return lvItem
    End Function

    ''' <summary>
    ''' Profiles reported as undefined are skipped, so list positions can differ from positions in
    ''' the settings list; the move handlers allow for that by locating neighbours with IndexOf.
    ''' </summary>
    Private Sub FillProfileList(ByVal profileList As IEnumerable(Of FTProfile))
        'load profiles list
        lvProfiles.Items.Clear()
        For Each profile As FTProfile In profileList
            If Not profile.IsProfileUndefined Then
                lvProfiles.Items.Add(AddListViewItem(profile))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns True and writes the new path only when the dialog is confirmed with a non-empty path
    ''' that differs, ignoring case, from the current destination and that PathHelper reports as an
    ''' existing directory with no error. For example, choosing C:\Backup when the destination is
    ''' c:\backup returns False and leaves the profile unchanged.
    ''' </summary>
    Private Function ShowFolderBrowseDialog(ByRef profile As FTProfile, ByVal startPath As String) As Boolean
        'Show folder browse dialog to set new destination path for profile
        Dim ReturnedError As PathHelper.PathErrors
        DestinationDialog.SelectedPath = startPath
        If ((DestinationDialog.ShowDialog(Me) = Windows.Forms.DialogResult.OK) AndAlso Not String.IsNullOrEmpty(DestinationDialog.SelectedPath) AndAlso
            ((Not profile.DestinationPath.ToLower().Equals(DestinationDialog.SelectedPath.ToLower())) AndAlso PathHelper.DirectoryExists(DestinationDialog.SelectedPath, ReturnedError) AndAlso
             ReturnedError = 0)) Then
            profile.DestinationPath = DestinationDialog.SelectedPath
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region "Event Handlers"

#Region "Buttons"

    Private Sub BtnCloseClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' A nonzero selection count converts to True. With three rows and index 2 selected, ActiveUp
    ''' is True and ActiveDown is False, so only move up stays enabled; with a single row both are
    ''' False.
    ''' </summary>
    Private Sub LvProfilesSelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lvProfiles.SelectedIndexChanged
        'change status change button text according with profile status
        If lvProfiles.SelectedItems.Count Then
            If (CType(lvProfiles.SelectedItems(0).Tag, FTProfile).Disabled) Then
                tsBtnStatusChange.Text = Texts.FormProfileManagement.ToolStripEnable
            Else
                tsBtnStatusChange.Text = Texts.FormProfileManagement.ToolStripDisable
            End If

            Dim ActiveUp As Boolean = lvProfiles.SelectedItems(0).Index <> 0
            Dim ActiveDown As Boolean = lvProfiles.SelectedItems(0).Index <> (lvProfiles.Items.Count - 1)

            If ActiveDown <> tsBtnMoveDown.Enabled Then
                tsBtnMoveDown.Enabled = ActiveDown
            End If

            If ActiveUp <> tsBtnMoveUp.Enabled Then
                tsBtnMoveUp.Enabled = ActiveUp
            End If
        End If
    End Sub

    Private Sub TsBtnAddClick(ByVal sender As Object, ByVal e As EventArgs) Handles tsBtnAdd.Click
        ' Both failure paths below remove the last entry of the settings profile list, which
        ' relies on the new profile being that last entry.
        Dim newProfile As New FTProfile(generalSettings.GetSettings, False, String.Empty)

        If (ShowFolderBrowseDialog(newProfile, String.Empty)) Then
            'Add returned profile to general settings
            newProfile.Name = NameHelper.GetIndexedName(Profile.ValidateName(newProfile.DestinationPath), (From x As FTProfile In generalSettings.Profiles Select x.Name).ToList)
            'Try to find first Undefined profile
            Dim UndefinedProfile As FTProfile = Nothing
            ' Only the first undefined profile is used; its options seed the new profile and its
            ' entry is then removed from settings, so the new profile takes its place.
            For Each Profile In generalSettings.Profiles
                If Profile.IsProfileUndefined Then
                    UndefinedProfile = Profile
                    Exit For
                End If
            Next
            'If found
            If Not UndefinedProfile Is Nothing Then
                'Move it's values to new profile
                newProfile.Profile.AdminEmail = UndefinedProfile.Profile.AdminEmail
                ' Every option listed here is copied from the undefined profile; any option not in
                ' this list keeps the value the constructor gave the new profile.
                newProfile.Profile.BackupType = UndefinedProfile.Profile.BackupType
                newProfile.Profile.Connections = UndefinedProfile.Profile.Connections
                newProfile.Profile.CreateDestinationPath = UndefinedProfile.Profile.CreateDestinationPath
                newProfile.Profile.CreateNewPSTOnFileCopy = UndefinedProfile.Profile.CreateNewPSTOnFileCopy
                newProfile.Profile.CreatePST = UndefinedProfile.Profile.CreatePST
                newProfile.Profile.DeleteDeletedFolders = UndefinedProfile.Profile.DeleteDeletedFolders
                newProfile.Profile.DeleteDeletedItems = UndefinedProfile.Profile.DeleteDeletedItems
                newProfile.Profile.DeleteDeletedPSTFiles = UndefinedProfile.Profile.DeleteDeletedPSTFiles
                newProfile.Profile.DestinationFolderCheck = UndefinedProfile.Profile.DestinationFolderCheck
                newProfile.Profile.DestinationFolderCheckInterval = UndefinedProfile.Profile.DestinationFolderCheckInterval
                newProfile.Profile.DestinationFolderRequiredSpace = UndefinedProfile.Profile.DestinationFolderRequiredSpace
                newProfile.Profile.EnableHistoryBackup = UndefinedProfile.Profile.EnableHistoryBackup
                newProfile.Profile.FailuresLimit = UndefinedProfile.Profile.FailuresLimit
                newProfile.Profile.FileNameFilters = UndefinedProfile.Profile.FileNameFilters
                newProfile.Profile.HistoryScheduling = UndefinedProfile.Profile.HistoryScheduling
                newProfile.Profile.LimitBackupCount = UndefinedProfile.Profile.LimitBackupCount
                newProfile.Profile.LimitBackupSpace = UndefinedProfile.Profile.LimitBackupSpace
                newProfile.Profile.PSTToBackup = UndefinedProfile.Profile.PSTToBackup
                newProfile.Profile.PasswordMode = UndefinedProfile.Profile.PasswordMode
                newProfile.Profile.Scheduling = UndefinedProfile.Profile.Scheduling
                newProfile.Profile.ServerLogPath = UndefinedProfile.Profile.ServerLogPath
                newProfile.Profile.SkipFolders = UndefinedProfile.Profile.SkipFolders
                newProfile.Profile.SkipNonLocalPSTs = UndefinedProfile.Profile.SkipNonLocalPSTs
                newProfile.Profile.SourcePath = UndefinedProfile.Profile.SourcePath
                newProfile.Profile.SyncCustomForms = UndefinedProfile.Profile.SyncCustomForms
                newProfile.Profile.SyncInLastMonths = UndefinedProfile.Profile.SyncInLastMonths
                newProfile.Profile.SyncInLastMonthsCalendar = UndefinedProfile.Profile.SyncInLastMonthsCalendar
                newProfile.Profile.SyncInLastMonthsJournal = UndefinedProfile.Profile.SyncInLastMonthsJournal
                newProfile.Profile.SyncInLastMonthsMails = UndefinedProfile.Profile.SyncInLastMonthsMails
                newProfile.Profile.SyncInLastMonthsTasks = UndefinedProfile.Profile.SyncInLastMonthsTasks
                newProfile.Profile.SyncPrivateItems = UndefinedProfile.Profile.SyncPrivateItems
                newProfile.Profile.TruncateLogsTo = UndefinedProfile.Profile.TruncateLogsTo
                newProfile.Profile.TruncateLogsWhenExceed = UndefinedProfile.Profile.TruncateLogsWhenExceed
                newProfile.Profile.UseShadowCopy = UndefinedProfile.Profile.UseShadowCopy
                'And remove it from settings
                generalSettings.GetSettings.Profiles.Remove(UndefinedProfile.Profile)
            End If

            ' Controls are enabled here because the list may have been empty before this add.
            Call EnableControls()

            lvProfiles.Items.Add(AddListViewItem(newProfile)).Selected = True

            ' The options dialog opens only when the profile count, taken after the undefined
            ' entry was removed, is above one. If that dialog ends with anything other than OK,
            ' the last settings entry and the selected row are both removed.
            If generalSettings.Profiles.Count > 1 Then
                If formOptions Is Nothing Then
                    formOptions = New FormOptions
                End If
                If formOptions.ShowForm(generalSettings, CType(lvProfiles.SelectedItems(0).Tag, FTProfile), formSettings, True) <> Windows.Forms.DialogResult.OK Then
                    generalSettings.GetSettings.Profiles.RemoveAt(generalSettings.GetSettings.Profiles.Count - 1)
                    lvProfiles.Items.RemoveAt(lvProfiles.SelectedItems(0).Index)
                End If
            End If

            ' Settings are saved whether or not the options dialog was accepted.
            generalSettings.Save("", Nothing)
        Else
            'remove last profile
            generalSettings.GetSettings.Profiles.RemoveAt(generalSettings.GetSettings.Profiles.Count - 1)
        End If
    End Sub

    Private Sub TsBtnSettingsClick(ByVal sender As Object, ByVal e As EventArgs) Handles tsBtnSettings.Click
        'show form for update settings of currently selected profile
        ShowProfileSettings()
    End Sub

    Private Sub TsBtnBrowseClick(ByVal sender As Object, ByVal e As EventArgs) Handles tsBtnBrowse.Click
        'change current destination path for profile
        If lvProfiles.SelectedItems.Count Then
            Dim profile As FTProfile = CType(lvProfiles.SelectedItems(0).Tag, FTProfile)
            ' Passing the current path both preselects it in the dialog and makes choosing it
            ' again return False, so nothing is saved.
            If (ShowFolderBrowseDialog(profile, profile.DestinationPath)) Then
                generalSettings.Save("", Nothing)
            End If
        End If
    End Sub

    Private Sub TsBtnStatusChangeClick(ByVal sender As Object, ByVal e As EventArgs) Handles tsBtnStatusChange.Click
        'change currently selected profile status
        If lvProfiles.SelectedItems.Count Then
            ' The toggle updates the profile, the status column and the button caption together
            ' before saving.
            Dim profile As FTProfile = CType(lvProfiles.SelectedItems(0).Tag, FTProfile)
            profile.Disabled = Not profile.Disabled
            If profile.Disabled Then
                lvProfiles.SelectedItems(0).SubItems(1).Text = Texts.FormProfileManagement.ItemStatusDisabled
                tsBtnStatusChange.Text = Texts.FormProfileManagement.ToolStripEnable
            Else
                lvProfiles.SelectedItems(0).SubItems(1).Text = Texts.FormProfileManagement.ItemStatusEnabled
                tsBtnStatusChange.Text = Texts.FormProfileManagement.ToolStripDisable
            End If
            generalSettings.Save("", Nothing)
        End If
    End Sub

    Private Sub TsBtnRemoveClick(ByVal sender As Object, ByVal e As EventArgs) Handles tsBtnRemove.Click
        'remove profile
        If lvProfiles.SelectedItems.Count Then
            If DialogResult.Yes = MessageBox.Show(Me, Texts.FormProfileManagement.MessageProfileRemove, "Safe PST Backup", MessageBoxButtons.YesNo, MessageBoxIcon.Information) Then
                ' The list position is used only for the list. The settings entry is the profile
                ' held in the item's Tag.
                Dim Index As Integer = lvProfiles.SelectedItems(0).Index
                ' The name is read before removal because it is reported to the main form after
                ' the save.
                Dim ProfileName As String = CType(lvProfiles.SelectedItems(0).Tag, FTProfile).Profile.Name
                generalSettings.GetSettings.Profiles.Remove(CType(lvProfiles.SelectedItems(0).Tag, FTProfile).Profile)
                lvProfiles.Items.RemoveAt(Index)
                generalSettings.Save("", Nothing)
                ' The main form is told the profile was removed only after the settings are saved.
                formSettings.mainForm.SendClientStatus(ProfileName, ClientStatus.Removed)
                ' Removing the last row disables the selection buttons, since no profile is left
                ' to act on.
                If lvProfiles.Items.Count = 0 Then
                    Call DisableControls()
                End If
            End If
        End If
    End Sub

    Private Sub TsBtnMoveUpClick(ByVal sender As Object, ByVal e As EventArgs) Handles tsBtnMoveUp.Click
        If (lvProfiles.SelectedItems.Count AndAlso lvProfiles.SelectedItems(0).Index <> 0) Then
            'select item with curent index
            Dim lvItem As ListViewItem = lvProfiles.SelectedItems(0)
            Dim index As Integer = lvItem.Index
            'change positions of current item and it's previous
            generalSettings.GetSettings.Profiles.Remove((CType(lvItem.Tag, FTProfile)).Profile)
            ' The profile is reinserted just before its upper neighbour's position in settings,
            ' not at a list index. With settings [A, B, C] and C selected, removing C gives [A,
            ' B], IndexOf(B) is 1, and inserting there gives [A, C, B].
            generalSettings.GetSettings.Profiles.Insert(generalSettings.GetSettings.Profiles.IndexOf(CType(lvProfiles.Items(index - 1).Tag, FTProfile).Profile), (CType(lvItem.Tag, FTProfile)).Profile)
            lvProfiles.Items.RemoveAt(index)
            ' The row is rebuilt from the same profile instead of being moved, and selecting it
            ' refreshes the move buttons for the new position.
            lvProfiles.Items.Insert(index - 1, AddListViewItem(CType(lvItem.Tag, FTProfile))).Selected = True
            generalSettings.Save("", Nothing)
        End If
    End Sub

    Private Sub TsBtnMoveDownClick(ByVal sender As Object, ByVal e As EventArgs) Handles tsBtnMoveDown.Click
        If lvProfiles.SelectedItems.Count AndAlso lvProfiles.SelectedItems(0).Index <> lvProfiles.Items.Count - 1 Then
            'select item with curent index
            Dim lvItem As ListViewItem = lvProfiles.SelectedItems(0)
            Dim index As Integer = lvItem.Index
            'change positions of current item and it's next
            generalSettings.GetSettings.Profiles.Remove((CType(lvItem.Tag, FTProfile)).Profile)
            ' The profile is reinserted just after its lower neighbour. With settings [A, B, C]
            ' and A selected, removing A gives [B, C], IndexOf(B) + 1 is 1, and inserting there
            ' gives [B, A, C].
            generalSettings.GetSettings.Profiles.Insert(generalSettings.GetSettings.Profiles.IndexOf(CType(lvProfiles.Items(index + 1).Tag, FTProfile).Profile) + 1, (CType(lvItem.Tag, FTProfile)).Profile)
            lvProfiles.Items.RemoveAt(index)
            lvProfiles.Items.Insert(index + 1, AddListViewItem(CType(lvItem.Tag, FTProfile))).Selected = True
            generalSettings.Save("", Nothing)
        End If
    End Sub

#End Region

    Private Sub pnlProfileManagementPaint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles pnlProfileManagement.Paint
        'show border around context panel
        Dim rect As Rectangle = pnlProfileManagement.ClientRectangle
        ' DrawRectangle covers Width + 1 by Height + 1 pixels, so shrinking by one keeps the right
        ' and bottom edges inside the client area.
        rect.Width -= 1
        rect.Height -= 1
        e.Graphics.DrawRectangle(SystemPens.ActiveBorder, rect)
    End Sub

    Private Sub lvProfilesDoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles lvProfiles.DoubleClick
        If lvProfiles.SelectedItems.Count > 0 Then
            ShowProfileSettings()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilding the list first refreshes names and status from settings, and the previous index
    ''' is then reselected, which expects the rebuild to yield at least that many rows. FormOptions
    ''' is opened with False for an existing profile, unlike True on the add path, and its result is
    ''' not used here.
    ''' </summary>
    Private Sub ShowProfileSettings()
        'show form for update settings of currently selected profile
        If lvProfiles.SelectedItems.Count Then
            If formOptions Is Nothing Then
                formOptions = New FormOptions
            End If
            Dim SelectedIndex As Integer = lvProfiles.SelectedItems(0).Index
            FillProfileList(generalSettings.Profiles)
            lvProfiles.Items(SelectedIndex).Selected = True
            formOptions.ShowForm(generalSettings, CType(lvProfiles.SelectedItems(0).Tag, FTProfile), formSettings, False)
        End If
    End Sub

    Private Sub btnHelpClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnHelp.Click
        Try
            ' Help opens on this dialog's topic page through the main form's licensing object; any
            ' exception is caught so it does not leave the click handler.
            formSettings.mainForm.ProductLicensing.ShowContextHelp("Profile_Management.htm")
        Catch ex As Exception

        End Try
    End Sub

#End Region

End Class
End Namespace
