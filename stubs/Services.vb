' Stand-in for the Service Control Manager as System.ServiceProcess shows it. A service is installed
' when its key exists in the registry (Store): Start as on Windows (2 Automatic, 3 Manual,
' 4 Disabled) and Status, Running or Stopped.
Imports Stubs

Namespace System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        Running = 4
    End Enum

    Public Class ServiceController

        Private ReadOnly name As String
        Private current As ServiceControllerStatus?

        Public Sub New(ByVal name As String)
            Me.name = name
        End Sub

        ''' <summary>Read from the store once, until Refresh.</summary>
        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                If Not current.HasValue Then
                    current = If(CStr(Installed()("Status")) = "Running", ServiceControllerStatus.Running, ServiceControllerStatus.Stopped)
                End If
                Return current.Value
            End Get
        End Property

        Public Sub Start()
            If CInt(Installed()("Start")) = 4 Then Throw New InvalidOperationException("Cannot start service " & name & " on computer '.'. The service cannot be started because it is disabled.")
            SetStatus("Running")
        End Sub

        Public Sub [Stop]()
            Installed()
            SetStatus("Stopped")
        End Sub

        Public Sub Refresh()
            current = Nothing
        End Sub

        Private Function Installed() As Dictionary(Of String, Object)
            Dim values = Read(ServicesKey & name)
            If values Is Nothing Then Throw New InvalidOperationException("Service " & name & " was not found on computer '.'.")
            Return values
        End Function

        Private Sub SetStatus(ByVal status As String)
            Write(ServicesKey & name, New Dictionary(Of String, Object) From {{"Status", status}})
        End Sub

    End Class

End Namespace
