Imports System.IO
Imports JaldaRel.Helpers
Imports Redemption

Namespace Global.JaldaRel.StoreProvider

    ''' <summary>
    ''' A source store (left) and its backup store (right), opened in a session of their own.
    ''' </summary>
    Public Class FTSyncBEStore

        Public Property LeftStore As RDOStore
        Public Property RightStore As RDOStore
        Public Property LeftStorePath As String
        Public Property RightStorePath As String
        Public Property SRCGuid As Guid
        Public Property DESTGuid As Guid

        ''' <summary>
        ''' The source file has not changed since the last complete backup and its backup is there.
        ''' </summary>
        Public Property NothingChanged As Boolean

        Friend Session As RDOSession

        ''' <summary>
        ''' The copy the source was read from, when it was read through a shadow copy.
        ''' </summary>
        Friend ShadowCopyPath As String

        ''' <summary>
        ''' Logs the session off and deletes the shadow copy.
        ''' </summary>
        Public Sub Release()
            LeftStore = Nothing
            RightStore = Nothing
            If Session IsNot Nothing Then Session.Logoff()
            FTComObjects.ReleaseComObject(Session)
            Session = Nothing
            If ShadowCopyPath IsNot Nothing Then File.Delete(ShadowCopyPath)
        End Sub

    End Class

End Namespace
