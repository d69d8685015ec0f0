Imports System.Runtime.InteropServices
Imports EnumerateRDUsers.NativeMethods

Namespace Global.EnumerateRDUsers

    Public Class Program

        ''' <summary>
        ''' Logs off the Remote Desktop session of domain\user on the server. Returns the logoff
        ''' call's result, non-zero when the session was logged off, and 0 when no session matches.
        ''' </summary>
        Public Shared Function ListUsers(ByVal server As String, ByVal domain As String, ByVal user As String) As Integer
            Dim result As Integer = 0
            ' The handle is closed in the Finally block, so it is released even when a query or
            ' the logoff throws.
            Dim serverHandle As IntPtr = WTSOpenServer(server)
            Try
                Dim sessionInfo As IntPtr = IntPtr.Zero
                Dim count As Integer = 0
                If WTSEnumerateSessions(serverHandle, 0, 1, sessionInfo, count) <> 0 Then
                    Dim size As Integer = Marshal.SizeOf(GetType(WTS_SESSION_INFO))
                    For i As Integer = 0 To count - 1
                        ' Entries sit back to back, so entry i starts i times the structure size
                        ' past the base; with a 64-bit layout of 24 bytes, entry 2 starts 48 bytes
                        ' in.
                        Dim info As WTS_SESSION_INFO = CType(Marshal.PtrToStructure(New IntPtr(sessionInfo.ToInt64() + i * size), GetType(WTS_SESSION_INFO)), WTS_SESSION_INFO)
                        ' AndAlso queries the domain only after the user name matches, both
                        ' compare ignoring case, and only the first matching session is logged
                        ' off.
                        If String.Equals(QuerySession(serverHandle, info.SessionID, WTS_INFO_CLASS.WTSUserName), user, StringComparison.OrdinalIgnoreCase) AndAlso
                           String.Equals(QuerySession(serverHandle, info.SessionID, WTS_INFO_CLASS.WTSDomainName), domain, StringComparison.OrdinalIgnoreCase) Then
                            result = WTSLogoffSession(serverHandle, info.SessionID, True)
                            Exit For
                        End If
                    Next
                    ' Freed only after a successful enumeration, since only then does sessionInfo
                    ' point at memory the API allocated.
                    WTSFreeMemory(sessionInfo)
                End If
            Finally
                WTSCloseServer(serverHandle)
            End Try
            Return result
        End Function

        Private Shared Function QuerySession(ByVal serverHandle As IntPtr, ByVal sessionId As Integer, ByVal infoClass As WTS_INFO_CLASS) As String
            Dim buffer As IntPtr = IntPtr.Zero
            Dim bytes As Integer = 0
            If Not WTSQuerySessionInformation(serverHandle, sessionId, infoClass, buffer, bytes) Then Return Nothing
            ' The UTF-16 text is copied into a managed string before the buffer is freed, because
            ' reading it afterwards would touch released memory.
            Dim text As String = Marshal.PtrToStringUni(buffer)
            WTSFreeMemory(buffer)
            Return text
        End Function

    End Class

End Namespace
