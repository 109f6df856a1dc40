Namespace Global.JaldaRel.Helpers

    ''' <summary>
    ''' The destination disk is full: the whole run stops.
    ''' </summary>
    Public Class FTDiskSpaceException
        Inherits Exception

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

End Namespace
