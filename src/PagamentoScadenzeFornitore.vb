Imports System.Data.SqlClient
Imports TP = TPCommon
Imports TPDB = TPSqlServer.MSSqlServer

''' <summary>
''' Handles the rows that link a supplier payment to the schedules it settles, each with the amount
''' applied. One connection per instance serves every method until Dispose. Reads use plain queries,
''' and writes use stored procedures whose ID and row stamp are read back into the caller's
''' structure.
''' </summary>
Public Class PagamentoScadenzeFornitore
    Implements IDisposable

    Private _DBConn As SqlClient.SqlConnection = Nothing

    Public Const TableName As String = "Fornitore_PagamentiScadenze"
    ''' <summary>
    ''' Only ItemList reads this view. GetItem and GetItemID query TableName, so the view-only
    ''' fields below appear only in ItemList results.
    ''' </summary>
    Public Const ViewName As String = "viewFornitore_PagamentiScadenze"

    ' Nome dei campi che costituiscono la PK
    Public Const TableField_ID As String = "IDPagamentoScadenzaForn"

    ' Nome dei campi che costituiscono la tabella
    Public Const TableField_IDPagamentoForn As String = "IDPagamentoForn"
    Public Const TableField_IDScadenzaPagForn As String = "IDScadenzaPagForn"
    Public Const TableField_Importo As String = "Importo"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    ' SOLO PER LE VISTE...
    '---------------------
    Public Const TableField_DataScadenza As String = "DataScadenza"
    Public Const TableField_ImportoScadenza As String = "ImportoScadenza"
    Public Const TableField_DescrPV As String = "DescrPV"
    Public Const TableField_Data As String = "Data"
    Public Const TableField_Numero As String = "Numero"
    Public Const TableField_DescrTipoDocAcq As String = "DescrTipoDocAcq"
    Public Const TableField_ImportoDocAcq As String = "ImportoDocAcq"

    ' Nome dei campi che devno avere sempre un'etichetta (campo presente più volte nel dataset)
    '-------------------------------------------------------------------------------------------
    Public Const CaptionField_DataScadenza As String = "Data"
    ''' <summary>
    ''' Several columns share the caption "Importo"; only CaptionField_Importo, the amount paid,
    ''' gets a different label.
    ''' </summary>
    Public Const CaptionField_ImportoScadenza As String = "Importo"
    Public Const CaptionField_Importo As String = "Importo Pagato"
    Public Const CaptionField_DescrPV As String = "Descr. PV"
    Public Const CaptionField_Data As String = "Data"
    Public Const CaptionField_Numero As String = "Numero"
    Public Const CaptionField_DescrTipoDocAcq As String = "Tipo"
    Public Const CaptionField_ImportoDocAcq As String = "Importo"

    ''' <summary>
    ''' Passed ByRef to AddItem and UpdItem so that the returned ID and stamp reach the caller's
    ''' variable.
    ''' </summary>
    Public Structure PagamentoScadenzaFornitore
        Public ID As Long
        Public IDPagamentoFornitore As Long
        Public IDScadenzaPagFornitore As Long
        ''' <summary>
        ''' The amount this payment applies to the linked schedule; SetDefault sets it to 0.
        ''' </summary>
        Public Importo As Decimal
        Public TimeStamp As Object

        ''' <summary>
        ''' The -1 IDs mark a link that is unsaved or was not found. Call this before filling a new
        ''' structure.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            IDPagamentoFornitore = -1
            IDScadenzaPagFornitore = -1
            Importo = 0
            TimeStamp = Nothing
        End Sub
    End Structure


    ''' <summary>
    ''' Queries the table by primary key, not the view. If no row matches, the defaults stay and ID
    ''' is -1.
    ''' </summary>
    Public Function GetItem(IDPagamentoScadenzaFornitore As Long) As PagamentoScadenzaFornitore
        Dim SQLQuery As String = String.Format("SELECT * FROM {0} WHERE IDPagamentoScadenzaForn = {1}", TableName, IDPagamentoScadenzaFornitore)

        Dim SQLDB As New TPDB
        Dim rd As SqlDataReader = SQLDB.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)
        Dim Item As New PagamentoScadenzaFornitore
        Item.SetDefault()
        ' Only the first row is read. The ID and amount columns are cast directly, so they must
        ' not be NULL.
        If rd.Read Then
            Item.ID = CType(rd(TableField_ID), Long)
            Item.IDPagamentoFornitore = CType(rd(TableField_IDPagamentoForn), Long)
            Item.IDScadenzaPagFornitore = CType(rd(TableField_IDScadenzaPagForn), Long)
            Item.Importo = CType(rd(TableField_Importo), Decimal)
            Item.TimeStamp = rd(TableField_TimeStampCol)
        End If
        ' Closing the reader before returning frees the shared connection for the next command.
        rd.Close()
        Return Item
    End Function

    ''' <summary>
    ''' Five names and five values are matched by position. The last two are the stamp and ID
    ''' parameters also named in the constructor, and their values are read back after the call.
    ''' </summary>
    Public Sub AddItem(ByRef Item As PagamentoScadenzaFornitore)
        Dim StoredProcProps As New TPDB.StoredProcedureProperty("uspInsPagamentoScadenzaFornitore", "@" & TableField_TimeStampCol, "@" & TableField_ID)
        StoredProcProps.ParametersName = {"@" & TableField_IDPagamentoForn,
                                          "@" & TableField_IDScadenzaPagForn,
                                          "@" & TableField_Importo,
                                          "@" & TableField_TimeStampCol,
                                          "@" & TableField_ID
        }
        StoredProcProps.ParametersValue = {Item.IDPagamentoFornitore,
                                           Item.IDScadenzaPagFornitore,
                                           Item.Importo,
                                           Nothing,
                                           -1L
        }

        Dim SQLDB As New TPDB
        SQLDB.ExecStoredProcedure(StoredProcProps, _DBConn, TPDB.ReturnValueType.NONE, 360)
        Item.ID = StoredProcProps.IDFieldValue
        Item.TimeStamp = StoredProcProps.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As PagamentoScadenzaFornitore)
        Dim StoredProcProps As New TPDB.StoredProcedureProperty("uspUpdPagamentoScadenzaFornitore", "@" & TableField_TimeStampCol, Nothing)
        StoredProcProps.ParametersName = {"@" & TableField_ID,
                                          "@" & TableField_IDPagamentoForn,
                                          "@" & TableField_IDScadenzaPagForn,
                                          "@" & TableField_Importo,
                                          "@OriginalTimeStampCol",
                                          "@" & TableField_TimeStampCol
        }
        StoredProcProps.ParametersValue = {Item.ID,
                                           Item.IDPagamentoFornitore,
                                           Item.IDScadenzaPagFornitore,
                                           Item.Importo,
                                           Item.TimeStamp,
                                           Nothing
        }

        Dim SQLDB As New TPDB
        SQLDB.ExecStoredProcedure(StoredProcProps, _DBConn, TPDB.ReturnValueType.NONE, 360)
        Item.TimeStamp = StoredProcProps.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Identifies the row by ID and the last known stamp; no values are read back.
    ''' </summary>
    Public Sub DelItem(ByRef Item As PagamentoScadenzaFornitore)
        Dim StoredProcProps As New TPDB.StoredProcedureProperty("uspDelPagamentoScadenzaFornitore", Nothing, Nothing)
        StoredProcProps.ParametersName = {"@" & TableField_ID, "@" & TableField_TimeStampCol}
        StoredProcProps.ParametersValue = {Item.ID, Item.TimeStamp}

        Dim SQLDB As New TPDB
        SQLDB.ExecStoredProcedure(StoredProcProps, _DBConn, TPDB.ReturnValueType.NONE, 360)
    End Sub

    ''' <summary>
    ''' Builds the query like PagamentiFornitore.ItemList: Fields are joined with commas, Nothing or
    ''' an empty array selects all columns, and blank Filter or Sort values add no clause.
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

    ''' <summary>
    ''' Finds the link between one payment and one schedule. TOP 1 keeps the result to a single ID
    ''' even if several rows match the pair.
    ''' </summary>
    Public Function GetItemID(IDPagamentoFornitore As Long, IDScadenzaPagFornitore As Long) As Long
        Dim ID As Long = -1L

        Dim SQLDB As New TPDB
        Dim SQLQuery As String = String.Format("SELECT TOP 1 IDPagamentoScadenzaForn FROM {0} WHERE IDPagamentoForn = {1} AND IDScadenzaPagForn = {2}", TableName, IDPagamentoFornitore, IDScadenzaPagFornitore)
        Dim objTemp As Object = SQLDB.ExecuteScalar(SQLQuery, _DBConn)

        ' If no row matches or the value is NULL, the result stays -1, the same not-found marker
        ' SetDefault uses.
        If objTemp IsNot Nothing AndAlso Not IsDBNull(objTemp) Then ID = CType(objTemp, Long)
        Return ID
    End Function

    ''' <summary>
    ''' Opens the connection that all methods of this instance use until Dispose.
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
        ' Closes and releases the connection only on the first call; later calls skip it because
        ' disposedValue is already True.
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
