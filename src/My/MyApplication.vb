Namespace My

  Partial Friend Class MyApplication

    ''' <summary>
    ''' Startup hook that picks the form the application runs.
    ''' </summary>
    Protected Overrides Sub OnCreateMainForm()
      ' Assigns frm_Main's default instance rather than creating one.
      Me.MainForm = Global.GiSocketFtp.My.Forms.frm_Main
    End Sub

  End Class

End Namespace
