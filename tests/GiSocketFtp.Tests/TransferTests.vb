''' <summary>
''' The transfer jobs of OOftp against the server, and where RisolviPath sends each path.
''' </summary>
<Collection("Ftp")>
Public Class TransferTests

  ''' <summary>
  ''' The shared collection server; its Root is where remote folders are made and where uploads
  ''' land.
  ''' </summary>
  Private ReadOnly m_Server As FtpServer

  Public Sub New(ByVal p_Server As FtpServer)
    m_Server = p_Server
  End Sub

  ''' <summary>
  ''' Sorted file names, so comparisons do not depend on the order in which the file system lists
  ''' them.
  ''' </summary>
  Private Function Names(ByVal p_Folder As String) As String()
    Return Directory.GetFiles(p_Folder).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n).ToArray
  End Function

  ''' <summary>
  ''' Each row gives an ini entry, the log line it must produce and the data-connection command the
  ''' server must receive; the firewall row targets the server whose PASV replies name an
  ''' unreachable address.
  ''' </summary>
  <Theory>
  <InlineData("gftp_PassiveMode=SI", "OptionPassive.: True", "<- PASV", False)>
  <InlineData("gftp_PassiveMode=NO", "OptionPassive.: False", "<- PORT", False)>
  <InlineData("gftp_optionNatRouter=SI", "OptionFirewall: True", "<- PASV", True)>
  Public Sub Each_mode_logs_in_moves_data_and_closes(ByVal p_Entry As String, ByVal p_LogLine As String, ByVal p_DataCommand As String, ByVal p_BehindNat As Boolean)
    Dim v_Name As String = Guid.NewGuid.ToString("N") & ".txt"
    ' The given port precedes Ini's own and wins. Behind the NAT server the upload succeeds only
    ' if data goes to the control connection's address, as ftpOptionFirewall arranges in
    ' FtpClient.Connect.
    Dim v_Ftp As GiSocketFtp.OOftp = m_Server.Connected(p_Entry, "gftp_PortaRemota=" & If(p_BehindNat, m_Server.NatPort, m_Server.Port))
    ' The server is shared, so only the commands logged after this mark belong to this test.
    Dim v_Mark As Integer = m_Server.Commands.Length
    v_Ftp.FileLocale = Path.Combine(m_Server.NewFolder(Nothing, v_Name), v_Name)
    v_Ftp.FileRemoto = "/" & v_Name
    Assert.True(v_Ftp.CopiaFileSulServer())
    Assert.True(v_Ftp.Logout())
    ' The server's output is read on another thread, so its last lines may arrive after Logout
    ' returns.
    Threading.Thread.Sleep(300)

    Assert.Contains(p_LogLine, FtpServer.LogText())
    Assert.Contains(p_DataCommand, m_Server.Commands.Substring(v_Mark))
    Assert.True(File.Exists(Path.Combine(m_Server.Root, v_Name)))
    ' After CloseFtp the same object must initialise and log in again.
    v_Ftp.CloseFtp()
    Assert.True(v_Ftp.InitFtp())
    Assert.True(v_Ftp.LoginAsincrono())
    v_Ftp.Logout()
  End Sub

  ''' <summary>
  ''' Each row gives the server type, RootPath, IsLocal, gftp_PathCompleto, FileRemoto and the
  ''' expected place under the server's folder. For example, with Unix and root \srv\GISPAGHE, NO
  ''' lands ${GISTUDIO}\a1 in GISPAGHE/a1, while SI keeps srv/GISPAGHE/a2. Windows paths go under
  ''' DISCO_GISTUDIO, or DISCO_GIDESK with IsLocal.
  ''' </summary>
  <Theory>
  <InlineData("UnxOS", "\srv\GISPAGHE", False, "NO", "${GISTUDIO}\a1\f.txt", "GISPAGHE/a1/f.txt")>
  <InlineData("UnxOS", "\srv\GISPAGHE", False, "SI", "${GISTUDIO}\a2\f.txt", "srv/GISPAGHE/a2/f.txt")>
  <InlineData("WinOS", "D:\Studio", False, "NO", "D:\Studio\a3\f.txt", "DISCO_GISTUDIO/a3/f.txt")>
  <InlineData("WinOS", "D:\GISPAGHE", False, "NO", "D:\GISPAGHE\a4\f.txt", "DISCO_GISTUDIO/a4/f.txt")>
  <InlineData("WinOS", "E:\Dati\GISPAGHE", False, "NO", "${GISTUDIO}\a5\f.txt", "DISCO_GISTUDIO/GISPAGHE/a5/f.txt")>
  <InlineData("WinOS", "D:\Studio", True, "NO", "C:\GiDesk\a6\f.txt", "DISCO_GIDESK/a6/f.txt")>
  <InlineData("UnxOS", "", False, "NO", "${GISTUDIO}\a7\f.txt", "a7/f.txt")>
  <InlineData("WinOS", "", False, "NO", "${GISTUDIO}\a8\f.txt", "DISCO_GISTUDIO/a8/f.txt")>
  Public Sub A_file_goes_up_and_down_where_RisolviPath_puts_it(ByVal p_Tipo As String, ByVal p_Root As String, ByVal p_IsLocal As Boolean,
                                                              ByVal p_PathCompleto As String, ByVal p_Remote As String, ByVal p_Landing As String)
    Dim v_Landing As String = Path.Combine(m_Server.Root, p_Landing)
    ' PutFile tells FluentFTP not to create remote folders, so the landing folder must exist
    ' first.
    Directory.CreateDirectory(Path.GetDirectoryName(v_Landing))
    Dim v_Local As String = m_Server.NewFolder(Nothing, "f.txt")
    ' RootPath and IsLocal are set after login, so each path is expected to be resolved when its
    ' transfer runs.
    Dim v_Ftp As GiSocketFtp.OOftp = m_Server.Connected("gftp_TipoServer=" & p_Tipo, "gftp_PathCompleto=" & p_PathCompleto)
    v_Ftp.RootPath = p_Root
    v_Ftp.IsLocal = p_IsLocal

    v_Ftp.FileLocale = Path.Combine(v_Local, "f.txt")
    v_Ftp.FileRemoto = p_Remote
    Assert.True(v_Ftp.CopiaFileSulServer())
    Assert.Equal("data of f.txt", File.ReadAllText(v_Landing))

    ' A new local name, so the check below reads the downloaded copy and not the uploaded source.
    v_Ftp.FileLocale = Path.Combine(v_Local, "back.txt")
    v_Ftp.FileRemoto = p_Remote
    Assert.True(v_Ftp.CopiaFileDalServer())
    Assert.Equal("data of f.txt", File.ReadAllText(Path.Combine(v_Local, "back.txt")))
    v_Ftp.Logout()
  End Sub

  <Fact>
  Public Sub CreaDirRemota_makes_each_folder_and_keeps_those_there()
    Dim v_Kept As String = m_Server.NewFolder("kept", "old.txt")
    Dim v_Ftp As GiSocketFtp.OOftp = m_Server.Connected()
    ' Several folders joined by "|". /kept already exists with a file that must survive, and the
    ' log must show it was entered, not made.
    v_Ftp.DirRemota = "/kept|/new1|/new2"
    Assert.True(v_Ftp.CreaDirRemota())
    v_Ftp.Logout()

    Assert.True(File.Exists(Path.Combine(v_Kept, "old.txt")))
    Assert.True(Directory.Exists(Path.Combine(m_Server.Root, "new1")))
    Assert.True(Directory.Exists(Path.Combine(m_Server.Root, "new2")))
    Assert.Contains("chdir ok, no create", FtpServer.LogText())
  End Sub

  <Theory>
  <InlineData(False)>
  <InlineData(True)>
  Public Sub The_last_of_FileLocale_and_ElencoFiles_picks_filter_or_list(ByVal p_ListLast As Boolean)
    ' One remote folder per row, so the two rows cannot see each other's uploads.
    Dim v_Remote As String = m_Server.NewFolder("mode_" & p_ListLast)
    Dim v_Ftp As GiSocketFtp.OOftp = m_Server.Connected()
    ' Both files are local: the filter alone would pick other.dat and the list alone listed.txt,
    ' and whichever of FileLocale and ElencoFiles is assigned last decides.
    v_Ftp.DirLocale = m_Server.NewFolder(Nothing, "listed.txt other.dat")
    v_Ftp.DirRemota = "/mode_" & p_ListLast
    v_Ftp.FiltroFile = "*.dat"
    ' The loop over the list stops before its last slot.
    If p_ListLast Then v_Ftp.FileLocale = "unused.txt"
    v_Ftp.ElencoFiles = {"listed.txt", ""}
    If Not p_ListLast Then v_Ftp.FileLocale = "unused.txt"
    Assert.True(v_Ftp.CopiaDirectorySulServer())
    v_Ftp.Logout()

    Assert.Equal({If(p_ListLast, "listed.txt", "other.dat")}, Names(v_Remote))
  End Sub

  <Fact>
  Public Sub A_folder_comes_down_by_list()
    m_Server.NewFolder("down_list", "a.txt b.txt c.txt")
    Dim v_Local As String = m_Server.NewFolder()
    Dim v_Ftp As GiSocketFtp.OOftp = m_Server.Connected()
    v_Ftp.DirLocale = v_Local
    v_Ftp.DirRemota = "/down_list"
    ' b.txt is left out of the list, so it must stay on the server.
    v_Ftp.ElencoFiles = {"a.txt", "c.txt", ""}
    Assert.True(v_Ftp.CopiaDirectoryDalServer())
    v_Ftp.Logout()

    Assert.Equal({"a.txt", "c.txt"}, Names(v_Local))
  End Sub

  <Fact>
  Public Sub A_folder_goes_up_with_its_listed_subfolders()
    Dim v_Local As String = m_Server.NewFolder(Nothing, "r.txt")
    ' rec_up/s2 exists on the server but rec_up/s1 does not, so s1 is expected to be created and
    ' logged as such.
    m_Server.NewFolder("rec_up")
    m_Server.NewFolder("rec_up/s2")
    For Each v_Sub As String In {"s1", "s2"}
      Directory.CreateDirectory(Path.Combine(v_Local, v_Sub))
      File.WriteAllText(Path.Combine(v_Local, v_Sub, v_Sub & ".txt"), "1")
    Next
    Dim v_Ftp As GiSocketFtp.OOftp = m_Server.Connected()
    v_Ftp.DirLocale = v_Local
    ' The log keeps ${GISTUDIO} as written, while the files land in rec_up under the server's
    ' folder.
    v_Ftp.DirRemota = "${GISTUDIO}/rec_up"
    v_Ftp.FiltroFile = "*.*"
    v_Ftp.ElencoDirs = {"s1", "s2", ""}
    Assert.True(v_Ftp.CopiaDirectoryRicorsivaSulServer())
    v_Ftp.Logout()
    Assert.Contains("Dir Remota n 0: ${GISTUDIO}/rec_up/s1", FtpServer.LogText())
    Assert.Contains("Dir Remota ${GISTUDIO}/rec_up/s1 assente, CREATA!!!", FtpServer.LogText())

    ' r.txt fits *.* at the top, and each subfolder's file goes to the remote subfolder of the
    ' same name.
    Assert.Equal({"r.txt"}, Names(Path.Combine(m_Server.Root, "rec_up")))
    Assert.Equal({"s1.txt"}, Names(Path.Combine(m_Server.Root, "rec_up", "s1")))
    Assert.Equal({"s2.txt"}, Names(Path.Combine(m_Server.Root, "rec_up", "s2")))
  End Sub

  <Fact>
  Public Sub A_folder_comes_down_with_its_listed_subfolders()
    Dim v_Remote As String = m_Server.NewFolder("rec_down", "r.txt")
    m_Server.NewFolder("rec_down/s1", "s1.txt")
    ' dest itself is never created here, so the download is expected to make the local folder.
    Dim v_Local As String = Path.Combine(m_Server.NewFolder(), "dest")
    Dim v_Ftp As GiSocketFtp.OOftp = m_Server.Connected()
    v_Ftp.DirLocale = v_Local
    v_Ftp.DirRemota = "/rec_down"
    v_Ftp.FiltroFile = "*.*"
    v_Ftp.ElencoDirs = {"s1", ""}
    Assert.True(v_Ftp.CopiaDirectoryRicorsivaDalServer())
    v_Ftp.Logout()
    Assert.Contains("Dir Remota n 0: /rec_down/s1", FtpServer.LogText())

    Assert.Equal({"r.txt"}, Names(v_Local))
    Assert.Equal({"s1.txt"}, Names(Path.Combine(v_Local, "s1")))
  End Sub

  <Fact>
  Public Sub Visualizza_shows_the_titled_window_until_ShowSleepSecs_pass()
    Dim v_Ftp As GiSocketFtp.OOftp = m_Server.Connected()
    v_Ftp.Visualizza = True
    v_Ftp.Titolo = "Prova titolo"
    v_Ftp.ShowSleepSecs = 1
    v_Ftp.FileLocale = Path.Combine(m_Server.NewFolder(Nothing, "window.txt"), "window.txt")
    v_Ftp.FileRemoto = "/window.txt"
    Dim v_Seen As New List(Of String)
    Dim v_Start As Date = Now
    ' A WinForms timer ticks only while this thread pumps messages, so a title can be seen only
    ' while CopiaFileSulServer runs a message loop, as showing its window needs.
    Using v_Watch As New Timer With {.Interval = 1, .Enabled = True}
      AddHandler v_Watch.Tick, Sub()
                                 For Each v_Form As Form In Application.OpenForms.OfType(Of GiSocketFtp.frm_Ftp)
                                   v_Seen.Add(v_Form.Controls.Find("lbl_Titolo", True)(0).Text)
                                 Next
                               End Sub
      Assert.True(v_Ftp.CopiaFileSulServer())
    End Using
    v_Ftp.Logout()

    ' At least ShowSleepSecs seconds passed, so the window stayed open that long.
    Assert.True((Now - v_Start).TotalSeconds >= 1)
    Assert.Contains("Prova titolo", v_Seen)
    Assert.Empty(Application.OpenForms.OfType(Of GiSocketFtp.frm_Ftp))
  End Sub

  <Fact>
  Public Sub A_ProgressBar_handed_in_is_moved_instead_of_a_window()
    ' The caller's own bar, on a form that is shown.
    Using v_Form As New Form, v_Bar As New ProgressBar
      v_Form.Controls.Add(v_Bar)
      v_Form.Show()
      Dim v_Ftp As GiSocketFtp.OOftp = m_Server.Connected()
      v_Ftp.Visualizza = True
      v_Ftp.ProgressBar = v_Bar
      v_Ftp.FileLocale = Path.Combine(m_Server.NewFolder(Nothing, "bar.txt"), "bar.txt")
      v_Ftp.FileRemoto = "/bar.txt"
      Assert.True(v_Ftp.CopiaFileSulServer())
      v_Ftp.Logout()

      ' 1000 is above a ProgressBar's default Maximum of 100, so OOftp is expected to set the
      ' bar's range as well as fill it.
      Assert.Equal(1000, v_Bar.Value)
      ' With a bar handed in, no frm_Ftp window opens.
      Assert.Empty(Application.OpenForms.OfType(Of GiSocketFtp.frm_Ftp))
    End Using
  End Sub

End Class
