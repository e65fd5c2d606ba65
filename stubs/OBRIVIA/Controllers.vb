' Stand-in for the OBRIVIA framework's configuration controllers, which are not part of this
' project: the actions their callers use. Each answers a JsonResult, with a Jerror on failure.
Imports System.Web.Mvc
Imports OBRIVIA.Data
Imports OBRIVIA.Objects
Imports OBRIVIA.UI.Edit
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Web

Namespace UI.Edit

    Public Enum EFieldTypeTemplate
        Text
        WholeNumber
        [Decimal]
        [Date]
        [Boolean]
        Boolean_Positive
    End Enum

End Namespace

Namespace Controlers.UI

    Public Class SysController
        Inherits Controller

        ' Makes the table NewOriginName, keyed by its ViewKeys column, on the connection
        ' ConnectionStringId, and records the object and its collection in the objects table.
        Public Function createObject(params As KeyValuePairs()) As JsonResult
            Try
                Dim param As Func(Of String, String) = Function(key) CStr(params.First(Function(p) p.Key = key).Value)
                Dim token As Configuration.Tokens.ConfToken = GlobalVars.ConfToken
                Call New DataManager(token.UserSecurity.ConnectionStrings(param("ConnectionStringId"))).ExecuteSqlWithError(
                    String.Format("CREATE TABLE [{0}] ([{1}] INT AUTO_INCREMENT PRIMARY KEY)", param("NewOriginName"), param("ViewKeys")))
                Dim created As New List(Of BaseCollection)
                For Each kind As String In {"Object", "Collection"}
                    Dim values As New BaseCollection From {{"ObjectName", param(kind & "Name")}, {"Descrip", param(kind & "Descrip")},
                        {"Origin", param("NewOriginName")}, {"ViewKeys", param("ViewKeys")}, {"ConnectionStringId", param("ConnectionStringId")}}
                    Dim row As New EntityObject("SysObject", token)
                    For Each value As KeyValuePair(Of String, Object) In values
                        row(value.Key) = value.Value
                    Next
                    If Not row.Insert() Then Throw row.LastException
                    created.Add(values)
                Next
                Return Json(created)
            Catch ex As Exception
                Return Json(New Jerror(ex))
            End Try
        End Function
    End Class

    Public Class EditController
        Inherits Controller

        Private Shared ReadOnly ColumnTypes As String() = {"NVARCHAR(255)", "INT", "DECIMAL(18,4)", "DATETIME", "BIT NOT NULL DEFAULT 0", "BIT NOT NULL DEFAULT 1"}

        ' Adds the field as a column of the object's table, of the type its template names. The
        ' description is taken as the callers pass it; this stand-in keeps none.
        Public Function AddNewFields(objectName As String, fieldName As String, template As EFieldTypeTemplate, descrip As String) As JsonResult
            Try
                Dim entity As New EntityObject(objectName, GlobalVars.ConfToken)
                entity.DataManager.ExecuteSqlWithError(String.Format("ALTER TABLE [{0}] ADD [{1}] {2}", entity.Origin, fieldName, ColumnTypes(template)))
                Return Json(True)
            Catch ex As Exception
                Return Json(New Jerror(ex))
            End Try
        End Function
    End Class

End Namespace
