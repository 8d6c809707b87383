Option Strict Off
Option Explicit On

''' <summary>
''' Shared settings that the other modules read, with defaults used before any later assignment.
''' </summary>
Public Module Globale

  '--- Da assembly info
  Friend Const signOn_0 As String = ""
  Friend Const signOn_1 As String = "(c) Nordvento srl"

  '--- Char di separatore di riga
  Friend Const k__sepline As String = "______________________________________________________________________________________________"

  '--- TRATTO DI GISTUDIO COMUNE A ALL'ALTRO ---------------------------------------------------

  '--- Carattere separatore
  Public k__dsp As String = System.IO.Path.DirectorySeparatorChar

  '--- Istanza gestione variabili di ambiente di sistema (GISYS.ini)
  Friend gv_GSYS As New GSysFile.GSYS

  '--- Variabili da variabili di ambiente
  Public gsys__GISYSVER As String = "0.0.0.0"
  ''' <summary>
  ''' Root of the system directory, for example "C:\" when that directory is "C:\Windows\system32".
  ''' </summary>
  Public gsys__GiSystemDrive As String = System.IO.Path.GetPathRoot(Environment.SystemDirectory & k__dsp)
  Public gsys__GiSystemDir As String = k__dsp
  ''' <summary>
  ''' Removes the separator from the root, so "C:\" becomes "C:".
  ''' </summary>
  Public gsys__GiSAppliDrive As String = gsys__GiSystemDrive.Replace(k__dsp, String.Empty)
  Public gsys__GiSAppliDir As String = "GISTUDIO"

  '--- Path di sistema GIS
  Public gsys__GISTEMP As String = Environment.GetEnvironmentVariable("TEMP")

  '--- TRATTO DI GISTUDIO COMUNE A ALL'ALTRO ---------------------------------------------------

  '--- Per diagnostica
  Public gv_SessionName As String = "Client"

  '--- Variabili per main form
  Friend gv_NoMessages As Boolean = False


End Module
