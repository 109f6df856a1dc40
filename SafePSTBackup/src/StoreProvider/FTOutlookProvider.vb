Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports JaldaRel.Helpers
Imports JaldaRel.OutlookFilters
Imports Redemption

Namespace Global.JaldaRel.StoreProvider

    ''' <summary>
    ''' What the backup asks of Outlook's profile, stores and folders. Folder paths without the top
    ''' name look like "\Inbox\Projects"; the root folder's is "".
    ''' </summary>
    Public NotInheritable Class FTOutlookProvider

        Private Const PSETID_Appointment As String = "{00062002-0000-0000-C000-000000000046}"
        Private Const PSETID_Log As String = "{0006200A-0000-0000-C000-000000000046}"
        Private Const PR_SENSITIVITY As Integer = &H360003
        Private Const PR_MESSAGE_DELIVERY_TIME As Integer = &HE060040
        Private Const PR_ATTR_HIDDEN As Integer = &H10F4000B
        Private Const PR_LAST_MODIFICATION_TIME As Integer = &H30080040
        Private Const PR_CONTENT_COUNT As Integer = &H36020003
        Private Const PR_CONTENT_UNREAD As Integer = &H36030003
        Private Const PR_LOCAL_COMMIT_TIME_MAX As Integer = &H670A0040

        Private Shared ReadOnly _folderPaths As New Dictionary(Of String, String)

        ''' <summary>
        ''' The shadow copies that source stores are read from, and the files they were made of.
        ''' </summary>
        Friend Shared ReadOnly ShadowCopies As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Whether the default Outlook profile has any PST file to back up.
        ''' </summary>
        Public Shared Function GetAnyBackupableStores() As Boolean
            Return GetProfilePstPaths().Count > 0
        End Function

        ''' <summary>
        ''' The PST files of the default Outlook profile.
        ''' </summary>
        Friend Shared Function GetProfilePstPaths() As List(Of String)
            Dim session As RDOSession = New RDOSessionClass
            session.Logon(System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value)
            Try
                Return session.Stores.OfType(Of RDOPstStore)().Select(Function(s) s.PstPath).ToList()
            Finally
                session.Logoff()
                FTComObjects.ReleaseComObject(session)
            End Try
        End Function

        Public Shared Sub ClearFolderPathCache()
            SyncLock _folderPaths
                _folderPaths.Clear()
            End SyncLock
        End Sub

        ''' <summary>
        ''' The folder's path with its store's name ("\\Store\Inbox"), kept until the cache is cleared.
        ''' </summary>
        Public Shared Function GetFolderPath(ByVal folder As RDOFolder) As String
            SyncLock _folderPaths
                Dim path As String = Nothing
                If Not _folderPaths.TryGetValue(folder.EntryID, path) Then
                    path = CType(folder, RDOFolder2).FolderPath
                    _folderPaths.Add(folder.EntryID, path)
                End If
                Return path
            End SyncLock
        End Function

        Public Shared Function GetFolderPathNoRoot(ByVal folder As RDOFolder) As String
            Return PathWithoutTopName(GetFolderPath(folder))
        End Function

        ''' <summary>
        ''' "\\Store\Inbox\Projects" without "\\Store".
        ''' </summary>
        Public Shared Function PathWithoutTopName(ByVal path As String) As String
            Dim trimmed As String = path.TrimStart("\"c)
            Dim slash As Integer = trimmed.IndexOf("\"c)
            Return If(slash < 0, String.Empty, trimmed.Substring(slash))
        End Function

        ''' <summary>
        ''' The folder of another store's folder path in this store, found by the names below the top
        ''' name; Nothing when one is missing.
        ''' </summary>
        Public Shared Function GetFolderFromPath(ByVal store As RDOStore, ByVal path As String) As RDOFolder
            Dim folder As RDOFolder = store.IPMRootFolder
            For Each name As String In PathWithoutTopName(path).Split({"\"c}, StringSplitOptions.RemoveEmptyEntries)
                folder = folder.Folders.Cast(Of RDOFolder)().FirstOrDefault(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
                If folder Is Nothing Then Return Nothing
            Next
            Return folder
        End Function

        ''' <summary>
        ''' Nothing when the store no longer has the folder.
        ''' </summary>
        Public Shared Function GetFolderFromID(ByVal entryID As String, ByVal store As RDOStore) As RDOFolder
            Try
                Return store.GetFolderFromID(entryID, System.Reflection.Missing.Value)
            Catch ex As COMException When ex.ErrorCode = Global.SafePSTBackup.ModuleMains.MAPI_E_NOT_FOUND
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' A digest of the folder's item counts, the time of its last change and the filter: it stays
        ''' the same while nothing in the folder changes.
        ''' </summary>
        Public Shared Function GetFolderHash(ByVal folder As RDOFolder, ByVal filterHash As String) As String
            Dim changed As Object = folder.Fields(PR_LOCAL_COMMIT_TIME_MAX)
            Dim state As String = String.Format("{0}|{1}|{2}|{3}", folder.Fields(PR_CONTENT_COUNT), folder.Fields(PR_CONTENT_UNREAD), If(changed Is Nothing, 0, CDate(changed).Ticks), filterHash)
            Using md5 As MD5 = MD5.Create()
                Return BitConverter.ToString(md5.ComputeHash(Encoding.UTF8.GetBytes(state))).Replace("-", "")
            End Using
        End Function

        Public Shared Function GetIsExchange(ByVal folder As RDOFolder) As Boolean
            Return GetIsExchange(folder.Store)
        End Function

        Public Shared Function GetIsExchange(ByVal store As RDOStore) As Boolean
            Select Case store.StoreKind
                Case TxStoreKind.skPrimaryExchangeMailbox, TxStoreKind.skDelegateExchangeMailbox, TxStoreKind.skPublicFolders
                    Return True
            End Select
            Return False
        End Function

        Public Shared Function IsFolderHidden(ByVal folder As RDOFolder) As Boolean
            Return CBool(If(folder.Fields(PR_ATTR_HIDDEN), False))
        End Function

        ''' <summary>
        ''' Restricts a contents table of the folder to what the filter lets through: no private items,
        ''' and none older than its months, by the date that the folder's item type is filtered on.
        ''' </summary>
        Public Shared Sub ApplyFilter(ByVal tableFilter As TableFilter, ByVal folder As RDOFolder, ByVal filter As FTFilter)
            If filter Is Nothing Then Return
            Dim dateTag As Integer = 0
            Select Case folder.DefaultItemType
                Case 0 : dateTag = PR_MESSAGE_DELIVERY_TIME
                Case 1 : dateTag = folder.GetIDsFromNames(PSETID_Appointment, &H8236) Or &H40
                Case 3 : dateTag = PR_LAST_MODIFICATION_TIME
                Case 4 : dateTag = folder.GetIDsFromNames(PSETID_Log, &H8706) Or &H40
            End Select
            ' The filters of these item types all have ExcludeOldItems and ExcludedOldItemsMonthsCount.
            Dim dated As Object = filter
            Dim oldItems As Boolean = dateTag <> 0 AndAlso dated.ExcludeOldItems AndAlso dated.ExcludedOldItemsMonthsCount > 0
            If Not filter.ExcludePrivate AndAlso Not oldItems Then Return

            Dim all As Restriction = tableFilter.SetKind(RestrictionKind.RES_AND)
            If filter.ExcludePrivate Then
                Dim notPrivate As Restriction = all.Add(RestrictionKind.RES_NOT).SetKind(RestrictionKind.RES_PROPERTY)
                notPrivate.ulPropTag = PR_SENSITIVITY
                notPrivate.relop = RestrictionRelOp.RELOP_EQ
                notPrivate.lpProp = 2
            End If
            If oldItems Then
                Dim recent As Restriction = all.Add(RestrictionKind.RES_PROPERTY)
                recent.ulPropTag = dateTag
                recent.relop = RestrictionRelOp.RELOP_GE
                recent.lpProp = Date.Now.AddMonths(-dated.ExcludedOldItemsMonthsCount)
            End If
            tableFilter.Restrict()
        End Sub

        ''' <summary>
        ''' The folders of the SkipFolders setting (a List(Of String) or a StringCollection) in a store:
        ''' "{olFolderJunk}" names a default folder (left out when the store has none), any other
        ''' entry a folder path ("Inbox\Old", "\Inbox\Old" or "\\Store\Inbox\Old").
        ''' </summary>
        Public Shared Function GetIgnoredFolders(ByVal skipFolders As IEnumerable, ByVal store As RDOStore) As List(Of Folder)
            Dim ignored As New List(Of Folder)
            For Each entry As String In skipFolders
                Dim kind As rdoDefaultFolders
                If entry.StartsWith("{") AndAlso [Enum].TryParse(entry.Trim("{"c, "}"c), True, kind) Then
                    Try
                        ignored.Add(New Folder(GetFolderPathNoRoot(store.GetDefaultFolder(kind)), False))
                    Catch ex As COMException
                    End Try
                Else
                    ignored.Add(New Folder(If(entry.StartsWith("\\"), PathWithoutTopName(entry), "\" & entry.Trim("\"c)), False))
                End If
            Next
            Return ignored
        End Function

        ''' <summary>
        ''' The store's PST file (for a store read from a shadow copy, the file it was made of). With
        ''' mustExist, "" when the file is not there.
        ''' </summary>
        Public Shared Function GetStorePath(ByVal store As RDOStore, ByVal mustExist As Boolean) As String
            Dim path As String = CType(store, RDOPstStore).PstPath
            SyncLock ShadowCopies
                If ShadowCopies.ContainsKey(path) Then path = ShadowCopies(path)
            End SyncLock
            Return If(mustExist AndAlso Not File.Exists(path), String.Empty, path)
        End Function

        Public Shared Function GetStoreID(ByVal store As RDOStore) As String
            Return store.EntryID
        End Function

    End Class

End Namespace
