Imports System.Runtime.InteropServices

Namespace Global.EnumerateRDUsers

    ''' <summary>
    ''' The Remote Desktop Services calls (wtsapi32) that ListUsers makes. Only the Windows build
    ''' compiles this file.
    ''' </summary>
    Public Class NativeMethods

        ''' <summary>
        ''' Laid out field by field like the native WTS_SESSION_INFO (session id, window station
        ''' name pointer, connection state), because ListUsers walks the enumerated array in steps
        ''' of Marshal.SizeOf of this structure; reordering or retyping a field shifts every entry
        ''' after the first.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Public Structure WTS_SESSION_INFO
            Public SessionID As Integer
            Public pWinStationName As IntPtr
            Public State As Integer
        End Structure

        ''' <summary>
        ''' Only the two classes that ListUsers queries are declared, and their numbers must equal
        ''' the native WTS_INFO_CLASS values, since the enum is passed through as an integer.
        ''' </summary>
        Public Enum WTS_INFO_CLASS
            WTSUserName = 5
            WTSDomainName = 7
        End Enum

        <DllImport("wtsapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
        Public Shared Function WTSOpenServer(ByVal pServerName As String) As IntPtr
        End Function

        <DllImport("wtsapi32.dll")>
        Public Shared Sub WTSCloseServer(ByVal hServer As IntPtr)
        End Sub

        ''' <summary>
        ''' Version must be 1 and Reserved 0; a non-zero return means ppSessionInfo holds pCount
        ''' structures that the caller frees with WTSFreeMemory.
        ''' </summary>
        <DllImport("wtsapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
        Public Shared Function WTSEnumerateSessions(ByVal hServer As IntPtr, ByVal Reserved As Integer, ByVal Version As Integer, ByRef ppSessionInfo As IntPtr, ByRef pCount As Integer) As Integer
        End Function

        <DllImport("wtsapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
        Public Shared Function WTSQuerySessionInformation(ByVal hServer As IntPtr, ByVal sessionId As Integer, ByVal wtsInfoClass As WTS_INFO_CLASS, ByRef ppBuffer As IntPtr, ByRef pBytesReturned As Integer) As Boolean
        End Function

        <DllImport("wtsapi32.dll", SetLastError:=True)>
        Public Shared Function WTSLogoffSession(ByVal hServer As IntPtr, ByVal SessionId As Integer, ByVal bWait As Boolean) As Integer
        End Function

        <DllImport("wtsapi32.dll")>
        Public Shared Sub WTSFreeMemory(ByVal pMemory As IntPtr)
        End Sub

    End Class

End Namespace
