Imports System.Globalization
Imports System.Resources
Imports System.Threading

Namespace Global.JaldaRel.Helpers

    ''' <summary>
    ''' Reaches the program's texts by section and key, for keys that the Texts classes do not name
    ''' (such as "lblTitle.Text").
    ''' </summary>
    Public NotInheritable Class LanguageHelper

        Private Shared ReadOnly _managers As New Dictionary(Of String, ResourceManager)

        ''' <summary>
        ''' Makes every thread of the program, the backup workers too, use the language of the
        ''' thread that calls this.
        ''' </summary>
        Public Shared Sub SetLanguage()
            CultureInfo.DefaultThreadCurrentUICulture = Thread.CurrentThread.CurrentUICulture
        End Sub

        ''' <summary>
        ''' The text key of section (Errors, Warnings, a form's name) in the current language.
        ''' </summary>
        Public Shared Function GetString(ByVal section As String, ByVal key As String) As String
            Dim manager As ResourceManager = Nothing
            SyncLock _managers
                If Not _managers.TryGetValue(section, manager) Then
                    manager = New ResourceManager("JaldaRel.Helpers.Texts." & section, GetType(Texts.Errors).Assembly)
                    _managers.Add(section, manager)
                End If
            End SyncLock
            Return manager.GetString(key)
        End Function

    End Class

End Namespace
