Imports System.IO
Imports System.Xml.Serialization

Namespace Global.JaldaRel.StoreProvider

    ''' <summary>
    ''' The folders that are left out of the backup, chosen per store, kept in FolderFilters.xml in
    ''' the settings folder.
    ''' </summary>
    Public Class FolderFilterManager

        Private Shared ReadOnly Serializer As New XmlSerializer(GetType(FilterCollection))
        Private ReadOnly _file As String

        Public Sub New(ByVal settingsFolder As String)
            _file = Path.Combine(settingsFolder, "FolderFilters.xml")
            If File.Exists(_file) Then
                Using reader As New StreamReader(_file)
                    Filters = CType(Serializer.Deserialize(reader), FilterCollection)
                End Using
            Else
                Filters = New FilterCollection
            End If
        End Sub

        ''' <summary>
        ''' The filters of one profile: Filters is that profile's entry (added when missing), whose
        ''' stores the backup of the profile reads; Save writes the whole file.
        ''' </summary>
        Public Sub New(ByVal settingsFolder As String, ByVal profileName As String)
            Me.New(settingsFolder)
            _all = Filters
            If Not _all.Contains(profileName) Then _all.StoreFilters.Add(New StoreFilters With {.StorageID = profileName})
            Filters = _all(profileName)
        End Sub

        Private _all As FilterCollection

        Public Property Filters As FilterCollection

        Public Sub DeleteFilter(ByVal storageID As String)
            Filters.StoreFilters.RemoveAll(Function(s) s.StorageID = storageID)
        End Sub

        Public Sub Save()
            Using writer As New StreamWriter(_file)
                Serializer.Serialize(writer, If(_all, Filters))
            End Using
        End Sub

    End Class

    ''' <summary>
    ''' Filter entries by their StorageID: a store's PST path, or a profile's name, whose entry holds
    ''' the entries of that profile's stores (Filters(profileName)(storePath)).
    ''' </summary>
    Public Class FilterCollection

        Public Property StoreFilters As New List(Of StoreFilters)

        ''' <summary>
        ''' The entry of that StorageID, or Nothing.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal storageID As String) As StoreFilters
            Get
                Return StoreFilters.Find(Function(s) s.StorageID = storageID)
            End Get
        End Property

        Public Overridable Function Contains(ByVal storageID As String) As Boolean
            Return Item(storageID) IsNot Nothing
        End Function

    End Class

    ''' <summary>
    ''' The folders left out of one store, by their paths without the store's top name; Add("", True)
    ''' leaves out the store's root folder.
    ''' </summary>
    Public Class StoreFilters
        Inherits FilterCollection

        Public Property StorageID As String
        Public Property Folders As New List(Of Folder)

        ''' <summary>
        ''' Whether the folder path is left out, or (in a profile's entry) the store has an entry.
        ''' </summary>
        Public Overrides Function Contains(ByVal path As String) As Boolean
            Return MyBase.Contains(path) OrElse Folders.Contains(New Folder(path, False))
        End Function

        Public Sub Add(ByVal path As String, ByVal isRoot As Boolean)
            Folders.Add(New Folder(path, isRoot))
        End Sub

        Public Sub Remove(ByVal path As String)
            Folders.Remove(New Folder(path, False))
        End Sub

        Public Function ContainsRoot() As Boolean
            Return Folders.Exists(Function(f) f.IsRoot)
        End Function

        Public Sub RemoveRoot()
            Folders.RemoveAll(Function(f) f.IsRoot)
        End Sub

    End Class

    ''' <summary>
    ''' A folder of a filter: its path without the store's top name (e.g. "\Inbox\Projects"), or ""
    ''' for the root. Folders with the same path are equal.
    ''' </summary>
    Public Class Folder

        Public Sub New()
        End Sub

        Public Sub New(ByVal path As String, ByVal isRoot As Boolean)
            Value = path
            Me.IsRoot = isRoot
        End Sub

        Public Property Value As String
        Public Property IsRoot As Boolean

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return TypeOf obj Is Folder AndAlso CType(obj, Folder).Value = Value
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return If(Value, "").GetHashCode()
        End Function

        ''' <summary>
        ''' A filter's folders are also read as their paths.
        ''' </summary>
        Public Shared Widening Operator CType(ByVal folder As Folder) As String
            Return folder.Value
        End Operator

    End Class

End Namespace
