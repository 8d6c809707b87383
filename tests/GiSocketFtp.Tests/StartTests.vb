''' <summary>
''' Starts the built GiSocketFtp.exe under mono, expects it still running after four seconds, then
''' kills it and checks that its error output names no exception.
''' </summary>
Public Class StartTests

  <Fact>
  Public Sub The_program_starts_and_stays_open()
    Dim v_Info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GiSocketFtp.exe") & """") With
      {.UseShellExecute = False, .RedirectStandardError = True}
    Using v_Program As Process = Process.Start(v_Info)
      Assert.False(v_Program.WaitForExit(4000))
      v_Program.Kill()
      Assert.DoesNotContain("Exception", v_Program.StandardError.ReadToEnd)
    End Using
  End Sub

End Class
