Imports TPSqlServer
''' <summary>
''' Keeps one SqlConnection for its whole lifetime. Inserts, updates and deletes of payment rows go
''' through stored procedures. Reads build SELECT text against the view. The payment type enum it
''' stores comes from PagamentiBase.
''' </summary>
Public Class PagamentiClienteFatt
    Inherits PagamentiBase
    Implements IDisposable

#Region "Storico Pagamenti Cliente Di Fatturazione"
    ''' <summary>
    ''' Opened by the constructor and used by every query and procedure call of this instance.
    ''' Dispose sets it to Nothing, so any later call passes Nothing to MSSqlServer.
    ''' </summary>
    Private _DBConn As SqlClient.SqlConnection = Nothing

    Public Const TableName As String = "ClienteFatturazione_Pagamenti"
    ''' <summary>
    ''' ItemList, GetPageIDs and GetItem all read from this view. TableName is not used by any
    ''' method in this class, because writes go through the stored procedures.
    ''' </summary>
    Public Const ViewName As String = "viewClienteFatturazione_Pagamenti"
    Public Const TableField_ID As String = "IDPagamentoClienteFatt"
    Public Const TableField_IDClienteFatt As String = "IDClienteFatt"
    Public Const TableField_CodTipo As String = "CodTipo"
    Public Const TableField_Data As String = "Data"
    Public Const TableField_IDContoCorrente As String = "IDContoCorrente"
    Public Const TableField_NumeroAssegno As String = "NumeroAssegno"
    Public Const TableField_CROBonifico As String = "CROBonifico"
    Public Const TableField_DataValuta As String = "DataValuta"
    Public Const TableField_InfoAggiuntive As String = "InfoAggiuntive"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    Public Const TableField_DescrTipo As String = "DescrTipo"
    Public Const TableField_DescrContoCorrente As String = "DescrContoCorrente"
    Public Const TableField_CodClienteFatt As String = "CodClienteFatt"
    Public Const TableField_RagioneSociale As String = "RagioneSociale"
    Public Const TableField_Importo As String = "Importo"
    Public Const TableField_IDsScadenzePagamento As String = "IDsScadenzePagamento"

    ''' <summary>
    ''' In-memory copy of one payment row. An ID of -1 means the row has not been saved yet.
    ''' TimeStamp is set from the value the procedures return after an insert or update, and it is
    ''' sent back on every update and delete.
    ''' </summary>
    Public Structure PagamentoClienteFatt
        Public ID As Long
        Public IDClienteFatt As Integer
        Public CodTipo As PagamentiBase.PagamentiBase_Tipo
        Public Data As Date
        Public IDContoCorrente As Integer
        Public NumeroAssegno As String
        Public CROBonifico As String
        Public DataValuta As Date
        Public InfoAggiuntive As String
        Public Nota As String
        Public TimeStamp As Object
        ''' <summary>
        ''' Only GetItem fills this, from the view. AddItem and UpdItem never send it, so changing
        ''' it on the structure is not saved.
        ''' </summary>
        Public IDsScadenzePagamento As String

        ''' <summary>
        ''' GetItem calls this before reading, so a missing row comes back with these values. Both
        ''' dates are set to today with no time part, and the IDs are -1.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            IDClienteFatt = -1
            CodTipo = PagamentiBase.PagamentiBase_Tipo.Nessuno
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

    Public Const CaptionField_CodClienteFatt As String = "Cod. Cliente"
    Public Const CaptionField_RagioneSociale As String = "Ragione Sociale"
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
    ''' ByRef so that the caller's structure receives the new ID and TimeStamp. The second and third
    ''' constructor arguments name the output parameters that are later read back through
    ''' TimeStampFieldValue and IDFieldValue.
    ''' </summary>
    Public Sub AddItem(ByRef Item As PagamentoClienteFatt)
        Dim CommandProperty As MSSqlServer.StoredProcedureProperty
        Dim CmdReturnValue As MSSqlServer.ReturnValueType

        CommandProperty = New MSSqlServer.StoredProcedureProperty("uspInsPagamentoClienteFatt", "@TimeStampCol", "@IDPagamentoClienteFatt")

        ' Names and values are matched by position, so any parameter added or moved must change
        ' both arrays at the same index. The last two entries are outputs, seeded with Nothing and
        ' -1L.
        CommandProperty.ParametersName = {"@IDClienteFatt", "@CodTipo", "@Data", "@IDContoCorrente", _
                                          "@NumeroAssegno", "@CROBonifico", "@DataValuta", "@InfoAggiuntive", _
                                          "@Nota", "@TimeStampCol", "@IDPagamentoClienteFatt"}
        ' ToString("D") sends the enum's underlying number as text. For example, a member whose
        ' value is 2 is sent as "2", not as its name.
        CommandProperty.ParametersValue = {Item.IDClienteFatt, Item.CodTipo.ToString("D"), Item.Data, Item.IDContoCorrente, _
                                           Item.NumeroAssegno, Item.CROBonifico, Item.DataValuta, Item.InfoAggiuntive, _
                                           Item.Nota, Nothing, -1L}

        Dim MSDB As New MSSqlServer
        CmdReturnValue = MSSqlServer.ReturnValueType.ReturnValue
        MSDB.ExecStoredProcedure(CommandProperty, _DBConn, CmdReturnValue, 360)

        ' CInt narrows the returned ID to Integer before it is stored in the Long field. An ID
        ' above Integer.MaxValue throws OverflowException here.
        Item.ID = CInt(CommandProperty.IDFieldValue)
        Item.TimeStamp = CommandProperty.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As PagamentoClienteFatt)
        Dim CommandProperty As MSSqlServer.StoredProcedureProperty
        Dim CmdReturnValue As MSSqlServer.ReturnValueType

        CommandProperty = New MSSqlServer.StoredProcedureProperty("uspUpdPagamentoClienteFatt", "@TimeStampCol", Nothing)

        CommandProperty.ParametersName = {"@IDPagamentoClienteFatt", "@IDClienteFatt", "@CodTipo", "@Data", "@IDContoCorrente", _
                                          "@NumeroAssegno", "@CROBonifico", "@DataValuta", "@InfoAggiuntive", _
                                          "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"}
        CommandProperty.ParametersValue = {Item.ID, Item.IDClienteFatt, Item.CodTipo.ToString("D"), Item.Data, Item.IDContoCorrente, _
                                           Item.NumeroAssegno, Item.CROBonifico, Item.DataValuta, Item.InfoAggiuntive, _
                                           Item.Nota, Item.TimeStamp, Nothing}

        Dim MSDB As New MSSqlServer
        CmdReturnValue = MSSqlServer.ReturnValueType.ReturnValue
        MSDB.ExecStoredProcedure(CommandProperty, _DBConn, CmdReturnValue, 360)

        ' Keeping the returned value means a following UpdItem or DelItem on the same structure
        ' sends the stamp the procedure last produced.
        Item.TimeStamp = CommandProperty.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Only ID and TimeStamp are sent. The structure is passed ByRef but is not modified.
    ''' </summary>
    Public Sub DelItem(ByRef Item As PagamentoClienteFatt)
        Dim CommandProperty As MSSqlServer.StoredProcedureProperty
        Dim CmdReturnValue As MSSqlServer.ReturnValueType

        CommandProperty = New MSSqlServer.StoredProcedureProperty("uspDelPagamentoClienteFatt", Nothing, Nothing)

        CommandProperty.ParametersName = {"@IDPagamentoClienteFatt", "@TimeStampCol"}
        CommandProperty.ParametersValue = {Item.ID, Item.TimeStamp}

        Dim MSDB As New MSSqlServer
        CmdReturnValue = MSSqlServer.ReturnValueType.ReturnValue
        MSDB.ExecStoredProcedure(CommandProperty, _DBConn, CmdReturnValue, 360)
    End Sub

    ''' <summary>
    ''' Fields are joined with commas, and Filter and Sort are appended as raw SQL fragments. For
    ''' example, Fields {"Data","Importo"} with Filter "IDClienteFatt = 5" gives "SELECT
    ''' Data,Importo FROM viewClienteFatturazione_Pagamenti WHERE IDClienteFatt = 5". A Nothing or
    ''' empty Fields array selects *.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, _
                             Optional ByVal Filter As String = Nothing, _
                             Optional ByVal Sort As String = Nothing) As DataTable
        Dim CommandText As String
        Dim DBManager As MSSqlServer

        CommandText = "SELECT {0} FROM {1}"
        If Fields Is Nothing OrElse Fields.Length = 0 Then
            CommandText = String.Format(CommandText, "*", ViewName)
        Else
            CommandText = String.Format(CommandText, String.Join(",", Fields), ViewName)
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
    ''' Returns the IDs of one page as strings, in page order. Rows are numbered with ROW_NUMBER
    ''' over Sort (default "Data DESC"), and the numbered query is wrapped in a CTE that keeps one
    ''' range. Filter is placed inside the numbered query, so the numbering counts only rows that
    ''' match. A page past the end returns an empty array.
    ''' </summary>
    Public Function GetPageIDs(ByVal PageNumber As Integer, ByVal MaxPageRows As Integer, _
                               Optional ByVal Filter As String = Nothing, _
                               Optional ByVal Sort As String = Nothing) As String()
        Dim CommandText As String
        Dim DBManager As MSSqlServer
        Dim StartRecNum As Integer
        Dim EndRecNum As Integer
        Dim IDs() As String = {}

        If String.IsNullOrEmpty(Sort) Then Sort = "Data DESC"

        ' The view name is written literally here rather than taken from ViewName, so the two must
        ' be changed together.
        CommandText = "SELECT IDPagamentoClienteFatt, ROW_NUMBER() OVER (ORDER BY {0}) AS RowNum FROM viewClienteFatturazione_Pagamenti"
        CommandText = String.Format(CommandText, Sort)
        If Not String.IsNullOrWhiteSpace(Filter) Then
            CommandText = CommandText & " WHERE " & Filter
        End If

        ' PageNumber is 1-based. For example, PageNumber 3 with MaxPageRows 20 gives StartRecNum
        ' 41 and EndRecNum 60, while page 1 gives rows 1–20.
        StartRecNum = MaxPageRows * (PageNumber - 1) + 1
        EndRecNum = StartRecNum + MaxPageRows - 1
        CommandText = String.Format("WITH tmp AS ({0}) SELECT IDPagamentoClienteFatt FROM tmp WHERE RowNum BETWEEN {1} AND {2} ORDER BY RowNum", CommandText, StartRecNum, EndRecNum)

        DBManager = New MSSqlServer
        Using DRResult As SqlClient.SqlDataReader = DBManager.ExecuteReader(CommandText, _DBConn, CommandBehavior.SingleResult, 360)
            ' IDs starts empty with an upper bound of -1, so the first ReDim gives length 1. Each
            ' further row grows the array by one.
            Do While DRResult.Read()
                'ridimensiono l'array
                ReDim Preserve IDs(IDs.GetUpperBound(0) + 1)
                'valorizzo l'elemento finale
                IDs(IDs.GetUpperBound(0)) = DRResult(TableField_ID).ToString
            Loop
        End Using
        Return IDs
    End Function

    ''' <summary>
    ''' Reads at most one row from the view. If no row matches, the structure keeps its SetDefault
    ''' values, so callers can test for ID = -1.
    ''' </summary>
    Public Function GetItem(ByVal IDPagamentoClienteFatt As Long) As PagamentoClienteFatt
        Dim CommandText As String
        Dim DBManager As MSSqlServer
        Dim DRResult As SqlClient.SqlDataReader
        Dim RItem As PagamentoClienteFatt

        CommandText = String.Format("SELECT * FROM {0} WHERE IDPagamentoClienteFatt = {1}", _
                                    ViewName, IDPagamentoClienteFatt)

        DBManager = New MSSqlServer
        DRResult = DBManager.ExecuteReader(CommandText, _DBConn, CommandBehavior.SingleResult, 360)
        With RItem
            .SetDefault()
            ' The Finally closes the reader even when a column conversion below throws.
            Try
                If DRResult.Read() Then
                    .ID = DRResult(TableField_ID)
                    .IDClienteFatt = DRResult(TableField_IDClienteFatt)
                    ' The column is read as Int16 and then converted to the enum.
                    .CodTipo = CType(DRResult(TableField_CodTipo), Int16)
                    .Data = DRResult(TableField_Data)
                    .IDContoCorrente = DRResult(TableField_IDContoCorrente)
                    ' ToString turns DBNull into an empty string, and Trim removes padding. The
                    ' non-string columns are assigned directly and throw if they are DBNull.
                    .NumeroAssegno = DRResult(TableField_NumeroAssegno).ToString.Trim
                    .CROBonifico = DRResult(TableField_CROBonifico).ToString.Trim
                    .DataValuta = DRResult(TableField_DataValuta)
                    .InfoAggiuntive = DRResult(TableField_InfoAggiuntive).ToString.Trim
                    .Nota = DRResult(TableField_Nota).ToString.Trim
                    .TimeStamp = DRResult(TableField_TimeStampCol)
                    .IDsScadenzePagamento = DRResult(TableField_IDsScadenzePagamento).ToString.Trim
                End If
            Finally
                DRResult.Close()
            End Try
        End With
        Return RItem
    End Function
#End Region

#Region " IDisposable Support "
    ''' <summary>
    ''' The connection is opened here and stays open until Dispose, so every instance must be
    ''' disposed.
    ''' </summary>
    Sub New(ByVal DBParams As MSSqlServer.DBParameters)

        Dim MSDB As New MSSqlServer
        _DBConn = MSDB.OpenDBConn(DBParams, 400, 120)

    End Sub

    ' Rilevamento di chiamate ridondanti
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ''' <summary>
    ''' The connection is closed and released only when disposing is True. disposedValue makes any
    ''' later call do nothing, and it is set even when disposing is False.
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
        ' Non modificare questo codice.  Inserire il codice di pulitura in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
