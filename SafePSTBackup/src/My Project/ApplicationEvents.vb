Imports Microsoft.VisualBasic.ApplicationServices

Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' A second start of the program hands its arguments to the running instance.
        ''' </summary>
        Private Sub MyApplication_StartupNextInstance(ByVal sender As Object, ByVal e As StartupNextInstanceEventArgs) Handles Me.StartupNextInstance
            Forms.FormMain.HandleCommandLineParams(e.CommandLine, False)
        End Sub
    End Class
End Namespace
