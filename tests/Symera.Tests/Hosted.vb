Imports System.Web.Hosting

''' <summary>
''' Runs each test inside an ASP.NET application (root site/, assemblies in site/bin), where
''' HttpContext, Cache, Server and web.config work as they do in the site. A test starts with
''' "If Hosted.Forward() Then Return": in the runner's domain it hands the test to the
''' application's domain and returns; there it goes on.
''' </summary>
Public Class Hosted
    Inherits MarshalByRefObject
    Private Shared Host As Hosted

    Public Shared Function Forward() As Boolean
        If AppDomain.CurrentDomain.GetData(".appPath") IsNot Nothing Then Return False
        If Host Is Nothing Then
            Host = ApplicationHost.CreateApplicationHost(GetType(Hosted), "/", IO.Path.GetDirectoryName(TestContext.CurrentContext.TestDirectory))
        End If
        Host.Invoke(TestContext.CurrentContext.Test.ClassName, TestContext.CurrentContext.Test.MethodName)
        Return True
    End Function

    Public Sub Invoke(ByVal TypeName As String, ByVal MethodName As String)
        Dim t As Type = GetType(Hosted).Assembly.GetType(TypeName)
        Try
            t.GetMethod(MethodName).Invoke(Activator.CreateInstance(t), Nothing)
        Catch e As Reflection.TargetInvocationException
            Throw e.InnerException
        End Try
    End Sub

    ''' <summary>A short name that no other test uses.</summary>
    Public Shared Function Unique() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>
    ''' Makes HttpContext.Current a request for Default.aspx with the query, by the named user
    ''' (anonymous when empty).
    ''' </summary>
    Public Shared Sub Request(ByVal Query As String, Optional ByVal User As String = "")
        HttpContext.Current = New HttpContext(New SimpleWorkerRequest("Default.aspx", Query, New IO.StringWriter()))
        HttpContext.Current.User = New Security.Principal.GenericPrincipal(New Security.Principal.GenericIdentity(User), New String() {})
    End Sub
End Class
