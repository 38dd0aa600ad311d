Imports System.Data.SqlClient

''' <summary>
''' The screen's gateway to its database: one connection opened through common_connection, and
''' the values, statements, tables and transactions the form asks for. The Boolean argument is
''' True where the call runs outside a transaction; errors go back to the caller.
''' </summary>
Public Class classConnection
    Private Connection As SqlConnection

    Public Sub New(ByVal dbName As String)
        Dim con As Object = Nothing
        common_connection.getConnection(dbName, con)
        Connection = con
    End Sub

    Private Function NewCommand(ByVal sql As String, ByVal withoutTransaction As Boolean, ByVal transaction As Object, ByVal timeout As Integer) As SqlCommand
        Dim cmd As New SqlCommand(sql, Connection)
        If Not withoutTransaction Then cmd.Transaction = transaction
        cmd.CommandTimeout = timeout
        Return cmd
    End Function

    ''' <summary>The first value of the first row; Nothing when there is no row.</summary>
    Public Function GetValueFromTbl(ByVal sql As String, ByVal withoutTransaction As Boolean, ByVal transaction As Object, ByVal timeout As Integer) As Object
        Using cmd As SqlCommand = NewCommand(sql, withoutTransaction, transaction, timeout)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Function ExecuteQry(ByVal sql As String, ByVal withoutTransaction As Boolean, ByVal transaction As Object, ByVal timeout As Integer) As Integer
        Using cmd As SqlCommand = NewCommand(sql, withoutTransaction, transaction, timeout)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Function GetDataTable(ByVal sql As String, ByVal transaction As Object) As DataTable
        Dim dt As New DataTable
        Using cmd As SqlCommand = NewCommand(sql, transaction Is Nothing, transaction, 30)
            Using da As New SqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Public Function BeginTransaction() As SqlTransaction
        Return Connection.BeginTransaction()
    End Function

    Public Sub RollbackTransaction(ByVal transaction As Object)
        transaction.Rollback()
    End Sub
End Class
