Imports TPCommon
Imports TPSqlServer
Imports TPSqlServer.MSSqlServer
Imports ZenraVia.OperatoriProduzione.OperatoreProduzione

Public Class OperatoriProduzione
    Implements IDisposable

    ''' <summary>
    ''' Opened in the constructor and released in Dispose. Every lookup, list and stored-procedure
    ''' call below runs on this single connection through a new MSSqlServer helper.
    ''' </summary>
    Private _DBConn As SqlClient.SqlConnection = Nothing

    Public ReadOnly Property DBConn As SqlClient.SqlConnection
        Get
            Return _DBConn
        End Get
    End Property

#Region " Prodotto "
    ''' <summary>
    ''' Passed ByRef wherever the database assigns values, because a Structure is copied on each
    ''' pass. AddItem and UpdItem rely on this to hand the new ID and TimeStamp back to the caller.
    ''' </summary>
    Public Structure OperatoreProduzione
        Dim ID As Integer
        Dim IDPV As Integer
        Dim Codice As String
        Dim Descrizione As String
        Dim CostoOrario As Decimal
        Dim Attivo As Boolean

        Dim TimeStamp As Object

        ''' <summary>
        ''' These defaults describe an operator that is not yet saved: ID and IDPV are -1, the
        ''' hourly cost is 0 and the operator is active. GetItem returns them untouched when the ID
        ''' is unknown, and CheckItem rejects IDPV -1.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            IDPV = -1
            Codice = String.Empty
            Descrizione = String.Empty
            CostoOrario = 0
            Attivo = True

            TimeStamp = Nothing
        End Sub
    End Structure

    Public Const TableName As String = "OperatoreProduzione"
    Public Const ViewName As String = "viewOperatoreProduzione"

    Public Const TableField_ID As String = "IDOperatoreProd"
    Public Const TableField_IDPV As String = "IDPV"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_CostoOrario As String = "CostoOrario"
    Public Const TableField_FLattivo As String = "FLAttivo"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    ''' <summary>
    ''' View-only columns. ItemList can return them, but GetItem does not map them into the
    ''' structure.
    ''' </summary>
    Public Const TableField_CodPV As String = "CodPV"
    Public Const TableField_DescrPV As String = "DescrPV"

    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_Descrizione As String = "Descrizione"
    ''' <summary>
    ''' Caption texts for the view columns; CostoOrario and FLAttivo get readable forms with a space
    ''' or a different word.
    ''' </summary>
    Public Const CaptionField_CostoOrario As String = "Costo Orario"
    Public Const CaptionField_FLattivo As String = "Attivo"
    Public Const CaptionField_CodPV As String = "CodPV"
    Public Const CaptionField_DescrPV As String = "DescrPV"

    ''' <summary>
    ''' The integer ID is formatted straight into the SQL, and the scalar is converted and trimmed.
    ''' Nothing or DBNull becomes "", so a missing operator yields an empty code.
    ''' </summary>
    Public Function GetItemCode(ByVal IDOperatoreProd As Integer) As String
        Dim strSQL As String = String.Format("SELECT TOP 1 Codice FROM OperatoreProduzione WHERE IDOperatoreProd = {0}", IDOperatoreProd)
        Dim ms As New MSSqlServer()
        Return Convert.ToString(ms.ExecuteScalar(strSQL, _DBConn)).Trim

    End Function

    ''' <summary>
    ''' When dr.Read finds no row, the SetDefault values come back with ID -1. CostoOrario and
    ''' Attivo are converted implicitly from the column values, while the text fields use ToString
    ''' so that DBNull becomes "".
    ''' </summary>
    Public Function GetItem(ByVal IDOperatoreProd As Integer) As OperatoreProduzione
        Dim strSQL As String = String.Format("SELECT * FROM {0} WHERE IDOperatoreProd = {1}", ViewName, IDOperatoreProd)
        Dim ms As New MSSqlServer()
        Dim dr As SqlClient.SqlDataReader = ms.ExecuteReader(strSQL, _DBConn, CommandBehavior.SingleResult)

        Dim retVal As New OperatoreProduzione
        retVal.SetDefault()

        If dr.Read Then
            retVal.ID = dr(TableField_ID)
            retVal.IDPV = dr(TableField_IDPV)
            retVal.Codice = dr(TableField_Codice).ToString
            retVal.Descrizione = dr(TableField_Descrizione).ToString
            retVal.CostoOrario = dr(TableField_CostoOrario)
            retVal.Attivo = dr(TableField_FLattivo)

            retVal.TimeStamp = dr(TableField_TimeStampCol)
        End If

        ' The reader is closed before returning because an open reader occupies the shared
        ' connection that every other method uses.
        dr.Close()

        Return retVal
    End Function

    ''' <summary>
    ''' Names and values line up by index, so adding a column means inserting it at the same
    ''' position in both arrays. Nothing and -1 hold the timestamp and ID slots. Their results, read
    ''' from sp after execution, are written into the caller's Item.
    ''' </summary>
    Public Sub AddItem(ByRef Item As OperatoreProduzione)
        Dim sp As New MSSqlServer.StoredProcedureProperty("uspInsOperatoreProd", TableField_TimeStampCol, TableField_ID)
        sp.ParametersName = New String() {"@" & TableField_IDPV,
                                          "@" & TableField_Codice, "@" & TableField_Descrizione, "@" & TableField_CostoOrario, "@" & TableField_FLattivo,
                                          "@" & sp.TimeStampFieldName, "@" & sp.IDFieldName}
        sp.ParametersValue = New Object() {Item.IDPV,
                                           Item.Codice, Item.Descrizione, Item.CostoOrario, Item.Attivo,
                                           Nothing, -1}
        Dim ms As New MSSqlServer
        ms.ExecStoredProcedure(sp, _DBConn)

        Item.ID = sp.IDFieldValue
        Item.TimeStamp = sp.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As OperatoreProduzione)
        Dim sp As New MSSqlServer.StoredProcedureProperty("uspUpdOperatoreProd", TableField_TimeStampCol)
        sp.ParametersName = New String() {"@" & TableField_ID,
                                          "@" & TableField_IDPV,
                                          "@" & TableField_Codice, "@" & TableField_Descrizione, "@" & TableField_CostoOrario, "@" & TableField_FLattivo,
                                          "@Original" & sp.TimeStampFieldName, "@" & sp.TimeStampFieldName}
        sp.ParametersValue = New Object() {Item.ID,
                                           Item.IDPV,
                                           Item.Codice, Item.Descrizione, Item.CostoOrario, Item.Attivo,
                                           Item.TimeStamp, Nothing}
        Dim ms As New MSSqlServer
        ms.ExecStoredProcedure(sp, _DBConn)

        Item.TimeStamp = sp.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Identifies the row by ID and sends the TimeStamp last held by Item. Nothing in Item is
    ''' modified.
    ''' </summary>
    Public Sub DelItem(ByRef Item As OperatoreProduzione)
        Dim sp As New MSSqlServer.StoredProcedureProperty("uspDelOperatoreProd")
        sp.ParametersName = New String() {"@" & TableField_ID, "@" & TableField_TimeStampCol}
        sp.ParametersValue = New Object() {Item.ID, Item.TimeStamp}
        Dim ms As New MSSqlServer
        ms.ExecStoredProcedure(sp, _DBConn)
    End Sub

    ''' <summary>
    ''' With Fields Nothing or empty, the query is "SELECT * FROM viewOperatoreProduzione".
    ''' Otherwise the names are joined with commas. A non-blank Filter becomes the WHERE text and a
    ''' non-blank Sort becomes the ORDER BY text, both inserted exactly as given.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
        Dim strSQL As String = "SELECT {0} FROM {1}"

        If Fields Is Nothing OrElse Fields.Length = 0 Then
            strSQL = String.Format(strSQL, "*", ViewName)
        Else
            strSQL = String.Format(strSQL, String.Join(",", Fields), ViewName)
        End If

        If Not String.IsNullOrWhiteSpace(Filter) Then strSQL &= " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then strSQL &= " ORDER BY " & Sort

        Dim ms As New MSSqlServer
        Return ms.GetDataTable(strSQL, DBConn, TableField_ID)
    End Function

    ''' <summary>
    ''' OK is 0, IDPVErrato 1 and DescrizioneObbligatoria 2.
    ''' </summary>
    Public Enum CheckItemResult As Integer
        OK = 0
        IDPVErrato
        DescrizioneObbligatoria
    End Enum

    ''' <summary>
    ''' The first failing rule wins: IDPV -1 is reported before a blank Descrizione. Codice,
    ''' CostoOrario and Attivo are not validated, and nothing is read from the database.
    ''' </summary>
    Public Function CheckItem(ByRef Item As OperatoreProduzione) As OperatoriProduzione.CheckItemResult
        ' Punto Vendita non selezionato
        If Item.IDPV = -1 Then
            Return CheckItemResult.IDPVErrato
        End If

        ' Descrizione obbligatoria
        If String.IsNullOrWhiteSpace(Item.Descrizione) Then
            Return CheckItemResult.DescrizioneObbligatoria
        End If

        Return CheckItemResult.OK
    End Function

#End Region

    ''' <summary>
    ''' Opens the connection that all methods share. Its lifetime ends in Dispose.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)
        Dim ms As New MSSqlServer()
        _DBConn = ms.OpenDBConn(DBParams, , )
    End Sub

#Region " Finalizzazione disposizione "
    ' IDisposable
    Private disposedValue As Boolean

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in 'Dispose(disposing As Boolean)'.
        Dispose(disposing:=True)
        System.GC.SuppressFinalize(Me)
    End Sub

    ' Pattern Dispose secondo la definizione Microsoft 
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' After the first call, disposedValue is True and later calls skip the cleanup. With
        ' disposing True, the connection is closed, disposed and cleared to Nothing.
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
#End Region

End Class
