''' <summary>
''' Reads and writes rows of the BancoBilancia table, one row at a time, held in the BancoBilancia
''' structure. Reads use direct SQL queries; insert, update and delete go through stored procedures.
''' AddItem and UpdItem take the item ByRef and write the returned ID and timestamp back into it,
''' and UpdItem and DelItem send the timestamp the item already holds, so an item should come from
''' GetItem or AddItem before it is changed or deleted. CheckItem tests Numero, its uniqueness in
''' the database, then Descrizione, and is meant to run before saving.
''' </summary>
Public Class BanchiBilancia
    Inherits AnagBase
    ' Tabella
    Public Const TableName As String = "BancoBilancia"
    ' Campi
    Public Const TableField_ID As String = "IDBancoBilancia"
    Public Const TableField_Numero As String = "Numero"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_PrefissoEANSingleTicket As String = "PrefissoEANSingleTicket"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    ' Caption
    Public Const CaptionField_Numero As String = "Num."
    Public Const CaptionField_Descrizione As String = "Descrizione"
    Public Const CaptionField_PrefissoEANSingleTicket As String = "Prefisso EAN" & vbCrLf & "Single Ticket"

    Public Enum CheckItemResult
        OK
        NumeroObbligatorio
        NumeroNonUnivoco
        DescrizioneObbligatoria
    End Enum
    Public Structure BancoBilancia
        Dim ID As Integer
        Dim Numero As Byte
        Dim Descrizione As String
        Dim PrefissoEANSingleTicket As String
        Dim Nota As String
        Dim TimeStamp As Object
        ''' <summary>
        ''' ID -1 marks an item not yet stored: CheckUniqueItemCod and GetItemID both treat -1 as no
        ''' row.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            Numero = 0
            Descrizione = String.Empty
            PrefissoEANSingleTicket = String.Empty
            Nota = String.Empty
            TimeStamp = Nothing
        End Sub
    End Structure

    Private Function CheckUniqueItemCod(Numero As Byte, ItemID As Integer) As Boolean
        Dim SQL As String

        ' A new item (ID -1) clashes with any row having that Numero; a stored item excludes its
        ' own row. For example, item 5 keeping Numero 3, with no other row using 3, gives a count
        ' of 0 and passes.
        If ItemID = -1 Then
            SQL = $"SELECT COUNT(*) FROM {TableName} WHERE Numero = {Numero}"
        Else
            SQL = $"SELECT COUNT(*) FROM {TableName} WHERE IDBancoBilancia <> {ItemID} AND Numero = {Numero}"
        End If
        Dim MSSQLSRV As New TPSqlServer.MSSqlServer
        Dim Ritorno = MSSQLSRV.ExecuteScalar(SQL, _DBConn)

        Return (CInt(Ritorno) = 0)
    End Function
    Public Function GetItemID(Numero As Byte, Optional MakeItem As Boolean = False) As Integer
        Dim retVal As Integer = -1
        Dim MSSQLSRV As New TPSqlServer.MSSqlServer
        Dim RitObj As Object = MSSQLSRV.ExecuteScalar($"SELECT {TableField_ID} FROM {TableName} WHERE {TableField_Numero} = {Numero}", _DBConn)

        ' If the query yields no object, retVal stays -1, meaning no row has this Numero.
        If Not RitObj Is Nothing Then
            retVal = CInt(RitObj)
        End If

        ' With MakeItem, a missing Numero is created on the spot. For example, Numero 7 becomes
        ' "Banco 7", and AddItem fills Item.ID so the new ID is returned.
        If retVal = -1 AndAlso MakeItem Then
            Dim Item As New BancoBilancia
            Item.SetDefault()
            Item.Numero = Numero
            Item.Descrizione = $"Banco {Numero}"
            AddItem(Item)
            retVal = Item.ID
        End If
        Return retVal
    End Function
    Public Function GetItem(IDBancoBilancia As Integer) As BancoBilancia
        Dim MSSQLSRV As New TPSqlServer.MSSqlServer
        Dim Reader As SqlClient.SqlDataReader = MSSQLSRV.ExecuteReader($"SELECT * FROM {TableName} WHERE {TableField_ID} = {IDBancoBilancia}", _DBConn, CommandBehavior.SingleResult, 360)
        Dim Item As New BancoBilancia

        Item.SetDefault()
        ' With no matching row the item keeps its defaults, so callers can detect this by ID = -1.
        If Reader.Read Then
            Item.ID = Reader(TableField_ID)
            Item.Numero = Reader(TableField_Numero)
            ' ToString turns a database null into an empty string, so these text fields are never
            ' Nothing after a read.
            Item.Descrizione = Reader(TableField_Descrizione).ToString
            Item.PrefissoEANSingleTicket = Reader(TableField_PrefissoEANSingleTicket).ToString
            Item.Nota = Reader(TableField_Nota).ToString
            Item.TimeStamp = Reader(TableField_TimeStampCol)
        End If
        Reader.Close()
        Return Item
    End Function
    Public Sub AddItem(ByRef Item As BancoBilancia)
        ' The last two arguments name the timestamp and ID output parameters, whose values are
        ' read back after execution.
        Dim SpParams As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspInsBancoBilancia", "@" & TableField_TimeStampCol, "@" & TableField_ID)

        SpParams.ParametersName = {"@" & TableField_Numero, "@" & TableField_Descrizione, "@" & TableField_PrefissoEANSingleTicket, "@" & TableField_Nota, "@" & TableField_TimeStampCol, "@" & TableField_ID}
        ' Values match ParametersName by position; Nothing and -1 only fill the output parameter
        ' slots.
        SpParams.ParametersValue = {Item.Numero,
                               Item.Descrizione,
                               Item.PrefissoEANSingleTicket,
                               Item.Nota,
                               Nothing,
                               -1}
        Dim MSSQLSRV As New TPSqlServer.MSSqlServer
        MSSQLSRV.ExecStoredProcedure(SpParams, _DBConn, TPSqlServer.MSSqlServer.ReturnValueType.FieldValue, 360)

        ' The ID and timestamp returned by the procedure make the item usable for UpdItem and
        ' DelItem.
        Item.ID = SpParams.IDFieldValue
        Item.TimeStamp = SpParams.TimeStampFieldValue

        TPCommon.Log.WriteLog(TPCommon.Log.LevelType.Message, TPCommon.Log.LoggerType.File, $"Insert Banco Bilancia: '{Item.Numero} - {Item.Descrizione}'", Nothing, Nothing)
    End Sub
    Public Sub UpdItem(ByRef Item As BancoBilancia)
        Dim SpParams As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspUpdBancoBilancia", "@" & TableField_TimeStampCol, Nothing)

        ' The item's current timestamp is sent as the original one, and the plain timestamp
        ' parameter brings back the new value.
        SpParams.ParametersName = {"@" & TableField_ID, "@" & TableField_Numero, "@" & TableField_Descrizione, "@" & TableField_PrefissoEANSingleTicket, "@" & TableField_Nota, "@Original" & TableField_TimeStampCol, "@" & TableField_TimeStampCol}
        SpParams.ParametersValue = {Item.ID,
                                    Item.Numero,
                                    Item.Descrizione,
                                    Item.PrefissoEANSingleTicket,
                                    Item.Nota,
                                    Item.TimeStamp,
                                    Nothing}
        Dim MSSQLSRV As New TPSqlServer.MSSqlServer
        MSSQLSRV.ExecStoredProcedure(SpParams, _DBConn, TPSqlServer.MSSqlServer.ReturnValueType.FieldValue, 360)

        ' Keeping the new timestamp lets a later update or delete send the current value.
        Item.TimeStamp = SpParams.TimeStampFieldValue

        TPCommon.Log.WriteLog(TPCommon.Log.LevelType.Message, TPCommon.Log.LoggerType.File, $"Update Banco Bilancia: '{Item.Numero} - {Item.Descrizione}'", Nothing, Nothing)
    End Sub
    Public Sub DelItem(ByRef Item As BancoBilancia)
        Dim SpParams As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspDelBancoBilancia", Nothing, Nothing)

        SpParams.ParametersName = {"@" & TableField_ID, "@" & TableField_TimeStampCol}
        SpParams.ParametersValue = {Item.ID, Item.TimeStamp}
        Dim MSSQLSRV As New TPSqlServer.MSSqlServer
        MSSQLSRV.ExecStoredProcedure(SpParams, _DBConn, TPSqlServer.MSSqlServer.ReturnValueType.FieldValue, 360)

        TPCommon.Log.WriteLog(TPCommon.Log.LevelType.Message, TPCommon.Log.LoggerType.File, $"Delete Banco Bilancia: '{Item.Numero} - {Item.Descrizione}'", Nothing, Nothing)
    End Sub
    Public Function CheckItem(ByRef Item As BancoBilancia) As CheckItemResult
        ' Checks stop at the first failure, so only one result is reported. Numero 0, the
        ' SetDefault value, fails before any database query is made.
        If Item.Numero = 0 Then Return CheckItemResult.NumeroObbligatorio
        If Not CheckUniqueItemCod(Item.Numero, Item.ID) Then Return CheckItemResult.NumeroNonUnivoco
        If String.IsNullOrWhiteSpace(Item.Descrizione) Then Return CheckItemResult.DescrizioneObbligatoria
        Return CheckItemResult.OK
    End Function


    Public Sub New(DBParams As TPSqlServer.MSSqlServer.DBParameters)
        MyBase.New(DBParams,
                   TableName,
                   "BancoBilancia",
                   "IDBancoBilancia",
                   "Numero",
                   {"IDBancoBilancia"})
    End Sub
End Class
