Imports System.Data.SqlClient
Imports TPSqlServer
Imports TPSqlServer.MSSqlServer
Imports TPCommon

''' <summary>
''' Same pattern as Classi, but for SottoClasse rows that belong to a Classe. One connection is
''' opened in the constructor and shared by all methods until Dispose closes it.
''' </summary>
Public Class SottoClassi
    Implements IDisposable

#Region "Private"
    Private _DBConn As SqlConnection = Nothing
#End Region

#Region "Constants"
    ''' <summary>
    ''' Writes, CheckUniqueItemCod and GetItemID use this table. ItemList and GetItem read ViewName,
    ''' which must expose the TableField_ column names that GetItem reads.
    ''' </summary>
    Public Const TableName As String = "SottoClasse"
    Public Const ViewName As String = "viewSottoClasse"
    Public Const TableField_ID As String = "IDSottoClasse"
    Public Const TableField_IDClasse As String = "IDClasse"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    Public Const TableField_CodCategoria As String = "CodCategoria"
    Public Const TableField_CodClasse As String = "CodClasse"

    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_Descrizione As String = "Descrizione"
    Public Const CaptionField_Nota As String = "Nota"
#End Region

#Region "Enum"
    ''' <summary>
    ''' CheckItem returns one of these values, reporting the first failing rule in the order code
    ''' present, code unique within the parent class, description present.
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
    ''' An ID of -1 means "not stored" and an IDClasse of -1 means "no parent". SetDefault must be
    ''' called after New, because otherwise ID is 0 and CheckUniqueItemCod would treat the item as
    ''' existing row 0.
    ''' </summary>
    Public Structure SottoClasse
        Public ID As Integer
        Public IDClasse As Integer
        Public Codice As String
        Public Descrizione As String
        Public Nota As String
        ''' <summary>
        ''' Set from GetItem, AddItem or UpdItem. UpdItem and DelItem pass it back to the
        ''' procedures, so it must be the latest value for the row.
        ''' </summary>
        Public TimeStamp As Object    'Gestione della concorrenza
        Public Sub SetDefault()
            ID = -1
            IDClasse = -1
            Codice = String.Empty
            Descrizione = String.Empty
            Nota = String.Empty
            TimeStamp = Nothing
        End Sub
    End Structure
#End Region

#Region "Function/Sub"

    ''' <summary>
    ''' Uniqueness is scoped to IDClasse, so the same code may repeat under different classes. For a
    ''' new item (-1) every row counts. For item 12 the query adds IDSottoClasse &lt;&gt; 12, so
    ''' keeping its own code gives a count of 0 and returns True.
    ''' </summary>
    Private Function CheckUniqueItemCod(ByVal Codice As String, ByVal IDClasse As Integer, ByVal IDSottoClasse As Integer) As Boolean
        'La funzione verifica che il codice della sotto classe non sia gia utilizzato su tabella
        Dim strSQL As String

        If IDSottoClasse = -1 Then
            strSQL = String.Format("SELECT COUNT(*) FROM {0} WHERE IDClasse = {1} AND Codice = '{2}'", TableName, IDClasse, Codice.Trim.Replace("'", "''"))
        Else
            strSQL = String.Format("SELECT COUNT(*) FROM {0} WHERE IDClasse = {1} AND IDSottoClasse <> {2} AND Codice = '{3}'", TableName, IDClasse, IDSottoClasse, Codice.Trim.Replace("'", "''"))
        End If

        Dim MSDB As MSSqlServer = New MSSqlServer
        ' COUNT(*) is converted with CInt, and zero means the code is free.
        Return (CInt(MSDB.ExecuteScalar(strSQL, _DBConn)) = 0)
    End Function
    ''' <summary>
    ''' Fields are joined with commas, or * when none are given. Filter and Sort are added after
    ''' WHERE and ORDER BY exactly as passed, so callers must supply complete SQL fragments. Blank
    ''' values leave those clauses out.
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
    Public Sub AddItem(ByRef Item As SottoClasse)
        ' Logged before execution, so a failed insert still leaves this entry.
        Log.WriteLog(Log.LevelType.DEBUG, Log.LoggerType.FILE, String.Format("Insert Sotto Clase: '{0} - {1} - {2}'", Item.IDClasse, Item.Codice, Item.Descrizione))

        ' The procedure fills the slots sent as Nothing and -1. Their results come back through
        ' TimeStampFieldValue and IDFieldValue and are written into the ByRef Item.
        Dim SPParameters As New StoredProcedureProperty("uspInsSottoClasse", "@TimeStampCol", "@IDSottoClasse")
        ' Each name pairs with the value at the same index in ParametersValue. Keep both arrays
        ' the same length and order.
        SPParameters.ParametersName = {"@IDClasse", "@Codice", "@Descrizione", "@Nota", "@TimeStampCol", "@IDSottoClasse"}
        SPParameters.ParametersValue = {Item.IDClasse, Item.Codice, Item.Descrizione, Item.Nota, Nothing, -1}

        Dim MSDB As MSSqlServer = New MSSqlServer
        MSDB.ExecStoredProcedure(SPParameters, _DBConn)

        Item.ID = SPParameters.IDFieldValue
        Item.TimeStamp = SPParameters.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As SottoClasse)
        Log.WriteLog(Log.LevelType.DEBUG, Log.LoggerType.FILE, String.Format("Update Sotto Clase: '{0} - {1} - {2}'", Item.IDClasse, Item.Codice, Item.Descrizione))

        Dim SPParameters As New StoredProcedureProperty("uspUpdSottoClasse", "@TimeStampCol")
        SPParameters.ParametersName = {"@IDSottoClasse", "@IDClasse", "@Codice", "@Descrizione", "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"}
        SPParameters.ParametersValue = {Item.ID, Item.IDClasse, Item.Codice, Item.Descrizione, Item.Nota, Item.TimeStamp, Nothing}

        Dim MSDB As MSSqlServer = New MSSqlServer
        MSDB.ExecStoredProcedure(SPParameters, _DBConn)

        Item.TimeStamp = SPParameters.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Sends only ID and TimeStamp. The Item is left unchanged.
    ''' </summary>
    Public Sub DelItem(ByRef Item As SottoClasse)
        Log.WriteLog(Log.LevelType.DEBUG, Log.LoggerType.FILE, String.Format("Delete Sotto Clase: '{0} - {1} - {2}'", Item.IDClasse, Item.Codice, Item.Descrizione))

        Dim SPParameters As New StoredProcedureProperty("uspDelSottoClasse")
        SPParameters.ParametersName = {"@IDSottoClasse", "@TimeStampCol"}
        SPParameters.ParametersValue = {Item.ID, Item.TimeStamp}

        Dim MSDB As MSSqlServer = New MSSqlServer
        MSDB.ExecStoredProcedure(SPParameters, _DBConn)
    End Sub


    Public Function GetItemID(ByVal IDClasse As Integer, ByVal Codice As String,
                              Optional ByVal MakeItem As Boolean = False,
                              Optional ByVal Descrizione As String = Nothing) As Integer
        'La funzione restituisce l'identificativo della sotto classe a partire dalle info (Classe e Codice Sotto Classe)
        '  Se la Sotto Classe non viene trovata si puo scegliere se forzarne la creazione
        Dim Rtn As Integer
        Dim strSQL As String
        Dim SottoClasse As SottoClasse
        Dim obj As Object
        Dim MSDB As MSSqlServer

        ' A blank code or IDClasse -1 gives -1 immediately, with no query and no insert.
        If String.IsNullOrWhiteSpace(Codice) OrElse IDClasse = -1 Then Return -1

        Rtn = -1
        ' Matches the code untrimmed, with quotes doubled, within the given parent class.
        strSQL = String.Format("SELECT {0} FROM {1} WHERE IDClasse = {2} AND Codice = '{3}'", _
                               TableField_ID, _
                               TableName, _
                               IDClasse, _
                               Codice.Replace("'", "''"))

        MSDB = New MSSqlServer
        obj = MSDB.ExecuteScalar(strSQL, _DBConn)
        ' Nothing leaves Rtn at -1. Any other result is converted implicitly to Integer.
        If Not obj Is Nothing Then Rtn = obj

        ' With MakeItem True and no match, a new SottoClasse is inserted through AddItem without
        ' CheckItem, and its generated ID is returned.
        If Rtn = -1 AndAlso MakeItem Then
            SottoClasse = New SottoClasse
            SottoClasse.SetDefault()

            SottoClasse.IDClasse = IDClasse
            SottoClasse.Codice = Codice
            ' For code 07, an empty description defaults to "Sotto Classe 07". A supplied
            ' description is stored as given, without trimming.
            If String.IsNullOrEmpty(Descrizione) Then
                SottoClasse.Descrizione = "Sotto Classe " & Codice
            Else
                SottoClasse.Descrizione = Descrizione
            End If

            AddItem(SottoClasse)

            Rtn = SottoClasse.ID
        End If

        Return Rtn
    End Function

    Public Function GetItem(ByVal IDSottoClasse As Integer) As SottoClasse
        Dim strSQL As String
        Dim MSDB As MSSqlServer
        Dim DR As SqlDataReader
        Dim Rtn As SottoClasse

        ' If no row matches, the result keeps its SetDefault values, so callers detect "not found"
        ' by ID -1.
        strSQL = String.Format("SELECT * FROM {0} WHERE IDSottoClasse = {1}", ViewName, IDSottoClasse)
        MSDB = New MSSqlServer
        DR = MSDB.ExecuteReader(strSQL, _DBConn, CommandBehavior.SingleResult, 360)

        Rtn = New SottoClasse
        Rtn.SetDefault()
        If DR.Read Then
            Rtn.ID = DR(TableField_ID)
            Rtn.IDClasse = DR(TableField_IDClasse)
            ' ToString turns DBNull text columns into empty strings. ID columns and the timestamp
            ' are assigned without conversion.
            Rtn.Codice = DR(TableField_Codice).ToString
            Rtn.Descrizione = DR(TableField_Descrizione).ToString
            Rtn.Nota = DR(TableField_Nota).ToString
            Rtn.TimeStamp = DR(TableField_TimeStampCol)
        End If
        ' The reader is closed before returning so the shared connection is not left with an open
        ' reader.
        DR.Close()

        Return Rtn
    End Function

    Public Function CheckItem(ByRef Item As SottoClasse) As CheckItemResult
        ' The order matters: the blank-code test shields CheckUniqueItemCod from a Nothing code,
        ' and the description is checked only after the database query.
        If String.IsNullOrWhiteSpace(Item.Codice) Then Return CheckItemResult.CodiceObbligatorio
        If Not CheckUniqueItemCod(Item.Codice, Item.IDClasse, Item.ID) Then Return CheckItemResult.CodiceNonUnivoco
        If String.IsNullOrWhiteSpace(Item.Descrizione) Then Return CheckItemResult.DescrizioneObbligatoria

        Return CheckItemResult.OK
    End Function
#End Region

#Region "New/Dispose"
    Sub New(ByVal DBParams As DBParameters)
        Dim MSDB As MSSqlServer = New MSSqlServer
        ' Opened once and shared by all methods of the instance.
        _DBConn = MSDB.OpenDBConn(DBParams, 400, 120)
    End Sub

    Private disposedValue As Boolean
    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Repeated calls are harmless because of the flag and the Nothing assignment. The flag is
        ' set even when disposing is False.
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
