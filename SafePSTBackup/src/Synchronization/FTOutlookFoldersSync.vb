Imports SafePSTBackup.Synchronization.Items
Imports System.Threading
Imports System.Text
Imports System.Runtime.InteropServices
Imports JaldaRel.OutlookFilters
Imports System.Linq
Imports JaldaRel.Database
Imports JaldaRel.Settings
Imports JaldaRel.Utils
Imports JaldaRel.FileSystem
Imports JaldaRel.Helpers
Imports JaldaRel.Stats
Imports JaldaRel.Log
Imports JaldaRel.Utils.SystemMonitor

Namespace Synchronization
''' <summary>
''' ComVisible False keeps the members of this module out of any COM type library that the assembly
''' exports. The Redemption objects are only consumed here and are never handed out through COM.
''' </summary>
<Runtime.InteropServices.ComVisibleAttribute(False)> _
Friend Module FTOutlookFoldersSync
    ''' <summary>
    ''' This is the backing store for OutFolderCancellationPending. Every method in this module
    ''' reads the flag through the property and never reads this field directly.
    ''' </summary>
    Private _cancellationPending As Boolean

    ''' <summary>
    ''' Checked between steps and for every row. On cancel, the methods return with whatever they
    ''' have already collected. Nothing in this module resets the flag.
    ''' </summary>
    Public Property OutFolderCancellationPending As Boolean
        Get
            Return _cancellationPending
        End Get
        Set(ByVal value As Boolean)
            _cancellationPending = value
        End Set
    End Property

    ''' <summary>
    ''' The two new-item maps are nested. The outer key is the left folder's EntryID and the inner
    ''' key is the item's EntryID, as AddNewItem fills them. Both fields are Nothing by default, and
    ''' SetCollections assigns them.
    ''' </summary>
    Public NewItemsLeftCollection As Dictionary(Of String, Dictionary(Of String, ClassItem))
    Public NewItemsRightCollection As Dictionary(Of String, Dictionary(Of String, ClassItem))
    ''' <summary>
    ''' The modified-item collections are VB Collections keyed by item EntryID: left changes by left
    ''' EntryID and right changes by right EntryID. AddModifiedLeftItem and AddModifiedRightItem
    ''' each read both collections, so the two must be assigned together.
    ''' </summary>
    Public ModifiedItemsLeftCollection As Collection
    Public ModifiedItemsRightCollection As Collection
    ''' <summary>
    ''' NewPairsCollection is keyed by the left EntryID of each pair. DeletesLeftCollection and
    ''' DeletesRightCollection are keyed by the EntryID of the item on the other side of the deleted
    ''' pair, as SearchDeletes fills them.
    ''' </summary>
    Public NewPairsCollection As Collection
    Public DeletesLeftCollection As Collection
    Public DeletesRightCollection As Collection

    ''' <summary>
    ''' Module-wide value, overwritten by each SyncOutlookFolders and SearchNewPairs call.
    ''' </summary>
    Private _filterHash As String = ""

    ''' <summary>
    ''' Must run before a search. The module adds to these caller-owned collections in place. When
    ''' one of them is Nothing, the helpers log an error and drop the item.
    ''' </summary>
    Public Sub SetCollections(ByRef _newItemsLeftCollection As Dictionary(Of String, Dictionary(Of String, ClassItem)), _
                                    ByRef _newItemsRightCollection As Dictionary(Of String, Dictionary(Of String, ClassItem)), _
                                    ByRef _newPairsCollection As Collection, _
                                    ByRef _modifiedItemsLeftCollection As Collection, _
                                    ByRef _modifiedItemsRightCollection As Collection, _
                                    ByRef _deletesLeftCollection As Collection, _
                                    ByRef _deletesRightCollection As Collection)
        ' The module fields and the caller's variables end up pointing at the same collection
        ' objects. Anything a later search adds is therefore visible to the caller without any
        ' return value.
        NewItemsLeftCollection = _newItemsLeftCollection
        NewItemsRightCollection = _newItemsRightCollection
        NewPairsCollection = _newPairsCollection
        ModifiedItemsLeftCollection = _modifiedItemsLeftCollection
        ModifiedItemsRightCollection = _modifiedItemsRightCollection
        DeletesLeftCollection = _deletesLeftCollection
        DeletesRightCollection = _deletesRightCollection
    End Sub

    ''' <summary>
    ''' Compares one folder pair with the database and fills the module collections with new,
    ''' modified and deleted items and new pairs. syncDirection 1 ignores new, modified and deleted
    ''' items found on the right, and 2 ignores those on the left. New pairs are recorded in every
    ''' direction.
    ''' </summary>
    Public Sub SyncOutlookFolders(ByVal syncDirection As Short, _
                              ByRef rdoFolderLeft As Redemption.RDOFolder, _
                              ByRef rdoFolderRight As Redemption.RDOFolder, _
                              ByVal syncID As Long, _
                              ByVal storeGUID As Guid, _
                              ByRef settings As IFTSettings)
        ' Nothing in this method assigns this variable, so it stays False. Every conflict check
        ' reached from this walk therefore lets a strictly newer change replace the queued change
        ' from the other side.
        Dim _tmpIfConflict As Boolean
        ' These hold the sensitivity of the current left and right row after NormalizeValues has
        ' mapped the marker to 0. They are overwritten for each row that is handled.
        Dim _tempRowSensLeft As Long
        Dim _tempRowSensRight As Long
        ' The MAPITable created here is replaced by the folder's own items table before it is
        ' used. The Finally block releases whatever object the variable holds when the method
        ' exits.
        Dim tableLeft = New Redemption.MAPITable
        Dim tableRight = New Redemption.MAPITable
        Dim columnsLeft As Array = Nothing
        Dim columnsRight As Array = Nothing
        ' These are one-element placeholders. DefineFolderType ReDims sort, sortOrder and columns
        ' for each item type. Nothing in this module assigns the sortOrder elements, so every flag
        ' keeps its default False.
        Dim sortOrder(0) As Boolean
        ' This is the starting single-column value. DefineFolderType overwrites both sort and
        ' columns for every item type it lists.
        Dim sort() As Integer = {&HFFF0102}
        Dim columns() As Integer = {&HFFF0102}
        ' This object converts the binary EntryID columns to strings through HrArrayToString. It
        ' is passed down to EqualsItems, LeftBigger and RightBigger, and the Finally block
        ' releases it.
        Dim mapiUtils = New Redemption.MAPIUtils
        Dim rowID As Integer
        Dim rowCount As Integer
        Dim _tempCategoriesLeft As Object() = Nothing
        Dim _tempCategoriesRight As Object() = Nothing
        Dim _tmpCompanyNameLeft As String = ""
        Dim _tmpCompanyNameRight As String = ""
        ' The value -1 holds only until the left folder's DefaultItemType is assigned, just before
        ' the first rows are read.
        Dim folderType As Long = -1
        Dim cnt As Integer = 0

        ' A cancel that is already pending returns before anything is read or written, and that
        ' includes the tblFolders row.
        If OutFolderCancellationPending Then Return

        Try
            ' Custom forms are copied before the unchanged-folder check, so they are synced even
            ' when no items changed. Direction 1 copies left to right, 2 copies right to left, and
            ' any other value copies both ways.
            If settings.Default.SyncCustomForms Then
                If syncDirection = 2 Then
                    SyncCustomForms(rdoFolderRight, rdoFolderLeft, storeGUID)
                ElseIf syncDirection = 1 Then
                    SyncCustomForms(rdoFolderLeft, rdoFolderRight, storeGUID)
                Else
                    SyncCustomForms(rdoFolderLeft, rdoFolderRight, storeGUID)
                    ' The flag is checked between the two copy passes. A cancel during the first
                    ' direction therefore stops the second direction from starting.
                    If OutFolderCancellationPending Then Return
                    SyncCustomForms(rdoFolderRight, rdoFolderLeft, storeGUID)
                End If
            End If

            If OutFolderCancellationPending Then Return

            Dim folderID As Integer
            ' Both folders are needed to key the tblFolders row. Either folder missing raises an
            ' exception inside the Try, and the Catch below logs it, so the caller sees a normal
            ' return with nothing collected.
            If Not (rdoFolderLeft Is Nothing) And Not (rdoFolderRight Is Nothing) Then
                ' folderID keys everything that follows: the stored folder hashes, every tblItems
                ' lookup and every queued item. UpdateTblFolder also marks the row Active before
                ' the unchanged-folder check can return early.
                folderID = UpdateTblFolder(rdoFolderLeft.EntryID, rdoFolderRight.EntryID, syncID)
            Else
                ' This exception is thrown inside the Try, so the Catch below logs it instead of
                ' passing it to the caller.
                Throw New Exception("RdoFolderLeft Is Nothing or RdoFolderRight Is Nothing")
            End If

            If OutFolderCancellationPending Then Return

            ' Each side gets a filter for its own item type. Only the left filter's hash reaches
            ' _filterHash and the two folder hashes.
            Dim filterLeft = GetFilterSettings(rdoFolderLeft.DefaultItemType, settings)
            Dim filterRight = GetFilterSettings(rdoFolderRight.DefaultItemType, settings)

            ' _filterHash is module state. Every ClassItem, ClassPair and ClassItemDelete built
            ' later in this run reads it, so it must be set before SearchDeletes below.
            _filterHash = If(filterLeft Is Nothing, "", filterLeft.GetFilterHash()) '! same as for right folder

            ' Both live hashes are computed with the same filter-hash argument, so the two values
            ' can be compared against the pair of hashes stored for this folder row.
            Dim leftFolderHash As String = FTOutlookProvider.GetFolderHash(rdoFolderLeft, _filterHash)
            If OutFolderCancellationPending Then Return
            Dim rightFolderHash As String = FTOutlookProvider.GetFolderHash(rdoFolderRight, _filterHash)
            If OutFolderCancellationPending Then Return
            Dim leftFolderDbHash As String = ""
            Dim rightFolderDbHash As String = ""

            ' Both outputs start as empty strings before this call fills them by reference.
            FTDbProvider.GetFoldersHash(folderID, leftFolderDbHash, rightFolderDbHash)

            ' The comparison is skipped only when both stored hashes are non-empty and both
            ' folders still hash to them. An empty stored hash never causes a skip.
            If Not String.IsNullOrEmpty(leftFolderDbHash) And Not String.IsNullOrEmpty(rightFolderDbHash) AndAlso (leftFolderHash = leftFolderDbHash And rightFolderHash = rightFolderDbHash) Then Return

            ' Exchange detection decides which EntryID column DefineFolderType and SearchDeletes
            ' select, so it has to be known before either of them runs.
            Dim isLeftExchange As Boolean = FTOutlookProvider.GetIsExchange(rdoFolderLeft)
            Dim isRightExchange As Boolean = FTOutlookProvider.GetIsExchange(rdoFolderRight)

            If OutFolderCancellationPending Then Return

            ' With syncDirection 2, deletions on the left are not searched. Direction 1 skips the
            ' right side below.
            If Not (rdoFolderLeft Is Nothing) Then
                If Not syncDirection = 2 Then
                    ' Deletions are found before the walk starts. SearchDeletes logs its own
                    ' errors and does not raise them, so a failure there does not stop the
                    ' comparison of new and modified items.
                    SearchDeletes(rdoFolderLeft, DeletesLeftCollection, 1, folderID, storeGUID, rdoFolderRight.EntryID, isLeftExchange)
                End If
                ' The named-property tags come from this folder's GetIDsFromNames. The call must
                ' therefore run before the left table is set up, and again for the right folder.
                DefineFolderType(rdoFolderLeft, columns, sort, sortOrder, isLeftExchange)
            Else
                Throw New Exception("RdoFolderLeft is Nothing")
            End If
            If OutFolderCancellationPending Then Return

            ' The filter, the column set and the sort are all set before GoToFirst. The first
            ' GetRow below then reads from the start of the configured view.
            tableLeft = rdoFolderLeft.Items.MAPITable
            If Not tableLeft Is Nothing Then
                With tableLeft
                    ' filterLeft is Nothing for item types that GetFilterSettings does not list,
                    ' and that Nothing is passed on as it is.
                    FTOutlookProvider.ApplyFilter(.Filter, rdoFolderLeft, filterLeft)
                    .Columns = columns
                    .Sort(sort, sortOrder)
                    .GoToFirst()
                End With
            Else
                Throw New Exception("tempTableLeft is Nothing")
            End If

            If OutFolderCancellationPending Then Return

            Dim indexes As Dictionary(Of String, Integer)
            If Not (rdoFolderRight Is Nothing) Then
                If Not syncDirection = 1 Then
                    SearchDeletes(rdoFolderRight, DeletesRightCollection, 2, folderID, storeGUID, rdoFolderLeft.EntryID, isRightExchange)
                End If

                ' This second call overwrites columns, sort and sortOrder, and indexes come from
                ' it alone. The left table already took its columns from the first call, so both
                ' item types must place every named index at the same position.
                indexes = DefineFolderType(rdoFolderRight, columns, sort, sortOrder, isRightExchange)
            Else
                Throw New Exception("RdoFolderRight is Nothing")
            End If
            If OutFolderCancellationPending Then Return

            ' The right table takes its column set from the second DefineFolderType call, so its
            ' named-property tags are the ones resolved in the right folder's store.
            tableRight = rdoFolderRight.Items.MAPITable
            If Not tableRight Is Nothing Then
                With tableRight
                    FTOutlookProvider.ApplyFilter(.Filter, rdoFolderRight, filterRight)
                    .Columns = columns
                    .Sort(sort, sortOrder)
                    .GoToFirst()
                End With
            Else
                Throw New Exception("tempTableRight is Nothing")
            End If

            If OutFolderCancellationPending Then Return

            ' folderType is taken from the left folder only.
            folderType = rdoFolderLeft.DefaultItemType

            If OutFolderCancellationPending Then Return

            If Not tableLeft Is Nothing Then
                ' The first row of each table is fetched once here, and after that only GetMAPIRow
                ' advances the tables. A Nothing row means the table is empty or has run out.
                columnsLeft = tableLeft.GetRow()
            Else
                Throw New Exception("tempTableLeft is Nothing")
            End If
            If Not tableRight Is Nothing Then
                columnsRight = tableRight.GetRow()
            Else
                Throw New Exception("tempTableRight is Nothing")
            End If

            If OutFolderCancellationPending Then Return

            If Not columns Is Nothing Then
                ' rowCount is the last column index the walk compares, starting from 2. The
                ' trailing six columns, which include Sensitivity, Status, FilterDate,
                ' MessageClass and UnRead, are left out. For example, mail has 11 columns, so 11 -
                ' 7 = 4 and columns 2 to 4 are compared. Contacts keep seven trailing columns,
                ' hence the extra -1: 16 - 7 - 1 = 8.
                rowCount = columns.Length - 7
                If folderType = 2 Or folderType = 7 Then
                    rowCount = rowCount - 1
                End If
            Else
                Throw New Exception("Columns is Nothing")
            End If

            If OutFolderCancellationPending Then Return


            ' Merge walk over two tables sorted by the same criteria. When all compared columns
            ' match, the rows are a candidate match and EqualsItems decides which cursor moves.
            ' Otherwise the first differing column decides which row sorts lower. That row has no
            ' counterpart at this position, so it is handled alone and only its cursor advances.
            ' Each pass moves at least one cursor only while rowCount is at least 2.
            Do While Not columnsLeft Is Nothing And Not columnsRight Is Nothing
                cnt += 1
                ' rowID starts at 2, so EntryID at index 0 and LastModificationTime at index 1
                ' never take part in matching. Subject at index 2 is always the first compared
                ' column.
                For rowID = 2 To rowCount
                    Dim compareFlag As Boolean = False

                    ' An integer &H8004010F in a column is treated as an empty field. It matches
                    ' an empty string, a date of 1/1/4501 or 0 in the other row.
                    If columnsLeft.GetValue(rowID).Equals(columnsRight.GetValue(rowID)) Then
                        ' Object.Equals compares both the value and the boxed type. An Integer 5
                        ' and a Long 5 therefore do not count as equal on this line and fall
                        ' through to the marker checks.
                        compareFlag = True
                    ElseIf TypeName(columnsLeft.GetValue(rowID)).ToLower = "integer" AndAlso CInt(columnsLeft.GetValue(rowID)) = &H8004010F Then
                        'field is empty
                        Select Case TypeName(columnsRight.GetValue(rowID))
                            Case "String"
                                If Not (columnsRight.GetValue(rowID).ToString() = String.Empty) Then Exit Select
                                compareFlag = True
                            Case "DateTime"
                                If Not (CDate(columnsRight.GetValue(rowID)) = #1/1/4501#) Then Exit Select
                                compareFlag = True
                            Case "Date"
                                If Not (CDate(columnsRight.GetValue(rowID)) = #1/1/4501#) Then Exit Select
                                compareFlag = True
                            Case "Integer"
                                If Not (CInt(columnsRight.GetValue(rowID)) = 0) Then Exit Select
                                compareFlag = True
                        End Select
                    End If

                    ' Mirror check with the marker on the right. It runs even when the first check
                    ' already matched, and can only set compareFlag, never clear it.
                    If TypeName(columnsRight.GetValue(rowID)).ToLower = "integer" AndAlso CInt(columnsRight.GetValue(rowID)) = &H8004010F Then
                        'field is empty
                        Select Case TypeName(columnsLeft.GetValue(rowID))
                            Case "String"
                                If Not (columnsLeft.GetValue(rowID).ToString() = String.Empty) Then Exit Select
                                compareFlag = True
                            Case "DateTime"
                                If Not (CDate(columnsLeft.GetValue(rowID)) = #1/1/4501#) Then Exit Select
                                compareFlag = True
                            Case "Date"
                                If Not (CDate(columnsLeft.GetValue(rowID)) = #1/1/4501#) Then Exit Select
                                compareFlag = True
                            Case "Integer"
                                If Not (CInt(columnsLeft.GetValue(rowID)) = 0) Then Exit Select
                                compareFlag = True
                        End Select

                    End If


                    ' compareFlag applies only to the current column, and each pass of the For
                    ' starts it at False again. Every compared column therefore has to match
                    ' before the candidate-pair branch is reached.
                    If compareFlag Then
                        ' Rows become a candidate pair only when the last compared column also
                        ' matches. A match on an earlier column just moves on to the next column.
                        If rowID = rowCount Then

                            ' Both company-name cells go through ToString, so a marker integer
                            ' arrives as its decimal text. That is why SetCompanyName compares
                            ' against the marker's text form.
                            Call SetCompanyName(folderType, columnsLeft.GetValue(indexes("CompanyName")).ToString(), columnsRight.GetValue(indexes("CompanyName")).ToString(), _tmpCompanyNameLeft, _tmpCompanyNameRight)

                            ' Assigning the Object cell to a Long is an implicit conversion, which
                            ' needs Option Strict Off. The marker integer becomes a negative Long,
                            ' and NormalizeValues maps it to 0.
                            Dim leftSensitivity As Long = columnsLeft.GetValue(indexes("Sensitivity"))
                            Dim leftSubject As Object = columnsLeft.GetValue(indexes("Subject"))
                            ' This call writes the normalised sensitivity into _tempRowSensLeft.
                            ' That value is passed to EqualsItems and narrowed to Integer there,
                            ' which is why the conversion warning is suppressed around the call.
                            Call NormalizeValues(_tempRowSensLeft, leftSensitivity, leftSubject)

                            Dim rightSensitivity As Long = columnsRight.GetValue(indexes("Sensitivity"))
                            Dim rightSubject As Object = columnsRight.GetValue(indexes("Subject"))
                            Call NormalizeValues(_tempRowSensRight, rightSensitivity, rightSubject)

                            If Not mapiUtils Is Nothing Then
#Disable Warning BC42016 ' Conversion from 'Long' to 'Integer' may cause loss of precision.
                                ' EqualsItems returns 1 when the left row is new against a known
                                ' right row. Only the left cursor then moves, and the right row is
                                ' tried against the next left row. A return of 2 is the mirror
                                ' case. A return of 0 or 3, and the 0 returned after a logged
                                ' error, move both cursors.
                                Select Case EqualsItems(storeGUID, syncDirection, folderID, rdoFolderLeft.EntryID, rdoFolderRight.EntryID, _tempRowSensLeft, _tempRowSensRight, _
                                                        _tempCategoriesLeft, _tempCategoriesRight, _tmpIfConflict, _tmpCompanyNameLeft, _tmpCompanyNameRight, _
                                                        columnsLeft, columnsRight, indexes, mapiUtils)
#Enable Warning BC42016 ' Conversion from 'Long' to 'Integer' may cause loss of precision.
                                    Case 1
                                        GetMAPIRow(tableLeft, columnsLeft)
                                    Case 2
                                        GetMAPIRow(tableRight, columnsRight)
                                    Case Else
                                        GetMAPIRow(tableLeft, columnsLeft)
                                        GetMAPIRow(tableRight, columnsRight)
                                End Select
                            Else
                                Throw New Exception("MAPIUtils Is Nothing")
                            End If
                        End If

                    Else
                        ' Reached when the column differs and is not an empty match. The rows are
                        ' ordered only if both values share a type or one of them carries the
                        ' &H8004010F marker. Otherwise both rows are skipped without being
                        ' recorded, and both cursors move.
                        If (TypeName(columnsLeft.GetValue(rowID)) = TypeName(columnsRight.GetValue(rowID))) OrElse (TypeName(columnsRight.GetValue(rowID)).ToLower = "integer" AndAlso CInt(columnsRight.GetValue(rowID)) = &H8004010F OrElse TypeName(columnsLeft.GetValue(rowID)).ToLower = "integer" AndAlso CInt(columnsLeft.GetValue(rowID)) = &H8004010F) Then
                            ' Only the type of the left value is checked at this point. When it is
                            ' a string, the right value is turned into text with ToString, so a
                            ' marker integer on the right is compared as its digit text.
                            If TypeName(columnsLeft.GetValue(rowID)) = "String" Then
                                ' If the left value sorts after the right one, the right row is
                                ' the lower one. It is checked as a right-only item and only the
                                ' right cursor moves. With syncDirection 1 the right row is
                                ' skipped without being recorded.
                                If columnsLeft.GetValue(rowID).ToString.CompareTo(columnsRight.GetValue(rowID).ToString) > 0 Then
                                    If Not syncDirection = 1 Then
                                        If Not mapiUtils Is Nothing Then
                                            Call SetCompanyName(folderType, "", columnsRight.GetValue(indexes("CompanyName")).ToString(), _tmpCompanyNameLeft, _tmpCompanyNameRight)

                                            Dim rightSensitivity As Long = columnsRight.GetValue(indexes("Sensitivity"))
                                            Dim rightSubject As Object = columnsRight.GetValue(indexes("Subject"))
                                            Call NormalizeValues(_tempRowSensRight, rightSensitivity, rightSubject)

                                            ' LeftBigger is named after the comparison result, a
                                            ' bigger left value, but it processes the right row.
                                            ' For that reason only right-side values are passed to
                                            ' it.
                                            LeftBigger(storeGUID, folderID, rdoFolderLeft.EntryID, rdoFolderRight.EntryID, _tempRowSensRight, _tempCategoriesRight, _tmpIfConflict, _tmpCompanyNameRight, columnsRight, indexes, mapiUtils)
                                        Else
                                            Throw New Exception("MAPIUtils Is Nothing")
                                        End If
                                    End If
                                    ' Exit For abandons the remaining columns. After one row has
                                    ' been handled alone, the next pass must restart the
                                    ' comparison from Subject with the new pair of rows.
                                    Call GetMAPIRow(tableRight, columnsRight)

                                    Exit For
                                Else
                                    ' Here the left row sorts lower or ties under CompareTo. It is
                                    ' checked alone and only the left cursor moves. With
                                    ' syncDirection 2 it is skipped without being recorded.
                                    If Not syncDirection = 2 Then
                                        If Not mapiUtils Is Nothing Then
                                            Call SetCompanyName(folderType, columnsLeft.GetValue(indexes("CompanyName")).ToString(), "", _tmpCompanyNameLeft, _tmpCompanyNameRight)

                                            Dim leftSensitivity As Long = columnsLeft.GetValue(indexes("Sensitivity"))
                                            Dim leftSubject As Object = columnsLeft.GetValue(indexes("Subject"))
                                            Call NormalizeValues(_tempRowSensLeft, leftSensitivity, leftSubject)

                                            ' This is the mirror of the right-only branch.
                                            ' RightBigger receives only left-side values and looks
                                            ' the item up by EntryID1.
                                            RightBigger(storeGUID, folderID, rdoFolderLeft.EntryID, rdoFolderRight.EntryID, _tempRowSensLeft, _tempCategoriesLeft, _tmpIfConflict, _tmpCompanyNameLeft, columnsLeft, indexes, mapiUtils)
                                        Else
                                            Throw New Exception("MAPIUtils Is Nothing")
                                        End If
                                    End If
                                    Call GetMAPIRow(tableLeft, columnsLeft)
                                    Exit For
                                End If
                            Else
                                ' Non-string values are ordered here, read straight from the cells
                                ' without any normalisation.
                                Dim tmpDataLeft = columnsLeft.GetValue(rowID)
                                Dim tmpDataRight = columnsRight.GetValue(rowID)
                                Dim rightBiggerFlag = False
                                ' Only same-typed DateTime or Integer values are ordered. Any
                                ' other combination leaves rightBiggerFlag False, including one
                                ' side holding the &H8004010F marker, so the left row is the one
                                ' taken alone.
                                If TypeName(tmpDataLeft).ToLower = TypeName(tmpDataRight).ToLower Then
                                    Select Case TypeName(tmpDataLeft).ToLower
                                        Case "datetime"
                                            ' A later date on the left means the right row sorts
                                            ' lower. This matches the string branch, where a
                                            ' greater left value sends the right row to
                                            ' LeftBigger.
                                            If CDate(tmpDataLeft) > CDate(tmpDataRight) Then
                                                rightBiggerFlag = True
                                            End If
                                        Case "integer"
                                            ' Integers follow the same rule as dates. For example,
                                            ' a left value of 3 and a right value of 1 send the
                                            ' right row to LeftBigger, and only the right cursor
                                            ' advances.
                                            If CInt(tmpDataLeft) > CInt(tmpDataRight) Then
                                                rightBiggerFlag = True
                                            End If
                                    End Select
                                End If
                                If rightBiggerFlag Then
                                    If Not syncDirection = 1 Then
                                        If Not mapiUtils Is Nothing Then
                                            Call SetCompanyName(folderType, "", columnsRight.GetValue(indexes("CompanyName")).ToString(), _tmpCompanyNameLeft, _tmpCompanyNameRight)

                                            Dim rightSensitivity As Long = columnsRight.GetValue(indexes("Sensitivity"))
                                            Dim rightSubject As Object = columnsRight.GetValue(indexes("Subject"))
                                            Call NormalizeValues(_tempRowSensRight, rightSensitivity, rightSubject)

                                            LeftBigger(storeGUID, folderID, rdoFolderLeft.EntryID, rdoFolderRight.EntryID, _tempRowSensRight, _tempCategoriesRight, _tmpIfConflict, _tmpCompanyNameRight, columnsRight, indexes, mapiUtils)
                                        Else
                                            Throw New Exception("MAPIUtils Is Nothing")
                                        End If
                                    End If

                                    Call GetMAPIRow(tableRight, columnsRight)
                                    Exit For
                                Else
                                    If Not syncDirection = 2 Then
                                        If Not mapiUtils Is Nothing Then
                                            Call SetCompanyName(folderType, columnsLeft.GetValue(indexes("CompanyName")).ToString(), "", _tmpCompanyNameLeft, _tmpCompanyNameRight)

                                            Dim leftSensitivity As Long = columnsLeft.GetValue(indexes("Sensitivity"))
                                            Dim leftSubject As Object = columnsLeft.GetValue(indexes("Subject"))
                                            Call NormalizeValues(_tempRowSensLeft, leftSensitivity, leftSubject)

                                            RightBigger(storeGUID, folderID, rdoFolderLeft.EntryID, rdoFolderRight.EntryID, _tempRowSensLeft, _tempCategoriesLeft, _tmpIfConflict, _tmpCompanyNameLeft, columnsLeft, indexes, mapiUtils)
                                        Else
                                            Throw New Exception("MAPIUtils Is Nothing")
                                        End If
                                    End If
                                    Call GetMAPIRow(tableLeft, columnsLeft)
                                    Exit For
                                End If
                            End If
                        Else
                            Call GetMAPIRow(tableLeft, columnsLeft)
                            Call GetMAPIRow(tableRight, columnsRight)
                            Exit For
                        End If
                    End If
                    ' Cancel is checked after every column. A cancel in the middle of a row
                    ' returns without handling the current rows, and any items already queued stay
                    ' in the collections.
                    If OutFolderCancellationPending Then Return
                Next rowID
                If OutFolderCancellationPending Then Return
                ' FTSystemTimeMonitor.Delay throttles the walk once per pass of the outer loop.
                ' SearchDeletes applies the same delay once per database row.
                System.Threading.Thread.Sleep(FTSystemTimeMonitor.Delay)
            Loop

            If OutFolderCancellationPending Then Return

            ' Once the other table has run out, the remaining rows on this side have no
            ' counterpart. Each is checked alone, with the same direction rules as in the walk.
            If columnsRight Is Nothing And Not columnsLeft Is Nothing Then
                Do While Not columnsLeft Is Nothing
                    cnt += 1
                    If Not syncDirection = 2 Then
                        If Not mapiUtils Is Nothing Then
                            Call SetCompanyName(folderType, columnsLeft.GetValue(indexes("CompanyName")).ToString(), "", _tmpCompanyNameLeft, _tmpCompanyNameRight)

                            Dim leftSensitivity As Long = columnsLeft.GetValue(indexes("Sensitivity"))
                            Dim leftSubject As Object = columnsLeft.GetValue(indexes("Subject"))
                            Call NormalizeValues(_tempRowSensLeft, leftSensitivity, leftSubject)

                            RightBigger(storeGUID, folderID, rdoFolderLeft.EntryID, rdoFolderRight.EntryID, _tempRowSensLeft, _tempCategoriesLeft, _tmpIfConflict, _tmpCompanyNameLeft, columnsLeft, indexes, mapiUtils)
                        Else
                            Throw New Exception("MAPIUtils Is Nothing")
                        End If
                    End If
                    ' The cursor advances whether or not the row was handled. With direction 2 the
                    ' left table is still drained to its end without anything being recorded.
                    Call GetMAPIRow(tableLeft, columnsLeft)
                    If OutFolderCancellationPending Then Return
                Loop
            ElseIf Not columnsRight Is Nothing And columnsLeft Is Nothing Then
                Do While Not columnsRight Is Nothing
                    cnt += 1
                    If Not syncDirection = 1 Then
                        If Not mapiUtils Is Nothing Then
                            Call SetCompanyName(folderType, "", columnsRight.GetValue(indexes("CompanyName")).ToString(), _tmpCompanyNameLeft, _tmpCompanyNameRight)

                            Dim rightSensitivity As Long = columnsRight.GetValue(indexes("Sensitivity"))
                            Dim rightSubject As Object = columnsRight.GetValue(indexes("Subject"))
                            Call NormalizeValues(_tempRowSensRight, rightSensitivity, rightSubject)

                            LeftBigger(storeGUID, folderID, rdoFolderLeft.EntryID, rdoFolderRight.EntryID, _tempRowSensRight, _tempCategoriesRight, _tmpIfConflict, _tmpCompanyNameRight, columnsRight, indexes, mapiUtils)
                        Else
                            Throw New Exception("MAPIUtils Is Nothing")
                        End If
                    End If
                    ' The right-side drain mirrors the left one. With direction 1 every remaining
                    ' right row is read and skipped.
                    Call GetMAPIRow(tableRight, columnsRight)
                    If OutFolderCancellationPending Then Return
                Loop
            End If

        Catch ex As Exception
            ' A disk-space HResult is rethrown as FTDiskSpaceException and leaves this method.
            ' Every other error is logged and swallowed, so the caller sees a normal return with
            ' partly filled collections.
            If Marshal.GetHRForException(ex) = &H8004010D Then
                ' The message comes from Texts.Errors.ChangesSearchDiskSpace, and the original
                ' exception is passed along as the second argument.
                Throw New FTDiskSpaceException(Texts.Errors.ChangesSearchDiskSpace, ex)
            End If
            Dim folderName As String = ""
            ' Reading the name can fail on a broken folder. It has its own Try so that the
            ' original error is still logged.
            Try
                folderName = rdoFolderLeft.Name
            Catch
            End Try
            If String.IsNullOrEmpty(folderName) Then
                ' When no folder name is available, the exception is logged alone. Otherwise the
                ' folder name is added as a short suffix message.
                FTLog.Error(ex)
            Else
                FTLog.Error(String.Format(" (Folder: {0}).", folderName), ex)
            End If
        Finally
            ' ReleaseObj is called on everything that may hold a COM object, including the row
            ' arrays, before the references are cleared. The Finally block also runs on every
            ' early cancel Return inside the Try.
            Call ReleaseObj(columnsLeft)
            Call ReleaseObj(columnsRight)
            Call ReleaseObj(tableLeft)
            Call ReleaseObj(tableRight)
            Call ReleaseObj(mapiUtils)
            columnsLeft = Nothing
            columnsRight = Nothing
            sortOrder = Nothing
            sort = Nothing
            columns = Nothing
            tableLeft = Nothing
            tableRight = Nothing
            mapiUtils = Nothing
            _tempCategoriesLeft = Nothing
            _tempCategoriesRight = Nothing
            Try
                ' Forces a collection so that COM wrappers dropped by this run are finalised now.
                ' NoGC turns this off.
                If Not NoGC Then
                    ' The SyncLock on FinalizersWait serialises this collect-and-wait with any
                    ' other code that locks the same object.
                    SyncLock FinalizersWait
                        GC.Collect()
                        ' WaitForPendingFinalizers blocks this thread until the finalizer queue
                        ' drains, so each call waits for everything that the collection has just
                        ' queued.
                        GC.WaitForPendingFinalizers()
                    End SyncLock
                End If
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same sorted walk as SyncOutlookFolders but only collects pairs. A pair is two rows
    ''' whose compared columns all match and that the database knows on neither side. Returns
    ''' Nothing when cancelled or when both folder hashes are unchanged. Otherwise it returns the
    ''' pair list, even after a logged error. Deletions and custom forms are not handled here.
    ''' </summary>
    Public Function SearchNewPairs(ByVal syncDirection As Short, _
                                      ByRef rdoFolderLeft As Redemption.RDOFolder, _
                                      ByRef rdoFolderRight As Redemption.RDOFolder, _
                                      ByVal syncID As Long, _
                                      ByVal storeGUID As Guid, _
                                      ByRef settings As IFTSettings) As Collection
        Dim _tempRowSensLeft As Long
        Dim _tempRowSensRight As Long
        Dim tableLeft = New Redemption.MAPITable
        Dim tableRight = New Redemption.MAPITable
        Dim columnsLeft As Array = Nothing
        Dim columnsRight As Array = Nothing
        Dim sortOrder(0) As Boolean
        Dim sort() As Integer = {&HFFF0102}
        Dim columns() As Integer = {&HFFF0102}
        Dim mapiUtils = New Redemption.MAPIUtils
        Dim rowID As Integer
        Dim rowCount As Integer
        Dim folderID As Integer
        Dim _tmpCompanyNameLeft As String = ""
        Dim _tmpCompanyNameRight As String = ""
        Dim folderType As Long = -1
        Dim cnt As Integer = 0
        ' pairList is local and is returned to the caller. This method never touches
        ' NewPairsCollection.
        Dim pairList As New Collection

        ' Nothing, rather than an empty collection, signals a cancel, so callers must check the
        ' result for Nothing.
        If OutFolderCancellationPending Then Return Nothing

        Try
            If Not (rdoFolderLeft Is Nothing) And Not (rdoFolderRight Is Nothing) Then
                ' This is the same tblFolders lookup as in SyncOutlookFolders. Calling both
                ' methods for one folder pair under one syncID therefore finds and uses the same
                ' folder row.
                folderID = UpdateTblFolder(rdoFolderLeft.EntryID, rdoFolderRight.EntryID, syncID)
            Else
                Throw New Exception("RdoFolderLeft Is Nothing or RdoFolderRight Is Nothing")
            End If
            If OutFolderCancellationPending Then Return Nothing

            Dim filterLeft = GetFilterSettings(rdoFolderLeft.DefaultItemType, settings)
            Dim filterRight = GetFilterSettings(rdoFolderRight.DefaultItemType, settings)

            ' The hash has to be set before any ClassPair is built, because ItemsArePair builds
            ' every pair with this hash.
            _filterHash = If(filterLeft Is Nothing, "", filterLeft.GetFilterHash()) '! same as for right folder

            Dim leftFolderHash As String = FTOutlookProvider.GetFolderHash(rdoFolderLeft, _filterHash)
            If OutFolderCancellationPending Then Return Nothing
            Dim rightFolderHash As String = FTOutlookProvider.GetFolderHash(rdoFolderRight, _filterHash)
            If OutFolderCancellationPending Then Return Nothing
            Dim leftFolderDbHash As String = ""
            Dim rightFolderDbHash As String = ""

            FTDbProvider.GetFoldersHash(folderID, leftFolderDbHash, rightFolderDbHash)

            ' Unchanged folders also return Nothing, so an unchanged folder and a cancel produce
            ' the same result.
            If Not String.IsNullOrEmpty(leftFolderDbHash) And Not String.IsNullOrEmpty(rightFolderDbHash) AndAlso (leftFolderHash = leftFolderDbHash And rightFolderHash = rightFolderDbHash) Then Return Nothing

            ' As in SyncOutlookFolders, the Exchange flags decide which EntryID column each table
            ' selects.
            Dim isLeftExchange As Boolean = FTOutlookProvider.GetIsExchange(rdoFolderLeft)

            Dim isRightExchange As Boolean = FTOutlookProvider.GetIsExchange(rdoFolderRight)
            If OutFolderCancellationPending Then Return Nothing

            If Not (rdoFolderLeft Is Nothing) Then
                ' No SearchDeletes call is made here. Only the column layout is taken from the
                ' left folder.
                DefineFolderType(rdoFolderLeft, columns, sort, sortOrder, isLeftExchange)
            Else
                Throw New Exception("RdoFolderLeft is Nothing")
            End If
            If OutFolderCancellationPending Then Return Nothing

            tableLeft = rdoFolderLeft.Items.MAPITable
            If Not tableLeft Is Nothing Then
                With tableLeft
                    FTOutlookProvider.ApplyFilter(.Filter, rdoFolderLeft, filterLeft)
                    .Columns = columns
                    .Sort(sort, sortOrder)
                    .GoToFirst()
                End With
            Else
                Throw New Exception("tempTableLeft is Nothing")
            End If

            If OutFolderCancellationPending Then Return Nothing

            Dim indexes As Dictionary(Of String, Integer)
            If Not (rdoFolderRight Is Nothing) Then
                ' As in SyncOutlookFolders, indexes come from the right folder's call and are
                ' applied to the rows of both tables.
                indexes = DefineFolderType(rdoFolderRight, columns, sort, sortOrder, isRightExchange)
            Else
                Throw New Exception("RdoFolderRight is Nothing")
            End If

            If OutFolderCancellationPending Then Return Nothing

            tableRight = rdoFolderRight.Items.MAPITable
            If Not tableRight Is Nothing Then
                With tableRight
                    FTOutlookProvider.ApplyFilter(.Filter, rdoFolderRight, filterRight)
                    .Columns = columns
                    .Sort(sort, sortOrder)
                    .GoToFirst()
                End With
            Else
                Throw New Exception("tempTableRight is Nothing")
            End If

            If OutFolderCancellationPending Then Return Nothing

            folderType = rdoFolderLeft.DefaultItemType

            If OutFolderCancellationPending Then Return Nothing

            If Not tableLeft Is Nothing Then
                columnsLeft = tableLeft.GetRow()
            Else
                Throw New Exception("tempTableLeft is Nothing")
            End If
            If Not tableRight Is Nothing Then
                columnsRight = tableRight.GetRow()
            Else
                Throw New Exception("tempTableRight is Nothing")
            End If

            If OutFolderCancellationPending Then Return Nothing

            If Not columns Is Nothing Then
                ' The rowCount rule is the same as in SyncOutlookFolders. Appointments have 11
                ' columns, so columns 2 to 4 are compared. Notes have 9 columns, so 9 - 7 = 2 and
                ' only Subject is compared.
                rowCount = columns.Length - 7
                If folderType = 2 Or folderType = 7 Then
                    rowCount = rowCount - 1
                End If
            Else
                Throw New Exception("Columns is Nothing")
            End If

            If OutFolderCancellationPending Then Return Nothing

            ' The loop ends as soon as either table runs out. The rows left over on the other side
            ' are not examined, because a pair needs a row on both sides.
            Do While Not columnsLeft Is Nothing And Not columnsRight Is Nothing
                cnt += 1
                For rowID = 2 To rowCount
                    Dim compareFlag As Boolean = False
                    If columnsLeft.GetValue(rowID).Equals(columnsRight.GetValue(rowID)) Then
                        compareFlag = True
                    ElseIf TypeName(columnsLeft.GetValue(rowID)).ToLower = "integer" AndAlso CInt(columnsLeft.GetValue(rowID)) = &H8004010F Then
                        'field is empty
                        Select Case TypeName(columnsRight.GetValue(rowID))
                            Case "String"
                                If Not (columnsRight.GetValue(rowID).ToString() = String.Empty) Then Exit Select
                                compareFlag = True
                            Case "DateTime"
                                If Not (CDate(columnsRight.GetValue(rowID)) = #1/1/4501#) Then Exit Select
                                compareFlag = True
                            Case "Date"
                                If Not (CDate(columnsRight.GetValue(rowID)) = #1/1/4501#) Then Exit Select
                                compareFlag = True
                            Case "Integer"
                                If Not (CInt(columnsRight.GetValue(rowID)) = 0) Then Exit Select
                                compareFlag = True
                        End Select
                    End If

                    If TypeName(columnsRight.GetValue(rowID)).ToLower = "integer" AndAlso CInt(columnsRight.GetValue(rowID)) = &H8004010F Then
                        'field is empty?
                        Select Case TypeName(columnsLeft.GetValue(rowID))
                            Case "String"
                                If Not (columnsLeft.GetValue(rowID).ToString() = String.Empty) Then Exit Select
                                compareFlag = True
                            Case "DateTime"
                                If Not (CDate(columnsLeft.GetValue(rowID)) = #1/1/4501#) Then Exit Select
                                compareFlag = True
                            Case "Date"
                                If Not (CDate(columnsLeft.GetValue(rowID)) = #1/1/4501#) Then Exit Select
                                compareFlag = True
                            Case "Integer"
                                If Not (CInt(columnsLeft.GetValue(rowID)) = 0) Then Exit Select
                                compareFlag = True
                        End Select

                    End If

                    ' Unlike SyncOutlookFolders, a mismatch moves both cursors. Rows are therefore
                    ' paired only when they sit at the same position in both sorted tables.
                    If Not compareFlag Then
                        Call GetMAPIRow(tableLeft, columnsLeft)
                        Call GetMAPIRow(tableRight, columnsRight)
                        Exit For
                    Else
                        ' The database is consulted only after the last compared column has also
                        ' matched.
                        If rowID = rowCount Then

                            Call SetCompanyName(folderType, columnsLeft.GetValue(indexes("CompanyName")).ToString(), columnsRight.GetValue(indexes("CompanyName")).ToString(), _tmpCompanyNameLeft, _tmpCompanyNameRight)

                            ' The cell is converted with CInt first and then widened to Long. The
                            ' marker becomes a negative value, which NormalizeValues then maps to
                            ' 0.
                            Dim leftSensitivity As Long = CInt(columnsLeft.GetValue(indexes("Sensitivity")))
                            Dim leftSubject As Object = columnsLeft.GetValue(indexes("Subject"))
                            Call NormalizeValues(_tempRowSensLeft, leftSensitivity, leftSubject)
                            Dim rightSensitivity As Long = CInt(columnsRight.GetValue(indexes("Sensitivity")))
                            Dim rightSubject As Object = columnsRight.GetValue(indexes("Subject"))
                            Call NormalizeValues(_tempRowSensRight, rightSensitivity, rightSubject)

                            If Not mapiUtils Is Nothing Then
#Disable Warning BC42016 ' Conversion from 'Long' to 'Integer' may cause loss of precision.
                                ' ItemsArePair returns only 3 or 0, so both cursors always move
                                ' here.
                                Select Case ItemsArePair(storeGUID, syncDirection, folderID, rdoFolderLeft.EntryID, rdoFolderRight.EntryID, _tempRowSensLeft, _tempRowSensRight, _tmpCompanyNameLeft, _tmpCompanyNameRight, columnsLeft, columnsRight, indexes, mapiUtils, pairList)
#Enable Warning BC42016 ' Conversion from 'Long' to 'Integer' may cause loss of precision.

                                    Case 1
                                        GetMAPIRow(tableLeft, columnsLeft)
                                    Case 2
                                        GetMAPIRow(tableRight, columnsRight)
                                    Case Else
                                        GetMAPIRow(tableLeft, columnsLeft)
                                        GetMAPIRow(tableRight, columnsRight)
                                End Select
                            Else
                                Throw New Exception("MAPIUtils Is Nothing")
                            End If
                        End If
                    End If
                    If OutFolderCancellationPending Then Return Nothing
                Next rowID

                If OutFolderCancellationPending Then Return Nothing

                System.Threading.Thread.Sleep(FTSystemTimeMonitor.Delay)
            Loop

            ' A cancel after the walk also throws away the pairs found so far, because it returns
            ' Nothing instead of pairList.
            If OutFolderCancellationPending Then Return Nothing

        Catch ex As Exception
            If Marshal.GetHRForException(ex) = &H8004010D Then
                Throw New FTDiskSpaceException(Texts.Errors.ChangesSearchDiskSpace, ex)
            End If
            Dim folderName As String = ""
            Try
                folderName = rdoFolderLeft.Name
            Catch
            End Try
            If String.IsNullOrEmpty(folderName) Then
                FTLog.Error(ex)
            Else
                FTLog.Error(String.Format(" (Folder: {0}).", folderName), ex)
            End If
        Finally
            Call ReleaseObj(columnsLeft)
            Call ReleaseObj(columnsRight)
            Call ReleaseObj(tableLeft)
            Call ReleaseObj(tableRight)
            Call ReleaseObj(mapiUtils)
            columnsLeft = Nothing
            columnsRight = Nothing
            sortOrder = Nothing
            sort = Nothing
            columns = Nothing
            tableLeft = Nothing
            tableRight = Nothing
            mapiUtils = Nothing
            Try
                If Not NoGC Then
                    SyncLock FinalizersWait
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End SyncLock
                End If
            Catch
            End Try
        End Try
        ' This line is reached after the walk ends normally and after a logged error. In both
        ' cases the Finally block has already run.
        Return pairList
    End Function

    ''' <summary>
    ''' Copies every forms-description hidden item of rdoFolder1 to rdofolder2, unless rdofolder2
    ''' already holds one with the same &amp;H30090003 value. Every source form is counted in the
    ''' statistics, whether copied or not. The count goes under leftStoreGUID even when copying
    ''' right to left.
    ''' </summary>
    Private Sub SyncCustomForms(ByRef rdoFolder1 As Redemption.RDOFolder, _
                                ByRef rdofolder2 As Redemption.RDOFolder, _
                                ByVal leftStoreGUID As Guid)
        ' This variable serves as the loop variable of both For Each loops over source forms, and
        ' the Finally block releases whatever it holds last.
        Dim _itemCustomForm As Redemption.RDOMail = Nothing
        Dim _itemExistingCustomForm As Redemption.RDOMail = Nothing
        Dim _formExists As Boolean
        ' These are the forms to copy, keyed by source EntryID. Copying starts only after every
        ' source form has been checked, so forms added to the target in this call never take part
        ' in a comparison.
        Dim _formsCollection As New Collection

        Try
            ' HiddenItems holds the folder's hidden items. Only items with the forms-description
            ' message class are counted and compared.
            For Each _itemCustomForm In rdoFolder1.HiddenItems
                ' String.Equals makes an exact, case-sensitive match on the message class.
                If _itemCustomForm.MessageClass.Equals("IPM.Microsoft.FolderDesign.FormsDescription") Then
                    FTStatistics.Totals.TotalCustomFormsCount += 1
                    FTStatistics.Store(leftStoreGUID).TotalCustomFormsCount += 1
                    _formExists = False
                    ' All target hidden items are rescanned for each source form, so the cost is
                    ' the number of source forms times the number of target items.
                    For Each _itemExistingCustomForm In rdofolder2.HiddenItems
                        If _itemExistingCustomForm.MessageClass.Equals("IPM.Microsoft.FolderDesign.FormsDescription") Then
                            ' Two forms count as the same when this one property is equal on both
                            ' sides. Fields returns an Object, so Equals compares the boxed
                            ' values, including their types.
                            If _itemCustomForm.Fields(&H30090003).Equals(_itemExistingCustomForm.Fields(&H30090003)) Then
                                _formExists = True
                                Exit For
                            End If
                        End If
                    Next

                    If Not _formExists Then
                        ' Keyed by EntryID, so a form seen twice is copied only once.
                        If Not _formsCollection.Contains(_itemCustomForm.EntryID) Then _formsCollection.Add(_itemCustomForm, _itemCustomForm.EntryID)
                    End If
                    _itemCustomForm = Nothing
                End If
                ' A cancel during the scan returns before any copying starts, so that call copies
                ' no forms at all.
                If OutFolderCancellationPending Then Return
            Next

            If OutFolderCancellationPending Then Return

            Dim _copiedForm As Redemption.RDOMail = Nothing
            For Each _itemCustomForm In _formsCollection
                ' A failure on one form is logged, and the remaining forms are still tried.
                Try
                    ' The new hidden item is created with a plain note class and then given the
                    ' forms class. CopyTo then copies the source form into it.
                    _copiedForm = rdofolder2.HiddenItems.Add("IPM.Note")
                    _copiedForm.MessageClass = "IPM.Microsoft.FolderDesign.FormsDescription"
                    _itemCustomForm.CopyTo(_copiedForm)
                    ' Save commits the copy. The inner Finally releases the item whether or not
                    ' the save succeeded.
                    _copiedForm.Save()
                    ' A cancel here returns after the current form has been saved. The inner
                    ' Finally and then the outer Finally still run.
                    If OutFolderCancellationPending Then Return
                Catch ex As Exception
                    FTLog.Error(ex)
                Finally
                    Call ReleaseObj(_copiedForm)
                End Try

            Next
        Catch ex As Exception
            ' Errors outside the per-form Try, such as a failure reading HiddenItems, are logged
            ' and end the copying for this direction only. SyncOutlookFolders then goes on with
            ' the item comparison.
            FTLog.Error(ex)
        Finally
            Call ReleaseObj(_itemCustomForm)
            Call ReleaseObj(_itemExistingCustomForm)
            _formsCollection = Nothing
            Try
                If Not NoGC Then
                    SyncLock FinalizersWait
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End SyncLock
                End If
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Only item types 2 and 7 get company names. For other types the ByRef outputs are left
    ''' unchanged, which in the walks means they stay empty.
    ''' </summary>
    Private Sub SetCompanyName(ByVal defaultItemType As Long, ByVal rowLeft As String, ByVal rowRight As String, ByRef tmpCompanyNameLeft As String, ByRef tmpCompanyNameRight As String)
        Try
            ' Types 2 and 7 are the same two values for which the walks drop one more trailing
            ' column from the comparison.
            If defaultItemType = 2 Or defaultItemType = 7 Then
                tmpCompanyNameLeft = rowLeft
                ' A missing value arrives as the marker integer turned into text, "-2147221233",
                ' and is mapped to empty.
                If tmpCompanyNameLeft = (&H8004010F).ToString Then tmpCompanyNameLeft = ""
                tmpCompanyNameRight = rowRight
                If tmpCompanyNameRight = (&H8004010F).ToString Then tmpCompanyNameRight = ""
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Copies tempRowSensitivity into sensitivity and maps the &amp;H8004010F marker to 0.
    ''' </summary>
    Private Sub NormalizeValues(ByRef sensitivity As Long, ByRef tempRowSensitivity As Long, ByRef subject As Object)
        Try
            ' The first parameter receives the result. The second parameter is the raw cell value
            ' and is only read.
            sensitivity = tempRowSensitivity
            If sensitivity = &H8004010F Then sensitivity = 0

            ' TypeName reports the marker as "Integer", so a subject that holds the marker becomes
            ' an empty string in the caller's variable.
            If TypeName(subject) = "Integer" Then subject = ""
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Any non-Date value, such as the &amp;H8004010F marker, becomes 1/1/4501. The walk also
    ''' treats that date as empty.
    ''' </summary>
    Private Function NormalizeDate(ByRef myDate As Object) As Date
        Try
            ' TypeName reports a DateTime value as "Date", so real times pass through unchanged
            ' and are then compared with the times stored in the database.
            If TypeName(myDate) = "Date" Then
                Return CDate(myDate)
            Else
                ' A missing time becomes a date later than any earlier stored time, so a known
                ' item without a time always counts as newer and is queued as modified.
                Return #1/1/4501#
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' A message class that is not a string, such as the marker, becomes an empty string. Errors
    ''' are logged and also give an empty string.
    ''' </summary>
    Private Function NormalizeMessageClass(ByVal messageClass As Object) As String
        Try
            ' A string value is returned as it is. Any other value, including Nothing (for which
            ' TypeName gives "Nothing"), gives an empty string.
            If TypeName(messageClass) = "String" Then
                Return messageClass.ToString()
            Else
                Return ""
            End If
        Catch ex As Exception
            FTLog.Error(ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the tblFolders ID for this folder pair under syncID, creating the row if needed, and
    ''' sets Active = 1 either way. On an error it logs and rethrows. Access is serialised on
    ''' FTDbProvider.dbLock, and the connection is disposed on exit.
    ''' </summary>
    Private Function UpdateTblFolder(ByVal entryIDLeft As String, ByVal entryIDRight As String, ByVal syncID As Long) As Integer
        Try
            Dim folderID As Integer
            ' The connection comes from FTDbProvider, and the Using block below disposes it. Each
            ' call therefore works on its own connection object.
            Dim sql_Conn As SQLite.SQLiteConnection = FTDbProvider.GetSqlConnection()

            ' dbLock is taken before the connection is opened and held until the connection is
            ' disposed. Every database access in this module goes through the same lock.
            SyncLock (FTDbProvider.dbLock)
                Using sql_Conn
                    Using sql_Comm As SQLite.SQLiteCommand = sql_Conn.CreateCommand
                        sql_Conn.Open()
                        'Use existing ID or create new
                        sql_Comm.CommandText = "SELECT ID FROM tblFolders WHERE EntryID1 = @EntryID1 AND EntryID2 = @EntryID2 AND SyncID = " & syncID
                        sql_Comm.Parameters.AddWithValue("@EntryID1", entryIDLeft)
                        sql_Comm.Parameters.AddWithValue("@EntryID2", entryIDRight)
                        Using _row As SQLite.SQLiteDataReader = sql_Comm.ExecuteReader()
                            If _row.Read() Then
                                folderID = _row.GetInt32(0)
                            Else
                                ' -1 is the not-found value that the folderID >= 0 test below
                                ' checks for.
                                folderID = -1
                            End If
                        End Using
                        If folderID >= 0 Then

                            'Saving in tblFolders table
                            sql_Comm.CommandText = "UPDATE tblFolders SET Active = " & 1 & " WHERE ID = " & folderID
                            sql_Comm.ExecuteNonQuery()
                        Else

                            'Saving in tblFolders table
                            With sql_Comm
                                ' The INSERT reuses the @EntryID1 and @EntryID2 parameters already
                                ' bound for the SELECT. syncID and Active go in as quoted text.
                                .CommandText = "INSERT INTO tblFolders (EntryID1, EntryID2, SyncID, Active) VALUES(@EntryID1, @EntryID2, '" & syncID & "', '" & 1 & "')"
                                .ExecuteNonQuery()

                                ' last_insert_rowid is tracked per connection, so this query must
                                ' run on the same connection right after the INSERT.
                                .CommandText = "SELECT last_insert_rowid();"
                                Using _row As SQLite.SQLiteDataReader = sql_Comm.ExecuteReader
                                    If _row.Read() Then
                                        ' If this read finds no row, folderID stays -1 and is
                                        ' returned as it is.
                                        folderID = _row.GetInt32(0)
                                    End If
                                End Using
                            End With
                        End If
                    End Using
                End Using
            End SyncLock
            Return folderID
        Catch ex As Exception
            FTLog.Error(ex)
            ' Throw without an argument keeps the original stack trace. SyncOutlookFolders and
            ' SearchNewPairs catch the error and log it a second time.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reports items that the database pairs with this folder but that are no longer in it. nmb 1
    ''' reads the left columns of tblItems, and any other value reads the right ones. Results are
    ''' keyed by the pair item's EntryID, so there is at most one deletion per pair.
    ''' </summary>
    Private Sub SearchDeletes(ByRef folder As Redemption.RDOFolder, ByRef delCollection As Collection, ByVal nmb As Integer, ByVal folderID As Integer, ByVal storeID As Guid, ByVal pairFolderEntryID As String, ByVal isExchangeFolder As Boolean)
        Dim tempTable = New Redemption.MAPITable
        ' A single column is enough, because only EntryIDs are needed to detect deletions.
        Dim tempColumns(0) As Integer
        Dim tempArray As Array = Nothing
        Dim rdoMapiUtils = New Redemption.MAPIUtils
        Dim deleteItem As ClassItemDelete = Nothing
        ' This list holds every live EntryID of the folder as a string. All of them are loaded
        ' before the merge begins, so its size grows with the folder.
        Dim tableItems As New List(Of String)()
        Dim deletedItemsEnumerator As IEnumerator(Of String) = Nothing
        Dim dbItemEntryID As String
        Dim dbCount As Long
        Dim SQLstr As String
        Dim columnEntryID = &HFFF0102

        Try
            ' Must pick the same EntryID column as DefineFolderType, so that the live IDs match
            ' those the walk reads.
            If isExchangeFolder Then
                columnEntryID = &H66700102
            End If

            If Not tempTable Is Nothing Then
                If Not (folder Is Nothing) Then
                    ' The table is read without ApplyFilter. Items hidden by the filters therefore
                    ' still count as present and are not reported as deleted.
                    tempTable = folder.Items.MAPITable
                Else
                    Throw New Exception("Folder is Nothing")
                End If
                tempColumns(0) = columnEntryID
                With tempTable
                    .Columns = tempColumns
                    .GoToFirst()
                    ' The loop reads until GetRow returns Nothing. An empty folder gives an empty
                    ' list.
                    Do
                        tempArray = .GetRow()
                        If Not tempArray Is Nothing Then
                            ' The IDs are converted with HrArrayToString, as in the walks, so they
                            ' have the same form as the EntryIDs those methods read.
                            tableItems.Add(rdoMapiUtils.HrArrayToString(tempArray.GetValue(0)))
                        End If
                    Loop While Not tempArray Is Nothing
                    ' This sort and the SQL ORDER BY must both agree with the > test below, or the
                    ' merge reports wrong rows.
                    tableItems.Sort()
                    deletedItemsEnumerator = tableItems.GetEnumerator()
                    ' After the last item, and for an empty folder, Current is Nothing. That ends
                    ' the first loop, and the remaining database rows go to the second loop.
                    deletedItemsEnumerator.MoveNext()
                End With
            Else
                Throw New Exception("tempTable is Nothing")
            End If

            Dim sql_Conn As SQLite.SQLiteConnection = FTDbProvider.GetSqlConnection()

            SyncLock (FTDbProvider.dbLock)
                Using sql_Conn
                    Using sql_Comm As SQLite.SQLiteCommand = sql_Conn.CreateCommand
                        sql_Conn.Open()
                        ' ORDER BY 1 sorts by the first selected column, which is this side's
                        ' EntryID.
                        SQLstr = " FROM tblItems WHERE FolderID = " & folderID & " ORDER BY 1 ASC"
                        sql_Comm.CommandText = "SELECT Count(EntryID1)" & SQLstr
                        Using _row As SQLite.SQLiteDataReader = sql_Comm.ExecuteReader

                            With _row
                                .Read()
                                If .HasRows Then
                                    dbCount = .GetInt32(0)
                                End If
                            End With
                        End Using

                        ' A cancel here returns after the count query and before any row is
                        ' reported.
                        If OutFolderCancellationPending Then Return

                        ' Column order matters here. Index 0 is this side's EntryID, which is the
                        ' merge key and the target of ORDER BY 1. Index 1 is the other side's
                        ' subject. Index 2 is the other side's EntryID, which becomes the
                        ' collection key.
                        If nmb = 1 Then
                            sql_Comm.CommandText = "SELECT EntryID1, Subject2, EntryID2 " & SQLstr
                        Else
                            sql_Comm.CommandText = "SELECT EntryID2, Subject1, EntryID1 " & SQLstr
                        End If

                        Using _row As SQLite.SQLiteDataReader = sql_Comm.ExecuteReader
                            ' The first Read is needed so that GetString can be called in the loop
                            ' below.
                            _row.Read()
                            With _row
                                ' Merge step. Equal IDs advance both sides. A live ID greater than
                                ' the database ID means the database row is gone from the folder,
                                ' so it is reported. A smaller live ID is an item the database
                                ' does not know yet, and it is skipped here.
                                Do While Not deletedItemsEnumerator.Current Is Nothing And .HasRows
                                    ' For example, with live IDs [A, C] and stored IDs [A, B, C],
                                    ' A matches and both sides move. Then C > B, so B is reported
                                    ' and only the database side moves. Finally C matches C.
                                    dbItemEntryID = .GetString(0)
                                    If deletedItemsEnumerator.Current = dbItemEntryID Then
                                        deletedItemsEnumerator.MoveNext()
                                        .Read()
                                    ElseIf deletedItemsEnumerator.Current > dbItemEntryID Then
                                        If Not delCollection Is Nothing Then
                                            ' _filterHash must already hold this run's value, and
                                            ' SyncOutlookFolders sets it before calling here.
                                            deleteItem = New ClassItemDelete(_filterHash)
                                            deleteItem.DeletedItemEntryID = dbItemEntryID
                                            ' PairItemEntryID is the EntryID of the other side,
                                            ' which is also the key used for the collection below.
                                            deleteItem.PairItemEntryID = .GetString(2)
                                            deleteItem.Subject = FTDbProvider.GetString(.GetValue(1))
                                            deleteItem.FolderID = folderID
                                            deleteItem.FolderEntryID = folder.EntryID
                                            deleteItem.PairFolderEntryID = pairFolderEntryID
                                            deleteItem.StoreGUID = storeID
                                            Try
                                                ' Contains skips duplicate keys. The empty Catch
                                                ' also swallows any other failure of Add, and that
                                                ' deletion is then dropped.
                                                If Not delCollection.Contains(.GetString(2)) Then delCollection.Add(deleteItem, .GetString(2))
                                            Catch
                                            End Try
                                            deleteItem = Nothing
                                        Else
                                            Throw New Exception("delCollection Is Nothing")
                                        End If
                                        ' Only the database side moves here, so the same live ID
                                        ' is compared with the next stored ID.
                                        .Read()
                                    Else
                                        ' Here the live ID is smaller, so only the live list
                                        ' moves. For example, live [A, B] and stored [B] skip A
                                        ' and then match B.
                                        deletedItemsEnumerator.MoveNext()
                                    End If
                                    System.Threading.Thread.Sleep(FTSystemTimeMonitor.Delay)
                                    If OutFolderCancellationPending Then
                                        ' Exit Do leaves the merge loop, and the Return below then
                                        ' skips the trailing loop.
                                        Exit Do
                                    End If
                                Loop

                                If OutFolderCancellationPending Then Return

                                ' The live items are exhausted, so every remaining database row is
                                ' reported as deleted.
                                If deletedItemsEnumerator.Current Is Nothing And .HasRows Then
                                    Do While .HasRows
                                        If Not delCollection Is Nothing Then
                                            dbItemEntryID = .GetString(0)
                                            deleteItem = New ClassItemDelete(_filterHash)
                                            deleteItem.DeletedItemEntryID = dbItemEntryID
                                            deleteItem.Subject = FTDbProvider.GetString(.GetValue(1))
                                            deleteItem.PairItemEntryID = .GetString(2)
                                            deleteItem.FolderID = folderID
                                            deleteItem.FolderEntryID = folder.EntryID
                                            deleteItem.PairFolderEntryID = pairFolderEntryID
                                            deleteItem.StoreGUID = storeID
                                            If Not delCollection.Contains(.GetString(2)) Then delCollection.Add(deleteItem, .GetString(2))
                                            deleteItem = Nothing
                                        Else
                                            Throw New Exception("delCollection Is Nothing")
                                        End If
                                        .Read()
                                        System.Threading.Thread.Sleep(FTSystemTimeMonitor.Delay)
                                        If OutFolderCancellationPending Then
                                            Exit Do
                                        End If
                                    Loop

                                End If
                            End With
                        End Using
                    End Using
                End Using
            End SyncLock
        Catch ex As Exception
            ' Errors are logged and swallowed, so SyncOutlookFolders continues with whatever
            ' deletions were collected.
            FTLog.Error(ex)
        Finally
            Call ReleaseObj(deleteItem)
            Call ReleaseObj(tempTable)
            Call ReleaseObj(tempArray)
            Call ReleaseObj(rdoMapiUtils)
            deleteItem = Nothing
            tempTable = Nothing
            tempColumns = Nothing
            tempArray = Nothing
            rdoMapiUtils = Nothing
            If Not deletedItemsEnumerator Is Nothing Then
                deletedItemsEnumerator.Dispose()
            End If
            tableItems.Clear()
            Try
                If Not NoGC Then
                    SyncLock FinalizersWait
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End SyncLock
                End If
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' The walks treat a Nothing row as the end of the table.
    ''' </summary>
    Private Sub GetMAPIRow(ByRef table As Redemption.MAPITable, ByRef tableRow As Array)
        Try
            If Not table Is Nothing Then
                ' The new row replaces the caller's array through ByRef. After the last row the
                ' array becomes Nothing, which ends the walk loops.
                tableRow = table.GetRow
            Else
                Throw New Exception("MAPITable is null")
            End If
        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Besides returning the name-to-index map, this function replaces the caller's columns,
    ''' sortCriterias and sortOrders arrays through ByRef. Each listed type adds CompanyName,
    ''' Sensitivity, Status, FilterDate, MessageClass and UnRead to the three fixed indexes.
    ''' Contacts also add email and phone indexes, and mail and posts add To.
    ''' </summary>
    Private Function DefineFolderType(ByRef folder As Redemption.RDOFolder, ByRef columns() As Integer, ByRef sortCriterias() As Integer, ByRef sortOrders() As Boolean, ByVal isExchangeFolder As Boolean) As Dictionary(Of String, Integer)
        'Defines the columns and the sort criteria of the folder's item type and returns the column indexes
        Dim i As Integer
        ' EntryID, LastModificationTime and Subject are always at indexes 0, 1 and 2, and callers
        ' read them there. Type 7 and unlisted types leave columns as passed in and add no further
        ' indexes.
        Dim columnIndexes As New Dictionary(Of String, Integer)
        columnIndexes.Add("EntryID", 0)
        columnIndexes.Add("LastModificationTime", 1)
        columnIndexes.Add("Subject", 2)
        ' Exchange folders use &H66700102 instead. SearchDeletes makes the same choice.
        Dim columnEntryID = &HFFF0102

        Try
            If isExchangeFolder Then
                columnEntryID = &H66700102
            End If

            Select Case folder.DefaultItemType
                Case 1 'Appointments
                    ' ReDim without Preserve discards the caller's arrays and creates zeroed ones.
                    ' Appointments get 11 columns and 5 sort keys.
                    ReDim columns(10), sortCriterias(4)
                    columns(columnIndexes("EntryID")) = columnEntryID
                    columns(columnIndexes("LastModificationTime")) = &H30080040
                    columns(columnIndexes("Subject")) = &HE1D001F
                    ' For appointments, sort key 0 is the same tag as the Subject column at index
                    ' 2, so the first compared column is also the primary sort key.
                    sortCriterias(0) = &HE1D001F
                    If Not folder Is Nothing Then
                        i = 3
                        ' GetIDsFromNames resolves the tag in this folder's store, so these tags
                        ' can differ between the two folders. The Or sets the low-word type bits.
                        columns(i) = CType(folder.GetIDsFromNames("{00062002-0000-0000-C000-000000000046}", &H820D), Integer) Or 64
                        ' The i - 2 offset lines columns 3, 4 and 5 up with sort keys 1, 2 and 3,
                        ' after the Subject key at slot 0.
                        sortCriterias(i - 2) = columns(i)
                        i += 1
                        columns(i) = CType(folder.GetIDsFromNames("{00062002-0000-0000-C000-000000000046}", &H820E), Integer) Or 64
                        sortCriterias(i - 2) = columns(i)
                        i += 1
                        ' CompanyName sits at index 5, outside the compared range of 2 to 4, but
                        ' it is still sort key 3.
                        columnIndexes.Add("CompanyName", i)
                        columns(i) = CType(folder.GetIDsFromNames("{00062002-0000-0000-C000-000000000046}", &H8217), Integer) Or CType(3, Integer)

                        sortCriterias(i - 2) = columns(i)
                        i += 1
                        columnIndexes.Add("Sensitivity", i)
                        ' Sensitivity at index 6 fills sort key 4, the last of the five keys.
                        columns(i) = &H360003
                        sortCriterias(i - 2) = &H360003
                        i += 1
                        ' From Status onward, the columns are read but are not sort keys.
                        columnIndexes.Add("Status", i)
                        columns(i) = &HFFE0003
                        i += 1
                        columnIndexes.Add("FilterDate", i)
                        columns(i) = CType(folder.GetIDsFromNames("{00062002-0000-0000-C000-000000000046}", &H8236), Integer) Or &H40
                        i += 1
                        columnIndexes.Add("MessageClass", i)
                        columns(i) = &H1A001E
                        i += 1
                        columnIndexes.Add("UnRead", i)
                        columns(i) = &HE070003
                    Else
                        Throw New Exception("oTempItem Is Nothing")
                    End If
                    ' Five sort-order flags match the five sort keys, and all of them are left
                    ' False.
                    ReDim sortOrders(4)
                Case 2 'Contacts
                    ' Contacts get 16 columns, so rowCount is 8 and columns 2 to 8 are compared:
                    ' Subject, column 3, the three email addresses, the business number and the
                    ' home-2 number.
                    ReDim columns(15)
                    ' Exchange contact folders get six sort keys instead of nine, leaving out
                    ' Email2, Email3 and Home2. The offsets i - 4, i - 5 and i - 6 below pack the
                    ' kept keys into slots 3, 4 and 5.
                    If isExchangeFolder Then
                        ReDim sortCriterias(5)
                    Else
                        ReDim sortCriterias(8)
                    End If
                    columns(columnIndexes("EntryID")) = columnEntryID
                    columns(columnIndexes("LastModificationTime")) = &H30080040
                    columns(columnIndexes("Subject")) = &H3001001E
                    ' For contacts, sort key 0 is a different tag from the Subject column at index
                    ' 2.
                    sortCriterias(0) = &HE1D001F
                    i = 3
                    columns(i) = CType(&H3A16001E, Integer)
                    ' Column 3 becomes key 1, and the i - 2 offset continues with Email1 at index
                    ' 4 as key 2.
                    sortCriterias(i - 2) = columns(i)
                    i += 1
                    If Not folder Is Nothing Then
                        columnIndexes.Add("Email1Address", i)
                        columns(i) = CType(folder.GetIDsFromNames("{00062004-0000-0000-C000-000000000046}", &H8083), Integer) Or &H1E

                        sortCriterias(i - 2) = columns(i)
                        i += 1
                    Else
                        Throw New Exception("oTempItem Is Nothing")
                    End If

                    columnIndexes.Add("Email2Address", i)
                    columns(i) = CType(folder.GetIDsFromNames("{00062004-0000-0000-C000-000000000046}", &H8093), Integer) Or &H1E

                    If Not isExchangeFolder Then
                        ' Without Exchange, Email2 becomes key 3 (5 - 2) and Email3 becomes key 4
                        ' (6 - 2).
                        sortCriterias(i - 2) = columns(i)
                    End If

                    i += 1
                    columnIndexes.Add("Email3Address", i)
                    columns(i) = CType(folder.GetIDsFromNames("{00062004-0000-0000-C000-000000000046}", &H80A3), Integer) Or &H1E

                    If Not isExchangeFolder Then
                        sortCriterias(i - 2) = columns(i)
                    End If

                    i += 1
                    columnIndexes.Add("BusinessTelephoneNumber", i)
                    columns(i) = CType(&H3A08001E, Integer)
                    If Not isExchangeFolder Then
                        sortCriterias(i - 2) = columns(i)
                    Else
                        ' With Exchange, the business number at index 7 becomes key 3 (7 - 4),
                        ' directly after Email1 at key 2.
                        sortCriterias(i - 4) = columns(i)
                    End If

                    i += 1
                    columnIndexes.Add("Home2TelephoneNumber", i)
                    columns(i) = CType(&H3A09001E, Integer)
                    If Not isExchangeFolder Then
                        ' Without Exchange, the home-2 number at index 8 becomes key 6 (8 - 2),
                        ' and the mobile number below becomes key 7 (9 - 2).
                        sortCriterias(i - 2) = columns(i)
                    End If

                    i += 1
                    columnIndexes.Add("MobileTelephoneNumber", i)
                    columns(i) = CType(&H3A1C001E, Integer)
                    If Not isExchangeFolder Then
                        sortCriterias(i - 2) = columns(i)
                    Else
                        ' With Exchange, the mobile number at index 9 becomes key 4 (9 - 5).
                        sortCriterias(i - 5) = columns(i)
                    End If
                    i += 1
                    columnIndexes.Add("CompanyName", i)
                    ' CompanyName at index 10 uses the same tag as column 3. It is not a sort key
                    ' of its own, because column 3 already sorts as key 1.
                    columns(i) = CType(&H3A16001E, Integer)
                    i += 1
                    columnIndexes.Add("Sensitivity", i)
                    columns(i) = CType(&H360003, Integer)
                    If Not isExchangeFolder Then
                        ' Without Exchange, this fills slot 8 (11 - 3), the last of the nine sort
                        ' keys.
                        sortCriterias(i - 3) = &H360003
                    Else
                        ' With Exchange, Sensitivity becomes key 5 (11 - 6), the last of the six
                        ' keys.
                        sortCriterias(i - 6) = columns(i)
                    End If

                    i += 1
                    columnIndexes.Add("Status", i)
                    columns(i) = &HFFE0003
                    i += 1
                    columnIndexes.Add("FilterDate", i)
                    columns(i) = CType(&H30080040, Integer)
                    i += 1
                    columnIndexes.Add("MessageClass", i)
                    columns(i) = &H1A001E
                    i += 1
                    columnIndexes.Add("UnRead", i)
                    columns(i) = &HE070003
                    ReDim sortOrders(3)
                Case 3 'Tasks
                    ' Tasks use the same sizes as appointments: 11 columns and 5 sort keys, with
                    ' columns 2 to 4 compared.
                    ReDim columns(10), sortCriterias(4)
                    columns(columnIndexes("EntryID")) = columnEntryID
                    columns(columnIndexes("LastModificationTime")) = &H30080040
                    columns(columnIndexes("Subject")) = &HE1D001F
                    sortCriterias(0) = &HE1D001F
                    If Not folder Is Nothing Then
                        i = 3
                        ' These named-property tags are resolved in this folder's store, as for
                        ' appointments, so they can differ between the left and right folders.
                        columns(i) = CType(folder.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", &H8105), Integer) Or &H40
                        sortCriterias(i - 2) = columns(i)
                        i += 1
                        columns(i) = CType(folder.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", &H8104), Integer) Or &H40
                        sortCriterias(i - 2) = columns(i)
                        i += 1
                        columns(i) = CType(folder.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", &H8101), Integer) Or CType(3, Integer)

                        sortCriterias(i - 2) = columns(i)
                        i += 1
                        ' CompanyName reuses the preceding column (index 5) here instead of adding
                        ' a column of its own.
                        columnIndexes.Add("CompanyName", i - 1)
                        columnIndexes.Add("Sensitivity", i)
                        columns(i) = &H360003
                        sortCriterias(i - 2) = &H360003
                        i += 1
                        columnIndexes.Add("Status", i)
                        ' Status requests the same named property as column 5, so the two columns
                        ' hold the same value.
                        columns(i) = CType(folder.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", &H8101), Integer) Or CType(3, Integer)
                        i += 1
                        columnIndexes.Add("FilterDate", i)
                        ' FilterDate reuses the LastModificationTime tag from column 1.
                        columns(i) = &H30080040
                        i += 1
                        columnIndexes.Add("MessageClass", i)
                        columns(i) = &H1A001E
                        i += 1
                        columnIndexes.Add("UnRead", i)
                        columns(i) = &HE070003
                    Else
                        Throw New Exception("oTempItem Is Nothing")
                    End If
                    ReDim sortOrders(4)
                Case 4 'Journal
                    ReDim columns(10), sortCriterias(4)
                    columns(columnIndexes("EntryID")) = columnEntryID
                    columns(columnIndexes("LastModificationTime")) = &H30080040
                    columns(columnIndexes("Subject")) = &HE1D001F
                    sortCriterias(0) = &HE1D001F
                    If Not folder Is Nothing Then
                        i = 3
                        columns(i) = CType(folder.GetIDsFromNames("{0006200A-0000-0000-C000-000000000046}", &H8706), Integer) Or &H40
                        sortCriterias(i - 2) = columns(i)
                        i += 1
                        columns(i) = CType(folder.GetIDsFromNames("{0006200A-0000-0000-C000-000000000046}", &H8708), Integer) Or &H40
                        sortCriterias(i - 2) = columns(i)
                        i += 1
                        columns(i) = CType(folder.GetIDsFromNames("{0006200A-0000-0000-C000-000000000046}", &H8700), Integer) Or CType(&H1E, Integer)
                        sortCriterias(i - 2) = columns(i)
                        i += 1
                        ' As for tasks, CompanyName points at column 5, which here is the third
                        ' journal named property and sort key 3.
                        columnIndexes.Add("CompanyName", i - 1)
                        columnIndexes.Add("Sensitivity", i)
                        columns(i) = &H360003
                        sortCriterias(i - 2) = &H360003
                        i += 1
                        columnIndexes.Add("Status", i)
                        columns(i) = &HFFE0003
                        i += 1
                        columnIndexes.Add("FilterDate", i)
                        ' FilterDate requests the same named property as column 3.
                        columns(i) = CType(folder.GetIDsFromNames("{0006200A-0000-0000-C000-000000000046}", &H8706), Integer) Or &H40
                        i += 1
                        columnIndexes.Add("MessageClass", i)
                        columns(i) = &H1A001E
                        i += 1
                        columnIndexes.Add("UnRead", i)
                        columns(i) = &HE070003
                    Else
                        Throw New Exception("oTempItem Is Nothing")
                    End If
                    ReDim sortOrders(4)
                Case 5 'Notes
                    ' Notes get nine columns and two sort keys. rowCount is 9 - 7 = 2, so Subject
                    ' is the only compared column.
                    ReDim columns(8), sortCriterias(1)
                    columns(columnIndexes("EntryID")) = columnEntryID
                    columns(columnIndexes("LastModificationTime")) = &H30080040
                    columns(columnIndexes("Subject")) = &HE1D001F
                    columnIndexes.Add("CompanyName", 3)
                    ' Column 3 repeats the Subject tag and serves as the CompanyName index.
                    columns(3) = &HE1D001F
                    columnIndexes.Add("Sensitivity", 4)
                    columns(4) = &H360003
                    columnIndexes.Add("Status", 5)
                    columns(5) = &HFFE0003
                    columnIndexes.Add("FilterDate", 6)
                    columns(6) = &H30080040
                    columnIndexes.Add("MessageClass", 7)
                    columns(7) = &H1A001E
                    columnIndexes.Add("UnRead", 8)
                    columns(8) = &HE070003
                    ' Notes sort first by a tag that is not among the columns, and then by
                    ' sensitivity.
                    sortCriterias(0) = &H1000001E
                    sortCriterias(1) = &H360003
                    ReDim sortOrders(1)
                Case 0 'Mails 
                    ReDim columns(10), sortCriterias(4)
                    columns(columnIndexes("EntryID")) = columnEntryID
                    columns(columnIndexes("LastModificationTime")) = &H30080040
                    columns(columnIndexes("Subject")) = &HE1D001F
                    sortCriterias(0) = &HE1D001F
                    i = 3
                    columns(i) = &HC1F001E
                    sortCriterias(i - 2) = &HC1F001E
                    i += 1
                    columns(i) = &H390040
                    sortCriterias(i - 2) = &H390040
                    i += 1
                    ' CompanyName points at column 4, which is one of the compared columns.
                    columnIndexes.Add("CompanyName", i - 1)
                    ' To at index 5 is sort key 3, but it lies outside the compared range of 2 to
                    ' 4.
                    columnIndexes.Add("To", i)
                    columns(i) = &HE04001E
                    sortCriterias(i - 2) = &HE04001E
                    i += 1
                    columnIndexes.Add("Sensitivity", i)
                    columns(i) = &H360003
                    sortCriterias(i - 2) = &H360003
                    i += 1
                    columnIndexes.Add("Status", i)
                    columns(i) = &HFFE0003
                    i += 1
                    columnIndexes.Add("FilterDate", i)
                    columns(i) = &HE060040
                    i += 1
                    columnIndexes.Add("MessageClass", i)
                    columns(i) = &H1A001E
                    i += 1
                    columnIndexes.Add("UnRead", i)
                    columns(i) = &HE070003
                    ReDim sortOrders(3)
                Case 6 'Posts
                    ' Posts use the mail layout except for column 4 and FilterDate. CompanyName
                    ' again points at column 4.
                    ReDim columns(10), sortCriterias(4)
                    columns(columnIndexes("EntryID")) = columnEntryID
                    columns(columnIndexes("LastModificationTime")) = &H30080040
                    columns(columnIndexes("Subject")) = &HE1D001F
                    sortCriterias(0) = &HE1D001F
                    i = 3
                    columns(i) = &HC1F001E
                    sortCriterias(i - 2) = &HC1F001E
                    i += 1
                    columns(i) = &H30070040
                    sortCriterias(i - 2) = &H30070040
                    i += 1
                    columnIndexes.Add("CompanyName", i - 1)
                    columnIndexes.Add("To", i)
                    columns(i) = &HE04001E
                    sortCriterias(i - 2) = &HE04001E
                    i += 1
                    columnIndexes.Add("Sensitivity", i)
                    columns(i) = &H360003
                    sortCriterias(i - 2) = &H360003
                    i += 1
                    columnIndexes.Add("Status", i)
                    columns(i) = &HFFE0003
                    i += 1
                    columnIndexes.Add("FilterDate", i)
                    columns(i) = &H30080040
                    i += 1
                    columnIndexes.Add("MessageClass", i)
                    columns(i) = &H1A001E
                    i += 1
                    columnIndexes.Add("UnRead", i)
                    columns(i) = &HE070003
                    ReDim sortOrders(3)
            End Select
        Catch ex As Exception
            ' The new exception carries only the message, so callers checking the HResult no
            ' longer see the original code.
            Throw New Exception(ex.Message)
        End Try

        Return columnIndexes
    End Function

    ''' <summary>
    ''' All queuing into the module collections happens in this function. The walk uses only the
    ''' return value, and only to decide which cursors to move.
    ''' </summary>
    Private Function EqualsItems(ByVal storeGUID As Guid, ByVal syncDirection As Short, ByVal folderID As Integer, _
                                 ByVal folderLeftEntryID As String, ByVal folderRightEntryID As String, _
                                 ByVal sensitivityLeft As Integer, ByVal sensitivityRight As Integer, _
                                 ByRef categoriesLeft() As Object, ByRef categoriesRight() As Object, _
                                 ByVal ifConflict As Boolean, ByVal leftCompanyName As String, ByVal rightCompanyName As String, _
                                 ByRef tempRowLeft As Array, ByRef tempRowRight As Array, _
                                 ByRef columnIndexes As Dictionary(Of String, Integer), ByRef mapiUtils As Redemption.MAPIUtils) As Integer
        'Compares two MAPI rows with the database. Returns 0 if both items are known, 1 if only the right one is, 2 if only the left one is and 3 if none of them is (new pair).
        Dim entryIDLeft As String = mapiUtils.HrArrayToString(tempRowLeft.GetValue(columnIndexes("EntryID")))
        Dim lastModificationTimeLeft As Date = NormalizeDate(tempRowLeft.GetValue(columnIndexes("LastModificationTime")))
        Dim entryIDRight As String = mapiUtils.HrArrayToString(tempRowRight.GetValue(columnIndexes("EntryID")))
        Dim lastModificationTimeRight As Date = NormalizeDate(tempRowRight.GetValue(columnIndexes("LastModificationTime")))
        Dim subjectLeft As String = tempRowLeft.GetValue(columnIndexes("Subject")).ToString()
        Dim subjectRight As String = tempRowRight.GetValue(columnIndexes("Subject")).ToString()
        Dim messageClassLeft As String = NormalizeMessageClass(tempRowLeft.GetValue(columnIndexes("MessageClass")))
        Dim messageClassRight As String = NormalizeMessageClass(tempRowRight.GetValue(columnIndexes("MessageClass")))
        ' UnRead is 0 when bit 0 of the column is set and 1 when it is clear. For example, 0x11
        ' gives 0 and 0x10 gives 1.
        Dim unReadLeft As Short = CType(IIf((CInt(tempRowLeft.GetValue(columnIndexes("UnRead"))) And 1) = 1, 0, 1), Short)
        Dim unReadRight As Short = CType(IIf((CInt(tempRowRight.GetValue(columnIndexes("UnRead"))) And 1) = 1, 0, 1), Short)

        Dim leftItemExists As Boolean = False
        Dim tmpEntryIDLeft As String = ""
        Dim tmpSubjectLeft As String = ""
        Dim tmpCompanyNameRight As String = ""
        Dim rightItemExists As Boolean = False
        Dim tmpEntryIDRight As String = ""
        Dim tmpSubjectRight As String = ""
        Dim tmpCompanyNameLeft As String = ""
        Dim tmpLastModificationTimeLeft As Date
        Dim tmpUnReadLeft As Short
        Dim tmpLastModificationTimeRight As Date
        Dim tmpUnReadRight As Short

        Try
            ' The left lookup gives the stored left time and the stored UnRead. The right lookup
            ' gives the stored right time.
            GetDBDataFromLeft(entryIDLeft, leftItemExists, tmpEntryIDRight, tmpSubjectRight, tmpLastModificationTimeLeft, _
                              folderID, tmpCompanyNameRight, tmpUnReadLeft)
            ' Each lookup uses its own connection and takes the lock itself. Both flags start
            ' False, so a row that is not found leaves its item unknown and the tmp outputs at
            ' their empty defaults.
            GetDBDataFromRight(entryIDRight, rightItemExists, tmpEntryIDLeft, tmpSubjectLeft, tmpLastModificationTimeRight, _
                               folderID, tmpCompanyNameLeft, tmpUnReadRight)

            ' When both items are known, a side counts as modified if its item is newer than its
            ' stored time or its unread state differs from the stored UnRead. The right side is
            ' added first, so AddModifiedLeftItem can drop it if the left side is newer.
            If leftItemExists And rightItemExists Then
                Dim tmpItem As ClassItem
                If Not syncDirection = 1 Then
                    ' The right item is compared with the right side's stored time from the right
                    ' lookup. The unread test uses the single UnRead column of the pair row. For
                    ' example, a stored 1 and a live 0 differ, so the item is queued.
                    If lastModificationTimeRight > tmpLastModificationTimeRight Or Not unReadRight = tmpUnReadLeft Then
                        tmpItem = New ClassItem(_filterHash)
                        If Not tmpItem Is Nothing Then
                            With tmpItem
                                .EntryID = entryIDRight
                                .PairEntryID = entryIDLeft
                                .RightSubject = subjectRight
                                .RightCompanyName = rightCompanyName
                                .LeftSubject = tmpSubjectRight
                                .LeftCompanyName = tmpCompanyNameLeft
                                .LastModified = lastModificationTimeRight
                                .FolderID = folderID
                                .FolderLeftEntryID = folderLeftEntryID
                                .FolderRightEntryID = folderRightEntryID
                                .Sensitivity = sensitivityRight
                                .Categories = categoriesRight
                                .UnRead = unReadRight
                                .MessageClass = messageClassRight
                                .StoreGuid = storeGUID
                            End With
                        Else
                            Throw New Exception("tmpItem Is Nothing")
                        End If
                        ' For the right side ifConflict is passed as False, so a newer right
                        ' change always displaces a queued left change here. The left call below
                        ' passes the caller's flag instead.
                        Call AddModifiedRightItem(entryIDLeft, entryIDRight, lastModificationTimeRight, tmpItem, False)
                    End If
                End If

                If Not syncDirection = 2 Then
                    ' If both sides qualify, the later time wins. For example, right edited at
                    ' 10:00 and left at 11:00: the right item is queued first, then
                    ' AddModifiedLeftItem finds the left newer and, with ifConflict False,
                    ' replaces the right item with the left.
                    If lastModificationTimeLeft > tmpLastModificationTimeLeft Or Not unReadLeft = tmpUnReadRight Then
                        tmpItem = New ClassItem(_filterHash)
                        If Not tmpItem Is Nothing Then
                            With tmpItem
                                .EntryID = entryIDLeft
                                .PairEntryID = entryIDRight
                                .LeftSubject = subjectLeft
                                .LeftCompanyName = leftCompanyName
                                .RightSubject = tmpSubjectLeft
                                .RightCompanyName = tmpCompanyNameRight
                                .LastModified = lastModificationTimeLeft
                                .FolderID = folderID
                                .FolderLeftEntryID = folderLeftEntryID
                                .FolderRightEntryID = folderRightEntryID
                                .Sensitivity = sensitivityLeft
                                .Categories = categoriesLeft
                                .UnRead = unReadLeft
                                .MessageClass = messageClassLeft
                                .StoreGuid = storeGUID
                            End With
                        Else
                            Throw New Exception("tmpItem Is Nothing")
                        End If
                        Call AddModifiedLeftItem(entryIDLeft, entryIDRight, lastModificationTimeLeft, tmpItem, ifConflict)
                    End If
                End If
                ' 0 is returned whether or not anything was queued.
                Return 0
            ElseIf rightItemExists And Not leftItemExists Then
                If Not syncDirection = 2 Then
                    Dim tmpItem = New ClassItem(_filterHash)
                    If Not tmpItem Is Nothing Then
                        With tmpItem
                            ' A new item gets no PairEntryID, sensitivity or categories. Only
                            ' identifying and display data are set.
                            .EntryID = entryIDLeft
                            .LeftSubject = subjectLeft
                            .LeftCompanyName = leftCompanyName
                            .LastModified = lastModificationTimeLeft
                            .FolderID = folderID
                            .FolderLeftEntryID = folderLeftEntryID
                            .FolderRightEntryID = folderRightEntryID
                            .MessageClass = messageClassLeft
                            .StoreGuid = storeGUID
                        End With
                    Else
                        Throw New Exception("tmpItem Is Nothing")
                    End If
                    ' New items are grouped under the left folder's EntryID, like every other new
                    ' item.
                    Call AddNewItem(tmpItem, NewItemsLeftCollection, entryIDLeft)
                End If
                Return 1
            ElseIf leftItemExists And Not rightItemExists Then
                If Not syncDirection = 1 Then
                    Dim tmpItem = New ClassItem(_filterHash)
                    If Not tmpItem Is Nothing Then
                        With tmpItem
                            .EntryID = entryIDRight
                            .RightSubject = subjectRight
                            .RightCompanyName = rightCompanyName
                            .LastModified = lastModificationTimeRight
                            .FolderID = folderID
                            .FolderLeftEntryID = folderLeftEntryID
                            .FolderRightEntryID = folderRightEntryID
                            .MessageClass = messageClassRight
                            .StoreGuid = storeGUID
                        End With
                    Else
                        Throw New Exception("tmpItem Is Nothing")
                    End If
                    Call AddNewItem(tmpItem, NewItemsRightCollection, entryIDRight)
                End If
                Return 2
            ElseIf Not leftItemExists And Not rightItemExists Then
                Dim tempPair As New ClassPair(_filterHash)
                If Not tempPair Is Nothing Then
                    With tempPair
                        .LeftEntryID = entryIDLeft
                        .RightEntryID = entryIDRight
                        .LeftLastModified = lastModificationTimeLeft
                        .RightLastModified = lastModificationTimeRight
                        .LeftSubject = subjectLeft
                        .LeftCompanyName = leftCompanyName
                        .RightSubject = subjectRight
                        .RightCompanyName = rightCompanyName
                        .FolderID = folderID
                        .PrivateLeft = sensitivityLeft
                        .PrivateRight = sensitivityRight
                        ' The pair carries a single unread flag, which SetUnRead chooses according
                        ' to the direction.
                        .UnRead = SetUnRead(syncDirection, unReadLeft, unReadRight)
                        ' The message class is taken from the left row only.
                        .MessageClass = messageClassLeft
                        .FolderLeftEntryID = folderLeftEntryID
                        .FolderRightEntryID = folderRightEntryID
                        .StoreGuid = storeGUID
                    End With
                Else
                    Throw New Exception("tempPair Is Nothing")
                End If
                Call AddNewPair(tempPair)
                Return 3
            End If
        Catch ex As Exception
            FTLog.Error(ex)
        End Try
    End Function

    ''' <summary>
    ''' This is the database check for one candidate pair in SearchNewPairs. Only the case where
    ''' neither side is known has an effect: the pair goes into the caller's pairList. Known items,
    ''' whether changed or not, are ignored here.
    ''' </summary>
    Private Function ItemsArePair(ByVal storeGUID As Guid, ByVal syncDirection As Short, ByVal folderID As Integer, _
                             ByVal folderLeftEntryID As String, ByVal folderRightEntryID As String, _
                             ByVal sensitivityLeft As Integer, ByVal sensitivityRight As Integer, _
                             ByVal leftCompanyName As String, ByVal rightCompanyName As String, _
                             ByRef tempRowLeft As Array, ByRef tempRowRight As Array, _
                             ByRef columnIndexes As Dictionary(Of String, Integer), ByRef mapiUtils As Redemption.MAPIUtils, ByRef pairList As Collection) As Integer
        Dim entryIDLeft As String = mapiUtils.HrArrayToString(tempRowLeft.GetValue(columnIndexes("EntryID")))
        Dim lastModificationTimeLeft As Date = NormalizeDate(tempRowLeft.GetValue(columnIndexes("LastModificationTime")))
        Dim entryIDRight As String = mapiUtils.HrArrayToString(tempRowRight.GetValue(columnIndexes("EntryID")))
        Dim lastModificationTimeRight As Date = NormalizeDate(tempRowRight.GetValue(columnIndexes("LastModificationTime")))
        Dim subjectLeft As String = tempRowLeft.GetValue(columnIndexes("Subject")).ToString()
        Dim subjectRight As String = tempRowRight.GetValue(columnIndexes("Subject")).ToString()
        Dim messageClassLeft As String = NormalizeMessageClass(tempRowLeft.GetValue(columnIndexes("MessageClass")))
        Dim unReadLeft As Short = CType(IIf((CInt(tempRowLeft.GetValue(columnIndexes("UnRead"))) And 1) = 1, 0, 1), Short)
        Dim unReadRight As Short = CType(IIf((CInt(tempRowRight.GetValue(columnIndexes("UnRead"))) And 1) = 1, 0, 1), Short)

        Dim leftItemExists As Boolean = False
        Dim tmpEntryIDLeft As String = ""
        Dim tmpSubjectLeft As String = ""
        Dim tmpCompanyNameRight As String = ""
        Dim rightItemExists As Boolean = False
        Dim tmpEntryIDRight As String = ""
        Dim tmpSubjectRight As String = ""
        Dim tmpCompanyNameLeft As String = ""
        Dim tmpLastModificationTimeLeft As Date
        Dim tmpUnReadLeft As Short
        Dim tmpLastModificationTimeRight As Date
        Dim tmpUnReadRight As Short

        Try
            GetDBDataFromLeft(entryIDLeft, leftItemExists, tmpEntryIDRight, tmpSubjectRight, tmpLastModificationTimeLeft, _
                              folderID, tmpCompanyNameRight, tmpUnReadLeft)
            GetDBDataFromRight(entryIDRight, rightItemExists, tmpEntryIDLeft, tmpSubjectLeft, tmpLastModificationTimeRight, _
                               folderID, tmpCompanyNameLeft, tmpUnReadRight)

            If Not leftItemExists And Not rightItemExists Then
                Dim tempPair As New ClassPair(_filterHash)
                If Not tempPair Is Nothing Then
                    With tempPair
                        .LeftEntryID = entryIDLeft
                        .RightEntryID = entryIDRight
                        .LeftLastModified = lastModificationTimeLeft
                        .RightLastModified = lastModificationTimeRight
                        .LeftSubject = subjectLeft
                        .LeftCompanyName = leftCompanyName
                        .RightSubject = subjectRight
                        .RightCompanyName = rightCompanyName
                        .FolderID = folderID
                        .PrivateLeft = sensitivityLeft
                        .PrivateRight = sensitivityRight
                        .UnRead = SetUnRead(syncDirection, unReadLeft, unReadRight)
                        .MessageClass = messageClassLeft
                        .FolderLeftEntryID = folderLeftEntryID
                        .FolderRightEntryID = folderRightEntryID
                        .StoreGuid = storeGUID
                    End With
                Else
                    Throw New Exception("tempPair Is Nothing")
                End If
                If Not pairList Is Nothing Then
                    Try
                        ' The key rule is the same as in AddNewPair, but the pair is added to
                        ' pairList instead.
                        If Not pairList.Contains(tempPair.LeftEntryID) And Not pairList.Contains(tempPair.RightEntryID) Then
                            pairList.Add(tempPair, tempPair.LeftEntryID)
                        End If
                    Catch
                    End Try
                Else
                    ' A pairList of Nothing raises this exception. The Catch below logs it, and
                    ' the function then returns 0.
                    Throw New Exception("NewPairsCollection Is Nothing")
                End If
                Return 3
            End If
        Catch ex As Exception
            FTLog.Error(ex)
        End Try
    End Function

    ''' <summary>
    ''' Direction 0 and 2 take the left flag and 1 takes the right flag. Any other value returns 0.
    ''' </summary>
    Private Function SetUnRead(ByVal syncDirection As Short, ByVal unReadLeft As Short, ByVal unReadRight As Short) As Short
        Try
            Select Case syncDirection
                Case 0
                    Return unReadLeft
                Case 1
                    Return unReadRight
                Case 2
                    Return unReadLeft
            End Select

        Catch ex As Exception
            FTLog.Error(ex)
        End Try
    End Function

    ''' <summary>
    ''' Keyed by LeftEntryID. A pair is skipped when either of its EntryIDs is already a key.
    ''' Collection keys ignore case, and errors on Add are swallowed.
    ''' </summary>
    Private Sub AddNewPair(ByRef tempPair As ClassPair)
        Try
            If Not NewPairsCollection Is Nothing Then
                Try
                    If Not NewPairsCollection.Contains(tempPair.LeftEntryID) And Not NewPairsCollection.Contains(tempPair.RightEntryID) Then
                        NewPairsCollection.Add(tempPair, tempPair.LeftEntryID)
                    End If
                Catch
                End Try
            Else
                Throw New Exception("NewPairsCollection Is Nothing")
            End If
        Catch ex As Exception
            FTLog.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both new-item dictionaries are grouped by FolderLeftEntryID, right items included, and then
    ''' by item EntryID. The first item stored for an EntryID is kept.
    ''' </summary>
    Private Sub AddNewItem(ByRef tmpItem As ClassItem, ByRef collection As Dictionary(Of String, Dictionary(Of String, ClassItem)), ByVal entryID As String)
        Try
            If Not collection Is Nothing Then
                Try
                    ' The inner dictionary for a left folder is created the first time an item is
                    ' stored for that folder.
                    If Not collection.ContainsKey(tmpItem.FolderLeftEntryID) Then
                        collection.Add(tmpItem.FolderLeftEntryID, New Dictionary(Of String, ClassItem))
                    End If
                    If collection.ContainsKey(tmpItem.FolderLeftEntryID) Then
                        ' The inner Dictionary uses the default comparer, so its keys are
                        ' case-sensitive, unlike the VB Collection keys used for pairs and
                        ' modified items.
                        If Not collection(tmpItem.FolderLeftEntryID).ContainsKey(entryID) Then
                            collection(tmpItem.FolderLeftEntryID).Add(entryID, tmpItem)
                        End If
                    End If
                Catch
                End Try
            Else
                Throw New Exception("Collection Is Nothing")
            End If
        Catch ex As Exception
            FTLog.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' If the left item of the same pair is already queued, the right item replaces it only when it
    ''' is strictly newer and ifConflict is False. Otherwise nothing is added and the left change
    ''' stands. ModifiedItemsLeftCollection must not be Nothing here.
    ''' </summary>
    Private Sub AddModifiedRightItem(ByVal leftEntryID As String, ByVal rightEntryID As String, _
                                ByVal rightLastModTime As Date, ByRef tmpItem As ClassItem, ByVal ifConflict As Boolean)
        Try
            If Not ModifiedItemsRightCollection Is Nothing Then
                ' This looks for an already queued left change of the same pair, using the left
                ' EntryID as the key.
                If ModifiedItemsLeftCollection.Contains(leftEntryID) Then
                    ' For example, with a left change queued at 09:00, a right change at 10:00 is
                    ' newer. With ifConflict False, the left entry is removed and the right one
                    ' added. A right change at 08:00 is dropped instead.
                    If rightLastModTime > CType(ModifiedItemsLeftCollection.Item(leftEntryID), ClassItem).LastModified Then
                        If Not ifConflict Then
                            'Removing from ModifiedItemsLeft and adding to ModifiedItemsRight
                            Try
                                ' Remove has its own Try, so a missing key cannot stop the right
                                ' item from being added.
                                ModifiedItemsLeftCollection.Remove(leftEntryID)
                            Catch
                            End Try
                            Try
                                If Not ModifiedItemsRightCollection.Contains(rightEntryID) Then
                                    ModifiedItemsRightCollection.Add(tmpItem, rightEntryID)
                                End If
                            Catch
                            End Try
                        End If
                    End If
                Else

                    'Adding to ModifiedItemsRight
                    Try
                        ' For each EntryID, the first right item queued is the one kept.
                        If Not ModifiedItemsRightCollection.Contains(rightEntryID) Then
                            ModifiedItemsRightCollection.Add(tmpItem, rightEntryID)
                        End If
                    Catch
                    End Try
                End If
            Else
                Throw New Exception("ModifiedItemsRightCollection Is Nothing")
            End If
        Catch ex As Exception
            FTLog.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' If the right item of the same pair is already queued, the left item replaces it only when it
    ''' is strictly newer and ifConflict is False. Otherwise nothing is added.
    ''' ModifiedItemsRightCollection must not be Nothing here.
    ''' </summary>
    Private Sub AddModifiedLeftItem(ByVal leftEntryID As String, ByVal rightEntryID As String, _
                                ByVal leftLastModTime As Date, ByRef tmpItem As ClassItem, ByVal ifConflict As Boolean)
        Try
            If Not ModifiedItemsLeftCollection Is Nothing Then
                ' This looks for the pair's queued right change by right EntryID. RightBigger
                ' passes the right EntryID taken from the database row.
                If ModifiedItemsRightCollection.Contains(rightEntryID) Then
                    ' When the times are equal, the right change stays, because the left change
                    ' must be strictly newer to replace it.
                    If leftLastModTime > CType(ModifiedItemsRightCollection.Item(rightEntryID), ClassItem).LastModified Then
                        If Not ifConflict Then
                            'Removing from ModifiedItemsRight and adding to ModifiedItemsLeft
                            Try
                                ModifiedItemsRightCollection.Remove(rightEntryID)
                            Catch
                            End Try
                            Try
                                If Not ModifiedItemsLeftCollection.Contains(leftEntryID) Then
                                    ModifiedItemsLeftCollection.Add(tmpItem, leftEntryID)
                                End If
                            Catch
                            End Try
                        End If
                    End If
                Else

                    'Adding to ModifiedItemsLeft
                    Try
                        If Not ModifiedItemsLeftCollection.Contains(leftEntryID) Then
                            ModifiedItemsLeftCollection.Add(tmpItem, leftEntryID)
                        End If
                    Catch
                    End Try
                End If
            Else
                Throw New Exception("ModifiedItemsLeftCollection Is Nothing")
            End If
        Catch ex As Exception
            FTLog.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a right row that has no counterpart at this walk position. A known item goes to the
    ''' modified right items if it is newer or its unread state changed, and an unknown item goes to
    ''' the new right items. The left EntryID used for conflict checks comes from the database row.
    ''' </summary>
    Private Sub LeftBigger(ByVal storeGUID As Guid, ByVal folderID As Integer, _
                           ByVal folderLeftEntryID As String, ByVal folderRightEntryID As String, _
                           ByVal sensitivity As Long, ByRef categories() As Object, _
                           ByVal ifConflict As Boolean, ByVal rightCompanyName As String, _
                           ByRef tempRowRight As Array, ByRef columnIndexes As Dictionary(Of String, Integer), ByRef mapiUtils As Redemption.MAPIUtils)
        Dim entryIDRight As String = mapiUtils.HrArrayToString(tempRowRight.GetValue(columnIndexes("EntryID")))
        Dim lastModificationTimeRight As Date = NormalizeDate(tempRowRight.GetValue(columnIndexes("LastModificationTime")))
        Dim subjectRight As String = tempRowRight.GetValue(columnIndexes("Subject")).ToString()
        Dim messageClassRight As String = NormalizeMessageClass(tempRowRight.GetValue(columnIndexes("MessageClass")))
        Dim unReadRight As Short = CType(IIf((CInt(tempRowRight.GetValue(columnIndexes("UnRead"))) And 1) = 1, 0, 1), Short)

        Dim rightItemExists As Boolean = False

        Dim tmpEntryIDLeft As String = ""
        Dim tmpSubjectLeft As String = ""
        Dim tmpCompanyNameLeft As String = ""
        Dim tmpLastModificationTimeRight As Date
        Dim tmpUnReadRight As Short

        Try
            ' Only the right lookup is made here. The left EntryID from the database row becomes
            ' PairEntryID and the key for the conflict check.
            GetDBDataFromRight(entryIDRight, rightItemExists, tmpEntryIDLeft, tmpSubjectLeft, tmpLastModificationTimeRight, _
                               folderID, tmpCompanyNameLeft, tmpUnReadRight)
            If rightItemExists Then
                ' The unread test compares against the stored UnRead of the same pair row.
                If lastModificationTimeRight > tmpLastModificationTimeRight Or Not unReadRight = tmpUnReadRight Then
                    Dim tmpItem As New ClassItem(_filterHash)
                    If Not tmpItem Is Nothing Then
                        With tmpItem
                            .EntryID = entryIDRight
                            .PairEntryID = tmpEntryIDLeft
                            .RightSubject = subjectRight
                            .RightCompanyName = rightCompanyName
                            .LeftSubject = tmpSubjectLeft
                            .LeftCompanyName = tmpCompanyNameLeft
                            .LastModified = lastModificationTimeRight
                            .FolderID = folderID
                            .FolderLeftEntryID = folderLeftEntryID
                            .FolderRightEntryID = folderRightEntryID
                            .Sensitivity = sensitivity
                            .Categories = categories
                            .UnRead = unReadRight
                            .MessageClass = messageClassRight
                            .StoreGuid = storeGUID
                        End With
                    Else
                        Throw New Exception("tmpItem Is Nothing")
                    End If
                    ' The ifConflict value from the walk is passed straight through here. For the
                    ' right side, EqualsItems passes False instead.
                    Call AddModifiedRightItem(tmpEntryIDLeft, entryIDRight, lastModificationTimeRight, tmpItem, ifConflict)
                End If
            Else
                Dim tmpItem As New ClassItem(_filterHash)
                If Not tmpItem Is Nothing Then
                    With tmpItem
                        .EntryID = entryIDRight
                        .RightSubject = subjectRight
                        .RightCompanyName = rightCompanyName
                        .LastModified = lastModificationTimeRight
                        .FolderID = folderID
                        .FolderLeftEntryID = folderLeftEntryID
                        .FolderRightEntryID = folderRightEntryID
                        .MessageClass = messageClassRight
                        .StoreGuid = storeGUID
                    End With
                Else
                    Throw New Exception("tmpItem Is Nothing")
                End If
                AddNewItem(tmpItem, NewItemsRightCollection, entryIDRight)
            End If
        Catch ex As Exception
            FTLog.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a left row that has no counterpart at this walk position. A known item goes to the
    ''' modified left items if it is newer or its unread state changed, and an unknown item goes to
    ''' the new left items.
    ''' </summary>
    Private Sub RightBigger(ByVal storeGUID As Guid, ByVal folderID As Integer, _
                            ByVal folderLeftEntryID As String, ByVal folderRightEntryID As String, _
                            ByVal sensitivity As Long, ByRef categories() As Object, _
                            ByVal ifConflict As Boolean, ByVal leftCompanyName As String, _
                            ByRef tempRowLeft As Array, ByRef columnIndexes As Dictionary(Of String, Integer), ByRef mapiUtils As Redemption.MAPIUtils)
        Dim entryIDLeft As String = mapiUtils.HrArrayToString(tempRowLeft.GetValue(columnIndexes("EntryID")))
        Dim lastModificationTimeLeft As Date = NormalizeDate(tempRowLeft.GetValue(columnIndexes("LastModificationTime")))
        Dim subjectLeft As String = tempRowLeft.GetValue(columnIndexes("Subject")).ToString()
        Dim messageClassLeft As String = NormalizeMessageClass(tempRowLeft.GetValue(columnIndexes("MessageClass")))
        Dim unReadLeft As Short = CType(IIf((CInt(tempRowLeft.GetValue(columnIndexes("UnRead"))) And 1) = 1, 0, 1), Short)

        Dim leftItemExists As Boolean = False

        Dim tmpEntryIDRight As String = ""
        Dim tmpSubjectRight As String = ""
        Dim tmpCompanyNameRight As String = ""
        Dim tmpLastModificationTimeLeft As Date
        Dim tmpUnReadLeft As Short

        Try
            ' Only the left lookup is made here. The right EntryID from the database row becomes
            ' PairEntryID and the key for the conflict check.
            GetDBDataFromLeft(entryIDLeft, leftItemExists, tmpEntryIDRight, tmpSubjectRight, tmpLastModificationTimeLeft, _
                              folderID, tmpCompanyNameRight, tmpUnReadLeft)
            If leftItemExists Then
                ' This is the same test as on the right side: the item is queued when it is newer
                ' than the stored left time or its unread state differs.
                If lastModificationTimeLeft > tmpLastModificationTimeLeft Or Not tmpUnReadLeft = unReadLeft Then
                    Dim tmpItem As New ClassItem(_filterHash)
                    If Not tmpItem Is Nothing Then
                        With tmpItem
                            .EntryID = entryIDLeft
                            .PairEntryID = tmpEntryIDRight
                            .LeftSubject = subjectLeft
                            .LeftCompanyName = leftCompanyName
                            .RightSubject = tmpSubjectRight
                            .RightCompanyName = tmpCompanyNameRight
                            .LastModified = lastModificationTimeLeft
                            .FolderID = folderID
                            .FolderLeftEntryID = folderLeftEntryID
                            .FolderRightEntryID = folderRightEntryID
                            .Sensitivity = sensitivity
                            .Categories = categories
                            .UnRead = unReadLeft
                            .MessageClass = messageClassLeft
                            .StoreGuid = storeGUID
                        End With
                    Else
                        Throw New Exception("tmpItem Is Nothing")
                    End If
                    ' tmpEntryIDRight from the database keys the conflict check against queued
                    ' right changes.
                    Call AddModifiedLeftItem(entryIDLeft, tmpEntryIDRight, lastModificationTimeLeft, tmpItem, ifConflict)
                End If
            Else
                'LEFT ITEM MISSING
                Dim tmpItem As New ClassItem(_filterHash)
                If Not tmpItem Is Nothing Then
                    With tmpItem
                        .EntryID = entryIDLeft
                        .LeftSubject = subjectLeft
                        .LeftCompanyName = leftCompanyName
                        .LastModified = lastModificationTimeLeft
                        .FolderID = folderID
                        .FolderLeftEntryID = folderLeftEntryID
                        .FolderRightEntryID = folderRightEntryID
                        .MessageClass = messageClassLeft
                        .StoreGuid = storeGUID
                    End With
                Else
                    Throw New Exception("tmpItem Is Nothing")
                End If
                Call AddNewItem(tmpItem, NewItemsLeftCollection, entryIDLeft)
            End If
        Catch ex As Exception
            FTLog.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the row by EntryID1. It returns EntryID2, Subject2 and CompanyName2, but
    ''' LastModificationTime1, which is the left side's stored time, saved as FILETIME ticks. The
    ''' outputs and hasPair are written only when a row is found, so callers must initialise them.
    ''' </summary>
    Private Sub GetDBDataFromLeft(ByVal leftEntryID As String, ByRef hasPair As Boolean, ByRef entryID2 As String, ByRef subject2 As String, ByRef lastModificationTime2 As Date, ByVal folderID As Long, ByRef companyName2 As String, ByRef unRead As Short)
        Try
            Dim sql_Conn As SQLite.SQLiteConnection = FTDbProvider.GetSqlConnection()

            SyncLock (FTDbProvider.dbLock)
                Using sql_Conn
                    Using sql_Comm As SQLite.SQLiteCommand = sql_Conn.CreateCommand
                        sql_Conn.Open()
                        ' FolderID limits the lookup to this folder pair, and the EntryID goes in
                        ' as a parameter. Only the first matching row is read.
                        sql_Comm.CommandText = "SELECT EntryID2, LastModificationTime1, Subject2, CompanyName2, UnRead, ID FROM tblItems WHERE (EntryID1 = @EntryID) AND FolderID = " & folderID
                        sql_Comm.Parameters.AddWithValue("@EntryID", leftEntryID)
                        Using _row As SQLite.SQLiteDataReader = sql_Comm.ExecuteReader
                            With _row
                                If .Read Then
                                    entryID2 = .GetString(0)
                                    ' The time is stored as Int64 FILETIME ticks and read back
                                    ' with FromFileTimeUtc. For example, 0 ticks gives 1/1/1601.
                                    lastModificationTime2 = Date.FromFileTimeUtc(.GetInt64(1))
                                    subject2 = FTDbProvider.GetString(.GetValue(2))
                                    companyName2 = FTDbProvider.GetString(.GetValue(3))
                                    ' GetInt16 requires the UnRead column to fit a Short.
                                    ' GetDBDataFromRight reads the same column.
                                    unRead = .GetInt16(4)
                                    hasPair = True
                                End If
                            End With
                        End Using
                    End Using
                End Using
            End SyncLock
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the row by EntryID2. It returns EntryID1, Subject1 and CompanyName1, but
    ''' LastModificationTime2, which is the right side's stored time. The outputs and hasPair are
    ''' written only when a row is found.
    ''' </summary>
    Private Sub GetDBDataFromRight(ByVal rightEntryID As String, ByRef hasPair As Boolean, ByRef entryID1 As String, ByRef subject1 As String, ByRef lastModificationTime1 As Date, ByVal folderID As Long, ByRef companyName1 As String, ByRef unRead As Short)
        Try
            Dim sql_Conn As SQLite.SQLiteConnection = FTDbProvider.GetSqlConnection()

            SyncLock (FTDbProvider.dbLock)
                Using sql_Conn
                    Using sql_Comm As SQLite.SQLiteCommand = sql_Conn.CreateCommand
                        sql_Conn.Open()
                        ' The query has the same shape as the left lookup, keyed by EntryID2 with
                        ' the sides' columns swapped.
                        sql_Comm.CommandText = "SELECT EntryID1, LastModificationTime2, Subject1, CompanyName1, UnRead, ID FROM tblItems WHERE (EntryID2 = @EntryID) AND FolderID = " & folderID
                        sql_Comm.Parameters.AddWithValue("@EntryID", rightEntryID)
                        Using _row As SQLite.SQLiteDataReader = sql_Comm.ExecuteReader
                            With _row
                                If .Read Then
                                    entryID1 = .GetString(0)
                                    lastModificationTime1 = Date.FromFileTimeUtc(.GetInt64(1))
                                    subject1 = FTDbProvider.GetString(.GetValue(2))
                                    companyName1 = FTDbProvider.GetString(.GetValue(3))
                                    unRead = .GetInt16(4)
                                    hasPair = True
                                End If
                            End With
                        End Using
                    End Using
                End Using
            End SyncLock
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' A per-type month count above 0 overrides SyncInLastMonths, and a resulting 0 turns date
    ''' filtering off. For example, Calendar 0 with a general value of 6 passes 6 to the appointment
    ''' filter, while Calendar 3 passes 3. Contacts never get a date filter, and other types get
    ''' Nothing.
    ''' </summary>
    Public Function GetFilterSettings(ByVal defaultItemType As Integer, ByRef settings As IFTSettings) As FTFilter
        Try
            ' Private items are hidden when SyncPrivateItems is off, and this applies to every
            ' filter type below.
            Dim hidePrivate As Boolean = Not settings.SyncPrivateItems
            Dim filterItemsDateValue As Integer = settings.SyncInLastMonths

            Select Case defaultItemType
                Case 1 'ivAppoinments
                    ' IIf evaluates both branches and returns an Object, which the assignment
                    ' converts back to Integer.
                    Dim applyForAppointments As Integer = IIf(settings.SyncInLastMonthsCalendar > 0, settings.SyncInLastMonthsCalendar, filterItemsDateValue)
                    Dim needFilterByDateForAppointments As Boolean
                    If applyForAppointments = 0 Then
                        needFilterByDateForAppointments = False
                    Else
                        needFilterByDateForAppointments = True
                    End If

                    Return New FTAppointmentsFilter(hidePrivate, needFilterByDateForAppointments, applyForAppointments, False, Nothing)
                Case 2 'ivContacts
                    Return New FTContactsFilter(hidePrivate, False, Nothing)
                Case 3 'ivTasks
                    Dim applyForTasks As Integer = IIf(settings.SyncInLastMonthsTasks > 0, settings.SyncInLastMonthsTasks, filterItemsDateValue)
                    Dim needFilterByDateForTasks As Boolean
                    If applyForTasks = 0 Then
                        needFilterByDateForTasks = False
                    Else
                        needFilterByDateForTasks = True
                    End If

                    Return New FTTasksFilter(hidePrivate, needFilterByDateForTasks, applyForTasks, False, Nothing, False)
                Case 4 'ivJournal
                    Dim applyForJournals As Integer = IIf(settings.SyncInLastMonthsJournal > 0, settings.SyncInLastMonthsJournal, filterItemsDateValue)
                    Dim needFilterByDateForJournals As Boolean
                    If applyForJournals = 0 Then
                        needFilterByDateForJournals = False
                    Else
                        needFilterByDateForJournals = True
                    End If

                    Return New FTJournalFilter(hidePrivate, needFilterByDateForJournals, applyForJournals, False, Nothing)
                Case 0 'ivMail
                    Dim applyForMails As Integer = IIf(settings.SyncInLastMonthsMails > 0, settings.SyncInLastMonthsMails, filterItemsDateValue)
                    Dim needFilterByDateForMail As Boolean
                    If applyForMails = 0 Then
                        needFilterByDateForMail = False
                    Else
                        needFilterByDateForMail = True
                    End If

                    Return New FTMailsFilter(hidePrivate, needFilterByDateForMail, applyForMails, False, Nothing)
                Case Else
                    Return Nothing
            End Select
        Catch ex As Exception
            ' Errors, such as a failure reading the settings, are logged and give Nothing, the
            ' same result as an unlisted type. Callers then compute the folder hashes with an
            ' empty filter hash.
            FTLog.Error(ex)
            Return Nothing
        End Try
    End Function
End Module
End Namespace
