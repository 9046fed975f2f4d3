Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Security.Cryptography
Imports System.Text
Imports renroRio
Imports Xunit

Public Class VirtualFileStreamTests

    Private Shared ReadOnly IV As Byte() = myClasses.CreateIV("0123456789abcdef")
    Private Shared ReadOnly Key As Byte() = myClasses.CreateKey("0123456789abcdef0123456789abcdef")

    ''' <summary>
    ''' Writes a protected file in the layout VirtualFileStream reads: the AES-CBC (PKCS7)
    ''' ciphertext of content, then a ChunkSize ASCII trailer.
    ''' </summary>
    Private Shared Function WriteProtectedFile(content As Byte()) As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "vfs" & Guid.NewGuid().ToString("N") & ".zaldenix7")
        Dim cipher As Byte()
        Using aes As Aes = Aes.Create()
            aes.Mode = CipherMode.CBC
            aes.Padding = PaddingMode.PKCS7
            Using encryptor = aes.CreateEncryptor(Key, IV)
                cipher = encryptor.TransformFinalBlock(content, 0, content.Length)
            End Using
        End Using
        Dim trailer As Byte() = Encoding.ASCII.GetBytes("zaldenix_item_ID:7;zaldenix_product:p1;".PadRight(myClasses.ChunkSize))
        Using fs As New FileStream(path, FileMode.Create)
            fs.Write(cipher, 0, cipher.Length)
            fs.Write(trailer, 0, trailer.Length)
        End Using
        Return path
    End Function

    Private Shared Function ReadAt(stream As IStream, offset As Long, origin As Integer, count As Integer) As Byte()
        Dim counter As IntPtr = Marshal.AllocHGlobal(8)
        Try
            stream.Seek(offset, origin, IntPtr.Zero)
            Dim buffer As Byte() = New Byte(count - 1) {}
            stream.Read(buffer, count, counter)
            Dim got As Integer = Marshal.ReadInt32(counter)
            Array.Resize(buffer, got)
            Return buffer
        Finally
            Marshal.FreeHGlobal(counter)
        End Try
    End Function

    <Fact>
    Public Sub Serves_decrypted_content_by_Seek_and_Read()
        Dim content As Byte() = Enumerable.Range(0, 100).Select(Function(i) CByte(i * 7 Mod 256)).ToArray()
        Dim path = WriteProtectedFile(content)
        Dim stream As IStream = New VirtualFileStream(path, IV, Key)

        Dim stat As ComTypes.STATSTG = Nothing
        stream.Stat(stat, 1)
        Assert.Equal(100L, stat.cbSize)
        ' 10..39 crosses the block boundaries at 16 and 32.
        Assert.Equal(content.Skip(10).Take(30).ToArray(), ReadAt(stream, 10, 0, 30))
        ' From the end: only the 5 bytes left are served, without the padding.
        Assert.Equal(content.Skip(95).ToArray(), ReadAt(stream, -5, 2, 20))
        Assert.Equal(content, ReadAt(stream, 0, 0, 200))
        File.Delete(path)
    End Sub

    <Fact>
    Public Sub Wrong_key_or_short_file_throws_so_nothing_plays()
        Dim path = WriteProtectedFile(Encoding.ASCII.GetBytes("protected video bytes"))
        Dim wrongKey As Byte() = myClasses.CreateKey("fedcba9876543210fedcba9876543210")
        Assert.ThrowsAny(Of CryptographicException)(Function() New VirtualFileStream(path, IV, wrongKey))

        Dim shortPath = IO.Path.Combine(IO.Path.GetTempPath(), "vfs" & Guid.NewGuid().ToString("N") & ".zaldenix7")
        File.WriteAllBytes(shortPath, New Byte(myClasses.ChunkSize + 5 - 1) {})
        Assert.Throws(Of InvalidDataException)(Function() New VirtualFileStream(shortPath, IV, Key))
        File.Delete(path)
        File.Delete(shortPath)
    End Sub
End Class
