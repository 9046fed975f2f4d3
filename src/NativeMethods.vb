Imports System.Runtime.InteropServices

''' <summary>
''' Windows API calls of the app: desktop composition (dwmapi) and capture protection (user32).
''' </summary>
Public NotInheritable Class NativeMethods
    Friend Const WDA_NONE As UInteger = 0
    Friend Const WDA_MONITOR As UInteger = 1

    <DllImport("dwmapi.dll")>
    Public Shared Function DwmEnableComposition(<MarshalAs(UnmanagedType.Bool)> fEnable As Boolean) As Integer
    End Function

    <DllImport("dwmapi.dll", EntryPoint:="DwmIsCompositionEnabled")>
    Private Shared Function DwmIsCompositionEnabledNative(<MarshalAs(UnmanagedType.Bool)> ByRef pfEnabled As Boolean) As Integer
    End Function

    ''' <summary>Whether desktop composition is on; pfEnabled receives the same value.</summary>
    Public Shared Function DwmIsCompositionEnabled(ByRef pfEnabled As Boolean) As Boolean
        Return DwmIsCompositionEnabledNative(pfEnabled) = 0 AndAlso pfEnabled
    End Function

    ''' <summary>WDA_MONITOR keeps the window's content out of screen captures; WDA_NONE lifts it.</summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Friend Shared Function SetWindowDisplayAffinity(hWnd As IntPtr, dwAffinity As UInteger) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function
End Class
