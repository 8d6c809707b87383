' Wraps a SocketTools FTP client so callers can log in, create remote folders and move single
' files, filtered file sets, explicit file lists or one level of subfolders between the local
' machine and a Unix-type or Windows-type server. A caller sets properties, calls InitFtp, then
' LoginAsincrono, then any transfer, and finally Logout and CloseFtp. InitFtp reads the system
' file, starts the log, initializes the library and loads connection settings from the INI file.
' Remote paths pass through RisolviPath, which rewrites placeholders and local roots into server
' paths according to the server type, m_rootpath, m_IsLocal and m_UsaPathCompleto. All operations
' share the connection and the m_ fields, so a transfer may overwrite m_DirRemota, m_FileRemoto or
' m_FileLocale for the calls that follow; library failures go through CST_error, which fills
' LastErrorMsg and calls AbEnd.
Imports SocketTools = SocketToolsStub.FtpClient

Public Class OOftp

    ''' <summary>
    ''' Creates the client object only; initializing the library is left to Init_Catalyst, which
    ''' accepts its first call because InitRefCount starts at 0 here.
    ''' </summary>
    Public Sub New()
        Try
            InitRefCount = 0
            m_OOftp = New SocketTools

        Catch ex As Exception
            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)
        End Try
    End Sub

#Region "LIBRERIE UTILIZZATE"
    ''' <summary>
    ''' Tells CST_getserverinfos and CST_error whose result codes to read; only Ftp is handled
    ''' there, and any other value takes their Case Else branch.
    ''' </summary>
    Private Enum e__CataLibs
        undef
        Dns
        Smtp
        Mime
        Ftp
    End Enum
#End Region

#Region "TIPO SERVER REMOTO"
    ''' <summary>
    ''' Selects the RisolviPath branch; with Indefinito, RisolviPath calls AbEnd and returns
    ''' "NullPath". Get_FTPini maps the INI entry to WinOS or UnxOS, and any unrecognized entry to
    ''' UnxOS.
    ''' </summary>
    Public Enum e__TipoServer
        Indefinito
        WinOS
        UnxOS
    End Enum
#End Region

#Region "DICHIARAZIONE Variabili di oggetto"
    Private m_ActivateTracing As Boolean = False
    ''' <summary>
    ''' The Desktop file name embeds the current tick count, so each instance gets its own trace
    ''' file; the path is handed to the client only when m_ActivateTracing is True.
    ''' </summary>
    Private m_TraceFilePath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop),
                                          "GISOCKETFTP_trace_" & Now.Ticks.ToString & ".log")

    ''' <summary>
    ''' Unset string fields start as 1024 NUL characters rather than as an empty string, so they
    ''' stay non-empty until a setter, a transfer method or Get_FTPini replaces them.
    ''' </summary>
    Private m_IniFilePath As String = New String(vbNullChar, 1024)

    ''' <summary>
    ''' Get_FTPini overwrites this field and m_Login, m_Password, m_PortaRemota, m_Timeout,
    ''' m_ModoPassivo, m_UsaPathCompleto, m_optionNatRouter and m_TipoServer. Values set through the
    ''' matching properties before InitFtp are therefore lost; only values set after InitFtp
    ''' override the INI file.
    ''' </summary>
    Private m_NomeComputer As String = New String(vbNullChar, 1024)
    Private m_Login As String = New String(vbNullChar, 1024)
    Private m_Password As String = New String(vbNullChar, 1024)

    Private m_ModoPassivo As Boolean = False
    Private m_PortaRemota As Integer = -1
    Private m_FileLocale As String = New String(vbNullChar, 1024)
    Private m_FileRemoto As String = New String(vbNullChar, 1024)

    Private m_DirLocale As String = New String(vbNullChar, 1024)
    Private m_DirRemota As String = New String(vbNullChar, 1024)

    Private m_Sigla As String = New String(vbNullChar, 1024)
    Private m_Visualizza As Boolean = False
    Private m_Titolo As String = "GIS - Trasferimento dati"

    Private m_UsaLog As Boolean = False

    Private m_FiltroFile As String = New String(vbNullChar, 1024)
    Private m_Timeout As Integer = 0
    Private m_Opzioni As SocketTools.FtpOptions = SocketTools.FtpOptions.ftpOptionNone
    Private m_Credenziali As Integer = 0
    Private m_UsaPathCompleto As Boolean = False
    Private m_optionNatRouter As Boolean = False
    Private m_TipoServer As OOftp.e__TipoServer = OOftp.e__TipoServer.Indefinito

    ''' <summary>
    ''' Holds either a bar supplied through the ProgressBar property or the bar of the form that
    ''' ShowUserForm creates. CloseUserForm resets it to Nothing only in the second case, because it
    ''' acts only while frmShow exists.
    ''' </summary>
    Private m_ProgressBar As System.Windows.Forms.ProgressBar = Nothing
    Private m_Account As String = New String(vbNullChar, 1024)
    Private m_rootpath As String = String.Empty
    Private m_IsLocal As Boolean = False
    Private m_ShowSleepSecs As Integer = 1
    ''' <summary>
    ''' File names relative to m_DirLocale and m_DirRemota. The _Elenco copy methods combine each
    ''' name with both folders.
    ''' </summary>
    Private m_ElencoFiles() As String = Nothing
    Private m_ElencoDirs() As String = Nothing

    ''' <summary>
    ''' Exposed by LastErrorMsg. It is set either to the guard text of the public methods or, by
    ''' CST_error, to the library's last error string.
    ''' </summary>
    Private m_LastErrorMsg As String = New String(vbNullChar, 1024)

    ''' <summary>
    ''' Init_Catalyst accepts only 0 and raises it to 1. CloseFtp calls Uninitialize only at 1 and
    ''' then resets it to 0, which lets a later InitFtp initialize again.
    ''' </summary>
    Private InitRefCount As Integer = 0

    ''' <summary>
    ''' A range of 0 to 1000 gives tenths of a percent on the bar. CloseUserForm also uses this
    ''' value as the milliseconds in one second for its pause.
    ''' </summary>
    Private Const k__MaxPbarValue As Integer = 1000

    ''' <summary>
    ''' Set True only at the end of a complete Inizializza. Every public method except InitFtp stops
    ''' with the "NOT IsInstanceInitialized" message while it is False.
    ''' </summary>
    Private IsInstanceInitialized As Boolean = False

    ''' <summary>
    ''' Declared WithEvents so that m_OOftp_OnCommand and m_OOftp_OnProgress receive the client's
    ''' events during connects and transfers.
    ''' </summary>
    Private WithEvents m_OOftp As SocketTools = Nothing

    Private frmShow As frm_Ftp = Nothing

    ''' <summary>
    ''' Set True by the ElencoFiles setter and False by the FileLocale setter. The directory copy
    ''' methods use it to choose the explicit list over the FiltroFile wildcard, so whichever of the
    ''' two setters ran last decides.
    ''' </summary>
    Private m_usaelencofile As Boolean = False

#End Region

#Region "PROPERTY PUBLIC"

    ''' <summary>
    ''' Read by Get_FTPini inside InitFtp, so it must be set before that call; a path that does not
    ''' exist goes to AbEnd.
    ''' </summary>
    Public WriteOnly Property IniFilePath As String
        Set(value As String)
            m_IniFilePath = value
        End Set
    End Property

    ''' <summary>
    ''' Get_FTPini replaces this value during InitFtp, so it only takes effect when set after
    ''' InitFtp.
    ''' </summary>
    Public WriteOnly Property TipoServer() As OOftp.e__TipoServer
        Set(ByVal Value As OOftp.e__TipoServer)
            m_TipoServer = Value
        End Set
    End Property

    Public WriteOnly Property NomeComputer() As String
        Set(ByVal Value As String)
            m_NomeComputer = Value
        End Set
    End Property

    Public WriteOnly Property Login() As String
        Set(ByVal Value As String)
            m_Login = Value
        End Set
    End Property

    Public WriteOnly Property Password() As String
        Set(ByVal Value As String)
            m_Password = Value
        End Set
    End Property

    Public WriteOnly Property PortaRemota() As Integer
        Set(ByVal Value As Integer)
            m_PortaRemota = Value
        End Set
    End Property

    Public WriteOnly Property ModoPassivo() As Boolean
        Set(ByVal Value As Boolean)
            m_ModoPassivo = Value
        End Set
    End Property

    Public WriteOnly Property FiltroFile() As String
        Set(ByVal Value As String)
            m_FiltroFile = Value
        End Set
    End Property

    Public WriteOnly Property FileLocale() As String
        Set(ByVal Value As String)
            ' Setting a single local file switches the directory copies back to filter mode.
            m_FileLocale = Value
            m_usaelencofile = False
            ' gv_NoMessages is shared outside this class; here it is computed from scratch from
            ' the name's extension, and ToLower makes the match case-insensitive, so "REPORT.URTN"
            ' sets it True. When it is True, the event handlers skip the progress display and
            ' ShowUserForm closes any open form.
            gv_NoMessages = m_FileLocale.ToLower.EndsWith(".dat") And m_FileLocale.ToLower.IndexOf("webassist_") > 0
            gv_NoMessages = gv_NoMessages Or m_FileLocale.ToLower.EndsWith(".urtn")
            gv_NoMessages = gv_NoMessages Or m_FileLocale.ToLower.EndsWith(".mrtn")
        End Set
    End Property

    Public WriteOnly Property FileRemoto() As String
        Set(ByVal Value As String)
            m_FileRemoto = Value
            ' Recomputes gv_NoMessages from scratch, so of FileLocale and FileRemoto, the setter
            ' called last decides the flag.
            gv_NoMessages = m_FileRemoto.ToLower.EndsWith(".dat") And m_FileLocale.ToLower.IndexOf("webassist_") > 0
            gv_NoMessages = gv_NoMessages Or m_FileRemoto.ToLower.EndsWith(".urtn")
            gv_NoMessages = gv_NoMessages Or m_FileRemoto.ToLower.EndsWith(".mrtn")
        End Set
    End Property

    Public WriteOnly Property DirLocale() As String
        Set(ByVal Value As String)
            m_DirLocale = Value
        End Set
    End Property

    Public WriteOnly Property DirRemota() As String
        Set(ByVal Value As String)
            m_DirRemota = Value
        End Set
    End Property

    Public WriteOnly Property Sigla() As String
        Set(ByVal Value As String)
            m_Sigla = Value
        End Set
    End Property

    Public WriteOnly Property Visualizza() As Boolean
        Set(ByVal Value As Boolean)
            m_Visualizza = Value
        End Set
    End Property

    Public WriteOnly Property UsaLog() As Boolean
        Set(ByVal Value As Boolean)
            m_UsaLog = Value
        End Set
    End Property

    Public WriteOnly Property UsaPathCompleto() As Boolean
        Set(ByVal Value As Boolean)
            m_UsaPathCompleto = Value
        End Set
    End Property

    Public WriteOnly Property TimeOut() As Integer
        Set(ByVal Value As Integer)
            m_Timeout = Value
        End Set
    End Property

    Public WriteOnly Property Titolo() As String
        Set(ByVal Value As String)
            m_Titolo = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing is stored as an empty string, so RisolviPath's own Nothing check is not reached
    ''' through this property, and an empty root strips or maps nothing.
    ''' </summary>
    Public WriteOnly Property RootPath() As String
        Set(ByVal Value As String)
            If Value Is Nothing Then
                m_rootpath = ""
            Else
                m_rootpath = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The bar is configured at once, so passing Nothing raises an exception here. A supplied bar
    ''' also keeps ShowUserForm from opening its own form.
    ''' </summary>
    Public WriteOnly Property ProgressBar() As System.Windows.Forms.ProgressBar
        Set(ByVal Value As System.Windows.Forms.ProgressBar)
            m_ProgressBar = Value
            m_ProgressBar.Minimum = 0
            m_ProgressBar.Maximum = k__MaxPbarValue
            m_ProgressBar.Value = 0
        End Set
    End Property

    Public WriteOnly Property IsLocal As Boolean
        Set(value As Boolean)
            m_IsLocal = value
        End Set
    End Property

    ''' <summary>
    ''' Whole seconds that a finished form stays on screen. CloseUserForm multiplies it by 1000 for
    ''' Thread.Sleep, so 2 gives a 2000 ms pause.
    ''' </summary>
    Public WriteOnly Property ShowSleepSecs As Integer
        Set(value As Integer)
            m_ShowSleepSecs = value
        End Set
    End Property

    ''' <summary>
    ''' Switches the directory copies to list mode until FileLocale is set again.
    ''' </summary>
    Public WriteOnly Property ElencoFiles() As String()
        Set(value As String())
            m_ElencoFiles = value
            m_usaelencofile = True
        End Set
    End Property

    ''' <summary>
    ''' Subfolder names that the recursive copy methods join, after the root folder, to DirRemota
    ''' with "/" and to DirLocale with "\".
    ''' </summary>
    Public Property ElencoDirs() As String()
        Set(value As String())
            m_ElencoDirs = value
        End Set
        Get
            Return m_ElencoDirs
        End Get
    End Property

    ''' <summary>
    ''' Until an operation fails this returns the initial 1024 NUL characters.
    ''' </summary>
    Public ReadOnly Property LastErrorMsg As String
        Get
            Return m_LastErrorMsg
        End Get
    End Property
#End Region

#Region "OPERAZIONI PUBBLICHE"

#Region "INIT"
    ''' <summary>
    ''' Returns False when any Inizializza step fails. If AbEnd returns after an exception, the
    ''' function reaches End Function and yields the Boolean default, False; the same holds for
    ''' every Function here that ends in a Catch.
    ''' </summary>
    Public Function InitFtp() As Boolean

        Try
            '__________________________________________________
            If Inizializza() = False Then
                Return False
            End If
            '__________________________________________________
            WriteLog("[InitFtp()]-> Operazione completata.")
            Return True
        Catch ex As Exception
            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)
        End Try

    End Function

    ''' <summary>
    ''' Disconnects when connected, releases the library only when exactly one initialization is
    ''' counted, and stops the log. A count other than 1 is only logged and left unchanged.
    ''' </summary>
    Public Sub CloseFtp()
        Try
            If IsInstanceInitialized = False Then
                m_LastErrorMsg = "OOftp NOT IsInstanceInitialized"
                Return
            End If

            WriteLog(k__sepline)
            WriteLog("[REQUEST]->CloseFtp")
            WriteLog(k__sepline)

            ' Checked before disconnecting so that a CloseFtp after Logout does not disconnect
            ' twice.
            If m_OOftp.IsConnected Then
                m_OOftp.Disconnect()
            End If

            If InitRefCount = 1 Then
                m_OOftp.Uninitialize()
                InitRefCount = 0

            Else
                WriteLog("Attenzione, bad initrefcount: " & InitRefCount.ToString)

            End If

            WriteLog("[CloseFtp()]-> Operazione completata.")

            StopLog()
        Catch ex As Exception
            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)
        End Try
    End Sub
#End Region

#Region "LOGIN/OUT NEL SERVER"
    ''' <summary>
    ''' Connects and logs in using the fields that Get_FTPini or the setters filled. On failure,
    ''' CST_error logs the library and server codes and closes the form before the method returns
    ''' False.
    ''' </summary>
    Public Function LoginAsincrono() As Boolean
        Try
            If IsInstanceInitialized = False Then
                m_LastErrorMsg = "OOftp NOT IsInstanceInitialized"
                Return False
            End If


            WriteLog(k__sepline)
            WriteLog("[REQUEST]->LoginAsincrono")
            WriteLog(k__sepline)

            ShowUserForm()

            If m_Visualizza = True Then
                ' 50 on the 0 to 1000 scale shows 5 percent while the connection is being opened.
                m_ProgressBar.Value = 50
                m_ProgressBar.Refresh()
            End If

            '__________________________________________________
            m_Opzioni = SocketTools.FtpOptions.ftpOptionNone
            ' m_Opzioni is rebuilt from ftpOptionNone just above on every login, so the passive
            ' and firewall flags of an earlier login never carry over; each flag is ORed in only
            ' when its field is True.
            If m_ModoPassivo = True Then
                m_Opzioni = m_Opzioni Or SocketTools.FtpOptions.ftpOptionPassive
            End If

            If m_optionNatRouter = True Then
                m_Opzioni = m_Opzioni Or SocketTools.FtpOptions.ftpOptionFirewall
            End If

            WriteLog("ShowForm......: " & m_Visualizza.ToString)
            WriteLog("NoMessages....: " & gv_NoMessages.ToString)
            WriteLog("NomeComputer..: " & m_NomeComputer)
            WriteLog("PortaRemota...: " & m_PortaRemota.ToString)
            WriteLog("Timeout.......: " & m_Timeout.ToString)
            WriteLog("IsLocal.......: " & m_IsLocal.ToString)
            WriteLog("Sigla.........: " & m_Sigla)
            WriteLog("OptionPassive.: " & m_ModoPassivo.ToString)
            WriteLog("OptionFirewall: " & m_optionNatRouter.ToString)

            With m_OOftp
                ' FileType and BufferSize are set before Connect and again after it, and each
                ' transfer method sets them once more, so a change made between calls does not
                ' last into the next transfer.
                .Blocking = False
                .FileType = SocketTools.FtpFileType.fileTypeImage
                .BufferSize = 94720
            End With

            If m_OOftp.Connect(m_NomeComputer, _
                               m_PortaRemota, _
                               m_Login, _
                               m_Password, _
                               m_Account, _
                               m_Timeout, _
                               m_Opzioni) = False Then

                CST_error(e__CataLibs.Ftp)
                Return False

            End If

            ' Logs the server's reply code and text after login; it runs again after the options
            ' are reapplied.
            CST_getserverinfos(e__CataLibs.Ftp)
            WriteLog("System..........: " & m_OOftp.System)

            '__________________________________________________
            WriteLog("[LoginAsincrono()]-> ReSetting some options.")

            With m_OOftp
                .FileType = SocketTools.FtpFileType.fileTypeImage
                .BufferSize = 94720
            End With

            CST_getserverinfos(e__CataLibs.Ftp)

            CloseUserForm()

            WriteLog("[LoginAsincrono()]-> Operazione completata.")

            Return True
        Catch ex As Exception
            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)
        End Try
    End Function


    ''' <summary>
    ''' Disconnects but leaves the library initialized and InitRefCount at 1. A following InitFtp is
    ''' therefore refused until CloseFtp runs. The log is also stopped here.
    ''' </summary>
    Public Function Logout() As Boolean

        Try
            If IsInstanceInitialized = False Then
                m_LastErrorMsg = "OOftp NOT IsInstanceInitialized"
                Return False
            End If

            WriteLog(k__sepline)
            WriteLog("[REQUEST]->Logout")
            WriteLog(k__sepline)

            '__________________________________________________
            If m_OOftp.IsConnected Then
                m_OOftp.Disconnect()
            End If

            CST_getserverinfos(e__CataLibs.Ftp)

            WriteLog("[Logout()]-> Operazione completata.")

            StopLog()

            Return True
        Catch ex As Exception
            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)
        End Try

    End Function

#End Region

#Region "TRASFERIMENTO DATI"

    ''' <summary>
    ''' Treats m_DirRemota as a "|"-separated list, for example "${GISTUDIO}/a|${GISTUDIO}/a/b", and
    ''' makes sure that each entry exists on the server, creating it when the server will not change
    ''' into it.
    ''' </summary>
    Public Function CreaDirRemota() As Boolean

        Try
            If IsInstanceInitialized = False Then
                m_LastErrorMsg = "OOftp NOT IsInstanceInitialized"
                Return False
            End If

            WriteLog(k__sepline)
            WriteLog("[REQUEST]->CreaDirRemota")
            WriteLog(k__sepline)

            WriteLog("IsLocal: " & m_IsLocal.ToString)
            WriteLog("m_dirremota o pipelist: " & m_DirRemota)


            '__________________________________________________
            With m_OOftp
                .FileType = SocketTools.FtpFileType.fileTypeImage
                .BufferSize = 94720
            End With


            Dim v_dirsrem() As String = m_DirRemota.Split("|"c)
            For c As Integer = 0 To v_dirsrem.Length - 1
                '__________________________________________________
                m_DirRemota = RisolviPath(v_dirsrem(c))
                WriteLog("prova chdir su Dir remota: " & m_DirRemota)

                ' A successful change moves the server's current directory, so a relative entry
                ' later in the list is taken from there.
                If m_OOftp.ChangeDirectory(m_DirRemota) Then
                    WriteLog("chdir ok, no create")
                    WriteLog("[FtpChangeDirectory()]-> Operazione completata.")

                Else
                    WriteLog("bad chdir, prova creazione Dir remota: " & m_DirRemota)

                    ' A failed creation stops the loop; entries already created stay on the
                    ' server, and entries after it are not tried.
                    If m_OOftp.MakeDirectory(m_DirRemota) = False Then
                        '__________________________________________________
                        CST_error(e__CataLibs.Ftp)
                        Return False
                    End If

                End If

            Next

            WriteLog("[CreaDirRemota()]-> Operazione completata.")

            Return True
        Catch ex As Exception
            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)
        End Try
    End Function

#Region "FILE"
    ''' <summary>
    ''' Uploads m_FileLocale to the resolved m_FileRemoto; the local path is used as it stands.
    ''' </summary>
    Public Function CopiaFileSulServer() As Boolean

        Try
            If IsInstanceInitialized = False Then
                m_LastErrorMsg = "OOftp NOT IsInstanceInitialized"
                Return False
            End If

            WriteLog(k__sepline)
            WriteLog("[REQUEST]->CopiaFileSulServer")
            WriteLog(k__sepline)

            ShowUserForm()

            ' m_FileRemoto keeps the resolved path after this call.
            m_FileRemoto = RisolviPath(m_FileRemoto)


            WriteLog("Locale: " & m_FileLocale)
            WriteLog("Remoto: " & m_FileRemoto)

            '__________________________________________________
            With m_OOftp
                .FileType = SocketTools.FtpFileType.fileTypeImage
                .BufferSize = 94720
            End With

            If m_OOftp.PutFile(m_FileLocale, _
                               m_FileRemoto, _
                               SocketTools.FtpTransferOptions.ftpOptionNone) = False Then

                CST_error(e__CataLibs.Ftp)
                Return False

            End If

            CST_getserverinfos(e__CataLibs.Ftp)
            CloseUserForm()

            WriteLog("[CopiaFileSulServer()]-> Operazione completata.")

            Return True
        Catch ex As Exception
            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)
        End Try

    End Function

    ''' <summary>
    ''' Downloads the resolved m_FileRemoto to m_FileLocale. Like the upload, it leaves the resolved
    ''' form in m_FileRemoto.
    ''' </summary>
    Public Function CopiaFileDalServer() As Boolean

        Try
            If IsInstanceInitialized = False Then
                m_LastErrorMsg = "OOftp NOT IsInstanceInitialized"
                Return False
            End If

            WriteLog(k__sepline)
            WriteLog("[REQUEST]->CopiaFileDalServer")
            WriteLog(k__sepline)

            WriteLog("IsLocal: " & m_IsLocal.ToString)

            ShowUserForm()

            m_FileRemoto = RisolviPath(m_FileRemoto)

            WriteLog("Remoto: " & m_FileRemoto)
            WriteLog("Locale: " & m_FileLocale)



            '__________________________________________________
            With m_OOftp
                .FileType = SocketTools.FtpFileType.fileTypeImage
                .BufferSize = 94720
            End With

            If m_OOftp.GetFile(m_FileLocale, _
                               m_FileRemoto, _
                               SocketTools.FtpTransferOptions.ftpOptionNone) = False Then

                CST_error(e__CataLibs.Ftp)
                Return False

            End If

            CST_getserverinfos(e__CataLibs.Ftp)
            CloseUserForm()

            WriteLog("[CopiaFileDalServer()]-> Operazione completata.")

            Return True
        Catch ex As Exception
            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)
        End Try

    End Function
#End Region

#Region "DIRECTORY"
    ''' <summary>
    ''' Downloads one folder in filter or list mode according to m_usaelencofile. On failure, the
    ''' helper has already run CST_error, which closes the form.
    ''' </summary>
    Public Function CopiaDirectoryDalServer() As Boolean

        Try
            If IsInstanceInitialized = False Then
                m_LastErrorMsg = "OOftp NOT IsInstanceInitialized"
                Return False
            End If

            WriteLog(k__sepline)
            WriteLog("[REQUEST]->CopiaDirectoryDalServer")
            WriteLog(k__sepline)

            WriteLog("IsLocal: " & m_IsLocal.ToString)

            ShowUserForm()

            '__________________________________________________
            With m_OOftp
                .FileType = SocketTools.FtpFileType.fileTypeImage
                .BufferSize = 94720

            End With

            ' m_usaelencofile is False after FileLocale is set and True after ElencoFiles is set.
            Select Case m_usaelencofile
                Case False
                    '---------------------------------------------------------------------
                    If CopiaDirectoryDalServer_Filtro() = False Then
                        Return False
                    End If

                Case True
                    '---------------------------------------------------------------------
                    If CopiaDirectoryDalServer_Elenco() = False Then
                        Return False
                    End If
            End Select
            '---------------------------------------------------------------------
            CloseUserForm()

            WriteLog("[CopiaDirectoryDalServer()]-> Operazione completata.")

            Return True
        Catch ex As Exception
            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)
        End Try
    End Function

    ''' <summary>
    ''' Downloads the root folder and then each ElencoDirs subfolder, creating the local folders
    ''' when needed. The Boolean results of the inner copies are not checked, so a failed subfolder
    ''' does not stop the loop.
    ''' </summary>
    Public Function CopiaDirectoryRicorsivaDalServer() As Boolean

        Try
            If IsInstanceInitialized = False Then
                m_LastErrorMsg = "OOftp NOT IsInstanceInitialized"
                Return False
            End If

            WriteLog(k__sepline)
            WriteLog("[REQUEST]->CopiaDirectoryRicorsivaDalServer")
            WriteLog(k__sepline)

            WriteLog("IsLocal: " & m_IsLocal.ToString)

            ShowUserForm()

            '__________________________________________________
            With m_OOftp
                .FileType = SocketTools.FtpFileType.fileTypeImage
                .BufferSize = 94720
            End With

            '---------------------------------------------------------------------
            ' The roots are captured before the first copy because CopiaDirectoryDalServer_Filtro
            ' overwrites m_DirRemota with its resolved form. The subfolder paths below are built
            ' from the unresolved root.
            Dim vRootRemoteDir As String = m_DirRemota
            Dim vRootlocalDir As String = m_DirLocale
            ' The local root is created before the first download; a creation failure goes to
            ' AbEnd.
            If IO.Directory.Exists(m_DirLocale) = False Then
                Try
                    IO.Directory.CreateDirectory(m_DirLocale)

                Catch ex As Exception
                    AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)

                End Try

            End If
            Call CopiaDirectoryDalServer()

            ' ElencoDirs must be set; when it is Nothing, GetUpperBound raises an exception that
            ' the outer Catch passes to AbEnd.
            For c As Integer = 0 To ElencoDirs.GetUpperBound(0) - 1

                ' With root "${GISTUDIO}/dati" and entry "mesi", the remote folder becomes
                ' "${GISTUDIO}/dati/mesi", which the filter helper resolves; the local folder
                ' joins with "\".
                m_DirRemota = vRootRemoteDir & "/" & m_ElencoDirs(c)
                m_DirLocale = vRootlocalDir & "\" & m_ElencoDirs(c)

                If IO.Directory.Exists(m_DirLocale) = False Then
                    Try
                        IO.Directory.CreateDirectory(m_DirLocale)

                    Catch ex As Exception
                        AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)
                    End Try

                End If

                WriteLog("Dir Remota n " & c.ToString & ": " & m_DirRemota)
                WriteLog("Dir Locale n " & c.ToString & ": " & m_DirLocale)

                ' The inner call's CloseUserForm closes the form opened by the previous
                ' ShowUserForm and clears m_ProgressBar, so each subfolder opens a new form and
                ' pauses for ShowSleepSecs at its end; the final CloseUserForm below finds no
                ' form.
                Call CopiaDirectoryDalServer()

            Next

            CloseUserForm()

            WriteLog("[CopiaDirectoryRicorsivaDalServer()]-> Operazione completata.")

            Return True

        Catch ex As Exception
            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)

        End Try

    End Function

    ''' <summary>
    ''' Uploads one folder in filter or list mode according to m_usaelencofile, which is set in the
    ''' same way as for the download.
    ''' </summary>
    Public Function CopiaDirectorySulServer() As Boolean

        Try
            If IsInstanceInitialized = False Then
                m_LastErrorMsg = "OOftp NOT IsInstanceInitialized"
                Return False
            End If

            WriteLog(k__sepline)
            WriteLog("[REQUEST]->CopiaDirectorySulServer")
            WriteLog(k__sepline)

            WriteLog("IsLocal: " & m_IsLocal.ToString)

            ShowUserForm()

            '__________________________________________________
            With m_OOftp
                .FileType = SocketTools.FtpFileType.fileTypeImage
                .BufferSize = 94720
            End With


            '__________________________________________________
            Select Case m_usaelencofile
                Case False
                    '---------------------------------------------------------------------
                    If CopiaDirectorySulServer_Filtro() = False Then
                        Return False
                    End If

                Case True
                    '---------------------------------------------------------------------
                    If CopiaDirectorySulServer_Elenco() = False Then
                        Return False
                    End If
            End Select


            '---------------------------------------------------------------------
            CloseUserForm()
            WriteLog("[CopiaDirectorySulServer()]-> Operazione completata.")

            Return True
        Catch ex As Exception
            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)
        End Try
    End Function

    ''' <summary>
    ''' Uploads the root folder and then each ElencoDirs subfolder. The local subfolders are not
    ''' checked for existence, and the inner results are not checked, so the loop continues past a
    ''' failed folder.
    ''' </summary>
    Public Function CopiaDirectoryRicorsivaSulServer() As Boolean
        Try
            If IsInstanceInitialized = False Then
                m_LastErrorMsg = "OOftp NOT IsInstanceInitialized"
                Return False
            End If

            WriteLog(k__sepline)
            WriteLog("[REQUEST]->CopiaDirectoryRicorsivaSulServer")
            WriteLog(k__sepline)

            WriteLog("IsLocal: " & m_IsLocal.ToString)

            ShowUserForm()

            '__________________________________________________
            With m_OOftp
                .FileType = SocketTools.FtpFileType.fileTypeImage
                .BufferSize = 94720
            End With

            '---------------------------------------------------------------------
            ' Captured before the first upload, because CopiaDirectorySulServer_Filtro overwrites
            ' m_DirRemota with its resolved form.
            Dim vRootRemoteDir As String = m_DirRemota
            Dim vRootlocalDir As String = m_DirLocale

            ' The root is uploaded before the loop; no remote folder is created for it.
            Call CopiaDirectorySulServer()

            For c As Integer = 0 To ElencoDirs.GetUpperBound(0) - 1

                ' The subfolder paths are rebuilt from the unresolved roots, for example
                ' "${GISTUDIO}/dati" plus "mesi" gives "${GISTUDIO}/dati/mesi".
                m_DirRemota = vRootRemoteDir & "/" & m_ElencoDirs(c)
                m_DirLocale = vRootlocalDir & "\" & m_ElencoDirs(c)

                Try
                    WriteLog("Dir Remota assente, provo a crearla")
                    WriteLog("Dir Remota n " & c.ToString & ": " & m_DirRemota)
                    WriteLog("Dir Locale n " & c.ToString & ": " & m_DirLocale)

                    ' MakeDirectory fails on a folder that is already there. Its files are uploaded
                    ' either way, and CopiaDirectorySulServer ends in CST_error when the folder can
                    ' neither be entered nor created.
                    If m_OOftp.MakeDirectory(RisolviPath(m_DirRemota)) = True Then
                        WriteLog("Dir Remota " & m_DirRemota & " assente, CREATA!!!")

                    Else
                        WriteLog("Dir Remota " & m_DirRemota & " assente, IMPOSSIBILE CREARLA!!!")

                    End If

                    Call CopiaDirectorySulServer()

                Catch ex As Exception
                    AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)

                End Try

            Next

            CloseUserForm()
            WriteLog("[CopiaDirectoryRicorsivaSulServer()]-> Operazione completata.")

            Return True

        Catch ex As Exception
            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)

        End Try


    End Function
#End Region

#End Region


    ''' <summary>
    ''' Keeps the interface responsive while commands run, and fills the bar on each command reply
    ''' unless messages or the display are off.
    ''' </summary>
    Private Sub m_OOftp_OnCommand(ByVal sender As Object, ByVal e As SocketTools.CommandEventArgs) Handles m_OOftp.OnCommand
        Try
            ' DoEvents runs before the early exits, so pending window messages are processed even
            ' when nothing is drawn.
            System.Windows.Forms.Application.DoEvents()

            If gv_NoMessages = True Then
                Exit Sub
            End If

            If m_Visualizza = False Then
                Exit Sub
            End If

            If m_ProgressBar Is Nothing Then
                'Impoosibile all'init con un forshow.show
                Exit Sub
            End If

            ' Each command reply sets the bar to full; m_m_OOftp_OnProgress lowers it again during
            ' a transfer.
            m_ProgressBar.Value = k__MaxPbarValue
            If frmShow IsNot Nothing Then
                With frmShow
                    .Activate()
                    .Refresh()
                End With
            End If

            System.Windows.Forms.Application.DoEvents()

        Catch ex As Exception
            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)
        End Try
    End Sub


    ''' <summary>
    ''' Converts the library's percentage into the 0 to 1000 bar range during transfers.
    ''' </summary>
    Private Sub m_OOftp_OnProgress(ByVal sender As Object, ByVal e As SocketTools.ProgressEventArgs) Handles m_OOftp.OnProgress
        Try
            System.Windows.Forms.Application.DoEvents()

            If gv_NoMessages = True Then
                Exit Sub
            End If

            If m_Visualizza = False Then
                Exit Sub
            End If

            If m_ProgressBar Is Nothing Then
                Exit Sub
            End If

            ' For Percent 37 the bar gets 1000 × 0.37 = 370. When BytesTotal is 0, the percentage
            ' is not used and the bar is set to full.
            If e.BytesTotal <> 0 Then
                m_ProgressBar.Value = CType((k__MaxPbarValue) * (e.Percent / 100), Integer)
            Else
                m_ProgressBar.Value = k__MaxPbarValue
            End If

            m_ProgressBar.Refresh()
            System.Windows.Forms.Application.DoEvents()

        Catch ex As Exception
            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)
        End Try
    End Sub
#End Region

#Region "OPERAZIONI PRIVATE"

    ''' <summary>
    ''' Runs the steps in a fixed order: the system file, the log, the library, then the INI
    ''' settings. The first failing step returns False and leaves the instance uninitialized.
    ''' </summary>
    Private Function Inizializza() As Boolean
        Try
            ' Cleared first, so a failed re-initialization leaves the public methods blocked.
            IsInstanceInitialized = False

            If Get_GISTALLERSYS() = False Then
                Return False
            End If

            ' WriteLog calls in the later steps come after this, so the log is already open when
            ' they write.
            If StartLog() = False Then
                Return False
            End If

            If Init_Catalyst() = False Then
                Return False
            End If

            If Get_FTPini() = False Then
                Return False
            End If

            IsInstanceInitialized = True
            WriteLog("-> Inizializza() Operazione completata.")

            Return True
        Catch ex As Exception
            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)
        End Try
    End Function

    ''' <summary>
    ''' Initializes the library once per instance and sets its tracing; InitRefCount then becomes 1.
    ''' </summary>
    Private Function Init_Catalyst() As Boolean

        Try
            WriteLog(k__sepline)
            WriteLog("Licenza di sviluppo ed utilizzo riservata a Azienda Esempio")
            WriteLog("Init_Catalyst: ********")

            ' A second initialization without an intervening CloseFtp is refused, so calling
            ' InitFtp twice returns False the second time.
            If InitRefCount <> 0 Then
                WriteLog("Errore, catalyst già inizializzata: " & InitRefCount.ToString)
                Return False
            End If

            System.Windows.Forms.Application.DoEvents()

            If m_OOftp.Initialize("YOUR_SOCKETTOOLS_LICENSE_KEY") = False Then
                CST_error(e__CataLibs.Ftp)
            End If

            ' Tracing writes hex dumps to m_TraceFilePath. Otherwise tracing is switched off, with
            ' a fixed name and the default flags.
            If m_ActivateTracing = True Then
                WriteLog("Tracing Enabled on: " & m_TraceFilePath)
                With m_OOftp
                    .Trace = True
                    .TraceFile = m_TraceFilePath
                    .TraceFlags = SocketTools.TraceOptions.traceHexDump
                End With
            Else
                WriteLog("Tracing Disabled.")
                With m_OOftp
                    .Trace = False
                    .TraceFile = "<UndefTraceFile>"
                    .TraceFlags = SocketTools.TraceOptions.traceDefault
                End With
            End If

            InitRefCount = InitRefCount + 1
            WriteLog("-> Init_Catalyst() Operazione completata.")
            Return True
        Catch ex As Exception
            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)
        End Try
    End Function

    Private Sub Free_Catalyst()
        Try
            WriteLog(k__sepline)
            WriteLog("Free_Catalyst")

            If m_OOftp.IsInitialized Then
                m_OOftp.Uninitialize()

            End If

            If m_OOftp.IsConnected Then
                m_OOftp.Disconnect()

            End If

            If m_OOftp.IsInitialized Then
                m_OOftp.Uninitialize()

            End If

            If InitRefCount = 1 Then
                InitRefCount = 0
            Else
                WriteLog("Bad InitRefCount: " & InitRefCount.ToString)

            End If


        Catch ex As Exception
            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)
        End Try
    End Sub

#Region "STANDARD CATALYST"

    ''' <summary>
    ''' Logs the library's last server reply code and text after an operation; it changes no state
    ''' except when the library kind is not handled.
    ''' </summary>
    Private Sub CST_getserverinfos(ByVal p_Lib As e__CataLibs)

        Try
            WriteLog(k__sepline)
            WriteLog("CST_getserverinfos")

            Dim v_lastservercode As Integer = 0
            Dim v_lastserverstring As String = String.Empty

            Select Case p_Lib
                Case e__CataLibs.Ftp
                    v_lastservercode = m_OOftp.ResultCode
                    v_lastserverstring = m_OOftp.ResultString

                ' An unhandled library kind closes the form and calls AbEnd before the message is
                ' logged.
                Case Else
                    CloseUserForm()
                    AbEnd(Nothing, Nothing, Nothing, 1)
                    WriteLog("Libreria sconosciuta: " & p_Lib.ToString)

            End Select

            WriteLog("LastServerCode..: " & v_lastservercode.ToString)
            WriteLog("LastServerString: " & v_lastserverstring)


        Catch ex As Exception

            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)
        End Try

    End Sub

    ''' <summary>
    ''' Central failure path: it logs the library error number and text and the server reply, closes
    ''' the form, stores the error text for LastErrorMsg and calls AbEnd. Its callers return False
    ''' after it.
    ''' </summary>
    Private Sub CST_error(ByVal p_Lib As e__CataLibs)

        Try
            WriteLog(k__sepline)
            WriteLog("CST_error")

            Dim v_error As Integer = 0
            Dim v_errorstring As String = String.Empty

            Dim v_lastservercode As Integer = 0
            Dim v_lastserverstring As String = String.Empty

            Select Case p_Lib
                Case e__CataLibs.Ftp
                    v_error = m_OOftp.LastError
                    v_errorstring = m_OOftp.LastErrorString

                    v_lastservercode = m_OOftp.ResultCode
                    v_lastserverstring = m_OOftp.ResultString

                Case Else
                    CloseUserForm()
                    AbEnd(Nothing, Nothing, Nothing, 1)
                    WriteLog("Libreria sconosciuta: " & p_Lib.ToString)

            End Select

            WriteLog("ErrorNumber.....: " & v_error.ToString)
            WriteLog("ErrorString.....: " & v_errorstring)
            WriteLog("LastServerCode..: " & v_lastservercode.ToString)
            WriteLog("LastServerString: " & v_lastserverstring)

            CloseUserForm()

            ' Stored before AbEnd, so the message is available to a caller if AbEnd returns.
            m_LastErrorMsg = v_errorstring
            AbEnd(Nothing, Nothing, Nothing, 1)
        Catch ex As Exception
            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)
        End Try

    End Sub

#End Region

#Region "FORM STANDARD GSTALLER"
    ''' <summary>
    ''' Opens the progress form only when display is on and no bar exists yet. A caller-supplied
    ''' bar, or a form that is still open, suppresses a new one.
    ''' </summary>
    Private Function ShowUserForm() As Boolean

        Try
            WriteLog("ShowUserForm")

            ' When messages are silenced, any form left open from an earlier call is closed first.
            If gv_NoMessages Then
                CloseUserForm()
            End If


            '__________________________________________________
            If m_Visualizza = True And m_ProgressBar Is Nothing Then
                frmShow = New frm_Ftp
                With frmShow
                    .lbl_Titolo.Text = m_Titolo
                    .pbar_Trasferimento.Value = 0

                    .pbar_Trasferimento.Maximum = k__MaxPbarValue
                    .pbar_Trasferimento.Minimum = 0

                    ' The form's bar becomes m_ProgressBar, so the event handlers and
                    ' CloseUserForm work on it.
                    m_ProgressBar = .pbar_Trasferimento

                    .Show()
                    .Activate()
                    .Refresh()
                End With

            End If

            Return True
        Catch ex As Exception
            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)
        End Try
    End Function

    ''' <summary>
    ''' Acts only on a form created by ShowUserForm. It fills the bar, pauses for m_ShowSleepSecs ×
    ''' 1000 ms, closes the form and clears m_ProgressBar so that the next ShowUserForm builds a new
    ''' one.
    ''' </summary>
    Private Function CloseUserForm() As Boolean
        Try
            WriteLog("CloseUserForm")

            '__________________________________________________
            If m_Visualizza = True Then
                If Not (frmShow Is Nothing) Then

                    m_ProgressBar.Value = k__MaxPbarValue
                    m_ProgressBar.Refresh()
                    Threading.Thread.Sleep(m_ShowSleepSecs * k__MaxPbarValue)

                    frmShow.Close()
                    frmShow = Nothing

                    ' Clearing the bar also makes the event handlers exit early until a new form
                    ' or bar is set.
                    m_ProgressBar = Nothing

                End If

            End If

        Catch ex As Exception
            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)
        End Try
    End Function
#End Region

#Region "INIZIALIZZAZIONE PATH ENVIRONMENT under GISTALLERSYS/INI"
    ''' <summary>
    ''' Loads the system drive and directory into the shared gsys__ fields. A file that is missing
    ''' or unreadable is reported through AbEnd.
    ''' </summary>
    Private Function Get_GISTALLERSYS() As Boolean
        Try
            If gv_GSYS.Exist Then
            Else
                AbEnd(Nothing, Nothing, "Impossibile accedere al file: " & gv_GSYS.GetGistallerSysPath, 1)
            End If

            '__________________________________________________
            gsys__GiSystemDrive = "??:"

            If gv_GSYS.GistallerSysRead = True Then
            Else
                AbEnd(Nothing, Nothing, "Impossibile leggere il file: " & gv_GSYS.GetGistallerSysPath, 1)
            End If

            gsys__GiSystemDrive = gv_GSYS.GetGistallerSysData.GISYSTEMDRIVE
            gsys__GiSystemDir = gv_GSYS.GetGistallerSysData.GISYSTEMDIR

            Return True
        Catch ex As Exception
            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)
        End Try
    End Function

    ''' <summary>
    ''' Fills the connection fields from the "FTP" section of m_IniFilePath, using the defaults set
    ''' before each GetValue when an entry is absent. Any exception, including a non-numeric port or
    ''' timeout, goes to the Catch and AbEnd.
    ''' </summary>
    Private Function Get_FTPini() As Boolean
        Try
            WriteLog(k__sepline)
            WriteLog("Get_FTPini")
            WriteLog("m_IniFilePath: " & m_IniFilePath)

            'Test esistenza File
            If IO.File.Exists(m_IniFilePath) = True Then
            Else
                AbEnd(Nothing, Nothing, "Impossibile leggere il file: " & m_IniFilePath, 1)
            End If
            '__________________________________________________


            Dim v_TipoServer As String = "?"
            Dim v_PwdInChiaro As String = "?"
            Dim v_NomeServerIp As String = "?"


            Dim inig As New GisIniFile.GetPut
            Dim v_EncryptedPwd, v_PasswordKey, v_salt, v_hashAlgorithm, v_InitVect As String
            Dim v_PasswordIterations, v_keySize As Integer

            With inig
                '__________________________________________________
                'System
                '__________________________________________________
                .FileName = m_IniFilePath
                .SectionName = "FTP"

                .DefaultValue = "NoOS"
                .EntryName = "gftp_TipoServer"
                v_TipoServer = .GetValue

                ' Matching ignores case. Any other value, including the "NoOS" default, selects
                ' UnxOS.
                Select Case v_TipoServer.ToLower

                    Case "winos"
                        m_TipoServer = e__TipoServer.WinOS

                    Case "unxos"
                        m_TipoServer = e__TipoServer.UnxOS

                    Case Else
                        m_TipoServer = e__TipoServer.UnxOS

                End Select
                '__________________________________________________

                .DefaultValue = "MyFtpServer"
                .EntryName = "gftp_NomeServer"
                m_NomeComputer = .GetValue

                .DefaultValue = "null"
                .EntryName = "gftp_IPserver"
                ' A gftp_IPserver entry replaces the name from gftp_NomeServer; the name is kept
                ' only when that entry is absent or literally "null".
                v_NomeServerIp = .GetValue
                If v_NomeServerIp <> "null" Then
                    m_NomeComputer = v_NomeServerIp
                End If


                '__________________________________________________
                'Login/Pwd
                '__________________________________________________
                .DefaultValue = "NoUser"
                .EntryName = "gftp_Login"
                m_Login = .GetValue

                .DefaultValue = "N"
                .EntryName = "gftp_PwdInChiaro"
                v_PwdInChiaro = .GetValue

                ' "N", the default, means gftp_Pwd is encrypted; any other value means plain text.
                If v_PwdInChiaro.ToUpper = "N" Then


                    v_PasswordKey = "YOUR_PASSWORD_KEY"

                    v_salt = "YOUR_SALT"
                    v_hashAlgorithm = "SHA1"
                    v_PasswordIterations = 2
                    v_InitVect = "YOUR_INIT_VECTOR"
                    v_keySize = 192

                    .DefaultValue = "YOUR_ENCRYPTED_DEFAULT_PASSWORD"
                    .EntryName = "gftp_Pwd"
                    v_EncryptedPwd = .GetValue

                    ' Decrypts gftp_Pwd with parameters fixed in this method, so the INI value
                    ' must have been encrypted with the same ones. When the entry is absent, the
                    ' default value set above is decrypted instead.
                    m_Password = GisCrypto.RijndaelSimple.Decrypt(v_EncryptedPwd, _
                                                                  v_PasswordKey, v_salt, v_hashAlgorithm, v_PasswordIterations, v_InitVect, v_keySize)
                Else
                    .DefaultValue = "NoPass"
                    .EntryName = "gftp_Pwd"
                    m_Password = .GetValue
                End If

                '__________________________________________________
                'Parametri di connessione
                '__________________________________________________
                Select Case v_TipoServer.ToLower
                    Case "winos"
                        .DefaultValue = "0"

                    Case "unxos"
                        .DefaultValue = "0"

                    Case Else
                        .DefaultValue = "0"


                End Select

                .EntryName = "gftp_PortaRemota"
                ' Convert.ToInt32 raises a FormatException for a non-numeric entry, which reaches
                ' the Catch.
                m_PortaRemota = Convert.ToInt32(.GetValue)

                .DefaultValue = "120"
                .EntryName = "gftp_Timeout"
                m_Timeout = Convert.ToInt32(.GetValue)


                .DefaultValue = "NO"
                .EntryName = "gftp_PathCompleto"
                ' Only "SI", in any case, enables full paths; "NO", an absent entry or any other
                ' text disables them.
                Select Case .GetValue.ToUpper
                    Case "NO"
                        m_UsaPathCompleto = False

                    Case "SI"
                        m_UsaPathCompleto = True

                    Case Else
                        m_UsaPathCompleto = False

                End Select


                .EntryName = "gftp_optionNatRouter"
                .DefaultValue = "NO"
                Select Case .GetValue.ToUpper
                    Case "NO"
                        m_optionNatRouter = False

                    Case "SI"
                        m_optionNatRouter = True

                    Case Else
                        m_optionNatRouter = False

                End Select

                .EntryName = "gftp_PassiveMode"
                .DefaultValue = "??"
                ' Only "NO" turns passive mode off; an absent entry (default "??") or any other
                ' value turns it on.
                Select Case .GetValue.ToUpper
                    Case "NO"
                        WriteLog("gftp_PassiveMode: NO")
                        m_ModoPassivo = False

                    Case "SI"
                        WriteLog("gftp_PassiveMode: SI")
                        m_ModoPassivo = True

                    Case Else
                        WriteLog("gftp_PassiveMode: else, assume SI")
                        m_ModoPassivo = True

                End Select

            End With

            WriteLog("-> Get_FTPini() Operazione completata.")
            Return True

        Catch ex As Exception
            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)

        End Try
    End Function

#End Region

#Region "OVERLOAD DI SISTEMA"

    ''' <summary>
    ''' Dispatches to the resolver for m_TipoServer. With Indefinito it calls AbEnd and returns
    ''' "NullPath", which is also returned after an exception.
    ''' </summary>
    Private Function RisolviPath(ByVal p_path As String) As String

        Try
            WriteLog(k__sepline)
            WriteLog("RisolviPath")

            If p_path Is Nothing Then
                AbEnd(Nothing, Nothing, "Parametro non valido, p_path", 1)
            End If

            If m_rootpath Is Nothing Then
                AbEnd(Nothing, Nothing, "Parametro non valido, m_rootpath", 1)
            End If

            Select Case m_TipoServer
                Case e__TipoServer.UnxOS
                    Return RisolviPath_UnxOS(p_path)

                Case e__TipoServer.WinOS
                    Return RisolviPath_WinOS(p_path)

                Case Else
                    AbEnd(Nothing, Nothing, "Tipo OSremoto sconoscito: " & m_TipoServer.ToString, 1)
                    Return "NullPath"

            End Select


        Catch ex As Exception
            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)
            Return "NullPath"

        End Try

    End Function

    ''' <summary>
    ''' Turns a local or placeholder path into a Unix server path. With root "/srv/GISPAGHE" and
    ''' full paths off, "${GISTUDIO}\dati\a.txt" becomes "/dati/a.txt" and then
    ''' "/GISPAGHE/dati/a.txt". With full paths on, it becomes "/srv/GISPAGHE/dati/a.txt", which is
    ''' returned unchanged.
    ''' </summary>
    Private Function RisolviPath_UnxOS(ByVal p_path As String) As String

        Dim x_path As String   'da moved
        '---------------------------------
        Dim xrootpath_disco As String   '/home/gistudio
        Dim xrootpath_ftphome As String  'disco = fuori da home ftp, se uso un'utente 'disco' --> '/disco/home_xx' default jailed

        Try
            WriteLog(k__sepline)
            WriteLog("RisolviPath_UnxOS")

            WriteLog("RisolviPath (in): " & p_path)

            'Oss.: su qualsiasi sistema windows/linox --> da convertire con slash, perchè si stanno costruendo le stringhe
            'per ftp
            xrootpath_disco = String.Empty
            xrootpath_ftphome = String.Empty

            '__________________________________________________
            'path
            x_path = p_path.Replace("\", "/")

            '__________________________________________________
            'xrootpath_disco
            WriteLog("Risolvi m_rootpath: " & m_rootpath)
            xrootpath_disco = m_rootpath.Replace("\", "/")
            WriteLog("xrootpath: " & xrootpath_disco)

            ' Removing "/GISPAGHE" from "/srv/GISPAGHE" gives "/srv", the part that is stripped
            ' from paths when full paths are off.
            xrootpath_ftphome = xrootpath_disco.Replace("/GISPAGHE", String.Empty)

            WriteLog("Normalizzazione effettuata")
            WriteLog("xpath............: " & x_path) 'x --> can be moved, data can be moved
            WriteLog("xrootpath........: " & xrootpath_disco)
            WriteLog("xrootpath_ftphome: " & xrootpath_ftphome)

            If m_UsaPathCompleto = True Then
                WriteLog("pathcompleto: true")

                ''default per: LINOX/windows.server

                x_path = x_path.Replace("${GISTUDIO}", xrootpath_disco)

            Else
                '__________________________________________________
                'LINOX
                WriteLog("pathcompleto: false")

                x_path = x_path.Replace("${GISTUDIO}", String.Empty)
                ' String.Replace rejects an empty search string, so an empty root strips nothing.
                If xrootpath_ftphome <> String.Empty Then x_path = x_path.Replace(xrootpath_ftphome, String.Empty)

            End If

            ' A root without "GISPAGHE" skips the prefix step; the test is case-sensitive.
            If m_rootpath.IndexOf("GISPAGHE") < 0 Then
                WriteLog("(return) Pathname risolto: " & x_path)
                WriteLog(k__sepline)
                Return x_path
            End If

            WriteLog("Prima della normalizzazione per 'GISPAGHE v25' xpath: " & x_path)

            Select Case m_UsaPathCompleto
                Case False

                    ' The prefix is added only when it is missing, so an already prefixed path is
                    ' not doubled.
                    If x_path.StartsWith("/GISPAGHE") Then
                        'allora è già tutto a posto
                    Else
                        x_path = "/GISPAGHE" & x_path
                    End If

                Case True

                    'Non si deve tener conto niente del GISPAGHE, perchè 
                    'la cartella è condivisa di tempo in tempo, così come è condivisa 'C:/DISCO_GIDESK'
                    x_path = x_path

            End Select


            WriteLog("(return) Pathname risolto: " & x_path)
            WriteLog(k__sepline)

            Return x_path

        Catch ex As Exception
            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)
            Return "NullPath"

        End Try
    End Function

    ''' <summary>
    ''' Turns a local or placeholder path into a Windows server path. The local root and
    ''' "${GISTUDIO}" are mapped to "/DISCO_GISTUDIO" unless m_IsLocal is set, and the fixed GiDesk
    ''' and giserver folders are mapped to their own roots.
    ''' </summary>
    Private Function RisolviPath_WinOS(ByVal p_path As String) As String

        Dim x_path As String   'da moved
        '---------------------------------
        Dim xrootpath As String   '/home/gistudio

        Try
            WriteLog(k__sepline)
            WriteLog("RisolviPath_WinOS")

            WriteLog("RisolviPath (in): " & p_path)

            'Oss.: su qualsiasi sistema windows/linox --> da convertire con slash, perchè si stanno costruendo le stringhe
            'per ftp
            xrootpath = String.Empty


            '__________________________________________________
            'path
            x_path = p_path.Replace("\", "/")

            '__________________________________________________
            'xrootpath
            WriteLog("Risolvi m_rootpath: " & m_rootpath)
            xrootpath = m_rootpath.Replace("\", "/")
            WriteLog("xrootpath: " & xrootpath)

            xrootpath = xrootpath.Replace("/GISPAGHE", String.Empty)

            WriteLog("Normalizzazione effettuata")
            WriteLog("xpath............: " & x_path)
            WriteLog("xrootpath........: " & xrootpath)

            If m_IsLocal = False Then
                ' With root "C:\GISPAGHE", xrootpath is "C:", so "C:\GISPAGHE\dati\a.txt" becomes
                ' "/DISCO_GISTUDIO/GISPAGHE/dati/a.txt" here.
                x_path = x_path.Replace("${GISTUDIO}", "/DISCO_GISTUDIO")
                ' String.Replace rejects an empty search string, so an empty root maps nothing.
                If xrootpath <> String.Empty Then x_path = x_path.Replace(xrootpath, "/DISCO_GISTUDIO")
            Else
                'se filelocale
            End If

            ' String.Replace is case-sensitive, so "c:/gidesk" is not mapped; only the exact
            ' spellings are mapped.
            x_path = x_path.Replace("C:/GiDesk", "/DISCO_GIDESK")
            x_path = x_path.Replace("C:/giserver", "/DISCO_GISERVER")


            ' Roots without "GISPAGHE" return the mapped path at this point.
            If m_rootpath.IndexOf("GISPAGHE") < 0 Then
                WriteLog("(return) xpath: " & x_path)
                WriteLog(k__sepline)
                Return x_path
            End If

            ' Substring(1) equals ":" only when xrootpath is a bare drive such as "C:". For
            ' example, "D:/Studio" gives ":/Studio" and falls through to the steps below.
            If xrootpath.Substring(1) = ":" Then
                WriteLog("Tipo <x>:\")
                ' The test uses the original argument, so "${GISTUDIO}/dati" is returned as
                ' mapped, while the drive path of the example above loses its "/GISPAGHE/" and
                ' becomes "/DISCO_GISTUDIO/dati/a.txt".
                If p_path.StartsWith("$") Then
                    WriteLog("Tipo $imbolo")
                    WriteLog("(return) xpath: " & x_path)
                    WriteLog(k__sepline)
                    Return x_path
                Else
                    WriteLog("NON Tipo $imbolo")
                    x_path = x_path.Replace("/GISPAGHE/", "/")

                    WriteLog("(return) xpath: " & x_path)
                    WriteLog(k__sepline)
                    Return x_path

                End If

            End If

            WriteLog("prima della normalizzazione per 'GISPAGHE v25' xpath....: " & x_path)
            WriteLog("prima della normalizzazione per 'GISPAGHE v25' xrootpath: " & xrootpath)

            If m_IsLocal = False Then
                WriteLog("NONlocale")

                'Me lo invento come default, ma lo si deve passare --> dovrebbe già essere arrivato 'matematicamente' (come se)

                If x_path.StartsWith("/DISCO_GISTUDIO") Then
                    If x_path.StartsWith("/DISCO_GISTUDIO/GISPAGHE") Then
                        'allora è già tutto a posto
                    Else
                        ' With root "D:\Studio\GISPAGHE", "${GISTUDIO}/x" maps to
                        ' "/DISCO_GISTUDIO/x" and is rewritten here to
                        ' "/DISCO_GISTUDIO/GISPAGHE/x"; paths already under that prefix are left
                        ' alone.
                        x_path = x_path.Replace("/DISCO_GISTUDIO", "/DISCO_GISTUDIO/GISPAGHE")
                    End If

                End If

            Else

            End If

            WriteLog("(return) xpath: " & x_path)
            WriteLog(k__sepline)

            Return x_path

        Catch ex As Exception
            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)
            Return "NullPath"

        End Try
    End Function

#End Region

    ''' <summary>
    ''' Downloads each listed file by combining its name with m_DirRemota and m_DirLocale.
    ''' m_FileRemoto and m_FileLocale are overwritten directly, so m_usaelencofile stays True.
    ''' </summary>
    Private Function CopiaDirectoryDalServer_Elenco() As Boolean


        Try
            If IsInstanceInitialized = False Then
                m_LastErrorMsg = "OOftp NOT IsInstanceInitialized"
                Return False
            End If

            WriteLog(k__sepline)
            WriteLog("CopiaDirectoryDalServer_Elenco")
            WriteLog("IsLocal: " & m_IsLocal.ToString)

            For c As Integer = 0 To m_ElencoFiles.GetUpperBound(0) - 1

                ' Path.Combine joins with "\" on Windows, and RisolviPath then turns it into "/".
                ' A rooted entry replaces the folder entirely, as Path.Combine returns the second
                ' path when it is rooted.
                m_FileRemoto = System.IO.Path.Combine(m_DirRemota, m_ElencoFiles(c))
                m_FileRemoto = RisolviPath(m_FileRemoto)
                m_FileLocale = System.IO.Path.Combine(m_DirLocale, m_ElencoFiles(c))

                WriteLog("Remoto: " & m_FileRemoto)
                WriteLog("Locale: " & m_FileLocale)


                If m_OOftp.GetFile(m_FileLocale, _
                                   m_FileRemoto, _
                                   SocketTools.FtpTransferOptions.ftpOptionNone, _
                                   0) = False Then

                    ' A failure with code 12268 is skipped and the loop moves to the next file;
                    ' any other code ends the copy through CST_error.
                    If m_OOftp.LastError <> 12268 Then '12268 = file box (non in chiaro)
                        CST_error(e__CataLibs.Ftp)
                        Return False
                    End If

                End If

            Next


            Return True


        Catch ex As Exception

            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)
        End Try

    End Function

    ''' <summary>
    ''' Downloads every remote file in the resolved folder that matches m_FiltroFile into
    ''' m_DirLocale in one library call.
    ''' </summary>
    Private Function CopiaDirectoryDalServer_Filtro() As Boolean


        Try
            If IsInstanceInitialized = False Then
                m_LastErrorMsg = "OOftp NOT IsInstanceInitialized"
                Return False
            End If

            WriteLog(k__sepline)
            WriteLog("CopiaDirectoryDalServer_Filtro")
            WriteLog("IsLocal: " & m_IsLocal.ToString)

            ' Overwrites m_DirRemota with its resolved form, which is why the recursive callers
            ' keep the unresolved root.
            m_DirRemota = RisolviPath(m_DirRemota)
            WriteLog("Dir remota: " & m_DirRemota)
            WriteLog("Dir locale: " & m_DirLocale)
            WriteLog("Filtrofile: " & m_FiltroFile)

            '__________________________________________________
            If m_OOftp.GetMultipleFiles(m_DirLocale, _
                                              m_DirRemota, _
                                              m_FiltroFile) = False Then

                ' A failure with code 12268 still counts as success; other codes go to CST_error.
                If m_OOftp.LastError <> 12268 Then '12268 = file box (non in chiaro)
                    CST_error(e__CataLibs.Ftp)
                    Return False
                End If

            End If

            '__________________________________________________
            Return True


        Catch ex As Exception

            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)
        End Try

    End Function

    ''' <summary>
    ''' Uploads every local file that matches m_FiltroFile into the resolved remote folder in one
    ''' library call. Unlike the download, any failure ends in CST_error.
    ''' </summary>
    Private Function CopiaDirectorySulServer_Filtro() As Boolean
        Try
            If IsInstanceInitialized = False Then
                m_LastErrorMsg = "OOftp NOT IsInstanceInitialized"
                Return False
            End If
            WriteLog(k__sepline)
            WriteLog("CopiaDirectorySulServer_Filtro")
            WriteLog("IsLocal: " & m_IsLocal.ToString)


            ' Leaves the resolved path in m_DirRemota for later calls.
            m_DirRemota = RisolviPath(m_DirRemota)
            WriteLog("Dir remota: " & m_DirRemota)
            WriteLog("Dir locale: " & m_DirLocale)
            WriteLog("Filtrofile: " & m_FiltroFile)


            '__________________________________________________
            If m_OOftp.PutMultipleFiles(m_DirLocale, _
                                        m_DirRemota, _
                                        m_FiltroFile) = False Then


                CST_error(e__CataLibs.Ftp)
                Return False

            End If

            '__________________________________________________
            Return True

        Catch ex As Exception

            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)
        End Try

    End Function

    ''' <summary>
    ''' Uploads each listed file, building the paths the same way as the list download.
    ''' </summary>
    Private Function CopiaDirectorySulServer_Elenco() As Boolean
        '-----------------------------------------------------------------------------------

        Try
            If IsInstanceInitialized = False Then
                m_LastErrorMsg = "OOftp NOT IsInstanceInitialized"
                Return False
            End If

            WriteLog(k__sepline)
            WriteLog("CopiaDirectorySulServer_Elenco")
            WriteLog("IsLocal: " & m_IsLocal.ToString)

            For c As Integer = 0 To m_ElencoFiles.GetUpperBound(0) - 1

                m_FileRemoto = System.IO.Path.Combine(m_DirRemota, m_ElencoFiles(c))
                m_FileRemoto = RisolviPath(m_FileRemoto)
                m_FileLocale = System.IO.Path.Combine(m_DirLocale, m_ElencoFiles(c))

                WriteLog("Locale: " & m_FileLocale)
                WriteLog("Remoto: " & m_FileRemoto)

                ' No error code is tolerated on upload: the first failed file stops the loop, and
                ' the files after it are not sent.
                If m_OOftp.PutFile(m_FileLocale, _
                                   m_FileRemoto, _
                                   SocketTools.FtpTransferOptions.ftpOptionNone, _
                                   0) = False Then

                    CST_error(e__CataLibs.Ftp)
                    Return False

                End If

            Next

            '__________________________________________________
            Return True

        Catch ex As Exception

            AbEnd(Nothing, GetTraceInfos(ex), ex.Message, 1)
        End Try

    End Function

#End Region

End Class
