' Each test runs the built program with mono, as Dr_Pro3 starts it, in a temp folder of its own.
Public Class ModMainTests

    ''' <summary>
    ''' Four steps up from the test output folder reach the folder holding src and stubs; the
    ''' trailing separator lets later paths be joined with &amp;.
    ''' </summary>
    Private ReadOnly sRoot As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../"))
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own empty folder.
    ''' </summary>
    Private ReadOnly sDir As String = Directory.CreateTempSubdirectory().FullName
    Private ReadOnly sTmp As String = Directory.CreateDirectory(Path.Combine(sDir, "tmp")).FullName
    Private ReadOnly sMDB As String = Path.Combine(sDir, "data.mdb")

    ' Returns what the program and Dr_Pro3's stand-in wrote to standard output.
    Private Function Run(ParamArray args() As String) As String
        Dim psi As New ProcessStartInfo("mono") With {.RedirectStandardOutput = True}
        psi.ArgumentList.Add(sRoot & "src/bin/Debug/net48/OptimizeMDB.exe")
        For Each sArg In args
            psi.ArgumentList.Add(sArg)
        Next
        ' Pointing TMPDIR at sTmp makes the program's temp folder one the tests can inspect.
        psi.Environment("TMPDIR") = sTmp
        Using p = Process.Start(psi)
            ' Reading begins before the wait so a full output pipe cannot stall the child.
            Dim output = p.StandardOutput.ReadToEndAsync()
            Assert.True(p.WaitForExit(60000))
            Return output.Result
        End Using
    End Function

    Private Function Argument(ByVal sMDBPath As String) As String
        ' Three fields joined by "::": the Dr_Pro3 folder, the database path, then a third value.
        Return sRoot & "stubs/Dr_Pro3/bin/Debug/net48/::" & sMDBPath & "::secret"
    End Function

    <Fact>
    Public Sub CompactsTheDatabaseAndMovesTheOriginalAside()
        File.WriteAllText(sMDB, "patients")
        Run(Argument(sMDB))
        Assert.Equal("patients", File.ReadAllText(sMDB))
        Dim moved = Assert.Single(Directory.GetFiles(sTmp))
        Assert.Matches("DrPro3_\d{14}\.mdb$", moved)
        Assert.Equal("patients", File.ReadAllText(moved))
    End Sub

    <Fact>
    Public Sub StartsDrPro3Again()
        File.WriteAllText(sMDB, "patients")
        Assert.Contains("Dr_Pro3 started", Run(Argument(sMDB)))
    End Sub

    <Fact>
    Public Sub StartsDrPro3EvenWhenTheDatabaseDoesNotExist()
        Assert.Contains("Dr_Pro3 started", Run(Argument(sMDB)))
        ' An empty folder shows nothing was moved aside.
        Assert.Empty(Directory.GetFileSystemEntries(sTmp))
    End Sub

    <Fact>
    Public Sub EndsAtOnceWithoutItsArgument()
        ' Empty output means Dr_Pro3 was not started either.
        Assert.Equal("", Run())
        Assert.Empty(Directory.GetFileSystemEntries(sTmp))
    End Sub

End Class
