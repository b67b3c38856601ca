Imports System.Data
Imports System.Data.SqlClient
Imports TPCommon
Imports TPSqlServer

''' <summary>
''' Gives read-only access to supplier payment schedule entries: flat lists, grouped lists, and
''' paging where a page is a set of (IDFornitore, Data) groups. GetPageCount returns the number of
''' pages and GetPageIDs returns the entry IDs of one page. Its String() result has the same type as
''' the array the first ItemGroupList takes.
''' </summary>
Public Class ScadenzarioPagamentiFornitori
    Implements IDisposable

    ''' <summary>
    ''' Opened in the constructor and shared by every query.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing
    ''' <summary>
    ''' TableName is used only by Count; the other queries read views.
    ''' </summary>
    Public Const TableName As String = "Fornitore_ScadenzarioPagamenti"
    Public Const viewName As String = "viewFornitore_ScadenzarioPagamenti"

    Public Const TableField_ID As String = "IDScadenzaPagForn"
    Public Const TableField_IDFornitore As String = "IDFornitore"
    Public Const TableField_Data As String = "Data"
    Public Const TableField_Importo As String = "Importo"
    Public Const TableField_DescrTipoPagamento As String = "DescrTipoPagamento"
    Public Const TableField_CodPV As String = "CodPV"
    Public Const TableField_DescrPV As String = "DescrPV"
    Public Const TableField_NumeroDoc As String = "NumeroDoc"
    Public Const TableField_DataDoc As String = "DataDoc"
    Public Const TableField_DescrTipoDoc As String = "DescrTipoDoc"
    Public Const TableField_TotaleDoc As String = "TotaleDoc"
    Public Const TableField_DescrFornitore As String = "DescrFornitore"

    Public Const TableField_ImportoPagato As String = "ImportoPagato"
    Public Const TableField_ImportoPagare As String = "ImportoPagare"
    Public Const TableField_FLPagata As String = "FLPagata"

    ''' <summary>
    ''' vbCrLf breaks a heading over two lines.
    ''' </summary>
    Public Const CaptionField_DescrTipoPagamento As String = "Tipo" & vbCrLf & "Pagamento"
    Public Const CaptionField_Data As String = "Data"
    Public Const CaptionField_Importo As String = "Importo" & vbCrLf & "Rata"
    Public Const CaptionField_DescrFornitore As String = "Fornitore"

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
    ''' Joins the columns with commas or uses *, then appends Filter and Sort verbatim. Rows come
    ''' from the detail view.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, _
                                                               Optional ByVal Filter As String = Nothing, _
                                                               Optional ByVal Sort As String = Nothing) As DataTable
        Dim SQLSelect As String

        SQLSelect = "SELECT {0} FROM {1}"

        If Fields Is Nothing OrElse Fields.Length = 0 Then
            SQLSelect = String.Format(SQLSelect, "*", ScadenzarioPagamentiFornitori.viewName)
        Else
            SQLSelect = String.Format(SQLSelect, String.Join(",", Fields), viewName)
        End If
        If Not String.IsNullOrWhiteSpace(Filter) Then SQLSelect &= " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then SQLSelect &= " ORDER BY " & Sort

        Dim db As MSSqlServer = New MSSqlServer
        Return db.GetDataTable(SQLSelect, _DBConn, ScadenzarioPagamentiFornitori.TableField_ID, 360)
    End Function

    ''' <summary>
    ''' Recupera gli items di un group. Passo in input una lista di ids che identificano i gruppi. Es: "3,5,6".
    ''' </summary>
    ''' <param name="arrIDsScadenzePagForn">Element passed must be a list that identify the group 
    ''' that will be split retreiving the items. Format example: "3,5,6"</param>
    Public Function ItemGroupList(Optional ByVal arrIDsScadenzePagForn() As String = Nothing) As DataTable
        Dim IDsScadenzePagForn As String = String.Empty

        ' Elements are joined with commas, so {"12","40"} becomes "12,40". With Nothing or an
        ' empty array, the procedure receives an empty string.
        If Not arrIDsScadenzePagForn Is Nothing AndAlso arrIDsScadenzePagForn.Length > 0 Then
            IDsScadenzePagForn = String.Join(",", arrIDsScadenzePagForn).Trim
        End If

        ' Neither a timestamp nor an ID is read back, so both names are Nothing.
        Dim sp As MSSqlServer.StoredProcedureProperty = New MSSqlServer.StoredProcedureProperty("uspGetElencoScadenzePagamentoFornAggregato", _
                                                                   Nothing, _
                                                                   Nothing)
        sp.ParametersName = {"@IDsScadenzePagForn"}
        sp.ParametersValue = {IDsScadenzePagForn}

        Dim db As New MSSqlServer
        Return db.GetDataTable(sp, _DBConn)

    End Function

    ''' <summary>
    ''' Lista aggregata per Fornitore/SchemaRata
    ''' </summary>
    Public Function ItemGroupList(Optional ByVal Filter As String = Nothing, _
                                  Optional ByVal Sort As String = Nothing) As DataTable
        ' Filter and Sort must use column names of the _Testata view, not of the detail view. No
        ' key column name is passed to GetDataTable.
        Dim SQLSelect As String = "SELECT * FROM viewFornitore_ScadenzarioPagamenti_Testata"
        If Not String.IsNullOrWhiteSpace(Filter) Then SQLSelect &= " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then SQLSelect &= " ORDER BY " & Sort

        Dim db As MSSqlServer = New MSSqlServer
        Return db.GetDataTable(SQLSelect, _DBConn, Nothing, 360)
    End Function

    ''' <summary>
    ''' Return the number of page
    ''' </summary>
    Public Function GetPageCount(ByVal MaxPageRows As Integer, Optional ByVal Filter As String = Nothing) As Integer
        Dim SQLString As String
        Dim RowCount As Integer
        Dim PageCount As Integer

        ' Counts distinct (IDFornitore, Data) pairs rather than entries, so one page unit is one
        ' supplier on one date. GetPageIDs must get the same Filter for the pages to line up.
        SQLString = "WITH tmp AS (SELECT IDFornitore, Data FROM viewFornitore_ScadenzarioPagamenti"
        If Not String.IsNullOrWhiteSpace(Filter) Then SQLString &= " WHERE " & Filter
        SQLString &= " GROUP BY IDFornitore, Data) SELECT COUNT(*) FROM tmp"

        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.Application, ("ScadenzarioPagamentiFornitori.GetPageCount: '" & SQLString & "'"))

        Dim db As MSSqlServer = New MSSqlServer
        RowCount = db.ExecuteScalar(SQLString, _DBConn)

        PageCount = 0
        ' This is ceiling division. For example, 25 groups with MaxPageRows 10 give 25 \ 10 = 2,
        ' and the remainder 5 is nonzero, so the result is 3. Zero groups give 0 pages, and
        ' MaxPageRows must be above zero or the division throws.
        If RowCount > 0 Then
            PageCount = RowCount \ MaxPageRows
            ' A nonzero Mod result converts to True.
            If RowCount Mod MaxPageRows Then PageCount += 1
        End If

        Return PageCount
    End Function

    ''' <summary>
    ''' Returns the entry IDs that belong to one page of groups, with PageNumber counting from 1.
    ''' </summary>
    Public Function GetPageIDs(ByVal PageNumber As Integer, ByVal MaxPageRows As Integer, Optional ByVal Filter As String = Nothing) As String()
        Dim SQLString As String
        Dim RowStart As Integer
        Dim RowEnd As Integer
        Dim IDs() As String = {}

        ' ROW_NUMBER runs over the grouped rows, numbering each (IDFornitore, Data) pair in
        ' supplier-then-date order.
        SQLString = "SELECT IDFornitore, Data, ROW_NUMBER() OVER (ORDER BY IDFornitore, Data) AS RowNum FROM viewFornitore_ScadenzarioPagamenti"
        If Not String.IsNullOrWhiteSpace(Filter) Then SQLString &= " WHERE " & Filter
        SQLString &= " GROUP BY IDFornitore, Data"

        ' Page 3 with 10 rows per page gives RowStart 21 and RowEnd 30.
        RowStart = ((MaxPageRows * (PageNumber - 1)) + 1)
        RowEnd = (RowStart + MaxPageRows - 1)
        ' Joining back to the view expands each selected group into all of its entries, so the
        ' array can hold more IDs than MaxPageRows. DISTINCT drops repeated IDs.
        SQLString = String.Format("WITH tmp AS ({0}) SELECT DISTINCT viewFornitore_ScadenzarioPagamenti.IDScadenzaPagForn FROM tmp INNER JOIN viewFornitore_ScadenzarioPagamenti ON tmp.IDFornitore = viewFornitore_ScadenzarioPagamenti.IDFornitore AND tmp.Data = viewFornitore_ScadenzarioPagamenti.Data WHERE tmp.RowNum BETWEEN {1} AND {2}", SQLString, RowStart, RowEnd)
        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.Application, ("ScadenzarioPagamentiFornitori.GetPageIDs: '" & SQLString & "'"))

        Dim db As MSSqlServer = New MSSqlServer
        Using SQLReader As SqlDataReader = db.ExecuteReader(SQLString, _DBConn, CommandBehavior.SingleResult, 360)
            Do While SQLReader.Read
                ' The array starts empty and grows by one per row, so a page with no rows returns
                ' an empty array rather than Nothing.
                ReDim Preserve IDs(IDs.GetUpperBound(0) + 1)
                IDs(IDs.GetUpperBound(0)) = SQLReader(ScadenzarioPagamentiFornitori.TableField_ID).ToString
            Loop
        End Using


        Return IDs
    End Function

    ''' <summary>
    ''' Counts rows of the base table, not the view, so Filter must use table columns. The scalar is
    ''' converted to Integer on return.
    ''' </summary>
    Public Function Count(Optional ByVal Filter As String = Nothing) As Integer
        Dim SQLSelect As String

        SQLSelect = String.Format("SELECT COUNT(*) FROM {0}", TableName)
        If Not String.IsNullOrWhiteSpace(Filter) Then SQLSelect &= " WHERE " & Filter

        Dim db As MSSqlServer = New MSSqlServer
        Return db.ExecuteScalar(SQLSelect, _DBConn)
    End Function


#Region " Constructor/Destructor "

    ''' <summary>
    ''' Opens the connection for this instance; Dispose closes it.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)

        Dim db As MSSqlServer = New MSSqlServer
        _DBConn = db.OpenDBConn(DBParams, 400, 120)
    End Sub

    Private disposedValue As Boolean
    ''' <summary>
    ''' Closes, disposes and clears the connection only when disposing is True. disposedValue makes
    ''' repeated calls do nothing.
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

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
