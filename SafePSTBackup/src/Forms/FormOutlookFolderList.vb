' Shows one PST store's folder tree with check boxes and turns the unchecked folders into that
' store's skip filter for a backup profile. Initialize starts a BackgroundWorker whose DoWork
' opens the store through Redemption under a file lock and loads the saved filter, or the default
' skip list when none is saved. It then builds the whole TreeNode tree off-screen before
' AddFolderNode and SetTitle marshal it onto the UI thread. Each node is keyed by folder EntryID
' and tagged with an FTNodeTag holding the folder path. The filter code turns those paths into
' entries without the top name and saves them through FolderFilterManager.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Linq
Imports JaldaRel.CustomUI
Imports JaldaRel.FileSystem
Imports JaldaRel.Helpers
Imports JaldaRel.Utils
Imports System.ComponentModel
Imports Redemption
Imports JaldaRel.StoreProvider
Imports JaldaRel.Log

Namespace Forms
Public Class FormOutlookFolderList

    ''' <summary>
    ''' Both delegates let AddFolderNode and SetTitle re-invoke themselves on the UI thread when the
    ''' worker calls them.
    ''' </summary>
    Private Delegate Sub AddFolderNodeDelegate(ByRef StoreRoot As System.Windows.Forms.TreeNode)
    Private Delegate Sub SetTitleDelegate(ByVal title As String)

    ''' <summary>
    ''' Summary of a node's children; Initialize maps Checked to All, Indeterminate to Some and
    ''' anything else to None.
    ''' </summary>
    Private Enum FTSubNodesSelection
        None
        Some
        All
    End Enum
    ''' <summary>
    ''' Maps each default folder's EntryID (the key) to its rdoDefaultFolders kind;
    ''' CreateDefaultFolderCollection rebuilds it on every load, and icon selection reads it.
    ''' </summary>
    Private DefaultFolderCollection As Collection
    ''' <summary>
    ''' Runs FillFolderListEx off the UI thread; its Boolean result decides in RunWorkerCompleted
    ''' whether the dialog closes.
    ''' </summary>
    Private WithEvents FoldersLoader As BackgroundWorker
    Private Property FilterManager As FolderFilterManager
    Private _FolderFilters As List(Of Folder)
    Private Property FolderFilters() As List(Of Folder)
        Get
            Return _FolderFilters
        End Get
        Set(ByVal value As List(Of Folder))
            _FolderFilters = value
        End Set
    End Property
    ''' <summary>
    ''' Folders skipped by the default settings for this store; filled only when no saved filter
    ''' exists, and read only while IsDefaultFilter is True.
    ''' </summary>
    Private ignoredStoreFolders As List(Of Folder)
    Private _FilterChanged As Boolean = False
    Private Property FilterChanged() As Boolean
        Get
            Return _FilterChanged
        End Get
        Set(ByVal value As Boolean)
            _FilterChanged = value
        End Set
    End Property

    Private pstStoreValue As FTStoreAgent.PstStore

    Public Property PSTStore() As FTStoreAgent.PstStore
        Get
            Return pstStoreValue
        End Get
        Set(ByVal value As FTStoreAgent.PstStore)
            pstStoreValue = value
        End Set
    End Property

    ''' <summary>
    ''' Reset to False by Initialize and set True once the filter walk meets any checked node.
    ''' </summary>
    Private isEnabledValue As Boolean
    Public Property IsEnabled() As Boolean
        Get
            Return isEnabledValue
        End Get
        Set(ByVal value As Boolean)
            isEnabledValue = value
        End Set
    End Property


    Private nodeSelection As FTSubNodesSelection
    Private Property SubNodesSelection() As FTSubNodesSelection
        Get
            Return nodeSelection
        End Get
        Set(ByVal value As FTSubNodesSelection)
            nodeSelection = value
        End Set
    End Property

    Sub New()
        RemovePST = False
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' True when the tree was loaded from the default skip list instead of a saved filter for this
    ''' PST path; decides which source FolderIsIgnored consults and whether saving is conditional.
    ''' </summary>
    Private _IsDefaultFilter As Boolean
    Private Property IsDefaultFilter() As Boolean
        Get
            Return _IsDefaultFilter
        End Get
        Set(ByVal value As Boolean)
            _IsDefaultFilter = value
        End Set
    End Property

    ''' <summary>
    ''' The profile whose skipped folders the list shows and saves: its backup reads them.
    ''' </summary>
    Public Property ProfileName As String = String.Empty

    ''' <summary>
    ''' Set True when every node in the tree is unchecked and the store's filter gets deleted.
    ''' </summary>
    Private _RemovePST As Boolean
    Public Property RemovePST() As Boolean
        Get
            Return _RemovePST
        End Get
        Set(ByVal value As Boolean)
            _RemovePST = value
        End Set
    End Property

    ''' <summary>
    ''' ProfileName must be set before this call, because the FolderFilterManager built here reads
    ''' it. PSTStore is assigned before FillTexts, which reads its Name and Path. The OK button
    ''' stays disabled until the worker finishes.
    ''' </summary>
    Public Sub Initialize(ByVal store As FTStoreAgent.PstStore?, ByVal checkState As System.Windows.Forms.CheckState)

        IsEnabled = False
        Me.PSTStore = store
        If checkState = CheckState.Checked Then
            Me.SubNodesSelection = FTSubNodesSelection.All
        ElseIf checkState = CheckState.Indeterminate Then
            Me.SubNodesSelection = FTSubNodesSelection.Some
        Else
            Me.SubNodesSelection = FTSubNodesSelection.None
        End If
        FillTexts()
        ' TreeNode.FullPath joins node texts with this separator instead of the default backslash,
        ' so folder names that contain a backslash do not split.
        TreeViewOutlookFolders.PathSeparator = Convert.ToString(ChrW(2))

        ' A fresh manager and worker on each call; the worker is started last, after every field
        ' it reads has been set.
        Me.FilterManager = New FolderFilterManager(GetSettingsFolder(), ProfileName)
        FoldersLoader = New BackgroundWorker()
        FoldersLoader.WorkerSupportsCancellation = True
        waitAnimation.Visible = True
        ButtonOK.Enabled = False
        FoldersLoader.RunWorkerAsync()
    End Sub

    Private IgnoreCheckEvent As Boolean = False

    Private Sub FillTexts()
        Try
            Text = LanguageHelper.GetString(Name, "Me.Text")
            ' Falls back to the file name without extension when the store has no name, e.g. a
            ' path ending in "archive.pst" gives "archive". Any failure is logged and leaves the
            ' designer texts.
            If Not String.IsNullOrEmpty(PSTStore.Name) Then
                lblTitle.Text = String.Format(LanguageHelper.GetString(Name, "lblTitle.Text"), PSTStore.Name)
            Else
                lblTitle.Text = String.Format(LanguageHelper.GetString(Name, "lblTitle.Text"), IO.Path.GetFileNameWithoutExtension(PSTStore.Path))
            End If
            lblDescription.Text = LanguageHelper.GetString(Name, "lblDescription.Text")
            ButtonHelp.Text = LanguageHelper.GetString(Name, "ButtonHelp.Text")
            ButtonOK.Text = LanguageHelper.GetString(Name, "ButtonOK.Text")
            ButtonCancel.Text = LanguageHelper.GetString(Name, "ButtonCancel.Text")
        Catch ex As Exception
            FTLog.Error(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Decides a folder's initial check state from the folder path without its top name. Default
    ''' mode looks it up in ignoredStoreFolders; otherwise it looks it up in the saved filter for
    ''' this PST path. Any exception, including a missing filter entry, returns False, so the folder
    ''' shows as checked.
    ''' </summary>
    Private Function FolderIsIgnored(ByRef rdoFolder As RDOFolder, ByRef node As TreeNode)
        Try
            If IsDefaultFilter Then
                If Me.ignoredStoreFolders.Contains(New Folder(FTOutlookProvider.PathWithoutTopName(CType(rdoFolder, RDOFolder2).FolderPath), False)) Then
                    Return True
                End If
            Else
                If Me.FilterManager.Filters.Item(Me.PSTStore.Path).Contains(FTOutlookProvider.PathWithoutTopName(CType(rdoFolder, RDOFolder2).FolderPath)) Then
                    Return True
                End If
            End If
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Same default-list test as FolderIsIgnored, but it reads the path from the node's FTNodeTag;
    ''' nodes without a tag or with a failing lookup count as not ignored.
    ''' </summary>
    Private Function FolderIsIgnoredDefault(ByRef node As TreeNode)
        Try
            If node.Tag IsNot Nothing Then
                Dim NodeTagData As FTNodeTag
                NodeTagData = DirectCast(node.Tag, FTNodeTag)
                If Me.ignoredStoreFolders.Contains(New Folder(FTOutlookProvider.PathWithoutTopName(NodeTagData.FolderPath), False)) Then
                    Return True
                End If
            End If
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Runs on the worker thread and returns True when the tree was built. It returns False when
    ''' the store cannot be opened or an outer step throws; that makes RunWorkerCompleted close the
    ''' dialog with Cancel.
    ''' </summary>
    Private Function FillFolderListEx(ByVal Value As Boolean) As Boolean
        Try
            Dim oSession As New RDOSession

            Dim passwordAlways As Boolean = True
            ' The agent gets True only when the password mode setting is exactly "AskAndStore".
            passwordAlways = FormMain.BackupSettings.PasswordMode.ToString().Equals("AskAndStore")

            Dim LoginDialog As Boolean = False

            Dim LoginUI As Boolean = False

            Dim MyAgent As New FTStoreAgent(passwordAlways, LoginUI, True, "")

            ' The worker runs this, so the tree is changed on the thread that owns it.
            Me.InvokeEx(Function(x)
                            TreeViewOutlookFolders.Nodes.Clear()
                            TreeViewOutlookFolders.CheckBoxes = True
                        End Function)

            ' The file lock on the PST path is held for the whole store read, including the tree
            ' walk, and is released when the Using block ends.
            Using FL As New FileTimeLock(PSTStore.Path)

                ' A store that cannot be opened is turned into an exception, so the outer Catch
                ' logs it and returns False.
                Dim Store As RDOStore = MyAgent.GetStore(oSession, PSTStore.Path, False)
                If Store Is Nothing Then
                    Throw New Exception("Could not login to Store : " & PSTStore.Path)
                End If

                CreateDefaultFolderCollection(Store)

                ' A saved filter for this PST path wins; otherwise the default skip-folder setting
                ' is resolved against this store and IsDefaultFilter switches the lookups to that
                ' list.
                If Me.FilterManager.Filters(Me.PSTStore.Path) IsNot Nothing Then
                    Me.FolderFilters = Me.FilterManager.Filters.Item(Me.PSTStore.Path).Folders
                    Me.IsDefaultFilter = False
                Else
                    Me.FolderFilters = New List(Of Folder)()
                    Me.ignoredStoreFolders = New List(Of Folder)()
                    Me.ignoredStoreFolders = FTOutlookProvider.GetIgnoredFolders(FormMain.BackupSettings.Default.SkipFolders, Store)
                    Me.IsDefaultFilter = True

                End If

                Try
                    Dim StoreName As String = Nothing
                    If Store IsNot Nothing Then
                        StoreName = Store.Name
                        SetTitle(String.Format(LanguageHelper.GetString(Name, "lblTitle.Text"), StoreName))
                    End If

                    Try
                        Dim RootNode As TreeNode = Nothing
                        RootNode = New TreeNode(StoreName)
                        ' The root node carries the store ID and an empty folder path; the filter
                        ' walk skips empty paths, so the root's own state is stored separately as
                        ' the root entry.
                        RootNode.Tag = New FTNodeTag(FTOutlookProvider.GetStoreID(Store), "")
                        ListStoreFolders(RootNode, Store)
                        AddFolderNode(RootNode)
                    Catch oEx As System.Exception
                    End Try

                    ' Errors while building or adding the tree are swallowed above and do not turn
                    ' the result to False.
                    If Store IsNot Nothing Then
                        FTComObjects.ReleaseComObject(Store)
                    End If

                    ' Two collect-and-wait rounds run unless NoGC is set; objects freed by
                    ' finalizers in the first round can only be collected in the second.
                    If Not NoGC Then
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End If

                    If Not NoGC Then
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End If

                Catch ephh As System.Exception
                    FTLog.Error(ephh.Message)
                    Return False
                End Try

                Return True

            End Using
        Catch ex As System.Exception
            FTLog.Error(ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The root node starts checked unless the saved filter holds a root entry; in default mode it
    ''' is always checked. GetFoldersEx then fills the tree from the top-of-information-store
    ''' folder, and that folder is released afterwards.
    ''' </summary>
    Private Sub ListStoreFolders(ByRef rootNode As TreeNode, ByRef Store As RDOStore)
        Dim rootFolder As RDOFolder = Nothing
        If Store IsNot Nothing Then
            rootFolder = Store.IPMRootFolder
        End If
        If Not Me.IsDefaultFilter Then
            rootNode.Checked = Not Me.FilterManager.Filters.Item(Me.PSTStore.Path).ContainsRoot()
        Else
            rootNode.Checked = True
        End If
        Dim level As Integer = 0
        GetFoldersEx(rootFolder, rootNode, True, level)
        rootNode.Expand()
        FTComObjects.ReleaseComObject(rootFolder)
        rootFolder = Nothing
    End Sub

    ''' <summary>
    ''' Returns True only for a public-folders store; a null store or any failure reading StoreKind
    ''' gives False.
    ''' </summary>
    Private Function GetIsPublicFolders(ByRef Store As RDOStore) As Boolean
        Dim Ret As Boolean = False
        Try
            If Store Is Nothing Then
                Return False
            End If
            Dim uStoreKind As Redemption.TxStoreKind
            uStoreKind = Store.StoreKind
            If uStoreKind = TxStoreKind.skPublicFolders Then
                Ret = True
            End If
        Catch ex As System.Exception
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' A node without a parent raises inside the Try, so top-level nodes report False.
    ''' </summary>
    Private Function IsRootNodeChecked(ByRef node As TreeNode)
        Try
            Return node.Parent.Checked
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Recursive loader that looks up the parent node under NewNode by RootFolder's EntryID and
    ''' adds each child folder beneath it. When Value is True, a child is checked unless its node
    ''' key is in IgnoredFolders; when False, every child is unchecked. Errors on one child are
    ''' logged and the loop continues.
    ''' </summary>
    Private Sub GetFolders(ByRef RootFolder As RDOFolder, ByRef NewNode As TreeNode, ByRef IgnoredFolders As Dictionary(Of String, FTIgnoredFolder), ByVal Value As Boolean)

        Dim i As Integer
        Dim oNode As TreeNode
        Dim tmpRDOFolders As RDOFolders = Nothing

        Try
            If RootFolder IsNot Nothing Then
                tmpRDOFolders = RootFolder.Folders
            Else
                Throw New Exception("RootFolder Is Nothing")
            End If

            System.Windows.Forms.Application.DoEvents()

            If tmpRDOFolders IsNot Nothing Then
                If tmpRDOFolders.Count > 0 Then
                    System.Windows.Forms.Application.DoEvents()
                    tmpRDOFolders.MAPITable.Sort(&H3001001E, False)
                    System.Windows.Forms.Application.DoEvents()
                    For i = 1 To tmpRDOFolders.Count
                        Try
                            Dim iNode As TreeNode
                            If NewNode IsNot Nothing Then
                                ' Nodes are keyed by EntryID, so Nodes.Item(key) finds the parent
                                ' node added for this folder; a missing key gives Nothing and the
                                ' child is skipped through the exception below.
                                oNode = NewNode.Nodes.Item(RootFolder.EntryID)
                            Else
                                Throw New Exception("NewNode Is Nothing")
                            End If

                            If oNode IsNot Nothing Then

                                With tmpRDOFolders.Item(i)
                                    If DefaultFolderCollection.Contains(.EntryID) Then
                                        iNode = oNode.Nodes.Add(.EntryID, .Name, GetDefaultFolderIcon(.EntryID))
                                        iNode.SelectedImageIndex = GetDefaultFolderIcon(.EntryID)
                                    Else
                                        ' Folders that are not defaults get an image index from
                                        ' their item type offset by 9, e.g. item type 2 gives
                                        ' index 11.
                                        iNode = oNode.Nodes.Add(.EntryID, .Name, .DefaultItemType + 9)
                                        iNode.SelectedImageIndex = .DefaultItemType + 9
                                    End If
                                    If Value Then
                                        If Not IgnoredFolders.ContainsKey(iNode.Name) Then
                                            iNode.Checked = True
                                            iNode.EnsureVisible()
                                        End If
                                    Else
                                        iNode.Checked = False
                                    End If
                                End With
                            Else
                                Throw New Exception("oNode Is Nothing")
                            End If
                            System.Windows.Forms.Application.DoEvents()
                            GetFolders(tmpRDOFolders.Item(i), oNode, IgnoredFolders, Value)
                            System.Windows.Forms.Application.DoEvents()
                        Catch ephh As System.Exception
                            FTLog.Error(ephh.Message)
                        End Try
                    Next
                    ' Exit Sub still runs the Finally block, which releases the folder objects.
                    Exit Sub
                End If
            Else
                Throw New Exception("tmpRDOFolders Is Nothing")
            End If
        Catch ephh As System.Exception
            FTLog.Error(ephh.Message)
            Exit Sub
        Finally
            ' RootFolder is passed ByRef, so releasing it here and setting it to Nothing also
            ' clears the caller's variable.
            oNode = Nothing
            ModuleMains.ReleaseComObject(tmpRDOFolders)
            ModuleMains.ReleaseComObject(RootFolder)
            RootFolder = Nothing
            tmpRDOFolders = Nothing
            Try
                If Not NoGC Then
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                End If
            Catch

            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Depth-first walk that adds one node per visible child folder, in the table's sorted order,
    ''' under rootNode. Each node is keyed by EntryID, checked unless FolderIsIgnored says
    ''' otherwise, and tagged with its full folder path before its own children are loaded. COM
    ''' objects for each child are released once its subtree is done.
    ''' </summary>
    Private Sub GetFoldersEx(ByRef Folder As RDOFolder, ByRef rootNode As TreeNode, ByVal value As Boolean, ByVal Level As Integer)

        Dim oNode As TreeNode
        Dim tmpRDOFolders As RDOFolders = Nothing
        Dim tmpMAPITable As MAPITable

        Try

            Level = Level + 1

            If Folder IsNot Nothing Then
                tmpRDOFolders = Folder.Folders
            End If

            System.Windows.Forms.Application.DoEvents()

            If tmpRDOFolders IsNot Nothing Then
                ' The child table is sorted in ascending order (the False argument) and positioned
                ' at its first row before the index loop reads items.
                tmpMAPITable = tmpRDOFolders.MAPITable
                tmpMAPITable.Sort(&H3001001E, False)
                tmpMAPITable.GoToFirst()
            End If

            Dim i As Integer = 1
            Dim c As Integer = 0
            If tmpRDOFolders IsNot Nothing Then
                c = tmpRDOFolders.Count
            End If

            ' Redemption collections are 1-based, so indices run from 1 to Count inclusive; a null
            ' child collection leaves c at 0 and skips the loop.
            While i <= c
                Dim tmpRDOFolder As RDOFolder = tmpRDOFolders.Item(i)

                ' The index is advanced before Continue While, since skipping a hidden folder
                ' without it would repeat the same item forever.
                If FTOutlookProvider.IsFolderHidden(tmpRDOFolder) Then
                    i = i + 1
                    Continue While
                End If

                Dim EntryID As String = tmpRDOFolder.EntryID
                Dim Name As String = tmpRDOFolder.Name
                Dim DefaultItemType As Integer = tmpRDOFolder.DefaultItemType
                Dim nNode As TreeNode
                If DefaultFolderCollection.Contains(EntryID) Then
                    nNode = rootNode.Nodes.Add(EntryID, Name, GetDefaultFolderIcon(EntryID))
                    nNode.SelectedImageIndex = GetDefaultFolderIcon(EntryID)
                Else
                    nNode = rootNode.Nodes.Add(EntryID, Name, DefaultItemType + 9)
                    nNode.SelectedImageIndex = DefaultItemType + 9
                End If

                ' The check state is set while the node is still outside the TreeView, before
                ' AddFolderNode attaches the root.
                nNode.Checked = Not FolderIsIgnored(tmpRDOFolder, nNode)

                ' The full FolderPath kept here is what FolderIsIgnoredDefault and the filter walk
                ' later strip of its top name.
                nNode.Tag = New FTNodeTag(EntryID, CType(tmpRDOFolder, RDOFolder2).FolderPath)

                GetFoldersEx(tmpRDOFolder, nNode, value, Level)

                i = i + 1
                FTComObjects.ReleaseComObject(tmpMAPITable)
                tmpMAPITable = Nothing

                FTComObjects.ReleaseComObject(tmpRDOFolder)
                tmpRDOFolder = Nothing
            End While
        Catch ex As System.Exception
            FTLog.Error(ex.Message)
        Finally
            oNode = Nothing
            FTComObjects.ReleaseComObject(tmpRDOFolders)
            tmpRDOFolders = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Known EntryIDs return their stored IsIgnored flag. Unknown ones are ignored when RefillTree
    ''' is True, and otherwise take the opposite of the parent's check, e.g. an unknown child under
    ''' a checked parent is not ignored. Any exception falls through to True.
    ''' </summary>
    Private Function IsIgnoredFolder(ByVal EntryID As String, ByVal ParentChecked As Boolean, ByRef IgnoredFolders As Dictionary(Of String, FTIgnoredFolder), ByVal RefillTree As Boolean)
        Try
            If Not IgnoredFolders.ContainsKey(EntryID) Then
                If RefillTree Then
                    Return True
                Else
                    Return Not ParentChecked
                End If
            Else
                Return IgnoredFolders.Item(EntryID).IsIgnored
            End If
        Catch ex As Exception
            FTLog.Error(ex.Message)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Each default folder kind is looked up in its own Try, so a store without, say, a journal or
    ''' junk folder just leaves that kind out; a duplicate EntryID key also throws and is skipped.
    ''' </summary>
    Private Sub CreateDefaultFolderCollection(ByRef Store As RDOStore)
        Dim FolderAttachments As RDOFolder = Nothing
        Try
            DefaultFolderCollection = New Collection

            Try
                FolderAttachments = Store.GetDefaultFolder(rdoDefaultFolders.olFolderCalendar)
                DefaultFolderCollection.Add(rdoDefaultFolders.olFolderCalendar, FolderAttachments.EntryID)
                FolderAttachments = Nothing
            Catch
            End Try

            Try
                FolderAttachments = Store.GetDefaultFolder(rdoDefaultFolders.olFolderContacts)
                DefaultFolderCollection.Add(rdoDefaultFolders.olFolderContacts, FolderAttachments.EntryID)
                FolderAttachments = Nothing
            Catch
            End Try

            Try
                FolderAttachments = Store.GetDefaultFolder(rdoDefaultFolders.olFolderInbox)
                DefaultFolderCollection.Add(rdoDefaultFolders.olFolderInbox, FolderAttachments.EntryID)
                FolderAttachments = Nothing
            Catch
            End Try

            Try
                FolderAttachments = Store.GetDefaultFolder(rdoDefaultFolders.olFolderJournal)
                DefaultFolderCollection.Add(rdoDefaultFolders.olFolderJournal, FolderAttachments.EntryID)
                FolderAttachments = Nothing
            Catch
            End Try

            Try
                FolderAttachments = Store.GetDefaultFolder(rdoDefaultFolders.olFolderNotes)
                DefaultFolderCollection.Add(rdoDefaultFolders.olFolderNotes, FolderAttachments.EntryID)
                FolderAttachments = Nothing
            Catch
            End Try

            Try
                FolderAttachments = Store.GetDefaultFolder(rdoDefaultFolders.olFolderSentMail)
                DefaultFolderCollection.Add(rdoDefaultFolders.olFolderSentMail, FolderAttachments.EntryID)
                FolderAttachments = Nothing
            Catch
            End Try

            Try
                FolderAttachments = Store.GetDefaultFolder(rdoDefaultFolders.olFolderTasks)
                DefaultFolderCollection.Add(rdoDefaultFolders.olFolderTasks, FolderAttachments.EntryID)
                FolderAttachments = Nothing
            Catch
            End Try

            Try
                FolderAttachments = Store.GetDefaultFolder(rdoDefaultFolders.olFolderDeletedItems)
                DefaultFolderCollection.Add(rdoDefaultFolders.olFolderDeletedItems, FolderAttachments.EntryID)
                FolderAttachments = Nothing
            Catch
            End Try

            Try
                FolderAttachments = Store.GetDefaultFolder(rdoDefaultFolders.olFolderDrafts)
                DefaultFolderCollection.Add(rdoDefaultFolders.olFolderDrafts, FolderAttachments.EntryID)
                FolderAttachments = Nothing
            Catch
            End Try

            Try
                FolderAttachments = Store.GetDefaultFolder(rdoDefaultFolders.olFolderJunk)
                DefaultFolderCollection.Add(rdoDefaultFolders.olFolderJunk, FolderAttachments.EntryID)
                FolderAttachments = Nothing
            Catch
            End Try

            Try
                FolderAttachments = Store.GetDefaultFolder(rdoDefaultFolders.olFolderOutbox)
                DefaultFolderCollection.Add(rdoDefaultFolders.olFolderOutbox, FolderAttachments.EntryID)
                FolderAttachments = Nothing
            Catch
            End Try


        Catch ex As System.Exception
            FTLog.Error(ex.Message)
        Finally
            ModuleMains.ReleaseComObject(FolderAttachments)
            FolderAttachments = Nothing
            Try
                If Not NoGC Then
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                End If
            Catch

            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Returns a fixed image index per default folder kind; an EntryID that is not a default folder
    ''' falls off the end and returns 0, the Integer default.
    ''' </summary>
    Private Function GetDefaultFolderIcon(ByVal EntryID As String) As Integer
        If DefaultFolderCollection.Contains(EntryID) Then
            With DefaultFolderCollection.Item(EntryID)
                If .Equals(rdoDefaultFolders.olFolderCalendar) Then
                    Return 10
                End If

                If .Equals(rdoDefaultFolders.olFolderContacts) Then
                    Return 11
                End If

                If .Equals(rdoDefaultFolders.olFolderInbox) Then
                    Return 5
                End If

                If .Equals(rdoDefaultFolders.olFolderJournal) Then
                    Return 13
                End If

                If .Equals(rdoDefaultFolders.olFolderNotes) Then
                    Return 14
                End If

                If .Equals(rdoDefaultFolders.olFolderSentMail) Then
                    Return 8
                End If

                If .Equals(rdoDefaultFolders.olFolderDeletedItems) Then
                    Return 3
                End If

                If .Equals(rdoDefaultFolders.olFolderDrafts) Then
                    Return 4
                End If

                If .Equals(rdoDefaultFolders.olFolderJunk) Then
                    Return 6
                End If

                If .Equals(rdoDefaultFolders.olFolderOutbox) Then
                    Return 7
                End If

                If .Equals(rdoDefaultFolders.olFolderTasks) Then
                    Return 12
                End If
            End With
        End If

    End Function

    ''' <summary>
    ''' Depth-first walk that maps each node key (EntryID) to an FTIgnoredFolder marked ignored when
    ''' the node is unchecked; when a key repeats, the first node met wins.
    ''' </summary>
    Private Function BuildCheckedFolderCollection(ByRef myTreeNode As TreeNode, ByRef CheckedCollection As Dictionary(Of String, FTIgnoredFolder)) As Boolean

        Dim treeN As TreeNode

        Try
            For Each treeN In myTreeNode.Nodes
                Dim newFolder As New FTIgnoredFolder(treeN.Name, Not treeN.Checked)

                If Not CheckedCollection.ContainsKey(treeN.Name) Then
                    CheckedCollection.Add(newFolder.EntryID, newFolder)
                End If
                BuildCheckedFolderCollection(treeN, CheckedCollection)
            Next
        Catch ex As Exception
            FTLog.Error(ex.Message)
        Finally
            treeN = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Checks and scrolls to the first node anywhere in the tree whose key equals each EntryID in
    ''' the collection; EntryIDs with no node are passed over.
    ''' </summary>
    Private Sub CheckCheckedFolders(ByRef myCollection As Collection)
        Dim EntryID As String = ""
        Dim nodeArray() As TreeNode

        Try
            For Each EntryID In myCollection
                nodeArray = TreeViewOutlookFolders.Nodes.Find(EntryID, True)
                If nodeArray IsNot Nothing AndAlso nodeArray.Length > 0 Then
                    nodeArray(0).Checked = True
                    nodeArray(0).EnsureVisible()
                End If
            Next
        Catch ex As Exception
            FTLog.Error(ex.Message)
        Finally
            nodeArray = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Hides the tree while CheckChilds prunes each top-level node, then shows it again in Finally
    ''' even when pruning fails; failures are logged and rethrown as a new exception.
    ''' </summary>
    Private Sub HideUncheckedFolders()
        Dim treeN As TreeNode
        Try
            TreeViewOutlookFolders.Visible = False

            For Each treeN In TreeViewOutlookFolders.Nodes
                If treeN IsNot Nothing Then
                    CheckChilds(treeN)
                Else
                    Throw New Exception("Node Is Nothing")
                End If

            Next
        Catch ex As Exception
            FTLog.Error(ex.Message)
            Throw New Exception("Error have been already logged in FormSyncOutlookList_HideUncheckedFolders()")
        Finally
            TreeViewOutlookFolders.Visible = True
            treeN = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when any descendant of ThisTreeNode is checked, and removes each child that is
    ''' unchecked and has no checked descendants. Level-1 nodes are made visible on the way.
    ''' </summary>
    Private Function CheckChilds(ByRef ThisTreeNode As TreeNode) As Boolean
        Dim result As Boolean
        Dim nodeCount As Integer
        Dim num As Integer
        Dim tmpNode As TreeNode


        Try
            If ThisTreeNode IsNot Nothing Then
                nodeCount = ThisTreeNode.Nodes.Count
            Else
                Throw New Exception("ThisTreeNode Is Nothing")
            End If

            num = 0

            ' The upper bound is taken once from the original count, so after removals the guard
            ' below exits when num reaches the shrunken nodeCount. Example: children A (unchecked,
            ' no children) and B (checked). At num 0, A is removed, nodeCount drops to 1 and num
            ' steps back to -1. The next pass reads B at index 0, and at num 1 the guard exits.
            For num = 0 To nodeCount

                If num >= nodeCount Then
                    Exit Try
                End If

                tmpNode = ThisTreeNode.Nodes.Item(num)

                If tmpNode IsNot Nothing Then
                    If tmpNode.Checked Then
                        result = True
                    End If

                    If tmpNode.Level = 1 Then
                        tmpNode.EnsureVisible()
                    End If

                    ' The recursive call prunes the grandchildren first; only a child with no
                    ' checked descendants can then be removed itself.
                    If Not CheckChilds(tmpNode) Then
                        With tmpNode
                            If Not .Checked Then
                                .Remove()
                                nodeCount = nodeCount - 1
                                If num >= 0 Then
                                    num = num - 1
                                End If
                            Else
                                result = True
                                .EnsureVisible()
                            End If

                            If .Level = 1 Then
                                .EnsureVisible()
                            End If
                        End With
                    Else
                        result = True
                    End If

                Else
                    Throw New Exception("tmpNode Is Nothing")
                End If
            Next

        Catch ex As Exception
            FTLog.Error(ex.Message)
            Throw New Exception("Error have been already logged in FormMain_CheckChilds()")
        Finally
            tmpNode = Nothing
        End Try

        Return result
    End Function

    ''' <summary>
    ''' All is tested before None, so a node with no children counts as All (0 of 0 checked). An
    ''' exception falls through and returns None, the enum's zero value.
    ''' </summary>
    Private Function GetSubNodesSelection(ByVal treeNode As TreeNode) As FTSubNodesSelection

        Try

            Dim SubNodes As TreeNodeCollection = treeNode.Nodes

            Dim checkedNodesCount As Integer = 0
            For Each tn As TreeNode In SubNodes
                If tn.Checked Then
                    checkedNodesCount = checkedNodesCount + 1
                End If
            Next

            If checkedNodesCount = SubNodes.Count Then
                Return FTSubNodesSelection.All
            End If

            If checkedNodesCount = 0 Then
                Return FTSubNodesSelection.None
            End If

            Return FTSubNodesSelection.Some

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Copies a node's new check state to all its descendants. The flag set by SetCheckBoxes makes
    ''' the event raised by each programmatic change return at once, so one user change cascades
    ''' once.
    ''' </summary>
    Private Sub TreeViewOutlookFolders_AfterCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeViewOutlookFolders.AfterCheck
        Try

            If TreeViewOutlookFolders.Nodes.Count <= 0 Then
                Exit Sub
            End If

            If IgnoreCheckEvent Then
                IgnoreCheckEvent = False
                Exit Sub
            Else
                With e
                    SetCheckBoxes(.Node, .Node.Checked)
                End With
            End If
        Catch ex As System.Exception
            FTLog.Error(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sets IgnoreCheckEvent before each child's Checked change, so the AfterCheck raised for it
    ''' clears the flag instead of cascading again; the recursion here reaches the deeper levels.
    ''' DoEvents after each child keeps the UI responsive on large trees.
    ''' </summary>
    Private Sub SetCheckBoxes(ByRef Node As TreeNode, ByVal Value As Boolean)
        Dim treeNode As TreeNode
        For Each treeNode In Node.Nodes
            Try
                IgnoreCheckEvent = True

                treeNode.Checked = Value

                SetCheckBoxes(treeNode, Value)
            Catch

            End Try
            System.Windows.Forms.Application.DoEvents()
        Next
    End Sub

    Private Sub ButtonOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOK.Click
        Try

        Catch ex As Exception
            FTLog.Error(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Turns the tree into the store's filter. A top-level node that is unchecked adds a root entry
    ''' (empty path, flag True); a checked one removes it, creating an empty store filter if none
    ''' exists. GetFolders then records every unchecked folder. When the whole tree is unchecked,
    ''' the store filter is deleted and RemovePST set.
    ''' </summary>
    Private Sub FillIngoredFolders()

        If TreeViewOutlookFolders.Nodes.Count <= 0 Then
            Exit Sub
        End If

        ButtonOK.Enabled = False
        Try
            Try
                TreeViewOutlookFolders.Enabled = False
                Me.Cursor = Cursors.WaitCursor
                Me.SuspendLayout()
                For Each treeN As TreeNode In TreeViewOutlookFolders.Nodes

                    If Not IsEnabled AndAlso treeN.Checked Then
                        IsEnabled = True
                    End If

                    If Not treeN.Checked Then

                        If Me.FilterManager.Filters.Contains(Me.PSTStore.Path) Then
                            If Not Me.FilterManager.Filters.Item(Me.PSTStore.Path).ContainsRoot() Then
                                Me.FilterManager.Filters.Item(Me.PSTStore.Path).Add("", True)
                            End If
                        Else
                            Dim newFilter As New StoreFilters()
                            newFilter.StorageID = Me.PSTStore.Path
                            newFilter.Folders.Add(New Folder("", True))
                            Me.FilterManager.Filters.StoreFilters.Add(newFilter)
                        End If
                    Else

                        If Me.FilterManager.Filters.Contains(Me.PSTStore.Path) Then
                            If Me.FilterManager.Filters.Item(Me.PSTStore.Path).ContainsRoot() Then
                                Me.FilterManager.Filters.Item(Me.PSTStore.Path).RemoveRoot()
                            End If
                        Else
                            Dim newFilter As New StoreFilters()
                            newFilter.StorageID = Me.PSTStore.Path
                            Me.FilterManager.Filters.StoreFilters.Add(newFilter)
                        End If

                    End If
                    GetFolders(treeN)
                    Dim StorageID As String = Me.PSTStore.Path
                    Dim uncheckedState As Boolean = AllUnchecked(treeN)
                    If uncheckedState Then
                        If Me.FilterManager.Filters.Contains(StorageID) Then
                            Me.FilterManager.DeleteFilter(StorageID)
                            RemovePST = True
                        End If
                        Exit For
                    End If


                Next
                ' In default mode the filter is saved only when it differs from the default skip
                ' list, by count or by a path not in that list. Example: two default folders and
                ' the same two paths in the filter means no save, while three paths means a save.
                If Not IsDefaultFilter Then
                    FilterManager.Save()
                Else

                    If FilterManager.Filters.Item(Me.PSTStore.Path) IsNot Nothing Then
                        If Me.ignoredStoreFolders.Count = Me.FilterManager.Filters.Item(Me.PSTStore.Path).Folders.Count Then
                            For Each StoreFolderPath As String In Me.FilterManager.Filters.Item(Me.PSTStore.Path).Folders
                                If Not Me.ignoredStoreFolders.Contains(New Folder(StoreFolderPath, False)) Then
                                    FilterManager.Save()
                                    Exit For
                                End If
                            Next
                        Else
                            FilterManager.Save()
                        End If
                    End If

                End If
            Catch ex As Exception
            Finally
                TreeViewOutlookFolders.Enabled = True
                Me.ResumeLayout()
                Me.Cursor = Cursors.Default
            End Try
        Catch
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Depth-first walk that adds the top-name-less path of each unchecked folder to this store's
    ''' filter and removes that path for each checked one, creating the store filter if missing.
    ''' Nodes with an empty path, such as the store root, are left to the caller. An exception on a
    ''' node skips that node's whole subtree, because the recursion sits inside the same Try.
    ''' </summary>
    Private Sub GetFolders(ByVal Node As TreeNode)

        Dim treeNode As TreeNode

        For Each treeNode In Node.Nodes
            Dim nodeTag As FTNodeTag

            Try

                nodeTag = DirectCast(treeNode.Tag, FTNodeTag)
                If Not IsEnabled AndAlso treeNode.Checked Then
                    IsEnabled = True
                End If

                If nodeTag IsNot Nothing Then

                    With nodeTag

                        If Not String.IsNullOrEmpty(.FolderPath) Then

                            Dim FilterString As String = FTOutlookProvider.PathWithoutTopName(.FolderPath)

                            If Not treeNode.Checked Then
                                If Me.FilterManager.Filters.Contains(Me.PSTStore.Path) Then
                                    If Not Me.FilterManager.Filters.Item(Me.PSTStore.Path).Contains(FilterString) Then
                                        Me.FilterManager.Filters.Item(Me.PSTStore.Path).Add(FilterString, False)
                                    End If
                                Else
                                    Dim newFilter As New StoreFilters()
                                    newFilter.StorageID = Me.PSTStore.Path
                                    newFilter.Folders.Add(New Folder(FilterString, False))
                                    Me.FilterManager.Filters.StoreFilters.Add(newFilter)
                                End If
                            Else
                                If Me.FilterManager.Filters.Contains(Me.PSTStore.Path) Then
                                    If Me.FilterManager.Filters.Item(Me.PSTStore.Path).Contains(FilterString) Then
                                        Me.FilterManager.Filters.Item(Me.PSTStore.Path).Remove(FilterString)
                                    End If
                                Else
                                    Dim newFilter As New StoreFilters()
                                    newFilter.StorageID = Me.PSTStore.Path
                                    Me.FilterManager.Filters.StoreFilters.Add(newFilter)
                                End If
                            End If
                        End If

                    End With
                End If
                GetFolders(treeNode)
            Catch
            Finally

            End Try
        Next

    End Sub

    Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
    End Sub

    ''' <summary>
    ''' Cancels every check change that reaches the tree and shows a yes/no message; a Yes answer
    ''' opens a web page, and failures to open it are ignored.
    ''' </summary>
    Private Sub TreeViewOutlookFolders_BeforeCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles TreeViewOutlookFolders.BeforeCheck
        Try
            e.Cancel = True
            Dim ret As DialogResult = MessageBox.Show(LanguageHelper.GetString("Warnings", "ShowExchangeMessage"), LanguageHelper.GetString("Warnings", "ShowExchangeMessageCaption"), MessageBoxButtons.YesNo, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
            If ret = Global.System.Windows.Forms.DialogResult.Yes Then
                Try
                    Process.Start("http://www.vendor.example/Enterprise.aspx")
                Catch ex As System.Exception
                End Try
            End If

        Catch
        End Try
    End Sub

    Private Sub ButtonHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonHelp.Click
        Try
            My.Forms.FormMain.ProductLicensing.ShowContextHelp("Options_Window.htm")
        Catch ex As Exception
            FTLog.Error(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' True only when the node and every descendant are unchecked; the first checked node met stops
    ''' the walk with False.
    ''' </summary>
    Private Function AllUnchecked(ByRef Node As TreeNode) As Boolean
        If Node.Checked Then
            Return False
        Else
            Dim treeNode As TreeNode
            For Each treeNode In Node.Nodes
                If Not AllUnchecked(treeNode) Then
                    Return False
                End If
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' The running main form, taken on the thread that opens this list; the worker uses it as its
    ''' FormMain, since Visual Basic's default form instances are per thread.
    ''' </summary>
    Private ReadOnly _mainForm As FormMain = My.Forms.FormMain

    ''' <summary>
    ''' Points the worker thread's default FormMain at the instance captured on the UI thread before
    ''' FillFolderListEx reads FormMain.BackupSettings. An exception leaves Result as Nothing.
    ''' </summary>
    Private Sub FoldersLoader_DoWork(sender As Object, e As DoWorkEventArgs) Handles FoldersLoader.DoWork
        My.Forms.m_FormMain = _mainForm
        Try
            e.Result = FillFolderListEx(True)

        Catch
        End Try
    End Sub

    Private Sub FoldersLoader_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) _
        Handles FoldersLoader.RunWorkerCompleted
        ' Only an explicit False closes the dialog. A Nothing result from a failed DoWork is not a
        ' Boolean, so the dialog stays open with the animation hidden and OK enabled.
        If TypeOf e.Result Is Boolean Then
            If e.Result = False Then
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
                Me.Close()
            End If
        End If
        Me.waitAnimation.Visible = False
        ButtonOK.Enabled = True
    End Sub

    ''' <summary>
    ''' Invoke blocks the worker until the UI thread has added the root, so the tree is complete
    ''' once FillFolderListEx goes on to release the store.
    ''' </summary>
    Private Sub AddFolderNode(ByRef StoreRoot As TreeNode)
        If TreeViewOutlookFolders.InvokeRequired Then
            TreeViewOutlookFolders.Invoke(New AddFolderNodeDelegate(AddressOf AddFolderNode), StoreRoot)
        Else
            TreeViewOutlookFolders.Nodes.Add(StoreRoot)
            Try
                If TreeViewOutlookFolders.Nodes.Count > 0 Then
                    TreeViewOutlookFolders.Nodes(0).EnsureVisible()
                End If
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Called from the worker with the store's name; marshals the label update onto the thread that
    ''' owns the label.
    ''' </summary>
    Private Sub SetTitle(ByVal title As String)
        If lblTitle.InvokeRequired Then
            lblTitle.Invoke(New SetTitleDelegate(AddressOf SetTitle), title)
        Else
            lblTitle.Text = title
        End If
    End Sub
End Class
End Namespace
