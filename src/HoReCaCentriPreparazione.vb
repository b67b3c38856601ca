''' <summary>
''' Preparation centres belong to a point of sale (IDPV), and codes are unique within one point
''' of sale, not across all. Reads use the view, and writes go through stored procedures on the
''' table.
''' </summary>
Public Class HoReCaCentriPreparazione
    Implements IDisposable

    Private _DBConn As SqlClient.SqlConnection = Nothing
    Public Const TableName As String = "HoReCa_CentroPreparazione"
    Public Const ViewName As String = "viewHoReCa_CentroPreparazione"
    Public Const TableField_ID As String = "IDHoReCaCentroPrep"
    Public Const TableField_IDPV As String = "IDPV"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    Public Const TableField_CodPV As String = "CodPV"
    Public Const TableField_DescrPV As String = "DescrPV"
    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_Descrizione As String = "Descrizione"
    Public Const CaptionField_CodPV As String = "Codice P.V."
    Public Const CaptionField_DescrPV As String = "Descr. P.V."

    ''' <summary>
    ''' Struttura minima da utilizzare per la definizione dell'oggetto
    ''' </summary>
    Public Structure HoReCaCentroPreparazione
        Dim ID As Integer
        Dim IDPV As Integer
        Dim Codice As String
        Dim Descrizione As String
        Dim TimeStamp As Object
        ''' <summary>
        ''' Imposta i valori di default della struttura
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            IDPV = -1
            Codice = String.Empty
            Descrizione = String.Empty
            TimeStamp = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' Controllo univocità codice oggetto
    ''' </summary>
    ''' <param name="Codice">Codice da controllare</param>
    ''' <param name="IDPV">Identificativo del punto vendita</param>
    ''' <param name="ItemID">Eventuale identificativo da escludere (-1 per tutti gli elementi)</param>
    ''' <returns>Ritorna TRUE se il codice è univoco, FALSE se non lo è</returns>
    Private Function CheckUniqueItemCod(Codice As String, IDPV As Integer, ItemID As Integer) As Boolean
        ' There is no blank-code guard here. A Nothing code throws on Trim, so callers must
        ' reject blank codes first, as CheckItem does.
        Dim SQLQuery As String
        If ItemID = -1 Then
            ' The check is scoped by IDPV, so code BAR under IDPV 1 and under IDPV 2 are both
            ' unique.
            SQLQuery = String.Format("SELECT COUNT(*) FROM {0} WHERE IDPV = {1} AND Codice = '{2}'", TableName, IDPV, Codice.Trim.Replace("'", "''"))
        Else
            ' Excluding the item's own ID lets an existing centre be saved with its unchanged
            ' code.
            SQLQuery = String.Format("SELECT COUNT(*) FROM {0} WHERE IDPV = {1} AND IDHoReCaCentroPrep <> {2} AND Codice = '{3}'", TableName, IDPV, ItemID, Codice.Trim.Replace("'", "''"))
        End If
        Dim MSDB As New TPSqlServer.MSSqlServer
        Return CInt(MSDB.ExecuteScalar(SQLQuery, _DBConn)) = 0
    End Function
    ''' <summary>
    ''' Recupera ID record a partire dall'oggetto specificato
    ''' </summary>
    ''' <param name="IDPV">ID punto vendita</param>
    ''' <param name="Codice">Codice item da cercare</param>
    ''' <param name="Descrizione">Eventuale Descrizione per Inserimento</param>
    ''' <param name="MakeItem">Crea elemento se non esistente</param>
    ''' <returns>Ritorna ID record o -1 non trovato</returns>
    Public Function GetItemID(IDPV As Integer, Codice As String, Optional Descrizione As String = Nothing, Optional ByVal MakeItem As Boolean = False) As Integer
        ' Only a Nothing or empty code returns -1. A whitespace-only code is still looked up
        ' and, with MakeItem, created.
        If String.IsNullOrEmpty(Codice) Then
            Return -1
        Else
            Dim OutID As Integer = -1
            Dim SQLQuery As String

            ' Unlike CheckUniqueItemCod, the code is not trimmed here. Only single quotes are
            ' doubled.
            SQLQuery = String.Format("SELECT {0} FROM {1} WHERE IDPV = {2} AND Codice = '{3}'", TableField_ID, TableName, IDPV, Codice.Replace("'", "''"))
            Dim MSDB As New TPSqlServer.MSSqlServer
            Dim Result As Object = MSDB.ExecuteScalar(SQLQuery, _DBConn)
            If Result IsNot Nothing Then
                OutID = CInt(Result)
            End If
            If OutID = -1 AndAlso MakeItem Then
                Dim NewItem As New HoReCaCentroPreparazione
                NewItem.SetDefault()
                NewItem.IDPV = IDPV
                NewItem.Codice = Codice
                ' With no description, code K1 gives "Centro Preparazione K1". A given
                ' description is stored trimmed.
                If String.IsNullOrEmpty(Descrizione) Then
                    NewItem.Descrizione = "Centro Preparazione " & Codice
                Else
                    NewItem.Descrizione = Descrizione.Trim
                End If
                ' The item is added without CheckItem. ByRef fills NewItem.ID, which is
                ' returned.
                AddItem(NewItem)
                OutID = NewItem.ID
            End If
            Return OutID
        End If
    End Function
    ''' <summary>
    ''' Lettura Informazioni dell'oggetto
    ''' </summary>
    ''' <param name="IDHoReCaCentroPrep">ID oggetto</param>
    ''' <returns></returns>
    Public Function [GetItem](IDHoReCaCentroPrep As Integer) As HoReCaCentroPreparazione
        ' This reads from the view, which must expose the ID, IDPV, Codice, Descrizione and
        ' TimeStampCol columns read below.
        Dim SQLQuery As String = String.Format("SELECT * FROM {0} WHERE IDHoReCaCentroPrep = {1}", ViewName, IDHoReCaCentroPrep)
        Dim MSDB As New TPSqlServer.MSSqlServer
        Dim DBRead As SqlClient.SqlDataReader = MSDB.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)
        Dim ReturnObj As New HoReCaCentroPreparazione
        ReturnObj.SetDefault()
        ' No match leaves the defaults, so ID -1 means not found. CInt throws if ID or IDPV is
        ' null.
        If DBRead.Read Then
            ReturnObj.ID = CInt(DBRead(TableField_ID))
            ReturnObj.IDPV = CInt(DBRead(TableField_IDPV))
            ReturnObj.Codice = DBRead(TableField_Codice).ToString
            ReturnObj.Descrizione = DBRead(TableField_Descrizione).ToString
            ReturnObj.TimeStamp = DBRead(TableField_TimeStampCol)
        End If
        ' Closing the reader frees the connection for the next command on it.
        DBRead.Close()
        Return ReturnObj
    End Function
    ''' <summary>
    ''' Inserisci Oggetto
    ''' </summary>
    ''' <param name="Item">Oggetto da inserire Valorizzato</param>
    Public Sub [AddItem](ByRef Item As HoReCaCentroPreparazione)
        ' Parameter names are built from the field constants, so they must match the stored
        ' procedure parameter names.
        Dim StoredProp As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspInsHoReCaCentroPrep", "@" & TableField_TimeStampCol, "@" & TableField_ID)
        ReDim StoredProp.ParametersName(4)
        StoredProp.ParametersName(0) = "@" & TableField_IDPV
        StoredProp.ParametersName(1) = "@" & TableField_Codice
        StoredProp.ParametersName(2) = "@" & TableField_Descrizione
        StoredProp.ParametersName(3) = "@" & TableField_TimeStampCol
        StoredProp.ParametersName(4) = "@" & TableField_ID
        ' Values pair with names by index. The last two are placeholders for the timestamp and
        ' ID outputs read back after the call.
        ReDim StoredProp.ParametersValue(4)
        StoredProp.ParametersValue(0) = Item.IDPV
        StoredProp.ParametersValue(1) = Item.Codice
        StoredProp.ParametersValue(2) = Item.Descrizione
        StoredProp.ParametersValue(3) = Nothing
        StoredProp.ParametersValue(4) = -1
        Dim MSDB As New TPSqlServer.MSSqlServer
        MSDB.ExecStoredProcedure(StoredProp, _DBConn, TPSqlServer.MSSqlServer.ReturnValueType.NoReturnValue, 360)
        Item.ID = CInt(StoredProp.IDFieldValue)
        Item.TimeStamp = StoredProp.TimeStampFieldValue
    End Sub
    ''' <summary>
    ''' Aggiornamento Singolo Oggetto
    ''' </summary>
    ''' <param name="Item">Oggetto da aggiornare Valorizzato</param>
    Public Sub [UpdItem](ByRef Item As HoReCaCentroPreparazione)
        Dim StoredProp As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspUpdHoReCaCentroPrep", "@" & TableField_TimeStampCol, Nothing)
        ReDim StoredProp.ParametersName(5)
        StoredProp.ParametersName(0) = "@" & TableField_ID
        StoredProp.ParametersName(1) = "@" & TableField_IDPV
        StoredProp.ParametersName(2) = "@" & TableField_Codice
        StoredProp.ParametersName(3) = "@" & TableField_Descrizione
        StoredProp.ParametersName(4) = "@Original" & TableField_TimeStampCol
        StoredProp.ParametersName(5) = "@" & TableField_TimeStampCol
        ReDim StoredProp.ParametersValue(5)
        StoredProp.ParametersValue(0) = Item.ID
        StoredProp.ParametersValue(1) = Item.IDPV
        StoredProp.ParametersValue(2) = Item.Codice
        StoredProp.ParametersValue(3) = Item.Descrizione
        ' The timestamp held by the item is the original value for the concurrency check. The
        ' next parameter receives the new one.
        StoredProp.ParametersValue(4) = Item.TimeStamp
        StoredProp.ParametersValue(5) = Nothing
        Dim MSDB As New TPSqlServer.MSSqlServer
        MSDB.ExecStoredProcedure(StoredProp, _DBConn, TPSqlServer.MSSqlServer.ReturnValueType.NoReturnValue, 360)
        ' Refreshing the timestamp lets the next UpdItem or DelItem on this item pass the
        ' check.
        Item.TimeStamp = StoredProp.TimeStampFieldValue
    End Sub
    ''' <summary>
    ''' Eliminazione Singolo Oggetto
    ''' </summary>
    ''' <param name="Item"></param>
    Public Sub [DelItem](ByRef Item As HoReCaCentroPreparazione)
        Dim StoredProp As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspDelHoReCaCentroPrep", Nothing, Nothing)
        ReDim StoredProp.ParametersName(1)
        StoredProp.ParametersName(0) = "@" & TableField_ID
        StoredProp.ParametersName(1) = "@" & TableField_TimeStampCol
        ReDim StoredProp.ParametersValue(1)
        StoredProp.ParametersValue(0) = Item.ID
        ' The item must carry the current timestamp from GetItem or the last write.
        StoredProp.ParametersValue(1) = Item.TimeStamp
        Dim MSDB As New TPSqlServer.MSSqlServer
        MSDB.ExecStoredProcedure(StoredProp, _DBConn, TPSqlServer.MSSqlServer.ReturnValueType.NoReturnValue, 360)
    End Sub
    ''' <summary>
    ''' Lista Elementi 
    ''' </summary>
    ''' <param name="Fields">Eventuali campi da estrarre (null per tutti)</param>
    ''' <param name="Filter">Eventuale filtro per la selezione dei record da estrarre</param>
    ''' <param name="Sort">Specifica ordinamento campi da ottenere</param>
    ''' <returns></returns>
    Public Function [ItemList](Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
        ' The list comes from the view. Filter and Sort are appended verbatim as SQL after
        ' WHERE and ORDER BY, so they must be valid SQL fragments.
        Dim SQLQuery As String = "SELECT {0} FROM {1}"
        If Fields Is Nothing OrElse Fields.Length = 0 Then
            SQLQuery = String.Format(SQLQuery, "*", ViewName)
        Else
            SQLQuery = String.Format(SQLQuery, String.Join(",", Fields), ViewName)
        End If
        If Not String.IsNullOrWhiteSpace(Filter) Then
            SQLQuery &= " WHERE " & Filter
        End If
        If Not String.IsNullOrWhiteSpace(Sort) Then
            SQLQuery &= " ORDER BY " & Sort
        End If
        Dim MSDB As New TPSqlServer.MSSqlServer
        Return MSDB.GetDataTable(SQLQuery, _DBConn, TableField_ID, 360)
    End Function

    ''' <summary>
    ''' Tipi di Risultati possibili per il controllo Codice
    ''' </summary>
    Public Enum CheckItemResult As Integer
        ''' <summary>
        ''' Codice valido
        ''' </summary>
        OK
        ''' <summary>
        ''' Codice obbligatorio
        ''' </summary>
        [CodiceObbligatorio]
        ''' <summary>
        ''' Codice non univoco
        ''' </summary>
        CodiceNonUnivoco
        ''' <summary>
        ''' Descrizione obbligatoria
        ''' </summary>
        DescrizioneObbligatoria
    End Enum
    ''' <summary>
    ''' Controllo Correttezza Informazioni Oggetto
    ''' </summary>
    ''' <param name="Item">Elemento da controllare</param>
    ''' <returns></returns>
    Public Function [CheckItem](ByRef Item As HoReCaCentroPreparazione) As CheckItemResult
        ' The blank-code check must come before CheckUniqueItemCod, which calls Trim without a
        ' null guard. Only the first failure is reported.
        If String.IsNullOrWhiteSpace(Item.Codice) Then
            Return CheckItemResult.CodiceObbligatorio
        ElseIf CheckUniqueItemCod(Item.Codice, Item.IDPV, Item.ID) = False Then
            Return CheckItemResult.CodiceNonUnivoco
        ElseIf String.IsNullOrWhiteSpace(Item.Descrizione) Then
            Return CheckItemResult.DescrizioneObbligatoria
        Else
            Return CheckItemResult.OK
        End If
    End Function
    Public Sub New(ByVal DBParams As TPSqlServer.MSSqlServer.DBParameters)
        Dim MSDB As New TPSqlServer.MSSqlServer
        ' The connection opened here is owned by the instance and closed by Dispose.
        _DBConn = MSDB.OpenDBConn(DBParams, 400S, 120S)
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If _DBConn IsNot Nothing Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    ' After the connection is disposed, _DBConn is Nothing, so no other
                    ' method may be called on this instance.
                    _DBConn = Nothing
                End If
            End If
        End If
        ' This is set even when disposing is False, so a later Dispose call does nothing.
        Me.disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
