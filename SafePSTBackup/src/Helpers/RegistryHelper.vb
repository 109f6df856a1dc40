Imports Microsoft.Win32

Namespace Global.JaldaRel.Helpers

    ''' <summary>
    ''' Reads and writes values under HKEY_CURRENT_USER or HKEY_LOCAL_MACHINE. The hive is passed as
    ''' a number: 1 for the current user, 0 for the local machine.
    ''' </summary>
    Public NotInheritable Class RegistryHelper

        Public Enum RegistryHives
            LocalMachine = 0
            CurrentUser = 1
        End Enum

        Private Shared Function OpenHive(ByVal hive As RegistryHives) As RegistryKey
            If hive = RegistryHives.LocalMachine Then Return Registry.LocalMachine
            Return Registry.CurrentUser
        End Function

        ''' <summary>
        ''' Returns True and sets value when the value exists. Otherwise value keeps what the caller
        ''' put in it.
        ''' </summary>
        Public Shared Function ReadRegistryValue(ByVal hive As RegistryHives, ByVal key As String, ByVal valueName As String, ByRef value As Object) As Boolean
            Try
                Using regKey As RegistryKey = OpenHive(hive).OpenSubKey(key)
                    If regKey Is Nothing Then Return False
                    Dim result As Object = regKey.GetValue(valueName)
                    If result Is Nothing Then Return False
                    value = result
                    Return True
                End Using
            Catch
                Return False
            End Try
        End Function

        Public Shared Function WriteRegistryValue(ByVal hive As RegistryHives, ByVal key As String, ByVal valueName As String, ByVal value As Object) As Boolean
            Try
                Using regKey As RegistryKey = OpenHive(hive).CreateSubKey(key)
                    regKey.SetValue(valueName, value)
                End Using
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Deletes the value valueName under key. A value or key that is not there counts as deleted.
        ''' </summary>
        Public Shared Function DeleteRegistryKey(ByVal hive As RegistryHives, ByVal key As String, ByVal valueName As String) As Boolean
            Try
                Using regKey As RegistryKey = OpenHive(hive).OpenSubKey(key, True)
                    If regKey IsNot Nothing Then regKey.DeleteValue(valueName, False)
                End Using
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' True when a value whose name starts with prefix exists under key.
        ''' </summary>
        Public Shared Function FindKeyStartsWith(ByVal hive As RegistryHives, ByVal key As String, ByVal prefix As String) As Boolean
            Try
                Using regKey As RegistryKey = OpenHive(hive).OpenSubKey(key)
                    Return regKey IsNot Nothing AndAlso regKey.GetValueNames().Any(Function(name) name.StartsWith(prefix, StringComparison.OrdinalIgnoreCase))
                End Using
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The major version of the registered Outlook (Outlook.Application.16 gives 16), or 0 when
        ''' none is registered. 9 is Outlook 2000.
        ''' </summary>
        Public Shared Function GetOutlookVesion() As Integer
            Try
                Using regKey As RegistryKey = Registry.ClassesRoot.OpenSubKey("Outlook.Application\CurVer")
                    If regKey Is Nothing Then Return 0
                    Return CInt(CStr(regKey.GetValue("")).Split("."c).Last())
                End Using
            Catch
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' True when Outlook is registered and is the default mail program (of the user, or else of
        ''' the machine).
        ''' </summary>
        Public Shared ReadOnly Property OutlookFound() As Boolean
            Get
                Dim mailClient As Object = Nothing
                If Not ReadRegistryValue(RegistryHives.CurrentUser, "Software\Clients\Mail", "", mailClient) Then
                    ReadRegistryValue(RegistryHives.LocalMachine, "Software\Clients\Mail", "", mailClient)
                End If
                Return GetOutlookVesion() > 0 AndAlso "Microsoft Outlook".Equals(mailClient)
            End Get
        End Property

    End Class

End Namespace
