Imports Licensing

Namespace Global.JaldaRel.Helpers

    Public Enum ActivationStatus
        NotActivated = 0
        Activated = 1
        AS_Activated = Activated
    End Enum

    Public Enum ActivationErrorStatus
        Success = 0
        AppNotInititated
        AppLocalMachine
        AppProductCode
        KeyNotPresent
        RegistrationFailed
        InvalidKey
        AES_UnknownError
    End Enum

    ''' <summary>
    ''' The product's licence, kept by the licensing service: its state, activation and
    ''' deactivation, and the service's help, problem report, update check and About window.
    ''' </summary>
    Public Class ProductLicensing

        Private ReadOnly _client As LicenseClient

        Public Sub New(ByVal exePath As String, ByVal iconHandle As IntPtr, ByVal logoHBitmap As IntPtr, ByVal aboutHBitmap As IntPtr, ByVal loggingSdk As Boolean, ByVal logFileName As String)
            _client = New LicenseClient(exePath, iconHandle, logoHBitmap, aboutHBitmap, loggingSdk, logFileName)
        End Sub

        Public ReadOnly Property InitiationSuccessful() As Boolean
            Get
                Return _client.Initiated
            End Get
        End Property

        Public ReadOnly Property ActivationState() As ActivationStatus
            Get
                If _client.State = LicenseState.Activated Then Return ActivationStatus.Activated
                Return ActivationStatus.NotActivated
            End Get
        End Property

        Public ReadOnly Property IsLicensePerUser() As Boolean
            Get
                Return _client.PerUser
            End Get
        End Property

        ''' <summary>
        ''' Activates with code; an empty code lets the service ask the user for one.
        ''' </summary>
        Public Sub Activate(ByVal code As String)
            _client.Activate(code)
        End Sub

        Public Sub Deactivate()
            _client.Deactivate()
        End Sub

        Public Sub ReportProblem()
            _client.ReportProblem()
        End Sub

        Public Sub ShowAbout()
            _client.ShowAbout()
        End Sub

        Public Sub CheckForUpdates()
            _client.CheckForUpdates()
        End Sub

        ''' <summary>
        ''' Opens the help at topic, or at its start when topic is Nothing.
        ''' </summary>
        Public Sub ShowContextHelp(ByVal topic As String)
            _client.ShowHelp(topic)
        End Sub

    End Class

End Namespace
