''' <summary>
''' Checks that a missing or unknown switch makes the program print and log all four switches and
''' skip normal processing.
''' </summary>
Public Class UsageTests

    <Fact>
    Public Sub NoSwitchOrAnUnknownOnePrintsAndLogsTheFourSwitches()
        Using machine As New Machine()
            ' An empty switch still leaves a trailing space after "VDIWarmUp.exe" in the command
            ' line.
            For Each switch As String In {"", "/nonsense"}
                Dim output As String = machine.Run("admin", switch)
                For Each known As String In {"/config - ", "/launch - ", "/test - ", "/delete - "}
                    Assert.Contains(known, output)
                    Assert.Contains(known, machine.Log("admin"))
                Next
                Assert.DoesNotContain("Processing complete", output)
            Next
        End Using
    End Sub

End Class
