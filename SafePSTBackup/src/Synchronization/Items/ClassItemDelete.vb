Namespace Synchronization.Items
''' <summary>
''' Record of an item deleted on one side, with the entry IDs of its paired item and folders. Every
''' string field except FilterHash defaults to an empty string.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class ClassItemDelete

#Region "Variables"
    ''' <summary>
    ''' None of the setters checks its value, so any string field can still become Nothing if a
    ''' caller assigns it. The empty-string defaults hold only until then.
    ''' </summary>
    Private _deletedItemEntryID As String = ""
    Private _pairItemEntryID As String = ""
    Private _storeGuid As Guid = Guid.Empty
    Private _subject As String = ""
    ''' <summary>
    ''' This field has no initializer, so FolderID reads 0 until it is set. Nothing in this class
    ''' links it to FolderEntryID; each must be assigned on its own.
    ''' </summary>
    Private _folderID As Integer
    Private _folderEntryID As String = ""
    Private _pairFolderEntryID As String = ""

    Private _companyName As String = ""

    ''' <summary>
    ''' New deletions start checked and stay selected unless this is cleared.
    ''' </summary>
    Private _checked As Boolean = True
    ''' <summary>
    ''' This field has no initializer, but the only constructor always assigns it.
    ''' </summary>
    Private _filterHashValue As String
#End Region

#Region "Properties"
    Public Property FilterHash() As String
        Get
            Return _filterHashValue
        End Get
        Set(value As String)
            ' This setter can replace the value given at construction at any time, with no check.
            _filterHashValue = value
        End Set
    End Property

    Public Property CompanyName() As String
        Get
            Return _companyName
        End Get
        Set(value As String)
            _companyName = value
        End Set
    End Property

    Public Property [Checked] As Boolean
        Get
            Return _checked
        End Get
        Set(value As Boolean)
            ' Clearing Checked changes only this flag. No other field of the record is touched.
            _checked = value
        End Set
    End Property

#Region "DeletedItemEntryID"
    Public Property DeletedItemEntryID() As String
        Get
            Return _deletedItemEntryID
        End Get
        Set(value As String)
            _deletedItemEntryID = value
        End Set
    End Property
#End Region

#Region "StoreGUID"
    Public Property StoreGUID() As Guid
        Get
            Return _storeGuid
        End Get
        Set(ByVal Value As Guid)
            ' Guid is a value type, so the getter and setter copy the value. Changing a returned
            ' Guid never alters the stored one.
            _storeGuid = Value
        End Set
    End Property
#End Region

#Region "PairItemEntryID"
    Public Property PairItemEntryID() As String
        Get
            Return _pairItemEntryID
        End Get
        Set(value As String)
            ' The pair IDs are independent of DeletedItemEntryID and FolderEntryID. This class
            ' never checks that they are consistent, so callers must set matching values.
            _pairItemEntryID = value
        End Set
    End Property
#End Region

#Region "Subject"
    Public Property Subject() As String
        Get
            Return _subject
        End Get
        Set(value As String)
            _subject = value
        End Set
    End Property
#End Region

#Region "FolderID"
    Public Property FolderID() As Integer
        Get
            Return _folderID
        End Get
        Set(ByVal Value As Integer)
            _folderID = Value
        End Set
    End Property
#End Region

#Region "FolderEntryID"
    Public Property FolderEntryID() As String
        Get
            Return _folderEntryID
        End Get
        Set(value As String)
            _folderEntryID = value
        End Set
    End Property
#End Region

#Region "PairFolderEntryID"
    Public Property PairFolderEntryID() As String
        Get
            Return _pairFolderEntryID
        End Get
        Set(value As String)
            _pairFolderEntryID = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' This is the only constructor, so FilterHash is always set at creation, possibly to Nothing.
    ''' </summary>
    Sub New(ByVal filterHashValue As String)
        _filterHashValue = filterHashValue
    End Sub
#End Region

End Class
End Namespace
