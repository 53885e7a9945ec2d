' Reports an unhandled dispatcher exception and then ends the process. ApplicationExceptionHandler
' joins the message of the exception and of each inner exception, shows them in a message box,
' adds the outer stack trace, writes the text to a fixed file in the temp folder and opens that
' file in Notepad. The trailing End terminates the application whether or not those steps
' succeeded.
Imports System.IO
Imports System.Windows.Threading

Partial Public Class Application
  Private Sub Application_DispatcherUnhandledException(sender As Object, eArg As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs)

    ApplicationExceptionHandler(eArg, eArg.Exception)

  End Sub

  Public Shared Sub ApplicationExceptionHandler(eArg As DispatcherUnhandledExceptionEventArgs, eException As Exception)

    Dim msg As String
    Dim oEx As Exception


    Try

      'build a summary of the message
      msg = String.Empty
      oEx = eException
      ' Walks the InnerException chain from outermost to innermost, putting a blank line between
      ' messages; a failure while reading a link ends the walk, keeping every message read so far.
      Do Until oEx Is Nothing
        If Not String.IsNullOrEmpty(msg) Then
          msg = msg & vbNewLine & vbNewLine
        End If
        Try
          msg = msg & oEx.Message
        Catch ex As Exception
        End Try
        Try
          If oEx.InnerException Is Nothing Then
            oEx = Nothing
          Else
            oEx = oEx.InnerException
          End If
        Catch ex As Exception
          oEx = Nothing
        End Try
      Loop

      MsgBox("An unexpected error occurred while trying to retrieve the exeption log" & vbNewLine & vbNewLine & msg, MsgBoxStyle.Exclamation, "Cannot show Exception Log")


      ' Only the outermost exception's stack trace is added, and only to the file text; the
      ' message box above shows the messages alone.
      Try

        'add the stack trace to the log of the exception
        msg = msg & vbNewLine & vbNewLine & eException.StackTrace
      Catch ex As Exception

      End Try

      Try

        If File.Exists(Path.Combine(Path.GetTempPath, "EvlavelException.txt")) Then
          File.Delete(Path.Combine(Path.GetTempPath, "EvlavelException.txt"))
        End If
        File.WriteAllText(Path.Combine(Path.GetTempPath, "EvlavelException.txt"), msg)

        Dim oProc As New Process
        oProc.StartInfo.FileName = "Notepad"
        oProc.StartInfo.UseShellExecute = False
        oProc.StartInfo.RedirectStandardOutput = False
        oProc.StartInfo.Arguments = Path.Combine(Path.GetTempPath, "EvlavelException.txt")
        Try
          oProc.Start()
        Catch ex As Exception

        End Try
      Catch ex As Exception

      End Try


      End
    Catch ex As Exception

    End Try

  End Sub

End Class
