-- Removes what gipecontrollertest.create.sql makes.
DROP TABLE IF EXISTS Workflows_Executions_Nodes
GO
DROP TABLE IF EXISTS Workflows_Executions
GO
DROP TABLE IF EXISTS Workflows_Steps
GO
DROP TABLE IF EXISTS Workflows
GO
