Imports System.Threading
Imports MSTSCLib
Partial Public Class Form1

    Private rdpClient As MSTSCLib.MsRdpClient10NotSafeForScripting
    Dim status As Integer = 0
    Dim monitorTask As Task

    ''' <summary>
    ''' On start fills in the labels
    ''' and starts the connecton to the RDP session
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Label_VM.Text = Environment.MachineName
        Label_State.Text = "Starting"
        ' Shows the full timeout until RDPMonitor starts counting down.
        Label_Timeout.Text = RDPTimeout.ToString
        RDPConnect()

    End Sub

    ''' <summary>
    ''' Joins the control's events to their handlers, logs str_user on to this machine with the
    ''' password Module1 has just set, and starts watching the connection
    ''' </summary>
    ''' <returns></returns>
    Function RDPConnect()

        rdpClient = CType(AxMsRdpClient10NotSafeForScripting1.GetOcx(), MsRdpClient10NotSafeForScripting)
        AddHandler AxMsRdpClient10NotSafeForScripting1.OnConnecting, AddressOf OnConnecting
        AddHandler AxMsRdpClient10NotSafeForScripting1.OnLoginComplete, AddressOf Rdplogon
        AddHandler AxMsRdpClient10NotSafeForScripting1.OnLogonError, AddressOf OnLogonError
        AddHandler AxMsRdpClient10NotSafeForScripting1.OnDisconnected, AddressOf OnDisconn
        AddHandler AxMsRdpClient10NotSafeForScripting1.OnFatalError, AddressOf OnFatal
        AddHandler AxMsRdpClient10NotSafeForScripting1.OnWarning, AddressOf OnWarning
        AddHandler AxMsRdpClient10NotSafeForScripting1.OnAuthenticationWarningDisplayed, AddressOf OnAuthWarn
        AddHandler AxMsRdpClient10NotSafeForScripting1.OnAuthenticationWarningDismissed, AddressOf OnAuthWarnDismiss
        AddHandler AxMsRdpClient10NotSafeForScripting1.OnIdleTimeoutNotification, AddressOf OnIdle
        AddHandler AxMsRdpClient10NotSafeForScripting1.OnConfirmClose, AddressOf CloseDown

        rdpClient.Server = str_machine
        rdpClient.Domain = str_domain
        rdpClient.UserName = str_user
        rdpClient.AdvancedSettings9.ClearTextPassword = strpwd
        rdpClient.Connect()

        monitorTask = RDPConnMonitor()

        Return 0

    End Function

    ''' <summary>
    ''' Clearing both references and collecting lets the ActiveX control be released before the form
    ''' goes. Errors are swallowed so closing always proceeds.
    ''' </summary>
    Private Sub Form1_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        Try
            rdpClient = Nothing
            AxMsRdpClient10NotSafeForScripting1 = Nothing
            GC.Collect()
        Catch ex As Exception

        End Try

    End Sub

    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

    End Sub

    '' @desc:  Handles logon errors (such as password expired etc)
    ''' <summary>
    ''' Implements handling for logon errors - logs the connection state and its status text
    ''' </summary>
    ''' <returns></returns>
    Function OnLogonError()

        Logit("logon Error: " & rdpClient.Connected.ToString & " " & rdpClient.ConnectedStatusText.ToString)

    End Function

    ''' <summary>
    ''' Occurs when the Idle Timeoutvalue is reached
    ''' </summary>
    ''' <returns></returns>
    Function OnIdle()
        Logit("IdleTimeout reached")
    End Function

    ''' <summary>
    ''' Successful logon - updates the state and starts monitoring the session
    ''' </summary>
    ''' <returns></returns>
    Function Rdplogon()

        Label_State.ForeColor = Color.Green
        Label_State.Text = "Logged On"

        Logit("Logon State: " & rdpClient.Connected.ToString)

        Logit("RDPConn: " & str_domain & "\" & str_user & " successfully logged on")

        '@desc  Monitors the session and closes it after the rdp timeout value.
        monitorTask = RDPMonitor()

        Return 0

    End Function

    '' @desc:  This can be called either through a scripted or a manual logoff procedure
    ''' <summary>
    ''' Handles user logoff disconnects and exit
    ''' </summary>
    ''' <returns></returns>
    Function SessLogOut()

        Logit("Attempting WTS logoff")
        Label_State.ForeColor = Color.Red
        Label_State.Text = "Logging Off"

        ' ListUsers receives this machine's name with the stored domain and user. Its return code
        ' is logged either way.
        status = EnumerateRDUsers.Program.ListUsers(Environment.MachineName, str_domain, str_user)

        If status <> 0 Then
            Logit("RDPConn: Successfully logged off " & str_domain & "\" & str_user & " Return Code: " & status)
        Else
            Logit("RDPConn: Log off failed for " & str_domain & "\" & str_user & " Error Code: " & status)
        End If

        ' The form closes whether or not the logoff succeeded.
        Close()

    End Function

    '' @desc:  Disconnect procedure we need to potentially add additional information here later
    ''' <summary>
    ''' Handles clean disconnects
    ''' </summary>
    ''' <returns></returns>
    Function OnDisconn()

        ''@desc:  a disconnect from the server - yes we know, if we have arrived here - we have a problem
        ''sleeps for a few seconds to make sure that the logout function in the profile
        ''Has fired correctly

        Thread.Sleep(2000)

        Logit("RDPConn: Attempting to Log off " & str_domain & "\" & str_user)

        Logit("Disconnect reason: " & rdpClient.ExtendedDisconnectReason.ToString)
        Label_State.ForeColor = Color.Red
        Label_State.Text = "Logging Off"

        Dim i As Short = rdpClient.Connected

        Logit("Disconnecting State: " & rdpClient.Connected.ToString)

        ' Close is reached only once Connected reads 0. The loop has no count limit and blocks the
        ' calling thread while it waits.
        Do Until i = 0
            i = rdpClient.Connected
            Logit("Disconnecting State: " & rdpClient.Connected.ToString)
            Thread.Sleep(1000)
        Loop

        Close()

        Return 0

    End Function

    ''@desc - An authentication warning dialog box is displayed
    ''' <summary>
    ''' Handles authentication warnings - logs them
    ''' </summary>
    ''' <returns></returns>
    Function OnAuthWarn()

        Logit("Authentication Warning - Exit")

        Return 0

    End Function

    ''@desc - Authentication warning dialogue box is dismissed
    ''' <summary>
    ''' Presently untested
    ''' </summary>
    ''' <returns></returns>
    Function OnAuthWarnDismiss()
        Logit("authdismiss")
        Return 0
    End Function

    ''@desc - Fatal error handler shuts down the client
    ''' <summary>
    ''' Handles transport connection errors
    ''' </summary>
    ''' <returns></returns>
    Function OnFatal()

        Logit("Fatal Warning - Exit")

        Close()

        Return 0

    End Function

    ''@desc - Handles logon warnings
    ''' <summary>
    ''' Handles logon warnings - logs them
    ''' </summary>
    ''' <returns></returns>
    Function OnWarning()

        Logit("Logon Warning - Exit")
        Return 0

    End Function


    ''@desc - Handles connecting state
    ''' <summary>
    ''' Logs the connection state and updates the labels while connecting
    ''' </summary>
    ''' <returns></returns>
    Function OnConnecting()

        Logit("Connecting State: " & rdpClient.Connected.ToString)
        Label_State.ForeColor = Color.Orange
        Label_State.Text = "Connecting"
        ' 999 is shown while connecting because no countdown runs until logon.
        Label_Timeout.Text = "999"

        Return 0

    End Function

    ''' <summary>
    ''' Closes down the application
    ''' </summary>
    ''' <returns></returns>
    Function CloseDown()

        Logit("Closing Down")
        ' Blocks the calling thread for 1.5 seconds before Close.
        Thread.Sleep(1500)

        Close()

        Return 0

    End Function

    ''' <summary>
    ''' Function for monitoring the active state of an RDP connection
    ''' Polls the session in background according to timeout definition
    ''' </summary>
    ''' <returns></returns>
    Async Function RDPMonitor() As Task

        ' The body runs on a thread-pool thread, so it hands each change to the labels and the form
        ' to the window's thread. Rdplogon stores the task without awaiting it, so the logon handler
        ' returns at once.
        Await Task.Run(Sub()

                           ' Any exception ends monitoring: it is logged, and the form closes
                           ' with the session marked for logoff.
                           Try

                               Dim sessmoncurrstate As Integer = rdpClient.Connected
                               Logit("RDPMonnState: " & sessmoncurrstate.ToString)
                               Dim i As Integer = 0

                               BeginInvoke(New MethodInvoker(Sub()
                                                                 Label_State.ForeColor = Color.Green
                                                                 Label_State.Text = "Connected"
                                                             End Sub))

                               ' Each pass sleeps one second, so i counts seconds. A timeout of 0
                               ' skips the loop. A negative one never equals i, so only a
                               ' Connected value of 0 ends it.
                               Do Until sessmoncurrstate = 0 Or i = RDPTimeout

                                   ''@desc polls the connection until an error occurs, a disconnect or an exit occurs

                                   sessmoncurrstate = rdpClient.Connected
                                   Logit("Session state: " & sessmoncurrstate.ToString & "." & i)
                                   i += 1

                                   '' @desc:  Updates the timeout field on the warmup form with the seconds remaining
                                   Dim remaining As String = (CInt(RDPTimeout) - i).ToString
                                   BeginInvoke(New MethodInvoker(Sub() Label_Timeout.Text = remaining))

                                   ''@desc - Polls every 1 second
                                   Thread.Sleep(1000)

                                   ''@desc - This attempts to wake up the VM display after 30 seconds by sending a remote action to the VM.
                                   If i = 30 Then
                                       Try
                                           rdpClient.SendRemoteAction(RemoteSessionActionType.RemoteSessionActionSnap)
                                       Catch ex As Exception
                                       End Try
                                   End If

                                   If i = 40 Then
                                       Try
                                           rdpClient.SendRemoteAction(RemoteSessionActionType.RemoteSessionActionSnap)
                                       Catch ex As Exception
                                       End Try
                                   End If

                                   sessmoncurrstate = rdpClient.Connected

                               Loop

                               ' Only reached with a live connection when the counter hit
                               ' RDPTimeout. endsession = 1 marks this close as a timeout.
                               If sessmoncurrstate <> 0 Then
                                   BeginInvoke(New MethodInvoker(Sub() Label_State.ForeColor = Color.Blue))
                                   Logit("RDP Timeout exceeded: " & RDPTimeout)
                                   endsession = 1
                                   BeginInvoke(New MethodInvoker(AddressOf Close))
                               End If

                           Catch ex As Exception

                               Logit("RDP Monitor: " & ex.Message)
                               endsession = 1
                               BeginInvoke(New MethodInvoker(AddressOf Close))

                           End Try

                       End Sub)

    End Function

    ''' <summary>
    ''' Function for monitoring the connection state of an RDP connection
    ''' </summary>
    ''' <returns></returns>
    Async Function RDPConnMonitor() As Task

        Await Task.Run(Sub()

                           ' Declared outside the Try so the check below sees the last value read.
                           ' It stays 0 if the first read throws.
                           Dim sessconncurrstate As Integer

                           Try

                               sessconncurrstate = rdpClient.Connected
                               ''@desc - As above
                               Logit("RDP ConnectingState: " & sessconncurrstate.ToString)
                               Dim i As Integer = 0

                               BeginInvoke(New MethodInvoker(Sub() Label_State.Text = "Connecting"))

                               ' Polls every 2 seconds for at most 10 passes, about 20 seconds,
                               ' until Connected reads 1.
                               Do Until sessconncurrstate = 1 Or i = 10
                                   sessconncurrstate = rdpClient.Connected
                                   Logit("Session state: " & sessconncurrstate.ToString & "." & i)
                                   i += 1
                                   BeginInvoke(New MethodInvoker(Sub() Label_Timeout.Text = "999"))
                                   Thread.Sleep(2000)
                               Loop

                           Catch ex As Exception

                               Logit("RDP Connecting: " & ex.Message)

                           End Try

                           ' Runs even after an exception. Only a final reading of 2 asks the
                           ' control to close.
                           If sessconncurrstate = 2 Then
                               Logit("RDP Connecting Timeout exceeded: " & RDPTimeout)
                               endsession = 1
                               rdpClient.RequestClose()
                           End If

                       End Sub)

    End Function


End Class
