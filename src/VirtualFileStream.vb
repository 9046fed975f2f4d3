Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Security.Cryptography

''' <summary>
''' A read-only COM IStream over the decrypted content of a protected file (.zaldenix7 video,
''' .sjsf document). Layout it reads: the content encrypted with AES-256-CBC and PKCS7 padding
''' under the IV and key of myClasses.CreateIV/CreateKey, followed by the ChunkSize bytes of the
''' ASCII trailer (key:value;... pairs). The stream serves the content before the trailer with its
''' padding removed. CBC decrypts any block from its ciphertext and the ciphertext block before it
''' (the IV for block 0), so each Read decrypts only the blocks it covers.
''' The constructor throws when the file is too short to hold one block and the trailer, or when
''' the last block's padding is invalid (a wrong key); OpenPaidVideo's Catch then plays nothing.
''' </summary>
Public Class VirtualFileStream
    Implements IStream

    Private Const BlockSize As Integer = 16
    Private ReadOnly fileName As String
    Private ReadOnly IV As Byte()
    Private ReadOnly Key As Byte()
    Private ReadOnly cipherLength As Long
    Private ReadOnly contentLength As Long
    Private position As Long

    Public Sub New(fileName As String, IV As Byte(), Key As Byte())
        Me.fileName = fileName
        Me.IV = IV
        Me.Key = Key
        cipherLength = New FileInfo(fileName).Length - myClasses.ChunkSize
        If cipherLength < BlockSize OrElse cipherLength Mod BlockSize <> 0 Then
            Throw New InvalidDataException("The file is too short or not a protected file: " & fileName)
        End If
        ' The last block carries the padding; removing it gives the content length.
        Dim lastBlock As Long = cipherLength \ BlockSize - 1
        contentLength = lastBlock * BlockSize + DecryptBlocks(lastBlock, 1, PaddingMode.PKCS7).Length
    End Sub

    ''' <summary>
    ''' Decrypts count blocks starting at block first; the IV of block first is the ciphertext
    ''' block before it.
    ''' </summary>
    Private Function DecryptBlocks(first As Long, count As Long, padding As PaddingMode) As Byte()
        Dim blockIV As Byte() = IV
        Dim cipher As Byte() = New Byte(CInt(count * BlockSize) - 1) {}
        Using source As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
            If first > 0 Then
                blockIV = New Byte(BlockSize - 1) {}
                source.Seek((first - 1) * BlockSize, SeekOrigin.Begin)
                ReadFully(source, blockIV)
            End If
            ReadFully(source, cipher)
        End Using
        Using cipherAes As Aes = Aes.Create()
            cipherAes.Mode = CipherMode.CBC
            cipherAes.Padding = padding
            Using decryptor = cipherAes.CreateDecryptor(Key, blockIV)
                Return decryptor.TransformFinalBlock(cipher, 0, cipher.Length)
            End Using
        End Using
    End Function

    Private Shared Sub ReadFully(source As Stream, buffer As Byte())
        Dim done As Integer = 0
        While done < buffer.Length
            Dim n As Integer = source.Read(buffer, done, buffer.Length - done)
            If n = 0 Then Throw New EndOfStreamException()
            done += n
        End While
    End Sub

    Public Sub Read(pv() As Byte, cb As Integer, pcbRead As IntPtr) Implements IStream.Read
        Dim count As Integer = CInt(Math.Max(0, Math.Min(cb, contentLength - position)))
        If count > 0 Then
            Dim first As Long = position \ BlockSize
            Dim last As Long = (position + count - 1) \ BlockSize
            Dim plain As Byte() = DecryptBlocks(first, last - first + 1, PaddingMode.None)
            Buffer.BlockCopy(plain, CInt(position - first * BlockSize), pv, 0, count)
            position += count
        End If
        If pcbRead <> IntPtr.Zero Then Marshal.WriteInt32(pcbRead, count)
    End Sub

    ''' <summary>
    ''' dwOrigin is STREAM_SEEK_SET (0), STREAM_SEEK_CUR (1) or STREAM_SEEK_END (2), counted on the
    ''' decrypted content. Seeking past the end is allowed; Read there returns 0 bytes.
    ''' </summary>
    Public Sub Seek(dlibMove As Long, dwOrigin As Integer, plibNewPosition As IntPtr) Implements IStream.Seek
        Dim origin As Long = If(dwOrigin = 1, position, If(dwOrigin = 2, contentLength, 0))
        If origin + dlibMove < 0 Then Throw New IOException("Seek before the start of the stream.")
        position = origin + dlibMove
        If plibNewPosition <> IntPtr.Zero Then Marshal.WriteInt64(plibNewPosition, position)
    End Sub

    Public Sub Stat(ByRef pstatstg As ComTypes.STATSTG, grfStatFlag As Integer) Implements IStream.Stat
        pstatstg = New ComTypes.STATSTG With {
            .type = 2,
            .cbSize = contentLength,
            .grfMode = 0
        }
        ' STATFLAG_NONAME (1) asks for no name.
        If (grfStatFlag And 1) = 0 Then pstatstg.pwcsName = Path.GetFileName(fileName)
    End Sub

    ' The stream is read-only: nothing can be written or resized, and nothing is pending.
    Public Sub Write(pv() As Byte, cb As Integer, pcbWritten As IntPtr) Implements IStream.Write
        Throw New NotSupportedException()
    End Sub

    Public Sub SetSize(libNewSize As Long) Implements IStream.SetSize
        Throw New NotSupportedException()
    End Sub

    Public Sub CopyTo(pstm As IStream, cb As Long, pcbRead As IntPtr, pcbWritten As IntPtr) Implements IStream.CopyTo
        Throw New NotSupportedException()
    End Sub

    Public Sub Clone(ByRef ppstm As IStream) Implements IStream.Clone
        Throw New NotSupportedException()
    End Sub

    Public Sub Commit(grfCommitFlags As Integer) Implements IStream.Commit
    End Sub

    Public Sub Revert() Implements IStream.Revert
    End Sub

    Public Sub LockRegion(libOffset As Long, cb As Long, dwLockType As Integer) Implements IStream.LockRegion
    End Sub

    Public Sub UnlockRegion(libOffset As Long, cb As Long, dwLockType As Integer) Implements IStream.UnlockRegion
    End Sub
End Class
