''' <summary>
''' The child process of FtpServer.RunChild, for the scenarios that end in AbEnd. Its arguments are
''' the scenario ("login", "get" or "nolicence"), the ini file, and for "get" the local and remote
''' file. Each message box is printed and closed, as a user would close it.
''' </summary>
Module Program

  Sub Main(ByVal args() As String)
    SocketToolsStub.FtpClient.Licensed = args(0) <> "nolicence"
    Dim v_Clicker As New Timer With {.Interval = 100, .Enabled = True}
    AddHandler v_Clicker.Tick, Sub()
                                 For Each v_Form As Form In Application.OpenForms.Cast(Of Form).ToArray
                                   Console.WriteLine("MSG: " & v_Form.Text)
                                   v_Form.Close()
                                 Next
                               End Sub

    Dim v_Ftp As New GiSocketFtp.OOftp With {.IniFilePath = args(1), .RootPath = "/srv"}
    v_Ftp.InitFtp()
    v_Ftp.LoginAsincrono()
    If args(0) = "get" Then
      v_Ftp.FileLocale = args(2)
      v_Ftp.FileRemoto = args(3)
      v_Ftp.CopiaFileDalServer()
    End If
    v_Ftp.Logout()
    Console.WriteLine("END")
  End Sub

End Module
