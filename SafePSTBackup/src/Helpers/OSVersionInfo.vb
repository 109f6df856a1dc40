Namespace Global.JaldaRel.Helpers

    ''' <summary>
    ''' The operating system and the process, for the log. Name and Edition come from the Windows
    ''' registry where it has them.
    ''' </summary>
    Public NotInheritable Class OSVersionInfo

        ''' <summary>
        ''' Both Name and Edition read their values under this key in HKEY_LOCAL_MACHINE.
        ''' </summary>
        Private Const WindowsKey As String = "SOFTWARE\Microsoft\Windows NT\CurrentVersion"

        Public Shared ReadOnly Property Name() As String
            Get
                ' The platform name, such as Win32NT, is the default; ReadRegistryValue replaces
                ' it only when ProductName exists and can be read.
                Dim value As Object = Environment.OSVersion.Platform.ToString()
                RegistryHelper.ReadRegistryValue(RegistryHelper.RegistryHives.LocalMachine, WindowsKey, "ProductName", value)
                Return CStr(value)
            End Get
        End Property

        Public Shared ReadOnly Property Edition() As String
            Get
                ' The default is an empty string, so a missing or unreadable EditionID gives an
                ' empty Edition rather than Nothing.
                Dim value As Object = String.Empty
                RegistryHelper.ReadRegistryValue(RegistryHelper.RegistryHives.LocalMachine, WindowsKey, "EditionID", value)
                Return CStr(value)
            End Get
        End Property

        Public Shared ReadOnly Property ServicePack() As String
            Get
                Return Environment.OSVersion.ServicePack
            End Get
        End Property

        Public Shared ReadOnly Property VersionString() As String
            Get
                ' Version.ToString gives dotted numbers, such as major.minor.build.revision when
                ' all four parts are set.
                Return Environment.OSVersion.Version.ToString()
            End Get
        End Property

        ''' <summary>
        ''' This is the width of the operating system and ProgramBits is the width of the process,
        ''' so a 32-bit program on 64-bit Windows gives 64-bit here and 32-bit there.
        ''' </summary>
        Public Shared ReadOnly Property OSBits() As String
            Get
                Return If(Environment.Is64BitOperatingSystem, "64-bit", "32-bit")
            End Get
        End Property

        Public Shared ReadOnly Property ProgramBits() As String
            Get
                Return If(Environment.Is64BitProcess, "64-bit", "32-bit")
            End Get
        End Property

    End Class

End Namespace
