' Wraps one SQL Server connection for reading and writing instalment rows of a supplier payment
' scheme, each carried as a SchemaPagamentoFornitoreRata value. The constructor opens the
' connection, every method reuses it, and Dispose closes it, so an instance must be disposed once
' its work is done. Single rows are read from viewName through a data reader, lists through
' GetDataTable, and inserts, updates and deletes go through stored procedures. The stored
' timestamp travels with each struct: AddItem and UpdItem refresh it, and UpdItem and DelItem send
' it back. Item2DataRow and DataRow2Item copy the same eight fields between a struct and a
' DataRow.
Imports TPSqlServer

Public Class SchemaPagamentoFornitoreRate
    Implements IDisposable

#Region "Costanti"
    ''' <summary>
    ''' GetItem and ItemList read from viewName, while writes go through stored procedures; the
    ''' TableField_ constants name view columns and, prefixed with "@", procedure parameters.
    ''' </summary>
    Public Const TableName As String = "Fornitore_SchemaPagamenti_Rata"
    Public Const viewName As String = "viewFornitore_SchemaPagamenti_Rata"

    Public Const TableField_ID = "IDSchemaPagFornRata"
    Public Const TableField_IDSchemaPagForn = "IDSchemaPagForn"
    Public Const TableField_Giorni = "Giorni"
    Public Const TableField_Percentuale = "Percentuale"
    Public Const TableField_FLFineMese = "FLFineMese"
    Public Const TableField_CostoAggVal = "CostoAggVal"
    Public Const TableField_CostoAggPerc = "CostoAggPerc"
    Public Const TableField_TimeStampCol = "TimeStampCol"

    Public Const CaptionField_Giorni = "Giorni"
    Public Const CaptionField_Percentuale = "Percentuale"
    ''' <summary>
    ''' The captions built with vbNewLine contain a line break, so each of them appears as two lines
    ''' of text.
    ''' </summary>
    Public Const CaptionField_FLFineMese = "Fine" & vbNewLine & "Mese"
    Public Const CaptionField_CostoAggVal = "Costo" & vbNewLine & "Agg. Val."
    Public Const CaptionField_CostoAggPerc = "Costo" & vbNewLine & "Agg. Perc."
#End Region

#Region "Variabili"
    ''' <summary>
    ''' Set once by the constructor and shared by every query and procedure call in the class; it is
    ''' Nothing after Dispose.
    ''' </summary>
    Private _DBConn As Data.SqlClient.SqlConnection = Nothing
    Public Structure SchemaPagamentoFornitoreRata
        Public ID As Integer
        Public IDSchemaPagForn As Integer
        Public Giorni As Short
        Public Percentuale As Decimal
        Public FineMese As Boolean
        Public CostoAggVal As Decimal
        Public CostoAggPerc As Decimal
        Public TimeStamp As Object
        ''' <summary>
        ''' A structure declared as Nothing has every field zeroed, so callers run SetDefault to get
        ''' ID = -1 and IDSchemaPagForn = -1 instead of 0.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            IDSchemaPagForn = -1
            Giorni = 0
            Percentuale = 0
            FineMese = False
            CostoAggVal = 0
            CostoAggPerc = 0
            TimeStamp = Nothing
        End Sub
    End Structure
#End Region

#Region "Properties"

#End Region

#Region "Metodi pubblici"

    ''' <summary>
    ''' Returns the defaulted struct (ID = -1) when no row matches, so callers can test ID = -1 to
    ''' detect a missing instalment; only the first row read is copied.
    ''' </summary>
    Public Function GetItem(ByVal IDSchemaPagFornRata As Integer) As SchemaPagamentoFornitoreRata
        Dim sqlQuery As String = String.Format("SELECT * FROM {0} WHERE IDSchemaPagFornRata = {1}", viewName, IDSchemaPagFornRata)
        Dim lMSSQL As MSSqlServer = New MSSqlServer
        Dim lDRResult As Data.SqlClient.SqlDataReader = lMSSQL.ExecuteReader(sqlQuery, _DBConn, CommandBehavior.SingleResult, 360)
        Dim lItem As SchemaPagamentoFornitoreRata = Nothing
        lItem.SetDefault

        If lDRResult.Read Then
            lItem.ID = lDRResult(TableField_ID)
            lItem.IDSchemaPagForn = lDRResult(TableField_IDSchemaPagForn)
            ' The reader value is converted to Short here, so a stored value outside the Short
            ' range raises an overflow error instead of being truncated.
            lItem.Giorni = lDRResult(TableField_Giorni)
            lItem.Percentuale = lDRResult(TableField_Percentuale)
            lItem.FineMese = lDRResult(TableField_FLFineMese)
            lItem.CostoAggVal = lDRResult(TableField_CostoAggVal)
            lItem.CostoAggPerc = lDRResult(TableField_CostoAggPerc)
            lItem.TimeStamp = lDRResult(TableField_TimeStampCol)
        End If

        ' The reader is closed explicitly because it shares _DBConn with the next command issued
        ' on this instance.
        lDRResult.Close()
        Return lItem
    End Function

    ''' <summary>
    ''' Item is ByRef so the new ID and timestamp read back after the procedure land in the caller's
    ''' struct, which can then be passed directly to UpdItem or DelItem.
    ''' </summary>
    Public Sub AddItem(ByRef Item As SchemaPagamentoFornitoreRata)
        Dim lSPP As MSSqlServer.StoredProcedureProperty = New MSSqlServer.StoredProcedureProperty("uspInsSchemaPagRataForn", TableField_TimeStampCol, TableField_ID)
        ' Names and values are matched by position, so the two arrays must keep the same order;
        ' the trailing Nothing and -1 pair with @TimeStampCol and @IDSchemaPagFornRata, the
        ' columns also named in the StoredProcedureProperty constructor.
        lSPP.ParametersName = {"@" & TableField_IDSchemaPagForn, "@" & TableField_Giorni, "@" & TableField_Percentuale, "@" & TableField_FLFineMese, "@" & TableField_CostoAggVal, "@" & TableField_CostoAggPerc, "@TimeStampCol", "@IDSchemaPagFornRata"}
        lSPP.ParametersValue = {Item.IDSchemaPagForn, Item.Giorni, Item.Percentuale, Item.FineMese, Item.CostoAggVal, Item.CostoAggPerc, Nothing, -1}
        Dim lMSSQL As MSSqlServer = New MSSqlServer
        lMSSQL.ExecStoredProcedure(lSPP, _DBConn, MSSqlServer.ReturnValueType.ExecNoQuery, 360)
        Item.ID = lSPP.IDFieldValue
        Item.TimeStamp = lSPP.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As SchemaPagamentoFornitoreRata)
        Dim lSPP As MSSqlServer.StoredProcedureProperty = New MSSqlServer.StoredProcedureProperty("uspUpdSchemaPagRataForn", TableField_TimeStampCol, Nothing)
        lSPP.ParametersName = {"@IDSchemaPagFornRata", "@IDSchemaPagForn", "@Giorni", "@Percentuale", "@FLFineMese", "@CostoAggVal", "@CostoAggPerc", "@OriginalTimeStampCol", "@TimeStampCol"}
        lSPP.ParametersValue = {Item.ID, Item.IDSchemaPagForn, Item.Giorni, Item.Percentuale, Item.FineMese, Item.CostoAggVal, Item.CostoAggPerc, Item.TimeStamp, Nothing}
        Dim lMSSQL As MSSqlServer = New MSSqlServer
        lMSSQL.ExecStoredProcedure(lSPP, _DBConn, MSSqlServer.ReturnValueType.ExecNoQuery, 360)
        Item.TimeStamp = lSPP.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Sends only the ID and the timestamp the struct currently holds; the struct itself is left
    ''' unchanged.
    ''' </summary>
    Public Sub DelItem(ByRef Item As SchemaPagamentoFornitoreRata)
        Dim lSPP As MSSqlServer.StoredProcedureProperty = New MSSqlServer.StoredProcedureProperty("uspDelSchemaPagRataForn", Nothing, Nothing)
        lSPP.ParametersName = {"@IDSchemaPagFornRata", "@TimeStampCol"}
        lSPP.ParametersValue = {Item.ID, Item.TimeStamp}
        Dim lMSSQL As MSSqlServer = New MSSqlServer
        lMSSQL.ExecStoredProcedure(lSPP, _DBConn, MSSqlServer.ReturnValueType.ExecNoQuery, 360)
    End Sub

    ''' <summary>
    ''' With no Fields it selects "*"; Fields {"Giorni","Percentuale"} with Sort "Giorni" gives
    ''' "SELECT Giorni,Percentuale FROM viewFornitore_SchemaPagamenti_Rata ORDER BY Giorni". Filter
    ''' and Sort are appended verbatim, and whitespace-only values are ignored.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
        Dim sqlQuery As String = "SELECT {0} FROM {1}"

        If Fields Is Nothing OrElse Fields.Length = 0 Then
            sqlQuery = String.Format(sqlQuery, "*", viewName)
        Else
            sqlQuery = String.Format(sqlQuery, String.Join(",", Fields), viewName)
        End If

        If Not String.IsNullOrWhiteSpace(Filter) Then sqlQuery &= " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then sqlQuery &= " ORDER BY " & Sort

        Dim lMSSQL As MSSqlServer = New MSSqlServer
        Return lMSSQL.GetDataTable(sqlQuery, _DBConn, TableField_ID, 360)
    End Function

    ''' <summary>
    ''' The row must already contain all eight columns, for example a row from an ItemList table
    ''' built with the default "*" selection, because every field is written by column name.
    ''' </summary>
    Public Shared Sub Item2DataRow(ByVal Item As SchemaPagamentoFornitoreRata, ByRef ItemRow As DataRow)
        ItemRow(TableField_ID) = Item.ID
        ItemRow(TableField_IDSchemaPagForn) = Item.IDSchemaPagForn
        ItemRow(TableField_Giorni) = Item.Giorni
        ItemRow(TableField_Percentuale) = Item.Percentuale
        ItemRow(TableField_FLFineMese) = Item.FineMese
        ItemRow(TableField_CostoAggVal) = Item.CostoAggVal
        ItemRow(TableField_CostoAggPerc) = Item.CostoAggPerc
        ItemRow(TableField_TimeStampCol) = Item.TimeStamp
    End Sub

    ''' <summary>
    ''' Passing -1 (the default) takes IDSchemaPagForn from the row; any other value overrides it,
    ''' so DataRow2Item(row, 7) yields IDSchemaPagForn = 7 whatever the row holds.
    ''' </summary>
    Public Shared Function DataRow2Item(ByVal ItemRow As DataRow, Optional ByVal IDSchemaPagForn As Integer = -1) As SchemaPagamentoFornitoreRata
        Dim lItem As SchemaPagamentoFornitoreRata = Nothing
        lItem.SetDefault
        If IDSchemaPagForn = -1 Then
            lItem.IDSchemaPagForn = ItemRow(TableField_IDSchemaPagForn)
        Else
            lItem.IDSchemaPagForn = IDSchemaPagForn
        End If
        lItem.ID = ItemRow(TableField_ID)
        lItem.Giorni = ItemRow(TableField_Giorni)
        lItem.Percentuale = ItemRow(TableField_Percentuale)
        lItem.FineMese = ItemRow(TableField_FLFineMese)
        lItem.CostoAggVal = ItemRow(TableField_CostoAggVal)
        lItem.CostoAggPerc = ItemRow(TableField_CostoAggPerc)
        lItem.TimeStamp = ItemRow(TableField_TimeStampCol)
        Return lItem
    End Function

#End Region

#Region "New e Dispose"
    ''' <summary>
    ''' The connection is opened immediately, so constructing the object already requires a
    ''' reachable database.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)
        Dim lMSSQL As MSSqlServer = New MSSqlServer
        _DBConn = lMSSQL.OpenDBConn(DBParams, 400, 120)
    End Sub

    Private disposedValue As Boolean

    ''' <summary>
    ''' disposedValue is set even on the first call, so later calls skip the cleanup block and never
    ''' close _DBConn twice.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                If _DBConn IsNot Nothing Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "Enum"

    Public Enum CheckItemResult As Integer
        OK = 0 ' Voce inseribile/modificabile
        RataGiaPresente = 1 ' Rata già presente, solo una ammessa per giorno
    End Enum
#End Region

End Class
