' Stand-in for SQL Server, holding the database SYDES in a SQLite file. It listens on 127.0.0.1 and
' speaks the part of TDS that SqlClient uses: PRELOGIN without encryption, LOGIN7, and SQL batches
' that run on SQLite, each result set answered with the rows SQLite computed, each failure with an
' ERROR token carrying SQLite's message. A new file gets the tables of Sydes.sql.
' Usage: SqlServer <port> <SQLite file>
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Microsoft.Data.Sqlite

Module Program
    Private database As String

    Sub Main(args As String())
        database = "Data Source=" & args(1)
        If Not File.Exists(args(1)) Then
            Using conn As New SqliteConnection(database), cmd As New SqliteCommand(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Sydes.sql")), conn)
                conn.Open()
                cmd.ExecuteNonQuery()
            End Using
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1," & args(0) & ", SYDES in " & args(1))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As New Thread(Sub() Serve(client))
            session.IsBackground = True
            session.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Using stream As NetworkStream = client.GetStream(), conn As New SqliteConnection(database)
            conn.Open()
            Try
                Do
                    Dim type As Byte
                    Dim message As Byte() = ReadMessage(stream, type)
                    ' Messages of any other type, such as the RPC requests SqlClient sends for
                    ' parameterized commands, get no reply here, where SQL Server answers them.
                    Select Case type
                        Case 18 ' PRELOGIN: VERSION 16.0, ENCRYPTION 2 (not supported)
                            Send(stream, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, 255, 16, 0, 0, 0, 0, 0, 2})
                        ' Any user and password in LOGIN7 get a login acknowledgement, where SQL
                        ' Server rejects a wrong login.
                        Case 16 ' LOGIN7
                            Dim reply As New MemoryStream()
                            Dim ack As New MemoryStream()
                            ack.Write({1, &H74, 0, 0, 4})
                            WriteName(ack, "SQLite")
                            ack.Write({16, 0, 0, 0})
                            Token(reply, &HAD, ack.ToArray())
                            Done(reply, 0, 0)
                            Send(stream, reply.ToArray())
                        Case 1 ' SQL batch
                            Send(stream, RunBatch(conn, message))
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            stream.ReadExactly(header)
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            stream.ReadExactly(body)
            message.Write(body)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Sub Send(stream As Stream, data As Byte())
        Dim offset As Integer = 0
        Dim id As Integer = 1
        Do
            Dim size As Integer = Math.Min(4088, data.Length - offset)
            Dim last As Boolean = offset + size = data.Length
            stream.Write({4, If(last, 1, 0), (size + 8) >> 8, (size + 8) And 255, 0, 0, id And 255, 0})
            stream.Write(data, offset, size)
            offset += size
            id += 1
        Loop Until offset = data.Length
    End Sub

    Private Function RunBatch(conn As SqliteConnection, message As Byte()) As Byte()
        Dim headers As Integer = BitConverter.ToInt32(message, 0)
        ' The text after ALL_HEADERS runs as SQLite SQL, so T-SQL that SQLite rejects fails here
        ' though SQL Server would run it.
        Dim sql As String = Encoding.Unicode.GetString(message, headers, message.Length - headers)
        Dim reply As New MemoryStream()
        Try
            Using cmd As New SqliteCommand(sql, conn), reader As SqliteDataReader = cmd.ExecuteReader()
                Do
                    If reader.FieldCount > 0 Then
                        Dim columns As New MemoryStream()
                        columns.Write(BitConverter.GetBytes(CShort(reader.FieldCount)))
                        ' Every column is declared NVARCHAR(4000) and each value is sent as
                        ' invariant-culture text, so a price reads back as the string "0.421"
                        ' rather than a typed value.
                        For i As Integer = 0 To reader.FieldCount - 1
                            ' UserType, nullable, NVARCHAR(4000) with a Latin1_General_CI_AS collation
                            columns.Write({0, 0, 0, 0, 1, 0, &HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
                            WriteName(columns, reader.GetName(i))
                        Next
                        reply.WriteByte(&H81)
                        columns.WriteTo(reply)
                        Dim count As Long = 0
                        While reader.Read()
                            reply.WriteByte(&HD1)
                            For i As Integer = 0 To reader.FieldCount - 1
                                If reader.IsDBNull(i) Then
                                    reply.Write({255, 255})
                                Else
                                    Dim value As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(reader.GetValue(i), CultureInfo.InvariantCulture))
                                    reply.Write(BitConverter.GetBytes(CUShort(value.Length)))
                                    reply.Write(value)
                                End If
                            Next
                            count += 1
                        End While
                        Done(reply, &H11, count)
                    End If
                Loop While reader.NextResult()
            End Using
            Done(reply, 0, 0)
        Catch ex As SqliteException
            ' Each failure becomes error 50000, class 16, with SQLite's message instead of SQL
            ' Server's own number and text.
            Dim text As Byte() = Encoding.Unicode.GetBytes(ex.Message)
            Dim [error] As New MemoryStream()
            [error].Write(BitConverter.GetBytes(50000))
            [error].Write({1, 16})
            [error].Write(BitConverter.GetBytes(CShort(ex.Message.Length)))
            [error].Write(text)
            WriteName([error], "SYDES")
            WriteName([error], "")
            [error].Write(BitConverter.GetBytes(1))
            Token(reply, &HAA, [error].ToArray())
            Done(reply, 2, 0)
        End Try
        Return reply.ToArray()
    End Function

    Private Sub WriteName(target As Stream, name As String)
        target.WriteByte(CByte(name.Length))
        target.Write(Encoding.Unicode.GetBytes(name))
    End Sub

    Private Sub Token(target As Stream, type As Byte, body As Byte())
        target.WriteByte(type)
        target.Write(BitConverter.GetBytes(CShort(body.Length)))
        target.Write(body)
    End Sub

    Private Sub Done(target As Stream, status As Short, count As Long)
        target.WriteByte(&HFD)
        target.Write(BitConverter.GetBytes(status))
        target.Write({0, 0})
        target.Write(BitConverter.GetBytes(count))
    End Sub
End Module
