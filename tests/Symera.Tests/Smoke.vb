Imports System.Web.Hosting
Public Class Hosted
    Inherits MarshalByRefObject
    Private Shared Host As Hosted

    Public Shared Function Forward() As Boolean
        If AppDomain.CurrentDomain.GetData(".appPath") IsNot Nothing Then Return False
        If Host Is Nothing Then Host = ApplicationHost.CreateApplicationHost(GetType(Hosted), "/", IO.Path.GetDirectoryName(TestContext.CurrentContext.TestDirectory))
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

    Public Shared Sub Request(ByVal Query As String, Optional ByVal User As String = "")
        HttpContext.Current = New HttpContext(New SimpleWorkerRequest("Default.aspx", Query, New IO.StringWriter()))
        HttpContext.Current.User = New Security.Principal.GenericPrincipal(New Security.Principal.GenericIdentity(User), New String() {})
    End Sub
End Class

Public Class Smoke
    <Test> Public Sub Main()
        If Hosted.Forward() Then Return
        Hosted.Request("CatId=1")
        Dim dp As New Symera.DataProvider
        Console.WriteLine(dp.LoadSettings().PreLink)
        Console.WriteLine(dp.LoginUser("admin", "admin"))
        dp.AddCategory("Web", 0)
        Console.WriteLine(dp.GetQuickNavFromCat(1))
        Console.WriteLine(New Symera.SettingsProvider().LinkDirectoryName)
        Console.WriteLine(HttpContext.Current.Server.MapPath("EmailTemplates\LinkAccepted.txt"))
        Assert.AreEqual(1, 2)
    End Sub
End Class
