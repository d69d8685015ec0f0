' Stand-in for WMI as System.Management shows it: Win32_ComputerSystem's domain membership, read from
' the registry's Tcpip Domain value, and Win32_Service's ChangeStartMode on the services' keys (Store).
Imports Stubs

Namespace System.Management

    Public Class ManagementException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class ManagementBaseObject

        Private ReadOnly properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public Property Item(ByVal propertyName As String) As Object
            Get
                Return properties(propertyName)
            End Get
            Set(value As Object)
                properties(propertyName) = value
            End Set
        End Property

    End Class

    ''' <summary>A Win32_Service instance, such as \\.\root\cimv2:Win32_Service.Name='BrokerAgent'.</summary>
    Public Class ManagementObject
        Inherits ManagementBaseObject

        Private Shared ReadOnly StartModes As String() = {"Boot", "System", "Automatic", "Manual", "Disabled"}
        Private ReadOnly service As String

        Public Sub New(ByVal path As String)
            service = path.Split("'"c)(1)
        End Sub

        ''' <summary>
        ''' Returns an empty object for any methodName, where WMI gives that method's in-parameters.
        ''' </summary>
        Public Function GetMethodParameters(ByVal methodName As String) As ManagementBaseObject
            Return New ManagementBaseObject()
        End Function

        ''' <summary>ChangeStartMode: returnValue 0 for Automatic, Manual or Disabled, 21 (invalid parameter) otherwise.</summary>
        Public Function InvokeMethod(ByVal methodName As String, ByVal inParameters As ManagementBaseObject, ByVal options As Object) As ManagementBaseObject
            ' methodName is ignored, and every call is handled as ChangeStartMode.
            If Read(ServicesKey & service) Is Nothing Then Throw New ManagementException("Not found")
            Dim mode As Integer = Array.IndexOf(StartModes, CStr(inParameters("StartMode")))
            Dim result As New ManagementBaseObject()
            result("returnValue") = If(mode < 2, 21, 0)
            If mode >= 2 Then Write(ServicesKey & service, New Dictionary(Of String, Object) From {{"Start", mode}})
            Return result
        End Function

    End Class

    Public Class ManagementObjectSearcher

        Private ReadOnly query As String

        Public Sub New(ByVal queryString As String)
            query = queryString
        End Sub

        ''' <summary>Answers Win32_ComputerSystem: PartOfDomain and Domain from the stored domain.</summary>
        Public Function [Get]() As List(Of ManagementBaseObject)
            ' Only the class name in the query is checked. The selected properties and any WHERE
            ' clause are ignored, and one object is always returned.
            If query.IndexOf("FROM Win32_ComputerSystem", StringComparison.OrdinalIgnoreCase) < 0 Then Throw New ManagementException("Invalid class")
            Dim parameters = Read(ServicesKey & "Tcpip\Parameters")
            Dim domain As String = If(parameters IsNot Nothing AndAlso parameters.ContainsKey("Domain"), CStr(parameters("Domain")), "")
            Dim computer As New ManagementBaseObject()
            computer("PartOfDomain") = domain <> ""
            computer("Domain") = If(domain = "", "WORKGROUP", domain)
            Return New List(Of ManagementBaseObject) From {computer}
        End Function

    End Class

End Namespace
