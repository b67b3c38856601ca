' Reads and writes the VAT summary rows that belong to a cash-register end-of-day record, with one
' row per rate (Aliquota) under an IDRegCassaEOD. The constructor opens one SQL connection and
' keeps it in _DBConn, and every method uses it until Dispose closes it. Single rows travel as the
' RegCassaRiepilogoIVA structure. GetItem fills it from the table, AddItem inserts it and writes
' the new ID and timestamp back into it, and UpdItem sends it back together with that timestamp.
' ItemList reads the view as a DataTable.
Imports TPSqlServer

Public Class RegCassaRiepiloghiIVA
    Implements IDisposable

    Private _DBConn As SqlClient.SqlConnection = Nothing

    Public Const TableName As String = "RegistratoreCassa_RiepilogoIVA"
    Public Const ViewName As String = "viewRegistratoreCassa_RiepilogoIVA"
    Public Const TableField_ID As String = "IDRegCassaRiepilogoIVA"
    Public Const TableField_IDRegCassaEOD As String = "IDRegCassaEOD"
    Public Const TableField_Aliquota As String = "Aliquota"
    Public Const TableField_Imponibile As String = "Imponibile"
    Public Const TableField_Imposta As String = "Imposta"
    Public Const TableField_Totale As String = "Totale"
    Public Const TableField_FLEsportato As String = "FLEsportato"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    Public Const TableField_IDPV As String = "IDPV"
    Public Const TableField_CodPV As String = "CodPV"
    Public Const TableField_CodRegCassa As String = "CodRegCassa"
    Public Const TableField_NumChiusura As String = "NumChiusura"
    Public Const TableField_Data As String = "Data"

    Public Const CaptionField_Aliquota As String = "Aliquota"
    Public Const CaptionField_Imponibile As String = "Imponibile"
    Public Const CaptionField_Imposta As String = "Imposta"
    Public Const CaptionField_Totale As String = "Totale"

    ''' <summary>
    ''' A value type, so AddItem and UpdItem take it ByRef; without that, the caller's copy would
    ''' never receive the new ID or timestamp.
    ''' </summary>
    Public Structure RegCassaRiepilogoIVA
        Public ID As Long
        Public IDRegCassaEOD As Long
        Public Aliquota As Decimal
        Public Imponibile As Decimal
        Public Imposta As Decimal
        Public Totale As Decimal
        ''' <summary>
        ''' An untyped Object, so the row-version value from GetItem or a procedure can be passed
        ''' back to UpdItem unchanged.
        ''' </summary>
        Public TimeStamp As Object

        Public Sub SetDefault()
            ' -1 is the same value GetItemID returns when no row is found, so a caller can test ID
            ' = -1 after a GetItem that found nothing.
            ID = -1
            IDRegCassaEOD = -1
            Aliquota = 0D
            Imponibile = 0D
            Imposta = 0D
            Totale = 0D
            TimeStamp = Nothing
        End Sub
    End Structure

    Public Function GetItemID(IDRegCassaEOD As Long, Aliquota As Decimal) As Long
        Dim MSDB As New MSSqlServer

        ' The rate is formatted with the invariant culture, so 22.5 is written as 22.5 rather than
        ' 22,5, which would not read as one number in the SQL text.
        Dim sQry As String = String.Format("SELECT TOP 1 IDRegCassaRiepilogoIVA FROM RegistratoreCassa_RiepilogoIVA WHERE IDRegCassaEOD = {0} AND Aliquota = {1}", IDRegCassaEOD, Aliquota.ToString(Globalization.CultureInfo.InvariantCulture))
        Dim Result As Object = MSDB.ExecuteScalar(sQry, _DBConn)

        Dim ID As Long = -1
        If Result IsNot Nothing Then ID = CLng(Result)

        Return ID
    End Function

    Public Function GetItem(IDRegCassaRiepilogoIVA As Long) As RegCassaRiepilogoIVA
        Dim sQry As String = String.Format("SELECT * FROM {0} WHERE IDRegCassaRiepilogoIVA = {1}", TableName, IDRegCassaRiepilogoIVA)

        Dim MSDB As New MSSqlServer()
        Dim Rec As SqlClient.SqlDataReader = MSDB.ExecuteReader(sQry, _DBConn, CommandBehavior.SingleResult, 360)

        Dim Item As New RegCassaRiepilogoIVA
        Item.SetDefault()

        ' When no row matches, the item keeps its SetDefault values.
        If Rec.Read Then
            Item.ID = CLng(Rec(TableField_ID))
            Item.IDRegCassaEOD = CLng(Rec(TableField_IDRegCassaEOD))
            Item.Aliquota = CDec(Rec(TableField_Aliquota))
            Item.Imponibile = CDec(Rec(TableField_Imponibile))
            Item.Imposta = CDec(Rec(TableField_Imposta))
            Item.Totale = CDec(Rec(TableField_Totale))
            Item.TimeStamp = Rec(TableField_TimeStampCol)
        End If

        Rec.Close()

        Return Item
    End Function

    Public Sub AddItem(ByRef Item As RegCassaRiepilogoIVA)
        ' The second and third constructor arguments name the parameters whose results are read
        ' back afterwards through TimeStampFieldValue and IDFieldValue; Nothing and -1 fill their
        ' slots in ParametersValue.
        Dim StoreProc As New MSSqlServer.StoredProcedureProperty("uspInsRegCassaRiepilogoIVA", "@TimeStampCol", "@IDRegCassaRiepilogoIVA")
        ' Names and values pair up by position, so both arrays must keep the same order and
        ' length.
        StoreProc.ParametersName = New String() {"@IDRegCassaEOD", "@Aliquota", "@Imponibile", "@Imposta", "@Totale", "@TimeStampCol", "@IDRegCassaRiepilogoIVA"}
        StoreProc.ParametersValue = New Object() {Item.IDRegCassaEOD, Item.Aliquota, Item.Imponibile, Item.Imposta, Item.Totale, Nothing, -1}

        Dim MSDB As New MSSqlServer()
        MSDB.ExecStoredProcedure(StoreProc, _DBConn, MSSqlServer.ReturnValueType.NoReturnValue, 360)

        Item.ID = CInt(StoreProc.IDFieldValue)
        Item.TimeStamp = StoreProc.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As RegCassaRiepilogoIVA)
        Dim StoreProc As New MSSqlServer.StoredProcedureProperty("uspUpdRegCassaRiepilogoIVA", "@TimeStampCol", Nothing)
        StoreProc.ParametersName = New String() {"@IDRegCassaRiepilogoIVA", "@IDRegCassaEOD", "@Aliquota", "@Imponibile", "@Imposta", "@Totale", "@OriginalTimeStampCol", "@TimeStampCol"}
        ' The timestamp the caller holds goes in as @OriginalTimeStampCol, and the returned one
        ' replaces it, so a later UpdItem on the same structure sends the current value.
        StoreProc.ParametersValue = New Object() {Item.ID, Item.IDRegCassaEOD, Item.Aliquota, Item.Imponibile, Item.Imposta, Item.Totale, Item.TimeStamp, Nothing}

        Dim MSDB As New MSSqlServer()
        MSDB.ExecStoredProcedure(StoreProc, _DBConn, MSSqlServer.ReturnValueType.NoReturnValue, 360)

        Item.TimeStamp = StoreProc.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Filter and Sort are appended verbatim as SQL against the view. For example, Fields
    ''' {"Aliquota","Totale"} with Filter "IDRegCassaEOD = 5" gives SELECT Aliquota,Totale FROM
    ''' viewRegistratoreCassa_RiepilogoIVA WHERE IDRegCassaEOD = 5.
    ''' </summary>
    Public Function ItemList(Optional Fields() As String = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable
        Dim sQry As String = "SELECT {0} FROM {1}"

        ' Nothing and an empty array both select every column.
        If Fields Is Nothing OrElse Fields.Length = 0 Then
            sQry = String.Format(sQry, "*", ViewName)
        Else
            sQry = String.Format(sQry, String.Join(",", Fields), ViewName)
        End If

        If Not String.IsNullOrWhiteSpace(Filter) Then sQry &= " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then sQry &= " ORDER BY " & Sort

        Dim MSDB As New MSSqlServer()
        Return MSDB.GetDataTable(sQry, _DBConn, TableField_ID, 360)
    End Function

    ''' <summary>
    ''' Writes 1 to FLEsportato in the base table; no method in this class sets it back.
    ''' </summary>
    Public Sub SetExportFlag(IDRegCassaRiepilogoIVA As Long)
        Dim MSDB As MSSqlServer = New MSSqlServer()
        MSDB.ExecuteNonQuery(String.Format("UPDATE {0} SET FLEsportato = 1 WHERE IDRegCassaRiepilogoIVA = {1}", TableName, IDRegCassaRiepilogoIVA), _DBConn, 30)
    End Sub

    Public Sub New(DBParams As MSSqlServer.DBParameters)
        MyBase.New()

        Dim MSDB As New MSSqlServer
        _DBConn = MSDB.OpenDBConn(DBParams, 400S, 120S)
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag makes any later Dispose do nothing; after the first call _DBConn is Nothing.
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
