Namespace Global.GisTypeLib.Structures

  ''' <summary>
  ''' The values of the installation's GISYS.ini, one field for each of its entries.
  ''' </summary>
  Public Structure s__gistallersys
    Public GISTEMP As String
    Public GISYSTEMDRIVE As String
    Public GISYSTEMDIR As String
  End Structure

End Namespace
