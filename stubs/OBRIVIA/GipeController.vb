' Stand-in for the OBRIVIA framework's workflow controller, which is not part of this project: the
' actions its callers use, on the tables of the configuration database that hold the workflows
' (Workflows, Workflows_Steps) and their executions (Workflows_Executions, Workflows_Executions_Nodes).
' A workflow runs its steps in order, here and now: a step waits for an entity from the user
' (ReturnParam NULL) or for the parameter that it returns.
Imports System.Web.Mvc
Imports OBRIVIA.Data
Imports OBRIVIA.Objects
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Web

Namespace Controlers.UI

    Public Class GipeController
        Inherits Controller

        ' The status of an execution or of one of its steps, and the result it ends with.
        Private Const NotStarted As Integer = 0, WaitingParams As Integer = 1, Finished As Integer = 3, WaitingEntity As Integer = 5
        Private Const ResultOk As Integer = 1

        Public Class GipeWorkflow
            Public Property Name As String
            Public Property Descrip As String
            Public Property Version As Integer
            Public Property Active As Boolean
            Public Property Versions As New List(Of Integer)
        End Class

        Public Class GipeDebugHelper
            Public Property Execution As List(Of Dictionary(Of String, Object))
            Public Property Nodes As List(Of Dictionary(Of String, Object))
        End Class

        Private ReadOnly _dm As New DataManager("ConfConnectionString")

        Private Function Answer(work As Func(Of Object)) As JsonResult
            Try
                Return Json(work())
            Catch ex As Exception
                Return Json(New Jerror(ex))
            End Try
        End Function

        Private Shared Function Rows(table As DataTable) As List(Of Dictionary(Of String, Object))
            Return table.Rows.Cast(Of DataRow).Select(Function(r) table.Columns.Cast(Of DataColumn).ToDictionary(Function(c) c.ColumnName, Function(c) r(c))).ToList()
        End Function

        ' Version -1 is the active one.
        Public Function loadWorkflow(name As String, version As Integer) As JsonResult
            Return Answer(Function() Load(name, version))
        End Function

        Private Function Load(name As String, version As Integer) As GipeWorkflow
            Dim versions As DataTable = _dm.DataTable("SELECT Version, Descrip, Active FROM Workflows WHERE WorkflowName = @name ORDER BY Version", DataManager.Params("@name", name))
            Dim row As DataRow = versions.Rows.Cast(Of DataRow).First(Function(r) If(version = -1, CBool(r("Active")), CInt(r("Version")) = version))
            Dim wf As New GipeWorkflow With {.Name = name, .Descrip = CStr(row("Descrip")), .Version = CInt(row("Version")), .Active = CBool(row("Active"))}
            wf.Versions.AddRange(versions.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Version"))))
            Return wf
        End Function

        ' Stores the workflow as a new version, with the steps of the one it was loaded as, and
        ' makes it the active one.
        Public Function saveWorkflow(wf As GipeWorkflow) As JsonResult
            Return Answer(Function()
                              Dim version As Integer = CInt(_dm.GetValue("SELECT MAX(Version) + 1 FROM Workflows WHERE WorkflowName = @name", DataManager.Params("@name", wf.Name)))
                              _dm.ExecuteSqlWithError("UPDATE Workflows SET Active = 0 WHERE WorkflowName = @name;" &
                                  "INSERT INTO Workflows (WorkflowName, Version, Descrip, Active) VALUES (@name, @new, @descrip, 1);" &
                                  "INSERT INTO Workflows_Steps (WorkflowName, Version, StepOrder, NodeName, ReturnParam) " &
                                  "SELECT WorkflowName, @new, StepOrder, NodeName, ReturnParam FROM Workflows_Steps WHERE WorkflowName = @name AND Version = @old",
                                  DataManager.Params("@name", wf.Name, "@new", version, "@descrip", wf.Descrip, "@old", wf.Version))
                              Return Load(wf.Name, version)
                          End Function)
        End Function

        Public Function getActiveVersion(name As String) As JsonResult
            Return Answer(Function() CStr(Load(name, -1).Version))
        End Function

        ' There is nothing to compile here: a version that has steps is ready to run.
        Public Function generateWorkflow(name As String, version As Integer) As JsonResult
            Return Answer(Function()
                              If CInt(_dm.GetValue("SELECT COUNT(*) FROM Workflows_Steps WHERE WorkflowName = @name AND Version = @version", DataManager.Params("@name", name, "@version", version))) = 0 Then
                                  Throw New InvalidOperationException(String.Format("Workflow {0} version {1} has no steps", name, version))
                              End If
                              Return True
                          End Function)
        End Function

        ' Starts an execution, its own master, with a node for each step, and runs to the first
        ' step that waits.
        Public Function runWorkflow(name As String, version As Integer) As JsonResult
            Return Answer(Function()
                              Dim id As Integer = CInt(_dm.GetValue("INSERT INTO Workflows_Executions (WorkflowName, Version, StatusId, ResultId) VALUES (@name, @version, 0, 0);" &
                                  "SET @id = LAST_INSERT_ID();" &
                                  "UPDATE Workflows_Executions SET ParentExecutionId = @id, MasterExecutionId = @id WHERE ExecutionId = @id;" &
                                  "INSERT INTO Workflows_Executions_Nodes (ExecutionId, StepOrder, NodeName, ReturnParam, StatusId, ResultId) " &
                                  "SELECT @id, StepOrder, NodeName, ReturnParam, 0, 0 FROM Workflows_Steps WHERE WorkflowName = @name AND Version = @version ORDER BY StepOrder;" &
                                  "SELECT @id", DataManager.Params("@name", name, "@version", version)))
                              RunOn(id)
                              Return id
                          End Function)
        End Function

        Public Function getWorkflowExecutionStatus(executionId As String) As JsonResult
            Return Answer(Function() New GipeDebugHelper With {
                              .Execution = Rows(_dm.DataTable("SELECT * FROM Workflows_Executions WHERE ExecutionId = @id", DataManager.Params("@id", executionId))),
                              .Nodes = Rows(_dm.DataTable("SELECT * FROM Workflows_Executions_Nodes WHERE ExecutionId = @id ORDER BY Id", DataManager.Params("@id", executionId)))})
        End Function

        ' Gives the waiting step its entity, loaded by name and where, and runs on.
        Public Function setWorkflowStepEntity(executionId As Integer, stepId As Integer, entity As String, where As String) As JsonResult
            Return Answer(Function()
                              WaitingNode(executionId, stepId, WaitingEntity)
                              If New EntityObject(entity, where, GlobalVars.ConfToken).IsNew Then Throw New InvalidOperationException(String.Format("No {0} where {1}", entity, where))
                              Return Finish(stepId, executionId, where)
                          End Function)
        End Function

        ' Gives the waiting step its parameters; it returns the one it names, and the run goes on.
        Public Function setWorkflowStepParams(executionId As Integer, stepId As Integer, stepParams As KeyValuePairs()) As JsonResult
            Return Answer(Function()
                              Dim node As DataRow = WaitingNode(executionId, stepId, WaitingParams)
                              Return Finish(stepId, executionId, stepParams.First(Function(p) p.Key = CStr(node("ReturnParam"))).Value)
                          End Function)
        End Function

        Private Function WaitingNode(executionId As Integer, stepId As Integer, status As Integer) As DataRow
            Dim nodes As DataTable = _dm.DataTable("SELECT * FROM Workflows_Executions_Nodes WHERE Id = @step AND ExecutionId = @id AND StatusId = @status",
                                                   DataManager.Params("@step", stepId, "@id", executionId, "@status", status))
            If nodes.Rows.Count = 0 Then Throw New InvalidOperationException(String.Format("Step {0} of execution {1} is not waiting for that", stepId, executionId))
            Return nodes.Rows(0)
        End Function

        Private Function Finish(stepId As Integer, executionId As Integer, result As Object) As Boolean
            _dm.ExecuteSqlWithError("UPDATE Workflows_Executions_Nodes SET StatusId = @status, ResultId = @ok, Result = @result WHERE Id = @step",
                                    DataManager.Params("@status", Finished, "@ok", ResultOk, "@result", result, "@step", stepId))
            RunOn(executionId)
            Return True
        End Function

        ' The next step that has not started now waits; with none left the execution is finished.
        Private Sub RunOn(executionId As Integer)
            Dim nextNodes As DataTable = _dm.DataTable("SELECT Id, ReturnParam FROM Workflows_Executions_Nodes WHERE ExecutionId = @id AND StatusId = @notStarted ORDER BY StepOrder",
                                                       DataManager.Params("@id", executionId, "@notStarted", NotStarted))
            If nextNodes.Rows.Count = 0 Then
                _dm.ExecuteSqlWithError("UPDATE Workflows_Executions SET StatusId = @status, ResultId = @ok WHERE ExecutionId = @id",
                                        DataManager.Params("@status", Finished, "@ok", ResultOk, "@id", executionId))
                Return
            End If
            Dim status As Integer = If(IsDBNull(nextNodes.Rows(0)("ReturnParam")), WaitingEntity, WaitingParams)
            _dm.ExecuteSqlWithError("UPDATE Workflows_Executions_Nodes SET StatusId = @status WHERE Id = @step;" &
                                    "UPDATE Workflows_Executions SET StatusId = @status WHERE ExecutionId = @id",
                                    DataManager.Params("@status", status, "@step", nextNodes.Rows(0)("Id"), "@id", executionId))
        End Sub

    End Class

End Namespace
