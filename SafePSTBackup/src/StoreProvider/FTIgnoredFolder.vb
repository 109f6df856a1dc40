Namespace Global.JaldaRel.StoreProvider

    ''' <summary>
    ''' A folder of the folder tree by its EntryID, and whether it is left out of the backup.
    ''' </summary>
    Public Class FTIgnoredFolder

        Public Sub New(ByVal entryID As String, ByVal isIgnored As Boolean)
            Me.EntryID = entryID
            Me.IsIgnored = isIgnored
        End Sub

        Public ReadOnly Property EntryID As String
        Public ReadOnly Property IsIgnored As Boolean

    End Class

End Namespace
