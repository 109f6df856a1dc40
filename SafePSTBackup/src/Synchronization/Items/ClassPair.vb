' Holds the values of one message as seen on both sides of a synchronization in a single object.
' Each side gets its own EntryID, last-modified time, subject, company name and PrivateLeft or
' PrivateRight integer. Unread state, folder ID, store GUID, folder EntryIDs, message class and
' filter hash are single values. All properties are plain get/set with no checks, and only the
' filter hash is set by the constructor.
Namespace Synchronization.Items
''' <summary>
''' ComVisible(False) keeps this class from being exposed to COM clients even if the assembly is
''' COM-visible.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class ClassPair
#Region "Variables"
    ''' <summary>
    ''' No field here has an initializer: strings start as Nothing, both DateTime fields as
    ''' DateTime.MinValue and the numeric fields as 0. ClassItem, by contrast, starts most of its
    ''' strings as empty strings.
    ''' </summary>
    Private _leftEntryID As String
    Private _rightEntryID As String
    ''' <summary>
    ''' One modified time per side, where ClassItem keeps a single LastModified value.
    ''' </summary>
    Private _leftLastModified As DateTime
    Private _rightLastModified As DateTime

    Private _leftSubject As String
    Private _rightSubject As String

    Private _leftCompanyName As String
    Private _rightCompanyName As String

    ''' <summary>
    ''' Plain integers stored as given; this class places no range on them.
    ''' </summary>
    Private _privateLeft As Integer
    Private _privateRight As Integer

    ''' <summary>
    ''' A single unread value for the pair, not one per side.
    ''' </summary>
    Private _unRead As Short

    Private _folderID As Integer
    Private _filterHashValue As String
    Private _messageClass As String
    ''' <summary>
    ''' Guid.Empty until StoreGuid is set.
    ''' </summary>
    Private _storeGUID As Guid
    Private _folderLeftEntryID As String
    Private _folderRightEntryID As String
#End Region

#Region "Properties"
    ''' <summary>
    ''' Writable after construction, so the value passed to New can be replaced.
    ''' </summary>
    Public Property FilterHash() As String
        Get
            Return _filterHashValue
        End Get
        Set(value As String)
            _filterHashValue = value
        End Set
    End Property

    Public Property MessageClass As String
        Get
            Return _messageClass
        End Get
        Set(value As String)
            _messageClass = value
        End Set
    End Property

    Public Property UnRead() As Short
        Get
            Return _unRead
        End Get
        Set(value As Short)
            _unRead = value
        End Set
    End Property

    Public Property LeftCompanyName() As String
        Get
            Return _leftCompanyName
        End Get
        Set(value As String)
            _leftCompanyName = value
        End Set
    End Property

    Public Property RightCompanyName() As String
        Get
            Return _rightCompanyName
        End Get
        Set(value As String)
            _rightCompanyName = value
        End Set
    End Property

    Public Property PrivateLeft As Integer
        Get
            Return _privateLeft
        End Get
        Set(value As Integer)
            _privateLeft = value
        End Set
    End Property

    Public Property PrivateRight As Integer
        Get
            Return _privateRight
        End Get
        Set(value As Integer)
            _privateRight = value
        End Set
    End Property

    Public Property LeftEntryID As String
        Get
            Return _leftEntryID
        End Get
        Set(value As String)
            _leftEntryID = value
        End Set
    End Property

    Public Property RightEntryID As String
        Get
            Return _rightEntryID
        End Get
        Set(value As String)
            _rightEntryID = value
        End Set
    End Property

    Public Property LeftLastModified As DateTime
        Get
            Return _leftLastModified
        End Get
        Set(value As DateTime)
            _leftLastModified = value
        End Set
    End Property

    Public Property RightLastModified As DateTime
        Get
            Return _rightLastModified
        End Get
        Set(value As DateTime)
            _rightLastModified = value
        End Set
    End Property

    Public Property LeftSubject As String
        Get
            Return _leftSubject
        End Get
        Set(value As String)
            _leftSubject = value
        End Set
    End Property

    Public Property RightSubject As String
        Get
            Return _rightSubject
        End Get
        Set(value As String)
            _rightSubject = value
        End Set
    End Property
#End Region

#Region "FolderID"
    Public Property FolderID() As Integer
        Get
            Return _folderID
        End Get
        Set(value As Integer)
            _folderID = value
        End Set
    End Property
#End Region

#Region "StoreGUID"
    Public Property StoreGuid As Guid
        Get
            Return _storeGUID
        End Get
        Set(value As Guid)
            _storeGUID = value
        End Set
    End Property
#End Region

#Region "FolderLeftEntryID"
    Public Property FolderLeftEntryID() As String
        Get
            Return _folderLeftEntryID
        End Get
        Set(value As String)
            _folderLeftEntryID = value
        End Set
    End Property
#End Region

#Region "FolderRightEntryID"
    Public Property FolderRightEntryID() As String
        Get
            Return _folderRightEntryID
        End Get
        Set(value As String)
            _folderRightEntryID = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Only the filter hash is set here; every other property keeps the defaults above until
    ''' assigned.
    ''' </summary>
    Public Sub New(ByVal filterHashValue As String)
        _filterHashValue = filterHashValue
    End Sub

End Class
End Namespace
