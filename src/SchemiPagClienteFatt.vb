' Data access for customer billing payment schemes on one SQL Server connection, with each record
' carried as a SchemaPagClienteFatt value. The constructor opens the connection, every method
' reuses it, and Dispose closes it. ID lookups by code, description or default flag run scalar
' queries against TableName, while GetItem and ItemList read ViewName, which also carries
' DescrTipoPagamento. Writes go through stored procedures that return a new ID and timestamp into
' the caller's struct. GetItemID can create a missing record through AddItem, and CheckItem
' validates a struct but is not called by the write methods, so callers invoke it themselves
' before saving.
Imports TPSqlServer

Public Class SchemiPagClienteFatt
    Implements IDisposable

#Region "Costanti"
    Public Const TableName As String = "ClienteFatturazione_SchemaPagamento"
    Public Const ViewName As String = "viewClienteFatturazione_SchemaPagamento"

    Public Const TableField_ID = "IDSchemaPagClienteFatt"
    Public Const TableField_Codice = "Codice"
    Public Const TableField_CodTipoPagamento = "CodTipoPagamento"
    Public Const TableField_Descrizione = "Descrizione"
    Public Const TableField_FLDefault = "FLDefault"
    Public Const TableField_FLDefaultEComm = "FLDefaultEComm"
    Public Const TableField_Nota = "Nota"
    Public Const TableField_TimeStampCol = "TimeStampCol"
    ''' <summary>
    ''' Read from the view only: GetItem does not copy it into the struct, and the stored procedures
    ''' do not receive it.
    ''' </summary>
    Public Const TableField_DescrTipoPagamento = "DescrTipoPagamento"

    Public Const CaptionField_Codice = "Codice"
    Public Const CaptionField_Descrizione = "Descrizione"
    Public Const CaptionField_FLDefault = "Predefinito"
    ''' <summary>
    ''' The captions joined with vbNewLine contain a line break, so each of them appears as two
    ''' lines of text.
    ''' </summary>
    Public Const CaptionField_FLDefaultEComm = "Predefinito" & vbNewLine & "E-Commerce"
    Public Const CaptionField_Nota = "Nota"
    Public Const CaptionField_DescrTipoPagamento = "Tipo"
#End Region

#Region "Variabili"
    ''' <summary>
    ''' Opened once by the constructor and used by every method; it is Nothing after Dispose.
    ''' </summary>
    Private _DBConn As Data.SqlClient.SqlConnection = Nothing

    ''' <summary>
    ''' A struct declared as Nothing has ID = 0 and Nothing strings, so every creation path in this
    ''' class calls SetDefault to get ID = -1 and empty strings.
    ''' </summary>
    Public Structure SchemaPagClienteFatt
        Public ID As Integer
        Public Codice As String
        Public CodTipoPagamento As PagamentiBase.PagamentiBase_Tipo
        Public Descrizione As String
        Public FLDefault As Boolean
        Public FLDefaultEComm As Boolean
        Public Nota As String
        Public TimeStamp As Object
        Public Sub SetDefault()
            ID = -1
            Codice = String.Empty
            CodTipoPagamento = PagamentiBase.PagamentiBase_Tipo.Contanti
            Descrizione = String.Empty
            FLDefault = False
            FLDefaultEComm = False
            Nota = String.Empty
            TimeStamp = Nothing
        End Sub

    End Structure

#End Region

#Region "Properties"

#End Region

#Region "Metodi pubblici"

    ''' <summary>
    ''' Looks up the ID by code and returns -1 when the scalar query yields Nothing. With MakeItem =
    ''' True a missing code is inserted through AddItem with the given Codice and Descrizione, and
    ''' the new ID is returned.
    ''' </summary>
    Public Function GetItemID(Codice As String, Optional Descrizione As String = Nothing, Optional MakeItem As Boolean = False) As Integer
        Dim lID As Integer = -1
        Dim lMSSQL As MSSqlServer = New MSSqlServer
        ' The code is trimmed and single quotes are doubled before being embedded in the literal,
        ' so "O'K " is searched as 'O''K'.
        Dim lSQLQuery As String = String.Format("SELECT {0} FROM {1} WHERE Codice = '{2}'", TableField_ID, TableName, Codice.Trim.Replace("'", "''"))
        Dim lResult As Object = lMSSQL.ExecuteScalar(lSQLQuery, _DBConn)
        If lResult IsNot Nothing Then lID = lResult

        If lID = -1 AndAlso MakeItem Then
            Dim lNewItem As SchemaPagClienteFatt = Nothing
            lNewItem.SetDefault
            lNewItem.Codice = Codice
            lNewItem.Descrizione = Descrizione
            ' AddItem takes the struct ByRef, so lNewItem.ID holds the procedure's returned ID
            ' when it is read on the next line.
            AddItem(lNewItem)
            lID = lNewItem.ID
        End If

        Return lID
    End Function

    ''' <summary>
    ''' A call with a String and a Boolean matches this overload exactly and binds here, so
    ''' GetItemID("X", True) searches by Descrizione, not by Codice; a created item keeps an empty
    ''' Codice from SetDefault.
    ''' </summary>
    Public Function GetItemID(ByVal Descrizione As String, ByVal MakeItem As Boolean) As Integer
        Dim lID As Integer = -1

        Dim lSQLQuery As String = String.Format("SELECT {0} FROM {1} WHERE Descrizione = '{2}'", TableField_ID, TableName, Descrizione.Trim.Replace("'", "''"))
        Dim lMSSQL As MSSqlServer = New MSSqlServer
        Dim lResult As Object = lMSSQL.ExecuteScalar(lSQLQuery, _DBConn)
        If lResult IsNot Nothing Then lID = lResult

        If lID = -1 AndAlso MakeItem Then
            Dim lNewItem As SchemaPagClienteFatt = Nothing
            lNewItem.SetDefault
            lNewItem.Descrizione = Descrizione
            AddItem(lNewItem)
            lID = lNewItem.ID
        End If

        Return lID
    End Function


    ''' <summary>
    ''' Returns the ID of a row flagged FLDefault, or -1 when the scalar query yields Nothing;
    ''' nothing here limits how many rows carry the flag.
    ''' </summary>
    Public Function GetDefaultItemID() As Integer
        Dim lID As Integer = -1
        Dim lSQLQuery As String = String.Format("SELECT {0} FROM {1} WHERE FLDefault = 1", TableField_ID, TableName)
        Dim lMSSQL As MSSqlServer = New MSSqlServer
        Dim lResult As Object = lMSSQL.ExecuteScalar(lSQLQuery, _DBConn)

        If lResult Is Nothing Then lID = -1 Else lID = lResult
        Return lID
    End Function

    ''' <summary>
    ''' Same lookup for the FLDefaultEComm flag, with -1 returned when no value comes back.
    ''' </summary>
    Public Function GetDefaultECommItemID() As Integer
        Dim lID As Integer = -1
        Dim lSQLQuery As String = String.Format("SELECT {0} FROM {1} WHERE FLDefaultEComm = 1", TableField_ID, TableName)
        Dim lMSSQL As MSSqlServer = New MSSqlServer
        Dim lResult As Object = lMSSQL.ExecuteScalar(lSQLQuery, _DBConn)

        If lResult Is Nothing Then lID = -1 Else lID = lResult
        Return lID
    End Function


    Public Function GetItemCode(ByVal IDSchemaPagClienteFatt As Integer) As String
        Dim strSQL As String = String.Format("SELECT TOP 1 Codice FROM ClienteFatturazione_SchemaPagamento WHERE IDSchemaPagClienteFatt = {0}", IDSchemaPagClienteFatt)
        Dim lMSSQL As MSSqlServer = New MSSqlServer
        ' Convert.ToString turns both Nothing and DBNull into an empty string, so an unknown ID
        ' returns "" rather than raising an error.
        Return Convert.ToString(lMSSQL.ExecuteScalar(strSQL, _DBConn)).Trim
    End Function

    ''' <summary>
    ''' Returns the defaulted struct (ID = -1) when no row matches. Text columns go through
    ''' ToString, so a DBNull value becomes "" instead of failing the assignment.
    ''' </summary>
    Public Function GetItem(ByVal IDSchemaPagClienteFatt As Integer) As SchemaPagClienteFatt
        Dim sqlQuery As String = String.Format("SELECT * FROM {0} WHERE IDSchemaPagClienteFatt = {1}", ViewName, IDSchemaPagClienteFatt)
        Dim lMSSQL As MSSqlServer = New MSSqlServer
        Dim lDRResult As Data.SqlClient.SqlDataReader = lMSSQL.ExecuteReader(sqlQuery, _DBConn, CommandBehavior.SingleResult, 360)
        Dim lItem As SchemaPagClienteFatt = Nothing
        lItem.SetDefault

        If lDRResult.Read Then
            lItem.ID = lDRResult(TableField_ID)
            lItem.Codice = lDRResult(TableField_Codice).ToString
            lItem.Descrizione = lDRResult(TableField_Descrizione).ToString
            ' The raw column value is converted to the PagamentiBase_Tipo enum by numeric value.
            lItem.CodTipoPagamento = lDRResult(TableField_CodTipoPagamento)
            lItem.FLDefault = lDRResult(TableField_FLDefault)
            lItem.FLDefaultEComm = lDRResult(TableField_FLDefaultEComm)
            lItem.Nota = lDRResult(TableField_Nota).ToString
            lItem.TimeStamp = lDRResult(TableField_TimeStampCol)
        End If

        ' The reader is closed explicitly because it shares _DBConn with the next command issued
        ' on this instance.
        lDRResult.Close()
        Return lItem
    End Function

    ''' <summary>
    ''' Builds "SELECT fields FROM view": empty or Nothing Fields gives "*", and Fields
    ''' {"Codice","Nota"} gives "SELECT Codice,Nota". Filter and Sort are appended verbatim after
    ''' WHERE and ORDER BY, and whitespace-only values are skipped.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
        Dim sqlQuery As String = "SELECT {0} FROM {1}"

        If Fields Is Nothing OrElse Fields.Length = 0 Then
            sqlQuery = String.Format(sqlQuery, "*", ViewName)
        Else
            sqlQuery = String.Format(sqlQuery, String.Join(",", Fields), ViewName)
        End If

        If Not String.IsNullOrWhiteSpace(Filter) Then sqlQuery &= " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then sqlQuery &= " ORDER BY " & Sort

        Dim lMSSQL As MSSqlServer = New MSSqlServer
        Return lMSSQL.GetDataTable(sqlQuery, _DBConn, TableField_ID, 360)
    End Function


    ''' <summary>
    ''' ID and timestamp come back through the ByRef struct, so it can go straight to UpdItem or
    ''' DelItem afterwards.
    ''' </summary>
    Public Sub AddItem(ByRef Item As SchemaPagClienteFatt)
        Dim lSPP As MSSqlServer.StoredProcedureProperty = New MSSqlServer.StoredProcedureProperty("uspInsSchemaPagClienteFatt", TableField_TimeStampCol, TableField_ID)
        lSPP.ParametersName = {"@" & TableField_Codice, "@" & TableField_CodTipoPagamento, "@" & TableField_Descrizione, "@" & TableField_FLDefault, "@" & TableField_FLDefaultEComm, "@" & TableField_Nota, "@TimeStampCol", "@IDSchemaPagClienteFatt"}
        ' ToString("D") sends the enum's numeric value as text, so a member with value 3 is passed
        ' as "3". Values are matched to names by position, and the final Nothing and -1 fill the
        ' timestamp and ID slots.
        lSPP.ParametersValue = {Item.Codice, Item.CodTipoPagamento.ToString("D"), Item.Descrizione, Item.FLDefault, Item.FLDefaultEComm, Item.Nota, Nothing, -1}
        Dim lMSSQL As MSSqlServer = New MSSqlServer
        lMSSQL.ExecStoredProcedure(lSPP, _DBConn, MSSqlServer.ReturnValueType.ExecNoQuery, 360)
        Item.ID = lSPP.IDFieldValue
        Item.TimeStamp = lSPP.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As SchemaPagClienteFatt)
        Dim lSPP As MSSqlServer.StoredProcedureProperty = New MSSqlServer.StoredProcedureProperty("uspUpdSchemaPagClienteFatt", TableField_TimeStampCol, Nothing)
        lSPP.ParametersName = {"@IDSchemaPagClienteFatt", "@" & TableField_Codice, "@" & TableField_CodTipoPagamento, "@" & TableField_Descrizione, "@" & TableField_FLDefault, "@" & TableField_FLDefaultEComm, "@" & TableField_Nota, "@OriginalTimeStampCol", "@TimeStampCol"}
        lSPP.ParametersValue = {Item.ID, Item.Codice, Item.CodTipoPagamento.ToString("D"), Item.Descrizione, Item.FLDefault, Item.FLDefaultEComm, Item.Nota, Item.TimeStamp, Nothing}
        Dim lMSSQL As MSSqlServer = New MSSqlServer
        lMSSQL.ExecStoredProcedure(lSPP, _DBConn, MSSqlServer.ReturnValueType.ExecNoQuery, 360)
        Item.TimeStamp = lSPP.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Only the ID and the held timestamp are sent; the caller's struct is left unchanged after the
    ''' delete.
    ''' </summary>
    Public Sub DelItem(ByRef Item As SchemaPagClienteFatt)
        Dim lSPP As MSSqlServer.StoredProcedureProperty = New MSSqlServer.StoredProcedureProperty("uspDelSchemaPagClienteFatt", Nothing, Nothing)
        lSPP.ParametersName = {"@IDSchemaPagClienteFatt", "@TimeStampCol"}
        lSPP.ParametersValue = {Item.ID, Item.TimeStamp}
        Dim lMSSQL As MSSqlServer = New MSSqlServer
        lMSSQL.ExecStoredProcedure(lSPP, _DBConn, MSSqlServer.ReturnValueType.ExecNoQuery, 360)
    End Sub

    ''' <summary>
    ''' Only the description is checked: Nothing, empty or whitespace gives DescrizioneObbligatoria,
    ''' and every other struct is OK. Codice, flags and Nota are not examined.
    ''' </summary>
    Public Function CheckItem(ByRef Item As SchemaPagClienteFatt) As CheckItemResult
        If String.IsNullOrWhiteSpace(Item.Descrizione) Then
            Return CheckItemResult.DescrizioneObbligatoria
        End If

        Return CheckItemResult.OK
    End Function

#End Region

#Region "New e Dispose"
    ''' <summary>
    ''' The connection opens inside the constructor, so creating the object already needs a
    ''' reachable database.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)
        Dim lMSSQL As MSSqlServer = New MSSqlServer
        _DBConn = lMSSQL.OpenDBConn(DBParams, 400, 120)
    End Sub

    Private disposedValue As Boolean

    ''' <summary>
    ''' disposedValue becomes True after the first call, so repeated Dispose calls skip the block
    ''' and never touch the released connection again.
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
        DescrizioneObbligatoria = 1 ' Descrizione non inserita
    End Enum
#End Region

End Class
