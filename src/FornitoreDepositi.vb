Imports System.Data.SqlClient

''' <summary>
''' Classe di accesso ai dati della tabella Fornitore_Depositi
''' </summary>
Public Class FornitoreDepositi
    Implements IDisposable

    Private _DBConn As SqlConnection = Nothing


    ''' <summary>
    ''' Nome della tabella dei depositi
    ''' </summary>
    Public Const TableName As String = "Fornitore_Depositi"

    ''' <summary>
    ''' Nome del campo ID della tabella dei depositi
    ''' </summary>
    Public Const TableField_ID As String = "IDDepositoForn"
    Public Const TableField_IDFornitore As String = "IDFornitore"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_IDReparti As String = "IDReparti"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    Public Const CaptionField_Codice As String = TableField_Codice
    Public Const CaptionField_Descrizione As String = TableField_Descrizione
    Public Const CaptionField_Nota As String = TableField_Nota


    ''' <summary>
    ''' Struct per i dettagli del deposito
    ''' </summary>
    Public Structure FornitoreDeposito
        Public ID As Integer
        Public IDFornitore As Integer
        Public Codice As String
        Public Descrizione As String
        Public IDReparti() As String
        Public Nota As String
        Public TimeStamp As Object

        Public Sub SetDefault()
            ID = -1
            IDFornitore = -1
            Codice = String.Empty
            Descrizione = String.Empty
            IDReparti = {}
            Nota = String.Empty
            TimeStamp = Nothing
        End Sub

    End Structure


    ''' <summary>
    ''' Controlla se il codice è unico
    ''' </summary>
    Private Function CheckUniqueItemCod(ByVal IDFornitore As Integer, ByVal Codice As String, ByVal ItemID As Integer) As Boolean

        Dim cmdText As String

        If ItemID = -1 Then
            cmdText = String.Format("SELECT COUNT(*) FROM {0} WHERE IDFornitore = {1} AND Codice = '{2}'", TableName, IDFornitore, Codice.Trim.Replace("'", "''"))
        Else
            cmdText = String.Format("SELECT COUNT(*) FROM {0} WHERE IDFornitore = {1} AND IDDepositoForn <> {2} AND Codice = '{3}'", TableName, IDFornitore, ItemID, Codice.Trim.Replace("'", "''"))
        End If

        ' Creo il gestore del database
        Dim DBMng As New TPSqlServer.MSSqlServer

        ' Eseguo la query
        CheckUniqueItemCod = (CInt(DBMng.ExecuteScalar(cmdText, _DBConn)) = 0)

    End Function

    ''' <summary>
    ''' Ricupera l'ID del deposito
    ''' </summary>
    Public Function GetItemID(ByVal IDFornitore As Integer, ByVal Codice As String, Optional ByVal MakeItem As Boolean = False) As Integer

        GetItemID = -1

        ' Creo la stringa del comando
        Dim cmdText As String = String.Format("SELECT TOP 1 {0} FROM {1} WHERE IDFornitore = {2} AND Codice = '{3}'", TableField_ID, TableName, IDFornitore, If(Codice, String.Empty).Replace("'", "''"))

        ' Creo il gestore del database
        Dim DBMng As New TPSqlServer.MSSqlServer

        Dim Result As Object

        Result = DBMng.ExecuteScalar(cmdText, _DBConn)
        If Not Result Is Nothing Then
            GetItemID = CInt(Result)
        End If

        If GetItemID = -1 AndAlso MakeItem Then
            Dim newItem As New FornitoreDeposito
            newItem.SetDefault()

            newItem.IDFornitore = IDFornitore
            newItem.Codice = If(Codice, String.Empty)
            newItem.Descrizione = "Deposito " & Codice
            AddItem(newItem)

            GetItemID = newItem.ID
        End If

    End Function

    ''' <summary>
    ''' Ricupera l'elenco degli ID deposito
    ''' </summary>
    Public Function GetItemIDs(Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As Integer()

        ' Creo la stringa del comando
        Dim cmdText As String
        cmdText = String.Format("SELECT {0} FROM {1}", TableField_ID, TableName)

        If Not String.IsNullOrWhiteSpace(Filter) Then
            cmdText &= " WHERE " & Filter
        End If

        If Not String.IsNullOrWhiteSpace(Sort) Then
            cmdText &= " ORDER BY " & Sort
        End If

        Dim Result(-1) As Integer

        Dim DBMng As New TPSqlServer.MSSqlServer
        Dim rd As SqlDataReader = DBMng.ExecuteReader(cmdText, _DBConn, CommandBehavior.SingleResult, 360)

        While rd.Read
            ReDim Preserve Result(UBound(Result) + 1)
            Result(UBound(Result)) = rd(TableField_ID)
        End While

        rd.Close()

        Return Result

    End Function

    ''' <summary>
    ''' Ricupera i dati del deposito
    ''' </summary>
    Public Function GetItem(ByVal IDDepositoForn As Integer) As FornitoreDeposito

        ' Creo la stringa del comando
        Dim cmdText As String
        cmdText = String.Format("SELECT * FROM {0} WHERE IDDepositoForn = {1}", TableName, IDDepositoForn)

        ' Creo il gestore del database
        Dim DBMng As New TPSqlServer.MSSqlServer()
        Dim rd As SqlDataReader
        rd = DBMng.ExecuteReader(cmdText, _DBConn, CommandBehavior.SingleResult, 360)

        Dim Result As New FornitoreDeposito
        Result.SetDefault()
        If rd.Read Then
            Result.ID = rd(TableField_ID)
            Result.IDFornitore = rd(TableField_IDFornitore)
            Result.Descrizione = rd(TableField_Descrizione).ToString
            Result.Codice = rd(TableField_Codice).ToString
            Result.IDReparti = rd(TableField_IDReparti).ToString.Split("|")
            Result.Nota = rd(TableField_Nota).ToString
            Result.TimeStamp = rd(TableField_TimeStampCol)
        End If

        rd.Close()

        ' Restituisco il risultato
        Return Result

    End Function

    ''' <summary>
    ''' Ricupera l'elenco dei depositi
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable

        Dim cmdText As String = "SELECT {0} FROM {1}"

        If Fields Is Nothing OrElse Fields.Length = 0 Then
            cmdText = String.Format(cmdText, "*", TableName)
        Else
            cmdText = String.Format(cmdText, String.Join(",", Fields), TableName)
        End If

        If Not String.IsNullOrWhiteSpace(Filter) Then
            cmdText &= " WHERE " & Filter
        End If

        If Not String.IsNullOrWhiteSpace(Sort) Then
            cmdText &= " ORDER BY " & Sort
        End If


        Dim DbMng As New TPSqlServer.MSSqlServer

        ItemList = DbMng.GetDataTable(cmdText, _DBConn, TableField_ID, 360)

    End Function

    ''' <summary>
    ''' Aggiunge un nuovo deposito
    ''' </summary>
    Public Sub AddItem(ByRef Item As FornitoreDeposito)

        Dim DBMng As New TPSqlServer.MSSqlServer

        ' Definisco il nome della stored procedure
        Dim SPProperty As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspInsDepositoForn", "@" & TableField_TimeStampCol, "@" & TableField_ID)

        ReDim SPProperty.ParametersName(6), SPProperty.ParametersValue(6)
        SPProperty.ParametersName(0) = "@" & TableField_IDFornitore
        SPProperty.ParametersValue(0) = Item.IDFornitore

        SPProperty.ParametersName(1) = "@" & TableField_Descrizione
        SPProperty.ParametersValue(1) = Item.Descrizione

        SPProperty.ParametersName(2) = "@" & TableField_Codice
        SPProperty.ParametersValue(2) = Item.Codice

        SPProperty.ParametersName(3) = "@" & TableField_IDReparti
        SPProperty.ParametersValue(3) = String.Join("|", Item.IDReparti)

        SPProperty.ParametersName(4) = "@" & TableField_Nota
        SPProperty.ParametersValue(4) = Item.Nota

        SPProperty.ParametersName(5) = "@" & TableField_TimeStampCol
        SPProperty.ParametersValue(5) = Nothing

        SPProperty.ParametersName(6) = "@" & TableField_ID
        SPProperty.ParametersValue(6) = -1

        ' Eseguo la stored
        DBMng.ExecStoredProcedure(SPProperty, _DBConn, , 360)

        ' Aggiorno gli oggetti di ritorno
        Item.ID = CInt(SPProperty.IDFieldValue)
        Item.TimeStamp = SPProperty.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Aggiorna i dati del deposito
    ''' </summary>
    Public Sub UpdItem(ByRef Item As FornitoreDeposito)

        Dim DBMng As New TPSqlServer.MSSqlServer

        ' Definisco il nome della stored procedure
        Dim SPProperty As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspUpdDepositoForn", "@" & TableField_TimeStampCol, Nothing)

        ReDim SPProperty.ParametersName(7), SPProperty.ParametersValue(7)

        SPProperty.ParametersName(0) = "@" & TableField_ID
        SPProperty.ParametersValue(0) = Item.ID

        SPProperty.ParametersName(1) = "@" & TableField_IDFornitore
        SPProperty.ParametersValue(1) = Item.IDFornitore

        SPProperty.ParametersName(2) = "@" & TableField_Descrizione
        SPProperty.ParametersValue(2) = Item.Descrizione

        SPProperty.ParametersName(3) = "@" & TableField_Codice
        SPProperty.ParametersValue(3) = Item.Codice

        SPProperty.ParametersName(4) = "@" & TableField_IDReparti
        SPProperty.ParametersValue(4) = String.Join("|", Item.IDReparti)

        SPProperty.ParametersName(5) = "@" & TableField_Nota
        SPProperty.ParametersValue(5) = Item.Nota

        SPProperty.ParametersName(6) = "@Original" & TableField_TimeStampCol
        SPProperty.ParametersValue(6) = Item.TimeStamp

        SPProperty.ParametersName(7) = "@" & TableField_TimeStampCol
        SPProperty.ParametersValue(7) = Nothing

        ' Eseguo la stored
        DBMng.ExecStoredProcedure(SPProperty, _DBConn, , 360)

        ' Aggiorno gli oggetti di ritorno
        Item.TimeStamp = SPProperty.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Elimina il deposito
    ''' </summary>
    Public Sub DelItem(ByRef Item As FornitoreDeposito)

        Dim DBMng As New TPSqlServer.MSSqlServer

        ' Definisco il nome della stored procedure
        Dim SPProperty As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspDelDepositoForn", Nothing, Nothing)

        ReDim SPProperty.ParametersName(1), SPProperty.ParametersValue(1)

        SPProperty.ParametersName(0) = "@" & TableField_ID
        SPProperty.ParametersValue(0) = Item.ID

        SPProperty.ParametersName(1) = "@" & TableField_TimeStampCol
        SPProperty.ParametersValue(1) = Item.TimeStamp

        ' Eseguo la stored
        DBMng.ExecStoredProcedure(SPProperty, _DBConn, , 360)

    End Sub

    Enum CheckItemResult
        OK
        CodiceObbligatorio
        CodiceNonUnivoco
        DescrizioneObbligatoria
    End Enum

    ''' <summary>
    ''' Controlla i dati per un inserimento o un'aggiornamento
    ''' </summary>
    Public Function CheckItem(ByRef Item As FornitoreDeposito) As CheckItemResult

        ' Controllo del codice deposito
        If String.IsNullOrWhiteSpace(Item.Codice) Then
            Return CheckItemResult.CodiceObbligatorio
        End If


        ' Controllo se il codice è univoco
        If Not CheckUniqueItemCod(Item.IDFornitore, Item.Codice, Item.ID) Then
            Return CheckItemResult.CodiceNonUnivoco
        End If


        If String.IsNullOrWhiteSpace(Item.Descrizione) Then
            Return CheckItemResult.DescrizioneObbligatoria
        End If


        Return CheckItemResult.OK

    End Function

    ''' <summary>
    ''' Costruttore della classe
    ''' </summary>
    ''' <param name="DBParams">Parametri del database</param>
    Public Sub New(ByVal DBParams As TPSqlServer.MSSqlServer.DBParameters)

        ' Apro la connessione
        Dim DBMng As New TPSqlServer.MSSqlServer
        _DBConn = DBMng.OpenDBConn(DBParams, 400, 120)

    End Sub

    ' Per rilevare chiamate ridondanti
    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If _DBConn IsNot Nothing Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
