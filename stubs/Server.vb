' Stand-in for SQL Server, not a server to deploy: on 127.0.0.1:1433 it speaks as much TDS as
' System.Data.SqlClient uses for SalesDataProvider, accepts any login, and hands each statement
' to SQLite, which holds northwind.sql.
Public Module Server
	Private db As SqliteConnection

	Sub Main()
		Start()
		Console.WriteLine("SQL Server stand-in on 127.0.0.1:1433")
		Thread.Sleep(Timeout.Infinite)
	End Sub

	Public Sub Start()
		db = New SqliteConnection("Data Source=:memory:")
		db.Open()
		SqliteFunction.RegisterFunction(GetType(YearFunction))
		Dim sql As String = New StreamReader(GetType(Server).Assembly.GetManifestResourceStream("northwind.sql")).ReadToEnd()
		Call New SqliteCommand(sql, db).ExecuteNonQuery()
		Dim listener As New TcpListener(IPAddress.Loopback, 1433)
		listener.Start()
		Dim accept As New Thread(Sub()
			Do
				Call New Thread(AddressOf Serve) With {.IsBackground = True}.Start(listener.AcceptTcpClient())
			Loop
		End Sub)
		accept.IsBackground = True
		accept.Start()
	End Sub

	' Reads each message (packets up to one with the end bit) and answers it in one packet.
	Private Sub Serve(client As Object)
		Dim s As Stream = DirectCast(client, TcpClient).GetStream()
		Dim head(7) As Byte
		Try
			Do
				Dim msg As New MemoryStream()
				Do
					If Not Fill(s, head) Then Return
					Dim body(head(2) * 256 + head(3) - 9) As Byte
					Fill(s, body)
					msg.Write(body, 0, body.Length)
				Loop Until (head(1) And 1) = 1
				msg.Position = 0
				Dim w As New BinaryWriter(New MemoryStream())
				Select Case head(0)
					Case &H12 ' PRELOGIN: version, and encryption not supported
						w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
					Case &H10 ' LOGIN7: collation, LOGINACK for TDS 7.4, DONE
						w.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0, &HAD, 10, 0, 1, &H74, 0, 0, 4, 0, 0, 0, 0, 0})
						Done(w, 0, 0)
					Case &H3 ' RPC of sp_executesql
						Execute(New BinaryReader(msg), w)
				End Select
				Dim reply As Byte() = DirectCast(w.BaseStream, MemoryStream).ToArray()
				Dim n As Integer = reply.Length + 8
				s.Write(New Byte() {4, 1, CByte(n >> 8), CByte(n And 255), 0, 0, 1, 0}, 0, 8)
				s.Write(reply, 0, reply.Length)
			Loop
		Catch ex As IOException
		End Try
	End Sub

	Private Function Fill(s As Stream, buffer As Byte()) As Boolean
		Dim n As Integer = 0
		While n < buffer.Length
			Dim k As Integer = s.Read(buffer, n, buffer.Length - n)
			If k = 0 Then Return False
			n += k
		End While
		Return True
	End Function

	' Parameters: the statement, its declarations, then the values (NVARCHAR or INTN).
	Private Sub Execute(r As BinaryReader, w As BinaryWriter)
		r.BaseStream.Position = r.ReadInt32() + 6
		Dim cmd As New SqliteCommand("", db)
		Dim i As Integer = 0
		While r.BaseStream.Position < r.BaseStream.Length
			Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
			r.ReadByte()
			Dim value As Object
			If r.ReadByte() = &HE7 Then
				r.ReadBytes(7)
				value = Encoding.Unicode.GetString(r.ReadBytes(r.ReadUInt16()))
			Else
				r.ReadBytes(2)
				value = r.ReadInt32()
			End If
			' The second parameter, the declarations, is read but dropped, and values are bound by
			' name alone, unlike SQL Server, which types the values by those declarations.
			If i = 0 Then cmd.CommandText = value Else If i > 1 Then cmd.Parameters.AddWithValue(name, value)
			i += 1
		End While
		SyncLock db
			Using rd As SqliteDataReader = cmd.ExecuteReader()
				Dim text(rd.FieldCount - 1) As Boolean
				w.Write(CByte(&H81))
				w.Write(CShort(rd.FieldCount))
				For c As Integer = 0 To rd.FieldCount - 1
					text(c) = rd.GetFieldType(c) Is GetType(String)
					w.Write(0)
					w.Write(CShort(1)) ' nullable, so FLTN values carry their length
					' Every non-text column is declared as an 8-byte float, so integer or decimal
					' results reach the client as Double, unlike SQL Server, which sends each
					' column in its own type.
					w.Write(If(text(c), New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34}, New Byte() {&H6D, 8}))
					w.Write(CByte(rd.GetName(c).Length))
					w.Write(Encoding.Unicode.GetBytes(rd.GetName(c)))
				Next
				Dim rows As Long = 0
				While rd.Read()
					w.Write(CByte(&HD1))
					For c As Integer = 0 To rd.FieldCount - 1
						If text(c) Then
							Dim b As Byte() = Encoding.Unicode.GetBytes(rd.GetString(c))
							w.Write(CShort(b.Length))
							w.Write(b)
						Else
							w.Write(CByte(8))
							w.Write(Convert.ToDouble(rd(c)))
						End If
					Next
					rows += 1
				End While
				Done(w, &H10, rows)
			End Using
		End SyncLock
	End Sub

	Private Sub Done(w As BinaryWriter, status As Short, rows As Long)
		w.Write(CByte(&HFD))
		w.Write(status)
		w.Write(CShort(0))
		w.Write(rows)
	End Sub
End Module

<SqliteFunction(Name:="Year", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class YearFunction
	Inherits SqliteFunction

	Public Overrides Function Invoke(args As Object()) As Object
		Return Year(CDate(args(0)))
	End Function
End Class
