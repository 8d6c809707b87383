Option Strict Off
Option Explicit On
''' <summary>
''' Holds one log writer per process, and WriteLog writes nothing until StartLog has opened it.
''' </summary>
Public Module Logging

  Private m_TLogFile As System.IO.StreamWriter = Nothing
  Private m_TLogFileDir As String = String.Empty

  Public m_TLogFilePath As String = String.Empty

  Public Function StartLog() As Boolean

    Try

      '--- Cerca informazioni per Terminal Server
      GetTerminalServerInfos()

      '--- Set del seed in modo random
      Randomize()

      Dim m_GSYSData As GisTypeLib.Structures.s__gistallersys = Globale.gv_GSYS.GetGistallerSysData

      '--- Entro nella directory di TEMP; creo una sottodircectory GIS.tmp e nella variabile A creo
      '    un ambiente dove inserire un file di log temporaneo,
      '    nella directory a questo punto resta aperta
      m_TLogFileDir = System.IO.Path.Combine(m_GSYSData.GISTEMP, "GIS.tmp")
      ' Here "ftp.log" is a folder, giving for example TEMP\GIS.tmp\ftp.log\Console.
      m_TLogFileDir = System.IO.Path.Combine(m_TLogFileDir, "ftp.log")
      m_TLogFileDir = System.IO.Path.Combine(m_TLogFileDir, Globale.gv_SessionName)

      ' CreateDirectory also creates any missing parent folders.
      If System.IO.Directory.Exists(m_TLogFileDir) = False Then System.IO.Directory.CreateDirectory(m_TLogFileDir)

      ' Colons cannot appear in file names, so the separators of the culture's time format become
      ' dots.
      Dim m_NumLog As String = Now.ToLongTimeString.Replace(":", ".").Replace(",", ".").Replace(";", ".")
      '--- Creo e apro un file di log nella sottodirectory.
      m_TLogFilePath = m_TLogFileDir & System.IO.Path.DirectorySeparatorChar & "gisftp_" & m_NumLog & "." & Now.Millisecond.ToString.PadLeft(3, "0") & "." & CInt(Rnd() * 100).ToString.PadLeft(3, "0") & ".log"
      ' Gives a name such as gisftp_14.05.09.007.042.log, where Rnd()*100 rounds to a value from 0
      ' to 100 padded to three digits. A file that already has the same name is overwritten.
      m_TLogFile = New System.IO.StreamWriter(m_TLogFilePath)

      '--- Si imposta lo stream in modalità AutoFlush
      m_TLogFile.AutoFlush = True

      '--- Logging di aperture stream
      m_TLogFile.WriteLine(">>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>")
      m_TLogFile.WriteLine("Apertura LogFile GiSocketFtp, application: " & System.Windows.Forms.Application.ProductVersion)
      m_TLogFile.WriteLine("Log Pathname.............................: " & m_TLogFilePath)
      m_TLogFile.WriteLine("Assemblies attivi...")

      ' Lists only the assemblies loaded at this moment.
      Dim m_Assemblies As System.Reflection.Assembly() = System.Threading.Thread.GetDomain().GetAssemblies()
      Dim x As Integer

      For x = 0 To m_Assemblies.Length - 1
        m_TLogFile.WriteLine(m_Assemblies(x).GetName.Name.PadRight(42, ".") & ": " & m_Assemblies(x).GetName.Version.ToString)
      Next

      m_TLogFile.WriteLine(Date.Today.ToLongDateString)
      m_TLogFile.WriteLine(Date.Now.ToLongTimeString)
      m_TLogFile.WriteLine(">>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>")

      Return True

    Catch ex As Exception
      '--- Esce con errore
      MsgBox("Possibile errore sul path: " & m_TLogFileDir, MsgBoxStyle.Critical)
      MsgBox("Possibile errore sul file: " & m_TLogFilePath, MsgBoxStyle.Critical)
      ' If AbEnd returns, the function returns False. The file path is still empty if the failure
      ' came before it was built.
      Terminate.AbEnd(Nothing, Terminate.GetTraceInfos(ex), ex.Message, 1)
    End Try

  End Function

  ''' <summary>
  ''' Without an open log, for example after a close, it returns True and writes nothing.
  ''' </summary>
  Public Function StopLog() As Boolean

    Try
      '--- Se non c'è LogFile esce
      If m_TLogFile Is Nothing Then Return True

      '--- Logging di chiusura stream di log    
      m_TLogFile.Flush()
      m_TLogFile.WriteLine("<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<")
      m_TLogFile.WriteLine("Chiusura LogFile GiSocketFtp: " & System.Windows.Forms.Application.ProductVersion)
      m_TLogFile.WriteLine(Date.Today.ToLongDateString)
      m_TLogFile.WriteLine(Date.Now.ToLongTimeString)
      m_TLogFile.WriteLine("<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<")

      '--- Effettua il flush dello stream
      m_TLogFile.Flush()

      m_TLogFile.Close()
      ' Clearing the field makes later WriteLog calls do nothing instead of writing to a closed
      ' stream.
      m_TLogFile = Nothing

      Return True

    Catch ex As Exception
      '--- Esce con errore
      MsgBox("Possibile errore sul file: " & m_TLogFilePath, MsgBoxStyle.Critical)
      MsgBox(ex.Message, MsgBoxStyle.Critical)
      ' Unlike the other handlers, a failure here ends the process with exit code 1.
      Environment.Exit(1)
    End Try

  End Function

  Public Sub WriteLog(ByVal p_Line As String)

    Dim m_FullLine As String

    Try
      '--- Se li stream di log non e abilitato esce
      If m_TLogFile Is Nothing Then Exit Sub

      m_FullLine = Now.Hour.ToString.PadLeft(2, "0") & "." & _
                   Now.Minute.ToString.PadLeft(2, "0") & "." & _
                   Now.Second.ToString.PadLeft(2, "0") & "." & _
                   Now.Millisecond.ToString.PadLeft(3, "0") & " - " & p_Line

      '--- Scrive su LogFile
      m_TLogFile.Flush()
      m_TLogFile.WriteLine(m_FullLine)
      m_TLogFile.Flush()

    Catch ex As Exception
      '--- Errore, in scrittura 
      MsgBox("Possibile errore sul file: " & m_TLogFilePath, MsgBoxStyle.Critical)
      Terminate.AbEnd(Nothing, Terminate.GetTraceInfos(ex), ex.Message, 1)
    End Try

  End Sub

  ''' <summary>
  ''' The session name falls back to "Client" when SESSIONNAME is unset or blank.
  ''' </summary>
  Private Function GetTerminalServerInfos() As Boolean

    Try

      '--- 3.2.16046.1204 
      'Mi assicuro che "Globale.gv_SessionName" non sia nulla

      Globale.gv_SessionName = Environment.GetEnvironmentVariable("SESSIONNAME")

      ' The Nothing check has to come first, since Trim on Nothing would throw.
      If Globale.gv_SessionName Is Nothing Then Globale.gv_SessionName = "Client"

      If Globale.gv_SessionName.Trim.Length = 0 Then Globale.gv_SessionName = "Client"

      Return True

    Catch ex As Exception
      '--- Errore, in scrittura 
      Terminate.AbEnd(Nothing, Terminate.GetTraceInfos(ex), ex.Message, 1)
    End Try

  End Function

End Module
