' Stand-in for the OBRIVIA framework's user token, process helper, utilities and caches, which are not
' part of this project: the members their callers use.
Imports OBRIVIA.Data
Imports OBRIVIA.Objects

Namespace Configuration.Tokens

    ' A user's token: the user's connections, and its AspNetUsers row read into the default vars.
    Public Class ConfToken
        Public ReadOnly Property UserSecurity As UserSecurity
        Public ReadOnly Property ObjectsConfiguration As ObjectsConfiguration

        Public Sub New(connections As UserConnectionCollection, login As String)
            UserSecurity = New UserSecurity(connections)
            ObjectsConfiguration = New ObjectsConfiguration(connections("ConfConnectionString"))
            UserSecurity.DefaultVars("currentUserLogin") = login
            Dim user As DataTable = New DataManager(connections("ConfConnectionString")).DataTable(
                "SELECT Reference, SubReference FROM AspNetUsers WHERE UserName = @login", DataManager.Params("@login", login))
            If user.Rows.Count > 0 Then
                UserSecurity.DefaultVars("currentReference") = user.Rows(0)("Reference")
                UserSecurity.DefaultVars("currentSubReference") = user.Rows(0)("SubReference")
            End If
        End Sub
    End Class

    Public Class UserSecurity
        Public ReadOnly Property ConnectionStrings As UserConnectionCollection
        Public ReadOnly Property DefaultVars As New Dictionary(Of String, Object)
        Public ReadOnly Property Profile As New Profile

        Public Sub New(connections As UserConnectionCollection)
            ConnectionStrings = connections
        End Sub

        ' The var as text; Nothing when it is not set.
        Public ReadOnly Property DefaultVar(name As String) As String
            Get
                Return If(DefaultVars.ContainsKey(name), Convert.ToString(DefaultVars(name)), Nothing)
            End Get
        End Property
    End Class

    Public Class Profile
        Public ReadOnly Property ActiveInterface As New UserInterface
    End Class

    ' Stand-in for the host's menu, which is not here: there are no nodes to rebuild.
    Public Class UserInterface
        Public Sub refreshNodes(userSecurity As UserSecurity)
        End Sub
    End Class

End Namespace

Namespace Processing

    Public Class ProcessManager

        ' What a process method reports to the host.
        Public Class ProcessHelper
            Public Property ConfToken As Configuration.Tokens.ConfToken
            Public Property Success As Boolean
            Public Property SuccessMessage As String
            Public Property WarningMessage As String
            Public Property LastException As Exception
            Public Property JSCode As String
            Public Property Data As Object
        End Class

    End Class

End Namespace

Namespace Utilities.General

    Public Class Util
        ' Nothing, DBNull, or text of white space alone.
        Public Shared Function IsBlank(value As Object) As Boolean
            Return value Is Nothing OrElse IsDBNull(value) OrElse String.IsNullOrWhiteSpace(value.ToString())
        End Function
    End Class

    Public Class KeyValuePairs
        Public Property Key As String
        Public Property Value As Object

        Public Sub New()
        End Sub

        Public Sub New(key As String, value As Object)
            Me.Key = key
            Me.Value = value
        End Sub
    End Class

    ' An error as a controller answers it.
    Public Class Jerror
        Public Property message As String

        Public Sub New(ex As Exception)
            message = ex.Message
        End Sub
    End Class

End Namespace

Namespace Caching

    Public Class MyCache
        Friend Shared ReadOnly Property Items As New Dictionary(Of String, Object)

        Public Shared Sub Clear()
            Items.Clear()
        End Sub
    End Class

End Namespace

Namespace Security

    ' Stand-in: there is no Windows account to impersonate on this machine.
    Public Class Impersonate
        Public Sub startImpersonation()
        End Sub

        Public Sub undoImpersonation()
        End Sub
    End Class

End Namespace
