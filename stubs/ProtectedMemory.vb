' Stand-in for Windows' DPAPI memory protection (System.Security.Cryptography.ProtectedMemory), which
' Mono does not support. Compiled into the projects on non-Windows only, where the VB compiler takes
' it in place of the framework's class. It encrypts the buffer in place, 16 bytes at a time, with a
' key derived from the scope and the logged-on user, so only the same user can undo it.
Imports System.Security.Cryptography

Namespace Global.System.Security.Cryptography
    Friend NotInheritable Class ProtectedMemory
        Private Sub New()
        End Sub

        Public Shared Sub Protect(userData() As Byte, scope As MemoryProtectionScope)
            Transform(userData, scope, True)
        End Sub

        Public Shared Sub Unprotect(encryptedData() As Byte, scope As MemoryProtectionScope)
            Transform(encryptedData, scope, False)
        End Sub

        Private Shared Sub Transform(data() As Byte, scope As MemoryProtectionScope, encrypt As Boolean)
            If data Is Nothing Then Throw New ArgumentNullException(NameOf(data))
            If data.Length Mod 16 <> 0 Then Throw New CryptographicException("The length of the data must be a multiple of 16 bytes.")
            Dim owner As String = scope.ToString() & "|" & Environment.UserDomainName & "\" & Environment.UserName
            Using aes As Aes = Aes.Create()
                aes.Mode = CipherMode.ECB
                aes.Padding = PaddingMode.None
                Using sha As SHA256 = SHA256.Create()
                    aes.Key = sha.ComputeHash(Text.Encoding.UTF8.GetBytes(owner))
                End Using
                Using t As ICryptoTransform = If(encrypt, aes.CreateEncryptor(), aes.CreateDecryptor())
                    t.TransformBlock(data, 0, data.Length, data, 0)
                End Using
            End Using
        End Sub
    End Class
End Namespace
