Namespace Global.JaldaRel.CustomUI

    Public Class FTListView
        Inherits ListView
    End Class

End Namespace
