Imports System.Data
Imports System.Data.SqlClient
Imports TPCommon
Imports TPSqlServer

''' <summary>
''' Wraps the RepartiCassa table behind one SQL Server connection opened in the constructor. Reads
''' use inline SQL, while insert, update and delete go through stored procedures that hand the row
''' ID and timestamp back into the caller's item.
''' </summary>
Public Class RepartiCassa
    Implements IDisposable

    ''' <summary>
    ''' The constructor opens this connection and every method of the instance uses it. It stays
    ''' open until Dispose, so one instance holds one connection for its whole life.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing

    ''' <summary>
    ''' GetItem, the lookups and the uniqueness check query the table, while ItemList queries
    ''' ViewName.
    ''' </summary>
    Public Const TableName As String = "RepartiCassa"
    Public Const ViewName As String = "viewRepartiCassa"
    Public Const TableField_ID As String = "IDRepartoCassa"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_AliquotaIVA As String = "AliquotaIVA"
    Public Const TableField_PercMargine As String = "PercMargine"
    Public Const TableField_FLDefault As String = "FLDefault"
    Public Const TableField_FLTabacchi As String = "FLTabacchi"
    Public Const TableField_IDBancoBilancia As String = "IDBancoBilancia"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    Public Const TableField_DescrBancoBilancia As String = "DescrBancoBilancia"

    ''' <summary>
    ''' Display headings that pair with the TableField_ constants of the same suffix.
    ''' </summary>
    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_Descrizione As String = "Descrizione"
    Public Const CaptionField_AliquotaIVA As String = "Aliquota I.V.A."
    Public Const CaptionField_PercMargine As String = "% Margine"
    Public Const CaptionField_DescrBancoBilancia As String = "Banco Bilancia"

#Region " Private Functions "
    ''' <summary>
    ''' Returns True when no other row has the same trimmed code. ItemID -1 means the item is not
    ''' saved yet, so every row counts. Any other ID excludes that row, so an item being updated
    ''' does not clash with itself. Single quotes are doubled, so a code A'1 becomes 'A''1' inside
    ''' the literal.
    ''' </summary>
    Private Function CheckUniqueItemCod(ByVal Codice As String, ByVal ItemID As Integer) As Boolean
        Dim SQLString As String

        If ItemID = -1 Then
            SQLString = String.Format("SELECT COUNT(*) FROM {0} WHERE Codice = '{1}'", TableName, Codice.Trim.Replace("'", "''"))
        Else
            SQLString = String.Format("SELECT COUNT(*) FROM {0} WHERE IDRepartoCassa <> {1} AND Codice = '{2}'", TableName, ItemID, Codice.Trim.Replace("'", "''"))
        End If

        Dim db As MSSqlServer = New MSSqlServer
        Dim result As Object
        result = db.ExecuteScalar(SQLString, _DBConn)
        ' COUNT(*) yields a number even when nothing matches, and 0 means the code is free.
        Return (CInt(result) = 0)
    End Function

#End Region

#Region " Structures "

    ''' <summary>
    ''' In-memory copy of one row. ID -1 marks an item not yet inserted. TimeStamp holds the row
    ''' version returned by the database, which UpdItem and DelItem send back.
    ''' </summary>
    Public Structure RepartoCassa

        Public ID As Integer
        Public Codice As String
        Public Descrizione As String
        Public AliquotaIVA As Decimal
        Public PercMargine As Decimal
        Public IsTabacchi As Boolean

        Public IDBancoBilancia As Integer

        Public TimeStamp As Object

        ''' <summary>
        ''' Call this after New, because a new structure leaves the strings as Nothing and the IDs
        ''' as 0. This sets the -1 ID that CheckUniqueItemCod treats as a new item.
        ''' </summary>
        Public Sub SetDefault()
            Me.ID = -1
            Me.Codice = String.Empty
            Me.Descrizione = String.Empty
            Me.AliquotaIVA = 0
            Me.PercMargine = 0
            Me.IsTabacchi = False
            Me.IDBancoBilancia = -1
            Me.TimeStamp = Nothing
        End Sub

    End Structure

    ''' <summary>
    ''' Returned by CheckItem. Only the first rule that fails is reported.
    ''' </summary>
    Public Enum CheckItemResult As Integer
        OK = 0
        CodiceObbligatorio = 1
        CodiceNonUnivoco = 2
        DescrizioneObbligatoria = 3
    End Enum

#End Region

#Region " Public Functions "

#Region "CODICI CASSA"
    ''' <summary>
    ''' Reads the CodiceCassa column for one ID. When the query yields Nothing, the result stays an
    ''' empty string; otherwise the value is trimmed.
    ''' </summary>
    Public Function GetItemCodiceCassa(ByVal IDRepartoCassa As Integer) As String
        Dim SQLSelect As String
        Dim CodiceCassa As String = String.Empty

        SQLSelect = String.Format("SELECT TOP 1 CodiceCassa FROM RepartiCassa WHERE IDRepartoCassa = {0}", IDRepartoCassa)
        Dim db As MSSqlServer = New MSSqlServer
        Dim o As Object
        o = db.ExecuteScalar(SQLSelect, _DBConn)

        If Not o Is Nothing Then CodiceCassa = o.ToString.Trim

        Return CodiceCassa
    End Function

#End Region

    ''' <summary>
    ''' Follows the same pattern as GetItemCodiceCassa, but falls back to -1 when the lookup yields
    ''' Nothing.
    ''' </summary>
    Public Function GetItemIDBancoBilancia(ByVal IDRepartoCassa As Integer) As Integer
        Dim SQLSelect As String
        Dim IDBancoBilancia As Integer = -1

        SQLSelect = String.Format("SELECT TOP 1 IDBancoBilancia FROM RepartiCassa WHERE IDRepartoCassa = {0}", IDRepartoCassa)
        Dim db As MSSqlServer = New MSSqlServer
        Dim o As Object
        o = db.ExecuteScalar(SQLSelect, _DBConn)

        ' The Object value is converted implicitly to Integer on assignment.
        If Not o Is Nothing Then IDBancoBilancia = o


        Return IDBancoBilancia
    End Function

    ''' <summary>
    ''' Loads one row by ID into a RepartoCassa. When no row matches, the returned item keeps its
    ''' SetDefault values, so callers can test for ID = -1.
    ''' </summary>
    Public Function GetItem(ByVal IDRepartoCassa As Integer) As RepartoCassa
        Dim SQLSelect As String
        Dim SQLReader As SqlDataReader
        Dim Item As RepartoCassa

        SQLSelect = String.Format("SELECT * FROM {0} WHERE IDRepartoCassa = {1}", TableName, IDRepartoCassa)
        Dim db As MSSqlServer = New MSSqlServer
        SQLReader = db.ExecuteReader(SQLSelect, _DBConn, CommandBehavior.SingleResult, 360)

        Item = New RepartoCassa
        Item.SetDefault()

        Try
            ' Only the first row returned is read.
            If SQLReader.Read Then
                Item.ID = SQLReader(TableField_ID)
                Item.Codice = SQLReader(TableField_Codice).ToString
                Item.Descrizione = SQLReader(TableField_Descrizione).ToString
                Item.AliquotaIVA = SQLReader(TableField_AliquotaIVA)
                Item.PercMargine = SQLReader(TableField_PercMargine)
                ' The flag is converted implicitly to Boolean, which matches the 1 or 0 that
                ' AddItem and UpdItem write.
                Item.IsTabacchi = SQLReader(TableField_FLTabacchi)
                Item.IDBancoBilancia = SQLReader(TableField_IDBancoBilancia)
                Item.TimeStamp = SQLReader(TableField_TimeStampCol)
            End If


        Finally
            ' Finally closes the reader even if a column conversion throws, which frees the shared
            ' connection for the next command.
            SQLReader.Close()
        End Try

        Return Item
    End Function

    ''' <summary>
    ''' Inserts through uspInsRepartoCassa and writes the new ID and timestamp back into the
    ''' caller's Item, which is why Item is ByRef. Code and description are logged first.
    ''' </summary>
    Public Sub AddItem(ByRef Item As RepartoCassa)
        Dim sp As MSSqlServer.StoredProcedureProperty

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Application, String.Format("Insert Reparto Cassa: '{0} - {1}'", Item.Codice, Item.Descrizione))

        ' The second and third arguments name the timestamp and ID parameters. After execution
        ' their values are read back through TimeStampFieldValue and IDFieldValue.
        sp = New MSSqlServer.StoredProcedureProperty("uspInsRepartoCassa", "@TimeStampCol", "@IDRepartoCassa")

        ' Names and values are matched by position, so both arrays must keep the same order and
        ' length.
        sp.ParametersName = {"@Codice",
                             "@Descrizione",
                             "@AliquotaIVA",
                             "@PercMargine",
                             "@FLTabacchi",
                             "@IDBancoBilancia",
                             "@TimeStampCol",
                             "@IDRepartoCassa"}
        ' Nothing and -1 fill the timestamp and ID slots whose values come back from the
        ' procedure. IIf turns IsTabacchi into 1 or 0.
        sp.ParametersValue = {Item.Codice,
                              Item.Descrizione,
                              Item.AliquotaIVA,
                              Item.PercMargine,
                              IIf(Item.IsTabacchi, 1, 0),
                              Item.IDBancoBilancia,
                              Nothing,
                              -1}

        Dim db As MSSqlServer = New MSSqlServer
        db.ExecStoredProcedure(sp, _DBConn, , 360)

        ' From here on Item holds the database ID, so a later UpdItem or DelItem on it targets the
        ' new row.
        Item.ID = sp.IDFieldValue
        Item.TimeStamp = sp.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As RepartoCassa)
        Dim sp As MSSqlServer.StoredProcedureProperty

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Application, String.Format("Update Reparto Cassa: '{0} - {1}'", Item.Codice, Item.Descrizione))

        ' No ID parameter is read back, because an update keeps the same ID.
        sp = New MSSqlServer.StoredProcedureProperty("uspUpdRepartoCassa", "@TimeStampCol", Nothing)

        sp.ParametersName = {"@IDRepartoCassa",
                             "@Codice",
                             "@Descrizione",
                             "@AliquotaIVA",
                             "@PercMargine",
                             "@FLTabacchi",
                             "@IDBancoBilancia",
                             "@OriginalTimeStampCol",
                             "@TimeStampCol"}
        sp.ParametersValue = {Item.ID,
                              Item.Codice,
                              Item.Descrizione,
                              Item.AliquotaIVA,
                              Item.PercMargine,
                              IIf(Item.IsTabacchi, 1, 0),
                              Item.IDBancoBilancia,
                              Item.TimeStamp,
                              Nothing}

        Dim db As MSSqlServer = New MSSqlServer
        db.ExecStoredProcedure(sp, _DBConn, , 360)

        ' Replacing the timestamp lets the same Item be updated or deleted again without reloading
        ' it.
        Item.TimeStamp = sp.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Deletes through uspDelRepartoCassa, using the ID and the last timestamp held by Item.
    ''' Nothing is written back to Item.
    ''' </summary>
    Public Sub DelItem(ByRef Item As RepartoCassa)
        Dim sp As MSSqlServer.StoredProcedureProperty

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Application, String.Format("Delete Reparto Cassa: '{0} - {1}'", Item.Codice, Item.Descrizione))

        sp = New MSSqlServer.StoredProcedureProperty("uspDelRepartoCassa", Nothing, Nothing)

        sp.ParametersName = {"@IDRepartoCassa",
                             "@TimeStampCol"}
        sp.ParametersValue = {Item.ID,
                              Item.TimeStamp}

        Dim db As MSSqlServer = New MSSqlServer
        db.ExecStoredProcedure(sp, _DBConn, , 360)
    End Sub

    ''' <summary>
    ''' Looks up the ID by code, comparing the integer as quoted text. With MakeItem True, a missing
    ''' code is inserted on the spot. For example, code 7 not found produces an item with Codice "7"
    ''' and Descrizione "Reparto 7", and its new ID is returned.
    ''' </summary>
    Public Function GetItemID(ByVal Codice As Integer, Optional ByVal MakeItem As Boolean = False) As Integer
        Dim ID As Integer = -1
        Dim SQLSelect As String

        SQLSelect = String.Format("SELECT {0} FROM {1} WHERE Codice = '{2}'", TableField_ID, TableName, Codice)
        Dim db As MSSqlServer = New MSSqlServer
        Dim o As Object
        o = db.ExecuteScalar(SQLSelect, _DBConn)
        ' When ExecuteScalar yields Nothing, ID stays at -1.
        If Not o Is Nothing Then ID = o

        ' Without MakeItem, -1 is returned for an unknown code.
        If ID = -1 AndAlso MakeItem Then
            Dim Item As New RepartoCassa
            Item.SetDefault()
            Item.Codice = Codice.ToString
            Item.Descrizione = "Reparto " & Codice
            AddItem(Item)
            ID = Item.ID
        End If

        Return ID
    End Function

    ''' <summary>
    ''' Returns the ID of a row with FLDefault = 1, or -1 when there is none. The query has no ORDER
    ''' BY, so if several rows are flagged, which one comes back is not fixed.
    ''' </summary>
    Public Function GetDefaultItemID() As Integer
        Dim SQLSelect As String
        Dim ID As Integer = -1

        SQLSelect = String.Format("SELECT {0} FROM {1} WHERE FLDefault = 1", TableField_ID, TableName)
        Dim db As MSSqlServer = New MSSqlServer
        Dim o As Object
        o = db.ExecuteScalar(SQLSelect, _DBConn)
        If Not o Is Nothing Then ID = o

        Return ID
    End Function

    ''' <summary>
    ''' Returns the ID of a row flagged FLTabacchi. When none exists it inserts one, so a caller
    ''' gets a saved row's ID either way.
    ''' </summary>
    Public Function GetTabacchiItemID() As Integer
        Dim o As Object
        Dim db As MSSqlServer = New MSSqlServer
        Dim SQLSelect As String
        Dim ID As Integer = -1

        SQLSelect = String.Format("SELECT {0} FROM {1} WHERE {2} = 1", TableField_ID, TableName, TableField_FLTabacchi)

        o = db.ExecuteScalar(SQLSelect, _DBConn)

        ' If(o Is Nothing, -1, o) mixes Integer and Object, so its result is an Object that is
        ' converted to Integer on assignment.
        ID = If(o Is Nothing, -1, o)

        If ID = -1 Then
            'CREATE ONE
            Dim Item As RepartoCassa
            Item = New RepartoCassa
            Item.SetDefault()
            Item.Descrizione = "Tabacchi" 'NON viene tradotto per non dare la possibilità di creare items tipo 'Tobacconist' se inglese.
            Item.IsTabacchi = True
            AddItem(Item)
            ID = Item.ID
        End If

        Return ID
    End Function

    ''' <summary>
    ''' Checks run in this order: empty code, then a duplicate code found by a database query, then
    ''' an empty description. The first failure is returned. For example, a blank code together with
    ''' a blank description gives CodiceObbligatorio. Item is only read here.
    ''' </summary>
    Public Function CheckItem(ByRef Item As RepartoCassa) As CheckItemResult

        If String.IsNullOrWhiteSpace(Item.Codice) Then Return CheckItemResult.CodiceObbligatorio
        If Not CheckUniqueItemCod(Item.Codice, Item.ID) Then Return CheckItemResult.CodiceNonUnivoco
        If String.IsNullOrWhiteSpace(Item.Descrizione) Then Return CheckItemResult.DescrizioneObbligatoria

        Return RepartiCassa.CheckItemResult.OK
    End Function

    ''' <summary>
    ''' Builds a SELECT on the view, joining Fields with commas or using * when none are given.
    ''' Filter and Sort are appended as raw SQL after WHERE and ORDER BY. For example, Fields
    ''' {"Codice","Descrizione"} with Sort "Codice" gives SELECT Codice,Descrizione FROM
    ''' viewRepartiCassa ORDER BY Codice.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, _
                                                              Optional ByVal Filter As String = Nothing, _
                                                              Optional ByVal Sort As String = Nothing) As DataTable
        Dim SQLSelect As String

        SQLSelect = "SELECT {0} FROM {1}"

        If Fields Is Nothing OrElse Fields.Length = 0 Then
            SQLSelect = String.Format(SQLSelect, "*", ViewName)
        Else
            SQLSelect = String.Format(SQLSelect, String.Join(",", Fields), ViewName)
        End If
        If Not String.IsNullOrWhiteSpace(Filter) Then SQLSelect &= " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then SQLSelect &= " ORDER BY " & Sort

        Dim db As MSSqlServer = New MSSqlServer
        Return db.GetDataTable(SQLSelect, _DBConn, TableField_ID, 360)
    End Function

#End Region

#Region " Constructor/Destructor "

    ''' <summary>
    ''' Opens the connection that every method of this instance uses. The caller owns the instance
    ''' and must Dispose it to close that connection.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)
        Dim db As MSSqlServer = New MSSqlServer
        _DBConn = db.OpenDBConn(DBParams, 400, 120)
    End Sub

    Private disposedValue As Boolean
    ''' <summary>
    ''' Closes and releases the connection only when called with disposing True. disposedValue makes
    ''' any later call do nothing.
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

    ''' <summary>
    ''' IDisposable entry point. Calling it again after the first time has no effect.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
