' STAND-IN: a small working replacement for the commercial SocketTools FtpClient component, which
' no registry serves. It holds only the members that GiSocketFtp calls and hands the FTP work on to
' FluentFTP. Initialize accepts no licence key; only a test's own code sets Licensed.

''' <summary>
''' One FTP session. Every call runs to its end before it returns, raising OnProgress while data moves
''' and OnCommand on the server's reply. Strings are read up to their first NUL, as a native
''' component reads them.
''' </summary>
Public Class FtpClient

    <Flags>
    Public Enum FtpOptions
        ftpOptionNone = 0
        ftpOptionPassive = 1
        ftpOptionFirewall = 2
    End Enum

    Public Enum FtpFileType
        fileTypeImage
    End Enum

    Public Enum FtpTransferOptions
        ftpOptionNone
    End Enum

    Public Enum TraceOptions
        traceDefault
        traceHexDump
    End Enum

    Public Class CommandEventArgs
        Inherits EventArgs
    End Class

    Public Class ProgressEventArgs
        Inherits EventArgs

        Public ReadOnly BytesTotal As Long
        Public ReadOnly Percent As Integer

        Public Sub New(ByVal p_BytesTotal As Long, ByVal p_Percent As Integer)
            BytesTotal = p_BytesTotal
            Percent = p_Percent
        End Sub
    End Class

    ''' <summary>
    ''' False unless a test's own code sets it. No key makes Initialize succeed.
    ''' </summary>
    Public Shared Licensed As Boolean = False

    Private Const errorNotLicensed As Integer = 12001
    Private Const errorCommandFailed As Integer = 12002
    ''' <summary>
    ''' The server answered 550: the file or folder is not there or cannot be reached.
    ''' </summary>
    Private Const errorFileUnavailable As Integer = 12268

    Public Event OnCommand(ByVal sender As Object, ByVal e As CommandEventArgs)
    Public Event OnProgress(ByVal sender As Object, ByVal e As ProgressEventArgs)

    Private m_Client As New FluentFTP.FtpClient

    Public Property Blocking As Boolean = True
    Public Property FileType As FtpFileType = FtpFileType.fileTypeImage
    Public Property BufferSize As Integer
    Public Property Trace As Boolean
    Public Property TraceFile As String
    Public Property TraceFlags As TraceOptions

    Public Property IsInitialized As Boolean
    Public Property System As String = String.Empty
    Public Property ResultCode As Integer
    Public Property ResultString As String = String.Empty
    Public Property LastError As Integer
    Public Property LastErrorString As String = String.Empty

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return m_Client.IsConnected
        End Get
    End Property

    Public Function Initialize(ByVal p_LicenseKey As String) As Boolean
        If Licensed = False Then
            LastError = errorNotLicensed
            LastErrorString = "The runtime licence key is not valid."
            Return False
        End If
        IsInitialized = True
        Return True
    End Function

    Public Sub Uninitialize()
        Disconnect()
        IsInitialized = False
    End Sub

    ''' <summary>
    ''' Port 0 is the default port. Passive data connections go where the server says, or with
    ''' ftpOptionFirewall to the address of the control connection; without either they are active.
    ''' </summary>
    Public Function Connect(ByVal p_Host As String, ByVal p_Port As Integer, ByVal p_User As String, ByVal p_Password As String,
                            ByVal p_Account As String, ByVal p_Timeout As Integer, ByVal p_Options As FtpOptions) As Boolean
        Disconnect()
        m_Client = New FluentFTP.FtpClient(Cut(p_Host), Cut(p_User), Cut(p_Password), p_Port)
        If p_Timeout > 0 Then
            m_Client.Config.ConnectTimeout = p_Timeout * 1000
            m_Client.Config.ReadTimeout = p_Timeout * 1000
        End If
        If (p_Options And FtpOptions.ftpOptionFirewall) <> 0 Then
            m_Client.Config.DataConnectionType = FluentFTP.FtpDataConnectionType.PASVEX
        ElseIf (p_Options And FtpOptions.ftpOptionPassive) <> 0 Then
            m_Client.Config.DataConnectionType = FluentFTP.FtpDataConnectionType.PASV
        Else
            m_Client.Config.DataConnectionType = FluentFTP.FtpDataConnectionType.PORT
        End If
        Return Run(Sub()
                       m_Client.Connect()
                       If Cut(p_Account).Length > 0 Then Check(m_Client.Execute("ACCT " & Cut(p_Account)))
                       System = m_Client.SystemType
                   End Sub)
    End Function

    Public Sub Disconnect()
        If IsConnected Then m_Client.Disconnect()
    End Sub

    Public Function ChangeDirectory(ByVal p_Dir As String) As Boolean
        Return Run(Sub() m_Client.SetWorkingDirectory(Cut(p_Dir)))
    End Function

    Public Function MakeDirectory(ByVal p_Dir As String) As Boolean
        Return Run(Sub() Check(m_Client.Execute("MKD " & Cut(p_Dir))))
    End Function

    Public Function GetFile(ByVal p_LocalFile As String, ByVal p_RemoteFile As String, ByVal p_Options As FtpTransferOptions,
                            Optional ByVal p_Offset As Long = 0) As Boolean
        Dim v_Remote As String = Cut(p_RemoteFile)
        Return Run(Sub() m_Client.DownloadFile(Cut(p_LocalFile), v_Remote,
                                               If(p_Offset > 0, FluentFTP.FtpLocalExists.Resume, FluentFTP.FtpLocalExists.Overwrite),
                                               FluentFTP.FtpVerify.None, Progress(m_Client.GetFileSize(v_Remote))))
    End Function

    Public Function PutFile(ByVal p_LocalFile As String, ByVal p_RemoteFile As String, ByVal p_Options As FtpTransferOptions,
                            Optional ByVal p_Offset As Long = 0) As Boolean
        Dim v_Local As String = Cut(p_LocalFile)
        Return Run(Sub() m_Client.UploadFile(v_Local, Cut(p_RemoteFile),
                                             If(p_Offset > 0, FluentFTP.FtpRemoteExists.Resume, FluentFTP.FtpRemoteExists.Overwrite),
                                             False, FluentFTP.FtpVerify.None, Progress(New FileInfo(v_Local).Length)))
    End Function

    ''' <summary>
    ''' Copies every file of the remote folder whose name fits the mask, and stops at the first failure.
    ''' </summary>
    Public Function GetMultipleFiles(ByVal p_LocalDir As String, ByVal p_RemoteDir As String, ByVal p_Mask As String) As Boolean
        Dim v_Items As FluentFTP.FtpListItem() = Nothing
        If Run(Sub() v_Items = m_Client.GetListing(Cut(p_RemoteDir))) = False Then Return False
        For Each v_Item As FluentFTP.FtpListItem In v_Items
            If v_Item.Type = FluentFTP.FtpObjectType.File AndAlso Fits(v_Item.Name, p_Mask) AndAlso
               GetFile(Path.Combine(Cut(p_LocalDir), v_Item.Name), v_Item.FullName, FtpTransferOptions.ftpOptionNone) = False Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Copies every file of the local folder whose name fits the mask, and stops at the first failure.
    ''' </summary>
    Public Function PutMultipleFiles(ByVal p_LocalDir As String, ByVal p_RemoteDir As String, ByVal p_Mask As String) As Boolean
        Dim v_Files As String() = Nothing
        If Run(Sub() v_Files = Directory.GetFiles(Cut(p_LocalDir))) = False Then Return False
        For Each v_File As String In v_Files
            If Fits(Path.GetFileName(v_File), p_Mask) AndAlso
               PutFile(v_File, Cut(p_RemoteDir).TrimEnd("/"c) & "/" & Path.GetFileName(v_File), FtpTransferOptions.ftpOptionNone) = False Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Runs one call, keeps the server's last reply and any failure, and raises OnCommand.
    ''' </summary>
    Private Function Run(ByVal p_Call As Action) As Boolean
        Dim v_Done As Boolean = False
        LastError = 0
        LastErrorString = String.Empty
        Try
            p_Call()
            v_Done = True
        Catch ex As Exception
            LastErrorString = If(ex.InnerException, ex).Message
        End Try
        ResultCode = 0
        Integer.TryParse(m_Client.LastReply.Code, ResultCode)
        ResultString = If(m_Client.LastReply.Message, String.Empty)
        If v_Done = False Then LastError = If(ResultCode = 550, errorFileUnavailable, errorCommandFailed)
        RaiseEvent OnCommand(Me, New CommandEventArgs)
        Return v_Done
    End Function

    Private Shared Sub Check(ByVal p_Reply As FluentFTP.FtpReply)
        If p_Reply.Success = False Then Throw New FluentFTP.Exceptions.FtpCommandException(p_Reply)
    End Sub

    Private Function Progress(ByVal p_BytesTotal As Long) As Action(Of FluentFTP.FtpProgress)
        Return Sub(p) RaiseEvent OnProgress(Me, New ProgressEventArgs(Math.Max(p_BytesTotal, 0), CInt(Math.Max(p.Progress, 0))))
    End Function

    ''' <summary>
    ''' A wildcard mask as in Windows, in any case: "*.*" takes every name, dotted or not.
    ''' </summary>
    Private Shared Function Fits(ByVal p_Name As String, ByVal p_Mask As String) As Boolean
        Return Cut(p_Mask) = "*.*" OrElse p_Name.ToLower Like Cut(p_Mask).ToLower
    End Function

    Private Shared Function Cut(ByVal p_Text As String) As String
        Return If(p_Text, String.Empty).Split(ChrW(0))(0)
    End Function

End Class
