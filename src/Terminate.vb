''' <summary>
''' Ends the program and reports failures. AbEnd writes an error marker, trace text and message to
''' the log through WriteLog, closes the log with StopLog, then shows the message through
''' ShowLastMessage and exits with the given code. GetTraceInfos builds the trace text from an
''' exception for passing to AbEnd. The global gv_NoMessages suppresses every message box.
''' </summary>
Public Module Terminate

   Public Sub AbEnd(ByVal p_Options As String, ByVal p_TraceInfos As String, ByVal p_Msg As String, ByVal p_Errno As Integer)

     Try

       ' Silent mode ends a run without an error quietly; an error is still logged and its code
       ' returned, and ShowLastMessage keeps the message box away.
       If gv_NoMessages = True AndAlso p_Errno = 0 Then
         Environment.Exit(0)
       End If

       ' A nonzero code with no message gets a default message, so the later Trim and message box
       ' always have text.
       If p_Errno <> 0 Then
         WriteLog("[>>>ERROR<<<]")
         If p_Msg Is Nothing Then
           p_Msg = "Errore in trasporto dati FTP."
         End If
       End If

       If p_TraceInfos IsNot Nothing Then
         WriteLog(vbNewLine + p_TraceInfos + vbNewLine)
       End If

       If p_Msg IsNot Nothing Then
         WriteLog(vbNewLine + p_Msg + vbNewLine)
       End If

       StopLog()

       ' When p_Errno is 0, p_Msg may be Nothing; AndAlso stops before Trim is reached.
       If p_Errno <> 0 AndAlso p_Msg.Trim.Length > 0 Then
         ShowLastMessage(p_Msg)
       End If

       Environment.Exit(p_Errno)

     Catch ex As Exception
       ' In silent mode, a failure here returns to the caller instead of exiting.
       If gv_NoMessages = True Then
         Exit Sub
       End If

       MsgBox("AbEnd()", MsgBoxStyle.Critical, Application.ProductName)
       MsgBox(ex.Message, MsgBoxStyle.Critical, Application.ProductName)
       MsgBox(Environment.StackTrace, MsgBoxStyle.Critical, Application.ProductName)
       Environment.Exit(p_Errno)
     End Try
   End Sub


       Public Function GetTraceInfos(ByRef p_ex As Exception) As String

     Try
       If p_ex Is Nothing Then
         Return String.Empty
       End If

       ' If TargetSite is Nothing, ToString throws and the fixed fallback string is returned.
       Return p_ex.TargetSite.ToString() + " --> " + p_ex.StackTrace


     Catch ex As Exception
       Return "GetTraceInfos()"
     End Try

       End Function

       Public Sub ShowLastMessage(ByVal p_msg As String)
           Try
               If gv_NoMessages = True Then Exit Sub
               MsgBox(p_msg, MsgBoxStyle.Critical, "Errore in GisocketFtp")
           Catch ex As System.Exception
               If gv_NoMessages = True Then Exit Sub
               MsgBox("Errore in ShowLastMessage()", MsgBoxStyle.Critical, "GisocketFtp")
               MsgBox(ex.Message, MsgBoxStyle.Critical, "GisocketFtp")
               MsgBox(Environment.StackTrace, MsgBoxStyle.Critical, "GisocketFtp")
           End Try
       End Sub


   End Module
