Imports System.IO
Imports System.Xml.Linq

''' <summary>
''' One try of the program as its users start it: a copy of the built program in a folder of its
''' own, which is the working folder and holds its registry (MONO_REGISTRY_PATH) and its logs.
''' </summary>
Public NotInheritable Class Machine
    Implements IDisposable

    Public Const Settings As String = "Software\Quavavex\VDIWarmUp\Settings"
    Public Const Account As String = "SOFTWARE\Stubs\Accounts\VDIWarmUp"
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "vdiwarmup-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Folder)
        For Each file As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            If file.EndsWith(".dll") OrElse Path.GetFileName(file).StartsWith("VDIWarmUp.exe") Then IO.File.Copy(file, Path.Combine(Folder, Path.GetFileName(file)))
        Next
    End Sub

    ''' <summary>Runs the program as that user and returns what it printed, standard error included,
    ''' once it and any process it started have ended.</summary>
    Public Function Run(ByVal user As String, ByVal switch As String) As String
        Dim start As New ProcessStartInfo("mono", "VDIWarmUp.exe " & switch) With {
            .UseShellExecute = False, .WorkingDirectory = Folder, .RedirectStandardOutput = True, .RedirectStandardError = True}
        start.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(Folder, "registry")
        start.EnvironmentVariables("USER") = user
        Using program As Process = Process.Start(start)
            Dim errors = program.StandardError.ReadToEndAsync()
            Dim output = program.StandardOutput.ReadToEndAsync()
            Assert.True(output.Wait(TimeSpan.FromMinutes(4)) AndAlso errors.Wait(TimeSpan.FromMinutes(1)), "the run did not end")
            Return output.Result & errors.Result
        End Using
    End Function

    Public Function Log(ByVal user As String) As String
        Return IO.File.ReadAllText(Path.Combine(Folder, "C:\Windows\Temp\VDIWarmUp-" & user & ".log"))
    End Function

    Private Function KeyFolder(ByVal key As String) As String
        Return Path.Combine(Folder, "registry", "LocalMachine", key.ToLowerInvariant().Replace("\", "/"))
    End Function

    ''' <summary>Writes a key with the given names and values, as Mono keeps it in files.</summary>
    Public Sub SetKey(ByVal key As String, ParamArray namesAndValues As Object())
        Dim values As New XElement("values")
        For i As Integer = 0 To namesAndValues.Length - 1 Step 2
            values.Add(New XElement("value", New XAttribute("name", namesAndValues(i)),
                New XAttribute("type", If(TypeOf namesAndValues(i + 1) Is Integer, "int", "string")), namesAndValues(i + 1)))
        Next
        Directory.CreateDirectory(KeyFolder(key))
        values.Save(Path.Combine(KeyFolder(key), "values.xml"))
    End Sub

    ''' <summary>The value as the run left it; Nothing when the key or the value is missing.</summary>
    Public Function Value(ByVal key As String, ByVal name As String) As String
        Dim file As String = Path.Combine(KeyFolder(key), "values.xml")
        If Not IO.File.Exists(file) Then Return Nothing
        Return XElement.Load(file).Elements("value").Where(Function(v) v.@name = name).Select(Function(v) v.Value).FirstOrDefault()
    End Function

    Public Function KeyExists(ByVal key As String) As Boolean
        Return Directory.Exists(KeyFolder(key))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

End Class
