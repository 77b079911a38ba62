' Part of the SQL Server stand-in: one client connection. It reads TDS messages, runs their SQL on its
' own SQLite connection and writes the reply tokens.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>
''' Serves one client connection. Serve reads each TDS message and picks the reply by its packet
''' type. It gathers the reply tokens in a memory buffer and sends them split into packets of at
''' most 4096 bytes. SQL batches and RPC calls both pass through Execute, which translates the T-SQL
''' and runs it on the session's own SQLite connection. RpcParam holds each decoded RPC argument so
''' that output parameters can be sent back in the type the client declared. Transaction requests
''' begin and end a SQLite transaction directly.
''' </summary>
Friend Class RpcParam
    Public Name As String
    Public IsOutput As Boolean
    Public TypeInfo As Byte()
    Public RawValue As Byte()
    Public Value As Object
End Class

Friend Class Session
    Implements IDisposable

    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fffffff"
    Private Const MaxPacket As Integer = 4096

    Private ReadOnly mStream As Stream
    Private ReadOnly mDb As SqliteConnection
    Private mInTransaction As Boolean
    Private mTransactionId As Long

    Public Sub New(ByVal Stream As Stream)
        mStream = Stream
        mDb = New SqliteConnection("Data Source=" & DbPath & ";Default Timeout=30")
        mDb.Open()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mDb.Dispose()
    End Sub

    ''' <summary>Runs a script batch; returns the error text, or Nothing.</summary>
    Public Function Run(ByVal Sql As String) As String
        Dim Out As New MemoryStream
        Return Execute(Sql, New List(Of RpcParam), New BinaryWriter(Out), False)
    End Function

    Public Sub Serve()
        Do
            Dim Status As Byte
            Dim PacketType As Byte
            Dim Msg As Byte() = ReadMessage(PacketType, Status)
            If Msg Is Nothing Then Return
            If (Status And &H18) <> 0 AndAlso mInTransaction Then EndTransaction("ROLLBACK")
            Dim Body As New MemoryStream
            Dim W As New BinaryWriter(Body, Encoding.Unicode)
            Select Case PacketType
                Case &H12 ' PRELOGIN: version, encryption not supported, MARS off
                    W.Write(New Byte() {0, 0, &H10, 0, 6, 1, 0, &H16, 0, 1, 4, 0, &H17, 0, 1, &HFF, &HF, 0, 7, &HD0, 0, 0, 2, 0})
                Case &H10 ' LOGIN7: credentials are not checked
                    Dim ServerName As String = "SQL Server stand-in"
                    W.Write(CByte(&HAD)) : W.Write(CUShort(10 + ServerName.Length * 2))
                    W.Write(New Byte() {1, &H74, 0, 0, 4, CByte(ServerName.Length)})
                    W.Write(Encoding.Unicode.GetBytes(ServerName))
                    W.Write(New Byte() {&HF, 0, 7, &HD0})
                    W.Write(CByte(&HE3)) : W.Write(CUShort(8)) : W.Write(CByte(7)) : W.Write(CByte(5)) : W.Write(Collation) : W.Write(CByte(0))
                    WriteDone(W, &HFD, 0, 0, 0)
                Case &H1 ' SQL batch
                    Dim Sql As String = Encoding.Unicode.GetString(Msg, HeadersLength(Msg), Msg.Length - HeadersLength(Msg))
                    Dim Failed As Boolean = Execute(Sql, New List(Of RpcParam), W, False) IsNot Nothing
                    If Failed Then WriteDone(W, &HFD, 2, 0, 0)
                Case &H3
                    DoRpc(New BinaryReader(New MemoryStream(Msg, HeadersLength(Msg), Msg.Length - HeadersLength(Msg))), W)
                Case &HE
                    DoTransaction(BitConverter.ToUInt16(Msg, HeadersLength(Msg)), W)
                Case &H6 ' attention
                    ' The reply only acknowledges the attention. Messages are handled one at a
                    ' time, so the previous request has already run to completion, whereas SQL
                    ' Server cancels a request that is still running.
                    WriteDone(W, &HFD, &H20, 0, 0)
                Case Else
                    Throw New InvalidDataException("TDS packet type " & PacketType)
            End Select
            SendMessage(Body.ToArray())
        Loop
    End Sub

    Private Shared Function HeadersLength(ByVal Msg As Byte()) As Integer
        Return BitConverter.ToInt32(Msg, 0)
    End Function

    Private Function ReadMessage(ByRef PacketType As Byte, ByRef Status As Byte) As Byte()
        Dim Msg As New MemoryStream
        Dim First As Boolean = True
        Do
            Dim Header As Byte() = ReadExact(8)
            If Header Is Nothing Then Return Nothing
            PacketType = Header(0)
            If First Then Status = Header(1)
            First = False
            Dim Data As Byte() = ReadExact((CInt(Header(2)) << 8 Or Header(3)) - 8)
            Msg.Write(Data, 0, Data.Length)
            If (Header(1) And 1) <> 0 Then Return Msg.ToArray()
        Loop
    End Function

    Private Function ReadExact(ByVal Count As Integer) As Byte()
        Dim Buffer(Count - 1) As Byte
        Dim Done As Integer = 0
        While Done < Count
            Dim N As Integer = mStream.Read(Buffer, Done, Count - Done)
            If N = 0 Then Return Nothing
            Done += N
        End While
        Return Buffer
    End Function

    Private Sub SendMessage(ByVal Data As Byte())
        Dim Offset As Integer = 0
        Dim PacketId As Byte = 1
        Do
            Dim Size As Integer = Math.Min(MaxPacket - 8, Data.Length - Offset)
            Dim Last As Boolean = Offset + Size >= Data.Length
            Dim Header As Byte() = {4, CByte(If(Last, 1, 0)), CByte((Size + 8) >> 8), CByte((Size + 8) And &HFF), 0, 0, PacketId, 0}
            mStream.Write(Header, 0, 8)
            mStream.Write(Data, Offset, Size)
            Offset += Size
            PacketId = CByte((PacketId + 1) And &HFF)
            If Last Then Exit Do
        Loop
        mStream.Flush()
    End Sub

    Private Shared Sub WriteDone(ByVal W As BinaryWriter, ByVal Token As Byte, ByVal Status As Integer, ByVal CurCmd As Integer, ByVal Count As Long)
        W.Write(Token) : W.Write(CUShort(Status)) : W.Write(CUShort(CurCmd)) : W.Write(Count)
    End Sub

    Private Shared Sub WriteError(ByVal W As BinaryWriter, ByVal Message As String)
        Dim Server As String = "standin"
        W.Write(CByte(&HAA))
        W.Write(CUShort(4 + 1 + 1 + 2 + Message.Length * 2 + 1 + Server.Length * 2 + 1 + 4))
        ' Every error goes out with the same number, state and class, whatever SQLite reported.
        ' SQL Server sends the number and class of the actual error, so client code that branches
        ' on error numbers can't tell failures apart here.
        W.Write(50000) : W.Write(CByte(1)) : W.Write(CByte(16))
        W.Write(CUShort(Message.Length)) : W.Write(Encoding.Unicode.GetBytes(Message))
        W.Write(CByte(Server.Length)) : W.Write(Encoding.Unicode.GetBytes(Server))
        W.Write(CByte(0)) : W.Write(1)
    End Sub

    Private Sub DoTransaction(ByVal Request As Integer, ByVal W As BinaryWriter)
        Select Case Request
            Case 5
                ' The request's isolation level and transaction name are never read, so a plain
                ' SQLite transaction is always started, unlike SQL Server, which applies the
                ' isolation level the client asked for.
                mDb.CreateCommand().Apply(Sub(c) c.CommandText = "BEGIN").ExecuteNonQuery()
                mInTransaction = True
                mTransactionId += 1
                W.Write(CByte(&HE3)) : W.Write(CUShort(11)) : W.Write(CByte(8)) : W.Write(CByte(8)) : W.Write(mTransactionId) : W.Write(CByte(0))
            Case 7, 8
                EndTransaction(If(Request = 7, "COMMIT", "ROLLBACK"))
                W.Write(CByte(&HE3)) : W.Write(CUShort(11)) : W.Write(CByte(If(Request = 7, 9, 10))) : W.Write(CByte(0)) : W.Write(CByte(8)) : W.Write(mTransactionId)
        End Select
        WriteDone(W, &HFD, 0, 0, 0)
    End Sub

    Private Sub EndTransaction(ByVal Sql As String)
        mInTransaction = False
        Try
            mDb.CreateCommand().Apply(Sub(c) c.CommandText = Sql).ExecuteNonQuery()
        Catch ex As SqliteException
            ' SQLite has already ended a transaction that failed.
        End Try
    End Sub

    Private Sub DoRpc(ByVal R As BinaryReader, ByVal W As BinaryWriter)
        Dim NameLength As Integer = R.ReadUInt16()
        Dim Sql As String
        Dim Params As New List(Of RpcParam)
        If NameLength = &HFFFF Then
            Dim ProcId As Integer = R.ReadUInt16()
            R.ReadUInt16()
            ' Only one procedure id is served. Any other id throws and ends the connection,
            ' whereas SQL Server also runs its other special procedures when they are called by
            ' id.
            If ProcId <> 10 Then Throw New InvalidDataException("RPC procedure id " & ProcId)
            Sql = CStr(ReadParam(R).Value)
            ReadParam(R)
        Else
            Dim ProcName As String = Encoding.Unicode.GetString(R.ReadBytes(NameLength * 2))
            R.ReadUInt16()
            SyncLock Procedures
                Procedures.TryGetValue(Regex.Replace(ProcName, "^(\[?dbo\]?\.)|[\[\]]", ""), Sql)
            End SyncLock
            If Sql Is Nothing Then
                WriteError(W, "Could not find stored procedure '" & ProcName & "'.")
                WriteDone(W, &HFE, 2, 0, 0)
                Return
            End If
        End If
        While R.BaseStream.Position < R.BaseStream.Length
            Params.Add(ReadParam(R))
        End While

        Dim Failed As Boolean = Execute(Sql, Params, W, True) IsNot Nothing
        Dim Ordinal As Integer = 0
        For Each Prm In Params
            If Prm.IsOutput AndAlso Not Failed Then
                W.Write(CByte(&HAC)) : W.Write(CUShort(Ordinal))
                W.Write(CByte(Prm.Name.Length)) : W.Write(Encoding.Unicode.GetBytes(Prm.Name))
                W.Write(CByte(1)) : W.Write(0) : W.Write(CUShort(0))
                W.Write(Prm.TypeInfo)
                W.Write(EncodeParamValue(Prm))
            End If
            Ordinal += 1
        Next
        WriteDone(W, &HFE, If(Failed, 2, 0), 0, 0)
    End Sub

    ''' <summary>
    ''' Runs the SQL and writes its result sets and counts; returns the error text, or Nothing.
    ''' </summary>
    Private Function Execute(ByVal TSql As String, ByVal Params As List(Of RpcParam), ByVal W As BinaryWriter, ByVal InProc As Boolean) As String
        Dim DoneToken As Byte = If(InProc, &HFF, &HFD)
        Try
            Dim Sql As Translated = Translate.ToSqlite(TSql)
            If Sql Is Nothing Then
                WriteDone(W, DoneToken, 0, 0, 0)
                Return Nothing
            End If
            Using Cmd As SqliteCommand = mDb.CreateCommand()
                Cmd.CommandText = Sql.Sql
                For Each Prm In Params
                    If Prm.Name <> "" AndAlso Not Cmd.Parameters.Contains(Prm.Name) Then Cmd.Parameters.AddWithValue(Prm.Name, If(Prm.Value, DBNull.Value))
                Next
                For Each Used As Match In Regex.Matches(Sql.Sql, "(?<!@)@\w+")
                    If Not Cmd.Parameters.Contains(Used.Value) Then Cmd.Parameters.AddWithValue(Used.Value, DBNull.Value)
                Next
                Using Rdr As SqliteDataReader = Cmd.ExecuteReader()
                    Do
                        If Rdr.FieldCount > 0 Then WriteResultSet(Rdr, W, DoneToken)
                    Loop While Rdr.NextResult()
                    Dim Affected As Integer = Rdr.RecordsAffected
                    If Sql.RowCountVariable IsNot Nothing Then
                        Dim Target = Params.FirstOrDefault(Function(p) String.Equals(p.Name, Sql.RowCountVariable, StringComparison.OrdinalIgnoreCase))
                        If Target IsNot Nothing Then Target.Value = CLng(Math.Max(Affected, 0))
                    End If
                    If Affected >= 0 Then
                        WriteDone(W, DoneToken, &H10 Or If(InProc, 1, 0), &HC3, Affected)
                    ElseIf Not InProc Then
                        WriteDone(W, DoneToken, 0, 0, 0)
                    End If
                End Using
            End Using
            Return Nothing
        Catch ex As Exception When TypeOf ex Is SqliteException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is FormatException
            WriteError(W, ex.Message)
            If InProc Then WriteDone(W, &HFF, 2, 0, 0)
            Return ex.Message
        End Try
    End Function

    ' ---------------------------------------------------------------- result sets

    Private Enum ColKind
        BigInt
        Int
        SmallInt
        TinyInt
        Bit
        Float
        NVarChar
        DateTime2
        DateTimeOffset
    End Enum

    Private Shared Function KindOf(ByVal DeclType As String) As ColKind
        Dim T As String = DeclType.ToLowerInvariant()
        If T.StartsWith("bigint") OrElse T = "integer" Then Return ColKind.BigInt
        If T.StartsWith("int") Then Return ColKind.Int
        If T.StartsWith("smallint") Then Return ColKind.SmallInt
        If T.StartsWith("tinyint") Then Return ColKind.TinyInt
        If T.StartsWith("bit") Then Return ColKind.Bit
        ' Decimal, numeric and money columns are reported and sent as 8-byte floats, so the client
        ' reads a Double, whereas SQL Server sends these columns as decimal or money.
        If T.StartsWith("float") OrElse T.StartsWith("real") OrElse T.StartsWith("decimal") OrElse T.StartsWith("numeric") OrElse T.StartsWith("money") Then Return ColKind.Float
        If T.StartsWith("datetimeoffset") Then Return ColKind.DateTimeOffset
        If T.StartsWith("date") OrElse T.StartsWith("smalldatetime") Then Return ColKind.DateTime2
        Return ColKind.NVarChar
    End Function

    Private Shared Sub WriteResultSet(ByVal Rdr As SqliteDataReader, ByVal W As BinaryWriter, ByVal DoneToken As Byte)
        Dim Rows As New List(Of Object())
        Dim Kinds(Rdr.FieldCount - 1) As ColKind
        ' Types come from the declared columns, read on the first row (an expression has its type
        ' only there); an empty result is typed without a row, as text where SQLite can't tell.
        Dim HasRow As Boolean = Rdr.Read()
        For I As Integer = 0 To Rdr.FieldCount - 1
            Dim Decl As String = "nvarchar"
            Try
                Decl = Rdr.GetDataTypeName(I)
            Catch ex As InvalidOperationException
            End Try
            Kinds(I) = KindOf(Decl)
        Next
        While HasRow
            Dim Values(Rdr.FieldCount - 1) As Object
            Rdr.GetValues(Values)
            Rows.Add(Values)
            HasRow = Rdr.Read()
        End While

        W.Write(CByte(&H81)) : W.Write(CUShort(Rdr.FieldCount))
        For I As Integer = 0 To Rdr.FieldCount - 1
            W.Write(0) : W.Write(CUShort(1))
            Select Case Kinds(I)
                Case ColKind.BigInt : W.Write(New Byte() {&H26, 8})
                Case ColKind.Int : W.Write(New Byte() {&H26, 4})
                Case ColKind.SmallInt : W.Write(New Byte() {&H26, 2})
                Case ColKind.TinyInt : W.Write(New Byte() {&H26, 1})
                Case ColKind.Bit : W.Write(New Byte() {&H68, 1})
                Case ColKind.Float : W.Write(New Byte() {&H6D, 8})
                Case ColKind.DateTime2 : W.Write(New Byte() {&H2A, 7})
                Case ColKind.DateTimeOffset : W.Write(New Byte() {&H2B, 7})
                ' Every column not classified above goes out as nvarchar of 8000 bytes, so char,
                ' varchar and uniqueidentifier columns reach the client as nvarchar, unlike SQL
                ' Server, which reports each column's declared type.
                Case Else : W.Write(CByte(&HE7)) : W.Write(CUShort(8000)) : W.Write(Collation)
            End Select
            Dim Name As String = Rdr.GetName(I)
            W.Write(CByte(Name.Length)) : W.Write(Encoding.Unicode.GetBytes(Name))
        Next
        For Each Values In Rows
            W.Write(CByte(&HD1))
            For I As Integer = 0 To Values.Length - 1
                WriteValue(W, Kinds(I), Values(I))
            Next
        Next
        WriteDone(W, DoneToken, &H11, &HC1, Rows.Count)
    End Sub

    Private Shared Sub WriteValue(ByVal W As BinaryWriter, ByVal Kind As ColKind, ByVal Value As Object)
        If Value Is Nothing OrElse IsDBNull(Value) Then
            If Kind = ColKind.NVarChar Then W.Write(CUShort(&HFFFF)) Else W.Write(CByte(0))
            Return
        End If
        Select Case Kind
            Case ColKind.BigInt : W.Write(CByte(8)) : W.Write(Convert.ToInt64(Value))
            Case ColKind.Int : W.Write(CByte(4)) : W.Write(Convert.ToInt32(Value))
            Case ColKind.SmallInt : W.Write(CByte(2)) : W.Write(Convert.ToInt16(Value))
            Case ColKind.TinyInt : W.Write(CByte(1)) : W.Write(Convert.ToByte(Value))
            Case ColKind.Bit : W.Write(CByte(1)) : W.Write(CByte(If(Convert.ToInt64(Value) <> 0, 1, 0)))
            Case ColKind.Float : W.Write(CByte(8)) : W.Write(Convert.ToDouble(Value))
            Case ColKind.DateTime2
                Dim Text As String = Convert.ToString(Value, CultureInfo.InvariantCulture)
                Dim D As DateTime = If(HasOffset(Text), DateTimeOffset.Parse(Text, CultureInfo.InvariantCulture).DateTime, DateTime.Parse(Text, CultureInfo.InvariantCulture))
                W.Write(CByte(8)) : WriteDateTime2(W, D)
            Case ColKind.DateTimeOffset
                Dim Dto As DateTimeOffset = DateTimeOffset.Parse(Convert.ToString(Value, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal)
                W.Write(CByte(10)) : WriteDateTime2(W, Dto.UtcDateTime) : W.Write(CShort(Dto.Offset.TotalMinutes))
            Case Else
                Dim Bytes As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(Value, CultureInfo.InvariantCulture))
                W.Write(CUShort(Bytes.Length)) : W.Write(Bytes)
        End Select
    End Sub

    Private Shared Function HasOffset(ByVal Text As String) As Boolean
        Return Regex.IsMatch(Text, "([+-]\d\d:\d\d|Z)$")
    End Function

    ''' <summary>Time of day in 100 ns (5 bytes), then days since 0001-01-01 (3 bytes).</summary>
    Private Shared Sub WriteDateTime2(ByVal W As BinaryWriter, ByVal D As DateTime)
        W.Write(BitConverter.GetBytes(D.TimeOfDay.Ticks), 0, 5)
        W.Write(BitConverter.GetBytes(CInt(D.Date.Ticks \ TimeSpan.TicksPerDay)), 0, 3)
    End Sub

    ' ---------------------------------------------------------------- parameters

    Private Shared Function ReadParam(ByVal R As BinaryReader) As RpcParam
        Dim Prm As New RpcParam
        Prm.Name = Encoding.Unicode.GetString(R.ReadBytes(R.ReadByte() * 2))
        Prm.IsOutput = (R.ReadByte() And 1) <> 0
        Dim TypeStart As Long = R.BaseStream.Position
        Dim T As Byte = R.ReadByte()
        Dim MaxLen As Integer = 0
        Dim Scale As Integer = 0
        Dim Fixed As Integer = -1
        Select Case T
            Case &H30, &H32 : Fixed = 1
            Case &H34 : Fixed = 2
            Case &H38, &H3A, &H3B, &H7A : Fixed = 4
            Case &H3C, &H3D, &H3E, &H7F : Fixed = 8
            Case &H1F : Fixed = 0
            Case &H26, &H68, &H6D, &H6F, &H24, &H6E : MaxLen = R.ReadByte()
            Case &H6A, &H6C : MaxLen = R.ReadByte() : R.ReadByte() : Scale = R.ReadByte()
            Case &H28
            Case &H29, &H2A, &H2B : Scale = R.ReadByte()
            Case &HA7, &HAF, &HE7, &HEF : MaxLen = R.ReadUInt16() : R.ReadBytes(5)
            Case &HA5, &HAD : MaxLen = R.ReadUInt16()
            Case Else : Throw New InvalidDataException("parameter type " & T)
        End Select
        Dim TypeEnd As Long = R.BaseStream.Position
        R.BaseStream.Position = TypeStart
        Prm.TypeInfo = R.ReadBytes(CInt(TypeEnd - TypeStart))

        Dim Data As Byte()
        If Fixed >= 0 Then
            Data = R.ReadBytes(Fixed)
            Prm.RawValue = Data
        ElseIf T >= &HA5 AndAlso MaxLen = &HFFFF Then
            Dim Total As ULong = R.ReadUInt64()
            Dim Plp As New MemoryStream
            If Total <> ULong.MaxValue Then
                Do
                    Dim Chunk As Integer = R.ReadInt32()
                    If Chunk = 0 Then Exit Do
                    Plp.Write(R.ReadBytes(Chunk), 0, Chunk)
                Loop
            End If
            Data = If(Total = ULong.MaxValue, Nothing, Plp.ToArray())
            Prm.RawValue = New Byte() {&HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF}
        ElseIf T >= &HA5 Then
            Dim Length As Integer = R.ReadUInt16()
            Data = If(Length = &HFFFF, Nothing, R.ReadBytes(Length))
            Prm.RawValue = BitConverter.GetBytes(CUShort(Length)).Concat(If(Data, New Byte() {})).ToArray()
        Else
            Dim Length As Integer = R.ReadByte()
            Data = If(Length = 0, Nothing, R.ReadBytes(Length))
            Prm.RawValue = New Byte() {CByte(Length)}.Concat(If(Data, New Byte() {})).ToArray()
        End If
        If Data IsNot Nothing Then Prm.Value = DecodeValue(T, Data, Scale)
        Return Prm
    End Function

    Private Shared Function DecodeValue(ByVal T As Byte, ByVal Data As Byte(), ByVal Scale As Integer) As Object
        Select Case T
            Case &H30, &H34, &H38, &H7F, &H26
                Select Case Data.Length
                    Case 1 : Return CLng(Data(0))
                    Case 2 : Return CLng(BitConverter.ToInt16(Data, 0))
                    Case 4 : Return CLng(BitConverter.ToInt32(Data, 0))
                    Case Else : Return BitConverter.ToInt64(Data, 0)
                End Select
            Case &H32, &H68 : Return CLng(If(Data(0) <> 0, 1, 0))
            Case &H3B, &H3E, &H6D : Return If(Data.Length = 4, CDbl(BitConverter.ToSingle(Data, 0)), BitConverter.ToDouble(Data, 0))
            Case &H3D, &H3A, &H6F
                Dim D As DateTime
                If Data.Length = 4 Then
                    D = New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(Data, 0)).AddMinutes(BitConverter.ToUInt16(Data, 2))
                Else
                    D = New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(Data, 0)).AddTicks(CLng(BitConverter.ToUInt32(Data, 4)) * TimeSpan.TicksPerSecond \ 300)
                End If
                Return D.ToString(DateFormat, CultureInfo.InvariantCulture)
            Case &H28 : Return ReadDate(Data, 0).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            Case &H29 : Return New DateTime(ReadTime(Data, Data.Length, Scale)).ToString("HH:mm:ss.fffffff", CultureInfo.InvariantCulture)
            Case &H2A
                Return ReadDate(Data, Data.Length - 3).AddTicks(ReadTime(Data, Data.Length - 3, Scale)).ToString(DateFormat, CultureInfo.InvariantCulture)
            Case &H2B
                Dim Utc As DateTime = ReadDate(Data, Data.Length - 5).AddTicks(ReadTime(Data, Data.Length - 5, Scale))
                Dim Offset As TimeSpan = TimeSpan.FromMinutes(BitConverter.ToInt16(Data, Data.Length - 2))
                Return New DateTimeOffset(Utc.Add(Offset), Offset).ToString(DateFormat & " zzz", CultureInfo.InvariantCulture)
            Case &H6A, &H6C
                Dim Mag(15) As Byte
                Array.Copy(Data, 1, Mag, 0, Data.Length - 1)
                Dim Value As New Decimal(BitConverter.ToInt32(Mag, 0), BitConverter.ToInt32(Mag, 4), BitConverter.ToInt32(Mag, 8), Data(0) = 0, CByte(Scale))
                Return CDbl(Value)
            Case &HE7, &HEF : Return Encoding.Unicode.GetString(Data)
            Case &HA7, &HAF : Return Encoding.Latin1.GetString(Data)
            Case &H24 : Return New Guid(Data).ToString()
            Case Else : Return Data
        End Select
    End Function

    Private Shared Function ReadDate(ByVal Data As Byte(), ByVal Offset As Integer) As DateTime
        Return New DateTime((CLng(Data(Offset)) Or CLng(Data(Offset + 1)) << 8 Or CLng(Data(Offset + 2)) << 16) * TimeSpan.TicksPerDay)
    End Function

    Private Shared Function ReadTime(ByVal Data As Byte(), ByVal Length As Integer, ByVal Scale As Integer) As Long
        Dim Units As Long = 0
        For I As Integer = Length - 1 To 0 Step -1
            Units = Units << 8 Or Data(I)
        Next
        Return Units * CLng(Math.Pow(10, 7 - Scale))
    End Function

    ''' <summary>An output parameter's value in the type the client sent it with.</summary>
    Private Shared Function EncodeParamValue(ByVal Prm As RpcParam) As Byte()
        If Prm.Value Is Nothing Then Return Prm.RawValue
        Select Case Prm.TypeInfo(0)
            Case &H26
                Dim Bytes As Byte() = BitConverter.GetBytes(Convert.ToInt64(Prm.Value))
                Return New Byte() {Prm.TypeInfo(1)}.Concat(Bytes.Take(Prm.TypeInfo(1))).ToArray()
            Case &H38 : Return BitConverter.GetBytes(Convert.ToInt32(Prm.Value))
            Case &H7F : Return BitConverter.GetBytes(Convert.ToInt64(Prm.Value))
            Case &HE7
                Dim Bytes As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(Prm.Value, CultureInfo.InvariantCulture))
                Return BitConverter.GetBytes(CUShort(Bytes.Length)).Concat(Bytes).ToArray()
            Case Else : Return Prm.RawValue
        End Select
    End Function

End Class

Friend Module Extensions
    <System.Runtime.CompilerServices.Extension()>
    Friend Function Apply(ByVal Cmd As SqliteCommand, ByVal Action As Action(Of SqliteCommand)) As SqliteCommand
        Action(Cmd)
        Return Cmd
    End Function
End Module
