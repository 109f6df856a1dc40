Imports Licensing

Namespace Global.JaldaRel.Helpers

    Public NotInheritable Class SmartTrialCounter

        ''' <summary>
        ''' True while the licensing service counts a trial of days days for the product under regKey.
        ''' </summary>
        Public Shared Function IsTrialActive(ByVal regKey As String, ByVal days As Integer) As Boolean
            Return LicenseClient.IsTrialActive(regKey, days)
        End Function

    End Class

End Namespace
