''' <summary>
''' Maps register rows to the RegistratoreCassa structure: reads come from viewRegistratoreCassa,
''' while inserts, updates and deletes go through stored procedures that carry TimeStampCol. Lookups
''' find a register ID by its code within a store and can create a missing register. A register code
''' must be unique per IDPV; CheckItem tests this with a count query, and AddItem and UpdItem do not
''' call it themselves. Callers keep the TimeStamp returned by GetItem, AddItem or UpdItem in the
''' same structure and pass it back on the next update or delete.
''' </summary>
Public Class RegistratoriCassa
    Inherits AnagBase
    Public Const TableName As String = "RegistratoreCassa"
    Public Const ViewName As String = "viewRegistratoreCassa"
    Public Const TableField_ID As String = "IDRegCassa"
    Public Const TableField_IDPV As String = "IDPV"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_CodModelloPrinter As String = "CodModelloPrinter"
    Public Const TableField_CodSottoModelloPrinter As String = "CodSottoModelloPrinter"
    Public Const TableField_FP_DeviceName As String = "FP_DeviceName"
    Public Const TableField_FP_ComPort As String = "FP_ComPort"
    Public Const TableField_FP_BaudRate As String = "FP_BaudRate"
    Public Const TableField_FP_DataBits As String = "FP_DataBits"
    Public Const TableField_FP_Parity As String = "FP_Parity"
    Public Const TableField_FP_StopBits As String = "FP_StopBits"
    Public Const TableField_FP_NumTransOnStart As String = "FP_NumTransOnStart"
    Public Const TableField_TPTouch_RemoteCmdAddress As String = "TPTouch_RemoteCmdAddress"
    Public Const TableField_TPTouch_RemoteCmdPort As String = "TPTouch_RemoteCmdPort"
    Public Const TableField_TPTouch_PathCartellaDati As String = "TPTouch_PathCartellaDati"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    Public Const TableField_IDClusterPrezzi As String = "IDClusterPrezzi"

    Public Const TableField_DescrPV As String = "DescrPV"
    Public Const TableField_DescrModelloPrinter As String = "DescrModelloPrinter"

    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_Descrizione As String = "Descrizione"
    Public Const CaptionField_DescrPuntoVendita As String = "Punto Vendita"
    Public Const CaptionField_DescrModelloPrinter As String = "Modello Printer"

    ''' <summary>
    ''' Stored as its numeric value: AddItem and UpdItem send ToString("D"), e.g. CustomTike as "2",
    ''' and GetItem converts the column back.
    ''' </summary>
    Public Enum ModelloPrinter As Integer
        Nessuno = 0
        DitronZip = 1
        CustomTike = 2
        RCH_MultiDrive = 3
        FASY_XONXOF = 4
        CustomSE = 5
        Virtuale = 9999
    End Enum

    ''' <summary>
    ''' CheckItem returns these in the order it tests them, so only the first failing rule is
    ''' reported; e.g. a blank code and a blank description give CodiceObbligatorio.
    ''' </summary>
    Public Enum CheckItemResult As Integer
        OK = 0
        CodiceObbligatorio = 1
        CodiceNonUnivoco = 2
        DescrizioneObbligatoria = 3
    End Enum

    Public Structure RegistratoreCassa
        Public ID As Integer
        Public IDPV As Integer
        Public Codice As String
        Public Descrizione As String
        Public CodModelloPrinter As ModelloPrinter
        Public CodSottoModelloPrinter As Short
        Public FP_DeviceName As String
        Public FP_ComPort As String
        Public FP_BaudRate As Integer
        Public FP_DataBits As Byte
        Public FP_Parity As Byte
        Public FP_StopBits As Byte
        Public FP_NumTransOnStart As Boolean
        Public TPTouch_RemoteCmdAddress As String
        Public TPTouch_RemoteCmdPort As Integer
        Public TPTouch_PathCartellaDati As String
        Public TimeStamp As Object
        Public IDClusterPrezzi As Integer

        ''' <summary>
        ''' Gives a register with no row (ID -1) and no store or price cluster (-1 each), with
        ''' printer model DitronZip and sub-model -1. GetItem returns these values when no row
        ''' matches.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            IDPV = -1
            IDClusterPrezzi = -1
            Codice = String.Empty
            Descrizione = String.Empty
            CodModelloPrinter = ModelloPrinter.DitronZip
            CodSottoModelloPrinter = -1
            FP_DeviceName = String.Empty
            FP_ComPort = String.Empty
            FP_BaudRate = 0
            FP_DataBits = 0
            FP_Parity = 0
            FP_StopBits = 0
            FP_NumTransOnStart = False
            TPTouch_PathCartellaDati = String.Empty
            TPTouch_RemoteCmdAddress = String.Empty
            TPTouch_RemoteCmdPort = 0
            TimeStamp = Nothing
        End Sub
    End Structure

    Private Function CheckUniqueItemCod(ByVal Codice As String, ByVal ItemID As Integer, ByVal IDPV As Integer) As Boolean
        Dim SQLQuery As String

        ' An ItemID of -1 means a register not yet saved, so every row with the code counts;
        ' otherwise the register itself is left out. E.g. editing ID 7 with code "01" in store 3
        ' counts only other store-3 rows coded "01". The code is trimmed and its quotes doubled,
        ' as in GetItemID.
        If (ItemID = -1) Then
            SQLQuery = String.Format("SELECT COUNT(*) FROM {0} WHERE IDPV = {1} AND Codice = '{2}'", TableName,
                                     IDPV,
                                     Codice.Trim.Replace("'", "''"))
        Else
            SQLQuery = String.Format("SELECT COUNT(*) FROM {0} WHERE IDPV = {1} AND IDRegCassa <> {2} AND Codice = '{3}'", TableName,
                                     IDPV,
                                     ItemID,
                                     Codice.Trim.Replace("'", "''"))
        End If

        Dim sqlDB As New TPSqlServer.MSSqlServer()
        ' True only when the count is 0.
        Return (sqlDB.ExecuteScalar(SQLQuery, _DBConn) = 0)
    End Function

    Public Function GetItemID(ByVal Codice As String, ByVal IDPV As Integer, Optional ByVal MakeItem As Boolean = False) As Integer
        Dim RetValue As Integer = -1
        Dim sqlDB As New TPSqlServer.MSSqlServer()

        ' Codice is trimmed here, so " 05" finds a register stored as "05".
        Dim SQLQuery As String = String.Format("SELECT IDRegCassa FROM {0} WHERE Codice = '{1}' AND IDPV = {2}",
                                               TableName,
                                               Codice.Trim.Replace("'", "''"), IDPV)
        Dim ObjItemID As Object = sqlDB.ExecuteScalar(SQLQuery, _DBConn)

        ' Nothing from ExecuteScalar leaves -1, meaning not found.
        If (ObjItemID IsNot Nothing) Then
            RetValue = ObjItemID
        End If

        ' With MakeItem, a missing register is inserted with the trimmed code and a description
        ' built from the untrimmed one, e.g. " 05" gives Codice "05" and Descrizione "Cassa  05".
        ' AddItem fills in the new ID through its ByRef parameter.
        If (RetValue = -1) AndAlso (MakeItem = True) Then
            Dim RC As New RegistratoreCassa
            RC.SetDefault()
            RC.IDPV = IDPV
            RC.Codice = Codice.Trim
            RC.Descrizione = "Cassa " & Codice
            AddItem(RC)
            RetValue = RC.ID
        End If

        Return RetValue
    End Function

    ''' <summary>
    ''' Finds the store by its Codice in the PuntoVendita table, taking the first match, then looks
    ''' the register up within that store. The store code is not trimmed, unlike the register code.
    ''' </summary>
    Public Function GetItemID(ByVal Codice As String,
                              ByVal CodicePV As String,
                              Optional ByVal MakeItem As Boolean = False) As Integer
        ' A Nothing CodicePV is searched as an empty code. When no store matches, -1 is returned
        ' and no register is made.
        Dim IDPV As Integer = If(New TPSqlServer.MSSqlServer().ExecuteScalar(
            String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = '{3}'",
                          TableField_IDPV, "PuntoVendita",
                          "Codice", If(CodicePV, String.Empty).Replace("'", "''")),
            _DBConn), -1)
        If IDPV = -1 Then Return -1

        Return GetItemID(Codice, IDPV, MakeItem)
    End Function

    Public Function GetItem(ByVal CodiceCassa As String, ByVal CodicePV As String) As RegistratoreCassa
        ' Never creates a register. An unknown code pair looks up ID -1, which gives the
        ' SetDefault values unless a row has ID -1.
        Return GetItem(GetItemID(CodiceCassa, CodicePV, False))
    End Function

    Public Function GetItem(ByVal IDRegCassa As Integer) As RegistratoreCassa
        ' Reads from the view rather than the table, so the view must expose every column read
        ' below.
        Dim SQLQuery As String = String.Format("SELECT * FROM {0} WHERE IDRegCassa = {1}", ViewName, IDRegCassa)

        Dim sqlDB As New TPSqlServer.MSSqlServer()
        Dim Reader As SqlClient.SqlDataReader = sqlDB.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)

        Dim RC As New RegistratoreCassa
        RC.SetDefault()

        ' Only the string columns go through ToString. The integer, byte, enum and Boolean fields
        ' are converted directly, so a NULL in any of those columns throws instead of giving a
        ' default.
        If (Reader.Read() = True) Then
            RC.ID = Reader.Item(TableField_ID)
            RC.IDPV = Reader.Item(TableField_IDPV)
            RC.Codice = Reader.Item(TableField_Codice).ToString
            RC.Descrizione = Reader.Item(TableField_Descrizione).ToString
            RC.CodModelloPrinter = Reader.Item(TableField_CodModelloPrinter)
            RC.CodSottoModelloPrinter = Reader.Item(TableField_CodSottoModelloPrinter)
            RC.FP_DeviceName = Reader.Item(TableField_FP_DeviceName).ToString
            RC.FP_ComPort = Reader.Item(TableField_FP_ComPort).ToString
            RC.FP_BaudRate = Reader.Item(TableField_FP_BaudRate)
            RC.FP_DataBits = Reader.Item(TableField_FP_DataBits)
            RC.FP_Parity = Reader.Item(TableField_FP_Parity)
            RC.FP_StopBits = Reader.Item(TableField_FP_StopBits)
            RC.FP_NumTransOnStart = Reader.Item(TableField_FP_NumTransOnStart)
            RC.TPTouch_RemoteCmdAddress = Reader.Item(TableField_TPTouch_RemoteCmdAddress).ToString
            RC.TPTouch_RemoteCmdPort = Reader.Item(TableField_TPTouch_RemoteCmdPort)
            RC.TPTouch_PathCartellaDati = Reader.Item(TableField_TPTouch_PathCartellaDati).ToString

            ' Kept as an Object so it can be sent back unchanged by UpdItem or DelItem.
            RC.TimeStamp = Reader.Item(TableField_TimeStampCol)
            RC.IDClusterPrezzi = Reader.Item(TableField_IDClusterPrezzi)
        End If

        Reader.Close()

        Return RC
    End Function

    Public Sub AddItem(ByRef Item As RegistratoreCassa)
        Dim StoredProc As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspInsRegistratoreCassa", "@TimeStampCol", "@IDRegCassa")
        ' Names and values pair up by position, 16 each, so a new parameter needs an entry at the
        ' same index in both arrays. @TimeStampCol and @IDRegCassa start as Nothing and -1, and
        ' their values come back through StoredProc.
        StoredProc.ParametersName = {"@IDPV", "@Codice", "@Descrizione", "@CodModelloPrinter", "@CodSottoModelloPrinter", "@FP_ComPort", "@FP_BaudRate", "@FP_DataBits", "@FP_Parity", "@FP_StopBits", "@FP_NumTransOnStart", "@TPTouch_PathCartellaDati", "@TPTouch_RemoteCmdAddress", "@TPTouch_RemoteCmdPort", "@TimeStampCol", "@IDRegCassa"}
        StoredProc.ParametersValue = {Item.IDPV, Item.Codice, Item.Descrizione, Item.CodModelloPrinter.ToString("D"), Item.CodSottoModelloPrinter, Item.FP_ComPort, Item.FP_BaudRate, Item.FP_DataBits, Item.FP_Parity, Item.FP_StopBits, Item.FP_NumTransOnStart, Item.TPTouch_PathCartellaDati, Item.TPTouch_RemoteCmdAddress, Item.TPTouch_RemoteCmdPort, Nothing, -1}

        Dim sqlDB As New TPSqlServer.MSSqlServer()
        sqlDB.ExecStoredProcedure(StoredProc, _DBConn,, 360)

        Item.ID = StoredProc.IDFieldValue
        Item.TimeStamp = StoredProc.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As RegistratoreCassa)
        Dim StoredProc As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspUpdRegistratoreCassa", "@TimeStampCol")
        ' Same positional pairing as AddItem, with 17 entries. The loaded timestamp goes in as
        ' @OriginalTimeStampCol, and the new one is read back into the ByRef Item.
        StoredProc.ParametersName = {"@IDRegCassa", "@IDPV", "@Codice", "@Descrizione", "@CodModelloPrinter", "@CodSottoModelloPrinter", "@FP_ComPort", "@FP_BaudRate", "@FP_DataBits", "@FP_Parity", "@FP_StopBits", "@FP_NumTransOnStart", "@TPTouch_PathCartellaDati", "@TPTouch_RemoteCmdAddress", "@TPTouch_RemoteCmdPort", "@OriginalTimeStampCol", "@TimeStampCol"}
        StoredProc.ParametersValue = {Item.ID, Item.IDPV, Item.Codice, Item.Descrizione, Item.CodModelloPrinter.ToString("D"), Item.CodSottoModelloPrinter, Item.FP_ComPort, Item.FP_BaudRate, Item.FP_DataBits, Item.FP_Parity, Item.FP_StopBits, Item.FP_NumTransOnStart, Item.TPTouch_PathCartellaDati, Item.TPTouch_RemoteCmdAddress, Item.TPTouch_RemoteCmdPort, Item.TimeStamp, Nothing}

        Dim sqlDB As New TPSqlServer.MSSqlServer()
        sqlDB.ExecStoredProcedure(StoredProc, _DBConn,, 360)

        Item.TimeStamp = StoredProc.TimeStampFieldValue
    End Sub

    Public Sub DelItem(ByRef Item As RegistratoreCassa)
        Dim StoredProc As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspDelRegistratoreCassa")
        StoredProc.ParametersName = {"@IDRegCassa", "@TimeStampCol"}
        ' Sends the ID with the timestamp last read or returned for this Item.
        StoredProc.ParametersValue = {Item.ID, Item.TimeStamp}

        Dim sqlDB As New TPSqlServer.MSSqlServer()
        sqlDB.ExecStoredProcedure(StoredProc, _DBConn,, 360)
    End Sub

    Public Function CheckItem(ByRef Item As RegistratoreCassa) As CheckItemResult
        ' The blank test comes first, which also keeps CheckUniqueItemCod from calling Trim on a
        ' Nothing code. Uniqueness is checked only within Item.IDPV.
        If (String.IsNullOrWhiteSpace(Item.Codice)) Then Return CheckItemResult.CodiceObbligatorio
        If (CheckUniqueItemCod(Item.Codice, Item.ID, Item.IDPV) = False) Then Return CheckItemResult.CodiceNonUnivoco
        If (String.IsNullOrWhiteSpace(Item.Descrizione)) Then Return CheckItemResult.DescrizioneObbligatoria
        Return CheckItemResult.OK
    End Function

    Public Sub New(ByVal DBParams As TPSqlServer.MSSqlServer.DBParameters)
        MyBase.New(DBParams, TableName, ViewName, TableField_ID, TableField_Codice, {TableField_ID})
    End Sub
End Class
