Namespace Global.JaldaRel.Helpers

    ''' <summary>
    ''' A store whose backup failed in a run.
    ''' </summary>
    Public Class FTFailedStore
        ''' <summary>
        ''' The constructor is the only place these four values are set, because the properties
        ''' below are read-only, so a recorded failure cannot change afterwards.
        ''' </summary>
        Public Sub New(ByVal srcGuid As Guid, ByVal pstFullPath As String, ByVal errorMessage As String, ByVal errorCount As Integer)
            Me.SrcGuid = srcGuid
            Me.PstFullPath = pstFullPath
            Me.ErrorMessage = errorMessage
            Me.ErrorCount = errorCount
        End Sub

        Public ReadOnly Property SrcGuid As Guid
        Public ReadOnly Property PstFullPath As String
        Public ReadOnly Property ErrorMessage As String
        ''' <summary>
        ''' The count is kept as given, with no check, so zero or a negative number is stored too.
        ''' </summary>
        Public ReadOnly Property ErrorCount As Integer
    End Class

End Namespace
