''' <summary>
''' Runs /test, which logs the VDIWarmUp account on over RDP, keeps the session for the RDPTimeout
''' and then logs it off. The checks are made on the admin log, on the printed output and on the
''' stub session keys. A second case starts with an account that cannot log on.
''' </summary>
Public Class RemoteDesktopTests

    <Fact>
    Public Sub TestLogsOnForTheTimeoutThenLogsTheSessionOff()
        Using machine As New Machine()
            machine.SetKey(Machine.Settings, "RDPTimeout", "60")
            Dim output As String = machine.Run("admin", "/test")
            Dim log As String = machine.Log("admin")
            Assert.Contains("Connecting State: 2", log)
            Assert.Contains("successfully logged on", log)
            Assert.Contains("Session state: 1.59", log)
            ' The count is taken from the printed output (standard output and error together), not
            ' from the log: exactly two snap actions are expected.
            Assert.Equal(2, output.Split({"Remote action: RemoteSessionActionSnap"}, StringSplitOptions.None).Length - 1)
            Assert.Contains("RDP Timeout exceeded: 60", log)
            Assert.Contains("Successfully logged off " & Environment.MachineName & "\VDIWarmUp", log)
            ' GetDirectories throws if the sessions folder is absent, so the folder must exist and
            ' hold no session keys after the logoff.
            Assert.Empty(IO.Directory.GetDirectories(IO.Path.Combine(machine.Folder, "registry/LocalMachine/software/stubs/sessions")))
        End Using
    End Sub

    <Fact>
    Public Sub ARefusedLogonClosesTheWindowWithoutALogoff()
        Using machine As New Machine()
            ' An existing account in neither Administrators nor Remote Desktop Users.
            machine.SetKey(Machine.Account, "Password", "old", "UserFlags", &H201)
            machine.Run("admin", "/test")
            Dim log As String = machine.Log("admin")
            Assert.Contains("VDIWarmUp exists", log)
            Assert.Contains("logon Error", log)
            Assert.DoesNotContain("successfully logged on", log)
            Assert.DoesNotContain("Attempting WTS logoff", log)
            Assert.Contains("VDIWarmUp processing complete", log)
        End Using
    End Sub

End Class
