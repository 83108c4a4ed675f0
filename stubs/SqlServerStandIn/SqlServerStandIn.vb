''' <summary>
''' A stand-in for Microsoft SQL Server, which these machines don't have: a small TDS listener on
''' 127.0.0.1 that hands each statement to SQLite over one database file and sends the rows back,
''' so that System.Data.SqlClient and clsUtilities' own SQL run against it. It is not the OMS's
''' logic. Sign-in is not rebuilt (any login is accepted), there is no encryption, and only SQL
''' batches and sp_executesql with int, bigint, nvarchar, datetime and float parameters are read.
''' Dates are kept by SQLite as 'yyyy-MM-dd HH:mm:ss' text.
''' </summary>
Public Class SqlServerStandIn
    Private ReadOnly db As SqliteConnection
    Private ReadOnly listener As TcpListener
    ''' <summary>The default collation (LCID 0x409, sort id 0x34), sent at login and with nvarchar columns.</summary>
    Private Shared ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}

    Public Shared Sub Main(args As String())
        Dim server As New SqlServerStandIn(CInt(args(0)), args(1))
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & server.Port & " over " & args(1))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Starts listening on 127.0.0.1 at port (0 takes a free one) over dbFile.</summary>
    Public Sub New(port As Integer, dbFile As String)
        db = New SqliteConnection("Data Source=" & dbFile)
        db.Open()
        listener = New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim accepting As New Thread(Sub()
                                        Do
                                            Dim client = listener.AcceptTcpClient()
                                            Dim serving As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                                            serving.Start()
                                        Loop
                                    End Sub) With {.IsBackground = True}
        accepting.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Private Sub Serve(client As TcpClient)
        Using client
            Dim s = client.GetStream()
            Dim type As Byte
            Try
                Dim msg = ReadMessage(s, type)
                While msg IsNot Nothing
                    Dim out As New MemoryStream
                    Dim w As New BinaryWriter(out)
                    Select Case type
                        Case &H12 ' PRELOGIN: VERSION, and ENCRYPTION = not supported
                            w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                        Case &H10 ' LOGIN7: the default collation, then LOGINACK for TDS 7.4
                            Token(w, &HE3, Sub(b)
                                               b.Write(New Byte() {7, 5})
                                               b.Write(Collation)
                                               b.Write(CByte(0))
                                           End Sub)
                            Token(w, &HAD, Sub(b)
                                               b.Write(New Byte() {1, &H74, 0, 0, 4})
                                               BVarchar(b, "SqlServerStandIn")
                                               b.Write(New Byte() {1, 0, 0, 0})
                                           End Sub)
                            Done(w, 0, 0)
                        Case &H1, &H3 ' SQL batch, RPC
                            Execute(msg, type, w)
                        Case &H6 ' attention
                            Done(w, &H20, 0)
                    End Select
                    Send(s, out.ToArray())
                    msg = ReadMessage(s, type)
                End While
            Catch ex As IOException ' the client has gone
            End Try
        End Using
    End Sub

    Private Sub Execute(msg As Byte(), type As Byte, w As BinaryWriter)
        Dim r As New BinaryReader(New MemoryStream(msg))
        r.ReadBytes(r.ReadInt32() - 4) ' ALL_HEADERS
        Dim cmd As New SqliteCommand
        Dim sql As String = Nothing
        If type = 1 Then
            sql = Encoding.Unicode.GetString(r.ReadBytes(msg.Length))
        Else
            ' sp_executesql by name or procedure id, option flags, then @stmt, @params and the values
            Dim nameLength = r.ReadUInt16()
            r.ReadBytes(If(nameLength = &HFFFF, 2, nameLength * 2) + 2)
            Dim index = 0
            While r.BaseStream.Position < msg.Length
                Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                r.ReadByte()
                Dim value = ReadValue(r)
                If index = 0 Then sql = value
                ' Only the values after @stmt and @params become SQLite parameters; the @params
                ' declarations are never read, so each value keeps the type it arrived with,
                ' whereas SQL Server converts it to the declared type.
                If index > 1 Then cmd.Parameters.AddWithValue(name, If(value, DBNull.Value))
                index += 1
            End While
        End If
        ' Every client shares one SQLite connection, and statements run one at a time under this
        ' lock, unlike SQL Server, which gives each connection its own session.
        SyncLock db
            cmd.Connection = db
            ' The text reaches SQLite as received, with no translation, so T-SQL that SQLite does
            ' not parse fails here although SQL Server would run it.
            cmd.CommandText = sql
            Try
                Using rd = cmd.ExecuteReader()
                    Do
                        If rd.FieldCount > 0 Then WriteResult(rd, w)
                    Loop While rd.NextResult()
                    Done(w, &H10, Math.Max(0, rd.RecordsAffected))
                End Using
            Catch ex As Exception
                Token(w, &HAA, Sub(b)
                                   b.Write(50000)
                                   b.Write(New Byte() {1, 16})
                                   Dim text = Encoding.Unicode.GetBytes(ex.Message)
                                   b.Write(CUShort(text.Length \ 2))
                                   b.Write(text)
                                   b.Write(New Byte() {0, 0, 0, 0, 0, 0})
                               End Sub)
                Done(w, 2, 0)
            End Try
        End SyncLock
    End Sub

    ''' <summary>Reads one RPC parameter's TYPE_INFO and value: NVARCHAR, or INTN, FLTN, DATETIMN.</summary>
    Private Shared Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        If type = &HE7 Then
            r.ReadBytes(7) ' max length and collation
            Dim length = r.ReadUInt16()
            Return If(length = &HFFFF, Nothing, Encoding.Unicode.GetString(r.ReadBytes(length)))
        End If
        r.ReadByte()
        Dim b = r.ReadBytes(r.ReadByte())
        If b.Length = 0 Then Return Nothing
        If b.Length = 4 Then Return BitConverter.ToInt32(b, 0)
        If type = &H26 Then Return BitConverter.ToInt64(b, 0)
        If type = &H6D Then Return BitConverter.ToDouble(b, 0)
        Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(BitConverter.ToUInt32(b, 4) * 10 / 3).ToString("yyyy-MM-dd HH:mm:ss")
    End Function

    ''' <summary>COLMETADATA, ROWs and DONE, each column typed from its first non-null value.</summary>
    Private Shared Sub WriteResult(rd As SqliteDataReader, w As BinaryWriter)
        Dim rows As New List(Of Object())
        While rd.Read()
            Dim values(rd.FieldCount - 1) As Object
            rd.GetValues(values)
            rows.Add(values)
        End While
        Dim types(rd.FieldCount - 1) As Byte
        w.Write(CByte(&H81))
        w.Write(CUShort(rd.FieldCount))
        For c = 0 To rd.FieldCount - 1
            Dim column = c
            Dim sample = rows.Select(Function(v) v(column)).FirstOrDefault(Function(v) Not IsDBNull(v))
            Select Case Type.GetTypeCode(If(sample, "").GetType())
                Case TypeCode.DateTime : types(c) = &H6F
                Case TypeCode.Double, TypeCode.Single, TypeCode.Decimal : types(c) = &H6D
                Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64 : types(c) = &H26
                Case Else : types(c) = &HE7
            End Select
            w.Write(0)
            w.Write(CUShort(1)) ' nullable
            If types(c) = &HE7 Then
                w.Write(New Byte() {&HE7, &H40, &H1F}) ' nvarchar(4000)
                w.Write(Collation)
            Else
                w.Write(New Byte() {types(c), 8})
            End If
            BVarchar(w, rd.GetName(c))
        Next
        For Each values In rows
            w.Write(CByte(&HD1))
            For c = 0 To values.Length - 1
                If types(c) = &HE7 Then
                    Dim text = If(IsDBNull(values(c)), Nothing, Encoding.Unicode.GetBytes(CStr(values(c))))
                    w.Write(CUShort(If(text Is Nothing, &HFFFF, text.Length)))
                    If text IsNot Nothing Then w.Write(text)
                ElseIf IsDBNull(values(c)) Then
                    w.Write(CByte(0))
                Else
                    w.Write(CByte(8))
                    If types(c) = &H26 Then
                        w.Write(CLng(values(c)))
                    ElseIf types(c) = &H6D Then
                        w.Write(CDbl(values(c)))
                    Else
                        Dim d As DateTime = values(c)
                        w.Write((d.Date - New DateTime(1900, 1, 1)).Days)
                        w.Write(CInt(d.TimeOfDay.Ticks * 3 \ 100000))
                    End If
                End If
            Next
        Next
        Done(w, &H11, rows.Count)
    End Sub

    Private Shared Sub Done(w As BinaryWriter, status As Integer, count As Long)
        w.Write(CByte(&HFD))
        w.Write(CUShort(status))
        w.Write(CUShort(0))
        w.Write(count)
    End Sub

    Private Shared Sub Token(w As BinaryWriter, type As Byte, body As Action(Of BinaryWriter))
        Dim data As New MemoryStream
        body(New BinaryWriter(data))
        w.Write(type)
        w.Write(CUShort(data.Length))
        w.Write(data.ToArray())
    End Sub

    Private Shared Sub BVarchar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    ''' <summary>Joins a message's packets; Nothing once the client has gone.</summary>
    Private Shared Function ReadMessage(s As Stream, ByRef type As Byte) As Byte()
        Dim msg As New MemoryStream
        Dim head(7) As Byte
        Do
            If Not ReadFull(s, head) Then Return Nothing
            type = head(0)
            Dim body(head(2) * 256 + head(3) - 9) As Byte
            If Not ReadFull(s, body) Then Return Nothing
            msg.Write(body, 0, body.Length)
        Loop Until (head(1) And 1) = 1
        Return msg.ToArray()
    End Function

    Private Shared Function ReadFull(s As Stream, buffer As Byte()) As Boolean
        Dim got = 0
        While got < buffer.Length
            Dim n = s.Read(buffer, got, buffer.Length - got)
            If n = 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ''' <summary>Sends a response in packets of at most 4096 bytes.</summary>
    Private Shared Sub Send(s As Stream, data As Byte())
        Dim pos = 0
        Dim id = 1
        Do
            Dim n = Math.Min(4088, data.Length - pos)
            Dim last = pos + n = data.Length
            s.Write(New Byte() {4, If(last, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, id Mod 256, 0}, 0, 8)
            s.Write(data, pos, n)
            pos += n
            id += 1
        Loop Until pos = data.Length
    End Sub
End Class
