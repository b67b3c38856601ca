''' <summary>
''' Opens its own connection in the constructor and uses it for every method until Dispose, so
''' instances must be disposed.
''' </summary>
Public Class Composizioni
    Implements IDisposable

    Private _DBConn As SqlClient.SqlConnection = Nothing
    Public Const TableName As String = "Composizione"
    Public Const TableField_ID As String = "IDComposizione"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_Descrizione As String = "Descrizione"
    ''' <summary>
    ''' Struttura minima da utilizzare per la definizione dell'oggetto
    ''' </summary>
    Public Structure Composizione
        Dim ID As Integer
        Dim Codice As String
        Dim Descrizione As String
        Dim TimeStamp As Object
        ''' <summary>
        ''' Imposta i valori di default della struttura
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            Codice = String.Empty
            Descrizione = String.Empty
            TimeStamp = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' Controllo univocità codice oggetto
    ''' </summary>
    ''' <param name="Codice">Codice da controllare</param>
    ''' <param name="ItemID">Eventuale identificativo da escludere (-1 per tutti gli elementi)</param>
    ''' <returns>Ritorna TRUE se il codice è univoco, FALSE se non lo è</returns>
    Private Function CheckUniqueItemCod(ByVal Codice As String, ByVal ItemID As Integer) As Boolean
        ' A blank code counts as unique, so several compositions may have no code. CheckItem
        ' has no separate check for a required code.
        If String.IsNullOrWhiteSpace(Codice) Then
            Return True
        Else
            Dim SQLQuery As String
            ' -1 means a new item and checks every row. Otherwise the item's own row is
            ' excluded, so saving it with its unchanged code is not a conflict.
            If ItemID = -1 Then
                ' The code is trimmed and single quotes are doubled for the SQL literal, e.g.
                ' L'UNO becomes 'L''UNO'.
                SQLQuery = String.Format("SELECT COUNT(*) FROM {0} WHERE Codice = '{1}'", TableName, Codice.Trim.Replace("'", "''"))
            Else
                SQLQuery = String.Format("SELECT COUNT(*) FROM {0} WHERE {1} <> {2} AND Codice = '{3}'", TableName, TableField_ID, ItemID, Codice.Trim.Replace("'", "''"))
            End If
            Dim MSDB As New TPSqlServer.MSSqlServer
            ' COUNT(*) always returns one row, so the result is never empty. Zero matches
            ' means unique.
            Return CInt(MSDB.ExecuteScalar(SQLQuery, _DBConn)) = 0
        End If
    End Function
    ''' <summary>
    ''' Recupera ID record a partire dall'oggetto specificato
    ''' </summary>
    ''' <param name="Codice">Codice dell'item da cercare</param>
    ''' <param name="MakeItem">Crea elemento se non esistente</param>
    ''' <returns>Ritorna l'identificativo della Composizione</returns>
    Public Function GetItemID(ByVal Codice As String, Optional ByVal MakeItem As Boolean = False) As Integer
        ' A blank code returns -1 and never creates an item, even with MakeItem.
        If String.IsNullOrWhiteSpace(Codice) Then
            Return -1
        Else
            Dim SQLQuery As String = String.Format("SELECT {0} FROM {1} WHERE Codice = '{2}'", TableField_ID, TableName, Codice.Trim.Replace("'", "''"))
            Dim MSDB As New TPSqlServer.MSSqlServer
            Dim Result As Object = MSDB.ExecuteScalar(SQLQuery, _DBConn)
            Dim ItemID As Integer = -1
            If Result IsNot Nothing Then
                ItemID = CInt(Result)
            End If
            If ItemID = -1 AndAlso MakeItem Then
                Dim NewItem As New Composizione
                NewItem.SetDefault()
                NewItem.Codice = Codice.Trim
                ' Code A1 gives the description "Composizione A1".
                NewItem.Descrizione = "Composizione " & Codice
                ' The new item is added without CheckItem. ByRef fills NewItem.ID, which is
                ' returned.
                AddItem(NewItem)
                ItemID = NewItem.ID
            End If
            Return ItemID
        End If
    End Function
    ''' <summary>
    ''' Lettura Informazioni dell'oggetto
    ''' </summary>
    ''' <param name="IDComposizione">ID oggetto</param>
    ''' <returns></returns>
    Public Function [GetItem](ByVal IDComposizione As Integer) As Composizione
        Dim SQLQuery As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}", TableName, TableField_ID, IDComposizione)
        Dim MSDB As New TPSqlServer.MSSqlServer
        Dim DBRead As SqlClient.SqlDataReader = MSDB.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)
        Dim ReturnObj As New Composizione
        ReturnObj.SetDefault()
        ' No match leaves the defaults, so ID -1 means not found. ToString turns null text
        ' columns into empty strings.
        If DBRead.Read Then
            ReturnObj.ID = CInt(DBRead(TableField_ID))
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
    Public Sub [AddItem](ByRef Item As Composizione)
        ' Parameter names are built from the field constants, so renaming a constant also
        ' renames the stored procedure parameter it must match.
        Dim StoredProp As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspInsComposizione", "@" & TableField_TimeStampCol, "@" & TableField_ID)
        ReDim StoredProp.ParametersName(3)
        StoredProp.ParametersName(0) = "@" & TableField_Codice
        StoredProp.ParametersName(1) = "@" & TableField_Descrizione
        StoredProp.ParametersName(2) = "@" & TableField_TimeStampCol
        StoredProp.ParametersName(3) = "@" & TableField_ID
        ReDim StoredProp.ParametersValue(3)
        StoredProp.ParametersValue(0) = Item.Codice
        StoredProp.ParametersValue(1) = Item.Descrizione
        StoredProp.ParametersValue(2) = Nothing
        StoredProp.ParametersValue(3) = -1
        Dim MSDB As New TPSqlServer.MSSqlServer
        MSDB.ExecStoredProcedure(StoredProp, _DBConn, TPSqlServer.MSSqlServer.ReturnValueType.NoReturnValue, 360)
        Item.ID = CInt(StoredProp.IDFieldValue)
        Item.TimeStamp = StoredProp.TimeStampFieldValue
    End Sub
    ''' <summary>
    ''' Aggiornamento Singolo Oggetto
    ''' </summary>
    ''' <param name="Item">Oggetto da aggiornare Valorizzato</param>
    Public Sub [UpdItem](ByRef Item As Composizione)
        Dim StoredProp As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspUpdComposizione", "@" & TableField_TimeStampCol, Nothing)
        ReDim StoredProp.ParametersName(4)
        StoredProp.ParametersName(0) = "@" & TableField_ID
        StoredProp.ParametersName(1) = "@" & TableField_Codice
        StoredProp.ParametersName(2) = "@" & TableField_Descrizione
        StoredProp.ParametersName(3) = "@Original" & TableField_TimeStampCol
        StoredProp.ParametersName(4) = "@" & TableField_TimeStampCol
        ReDim StoredProp.ParametersValue(4)
        StoredProp.ParametersValue(0) = Item.ID
        StoredProp.ParametersValue(1) = Item.Codice
        StoredProp.ParametersValue(2) = Item.Descrizione
        ' The current timestamp goes in both as the original value for the concurrency check
        ' and as the output placeholder. The new one is read back after the call.
        StoredProp.ParametersValue(3) = Item.TimeStamp
        StoredProp.ParametersValue(4) = Item.TimeStamp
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
    Public Sub [DelItem](ByRef Item As Composizione)
        Dim StoredProp As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspDelComposizione", Nothing, Nothing)
        ReDim StoredProp.ParametersName(1)
        StoredProp.ParametersName(0) = "@" & TableField_ID
        StoredProp.ParametersName(1) = "@" & TableField_TimeStampCol
        ReDim StoredProp.ParametersValue(1)
        StoredProp.ParametersValue(0) = Item.ID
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
        ' Fields, Filter and Sort are placed verbatim into the SQL text, so they must be SQL
        ' fragments. For example, {"Codice","Descrizione"}, "Codice LIKE 'A%'" and "Codice"
        ' give SELECT Codice,Descrizione FROM Composizione WHERE Codice LIKE 'A%' ORDER BY
        ' Codice.
        Dim SQLQuery As String = "SELECT {0} FROM {1}"
        ' Nothing and an empty array both select every column.
        If Fields Is Nothing OrElse Fields.Length = 0 Then
            SQLQuery = String.Format(SQLQuery, "*", TableName)
        Else
            SQLQuery = String.Format(SQLQuery, String.Join(",", Fields), TableName)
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
    Public Function [CheckItem](ByRef Item As Composizione) As CheckItemResult
        ' Uniqueness is checked first and queries the database. Only the first failure is
        ' reported.
        If CheckUniqueItemCod(Item.Codice, Item.ID) = False Then
            Return CheckItemResult.CodiceNonUnivoco
        ElseIf String.IsNullOrWhiteSpace(Item.Descrizione) Then
            Return CheckItemResult.DescrizioneObbligatoria
        Else
            Return CheckItemResult.OK
        End If
    End Function
    Public Sub New(ByVal DBParams As TPSqlServer.MSSqlServer.DBParameters)
        Dim MSDB As New TPSqlServer.MSSqlServer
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
