Imports System.Data.SqlClient
Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>A browser of the started site (cookies, forms posted back) and the database behind it.</summary>
Public Class Site
    Public Const Root As String = "http://127.0.0.1:8080/"
    Public Const ConnString As String = "Data Source=127.0.0.1,1433;Initial Catalog=torvelin;User ID=sa;Password=torvelin;Encrypt=false;Pooling=false"
    Public Cookies As New CookieContainer
    ''' <summary>The address of the last answer, after redirects.</summary>
    Public Url As String = ""
    ''' <summary>The text of the last answer.</summary>
    Public Html As String = ""

    Public Function [Get](ByVal path As String) As String
        Return Send(path, Nothing)
    End Function

    Private Function Send(ByVal path As String, ByVal body As String) As String
        Dim req As HttpWebRequest = CType(WebRequest.Create(New Uri(New Uri(If(Url = "", Root, Url)), path)), HttpWebRequest)
        req.CookieContainer = Cookies
        req.Proxy = Nothing
        req.Timeout = 120000
        If body IsNot Nothing Then
            req.Method = "POST"
            req.ContentType = "application/x-www-form-urlencoded"
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
            req.ContentLength = bytes.Length
            Using s = req.GetRequestStream() : s.Write(bytes, 0, bytes.Length) : End Using
        End If
        Dim resp As HttpWebResponse
        Try
            resp = CType(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            resp = CType(ex.Response, HttpWebResponse)
        End Try
        Using r As New IO.StreamReader(resp.GetResponseStream(), Encoding.UTF8)
            Html = r.ReadToEnd()
        End Using
        Url = resp.ResponseUri.ToString()
        If resp.StatusCode >= HttpStatusCode.InternalServerError Then Throw New Exception("server error at " & Url & ": " & Html)
        Return Html
    End Function

    ''' <summary>The form's fields as a browser posts them: inputs, checked boxes, selected options, text areas.</summary>
    Public Shared Function FormFields(ByVal html As String) As Dictionary(Of String, String)
        Dim f As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(html, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            Dim tag As String = m.Value
            Dim name As String = Attr(tag, "name"), type As String = Attr(tag, "type").ToLower()
            If name = "" OrElse type = "submit" OrElse type = "button" OrElse type = "image" Then Continue For
            If (type = "checkbox" OrElse type = "radio") AndAlso Not Regex.IsMatch(tag, "\schecked", RegexOptions.IgnoreCase) Then Continue For
            f(name) = If(type = "checkbox" AndAlso Attr(tag, "value") = "", "on", Attr(tag, "value"))
        Next
        For Each m As Match In Regex.Matches(html, "<select\b[^>]*>(.*?)</select>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim name As String = Attr(m.Value, "name")
            Dim opts = Regex.Matches(m.Groups(1).Value, "<option\b[^>]*>", RegexOptions.IgnoreCase)
            If name = "" OrElse opts.Count = 0 Then Continue For
            f(name) = Attr(opts(0).Value, "value")
            For Each o As Match In opts
                If Regex.IsMatch(o.Value, "\sselected", RegexOptions.IgnoreCase) Then f(name) = Attr(o.Value, "value")
            Next
        Next
        For Each m As Match In Regex.Matches(html, "<textarea\b([^>]*)>(.*?)</textarea>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim name As String = Attr(m.Value, "name")
            If name <> "" Then f(name) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        Return f
    End Function

    Private Shared Function Attr(ByVal tag As String, ByVal name As String) As String
        Dim m As Match = Regex.Match(tag, "\s" & name & "=""([^""]*)""", RegexOptions.IgnoreCase)
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), "")
    End Function

    ''' <summary>Posts the last page's form back with the given fields (name, value, ...) changed; a button's name and text is a field too.</summary>
    Public Function Post(ByVal ParamArray nameValues() As String) As String
        Dim f As Dictionary(Of String, String) = FormFields(Html)
        For i As Integer = 0 To nameValues.Length - 2 Step 2
            If nameValues(i + 1) Is Nothing Then f.Remove(nameValues(i)) Else f(nameValues(i)) = nameValues(i + 1)
        Next
        Dim action As Match = Regex.Match(Html, "<form\b[^>]*\saction=""([^""]*)""", RegexOptions.IgnoreCase)
        Dim body As String = String.Join("&", f.Select(Function(p) Uri.EscapeDataString(p.Key) & "=" & Uri.EscapeDataString(p.Value)))
        Return Send(WebUtility.HtmlDecode(action.Groups(1).Value), body)
    End Function

    ''' <summary>A LinkButton or AutoPostBack control: __doPostBack(target).</summary>
    Public Function PostBackTo(ByVal target As String, ByVal ParamArray nameValues() As String) As String
        Return Post(New String() {"__EVENTTARGET", target, "__EVENTARGUMENT", ""}.Concat(nameValues).ToArray())
    End Function

    ''' <summary>Logs in through Login.aspx; the answer is the console the login opens.</summary>
    Public Function Login(ByVal account As String, ByVal password As String) As String
        Url = ""
        [Get]("Login.aspx")
        Return Post("TextBoxzh", account, "TextBoxmm", password, "Buttondl", "登录")
    End Function

    ''' <summary>A browser logged in as the seeded admin.</summary>
    Public Shared Function AdminSite() As Site
        Dim b As New Site
        b.Login("admin", "admin888")
        Return b
    End Function

    ''' <summary>A browser logged in as a fresh author (g_lx 2, password "pw"); its name in <paramref name="name"/>.</summary>
    Public Shared Function AuthorSite(ByRef name As String) As Site
        name = NewAccount(2, "pw")
        Dim b As New Site
        b.Login(name, "pw")
        Return b
    End Function

    ''' <summary>A browser logged in as a fresh agent (g_lx 0, password "pw") granted the software <paramref name="ssrj"/>; its name in <paramref name="name"/>.</summary>
    Public Shared Function AgentSite(ByRef name As String, Optional ByVal ssrj As String = "CODE1, CODE2", Optional ByVal yue As Decimal = 100, Optional ByVal tjzd As Boolean = True) As Site
        name = NewAccount(0, "pw", ssrj:=ssrj, yue:=yue, tjzd:=tjzd)
        Dim b As New Site
        b.Login(name, "pw")
        Assert.Contains("admin/Index1.aspx", b.Url)
        Return b
    End Function

    ''' <summary><paramref name="count"/> browsers logged in as <paramref name="account"/> (password "pw"), each on the page <paramref name="path"/>.</summary>
    Public Shared Function Browsers(ByVal count As Integer, ByVal account As String, ByVal path As String) As Site()
        Dim list As New List(Of Site)
        For i As Integer = 1 To count
            Dim b As New Site
            b.Login(account, "pw")
            b.Get(path)
            list.Add(b)
        Next
        Return list.ToArray()
    End Function

    ''' <summary>The alerts the last answer shows.</summary>
    Public Function Alerts() As String
        Return String.Join("|", Regex.Matches(Html, "alert\('((?:[^'\\]|\\.)*)'\)").Cast(Of Match)().Select(Function(m) Regex.Unescape(m.Groups(1).Value)))
    End Function

    ''' <summary>The text of the element with the given id (a Label's span) on the last page.</summary>
    Public Function Label(ByVal id As String) As String
        Return Regex.Match(Html, "id=""" & id & """>([^<]*)<").Groups(1).Value
    End Function

    ''' <summary>The post name of the chkId box in the last page's list row whose hidId holds <paramref name="rowId"/>.</summary>
    Public Function RowBox(ByVal rowId As String) As String
        Dim m As Match = Regex.Match(Html, "name=""(rptList\$\w+\$)hidId""[^>]*value=""" & rowId & """")
        Assert.True(m.Success, "row " & rowId & " not listed")
        Return m.Groups(1).Value & "chkId"
    End Function

    '---------------- the database behind the site
    Public Shared Function Sql(ByVal text As String, ByVal ParamArray nameValues() As Object) As DataTable
        Using cn As New SqlConnection(ConnString)
            Dim cmd As New SqlCommand(text, cn)
            For i As Integer = 0 To nameValues.Length - 2 Step 2
                cmd.Parameters.AddWithValue(CStr(nameValues(i)), nameValues(i + 1))
            Next
            Dim dt As New DataTable
            Call New SqlDataAdapter(cmd).Fill(dt)
            Return dt
        End Using
    End Function

    Public Shared Function Value(ByVal text As String, ByVal ParamArray nameValues() As Object) As Object
        Dim dt As DataTable = Sql(text, nameValues)
        Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0)(0))
    End Function

    ''' <summary>The database sessions open now (the SQL Server stand-in keeps one PostgreSQL session for each).</summary>
    Public Shared Function Sessions() As Integer
        Return CInt(Value("select count(*) from pg_stat_activity where datname='torvelin'"))
    End Function

    Public Shared Function MD5(ByVal s As String) As String
        Using md = System.Security.Cryptography.MD5.Create()
            Return String.Concat(md.ComputeHash(Encoding.UTF8.GetBytes(s)).Select(Function(b) b.ToString("x2")))
        End Using
    End Function

    ''' <summary>Puts a staff account in glb (g_lx 0 agent, 1 admin, 2 author) with a fresh name; answers the name.</summary>
    Public Shared Function NewAccount(ByVal lx As Integer, ByVal password As String, Optional ByVal ssrj As String = "", Optional ByVal yue As Decimal = 0, Optional ByVal sjdl As String = "", Optional ByVal tjzd As Boolean = True) As String
        Dim name As String = "t" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Sql("insert into [glb](g_zh,g_mm,g_dj,g_yue,g_yxf,g_bz,g_zt,g_lx,g_ssrj,g_tjzd,g_sjdl) values (@n,@m,10,@y,0,'',0,@lx,@s,@t,@d)",
            "@n", name, "@m", MD5(password), "@y", yue, "@lx", lx, "@s", ssrj, "@t", tjzd, "@d", sjdl)
        Return name
    End Function

    ''' <summary>The g_id of the staff account <paramref name="account"/>.</summary>
    Public Shared Function AccountId(ByVal account As String) As String
        Return CStr(Value("select g_id from [glb] where g_zh=@n", "@n", account))
    End Function

    ''' <summary>One column of the staff account's glb row.</summary>
    Public Shared Function AccountField(ByVal account As String, ByVal column As String) As Object
        Return Value("select " & column & " from [glb] where g_zh=@n", "@n", account)
    End Function

    ''' <summary>Puts a software in rjb with a fresh code, owned by <paramref name="owner"/>, named "soft" and the code unless <paramref name="name"/> is given; answers the code.</summary>
    Public Shared Function NewSoft(Optional ByVal owner As String = "", Optional ByVal name As String = Nothing) As String
        Dim code As String = NewCode()
        Sql("insert into [rjb](r_mc,r_sbm,r_sszz) values (@m,@c,@o)", "@m", If(name, "soft" & code), "@c", code, "@o", owner)
        Return code
    End Function

    ''' <summary>A fresh short name for a software code, card type or member.</summary>
    Public Shared Function NewCode(Optional ByVal length As Integer = 8) As String
        Return "c" & Guid.NewGuid().ToString("N").Substring(0, length - 1)
    End Function
End Class
