''' <summary>
''' The tests run RegasmUtility.exe under Mono with method tracing and check the captured trace
''' text. Each test calls Run, so its assertions can match trace entries or the exit code appended
''' at the end.
''' </summary>
Public Class RegNetAssemblyTests

    ' Runs RegasmUtility.exe under Mono's trace in the test folder and returns the trace and exit code.
    Private Function Run(ByVal argument As String) As String
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        ' The --trace filter limits Mono's trace to Assembly.LoadFile and
        ' RegistrationServices.RegisterAssembly, so the assertions see only those calls.
        Dim info As New ProcessStartInfo("mono", "-O=-aot --trace=M:System.Reflection.Assembly:LoadFile,M:System.Runtime.InteropServices.RegistrationServices:RegisterAssembly RegasmUtility.exe " & argument)
        info.WorkingDirectory = folder
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using program As Process = Process.Start(info)
            ' Reading all output before WaitForExit avoids a deadlock if the redirected output
            ' buffer fills.
            Dim output As String = program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            Return output & "exit code " & program.ExitCode
        End Using
    End Function

    <Fact>
    Public Sub RegistersAnExistingAssemblyWithCodeBase()
        Dim name As String = Path.GetFileName(GetType(RegNetAssemblyTests).Assembly.Location)
        Dim output As String = Run("/file=" & name)
        ' The bare file name must be loaded as its full path in the test folder.
        Assert.Contains(":" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name) & "])", output)
        ' The trailing 1 is the traced flags argument, AssemblyRegistrationFlags.SetCodeBase.
        Assert.Matches("ENTER: System.Runtime.InteropServices.RegistrationServices:RegisterAssembly .*, 1\)", output)
        Assert.Contains("ENTER: System.Runtime.InteropServices.RegistrationServices:RegisterAssembly", Run(name))
    End Sub

    <Fact>
    Public Sub SkipsAMissingFile()
        Assert.DoesNotContain("RegisterAssembly", Run("/file=Missing.dll"))
    End Sub

    <Fact>
    Public Sub ReportsAFileThatIsNotAnAssembly()
        ' A pdb exists but is not an assembly, so it ends with exit code 1.
        Assert.EndsWith("exit code 1", Run("/file=RegasmUtility.pdb"))
    End Sub

End Class
