' Stand-in for SQL Server: a TDS listener on 127.0.0.1 that answers Mono's System.Data.SqlClient as
' SQL Server would and hands each statement on to PostgreSQL, rewritten from T-SQL. It serves the
' library's tests and example; it is not SQL Server and knows only what they send.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.Json

Namespace SqlServerStandIn

    Public Class Settings
        Public Property Port As Integer
        Public Property PostgreSQL As String
    End Class

    Public Module Program

        Public Function Main(ByVal args() As String) As Integer
            Dim path As String = If(args.Length > 0, args(0), IO.Path.Combine(AppContext.BaseDirectory, "settings.json"))
            Dim settings As Settings = JsonSerializer.Deserialize(Of Settings)(File.ReadAllText(path))
            Dim listener As New TcpListener(IPAddress.Loopback, settings.Port)
            listener.Start()
            Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & settings.Port)
            Do
                Dim client As TcpClient = listener.AcceptTcpClient()
                Dim conn As New TdsConnection(client, settings)
                Dim t As New Threading.Thread(AddressOf conn.Run) With {.IsBackground = True}
                t.Start()
            Loop
        End Function

    End Module

End Namespace
