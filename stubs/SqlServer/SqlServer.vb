' Stand-in for SQL Server, not SQL Server: listens on localhost:1433, speaks just the part of TDS
' that Mono's SqlClient uses for Authentication's database mode, and hands each statement with its
' parameters to SQLite. Arguments: the schema file, then a file of user rows (name TAB password).
Imports System.Data.Common
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Loads the schema file and then each user row into an in-memory SQLite database, and afterwards
''' accepts connections on loopback port 1433, serving each on its own thread with a lock around the
''' one shared connection. Each client message is gathered whole from its packets, answered
''' according to its packet type, and the reply is built in memory before being sent back split into
''' packets.
''' </summary>
Module SqlServer
    Private Db As DbConnection
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Sub Main(ByVal Args() As String)
        Db = DbProviderFactories.GetFactory("Mono.Data.Sqlite").CreateConnection()
        Db.ConnectionString = "Data Source=:memory:"
        Db.Open()
        Execute(File.ReadAllText(Args(0)), New Dictionary(Of String, String))
        For Each Line As String In File.ReadAllLines(Args(1))
            Dim Fields() As String = Line.Split(ControlChars.Tab)
            Execute("INSERT INTO Users (Username, Password) VALUES (@Username, @Password)",
                New Dictionary(Of String, String) From {{"@Username", Fields(0)}, {"@Password", Fields(1)}})
        Next
        Dim Listener As New TcpListener(IPAddress.Loopback, 1433)
        Listener.Start()
        Do
            Dim Client As TcpClient = Listener.AcceptTcpClient()
            Call New Thread(Sub() Serve(Client)).Start()
        Loop
    End Sub

    Private Function Execute(ByVal Sql As String, ByVal Parameters As Dictionary(Of String, String)) As DataTable
        SyncLock Db
            Using Command As DbCommand = Db.CreateCommand()
                Command.CommandText = Sql
                For Each Pair As KeyValuePair(Of String, String) In Parameters
                    Dim Parameter As DbParameter = Command.CreateParameter()
                    Parameter.ParameterName = Pair.Key
                    Parameter.Value = If(Pair.Value, CObj(DBNull.Value))
                    Command.Parameters.Add(Parameter)
                Next
                Dim Table As New DataTable
                Using Reader As DbDataReader = Command.ExecuteReader()
                    Table.Load(Reader)
                End Using
                Return Table
            End Using
        End SyncLock
    End Function

    Private Sub Serve(ByVal Client As TcpClient)
        Using Client
            Dim Stream As NetworkStream = Client.GetStream()
            Try
                Do
                    Dim Type As Byte
                    Dim Message As Byte() = ReadMessage(Stream, Type)
                    Dim Reply As New BinaryWriter(New MemoryStream)
                    Select Case Type
                        Case &H12 ' PRELOGIN: VERSION and ENCRYPTION (not supported)
                            Reply.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 9, 0, 0, 0, 0, 0, 2})
                        Case &H10 ' LOGIN7: any login is taken
                            Reply.Write(New Byte() {&HE3, 8, 0, 7, 5}) ' ENVCHANGE: SQL collation
                            Reply.Write(Collation)
                            Reply.Write(CByte(0))
                            Dim Name As Byte() = Encoding.Unicode.GetBytes("SqlServer")
                            Reply.Write(CByte(&HAD)) ' LOGINACK
                            Reply.Write(CShort(10 + Name.Length))
                            Reply.Write(New Byte() {1, &H74, 0, 0, 4, CByte(Name.Length \ 2)})
                            Reply.Write(Name)
                            Reply.Write(New Byte() {1, 0, 0, 0})
                            WriteDone(Reply, &HFD, 0, 0)
                        Case &H3 ' RPC: sp_executesql
                            WriteResult(Reply, ExecuteRpc(Message))
                        ' Any other packet type, such as a SQL batch, ends the connection here,
                        ' where SQL Server would answer it.
                        Case Else
                            Exit Do
                    End Select
                    WriteMessage(Stream, CType(Reply.BaseStream, MemoryStream).ToArray())
                Loop
            Catch Ex As Exception ' the connection ends here, as a server's would on a fault
                If Not TypeOf Ex Is EndOfStreamException Then Console.Error.WriteLine(Ex.Message)
            End Try
        End Using
    End Sub

    Private Function ReadMessage(ByVal Stream As Stream, ByRef Type As Byte) As Byte()
        Dim Message As New MemoryStream
        Dim Header(7) As Byte
        Do
            ReadFully(Stream, Header)
            Type = Header(0)
            Dim Payload(Header(2) * 256 + Header(3) - 9) As Byte
            ReadFully(Stream, Payload)
            Message.Write(Payload, 0, Payload.Length)
        Loop Until (Header(1) And 1) = 1
        Return Message.ToArray()
    End Function

    Private Sub ReadFully(ByVal Stream As Stream, ByVal Buffer As Byte())
        Dim Count As Integer = 0
        While Count < Buffer.Length
            Dim Read As Integer = Stream.Read(Buffer, Count, Buffer.Length - Count)
            If Read = 0 Then Throw New EndOfStreamException
            Count += Read
        End While
    End Sub

    Private Sub WriteMessage(ByVal Stream As Stream, ByVal Payload As Byte())
        Const Size As Integer = 4088
        Dim Offset As Integer = 0
        Do
            Dim Length As Integer = Math.Min(Size, Payload.Length - Offset)
            Dim Last As Boolean = Offset + Length = Payload.Length
            Stream.Write(New Byte() {4, CByte(If(Last, 1, 0)), CByte((Length + 8) >> 8), CByte((Length + 8) And &HFF), 0, 0, 1, 0}, 0, 8)
            Stream.Write(Payload, Offset, Length)
            Offset += Length
        Loop Until Offset = Payload.Length
    End Sub

    ' Reads the statement and the named parameters of an sp_executesql call and runs them
    Private Function ExecuteRpc(ByVal Message As Byte()) As DataTable
        Dim Position As Integer = BitConverter.ToInt32(Message, 0) + 6
        Dim Values As New List(Of String)
        Dim Parameters As New Dictionary(Of String, String)
        While Position < Message.Length
            Dim Name As String = Encoding.Unicode.GetString(Message, Position + 1, Message(Position) * 2)
            Position += 1 + Message(Position) * 2 + 1
            Dim Type As Byte = Message(Position)
            Dim Length As Integer = BitConverter.ToUInt16(Message, Position + 8)
            Position += 10
            Dim Value As String = Nothing
            If Length <> &HFFFF Then
                Value = If(Type = &HE7, Encoding.Unicode, Encoding.GetEncoding(28591)).GetString(Message, Position, Length)
                Position += Length
            End If
            If Name.Length = 0 Then Values.Add(Value) Else Parameters(Name) = Value
        End While
        Return Execute(Values(0), Parameters)
    End Function

    ' COLMETADATA, one ROW a row, all as NVARCHAR, then DONEINPROC, RETURNSTATUS and DONEPROC
    Private Sub WriteResult(ByVal Reply As BinaryWriter, ByVal Table As DataTable)
        If Table.Columns.Count > 0 Then
            Reply.Write(CByte(&H81))
            Reply.Write(CShort(Table.Columns.Count))
            For Each Column As DataColumn In Table.Columns
                Reply.Write(New Byte() {0, 0, 0, 0, 1, 0, &HE7, &H40, &H1F})
                Reply.Write(Collation)
                Reply.Write(CByte(Column.ColumnName.Length))
                Reply.Write(Encoding.Unicode.GetBytes(Column.ColumnName))
            Next
            For Each Row As DataRow In Table.Rows
                Reply.Write(CByte(&HD1))
                For Each Item As Object In Row.ItemArray
                    If Item Is DBNull.Value Then
                        Reply.Write(CUShort(&HFFFF))
                    Else
                        Dim Bytes As Byte() = Encoding.Unicode.GetBytes(Item.ToString())
                        Reply.Write(CShort(Bytes.Length))
                        Reply.Write(Bytes)
                    End If
                Next
            Next
        End If
        ' The count sent is the number of rows returned, so a statement such as INSERT reports
        ' zero, where SQL Server would give the number of rows it affected.
        WriteDone(Reply, &HFF, &H10, Table.Rows.Count)
        Reply.Write(New Byte() {&H79, 0, 0, 0, 0})
        WriteDone(Reply, &HFE, 0, 0)
    End Sub

    Private Sub WriteDone(ByVal Reply As BinaryWriter, ByVal Token As Byte, ByVal Status As Short, ByVal Count As Long)
        Reply.Write(Token)
        Reply.Write(Status)
        Reply.Write(CShort(0))
        Reply.Write(Count)
    End Sub
End Module
