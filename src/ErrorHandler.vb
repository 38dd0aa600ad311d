''' <summary>
''' Appends a timestamped entry to logs\&lt;assembly name&gt;_log.txt under the application startup
''' folder, creating that folder when needed. Error entries also record the form/module and
''' procedure names and, when showAlert.exe sits beside the application, launch it with the message
''' and the log name. A failure while logging falls back to a message box, and stoprun ends the
''' whole process afterwards whatever happened.
''' </summary>
Module ErrorHandler
    Public Sub WriteErrorLog(ByVal Msg As String, Optional ByVal isError As Boolean = False, Optional ByVal Formname As String = "", Optional ByVal methodname As String = "", Optional ByVal stoprun As Boolean = False)
        Dim logFileName As String, replaceName As String

        Try
            logFileName = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name
            replaceName = System.Windows.Forms.Application.StartupPath + "\logs\" + logFileName + "_log.txt"
            Dim fi As New System.IO.FileInfo(replaceName)
            ' Directory.Create does nothing when the logs folder already exists.
            fi.Directory.Create()
            fi = Nothing
            Using sw As New System.IO.StreamWriter(System.IO.File.Open(replaceName, System.IO.FileMode.Append, System.IO.FileAccess.Write))
                Dim builder As New System.Text.StringBuilder
                builder.AppendLine("Date : " + My.Computer.Clock.LocalTime.ToString)
                If isError Then builder.AppendLine("Form/Module :" + Formname + vbCrLf + "Procedure/Function : " + methodname)
                builder.AppendLine(Msg)
                builder.AppendLine("*********************************************************")
                builder.AppendLine()
                sw.WriteLine(builder.ToString)
            End Using

            If (isError) Then
                If (System.IO.File.Exists(System.Windows.Forms.Application.StartupPath + "\showAlert.exe")) Then
                    ' Double quotes inside the message become single quotes so the whole message
                    ' stays one quoted command-line argument for showAlert.exe.
                    Msg = ControlChars.Quote + Replace(Msg, ControlChars.Quote, "'") + ControlChars.Quote
                    logFileName = ControlChars.Quote + logFileName + ControlChars.Quote
                    Shell(ControlChars.Quote + System.Windows.Forms.Application.StartupPath + "\showAlert.exe" + ControlChars.Quote + " " + Msg + " " + logFileName + " 1 1")
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message + vbCrLf + Msg)
        Finally
            If stoprun Then
                End
            End If
        End Try
    End Sub
End Module
