Namespace Global.GisIniFile

  ''' <summary>
  ''' Reads one entry of an ini file as the Windows profile functions do: section and entry names
  ''' match in any case, and a missing file, section or entry gives DefaultValue.
  ''' </summary>
  Public Class GetPut

    Public FileName As String = String.Empty
    Public SectionName As String = String.Empty
    Public EntryName As String = String.Empty
    Public DefaultValue As String = String.Empty

    Public ReadOnly Property GetValue As String
      Get
        If IO.File.Exists(FileName) = False Then Return DefaultValue

        Dim v_Section As String = String.Empty
        For Each v_Line As String In IO.File.ReadAllLines(FileName)
          v_Line = v_Line.Trim
          If v_Line.StartsWith("[") AndAlso v_Line.EndsWith("]") Then
            v_Section = v_Line.Substring(1, v_Line.Length - 2).Trim
          ElseIf String.Compare(v_Section, SectionName, True) = 0 AndAlso v_Line.Contains("=") Then
            Dim v_Equal As Integer = v_Line.IndexOf("="c)
            If String.Compare(v_Line.Substring(0, v_Equal).Trim, EntryName, True) = 0 Then Return v_Line.Substring(v_Equal + 1).Trim
          End If
        Next
        Return DefaultValue
      End Get
    End Property

  End Class

End Namespace
