' Sets up a dedicated local account and two scheduled tasks, then can run Form1 under that
' account. What it does is chosen by one command-line verb (config, launch, test or delete) and by
' flags read from the Settings registry key. An administrator's /config run installs the
' VDIWarmUpConfig boot task, which runs /config as SYSTEM. That run rotates the account password,
' re-registers the VDIWarmUp task with the new password and starts it, so the task runs /launch as
' the account itself. A launch run stops RDAgentBootLoader and BrokerAgent when flagged, checks AD
' or Entra join if asked, runs Form1, logs the session off when endsession is set, restarts the
' stopped services and can remove the account and tasks. Module fields carry the verb, flags,
' password and log path between methods, so LogFile must run before other logging and
' CreateLocUser before CreateTask.
Imports System.Management
Imports Microsoft.Win32.TaskScheduler
Imports System.IO
Imports System.ServiceProcess
Imports System.Threading
Imports System.Windows.Forms

Module Module1

    Public str_machine As String = System.Environment.MachineName
    ''' <summary>
    ''' Holds the machine name, not a domain, so SessLogOut qualifies the account as a local one
    ''' (MACHINE\VDIWarmUp).
    ''' </summary>
    Public str_domain = System.Environment.MachineName
    ''' <summary>
    ''' The local account name shared by the user, task and logoff code. CreateTask registers the
    ''' task principal under this name, and Main compares the running user name against the same
    ''' literal.
    ''' </summary>
    Public str_user = "VDIWarmUp"
    ''' <summary>
    ''' Untyped, so the registry string it receives is compared to 60 and 600 by late binding. Main
    ''' overwrites the default of "90" with the registry value, or with "120" if the value is
    ''' missing.
    ''' </summary>
    Public RDPTimeout = "90"
    Private str_LogFolder As String = "C:\Windows\Temp"
    ''' <summary>
    ''' The log name carries the running user, so SYSTEM and account runs write separate logs, for
    ''' example VDIWarmUp-SYSTEM.log. LogFile later prefixes the folder.
    ''' </summary>
    Private str_logfile As String = "VDIWarmUp-" + System.Environment.UserName + ".log"
    ''' <summary>
    ''' Filled by CreateLocUser and read by CreateTask when it stores the task credentials. The two
    ''' must match or the task cannot log on.
    ''' </summary>
    Public strpwd As String = ""
    ''' <summary>
    ''' Registry flags stay strings and are only ever compared to "1". Any other value, including a
    ''' missing one, counts as off.
    ''' </summary>
    Public str_runscript As String = "0"
    Private StartAVDAgent As String = "0"
    Private taskdir As String
    ''' <summary>
    ''' Main replaces this default with the current directory before any task is built. The quotes
    ''' keep a path containing spaces as one command.
    ''' </summary>
    Private taskcomm As String = ControlChars.Quote + "C:\Program Files\Quavavex\VDIWarmUp\VDIWarmUp.exe" + ControlChars.Quote
    ''' <summary>
    ''' Holds the last command-line argument, lower-cased and with slashes removed. Every later
    ''' branch and StartStoppedAgents test this value.
    ''' </summary>
    Private argret As String
    Private WaitOnAD As String = "0"
    Private WaitOnEntra As String = "0"
    Private StartCitrix As String = "0"
    Private DeleteVDIWarmUp As String = "0"
    Private RequireRDAgent As String
    Public str_SID As String
    ''' <summary>
    ''' Every setting Main reads comes from this key. The paths are full hive paths, as
    ''' My.Computer.Registry.GetValue requires.
    ''' </summary>
    Public regroot As String = "HKEY_LOCAL_MACHINE\Software\Quavavex\VDIWarmUp\Settings"
    ''' <summary>
    ''' Public so code outside this module can request a logoff. Main logs the session off only when
    ''' this is non-Nothing after Form1 closes.
    ''' </summary>
    Public endsession As String = Nothing

    ''' <summary>
    ''' Exit points that follow a stopped-service step call StartStoppedAgents first, so a failed
    ''' launch does not leave RDAgentBootLoader or BrokerAgent disabled.
    ''' </summary>
    Sub Main()

        ' Must come first: it turns str_logfile into the full path, and every Logit call writes
        ' there.
        LogFile() 'Open log file 
        Logit("VDIWarmUp Starting")

        'Read command line args
        Dim strs As String
        ' Only the last argument survives. For example, "/Launch /TEST" leaves "test", because
        ' each pass overwrites argret.
        For Each strs In My.Application.CommandLineArgs
            ' Lower-casing and removing "/" make "/CONFIG", "Config" and "config" equivalent.
            argret = LCase(strs).Replace("/", "")
        Next
        Logit("VDIWarmUp Command Line: " & argret)

        'If no command line specified, show error message
        If argret = "launch" Or argret = "config" Or argret = "test" Or argret = "delete" Then
            'Continue as normal
        Else
            Console.WriteLine("No command line argument specified" & vbCrLf & vbCrLf & "Arguments:" & vbCrLf & vbCrLf & "/config - Configure VDIWarmUp User and Task" & vbCrLf & vbCrLf & "/launch - Run VDIWarmUp" & vbCrLf & vbCrLf & "/test - Test VDIWarmUp" & vbCrLf & vbCrLf & "/delete - Delete VDIWarmUp and Scheduled Tasks")
            Logit("No command line argument specified" & vbCrLf & vbCrLf & "Arguments:" & vbCrLf & vbCrLf & "/config - Configure VDIWarmUp User and Task" & vbCrLf & vbCrLf & "/launch - Run VDIWarmUp" & vbCrLf & vbCrLf & "/test - Test VDIWarmUp" & vbCrLf & vbCrLf & "/delete - Delete VDIWarmUp and Scheduled Tasks")
            Exit Sub
        End If

        'If delete specified in command line flags - delete user and tasks and exit
        If argret = "delete" Then
            ' Tasks and account are removed in separate Try blocks, so a failed task deletion
            ' still lets DeleteUser run.
            Try
                DeleteTasks()
            Catch ex As Exception
                Logit("Delete Tasks Error: " & ex.Message)
            End Try

            Try
                DeleteUser()
            Catch ex As Exception
                Logit("Delete VDIWarmUp Error: " & ex.Message)
            End Try
            Console.Write("Processing complete")
            Logit("VDIWarmUp processing complete")
            Exit Sub
        End If

        'Get current directory for tasks
        taskdir = System.IO.Directory.GetCurrentDirectory()
        ' The task actions point at VDIWarmUp.exe in the current directory, which is also their
        ' working directory. Running from another folder makes the tasks target that folder
        ' instead.
        taskcomm = ControlChars.Quote & taskdir & "\VDIWarmUp.exe" & ControlChars.Quote

        Logit("Disable OOBE and Enable AutoEndTasks")
        'Disable OOBE to bypass oobe screen after profile reset
        Try
            ' These writes are not fatal: a failure is logged and the run continues.
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Policies\Microsoft\Windows\OOBE", "DisablePrivacyExperience", 1, Microsoft.Win32.RegistryValueKind.DWord)
            ' AutoEndTasks=1, with the 3000 ms timeouts written next, lets Windows end
            ' applications that hold up a logoff instead of waiting on them.
            My.Computer.Registry.SetValue("HKEY_USERS\.DEFAULT\Control Panel\Desktop", "AutoEndTasks", "1")
            My.Computer.Registry.SetValue("HKEY_USERS\.DEFAULT\Control Panel\Desktop", "WaitToKillAppTimeout", "3000")
            My.Computer.Registry.SetValue("HKEY_USERS\.DEFAULT\Control Panel\Desktop", "HungAppTimeout", "3000")
        Catch ex As Exception
            Logit("Registry Write Error: " + ex.Message)
        End Try

        'Read RDP Timeout setting from the registry
        Try
            ' The value is clamped to 60 to 600 seconds. For example, "30" becomes 60, "900"
            ' becomes 600 and the default "120" stays as is.
            RDPTimeout = My.Computer.Registry.GetValue(regroot, "RDPTimeout", "120")
        Catch ex As Exception
            Logit("Read registry" + ex.Message)
        End Try
        'Restrict RDPTimeout between 60 and 600 seconds
        If RDPTimeout < 60 Then
            RDPTimeout = 60
        End If
        If RDPTimeout > 600 Then
            RDPTimeout = 600
        End If

        'Read configuration settings from Registry
        Try
            ' A failure here ends the run before the account or tasks are touched. Missing values
            ' take their defaults and do not throw.
            str_runscript = My.Computer.Registry.GetValue(regroot, "RunScript", Nothing)
            StartAVDAgent = My.Computer.Registry.GetValue(regroot, "StartAVDAgent", "0")
            WaitOnAD = My.Computer.Registry.GetValue(regroot, "WaitOnAD", "0")
            WaitOnEntra = My.Computer.Registry.GetValue(regroot, "WaitOnEntra", "0")
            StartCitrix = My.Computer.Registry.GetValue(regroot, "StartCitrix", "0")
            DeleteVDIWarmUp = My.Computer.Registry.GetValue(regroot, "DeleteVDIWarmUp", "0")

        Catch ex As Exception
            Logit("Read registry" + ex.Message)
            Console.Write("Processing complete")
            Logit("VDIWarmUp processing complete")
            Exit Sub
        End Try

        Try
            Logit("Running as: " & System.Environment.UserName)
            Logit("ComputerName: " & str_machine)
            Logit("User: " & str_user)
            Logit("RDPTimeOut: " & RDPTimeout)
            Logit("Run Script: " & str_runscript)
            Logit("WaitOnDomain: " & WaitOnAD)
            Logit("WaitOnEntra: " & WaitOnEntra)
            Logit("StartAVDAgent: " & StartAVDAgent)
            Logit("StartCitrix: " & StartCitrix)
            Logit("DeleteVDIWarmup: " & DeleteVDIWarmUp)

        Catch ex As Exception
            Logit(ex.Message)
        End Try

        ' Only a launch stops the agents. A test run or a config run leaves services alone.
        If argret = "launch" Then
            Thread.Sleep(1000)
            'If Start AVD Agent setting is selected, stop RDAgentBootLoader
            If StartAVDAgent = "1" Then
                Try
                    ' Failures are ignored here because StopRDAgentBootLoader logs its own errors
                    ' and returns False without throwing.
                    StopRDAgentBootLoader()
                Catch ex As Exception
                End Try
            End If

            If StartCitrix = "1" Then
                Try
                    StopCitrixBroker()
                Catch ex As Exception
                End Try
            End If
        End If

        'Create or update VDIWarmUp local user account
        Try
            Logit("Attempting to update local user account VDIWarmUp : " & str_machine & "\" & str_user)
            ' This also rotates the password on every config, launch or test run, including the
            ' account's own launch run.
            If CreateLocUser() Then
                Logit("UpdateLocalUser: Successfully updated local user account for RDP Logon: " & str_user)
            Else
                Logit("UpdateLocalUser: Failed to update local user account for RDP Logon: " & str_user & " - Abort RDP Logon sequence")
                ' Restarts any agent stopped above. Outside a launch run it does nothing.
                StartStoppedAgents()
                Console.Write("Processing complete")
                Logit("VDIWarmUp processing complete")
                Exit Sub
            End If
        Catch ex As Exception
            Logit("Create VDIWarmUp error: " & ex.Message)
            StartStoppedAgents()
            Console.Write("Processing complete")
            Logit("VDIWarmUp processing complete")
            Exit Sub
        End Try


        'Create scheduled tasks
        Try

            ' The boot task is installed only from an interactive admin run. The SYSTEM run it
            ' starts and the account's own run skip it, so they never rewrite it.
            If System.Environment.UserName <> "SYSTEM" AndAlso System.Environment.UserName <> "VDIWarmUp" Then
                'Update VDIWarmUpConfig Task to run at startup after configuration changes have been made
                Logit("Attempting to update VDIWarmUpConfig Scheduled Task")
                If CreateSystemTask() Then
                    Logit("Successfully updated VDIWarmUpConfig Scheduled Task")
                Else
                    Logit("Failed to update VDIWarmUpConfig Scheduled Task")
                    StartStoppedAgents()
                    Console.Write("Processing complete")
                    Logit("VDIWarmUp processing complete")
                    Exit Sub
                End If
            End If

            'Update VDIWarmUp Task as config has been changed
            Logit("Attempting to update VDIWarmUp Scheduled Task")
            ' This must follow CreateLocUser, since it registers the task with the password that
            ' was just set on the account.
            If CreateTask() Then
                Logit("Successfully updated VDIWarmUp Scheduled Task")
            Else
                Logit("Failed to update VDIWarmUp Scheduled Task")
                StartStoppedAgents()
                Console.Write("Processing complete")
                Logit("VDIWarmUp processing complete")
                Exit Sub
            End If

        Catch ex As Exception
            Logit("Update Scheduled Task error: " & ex.Message)
            StartStoppedAgents()
            Console.Write("Processing complete")
            Logit("VDIWarmUp processing complete")

            Exit Sub
        End Try

        'Proceed with RDP login only if new Active Directory device and Waitonad selected or if waitonaad not selected
        If argret = "launch" Then
            ' The join checks come after the account and tasks are updated. An exit here skips
            ' the logon, but starts again the agents stopped above.
            If WaitOnAD = "1" Then
                ' A missing join ends the run before Form1 runs, and the account and tasks stay in
                ' place for the next boot.
                If Not CheckADJoined() Then
                    Logit("Device is not AD Joined. Exit")
                    StartStoppedAgents()
                    Exit Sub
                End If
            End If

            'Proceed with RDP login only if new Entra device and WaitOnEntra selected or if WaitOnEntra not selected
            If WaitOnEntra = "1" Then
                If Not CheckEntraJoined() Then
                    Logit("Device is not Entra Joined. Exit")
                    StartStoppedAgents()
                    Exit Sub
                End If
            End If
        End If

        'Run the RDP logon form when launching or testing
        If argret = "launch" Or argret = "test" Then
            Application.EnableVisualStyles()
            ' Blocks until Form1 closes. Only then are endsession and the agent restarts handled.
            Application.Run(New Form1)
        End If

        'Logoff VDIWarmUp user if endsession set 
        Try
            ' Exceptions are swallowed so that the agent restarts and cleanup below still run.
            If endsession <> Nothing Then
                Logit("End Session: " & endsession)
                SessLogOut()
            End If
        Catch ex As Exception
        End Try

        ' Agents are restarted only after the logoff above, so they start with the session already
        ' ended.
        If argret = "launch" Then
            Thread.Sleep(1000)
            'If StartAVDAgent is selected start RDAgentBootLoader Service. This will trigger the Screens to be locked.
            If StartAVDAgent = "1" Then
                Try
                    StartRDAgentBootLoader()
                Catch ex As Exception
                End Try
            End If

            If StartCitrix = "1" Then
                Try
                    StartCitrixBroker()
                Catch ex As Exception
                End Try
            End If

            'If DeleteVDIWarmUp=1 delete VDIWarmUp user and all scheduled tasks
            If DeleteVDIWarmUp = "1" Then
                Try
                    ' With DeleteVDIWarmUp set, a successful launch leaves no account or tasks, so
                    ' the warm-up runs only once.
                    DeleteTasks()
                Catch ex As Exception
                    Logit("Delete Tasks Error: " & ex.Message)
                End Try
                Try
                    DeleteUser()
                Catch ex As Exception
                    Logit("Delete VDIWarmUp Error: " & ex.Message)
                End Try
            End If
        End If

        Try
            ' Runs at the very end of Main; any exception from it is ignored.
            GC.Collect()
        Catch ex As Exception

        End Try
        Console.Write("Processing complete")
        Logit("VDIWarmUp processing complete")
    End Sub

    ''' <summary>
    ''' A launch run that ends before the logon starts again the agents it stopped, as its end does.
    ''' </summary>
    Private Sub StartStoppedAgents()
        ' Mirrors the end of Main for the early-exit paths. The same flags that caused a stop
        ' cause a start.
        If argret = "launch" Then
            If StartAVDAgent = "1" Then
                Try
                    StartRDAgentBootLoader()
                Catch ex As Exception
                End Try
            End If

            If StartCitrix = "1" Then
                Try
                    StartCitrixBroker()
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns on the first Win32_ComputerSystem instance. Any WMI error is logged as not joined
    ''' and returns False.
    ''' </summary>
    Public Function CheckADJoined()
        Try
            Dim searcher As ManagementObjectSearcher = New ManagementObjectSearcher("SELECT PartOfDomain, Domain FROM Win32_ComputerSystem")
            For Each item As ManagementBaseObject In searcher.Get()
                ' PartOfDomain is boolean, so its ToString gives "True" or "False".
                If item.Item("PartOfDomain").ToString = "True" Then
                    Logit("Device is joined to the " & item.Item("Domain").ToString & " Active Directory Domain")
                    Return True
                Else
                    Logit("Device is NOT domain joined. Exit.")
                    Return False
                End If
            Next
        Catch ex As Exception
            Logit("Device is NOT domain joined. Exit.")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Treats the device as joined only when the first JoinInfo subkey names a tenant and a
    ''' TenantInfo subkey with that ID exists. Every failure, including a missing key, ends in
    ''' False.
    ''' </summary>
    Public Function CheckEntraJoined()
        Dim strentrakey As String = "HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Control\CloudDomainJoin\JoinInfo"
        Dim strtenantid As String
        Dim tenantkey As Object
        Dim strkeys As Array
        Try
            ' If the JoinInfo key is absent, regkey is Nothing and the ToString call throws into
            ' the Catch, which returns False.
            Dim regkey = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\CloudDomainJoin\JoinInfo", False)
            If (regkey.ToString.Length > 10) Then
                strkeys = regkey.GetSubKeyNames
                ' Both branches return, so only the first subkey under JoinInfo is ever examined.
                For Each key As Object In strkeys
                    strtenantid = My.Computer.Registry.GetValue(strentrakey & "\" & key, "TenantID", Nothing)
                    Logit("TenantID1: " & strtenantid)
                    ' If the subkey has no TenantID value, strtenantid is Nothing, Length throws,
                    ' and the Catch returns False.
                    If (strtenantid.Length > 10) Then
                        tenantkey = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\CloudDomainJoin\TenantInfo\" & strtenantid, False)
                        Logit("TenantID2 " & tenantkey.ToString.Split("\"c).Last)
                        ' The tenant is confirmed only if a TenantInfo subkey with the same ID
                        ' opens. If it is missing, tenantkey is Nothing and the Catch handles it.
                        If (tenantkey.ToString.Split("\"c).Last = strtenantid) Then
                            Logit("Device is Entra Joined. TenantID: " & strtenantid)
                            Return True
                        Else
                            Logit("Device is NOT Entra Joined. Exit1")
                            Return False
                        End If
                    Else
                        Logit("Device is NOT Entra Joined. Exit2")
                        Return False
                    End If

                Next
            End If
        Catch ex As Exception
            Logit("Device is NOT Entra Joined. Exit3")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns minValue plus a random 32-bit value modulo (maxValue - minValue), so results run
    ''' from minValue up to but not including maxValue. For example, with range 15 a raw value of
    ''' 1000 gives 1000 mod 15 = 10.
    ''' </summary>
    Private Function SecureNext(ByVal rng As System.Security.Cryptography.RandomNumberGenerator, ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
        Dim bytes(3) As Byte
        ' Fills all four bytes, which BitConverter reads as one unsigned 32-bit integer.
        rng.GetBytes(bytes)
        Return minValue + CInt(BitConverter.ToUInt32(bytes, 0) Mod CUInt(maxValue - minValue))
    End Function

    ''' <summary>
    ''' Returns True when the account's password and settings were written, and, for a new account,
    ''' when it was added to Administrators. Any ADSI failure returns False so Main aborts the
    ''' logon.
    ''' </summary>
    Public Function CreateLocUser()
        Dim arrChar() As Char = "abcdefghijklmnopqrstuvwxyz".ToCharArray()
        Dim arrnum() As Char = "0123456789".ToCharArray()
        Dim arrcapchar() As Char = "ABCDEFGHIJKLMNOPQRSTUVWXYZ".ToCharArray()
        Dim arrspec() As Char = "_!#$%&?@_~|(){}^".ToCharArray()
        ' Draws come from a cryptographic generator rather than System.Random, so the password
        ' cannot be predicted from a seed.
        Dim rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
        Dim charIndex As Integer
        Dim objcomputer As Object
        Dim objuser As Object
        Dim i As Integer

        'Create password
        Try
            Logit("Rotate Password")
            ' Five rounds of lower, upper, digit and special character append 20 characters to
            ' strpwd, always in that fixed class order.
            For i = 0 To 4
                charIndex = SecureNext(rng, 0, 25)
                strpwd = strpwd & arrChar(charIndex)
                charIndex = SecureNext(rng, 0, 25)
                strpwd = strpwd & arrcapchar(charIndex)
                charIndex = SecureNext(rng, 0, 9)
                strpwd = strpwd & arrnum(charIndex)
                charIndex = SecureNext(rng, 0, 15)
                strpwd = strpwd & arrspec(charIndex)
            Next
        Catch ex As Exception
            Logit(ex.Message)
        End Try

        'Check if user object exists
        Dim strUserExists = "False"
        Try
            ' ADSI WinNT binding through late-bound COM objects; the property and method names
            ' below are ADSI's.
            objcomputer = GetObject("WinNT://localhost")
            objuser = objcomputer.GetObject("user", str_user)
            strUserExists = "True"
            Logit("VDIWarmUp exists")
        Catch ex As Exception
            strUserExists = "False"
            Logit("Check if VDIWarmup exists. " & ex.Message)
        End Try

        'Create VDIWarmUp local user
        If (Err.Number = 0) Then
            Try
                ' A new account is created only when the lookup above failed. Otherwise the
                ' existing object is updated in place.
                If strUserExists = "False" Then
                    objuser = objcomputer.Create("user", str_user)
                End If

                'Set password and related settings
                objuser.SetPassword(strpwd)
                ' The description records the update time, so the account shows when the password
                ' last rotated.
                objuser.Put("Description", "VDIWarmUp User. Updated: " + DateTime.Now.ToString)
                Logit("Runscript: " & str_runscript)
                ' With RunScript set, the account's logon script is VDIWarmUp.cmd. Otherwise it is
                ' cleared, so turning the flag off takes effect on the next run.
                If str_runscript = "1" Then
                    objuser.Put("LoginScript", "VDIWarmUp.cmd")
                Else
                    objuser.Put("LoginScript", "")
                End If

                objuser.SetInfo()
                ' The flag is ORed into the existing UserFlags so other bits are kept. For
                ' example, &H201 becomes &H10201.
                Const ADS_UF_DONT_EXPIRE_PASSWD = &H10000
                ' Set the "password never expires" option.
                objuser.Put("UserFlags", objuser.Get("UserFlags") Or _
                    ADS_UF_DONT_EXPIRE_PASSWD)
                objuser.setinfo()
                Logit("UpdateLocalUser: Local User: " & str_user & " updated successfully")
            Catch ex As Exception
                Logit("UpdateLocalUser: Password Error: " & ex.Message)
                Return False
            End Try
        End If

        ' Only a newly created account is added to Administrators. An existing one keeps whatever
        ' group membership it has.
        If strUserExists = "False" Then
            'Add account to local admin group
            Dim grpName As String = "Administrators"
            Try
                ' Obtain local Administrators group.
                Dim directoryEntry As Object =
                    GetObject("WinNT://" & str_machine & ",computer")
                ' Binds through the machine name rather than localhost, and the member path built
                ' below uses the same name.
                Dim localAdministrators As Object =
                    directoryEntry.GetObject("group", grpName)

                ' Add local user account to the local Administrators group.
                localAdministrators.Add("WinNT://" & str_machine & "/" & str_user)
                Logit("Add Admin: " & str_machine & "\" & str_user & " successfully added to " & grpName)
            Catch ex As Exception
                Logit("Add Admin: " & ex.Message)
                Return False
            End Try
        End If
        ' Reached both when the admin step ran and when it was skipped for an existing account.
        Return True
    End Function

    ''' <summary>
    ''' Always returns True. A missing account or a failed delete is only logged.
    ''' </summary>
    Public Function DeleteUser()
        Dim strUserExists = "False"
        Dim objcomputer As Object
        Dim objuser As Object
        Try
            objcomputer = GetObject("WinNT://localhost")
            objuser = objcomputer.GetObject("user", str_user)
            strUserExists = "True"
        Catch ex As Exception
            strUserExists = "False"
            Logit("Check if VDIWarmup exists. " & ex.Message)
        End Try

        Try
            If strUserExists = "True" Then
                Logit("VDIWarmUp exists - attempt delete")
                ' Deletes through the computer container obtained in the lookup, which is only set
                ' when the lookup succeeded.
                objcomputer.Delete("user", str_user)
                Logit("VDIWarmUp deleted")
            Else
                Logit("VDIWarmUp does not exist")
            End If
        Catch ex As Exception
            Logit("VDIWarmUp deletion error: " & ex.Message)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns False on any Task Scheduler error. An existing task keeps its action and settings
    ''' and gets only a new principal and stored password.
    ''' </summary>
    Public Function CreateTask()
        Try
            Logit("Update VDIWarmUp Scheduled Task.")


            Dim schedName As String = "VDIWarmUp"

            ' Get the service on the local machine
            Using taskService As New TaskService()
                ' GetTask returns Nothing when no task of that name exists, which selects the
                ' create branch.
                Dim task As Task = taskService.GetTask(schedName)
                If task IsNot Nothing Then
                    Logit("Update existing task")
                    ' The existing definition is re-registered with the current strpwd so its
                    ' stored credentials follow the rotated password.
                    task.Definition.Principal.UserId = str_user
                    task.Definition.Principal.LogonType = TaskLogonType.Password
                    task.Definition.RegistrationInfo.Description = "Performs RDP Logon at Startup. Updated: " + DateTime.Now.ToString()
                    taskService.RootFolder.RegisterTaskDefinition(schedName, task.Definition, TaskCreation.CreateOrUpdate, str_user, strpwd, TaskLogonType.Password, vbNullString)
                Else
                    ' Create a new task definition and assign properties
                    Dim td As TaskDefinition = taskService.NewTask()
                    ' The new definition gets no trigger, so this task runs only when started
                    ' explicitly, as the SYSTEM branch below does.
                    td.RegistrationInfo.Description = "Performs RDP Logon at Startup. Updated: " + DateTime.Now.ToString()
                    ' Set the task to timeout after 5 mins
                    td.Settings.Enabled = True
                    ' Task Scheduler stops the process after 5 minutes, which bounds how long a
                    ' launch run can take.
                    td.Settings.ExecutionTimeLimit = New TimeSpan(0, 5, 0)
                    'Add the action to run the executable
                    Dim ea As ExecAction = New ExecAction(taskcomm, "/launch", taskdir)
                    ' The action always passes /launch, so the account's run takes the launch path
                    ' in Main.
                    td.Actions.Add(ea)
                    'Select the user to run as
                    td.Principal.UserId = str_user
                    td.Principal.LogonType = TaskLogonType.Password

                    ' Register the task in the root folder
                    taskService.RootFolder.RegisterTaskDefinition(schedName, td, TaskCreation.CreateOrUpdate, str_user, strpwd, TaskLogonType.Password, vbNullString)
                End If

                'Start the task after the task is created so that the VDIWarmUp process runs in the interactive session
                If System.Environment.UserName = "SYSTEM" Then
                    ' Only the SYSTEM run from the boot task starts the task. An administrator's
                    ' config run registers it without running it.
                    Logit("Starting Task: VDIWarmUp")
                    task = taskService.GetTask("VDIWarmUp")
                    task.Run()
                End If
            End Using
        Catch ex As Exception
            Logit("Update VDIWarmUp Scheduled Task error: " & ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns True when the boot task exists or was registered, and False on any scheduler error.
    ''' An existing task keeps its trigger and action.
    ''' </summary>
    Public Function CreateSystemTask()

        ' Seconds after boot before the config task fires.
        Dim delay As Integer = 30
        Try
            Logit("Update VDIWarmUpConfig Scheduled Task. Trigger delay: " & delay)
            Dim schedName As String = "VDIWarmUpConfig"
            ' Get the service on the local machine
            Using taskService As New TaskService()
                ' When the task already exists, only its principal is re-registered as SYSTEM at
                ' highest run level, and the method returns at once.
                Dim task As Task = taskService.GetTask(schedName)
                If task IsNot Nothing Then
                    Logit("Update existing task")
                    task.Definition.Principal.UserId = "SYSTEM"
                    task.Definition.Principal.LogonType = TaskLogonType.ServiceAccount
                    task.Definition.Principal.RunLevel = TaskRunLevel.Highest
                    task.Definition.RegistrationInfo.Description = "Starts VDIWarmUp Scheduled Task. Updated: " + DateTime.Now.ToString()
                    taskService.RootFolder.RegisterTaskDefinition(schedName, task.Definition, TaskCreation.CreateOrUpdate, "SYSTEM", Nothing, TaskLogonType.ServiceAccount, vbNullString)
                    Return True
                End If
                ' Create a new task definition and assign properties
                Dim td As TaskDefinition = taskService.NewTask()
                td.RegistrationInfo.Description = "Starts VDIWarmUp Scheduled Task. Updated: " + DateTime.Now.ToString()
                'Create a trigger that will fire at 30 seconds after startup
                Dim tr As BootTrigger = New BootTrigger()
                ' New TimeSpan(0, 0, 30) is 30 seconds after startup.
                tr.Delay = New TimeSpan(0, 0, delay)
                td.Triggers.Add(tr)
                ' Set the task to timeout after 5 mins
                td.Settings.Enabled = True
                td.Settings.ExecutionTimeLimit = New TimeSpan(0, 5, 0)
                'Add the action to run the executable
                Dim ea As ExecAction = New ExecAction(taskcomm, "/config", taskdir)
                ' The boot task runs /config as SYSTEM, which leads CreateTask to start the
                ' VDIWarmUp task.
                td.Actions.Add(ea)
                'Select the user to run as
                td.Principal.UserId = "SYSTEM"
                td.Principal.LogonType = TaskLogonType.ServiceAccount
                td.Principal.RunLevel = TaskRunLevel.Highest

                ' Register the task in the root folder
                taskService.RootFolder.RegisterTaskDefinition(schedName, td, TaskCreation.CreateOrUpdate, "SYSTEM", Nothing, TaskLogonType.ServiceAccount, vbNullString)
            End Using
        Catch ex As Exception
            Logit("Update VDIWarmUpConfig Scheduled Task error: " & ex.Message)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Always returns True. Each task is deleted in its own Try, so a failure on the first does not
    ''' prevent removing the second.
    ''' </summary>
    Public Function DeleteTasks()

        ' The boot task is removed first, so it cannot start a new config run against an account
        ' being deleted.
        Dim schedName As String = "VDIWarmUpConfig"
        Try
            ' Get the service on the local machine
            Using taskService As New TaskService()
                Dim task As Task = taskService.GetTask(schedName)
                If task IsNot Nothing Then
                    Logit(schedName + " scheduled task exists - attempt delete")
                    taskService.RootFolder.DeleteTask(schedName, False)
                    Logit(schedName + " scheduled task deleted")
                End If

            End Using
        Catch ex As Exception
            Logit("Delete VDIWarmUpConfig Scheduled Task error: " & ex.Message)

        End Try


        ' The same lookup-then-delete steps repeat for the launch task.
        schedName = "VDIWarmUp"
        Try
            ' Get the service on the local machine
            Using taskService As New TaskService()
                Dim task As Task = taskService.GetTask(schedName)
                If task IsNot Nothing Then
                    Logit(schedName + " scheduled task exists - attempt delete")
                    taskService.RootFolder.DeleteTask(schedName, False)
                    Logit(schedName + " scheduled task deleted")
                End If

            End Using
        Catch ex As Exception
            Logit("Delete VDIWarmUpConfig Scheduled Task error: " & ex.Message)

        End Try

        Return True
    End Function

    ''' <summary>
    ''' Returns False only when reading or starting the service fails. A failed mode change is
    ''' logged and the start is still attempted.
    ''' </summary>
    Public Function StartRDAgentBootLoader()
        Dim ServiceController As ServiceController = Nothing
        Try
            ' The start mode is restored to Automatic through WMI first, because
            ' StopRDAgentBootLoader disabled it and a disabled service refuses to start.
            Dim ServiceObj As ManagementObject = New ManagementObject("\\.\root\cimv2:Win32_Service.Name='RDAgentBootLoader'")


            ' Obtain in-parameters for the method

            Dim inParams As ManagementBaseObject = ServiceObj.GetMethodParameters("ChangeStartMode")

            ' Add the input parameters.

            inParams("StartMode") = "Automatic"


            ' Execute the method and obtain the return values.

            Dim ReturnValue As Integer = Convert.ToInt32(ServiceObj.InvokeMethod("ChangeStartMode", inParams, Nothing).Item("returnValue"))


            ' Handle errors

            If Not ReturnValue = 0 Then

                Throw New Exception("ChangeStartMode method error code " & ReturnValue)

            End If
        Catch ex As Exception
            Logit("RDAgentBootLoader ChangeStartMode error: " & ex.Message)
        End Try

        'Check if RDAgentBootLoader Service exists
        Try
            ' A ServiceController for a missing service fails when Status is read, which is what
            ' sends control to this Catch.
            ServiceController = New ServiceController("RDAgentBootLoader")
            Logit("RDAgentBootLoader Service is currently " & ServiceController.Status.ToString())
        Catch ex As Exception
            Logit("RDAgentBootLoader Service is not installed. Cannot Start Service")
        End Try

        'Start the RDAgentBootLoader Service if Stopped
        Try
            ' Only a stopped service is started. A running or pending service is left as it is.
            If ServiceController.Status.Equals(ServiceControllerStatus.Stopped) Then
                Logit("Starting the RDAgentBootLoader Service")
                ServiceController.Start()
            End If
        Catch ex As Exception
            Logit("RDAgentBootLoader Start Service error: " & ex.Message)
            Return False
        End Try
        ' Waits a fixed 5 seconds without polling, so the logged status may still show a start in
        ' progress. True is returned either way.
        Thread.Sleep(5000)
        ServiceController.Refresh()
        Logit("The RDAgentBootLoader Service is currently " & ServiceController.Status.ToString())
        Return True
    End Function

    ''' <summary>
    ''' Returns False when the service cannot be read or stopping fails. A timeout in the wait loop
    ''' still returns True.
    ''' </summary>
    Public Function StopRDAgentBootLoader()
        Try
            ' The service is disabled before it is stopped, so it cannot be started again until
            ' StartRDAgentBootLoader restores Automatic.
            Dim ServiceObj As ManagementObject = New ManagementObject("\\.\root\cimv2:Win32_Service.Name='RDAgentBootLoader'")
            ' Obtain in-parameters for the method
            Dim inParams As ManagementBaseObject = ServiceObj.GetMethodParameters("ChangeStartMode")
            ' Add the input parameters.
            inParams("StartMode") = "Disabled"
            ' Execute the method and obtain the return values.
            Dim ReturnValue As Integer = Convert.ToInt32(ServiceObj.InvokeMethod("ChangeStartMode", inParams, Nothing).Item("returnValue"))
            ' Logged before the return code is checked, so a nonzero code is followed by an error
            ' entry.
            Logit("Disabled RDAgentBootLoader Service")
            ' Handle errors
            If Not ReturnValue = 0 Then
                Throw New Exception("RDAgentBootLoader Service Disabled startup error code " & ReturnValue)
            End If
        Catch ex As Exception
            Logit("RDAgentBootLoader Service Disabled startup error: " & ex.Message)
        End Try

        'Check if RDAgentBootLoader Service exists
        Dim ServiceController As ServiceController
        Try
            ServiceController = New ServiceController("RDAgentBootLoader")
            Logit("RDAgentBootLoader Service is currently " & ServiceController.Status.ToString())
        Catch ex As Exception
            Logit("RDAgentBootLoader Service is not installed. Cannot Stop Service")
            Return False
        End Try

        'Stop the RDAgentBootLoader Service if its Running
        Try
            ' Counts half-second polls. 240 polls of 500 ms give a limit of 120 seconds.
            Dim count As Integer = 0
            If Not ServiceController.Status.Equals(ServiceControllerStatus.Stopped) Then
                Logit("Stopping the RDAgentBootLoader Service")
                ServiceController.Stop()
                ' Ends on Stopped or on the 240th poll. Refresh is needed because Status is
                ' otherwise cached.
                While Not (ServiceController.Status.Equals(ServiceControllerStatus.Stopped) Or count = 240)
                    Thread.Sleep(500)
                    count += 1
                    ServiceController.Refresh()
                End While
                Logit("RDAgentBootLoader Service: " & ServiceController.Status.ToString)
            End If
        Catch ex As Exception
            Logit("RDAgentBootLoader Stop Service error: " & ex.Message)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' This matches StartRDAgentBootLoader for the BrokerAgent service: set Automatic, start if
    ''' stopped, then wait 5 seconds.
    ''' </summary>
    Public Function StartCitrixBroker()
        Dim ServiceController As ServiceController = Nothing
        Try
            ' Same WMI call as for RDAgentBootLoader, so a service left disabled by
            ' StopCitrixBroker can start again.
            Dim ServiceObj As ManagementObject = New ManagementObject("\\.\root\cimv2:Win32_Service.Name='BrokerAgent'")


            ' Obtain in-parameters for the method

            Dim inParams As ManagementBaseObject = ServiceObj.GetMethodParameters("ChangeStartMode")

            ' Add the input parameters.

            inParams("StartMode") = "Automatic"


            ' Execute the method and obtain the return values.

            Dim ReturnValue As Integer = Convert.ToInt32(ServiceObj.InvokeMethod("ChangeStartMode", inParams, Nothing).Item("returnValue"))


            ' Handle errors

            If Not ReturnValue = 0 Then

                Throw New Exception("ChangeStartMode method error code " & ReturnValue)

            End If
        Catch ex As Exception
            Logit("Citrix Broker Service ChangeStartMode error: " & ex.Message)
        End Try

        'Check if Citrix Broker Service exists
        Try
            ' A missing BrokerAgent service makes the Status read throw, landing in this Catch.
            ServiceController = New ServiceController("BrokerAgent")
            Logit("Citrix Broker Service is currently " & ServiceController.Status.ToString())
        Catch ex As Exception
            Logit("Citrix Broker Service is not installed. Cannot Start Service")
        End Try

        Try
            ' Starts only a stopped service, the same check as for RDAgentBootLoader.
            If ServiceController.Status.Equals(ServiceControllerStatus.Stopped) Then
                Logit("Starting the Citrix Broker Service")
                ServiceController.Start()
            End If
        Catch ex As Exception
            Logit("Citrix Broker Start: " & ex.Message)
            Return False
        End Try
        ' Fixed 5-second wait, then a refreshed status for the log. True is returned whether or
        ' not the service reached Running.
        Thread.Sleep(5000)
        ServiceController.Refresh()
        Logit("The Citrix Broker Service is currently " & ServiceController.Status.ToString())
        Return True
    End Function

    ''' <summary>
    ''' This matches StopRDAgentBootLoader for BrokerAgent: disable, stop, then poll for up to 120
    ''' seconds.
    ''' </summary>
    Public Function StopCitrixBroker()
        ' A failed disable is only logged. The stop below is still attempted.
        Try
            Dim ServiceObj As ManagementObject = New ManagementObject("\\.\root\cimv2:Win32_Service.Name='BrokerAgent'")


            ' Obtain in-parameters for the method

            Dim inParams As ManagementBaseObject = ServiceObj.GetMethodParameters("ChangeStartMode")

            ' Add the input parameters.

            inParams("StartMode") = "Disabled"


            ' Execute the method and obtain the return values.

            Dim ReturnValue As Integer = Convert.ToInt32(ServiceObj.InvokeMethod("ChangeStartMode", inParams, Nothing).Item("returnValue"))
            Logit("Disabled Citrix Broker Service")


            ' Handle errors

            If Not ReturnValue = 0 Then

                Throw New Exception("Citrix Broker Service Disabled error code " & ReturnValue)

            End If
        Catch ex As Exception
            Logit("Citrix Broker Service Disabled error: " & ex.Message)
        End Try


        'Check if Citrix Broker Service exists
        Dim ServiceController As ServiceController
        Try
            ServiceController = New ServiceController("BrokerAgent")
            Logit("Citrix Broker Service is currently " & ServiceController.Status.ToString())
        Catch ex As Exception
            Logit("Citrix Broker Service is not installed. Cannot Stop Service")
            Return False
        End Try

        'Stop the Citrix Broker Service if its Running
        Try
            Dim count As Integer = 0
            If Not ServiceController.Status.Equals(ServiceControllerStatus.Stopped) Then
                Logit("Stopping the Citrix Broker Service")
                ServiceController.Stop()
                ' Up to 240 polls of 500 ms, then the final status is logged whatever it is.
                While Not (ServiceController.Status.Equals(ServiceControllerStatus.Stopped) Or count = 240)
                    Thread.Sleep(500)
                    count += 1
                    ServiceController.Refresh()
                End While
                Logit("Citrix Broker Service Service: " & ServiceController.Status.ToString)
            End If
        Catch ex As Exception
            Logit("Citrix Broker Stop: " & ex.Message)
            Return False
        End Try


        Return True
    End Function

    ''' <summary>
    ''' Always returns True. Errors from the logoff call are swallowed so Main continues to restart
    ''' agents.
    ''' </summary>
    Public Function SessLogOut()
        Dim intRet As Integer = 0
        Logit("Attempting WTS logoff")
        Try
            ' Passes the machine name, the domain part and the account name. A nonzero result is
            ' read as a successful logoff.
            intRet = EnumerateRDUsers.Program.ListUsers(System.Environment.MachineName, str_domain, str_user)
            If intRet <> 0 Then
                Logit("RDPConn: Successfully logged off " & str_domain & "\" & str_user & " Return Code: " & intRet)
            Else
                Logit("RDPConn: Log off failed for " & str_domain & "\" & str_user & " Error Code: " & intRet)
            End If
        Catch
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns 0 in every case. Directory and delete errors are only logged.
    ''' </summary>
    Public Function LogFile()

        ' Logit calls made here still use the bare file name, because the folder is not yet
        ' prefixed.
        If Not System.IO.Directory.Exists(str_LogFolder) Then
            Try
                System.IO.Directory.CreateDirectory(str_LogFolder)
            Catch ex As Exception
                Logit(ex.Message)
            End Try
        End If

        ' From here on str_logfile is the full path, for example
        ' C:\Windows\Temp\VDIWarmUp-SYSTEM.log. Calling this twice would prefix the folder again.
        str_logfile = str_LogFolder & "\" & str_logfile
        If System.IO.File.Exists(str_logfile) Then
            Try
                ' Deleting the previous log means each run of the same user starts a fresh file.
                System.IO.File.Delete(str_logfile)
            Catch ex As Exception
                Logit(ex.Message)
            End Try
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Opens, appends and closes the file for every message, so each entry is on disk even if the
    ''' process ends abruptly. Write failures are swallowed so logging never stops a run.
    ''' </summary>
    Public Sub Logit(ByVal msg As String)
        'Write to logfile
        Try
            Dim logStream As IO.FileStream = New IO.FileStream(str_logfile, System.IO.FileMode.Append, IO.FileAccess.Write)
            Dim logWriter As New IO.StreamWriter(logStream)
            logWriter.Write("Date/Time: " & DateTime.Now.ToString() & " --- " & msg & vbNewLine)
            ' Closing the writer also flushes its buffer.
            logWriter.Close()
            logStream.Close()
        Catch
        End Try
    End Sub


End Module
