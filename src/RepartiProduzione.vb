Imports System.Data
Imports System.Data.SqlClient
Imports TPSqlServer

''' <summary>
''' Has the same shape as RepartiCassa, applied to the RepartoProduzione table. Each instance owns
''' one connection, reads use inline SQL, and writes go through stored procedures that return the ID
''' and timestamp into the caller's item.
''' </summary>
Public Class RepartiProduzione
    Implements IDisposable

    ''' <summary>
    ''' Opened by the constructor, used by every method and closed by Dispose.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing

    Public Const TableName As String = "RepartoProduzione"
    Public Const ViewName As String = "viewRepartoProduzione"
    Public Const TableField_ID As String = "IDRepProd"
    Public Const TableField_IDPV As String = "IDPV"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    Public Const TableField_CodPV As String = "CodPV"
    Public Const TableField_DescrPV As String = "DescrPV"

    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_Descrizione As String = "Descrizione"
    Public Const CaptionField_CodPV As String = "CodPV"
    Public Const CaptionField_DescrPV As String = "DescrPV"

    ''' <summary>
    ''' SetDefault puts -1 in ID and IDPV, and ID -1 marks an unsaved item. TimeStamp holds the row
    ''' version that UpdItem and DelItem send back.
    ''' </summary>
    Public Structure RepartoProduzione
        Public ID As Integer
        Public IDPV As Integer
        Public Codice As String
        Public Descrizione As String
        Public TimeStamp As Object
        Public Sub SetDefault()
            Me.ID = -1
            Me.IDPV = -1
            Me.Codice = String.Empty
            Me.Descrizione = String.Empty
            Me.TimeStamp = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' Only the description is validated; Codice has no rule here.
    ''' </summary>
    Public Enum CheckItemResult As Integer
        OK = 0
        DescrizioneObbligatoria = 1
    End Enum

    ''' <summary>
    ''' Convert.ToString turns a missing row (Nothing) or a NULL value into an empty string, so Trim
    ''' never receives Nothing and an unknown ID yields "".
    ''' </summary>
    Public Function GetItemCode(ByVal IDRepProd As Integer) As String
        Dim SQLSelect As String

        SQLSelect = String.Format("SELECT TOP 1 Codice FROM RepartoProduzione WHERE IDRepProd = {0}", IDRepProd)
        Dim db As MSSqlServer = New MSSqlServer
        Return Convert.ToString(db.ExecuteScalar(SQLSelect, _DBConn)).Trim
    End Function

    ''' <summary>
    ''' Reads from the view rather than the table, so the view must expose IDPV and TimeStampCol.
    ''' With no matching row, the item keeps its SetDefault values.
    ''' </summary>
    Public Function GetItem(ByVal IDRepProd As Integer) As RepartoProduzione
        Dim SQLSelect As String
        Dim SQLReader As SqlDataReader
        Dim Item As RepartoProduzione

        SQLSelect = String.Format("SELECT * FROM {0} WHERE IDRepProd = {1}", ViewName, IDRepProd)
        Dim db As MSSqlServer = New MSSqlServer
        SQLReader = db.ExecuteReader(SQLSelect, _DBConn, CommandBehavior.SingleResult, 360)

        Item = New RepartoProduzione
        Item.SetDefault()

        If SQLReader.Read Then
            Item.ID = SQLReader(TableField_ID)
            Item.IDPV = SQLReader(TableField_IDPV)
            Item.Codice = SQLReader(TableField_Codice).ToString
            Item.Descrizione = SQLReader(TableField_Descrizione).ToString
            Item.TimeStamp = SQLReader(TableField_TimeStampCol)
        End If


        ' Closing the reader frees the shared connection for the next command.
        SQLReader.Close()

        Return Item
    End Function

    ''' <summary>
    ''' Inserts through uspInsRepProd. Nothing and -1 fill the timestamp and ID slots whose values
    ''' the procedure returns, and names pair with values by position.
    ''' </summary>
    Public Sub AddItem(ByRef Item As RepartoProduzione)
        Dim sp As MSSqlServer.StoredProcedureProperty

        sp = New MSSqlServer.StoredProcedureProperty("uspInsRepProd", "@TimeStampCol", "@IDRepProd")

        sp.ParametersName = {"@IDPV",
                             "@Codice",
                             "@Descrizione",
                             "@TimeStampCol",
                             "@IDRepProd"}
        sp.ParametersValue = {Item.IDPV,
                              Item.Codice,
                              Item.Descrizione,
                              Nothing,
                              -1}

        Dim db As MSSqlServer = New MSSqlServer
        db.ExecStoredProcedure(sp, _DBConn, , 360)

        ' Item is ByRef, so the caller's copy receives the new ID and timestamp.
        Item.ID = sp.IDFieldValue
        Item.TimeStamp = sp.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As RepartoProduzione)
        Dim sp As MSSqlServer.StoredProcedureProperty

        sp = New MSSqlServer.StoredProcedureProperty("uspUpdRepProd", "@TimeStampCol", Nothing)

        sp.ParametersName = {"@IDRepProd",
                             "@IDPV",
                             "@Codice",
                             "@Descrizione",
                             "@OriginalTimeStampCol",
                             "@TimeStampCol"}
        sp.ParametersValue = {Item.ID,
                              Item.IDPV,
                              Item.Codice,
                              Item.Descrizione,
                              Item.TimeStamp,
                              Nothing}

        Dim db As MSSqlServer = New MSSqlServer
        db.ExecStoredProcedure(sp, _DBConn, , 360)

        Item.TimeStamp = sp.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Deletes by ID with the last timestamp held by Item. Item itself is left unchanged.
    ''' </summary>
    Public Sub DelItem(ByRef Item As RepartoProduzione)
        Dim sp As MSSqlServer.StoredProcedureProperty

        sp = New MSSqlServer.StoredProcedureProperty("uspDelRepProd", Nothing, Nothing)

        sp.ParametersName = {"@IDRepProd",
                             "@TimeStampCol"}
        sp.ParametersValue = {Item.ID,
                              Item.TimeStamp}

        Dim db As MSSqlServer = New MSSqlServer
        db.ExecStoredProcedure(sp, _DBConn, , 360)
    End Sub

    ''' <summary>
    ''' Joins the columns with commas or uses *, then appends Filter and Sort verbatim after WHERE
    ''' and ORDER BY on the view.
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

    ''' <summary>
    ''' IsNullOrWhiteSpace is used, so a description made only of spaces fails the same as an empty
    ''' one.
    ''' </summary>
    Public Function CheckItem(ByRef Item As RepartoProduzione) As CheckItemResult
        If String.IsNullOrWhiteSpace(Item.Descrizione) Then Return CheckItemResult.DescrizioneObbligatoria

        Return CheckItemResult.OK
    End Function

#Region " Constructor/Destructor "

    ''' <summary>
    ''' Opens the connection for this instance; Dispose closes it.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)
        Dim db As MSSqlServer = New MSSqlServer
        _DBConn = db.OpenDBConn(DBParams, 400, 120)
    End Sub

    Private disposedValue As Boolean
    ''' <summary>
    ''' Closes, disposes and clears the connection only when disposing is True. disposedValue makes
    ''' repeated calls do nothing.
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
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
