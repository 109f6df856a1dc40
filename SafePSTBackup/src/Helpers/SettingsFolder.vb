Imports System.IO

Namespace Global.JaldaRel.Helpers

    Public Module SettingsFolder

        ''' <summary>
        ''' The folder of Settings.config and the filter files, %APPDATA%\braveBex\SafePSTBackup\Settings,
        ''' created when missing.
        ''' </summary>
        Public Function GetSettingsFolder() As String
            Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "braveBex", Global.SafePSTBackup.ModuleMains.ProductShortname, "Settings")
            Directory.CreateDirectory(folder)
            Return folder
        End Function

    End Module

End Namespace
