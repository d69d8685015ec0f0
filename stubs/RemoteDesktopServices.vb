' Stand-in for Remote Desktop Services (wtsapi32.dll): a managed replacement of the declarations
' that EnumerateRDUsers.Program.ListUsers calls. It serves this machine's sessions from the
' registry (Store), laid out in unmanaged memory as the API hands them back.
Imports System.Runtime.InteropServices
Imports Stubs

Namespace EnumerateRDUsers

    Public Class NativeMethods

        <StructLayout(LayoutKind.Sequential)>
        Public Structure WTS_SESSION_INFO
            Public SessionID As Integer
            Public pWinStationName As IntPtr
            Public State As Integer
        End Structure

        Public Enum WTS_INFO_CLASS
            WTSUserName = 5
            WTSDomainName = 7
        End Enum

        ' WTS_CONNECTSTATE_CLASS values.
        Private Const WTSActive As Integer = 0
        Private Const WTSDisconnected As Integer = 4

        ''' <summary>A handle for this machine; IntPtr.Zero for any other server.</summary>
        Public Shared Function WTSOpenServer(ByVal pServerName As String) As IntPtr
            Return If(IsThisMachine(pServerName), New IntPtr(1), IntPtr.Zero)
        End Function

        ''' <summary>
        ''' Does nothing, because the handle from WTSOpenServer is only a marker.
        ''' </summary>
        Public Shared Sub WTSCloseServer(ByVal hServer As IntPtr)
        End Sub

        Public Shared Function WTSEnumerateSessions(ByVal hServer As IntPtr, ByVal Reserved As Integer, ByVal Version As Integer, ByRef ppSessionInfo As IntPtr, ByRef pCount As Integer) As Integer
            If hServer = IntPtr.Zero Then Return 0
            Dim ids As String() = SubKeys(SessionsKey)
            Dim size As Integer = Marshal.SizeOf(GetType(WTS_SESSION_INFO))
            ppSessionInfo = Marshal.AllocHGlobal(Math.Max(1, ids.Length) * size)
            For i As Integer = 0 To ids.Length - 1
                ' pWinStationName stays IntPtr.Zero, unlike the real API, which points it at the
                ' session's station name. Reserved and Version are not checked.
                Dim info As New WTS_SESSION_INFO With {.SessionID = CInt(ids(i))}
                info.State = If(CStr(Read(SessionsKey & ids(i))("State")) = "Active", WTSActive, WTSDisconnected)
                Marshal.StructureToPtr(info, New IntPtr(ppSessionInfo.ToInt64() + i * size), False)
            Next
            pCount = ids.Length
            Return 1
        End Function

        Public Shared Function WTSQuerySessionInformation(ByVal hServer As IntPtr, ByVal sessionId As Integer, ByVal wtsInfoClass As WTS_INFO_CLASS, ByRef ppBuffer As IntPtr, ByRef pBytesReturned As Integer) As Boolean
            Dim session = Read(SessionsKey & sessionId)
            If hServer = IntPtr.Zero OrElse session Is Nothing Then Return False
            Dim text As String = CStr(session(If(wtsInfoClass = WTS_INFO_CLASS.WTSUserName, "UserName", "DomainName")))
            ppBuffer = Marshal.StringToHGlobalUni(text)
            pBytesReturned = (text.Length + 1) * 2
            Return True
        End Function

        ''' <summary>Removes the session; non-zero when it was there, 0 when not.</summary>
        Public Shared Function WTSLogoffSession(ByVal hServer As IntPtr, ByVal SessionId As Integer, ByVal bWait As Boolean) As Integer
            ' bWait is ignored: the session is removed at once and 1 is returned.
            If hServer = IntPtr.Zero OrElse Read(SessionsKey & SessionId) Is Nothing Then Return 0
            Remove(SessionsKey & SessionId)
            Return 1
        End Function

        Public Shared Sub WTSFreeMemory(ByVal pMemory As IntPtr)
            Marshal.FreeHGlobal(pMemory)
        End Sub

    End Class

End Namespace
