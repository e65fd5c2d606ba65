' Stand-in for the OBRIVIA framework's web session and for its host's application, which are not
' part of this project: the members their callers use.
Imports System.Configuration
Imports System.Security.Principal
Imports System.Web
Imports OBRIVIA.Configuration.Tokens

Public Class Config
    Public Shared ReadOnly Property AppSettings As KeyValueConfigurationCollection
        Get
            Return ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None).AppSettings.Settings
        End Get
    End Property
End Class

Namespace Web

    ' Each user's session values, by login; Clear ends every session.
    Public Class MySession
        Private Shared ReadOnly Sessions As New Dictionary(Of String, Dictionary(Of String, Object))

        Public Shared ReadOnly Property HasSession As Boolean
            Get
                Return HttpContext.Current IsNot Nothing
            End Get
        End Property

        Public Shared Function UserSession(login As String) As Dictionary(Of String, Object)
            SyncLock Sessions
                If Not Sessions.ContainsKey(login) Then Sessions(login) = New Dictionary(Of String, Object)
                Return Sessions(login)
            End SyncLock
        End Function

        Friend Shared Function Current() As Dictionary(Of String, Object)
            Return UserSession(HttpContext.Current.User.Identity.Name)
        End Function

        Public Shared Function Contains(key As String) As Boolean
            Return Current().ContainsKey(key)
        End Function

        Public Shared Sub Clear()
            SyncLock Sessions
                Sessions.Clear()
            End SyncLock
        End Sub
    End Class

    Public Class GlobalVars
        Public Shared ReadOnly Property GlobalData As New Dictionary(Of String, Object)

        ' The current user's token, kept in the session.
        Public Shared ReadOnly Property ConfToken As ConfToken
            Get
                Dim value As Object = Nothing
                Return If(MySession.Current().TryGetValue("ConfToken", value), DirectCast(value, ConfToken), Nothing)
            End Get
        End Property

        Public Shared Sub SetConfToken(token As ConfToken)
            MySession.Current()("ConfToken") = token
        End Sub
    End Class

    Public Class HttpContextManager
        Public Shared Sub SetCurrentContext(context As HttpContext, user As String)
            context.User = New GenericPrincipal(New GenericIdentity(user), {})
            HttpContext.Current = context
        End Sub
    End Class

    ' Stand-in for the host's application (its Global.asax class), which is not here. It holds no
    ' licence and validates none, so it reports the evaluation type.
    Public Class HostApplication
        Inherits HttpApplication

        Public Function LGetValue(name As String) As String
            Return If(name = "type", "Evaluation", Nothing)
        End Function
    End Class

End Namespace

Namespace Mocks

    Public Class MockHelper
        ' A request to this machine, on the host's application. The application's paths are this
        ' program's, so that the settings are read from its own configuration file.
        Public Shared Function GetMockedHttpContext() As HttpContext
            AppDomain.CurrentDomain.SetData(".appVPath", "/")
            AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
            Return New HttpContext(New HttpRequest("", "http://localhost/", ""), New HttpResponse(IO.TextWriter.Null)) With {
                .ApplicationInstance = New Web.HostApplication}
        End Function
    End Class

End Namespace
