Namespace Global.GSysFile

  ''' <summary>
  ''' The installation's GISYS.ini, a plain ini file in the folder of the running program whose
  ''' [GISYS] entries are named after the fields of s__gistallersys.
  ''' </summary>
  Public Class GSYS

    Private m_Data As GisTypeLib.Structures.s__gistallersys

    Public ReadOnly Property GetGistallerSysPath As String
      Get
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GISYS.ini")
      End Get
    End Property

    Public ReadOnly Property Exist As Boolean
      Get
        Return IO.File.Exists(GetGistallerSysPath)
      End Get
    End Property

    Public ReadOnly Property GetGistallerSysData As GisTypeLib.Structures.s__gistallersys
      Get
        Return m_Data
      End Get
    End Property

    Public Function GistallerSysRead() As Boolean
      If Exist = False Then Return False

      Dim v_Ini As New GisIniFile.GetPut With {.FileName = GetGistallerSysPath, .SectionName = "GISYS"}
      v_Ini.EntryName = "GISTEMP"
      m_Data.GISTEMP = v_Ini.GetValue
      v_Ini.EntryName = "GISYSTEMDRIVE"
      m_Data.GISYSTEMDRIVE = v_Ini.GetValue
      v_Ini.EntryName = "GISYSTEMDIR"
      m_Data.GISYSTEMDIR = v_Ini.GetValue
      Return True
    End Function

  End Class

End Namespace
