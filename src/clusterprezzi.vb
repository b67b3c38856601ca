''' <summary>
''' Loads, inserts, updates and deletes ClusterPrezzi rows, moving each row as a Cluster value.
''' GetItem reads the table directly, while writes go through the uspIns, uspUpd and uspDel stored
''' procedures, which take or return the row's TimeStampCol. Callers keep the TimeStamp from
''' GetItem, AddItem or UpdItem in the same Cluster and pass it back on the next update or delete.
''' GetItemID chooses a cluster ID when the caller has none.
''' </summary>
Public Class ClusterPrezzi
    Inherits AnagBase
    Public Const TableName As String = "ClusterPrezzi"
    Public Const TableField_ID As String = "IDClusterPrezzi"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_FLDefault As String = "FLDefault"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_Descrizione As String = "Descrizione"

    Public Structure Cluster
        Public ID As Integer
        Public Codice As String
        Public Descrizione As String
        Public TimeStamp As Object

        ''' <summary>
        ''' An ID of -1 marks a cluster with no database row.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            Codice = String.Empty
            Descrizione = String.Empty
            TimeStamp = Nothing
        End Sub
    End Structure

    Public Function GetItem(ByVal IDClusterPrezzi As Integer) As Cluster
        Dim SQLQuery As String = String.Format("SELECT * FROM {0} WHERE IDClusterPrezzi = {1}", TableName, IDClusterPrezzi)

        Dim sqlDB As New TPSqlServer.MSSqlServer()
        Dim Reader As SqlClient.SqlDataReader = sqlDB.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)

        Dim Item As New Cluster
        Item.SetDefault()

        ' When no row matches, Item keeps its SetDefault values, so callers test ID = -1.
        If (Reader.Read() = True) Then
            Item.ID = Reader.Item(TableField_ID)
            Item.Codice = Reader.Item(TableField_Codice).ToString
            Item.Descrizione = Reader.Item(TableField_Descrizione).ToString

            Item.TimeStamp = Reader.Item(TableField_TimeStampCol)
        End If

        Reader.Close()

        Return Item
    End Function

    Public Sub AddItem(ByRef Item As Cluster)
        Dim StoredProc As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspInsClusterPrezzi", "@TimeStampCol", "@IDClusterPrezzi")
        StoredProc.ParametersName = {"@Codice", "@Descrizione", "@TimeStampCol", "@IDClusterPrezzi"}
        ' @TimeStampCol and @IDClusterPrezzi start as Nothing and -1. After the call the new ID
        ' and timestamp are read from StoredProc into the caller's Item, which is why Item is
        ' ByRef.
        StoredProc.ParametersValue = {Item.Codice, Item.Descrizione, Nothing, -1}

        Dim sqlDB As New TPSqlServer.MSSqlServer()
        sqlDB.ExecStoredProcedure(StoredProc, _DBConn,, 360)

        Item.ID = StoredProc.IDFieldValue
        Item.TimeStamp = StoredProc.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As Cluster)
        Dim StoredProc As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspUpdClusterPrezzi", "@TimeStampCol")
        StoredProc.ParametersName = {"@IDClusterPrezzi", "@Codice", "@Descrizione", "@OriginalTimeStampCol", "@TimeStampCol"}
        ' The timestamp loaded earlier goes in as @OriginalTimeStampCol, and the new one is read
        ' back into Item, so a later UpdItem or DelItem on the same Item sends the current value.
        StoredProc.ParametersValue = {Item.ID, Item.Codice, Item.Descrizione, Item.TimeStamp, Nothing}

        Dim sqlDB As New TPSqlServer.MSSqlServer()
        sqlDB.ExecStoredProcedure(StoredProc, _DBConn,, 360)

        Item.TimeStamp = StoredProc.TimeStampFieldValue
    End Sub

    Public Sub DelItem(ByRef Item As Cluster)
        Dim StoredProc As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspDelClusterPrezzi")
        StoredProc.ParametersName = {"@IDClusterPrezzi", "@TimeStampCol"}
        ' Sends the timestamp last read or returned for this Item together with its ID.
        StoredProc.ParametersValue = {Item.ID, Item.TimeStamp}

        Dim sqlDB As New TPSqlServer.MSSqlServer()
        sqlDB.ExecStoredProcedure(StoredProc, _DBConn,, 360)
    End Sub

    Public Function GetItemID() As Integer
        Dim SQLQuery As String

        ' With exactly one cluster its ID is returned whatever its FLDefault. With none or
        ' several, the first row with FLDefault = 1 is used, and -1 comes back when the query
        ' yields Nothing.
        If (Count() = 1) Then
            SQLQuery = String.Format("SELECT {0} FROM {1}", TableField_ID, TableName)
        Else
            SQLQuery = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = 1", TableField_ID, TableName, TableField_FLDefault)
        End If

        Dim ObjItemID As Object = New TPSqlServer.MSSqlServer().ExecuteScalar(SQLQuery, _DBConn)
        If (ObjItemID Is Nothing) Then
            Return -1
        Else
            Return ObjItemID
        End If
    End Function

    Public Sub New(ByVal DBParams As TPSqlServer.MSSqlServer.DBParameters)
        MyBase.New(DBParams, TableName, TableName, TableField_ID, TableField_Codice, {TableField_ID})
    End Sub
End Class
