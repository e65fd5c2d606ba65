-- The tables of the workflows and their executions, and the sample workflow testSampleWorkflow:
-- version 1, active, whose step sysUser waits for an entity from the user and whose step
-- testSampleWorkflow_ReturnNumber returns its parameter number.
CREATE TABLE Workflows (WorkflowName VARCHAR(100) NOT NULL, Version INT NOT NULL, Descrip VARCHAR(200),
  Active BIT NOT NULL, PRIMARY KEY (WorkflowName, Version))
GO
CREATE TABLE Workflows_Steps (WorkflowName VARCHAR(100) NOT NULL, Version INT NOT NULL, StepOrder INT NOT NULL,
  NodeName VARCHAR(100) NOT NULL, ReturnParam VARCHAR(100), PRIMARY KEY (WorkflowName, Version, StepOrder))
GO
CREATE TABLE Workflows_Executions (ExecutionId INT AUTO_INCREMENT PRIMARY KEY, ParentExecutionId INT,
  MasterExecutionId INT, WorkflowName VARCHAR(100), Version INT, StatusId INT NOT NULL, ResultId INT NOT NULL)
GO
CREATE TABLE Workflows_Executions_Nodes (Id INT AUTO_INCREMENT PRIMARY KEY, ExecutionId INT NOT NULL,
  StepOrder INT NOT NULL, NodeName VARCHAR(100), ReturnParam VARCHAR(100), StatusId INT NOT NULL,
  ResultId INT NOT NULL, Result VARCHAR(500))
GO
INSERT INTO Workflows VALUES ('testSampleWorkflow', 1, 'Sample workflow', 1)
GO
INSERT INTO Workflows_Steps VALUES ('testSampleWorkflow', 1, 1, 'sysUser', NULL),
  ('testSampleWorkflow', 1, 2, 'testSampleWorkflow_ReturnNumber', 'number')
GO
