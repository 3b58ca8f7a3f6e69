Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace SelteRen
''' <summary>
''' Cryptography helpers of the licence: the text cipher of the offline licence and this computer's identifier.
''' </summary>
Public NotInheritable Class Selteren_WebAndCryptography

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns an identifier that stays the same for one computer: a SHA-256 hash of the machine name
    ''' and of the operating system's machine identifier (MachineGuid on Windows, /etc/machine-id on Linux).
    ''' </summary>
    Public Shared Function GetComputerUniqueID() As String
        Dim Source As String = Environment.MachineName.ToUpperInvariant() & "|" & ReadMachineId()
        Using Hasher As SHA256 = SHA256.Create()
            Dim Hash As Byte() = Hasher.ComputeHash(Encoding.UTF8.GetBytes(Source))
            Return BitConverter.ToString(Hash, 0, 16).Replace("-", "")
        End Using
    End Function

    Private Shared Function ReadMachineId() As String
        Try
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                Return CStr(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Cryptography", "MachineGuid", ""))
            End If
            For Each IdFile As String In {"/etc/machine-id", "/var/lib/dbus/machine-id"}
                If File.Exists(IdFile) Then Return File.ReadAllText(IdFile).Trim()
            Next
        Catch ex As Exception
            ' No readable identifier: the machine name alone is used.
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' TripleDES text cipher whose key comes from a SHA-256 hash of a pass phrase. The cipher text is base64
    ''' of a random IV, then the encrypted UTF-8 text followed by its HMAC-SHA256, so a damaged text is refused.
    ''' </summary>
    Public Class TripleEncryption
        Private ReadOnly _Key As Byte()

        Public Sub New(key As String)
            Using Hasher As SHA256 = SHA256.Create()
                _Key = Hasher.ComputeHash(Encoding.UTF8.GetBytes(If(key, ""))).Take(24).ToArray()
            End Using
        End Sub

        ''' <summary>Encrypts a text into base64 cipher text.</summary>
        Public Function EncryptData(plaintext As String) As String
            Dim Plain As Byte() = Encoding.UTF8.GetBytes(If(plaintext, ""))
            Using Des As TripleDES = TripleDES.Create()
                Des.Key = _Key
                Des.GenerateIV()
                Dim Payload As Byte() = Plain.Concat(Digest(Plain)).ToArray()
                Using Encryptor As ICryptoTransform = Des.CreateEncryptor()
                    Dim Cipher As Byte() = Encryptor.TransformFinalBlock(Payload, 0, Payload.Length)
                    Return Convert.ToBase64String(Des.IV.Concat(Cipher).ToArray())
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Decrypts a text made by EncryptData with the same key.
        ''' </summary>
        ''' <exception cref="CryptographicException">The text is not base64, was made with another key or is damaged.</exception>
        Public Function DecryptData(encryptedtext As String) As String
            Dim Data As Byte()
            Try
                Data = Convert.FromBase64String(If(encryptedtext, "").Trim())
            Catch ex As FormatException
                Throw New CryptographicException("The encrypted text is not valid base64.", ex)
            End Try
            If Data.Length < 16 OrElse (Data.Length - 8) Mod 8 <> 0 Then Throw New CryptographicException("The encrypted text is too short or truncated.")

            Dim Payload As Byte()
            Using Des As TripleDES = TripleDES.Create()
                Des.Key = _Key
                Des.IV = Data.Take(8).ToArray()
                Using Decryptor As ICryptoTransform = Des.CreateDecryptor()
                    Payload = Decryptor.TransformFinalBlock(Data, 8, Data.Length - 8)
                End Using
            End Using

            ' The 32 last bytes are the HMAC of the text: a wrong key or a damaged text does not match it.
            If Payload.Length < 32 Then Throw New CryptographicException("The encrypted text is damaged.")
            Dim Plain As Byte() = Payload.Take(Payload.Length - 32).ToArray()
            If Not Digest(Plain).SequenceEqual(Payload.Skip(Payload.Length - 32)) Then Throw New CryptographicException("The encrypted text is damaged or was made with another key.")
            Return Encoding.UTF8.GetString(Plain)
        End Function

        Private Function Digest(data As Byte()) As Byte()
            Using Mac As New HMACSHA256(_Key)
                Return Mac.ComputeHash(data)
            End Using
        End Function
    End Class

End Class
End Namespace
