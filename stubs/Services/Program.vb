' Stand-in (not part of the product): answers the site's outside HTTP calls for local runs and tests.
' The site reaches it as an HTTP proxy (src/Web.config <defaultProxy>) on 127.0.0.1:8091; it answers by the host
' of the absolute-form request line:
'   sign-service.example  the maker's sign service (SignSoft): always refuses (200, a refusal text)
'   i3.example            the IP-location service (EditUser, ip.asp?ip=): place of an address from a small table
'   any other host        the shop's order API (UserApi OrderReCharge, URL in zdfh.z_papi): lxid=1 queries an order,
'                         lxid=2 ships it (only when it waits to be shipped)
' Orders live in a text file (argument 2, default .run/orders.txt), one a line, tab-separated:
'   oid, num_iid, outer_iid, num, price, status      (status WAIT_SELLER_SEND_GOODS = waiting to be shipped)
' Tests add orders by writing that file or with GET http://127.0.0.1:8091/orders/add?oid=..&num_iid=..&outer_iid=..&num=..&price=..[&status=..]
' and read one back with GET http://127.0.0.1:8091/orders/get?oid=..
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Program
    Private OrderFile As String
    Private ReadOnly FileLock As New Object

    Sub Main(args As String())
        Dim port = If(args.Length > 0, CInt(args(0)), 8091)
        OrderFile = If(args.Length > 1, args(1), Path.Combine(".run", "orders.txt"))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("services stand-in on 127.0.0.1:" & port & ", orders in " & Path.GetFullPath(OrderFile))
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Try
            Using client
                Dim s = client.GetStream()
                Dim head = ReadHead(s)
                If head Is Nothing Then Return
                Dim lines = head.Split({vbCrLf}, StringSplitOptions.None)
                Dim parts = lines(0).Split(" "c)
                Dim method = parts(0), target = parts(1)
                Dim length = 0
                For Each l In lines.Skip(1)
                    If l.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase) Then length = CInt(l.Substring(15).Trim())
                    If l.StartsWith("Expect:", StringComparison.OrdinalIgnoreCase) AndAlso l.Contains("100") Then
                        Dim c = Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                        s.Write(c, 0, c.Length)
                    End If
                Next
                Dim body(length - 1) As Byte
                Dim got = 0
                While got < length
                    Dim n = s.Read(body, got, length - got)
                    If n <= 0 Then Exit While
                    got += n
                End While
                Dim host = "", pathAndQuery = target
                If target.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then
                    Dim u As New Uri(target)
                    host = u.Host.ToLowerInvariant()
                    pathAndQuery = u.PathAndQuery
                End If
                Dim form = Parse(Encoding.UTF8.GetString(body, 0, got))
                Dim query = Parse(If(pathAndQuery.Contains("?"), pathAndQuery.Substring(pathAndQuery.IndexOf("?"c) + 1), ""))
                Dim answer As String
                If host = "" Then
                    answer = Admin(pathAndQuery.Split("?"c)(0), query)
                ElseIf host = "sign-service.example" Then
                    answer = "Error,签名服务只为已授权的许可用户提供,本次请求被拒绝."
                ElseIf host = "i3.example" Then
                    answer = Place(If(query.ContainsKey("ip"), query("ip"), ""))
                Else
                    answer = Shop(form)
                End If
                Console.WriteLine(method & " " & target & " -> " & answer)
                Dim bytes = Encoding.UTF8.GetBytes(answer)
                Dim hdr = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/plain; charset=utf-8" & vbCrLf &
                    "Content-Length: " & bytes.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                s.Write(hdr, 0, hdr.Length)
                s.Write(bytes, 0, bytes.Length)
            End Using
        Catch ex As Exception
            Console.WriteLine("error: " & ex.Message)
        End Try
    End Sub

    Private Function ReadHead(s As Stream) As String
        Dim sb As New StringBuilder
        Do
            Dim b = s.ReadByte()
            If b < 0 Then Return Nothing
            sb.Append(ChrW(b))
            If sb.Length >= 4 AndAlso sb.ToString(sb.Length - 4, 4) = vbCrLf & vbCrLf Then Return sb.ToString(0, sb.Length - 4)
        Loop
    End Function

    Private Function Parse(text As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each pair In text.Split("&"c)
            If pair = "" Then Continue For
            Dim i = pair.IndexOf("="c)
            If i < 0 Then d(WebUtility.UrlDecode(pair)) = "" Else d(WebUtility.UrlDecode(pair.Substring(0, i))) = WebUtility.UrlDecode(pair.Substring(i + 1))
        Next
        Return d
    End Function

    ' the IP-location table
    Private Function Place(ip As String) As String
        Dim a As IPAddress = Nothing
        If Not IPAddress.TryParse(ip, a) OrElse a.AddressFamily <> AddressFamily.InterNetwork Then Return "未知地址"
        Dim b = a.GetAddressBytes()
        If b(0) = 127 Then Return "本机地址"
        If b(0) = 10 OrElse (b(0) = 172 AndAlso b(1) >= 16 AndAlso b(1) <= 31) OrElse (b(0) = 192 AndAlso b(1) = 168) Then Return "局域网"
        Return "未知地址"
    End Function

    ' the shop's order API
    Private Function Shop(form As Dictionary(Of String, String)) As String
        Dim oid = If(form.ContainsKey("tiid"), form("tiid"), "")
        Dim lxid = If(form.ContainsKey("lxid"), form("lxid"), "")
        SyncLock FileLock
            Dim orders = Load()
            Dim o = orders.FirstOrDefault(Function(x) x(0) = oid)
            If lxid = "1" Then
                If o Is Nothing Then Return "<error_response><sub_msg>no such order</sub_msg></error_response>"
                Return "<trade><oid>" & o(0) & "</oid><num_iid>" & o(1) & "</num_iid><outer_iid>" & o(2) & "</outer_iid><num>" & o(3) &
                    "</num><price>" & o(4) & "</price><status>" & o(5) & "</status></trade>"
            ElseIf lxid = "2" Then
                If o Is Nothing Then Return "<error_response><is_success>false</is_success><sub_msg>no such order</sub_msg></error_response>"
                If o(5) <> "WAIT_SELLER_SEND_GOODS" Then Return "<error_response><is_success>false</is_success><sub_msg>order not waiting to be shipped</sub_msg></error_response>"
                o(5) = "WAIT_BUYER_CONFIRM_GOODS"
                Save(orders)
                Return "<shipping><is_success>true</is_success></shipping>"
            End If
        End SyncLock
        Return "<error_response><sub_msg>unknown lxid</sub_msg></error_response>"
    End Function

    ' the stand-in's own admin paths (origin-form requests to it)
    Private Function Admin(p As String, q As Dictionary(Of String, String)) As String
        Dim f = Function(k As String) If(q.ContainsKey(k), q(k).Replace(vbTab, " "), "")
        SyncLock FileLock
            Dim orders = Load()
            If p = "/orders/add" Then
                orders.RemoveAll(Function(x) x(0) = f("oid"))
                orders.Add({f("oid"), f("num_iid"), f("outer_iid"), f("num"), f("price"), If(f("status") = "", "WAIT_SELLER_SEND_GOODS", f("status"))})
                Save(orders)
                Return "ok"
            ElseIf p = "/orders/get" Then
                Dim o = orders.FirstOrDefault(Function(x) x(0) = f("oid"))
                Return If(o Is Nothing, "", String.Join(vbTab, o))
            End If
        End SyncLock
        Return "unknown"
    End Function

    Private Function Load() As List(Of String())
        If Not File.Exists(OrderFile) Then Return New List(Of String())
        Return File.ReadAllLines(OrderFile, Encoding.UTF8).Where(Function(l) l.Trim() <> "").Select(Function(l) l.Split(vbTab(0))).Where(Function(x) x.Length >= 6).ToList()
    End Function

    Private Sub Save(orders As List(Of String()))
        Dim dir = Path.GetDirectoryName(Path.GetFullPath(OrderFile))
        Directory.CreateDirectory(dir)
        File.WriteAllLines(OrderFile, orders.Select(Function(x) String.Join(vbTab, x)), New UTF8Encoding(False))
    End Sub
End Module
