Imports System.Data.SqlClient
Imports TP = TPCommon
Imports TPDB = TPSqlServer.MSSqlServer


''' <summary>
''' Each instance owns one SQL Server connection, which the constructor opens and Dispose closes.
''' Every query and stored-procedure call below runs on that connection, so the object must not be
''' used after Dispose. Reads go to the view, and inserts, updates and deletes go through stored
''' procedures that hand back the ID and row stamp.
''' </summary>
Public Class PagamentiFornitore
    Inherits PagamentiBase
    Implements IDisposable

    ''' <summary>
    ''' Set only by the constructor, cleared by Dispose, and passed to every database call in this
    ''' class.
    ''' </summary>
    Private _DBConn As SqlClient.SqlConnection = Nothing

    Public Const TableName As String = "Fornitore_Pagamenti"
    ''' <summary>
    ''' GetItem, GetPageIDs and ItemList all select from this view, so it must expose the table
    ''' columns plus the view-only fields below.
    ''' </summary>
    Public Const ViewName As String = "viewFornitore_Pagamenti"

    ' Nome dei campi che costituiscono la PK
    Public Const TableField_ID As String = "IDPagamentoForn"

    ' Nome dei campi che costituiscono la tabella
    Public Const TableField_IDFornitore As String = "IDFornitore"
    Public Const TableField_CodTipo As String = "CodTipo"
    Public Const TableField_Data As String = "Data"
    Public Const TableField_IDContoCorrente As String = "IDContoCorrente"
    Public Const TableField_NumeroAssegno As String = "NumeroAssegno"
    Public Const TableField_CROBonifico As String = "CROBonifico"
    Public Const TableField_DataValuta As String = "DataValuta"
    Public Const TableField_InfoAggiuntive As String = "InfoAggiuntive"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    ' SOLO PER LE VISTE...
    '---------------------
    Public Const TableField_CodForn As String = "CodForn"
    ''' <summary>
    ''' Like CodForn above, this is a view-only column: it can appear in ItemList results, but
    ''' AddItem and UpdItem never send it.
    ''' </summary>
    Public Const TableField_DescrForn As String = "DescrForn"

    Public Const TableField_DescrContoCorrente As String = "DescrContoCorrente"
    Public Const TableField_DescrTipo As String = "DescrTipo"
    Public Const TableField_Importo As String = "Importo"
    ''' <summary>
    ''' GetItem reads this column into the structure and trims it. AddItem and UpdItem do not send
    ''' it, so this class never writes it.
    ''' </summary>
    Public Const TableField_IDsScadenzePagamento As String = "IDsScadenzePagamento"


    ' Nome dei campi che devno avere sempre un'etichetta (campo presente più volte nel dataset)
    '-------------------------------------------------------------------------------------------
    Public Const CaptionField_CodForn As String = "Cod. Fornitore"
    Public Const CaptionField_DescrForn As String = "Descr. Fornitore"

    Public Const CaptionField_DescrContoCorrente As String = "Conto Corrente"
    Public Const CaptionField_DescrTipo As String = "Tipo"
    Public Const CaptionField_Data As String = "Data"
    Public Const CaptionField_NumeroAssegno As String = "Numero Assegno"
    Public Const CaptionField_CROBonifico As String = "CRO Bonifico"
    Public Const CaptionField_DataValuta As String = "Data Valuta"
    Public Const CaptionField_Importo As String = "Importo"
    Public Const CaptionField_InfoAggiuntive As String = "Info Aggiuntive"
    Public Const CaptionField_Nota As String = "Nota"

    ''' <summary>
    ''' The structure is a value type, so the methods that fill it take it ByRef; that way the ID
    ''' and TimeStamp set after a database call reach the caller's variable rather than a copy.
    ''' </summary>
    Public Structure PagamentoFornitore
        Public ID As Long
        Public IDFornitore As Integer
        Public CodTipo As PagamentiBase_Tipo
        Public Data As Date
        Public IDContoCorrente As Integer
        Public NumeroAssegno As String
        Public CROBonifico As String
        Public DataValuta As Date
        Public InfoAggiuntive As String
        Public Nota As String
        ''' <summary>
        ''' Holds the TimeStampCol value exactly as read or returned, without interpreting it.
        ''' UpdItem and DelItem send it back with the ID.
        ''' </summary>
        Public TimeStamp As Object
        Public IDsScadenzePagamento As String

        ''' <summary>
        ''' Call this on a new structure before filling it. It sets the IDs to the -1 markers, the
        ''' type to Nessuno, both dates to today at midnight and the text fields to empty strings
        ''' instead of Nothing.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            IDFornitore = -1
            CodTipo = PagamentiBase_Tipo.Nessuno
            Data = Now.Date
            IDContoCorrente = -1
            NumeroAssegno = String.Empty
            CROBonifico = String.Empty
            DataValuta = Now.Date
            InfoAggiuntive = String.Empty
            Nota = String.Empty
            TimeStamp = Nothing
            IDsScadenzePagamento = String.Empty
        End Sub
    End Structure

    ''' <summary>
    ''' Returns a structure even when no row matches. The SetDefault values stay in place, so
    ''' callers test for ID = -1 to spot a missing payment.
    ''' </summary>
    Public Function GetItem(IDPagamentoForn As Long) As PagamentoFornitore
        Dim SQLQuery As String = String.Format("SELECT * FROM {0} WHERE IDPagamentoForn = {1}", ViewName, IDPagamentoForn)

        Dim SQLDB As New TPDB
        Dim rd As SqlDataReader = SQLDB.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)
        Dim Item As New PagamentoFornitore
        Item.SetDefault()
        Try
            ' Only the first row is read. Text columns go through ToString, so a NULL becomes an
            ' empty string, while numeric and date columns are cast directly and must hold values.
            If rd.Read Then
                Item.ID = CType(rd(TableField_ID), Long)
                Item.IDFornitore = CType(rd(TableField_IDFornitore), Integer)
                ' The Short read from the column becomes the enum by implicit conversion; a code
                ' that matches no member is kept as a bare number.
                Item.CodTipo = CType(rd(TableField_CodTipo), Short)
                Item.Data = CType(rd(TableField_Data), Date)
                Item.IDContoCorrente = CType(rd(TableField_IDContoCorrente), Integer)
                Item.NumeroAssegno = rd(TableField_NumeroAssegno).ToString()
                Item.CROBonifico = rd(TableField_CROBonifico).ToString()
                Item.DataValuta = CType(rd(TableField_DataValuta), Date)
                Item.InfoAggiuntive = rd(TableField_InfoAggiuntive).ToString()
                Item.Nota = rd(TableField_Nota).ToString()
                Item.TimeStamp = rd(TableField_TimeStampCol)
                Item.IDsScadenzePagamento = rd(TableField_IDsScadenzePagamento).ToString().Trim()
            End If
        Finally
            ' Finally closes the reader even when a cast above throws, so the shared connection
            ' can run its next command.
            rd.Close()
        End Try
        Return Item
    End Function

    ''' <summary>
    ''' The name and value arrays are matched by position, so both must keep the same order and
    ''' length (eleven entries). The last two are the parameters also named in the
    ''' StoredProcedureProperty constructor. They are seeded with Nothing and -1L, and their values
    ''' are read back after the call.
    ''' </summary>
    Public Sub AddItem(ByRef Item As PagamentoFornitore)
        Dim StoredProcProps As New TPDB.StoredProcedureProperty("uspInsPagamentoForn", "@" & TableField_TimeStampCol, "@" & TableField_ID)
        StoredProcProps.ParametersName = {"@IDFornitore",
                                          "@CodTipo",
                                          "@Data",
                                          "@IDContoCorrente",
                                          "@NumeroAssegno",
                                          "@CROBonifico",
                                          "@DataValuta",
                                          "@InfoAggiuntive",
                                          "@Nota",
                                          "@" & TableField_TimeStampCol,
                                          "@" & TableField_ID
        }
        ' ToString("D") sends the enum as its decimal value: RiBa gives "2" and Nessuno gives
        ' "-1".
        StoredProcProps.ParametersValue = {Item.IDFornitore,
                                           Item.CodTipo.ToString("D"),
                                           Item.Data,
                                           Item.IDContoCorrente,
                                           Item.NumeroAssegno,
                                           Item.CROBonifico,
                                           Item.DataValuta,
                                           Item.InfoAggiuntive,
                                           Item.Nota,
                                           Nothing,
                                           -1L
        }

        Dim SQLDB As New TPDB
        SQLDB.ExecStoredProcedure(StoredProcProps, _DBConn, TPDB.ReturnValueType.NONE, 360)
        ' These values are written back through ByRef, so the caller's structure now carries the
        ' ID and stamp that later UpdItem or DelItem calls need.
        Item.ID = StoredProcProps.IDFieldValue
        Item.TimeStamp = StoredProcProps.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As PagamentoFornitore)
        Dim StoredProcProps As New TPDB.StoredProcedureProperty("uspUpdPagamentoForn", "@" & TableField_TimeStampCol, Nothing)
        StoredProcProps.ParametersName = {"@" & TableField_ID,
                                          "@IDFornitore",
                                          "@CodTipo",
                                          "@Data",
                                          "@IDContoCorrente",
                                          "@NumeroAssegno",
                                          "@CROBonifico",
                                          "@DataValuta",
                                          "@InfoAggiuntive",
                                          "@Nota",
                                          "@OriginalTimeStampCol",
                                          "@" & TableField_TimeStampCol
        }
        StoredProcProps.ParametersValue = {Item.ID,
                                           Item.IDFornitore,
                                           Item.CodTipo.ToString("D"),
                                           Item.Data,
                                           Item.IDContoCorrente,
                                           Item.NumeroAssegno,
                                           Item.CROBonifico,
                                           Item.DataValuta,
                                           Item.InfoAggiuntive,
                                           Item.Nota,
                                           Item.TimeStamp,
                                           Nothing
        }

        Dim SQLDB As New TPDB
        SQLDB.ExecStoredProcedure(StoredProcProps, _DBConn, TPDB.ReturnValueType.NONE, 360)
        ' Replacing the stamp means a second UpdItem, or a DelItem, on the same variable sends the
        ' value the row now has.
        Item.TimeStamp = StoredProcProps.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Needs both the ID and the last TimeStamp in Item. Nothing is read back, so Item is left
    ''' unchanged.
    ''' </summary>
    Public Sub DelItem(ByRef Item As PagamentoFornitore)
        Dim StoredProcProps As New TPDB.StoredProcedureProperty("uspDelPagamentoForn", Nothing, Nothing)
        StoredProcProps.ParametersName = {"@" & TableField_ID, "@" & TableField_TimeStampCol}
        StoredProcProps.ParametersValue = {Item.ID, Item.TimeStamp}

        Dim SQLDB As New TPDB
        SQLDB.ExecStoredProcedure(StoredProcProps, _DBConn, TPDB.ReturnValueType.NONE, 360)
    End Sub

    ' Estrae gli ID dei documenti per pagina
    '---------------------------------------------------------------------------------
    Public Function GetPageIDs(PageNumber As Integer,
                               MaxPageRows As Integer,
                               Optional Filter As String = Nothing,
                               Optional Sort As String = Nothing) As String()
        ' The array starts empty, so GetUpperBound(0) is -1 and the first ReDim below makes a
        ' one-element array.
        Dim PageIDs() As String = {}
        ' Without a sort, row numbers follow Data descending, so page 1 holds the latest payments.
        If String.IsNullOrEmpty(Sort) Then Sort = "Data DESC"

        ' The filter sits inside the inner query, so ROW_NUMBER is computed only over rows that
        ' pass it and the numbering has no gaps.
        Dim SQLQuery As String = String.Format("SELECT IDPagamentoForn, ROW_NUMBER() OVER (ORDER BY {0}) AS RowNum FROM {1}", Sort, ViewName)
        If Not String.IsNullOrWhiteSpace(Filter) Then SQLQuery &= String.Format(" WHERE {0}", Filter)

        ' Pages are 1-based. With PageNumber 3 and MaxPageRows 20, StartRow = 20*2+1 = 41 and
        ' StopRow = 60. A PageNumber of 0 or less gives a range below 1, so no rows are returned.
        Dim StartRow As Integer = (MaxPageRows * (PageNumber - 1)) + 1
        Dim StopRow As Integer = StartRow + MaxPageRows - 1
        SQLQuery = String.Format("WITH tmp AS ({0}) SELECT IDPagamentoForn FROM tmp WHERE RowNum BETWEEN {1} AND {2} ORDER BY RowNum", SQLQuery, StartRow, StopRow)

        Dim SQLDB As New TPDB
        Using rd As SqlDataReader = SQLDB.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)
            Do While rd.Read()
                ' The array grows by one slot per row, so IDs come back as strings in RowNum
                ' order.
                ReDim Preserve PageIDs(PageIDs.GetUpperBound(0) + 1)
                PageIDs(PageIDs.GetUpperBound(0)) = rd(TableField_ID).ToString()
            Loop
        End Using
        Return PageIDs
    End Function

    ''' <summary>
    ''' Fields are joined with commas into the select list, and Nothing or an empty array selects
    ''' every column. Filter and Sort are appended after WHERE and ORDER BY as given; blank values
    ''' add no clause.
    ''' </summary>
    Public Function ItemList(Optional Fields() As String = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable
        Dim SQLQuery As String = "SELECT {0} FROM {1}"
        If Fields Is Nothing OrElse Fields.Length = 0 Then
            SQLQuery = String.Format(SQLQuery, "*", ViewName)
        Else
            SQLQuery = String.Format(SQLQuery, String.Join(",", Fields), ViewName)
        End If
        If Not String.IsNullOrWhiteSpace(Filter) Then SQLQuery &= String.Format(" WHERE {0}", Filter)
        If Not String.IsNullOrWhiteSpace(Sort) Then SQLQuery &= String.Format(" ORDER BY {0}", Sort)

        Dim SQLDB As New TPDB
        Return SQLDB.GetDataTable(SQLQuery, _DBConn, TableField_ID, 360)
    End Function

    Public Sub New(ByVal DBParams As TPDB.DBParameters)
        Dim SQLDB As New TPDB
        'Apre la connessione...
        _DBConn = SQLDB.OpenDBConn(DBParams, 400, 120)
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' After the first call disposedValue is True, so repeated Dispose calls do nothing.
        ' _DBConn is set to Nothing after closing, so the instance keeps no reference to the
        ' closed connection.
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
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
