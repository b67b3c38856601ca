Imports System.Data.SqlClient

Imports TP = TPCommon
Imports TPDB = TPSqlServer.MSSqlServer

''' <summary>
''' Reads the payment schedule of billing customers and never writes rows. Paging works on groups of
''' rows that share IDClienteFatt and Data. GetPageCount counts those groups, and GetPageIDs returns
''' every schedule ID in one page of groups, so both should get the same Filter and MaxPageRows.
''' </summary>
Public Class ScadenzarioPagamentiClientiFatt
    Implements IDisposable

    Private _DBConn As SqlClient.SqlConnection = Nothing

    Public Const TableName As String = "ClienteFatturazione_ScadenzarioPagamenti"
    ''' <summary>
    ''' Every query here reads this view except two: the Filter/Sort ItemGroupList reads a separate
    ''' header view, and the array ItemGroupList calls a stored procedure.
    ''' </summary>
    Public Const viewName As String = "viewClienteFatturazione_ScadenzarioPagamenti"

    ' Nome dei campi che costituiscono la PK
    Public Const TableField_ID As String = "IDScadenzaPagClienteFatt"

    ' Nome dei campi che costituiscono la tabella
    Public Const TableField_IDClienteFatt As String = "IDClienteFatt"
    Public Const TableField_IDPV As String = "IDPV"
    Public Const TableField_IDSchemaPagClienteFattRata As String = "IDSchemaPagClienteFattRata"
    Public Const TableField_IDDoc As String = "IDDoc"
    Public Const TableField_FLDocRifat As String = "FLDocRifat"
    Public Const TableField_Data As String = "Data"
    Public Const TableField_Importo As String = "Importo"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    Public Const TableField_DescrTipoPagamento As String = "DescrTipoPagamento"
    Public Const TableField_CodPV As String = "CodPV"
    Public Const TableField_DescrPV As String = "DescrPV"
    Public Const TableField_NumeroDoc As String = "NumeroDoc"
    Public Const TableField_DataDoc As String = "DataDoc"
    Public Const TableField_DescrTipoDoc As String = "DescrTipoDoc"
    Public Const TableField_TotaleDoc As String = "TotaleDoc"
    Public Const TableField_DescrClienteFatt As String = "DescrClienteFatt"
    Public Const TableField_CodClienteFatt As String = "CodClienteFatt"
    Public Const TableField_ImportoPagato As String = "ImportoPagato"
    Public Const TableField_ImportoPagare As String = "ImportoPagare"
    Public Const TableField_FLPagata As String = "FLPagata"


    ' Nome dei campi che hanno un'etichetta ripetitiva (all'interno dello stesso dataset)
    Public Const CaptionField_DescrTipoPagamento As String = "Tipo" & vbCrLf & "Pagamento"
    Public Const CaptionField_Data As String = "Data"
    ''' <summary>
    ''' The vbCrLf splits the caption over two lines, so the header shows "Importo" on one line and
    ''' "Rata" on the next.
    ''' </summary>
    Public Const CaptionField_Importo As String = "Importo" & vbCrLf & "Rata"
    Public Const CaptionField_Nota As String = "Nota"
    Public Const CaptionField_DescrClienteFatt As String = "Cliente"
    Public Const CaptionField_CodPV As String = "Cod. PV"
    Public Const CaptionField_DescrPV As String = "Descr. PV"
    Public Const CaptionField_NumeroDoc As String = "Numero" & vbCrLf & "Doc."
    Public Const CaptionField_DataDoc As String = "Data" & vbCrLf & "Doc."
    Public Const CaptionField_DescrTipoDoc As String = "Tipo" & vbCrLf & "Doc."
    Public Const CaptionField_TotaleDoc As String = "Totale" & vbCrLf & "Doc."
    Public Const CaptionField_ImportoPagato As String = "Importo" & vbCrLf & "Pagato"
    Public Const CaptionField_ImportoPagare As String = "Importo" & vbCrLf & "Pagare"
    Public Const CaptionField_FLPagata As String = "Pagata"


    ''' <summary>
    ''' Counts the (IDClienteFatt, Data) groups that pass the filter, then rounds up. For example,
    ''' 45 groups with MaxPageRows 20 give 45 \ 20 = 2, plus 1 for the remainder of 5, so 3 pages.
    ''' Zero groups give 0 without dividing, but when groups exist MaxPageRows must be above zero or
    ''' the integer division throws.
    ''' </summary>
    Public Function GetPageCount(MaxPageRows As Integer, Optional Filter As String = Nothing) As Integer
        Dim SQLQuery As String = "WITH tmp AS (SELECT IDClienteFatt, Data FROM " & viewName
        If Not String.IsNullOrWhiteSpace(Filter) Then SQLQuery &= String.Format(" WHERE {0}", Filter)
        SQLQuery &= " GROUP BY IDClienteFatt, Data) SELECT COUNT(*) FROM tmp"
        ' The full query text is written to the text log at debug level before it runs.
        TP.Log.WriteLog(TP.Log.LevelType.L0_DEBUG, TP.Log.LoggerType.TEXT_FILE, "ScadenzarioPagamentiClienteFatt.GetPageCount: '" & SQLQuery & "'", Nothing, Nothing)

        Dim SQLDB As New TPDB
        ' COUNT(*) with no GROUP BY in the outer query returns exactly one row, so the scalar
        ' always has a value to convert.
        Dim ItemCount As Integer = CType(SQLDB.ExecuteScalar(SQLQuery, _DBConn), Integer)
        Dim pages As Integer = 0
        If ItemCount > 0 Then
            pages = ItemCount \ MaxPageRows
            If ItemCount Mod MaxPageRows <> 0 Then pages += 1
        End If
        Return pages
    End Function

    Public Function GetPageIDs(PageNumber As Integer, MaxPageRows As Integer, Optional Filter As String = Nothing) As String()
        Dim PageIDs() As String = {}
        ' Row numbers go to groups, not to schedule rows. WHERE runs before GROUP BY, and
        ' ROW_NUMBER orders the groups by customer, then by date.
        Dim SQLQuery As String = "SELECT IDClienteFatt, Data, ROW_NUMBER() OVER (ORDER BY IDClienteFatt, Data) AS RowNum FROM " & viewName
        If Not String.IsNullOrWhiteSpace(Filter) Then SQLQuery &= String.Format(" WHERE {0}", Filter)
        SQLQuery &= " GROUP BY IDClienteFatt, Data"

        ' Uses the same 1-based arithmetic as PagamentiFornitore: page 2 with 10 rows per page
        ' covers groups 11 to 20.
        Dim StartRow As Integer = (MaxPageRows * (PageNumber - 1)) + 1
        Dim StopRow As Integer = StartRow + MaxPageRows - 1
        ' Joins back to the view on customer and date to collect every schedule ID in the selected
        ' groups. DISTINCT drops repeats, and with no ORDER BY the order of the IDs is not fixed.
        ' A page can therefore return more IDs than MaxPageRows.
        SQLQuery = String.Format("WITH tmp AS ({0}) SELECT DISTINCT {1}.IDScadenzaPagClienteFatt FROM tmp INNER JOIN {1} ON {1}.IDClienteFatt = tmp.IDClienteFatt AND {1}.Data = tmp.Data WHERE tmp.RowNum BETWEEN {2} AND {3}", SQLQuery, viewName, StartRow, StopRow)
        TP.Log.WriteLog(TP.Log.LevelType.L0_DEBUG, TP.Log.LoggerType.TEXT_FILE, "ScadenzarioPagamentiClientiFatt.GetPageIDs: '" & SQLQuery & "'", Nothing, Nothing)

        Dim SQLDB As New TPDB
        Using rd As SqlDataReader = SQLDB.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)
            Do While rd.Read()
                ' The array grows one slot per row, starting from the empty array whose upper
                ' bound is -1.
                ReDim Preserve PageIDs(PageIDs.GetUpperBound(0) + 1)
                PageIDs(PageIDs.GetUpperBound(0)) = rd(TableField_ID).ToString()
            Loop
        End Using
        Return PageIDs
    End Function

    ''' <summary>
    ''' Reads the header view, appending Filter and Sort only when they are not blank. No key column
    ''' name is passed to GetDataTable.
    ''' </summary>
    Public Function ItemGroupList(Optional Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable
        Dim SQLQuery As String = "SELECT * FROM viewClienteFatturazione_ScadenzarioPagamenti_Testata"
        If Not String.IsNullOrWhiteSpace(Filter) Then SQLQuery &= String.Format(" WHERE {0}", Filter)
        If Not String.IsNullOrWhiteSpace(Sort) Then SQLQuery &= String.Format(" ORDER BY {0}", Sort)
        Dim SQLDB As New TPDB
        Return SQLDB.GetDataTable(SQLQuery, _DBConn, Nothing, 360)
    End Function
    ''' <summary>
    ''' Joins the given IDs into one comma-separated string, so {"12","15"} becomes "12,15", and
    ''' passes it as the single procedure parameter. Nothing or an empty array sends "-1", and the
    ''' result set is loaded into a new DataTable.
    ''' </summary>
    Public Function ItemGroupList(Optional arrIDsScadenzePagClienteFatt() As String = Nothing) As DataTable
        Dim IDsScadenzePagClienteFatt As String

        If arrIDsScadenzePagClienteFatt Is Nothing OrElse arrIDsScadenzePagClienteFatt.Length = 0 Then
            IDsScadenzePagClienteFatt = "-1"
        Else
            ' Trim removes whitespace only at the two ends of the joined string, not around each
            ' ID.
            IDsScadenzePagClienteFatt = String.Join(",", arrIDsScadenzePagClienteFatt).Trim()
        End If

        Dim StoredProcProps As New TPDB.StoredProcedureProperty("uspGetElencoScadenzePagamentoClienteFattAggregato", Nothing, Nothing)
        StoredProcProps.ParametersName = {"@IDsScadenzePagClienteFatt"}
        StoredProcProps.ParametersValue = {IDsScadenzePagClienteFatt}

        Dim SQLDB As New TPDB
        Dim rd As SqlDataReader = SQLDB.ExecStoredProcedure(StoredProcProps, _DBConn, TPDB.ReturnValueType.READER, 360)
        Dim dt As New DataTable
        ' Load reads the whole result set into the table, so the reader is fully consumed before
        ' the method returns.
        dt.Load(rd)
        Return dt
    End Function


    ''' <summary>
    ''' Fields are joined with commas, or all columns are selected when none are given; blank Filter
    ''' and Sort values add no clause.
    ''' </summary>
    Public Function ItemList(Optional Fields() As String = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable
        Dim SQLQuery As String = "SELECT {0} FROM {1}"
        If Fields Is Nothing OrElse Fields.Length = 0 Then
            SQLQuery = String.Format(SQLQuery, "*", viewName)
        Else
            SQLQuery = String.Format(SQLQuery, String.Join(",", Fields), viewName)
        End If
        If Not String.IsNullOrWhiteSpace(Filter) Then SQLQuery &= String.Format(" WHERE {0}", Filter)
        If Not String.IsNullOrWhiteSpace(Sort) Then SQLQuery &= String.Format(" ORDER BY {0}", Sort)

        Dim SQLDB As New TPDB
        Return SQLDB.GetDataTable(SQLQuery, _DBConn, TableField_ID, 360)
    End Function

    ''' <summary>
    ''' Opens the connection that every query of this instance uses until Dispose.
    ''' </summary>
    Public Sub New(ByVal DBParams As TPDB.DBParameters)
        Dim SQLDB As New TPDB
        'Apre la connessione...
        _DBConn = SQLDB.OpenDBConn(DBParams, 400, 120)
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Closes the connection only on the first call; disposedValue makes later calls do
        ' nothing.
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
