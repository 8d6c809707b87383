<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A real FTP server for the tests: Debian's pyftpdlib on localhost, on a free port, sharing a
''' folder of its own. It writes the ini files that point OOftp at it, and runs the scenarios that
''' end in AbEnd in a child process, since AbEnd ends the process it runs in.
''' </summary>
Public Class FtpServer
  Implements IDisposable

  Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "gisftp_" & Guid.NewGuid.ToString("N"))
  Public ReadOnly Port As Integer
  ''' <summary>
  ''' A second server on Root that, like one behind a NAT router, names 127.0.0.2 in its PASV
  ''' replies, where nothing listens.
  ''' </summary>
  Public ReadOnly NatPort As Integer
  Private ReadOnly m_Commands As New Text.StringBuilder
  Private ReadOnly m_Servers As New List(Of Process)

  Public Sub New()
    Directory.CreateDirectory(Root)
    Port = Start("")
    NatPort = Start("-n 127.0.0.2")
  End Sub

  Private Function Start(ByVal p_Options As String) As Integer
    Dim v_Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
    v_Listener.Start()
    Dim v_Port As Integer = CType(v_Listener.LocalEndpoint, Net.IPEndPoint).Port
    v_Listener.Stop()

    Dim v_Server As New Process With {.StartInfo = New ProcessStartInfo("/usr/bin/python3",
      $"-m pyftpdlib -D -i localhost -p {v_Port} -w -d {Root} -u tester -P secret {p_Options}") With {.UseShellExecute = False, .RedirectStandardError = True}}
    AddHandler v_Server.ErrorDataReceived, Sub(s, e)
                                             SyncLock m_Commands
                                               m_Commands.AppendLine(e.Data)
                                             End SyncLock
                                           End Sub
    v_Server.Start()
    v_Server.BeginErrorReadLine()
    m_Servers.Add(v_Server)
    For v_Try As Integer = 1 To 100
      Try
        Using New Net.Sockets.TcpClient("localhost", v_Port)
        End Using
        Exit For
      Catch ex As Net.Sockets.SocketException
        Threading.Thread.Sleep(100)
      End Try
    Next
    Return v_Port
  End Function

  ''' <summary>
  ''' The commands that the server has received so far.
  ''' </summary>
  Public ReadOnly Property Commands As String
    Get
      SyncLock m_Commands
        Return m_Commands.ToString
      End SyncLock
    End Get
  End Property

  ''' <summary>
  ''' Writes an [FTP] ini with the given entries, followed by those that reach this server. The
  ''' first of two entries with one name counts, so the given entries replace the others.
  ''' </summary>
  Public Function Ini(ParamArray p_Entries() As String) As String
    Dim v_Path As String = NewFolder() & ".ini"
    File.WriteAllLines(v_Path, {"[FTP]"}.Concat(p_Entries).Concat({"gftp_NomeServer=localhost", "gftp_PortaRemota=" & Port,
                                                                    "gftp_Login=tester", "gftp_PwdInChiaro=S", "gftp_Pwd=secret"}))
    Return v_Path
  End Function

  ''' <summary>
  ''' An OOftp that has run InitFtp and LoginAsincrono on Ini(p_Entries), with RootPath "/srv".
  ''' </summary>
  Public Function Connected(ParamArray p_Entries() As String) As GiSocketFtp.OOftp
    SocketToolsStub.FtpClient.Licensed = True
    Dim v_Ftp As New GiSocketFtp.OOftp With {.IniFilePath = Ini(p_Entries), .RootPath = "/srv"}
    Assert.True(v_Ftp.InitFtp())
    Assert.True(v_Ftp.LoginAsincrono())
    Return v_Ftp
  End Function

  ''' <summary>
  ''' The text of the log that OOftp is writing, or wrote last.
  ''' </summary>
  Public Shared Function LogText() As String
    Using v_Reader As New StreamReader(New FileStream(GiSocketFtp.Logging.m_TLogFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
      Return v_Reader.ReadToEnd
    End Using
  End Function

  ''' <summary>
  ''' A new empty local folder, or with p_Files the remote folder p_Name holding those files.
  ''' </summary>
  Public Function NewFolder(Optional ByVal p_Name As String = Nothing, Optional ByVal p_Files As String = "") As String
    Dim v_Path As String = If(p_Name Is Nothing, Path.Combine(Root & "_local", Guid.NewGuid.ToString("N")), Path.Combine(Root, p_Name))
    Directory.CreateDirectory(v_Path)
    For Each v_File As String In p_Files.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
      File.WriteAllText(Path.Combine(v_Path, v_File), "data of " & v_File)
    Next
    Return v_Path
  End Function

  ''' <summary>
  ''' Runs Program.Main with p_Args in a child process under the session p_Session, clicking away
  ''' any message box. Gives the exit code, what the child printed and the text of its log.
  ''' </summary>
  Public Shared Function RunChild(ByVal p_Session As String, ParamArray p_Args() As String) As (Code As Integer, Output As String, Log As String)
    Dim v_Info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GiSocketFtp.Tests.exe") & """ " & String.Join(" ", p_Args.Select(Function(a) """" & a & """"))) With
      {.UseShellExecute = False, .RedirectStandardOutput = True}
    v_Info.EnvironmentVariables("SESSIONNAME") = p_Session
    Using v_Child As Process = Process.Start(v_Info)
      Dim v_Output As String = v_Child.StandardOutput.ReadToEnd
      Assert.True(v_Child.WaitForExit(60000))
      Dim v_Gsys As New GSysFile.GSYS
      v_Gsys.GistallerSysRead()
      Dim v_LogDir As String = Path.Combine(v_Gsys.GetGistallerSysData.GISTEMP, "GIS.tmp", "ftp.log", p_Session)
      Return (v_Child.ExitCode, v_Output, If(Directory.Exists(v_LogDir), String.Concat(Directory.GetFiles(v_LogDir).Select(AddressOf File.ReadAllText)), ""))
    End Using
  End Function

  Public Sub Dispose() Implements IDisposable.Dispose
    m_Servers.ForEach(Sub(p) p.Kill())
  End Sub

End Class

<CollectionDefinition("Ftp")>
Public Class FtpCollection
  Implements ICollectionFixture(Of FtpServer)
End Class
