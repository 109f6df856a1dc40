Namespace Global.JaldaRel.FileSystem

    Public NotInheritable Class Network

        ''' <summary>
        ''' True for a \\server\share path.
        ''' </summary>
        Public Shared Function IsUNCPath(ByVal path As String) As Boolean
            Return path IsNot Nothing AndAlso path.StartsWith("\\")
        End Function

        ''' <summary>
        ''' The server of a \\server\share path.
        ''' </summary>
        Public Shared Function ResolveRemotePath(ByVal path As String) As String
            Return path.TrimStart("\"c).Split("\"c)(0)
        End Function

    End Class

End Namespace
