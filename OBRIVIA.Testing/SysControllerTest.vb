' Tests object creation through the system controller once for each connection string in the
' configuration token's user security. For each connection, it builds parameters for a throwaway
' object and collection named after that connection, removes any leftovers, and creates them. It
' then adds one field for each field-type template through the edit controller, checks the backing
' table's column count, and deletes everything again. The test reads the object, collection and
' table names back out of GetCreateObjectParams's output, so renaming a key there breaks the
' lookups.
Imports System.Collections.Generic
Imports System.Web.Security
Imports Microsoft.VisualStudio.TestTools.UnitTesting
Imports OBRIVIA.Entities
Imports OBRIVIA.Data
Imports System.Web.Mvc
Imports OBRIVIA.Objects
Imports OBRIVIA.Utilities.General
Imports ObriVia

<TestClass()>
Public Class SysControllerTest
    Inherits UnitTest

    Dim ErrorList As New ArrayList
    Dim sc As New OBRIVIA.Controlers.UI.SysController

    ''' <summary>
    ''' Spaces in the connection key become underscores. For example, key "Main Db" gives
    ''' Main_Db_Test_Object, Main_Db_Test_Collection and table Main_Db_Test_Table.
    ''' </summary>
    Private Function GetCreateObjectParams(ByVal cn As KeyValuePair(Of String, UserConnection)) As KeyValuePairs()
        Try
            Dim list As New List(Of KeyValuePairs)
            Dim sConnection As String = cn.Key.Replace(" ", "_")
            list.Add(New KeyValuePairs("ObjectName", sConnection & "_Test_Object"))
            list.Add(New KeyValuePairs("CollectionName", sConnection & "_Test_Collection"))
            list.Add(New KeyValuePairs("ObjectDescrip", sConnection & " Test Object"))
            list.Add(New KeyValuePairs("ObjectParsedDescrip", sConnection & " Test Object"))
            list.Add(New KeyValuePairs("CollectionDescrip", sConnection & " Test Collection"))
            list.Add(New KeyValuePairs("ObjectIconName", "object"))
            list.Add(New KeyValuePairs("CollectionIconName", "object"))
            list.Add(New KeyValuePairs("ConnectionStringId", sConnection))
            list.Add(New KeyValuePairs("OriginName", Nothing))
            list.Add(New KeyValuePairs("NewOriginName", sConnection & "_Test_Table"))
            list.Add(New KeyValuePairs("ViewKeys", "Id"))
            list.Add(New KeyValuePairs("Offline", False))
            list.Add(New KeyValuePairs("AppName", ""))
            Return list.ToArray
        Catch ex As Exception
            Throw New InvalidOperationException("SysControllerTest.GetCreateObjectParams:" & ex.Message, ex)
        End Try
    End Function

    <TestMethod()>
    Public Sub TestSysController()
        Try
            Dim objUser As EntityObject = Nothing
            Dim objCol As EntityObject = Nothing
            For Each cn As KeyValuePair(Of String, Data.UserConnection) In _conftoken.UserSecurity.ConnectionStrings
                Dim dm As New DataManager(cn.Value)
                Dim params() As KeyValuePairs = GetCreateObjectParams(cn)
                ' First throws if the key is missing, so these three keys must stay in
                ' GetCreateObjectParams.
                Dim sObject As String = params.Where(Function(k As KeyValuePairs) k.Key = "ObjectName").First.Value.ToString
                Dim sCollection As String = params.Where(Function(k As KeyValuePairs) k.Key = "CollectionName").First.Value.ToString
                Dim sOrigin As String = params.Where(Function(k As KeyValuePairs) k.Key = "NewOriginName").First.Value.ToString

                ' Leftovers are cleared before creating. The collection is removed before the
                ' object, and either is deleted only when its lookup found an existing record.
                dm.DropTable(sOrigin)
                objCol = New EntityObject("SysObject", String.Format("ObjectName='{0}'", sCollection), OBRIVIA.Web.GlobalVars.ConfToken)
                If Not objCol.IsNew Then If Not objCol.Delete(True) Then Throw New InvalidOperationException("Error deleting collection " & sCollection)
                objUser = New EntityObject("SysObject", String.Format("ObjectName='{0}'", sObject), OBRIVIA.Web.GlobalVars.ConfToken)
                If Not objUser.IsNew Then If Not objUser.Delete(True) Then Throw New InvalidOperationException("Error deleting object " & sObject)

                ' Errors from DropTable are read from the data manager's LastException and
                ' rethrown here.
                If dm.LastException IsNot Nothing Then Throw dm.LastException

                Dim jr As JsonResult = sc.createObject(params)
                If TypeOf jr.Data Is Jerror Then Throw New InvalidOperationException(DirectCast(jr.Data, Jerror).message)
                ' A successful create returns a List(Of BaseCollection). Anything else fails the
                ' connection's run.
                If Not TypeOf jr.Data Is List(Of BaseCollection) Then Throw New InvalidOperationException("Unexpected data result")

                ' The count starts at 1 rather than 0, so the schema must show one more row than
                ' the number of fields added below.
                Dim iFields As Integer = 1

                ' The configuration is reloaded after creation and before any fields are added to
                ' the new object.
                OBRIVIA.Web.GlobalVars.ConfToken.ObjectsConfiguration.Reload()

                'test adding fields to the entity
                Using ec As New Controlers.UI.EditController
                    For Each oc As UI.Edit.EFieldTypeTemplate In System.Enum.GetValues(GetType(UI.Edit.EFieldTypeTemplate))
                        ' Boolean_Positive is skipped and not counted. For an enum with N values,
                        ' N-1 fields are added and N schema rows are expected.
                        If oc = UI.Edit.EFieldTypeTemplate.Boolean_Positive Then Continue For
                        Dim sField As String = "Field_Type_" & oc.ToString
                        jr = ec.AddNewFields(sObject, sField, oc, "")
                        If TypeOf jr.Data Is Jerror Then Throw New InvalidOperationException(DirectCast(jr.Data, Jerror).message)
                        If Not TypeOf jr.Data Is Boolean Then Throw New InvalidOperationException("Unexpected data result")
                        iFields += 1
                    Next
                End Using

#Region "Check Schema"
                Dim oSchema As DataTable = dm.GetObjectSchema(sOrigin)
                If oSchema Is Nothing Then Throw New InvalidOperationException("Unable to retrieve table schema")
                Assert.IsTrue(oSchema.Rows.Count.Equals(iFields), "Invalid field count")
#End Region

#Region "Delete object and collection and check"
                ' Both records are fetched again and deleted. A failed delete fails the test, and
                ' the table is dropped last.
                objCol = New EntityObject("SysObject", String.Format("ObjectName='{0}'", sCollection), OBRIVIA.Web.GlobalVars.ConfToken)
                If objCol.Delete(True) = False Then Throw New InvalidOperationException("Error deleting collection " & sCollection)
                objUser = New EntityObject("SysObject", String.Format("ObjectName='{0}'", sObject), OBRIVIA.Web.GlobalVars.ConfToken)
                If objUser.Delete(True) = False Then Throw New InvalidOperationException("Error deleting object " & sObject)
                dm.DropTable(sOrigin)
#End Region

            Next

            If ErrorList.Count > 0 Then
                Assert.Fail(String.Join(vbCrLf, TryCast(ErrorList.ToArray(GetType(String)), String())))
            End If
        Catch ex As Exception
            ' Any thrown error or failed assertion inside the loop ends the whole test, and the
            ' connections after it are not checked.
            Assert.Fail(AsertFormatException(ex, "Error in SysController"))
        End Try
    End Sub

End Class
