' Stand-in for the maker's outside library TPSqlServer (class MSSqlServer), which can't be had
' here: only the members that ZenraVia calls, doing their work over System.Data.SqlClient.
Namespace TPSqlServer

    Public Class MSSqlServer

        ''' <summary>What a connection string needs.</summary>
        Public Class DBParameters
            Public Server As String
            Public Database As String
            Public UserName As String
            Public Password As String

            Public Sub New(Server As String, Database As String, UserName As String, Password As String)
                Me.Server = Server
                Me.Database = Database
                Me.UserName = UserName
                Me.Password = Password
            End Sub
        End Class

        ''' <summary>A stored procedure's name, its parameters by position, and the two output
        ''' parameters whose values come back after the call.</summary>
        Public Class StoredProcedureProperty
            Public Name As String
            Public ParametersName As String()
            Public ParametersValue As Object()
            Public TimeStampFieldName As String
            Public IDFieldName As String
            Public TimeStampFieldValue As Object
            Public IDFieldValue As Object

            Public Sub New(Name As String, Optional TimeStampField As String = Nothing, Optional IDField As String = Nothing)
                Me.Name = Name
                TimeStampFieldName = TimeStampField
                IDFieldName = IDField
            End Sub
        End Class

        Public Enum ReturnValueType
            None
            NoReturnValue
            NoReturn
            ReturnValue
            ExecNoQuery
            FieldValue
            DataReader
            READER
        End Enum

        Public Function OpenDBConn(DBParams As DBParameters, Optional ConnectTimeout As Integer = 15, Optional LoadBalanceTimeout As Integer = 0) As SqlConnection
            Dim Builder As New SqlConnectionStringBuilder With {
                .DataSource = DBParams.Server,
                .InitialCatalog = DBParams.Database,
                .UserID = DBParams.UserName,
                .Password = DBParams.Password,
                .ConnectTimeout = ConnectTimeout,
                .LoadBalanceTimeout = LoadBalanceTimeout,
                .Encrypt = False,
                .MultipleActiveResultSets = False}
            Dim Conn As New SqlConnection(Builder.ConnectionString)
            Conn.Open()
            Return Conn
        End Function

        Private Shared Function NewCommand(SQL As String, Conn As SqlConnection, TimeOut As Integer) As SqlCommand
            Return New SqlCommand(SQL, Conn) With {.CommandTimeout = TimeOut}
        End Function

        Public Function ExecuteScalar(SQL As String, Conn As SqlConnection, Optional TimeOut As Integer = 30) As Object
            Using Cmd = NewCommand(SQL, Conn, TimeOut)
                Return Cmd.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteReader(SQL As String, Conn As SqlConnection, Optional Behavior As CommandBehavior = CommandBehavior.Default, Optional TimeOut As Integer = 30) As SqlDataReader
            Return NewCommand(SQL, Conn, TimeOut).ExecuteReader(Behavior)
        End Function

        Public Function ExecuteNonQuery(SQL As String, Conn As SqlConnection, Optional TimeOut As Integer = 30) As Integer
            Using Cmd = NewCommand(SQL, Conn, TimeOut)
                Return Cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>Key is a column name, an array of column names or Nothing; it becomes the
        ''' table's PrimaryKey.</summary>
        Public Function GetDataTable(SQL As String, Conn As SqlConnection, Optional Key As Object = Nothing, Optional TimeOut As Integer = 30) As DataTable
            Dim Table As New DataTable
            Using Reader = ExecuteReader(SQL, Conn, CommandBehavior.Default, TimeOut)
                Table.Load(Reader)
            End Using
            Dim KeyNames As String() = If(TypeOf Key Is String, {CStr(Key)}, TryCast(Key, String()))
            If KeyNames IsNot Nothing AndAlso KeyNames.All(Function(K) Table.Columns.Contains(K)) Then
                Table.PrimaryKey = KeyNames.Select(Function(K) Table.Columns(K)).ToArray()
            End If
            Return Table
        End Function

        Public Function GetDataTable(SP As StoredProcedureProperty, Conn As SqlConnection, Optional TimeOut As Integer = 30) As DataTable
            Dim Table As New DataTable
            Using Reader As SqlDataReader = ExecStoredProcedure(SP, Conn, ReturnValueType.DataReader, TimeOut)
                Table.Load(Reader)
            End Using
            Return Table
        End Function

        Public Function GetHashTable(SQL As String, KeyField As String, ValueField As String, Conn As SqlConnection) As Hashtable
            Dim Result As New Hashtable
            Using Reader = ExecuteReader(SQL, Conn)
                While Reader.Read()
                    Result(Reader(KeyField)) = Reader(ValueField)
                End While
            End Using
            Return Result
        End Function

        Private Shared Function SameName(A As String, B As String) As Boolean
            Return Not String.IsNullOrEmpty(A) AndAlso Not String.IsNullOrEmpty(B) AndAlso
                String.Equals(A.TrimStart("@"c), B.TrimStart("@"c), StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>Runs the procedure with its parameters. The ID and TimeStamp parameters
        ''' named in SP are output parameters and are copied back into SP; the result follows
        ''' RetType: a reader, the first value, the procedure's return value or the rows
        ''' touched.</summary>
        Public Function ExecStoredProcedure(SP As StoredProcedureProperty, Conn As SqlConnection, Optional RetType As ReturnValueType = ReturnValueType.None, Optional TimeOut As Integer = 30) As Object
            Dim Cmd As SqlCommand = NewCommand(SP.Name, Conn, TimeOut)
            Cmd.CommandType = CommandType.StoredProcedure
            Dim TimeStampParam As SqlParameter = Nothing, IDParam As SqlParameter = Nothing
            For I = 0 To If(SP.ParametersName Is Nothing, -1, SP.ParametersName.Length - 1)
                Dim Name As String = SP.ParametersName(I)
                Dim Param = Cmd.Parameters.AddWithValue(If(Name.StartsWith("@"), Name, "@" & Name), If(SP.ParametersValue(I), DBNull.Value))
                If SameName(Name, SP.TimeStampFieldName) Then
                    Param.Direction = ParameterDirection.InputOutput
                    Param.SqlDbType = SqlDbType.VarBinary
                    Param.Size = 8
                    TimeStampParam = Param
                ElseIf SameName(Name, SP.IDFieldName) Then
                    Param.Direction = ParameterDirection.InputOutput
                    IDParam = Param
                End If
            Next
            Dim ReturnParam = Cmd.Parameters.Add("@RETURN_VALUE", SqlDbType.Int)
            ReturnParam.Direction = ParameterDirection.ReturnValue

            Dim Result As Object
            Select Case RetType
                Case ReturnValueType.DataReader, ReturnValueType.READER
                    Return Cmd.ExecuteReader()
                Case ReturnValueType.FieldValue
                    Result = Cmd.ExecuteScalar()
                Case Else
                    Result = Cmd.ExecuteNonQuery()
            End Select
            If TimeStampParam IsNot Nothing Then SP.TimeStampFieldValue = TimeStampParam.Value
            If IDParam IsNot Nothing Then SP.IDFieldValue = IDParam.Value
            If RetType = ReturnValueType.ReturnValue Then Result = ReturnParam.Value
            Cmd.Dispose()
            Return Result
        End Function

    End Class

End Namespace
