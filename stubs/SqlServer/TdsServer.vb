' Stand-in for Microsoft SQL Server: the part of TDS 7.4 that System.Data.SqlClient needs for
' ZenraVia (pre-login without encryption, login, SQL batches, stored-procedure calls), answered
' from SqlEngine.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class TdsServer
    Implements IDisposable

    ''' <summary>
    ''' Replies are split into packets of this fixed size, whatever packet size the client asked for
    ''' at login.
    ''' </summary>
    Private Const PacketSize As Integer = 4096
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly Engine As SqlEngine
    Private ReadOnly Listener As TcpListener
    Public ReadOnly Port As Integer

    ''' <summary>Listens on 127.0.0.1; port 0 takes a free one.</summary>
    Public Sub New(Engine As SqlEngine, Optional Port As Integer = 0)
        Me.Engine = Engine
        Listener = New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Me.Port = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Dim Accepting As New Threading.Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        Accepting.Start()
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Dim Client = Listener.AcceptTcpClient()
                Dim Serving As New Threading.Thread(Sub() Serve(Client)) With {.IsBackground = True}
                Serving.Start()
            Loop
        Catch Ex As Exception When TypeOf Ex Is SocketException OrElse TypeOf Ex Is ObjectDisposedException
        End Try
    End Sub

    Private Sub Serve(Client As TcpClient)
        Using Client
            Dim Stream = Client.GetStream()
            Try
                Do
                    Dim Type As Byte
                    Dim Message = ReadMessage(Stream, Type)
                    If Message Is Nothing Then Exit Do
                    Dim Reply As New TokenWriter
                    Try
                        Select Case Type
                            Case &H12 : Reply = PreLogin()
                            Case &H10 : Login(Reply)
                            Case &H1 : Batch(Message, Reply)
                            Case &H3 : Rpc(Message, Reply)
                            Case &H6 : Reply.Done(&HFD, &H20, 0)
                            Case Else : Reply.Done(&HFD, 0, 0)
                        End Select
                    Catch Ex As Exception When Not TypeOf Ex Is IOException
                        Reply = New TokenWriter
                        Reply.SqlError(Ex.Message)
                        Reply.Done(&HFD, 2, 0)
                    End Try
                    WriteMessage(Stream, Reply.ToArray())
                Loop
            Catch Ex As IOException
            End Try
        End Using
    End Sub

    Private Shared Function ReadExact(Stream As Stream, Count As Integer) As Byte()
        Dim Buffer(Count - 1) As Byte
        Dim Got = 0
        Do While Got < Count
            Dim N = Stream.Read(Buffer, Got, Count - Got)
            If N = 0 Then Return Nothing
            Got += N
        Loop
        Return Buffer
    End Function

    Private Shared Function ReadMessage(Stream As Stream, ByRef Type As Byte) As Byte()
        Dim Message As New MemoryStream
        Do
            Dim Header = ReadExact(Stream, 8)
            If Header Is Nothing Then Return Nothing
            Type = Header(0)
            Dim Body = ReadExact(Stream, (Header(2) * 256 + Header(3)) - 8)
            If Body Is Nothing Then Return Nothing
            Message.Write(Body, 0, Body.Length)
            If (Header(1) And 1) = 1 Then Return Message.ToArray()
        Loop
    End Function

    Private Shared Sub WriteMessage(Stream As Stream, Data As Byte())
        Dim Offset = 0, PacketId = 1
        Do
            Dim Size = Math.Min(PacketSize - 8, Data.Length - Offset)
            Dim Last = Offset + Size >= Data.Length
            Dim Header As Byte() = {&H4, If(Last, CByte(1), CByte(0)), CByte((Size + 8) >> 8), CByte((Size + 8) And &HFF), 0, 0, CByte(PacketId And &HFF), 0}
            Stream.Write(Header, 0, 8)
            Stream.Write(Data, Offset, Size)
            Offset += Size
            PacketId += 1
            If Last Then Exit Do
        Loop
        Stream.Flush()
    End Sub

    Private Shared Function PreLogin() As TokenWriter
        ' VERSION, ENCRYPTION (not supported), INSTOPT, MARS (off), terminator.
        Dim Reply As New TokenWriter
        Dim Options = {(0, 6), (1, 1), (2, 1), (4, 1)}
        Dim Offset = Options.Length * 5 + 1
        For Each O In Options
            Reply.Bytes(CByte(O.Item1), CByte(Offset >> 8), CByte(Offset And &HFF), 0, CByte(O.Item2))
            Offset += O.Item2
        Next
        Reply.Bytes(&HFF, 16, 0, 0, 0, 0, 0, 2, 0, 0)
        Return Reply
    End Function

    ''' <summary>
    ''' The login message is never read. Any user and password are accepted, and the same database
    ''' and packet size are always reported, while SQL Server checks the credentials and honors the
    ''' requested values.
    ''' </summary>
    Private Shared Sub Login(Reply As TokenWriter)
        Reply.EnvChange(1, Reply.BVarChar("ZenraVia"), Reply.BVarChar("master"))
        Reply.EnvChange(7, New Byte() {5}.Concat(Collation).ToArray(), {0})
        Reply.EnvChange(4, Reply.BVarChar(PacketSize.ToString), Reply.BVarChar(PacketSize.ToString))
        Dim Ack As New TokenWriter
        Ack.Bytes(1, &H74, 0, 0, 4)
        Ack.Bytes(Ack.BVarChar("Microsoft SQL Server"))
        Ack.Bytes(16, 0, 0, 0)
        Reply.Bytes(&HAD)
        Reply.UInt16(Ack.Length)
        Reply.Bytes(Ack.ToArray())
        Reply.Done(&HFD, 0, 0)
    End Sub

    Private Shared Function SkipAllHeaders(Message As Byte()) As Integer
        Return BitConverter.ToInt32(Message, 0)
    End Function

    Private Sub Batch(Message As Byte(), Reply As TokenWriter)
        Dim Start = SkipAllHeaders(Message)
        Dim SQL = Encoding.Unicode.GetString(Message, Start, Message.Length - Start)
        Try
            Dim Result = Engine.Execute(SQL, Nothing)
            WriteItems(Reply, Result, &HFD)
            Reply.Done(&HFD, 0, 0)
        Catch Ex As SqlFault
            Reply.SqlError(Ex.Message)
            Reply.Done(&HFD, 2, 0)
        End Try
    End Sub

    Private Shared Sub WriteItems(Reply As TokenWriter, Result As Outcome, DoneToken As Byte)
        For Each Item In Result.Items
            If TypeOf Item Is ResultSet Then
                Dim Rows = CType(Item, ResultSet)
                Dim Types = Enumerable.Range(0, Rows.Names.Count).Select(Function(C) TdsType.FromDeclared(Rows.Types(C), Rows.Rows.Select(Function(R) R(C)))).ToList()
                Reply.Bytes(&H81)
                Reply.UInt16(Rows.Names.Count)
                For C = 0 To Rows.Names.Count - 1
                    Reply.Bytes(0, 0, 0, 0, 1, 0)
                    Types(C).WriteInfo(Reply)
                    Reply.Bytes(Reply.BVarChar(Rows.Names(C)))
                Next
                For Each Row In Rows.Rows
                    Reply.Bytes(&HD1)
                    For C = 0 To Row.Length - 1
                        Types(C).WriteValue(Reply, Row(C))
                    Next
                Next
                Reply.Done(DoneToken, &H11, Rows.Rows.Count)
            Else
                Reply.Done(DoneToken, &H11, CInt(Item))
            End If
        Next
    End Sub

    Private Sub Rpc(Message As Byte(), Reply As TokenWriter)
        Try
            RunRpc(Message, Reply)
        Catch Ex As SqlFault
            Reply.SqlError(Ex.Message)
            Reply.Done(&HFE, 2, 0)
        End Try
    End Sub

    Private Sub RunRpc(Message As Byte(), Reply As TokenWriter)
        Dim Reader As New ParamReader(Message, SkipAllHeaders(Message))
        Dim NameLength = Reader.UInt16()
        ' A procedure named by number instead of by name gets an error here, while SQL Server runs
        ' it.
        If NameLength = &HFFFF Then
            Reply.SqlError("Only stored procedures called by name are supported.")
            Reply.Done(&HFE, 2, 0)
            Return
        End If
        Dim Name = Reader.Text(NameLength * 2)
        Reader.UInt16()
        Dim Args As New List(Of KeyValuePair(Of String, Object))
        Dim Outputs As New List(Of (Ordinal As Integer, Name As String, Type As TdsType))
        Do While Reader.Position < Message.Length
            Dim ParamName = Reader.Text(Reader.Byte() * 2)
            Dim Status = Reader.Byte()
            Dim Type As TdsType = Nothing
            Dim Value = Reader.Value(Type)
            Args.Add(New KeyValuePair(Of String, Object)(ParamName, Value))
            If (Status And 1) = 1 Then Outputs.Add((Args.Count - 1, ParamName, Type))
        Loop
        Dim Result = Engine.CallProcedure(Name, Args)
        WriteItems(Reply, Result, &HFF)
        Reply.Bytes(&H79)
        Reply.Int(Result.ReturnStatus)
        For Each O In Outputs
            Reply.Bytes(&HAC)
            Reply.UInt16(O.Ordinal)
            Reply.Bytes(Reply.BVarChar(O.Name))
            Reply.Bytes(1, 0, 0, 0, 0, 1, 0)
            O.Type.WriteInfo(Reply)
            O.Type.WriteValue(Reply, Result.Variables(O.Name))
        Next
        Reply.Done(&HFE, 0, 0)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Stop()
        Engine.Dispose()
    End Sub
End Class

''' <summary>Builds a TDS reply.</summary>
Public Class TokenWriter
    Private ReadOnly Buffer As New MemoryStream

    Public Sub Bytes(ParamArray Data As Byte())
        Buffer.Write(Data, 0, Data.Length)
    End Sub

    Public Sub UInt16(Value As Integer)
        Bytes(CByte(Value And &HFF), CByte((Value >> 8) And &HFF))
    End Sub

    Public Sub Int(Value As Integer)
        Bytes(BitConverter.GetBytes(Value))
    End Sub

    Public Function BVarChar(Text As String) As Byte()
        Return New Byte() {CByte(Text.Length)}.Concat(Encoding.Unicode.GetBytes(Text)).ToArray()
    End Function

    Public ReadOnly Property Length As Integer
        Get
            Return CInt(Buffer.Length)
        End Get
    End Property

    Public Function ToArray() As Byte()
        Return Buffer.ToArray()
    End Function

    Public Sub Done(Token As Byte, Status As Integer, RowCount As Long)
        Bytes(Token)
        UInt16(Status)
        UInt16(0)
        Bytes(BitConverter.GetBytes(RowCount))
    End Sub

    Public Sub EnvChange(Type As Byte, NewValue As Byte(), OldValue As Byte())
        Bytes(&HE3)
        UInt16(1 + NewValue.Length + OldValue.Length)
        Bytes(Type)
        Bytes(NewValue)
        Bytes(OldValue)
    End Sub

    Public Sub SqlError(Message As String)
        Dim Body As New TokenWriter
        ' Every error goes out with the same number, class and state, while SQL Server sends each
        ' error's own number and severity.
        Body.Int(50000)
        Body.Bytes(1, 16)
        Body.UInt16(Message.Length)
        Body.Bytes(Encoding.Unicode.GetBytes(Message))
        Body.Bytes(Body.BVarChar("ZenraVia"))
        Body.Bytes(0)
        Body.Int(1)
        Bytes(&HAA)
        UInt16(Body.Length)
        Bytes(Body.ToArray())
    End Sub
End Class

''' <summary>A TDS type: how a column or parameter is described and how its values are encoded.</summary>
Public Class TdsType
    Public Enum Kinds
        Int
        Bit
        [Decimal]
        Float
        DateTime
        NVarChar
        VarBinary
    End Enum

    Public Kind As Kinds
    Public Size As Integer
    Public Precision As Byte = 18
    Public Scale As Byte

    Private Shared ReadOnly BaseDate As New Date(1900, 1, 1)

    ''' <summary>The type of a result column from its declared T-SQL type, or from its values
    ''' where the column is an expression.</summary>
    Public Shared Function FromDeclared(Declared As String, Values As IEnumerable(Of Object)) As TdsType
        Dim D = If(Declared, "").ToUpperInvariant()
        Select Case True
            Case D.StartsWith("BIGINT") : Return New TdsType With {.Kind = Kinds.Int, .Size = 8}
            Case D.StartsWith("SMALLINT") : Return New TdsType With {.Kind = Kinds.Int, .Size = 2}
            Case D.StartsWith("TINYINT") : Return New TdsType With {.Kind = Kinds.Int, .Size = 1}
            Case D.StartsWith("BIT") : Return New TdsType With {.Kind = Kinds.Bit, .Size = 1}
            Case D.Contains("INT")
                Dim Wide = Values.Any(Function(V) TypeOf V Is Long AndAlso (CLng(V) > Integer.MaxValue OrElse CLng(V) < Integer.MinValue))
                Return New TdsType With {.Kind = Kinds.Int, .Size = If(Wide, 8, 4)}
            Case D.StartsWith("DECIMAL") OrElse D.StartsWith("NUMERIC")
                ' SQLite gives the type name without its (precision, scale): the values set the scale.
                Dim Scale = Values.Where(Function(V) V IsNot Nothing AndAlso Not TypeOf V Is DBNull).
                    Select(Function(V) CInt((Decimal.GetBits(Convert.ToDecimal(V, CultureInfo.InvariantCulture))(3) >> 16) And &HFF)).DefaultIfEmpty(0).Max()
                ' The scale is capped at 10, so values with more decimal places are rounded when
                ' written, unlike SQL Server, which keeps the declared scale.
                Return New TdsType With {.Kind = Kinds.Decimal, .Size = 17, .Precision = 38, .Scale = CByte(Math.Min(Scale, 10))}
            Case D.Contains("MONEY") : Return New TdsType With {.Kind = Kinds.Decimal, .Size = 17, .Precision = 19, .Scale = 4}
            Case D.StartsWith("FLOAT") OrElse D.StartsWith("REAL") OrElse D.StartsWith("DOUBLE") : Return New TdsType With {.Kind = Kinds.Float, .Size = 8}
            Case D.Contains("BINARY") OrElse D.Contains("ROWVERSION") OrElse D.Contains("TIMESTAMP") OrElse D.Contains("BLOB") OrElse D.Contains("IMAGE")
                Return New TdsType With {.Kind = Kinds.VarBinary, .Size = &HFFFF}
            ' Date, time and datetime2 columns are all described as datetime here, while SQL
            ' Server describes each with its own type and precision.
            Case D.Contains("DATE") OrElse D.Contains("TIME") : Return New TdsType With {.Kind = Kinds.DateTime, .Size = 8}
            Case Else : Return New TdsType With {.Kind = Kinds.NVarChar, .Size = &HFFFF}
        End Select
    End Function

    Public Sub WriteInfo(W As TokenWriter)
        Select Case Kind
            Case Kinds.Int : W.Bytes(&H26, CByte(Size))
            Case Kinds.Bit : W.Bytes(&H68, 1)
            Case Kinds.Decimal : W.Bytes(&H6A, 17, Precision, Scale)
            Case Kinds.Float : W.Bytes(&H6D, 8)
            Case Kinds.DateTime : W.Bytes(&H6F, 8)
            Case Kinds.NVarChar
                W.Bytes(&HE7)
                W.UInt16(Size)
                W.Bytes(&H9, &H4, &HD0, &H0, &H34)
            Case Kinds.VarBinary
                W.Bytes(&HA5)
                W.UInt16(Size)
        End Select
    End Sub

    Public Sub WriteValue(W As TokenWriter, Value As Object)
        Dim IsNull = Value Is Nothing OrElse TypeOf Value Is DBNull
        Dim Inv = CultureInfo.InvariantCulture
        Select Case Kind
            Case Kinds.Int
                If IsNull Then W.Bytes(0) : Return
                W.Bytes(CByte(Size))
                W.Bytes(BitConverter.GetBytes(Convert.ToInt64(Value, Inv)).Take(Size).ToArray())
            Case Kinds.Bit
                If IsNull Then W.Bytes(0) : Return
                W.Bytes(1, If(Convert.ToBoolean(If(TypeOf Value Is String, Value, Convert.ToInt64(Value, Inv)), Inv), CByte(1), CByte(0)))
            Case Kinds.Decimal
                If IsNull Then W.Bytes(0) : Return
                Dim Number = Math.Round(Convert.ToDecimal(Value, Inv), Scale)
                Dim Unscaled = Numerics.BigInteger.Abs(New Numerics.BigInteger(Number * CDec(Math.Pow(10, Scale))))
                Dim Magnitude(15) As Byte
                Unscaled.ToByteArray().Take(16).ToArray().CopyTo(Magnitude, 0)
                W.Bytes(17, If(Number < 0, CByte(0), CByte(1)))
                W.Bytes(Magnitude)
            Case Kinds.Float
                If IsNull Then W.Bytes(0) : Return
                W.Bytes(8)
                W.Bytes(BitConverter.GetBytes(Convert.ToDouble(Value, Inv)))
            Case Kinds.DateTime
                If IsNull Then W.Bytes(0) : Return
                Dim D = If(TypeOf Value Is Date, CDate(Value), Date.Parse(Value.ToString, Inv))
                W.Bytes(8)
                W.Int((D.Date - BaseDate).Days)
                W.Bytes(BitConverter.GetBytes(CUInt(Math.Round(D.TimeOfDay.TotalMilliseconds * 0.3))))
            Case Kinds.NVarChar, Kinds.VarBinary
                Dim Data As Byte() = Nothing
                If Not IsNull Then
                    If Kind = Kinds.NVarChar Then
                        Data = Encoding.Unicode.GetBytes(If(TypeOf Value Is Double, CDbl(Value).ToString(Inv), Convert.ToString(Value, Inv)))
                    Else
                        Data = If(TryCast(Value, Byte()), BitConverter.GetBytes(Convert.ToInt64(Value, Inv)).Reverse().ToArray())
                    End If
                End If
                If Size <> &HFFFF Then
                    W.UInt16(If(IsNull, &HFFFF, Data.Length))
                    If Not IsNull Then W.Bytes(Data)
                ElseIf IsNull Then
                    W.Bytes(BitConverter.GetBytes(ULong.MaxValue))
                Else
                    W.Bytes(BitConverter.GetBytes(CULng(Data.Length)))
                    If Data.Length > 0 Then
                        W.Int(Data.Length)
                        W.Bytes(Data)
                    End If
                    W.Int(0)
                End If
        End Select
    End Sub
End Class

''' <summary>Reads the parameters of an RPC request.</summary>
Public Class ParamReader
    Private ReadOnly Data As Byte()
    Public Position As Integer

    Public Sub New(Data As Byte(), Position As Integer)
        Me.Data = Data
        Me.Position = Position
    End Sub

    Public Function [Byte]() As Byte
        Position += 1
        Return Data(Position - 1)
    End Function

    Public Function UInt16() As Integer
        Position += 2
        Return BitConverter.ToUInt16(Data, Position - 2)
    End Function

    Public Function Take(Count As Integer) As Byte()
        Position += Count
        Return Data.Skip(Position - Count).Take(Count).ToArray()
    End Function

    Public Function Text(ByteCount As Integer) As String
        Return Encoding.Unicode.GetString(Take(ByteCount))
    End Function

    Private Function Plp() As Byte()
        Dim Total = BitConverter.ToUInt64(Take(8), 0)
        If Total = ULong.MaxValue Then Return Nothing
        Dim Result As New List(Of Byte)
        Do
            Dim Chunk = BitConverter.ToInt32(Take(4), 0)
            If Chunk = 0 Then Return Result.ToArray()
            Result.AddRange(Take(Chunk))
        Loop
    End Function

    ''' <summary>Reads a TYPE_INFO and the value after it; Type describes it for the reply.</summary>
    Public Function Value(ByRef Type As TdsType) As Object
        Dim Code = [Byte]()
        Select Case Code
            Case &H26, &H68, &H6D, &H6E, &H6F
                Dim MaxLength = [Byte]()
                Dim Length = [Byte]()
                Dim Raw = Take(Length)
                Select Case Code
                    Case &H26
                        Type = New TdsType With {.Kind = TdsType.Kinds.Int, .Size = MaxLength}
                        If Length = 0 Then Return DBNull.Value
                        Dim Wide(7) As Byte
                        Raw.CopyTo(Wide, 0)
                        ' TINYINT is unsigned; the wider integers are signed.
                        If Length > 1 AndAlso (Raw(Length - 1) And &H80) <> 0 Then
                            For K = Length To 7
                                Wide(K) = &HFF
                            Next
                        End If
                        Return BitConverter.ToInt64(Wide, 0)
                    Case &H68
                        Type = New TdsType With {.Kind = TdsType.Kinds.Bit, .Size = 1}
                        If Length = 0 Then Return DBNull.Value
                        Return Raw(0) <> 0
                    Case &H6D
                        Type = New TdsType With {.Kind = TdsType.Kinds.Float, .Size = 8}
                        If Length = 0 Then Return DBNull.Value
                        Return If(Length = 4, CDbl(BitConverter.ToSingle(Raw, 0)), BitConverter.ToDouble(Raw, 0))
                    Case &H6E
                        Type = New TdsType With {.Kind = TdsType.Kinds.Decimal, .Size = 17, .Precision = 19, .Scale = 4}
                        If Length = 0 Then Return DBNull.Value
                        Dim Money = If(Length = 4, CLng(BitConverter.ToInt32(Raw, 0)), (CLng(BitConverter.ToInt32(Raw, 0)) << 32) Or BitConverter.ToUInt32(Raw, 4))
                        Return Money / 10000D
                    Case Else
                        Type = New TdsType With {.Kind = TdsType.Kinds.DateTime, .Size = 8}
                        If Length = 0 Then Return DBNull.Value
                        If Length = 4 Then Return New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(Raw, 0)).AddMinutes(BitConverter.ToUInt16(Raw, 2))
                        Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(Raw, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(Raw, 4) / 0.3))
                End Select
            Case &H6A, &H6C
                Dim MaxLength = [Byte]()
                Type = New TdsType With {.Kind = TdsType.Kinds.Decimal, .Size = 17, .Precision = [Byte](), .Scale = [Byte]()}
                Dim Length = [Byte]()
                If Length = 0 Then Return DBNull.Value
                Dim Sign = [Byte]()
                Dim Magnitude = New Numerics.BigInteger(Take(Length - 1).Concat({CByte(0)}).ToArray())
                Dim Number = CDec(Magnitude) / CDec(Math.Pow(10, Type.Scale))
                Return If(Sign = 1, Number, -Number)
            Case &H28, &H2A
                Dim TimeScale = If(Code = &H2A, [Byte](), CByte(0))
                Type = New TdsType With {.Kind = TdsType.Kinds.DateTime, .Size = 8}
                Dim Length = [Byte]()
                If Length = 0 Then Return DBNull.Value
                Dim Raw = Take(Length)
                Dim Ticks As Long = 0
                For K = Length - 4 To 0 Step -1
                    Ticks = Ticks * 256 + Raw(K)
                Next
                Dim Days = Raw(Length - 3) Or (CInt(Raw(Length - 2)) << 8) Or (CInt(Raw(Length - 1)) << 16)
                Return New Date(1, 1, 1).AddDays(Days).AddTicks(If(Code = &H2A, CLng(Ticks * Math.Pow(10, 7 - TimeScale)), 0))
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD
                Dim MaxLength = UInt16()
                Dim IsText = Code <> &HA5 AndAlso Code <> &HAD
                If IsText Then Take(5)
                Type = New TdsType With {.Kind = If(IsText, TdsType.Kinds.NVarChar, TdsType.Kinds.VarBinary), .Size = MaxLength}
                Dim Raw As Byte()
                If MaxLength = &HFFFF Then
                    Raw = Plp()
                Else
                    Dim Length = UInt16()
                    Raw = If(Length = &HFFFF, Nothing, Take(Length))
                End If
                If Raw Is Nothing Then Return DBNull.Value
                If Not IsText Then Return Raw
                ' Non-Unicode text is decoded as Latin-1 whatever collation the client sent, while
                ' SQL Server uses the code page of that collation.
                Return If(Code = &HE7 OrElse Code = &HEF, Encoding.Unicode.GetString(Raw), Encoding.Latin1.GetString(Raw))
            Case Else
                ' Any parameter type not handled above is refused here, though SQL Server accepts
                ' more types.
                Throw New SqlFault("Parameter type 0x" & Code.ToString("X2") & " is not supported.")
        End Select
    End Function
End Class
