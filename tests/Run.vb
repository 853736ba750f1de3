''' <summary>
''' Runs a program of the project the way its users do (mono, MONO_IOMAP=all) in a fresh folder
''' that holds copies of the samples named; the folder's name has a space, as users' folders may.
''' </summary>
Public Module Run
    Public ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory

    Public Function Folder(ParamArray samples() As String) As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "brtest " & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        For Each s As String In samples
            File.Copy(Path.Combine(Bin, "data", s), Path.Combine(dir, s))
        Next
        Return dir
    End Function

    ''' <summary>Starts exe with args in dir, sends input, waits and returns its output; ExitCode gets the code.</summary>
    Public ExitCode As Integer
    Public Function Program(exe As String, args As String, dir As String, Optional input As String = "") As String
        Dim si As New Diagnostics.ProcessStartInfo("mono", """" & Path.Combine(Bin, exe) & """ " & args) With {
            .WorkingDirectory = dir, .UseShellExecute = False, .RedirectStandardInput = True,
            .RedirectStandardOutput = True, .RedirectStandardError = True,
            .StandardOutputEncoding = Text.Encoding.UTF8}
        si.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Diagnostics.Process = Diagnostics.Process.Start(si)
            p.StandardInput.Write(input)
            p.StandardInput.Close()
            Dim err = p.StandardError.ReadToEndAsync()
            Dim out As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            ExitCode = p.ExitCode
            Return out & err.Result
        End Using
    End Function
End Module
