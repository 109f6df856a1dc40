Namespace Global.JaldaRel.Helpers

    Public NotInheritable Class FTComObjects

        ''' <summary>
        ''' Releases a COM object; Nothing and other objects are let be.
        ''' </summary>
        Public Shared Sub ReleaseComObject(ByVal obj As Object)
            Global.SafePSTBackup.ModuleMains.ReleaseObj(obj)
        End Sub

    End Class

End Namespace
