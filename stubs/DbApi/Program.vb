' Stand-in for the database web API that Server.GetJSON posts to. An HttpListener takes the form
' fields password and query, runs the query on MariaDB and answers
' {"status":"ok","data":[the rows of the last result set]} or {"status":"error","message":"..."}.
' Arguments: the URL prefix to listen on, the password, the MariaDB connection string.
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.Json
Imports System.Web
Imports MySqlConnector

Module Program

    Sub Main(args As String())
        Dim listener As New HttpListener
        listener.Prefixes.Add(args(0))
        listener.Start()
        Console.WriteLine("DbApi listening on " & args(0))
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim answer As New Dictionary(Of String, Object)
            Try
                Dim form = HttpUtility.ParseQueryString(New StreamReader(context.Request.InputStream).ReadToEnd())
                If form("password") <> args(1) Then Throw New UnauthorizedAccessException("Wrong password.")
                answer("data") = RunQuery(args(2), form("query"))
                answer("status") = "ok"
            Catch ex As Exception
                answer("status") = "error"
                answer("message") = ex.Message
            End Try
            Dim body As Byte() = Encoding.UTF8.GetBytes(JsonSerializer.Serialize(answer))
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        Loop
    End Sub

    ''' <summary>
    ''' Runs every statement of the query on one connection and returns the rows of the last
    ''' result set, each as column name to value.
    ''' </summary>
    Private Function RunQuery(connectionString As String, query As String) As List(Of Dictionary(Of String, Object))
        Dim rows As New List(Of Dictionary(Of String, Object))
        Using connection As New MySqlConnection(connectionString)
            connection.Open()
            Using command As New MySqlCommand(query, connection), reader As MySqlDataReader = command.ExecuteReader()
                Do
                    If reader.FieldCount > 0 Then rows = New List(Of Dictionary(Of String, Object))
                    While reader.Read()
                        Dim row As New Dictionary(Of String, Object)
                        For i As Integer = 0 To reader.FieldCount - 1
                            row(reader.GetName(i)) = If(reader.IsDBNull(i), Nothing, reader.GetValue(i))
                        Next
                        rows.Add(row)
                    End While
                Loop While reader.NextResult()
            End Using
        End Using
        Return rows
    End Function

End Module
