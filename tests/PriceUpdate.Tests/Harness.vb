Imports System.Reflection
Imports Infragistics.Win.UltraWinGrid

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test support: the suite's side (SQL Server stand-in, registry value and localdata.ini) as the
''' start command lays it, the screen opened as the program opens it, modal windows answered and
''' recorded, and keys sent the way a keystroke travels: the form first (KeyPreview), then the grid.
''' </summary>
Friend Module Harness
    Friend Const Port As Integer = 14339
    Friend ReadOnly TestDir As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>Texts of the message boxes shown, in order.</summary>
    Friend ReadOnly Messages As New List(Of String)
    Private ReadOnly Answers As New Queue(Of Object)
    Private WithEvents Watcher As Timer
    Private WatcherThread As Integer

    Friend Function Listening() As Boolean
        Try
            Using client As New System.Net.Sockets.TcpClient("127.0.0.1", Port)
                Return True
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Runs a program of the test folder under Mono, its output drained.</summary>
    Friend Function StartMono(ByVal arguments As String) As Process
        Dim start As New ProcessStartInfo("mono", arguments) With {
            .UseShellExecute = False, .WorkingDirectory = TestDir, .RedirectStandardOutput = True, .RedirectStandardError = True}
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim program As Process = Process.Start(start)
        program.BeginOutputReadLine()
        program.BeginErrorReadLine()
        Return program
    End Function

    ''' <summary>Starts the SQL Server stand-in once and installs the suite's settings for it.</summary>
    Friend Sub InstallSuite()
        If Not Listening() Then
            StartMono("SqlServer.exe " & Port)
            For i As Integer = 1 To 100
                If Listening() Then Exit For
                Threading.Thread.Sleep(100)
            Next
        End If
        Suite.SuiteInstall.Install(IO.Path.Combine(TestDir, "suite"), "127.0.0.1," & Port, "sa", "pwd")
    End Sub

    ''' <summary>A new database, seeded from the stand-in's script on first use.</summary>
    Friend Function NewDatabase() As String
        Return "T" & Guid.NewGuid().ToString("N").Substring(0, 12)
    End Function

    ''' <summary>
    ''' Opens frmMarginSetting on a database as the start command does with "db RPOS7": the
    ''' suite's AppProp object and connection settings first, then the form's own load.
    ''' </summary>
    Friend Function OpenScreen(Optional ByVal dbName As String = Nothing) As frmMarginSetting
        InstallSuite()
        InitApplicationPrep("RPOS7")
        common_connection.initializeConnectionObject("RPOS7")
        modcommon.DBname = If(dbName, NewDatabase())
        Messages.Clear()
        Answers.Clear()
        Answer()
        Dim frm As New frmMarginSetting
        frm.Show()
        Application.DoEvents()
        Return frm
    End Function

    ''' <summary>
    ''' Queues answers for the modal windows to come, in order: a DialogResult closes a message box
    ''' with it, a Sub(w As Form) works the window. A message box with no answer queued gets OK.
    ''' </summary>
    Friend Sub Answer(ParamArray answersInOrder As Object())
        For Each a As Object In answersInOrder
            Answers.Enqueue(a)
        Next
        ' A timer ticks on the thread that made it, inside that thread's modal loops.
        If Watcher Is Nothing OrElse WatcherThread <> Threading.Thread.CurrentThread.ManagedThreadId Then
            Watcher = New Timer With {.Interval = 30}
            WatcherThread = Threading.Thread.CurrentThread.ManagedThreadId
            Watcher.Start()
        End If
    End Sub

    Private Sub Watcher_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Watcher.Tick
        For Each f As Form In Application.OpenForms
            If Not f.Modal OrElse Not f.Visible OrElse f.Tag Is Watcher Then Continue For
            f.Tag = Watcher
            Dim answer As Object = If(Answers.Count > 0, Answers.Dequeue(), DialogResult.OK)
            Dim text As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If text IsNot Nothing Then Messages.Add(CStr(text.GetValue(f)))
            If TypeOf answer Is DialogResult Then
                f.DialogResult = answer
            Else
                Dim work As [Delegate] = answer
                f.BeginInvoke(New MethodInvoker(Sub()
                                                    Try
                                                        work.DynamicInvoke(f)
                                                    Catch ex As Exception
                                                        Messages.Add(ex.ToString())
                                                        f.Close()
                                                    End Try
                                                End Sub))
            End If
            Exit For
        Next
    End Sub

    ''' <summary>A keystroke: the form's KeyDown (KeyPreview), then the grid's, then KeyPress.</summary>
    Friend Sub Press(ByVal frm As frmMarginSetting, ByVal key As Keys, Optional ByVal ch As Char = Nothing)
        Dim down As New KeyEventArgs(key)
        Raise(frm, "OnKeyDown", down)
        If Not down.Handled Then Raise(frm.grditems, "OnKeyDown", down)
        If ch <> Nothing AndAlso Not down.SuppressKeyPress Then
            Dim press As New KeyPressEventArgs(ch)
            Raise(frm, "OnKeyPress", press)
            If Not press.Handled AndAlso press.KeyChar <> Chr(0) Then Raise(frm.grditems, "OnKeyPress", press)
        End If
        Application.DoEvents()
    End Sub

    ''' <summary>Types text into the active cell and ends the edit with Enter.</summary>
    Friend Sub Type(ByVal frm As frmMarginSetting, ByVal text As String)
        For Each c As Char In text
            Press(frm, Keys.None, c)
        Next
        Press(frm, Keys.Enter)
    End Sub

    Friend Sub Raise(ByVal target As Control, ByVal method As String, ByVal e As EventArgs)
        target.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {e.GetType()}, Nothing).Invoke(target, {e})
    End Sub

    ''' <summary>The X windows of this display with that exact title, the test host's own too.</summary>
    Friend Function Windows(ByVal title As String) As String()
        Dim search As New ProcessStartInfo("xdotool", "search --onlyvisible --name ""^" & title & "$""") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using xdotool As Process = Process.Start(search)
            Dim found As String = xdotool.StandardOutput.ReadToEnd()
            xdotool.WaitForExit()
            Return found.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        End Using
    End Function

    Friend Function Cell(ByVal frm As frmMarginSetting, ByVal row As Integer, ByVal col As Integer) As UltraGridCell
        Return frm.grditems.Rows(row).Cells(col)
    End Function
End Module
