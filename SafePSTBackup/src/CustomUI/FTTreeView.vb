Namespace Global.JaldaRel.CustomUI

    ''' <summary>
    ''' A tree view that raises no BeforeCheck and AfterCheck while IgnoreEvents is True.
    ''' </summary>
    Public Class FTTreeView
        Inherits TreeView

        Public Property IgnoreEvents As Boolean

        Protected Overrides Sub OnBeforeCheck(ByVal e As TreeViewCancelEventArgs)
            If Not IgnoreEvents Then MyBase.OnBeforeCheck(e)
        End Sub

        Protected Overrides Sub OnAfterCheck(ByVal e As TreeViewEventArgs)
            If Not IgnoreEvents Then MyBase.OnAfterCheck(e)
        End Sub

    End Class

End Namespace
