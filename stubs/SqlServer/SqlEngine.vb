' SQL Server stand-in for PriceUpdate: runs the T-SQL the program sends on SQLite, after a few
' general rewrites, and types the result columns the way SQL Server would send them.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public Enum ColKind
    Int
    BigInt
    Float
    Dec
    Text
    TextMax
End Enum

Public Class SqlColumn
    Public Name As String
    Public Kind As ColKind
    Public Precision As Integer = 18
    Public Scale As Integer = 4
End Class

Public Class SqlResult
    Public Columns As List(Of SqlColumn) ' Nothing for a statement without a result set
    Public Rows As New List(Of Object())
    Public Count As Long = -1
End Class

''' <summary>An error sent back to the client as an ERROR token.</summary>
Public Class SqlError
    Inherits Exception
    Public Number As Integer
    Public Proc As String = ""

    Public Sub New(number As Integer, message As String, Optional proc As String = "")
        MyBase.New(message)
        Me.Number = number
        Me.Proc = proc
    End Sub

    Public Shared Function FromException(ex As Exception) As SqlError
        If TypeOf ex Is SqlError Then Return ex
        Dim msg As String = ex.Message
        Dim m As Match = Regex.Match(msg, "no such table: (?:\w+\.)?(\S+)")
        If m.Success Then Return New SqlError(208, "Invalid object name '" & m.Groups(1).Value & "'.")
        m = Regex.Match(msg, "no such column: (\S+)")
        If m.Success Then Return New SqlError(207, "Invalid column name '" & m.Groups(1).Value & "'.")
        m = Regex.Match(msg, "near ""([^""]*)"": syntax error")
        If m.Success Then Return New SqlError(102, "Incorrect syntax near '" & m.Groups(1).Value & "'.")
        ' Every SQLite "constraint failed" becomes 2627, while SQL Server uses 2627 only for
        ' primary key and unique violations, and other numbers such as 547 and 515 for foreign
        ' key, check and NULL failures.
        If msg.Contains("constraint failed") Then Return New SqlError(2627, msg)
        Return New SqlError(50000, msg.Replace(vbCr, " ").Replace(vbLf, " "))
    End Function
End Class

Public Class SqlEngine
    Public ReadOnly Connection As SqliteConnection
    Private Const Literal As String = "N?'[^']*(?:''[^']*)*'"

    Public Sub New(con As SqliteConnection)
        Connection = con
    End Sub

    ' ---- helpers for the procedures and the session ----
    Public Function Command(sql As String, params As Object()) As SqliteCommand
        Dim cmd As New SqliteCommand(sql, Connection)
        If params IsNot Nothing Then
            For i As Integer = 0 To params.Length - 1
                Dim v As Object = params(i)
                If v Is Nothing Then v = DBNull.Value
                ' Decimal parameters are bound as Double, so they lose the exact decimal precision
                ' that SQL Server keeps.
                If TypeOf v Is Decimal Then v = CDbl(v)
                cmd.Parameters.Add(New SqliteParameter("@p" & i, v))
            Next
        End If
        Return cmd
    End Function

    Public Function Run(sql As String, ParamArray params As Object()) As Integer
        Using cmd As SqliteCommand = Command(sql, params)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Function Query(sql As String, ParamArray params As Object()) As List(Of Object())
        Dim rows As New List(Of Object())
        Using cmd As SqliteCommand = Command(sql, params), rd As SqliteDataReader = cmd.ExecuteReader()
            While rd.Read()
                Dim row(rd.FieldCount - 1) As Object
                For i As Integer = 0 To rd.FieldCount - 1
                    row(i) = ReadValue(rd, i)
                Next
                rows.Add(row)
            End While
        End Using
        Return rows
    End Function

    Private Shared Function ReadValue(rd As SqliteDataReader, i As Integer) As Object
        Try
            Return rd.GetValue(i)
        Catch
            Return rd.GetString(i) ' e.g. a DATETIME column holding text SQLite cannot parse
        End Try
    End Function

    ' ---- batches ----
    Public Function Execute(sql As String) As List(Of SqlResult)
        Dim args As List(Of Object) = Nothing
        Dim name As String = ProcedureCall(sql, args)
        If name IsNot Nothing Then
            Dim r As New SqlResult
            Procedures.Call(Me, name, args)
            Return New List(Of SqlResult) From {r}
        End If

        Dim params As New List(Of Object)
        sql = Rewrite(sql, params)
        Dim results As New List(Of SqlResult)
        Using cmd As SqliteCommand = Command(sql, params.ToArray()), rd As SqliteDataReader = cmd.ExecuteReader()
            Do
                If rd.FieldCount > 0 Then
                    Dim r As New SqlResult
                    Dim decl(rd.FieldCount - 1) As String
                    For i As Integer = 0 To rd.FieldCount - 1
                        r.Columns = If(r.Columns, New List(Of SqlColumn))
                        r.Columns.Add(New SqlColumn With {.Name = rd.GetName(i)})
                        decl(i) = If(rd.GetDataTypeName(i), "").ToUpperInvariant()
                    Next
                    While rd.Read()
                        Dim row(rd.FieldCount - 1) As Object
                        For i As Integer = 0 To rd.FieldCount - 1
                            row(i) = ReadValue(rd, i)
                        Next
                        r.Rows.Add(row)
                    End While
                    For i As Integer = 0 To r.Columns.Count - 1
                        TypeColumn(r, i, decl(i))
                    Next
                    ' Only statements that return columns get their own result and count, so row
                    ' counts of updates in a mixed batch are not reported, unlike SQL Server's one
                    ' DONE per statement.
                    r.Count = r.Rows.Count
                    results.Add(r)
                End If
            Loop While rd.NextResult()
            rd.Close()
            ' A batch without result sets reports a single count, the one the reader gives for the
            ' whole batch.
            If results.Count = 0 Then results.Add(New SqlResult With {.Count = Math.Max(rd.RecordsAffected, 0)})
        End Using
        Return results
    End Function

    ''' <summary>Chooses the TDS type of a column from its declared type, else from its values, and converts the values.</summary>
    Private Shared Sub TypeColumn(r As SqlResult, i As Integer, decl As String)
        Dim c As SqlColumn = r.Columns(i)
        Dim anyInt As Boolean, anyReal As Boolean, anyText As Boolean, big As Boolean, maxLen As Integer, scale As Integer
        For Each row In r.Rows
            Dim v As Object = row(i)
            If v Is Nothing OrElse TypeOf v Is DBNull Then
                row(i) = DBNull.Value
            ElseIf TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Short OrElse TypeOf v Is Byte OrElse TypeOf v Is Boolean Then
                anyInt = True
                Dim l As Long = CLng(v)
                If l > Integer.MaxValue OrElse l < Integer.MinValue Then big = True
            ElseIf TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal Then
                anyReal = True
                Dim d As Decimal
                Try
                    d = CDec(v)
                Catch
                    anyText = True
                End Try
                scale = Math.Max(scale, Math.Min(10, (Decimal.GetBits(d)(3) >> 16) And &HFF))
            Else
                anyText = True
                maxLen = Math.Max(maxLen, ValueText(v).Length)
            End If
        Next

        Dim pm As Match = Regex.Match(decl, "\(\s*(\d+)\s*(?:,\s*(\d+)\s*)?\)")
        ' Columns declared as date or time are sent as nvarchar text, not as SQL Server datetime
        ' types.
        If decl.Contains("CHAR") OrElse decl.Contains("TEXT") OrElse decl.Contains("CLOB") OrElse decl.Contains("DATE") OrElse decl.Contains("TIME") Then
            anyText = True
        ElseIf decl.Contains("DEC") OrElse decl.Contains("NUMERIC") OrElse decl.Contains("MONEY") Then
            c.Kind = ColKind.Dec
            c.Precision = If(decl.Contains("MONEY"), 19, 18)
            If pm.Success Then
                c.Precision = Math.Min(38, Math.Max(1, CInt(pm.Groups(1).Value)))
                c.Scale = If(pm.Groups(2).Success, Math.Min(c.Precision, CInt(pm.Groups(2).Value)), 0)
            End If
        ElseIf decl.Contains("INT") OrElse decl = "BIT" Then
            c.Kind = If(decl.Contains("BIGINT") OrElse big, ColKind.BigInt, ColKind.Int)
        ElseIf decl.Contains("REAL") OrElse decl.Contains("FLOA") OrElse decl.Contains("DOUB") Then
            c.Kind = ColKind.Float
        ElseIf anyReal Then
            c.Kind = ColKind.Dec : c.Precision = 38 : c.Scale = scale
        ElseIf anyInt Then
            c.Kind = If(big, ColKind.BigInt, ColKind.Int)
        Else
            anyText = True
        End If
        If c.Kind = ColKind.Int AndAlso (anyReal OrElse big) Then c.Kind = If(anyReal, ColKind.Float, ColKind.BigInt)

        If anyText Then
            c.Kind = If(maxLen > 4000 OrElse decl.Contains("MAX") OrElse decl = "TEXT" OrElse decl = "NTEXT", ColKind.TextMax, ColKind.Text)
        End If
        For Each row In r.Rows
            Dim v As Object = row(i)
            If TypeOf v Is DBNull Then Continue For
            Select Case c.Kind
                Case ColKind.Int : row(i) = CInt(v)
                Case ColKind.BigInt : row(i) = CLng(v)
                Case ColKind.Float : row(i) = CDbl(v)
                Case ColKind.Dec : row(i) = CDec(v)
                Case Else : row(i) = ValueText(v)
            End Select
        Next
    End Sub

    Private Shared Function ValueText(v As Object) As String
        If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        If TypeOf v Is Byte() Then Return BitConverter.ToString(v)
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    ' ---- rewrites ----
    ''' <summary>Recognises "exec name args" and a bare "name args" of a known procedure.</summary>
    Private Function ProcedureCall(sql As String, ByRef args As List(Of Object)) As String
        ' A bare procedure name without EXEC is recognised only for names that Procedures knows,
        ' while SQL Server accepts any procedure name this way.
        Dim m As Match = Regex.Match(sql, "^\s*(exec(?:ute)?\s+)?(?:\[?dbo\]?\.)?\[?(\w+)\]?(?:\s+(.*?))?\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not m.Success Then Return Nothing
        Dim name As String = m.Groups(2).Value
        If Not m.Groups(1).Success AndAlso Not Procedures.IsKnown(name) Then Return Nothing
        args = New List(Of Object)
        Dim rest As String = m.Groups(3).Value.Trim()
        If rest = "" Then Return name
        Dim pos As Integer = 0
        ' Argument names written as @name = are matched and dropped, so arguments bind by
        ' position, while SQL Server binds named arguments by name. Only quoted strings, numbers
        ' and null are accepted, and an empty slot between commas becomes an empty string rather
        ' than a syntax error.
        Dim tok As New Regex("\G\s*(?:@\w+\s*=\s*)?(?:(" & Literal & ")|(-?\s*[\d.]+(?:[eE][-+]?\d+)?)|(null)|(?=,|$))\s*(,|$)", RegexOptions.IgnoreCase)
        Do
            Dim t As Match = tok.Match(rest, pos)
            If Not t.Success OrElse t.Length = 0 AndAlso pos < rest.Length Then
                Throw New SqlError(102, "Incorrect syntax near '" & rest.Substring(pos, Math.Min(20, rest.Length - pos)).Trim() & "'.")
            End If
            If t.Groups(1).Success Then
                Dim s As String = t.Groups(1).Value
                If s.StartsWith("N") Then s = s.Substring(1)
                args.Add(s.Substring(1, s.Length - 2).Replace("''", "'"))
            ElseIf t.Groups(2).Success Then
                args.Add(Decimal.Parse(t.Groups(2).Value.Replace(" ", ""), NumberStyles.Float, CultureInfo.InvariantCulture))
            ElseIf t.Groups(3).Success Then
                args.Add(Nothing)
            Else
                args.Add("")
            End If
            pos = t.Index + t.Length
        Loop While pos < rest.Length
        Return name
    End Function

    ''' <summary>General T-SQL to SQLite rewrites; literals are left as they are.</summary>
    Private Function Rewrite(sql As String, params As List(Of Object)) As String
        Dim rx As New Regex(Literal & "|\bwith\s*\(\s*nolock\s*\)|\bgetdate\s*\(\s*\)|\bobject_id\s*\(\s*(" & Literal & ")\s*(?:,\s*" & Literal & "\s*)?\)", RegexOptions.IgnoreCase)
        sql = rx.Replace(sql, Function(m As Match) As String
                                  Dim t As String = m.Value
                                  If t.StartsWith("'") OrElse t.StartsWith("N'") OrElse t.StartsWith("n'") Then Return t
                                  If t.ToLowerInvariant().StartsWith("with") Then Return " "
                                  If t.ToLowerInvariant().StartsWith("getdate") Then
                                      ' GETDATE() becomes a text parameter holding local time, so
                                      ' a selected GETDATE() comes back as text rather than
                                      ' datetime.
                                      params.Add(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture))
                                  Else
                                      Dim lit As String = m.Groups(1).Value.TrimStart("N"c, "n"c)
                                      params.Add(ObjectId(lit.Substring(1, lit.Length - 2).Replace("''", "'")))
                                  End If
                                  Return "@p" & (params.Count - 1)
                              End Function)

        ' update a set a.col = x from T1 [b] inner join T2 a on cond [where w]
        Dim u As Match = Regex.Match(sql, "^\s*update\s+\[?(?<a>\w+)\]?\s+set\s+(?<set>.+?)\s+from\s+(?<t1>[\w.\[\]]+)(?:\s+(?:as\s+)?(?!inner\b|join\b|left\b)(?<a1>\w+))?\s+(?:inner\s+)?join\s+(?<t2>[\w.\[\]]+)(?:\s+(?:as\s+)?(?!on\b)(?<a2>\w+))?\s+on\s+(?<on>.+?)(?:\s+where\s+(?<w>.+?))?\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If u.Success Then
            Dim a As String = u.Groups("a").Value
            Dim tt As String = Nothing, ta As String = Nothing, ot As String = Nothing, oa As String = Nothing
            If Same(a, u.Groups("a2").Value) OrElse Same(a, u.Groups("t2").Value) Then
                tt = u.Groups("t2").Value : ta = u.Groups("a2").Value : ot = u.Groups("t1").Value : oa = u.Groups("a1").Value
            ElseIf Same(a, u.Groups("a1").Value) OrElse Same(a, u.Groups("t1").Value) Then
                tt = u.Groups("t1").Value : ta = u.Groups("a1").Value : ot = u.Groups("t2").Value : oa = u.Groups("a2").Value
            End If
            If tt IsNot Nothing Then
                Dim setList As String = Regex.Replace(u.Groups("set").Value, "(^|,)\s*\[?" & Regex.Escape(a) & "\]?\.(\[?\w+\]?\s*=)", "$1 $2", RegexOptions.IgnoreCase)
                Dim where As String = "(" & u.Groups("on").Value & ")"
                If u.Groups("w").Success Then where &= " AND (" & u.Groups("w").Value & ")"
                sql = "UPDATE " & tt & If(ta <> "", " AS " & ta, "") & " SET " & setList & " FROM " & ot & If(oa <> "", " AS " & oa, "") & " WHERE " & where
            End If
        End If
        Return sql
    End Function

    Private Shared Function Same(a As String, b As String) As Boolean
        Return b <> "" AndAlso String.Equals(a, b.Trim("["c, "]"c), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>OBJECT_ID: an id for a table, view or procedure of this database, else NULL.</summary>
    Public Function ObjectId(name As String) As Object
        ' OBJECT_ID drops the schema part and ignores the optional object type argument. Its ids,
        ' 1000 plus the rowid for tables and views and 100000 plus the rowid for procedures, are
        ' not SQL Server's object ids.
        name = name.Split("."c).Last().Trim("["c, "]"c)
        Dim rows = Query("SELECT rowid FROM sqlite_master WHERE type IN ('table','view') AND name = @p0 COLLATE NOCASE", name)
        If rows.Count > 0 Then Return 1000 + CLng(rows(0)(0))
        rows = Query("SELECT rowid FROM sys_procedures WHERE name = @p0 COLLATE NOCASE", name)
        If rows.Count > 0 Then Return 100000 + CLng(rows(0)(0))
        Return Nothing
    End Function
End Class
