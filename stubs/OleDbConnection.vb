' Stand-in for System.Data.OleDb.OleDbConnection and the database servers behind it, compiled in off
' Windows only, where Mono has no OLE DB. Open checks what it can reach here: for Jet (Access) it
' opens the database file, and the workgroup file when one is named; for SQL Server and Oracle it
' opens a TCP connection to the server's port. Nothing is logged in to and no SQL is run.
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.IO
Imports System.Net.Sockets

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection

        ' As long as an OLE DB provider waits for a server by default.
        Private Const ConnectTimeoutMilliseconds As Integer = 15000

        Private _connectionString As String
        Private _opened As New List(Of IDisposable)

        Public Sub New(ByVal connectionString As String)
            _connectionString = connectionString
        End Sub

        Public Sub Open()
            Dim builder As New DbConnectionStringBuilder()
            builder.ConnectionString = _connectionString
            Dim provider As String = If(builder.ContainsKey("Provider"), CStr(builder("Provider")), "")
            Dim dataSource As String = If(builder.ContainsKey("Data Source"), CStr(builder("Data Source")), "")

            Select Case UCase(provider)
                Case "MICROSOFT.JET.OLEDB.4.0"
                    _opened.Add(File.OpenRead(dataSource))
                    If builder.ContainsKey("Jet OLEDB:System Database") Then
                        _opened.Add(File.OpenRead(CStr(builder("Jet OLEDB:System Database"))))
                    End If
                Case "SQLOLEDB"
                    Connect(dataSource, 1433)
                Case "MSDAORA", "ORAOLEDB.ORACLE"
                    Connect(dataSource, 1521)
                Case Else
                    Throw New InvalidOperationException("The '" & provider & "' provider is not registered on the local machine.")
            End Select
        End Sub

        ''' <summary>
        ''' Connects to "host", "host\instance" or "host,port"; defaultPort when no port is given.
        ''' </summary>
        Private Sub Connect(ByVal dataSource As String, ByVal defaultPort As Integer)
            Dim host As String = dataSource.Split("\"c, ","c)(0).Trim()
            Dim port As Integer = defaultPort
            If dataSource.Contains(",") Then
                port = Integer.Parse(dataSource.Substring(dataSource.LastIndexOf(",") + 1).Trim())
            End If

            Dim client As New TcpClient()
            _opened.Add(client)
            Dim pending As IAsyncResult = client.BeginConnect(host, port, Nothing, Nothing)
            If Not pending.AsyncWaitHandle.WaitOne(ConnectTimeoutMilliseconds) Then
                Close()
                Throw New TimeoutException("The server " & dataSource & " did not answer on port " & port & ".")
            End If
            client.EndConnect(pending)
        End Sub

        Public Sub Close()
            For Each resource As IDisposable In _opened
                resource.Dispose()
            Next
            _opened.Clear()
        End Sub

    End Class

End Namespace
