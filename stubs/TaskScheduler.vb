' Stand-in for Windows' Task Scheduler as its managed wrapper (Microsoft.Win32.TaskScheduler) shows it.
' Each task's definition, and the password it was registered with, live in the registry (Store).
' Nothing fires a boot trigger here; Run starts a task's action.
Imports System.Runtime.InteropServices
Imports Stubs

Namespace Microsoft.Win32.TaskScheduler

    Public Enum TaskLogonType
        None = 0
        Password = 1
        ServiceAccount = 5
    End Enum

    Public Enum TaskRunLevel
        LUA = 0
        Highest = 1
    End Enum

    Public Enum TaskCreation
        Create = 2
        Update = 4
        CreateOrUpdate = 6
    End Enum

    Public Class TaskService
        Implements IDisposable

        Public ReadOnly Property RootFolder As New TaskFolder()

        ''' <summary>The registered task, or Nothing when there is none of that name.</summary>
        Public Function GetTask(ByVal taskPath As String) As Task
            Dim values = Read(TasksKey & taskPath)
            If values Is Nothing Then Return Nothing
            Dim td As New TaskDefinition()
            td.RegistrationInfo.Description = CStr(values("Description"))
            td.Settings.Enabled = CBool(values("Enabled"))
            td.Settings.ExecutionTimeLimit = TimeSpan.Parse(CStr(values("ExecutionTimeLimit")))
            If CStr(values("BootDelay")) <> "" Then td.Triggers.Add(New BootTrigger() With {.Delay = TimeSpan.Parse(CStr(values("BootDelay")))})
            td.Actions.Add(New ExecAction(CStr(values("Path")), CStr(values("Arguments")), CStr(values("WorkingDirectory"))))
            td.Principal.UserId = CStr(values("UserId"))
            td.Principal.LogonType = CType(values("LogonType"), TaskLogonType)
            td.Principal.RunLevel = CType(values("RunLevel"), TaskRunLevel)
            Return New Task(td, CStr(values("Password")))
        End Function

        Public Function NewTask() As TaskDefinition
            Return New TaskDefinition()
        End Function

        ''' <summary>
        ''' Does nothing here, whereas the wrapper's TaskService releases its connection to the Task
        ''' Scheduler.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Class TaskDefinition
        Public ReadOnly Property RegistrationInfo As New TaskRegistrationInfo()
        Public ReadOnly Property Settings As New TaskSettings()
        Public ReadOnly Property Triggers As New List(Of BootTrigger)
        Public ReadOnly Property Actions As New List(Of ExecAction)
        Public ReadOnly Property Principal As New TaskPrincipal()
    End Class

    Public Class TaskRegistrationInfo
        Public Property Description As String
    End Class

    Public Class TaskSettings
        Public Property Enabled As Boolean = True
        Public Property ExecutionTimeLimit As TimeSpan = TimeSpan.FromDays(3)
    End Class

    Public Class TaskPrincipal
        Public Property UserId As String
        Public Property LogonType As TaskLogonType
        Public Property RunLevel As TaskRunLevel
    End Class

    Public Class BootTrigger
        Public Property Delay As TimeSpan
    End Class

    Public Class ExecAction
        Public Property Path As String
        Public Property Arguments As String
        Public Property WorkingDirectory As String

        Public Sub New(ByVal path As String, ByVal arguments As String, ByVal workingDirectory As String)
            Me.Path = path
            Me.Arguments = arguments
            Me.WorkingDirectory = workingDirectory
        End Sub
    End Class

    Public Class Task

        Private ReadOnly password As String
        Public ReadOnly Property Definition As TaskDefinition

        Friend Sub New(ByVal definition As TaskDefinition, ByVal password As String)
            Me.Definition = definition
            Me.password = password
        End Sub

        ''' <summary>
        ''' Starts the task's action as its principal (USER set to its user) and does not wait for it.
        ''' A password that no longer matches the account's starts nothing.
        ''' </summary>
        Public Sub Run()
            If Definition.Principal.LogonType = TaskLogonType.Password AndAlso Not LocalAccount.PasswordMatches(Definition.Principal.UserId, password) Then
                Throw New COMException("The user name or password is incorrect.", &H8007052E)
            End If
            ' Only the first action runs, and the process starts under the current account with
            ' USER set, not as the principal as Task Scheduler would. No execution time limit is
            ' enforced.
            Dim action As ExecAction = Definition.Actions(0)
            Dim start As New ProcessStartInfo(action.Path.Trim(""""c).Replace("\"c, "/"c), action.Arguments) With {
                .UseShellExecute = False, .WorkingDirectory = action.WorkingDirectory}
            start.EnvironmentVariables("USER") = Definition.Principal.UserId
            Process.Start(start)
        End Sub

    End Class

    Public Class TaskFolder

        ''' <summary>
        ''' Stores the whole definition under the task's name. A task that logs on with a password is
        ''' refused unless that account exists with that password.
        ''' </summary>
        Public Function RegisterTaskDefinition(ByVal path As String, ByVal definition As TaskDefinition, ByVal createType As TaskCreation, ByVal userId As String, ByVal password As String, ByVal logonType As TaskLogonType, ByVal sddl As String) As Task
            ' createType and sddl are ignored, so an existing task is overwritten even for Create,
            ' and Update makes a task that did not exist. Only the first action and the first
            ' trigger's delay are stored.
            If logonType = TaskLogonType.Password AndAlso Not LocalAccount.PasswordMatches(userId, password) Then
                Throw New COMException("The user name or password is incorrect.", &H8007052E)
            End If
            Dim action As ExecAction = definition.Actions(0)
            Write(TasksKey & path, New Dictionary(Of String, Object) From {
                {"Description", definition.RegistrationInfo.Description},
                {"Enabled", definition.Settings.Enabled.ToString()},
                {"ExecutionTimeLimit", definition.Settings.ExecutionTimeLimit.ToString()},
                {"BootDelay", If(definition.Triggers.Count > 0, definition.Triggers(0).Delay.ToString(), "")},
                {"Path", action.Path}, {"Arguments", action.Arguments}, {"WorkingDirectory", action.WorkingDirectory},
                {"UserId", userId}, {"LogonType", CInt(logonType)}, {"RunLevel", CInt(definition.Principal.RunLevel)},
                {"Password", If(password, "")}})
            Return New Task(definition, password)
        End Function

        Public Sub DeleteTask(ByVal name As String, ByVal exceptionOnNotExists As Boolean)
            If exceptionOnNotExists AndAlso Read(TasksKey & name) Is Nothing Then Throw New IO.FileNotFoundException("The task does not exist.", name)
            Remove(TasksKey & name)
        End Sub

    End Class

End Namespace
