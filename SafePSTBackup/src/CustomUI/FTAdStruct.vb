Namespace Global.JaldaRel.CustomUI

    ''' <summary>
    ''' One banner: its image, its title and the page it opens.
    ''' </summary>
    Public Structure FTAdStruct
        Public Property Image As Image
        Public Property Title As String
        Public Property URL As String
    End Structure

End Namespace
