Imports System.Data.SqlClient

''' <summary>
''' Classe di accesso ai dati della tabella Etichetta_Layout
''' </summary>
Public Class LayoutEtichette
    Implements IDisposable

    Private _DBConn As SqlConnection = Nothing


    ''' <summary>
    ''' Nome della tabella dei layout
    ''' </summary>
    Public Const TableName As String = "Etichetta_Layout"
    ''' <summary>
    ''' Nome della vista dei layout
    ''' </summary>
    Public Const ViewName As String = "viewEtichetta_Layout"

    ''' <summary>
    ''' Nome del campo ID della tabella dei layout
    ''' </summary>
    Public Const TableField_ID As String = "IDLayoutEtichetta"
    Public Const TableField_CodTipo As String = "CodTipo"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_FileLayout As String = "FileLayout"
    Public Const TableField_FLDefault As String = "FLDefault"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    Public Const TableField_DescrTipo As String = "DescrTipo"

    Public Const CaptionField_Codice As String = TableField_Codice
    Public Const CaptionField_Descrizione As String = TableField_Descrizione
    Public Const CaptionField_DescrTipo As String = "Tipo"
    Public Const CaptionField_FLDefault As String = "Default"

    ''' <summary>
    ''' Struct per i dettagli del layout
    ''' </summary>
    Public Structure LayoutEtichetta

        ''' <summary>
        ''' Id del layout
        ''' </summary>
        Public ID As Integer

        Public Tipo As TipoLayout

        Public Codice As String

        ''' <summary>
        ''' Descrizione del layout
        ''' </summary>
        Public Descrizione As String

        ''' <summary>
        ''' Decrizione del file del layout (solo il nome del file senza il path completo)
        ''' </summary>
        Public FileLayout As String

        ''' <summary>
        ''' Indica se è un layout di default
        ''' </summary>
        Public [Default] As Boolean

        ''' <summary>
        ''' TimeStamp
        ''' </summary>
        Public TimeStamp As Object

        Public Sub SetDefault()
            ID = -1
            Tipo = TipoLayout.Standard
            Codice = String.Empty
            Descrizione = String.Empty
            FileLayout = String.Empty
            [Default] = False
            TimeStamp = Nothing
        End Sub

    End Structure


    ''' <summary>
    ''' TIpo del layout
    ''' </summary>
    Enum TipoLayout
        Standard = 1
        Offerta = 2
        Prodotto = 3
        Lotto = 4
        ElettronicaSmall = 11
        ElettronicaNormale = 12
        ElettronicaMacelleria = 13
        ElettronicaOrtofrutta = 14
        ElettronicaPescheria = 15
    End Enum

    ''' <summary>
    ''' Controlla se il codice è unico
    ''' </summary>
    Private Function CheckUniqueItemCod(ByVal Codice As String, ByVal ItemID As Integer) As Boolean

        Dim cmdText As String

        If ItemID = -1 Then
            cmdText = String.Format("SELECT COUNT(*) FROM {0} WHERE Codice = '{1}'", TableName, Codice.Trim.Replace("'", "''"))
        Else
            cmdText = String.Format("SELECT COUNT(*) FROM {0} WHERE IDLayoutEtichetta <> {1} AND Codice = '{2}'", TableName, ItemID, Codice.Trim.Replace("'", "''"))
        End If

        ' Creo il gestore del database
        Dim DBMng As New TPSqlServer.MSSqlServer

        ' Eseguo la query
        CheckUniqueItemCod = (CInt(DBMng.ExecuteScalar(cmdText, _DBConn)) = 0)

    End Function


    ''' <summary>
    ''' Ricupera l'elenco degli ID layout
    ''' </summary>
    ''' <param name="Filter">Filtro</param>
    ''' <param name="Sort">Sort</param>
    ''' <returns>Elenco degli ID dei layout</returns>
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
    ''' Ricupera l'ID del layout tramite il codice
    ''' </summary>
    Public Function GetItemID(ByVal Codice As String) As Integer

        GetItemID = -1

        If String.IsNullOrWhiteSpace(Codice) Then
            Exit Function
        End If

        ' Creo la stringa del comando
        Dim cmdText As String = String.Format("SELECT IDLayoutEtichetta FROM {0} WHERE Codice = '{1}'", TableName, Codice.Trim.Replace("'", "''"))

        ' Creo il gestore del database
        Dim DBMng As New TPSqlServer.MSSqlServer

        Dim Result As Object

        Result = DBMng.ExecuteScalar(cmdText, _DBConn)
        If Not Result Is Nothing Then
            GetItemID = CInt(Result)
        End If

    End Function

    ''' <summary>
    ''' Ricupera l'ID dell'etichetta di default di un tipo specifico
    ''' </summary>
    Public Function GetDefaultItemID(ByVal Tipo As TipoLayout) As Integer
        GetDefaultItemID = -1

        ' Creo la stringa del comando
        Dim cmdText As String = String.Format("SELECT TOP 1 IDLayoutEtichetta FROM {0} WHERE CodTipo = {1} AND FLDefault = 1", TableName, Tipo.ToString("D"))

        ' Creo il gestore del database
        Dim DBMng As New TPSqlServer.MSSqlServer

        Dim Result As Object

        Result = DBMng.ExecuteScalar(cmdText, _DBConn)
        If Not Result Is Nothing Then
            GetDefaultItemID = CInt(Result)
        End If

    End Function

    ''' <summary>
    ''' Ricupera l'ID dell'etichetta di default di uno dei tipi specificati
    ''' </summary>
    Public Function GetDefaultItemID(ByVal Tipo() As String) As Integer
        GetDefaultItemID = -1

        ' Creo la stringa del comando
        Dim cmdText As String = String.Format("SELECT TOP 1 IDLayoutEtichetta FROM {0} WHERE CodTipo IN ({1}) AND FLDefault = 1", TableName, String.Join(",", Tipo))

        ' Creo il gestore del database
        Dim DBMng As New TPSqlServer.MSSqlServer

        Dim Result As Object

        Result = DBMng.ExecuteScalar(cmdText, _DBConn)
        If Not Result Is Nothing Then
            GetDefaultItemID = CInt(Result)
        End If

    End Function


    ''' <summary>
    ''' Ricupera i dati del layout
    ''' </summary>
    ''' <param name="IDLayoutEtichetta">ID</param>
    Public Function GetItem(ByVal IDLayoutEtichetta As Integer) As LayoutEtichetta

        ' Creo la stringa del comando
        Dim cmdText As String
        cmdText = String.Format("SELECT * FROM {0} WHERE IDLayoutEtichetta = {1}", TableName, IDLayoutEtichetta)

        ' Creo il gestore del database
        Dim DBMng As New TPSqlServer.MSSqlServer()
        Dim rd As SqlDataReader
        rd = DBMng.ExecuteReader(cmdText, _DBConn, CommandBehavior.SingleResult, 360)

        Dim Result As New LayoutEtichetta
        Result.SetDefault()
        If rd.Read Then
            Result.ID = rd(TableField_ID)
            Result.Tipo = CInt(rd(TableField_CodTipo))
            Result.Codice = rd(TableField_Codice).ToString
            Result.Descrizione = rd(TableField_Descrizione).ToString
            Result.FileLayout = rd(TableField_FileLayout).ToString
            Result.Default = rd(TableField_FLDefault)
            Result.TimeStamp = rd(TableField_TimeStampCol)
        End If

        rd.Close()

        ' Restituisco il risultato
        Return Result

    End Function


    ''' <summary>
    ''' Aggiunge un nuovo layout
    ''' </summary>
    Public Sub AddItem(ByRef Item As LayoutEtichetta)

        Dim DBMng As New TPSqlServer.MSSqlServer

        ' Definisco il nome della stored procedure
        Dim SPProperty As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspInsLayoutEtichetta", "@" & TableField_TimeStampCol, "@" & TableField_ID)

        ReDim SPProperty.ParametersName(6), SPProperty.ParametersValue(6)
        SPProperty.ParametersName(0) = "@" & TableField_Codice
        SPProperty.ParametersValue(0) = Item.Codice

        SPProperty.ParametersName(1) = "@" & TableField_CodTipo
        SPProperty.ParametersValue(1) = Item.Tipo.ToString("D")

        SPProperty.ParametersName(2) = "@" & TableField_Descrizione
        SPProperty.ParametersValue(2) = Item.Descrizione

        SPProperty.ParametersName(3) = "@" & TableField_FileLayout
        SPProperty.ParametersValue(3) = Item.FileLayout

        SPProperty.ParametersName(4) = "@" & TableField_FLDefault
        SPProperty.ParametersValue(4) = Item.Default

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
    ''' Aggiorna i dati del layout
    ''' </summary>
    Public Sub UpdItem(ByRef Item As LayoutEtichetta)

        Dim DBMng As New TPSqlServer.MSSqlServer

        ' Definisco il nome della stored procedure
        Dim SPProperty As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspUpdLayoutEtichetta", "@" & TableField_TimeStampCol, Nothing)

        ReDim SPProperty.ParametersName(7), SPProperty.ParametersValue(7)

        SPProperty.ParametersName(0) = "@" & TableField_ID
        SPProperty.ParametersValue(0) = Item.ID

        SPProperty.ParametersName(1) = "@" & TableField_Codice
        SPProperty.ParametersValue(1) = Item.Codice

        SPProperty.ParametersName(2) = "@" & TableField_CodTipo
        SPProperty.ParametersValue(2) = Item.Tipo.ToString("D")

        SPProperty.ParametersName(3) = "@" & TableField_Descrizione
        SPProperty.ParametersValue(3) = Item.Descrizione

        SPProperty.ParametersName(4) = "@" & TableField_FileLayout
        SPProperty.ParametersValue(4) = Item.FileLayout

        SPProperty.ParametersName(5) = "@" & TableField_FLDefault
        SPProperty.ParametersValue(5) = Item.Default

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
    ''' Elimina il layout
    ''' </summary>
    Public Sub DelItem(ByRef Item As LayoutEtichetta)

        Dim DBMng As New TPSqlServer.MSSqlServer

        ' Definisco il nome della stored procedure
        Dim SPProperty As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspDelLayoutEtichetta", Nothing, Nothing)

        ReDim SPProperty.ParametersName(1), SPProperty.ParametersValue(1)

        SPProperty.ParametersName(0) = "@" & TableField_ID
        SPProperty.ParametersValue(0) = Item.ID

        SPProperty.ParametersName(1) = "@" & TableField_TimeStampCol
        SPProperty.ParametersValue(1) = Item.TimeStamp

        ' Eseguo la stored
        DBMng.ExecStoredProcedure(SPProperty, _DBConn, , 360)

    End Sub

    ''' <summary>
    ''' Ricupera l'elenco dei layout
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable

        Dim cmdText As String = "SELECT {0} FROM {1}"

        If Fields Is Nothing OrElse Fields.Length = 0 Then
            cmdText = String.Format(cmdText, "*", ViewName)
        Else
            cmdText = String.Format(cmdText, String.Join(",", Fields), ViewName)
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
        CodiceObbligatorio
        CodiceNonUnivoco
        DescrizioneObbligatoria
        FileLayoutObbligatorio
    End Enum

    ''' <summary>
    ''' Controlla i dati
    ''' </summary>
    Public Function CheckItem(ByRef Item As LayoutEtichetta) As CheckItemResult

        ' Controllo del codice del layout
        If String.IsNullOrWhiteSpace(Item.Codice) Then
            Return CheckItemResult.CodiceObbligatorio
        End If


        ' Controllo se il codice è univoco
        If Not CheckUniqueItemCod(Item.Codice, Item.ID) Then
            Return CheckItemResult.CodiceNonUnivoco
        End If

        ' Controllo della descrizione
        If String.IsNullOrWhiteSpace(Item.Descrizione) Then
            Return CheckItemResult.DescrizioneObbligatoria
        End If

        If (Item.Tipo = TipoLayout.Standard OrElse
            Item.Tipo = TipoLayout.Offerta OrElse
            Item.Tipo = TipoLayout.Prodotto OrElse
            Item.Tipo = TipoLayout.Lotto) AndAlso
            String.IsNullOrEmpty(Item.FileLayout) Then
            Return CheckItemResult.FileLayoutObbligatorio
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
