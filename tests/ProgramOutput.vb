Module ProgramOutput

    ''' <summary>
    ''' Runs a built program from the test's output folder with its input redirected and
    ''' returns what it wrote to standard output. Its closing ReadKey then throws, so the exit
    ''' code is not looked at.
    ''' </summary>
    Function Run(dll As String) As String
        Dim start As New Diagnostics.ProcessStartInfo("dotnet", IO.Path.Combine(AppContext.BaseDirectory, dll)) With {
            .RedirectStandardInput = True,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True
        }
        Using program = Diagnostics.Process.Start(start)
            Dim output = program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            Return output
        End Using
    End Function

End Module
