Imports System.Data.SqlClient
Imports TPSqlServer
Imports TPSqlServer.MSSqlServer
Imports TPCommon

''' <summary>
''' Keeps one SqlConnection open from the constructor until Dispose, and every read, write and check
''' on Classe rows goes through that shared _DBConn. Each method builds its own short-lived
''' MSSqlServer helper, so the instance must not be used after Dispose has set the connection to
''' Nothing.
''' </summary>
Public Class Classi
    Implements IDisposable

#Region "Private"
    Private _DBConn As SqlConnection = Nothing
#End Region

#Region "Constants"
    ''' <summary>
    ''' Inserts, updates, deletes, the uniqueness check and GetItemID work on the base table.
    ''' ItemList and GetItem read ViewName instead, so GetItem relies on the view exposing the same
    ''' column names as the TableField_ constants.
    ''' </summary>
    Public Const TableName As String = "Classe"
    Public Const ViewName As String = "viewClasse"
    Public Const TableField_ID As String = "IDClasse"
    Public Const TableField_IDCategoria As String = "IDCategoria"
    Public Const TableField_IDRepartoCassa As String = "IDRepartoCassa"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    Public Const TableField_CodCategoria As String = "CodCategoria"

    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_Descrizione As String = "Descrizione"
    Public Const CaptionField_Nota As String = "Nota"
#End Region

#Region "Enum"
    ''' <summary>
    ''' CheckItem returns one of these values. It reports the first rule that fails, in this order:
    ''' code present, code unique within the category, description present.
    ''' </summary>
    Public Enum CheckItemResult As Integer
        OK = 0
        CodiceObbligatorio = 1
        CodiceNonUnivoco = 2
        DescrizioneObbligatoria = 3
    End Enum
#End Region

#Region "Structure"
    ''' <summary>
    ''' Holds one row in memory. A value of -1 in the ID fields means "not stored" or "not set". A
    ''' value made with New alone has ID 0 and Nothing strings, so call SetDefault first; otherwise
    ''' CheckUniqueItemCod would exclude row 0 instead of treating the item as new.
    ''' </summary>
    Public Structure Classe
        Public ID As Integer
        Public IDCategoria As Integer
        Public Codice As String
        Public Descrizione As String
        Public IDRepartoCassa As Integer
        Public Nota As String
        ''' <summary>
        ''' Holds the TimeStampCol value from the last GetItem, AddItem or UpdItem. UpdItem and
        ''' DelItem send it back to the procedures, so it must be the most recent value for this
        ''' row.
        ''' </summary>
        Public TimeStamp As Object    'Gestione della concorrenza
        Public Sub SetDefault()
            ID = -1
            IDCategoria = -1
            Codice = String.Empty
            Descrizione = String.Empty
            IDRepartoCassa = -1
            Nota = String.Empty
            TimeStamp = Nothing
        End Sub
    End Structure
#End Region

#Region "Function/Sub"

    ''' <summary>
    ''' Returns True when no other row in the same category already uses the trimmed code. With
    ''' IDClasse -1 (a new item) every row counts. Otherwise the item's own row is excluded, so item
    ''' 5 saved again with its unchanged code "A1" counts 0 and passes. Quotes are doubled, so O'K
    ''' becomes 'O''K' in the SQL text.
    ''' </summary>
    Private Function CheckUniqueItemCod(ByVal Codice As String, ByVal IDCategoria As Integer, ByVal IDClasse As Integer) As Boolean
        'La funzione verifica che il codice della classe non sia gia utilizzato su tabella
        Dim strSQL As String

        If IDClasse = -1 Then
            strSQL = String.Format("SELECT COUNT(*) FROM {0} WHERE IDCategoria = {1} AND Codice = '{2}'", TableName, IDCategoria, Codice.Trim.Replace("'", "''"))
        Else
            strSQL = String.Format("SELECT COUNT(*) FROM {0} WHERE IDCategoria = {1} AND IDClasse <> {2} AND Codice = '{3}'", TableName, IDCategoria, IDClasse, Codice.Trim.Replace("'", "''"))
        End If

        Dim MSDB As MSSqlServer = New MSSqlServer
        ' COUNT(*) is converted with CInt, and a count of zero means the code is free.
        Return (CInt(MSDB.ExecuteScalar(strSQL, _DBConn)) = 0)
    End Function

    ''' <summary>
    ''' Builds the query from its parts. For example, Fields {"Codice","Descrizione"}, Filter
    ''' "IDCategoria = 2" and Sort "Codice" give SELECT Codice,Descrizione FROM viewClasse WHERE
    ''' IDCategoria = 2 ORDER BY Codice. Filter and Sort are appended exactly as passed, so they
    ''' must be complete SQL fragments with their own quoting. Nothing or blank text leaves the
    ''' clause out.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
        Dim strSQL As String = "SELECT {0} FROM {1}"
        Dim MSDB As MSSqlServer

        'Gestione campi da estrarre
        If Fields Is Nothing OrElse Fields.Length = 0 Then
            strSQL = String.Format(strSQL, "*", ViewName)
        Else
            strSQL = String.Format(strSQL, String.Join(",", Fields), ViewName)
        End If

        'Gestione filtro dati
        If Not String.IsNullOrWhiteSpace(Filter) Then
            strSQL &= " WHERE " & Filter
        End If

        'Gestione ordinamento dati
        If Not String.IsNullOrWhiteSpace(Sort) Then
            strSQL &= " ORDER BY " & Sort
        End If

        'Estrazione dei dati
        MSDB = New MSSqlServer
        Return MSDB.GetDataTable(strSQL, _DBConn, TableField_ID, 360)
    End Function

    Public Sub AddItem(ByRef Item As Classe)
        ' The debug entry is written before the procedure runs, so it appears even when the insert
        ' then fails.
        Log.WriteLog(Log.LevelType.DEBUG, Log.LoggerType.FILE, String.Format("Insert Clase: '{0} - {1} - {2}'", Item.IDCategoria, Item.Codice, Item.Descrizione))

        ' After execution the new ID and timestamp are read from IDFieldValue and
        ' TimeStampFieldValue and copied into the caller's Item, which is why Item is ByRef. The
        ' @TimeStampCol and @IDClasse slots, also named in the constructor, are sent as Nothing
        ' and -1.
        Dim SPParameters As New StoredProcedureProperty("uspInsClasse", "@TimeStampCol", "@IDClasse")
        ' Names and values are paired by position. A parameter added to one array needs its
        ' partner at the same index in the other.
        SPParameters.ParametersName = {"@IDCategoria", "@Codice", "@Descrizione", "@Nota", "@IDRepartoCassa", "@TimeStampCol", "@IDClasse"}
        SPParameters.ParametersValue = {Item.IDCategoria, Item.Codice, Item.Descrizione, Item.Nota, Item.IDRepartoCassa, Nothing, -1}

        Dim MSDB As MSSqlServer = New MSSqlServer
        MSDB.ExecStoredProcedure(SPParameters, _DBConn)

        Item.ID = SPParameters.IDFieldValue
        Item.TimeStamp = SPParameters.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As Classe)
        Log.WriteLog(Log.LevelType.DEBUG, Log.LoggerType.FILE, String.Format("Update Clase: '{0} - {1} - {2}'", Item.IDCategoria, Item.Codice, Item.Descrizione))

        Dim SPParameters As New StoredProcedureProperty("uspUpdClasse", "@TimeStampCol")
        SPParameters.ParametersName = {"@IDClasse", "@IDCategoria", "@Codice", "@Descrizione", "@Nota", "@IDRepartoCassa", "@OriginalTimeStampCol", "@TimeStampCol"}
        SPParameters.ParametersValue = {Item.ID, Item.IDCategoria, Item.Codice, Item.Descrizione, Item.Nota, Item.IDRepartoCassa, Item.TimeStamp, Nothing}

        Dim MSDB As MSSqlServer = New MSSqlServer
        MSDB.ExecStoredProcedure(SPParameters, _DBConn)

        Item.TimeStamp = SPParameters.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Only ID and TimeStamp reach the procedure. The Item is not modified despite ByRef, so its ID
    ''' and TimeStamp remain set after the delete.
    ''' </summary>
    Public Sub DelItem(ByRef Item As Classe)
        Log.WriteLog(Log.LevelType.DEBUG, Log.LoggerType.FILE, String.Format("Delete Clase: '{0} - {1} - {2}'", Item.IDCategoria, Item.Codice, Item.Descrizione))

        Dim SPParameters As New StoredProcedureProperty("uspDelClasse")
        SPParameters.ParametersName = {"@IDClasse", "@TimeStampCol"}
        SPParameters.ParametersValue = {Item.ID, Item.TimeStamp}

        Dim MSDB As MSSqlServer = New MSSqlServer
        MSDB.ExecStoredProcedure(SPParameters, _DBConn)
    End Sub

    Public Function GetItemID(ByVal IDCategoria As Integer, ByVal Codice As String, Optional ByVal MakeItem As Boolean = False, Optional ByVal Descrizione As String = Nothing) As Integer
        'La funzione restituisce l'identificativo della classe a partire dalle info (Categoria e Codice Classe)
        '  Se la Classe non viene trovata si puo scegliere se forzarne la creazione
        Dim Rtn As Integer
        Dim strSQL As String
        Dim Classe As Classe
        Dim obj As Object
        Dim MSDB As MSSqlServer

        ' A blank code or IDCategoria -1 returns -1 at once, without querying or creating
        ' anything.
        If String.IsNullOrWhiteSpace(Codice) OrElse IDCategoria = -1 Then Return -1

        Rtn = -1
        ' The code is matched as given, with quotes doubled but not trimmed, unlike the trimmed
        ' value CheckUniqueItemCod compares.
        strSQL = String.Format("SELECT {0} FROM {1} WHERE IDCategoria = {2} AND Codice = '{3}'", _
                               TableField_ID, _
                               TableName, _
                               IDCategoria, _
                               Codice.Replace("'", "''"))

        MSDB = New MSSqlServer
        obj = MSDB.ExecuteScalar(strSQL, _DBConn)
        ' A Nothing result leaves Rtn at -1. Otherwise the returned ID is converted implicitly to
        ' Integer.
        If Not obj Is Nothing Then Rtn = obj

        ' With MakeItem True and no match, a new row is inserted through AddItem and its generated
        ' ID is returned. IDRepartoCassa stays -1 and Nota stays empty from SetDefault. CheckItem
        ' is not run first.
        If Rtn = -1 AndAlso MakeItem Then
            Classe = New Classe
            Classe.SetDefault()

            Classe.IDCategoria = IDCategoria
            Classe.Codice = Codice
            ' An empty description becomes, for code 07, "Classe 07". A supplied description is
            ' trimmed.
            If String.IsNullOrEmpty(Descrizione) Then
                Classe.Descrizione = "Classe " & Codice
            Else
                Classe.Descrizione = Descrizione.Trim
            End If

            AddItem(Classe)

            Rtn = Classe.ID
        End If

        Return Rtn
    End Function

    Public Function GetItem(ByVal IDClasse As Integer) As Classe
        Dim strSQL As String
        Dim MSDB As MSSqlServer
        Dim DR As SqlDataReader
        Dim Rtn As Classe

        ' Reads from the view. If no row matches, the returned item keeps its SetDefault values,
        ' so ID -1 means "not found".
        strSQL = String.Format("SELECT * FROM {0} WHERE IDClasse = {1}", ViewName, IDClasse)
        MSDB = New MSSqlServer
        DR = MSDB.ExecuteReader(strSQL, _DBConn, CommandBehavior.SingleResult, 360)

        Rtn = New Classe
        Rtn.SetDefault()
        If DR.Read Then
            Rtn.ID = DR(TableField_ID)
            Rtn.IDCategoria = DR(TableField_IDCategoria)
            ' Text columns go through ToString, so a DBNull becomes an empty string. The ID
            ' columns and the timestamp are assigned directly.
            Rtn.Codice = DR(TableField_Codice).ToString
            Rtn.Descrizione = DR(TableField_Descrizione).ToString
            Rtn.IDRepartoCassa = DR(TableField_IDRepartoCassa)
            Rtn.Nota = DR(TableField_Nota).ToString
            Rtn.TimeStamp = DR(TableField_TimeStampCol)
        End If
        ' Closing the reader here keeps the shared _DBConn from being left with an open reader for
        ' its next command.
        DR.Close()

        Return Rtn
    End Function

    Public Function CheckItem(ByRef Item As Classe) As CheckItemResult
        ' The blank-code test runs first, so CheckUniqueItemCod never receives a Nothing code to
        ' Trim. The uniqueness query still runs when the description check would fail afterwards.
        If String.IsNullOrWhiteSpace(Item.Codice) Then Return CheckItemResult.CodiceObbligatorio
        If Not CheckUniqueItemCod(Item.Codice, Item.IDCategoria, Item.ID) Then Return CheckItemResult.CodiceNonUnivoco
        If String.IsNullOrWhiteSpace(Item.Descrizione) Then Return CheckItemResult.DescrizioneObbligatoria

        Return CheckItemResult.OK
    End Function

#End Region

#Region "New/Dispose"
    Sub New(ByVal DBParams As DBParameters)
        Dim MSDB As MSSqlServer = New MSSqlServer
        ' The connection is opened once here and stays open for every method until Dispose.
        _DBConn = MSDB.OpenDBConn(DBParams, 400, 120)
    End Sub

    Private disposedValue As Boolean
    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag and the Nothing assignment make a second Dispose call do nothing. When called
        ' with disposing False, nothing is closed, but the flag is still set.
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

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
