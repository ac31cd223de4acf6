' A stand-in for Microsoft SQL Server for CalbeNor's tests and local runs: it speaks TDS (written
' from the public MS-TDS protocol specification) to SQL Server clients such as System.Data.SqlClient,
' translates the T-SQL that CalbeNor sends into SQLite SQL, and stores each database in its own
' SQLite file, <data>/<DBNAME>.db (a database exists if and only if its file exists).
'
'   serve:  dotnet run --project stubs/sqlserver -- serve [--port 1433] [--data ./sqldata]
'   script: dotnet run --project stubs/sqlserver -- run [--data ./sqldata] -d DBNAME -i file.sql
'           (creates DBNAME if absent; batches are separated by lines that are just GO)
' Set SQLSTUB_LOG=1 to print every batch / RPC statement the server receives on stderr.
Option Strict Off
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading

Module Program
    Function Main(args As String()) As Integer
        Dim port = 1433, dataDir = "sqldata", db = "", input = ""
        If args.Length = 0 Then Return Usage()
        Dim i = 1
        While i < args.Length
            Dim a = args(i)
            Dim v = If(i + 1 < args.Length, args(i + 1), "")
            Select Case a
                Case "--port", "-p" : port = CInt(v)
                Case "--data" : dataDir = v
                Case "-d" : db = v
                Case "-i" : input = v
                Case Else : Return Usage()
            End Select
            i += 2
        End While
        Select Case args(0)
            Case "serve" : Return Serve(port, dataDir)
            Case "run" : Return RunScript(dataDir, db, input)
            Case Else : Return Usage()
        End Select
    End Function

    Function Usage() As Integer
        Console.Error.WriteLine("usage: serve [--port 1433] [--data DIR] | run [--data DIR] -d DBNAME -i FILE.sql")
        Return 2
    End Function

    Function Serve(port As Integer, dataDir As String) As Integer
        Directory.CreateDirectory(dataDir)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & port)
        Console.Out.Flush()
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Call New TdsConnection(client, dataDir).Run()) With {.IsBackground = True}
            t.Start()
        Loop
    End Function

    Function RunScript(dataDir As String, db As String, input As String) As Integer
        If db = "" OrElse input = "" Then Return Usage()
        Dim sess As New Session
        Try
            sess.Open(dataDir, db, True)
            Dim batches = Regex.Split(File.ReadAllText(input), "^[ \t]*GO[ \t]*\r?$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            For Each b In batches
                If b.Trim() = "" Then Continue For
                Dim results As New List(Of StmtResult)
                sess.ExecuteBatch(b, Nothing, results)
                For Each r In results
                    If r.Cols Is Nothing Then Continue For
                    Console.WriteLine(String.Join(vbTab, r.Cols.Select(Function(c) c.Name)))
                    For Each row In r.Rows
                        Console.WriteLine(String.Join(vbTab, row.Select(Function(x) Convert.ToString(x, Globalization.CultureInfo.InvariantCulture))))
                    Next
                Next
            Next
            Return 0
        Catch ex As SqlFail
            Console.Error.WriteLine("Msg " & ex.Number & ", Level " & ex.Severity & ": " & ex.Message)
            Return 1
        Catch ex As Exception
            Console.Error.WriteLine("Error: " & ex.Message)
            Return 1
        Finally
            sess.Close()
        End Try
    End Function
End Module
