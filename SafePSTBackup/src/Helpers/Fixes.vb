Namespace Global.JaldaRel.Helpers

    Public NotInheritable Class Fixes

        ''' <summary>
        ''' NotifyIcon.Text throws for 64 characters or more; a longer text is cut to 63.
        ''' </summary>
        Public Shared Sub SetNotifyIconText(ByVal icon As NotifyIcon, ByVal text As String)
            If text.Length > 63 Then text = text.Substring(0, 63)
            icon.Text = text
        End Sub

    End Class

End Namespace
