' Stand-in for SQL Server. It speaks as much TDS 7.4 as System.Data.SqlClient needs with
' Encrypt=False (pre-login, login, SQL batches, RPC requests) on 127.0.0.1 and hands each
' statement to PostgreSQL. Settings: SQLSERVER_PORT (1433), SQLSERVER_PG, the Npgsql
' connection string of the PostgreSQL database, and SQLSERVER_SQL, the files of the database's
' own SQL, whose spelling of the names the result columns take.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Module Program

	Private PgConnString As String
	Private DbSpellings As Dictionary(Of String, String)

	' Token and type codes of TDS
	Private Const INTN As Byte = &H26, BITN As Byte = &H68, FLTN As Byte = &H6D, DATETIMN As Byte = &H6F, DECIMALN As Byte = &H6A, NUMERICN As Byte = &H6C
	Private Const BIGVARBINARY As Byte = &HA5, BIGBINARY As Byte = &HAD, BIGVARCHAR As Byte = &HA7, BIGCHAR As Byte = &HAF, NVARCHAR As Byte = &HE7, NCHAR As Byte = &HEF
	Private Const DONE As Byte = &HFD, DONEPROC As Byte = &HFE, DONEINPROC As Byte = &HFF
	Private Const DONE_MORE As Short = &H1, DONE_ERROR As Short = &H2, DONE_COUNT As Short = &H10, DONE_ATTN As Short = &H20
	Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
	Private ReadOnly Epoch As New Date(1900, 1, 1)

	''' <summary>A parameter of an RPC request, with the TYPE_INFO bytes that the client sent.</summary>
	Private Class RpcParam
		Public Name As String
		Public IsOutput As Boolean
		Public TypeInfo As Byte()
		Public Type As Byte
		Public MaxLen As Integer
		Public Scale As Byte
		Public Value As Object
	End Class

	Sub Main()
		Dim Port As Integer = CInt(If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "1433"))
		PgConnString = If(Environment.GetEnvironmentVariable("SQLSERVER_PG"), "Host=/var/run/postgresql;Username=root;Database=fidelity")
		Dim SqlFiles As String() = If(Environment.GetEnvironmentVariable("SQLSERVER_SQL"), "").Split(Path.PathSeparator, StringSplitOptions.RemoveEmptyEntries)
		DbSpellings = Spellings(String.Join(vbLf, SqlFiles.Select(AddressOf File.ReadAllText)))
		Dim Listener As New TcpListener(IPAddress.Loopback, Port)
		Listener.Start()
		Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:{0}", Port)
		Do
			Dim Client As TcpClient = Listener.AcceptTcpClient()
			Dim Worker As New Threading.Thread(Sub() Serve(Client)) With {.IsBackground = True}
			Worker.Start()
		Loop
	End Sub

	Private Sub Serve(Client As TcpClient)
		Try
			Using Stream As NetworkStream = Client.GetStream(), Pg As New NpgsqlConnection(PgConnString)
				Pg.Open()
				Do
					Dim Type As Byte, Status As Byte
					Dim Msg As Byte() = ReadMessage(Stream, Type, Status)
					If Msg Is Nothing Then Exit Do
					Dim Out As New BinaryWriter(New MemoryStream, Encoding.Unicode)
					' reset flag of a pooled connection: nothing is kept between requests, so only acknowledge it
					If (Status And &H8) <> 0 Then EnvChange(Out, 18, New Byte() {0}, New Byte() {0})
					' Message types other than these five, such as the transaction manager
					' requests that SqlTransaction sends, get an empty reply and are not acted on,
					' where SQL Server would begin, commit or roll back.
					Select Case Type
						Case &H12 : Out.Write(PreLoginResponse())
						' The login packet is not read: any user name and password are accepted
						' and the database is always the one of SQLSERVER_PG, unlike SQL Server,
						' which checks the credentials and opens the requested InitialCatalog.
						Case &H10 : Login(Out, Pg.Database)
						Case &H1 : Batch(Out, Pg, Msg)
						Case &H3 : Rpc(Out, Pg, Msg)
						' An attention is acknowledged at once and nothing is cancelled, since
						' each request has already run to the end before the next message is read;
						' SQL Server would stop the running batch.
						Case &H6 : WriteDone(Out, DONE, DONE_ATTN, 0)
					End Select
					Send(Stream, CType(Out.BaseStream, MemoryStream).ToArray())
				Loop
			End Using
		Catch ex As Exception
			' the client went away, or sent what the stand-in does not speak: that connection ends
			If TypeOf ex IsNot IOException Then Console.WriteLine(ex)
		Finally
			Client.Close()
		End Try
	End Sub

#Region "Packets"
	Private Function ReadExact(Stream As Stream, Count As Integer) As Byte()
		Dim Buf(Count - 1) As Byte
		Dim Got As Integer = 0
		While Got < Count
			Dim N As Integer = Stream.Read(Buf, Got, Count - Got)
			If N = 0 Then Return Nothing
			Got += N
		End While
		Return Buf
	End Function

	' Reads the packets of one message up to the one that ends it
	Private Function ReadMessage(Stream As Stream, ByRef Type As Byte, ByRef Status As Byte) As Byte()
		Dim Msg As New MemoryStream
		Dim First As Boolean = True
		Do
			Dim Header As Byte() = ReadExact(Stream, 8)
			If Header Is Nothing Then Return Nothing
			Type = Header(0)
			If First Then Status = Header(1)
			First = False
			Dim Body As Byte() = ReadExact(Stream, (CInt(Header(2)) << 8 Or Header(3)) - 8)
			If Body Is Nothing Then Return Nothing
			Msg.Write(Body, 0, Body.Length)
			If (Header(1) And 1) <> 0 Then Return Msg.ToArray()
		Loop
	End Function

	Private Sub Send(Stream As Stream, Data As Byte())
		Const Size As Integer = 4096 - 8
		Dim Pos As Integer = 0, PacketId As Byte = 1
		Do
			Dim Len As Integer = Math.Min(Size, Data.Length - Pos)
			Dim Last As Boolean = Pos + Len >= Data.Length
			Dim Header As Byte() = {4, If(Last, 1, 0), CByte((Len + 8) >> 8), CByte((Len + 8) And &HFF), 0, 0, PacketId, 0}
			Stream.Write(Header, 0, 8)
			Stream.Write(Data, Pos, Len)
			Pos += Len
			PacketId = CByte((PacketId + 1) And &HFF)
			If Last Then Exit Do
		Loop
	End Sub
#End Region

#Region "Pre-login and login"
	' VERSION, ENCRYPTION (not supported), INSTOPT and MARS (off)
	Private Function PreLoginResponse() As Byte()
		Return New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
			16, 0, 7, &HD0, 0, 0, 2, 0, 0}
	End Function

	Private Sub Login(Out As BinaryWriter, Database As String)
		EnvChange(Out, 1, BVarChar(Database), BVarChar(Database))
		EnvChange(Out, 7, New Byte() {5}.Concat(Collation).ToArray(), New Byte() {0})
		' The packet size the client asks for at login is not read; 4096 is announced and always
		' used, whereas SQL Server takes the client's size.
		EnvChange(Out, 4, BVarChar("4096"), BVarChar("4096"))
		Dim Ack As New BinaryWriter(New MemoryStream, Encoding.Unicode)
		Ack.Write(CByte(1))
		Ack.Write(New Byte() {&H74, 0, 0, 4})
		Ack.Write(BVarChar("Microsoft SQL Server"))
		Ack.Write(New Byte() {16, 0, 7, &HD0})
		WriteToken(Out, &HAD, Ack)
		WriteDone(Out, DONE, 0, 0)
	End Sub

	Private Sub EnvChange(Out As BinaryWriter, Type As Byte, NewValue As Byte(), OldValue As Byte())
		Dim Body As New BinaryWriter(New MemoryStream)
		Body.Write(Type)
		Body.Write(NewValue)
		Body.Write(OldValue)
		WriteToken(Out, &HE3, Body)
	End Sub

	Private Sub WriteToken(Out As BinaryWriter, Token As Byte, Body As BinaryWriter)
		Dim Bytes As Byte() = CType(Body.BaseStream, MemoryStream).ToArray()
		Out.Write(Token)
		Out.Write(CUShort(Bytes.Length))
		Out.Write(Bytes)
	End Sub

	Private Function BVarChar(S As String) As Byte()
		Dim Chars As Byte() = Encoding.Unicode.GetBytes(S)
		Dim Result(Chars.Length) As Byte
		Result(0) = CByte(S.Length)
		Chars.CopyTo(Result, 1)
		Return Result
	End Function
#End Region

#Region "Requests"
	Private Sub Batch(Out As BinaryWriter, Pg As NpgsqlConnection, Msg As Byte())
		Dim Start As Integer = BitConverter.ToInt32(Msg, 0)
		Run(Out, Pg, Encoding.Unicode.GetString(Msg, Start, Msg.Length - Start), Nothing, Nothing, DONE, DONE)
	End Sub

	Private Sub Rpc(Out As BinaryWriter, Pg As NpgsqlConnection, Msg As Byte())
		Dim R As New BinaryReader(New MemoryStream(Msg), Encoding.Unicode)
		R.BaseStream.Position = R.ReadInt32()
		Dim NameLen As UShort = R.ReadUInt16()
		Dim ProcName As String
		If NameLen = &HFFFF Then
			ProcName = If(R.ReadUInt16() = 10, "sp_executesql", "")
		Else
			ProcName = New String(R.ReadChars(NameLen))
		End If
		R.ReadUInt16()
		Dim Params As New List(Of RpcParam)
		While R.BaseStream.Position < R.BaseStream.Length
			Params.Add(ReadParam(R))
		End While

		If ProcName.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
			' @stmt, @params, then the values: each @name of the statement becomes $n
			Dim Values As List(Of RpcParam) = Params.Skip(2).ToList()
			Dim Sql As String = Regex.Replace(CStr(Params(0).Value), "@(\w+)", Function(M)
																			   Dim I As Integer = Values.FindIndex(Function(P) P.Name.Equals(M.Value, StringComparison.OrdinalIgnoreCase))
																			   Return If(I < 0, M.Value, "$" & (I + 1))
																		   End Function)
			Run(Out, Pg, Sql, Values, Nothing, DONEINPROC, DONEPROC)
		Else
			' a named procedure is the PostgreSQL function of that name, called with named arguments
			Dim Args As IEnumerable(Of String) = Params.Select(Function(P, I) P.Name.TrimStart("@"c) & " => $" & (I + 1))
			' Since Outputs is never Nothing for a named procedure, only output parameters come
			' back: rows the function returns are not sent as result sets, and no row count or
			' return status is sent, unlike SQL Server.
			Run(Out, Pg, String.Format("SELECT * FROM {0}({1})", ProcName, String.Join(", ", Args)), Params, Params.Where(Function(P) P.IsOutput).ToList(), DONEINPROC, DONEPROC)
		End If
	End Sub

	''' <summary>
	''' Runs Sql on PostgreSQL and writes its result sets, or, when Outputs is given, the values of
	''' the output parameters taken from the columns of the same names of the first row.
	''' </summary>
	Private Sub Run(Out As BinaryWriter, Pg As NpgsqlConnection, Sql As String, Params As List(Of RpcParam), Outputs As List(Of RpcParam), InnerDone As Byte, FinalDone As Byte)
		Dim Buffer As New BinaryWriter(New MemoryStream, Encoding.Unicode)
		Dim Status As Short = 0, Count As Long = 0
		Try
			Using Cmd As New NpgsqlCommand(Translate(Sql), Pg)
				If Params IsNot Nothing Then
					For Each P As RpcParam In Params
						Cmd.Parameters.Add(New NpgsqlParameter With {.NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Unknown, .Value = ToPgText(P.Value)})
					Next
				End If
				Using Reader As NpgsqlDataReader = Cmd.ExecuteReader()
					If Outputs IsNot Nothing Then
						If Reader.Read() Then
							For Each P As RpcParam In Outputs
								WriteReturnValue(Buffer, P, Params.IndexOf(P), Reader(Reader.GetOrdinal(P.Name.TrimStart("@"c))))
							Next
						End If
					Else
						Do
							If Reader.FieldCount > 0 Then WriteResultSet(Buffer, Reader, InnerDone, Spellings(Sql))
						Loop While Reader.NextResult()
						If Reader.RecordsAffected >= 0 Then Status = DONE_COUNT : Count = Reader.RecordsAffected
					End If
				End Using
			End Using
		Catch ex As PostgresException
			WriteError(Buffer, ex.MessageText)
			Status = DONE_ERROR
		End Try
		Out.Write(CType(Buffer.BaseStream, MemoryStream).ToArray())
		WriteDone(Out, FinalDone, Status, Count)
	End Sub

	' The few rewrites that the library's T-SQL needs on PostgreSQL
	Private Function Translate(Sql As String) As String
		Sql = Regex.Replace(Sql, "VARCHAR\s*\(\s*MAX\s*\)", "TEXT", RegexOptions.IgnoreCase)
		Sql = Regex.Replace(Sql, "\bISNULL\s*\(", "COALESCE(", RegexOptions.IgnoreCase)
		Dim Top As Match = Regex.Match(Sql, "\bTOP\s+(\d+)\s+", RegexOptions.IgnoreCase)
		If Top.Success Then Sql = Sql.Remove(Top.Index, Top.Length).TrimEnd().TrimEnd(";"c) & " LIMIT " & Top.Groups(1).Value
		Return Sql
	End Function

	' Each name that Sql writes, by its spelling there without regard to case; comments and strings left out
	Private Function Spellings(Sql As String) As Dictionary(Of String, String)
		Dim Names As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
		For Each M As Match In Regex.Matches(Regex.Replace(Sql, "--[^\n]*|'[^']*'", " "), "[A-Za-z_]\w*")
			Names.TryAdd(M.Value, M.Value)
		Next
		Return Names
	End Function

	' A value as untyped text, which PostgreSQL types from where it is used; Booleans as 1 and 0
	Private Function ToPgText(Value As Object) As Object
		If Value Is Nothing Then Return DBNull.Value
		If TypeOf Value Is Boolean Then Return If(CBool(Value), "1", "0")
		If TypeOf Value Is Date Then Return CDate(Value).ToString("yyyy-MM-dd HH:mm:ss.fff")
		If TypeOf Value Is Byte() Then Return "\x" & Convert.ToHexString(CType(Value, Byte()))
		Return Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture)
	End Function
#End Region

#Region "Reading values"
	Private Function ReadParam(R As BinaryReader) As RpcParam
		Dim P As New RpcParam
		P.Name = New String(R.ReadChars(R.ReadByte()))
		P.IsOutput = (R.ReadByte() And 1) <> 0
		Dim Start As Long = R.BaseStream.Position
		P.Type = R.ReadByte()
		Select Case P.Type
			Case INTN, BITN, FLTN, DATETIMN
				P.MaxLen = R.ReadByte()
			Case DECIMALN, NUMERICN
				P.MaxLen = R.ReadByte()
				R.ReadByte()
				P.Scale = R.ReadByte()
			Case BIGVARBINARY, BIGBINARY
				P.MaxLen = R.ReadUInt16()
			Case BIGVARCHAR, BIGCHAR, NVARCHAR, NCHAR
				P.MaxLen = R.ReadUInt16()
				R.ReadBytes(5)
			Case Else
				' Parameters of other types, such as uniqueidentifier, date or datetime2, throw
				' here and end the connection, whereas SQL Server accepts them.
				Throw New NotSupportedException("TDS type " & P.Type)
		End Select
		Dim Pos As Long = R.BaseStream.Position
		R.BaseStream.Position = Start
		P.TypeInfo = R.ReadBytes(CInt(Pos - Start))
		P.Value = ReadValue(R, P)
		Return P
	End Function

	Private Function ReadValue(R As BinaryReader, P As RpcParam) As Object
		Dim Bytes As Byte()
		Select Case P.Type
			Case BIGVARBINARY, BIGBINARY, BIGVARCHAR, BIGCHAR, NVARCHAR, NCHAR
				If P.MaxLen = &HFFFF Then
					Bytes = ReadPlp(R)
				Else
					Dim Len As UShort = R.ReadUInt16()
					Bytes = If(Len = &HFFFF, Nothing, R.ReadBytes(Len))
				End If
				If Bytes Is Nothing Then Return Nothing
				Select Case P.Type
					Case NVARCHAR, NCHAR : Return Encoding.Unicode.GetString(Bytes)
					Case BIGVARCHAR, BIGCHAR : Return Encoding.Latin1.GetString(Bytes)
					Case Else : Return Bytes
				End Select
		End Select
		Dim Size As Byte = R.ReadByte()
		If Size = 0 Then Return Nothing
		Bytes = R.ReadBytes(Size)
		Select Case P.Type
			Case INTN
				Select Case Size
					Case 1 : Return Bytes(0)
					Case 2 : Return BitConverter.ToInt16(Bytes, 0)
					Case 4 : Return BitConverter.ToInt32(Bytes, 0)
					Case Else : Return BitConverter.ToInt64(Bytes, 0)
				End Select
			Case BITN : Return Bytes(0) <> 0
			Case FLTN : Return If(Size = 4, CDbl(BitConverter.ToSingle(Bytes, 0)), BitConverter.ToDouble(Bytes, 0))
			Case DECIMALN, NUMERICN
				Dim Value As New Decimal(BitConverter.ToInt32(Bytes, 1), If(Size > 5, BitConverter.ToInt32(Bytes, 5), 0), If(Size > 9, BitConverter.ToInt32(Bytes, 9), 0), Bytes(0) = 0, P.Scale)
				Return Value
			Case Else
				' DATETIME, to whole milliseconds as SQL Server shows it
				Return Epoch.AddDays(BitConverter.ToInt32(Bytes, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(Bytes, 4) / 0.3))
		End Select
	End Function

	Private Function ReadPlp(R As BinaryReader) As Byte()
		If R.ReadUInt64() = ULong.MaxValue Then Return Nothing
		Dim Data As New MemoryStream
		Do
			Dim Chunk As Integer = R.ReadInt32()
			If Chunk = 0 Then Return Data.ToArray()
			Data.Write(R.ReadBytes(Chunk), 0, Chunk)
		Loop
	End Function
#End Region

#Region "Writing tokens"
	Private Sub WriteDone(Out As BinaryWriter, Token As Byte, Status As Short, Count As Long)
		Out.Write(Token)
		Out.Write(Status)
		Out.Write(0S)
		Out.Write(Count)
	End Sub

	Private Sub WriteError(Out As BinaryWriter, Message As String)
		Dim Body As New BinaryWriter(New MemoryStream, Encoding.Unicode)
		' Every PostgreSQL error is sent as number 50000, state 1, severity 16, so
		' SqlException.Number never gives SQL Server's own error numbers.
		Body.Write(50000)
		Body.Write(CByte(1))
		Body.Write(CByte(16))
		Body.Write(CUShort(Message.Length))
		Body.Write(Message.ToCharArray())
		Body.Write(BVarChar("SqlServer"))
		Body.Write(CByte(0))
		Body.Write(1)
		WriteToken(Out, &HAA, Body)
	End Sub

	Private Sub WriteReturnValue(Out As BinaryWriter, P As RpcParam, Ordinal As Integer, Value As Object)
		Out.Write(CByte(&HAC))
		Out.Write(CUShort(Ordinal))
		Out.Write(BVarChar(P.Name))
		Out.Write(CByte(1))
		Out.Write(0)
		Out.Write(CUShort(1))
		Out.Write(P.TypeInfo)
		WriteValue(Out, P.Type, P.MaxLen, P.Scale, Value)
	End Sub

	''' <summary>
	''' COLMETADATA, a ROW for each row and a DONE with the row count. A column is named as the
	''' statement (Names) writes it, else as the database's own SQL does, as SQL Server names it.
	''' </summary>
	Private Sub WriteResultSet(Out As BinaryWriter, Reader As NpgsqlDataReader, DoneToken As Byte, Names As Dictionary(Of String, String))
		Dim Columns = Reader.GetColumnSchema()
		Dim Types(Reader.FieldCount - 1) As Byte, MaxLens(Reader.FieldCount - 1) As Integer, Scales(Reader.FieldCount - 1) As Byte
		Out.Write(CByte(&H81))
		Out.Write(CUShort(Reader.FieldCount))
		For I As Integer = 0 To Reader.FieldCount - 1
			Out.Write(0)
			Out.Write(CUShort(1))
			Select Case Type.GetTypeCode(Reader.GetFieldType(I))
				Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64
					Types(I) = INTN : MaxLens(I) = Runtime.InteropServices.Marshal.SizeOf(Reader.GetFieldType(I))
				Case TypeCode.Boolean : Types(I) = BITN : MaxLens(I) = 1
				' Real columns are described as 8-byte float, so the client reads a Double where
				' SQL Server would give a Single for real.
				Case TypeCode.Single, TypeCode.Double : Types(I) = FLTN : MaxLens(I) = 8
				Case TypeCode.Decimal : Types(I) = DECIMALN : MaxLens(I) = 17 : Scales(I) = CByte(If(Columns(I).NumericScale, 4))
				Case TypeCode.DateTime : Types(I) = DATETIMN : MaxLens(I) = 8
				Case Else
					If Reader.GetFieldType(I) Is GetType(Byte()) Then
						Types(I) = BIGVARBINARY : MaxLens(I) = 8000
					Else
						' Text and any other unmatched type are described as nvarchar(max), and
						' decimals as precision 38, whatever the PostgreSQL column declares,
						' unlike SQL Server, which reports each column's declared type and length.
						Types(I) = NVARCHAR : MaxLens(I) = &HFFFF
					End If
			End Select
			Out.Write(Types(I))
			Select Case Types(I)
				Case DECIMALN : Out.Write(New Byte() {17, 38, Scales(I)})
				Case BIGVARBINARY : Out.Write(CUShort(MaxLens(I)))
				Case NVARCHAR : Out.Write(CUShort(MaxLens(I))) : Out.Write(Collation)
				Case Else : Out.Write(CByte(MaxLens(I)))
			End Select
			Dim Name As String = Reader.GetName(I), Written As String = Nothing
			If Names.TryGetValue(Name, Written) OrElse DbSpellings.TryGetValue(Name, Written) Then Name = Written
			Out.Write(BVarChar(Name))
		Next
		Dim Rows As Long = 0
		While Reader.Read()
			Out.Write(CByte(&HD1))
			For I As Integer = 0 To Reader.FieldCount - 1
				WriteValue(Out, Types(I), MaxLens(I), Scales(I), Reader.GetValue(I))
			Next
			Rows += 1
		End While
		WriteDone(Out, DoneToken, DONE_MORE Or DONE_COUNT, Rows)
	End Sub

	Private Sub WriteValue(Out As BinaryWriter, Type As Byte, MaxLen As Integer, Scale As Byte, Value As Object)
		Dim IsNull As Boolean = Value Is Nothing OrElse IsDBNull(Value)
		Select Case Type
			Case BIGVARBINARY, BIGBINARY, BIGVARCHAR, BIGCHAR, NVARCHAR, NCHAR
				Dim Bytes As Byte() = Nothing
				If Not IsNull Then
					Select Case Type
						Case NVARCHAR, NCHAR : Bytes = Encoding.Unicode.GetBytes(Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture))
						Case BIGVARCHAR, BIGCHAR : Bytes = Encoding.Latin1.GetBytes(Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture))
						Case Else : Bytes = CType(Value, Byte())
					End Select
				End If
				If MaxLen = &HFFFF Then
					' PLP: total length, one chunk and the terminator
					If Bytes Is Nothing Then Out.Write(ULong.MaxValue) : Return
					Out.Write(CULng(Bytes.Length))
					If Bytes.Length > 0 Then Out.Write(Bytes.Length) : Out.Write(Bytes)
					Out.Write(0)
				ElseIf Bytes Is Nothing Then
					Out.Write(UShort.MaxValue)
				Else
					Out.Write(CUShort(Bytes.Length))
					Out.Write(Bytes)
				End If
				Return
		End Select
		If IsNull Then Out.Write(CByte(0)) : Return
		Select Case Type
			Case INTN
				Out.Write(CByte(MaxLen))
				Select Case MaxLen
					Case 1 : Out.Write(Convert.ToByte(Value))
					Case 2 : Out.Write(Convert.ToInt16(Value))
					Case 4 : Out.Write(Convert.ToInt32(Value))
					Case Else : Out.Write(Convert.ToInt64(Value))
				End Select
			Case BITN : Out.Write(CByte(1)) : Out.Write(Convert.ToBoolean(Value))
			Case FLTN
				Out.Write(CByte(MaxLen))
				If MaxLen = 4 Then Out.Write(Convert.ToSingle(Value)) Else Out.Write(Convert.ToDouble(Value))
			Case DECIMALN, NUMERICN
				Dim D As Decimal = Math.Round(Convert.ToDecimal(Value), Scale)
				Dim Bits As Integer() = Decimal.GetBits(Decimal.Truncate(Math.Abs(D) * CDec(10 ^ Scale)))
				Out.Write(CByte(MaxLen))
				Out.Write(CByte(If(D < 0, 0, 1)))
				Dim Magnitude(15) As Byte
				For I As Integer = 0 To 2
					BitConverter.GetBytes(Bits(I)).CopyTo(Magnitude, I * 4)
				Next
				Out.Write(Magnitude, 0, MaxLen - 1)
			Case DATETIMN
				Dim D As Date = Convert.ToDateTime(Value)
				Out.Write(CByte(8))
				Out.Write(CInt((D.Date - Epoch).TotalDays))
				Out.Write(CUInt(Math.Round(D.TimeOfDay.Ticks / 10000 * 0.3)))
			Case Else
				Throw New NotSupportedException("TDS type " & Type)
		End Select
	End Sub
#End Region

End Module
