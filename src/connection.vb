Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
''' <summary>
''' Runs stored procedures through SqlClient. Each method opens its own SqlConnection from the
''' packed conn string and closes it in Finally.
''' </summary>
Public Class connection
    Dim sqlCommand As New SqlCommand
    ''' <summary>
    ''' retrieve reuses this table and returns the same instance on every call. A second retrieve on
    ''' the same object clears rows an earlier caller still holds, although transaction avoids this
    ''' by creating a new connection for each call.
    ''' </summary>
    Dim dTable As New DataTable
    Dim sqlAdapter As New SqlDataAdapter

    Private Function buildConnectionString(ByVal conn As String) As String
        ' conn has the form server|database|user|password. Fewer than four parts throws
        ' IndexOutOfRangeException, and any extra parts are ignored.
        Dim arr() As String = conn.Split("|")
        Dim builder As New SqlConnectionStringBuilder()
        builder.DataSource = arr(0)
        builder.InitialCatalog = arr(1)
        builder.UserID = arr(2)
        builder.Password = arr(3)
        Return builder.ConnectionString
    End Function

    ''' <summary>
    ''' param_name and param_value are matched by index, so param_value must be at least as long as
    ''' param_name.
    ''' </summary>
    Public Function transact(ByVal conn As String, ByRef sp_name As String, ByRef param_name() As String, ByRef param_value() As String) As Boolean
        Dim connstring As String = buildConnectionString(conn)
        Dim sqlConn As New SqlConnection(connstring)
        sqlConn.Close()
        sqlConn.Open()
        Dim retval As Boolean
        Try
            sqlCommand = New SqlCommand
            sqlCommand.Connection = sqlConn
            sqlCommand.CommandText = sp_name
            sqlCommand.CommandType = System.Data.CommandType.StoredProcedure
            For i = 0 To param_name.Length - 1
                sqlCommand.Parameters.AddWithValue(param_name(i), param_value(i))
            Next
            ' ExecuteNonQuery returns the number of rows affected, or -1 when the procedure uses
            ' SET NOCOUNT ON, so False does not always mean nothing was written.
            retval = sqlCommand.ExecuteNonQuery > 0
        Catch ex As Exception
            sqlConn.Close()
            Throw
        Finally
            sqlConn.Close()
        End Try
        Return retval
    End Function

    Public Function retrieve(ByVal conn As String, ByRef sp_name As String, ByRef param_name() As String, ByRef param_value() As String) As DataTable
        Dim connstring As String = buildConnectionString(conn)
        Dim sqlConn As New SqlConnection(connstring)
        sqlConn.Close()
        sqlConn.Open()
        Try
            ' Clear removes the rows but keeps the columns from any earlier fill.
            dTable.Clear()
            sqlCommand = New SqlCommand
            sqlCommand.Connection = sqlConn
            sqlCommand.CommandText = sp_name
            sqlCommand.CommandType = System.Data.CommandType.StoredProcedure
            For i = 0 To param_name.Length - 1
                sqlCommand.Parameters.AddWithValue(param_name(i), param_value(i))
            Next
            sqlAdapter = New SqlDataAdapter(sqlCommand)
            sqlAdapter.Fill(dTable)
        Catch ex As Exception
            sqlConn.Close()
            Throw
        Finally
            sqlConn.Close()
        End Try
        Return dTable
    End Function
    ''' <summary>
    ''' Calls the procedure with ExecuteNonQuery, passing the whole DataTable as one extra
    ''' parameter.
    ''' </summary>
    Public Function PerformBulkCopy(ByVal conn As String, ByRef sp_name As String, ByRef param_name() As String, ByRef param_value() As String, ByVal tablename As String, ByVal dt As DataTable) As Boolean
        Dim connstring As String = buildConnectionString(conn)
        Dim sqlConn As New SqlConnection(connstring)
        sqlConn.Close()
        sqlConn.Open()
        Dim retval As Boolean
        Try
            sqlCommand = New SqlCommand
            sqlCommand.Connection = sqlConn
            sqlCommand.CommandText = sp_name
            sqlCommand.CommandType = System.Data.CommandType.StoredProcedure
            For i = 0 To param_name.Length - 1
                sqlCommand.Parameters.AddWithValue(param_name(i), param_value(i))
            Next
            ' AddWithValue with a DataTable infers SqlDbType.Structured, which makes it a
            ' table-valued parameter named by tablename. The procedure must declare a parameter
            ' with that name and a matching table type.
            sqlCommand.Parameters.AddWithValue(tablename, dt)
            retval = sqlCommand.ExecuteNonQuery > 0
        Catch ex As Exception
            sqlConn.Close()
            Throw
        Finally
            sqlConn.Close()
        End Try
        Return retval
    End Function
End Class
