' Stand-in for the Remote Desktop ActiveX control (mstscax.dll: MSTSCLib, AxMSTSCLib). It hosts this
' machine only: a logon is checked against the account stand-in and makes a session in the registry
' (Store), which the Remote Desktop Services stand-in can log off.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports Stubs

Namespace MSTSCLib

    Public Enum RemoteSessionActionType
        RemoteSessionActionSnap = 3
    End Enum

    Public Enum ExtendedDisconnectReasonCode
        exDiscReasonNoInfo = 0
        exDiscReasonAPIInitiatedDisconnect = 1
        exDiscReasonAPIInitiatedLogoff = 2
    End Enum

    Public Enum ControlCloseStatus
        controlCloseCanProceed = 0
        controlCloseWaitForEvents = 1
    End Enum

    Public Interface IMsRdpClientAdvancedSettings8
        WriteOnly Property ClearTextPassword As String
    End Interface

    Public Interface MsRdpClient10NotSafeForScripting
        Property Server As String
        Property Domain As String
        Property UserName As String
        ReadOnly Property AdvancedSettings9 As IMsRdpClientAdvancedSettings8
        ReadOnly Property Connected As Short
        ReadOnly Property ConnectedStatusText As String
        ReadOnly Property ExtendedDisconnectReason As ExtendedDisconnectReasonCode
        Sub Connect()
        Sub SendRemoteAction(ByVal actionType As RemoteSessionActionType)
        Function RequestClose() As ControlCloseStatus
    End Interface

End Namespace

Namespace AxMSTSCLib

    Public Class AxMsRdpClient10NotSafeForScripting
        Inherits Control
        Implements ISupportInitialize, MSTSCLib.MsRdpClient10NotSafeForScripting, MSTSCLib.IMsRdpClientAdvancedSettings8

        ''' <summary>
        ''' OnDisconnected, OnLogonError and OnConfirmClose carry plain EventArgs here, where the
        ''' real control passes argument objects with the reason, error code or close choice.
        ''' OnFatalError, OnWarning, the authentication warning events and OnIdleTimeoutNotification
        ''' are never raised.
        ''' </summary>
        Public Event OnConnecting As EventHandler
        Public Event OnLoginComplete As EventHandler
        Public Event OnLogonError As EventHandler
        Public Event OnDisconnected As EventHandler
        Public Event OnFatalError As EventHandler
        Public Event OnWarning As EventHandler
        Public Event OnAuthenticationWarningDisplayed As EventHandler
        Public Event OnAuthenticationWarningDismissed As EventHandler
        Public Event OnIdleTimeoutNotification As EventHandler
        Public Event OnConfirmClose As EventHandler

        ' 0 disconnected, 1 connected, 2 connecting, as the real control reports.
        Private state As Short
        Private statusText As String = ""
        Private reason As MSTSCLib.ExtendedDisconnectReasonCode
        Private password As String
        Private sessionKey As String
        ' Carries the logon, and the watch on the session, on the window's thread.
        Private WithEvents poll As New Timer() With {.Interval = 500}

        Public Property OcxState As AxHost.State
        Public Property Server As String Implements MSTSCLib.MsRdpClient10NotSafeForScripting.Server
        Public Property Domain As String Implements MSTSCLib.MsRdpClient10NotSafeForScripting.Domain
        Public Property UserName As String Implements MSTSCLib.MsRdpClient10NotSafeForScripting.UserName

        Public Function GetOcx() As Object
            ' Returns the control itself, where AxHost.GetOcx returns the underlying ActiveX
            ' object.
            Return Me
        End Function

        Public ReadOnly Property AdvancedSettings9 As MSTSCLib.IMsRdpClientAdvancedSettings8 Implements MSTSCLib.MsRdpClient10NotSafeForScripting.AdvancedSettings9
            Get
                Return Me
            End Get
        End Property

        Private WriteOnly Property ClearTextPassword As String Implements MSTSCLib.IMsRdpClientAdvancedSettings8.ClearTextPassword
            Set(value As String)
                password = value
            End Set
        End Property

        Public ReadOnly Property Connected As Short Implements MSTSCLib.MsRdpClient10NotSafeForScripting.Connected
            Get
                Return state
            End Get
        End Property

        Public ReadOnly Property ConnectedStatusText As String Implements MSTSCLib.MsRdpClient10NotSafeForScripting.ConnectedStatusText
            Get
                Return statusText
            End Get
        End Property

        Public ReadOnly Property ExtendedDisconnectReason As MSTSCLib.ExtendedDisconnectReasonCode Implements MSTSCLib.MsRdpClient10NotSafeForScripting.ExtendedDisconnectReason
            Get
                Return reason
            End Get
        End Property

        Public Sub Connect() Implements MSTSCLib.MsRdpClient10NotSafeForScripting.Connect
            SetState(2, "Connecting")
            RaiseEvent OnConnecting(Me, EventArgs.Empty)
            poll.Start()
        End Sub

        ''' <summary>Only while connected; the stand-in reports each action on standard error.</summary>
        Public Sub SendRemoteAction(ByVal actionType As MSTSCLib.RemoteSessionActionType) Implements MSTSCLib.MsRdpClient10NotSafeForScripting.SendRemoteAction
            If state <> 1 Then Throw New COMException("Unspecified error", &H80004005)
            Console.Error.WriteLine("Remote action: " & actionType.ToString())
        End Sub

        Public Function RequestClose() As MSTSCLib.ControlCloseStatus Implements MSTSCLib.MsRdpClient10NotSafeForScripting.RequestClose
            BeginInvoke(New MethodInvoker(Sub() RaiseEvent OnConfirmClose(Me, EventArgs.Empty)))
            Return MSTSCLib.ControlCloseStatus.controlCloseWaitForEvents
        End Function

        Private Sub Poll_Tick(sender As Object, e As EventArgs) Handles poll.Tick
            If state = 2 Then
                LogOn()
            ElseIf state = 1 AndAlso Read(sessionKey) Is Nothing Then
                Disconnect(MSTSCLib.ExtendedDisconnectReasonCode.exDiscReasonAPIInitiatedLogoff, "Logged off")
            End If
        End Sub

        ''' <summary>
        ''' Logs Domain\UserName on to this machine: the account must exist, the password match, and
        ''' the account be in Administrators or Remote Desktop Users.
        ''' </summary>
        Private Sub LogOn()
            If Not IsThisMachine(Server) Then
                Disconnect(MSTSCLib.ExtendedDisconnectReasonCode.exDiscReasonNoInfo, "The remote computer could not be found")
                Return
            End If
            ' Only a domain naming this machine passes, so domain accounts never log on here. The
            ' account is also checked against the local store rather than by the remote computer.
            If Not IsThisMachine(Domain) OrElse Not LocalAccount.PasswordMatches(UserName, password) OrElse
               Not (LocalAccount.IsMember(UserName, "Administrators") OrElse LocalAccount.IsMember(UserName, "Remote Desktop Users")) Then
                statusText = "The logon attempt failed"
                RaiseEvent OnLogonError(Me, EventArgs.Empty)
                Disconnect(MSTSCLib.ExtendedDisconnectReasonCode.exDiscReasonNoInfo, statusText)
                Return
            End If
            Dim id As Integer = SubKeys(SessionsKey).Select(Function(name) CInt(name)).DefaultIfEmpty(0).Max() + 1
            sessionKey = SessionsKey & id
            Write(sessionKey, New Dictionary(Of String, Object) From {{"UserName", UserName}, {"DomainName", Domain}, {"State", "Active"}})
            SetState(1, "Connected")
            RaiseEvent OnLoginComplete(Me, EventArgs.Empty)
        End Sub

        Private Sub Disconnect(ByVal why As MSTSCLib.ExtendedDisconnectReasonCode, ByVal text As String)
            poll.Stop()
            reason = why
            SetState(0, text)
            RaiseEvent OnDisconnected(Me, EventArgs.Empty)
        End Sub

        Private Sub SetState(ByVal value As Short, ByVal text As String)
            state = value
            statusText = text
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            ' Draws the server, the account and the status as text, where the real control shows
            ' the remote desktop.
            e.Graphics.DrawString(Server & Environment.NewLine & Domain & "\" & UserName & Environment.NewLine & statusText, Font, Brushes.Black, 10, 10)
        End Sub

        ''' <summary>Closing the window disconnects the control and leaves its session Disconnected.</summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                poll.Dispose()
                If state = 1 AndAlso Read(sessionKey) IsNot Nothing Then
                    Write(sessionKey, New Dictionary(Of String, Object) From {{"State", "Disconnected"}})
                End If
                state = 0
            End If
            MyBase.Dispose(disposing)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

    End Class

End Namespace
