' Platform invoke declarations for Win32 calls. From user32 they cover sending a window message
' and releasing mouse capture. From wininet they cover querying the internet connection state.
' From kernel32 they cover loading a library, looking up an exported function and freeing the
' library.
Imports System.Runtime.InteropServices

Public Class NativeMethods
    <DllImport("user32.dll", CharSet:=CharSet.Auto)> _
    Public Shared Function SendMessage(hWnd As IntPtr,
           ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll")> _
    Public Shared Function ReleaseCapture() As Boolean
    End Function

    <DllImport("wininet.dll")> _
    Public Shared Function InternetGetConnectedState(ByRef Description As Integer, ByVal ReservedValue As Integer) As Boolean
    End Function

    ' Set LastError value so we can find out what went wrong in case
    ' of a failed API call
    <DllImport("kernel32.dll", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Shared Function GetProcAddress(ByVal hModule As IntPtr, ByVal lpProcName As String) As IntPtr
    End Function

    ''' <summary>
    ''' FreeLibrary releases a module handle obtained from LoadLibraryW, which is also the handle
    ''' passed to GetProcAddress.
    ''' </summary>
    <DllImportAttribute("kernel32.dll", SetLastError:=True)> _
    Public Shared Function FreeLibrary(ByVal hModule As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The W entry point takes a UTF-16 path, which matches CharSet.Unicode.
    ''' </summary>
    <DllImportAttribute("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function LoadLibraryW(ByVal lpFileName As String) As IntPtr
    End Function


End Class
