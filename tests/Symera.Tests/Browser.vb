Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' Uses the site over HTTP as a browser does: keeps its cookies, follows redirects, and posts a
''' page's form back with the fields that a browser would send.
''' </summary>
Public Class Browser
    Public Const Site As String = "http://127.0.0.1:8080/"
    Public Html As String
    Public Url As String
    Private ReadOnly Cookies As New CookieContainer

    Public Function Open(ByVal Path As String) As String
        Return Send(Site & Path, Nothing)
    End Function

    ''' <summary>Signs in through Login.aspx.</summary>
    Public Function SignIn(ByVal User As String, ByVal Password As String) As String
        Open("Login.aspx")
        Return Post("txtUsername", User, "txtPassword", Password, "LoginButton", "Log in")
    End Function

    ''' <summary>
    ''' Posts the form back: the enabled fields as the page shows them (checked boxes only, the
    ''' selected options), changed by the name and value pairs given. A name is a control's id; a
    ''' value of Nothing leaves the field out. Clicking a button is its pair; a link or an
    ''' automatic postback is the pair "__EVENTTARGET" and the control's id.
    ''' </summary>
    Public Function Post(ByVal ParamArray Pairs As String()) As String
        Dim Fields As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input\b[^>]*>")
            Dim a As Dictionary(Of String, String) = Attributes(m.Value)
            Dim Kind As String = If(a.ContainsKey("type"), a("type"), "text")
            If Not a.ContainsKey("name") OrElse a.ContainsKey("disabled") OrElse Kind = "submit" OrElse Kind = "file" Then Continue For
            If Kind = "checkbox" AndAlso Not a.ContainsKey("checked") Then Continue For
            Fields(a("name")) = If(a.ContainsKey("value"), a("value"), If(Kind = "checkbox", "on", ""))
        Next
        For Each m As Match In Regex.Matches(Html, "<select\b([^>]*)>(.*?)</select>", RegexOptions.Singleline)
            Dim a As Dictionary(Of String, String) = Attributes("<select" & m.Groups(1).Value)
            If a.ContainsKey("disabled") Then Continue For
            Dim Options As MatchCollection = Regex.Matches(m.Groups(2).Value, "<option\b[^>]*>")
            Dim Chosen As Match = Options.Cast(Of Match)().FirstOrDefault(Function(o) o.Value.Contains("selected"))
            If Chosen Is Nothing AndAlso Options.Count > 0 AndAlso Not a.ContainsKey("size") Then Chosen = Options(0)
            If Chosen IsNot Nothing Then Fields(a("name")) = Attributes(Chosen.Value)("value")
        Next
        For Each m As Match In Regex.Matches(Html, "<textarea\b([^>]*)>(.*?)</textarea>", RegexOptions.Singleline)
            Fields(Attributes("<textarea" & m.Groups(1).Value)("name")) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        For i As Integer = 0 To Pairs.Length - 1 Step 2
            Dim Value As String = If(Pairs(i) = "__EVENTTARGET", FullName(Pairs(i + 1)), Pairs(i + 1))
            If Value Is Nothing Then Fields.Remove(FullName(Pairs(i))) Else Fields(FullName(Pairs(i))) = Value
        Next
        Dim Action As String = WebUtility.HtmlDecode(Regex.Match(Html, "<form\b[^>]*action=""([^""]*)""").Groups(1).Value)
        Return Send(New Uri(New Uri(Url), Action).ToString(), String.Join("&", Fields.Select(Function(f) Uri.EscapeDataString(f.Key) & "=" & Uri.EscapeDataString(f.Value))))
    End Function

    ''' <summary>The full name of the control whose id is given, such as ctl02$AddButton.</summary>
    Public Function FullName(ByVal Id As String) As String
        Dim m As Match = Regex.Match(WebUtility.HtmlDecode(Html), "(?<=name=""|__doPostBack\(\\?')([\w$]*\$)?" & Regex.Escape(Id) & "(?=[""\\'])")
        Return If(m.Success, m.Value, Id)
    End Function

    ''' <summary>The value of the field, or the text of the element, with the given id.</summary>
    Public Function Field(ByVal Id As String) As String
        Dim m As Match = Regex.Match(Html, "<(input|textarea|span)\b[^>]*id=""(\w*_)?" & Id & """[^>]*>([^<]*)")
        Dim a As Dictionary(Of String, String) = Attributes(m.Value)
        Return WebUtility.HtmlDecode(If(m.Groups(1).Value = "input", If(a.ContainsKey("value"), a("value"), ""), m.Groups(3).Value))
    End Function

    ''' <summary>True when the field with the given id is rendered disabled.</summary>
    Public Function IsDisabled(ByVal Id As String) As Boolean
        Return Regex.IsMatch(Html, "<\w+\b[^>]*id=""(\w*_)?" & Id & """[^>]*disabled|disabled=""disabled""[^>]*id=""(\w*_)?" & Id & """")
    End Function

    Private Shared Function Attributes(ByVal Tag As String) As Dictionary(Of String, String)
        Return Regex.Matches(Tag, "(\w+)(?:=""([^""]*)"")?").Cast(Of Match)().Skip(1).GroupBy(Function(m) m.Groups(1).Value.ToLowerInvariant()) _
            .ToDictionary(Function(g) g.Key, Function(g) WebUtility.HtmlDecode(g.First().Groups(2).Value))
    End Function

    Private Function Send(ByVal Address As String, ByVal Form As String) As String
        Dim Request As HttpWebRequest = WebRequest.Create(Address)
        Request.CookieContainer = Cookies
        If Form IsNot Nothing Then
            Request.Method = "POST"
            Request.ContentType = "application/x-www-form-urlencoded"
            Dim Body As Byte() = Text.Encoding.UTF8.GetBytes(Form)
            Request.GetRequestStream().Write(Body, 0, Body.Length)
        End If
        Dim Response As HttpWebResponse
        Try
            Response = Request.GetResponse()
        Catch e As WebException When e.Response IsNot Nothing
            Response = e.Response
        End Try
        Using Reader As New IO.StreamReader(Response.GetResponseStream())
            Html = Reader.ReadToEnd()
        End Using
        Url = Response.ResponseUri.ToString()
        Assert.AreEqual(HttpStatusCode.OK, Response.StatusCode, Html)
        Return Html
    End Function
End Class
