''' <summary>
''' A caller's part: reads the FTP settings from the ini file given as the first argument, logs in,
''' uploads the file given as the second argument, downloads it back beside itself and logs out.
''' </summary>
Module Example

  Sub Main(ByVal args() As String)
    Dim v_Ftp As New GiSocketFtp.OOftp With {.IniFilePath = Path.GetFullPath(args(0)), .RootPath = "/GISTUDIO"}
    Dim v_Name As String = Path.GetFileName(args(1))

    v_Ftp.InitFtp()
    v_Ftp.LoginAsincrono()

    v_Ftp.FileLocale = Path.GetFullPath(args(1))
    v_Ftp.FileRemoto = "/" & v_Name
    v_Ftp.CopiaFileSulServer()

    v_Ftp.FileLocale = Path.GetFullPath(args(1)) & ".back"
    v_Ftp.FileRemoto = "/" & v_Name
    v_Ftp.CopiaFileDalServer()

    v_Ftp.Logout()
    Console.WriteLine("Downloaded back: " & Path.GetFullPath(args(1)) & ".back")
  End Sub

End Module
