' Groups one folder pair's identifiers: the left and right folder EntryIDs, the store GUID and a
' folder ID, plus an item count. The constructor fills all of these except the count, and the
' properties are plain get/set with no checks.
Namespace Synchronization.Items
''' <summary>
'''  This obsolete class was used for indexing
''' </summary>
Public Class FTFoldersPair
    ''' <summary>
    ''' Assigns through the property setters; ItemsCount is not a parameter and keeps its initial
    ''' value of 0.
    ''' </summary>
    Public Sub New(StoreGUID As Guid, EntryIDLeft As String, EntryIDRight As String, FolderID As Integer)
        Me.StoreGUID = StoreGUID
        Me.EntryIDLeft = EntryIDLeft
        Me.EntryIDRight = EntryIDRight
        Me.FolderID = FolderID
    End Sub

#Region "FTFoldersPair properties = EntryIDLeft, EntryIDRight, StoreGUID, ItemsCount"
#Region "Variables"
    Private _entryIDLeft As String
    Private _entryIDRight As String
    Private _storeGUID As Guid
    Private _folderID As Integer
    ''' <summary>
    ''' Starts at 0 and changes only when a caller sets ItemsCount; nothing in this class counts
    ''' items itself.
    ''' </summary>
    Private _itemsCount As Integer = 0
#End Region

#Region "Properties"
#Region "EntryIDLeft"

    Public Property EntryIDLeft() As String
        Get
            Return _entryIDLeft
        End Get
        Set(value As String)
            _entryIDLeft = value
        End Set
    End Property
#End Region

#Region "EntryIDRight"
    Public Property EntryIDRight() As String
        Get
            Return _entryIDRight
        End Get
        Set(value As String)
            _entryIDRight = value
        End Set
    End Property
#End Region

#Region "StoreGUID"
    Public Property StoreGUID() As Guid
        Get
            Return _storeGUID
        End Get
        Set(ByVal Value As Guid)
            _storeGUID = Value
        End Set
    End Property
#End Region

#Region "FolderID"
    ''' <summary>
    ''' Gets or sets folder id for this folder
    ''' </summary>
    Public Property FolderID() As Integer
        Get
            Return _folderID
        End Get
        Set(ByVal Value As Integer)
            _folderID = Value
        End Set
    End Property
#End Region

#Region "ItemsCount"
    ''' <summary>
    ''' Gets or sets number of items in this folder (folder pair from left & right store)
    ''' </summary>
    Public Property ItemsCount() As Integer
        Get
            Return _itemsCount
        End Get
        Set(ByVal Value As Integer)
            _itemsCount = Value
        End Set
    End Property
#End Region
#End Region
#End Region

End Class
End Namespace
