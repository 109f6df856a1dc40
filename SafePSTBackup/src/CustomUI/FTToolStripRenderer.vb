Namespace Global.JaldaRel.CustomUI

    Public Class FTToolStripRenderer
        Inherits ToolStripProfessionalRenderer
    End Class

End Namespace
