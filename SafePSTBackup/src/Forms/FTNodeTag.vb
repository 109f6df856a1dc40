' Pairs an entry ID string with a folder path string, both set at construction and freely
' replaceable afterwards through read/write properties.
Namespace Forms

    Public Class FTNodeTag
        Public Sub New(ByVal _EntryID As String, ByVal _FolderPath As String)
            ' The parameters share the fields' names and would hide them, so Me. is needed to
            ' reach the fields; values are stored unchecked, including Nothing.
            Me._EntryID = _EntryID
            Me._FolderPath = _FolderPath
        End Sub

        Private _EntryID As String
        Public Property EntryId() As String
            Get
                Return _EntryID
            End Get
            Set(ByVal Value As String)
                _EntryID = Value
            End Set
        End Property
        Private _FolderPath As String
        Public Property FolderPath() As String
            Get
                Return _FolderPath
            End Get
            Set(ByVal Value As String)
                _FolderPath = Value
            End Set
        End Property
    End Class

End Namespace
