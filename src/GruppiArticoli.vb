Imports System.Data.SqlClient

Public Class GruppiArticoli
    Implements IDisposable

    Private _DBConn As SqlConnection = Nothing


    ''' <summary>
    ''' Nome della tabella 
    ''' </summary>
    Public Const TableName As String = "GruppoArticoli"

    ''' <summary>
    ''' Campi della tabella 
    ''' </summary>
    Public Const TableField_ID As String = "IDGruppoArt"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    Public Const CaptionField_Codice As String = TableField_Codice
    Public Const CaptionField_Descrizione As String = TableField_Descrizione


    ''' <summary>
    ''' Struct per i dettagli del gruppo
    ''' </summary>
    Public Structure GruppoArticoli
        Public ID As Integer
        Public Codice As String
        Public Descrizione As String
        Public TimeStamp As Object

        Public Sub SetDefault()
            ID = -1
            Codice = String.Empty
            Descrizione = String.Empty
            TimeStamp = Nothing
        End Sub

    End Structure


    ''' <summary>
    ''' Controlla se il codice è unico
    ''' </summary>
    Private Function CheckUniqueItemCod(ByVal Codice As String, ByVal ItemID As Integer) As Boolean

        If String.IsNullOrWhiteSpace(Codice) Then
            Return True
        End If

        Dim cmdText As String
        If ItemID = -1 Then
            cmdText = String.Format("SELECT COUNT(*) FROM {0} WHERE Codice = '{1}'", TableName, Codice.Trim.Replace("'", "''"))
        Else
            cmdText = String.Format("SELECT COUNT(*) FROM {0} WHERE IDGruppoArt <> {1} AND Codice = '{2}'", TableName, ItemID, Codice.Trim.Replace("'", "''"))
        End If

        ' Creo il gestore del database
        Dim DBMng As New TPSqlServer.MSSqlServer

        ' Eseguo la query
        CheckUniqueItemCod = (CInt(DBMng.ExecuteScalar(cmdText, _DBConn)) = 0)

    End Function

    ''' <summary>
    ''' Ricupera l'ID del gruppo
    ''' </summary>
    Public Function GetItemID(ByVal Codice As String, Optional MakeItem As Boolean = False) As Integer

        If String.IsNullOrWhiteSpace(Codice) Then
            Return -1
        End If

        ' Creo la stringa del comando
        Dim cmdText As String = String.Format("SELECT IDGruppoArt FROM {0} WHERE Codice = '{1}'", TableName, Codice.Trim.Replace("'", "''"))

        ' Creo il gestore del database
        Dim DBMng As New TPSqlServer.MSSqlServer

        Dim Result As Object

        Result = DBMng.ExecuteScalar(cmdText, _DBConn)

        GetItemID = -1
        If Not Result Is Nothing Then
            GetItemID = CInt(Result)
        End If

        If GetItemID = -1 AndAlso MakeItem Then

            Dim newItem As New GruppoArticoli
            newItem.SetDefault()
            newItem.Codice = Codice.Trim
            newItem.Descrizione = "Gruppo Articoli " & Codice
            AddItem(newItem)

            GetItemID = newItem.ID
        End If

    End Function

    ''' <summary>
    ''' Ricupera i dati del gruppo
    ''' </summary>
    Public Function GetItem(ByVal IDGruppoArt As Integer) As GruppoArticoli

        ' Creo la stringa del comando
        Dim cmdText As String
        cmdText = String.Format("SELECT * FROM {0} WHERE IDGruppoArt = {1}", TableName, IDGruppoArt)

        ' Creo il gestore del database
        Dim DBMng As New TPSqlServer.MSSqlServer()
        Dim rd As SqlDataReader
        rd = DBMng.ExecuteReader(cmdText, _DBConn, CommandBehavior.SingleResult, 360)

        Dim Result As New GruppoArticoli
        Result.SetDefault()
        If rd.Read Then
            Result.ID = rd(TableField_ID)
            Result.Codice = rd(TableField_Codice).ToString
            Result.Descrizione = rd(TableField_Descrizione).ToString
            Result.TimeStamp = rd(TableField_TimeStampCol)
        End If

        rd.Close()

        ' Restituisco il risultato
        Return Result

    End Function

    ''' <summary>
    ''' Aggiunge un nuovo gruppo
    ''' </summary>
    Public Sub AddItem(ByRef Item As GruppoArticoli)

        Dim DBMng As New TPSqlServer.MSSqlServer

        ' Definisco il nome della stored procedure
        Dim SPProperty As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspInsGruppoArt", "@" & TableField_TimeStampCol, "@" & TableField_ID)

        ReDim SPProperty.ParametersName(3), SPProperty.ParametersValue(3)
        SPProperty.ParametersName(0) = "@" & TableField_Codice
        SPProperty.ParametersValue(0) = Item.Codice

        SPProperty.ParametersName(1) = "@" & TableField_Descrizione
        SPProperty.ParametersValue(1) = Item.Descrizione

        SPProperty.ParametersName(2) = "@" & TableField_TimeStampCol
        SPProperty.ParametersValue(2) = Nothing

        SPProperty.ParametersName(3) = "@" & TableField_ID
        SPProperty.ParametersValue(3) = -1

        ' Eseguo la stored
        DBMng.ExecStoredProcedure(SPProperty, _DBConn, , 360)

        ' Aggiorno gli oggetti di ritorno
        Item.ID = CInt(SPProperty.IDFieldValue)
        Item.TimeStamp = SPProperty.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Aggiorna i dati del gruppo
    ''' </summary>
    Public Sub UpdItem(ByRef Item As GruppoArticoli)

        Dim DBMng As New TPSqlServer.MSSqlServer

        ' Definisco il nome della stored procedure
        Dim SPProperty As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspUpdGruppoArt", "@" & TableField_TimeStampCol, Nothing)

        ReDim SPProperty.ParametersName(4), SPProperty.ParametersValue(4)

        SPProperty.ParametersName(0) = "@" & TableField_ID
        SPProperty.ParametersValue(0) = Item.ID

        SPProperty.ParametersName(1) = "@" & TableField_Codice
        SPProperty.ParametersValue(1) = Item.Codice

        SPProperty.ParametersName(2) = "@" & TableField_Descrizione
        SPProperty.ParametersValue(2) = Item.Descrizione

        SPProperty.ParametersName(3) = "@Original" & TableField_TimeStampCol
        SPProperty.ParametersValue(3) = Item.TimeStamp

        SPProperty.ParametersName(4) = "@" & TableField_TimeStampCol
        SPProperty.ParametersValue(4) = Item.TimeStamp

        ' Eseguo la stored
        DBMng.ExecStoredProcedure(SPProperty, _DBConn, , 360)

        ' Aggiorno gli oggetti di ritorno
        Item.TimeStamp = SPProperty.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Elimina il gruppo
    ''' </summary>
    Public Sub DelItem(ByRef Item As GruppoArticoli)

        Dim DBMng As New TPSqlServer.MSSqlServer

        ' Definisco il nome della stored procedure
        Dim SPProperty As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspDelGruppoArt", Nothing, Nothing)

        ReDim SPProperty.ParametersName(1), SPProperty.ParametersValue(1)

        SPProperty.ParametersName(0) = "@" & TableField_ID
        SPProperty.ParametersValue(0) = Item.ID

        SPProperty.ParametersName(1) = "@" & TableField_TimeStampCol
        SPProperty.ParametersValue(1) = Item.TimeStamp

        ' Eseguo la stored
        DBMng.ExecStoredProcedure(SPProperty, _DBConn, , 360)

    End Sub

    ''' <summary>
    ''' Ricupera l'elenco dei gruppi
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

    Enum CheckItemResult
        OK
        CodiceNonUnivoco
        DescrizioneObbligatoria
    End Enum

    ''' <summary>
    ''' Controlla i dati
    ''' </summary>
    Public Function CheckItem(ByRef Item As GruppoArticoli) As CheckItemResult

        ' Controllo se il codice è univoco
        If Not CheckUniqueItemCod(Item.Codice, Item.ID) Then
            Return CheckItemResult.CodiceNonUnivoco
        End If

        ' Controllo della descrizione
        If String.IsNullOrWhiteSpace(Item.Descrizione) Then
            Return CheckItemResult.DescrizioneObbligatoria
        End If

        Return CheckItemResult.OK

    End Function

    ''' <summary>
    ''' Restituisce il codice del gruppo
    ''' </summary>
    ''' <param name="IDGruppoArt">ID</param>
    Public Function GetItemCode(ByVal IDGruppoArt As Integer) As String

        Dim cmdText As String = String.Format("SELECT TOP 1 Codice FROM GruppoArticoli WHERE IDGruppoArt = {0}", IDGruppoArt)

        ' Creo il gestore del database
        Dim DBMng As New TPSqlServer.MSSqlServer
        GetItemCode = Convert.ToString(DBMng.ExecuteScalar(cmdText, _DBConn)).Trim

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
