Imports TPSqlServer
''' <summary>
''' Manages supplier payment schemes over one connection. It covers stored-procedure insert, update
''' and delete; reads of one row, a list, a code or the default row; a count; and a description
''' check. It stores the payment type enum from PagamentiBase without inheriting from it.
''' </summary>
Public Class SchemiPagFornitore
    Implements IDisposable

    ''' <summary>
    ''' Opened in the constructor, shared by every query, and set to Nothing by Dispose.
    ''' </summary>
    Private _DBConn As SqlClient.SqlConnection = Nothing

    Public Const TableName As String = "Fornitore_SchemaPagamenti"
    ''' <summary>
    ''' GetItem and ItemList read this view. GetItemCode, GetDefaultItemID and Count read the table.
    ''' </summary>
    Public Const viewName As String = "viewFornitore_SchemaPagamenti"
    Public Const TableField_ID As String = "IDSchemaPagForn"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_CodTipoPagamento As String = "CodTipoPagamento"
    Public Const TableField_FLDefault As String = "FLDefault"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    Public Const TableField_DescrTipoPagamento As String = "DescrTipoPagamento"

    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_Descrizione As String = "Descrizione"
    Public Const CaptionField_FLDefault As String = "Predefinito"
    Public Const CaptionField_Nota As String = "Nota"
    Public Const CaptionField_DescrTipoPagamento As String = "Tipo"

    ''' <summary>
    ''' ID is Integer here, not Long as in the payment classes. TimeStamp is refreshed by insert and
    ''' update and sent back on update and delete.
    ''' </summary>
    Public Structure SchemaPagFornitore
        Public ID As Integer
        Public Codice As String
        Public Descrizione As String
        Public CodTipoPagamento As PagamentiBase.PagamentiBase_Tipo
        Public FLDefault As Boolean
        Public Nota As String
        Public TimeStamp As Object

        ''' <summary>
        ''' Unlike the payment records, a new scheme's type defaults to Contanti rather than
        ''' Nessuno.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            Codice = String.Empty
            CodTipoPagamento = PagamentiBase.PagamentiBase_Tipo.Contanti
            Descrizione = String.Empty
            FLDefault = False
            Nota = String.Empty
            TimeStamp = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' CheckItem returns one of these. OK is the only passing result.
    ''' </summary>
    Public Shadows Enum CheckItemResult
        OK
        DescrizioneObbligatoria
    End Enum

    ''' <summary>
    ''' Returns SetDefault values (ID -1) when no row matches. The string columns are not trimmed
    ''' here, unlike in PagamentiClienteFatt.GetItem.
    ''' </summary>
    Public Function GetItem(ByVal IDSchemaPagForn As Integer) As SchemaPagFornitore
        Dim CommandText As String
        Dim DBManager As MSSqlServer
        Dim DRResult As SqlClient.SqlDataReader
        Dim RItem As SchemaPagFornitore

        CommandText = String.Format("SELECT * FROM {0} WHERE IDSchemaPagForn = {1}", viewName, IDSchemaPagForn)

        DBManager = New MSSqlServer
        DRResult = DBManager.ExecuteReader(CommandText, _DBConn, CommandBehavior.SingleResult, 360)
        With RItem
            .SetDefault()
            If DRResult.Read() Then
                .ID = DRResult(TableField_ID)
                .Codice = DRResult(TableField_Codice).ToString
                .Descrizione = DRResult(TableField_Descrizione).ToString
                ' Read as Int16 and then converted to the enum.
                .CodTipoPagamento = CType(DRResult(TableField_CodTipoPagamento), Int16)
                ' Assigned directly, so a DBNull flag throws.
                .FLDefault = DRResult(TableField_FLDefault)
                .Nota = DRResult(TableField_Nota).ToString
                .TimeStamp = DRResult(TableField_TimeStampCol)
            End If
            DRResult.Close()
        End With
        Return RItem
    End Function

    ''' <summary>
    ''' ByRef so that the new ID and TimeStamp reach the caller. FLDefault is sent as 1 or 0, and
    ''' the type is sent as its numeric text through ToString("D").
    ''' </summary>
    Public Sub AddItem(ByRef Item As SchemaPagFornitore)
        Dim CommandProperty As MSSqlServer.StoredProcedureProperty
        Dim CmdReturnValue As MSSqlServer.ReturnValueType

        CommandProperty = New MSSqlServer.StoredProcedureProperty("uspInsSchemaPagForn", "@TimeStampCol", "@IDSchemaPagForn")

        CommandProperty.ParametersName = {"@Codice", "@Descrizione", "@CodTipoPagamento", "@FLDefault", "@Nota", "@TimeStampCol", "@IDSchemaPagForn"}
        ' The -1 output seed is an Integer, matching the Integer ID. The positions must match the
        ' names array above.
        CommandProperty.ParametersValue = {Item.Codice, Item.Descrizione, Item.CodTipoPagamento.ToString("D"), IIf(Item.FLDefault, 1, 0), _
                                           Item.Nota, Nothing, -1}

        Dim MSDB As New MSSqlServer
        CmdReturnValue = MSSqlServer.ReturnValueType.ReturnValue
        MSDB.ExecStoredProcedure(CommandProperty, _DBConn, CmdReturnValue, 360)

        ' Assigned without CInt, using an implicit conversion to Integer.
        Item.ID = CommandProperty.IDFieldValue
        Item.TimeStamp = CommandProperty.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As SchemaPagFornitore)
        Dim CommandProperty As MSSqlServer.StoredProcedureProperty
        Dim CmdReturnValue As MSSqlServer.ReturnValueType

        CommandProperty = New MSSqlServer.StoredProcedureProperty("uspUpdSchemaPagForn", "@TimeStampCol", Nothing)

        CommandProperty.ParametersName = {"@IDSchemaPagForn", "@Codice", "@Descrizione", "@CodTipoPagamento", "@FLDefault", "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"}
        CommandProperty.ParametersValue = {Item.ID, Item.Codice, Item.Descrizione, Item.CodTipoPagamento.ToString("D"), IIf(Item.FLDefault, 1, 0), _
                                           Item.Nota, Item.TimeStamp, Nothing}

        Dim MSDB As New MSSqlServer
        CmdReturnValue = MSSqlServer.ReturnValueType.ReturnValue
        MSDB.ExecStoredProcedure(CommandProperty, _DBConn, CmdReturnValue, 360)

        ' Keeps the new stamp for a later update or delete.
        Item.TimeStamp = CommandProperty.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Sends only the ID and the held TimeStamp. The structure is not changed.
    ''' </summary>
    Public Sub DelItem(ByRef Item As SchemaPagFornitore)
        Dim CommandProperty As MSSqlServer.StoredProcedureProperty
        Dim CmdReturnValue As MSSqlServer.ReturnValueType

        CommandProperty = New MSSqlServer.StoredProcedureProperty("uspDelSchemaPagForn", Nothing, Nothing)

        CommandProperty.ParametersName = {"@IDSchemaPagForn", "@TimeStampCol"}
        CommandProperty.ParametersValue = {Item.ID, _
                                           Item.TimeStamp}

        Dim MSDB As New MSSqlServer
        CmdReturnValue = MSSqlServer.ReturnValueType.ReturnValue
        MSDB.ExecStoredProcedure(CommandProperty, _DBConn, CmdReturnValue, 360)
    End Sub

#Region "Schemi di Pagamento Fornitore"
    ''' <summary>
    ''' Restituisce una tabella contenente l'elenco dei record selezionati.
    ''' </summary>
    ''' <param name="Fields">Elenco dei campi da restituire.</param>
    ''' <param name="Filter">Condizione da applicare per filtrare i record.</param>
    ''' <param name="Sort">Campi da utilizzare per l'ordinamento.</param>
    ''' <returns>DataTable - Tabella contenente l'elenco dei record.</returns>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, _
                             Optional ByVal Filter As String = Nothing, _
                             Optional ByVal Sort As String = Nothing) As DataTable
        Dim CommandText As String
        Dim DBManager As MSSqlServer

        ' For example, Sort "Codice" with no Fields gives "SELECT * FROM
        ' viewFornitore_SchemaPagamenti ORDER BY Codice".
        CommandText = "SELECT {0} FROM {1}"
        If Fields Is Nothing OrElse Fields.Length = 0 Then
            CommandText = String.Format(CommandText, "*", viewName)
        Else
            CommandText = String.Format(CommandText, String.Join(",", Fields), viewName)
        End If
        If Not String.IsNullOrWhiteSpace(Filter) Then
            CommandText = CommandText & " WHERE " & Filter
        End If
        If Not String.IsNullOrWhiteSpace(Sort) Then
            CommandText = CommandText & " ORDER BY " & Sort
        End If

        DBManager = New MSSqlServer
        Return DBManager.GetDataTable(CommandText, _DBConn, TableField_ID, 360)
    End Function

    ''' <summary>
    ''' Restituisce il valore del campo codice  partendo dall'ID del record della tabella Fornitore_SchemaPagamenti.
    ''' </summary>
    ''' <param name="IDSchemaPagForn">ID univoco del record della tabella Fornitore_SchemaPagamenti.</param>
    ''' <returns>String - Valore del campo Codice della tabella Fornitore_SchemaPagamenti.</returns>
    Public Function GetItemCode(ByVal IDSchemaPagForn As Integer) As String
        Dim CommandText As String
        Dim DBManager As MSSqlServer

        ' Convert.ToString turns a missing row (Nothing) or DBNull into an empty string, so an
        ' unknown ID returns "" rather than throwing.
        CommandText = String.Format("SELECT TOP 1 Codice FROM Fornitore_SchemaPagamenti WHERE IDSchemaPagForn = {0}", IDSchemaPagForn)

        DBManager = New MSSqlServer
        Return Convert.ToString(DBManager.ExecuteScalar(CommandText, _DBConn)).Trim
    End Function
#End Region

    ''' <summary>
    ''' Returns the ID of a row flagged FLDefault = 1, or -1 when the query gives back Nothing.
    ''' Nothing limits how many rows carry the flag.
    ''' </summary>
    Public Function GetDefaultItemID() As Integer
        Dim CommandText As String
        Dim DBManager As MSSqlServer
        Dim RetValue As Object
        Dim ItemID As Integer = -1

        CommandText = String.Format("SELECT {0} FROM {1} WHERE FLDefault = 1", TableField_ID, TableName)

        DBManager = New MSSqlServer
        RetValue = DBManager.ExecuteScalar(CommandText, _DBConn)
        ' RetValue is converted to Integer implicitly.
        If RetValue IsNot Nothing Then ItemID = RetValue

        Return ItemID
    End Function

    ''' <summary>
    ''' The function name is assigned OK first, so falling off the end returns OK. Only Descrizione
    ''' is checked: Nothing, "" or "   " give DescrizioneObbligatoria, and every other field is
    ''' ignored.
    ''' </summary>
    Public Overloads Function CheckItem(ByRef Item As SchemaPagFornitore) As CheckItemResult
        CheckItem = CheckItemResult.OK

        If String.IsNullOrWhiteSpace(Item.Descrizione) Then Return CheckItemResult.DescrizioneObbligatoria
    End Function

    ''' <summary>
    ''' Counts table rows, with Filter appended verbatim. For example, Count("FLDefault = 1") counts
    ''' the rows flagged as default. The scalar result is converted to Integer implicitly.
    ''' </summary>
    Public Shadows Function Count(Optional ByVal Filter As String = Nothing) As Integer
        Dim CommandText As String
        Dim DBManager As MSSqlServer

        CommandText = String.Format("SELECT COUNT(*) FROM {0}", TableName)
        If Not String.IsNullOrWhiteSpace(Filter) Then
            CommandText = CommandText & " WHERE " & Filter
        End If

        DBManager = New MSSqlServer
        Return DBManager.ExecuteScalar(CommandText, _DBConn)
    End Function

    ''' <summary>
    ''' Opens the connection at construction. It stays open until Dispose.
    ''' </summary>
    Sub New(ByVal DBParams As MSSqlServer.DBParameters)
        Dim MSDB As New MSSqlServer
        _DBConn = MSDB.OpenDBConn(DBParams, 400, 120)
    End Sub

    ' Rilevamento di chiamate ridondanti
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ''' <summary>
    ''' Closes and releases the connection only when disposing is True. disposedValue turns every
    ''' later call into a no-op.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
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

    ' Questo codice è aggiunto da Visual Basic per implementare in maniera corretta il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice.  Inserire il codice di pulitura in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
