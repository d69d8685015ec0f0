''' <summary>
''' Checks how the program creates, updates and removes its VDIWarmUp account and its two scheduled
''' tasks, by running it as "admin" with /config or /delete on a fresh Machine and then reading that
''' user's log and the registry keys left under the stub account and task keys. Within a test each
''' run sees the keys the previous run left, so the second run of each test exercises the path for
''' things that already exist (or are already gone).
''' </summary>
Public Class AccountsAndTasksTests

    ''' <summary>
    ''' Each task's values sit in a subkey named after the task under this prefix, e.g. Tasks &amp;
    ''' "VDIWarmUp".
    ''' </summary>
    Private Const Tasks As String = "SOFTWARE\Stubs\Tasks\"

    <Fact>
    Public Sub ConfigCreatesTheAccountAndBothTasksThenRotatesAndReRegisters()
        Using machine As New Machine()
            machine.Run("admin", "/config")
            Dim log As String = machine.Log("admin")
            Assert.Contains("successfully added to Administrators", log)
            Assert.Contains("Successfully updated VDIWarmUpConfig Scheduled Task", log)
            Assert.Contains("Successfully updated VDIWarmUp Scheduled Task", log)
            ' The first /config stores the generated account password in the stub account key, and
            ' the test expects it to be 20 characters long.
            Dim first As String = machine.Value(Machine.Account, "Password")
            Assert.Equal(20, first.Length)
            Assert.Equal("/config", machine.Value(Tasks & "VDIWarmUpConfig", "Arguments"))
            Assert.Equal("SYSTEM", machine.Value(Tasks & "VDIWarmUpConfig", "UserId"))
            Assert.Equal("/launch", machine.Value(Tasks & "VDIWarmUp", "Arguments"))

            machine.Run("admin", "/config")
            log = machine.Log("admin")
            Assert.Contains("VDIWarmUp exists", log)
            ' Splitting on the phrase yields one more piece than there are occurrences, so two
            ' occurrences give three pieces and the count is 2: each of the two tasks is updated
            ' once.
            Assert.Equal(2, log.Split({"Update existing task"}, StringSplitOptions.None).Length - 1)
            Assert.DoesNotContain("Failed", log)
            Dim second As String = machine.Value(Machine.Account, "Password")
            ' Each /config run is expected to set a new password rather than reuse the first one,
            ' and to write that same new value into the VDIWarmUp task.
            Assert.NotEqual(first, second)
            Assert.Equal(second, machine.Value(Tasks & "VDIWarmUp", "Password"))
        End Using
    End Sub

    <Fact>
    Public Sub RunScriptOneSetsTheLoginScriptAndALaterZeroClearsIt()
        Using machine As New Machine()
            machine.SetKey(Machine.Settings, "RunScript", "1")
            machine.Run("admin", "/config")
            Assert.Equal("VDIWarmUp.cmd", machine.Value(Machine.Account, "LoginScript"))
            machine.SetKey(Machine.Settings, "RunScript", "0")
            machine.Run("admin", "/config")
            ' Value returns Nothing for a missing value, so comparing with "" requires LoginScript
            ' to still exist but be empty.
            Assert.Equal("", machine.Value(Machine.Account, "LoginScript"))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteRemovesBothTasksAndTheAccountThenFindsThemGone()
        Using machine As New Machine()
            machine.Run("admin", "/config")
            machine.Run("admin", "/delete")
            Dim log As String = machine.Log("admin")
            Assert.Contains("VDIWarmUpConfig scheduled task deleted", log)
            Assert.Contains("VDIWarmUp scheduled task deleted", log)
            Assert.Contains("VDIWarmUp deleted", log)
            Assert.False(machine.KeyExists(Machine.Account))
            Assert.False(machine.KeyExists(Tasks & "VDIWarmUp"))
            Assert.False(machine.KeyExists(Tasks & "VDIWarmUpConfig"))

            machine.Run("admin", "/delete")
            log = machine.Log("admin")
            Assert.Contains("VDIWarmUp does not exist", log)
            ' The first /delete logged "deleted", so this holds only if each run starts the admin
            ' log afresh.
            Assert.DoesNotContain("deleted", log)
            Assert.DoesNotContain("error", log)
        End Using
    End Sub

End Class
