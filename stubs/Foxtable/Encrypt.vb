' Stand-in for the host program's EncryptFunction module: MD5 text digests, the CRC-32 of a file and
' a symmetric file cipher keyed by a key string.
Imports System.Security.Cryptography
Imports System.Text
Imports ICSharpCode.SharpZipLib.Checksum

Namespace Foxtable

    Public Module EncryptFunction

        ''' <summary>The hex MD5 digest of the text's UTF-8 bytes.</summary>
        Public Function MD5Encrypt(text As String) As String
            Using md5 = Security.Cryptography.MD5.Create()
                Return String.Concat(md5.ComputeHash(Encoding.UTF8.GetBytes(If(text, ""))).Select(Function(b) b.ToString("x2")))
            End Using
        End Function

        ''' <summary>The CRC-32 of the file's bytes, as text.</summary>
        Public Function CRCCheckFile(file As String) As String
            Dim crc As New Crc32()
            crc.Update(IO.File.ReadAllBytes(Host.LocalPath(file)))
            Return crc.Value.ToString()
        End Function

        ''' <summary>Writes src encrypted with the key to dst: the IV, the AES cipher text under a key
        ''' derived from the key string, then an HMAC of both keyed by the key string.</summary>
        Public Sub EncryptFile(src As String, dst As String, key As String)
            Dim plain = IO.File.ReadAllBytes(Host.LocalPath(src))
            Using aes = Cipher(key), encryptor = aes.CreateEncryptor()
                Dim body = aes.IV.Concat(encryptor.TransformFinalBlock(plain, 0, plain.Length)).ToArray()
                IO.File.WriteAllBytes(Host.LocalPath(dst), body.Concat(Mac(key, body)).ToArray())
            End Using
        End Sub

        ''' <summary>Writes src, made by EncryptFile, decrypted to dst; with another key it throws and writes nothing.</summary>
        Public Sub DecryptFile(src As String, dst As String, key As String)
            Dim data = IO.File.ReadAllBytes(Host.LocalPath(src))
            Dim body = data.Take(Math.Max(data.Length - 32, 0)).ToArray()
            If body.Length < 32 OrElse Not Mac(key, body).SequenceEqual(data.Skip(body.Length)) Then
                Throw New CryptographicException("The file was not encrypted with this key.")
            End If
            Using aes = Cipher(key), decryptor = aes.CreateDecryptor(aes.Key, body.Take(16).ToArray())
                IO.File.WriteAllBytes(Host.LocalPath(dst), decryptor.TransformFinalBlock(body, 16, body.Length - 16))
            End Using
        End Sub

        Private Function Cipher(key As String) As Aes
            Dim aes = Security.Cryptography.Aes.Create()
            Using sha = SHA256.Create()
                aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(key))
            End Using
            Return aes
        End Function

        Private Function Mac(key As String, data As Byte()) As Byte()
            Using hmac As New HMACSHA256(Encoding.UTF8.GetBytes(key))
                Return hmac.ComputeHash(data)
            End Using
        End Function

    End Module

End Namespace
