' Stand-in state: the stand-ins keep the machine they pretend to be in the registry under
' HKEY_LOCAL_MACHINE, so that every process of the program sees the same machine. Each write closes
' its key before it returns.
Imports Microsoft.Win32

Namespace Stubs

    Friend Module Store

        Public Const AccountsKey As String = "SOFTWARE\Stubs\Accounts\"
        Public Const GroupsKey As String = "SOFTWARE\Stubs\Groups\"
        Public Const TasksKey As String = "SOFTWARE\Stubs\Tasks\"
        Public Const SessionsKey As String = "SOFTWARE\Stubs\Sessions\"
        Public Const ServicesKey As String = "SYSTEM\CurrentControlSet\Services\"

        ''' <summary>The key's values by name, or Nothing when the key does not exist.</summary>
        Public Function Read(ByVal path As String) As Dictionary(Of String, Object)
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(path)
                If key Is Nothing Then Return Nothing
                Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For Each name As String In key.GetValueNames()
                    values(name) = key.GetValue(name)
                Next
                Return values
            End Using
        End Function

        ''' <summary>Creates the key when needed and sets the given values, leaving the others.</summary>
        Public Sub Write(ByVal path As String, ByVal values As IDictionary(Of String, Object))
            Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(path)
                For Each pair In values
                    key.SetValue(pair.Key, pair.Value)
                Next
            End Using
        End Sub

        Public Sub Remove(ByVal path As String)
            Registry.LocalMachine.DeleteSubKeyTree(path, False)
        End Sub

        Public Sub RemoveValue(ByVal path As String, ByVal name As String)
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(path, True)
                If key IsNot Nothing Then key.DeleteValue(name, False)
            End Using
        End Sub

        ''' <summary>The names of the key's subkeys; none when the key does not exist.</summary>
        Public Function SubKeys(ByVal path As String) As String()
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(path)
                If key Is Nothing Then Return New String() {}
                Return key.GetSubKeyNames()
            End Using
        End Function

        ''' <summary>True for this machine's name, localhost or a loopback address.</summary>
        Public Function IsThisMachine(ByVal host As String) As Boolean
            Dim address As Net.IPAddress = Nothing
            Return String.Equals(host, Environment.MachineName, StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(host, "localhost", StringComparison.OrdinalIgnoreCase) OrElse
                (Net.IPAddress.TryParse(host, address) AndAlso Net.IPAddress.IsLoopback(address))
        End Function

    End Module

End Namespace
