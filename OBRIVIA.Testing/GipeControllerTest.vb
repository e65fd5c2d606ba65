' Runs an integration test of the workflow controller against a real configuration database. Class
' setup runs an embedded drop script and then a create script, and class cleanup runs the drop
' script again. The single test makes a chain of calls on one controller instance: it loads a
' sample workflow, saves it to produce version 2, confirms that version is active, generates it,
' then runs it. While the run is in progress, it drives the paused nodes by supplying an entity
' and then parameters, and sleeps between steps so the execution can advance. Each stage's
' failures go into a shared list that is reported once at the end.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web.Mvc
Imports Microsoft.VisualStudio.TestTools.UnitTesting
Imports OBRIVIA.Data
Imports OBRIVIA.Utilities
Imports OBRIVIA.Utilities.General


<TestClass()>
Public Class GipeControllerTest
    Inherits UnitTest
#Region "vars"

    ''' <summary>
    ''' Each entry is a String describing one failed stage. The final report converts the list with
    ''' ToArray(GetType(String)), which relies on every entry being a String.
    ''' </summary>
    Dim ErrorList As New ArrayList
    ''' <summary>
    ''' One controller instance serves every stage of the test, from loading through the execution
    ''' steps.
    ''' </summary>
    Dim gc As New OBRIVIA.Controlers.UI.GipeController

#End Region
#Region "Construct and Initialize"
    ''' <summary>
    ''' Runs once before any test in the class. Dropping first lets the create script succeed even
    ''' when tables from an earlier run are still present.
    ''' </summary>
    <ClassInitialize()>
    Public Shared Sub Initialize(ByVal context As Microsoft.VisualStudio.TestTools.UnitTesting.TestContext)
        Try
            Dim thisAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
            ' The batch separator is used as a regex pattern and matched case-insensitively, so
            ' "go" also splits. A GO counts only when it sits alone between CRLF line breaks.
            Dim separator As String = vbCrLf & "GO" & vbCrLf

            ' Setup, cleanup and the test each open the database through the same connection
            ' string name.
            Dim DataManager As New DataManager("ConfConnectionString", False, Nothing)

            'drop tables
            Using sqlreader As StreamReader = New StreamReader(thisAssembly.GetManifestResourceStream("OBRIVIA.gipecontrollertest.drop.sql"))
                ' Regex.Split yields empty strings when separators are adjacent or come first, and
                ' the length check below skips them.
                Dim sqlList() As String = System.Text.RegularExpressions.Regex.Split(sqlreader.ReadToEnd, separator, RegexOptions.IgnoreCase)
                For Each sql As String In sqlList
                    If sql.Length > 0 Then
                        ' Each batch runs on its own, in script order.
                        DataManager.ExecuteSqlWithError(sql)
                    End If
                Next
            End Using

            'Create tables
            Using sqlreader As StreamReader = New StreamReader(thisAssembly.GetManifestResourceStream("OBRIVIA.gipecontrollertest.create.sql"))
                ' Runs after the drop, so every table is created fresh.
                Dim sqlList() As String = System.Text.RegularExpressions.Regex.Split(sqlreader.ReadToEnd, separator, RegexOptions.IgnoreCase)
                For Each sql As String In sqlList
                    If sql.Length > 0 Then
                        DataManager.ExecuteSqlWithError(sql)
                    End If
                Next
            End Using

        Catch ex As Exception
            ' Wraps the error so the message names the setup phase, and keeps the original as the
            ' inner exception.
            Throw New InvalidOperationException("GipeControllerTest.Initialize:" & ex.Message, ex)
        End Try
    End Sub


    ''' <summary>
    ''' Runs once after all tests in the class and drops the test tables again.
    ''' </summary>
    <ClassCleanupAttribute()> _
    Public Shared Sub ClassCleanup()
        Try
            Dim thisAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
            Dim separator As String = vbCrLf & "GO" & vbCrLf
            Dim DataManager As New DataManager("ConfConnectionString", False, Nothing)

            'drop tables
            Using sqlreader As StreamReader = New StreamReader(thisAssembly.GetManifestResourceStream("OBRIVIA.gipecontrollertest.drop.sql"))
                Dim sqlList() As String = System.Text.RegularExpressions.Regex.Split(sqlreader.ReadToEnd, separator, RegexOptions.IgnoreCase)
                For Each sql As String In sqlList
                    If sql.Length > 0 Then
                        DataManager.ExecuteSqlWithError(sql)
                    End If
                Next
            End Using
        Catch ex As Exception
            ' Wraps the error so the message names the cleanup phase.
            Throw New InvalidOperationException("GipeControllerTest.ClassCleanup:" & ex.Message, ex)
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' The category lets test runs filter this test out by name.
    ''' </summary>
    <TestMethod()>
    <TestCategory("ExcludeClient")>
    Public Sub TestGipeController()
        Try
            Dim DataManager As New DataManager("ConfConnectionString", False, Nothing)
            ' The load and save stages share wf. If loading fails, wf stays Nothing, so the save
            ' stage throws and that failure is recorded too.
            Dim wf As OBRIVIA.Controlers.UI.GipeController.GipeWorkflow = Nothing
#Region "operations on a single workflow"
            'Test load workflow
            Try
                ' Loads the sample workflow with -1 as the version argument. The freshly created
                ' tables should hold exactly one version, and it must be active.
                Dim jr As JsonResult = gc.loadWorkflow("testSampleWorkflow", -1)

                ' The controller reports errors as a Jerror in Data rather than throwing. Turning
                ' it into an exception lets this stage's Catch record it.
                If TypeOf jr.Data Is Jerror Then Throw New InvalidOperationException(DirectCast(jr.Data, Jerror).message)

                If TypeOf jr.Data Is OBRIVIA.Controlers.UI.GipeController.GipeWorkflow Then
                    wf = DirectCast(jr.Data, OBRIVIA.Controlers.UI.GipeController.GipeWorkflow)
                    ' A failed Assert throws, and the stage's Catch (Exception) records it, so
                    ' later stages still run.
                    Assert.IsTrue(wf.Versions.Count = 1, "More than one workflow version found")
                    Assert.IsTrue(wf.Active, "Workflow version is not the active one")
                Else
                    Throw New InvalidOperationException("Unexpected data result")
                End If
            Catch ex As Exception
                ErrorList.Add("TestGipeController.loadWorkflow: " & ex.Message & vbCrLf)
            End Try

            'modify data and save it, a new Version should be created and the active one
            Try
                ' Saving a changed description should add a version, taking the count from 1 to 2
                ' and making version 2 the active one.
                Dim newDescrip As String = "Descripción modificada"
                wf.Descrip = newDescrip
                Dim jr As JsonResult = gc.saveWorkflow(wf)

                If TypeOf jr.Data Is Jerror Then Throw New InvalidOperationException(DirectCast(jr.Data, Jerror).message)

                If TypeOf jr.Data Is OBRIVIA.Controlers.UI.GipeController.GipeWorkflow Then
                    wf = DirectCast(jr.Data, OBRIVIA.Controlers.UI.GipeController.GipeWorkflow)
                    Assert.IsTrue(wf.Descrip.Equals(newDescrip), "Error modifying workflow description")
                    Assert.IsTrue(wf.Versions.Count = 2, "Expected number of versions")
                    Assert.IsTrue(wf.Version = 2, "Incorrect version number")
                    Assert.IsTrue(wf.Active, "Version was expected to be active")
                Else
                    Throw New InvalidOperationException("Unexpected data result")
                End If
            Catch ex As Exception
                ErrorList.Add("TestGipeController.loadWorkflow: " & ex.Message & vbCrLf)
            End Try

            'get active version
            Try
                ' The active version comes back as a String, and after the save it should be "2".
                Dim jr As JsonResult = gc.getActiveVersion("testSampleWorkflow")

                If TypeOf jr.Data Is Jerror Then Throw New InvalidOperationException(DirectCast(jr.Data, Jerror).message)

                If TypeOf jr.Data Is String Then
                    Assert.IsTrue(CStr(jr.Data).Equals("2"), "Incorrect active version")
                Else
                    Throw New InvalidOperationException("Unexpected data result")
                End If
            Catch ex As Exception
                ErrorList.Add("TestGipeController.getActiveVersion: " & ex.Message & vbCrLf)
            End Try
            'generate activated workflow
            Try
                ' Generates version 2, which should be the active version after the save. Success
                ' is reported as Boolean True.
                Dim jr As JsonResult = gc.generateWorkflow("testSampleWorkflow", 2)

                If TypeOf jr.Data Is Jerror Then Throw New InvalidOperationException(DirectCast(jr.Data, Jerror).message)

                If TypeOf jr.Data Is Boolean Then
                    Assert.IsTrue(CBool(jr.Data).Equals(True), "Incorrect call result")
                Else
                    Throw New InvalidOperationException("Unexpected data result")
                End If
            Catch ex As Exception
                ErrorList.Add("TestGipeController.generateWorkflow: " & ex.Message & vbCrLf)
            End Try
#End Region

            ' The whole execution scenario sits in one Try because each step needs the execution
            ' id or node ids from the step before. The first failure abandons the remaining steps.
            Try
                Dim iVal As Integer = 0
                Dim iStepId As Integer = 0
                Dim wfe As OBRIVIA.Controlers.UI.GipeController.GipeDebugHelper = Nothing

                'Execute a workflow
                Dim jr As JsonResult = gc.runWorkflow("testSampleWorkflow", 2)

                If TypeOf jr.Data Is Jerror Then Throw New InvalidOperationException(DirectCast(jr.Data, Jerror).message)

                ' runWorkflow returns the new execution id as an Integer, and it must be positive.
                If TypeOf jr.Data Is Integer Then
                    iVal = CInt(jr.Data)
                    Assert.IsTrue(iVal > 0, "Execution Id not created")
                Else
                    Throw New InvalidOperationException("Unexpected data result")
                End If

                'wait for execId results...
                System.Threading.Thread.Sleep(5000)

                'check node is waiting for user intervention
                Dim iStatusId As Integer = CInt(DataManager.GetValue("SELECT StatusId FROM Workflows_Executions WHERE ExecutionId=" & iVal.ToString, Nothing))
                ' Reads the status straight from Workflows_Executions. It expects 5, the waiting
                ' state, and the controller status call below must report the same 5.
                Assert.AreEqual(iStatusId, 5, "Incorrect execution state")

                'Retrieve the execution status and check node details
                jr = gc.getWorkflowExecutionStatus(iVal.ToString)

                If TypeOf jr.Data Is Jerror Then Throw New InvalidOperationException(DirectCast(jr.Data, Jerror).message)

                If TypeOf jr.Data Is OBRIVIA.Controlers.UI.GipeController.GipeDebugHelper Then
                    wfe = DirectCast(jr.Data, OBRIVIA.Controlers.UI.GipeController.GipeDebugHelper)

                    'check the execution master node
                    Dim dNode As Dictionary(Of String, Object) = wfe.Execution(0)
                    ' For this top-level run, the execution, parent and master ids all equal the
                    ' run's own id. The result is still 0 while the run is paused.
                    Assert.AreEqual(iVal, CType(dNode.Item("ExecutionId"), Integer), "Incorrect execution Id")
                    Assert.AreEqual(iVal, CType(dNode.Item("ParentExecutionId"), Integer), "Incorrect parent execution id")
                    Assert.AreEqual(iVal, CType(dNode.Item("MasterExecutionId"), Integer), "Incorrect master execution id")
                    Assert.AreEqual(5, CType(dNode.Item("StatusId"), Integer), "Incorrect execution status")
                    Assert.AreEqual(0, CType(dNode.Item("ResultId"), Integer), "Incorrect execution result")

                    'check the waiting-to-execute node. the first one. Returns user created in the database, admin
                    iStepId = CInt(CType(wfe.Nodes(0), Dictionary(Of String, Object)).Item("Id"))
                    ' The first node's id is the paused step that the entity is supplied to next.
                    ' It must be nonzero.
                    Assert.AreNotEqual(0, iStepId, "Incorrect step id")
                Else
                    Throw New InvalidOperationException("Unexpected data result")
                End If

                'now sets the return entity and resume the execution
                jr = gc.setWorkflowStepEntity(iVal, iStepId, "sysUser", "UserName='admin'")

                ' The entity is given as object name "sysUser" plus a filter that selects the
                ' admin user row.
                If TypeOf jr.Data Is Jerror Then Throw New InvalidOperationException(DirectCast(jr.Data, Jerror).message)

                If TypeOf jr.Data Is Boolean Then
                    Assert.IsTrue(CBool(jr.Data), "Incorrect call result")

                    'wait for the execution to run again...
                    System.Threading.Thread.Sleep(5000)

                    'Retrieve the execution status and check nodes details
                    jr = gc.getWorkflowExecutionStatus(iVal.ToString)
                    ' Here the status result is cast without a Jerror check. A Jerror would make
                    ' DirectCast throw, and this stage's Catch would record it.
                    wfe = DirectCast(jr.Data, OBRIVIA.Controlers.UI.GipeController.GipeDebugHelper)

                    'check the execution master node
                    Dim dNode As Dictionary(Of String, Object) = wfe.Execution(0)
                    ' After the entity is supplied, the master status moves from 5 to 1 with
                    ' result 0. The sysUser node itself is expected to show status 3 and result 1.
                    Assert.AreEqual(1, CType(dNode.Item("StatusId"), Integer), "Incorrect execution status")
                    Assert.AreEqual(0, CType(dNode.Item("ResultId"), Integer), "Incorrect execution result")

                    'check the next executed node
                    Dim dNext As Dictionary(Of String, Object) = wfe.Nodes.Where(Function(n As Dictionary(Of String, Object)) n("NodeName").ToString.ToLower.Equals("sysUser".ToLower)).First
                    ' The node name is matched case-insensitively. First throws when no sysUser
                    ' node is listed, and the stage records that.
                    Assert.AreEqual(1, CType(dNext.Item("ResultId"), Integer), "Incorrect execution result")
                    Assert.AreEqual(3, CType(dNext.Item("StatusId"), Integer), "Incorrect execution status")

                Else
                    Throw New InvalidOperationException("Unexpected data result")
                End If

                'finally execute the last node.
                Dim lp(0) As KeyValuePairs
                ' The final node takes one parameter, number = "12". It is found by name in the
                ' status fetched after the entity step.
                lp(0) = New KeyValuePairs With {.Key = "number", .Value = "12"}
                Dim dEndNode As Dictionary(Of String, Object) = wfe.Nodes.Where(Function(n As Dictionary(Of String, Object)) n("NodeName").ToString.ToLower.Equals("testSampleWorkflow_ReturnNumber".ToLower)).First
                jr = gc.setWorkflowStepParams(iVal, CInt(dEndNode("Id")), lp)

                If TypeOf jr.Data Is Jerror Then Throw New InvalidOperationException(DirectCast(jr.Data, Jerror).message)

                If TypeOf jr.Data Is Boolean Then
                    Assert.IsTrue(CBool(jr.Data), "Incorrect call result")

                    'wait for the execution to run again...
                    System.Threading.Thread.Sleep(5000)

                    'Retrieve the execution status and check nodes details
                    jr = gc.getWorkflowExecutionStatus(iVal.ToString)
                    wfe = DirectCast(jr.Data, OBRIVIA.Controlers.UI.GipeController.GipeDebugHelper)
                    'check the execution master node
                    Dim dNode As Dictionary(Of String, Object) = wfe.Execution(0)
                    ' Once parameters are supplied, the master execution should show status 3 and
                    ' result 1, the same pair the finished sysUser node showed.
                    Assert.AreEqual(3, CType(dNode.Item("StatusId"), Integer), "Incorrect execution status")
                    Assert.AreEqual(1, CType(dNode.Item("ResultId"), Integer), "Incorrect execution result")
                Else
                    Throw New InvalidOperationException("Unexpected data result")
                End If
            Catch ex As Exception
                ErrorList.Add("TestGipeController.runWorkflow: " & ex.Message & vbCrLf)
            End Try


            If ErrorList.Count > 0 Then
                ' The base class flag decides whether messages are joined with spaces or with
                ' CRLF.
                If FormatedExceptions Then
                    Assert.Fail(String.Join(" ", TryCast(ErrorList.ToArray(GetType(String)), String())))
                Else
                    Assert.Fail(String.Join(vbCrLf, TryCast(ErrorList.ToArray(GetType(String)), String())))
                End If
            End If
        Catch ex As Exception
            ' This also catches the AssertFailedException thrown by Assert.Fail above, and reports
            ' it again through the base class formatter.
            Assert.Fail(AsertFormatException(ex, "Error in TestGipeController:"))
        Finally
        End Try
    End Sub

    Private Sub WaitForRunningExecution(ByVal execId As String)
        Try

        Catch ex As Exception
            Assert.Fail("Error in TestGipeController.WaitForRunningExecution:" & ex.Message)
        End Try
    End Sub

End Class
