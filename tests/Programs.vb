''' <summary>Starts the programs as their users do: mono, the exe and its arguments, no DISPLAY.</summary>
Module Programs
    Public ReadOnly OutputFolder As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly StubsFolder As String = Path.GetFullPath(Path.Combine(OutputFolder, "../../../../stubs"))

    Public Function Start(exe As String, arguments As String, Optional environment As Dictionary(Of String, String) = Nothing, Optional redirect As Boolean = False) As Process
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & arguments) With {.UseShellExecute = False, .RedirectStandardOutput = redirect}
        info.EnvironmentVariables.Remove("DISPLAY")
        If environment IsNot Nothing Then
            For Each pair In environment
                info.EnvironmentVariables(pair.Key) = pair.Value
            Next
        End If
        Return Process.Start(info)
    End Function

    Public Sub Run(exe As String, arguments As String, Optional environment As Dictionary(Of String, String) = Nothing)
        Using program As Process = Start(exe, arguments, environment)
            If Not program.WaitForExit(60000) Then program.Kill()
            Assert.Equal(0, program.ExitCode)
        End Using
    End Sub

    ''' <summary>A new empty folder under /tmp with no dot in its path.</summary>
    Public Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "tests" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Waits up to 30 seconds for a file to hold text that ends with the given marker.</summary>
    Public Function WaitForText(file As String, ending As String) As String
        Dim text As String = ""
        For tries As Integer = 1 To 300
            If IO.File.Exists(file) Then text = IO.File.ReadAllText(file)
            If text.EndsWith(ending) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return text
    End Function
End Module
