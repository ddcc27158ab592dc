' Stand-in for SQL Server for local runs and tests (not part of the product).
' A TDS server on 127.0.0.1 that System.Data.SqlClient (Encrypt=false) connects to; every statement
' is translated from T-SQL and handed to a PostgreSQL database through Npgsql.
'
' Usage:
'   SqlServer [--port 1433] [--pg "Host=127.0.0.1;Port=5433;Username=postgres;Database=torvelin"]
'   SqlServer --init script.sql [--pg ...]   runs a T-SQL script (batches separated by GO lines) and exits
' Environment: TDS_PORT, TORVELIN_PG stand for --port and --pg.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Npgsql

Public Module Program

    Public PgConnString As String = "Host=127.0.0.1;Port=5433;Username=postgres;Database=torvelin"

    Public Function Main(args As String()) As Integer
        Dim port = 1433
        Dim initFile As String = Nothing
        Dim envPort = Environment.GetEnvironmentVariable("TDS_PORT")
        If Not String.IsNullOrEmpty(envPort) Then port = Integer.Parse(envPort)
        Dim envPg = Environment.GetEnvironmentVariable("TORVELIN_PG")
        If Not String.IsNullOrEmpty(envPg) Then PgConnString = envPg
        Dim i = 0
        While i < args.Length
            Select Case args(i)
                Case "--port" : i += 1 : port = Integer.Parse(args(i))
                Case "--pg" : i += 1 : PgConnString = args(i)
                Case "--init" : i += 1 : initFile = args(i)
                Case Else
                    Console.Error.WriteLine("unknown argument " & args(i)) : Return 2
            End Select
            i += 1
        End While
        ' Pooling off: every TDS connection owns one PostgreSQL session, closed with it.
        Dim csb As New NpgsqlConnectionStringBuilder(PgConnString) With {.Pooling = False, .IncludeErrorDetail = True}
        PgConnString = csb.ConnectionString

        Try
            Using c As New NpgsqlConnection(PgConnString)
                c.Open()
                Using cmd As New NpgsqlCommand(Translator.Prelude, c)
                    cmd.ExecuteNonQuery()
                End Using
                TdsSession.LoadColumnTypes(c)
            End Using
        Catch ex As Exception
            Console.Error.WriteLine("cannot prepare PostgreSQL: " & ex.Message)
            Return 1
        End Try

        If initFile IsNot Nothing Then Return RunScript(initFile)

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port)
        While True
            Dim client = listener.AcceptTcpClient()
            Dim th As New Thread(Sub() RunSession(client)) With {.IsBackground = True}
            th.Start()
        End While
        Return 0
    End Function

    Private Sub RunSession(client As TcpClient)
        Try
            Using s As New TdsSession(client)
                s.Run()
            End Using
        Catch ex As Exception
            Console.Error.WriteLine("session ended: " & ex.Message)
        Finally
            client.Close()
        End Try
    End Sub

    ''' <summary>Runs a T-SQL script: batches separated by lines holding only GO. Stops at the first error.</summary>
    Private Function RunScript(path As String) As Integer
        Dim text = IO.File.ReadAllText(path)
        Dim batches As New List(Of String)
        Dim cur As New Text.StringBuilder()
        For Each line In text.Replace(vbCr, "").Split(ControlChars.Lf)
            If line.Trim().Equals("GO", StringComparison.OrdinalIgnoreCase) Then
                batches.Add(cur.ToString()) : cur.Clear()
            Else
                cur.AppendLine(line)
            End If
        Next
        batches.Add(cur.ToString())
        Using c As New NpgsqlConnection(PgConnString)
            c.Open()
            For Each b In batches
                For Each st In Translator.SplitBatch(Translator.Tokenize(b))
                    If st.Kind = "SET" OrElse st.Kind = "USE" OrElse st.Kind = "PRINT" Then Continue For
                    Dim sql = Translator.Translate(st.Toks, Nothing)
                    Try
                        Using cmd As New NpgsqlCommand(sql, c)
                            cmd.ExecuteNonQuery()
                        End Using
                    Catch ex As Exception
                        Console.Error.WriteLine("init failed: " & ex.Message & vbLf & "  in: " & sql)
                        Return 1
                    End Try
                Next
            Next
        End Using
        Console.WriteLine("script " & path & " done")
        Return 0
    End Function

End Module
