Imports System.Security.Cryptography
Imports System.Text

Namespace Global.JaldaRel.Helpers

    Public NotInheritable Class FTEncryption

        ''' <summary>
        ''' Encrypts the activation code for the current Windows user (Base64 text).
        ''' </summary>
        Public Shared Function EncryptActCode(ByVal code As String) As String
            Return Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(code), Nothing, DataProtectionScope.CurrentUser))
        End Function

    End Class

End Namespace
