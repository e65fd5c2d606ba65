' Stand-in for the OBRIVIA framework's data access, which is not part of this project: the members
' its callers use, doing the work on MariaDB (through MySqlConnector) where SQL Server stands.
Imports System.Configuration
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports MySqlConnector
Imports OBRIVIA.Utilities.General

Namespace Data

    Public Class DataManager
        Private ReadOnly _connectionString As String
        Private ReadOnly _sqlContext As ArrayList
        Private _transaction As MySqlTransaction

        Public Property LastException As Exception
        Public Property ErrorMessage As String

        Public Sub New(connectionName As String)
            Me.New(connectionName, False, Nothing)
        End Sub

        ' The flag is taken as the callers pass it; this stand-in has no use for it.
        Public Sub New(connectionName As String, flag As Boolean, sqlContext As ArrayList)
            _connectionString = ConfigurationManager.ConnectionStrings(connectionName).ConnectionString
            _sqlContext = sqlContext
        End Sub

        Public Sub New(connection As UserConnection)
            _connectionString = connection.ConnectionString
            _sqlContext = connection.SQLContext
        End Sub

        ' User variables are let through: a SQL context may set them.
        Private Function Connect() As MySqlConnection
            Dim cn As New MySqlConnection(New MySqlConnectionStringBuilder(_connectionString) With {.AllowUserVariables = True}.ConnectionString)
            cn.Open()
            Using cmd As New MySqlCommand("SET SESSION sql_mode='MSSQL'", cn)
                cmd.ExecuteNonQuery()
            End Using
            Return cn
        End Function

        ' SQL Server takes DELETE without FROM, and a batch whose statements are split only by line
        ' breaks; MariaDB takes neither, so both are written out for it here.
        Private Shared Function ToMariaDb(sql As String) As String
            sql = Regex.Replace(sql, "(?im)^(\s*)DELETE(?!\s+FROM\b)\s+", "$1DELETE FROM ")
            Return Regex.Replace(sql, "(?i)\r?\n(?=\s*(INSERT|UPDATE|DELETE)\b)", ";" & vbLf)
        End Function

        ' Runs one command on the open transaction's connection, else on a new one, after the
        ' instructions of the SQL context as the list holds them now.
        Private Function Run(Of T)(sql As String, params As IEnumerable(Of DbParameter), work As Func(Of MySqlCommand, T)) As T
            Dim cn As MySqlConnection = If(_transaction IsNot Nothing, _transaction.Connection, Connect())
            Try
                For Each instruction As Object In If(_sqlContext, New ArrayList)
                    Using cmd As New MySqlCommand(CStr(instruction), cn, _transaction)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                Using cmd As New MySqlCommand(ToMariaDb(sql), cn, _transaction)
                    For Each p As DbParameter In If(params, New List(Of DbParameter))
                        cmd.Parameters.AddWithValue(p.ParameterName, p.Value)
                    Next
                    Return work(cmd)
                End Using
            Finally
                If _transaction Is Nothing Then cn.Dispose()
            End Try
        End Function

        ' Parameters from their names and values, in turn.
        Friend Shared Function Params(ParamArray nameValues As Object()) As List(Of DbParameter)
            Dim list As New List(Of DbParameter)
            For i As Integer = 0 To nameValues.Length - 1 Step 2
                list.Add(New MySqlParameter(CStr(nameValues(i)), nameValues(i + 1)))
            Next
            Return list
        End Function

        ' Rows affected; a failure is kept in LastException and gives -1.
        Public Function ExecuteSql(sql As String, Optional params As List(Of DbParameter) = Nothing) As Integer
            Try
                Return ExecuteSqlWithError(sql, params)
            Catch ex As Exception
                LastException = ex
                Return -1
            End Try
        End Function

        Public Function ExecuteSqlWithError(sql As String, Optional params As List(Of DbParameter) = Nothing) As Integer
            LastException = Nothing
            Return Run(sql, params, Function(cmd) cmd.ExecuteNonQuery())
        End Function

        Public Function GetValue(sql As String, Optional params As List(Of DbParameter) = Nothing) As Object
            Return Run(sql, params, Function(cmd) cmd.ExecuteScalar())
        End Function

        Public Function DataTable(sql As String, Optional params As List(Of DbParameter) = Nothing) As DataTable
            Return Run(sql, params, Function(cmd)
                                        Dim table As New DataTable
                                        Call New MySqlDataAdapter(cmd).Fill(table)
                                        Return table
                                    End Function)
        End Function

        ' Runs the procedure with the collection's values by name and writes its output parameters
        ' back into it. A row whose error column (the last one named) holds text is the procedure's
        ' own failure, kept in ErrorMessage.
        Public Function ExecuteStoredResult(name As String, params As BaseCollection, ByRef result As DataSet, columns As String) As Boolean
            LastException = Nothing
            ErrorMessage = Nothing
            Try
                result = Run(name, Nothing, Function(cmd)
                                                cmd.CommandType = CommandType.StoredProcedure
                                                MySqlCommandBuilder.DeriveParameters(cmd)
                                                Dim key As Func(Of MySqlParameter, String) = Function(p) p.ParameterName.TrimStart("@"c)
                                                For Each p As MySqlParameter In cmd.Parameters
                                                    If params.ContainsKey(key(p)) Then p.Value = params(key(p))
                                                Next
                                                Dim ds As New DataSet
                                                Call New MySqlDataAdapter(cmd).Fill(ds)
                                                For Each p As MySqlParameter In cmd.Parameters
                                                    If p.Direction <> ParameterDirection.Input Then params(key(p)) = p.Value
                                                Next
                                                Return ds
                                            End Function)
            Catch ex As Exception
                LastException = New InvalidOperationException("Error executing " & name, ex)
                Return False
            End Try
            Dim errorColumn As String = columns.Split(","c).Last()
            For Each table As DataTable In result.Tables
                For Each row As DataRow In table.Rows
                    If table.Columns.Contains(errorColumn) AndAlso Not Util.IsBlank(row(errorColumn)) Then
                        ErrorMessage = row(errorColumn).ToString()
                        Return False
                    End If
                Next
            Next
            Return True
        End Function

        Public Sub BeginTrans()
            _transaction = Connect().BeginTransaction()
        End Sub

        Public Sub CommitTrans()
            EndTrans(True)
        End Sub

        ' Does nothing when no transaction is open.
        Public Sub RollbackTrans()
            EndTrans(False)
        End Sub

        Private Sub EndTrans(commit As Boolean)
            If _transaction Is Nothing Then Return
            Dim cn As MySqlConnection = _transaction.Connection
            Try
                If commit Then _transaction.Commit() Else _transaction.Rollback()
            Finally
                _transaction = Nothing
                cn.Dispose()
            End Try
        End Sub

        Public Sub DropTable(name As String)
            ExecuteSql("DROP TABLE IF EXISTS [" & name & "]")
        End Sub

        ' One row per column of the table.
        Public Function GetObjectSchema(name As String) As DataTable
            Return DataTable("SELECT COLUMN_NAME FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @name", Params("@name", name))
        End Function
    End Class

    Public Class UserConnection
        Public ReadOnly Property ConnectionString As String
        Public Property SQLContext As New ArrayList

        Public Sub New(name As String)
            ConnectionString = ConfigurationManager.ConnectionStrings(name).ConnectionString
        End Sub
    End Class

    Public Class UserConnectionCollection
        Inherits Dictionary(Of String, UserConnection)

        Public Sub New(ParamArray names As String())
            For Each name As String In names
                Add(name, New UserConnection(name))
            Next
        End Sub

        Public ReadOnly Property MainDataConnString As String
            Get
                Return Me("DataConnectionString").ConnectionString
            End Get
        End Property
    End Class

    ' Values by name, the name's case aside.
    Public Class BaseCollection
        Inherits Dictionary(Of String, Object)

        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub
    End Class

End Namespace
