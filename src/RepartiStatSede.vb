Imports TPSqlServer
Imports TPSqlServer.MSSqlServer

''' <summary>
''' Unlike the AnagBase classes, this class opens and owns its own connection in New. Every instance
''' must therefore be disposed to close it.
''' </summary>
Public Class RepartiStatSede
    Implements IDisposable

    Private _DBConn As SqlClient.SqlConnection = Nothing

    Public Const TableName As String = "RepartoStatSede"
    Public Const ViewName As String = "viewRepartoStatSede"

    Public Const TableField_ID As String = "IDRepStatSede"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_Descrizione As String = "Descrizione"

    ''' <summary>
    ''' CheckItem tests its rules in a fixed order and returns the first one that fails, or OK when
    ''' all pass.
    ''' </summary>
    Public Enum CheckItemResult As Integer
        OK
        CodiceObbligatorio
        CodiceNonUnivoco
        DescrizioneObbligatoria
    End Enum

    Structure RepartoStatSede
        Dim ID As Integer
        Dim Codice As String
        Dim Descrizione As String
        Dim TimeStamp As Object

        Sub SetDefault()
            ID = -1
            Codice = String.Empty
            Descrizione = String.Empty
            TimeStamp = Nothing
        End Sub

    End Structure

    ''' <summary>
    ''' Returns True when no other row uses the code. ItemID -1 means the item is not yet inserted,
    ''' so every row counts. Otherwise the item's own row is excluded, so re-saving an unchanged
    ''' code passes. The code is trimmed and quotes are doubled, e.g. " A'1 " is compared as 'A''1'.
    ''' </summary>
    Private Function CheckUniqueItemCod(Codice As String, ItemID As Integer) As Boolean
        Dim sSQL As String
        If ItemID = -1 Then
            sSQL = String.Format("SELECT COUNT(*) FROM {0} WHERE Codice = '{1}'", _
                                 TableName, Codice.Trim().Replace("'", "''"))
        Else
            sSQL = String.Format("SELECT COUNT(*) FROM {0} WHERE IDRepStatSede <> {1} AND Codice = '{2}'", _
                                 TableName, ItemID, Codice.Trim().Replace("'", "''"))
        End If
        Dim MSDB As New MSSqlServer()
        Return CInt(MSDB.ExecuteScalar(sSQL, _DBConn)) = 0
    End Function


    ''' <summary>
    ''' Reads the table directly, not the view. With no match, the defaults come back with ID -1.
    ''' </summary>
    Function GetItem(IDRepStatPV As Integer) As RepartoStatSede
        Dim sSQL As String
        sSQL = String.Format("SELECT * FROM {0} WHERE IDRepStatSede = {1}", TableName, IDRepStatPV)

        Dim MSDB As New MSSqlServer()
        Dim rd As SqlClient.SqlDataReader = MSDB.ExecuteReader(sSQL, _DBConn, CommandBehavior.SingleResult, 360)
        Dim toRet As RepartoStatSede
        toRet.SetDefault()
        If rd.Read() Then
            toRet.ID = rd(TableField_ID)
            toRet.Codice = rd(TableField_Codice).ToString()
            toRet.Descrizione = rd(TableField_Descrizione).ToString()
            toRet.TimeStamp = rd(TableField_TimeStampCol)
        End If

        rd.Close()


        Return toRet
    End Function

    ''' <summary>
    ''' Writes the log entry before the insert, then copies the generated ID and TimeStamp into the
    ''' ByRef struct. No validation happens here, so CheckItem is the place where codes are checked.
    ''' </summary>
    Sub AddItem(ByRef Item As RepartoStatSede)
        TPCommon.Log.WriteLog(TPCommon.Log.LevelType.Info, TPCommon.Log.LoggerType.DB, String.Format("Insert Reparto Statistico Sede: '{0} - {1}'", Item.Codice, Item.Descrizione), Nothing, Nothing)
        Dim ExecSP As StoredProcedureProperty = New StoredProcedureProperty("uspInsRepStatSede", "@" & TableField_TimeStampCol, "@" & TableField_ID)
        ExecSP.ParametersName = {"@" & TableField_Codice, "@" & TableField_Descrizione, "@" & TableField_TimeStampCol, "@" & TableField_ID}
        ExecSP.ParametersValue = {Item.Codice, Item.Descrizione, Nothing, -1}
        Dim MSDB As New MSSqlServer()
        MSDB.ExecStoredProcedure(ExecSP, _DBConn, ReturnValueType.NoReturn, 360)
        Item.ID = ExecSP.IDFieldValue
        Item.TimeStamp = ExecSP.TimeStampFieldValue
    End Sub


    ''' <summary>
    ''' Sends the struct's TimeStamp as the Original value and replaces it with the returned one.
    ''' The struct's timestamp therefore reflects the row only if it came from GetItem or AddItem.
    ''' </summary>
    Sub UpdItem(ByRef Item As RepartoStatSede)
        TPCommon.Log.WriteLog(TPCommon.Log.LevelType.Info, TPCommon.Log.LoggerType.DB, String.Format("Update Reparto Statistico Sede: '{0} - {1}'", Item.Codice, Item.Descrizione), Nothing, Nothing)
        Dim ExecSP As StoredProcedureProperty = New StoredProcedureProperty("uspUpdRepStatSede", "@" & TableField_TimeStampCol, Nothing)
        ExecSP.ParametersName = {"@" & TableField_ID, "@" & TableField_Codice, "@" & TableField_Descrizione, "@Original" & TableField_TimeStampCol, "@" & TableField_TimeStampCol}
        ExecSP.ParametersValue = {Item.ID, Item.Codice, Item.Descrizione, Item.TimeStamp, Nothing}
        Dim MSDB As New MSSqlServer()
        MSDB.ExecStoredProcedure(ExecSP, _DBConn, ReturnValueType.NoReturn, 360)
        Item.TimeStamp = ExecSP.TimeStampFieldValue
    End Sub


    ''' <summary>
    ''' Identifies the row by ID and sends the TimeStamp the caller holds. Nothing is read back into
    ''' the struct.
    ''' </summary>
    Sub DelItem(ByRef Item As RepartoStatSede)
        TPCommon.Log.WriteLog(TPCommon.Log.LevelType.Info, TPCommon.Log.LoggerType.DB, String.Format("Delete Reparto Statistico Sede: '{0} - {1}'", Item.Codice, Item.Descrizione), Nothing, Nothing)
        Dim ExecSP As StoredProcedureProperty = New StoredProcedureProperty("uspDelRepStatSede", Nothing, Nothing)
        ExecSP.ParametersName = {"@" & TableField_ID, "@" & TableField_TimeStampCol}
        ExecSP.ParametersValue = {Item.ID, Item.TimeStamp}
        Dim MSDB As New MSSqlServer()
        MSDB.ExecStoredProcedure(ExecSP, _DBConn, ReturnValueType.NoReturn, 360)
    End Sub

    ''' <summary>
    ''' Finds the key by code and returns -1 when absent. With MakeItem True and no match, it
    ''' inserts a new item and returns its ID instead. Example: for a missing code "12", it creates
    ''' Codice "12" with Descrizione "Reparto 12". That insert skips CheckItem, and a Nothing code
    ''' is stored as an empty string.
    ''' </summary>
    Function GetItemID(IDPV As Integer, Codice As String, Optional MakeItem As Boolean = False) As Integer
        Dim toRet As Integer = -1
        Dim sSQL As String = String.Format("SELECT {0} FROM {1} WHERE Codice = '{3}'", _
                                           TableField_ID, TableName, IDPV, If(Codice, "").Replace("'", "''"))
        Dim MSDB As New MSSqlServer()
        Dim res As Object = MSDB.ExecuteScalar(sSQL, _DBConn)
        If Not res Is Nothing Then toRet = CInt(res)
        If toRet = -1 AndAlso MakeItem Then
            Dim Item As RepartoStatSede
            Item.SetDefault()
            Item.Codice = If(Codice, String.Empty)
            Item.Descrizione = "Reparto " & Codice
            AddItem(Item)
            toRet = Item.ID
        End If
        Return toRet
    End Function

    ''' <summary>
    ''' An empty code is reported before the uniqueness query runs, so a blank code never reaches
    ''' the database. The description is checked last.
    ''' </summary>
    Function CheckItem(ByRef Item As RepartoStatSede) As CheckItemResult
        If String.IsNullOrWhiteSpace(Item.Codice) Then
            Return CheckItemResult.CodiceObbligatorio
        ElseIf Not CheckUniqueItemCod(Item.Codice, Item.ID) Then
            Return CheckItemResult.CodiceNonUnivoco
        ElseIf String.IsNullOrWhiteSpace(Item.Descrizione) Then
            Return CheckItemResult.DescrizioneObbligatoria
        Else
            Return CheckItemResult.OK
        End If
    End Function

    ''' <summary>
    ''' Builds a SELECT on the view. Fields are joined with commas, and Nothing or an empty array
    ''' means *. Filter and Sort are appended verbatim after WHERE and ORDER BY, so they must be
    ''' complete SQL fragments with literals already quoted. Example: Fields {"Codice"} with Sort
    ''' "Codice" gives SELECT Codice FROM viewRepartoStatSede ORDER BY Codice.
    ''' </summary>
    Function ItemList(Optional Fields() As String = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable
        Dim sSQL As String = "SELECT {0} FROM {1}"

        If Fields Is Nothing OrElse Fields.Length = 0 Then
            sSQL = String.Format(sSQL, "*", ViewName)
        Else
            sSQL = String.Format(sSQL, String.Join(",", Fields), ViewName)
        End If
        If Not String.IsNullOrWhiteSpace(Filter) Then
            sSQL &= " WHERE " & Filter
        End If
        If Not String.IsNullOrWhiteSpace(Sort) Then
            sSQL &= " ORDER BY " & Sort
        End If
        Dim MSDB As New MSSqlServer()

        Return MSDB.GetDataTable(sSQL, _DBConn, TableField_ID, 360)
    End Function


    ''' <summary>
    ''' The connection opened here is shared by every method until Dispose closes it.
    ''' </summary>
    Sub New(DBParams As DBParameters)
        Dim MSDB As New MSSqlServer()
        _DBConn = MSDB.OpenDBConn(DBParams, 400, 120)
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only the disposing path releases the connection. disposedValue makes any later call a
        ' no-op, and _DBConn is set to Nothing after Close and Dispose.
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
        ' Dispose(True) has already released the connection, so finalization is suppressed.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
