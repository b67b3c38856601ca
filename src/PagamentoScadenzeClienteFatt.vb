Imports TPSqlServer
''' <summary>
''' Holds rows that tie a payment (IDPagamentoClienteFatt) to a due item (IDScadenzaPagClienteFatt)
''' with the amount applied. It uses one connection, with stored procedures for writes and SELECT
''' text for reads.
''' </summary>
Public Class PagamentoScadenzeClienteFatt
    Implements IDisposable

#Region "Storico Pagamenti Scadenze Cliente Di Fatturazione"
    ''' <summary>
    ''' Opened by the constructor and shared by every call. It is set to Nothing by Dispose.
    ''' </summary>
    Private _DBConn As SqlClient.SqlConnection = Nothing

    Public Const TableName As String = "ClienteFatturazione_PagamentiScadenze"
    ''' <summary>
    ''' Only ItemList reads the view. GetItemID and GetItem read TableName, so the view-only columns
    ''' below (DataScadenza, DescrPV, Numero and the others) are available only through ItemList.
    ''' </summary>
    Public Const ViewName As String = "viewClienteFatturazione_PagamentiScadenze"
    Public Const TableField_ID As String = "IDPagamentoScadenzaClienteFatt"
    Public Const TableField_IDPagamentoClienteFatt As String = "IDPagamentoClienteFatt"
    Public Const TableField_IDScadenzaPagClienteFatt As String = "IDScadenzaPagClienteFatt"
    Public Const TableField_Importo As String = "Importo"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    Public Const TableField_DataScadenza As String = "DataScadenza"
    Public Const TableField_ImportoScadenza As String = "ImportoScadenza"
    Public Const TableField_IDPV As String = "IDPV"
    Public Const TableField_DescrPV As String = "DescrPV"
    Public Const TableField_Data As String = "Data"
    Public Const TableField_Numero As String = "Numero"
    Public Const TableField_DescrTipoDocVend As String = "DescrTipoDocVend"
    Public Const TableField_ImportoDocVend As String = "ImportoDocVend"

    ''' <summary>
    ''' ID -1 marks an unsaved row. Importo is Decimal, so amounts round-trip without floating-point
    ''' error. TimeStamp is the value returned by insert and update, and it is sent back on update
    ''' and delete.
    ''' </summary>
    Public Structure PagamentoScadenzaClienteFatt
        Public ID As Long
        Public IDPagamentoClienteFatt As Long
        Public IDScadenzaPagClienteFatt As Long
        Public Importo As Decimal
        Public TimeStamp As Object

        ''' <summary>
        ''' GetItem calls this first, so a missing row returns ID -1 and Importo 0.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            IDPagamentoClienteFatt = -1
            IDScadenzaPagClienteFatt = -1
            Importo = 0
            TimeStamp = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' Several captions repeat ("Data", "Importo") for different fields, so a caption cannot be
    ''' used to find its field.
    ''' </summary>
    Public Const CaptionField_DataScadenza As String = "Data"
    Public Const CaptionField_ImportoScadenza As String = "Importo"
    Public Const CaptionField_Importo As String = "Importo Pagato"
    Public Const CaptionField_DescrPV As String = "Descr. PV"
    Public Const CaptionField_Data As String = "Data"
    Public Const CaptionField_Numero As String = "Numero"
    Public Const CaptionField_DescrTipoDocVend As String = "Tipo"
    Public Const CaptionField_ImportoDocVend As String = "Importo"

    ''' <summary>
    ''' Finds the row for one payment and due-item pair. For example, GetItemID(10, 7) filters on
    ''' IDPagamentoClienteFatt = 10 AND IDScadenzaPagClienteFatt = 7. TOP 1 with no ORDER BY returns
    ''' only one ID even if several rows match.
    ''' </summary>
    Public Overloads Function GetItemID(ByVal IDPagamentoClienteFatt As Long, _
                               ByVal IDScadenzaPagClienteFatt As Long) As Long
        Dim CommandText As String
        Dim DBManager As MSSqlServer
        Dim RetValue As Object
        Dim ItemID As Long = -1

        DBManager = New MSSqlServer

        CommandText = String.Format("SELECT TOP 1 IDPagamentoScadenzaClienteFatt FROM {0} WHERE IDPagamentoClienteFatt = {1} AND IDScadenzaPagClienteFatt = {2}", _
                                    TableName, IDPagamentoClienteFatt, IDScadenzaPagClienteFatt)
        RetValue = DBManager.ExecuteScalar(CommandText, _DBConn)
        ' Both Nothing (no row) and DBNull leave ItemID at -1, so -1 means the pair has no row.
        ' The assignment converts the object to Long implicitly.
        If RetValue IsNot Nothing AndAlso Not IsDBNull(RetValue) Then ItemID = RetValue

        Return ItemID
    End Function

    ''' <summary>
    ''' Reads the table, not the view, so only the structure's own columns are needed. When no row
    ''' matches, the SetDefault values come back.
    ''' </summary>
    Public Overloads Function GetItem(ByVal IDPagamentoScadenzaClienteFatt As Long) As PagamentoScadenzaClienteFatt
        Dim CommandText As String
        Dim DBManager As MSSqlServer
        Dim DRResult As SqlClient.SqlDataReader
        Dim RItem As PagamentoScadenzaClienteFatt

        CommandText = String.Format("SELECT * FROM {0} WHERE IDPagamentoScadenzaClienteFatt = {1}", _
                                    TableName, IDPagamentoScadenzaClienteFatt)

        DBManager = New MSSqlServer
        DRResult = DBManager.ExecuteReader(CommandText, _DBConn, CommandBehavior.SingleResult, 360)
        With RItem
            .SetDefault()
            If DRResult.Read() Then
                .ID = DRResult(TableField_ID)
                .IDPagamentoClienteFatt = DRResult(TableField_IDPagamentoClienteFatt)
                .IDScadenzaPagClienteFatt = DRResult(TableField_IDScadenzaPagClienteFatt)
                .Importo = DRResult(TableField_Importo)
                .TimeStamp = DRResult(TableField_TimeStampCol)
            End If
            DRResult.Close()
        End With
        Return RItem
    End Function

    Public Sub AddItem(ByRef Item As PagamentoScadenzaClienteFatt)
        Dim CommandProperty As MSSqlServer.StoredProcedureProperty
        Dim CmdReturnValue As MSSqlServer.ReturnValueType

        CommandProperty = New MSSqlServer.StoredProcedureProperty("uspInsPagamentoScadenzaClienteFatt", "@TimeStampCol", "@IDPagamentoScadenzaClienteFatt")

        CommandProperty.ParametersName = {"@IDPagamentoClienteFatt", _
                                          "@IDScadenzaPagClienteFatt", _
                                          "@Importo", _
                                          "@TimeStampCol", _
                                          "@IDPagamentoScadenzaClienteFatt"}
        ' Values match the names by position. The two trailing outputs are seeded with Nothing and
        ' -1L.
        CommandProperty.ParametersValue = {Item.IDPagamentoClienteFatt, _
                                           Item.IDScadenzaPagClienteFatt, _
                                           Item.Importo, _
                                           Nothing, _
                                           -1L}

        Dim MSDB As New MSSqlServer
        CmdReturnValue = MSSqlServer.ReturnValueType.ReturnValue
        MSDB.ExecStoredProcedure(CommandProperty, _DBConn, CmdReturnValue, 360)

        ' CInt narrows the ID to Integer before it widens back to Long. An ID above
        ' Integer.MaxValue throws here.
        Item.ID = CInt(CommandProperty.IDFieldValue)
        Item.TimeStamp = CommandProperty.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As PagamentoScadenzaClienteFatt)
        Dim CommandProperty As MSSqlServer.StoredProcedureProperty
        Dim CmdReturnValue As MSSqlServer.ReturnValueType

        CommandProperty = New MSSqlServer.StoredProcedureProperty("uspUpdPagamentoScadenzaClienteFatt", "@TimeStampCol", Nothing)

        CommandProperty.ParametersName = {"@IDPagamentoScadenzaClienteFatt",
                                           "@IDPagamentoClienteFatt", _
                                          "@IDScadenzaPagClienteFatt", _
                                          "@Importo", _
                                          "@OriginalTimeStampCol", _
                                          "@TimeStampCol"}
        CommandProperty.ParametersValue = {Item.ID,
                                           Item.IDPagamentoClienteFatt, _
                                           Item.IDScadenzaPagClienteFatt, _
                                           Item.Importo, _
                                           Item.TimeStamp, _
                                           Nothing}

        Dim MSDB As New MSSqlServer
        CmdReturnValue = MSSqlServer.ReturnValueType.ReturnValue
        MSDB.ExecStoredProcedure(CommandProperty, _DBConn, CmdReturnValue, 360)

        ' Keeping the new stamp lets a later UpdItem or DelItem on the same structure send the
        ' current value.
        Item.TimeStamp = CommandProperty.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Only ID and TimeStamp are sent, and the structure is left unchanged.
    ''' </summary>
    Public Sub DelItem(ByRef Item As PagamentoScadenzaClienteFatt)
        Dim CommandProperty As MSSqlServer.StoredProcedureProperty
        Dim CmdReturnValue As MSSqlServer.ReturnValueType

        CommandProperty = New MSSqlServer.StoredProcedureProperty("uspDelPagamentoScadenzaClienteFatt", Nothing, Nothing)

        CommandProperty.ParametersName = {"@IDPagamentoScadenzaClienteFatt", _
                                          "@TimeStampCol"}
        CommandProperty.ParametersValue = {Item.ID, _
                                           Item.TimeStamp}

        Dim MSDB As New MSSqlServer
        CmdReturnValue = MSSqlServer.ReturnValueType.ReturnValue
        MSDB.ExecStoredProcedure(CommandProperty, _DBConn, CmdReturnValue, 360)
    End Sub

    ''' <summary>
    ''' Builds its SELECT on the view. Filter and Sort are appended verbatim after WHERE and ORDER
    ''' BY. For example, Filter "IDPagamentoClienteFatt = 10" lists every due item applied to
    ''' payment 10, with the view's date, point-of-sale and document columns.
    ''' </summary>
    Public Overloads Function ItemList(Optional ByVal Fields() As String = Nothing, _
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
#End Region

#Region " IDisposable Support "
    ''' <summary>
    ''' Opens the connection immediately. It stays open until Dispose.
    ''' </summary>
    Sub New(ByVal DBParams As MSSqlServer.DBParameters)

        Dim MSDB As New MSSqlServer
        _DBConn = MSDB.OpenDBConn(DBParams, 400, 120)

    End Sub

    ' Rilevamento di chiamate ridondanti
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ''' <summary>
    ''' Closes and releases the connection only when disposing is True. Repeat calls do nothing
    ''' because of disposedValue.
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
