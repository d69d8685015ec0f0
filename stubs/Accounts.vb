' Stand-in for Windows' local account database as ADSI's WinNT provider shows it: what
' GetObject("WinNT://...") returns. Accounts and group members live in the registry (Store).
Imports System.Runtime.InteropServices
Imports Stubs

''' <summary>
''' Takes the place of Interaction.GetObject for WinNT:// paths; any other path goes on to it.
''' </summary>
Public Module WinNTProvider

    Public Function GetObject(ByVal PathName As String) As Object
        If PathName IsNot Nothing AndAlso PathName.StartsWith("WinNT://", StringComparison.OrdinalIgnoreCase) Then
            If IsThisMachine(PathName.Substring(8).Split(","c)(0)) Then Return New LocalComputer()
            Throw New COMException("The network path was not found.", &H80070035)
        End If
        Return Interaction.GetObject(PathName)
    End Function

End Module

Namespace Stubs

    Public Class LocalComputer

        Private Shared ReadOnly BuiltInGroups As String() = {"Administrators", "Remote Desktop Users"}

        Public Function GetObject(ByVal className As String, ByVal name As String) As Object
            If String.Equals(className, "user", StringComparison.OrdinalIgnoreCase) Then
                If Read(AccountsKey & name) Is Nothing Then Throw New COMException("The user name could not be found.", &H800708AD)
                Return New LocalAccount(name, False)
            End If
            ' Every class other than user is looked up as a group here, where ADSI binds an object
            ' of the class named.
            If Not BuiltInGroups.Contains(name, StringComparer.OrdinalIgnoreCase) AndAlso Read(GroupsKey & name) Is Nothing Then
                Throw New COMException("The group name could not be found.", &H800708AC)
            End If
            Return New LocalGroup(name)
        End Function

        ''' <summary>
        ''' className is ignored and a user account is always made, where ADSI creates an object of
        ''' the class named.
        ''' </summary>
        Public Function Create(ByVal className As String, ByVal name As String) As Object
            Return New LocalAccount(name, True)
        End Function

        ''' <summary>Removes the account and its group memberships.</summary>
        Public Sub Delete(ByVal className As String, ByVal name As String)
            If Read(AccountsKey & name) Is Nothing Then Throw New COMException("The user name could not be found.", &H800708AD)
            Remove(AccountsKey & name)
            For Each group As String In SubKeys(GroupsKey)
                RemoveValue(GroupsKey & group, name)
            Next
        End Sub

    End Class

    Public Class LocalAccount

        Private ReadOnly name As String
        Private isNew As Boolean
        Private ReadOnly values As Dictionary(Of String, Object)

        Friend Sub New(ByVal name As String, ByVal isNew As Boolean)
            Me.name = name
            Me.isNew = isNew
            ' A new account's flags are those Windows gives: a normal account with a logon script.
            values = If(isNew, New Dictionary(Of String, Object) From {{"UserFlags", &H201}}, Read(AccountsKey & name))
        End Sub

        Public Sub SetPassword(ByVal password As String)
            values("Password") = password
        End Sub

        Public Sub Put(ByVal name As String, ByVal value As Object)
            values(name) = value
        End Sub

        Public Function [Get](ByVal name As String) As Object
            Return values(name)
        End Function

        Public Sub SetInfo()
            If isNew AndAlso Read(AccountsKey & name) IsNot Nothing Then Throw New COMException("The account already exists.", &H800708B0)
            Write(AccountsKey & name, values)
            isNew = False
        End Sub

        ''' <summary>True when the account exists and has that password.</summary>
        Friend Shared Function PasswordMatches(ByVal name As String, ByVal password As String) As Boolean
            Dim stored = Read(AccountsKey & name)
            Return stored IsNot Nothing AndAlso String.Equals(CStr(stored("Password")), password)
        End Function

        Friend Shared Function IsMember(ByVal name As String, ByVal group As String) As Boolean
            Dim members = Read(GroupsKey & group)
            Return members IsNot Nothing AndAlso members.ContainsKey(name)
        End Function

    End Class

    Public Class LocalGroup

        Private ReadOnly name As String

        Friend Sub New(ByVal name As String)
            Me.name = name
        End Sub

        ''' <summary>Adds the account that a WinNT://machine/user path names.</summary>
        Public Sub Add(ByVal path As String)
            Dim parts As String() = path.Substring(8).Split("/"c)
            If Not IsThisMachine(parts(0)) OrElse Read(AccountsKey & parts(1)) Is Nothing Then
                Throw New COMException("There is no such user.", &H80070525)
            End If
            If LocalAccount.IsMember(parts(1), name) Then Throw New COMException("The specified account name is already a member of the group.", &H80070562)
            Write(GroupsKey & name, New Dictionary(Of String, Object) From {{parts(1), path}})
        End Sub

    End Class

End Namespace
