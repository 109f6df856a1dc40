' Holds one message's values for synchronization as plain get/set properties with no checks or
' logic. These are identifiers for the message, its pair and its folders, plus left and right
' copies of subject and company name. Only the filter hash is taken by the constructor; every
' other value keeps its field default until a caller sets it.
Namespace Synchronization.Items
''' <summary>
''' ComVisible(False) keeps this class from being exposed to COM clients even if the assembly is
''' COM-visible.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class ClassItem

    ''' <summary>
    ''' EntryID, pair EntryID, subjects and company names start as empty strings, and the store GUID
    ''' as Guid.Empty. Message class and folder EntryIDs have no initializer and start as Nothing.
    ''' </summary>
    Private _entryID As String = ""
    Private _storeGUID As Guid = Guid.Empty
    Private _pairEntryID As String = ""
    Private _leftSubject As String = ""
    Private _rightSubject As String = ""
    Private _leftCompanyName As String = ""
    Private _rightCompanyName As String = ""
    Private _sensitivity As Long
    ''' <summary>
    ''' Stored as Object() although the Categories property exposes Object; see the setter below.
    ''' </summary>
    Private _categories As Object()
    ''' <summary>
    ''' Holds DateTime.MinValue, the default DateTime value, until LastModified is set.
    ''' </summary>
    Private _lastModified As DateTime
    Private _folderID As Integer
    Private _folderLeftEntryID As String
    Private _folderRightEntryID As String
    Private _unRead As Short
    ''' <summary>
    ''' Items start checked, so a caller must set Checked to False explicitly to clear it.
    ''' </summary>
    Private _checked As Boolean = True
    Private _tag As Short
    Private _filterHashValue As String
    Private _messageClass As String

    ''' <summary>
    ''' The hash can also be replaced later through FilterHash; the constructor does not check it.
    ''' </summary>
    Sub New(ByVal filterHashValue As String)
        _filterHashValue = filterHashValue
    End Sub
#Region "Properties"
    Public Property FilterHash() As String
        Get
            Return _filterHashValue
        End Get
        Set(ByVal value As String)
            _filterHashValue = value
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

    Public Property MessageClass As String
        Get
            Return _messageClass
        End Get
        Set(value As String)
            _messageClass = value
        End Set
    End Property

    ''' <summary>
    ''' Declared As Object, but the setter converts the value to Object(), so anything other than an
    ''' object array or Nothing throws InvalidCastException at assignment.
    ''' </summary>
    Public Property Categories() As Object
        Get
            Return _categories
        End Get
        Set(value As Object)
            _categories = value
        End Set
    End Property

    Public Property Sensitivity As Long
        Get
            Return _sensitivity
        End Get
        Set(value As Long)
            _sensitivity = value
        End Set
    End Property

    Public Property [Checked] As Boolean
        Get
            Return _checked
        End Get
        Set(value As Boolean)
            _checked = value
        End Set
    End Property

    Public Property Tag As Short
        Get
            Return _tag
        End Get
        Set(value As Short)
            _tag = value
        End Set
    End Property

    Public Property EntryID As String
        Get
            Return _entryID
        End Get
        Set(value As String)
            _entryID = value
        End Set
    End Property

    Public Property StoreGuid As Guid
        Get
            Return _storeGUID
        End Get
        Set(value As Guid)
            _storeGUID = value
        End Set
    End Property

    Public Property PairEntryID As String
        Get
            Return _pairEntryID
        End Get
        Set(value As String)
            _pairEntryID = value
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

    Public Property LastModified As DateTime
        Get
            Return _lastModified
        End Get
        Set(value As DateTime)
            _lastModified = value
        End Set
    End Property

    Public Property FolderID As Integer
        Get
            Return _folderID
        End Get
        Set(value As Integer)
            _folderID = value
        End Set
    End Property

    Public Property FolderLeftEntryID As String
        Get
            Return _folderLeftEntryID
        End Get
        Set(value As String)
            _folderLeftEntryID = value
        End Set
    End Property

    Public Property FolderRightEntryID As String
        Get
            Return _folderRightEntryID
        End Get
        Set(value As String)
            _folderRightEntryID = value
        End Set
    End Property
#End Region

End Class
End Namespace
