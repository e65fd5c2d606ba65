' Base class for tests that ensures a mocked HTTP context and a session configuration token exist,
' and flattens exception chains into one message for assertions. SetConfToken replaces the token
' and chooses HTML or plain line breaks for later formatting.
Imports System.Web
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Data
Imports OBRIVIA.Mocks
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Web
Imports Microsoft.VisualStudio.TestTools.UnitTesting

<TestClass()> Public Class UnitTest
  Friend _conftoken As ConfToken = New ConfToken(New UserConnectionCollection("ConfConnectionString", "DataConnectionString"), My.Settings.UserName)
  Public FormatedExceptions As Boolean = False
  Sub New()
    If System.Web.HttpContext.Current Is Nothing Then
      HttpContextManager.SetCurrentContext(MockHelper.GetMockedHttpContext, My.Settings.UserName)
    End If
    ' If the session already holds "ConfToken", _conftoken keeps the token built by its field
    ' initializer rather than the one in the session.
    If Not MySession.Contains("ConfToken") Then
      Me._conftoken = New ConfToken(New UserConnectionCollection("ConfConnectionString", "DataConnectionString"), My.Settings.UserName)
      GlobalVars.SetConfToken(Me._conftoken)
    End If
  End Sub
  Public Sub SetConfToken(ByVal lConfToken As ConfToken, Optional ByVal HTMLFormat As Boolean = False)
    Me._conftoken = lConfToken
    FormatedExceptions = HTMLFormat
  End Sub

  Public Function AsertFormatException(ByVal ex As Exception, Optional ByVal text As String = "") As String
    Return ReadInnerExceptions(ex, text)
  End Function
  Private Function ReadInnerExceptions(ByVal ex As Exception, Optional ByVal text As String = "") As String
    Dim lText = ex.Message
    If Not Util.IsBlank(text) Then
      lText = text & " " & lText
    End If
    If Not ex.InnerException Is Nothing Then
      ' Inner messages join recursively after a dashed separator, and the prefix applies only to
      ' the outermost one: prefix "X", outer "A" and inner "B" give "X A", newline, dashes,
      ' newline, "B".
      lText &= (IIf(FormatedExceptions, "<br/>", ControlChars.NewLine)).ToString & "---------" & (IIf(FormatedExceptions, "<br/>", ControlChars.NewLine)).ToString & ReadInnerExceptions(ex.InnerException)
    End If
    Return lText
  End Function
End Class
