''' <summary>
''' Checks the run that pauses the AVD and Citrix agents while the VDIWarmUp account logs on over
''' RDP. Each test marks both agent services as automatic (Start 2) and running, adds domain, Entra
''' join and settings keys as needed, and runs the program. The boot path is run /config as admin,
''' then /config as SYSTEM, which starts the VDIWarmUp task, whose run writes the log under the
''' VDIWarmUp user. Whichever way a run ends, the agents must be back at Start 2 and Running.
''' </summary>
Public Class AgentsTests

    Private Const Services As String = "SYSTEM\CurrentControlSet\Services\"
    ''' <summary>
    ''' The same ID goes into the JoinInfo value and becomes the TenantInfo subkey name, and the log
    ''' must repeat it.
    ''' </summary>
    Private Const Tenant As String = "0b1f4c2e-7d3a-4e59-9c61-2a8f5e7d9b40"

    Private Shared Sub InstallAgents(ByVal machine As Machine)
        For Each agent As String In {"RDAgentBootLoader", "BrokerAgent"}
            ' Start is passed as an Integer, so SetKey writes it with type "int", while Status is
            ' written as a string.
            machine.SetKey(Services & agent, "Start", 2, "Status", "Running")
        Next
    End Sub

    <Fact>
    Public Sub TheBootRunPausesTheAgentsLogsOnRestartsThemAndDeletesItself()
        Using machine As New Machine()
            InstallAgents(machine)
            ' This Domain value is the name the log must report as the Active Directory domain.
            machine.SetKey(Services & "Tcpip\Parameters", "Domain", "corp.example")
            machine.SetKey("SYSTEM\CurrentControlSet\Control\CloudDomainJoin\JoinInfo\4F2A9C", "TenantID", Tenant)
            ' With no names or values SetKey still creates the key's folder, holding an empty
            ' value list, which is enough for the key to exist.
            machine.SetKey("SYSTEM\CurrentControlSet\Control\CloudDomainJoin\TenantInfo\" & Tenant)
            machine.SetKey(Machine.Settings, "RDPTimeout", "60", "StartAVDAgent", "1", "StartCitrix", "1",
                           "WaitOnAD", "1", "WaitOnEntra", "1", "DeleteVDIWarmUp", "1")
            machine.Run("admin", "/config")
            ' The admin run registers the tasks; this second run, as SYSTEM, is the one expected
            ' to start the VDIWarmUp task.
            machine.Run("SYSTEM", "/config")
            Assert.Contains("Starting Task: VDIWarmUp", machine.Log("SYSTEM"))

            Dim log As String = machine.Log("VDIWarmUp")
            Assert.Contains("Running as: VDIWarmUp", log)
            Assert.Contains("RDAgentBootLoader Service: Stopped", log)
            Assert.Contains("Citrix Broker Service Service: Stopped", log)
            Assert.Contains("joined to the corp.example Active Directory Domain", log)
            Assert.Contains("Device is Entra Joined. TenantID: " & Tenant, log)
            Assert.Contains("RDP Timeout exceeded: 60", log)
            Assert.Contains("Successfully logged off", log)
            Assert.Contains("The RDAgentBootLoader Service is currently Running", log)
            Assert.Contains("The Citrix Broker Service is currently Running", log)
            Assert.Contains("VDIWarmUp deleted", log)
            For Each agent As String In {"RDAgentBootLoader", "BrokerAgent"}
                Assert.Equal("2", machine.Value(Services & agent, "Start"))
            Next
            ' With DeleteVDIWarmUp set to "1" the launch run removes the account and both task
            ' keys at the end.
            Assert.False(machine.KeyExists(Machine.Account))
            Assert.False(machine.KeyExists("SOFTWARE\Stubs\Tasks\VDIWarmUp"))
            Assert.False(machine.KeyExists("SOFTWARE\Stubs\Tasks\VDIWarmUpConfig"))
        End Using
    End Sub

    <Fact>
    Public Sub WaitOnADOnAWorkgroupMachineExitsAndStartsTheAgentsAgain()
        Using machine As New Machine()
            InstallAgents(machine)
            machine.SetKey(Machine.Settings, "StartAVDAgent", "1", "StartCitrix", "1", "WaitOnAD", "1")
            machine.Run("admin", "/config")
            ' Runs /launch directly as the VDIWarmUp user, without going through the task.
            machine.Run("VDIWarmUp", "/launch")
            Dim log As String = machine.Log("VDIWarmUp")
            ' No Domain key was set here, so with WaitOnAD on the run must stop before any RDP
            ' connection is attempted.
            Assert.Contains("Device is not AD Joined. Exit", log)
            Assert.DoesNotContain("Connecting State", log)
            For Each agent As String In {"RDAgentBootLoader", "BrokerAgent"}
                Assert.Equal("2", machine.Value(Services & agent, "Start"))
                Assert.Equal("Running", machine.Value(Services & agent, "Status"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub RDPTimeoutIsHeldBetween60And600()
        Using machine As New Machine()
            ' 45 is below the floor, so 60 is logged; 700 is above the ceiling, so 600 is logged.
            machine.SetKey(Machine.Settings, "RDPTimeout", "45")
            machine.Run("admin", "/config")
            Assert.Contains("RDPTimeOut: 60", machine.Log("admin"))
            machine.SetKey(Machine.Settings, "RDPTimeout", "700")
            machine.Run("admin", "/config")
            Assert.Contains("RDPTimeOut: 600", machine.Log("admin"))
        End Using
    End Sub

End Class
