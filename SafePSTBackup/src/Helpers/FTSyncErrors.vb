Namespace Global.JaldaRel.Helpers

    ''' <summary>
    ''' The counts and lists of one backup run.
    ''' </summary>
    Public Class FTSyncErrors
        Public Property Succeed As Integer
        Public Property Failed As Integer
        Public Property Errors As Integer
        Public Property FoundFiles As Integer
        Public Property NewFiles As Integer
        Public Property DeletedFiles As Integer
        Public Property SkippedFiles As Integer
        ''' <summary>
        ''' Each run object starts with its own empty lists, so callers can add stores and file
        ''' paths at once; the setters can still replace a list.
        ''' </summary>
        Public Property FailedStores As New List(Of FTFailedStore)
        Public Property BackupFiles As New List(Of String)
    End Class

End Namespace
