' Stand-in for the host program's EncryptFunction module: MD5 text digests, the CRC-32 of a file and
' a symmetric file cipher keyed by a key string.
Imports System.IO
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

        ''' <summary>Writes src encrypted with the key to dst: AES, a key derived from the key string, the IV first.</summary>
        Public Sub EncryptFile(src As String, dst As String, key As String)
            Using aes = Cipher(key)
                aes.GenerateIV()
                Using output = IO.File.Create(Host.LocalPath(dst))
                    output.Write(aes.IV, 0, aes.IV.Length)
                    Using crypto As New CryptoStream(output, aes.CreateEncryptor(), CryptoStreamMode.Write)
                        crypto.Write(IO.File.ReadAllBytes(Host.LocalPath(src)), 0, CInt(New FileInfo(Host.LocalPath(src)).Length))
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>Writes src, encrypted by EncryptFile with the same key, decrypted to dst; another key fails.</summary>
        Public Sub DecryptFile(src As String, dst As String, key As String)
            Dim data = IO.File.ReadAllBytes(Host.LocalPath(src))
            Using aes = Cipher(key)
                aes.IV = data.Take(16).ToArray()
                Using plain As New MemoryStream()
                    Using crypto As New CryptoStream(plain, aes.CreateDecryptor(), CryptoStreamMode.Write)
                        crypto.Write(data, 16, data.Length - 16)
                    End Using
                    IO.File.WriteAllBytes(Host.LocalPath(dst), plain.ToArray())
                End Using
            End Using
        End Sub

        Private Function Cipher(key As String) As Aes
            Dim aes = Security.Cryptography.Aes.Create()
            Using sha = SHA256.Create()
                aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(key))
            End Using
            Return aes
        End Function

    End Module

End Namespace
