Imports TPSQLServer
Imports TPCommon

''' <summary>
''' Data access for the RepartoStatPV table. Each instance opens its own SQL Server connection in
''' New, reuses it for every query and stored-procedure call, and closes it in Dispose. Reads are
''' built as SQL text. Inserts, updates and deletes go through stored procedures, and the new ID and
''' row timestamp are read back from them.
''' </summary>
Public Class RepartiStatPV
    Implements IDisposable

    ''' <summary>
    ''' Connection shared by every method of the instance. New sets it once and Dispose clears it to
    ''' Nothing, so no method may run after disposal.
    ''' </summary>
    Dim _DBConn As SqlClient.SqlConnection = Nothing

    ''' <summary>
    ''' Table and column names used to build the SQL text and to read fields in GetItem; the Caption
    ''' constants are display labels for the same columns.
    ''' </summary>
    Public Const TableName As String = "RepartoStatPV"
    Public Const TableField_ID As String = "IDRepStatPV"
    Public Const TableField_IDPV As String = "IDPV"
    Public Const TableField_IDRepStatSede As String = "IDRepStatSede"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_Descrizione As String = "Descrizione"

    ''' <summary>
    ''' In-memory copy of one row. Because it is a Structure, it is copied on assignment. That is
    ''' why AddItem and UpdItem take it ByRef: the ID and TimeStamp they write back must reach the
    ''' caller's variable.
    ''' </summary>
    Public Structure RepartoStatPV
        ''' <summary>
        ''' ID stays -1 until AddItem stores the key returned by the insert procedure, and
        ''' CheckUniqueItemCod reads -1 as a record not yet inserted.
        ''' </summary>
        Public ID As Long
        Public IDPV As Integer
        Public IDRepStatSede As Integer
        Public Codice As String
        Public Descrizione As String
        'Collegamenti
        Public TimeStamp As Object

        ''' <summary>
        ''' Puts the record in the not-saved state: -1 for every ID, empty strings and no timestamp.
        ''' GetItem returns exactly this when no row matches, so callers can test ID = -1 to detect
        ''' a missing row.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            IDPV = -1
            IDRepStatSede = -1
            Codice = String.Empty
            Descrizione = String.Empty
            TimeStamp = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' Results of CheckItem, one per rule. The rules are tested in the order code present, code
    ''' unique within the IDPV, description present, and OK is returned only when all pass.
    ''' </summary>
    Public Enum CheckItemResult
        OK
        CodiceObbligatorio
        CodiceNonUnivoco
        DescrizioneObbligatoria
    End Enum

#Region "Query"
    ''' <summary>
    ''' Returns True when no other row under the same IDPV has this Codice. Codice is trimmed and
    ''' each single quote is doubled so it fits inside the SQL string literal, e.g. D'Oro becomes
    ''' 'D''Oro'. Codice must not be Nothing here, since Trim is called on it.
    ''' </summary>
    Private Function CheckUniqueItemCod(Codice As String, ItemID As Long, IDPV As Integer) As Boolean

        Dim SQLQuery As String

        ' ItemID -1 means a record not yet inserted, so every row counts. Otherwise the record's
        ' own row is excluded, so saving an unchanged code is not reported as a duplicate.
        ' Example: item 7 with code A01 in IDPV 3 counts rows in IDPV 3 whose ID is not 7 and
        ' whose Codice is A01; a count of 0 gives True.
        If ItemID = -1 Then
            SQLQuery = String.Format("SELECT COUNT(*) FROM {0} WHERE IDPV = {1} AND Codice = '{2}'",
                       TableName, IDPV, Codice.Trim.Replace("'", "''"))
        Else
            SQLQuery = String.Format("SELECT COUNT(*) FROM {0} WHERE IDPV = {1} AND IDRepStatPV <> {2} AND Codice = '{3}'",
                       TableName, IDPV, ItemID, Codice.Trim.Replace("'", "''"))
        End If

        Dim objMSSQLServer As New MSSqlServer
        ' COUNT(*) always yields exactly one value, so the scalar is converted straight to Integer
        ' and compared with zero.
        Return (CInt(objMSSQLServer.ExecuteScalar(SQLQuery, _DBConn)) = 0)

    End Function

    ''' <summary>
    ''' Loads one row by primary key through the shared connection. When no row matches, the record
    ''' keeps its SetDefault values, so a missing ID returns a record whose ID is -1 rather than
    ''' raising an error.
    ''' </summary>
    Public Function GetItem(IDRepStatPV As Long) As RepartoStatPV

        Dim SQLQuery As String = String.Format("SELECT * FROM {0} WHERE IDRepStatPV = {1}", TableName, IDRepStatPV)
        Dim objMSSQLServer As New MSSqlServer
        Dim dtrReparto As SqlClient.SqlDataReader = objMSSQLServer.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)

        Dim recReparto As New RepartoStatPV
        recReparto.SetDefault()
        ' Read is called once, since at most one row can match the key.
        If dtrReparto.Read Then
            recReparto.ID = dtrReparto.Item(TableField_ID)
            recReparto.IDPV = dtrReparto.Item(TableField_IDPV)
            recReparto.IDRepStatSede = dtrReparto.Item(TableField_IDRepStatSede)
            ' ToString turns a DBNull column into an empty string, so Codice and Descrizione are
            ' never Nothing after a successful read.
            recReparto.Codice = dtrReparto.Item(TableField_Codice).ToString
            recReparto.Descrizione = dtrReparto.Item(TableField_Descrizione).ToString
            ' The timestamp is kept exactly as returned, so UpdItem and DelItem can send it back
            ' unchanged.
            recReparto.TimeStamp = dtrReparto.Item(TableField_TimeStampCol)
        End If
        ' The reader is closed before returning, because an open reader on a SqlConnection
        ' normally blocks further commands on that same connection.
        dtrReparto.Close()

        Return recReparto

    End Function

    ''' <summary>
    ''' Inserts Item through uspInsRepStatPV and writes the generated ID and timestamp back into the
    ''' caller's record. Item.ID is not sent, so it may be -1 on entry.
    ''' </summary>
    Public Sub AddItem(ByRef Item As RepartoStatPV)

        ' The log line is written before the procedure runs, so it appears even when the insert
        ' then fails.
        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Default, String.Format("Insert Reparto Statistico PV: '{0} - {1}'", Item.Codice, Item.Descrizione), Nothing, Nothing)

        ' The second and third arguments name the timestamp and ID parameters, whose results are
        ' read afterwards from TimeStampFieldValue and IDFieldValue.
        Dim SPProperty As New MSSqlServer.StoredProcedureProperty("uspInsRepStatPV", "@TimeStampCol", "@IDRepStatPV")
        SPProperty.ParametersName =
            New String() {"@IDPV", "@IDRepStatSede", "@Codice", "@Descrizione", "@TimeStampCol", "@IDRepStatPV"}
        ' Values line up by position with ParametersName. The last two, Nothing and -1L, fill the
        ' timestamp and ID slots, whose values come back after the call.
        SPProperty.ParametersValue = New Object() {Item.IDPV, Item.IDRepStatSede, Item.Codice, Item.Descrizione, Nothing, -1L}

        Dim objMSSQLServer As New MSSqlServer
        objMSSQLServer.ExecStoredProcedure(SPProperty, _DBConn, MSSqlServer.ReturnValueType.None, 360)

        ' Because Item is ByRef, the caller's record now carries its key and timestamp and is
        ' ready for UpdItem or DelItem.
        Item.ID = SPProperty.IDFieldValue
        Item.TimeStamp = SPProperty.TimeStampFieldValue

    End Sub

    Public Sub UpdItem(ByRef Item As RepartoStatPV)

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Default, String.Format("Update Reparto Statistico PV: '{0} - {1}'", Item.Codice, Item.Descrizione), Nothing, Nothing)

        Dim SPProperty As New MSSqlServer.StoredProcedureProperty("uspUpdRepStatPV", "@TimeStampCol", Nothing)
        SPProperty.ParametersName =
            New String() {"@IDRepStatPV", "@IDPV", "@IDRepStatSede", "@Codice", "@Descrizione", "@OriginalTimeStampCol", "@TimeStampCol"}
        ' Order must match ParametersName: the current timestamp goes to @OriginalTimeStampCol,
        ' and Nothing fills @TimeStampCol, whose value is read back.
        SPProperty.ParametersValue = New Object() {Item.ID, Item.IDPV, Item.IDRepStatSede, Item.Codice, Item.Descrizione, Item.TimeStamp, Nothing}

        Dim objMSSQLServer As New MSSqlServer
        objMSSQLServer.ExecStoredProcedure(SPProperty, _DBConn, MSSqlServer.ReturnValueType.None, 360)

        Item.TimeStamp = SPProperty.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Deletes the row by ID, sending the stored timestamp with it. Item is left unchanged; Codice
    ''' and Descrizione are used only for the log entry.
    ''' </summary>
    Public Sub DelItem(ByRef Item As RepartoStatPV)
        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Default, String.Format("Delete Reparto Statistico PV: '{0} - {1}'", Item.Codice, Item.Descrizione), Nothing, Nothing)

        Dim SPProperty As New MSSqlServer.StoredProcedureProperty("uspDelRepStatPV", Nothing, Nothing)
        SPProperty.ParametersName = New String() {"@IDRepStatPV", "@TimeStampCol"}
        SPProperty.ParametersValue = New Object() {Item.ID, Item.TimeStamp}


        Dim objMSSQLServer As New MSSqlServer
        objMSSQLServer.ExecStoredProcedure(SPProperty, _DBConn, MSSqlServer.ReturnValueType.None, 360)
    End Sub

    ''' <summary>
    ''' Returns the ID of the row with this code under IDPV, or -1 when there is none. With MakeItem
    ''' True, a missing code is inserted on the spot and its new ID is returned. Example: with IDPV
    ''' 2 and code 15 not found, the method adds a row with Codice 15, Descrizione "Reparto 15" and
    ''' IDRepStatSede -1, then returns its ID.
    ''' </summary>
    Public Function GetItemID(IDPV As Integer, Codice As String, Optional MakeItem As Boolean = False) As Long

        Dim res As Long = -1

        ' Only single quotes are doubled here; the code is matched without trimming, unlike in
        ' CheckUniqueItemCod.
        Dim SQLQuery As String = String.Format("SELECT {0} FROM {1} WHERE IDPV = {2} AND Codice = '{3}'",
                                               TableField_ID, TableName, IDPV, Replace(Codice, "'", "''"))
        Dim objMSSQLServer As New MSSqlServer
        Dim resExec As Object = objMSSQLServer.ExecuteScalar(SQLQuery, _DBConn)
        ' When the scalar comes back as Nothing, res stays -1, which the MakeItem test below reads
        ' as not found.
        If Not resExec Is Nothing Then
            res = CInt(resExec)
        End If

        If res = -1 AndAlso MakeItem Then
            Dim tmpInfo As New RepartoStatPV
            tmpInfo.SetDefault()

            tmpInfo.IDPV = IDPV
            ' If replaces a Nothing code with an empty string, so the new record still holds a
            ' string.
            tmpInfo.Codice = If(Codice, String.Empty)
            tmpInfo.Descrizione = "Reparto " & Codice

            ' AddItem fills tmpInfo.ID through its ByRef parameter, so the new key can be returned
            ' directly.
            AddItem(tmpInfo)
            res = tmpInfo.ID
        End If

        Return res

    End Function

    ''' <summary>
    ''' The rules are tested in a fixed order and the first failure is returned. The blank-code test
    ''' must stay first, because CheckUniqueItemCod calls Trim on Codice and would fail on Nothing.
    ''' </summary>
    Public Function CheckItem(ByRef Item As RepartoStatPV) As CheckItemResult
        If String.IsNullOrWhiteSpace(Item.Codice) Then
            Return CheckItemResult.CodiceObbligatorio
        ElseIf Not CheckUniqueItemCod(Item.Codice, Item.ID, Item.IDPV) Then
            Return CheckItemResult.CodiceNonUnivoco
        ElseIf String.IsNullOrWhiteSpace(Item.Descrizione) Then
            Return CheckItemResult.DescrizioneObbligatoria
        Else
            Return CheckItemResult.OK
        End If
    End Function

    ''' <summary>
    ''' Builds a SELECT on the table with an optional column list, WHERE clause and ORDER BY. Filter
    ''' and Sort are inserted as raw SQL text, so callers must pass valid SQL that uses the column
    ''' names. Example: Fields {"Codice","Descrizione"}, Filter "IDPV = 3" and Sort "Codice" give
    ''' SELECT Codice,Descrizione FROM RepartoStatPV WHERE IDPV = 3 ORDER BY Codice.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields As String() = Nothing, Optional ByVal Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable

        Dim SQLQuery As String = "SELECT {0} FROM {1}"
        ' Either Nothing or an empty array selects every column with *.
        If Fields Is Nothing OrElse Fields.Length = 0 Then
            SQLQuery = String.Format(SQLQuery, "*", TableName)
        Else
            SQLQuery = String.Format(SQLQuery, String.Join(",", Fields), TableName)
        End If

        ' Blank or whitespace Filter and Sort values add no clause at all.
        If Not String.IsNullOrWhiteSpace(Filter) Then
            SQLQuery &= " WHERE " & Filter
        End If

        If Not String.IsNullOrWhiteSpace(Sort) Then
            SQLQuery &= " ORDER BY " & Sort
        End If

        Dim objMSSQLServer As New MSSqlServer
        Return objMSSQLServer.GetDataTable(SQLQuery, _DBConn, TableField_ID, 360)

    End Function
#End Region

#Region "Construction - Destruction"
    ''' <summary>
    ''' Opens the connection used for the instance's whole life. Callers should wrap the object in
    ''' Using or call Dispose so the connection is closed.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)
        Dim objMSSQLServer As New MSSqlServer
        _DBConn = objMSSQLServer.OpenDBConn(DBParams, 400, 120)
    End Sub

    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag makes a second Dispose do nothing. The connection is closed and released only
        ' on an explicit Dispose, where disposing is True.
        If Not Me.disposedValue Then
            If disposing Then
                If (_DBConn IsNot Nothing) Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    ' Clearing the field also keeps the IsNot Nothing test above false on any
                    ' later pass.
                    _DBConn = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        ' Finalization is skipped because the connection has already been released here.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class

''' <summary>
''' Same pattern for the Provenienza table, with no IDPV scope. Codes must be unique across the
''' whole table, and a blank code is allowed.
''' </summary>
Public Class Provenienze

    Implements IDisposable

    Dim _DBConn As SqlClient.SqlConnection = Nothing

    Public Const TableName As String = "Provenienza"
    Public Const TableField_ID As String = "IDProvenienza"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_Descrizione As String = "Descrizione"

    ''' <summary>
    ''' ID is -1 for a record not yet inserted. TimeStamp carries the row timestamp from GetItem or
    ''' AddItem to UpdItem and DelItem.
    ''' </summary>
    Public Structure Provenienza
        Public ID As Integer
        Public Codice As String
        Public Descrizione As String
        'Collegamenti
        Public TimeStamp As Object

        Public Sub SetDefault()
            ID = -1
            Codice = String.Empty
            Descrizione = String.Empty
            TimeStamp = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' There is no code-required result here: CheckUniqueItemCod accepts a blank code, so an item
    ''' without a code passes CheckItem when Descrizione is filled.
    ''' </summary>
    Public Enum CheckItemResult
        OK
        CodiceNonUnivoco
        DescrizioneObbligatoria
    End Enum

#Region "Query"
    ''' <summary>
    ''' A blank or Nothing code returns True before any query, so rows without a code never conflict
    ''' with each other. Otherwise, unlike RepartiStatPV, the count runs over the whole table, and
    ''' the item's own row is excluded when ItemID is not -1.
    ''' </summary>
    Private Function CheckUniqueItemCod(Codice As String, ItemID As Integer) As Boolean
        If String.IsNullOrWhiteSpace(Codice) Then Return True

        Dim SQLQuery As String

        If ItemID = -1 Then
            SQLQuery = String.Format("SELECT COUNT(*) FROM {0} WHERE Codice = '{1}'",
                       TableName, Codice.Trim.Replace("'", "''"))
        Else
            SQLQuery = String.Format("SELECT COUNT(*) FROM {0} WHERE IDProvenienza <> {1} AND Codice = '{2}'",
                       TableName, ItemID, Codice.Trim.Replace("'", "''"))
        End If

        Dim objMSSQLServer As New MSSqlServer
        Return (CInt(objMSSQLServer.ExecuteScalar(SQLQuery, _DBConn)) = 0)

    End Function

    ''' <summary>
    ''' A blank code returns -1 at once, even with MakeItem True, so this method never creates a row
    ''' without a code. The lookup and the insert use the trimmed code, while Descrizione is built
    ''' from the untrimmed text: " AB " is searched and stored as AB, with Descrizione "Provenienza
    ''' AB ".
    ''' </summary>
    Public Function GetItemID(Codice As String, Optional MakeItem As Boolean = False) As Integer

        If String.IsNullOrWhiteSpace(Codice) Then Return -1
        Dim SQLQuery As String = String.Format("SELECT IDProvenienza FROM {0} WHERE Codice = '{1}'",
                                               TableName, Codice.Trim.Replace("'", "''"))
        Dim objMSSQLServer As New MSSqlServer
        Dim resExec As Object = objMSSQLServer.ExecuteScalar(SQLQuery, _DBConn)
        Dim res As Integer = -1
        If Not resExec Is Nothing Then
            res = CInt(resExec)
        End If

        If res = -1 AndAlso MakeItem Then
            Dim tmpInfo As New Provenienza
            tmpInfo.SetDefault()

            tmpInfo.Codice = Codice.Trim
            tmpInfo.Descrizione = "Provenienza " & Codice

            AddItem(tmpInfo)
            res = tmpInfo.ID
        End If

        Return res

    End Function

    ''' <summary>
    ''' Works like RepartiStatPV.GetItem: a missing ID yields a record with ID -1, empty strings and
    ''' no timestamp.
    ''' </summary>
    Public Function GetItem(ByVal IDProvenienza As Integer) As Provenienza

        Dim SQLQuery As String = String.Format("SELECT * FROM {0} WHERE IDProvenienza = {1}", TableName, IDProvenienza)
        Dim objMSSQLServer As New MSSqlServer
        Dim dtrProvenienza As SqlClient.SqlDataReader = objMSSQLServer.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)

        Dim recProvenienza As New Provenienza
        recProvenienza.SetDefault()
        If dtrProvenienza.Read Then
            recProvenienza.ID = dtrProvenienza.Item(TableField_ID)
            recProvenienza.Codice = dtrProvenienza.Item(TableField_Codice).ToString
            recProvenienza.Descrizione = dtrProvenienza.Item(TableField_Descrizione).ToString
            recProvenienza.TimeStamp = dtrProvenienza.Item(TableField_TimeStampCol)
        End If
        ' Closing the reader frees the shared connection for the next command.
        dtrProvenienza.Close()

        Return recProvenienza

    End Function

    ''' <summary>
    ''' Inserts through uspInsProvenienza and copies the generated ID and timestamp into the
    ''' caller's record. Unlike RepartiStatPV, no log entry is written.
    ''' </summary>
    Public Sub AddItem(ByRef Item As Provenienza)

        Dim SPProperty As New MSSqlServer.StoredProcedureProperty("uspInsProvenienza", "@TimeStampCol", "@IDProvenienza")
        SPProperty.ParametersName =
            New String() {"@Codice", "@Descrizione", "@TimeStampCol", "@IDProvenienza"}
        SPProperty.ParametersValue = New Object() {Item.Codice, Item.Descrizione, Nothing, -1}

        Dim objMSSQLServer As New MSSqlServer
        objMSSQLServer.ExecStoredProcedure(SPProperty, _DBConn, MSSqlServer.ReturnValueType.None, 360)

        Item.ID = SPProperty.IDFieldValue
        Item.TimeStamp = SPProperty.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Updates by ID using the timestamp held in Item, then stores the timestamp read back from the
    ''' call, so Item stays ready for another update or a delete.
    ''' </summary>
    Public Sub UpdItem(ByRef Item As Provenienza)
        Dim SPProperty As New MSSqlServer.StoredProcedureProperty("uspUpdProvenienza", "@TimeStampCol", Nothing)
        SPProperty.ParametersName =
            New String() {"@IDProvenienza", "@Codice", "@Descrizione", "@OriginalTimeStampCol", "@TimeStampCol"}
        SPProperty.ParametersValue = New Object() {Item.ID, Item.Codice, Item.Descrizione, Item.TimeStamp, Item.TimeStamp}

        Dim objMSSQLServer As New MSSqlServer
        objMSSQLServer.ExecStoredProcedure(SPProperty, _DBConn, MSSqlServer.ReturnValueType.None, 360)

        Item.TimeStamp = SPProperty.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Deletes by ID together with the stored timestamp; Item is not changed and nothing is logged.
    ''' </summary>
    Public Sub DelItem(ByRef Item As Provenienza)
        Dim SPProperty As New MSSqlServer.StoredProcedureProperty("uspDelProvenienza", Nothing, Nothing)
        SPProperty.ParametersName = New String() {"@IDProvenienza", "@TimeStampCol"}
        SPProperty.ParametersValue = New Object() {Item.ID, Item.TimeStamp}


        Dim objMSSQLServer As New MSSqlServer
        objMSSQLServer.ExecStoredProcedure(SPProperty, _DBConn, MSSqlServer.ReturnValueType.None, 360)
    End Sub

    ''' <summary>
    ''' Same query builder as RepartiStatPV.ItemList, against the Provenienza table; a blank Filter
    ''' or Sort adds no clause.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields As String() = Nothing, Optional ByVal Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable
        Dim SQLQuery As String = "SELECT {0} FROM {1}"
        If Fields Is Nothing OrElse Fields.Length = 0 Then
            SQLQuery = String.Format(SQLQuery, "*", TableName)
        Else
            SQLQuery = String.Format(SQLQuery, String.Join(",", Fields), TableName)
        End If

        If Not String.IsNullOrWhiteSpace(Filter) Then
            SQLQuery &= " WHERE " & Filter
        End If

        If Not String.IsNullOrWhiteSpace(Sort) Then
            SQLQuery &= " ORDER BY " & Sort
        End If

        Dim objMSSQLServer As New MSSqlServer
        Return objMSSQLServer.GetDataTable(SQLQuery, _DBConn, TableField_ID, 360)
    End Function

    ''' <summary>
    ''' Only two rules apply: the code must be unique (blank codes always pass), and then
    ''' Descrizione must be present.
    ''' </summary>
    Public Function CheckItem(ByRef Item As Provenienza) As CheckItemResult
        If Not CheckUniqueItemCod(Item.Codice, Item.ID) Then
            Return CheckItemResult.CodiceNonUnivoco
        ElseIf String.IsNullOrWhiteSpace(Item.Descrizione) Then
            Return CheckItemResult.DescrizioneObbligatoria
        Else
            Return CheckItemResult.OK
        End If
    End Function
#End Region

#Region "Construction - Destruction"
    Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)
        Dim objMSSQLServer As New MSSqlServer
        _DBConn = objMSSQLServer.OpenDBConn(DBParams, 400, 120)
    End Sub

    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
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

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class

''' <summary>
''' Data access for components. Reads come from viewComponenteDistintaBase, which supplies the usage
''' flag and the type descriptions, while writes go through stored procedures. As in the other
''' classes, one connection opened in New serves every call until Dispose.
''' </summary>
Public Class ComponentiDistintaBase
    Implements IDisposable

    Dim _DBConn As SqlClient.SqlConnection = Nothing

    Public Const TableName As String = "ComponenteDistintaBase"
    ''' <summary>
    ''' GetItem and ItemList read from this view. GetItem takes FLUtilizzato, DescrTipo and
    ''' DescrTipoUtilizzo from it, and AddItem and UpdItem never send these.
    ''' </summary>
    Public Const ViewName As String = "viewComponenteDistintaBase"
    Public Const TableField_ID As String = "IDCompDistintaBase"
    Public Const TableField_CodTipo As String = "CodTipo"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_CodTipoUtilizzo As String = "CodTipoUtilizzo"
    Public Const TableField_PercScarto As String = "PercScarto"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    Public Const TableField_FLUtilizzato As String = "FLUtilizzato"
    Public Const TableField_DescrTipo As String = "DescrTipo"
    Public Const TableField_DescrTipoUtilizzo As String = "DescrTipoUtilizzo"
    Public Const TableField_UltimoCosto As String = "UltimoCosto"

    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_Descrizione As String = "Descrizione"
    Public Const CaptionField_DescrTipo As String = "Tipo"
    ''' <summary>
    ''' vbCrLf splits a caption over two lines, e.g. Tipo above Utilizzo.
    ''' </summary>
    Public Const CaptionField_DescrTipoUtilizzo As String = "Tipo" & vbCrLf & "Utilizzo"
    Public Const CaptionField_UltimoCosto As String = "Ultimo" & vbCrLf & "Costo"
    Public Const CaptionField_PercScarto As String = "% Scarto"


    ''' <summary>
    ''' AddItem and UpdItem send this enum as its number in text form via ToString("D"), so
    ''' MateriaPrima goes as "1" and CostoProduzione as "2".
    ''' </summary>
    Public Enum Tipo As Short
        MateriaPrima = 1
        CostoProduzione = 2
    End Enum

    Public Enum TipoUtilizzo
        Corpo = 1
        Misura_Peso = 2
        Misura_Lunghezza = 3
        Misura_Volume = 4
    End Enum

    ''' <summary>
    ''' Utilizzato, DescrTipo and DescrTipoUtilizzo are filled only by GetItem from the view.
    ''' AddItem and UpdItem do not send them, so editing them in the record does not change the
    ''' database.
    ''' </summary>
    Public Structure ComponenteDistintaBase
        Public ID As Integer
        Public CodTipo As Tipo
        Public Codice As String
        Public Descrizione As String
        Public CodTipoUtilizzo As TipoUtilizzo
        Public PercScarto As Decimal
        'Collegamenti
        Public Utilizzato As Boolean
        Public TimeStamp As Object
        'LOOKUP
        Public DescrTipo As String
        Public DescrTipoUtilizzo As String

        ''' <summary>
        ''' A new component defaults to MateriaPrima and Corpo, with PercScarto 0, not used, and no
        ''' lookup descriptions.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            CodTipo = Tipo.MateriaPrima
            Codice = String.Empty
            CodTipoUtilizzo = TipoUtilizzo.Corpo
            Descrizione = String.Empty
            PercScarto = 0
            Utilizzato = False
            TimeStamp = Nothing
            DescrTipo = String.Empty
            DescrTipoUtilizzo = String.Empty
        End Sub
    End Structure

    ''' <summary>
    ''' CheckItem checks only the description; the code is not checked for presence or uniqueness.
    ''' </summary>
    Public Enum CheckItemResult
        OK
        DescrizioneObbligatoria
    End Enum

#Region "Query"

    ''' <summary>
    ''' Reads just the trimmed code of one component. Convert.ToString turns Nothing or DBNull into
    ''' an empty string, so a missing ID yields an empty string rather than an error.
    ''' </summary>
    Public Function GetItemCode(IDCompDistintaBase As Integer) As String

        Dim SQLQuery As String = String.Format("SELECT TOP 1 Codice FROM ComponenteDistintaBase WHERE IDCompDistintaBase = {0}", IDCompDistintaBase)
        Dim objMSSQLServer As New MSSqlServer
        Return Convert.ToString(objMSSQLServer.ExecuteScalar(SQLQuery, _DBConn)).Trim

    End Function

    ''' <summary>
    ''' Reads from the view rather than the table, so lookup fields come back too. A missing ID
    ''' returns the SetDefault record with ID -1.
    ''' </summary>
    Public Function GetItem(ByVal IDCompDistintaBase As Integer) As ComponenteDistintaBase

        Dim SQLQuery As String = String.Format("SELECT * FROM {0} WHERE IDCompDistintaBase = {1}", ViewName, IDCompDistintaBase)
        Dim objMSSQLServer As New MSSqlServer
        Dim dtrCompent As SqlClient.SqlDataReader = objMSSQLServer.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)

        Dim recCompent As New ComponenteDistintaBase
        recCompent.SetDefault()
        If dtrCompent.Read Then
            recCompent.ID = dtrCompent.Item(TableField_ID)
            recCompent.CodTipo = dtrCompent.Item(TableField_CodTipo)
            recCompent.Codice = dtrCompent.Item(TableField_Codice).ToString
            recCompent.Descrizione = dtrCompent.Item(TableField_Descrizione).ToString
            recCompent.CodTipoUtilizzo = dtrCompent.Item(TableField_CodTipoUtilizzo)
            recCompent.PercScarto = dtrCompent.Item(TableField_PercScarto)
            recCompent.Utilizzato = dtrCompent.Item(TableField_FLUtilizzato)
            recCompent.TimeStamp = dtrCompent.Item(TableField_TimeStampCol)
            'LOOKUP
            recCompent.DescrTipo = dtrCompent.Item(TableField_DescrTipo).ToString
            recCompent.DescrTipoUtilizzo = dtrCompent.Item(TableField_DescrTipoUtilizzo).ToString
        End If
        dtrCompent.Close()

        Return recCompent

    End Function

    ''' <summary>
    ''' Inserts through uspInsCompDistintaBase, sending enum fields as their number text, e.g.
    ''' Misura_Volume as "4". The generated ID and timestamp are copied back into the caller's
    ''' record.
    ''' </summary>
    Public Sub AddItem(ByRef Item As ComponenteDistintaBase)

        Dim SPProperty As New MSSqlServer.StoredProcedureProperty("uspInsCompDistintaBase", "@TimeStampCol", "@IDCompDistintaBase")
        SPProperty.ParametersName =
            New String() {"@CodTipo", "@Codice", "@Descrizione", "@CodTipoUtilizzo", "@PercScarto", "@TimeStampCol", "@IDCompDistintaBase"}
        SPProperty.ParametersValue = New Object() {Item.CodTipo.ToString("D"), Item.Codice, Item.Descrizione, Item.CodTipoUtilizzo.ToString("D"), Item.PercScarto, Nothing, -1}

        Dim objMSSQLServer As New MSSqlServer
        objMSSQLServer.ExecStoredProcedure(SPProperty, _DBConn, MSSqlServer.ReturnValueType.None, 360)

        Item.ID = SPProperty.IDFieldValue
        Item.TimeStamp = SPProperty.TimeStampFieldValue

    End Sub

    Public Sub UpdItem(ByRef Item As ComponenteDistintaBase)

        Dim SPProperty As New MSSqlServer.StoredProcedureProperty("uspUpdCompDistintaBase", "@TimeStampCol", Nothing)
        SPProperty.ParametersName =
            New String() {"@IDCompDistintaBase", "@CodTipo", "@Codice", "@Descrizione", "@CodTipoUtilizzo", "@PercScarto", "@OriginalTimeStampCol", "@TimeStampCol"}
        SPProperty.ParametersValue = New Object() {Item.ID, Item.CodTipo.ToString("D"), Item.Codice, Item.Descrizione, Item.CodTipoUtilizzo.ToString("D"), Item.PercScarto, Item.TimeStamp, Nothing}

        Dim objMSSQLServer As New MSSqlServer
        objMSSQLServer.ExecStoredProcedure(SPProperty, _DBConn, MSSqlServer.ReturnValueType.None, 360)

        Item.TimeStamp = SPProperty.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Deletes by ID with the record's timestamp; Item is left as it was and nothing is logged.
    ''' </summary>
    Public Sub DelItem(ByRef Item As ComponenteDistintaBase)
        Dim SPProperty As New MSSqlServer.StoredProcedureProperty("uspDelCompDistintaBase", Nothing, Nothing)
        SPProperty.ParametersName = New String() {"@IDCompDistintaBase", "@TimeStampCol"}
        SPProperty.ParametersValue = New Object() {Item.ID, Item.TimeStamp}

        Dim objMSSQLServer As New MSSqlServer
        objMSSQLServer.ExecStoredProcedure(SPProperty, _DBConn, MSSqlServer.ReturnValueType.None, 360)

    End Sub

    ''' <summary>
    ''' Same builder as the other ItemList methods, but over the view, so Fields, Filter and Sort
    ''' may refer to the view's columns such as DescrTipo.
    ''' </summary>
    Public Function ItemList(Optional Fields As String() = Nothing,
                             Optional Filter As String = Nothing,
                             Optional Sort As String = Nothing) As DataTable

        Dim SQLQuery As String = "SELECT {0} FROM {1}"

        If Fields Is Nothing OrElse Fields.Length = 0 Then
            SQLQuery = String.Format(SQLQuery, "*", ViewName)
        Else
            SQLQuery = String.Format(SQLQuery, String.Join(",", Fields), ViewName)
        End If

        If Not String.IsNullOrWhiteSpace(Filter) Then
            SQLQuery &= " WHERE " & Filter
        End If

        If Not String.IsNullOrWhiteSpace(Sort) Then
            SQLQuery &= " ORDER BY " & Sort
        End If

        Dim objMSSQLServer As New MSSqlServer
        Return objMSSQLServer.GetDataTable(SQLQuery, _DBConn, TableField_ID, 360)

    End Function


    Public Function CheckItem(ByRef Item As ComponenteDistintaBase) As CheckItemResult

        If String.IsNullOrWhiteSpace(Item.Descrizione) Then
            Return CheckItemResult.DescrizioneObbligatoria
        Else
            Return CheckItemResult.OK
        End If
    End Function

#End Region

#Region "Construction - Destruction"
    ''' <summary>
    ''' The connection opened here is used by every query and procedure call until Dispose.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)
        Dim objMSSQLServer As New MSSqlServer
        _DBConn = objMSSQLServer.OpenDBConn(DBParams, 400, 120)
    End Sub

    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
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

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class

''' <summary>
''' Two stored-procedure calls that share one connection. ItemList loads into a DataTable what
''' uspGetAssortimentoCompMagProd returns for one IDMagProd. SaveDiffInv sends a non-zero quantity
''' difference for one component, IDMagProd, unit and date to uspSaveCompMagProdDiffInv.
''' </summary>
Public Class AssortimentoComponentiMagazzinoProduzione
    Implements IDisposable

    Dim _DBConn As SqlClient.SqlConnection = Nothing

    ''' <summary>
    ''' Column names and captions offered to callers; no method of this class reads them.
    ''' </summary>
    Public Const TableField_IDCompDistintaBase As String = "IDCompDistintaBase"
    Public Const TableField_IDMagProd As String = "IDMagProd"
    Public Const TableField_IDUnitaMisura As String = "IDUnitaMisura"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_SiglaUM As String = "SiglaUM"
    Public Const TableField_QtaGiacenza As String = "QtaGiacenza"
    Public Const TableField_ValGiacenza As String = "ValGiacenza"
    Public Const TableField_NewQtaGiacenza As String = "NewQtaGiacenza"
    Public Const TableField_DiffQtaGiacenza As String = "DiffQtaGiacenza"

    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_Descrizione As String = "Descrizione"
    Public Const CaptionField_SiglaUM As String = "U.M."
    Public Const CaptionField_QtaGiacenza As String = "Q.tà" & vbCrLf & "Giacenza"
    Public Const CaptionField_ValGiacenza As String = "Val." & vbCrLf & "Giacenza"
    Public Const CaptionField_NewQtaGiacenza As String = "Nuova Q.tà" & vbCrLf & "Giacenza"
    Public Const CaptionField_DiffQtaGiacenza As String = "Diff." & vbCrLf & "Rettifica"


#Region "Query"

    ''' <summary>
    ''' DataTable.Load copies every row of the first result into the table, so the caller gets data
    ''' that no longer depends on the reader.
    ''' </summary>
    Public Function ItemList(IDMagProd As Integer) As DataTable
        Dim SPProperty As New MSSqlServer.StoredProcedureProperty("uspGetAssortimentoCompMagProd", Nothing, Nothing)
        SPProperty.ParametersName =
            New String() {"@IDMagProd"}
        SPProperty.ParametersValue = New Object() {IDMagProd}

        Dim objMSSQLServer As New MSSqlServer
        Dim dtrType As SqlClient.SqlDataReader =
            objMSSQLServer.ExecStoredProcedure(SPProperty, _DBConn, MSSqlServer.ReturnValueType.DataReader, 360)

        Dim res As New DataTable
        res.Load(dtrType)
        Return res
    End Function

    Public Sub SaveDiffInv(IDCompDistintaBase As Integer, IDMagProd As Integer, IDUnitaMisura As Integer, Data As Date, QtaDiffInv As Decimal)
        ' A zero difference returns before any database call, so nothing is sent. Any other value,
        ' e.g. -2.5, is passed on unchanged with its sign.
        If QtaDiffInv = 0 Then Exit Sub

        Dim SPProperty As New MSSqlServer.StoredProcedureProperty("uspSaveCompMagProdDiffInv", Nothing, Nothing)
        SPProperty.ParametersName =
            New String() {"@IDCompDistintaBase", "@IDMagProd", "@IDUnitaMisura", "@Data", "@QtaDiffInv"}
        ' Values match ParametersName by position: component, IDMagProd, unit, date, then the
        ' difference.
        SPProperty.ParametersValue = New Object() {IDCompDistintaBase, IDMagProd, IDUnitaMisura, Data, QtaDiffInv}

        Dim objMSSQLServer As New MSSqlServer
        objMSSQLServer.ExecStoredProcedure(SPProperty, _DBConn, MSSqlServer.ReturnValueType.None, 360)
    End Sub

#End Region

#Region "Construction - Destruction"
    ''' <summary>
    ''' Opens the connection kept for the instance until Dispose closes it.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)
        Dim objMSSQLServer As New MSSqlServer
        _DBConn = objMSSQLServer.OpenDBConn(DBParams, 400, 120)
    End Sub

    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' A repeated Dispose is ignored, and the connection is released only when disposing is
        ' True.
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

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
