' Stand-in for the BoxedApp SDK, a commercial native library that creates virtual files: a file
' name that exists only inside this process and whose reads are served by an IStream. The native
' SDK cannot be had here, so this stand-in keeps only the members OpenPaidVideo (MainWindow.Player)
' calls, with the Win32 values of the enum members it passes.
'
' What it does instead of a virtual file: BoxedAppSDK_CreateVirtualFileBasedOnIStream copies the
' whole content of the stream into a real file of the given name in the application's base folder
' (AppDomain.CurrentDomain.BaseDirectory), overwriting one of that name. The player is given the
' same name as a relative Uri, which WPF's MediaElement resolves against that folder, so it plays
' the copy. The copy holds the decrypted content and stays on disk; no OS handle is kept, so the
' returned handle is IntPtr.Zero (a SafeFileHandle built on it releases nothing).
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

Namespace Global.BoxedAppSDK

    Public Class NativeMethods

        Public Enum EFileAccess As UInteger
            GenericWrite = &H40000000UI
        End Enum

        Public Enum EFileShare As UInteger
            Read = 1
        End Enum

        Public Enum ECreationDisposition As UInteger
            [New] = 1
        End Enum

        Public Enum EFileAttributes As UInteger
            Normal = &H80
        End Enum

        ' The licence text is only passed through; the stand-in checks nothing.
        Public Shared Sub BoxedAppSDK_SetContext(licenseKey As String)
        End Sub

        Public Shared Function BoxedAppSDK_Init() As Boolean
            Return True
        End Function

        Public Shared Function BoxedAppSDK_CreateVirtualFileBasedOnIStream(fileName As String, access As EFileAccess, share As EFileShare, securityAttributes As IntPtr, creationDisposition As ECreationDisposition, flagsAndAttributes As EFileAttributes, templateFile As IntPtr, stream As IStream) As IntPtr
            Dim stat As ComTypes.STATSTG = Nothing
            stream.Stat(stat, 1)
            stream.Seek(0, 0, IntPtr.Zero)
            Dim readCount As IntPtr = Marshal.AllocHGlobal(4)
            Try
                Using target As New FileStream(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, fileName), FileMode.Create, FileAccess.Write)
                    Dim buffer As Byte() = New Byte(1024 * 1024 - 1) {}
                    Dim left As Long = stat.cbSize
                    While left > 0
                        stream.Read(buffer, CInt(Math.Min(buffer.Length, left)), readCount)
                        Dim count As Integer = Marshal.ReadInt32(readCount)
                        If count = 0 Then Exit While
                        target.Write(buffer, 0, count)
                        left -= count
                    End While
                End Using
            Finally
                Marshal.FreeHGlobal(readCount)
            End Try
            Return IntPtr.Zero
        End Function

    End Class

End Namespace
