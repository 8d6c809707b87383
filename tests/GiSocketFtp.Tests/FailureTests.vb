''' <summary>
''' The ways a job fails: each that reaches AbEnd runs in a child process, since AbEnd ends it.
''' </summary>
<Collection("Ftp")>
Public Class FailureTests

  ''' <summary>
  ''' The one FtpServer that xUnit builds for the whole "Ftp" collection and hands to each test
  ''' class, so these tests share its folder and its two server processes.
  ''' </summary>
  Private ReadOnly m_Server As FtpServer

  Public Sub New(ByVal p_Server As FtpServer)
    m_Server = p_Server
  End Sub

  <Fact>
  Public Sub Without_licence_InitFtp_ends_at_the_refusal()
    ' Program sets Licensed to False for "nolicence", so Initialize refuses with its licence text.
    ' Exit code 1 and no "END" show the child ended before Program's last line. A fresh GUID as
    ' session keeps this child's log folder apart from every other run.
    Dim v_Run = FtpServer.RunChild(Guid.NewGuid.ToString("N"), "nolicence", m_Server.Ini())
    Assert.Equal(1, v_Run.Code)
    Assert.Contains("MSG: Errore in GisocketFtp", v_Run.Output)
    Assert.DoesNotContain("END", v_Run.Output)
    Assert.Contains("ErrorString.....: The runtime licence key is not valid.", v_Run.Log)
  End Sub

  <Fact>
  Public Sub A_refused_login_logs_the_error_and_ends_with_code_1()
    ' The given entries come before Ini's own and GetPut returns the first match, so the wrong
    ' password replaces "secret" and the server answers 530.
    Dim v_Run = FtpServer.RunChild(Guid.NewGuid.ToString("N"), "login", m_Server.Ini("gftp_Pwd=wrong"))
    Assert.Equal(1, v_Run.Code)
    Assert.Contains("MSG: Errore in GisocketFtp", v_Run.Output)
    Assert.DoesNotContain("END", v_Run.Output)
    Assert.Matches("ErrorString\.+: .*Authentication failed", v_Run.Log)
    Assert.Contains("LastServerCode..: 530", v_Run.Log)
    Assert.Contains("[>>>ERROR<<<]", v_Run.Log)
    Assert.Contains("Errore in trasporto dati FTP.", v_Run.Log)
  End Sub

  ''' <summary>
  ''' A ".dat" name without "webassist_" is not one of the silent names.
  ''' </summary>
  <Fact>
  Public Sub A_missing_remote_file_ends_with_code_1()
    ' The remote folder /missing does not exist, so the server answers 550, which FtpClient.Run
    ' turns into error 12268.
    Dim v_Run = FtpServer.RunChild(Guid.NewGuid.ToString("N"), "get", m_Server.Ini(), Path.Combine(m_Server.NewFolder(), "plain.dat"), "/missing/plain.dat")
    Assert.Equal(1, v_Run.Code)
    Assert.Contains("MSG: Errore in GisocketFtp", v_Run.Output)
    Assert.Contains("ErrorNumber.....: 12268", v_Run.Log)
    Assert.Contains("LastServerCode..: 550", v_Run.Log)
  End Sub

  <Theory>
  <InlineData("a.urtn")>
  <InlineData("a.mrtn")>
  <InlineData("webassist_1.dat")>
  Public Sub Silent_names_end_without_a_message_and_with_code_1(ByVal p_Name As String)
    ' The same missing-file failure as above, but for these names the child is expected to show no
    ' message box, while the log still marks the error.
    Dim v_Run = FtpServer.RunChild(Guid.NewGuid.ToString("N"), "get", m_Server.Ini(), Path.Combine(m_Server.NewFolder(), p_Name), "/missing/" & p_Name)
    Assert.Equal(1, v_Run.Code)
    Assert.Equal("", v_Run.Output)
    Assert.Contains("[>>>ERROR<<<]", v_Run.Log)
  End Sub

  <Fact>
  Public Sub Before_InitFtp_every_call_refuses()
    ' No InitFtp has run, so no server is needed and no AbEnd may happen: each job method must
    ' just return False with the same message.
    Dim v_Ftp As New GiSocketFtp.OOftp
    Dim v_Calls As Func(Of Boolean)() = {AddressOf v_Ftp.LoginAsincrono, AddressOf v_Ftp.Logout, AddressOf v_Ftp.CreaDirRemota,
                                         AddressOf v_Ftp.CopiaFileSulServer, AddressOf v_Ftp.CopiaFileDalServer,
                                         AddressOf v_Ftp.CopiaDirectorySulServer, AddressOf v_Ftp.CopiaDirectoryDalServer,
                                         AddressOf v_Ftp.CopiaDirectoryRicorsivaSulServer, AddressOf v_Ftp.CopiaDirectoryRicorsivaDalServer}
    For Each v_Call As Func(Of Boolean) In v_Calls
      Assert.False(v_Call())
      Assert.Equal("OOftp NOT IsInstanceInitialized", v_Ftp.LastErrorMsg)
    Next
  End Sub

End Class
