' Stand-in for the OBRIVIA framework's entities, which are not part of this project: an object name
' maps to its table (Origin), key (ViewKeys) and connection through the Objects table of the
' configuration database, and each entity reads and writes its row there.
Imports System.Data.Common
Imports MySqlConnector
Imports OBRIVIA.Caching
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Data

Namespace Objects

    Public Class EntityObject
        Private ReadOnly _values As New BaseCollection
        Private ReadOnly _origin As String
        Private ReadOnly _key As String

        Public ReadOnly Property Name As String
        Public ReadOnly Property Where As String
        Public ReadOnly Property DataManager As DataManager
        Public ReadOnly Property IsNew As Boolean = True
        Public Property LastException As Exception

        Public Sub New(name As String, token As ConfToken)
            Me.New(name, Nothing, token)
        End Sub

        Public Sub New(name As String, where As String, token As ConfToken)
            Me.Name = name
            Me.Where = where
            Dim definition As DataRow = token.ObjectsConfiguration(name)
            _origin = CStr(definition("Origin"))
            _key = CStr(definition("ViewKeys"))
            DataManager = New DataManager(token.UserSecurity.ConnectionStrings(CStr(definition("ConnectionStringId"))))
            If where IsNot Nothing Then
                Dim found As DataRowCollection = Rows(where)
                If found.Count > 0 Then Load(found(0))
            End If
        End Sub

        Friend Sub New(source As EntityObject, row As DataRow)
            Name = source.Name
            _origin = source._origin
            _key = source._key
            DataManager = source.DataManager
            Load(row)
        End Sub

        Friend ReadOnly Property Origin As String
            Get
                Return _origin
            End Get
        End Property

        ' The object's rows, those that the where names, or all.
        Friend Function Rows(where As String) As DataRowCollection
            Return DataManager.DataTable("SELECT * FROM [" & _origin & "]" & If(where Is Nothing, "", " WHERE " & where)).Rows
        End Function

        Private Sub Load(row As DataRow)
            For Each column As DataColumn In row.Table.Columns
                _values(column.ColumnName) = row(column)
            Next
            _IsNew = False
        End Sub

        ' A column with no value reads as DBNull, as a NULL one does.
        Default Public Property Item(column As String) As Object
            Get
                Return If(_values.ContainsKey(column), _values(column), DBNull.Value)
            End Get
            Set(value As Object)
                _values(column) = value
            End Set
        End Property

        Public Function Insert() As Boolean
            Dim columns As List(Of String) = _values.Keys.ToList()
            Return Save(String.Format("INSERT INTO [{0}] ([{1}]) VALUES ({2})", _origin, String.Join("],[", columns),
                                      String.Join(",", columns.Select(Function(c, i) "@p" & i))))
        End Function

        Public Function Update() As Boolean
            Return Save(String.Format("UPDATE [{0}] SET {1} WHERE [{2}]=@key", _origin,
                                      String.Join(",", _values.Keys.Select(Function(c, i) "[" & c & "]=@p" & i)), _key))
        End Function

        ' The flag is taken as the callers pass it; this stand-in deletes the row alone.
        Public Function Delete(flag As Boolean) As Boolean
            Return Save(String.Format("DELETE FROM [{0}] WHERE [{1}]=@key", _origin, _key))
        End Function

        Private Function Save(sql As String) As Boolean
            Dim params As New List(Of DbParameter) From {New MySqlParameter("@key", Item(_key))}
            params.AddRange(_values.Values.Select(Function(v, i) New MySqlParameter("@p" & i, v)))
            LastException = Nothing
            If DataManager.ExecuteSql(sql, params) > 0 Then
                _IsNew = False
                Return True
            End If
            LastException = If(DataManager.LastException, New InvalidOperationException("No row of " & Name & " was written"))
            Return False
        End Function
    End Class

    Public Class EntityCollection
        Inherits List(Of EntityObject)

        Public ReadOnly Property Name As String

        Public Sub New(name As String, where As String, token As ConfToken)
            Me.Name = name
            Dim source As New EntityObject(name, token)
            For Each row As DataRow In source.Rows(where)
                Add(New EntityObject(source, row))
            Next
        End Sub
    End Class

    ' The objects table, read once into the cache and again on Reload.
    Public Class ObjectsConfiguration
        Private ReadOnly _connection As UserConnection

        Public Sub New(connection As UserConnection)
            _connection = connection
        End Sub

        Default Public ReadOnly Property Item(name As String) As DataRow
            Get
                If Not MyCache.Items.ContainsKey("Objects") Then Reload()
                Dim rows As DataRow() = DirectCast(MyCache.Items("Objects"), DataTable).Select("ObjectName='" & name.Replace("'", "''") & "'")
                If rows.Length = 0 Then Throw New ArgumentException("Unknown object " & name)
                Return rows(0)
            End Get
        End Property

        Public Sub Reload()
            MyCache.Items("Objects") = New DataManager(_connection).DataTable("SELECT * FROM Objects")
        End Sub
    End Class

End Namespace
