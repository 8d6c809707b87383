''' <summary>
''' InitFtp: GISYS.ini, the log, and the [FTP] entries that Get_FTPini reads.
''' </summary>
<Collection("Ftp")>
Public Class IniTests

  ''' <summary>
  ''' The shared collection server; each test writes its own ini, so only the server's folder is
  ''' common.
  ''' </summary>
  Private ReadOnly m_Server As FtpServer

  Public Sub New(ByVal p_Server As FtpServer)
    m_Server = p_Server
  End Sub

  <Fact>
  Public Sub InitFtp_and_login_with_a_plain_password()
    ' Connected writes an ini with gftp_PwdInChiaro=S, so the password is sent to the server as
    ' written.
    Dim v_Ftp As GiSocketFtp.OOftp = m_Server.Connected()
    Assert.True(v_Ftp.Logout())

    ' The log sits one folder below GIS.tmp/ftp.log, the per-session folder from which RunChild
    ' also reads its children's logs.
    Assert.Matches("[/\\]GIS\.tmp[/\\]ftp\.log[/\\][^/\\]+[/\\]gisftp_[^/\\]+\.log$", GiSocketFtp.Logging.m_TLogFilePath)
    Dim v_Log As String = FtpServer.LogText()
    Assert.Contains("NomeComputer..: localhost", v_Log)
    Assert.Contains("PortaRemota...: " & m_Server.Port, v_Log)
    ' The server's SYST reply, kept by FtpClient.Connect in System.
    Assert.Contains("System..........: UNIX Type: L8", v_Log)
    Assert.Contains("[Logout()]-> Operazione completata.", v_Log)
    Assert.Contains("Chiusura LogFile GiSocketFtp", v_Log)
  End Sub

  <Fact>
  Public Sub Login_with_an_encrypted_password()
    ' Encrypts the way RijndaelSimple.Decrypt reverses it: SHA1 with 2 iterations yields 24 bytes,
    ' a 192-bit key, RijndaelManaged defaults to CBC, and the 16 ASCII characters of the init
    ' vector fill one 128-bit block as IV. The login passes only if OOftp decrypts with these same
    ' values.
    Dim v_Key As Byte() = New Security.Cryptography.PasswordDeriveBytes("YOUR_PASSWORD_KEY", Text.Encoding.ASCII.GetBytes("YOUR_SALT"), "SHA1", 2).GetBytes(24)
    Dim v_Plain As Byte() = Text.Encoding.UTF8.GetBytes("secret")
    Dim v_Encrypted As String
    Using v_Aes As New Security.Cryptography.RijndaelManaged
      v_Encrypted = Convert.ToBase64String(v_Aes.CreateEncryptor(v_Key, Text.Encoding.ASCII.GetBytes("YOUR_INIT_VECTOR")).TransformFinalBlock(v_Plain, 0, v_Plain.Length))
    End Using

    Assert.True(m_Server.Connected("gftp_PwdInChiaro=N", "gftp_Pwd=" & v_Encrypted).Logout())
  End Sub

  <Fact>
  Public Sub Missing_entries_take_their_defaults()
    ' No optional entries are given, so the log must show each default that Get_FTPini picked.
    Dim v_Ftp As GiSocketFtp.OOftp = m_Server.Connected()
    v_Ftp.FileLocale = Path.Combine(m_Server.NewFolder(Nothing, "defaults.txt"), "defaults.txt")
    v_Ftp.FileRemoto = "/srv/defaults.txt"
    Assert.True(v_Ftp.CopiaFileSulServer())
    v_Ftp.Logout()

    Dim v_Log As String = FtpServer.LogText()
    Assert.Contains("gftp_PassiveMode: else, assume SI", v_Log)
    Assert.Contains("OptionPassive.: True", v_Log)
    Assert.Contains("OptionFirewall: False", v_Log)
    Assert.Contains("Timeout.......: 120", v_Log)
    Assert.Contains("RisolviPath_UnxOS", v_Log)
    Assert.Contains("pathcompleto: false", v_Log)
    ' Without gftp_PathCompleto the root "/srv" is cut from the path.
    Assert.True(File.Exists(Path.Combine(m_Server.Root, "defaults.txt")))
  End Sub

  <Fact>
  Public Sub IPserver_in_any_case_replaces_NomeServer()
    ' GetPut trims names and compares them ignoring case, so this padded upper-case entry is
    ' found, and the unresolvable NomeServer shows that IPserver wins.
    Assert.True(m_Server.Connected("gftp_NomeServer=no-such-host.invalid", " GFTP_IPSERVER = localhost").Logout())
    Assert.Contains("NomeComputer..: localhost", FtpServer.LogText())
  End Sub

End Class
