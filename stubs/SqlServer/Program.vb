' Stand-in for SQL Server, for running ComprasPOST where there is none. It speaks just enough TDS
' 7.4 (PRELOGIN, no encryption, LOGIN7, SQL batches and sp_executesql) for SqlClient to log in and
' run queries. Each database is an SQLite file <folder>/<database>.db, and the SQL is handed to
' SQLite as it comes, with its parameters.
' Usage: mono SqlServer.exe <port> <folder>     (listens on 127.0.0.1 only)
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Data.SQLite

Module Program
    Private Const PacketSize As Integer = 4096
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private folder As String

    Sub Main(ByVal args As String())
        folder = args(1)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:{0}, databases in {1}", args(0), folder)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Call New Threading.Thread(Sub() Serve(client)) With {.IsBackground = True}.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Dim db As SQLiteConnection = Nothing
        Try
            Dim stream As NetworkStream = client.GetStream()
            Do
                Dim type As Byte
                Dim message As Byte() = ReadMessage(stream, type)
                If message Is Nothing Then Exit Do
                Dim reply As New MemoryStream
                Dim w As New BinaryWriter(reply)
                Select Case type
                    Case &H12
                        Send(stream, PreLogin())
                        Continue Do
                    Case &H10
                        db = Login(message, w)
                        Send(stream, reply.ToArray())
                        If db Is Nothing Then Exit Do
                        Continue Do
                    Case &H1
                        Dim start As Integer = BitConverter.ToInt32(message, 0)
                        ' The batch text goes to SQLite unchanged, so T-SQL that SQLite lacks,
                        ' such as TOP, fails here with the error below instead of running as on
                        ' SQL Server.
                        Execute(db, Encoding.Unicode.GetString(message, start, message.Length - start), New List(Of SQLiteParameter), False, w)
                    Case &H3
                        Dim parameters As New List(Of SQLiteParameter)
                        ' Whatever procedure the client names, this stub reads the call as
                        ' sp_executesql: the procedure name or id is skipped, the first value is
                        ' the statement, and the second value (the parameter declarations) is
                        ' dropped. SQL Server runs the named procedure.
                        Execute(db, ReadRpc(message, parameters), parameters, True, w)
                    Case Else
                        Done(w, &HFD, &H20, 0)
                End Select
                Send(stream, reply.ToArray())
            Loop
        Catch ex As IOException
        Finally
            If db IsNot Nothing Then db.Dispose()
            client.Close()
        End Try
    End Sub

    ''' <summary>Reads the packets of one message; Nothing when the client has gone.</summary>
    Private Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFull(stream, header) Then Return Nothing
            type = header(0)
            Dim body((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadFull(stream, body) Then Return Nothing
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Function ReadFull(ByVal stream As Stream, ByVal buffer As Byte()) As Boolean
        Dim read As Integer = 0
        While read < buffer.Length
            Dim n As Integer = stream.Read(buffer, read, buffer.Length - read)
            If n = 0 Then Return False
            read += n
        End While
        Return True
    End Function

    ''' <summary>Sends a reply as tabular result packets (type 4) of at most PacketSize bytes.</summary>
    Private Sub Send(ByVal stream As Stream, ByVal data As Byte())
        Dim offset As Integer = 0
        Dim id As Byte = 1
        Do
            Dim size As Integer = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last As Boolean = offset + size = data.Length
            Dim packet(size + 7) As Byte
            packet(0) = 4
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            packet(6) = id
            Array.Copy(data, offset, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            offset += size
            id = CByte((id + 1) Mod 256)
            If last Then Exit Do
        Loop
    End Sub

    ''' <summary>VERSION, ENCRYPTION (not supported, so the client sends no TLS), INSTOPT and MARS.</summary>
    Private Function PreLogin() As Byte()
        Dim options As Byte()() = {New Byte() {15, 0, 7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0}}
        Dim data As New List(Of Byte)
        Dim offset As Integer = options.Length * 5 + 1
        For i As Integer = 0 To options.Length - 1
            data.AddRange({CByte(i), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(options(i).Length)})
            offset += options(i).Length
        Next
        data.Add(&HFF)
        For Each o As Byte() In options
            data.AddRange(o)
        Next
        Return data.ToArray()
    End Function

    ''' <summary>Opens the database that LOGIN7 names; error 4060 when it has no file.</summary>
    Private Function Login(ByVal message As Byte(), ByVal w As BinaryWriter) As SQLiteConnection
        ' Only the database name is read from LOGIN7, so any user name and password log in to an
        ' existing file; SQL Server authenticates the login first.
        Dim name As String = Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 68), BitConverter.ToUInt16(message, 70) * 2)
        If name = "" Then name = "master"
        Dim file As String = Path.Combine(folder, name & ".db")
        If Not IO.File.Exists(file) Then
            ErrorToken(w, 4060, 11, "Cannot open database """ & name & """ requested by the login. The login failed.")
            Done(w, &HFD, 2, 0)
            Return Nothing
        End If
        Dim db As New SQLiteConnection("Data Source=" & file)
        db.Open()

        Dim env As New List(Of Byte()) From {
            Concat(New Byte() {1}, BVarChar(name), BVarChar("master")),
            Concat(New Byte() {7, CByte(Collation.Length)}, Collation, New Byte() {0}),
            Concat(New Byte() {4}, BVarChar(PacketSize.ToString), BVarChar(PacketSize.ToString))}
        For Each e As Byte() In env
            Token(w, &HE3, e)
        Next
        Token(w, &HAD, Concat(New Byte() {1, &H74, 0, 0, 4}, BVarChar("SqlServer stand-in"), New Byte() {15, 0, 0, 0}))
        Done(w, &HFD, 0, 0)
        Return db
    End Function

    ''' <summary>Reads an sp_executesql call: returns the statement and adds the parameters that follow it.</summary>
    Private Function ReadRpc(ByVal message As Byte(), ByVal parameters As List(Of SQLiteParameter)) As String
        Dim r As New BinaryReader(New MemoryStream(message))
        r.ReadBytes(r.ReadInt32() - 4)
        Dim nameLength As UShort = r.ReadUInt16()
        If nameLength = &HFFFF Then r.ReadUInt16() Else r.ReadBytes(nameLength * 2)
        r.ReadUInt16()
        Dim values As New List(Of SQLiteParameter)
        While r.BaseStream.Position < message.Length
            Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            values.Add(New SQLiteParameter(name, ReadValue(r)))
        End While
        parameters.AddRange(values.Skip(2))
        Return values(0).Value
    End Function

    ''' <summary>A value with its TYPE_INFO: the types that OpeCompras sends (int, datetime, nvarchar).</summary>
    Private Function ReadValue(ByVal r As BinaryReader) As Object
        ' Only intn, datetimen and nvarchar parameters are understood; any other TDS type throws,
        ' whereas SQL Server accepts every type.
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &H26, &H6F
                r.ReadByte()
                Select Case r.ReadByte()
                    Case 0 : Return DBNull.Value
                    Case 1 : Return CLng(r.ReadByte())
                    Case 2 : Return CLng(r.ReadInt16())
                    Case 4 : If type = &H26 Then Return CLng(r.ReadInt32()) Else Return New Date(1900, 1, 1).AddDays(r.ReadUInt16()).AddMinutes(r.ReadUInt16())
                    Case Else : If type = &H26 Then Return r.ReadInt64() Else Return New Date(1900, 1, 1).AddDays(r.ReadInt32()).AddMilliseconds(r.ReadUInt32() * 10 / 3)
                End Select
            Case &HE7
                r.ReadBytes(7)
                Dim length As UShort = r.ReadUInt16()
                If length = &HFFFF Then Return DBNull.Value
                Return Encoding.Unicode.GetString(r.ReadBytes(length))
            Case Else
                Throw New NotSupportedException("TDS type 0x" & type.ToString("X2") & " is not supported by the stand-in")
        End Select
    End Function

    ''' <summary>Runs the SQL in SQLite and writes each result set, or the error, and the DONE tokens.</summary>
    Private Sub Execute(ByVal db As SQLiteConnection, ByVal sql As String, ByVal parameters As List(Of SQLiteParameter), ByVal rpc As Boolean, ByVal w As BinaryWriter)
        Dim doneToken As Byte = If(rpc, CByte(&HFF), CByte(&HFD))
        Dim body As New MemoryStream
        Dim b As New BinaryWriter(body)
        Dim failed As Boolean = False
        Try
            Using cmd As New SQLiteCommand(sql, db)
                cmd.Parameters.AddRange(parameters.ToArray())
                Using reader As SQLiteDataReader = cmd.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 Then ResultSet(reader, b, doneToken)
                    Loop While reader.NextResult()
                    If Not rpc Then Done(b, &HFD, &H10, Math.Max(reader.RecordsAffected, 0))
                End Using
            End Using
        Catch ex As SQLiteException
            failed = True
            ' Every SQLite error is sent as number 50000, severity 16, so SqlException.Number is
            ' 50000 whatever failed; SQL Server gives each error its own number.
            ErrorToken(w, 50000, 16, ex.Message)
            If Not rpc Then Done(w, &HFD, 2, 0)
        End Try
        If Not failed Then w.Write(body.ToArray())
        If rpc Then
            w.Write(CByte(&H79))
            w.Write(If(failed, 1, 0))
            Done(w, &HFE, If(failed, 2, 0), 0)
        End If
    End Sub

    Private Sub ResultSet(ByVal reader As SQLiteDataReader, ByVal w As BinaryWriter, ByVal doneToken As Byte)
        Dim types(reader.FieldCount - 1) As Type
        w.Write(CByte(&H81))
        w.Write(CUShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            types(i) = reader.GetFieldType(i)
            w.Write(0)
            w.Write(CUShort(1))
            Select Case Type.GetTypeCode(types(i))
                Case TypeCode.Int64, TypeCode.Int32, TypeCode.Int16, TypeCode.Byte, TypeCode.Boolean
                    w.Write(New Byte() {&H26, 8})
                Case TypeCode.Decimal, TypeCode.Double, TypeCode.Single
                    ' Every decimal or floating column is described as decimal(38,4), and its
                    ' values are rounded to four places below; SQL Server sends the column's own
                    ' type, precision and scale.
                    w.Write(New Byte() {&H6A, 17, 38, 4})
                Case TypeCode.DateTime
                    w.Write(New Byte() {&H6F, 8})
                Case Else
                    types(i) = GetType(String)
                    w.Write(CByte(&HE7))
                    ' Any other column is sent as nvarchar(4000), and longer values are cut to
                    ' 8000 bytes below; SQL Server sends nvarchar(max) values in full.
                    w.Write(CUShort(8000))
                    w.Write(Collation)
            End Select
            w.Write(BVarChar(reader.GetName(i)))
        Next

        Dim rows As Long = 0
        While reader.Read()
            rows += 1
            w.Write(CByte(&HD1))
            For i As Integer = 0 To reader.FieldCount - 1
                Dim value As Object = reader.GetValue(i)
                If IsDBNull(value) Then
                    If types(i) Is GetType(String) Then w.Write(CUShort(&HFFFF)) Else w.Write(CByte(0))
                    Continue For
                End If
                Select Case Type.GetTypeCode(types(i))
                    Case TypeCode.Int64, TypeCode.Int32, TypeCode.Int16, TypeCode.Byte, TypeCode.Boolean
                        w.Write(CByte(8))
                        w.Write(CLng(value))
                    Case TypeCode.Decimal, TypeCode.Double, TypeCode.Single
                        Dim d As Decimal = Math.Round(CDec(value), 4)
                        Dim bits As Integer() = Decimal.GetBits(Decimal.Truncate(Math.Abs(d) * 10000D))
                        w.Write(CByte(17))
                        w.Write(If(d < 0, CByte(0), CByte(1)))
                        w.Write(bits(0)) : w.Write(bits(1)) : w.Write(bits(2)) : w.Write(0)
                    Case TypeCode.DateTime
                        Dim t As Date = CDate(value)
                        w.Write(CByte(8))
                        w.Write((t.Date - New Date(1900, 1, 1)).Days)
                        w.Write(CUInt(Math.Min(Math.Round(t.TimeOfDay.TotalMilliseconds * 3 / 10), 25919999)))
                    Case Else
                        Dim text As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                        w.Write(CUShort(Math.Min(text.Length, 8000)))
                        w.Write(text, 0, Math.Min(text.Length, 8000))
                End Select
            Next
        End While
        Done(w, doneToken, &H11, rows)
    End Sub

    Private Sub Done(ByVal w As BinaryWriter, ByVal token As Byte, ByVal status As UShort, ByVal rows As Long)
        w.Write(token)
        w.Write(status)
        w.Write(CUShort(&HC1))
        w.Write(rows)
    End Sub

    Private Sub ErrorToken(ByVal w As BinaryWriter, ByVal number As Integer, ByVal severity As Byte, ByVal text As String)
        Dim m As New MemoryStream
        Dim e As New BinaryWriter(m)
        e.Write(number)
        e.Write(CByte(1))
        e.Write(severity)
        e.Write(CUShort(text.Length))
        e.Write(Encoding.Unicode.GetBytes(text))
        e.Write(BVarChar("SqlServer stand-in"))
        e.Write(CByte(0))
        e.Write(1)
        Token(w, &HAA, m.ToArray())
    End Sub

    Private Sub Token(ByVal w As BinaryWriter, ByVal token As Byte, ByVal data As Byte())
        w.Write(token)
        w.Write(CUShort(data.Length))
        w.Write(data)
    End Sub

    Private Function BVarChar(ByVal text As String) As Byte()
        Return Concat(New Byte() {CByte(text.Length)}, Encoding.Unicode.GetBytes(text))
    End Function

    Private Function Concat(ByVal ParamArray parts As Byte()()) As Byte()
        Return parts.SelectMany(Function(p) p).ToArray()
    End Function
End Module
