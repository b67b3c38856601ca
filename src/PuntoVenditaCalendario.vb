''' <summary>
''' Reads and updates rows of the PuntoVendita_Calendario table over one SQL Server connection that
''' New opens and Dispose closes, so every query method shares _DBConn and must be called between
''' the two. The single-day check and update build SQL text with the date written as a yyyyMMdd
''' literal. Listing and counting accept raw SQL fragments, and the year list takes an IDPV filter.
''' A store's full calendar for one year comes from the uspGetCalendarioPuntoVendita stored
''' procedure instead of direct SQL.
''' </summary>
Public Class PuntoVenditaCalendario
    Implements IDisposable

    ''' <summary>
    ''' Set once in New and set back to Nothing by Dispose; after disposal the query methods pass
    ''' Nothing to the TPSqlServer calls.
    ''' </summary>
    Private _DBConn As SqlClient.SqlConnection = Nothing

    Public Enum Stato
        None = 0
        Chiuso = 1
        DatiVenditaOK = 2
    End Enum

    Public Const TableName As String = "PuntoVendita_Calendario"
    Public Const TableField_IDPV As String = "IDPV"
    Public Const TableField_Data As String = "Data"
    Public Const TableField_FLGiornoChiusura As String = "FLGiornoChiusura"
    Public Const TableField_FLDCPresente As String = "FLDCPresente"
    Public Const TableField_FLDCInfoIVAPresenti As String = "FLDCInfoIVAPresenti "
    Public Const TableField_FLDCImportato As String = "FLDCImportato"
    Public Const TableField_CodStato As String = "CodStato"
    Public Const TableField_Anno As String = "Anno"
    Public Const TableField_Giorno As String = "Giorno"

    Public Function CheckImportedDC(ByVal IDPV As Integer, ByVal Data As DateTime) As Boolean
        ' The yyyyMMdd format drops the time of day, so any DateTime falling on the same day
        ' selects the same row.
        Dim SQLQuery As String = String.Format("SELECT {0} FROM {1} WHERE {2} = {3} AND {4} = '{5:yyyyMMdd}'",
                                               TableField_FLDCImportato, TableName,
                                               TableField_IDPV, IDPV,
                                               TableField_Data, Data)
        Dim sqlDB As New TPSqlServer.MSSqlServer()
        Dim RetObj As Object = sqlDB.ExecuteScalar(SQLQuery, _DBConn)
        ' Returns False when the query gives Nothing (no row for that store and day) or DBNull;
        ' only a stored true value gives True.
        Return ((RetObj IsNot Nothing) AndAlso (Not IsDBNull(RetObj)) AndAlso (RetObj = True))
    End Function

    Public Sub SetGiornoChisura(ByVal IDPV As Integer, ByVal Data As DateTime, ByVal FLGiornoChiusura As Boolean)
        ' The flag is written as 1 or 0; when no row exists for that store and day the UPDATE
        ' changes nothing and no row is created.
        Dim SQLQuery As String = String.Format("UPDATE {0} SET {1} = {2} WHERE {3} = {4} And {5} = '{6:yyyyMMdd}'",
                                               TableName, TableField_FLGiornoChiusura, If(FLGiornoChiusura, 1, 0),
                                               TableField_IDPV, IDPV,
                                               TableField_Data, Data)
        Dim sqlDB As New TPSqlServer.MSSqlServer()
        sqlDB.ExecuteNonQuery(SQLQuery, _DBConn, 30)
    End Sub

    Public Function ItemList(Optional ByVal Fields As String() = Nothing,
                             Optional ByVal Filter As String = Nothing,
                             Optional ByVal Sort As String = Nothing) As DataTable
        Dim SQLQuery As String = "SELECT {0} FROM {1}"
        ' With no fields given all columns are selected; otherwise the names are joined with
        ' commas, e.g. {"IDPV","Data"} gives SELECT IDPV,Data.
        If (Fields Is Nothing) OrElse (Fields.Length = 0) Then
            SQLQuery = String.Format(SQLQuery, "*", TableName)
        Else
            SQLQuery = String.Format(SQLQuery, String.Join(",", Fields), TableName)
        End If

        ' Filter and Sort are appended as given, as SQL text after WHERE and ORDER BY; Nothing or
        ' blank values add no clause.
        If (Not String.IsNullOrWhiteSpace(Filter)) Then SQLQuery &= " WHERE " & Filter
        If (Not String.IsNullOrWhiteSpace(Sort)) Then SQLQuery &= " ORDER BY " & Sort

        Dim sqlDB As New TPSqlServer.MSSqlServer()
        Return sqlDB.GetDataTable(SQLQuery, _DBConn, Nothing, 360)
    End Function

    Public Function Count(Optional ByVal Filter As String = Nothing) As Integer
        Dim SQLQuery As String = String.Format("SELECT COUNT(*) FROM {0}", TableName)
        If (Not String.IsNullOrWhiteSpace(Filter)) Then SQLQuery &= " WHERE " & Filter

        Return New TPSqlServer.MSSqlServer().ExecuteScalar(SQLQuery, _DBConn)
    End Function

    Public Function YearList(ByVal IDPV As Integer) As DataTable
        Dim SQLQuery As String = String.Format("SELECT DISTINCT DATEPART(yy, {0}) AS {1} FROM {2}",
                                               TableField_Data, TableField_Anno, TableName)
        ' An IDPV of -1 lists the years across all stores.
        If (IDPV <> -1) Then
            SQLQuery &= String.Format(" WHERE {0} = {1}", TableField_IDPV, IDPV)
        End If
        SQLQuery &= String.Format(" ORDER BY DATEPART(yy, {0}) DESC", TableField_Data)

        Dim sqlDB As New TPSqlServer.MSSqlServer()
        Dim DT As DataTable = sqlDB.GetDataTable(SQLQuery, _DBConn, TableField_Anno,
                                                 360)

        Dim Rows = DT.Rows
        Dim DR As DataRow

        ' Rows.Find needs a primary key, so the Anno name passed to GetDataTable must make that
        ' column the key. The current year is added when absent, so the list is never empty. The
        ' added row sits at the end, outside the descending order.
        If (Rows.Find(Now.Date.Year) Is Nothing) Then
            DR = DT.NewRow
            DR(TableField_Anno) = Now.Date.Year
            DT.Rows.Add(DR)
        End If

        Return DT
    End Function

    Public Function GetCalendarioPV(ByVal IDPV As Integer, ByVal Anno As Integer) As DataTable
        Dim StoredProc As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspGetCalendarioPuntoVendita")
        StoredProc.ParametersName = {"@IDPV", "@Anno"}
        StoredProc.ParametersValue = {IDPV, Anno}

        Dim sqlDB As New TPSqlServer.MSSqlServer()
        Return sqlDB.GetDataTable(StoredProc, _DBConn)
    End Function

    Public Sub New(ByVal DBParams As TPSqlServer.MSSqlServer.DBParameters)
        Dim sqlDB As New TPSqlServer.MSSqlServer()
        ' The connection stays open for the life of the object and is only closed by Dispose.
        _DBConn = sqlDB.OpenDBConn(DBParams, 400, 120)
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' A second Dispose call finds disposedValue set and does nothing.
        If Not Me.disposedValue Then
            If disposing Then
                If (_DBConn IsNot Nothing) Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura nell'istruzione Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
