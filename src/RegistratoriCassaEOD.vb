' Stores and looks up cash-register end-of-day closures. Each closure is identified by register,
' closure number and date, and carries totals, cancellations, returns, discounts, aborted
' transactions and a transmission state. The constructor opens one SQL connection, and every
' method shares it through _DBConn until Dispose closes it. GetItemID and GetItemIDTemporaneo turn
' register and date into an ID, and GetItem loads the RegistratoreCassaEOD structure for that ID.
' AddItem and UpdItem write the structure through stored procedures and return the new ID and
' timestamp into the caller's copy, while ItemList reads the view as a DataTable.
Imports TPSqlServer

Public Class RegistratoriCassaEOD
    Implements IDisposable

    ''' <summary>
    ''' Assigned only in the constructor and cleared by Dispose; every query and procedure call in
    ''' the class runs on this connection.
    ''' </summary>
    Private _DBConn As SqlClient.SqlConnection = Nothing

    Public Const TableName As String = "RegistratoreCassa_EOD"
    Public Const ViewName As String = "viewRegistratoreCassa_EOD"
    Public Const TableField_ID As String = "IDRegCassaEOD"
    Public Const TableField_IDRegCassa As String = "IDRegCassa"
    Public Const TableField_NumChiusura As String = "NumChiusura"
    Public Const TableField_Data As String = "Data"
    Public Const TableField_Corrispettivo As String = "Corrispettivo"
    Public Const TableField_Progressivo As String = "Progressivo"
    Public Const TableField_ValAnnulli As String = "ValAnnulli"
    Public Const TableField_ValResi As String = "ValResi"
    Public Const TableField_ValSconti As String = "ValSconti"
    Public Const TableField_NumTransAbortite As String = "NumTransAbortite"
    Public Const TableField_ValTransAbortite As String = "ValTransAbortite"
    Public Const TableField_CodStatoTrasm As String = "CodStatoTrasm"
    Public Const TableField_IDTrasm As String = "IDTrasm"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    Public Const TableField_IDPV As String = "IDPV"
    Public Const TableField_FLEsportato As String = "FLEsportato"
    Public Const TableField_CodPV As String = "CodPV"
    Public Const TableField_CodRegCassa As String = "CodRegCassa"
    Public Const TableField_DescrStatoTrasm As String = "DescrStatoTrasm"

    ''' <summary>
    ''' The caption constants are display headers, and vbCrLf splits the longer ones over two lines.
    ''' </summary>
    Public Const CaptionField_CodRegCassa As String = "Cassa"
    Public Const CaptionField_NumChiusura As String = "Num." & vbCrLf & "Chiusura"
    Public Const CaptionField_Data As String = "Data"
    Public Const CaptionField_Corrispettivo As String = "Corrispettivo"
    Public Const CaptionField_Progressivo As String = "Progressivo"
    Public Const CaptionField_ValAnnulli As String = "Val. Annulli"
    Public Const CaptionField_ValResi As String = "Val. Resi"
    Public Const CaptionField_ValSconti As String = "Val. Sconti"
    Public Const CaptionField_NumTransAbortite As String = "Num. Transazioni" & vbCrLf & "Abortite"
    Public Const CaptionField_ValTransAbortite As String = "Val. Transazioni" & vbCrLf & "Abortite"
    Public Const CaptionField_DescrStatoTrasm As String = "Stato" & vbCrLf & "Trasmissione"
    Public Const CaptionField_IDTrasm As String = "ID" & vbCrLf & "Trasmissione"

    ''' <summary>
    ''' A value type, so AddItem and UpdItem take it ByRef; that is how the generated ID and
    ''' timestamp reach the caller's variable.
    ''' </summary>
    Public Structure RegistratoreCassaEOD
        Public ID As Long
        Public IDRegCassa As Integer
        Public NumChiusura As Integer
        Public Data As Date
        Public Corrispettivo As Decimal
        Public Progressivo As Decimal
        Public ValAnnulli As Decimal
        Public ValResi As Decimal
        Public ValSconti As Decimal
        Public NumTransAbortite As Int16
        Public ValTransAbortite As Decimal
        Public CodStatoTrasm As StatoTrasm
        Public IDTrasm As Long
        ''' <summary>
        ''' Kept as Object so the value read by GetItem or returned by a procedure is handed back
        ''' unchanged to UpdItem.
        ''' </summary>
        Public TimeStamp As Object

        Public Sub SetDefault()
            ' -1 matches what the ID lookups return when nothing is found, so a failed GetItem
            ' leaves ID = -1.
            ID = -1
            IDRegCassa = -1
            NumChiusura = -1
            Data = #1/1/1900#
            Corrispettivo = 0D
            Progressivo = 0D
            ValAnnulli = 0D
            ValResi = 0D
            ValSconti = 0D
            NumTransAbortite = 0
            ValTransAbortite = 0D
            CodStatoTrasm = StatoTrasm.Nessuno
            IDTrasm = -1
        End Sub
    End Structure

    ''' <summary>
    ''' Backed by Int16. GetItem reads the column through CShort, and the write methods send the
    ''' numeric text, so TrasmessoSenzaRisposta goes out as "3".
    ''' </summary>
    Public Enum StatoTrasm As Int16
        Nessuno = 0
        Trasmesso = 1
        NonTrasmeso = 2
        TrasmessoSenzaRisposta = 3
    End Enum

    ''' <summary>
    ''' Matches register, closure number and full date-time exactly and returns -1 when the result
    ''' is Nothing.
    ''' </summary>
    Public Function GetItemID(IDRegCassa As Integer, NumChiusura As Integer, Data As Date) As Long
        Dim MSDB As New MSSqlServer

        ' The date is written as yyyyMMdd HH:mm:ss in 24-hour time, so the match is to the whole
        ' second and any fraction in Data is left out of the text.
        Dim sQry As String = String.Format("SELECT TOP 1 IDREgCassaEOD FROM RegistratoreCassa_EOD WHERE IDRegCassa = {0} AND NumChiusura = {1} AND Data = '{2:yyyyMMdd HH:mm:ss}'", IDRegCassa, NumChiusura, Data)
        Dim Result As Object = MSDB.ExecuteScalar(sQry, _DBConn)

        Dim ID As Long = -1
        If Result IsNot Nothing Then ID = CLng(Result)

        Return ID
    End Function

    ''' <summary>
    ''' Looks up by register and calendar day, returning -1 when the result is Nothing.
    ''' </summary>
    Public Function GetItemIDTemporaneo(IDRegCassa As Integer, NumChiusura As Integer, Data As Date) As Long
        Dim MSDB As New MSSqlServer

        ' The lower bound holds the day alone, which means midnight, and the 23:59:59 in the upper
        ' format is copied literally. A Data at 14:00 therefore searches its whole day. ORDER BY
        ' Data DESC makes TOP 1 the latest closure of that day.
        Dim sQry As String = String.Format("SELECT TOP 1 IDREgCassaEOD FROM RegistratoreCassa_EOD WHERE IDRegCassa = {0} AND Data BETWEEN '{1:yyyyMMdd}' AND '{1:yyyyMMdd 23:59:59}' ORDER BY Data DESC", IDRegCassa, Data)
        Dim Result As Object = MSDB.ExecuteScalar(sQry, _DBConn)

        Dim ID As Long = -1
        If Result IsNot Nothing Then ID = CLng(Result)

        Return ID
    End Function

    Public Function GetItem(IDRegCassaEOD As Long) As RegistratoreCassaEOD
        Dim sQry As String = String.Format("SELECT * FROM {0} WHERE IDRegCassaEOD = {1}", TableName, IDRegCassaEOD)

        Dim MSDB As New MSSqlServer()
        Dim Rec As SqlClient.SqlDataReader = MSDB.ExecuteReader(sQry, _DBConn, CommandBehavior.SingleResult, 360)

        Dim Item As New RegistratoreCassaEOD
        Item.SetDefault()

        ' If no row matches, the item keeps its SetDefault values.
        If Rec.Read Then
            Item.ID = CLng(Rec(TableField_ID))
            Item.IDRegCassa = CInt(Rec(TableField_IDRegCassa))
            Item.NumChiusura = CInt(Rec(TableField_NumChiusura))
            Item.Data = CDate(Rec(TableField_Data))
            Item.Corrispettivo = CDec(Rec(TableField_Corrispettivo))
            Item.Progressivo = CDec(Rec(TableField_Progressivo))
            Item.ValAnnulli = CDec(Rec(TableField_ValAnnulli))
            Item.ValResi = CDec(Rec(TableField_ValResi))
            Item.ValSconti = CDec(Rec(TableField_ValSconti))
            Item.NumTransAbortite = CShort(Rec(TableField_NumTransAbortite))
            Item.ValTransAbortite = CDec(Rec(TableField_ValTransAbortite))
            ' The column is read as Int16 and then cast to the enum; the cast does no range check,
            ' so a stored number outside 0–3 passes through as is.
            Item.CodStatoTrasm = CType(CShort(Rec(TableField_CodStatoTrasm)), StatoTrasm)
            Item.IDTrasm = CLng(Rec(TableField_IDTrasm))
            Item.TimeStamp = Rec(TableField_TimeStampCol)
        End If

        ' The reader is closed before returning because the next call reuses the same connection.
        Rec.Close()

        Return Item
    End Function

    Public Sub AddItem(ByRef Item As RegistratoreCassaEOD)
        ' The constructor marks @TimeStampCol and @IDRegCassaEOD as the parameters whose results
        ' come back through TimeStampFieldValue and IDFieldValue; the Nothing and -1 at the end of
        ' ParametersValue fill their slots.
        Dim StoreProc As New MSSqlServer.StoredProcedureProperty("uspInsRegCassaEOD", "@TimeStampCol", "@IDRegCassaEOD")
        ' Names pair with ParametersValue by position, so any added parameter goes at the same
        ' index in both arrays.
        StoreProc.ParametersName = New String() {"@IDRegCassa", "@NumChiusura", "@Data", "@Corrispettivo", "@Progressivo", "@ValAnnulli", "@ValResi", "@ValSconti", "@NumTransAbortite", "@ValTransAbortite", "@CodStatoTrasm",
                                    "@IDTrasm", "@TimeStampCol", "@IDRegCassaEOD"}
        ' ToString("D") sends the state as digits, so Trasmesso becomes "1" rather than its name.
        StoreProc.ParametersValue = New Object() {Item.IDRegCassa, Item.NumChiusura, Item.Data, Item.Corrispettivo, Item.Progressivo, Item.ValAnnulli, Item.ValResi, Item.ValSconti, Item.NumTransAbortite, Item.ValTransAbortite, Item.CodStatoTrasm.ToString("D"),
                                  Item.IDTrasm, Nothing, -1}

        Dim MSDB As New MSSqlServer()
        MSDB.ExecStoredProcedure(StoreProc, _DBConn, MSSqlServer.ReturnValueType.NoReturnValue, 360)

        ' After this the structure holds the stored ID and current timestamp and can go straight
        ' to UpdItem.
        Item.ID = CInt(StoreProc.IDFieldValue)
        Item.TimeStamp = StoreProc.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As RegistratoreCassaEOD)
        ' No ID parameter is named because the row's ID is already sent as input; only the new
        ' timestamp comes back.
        Dim StoreProc As New MSSqlServer.StoredProcedureProperty("uspUpdRegCassaEOD", "@TimeStampCol", Nothing)
        StoreProc.ParametersName = New String() {"@IDRegCassaEOD", "@IDRegCassa", "@NumChiusura", "@Data", "@Corrispettivo", "@Progressivo", "@ValAnnulli", "@ValResi", "@ValSconti", "@NumTransAbortite", "@ValTransAbortite",
                                        "@CodStatoTrasm", "@IDTrasm", "@OriginalTimeStampCol", "@TimeStampCol"}
        ' Item.TimeStamp goes in as @OriginalTimeStampCol, and the value returned below replaces
        ' it, so repeated updates on one structure always send the latest timestamp.
        StoreProc.ParametersValue = New Object() {Item.ID, Item.IDRegCassa, Item.NumChiusura, Item.Data, Item.Corrispettivo, Item.Progressivo, Item.ValAnnulli, Item.ValResi, Item.ValSconti, Item.NumTransAbortite, Item.ValTransAbortite,
                                    Item.CodStatoTrasm.ToString("D"), Item.IDTrasm, Item.TimeStamp, Nothing}

        Dim MSDB As New MSSqlServer()
        MSDB.ExecStoredProcedure(StoreProc, _DBConn, MSSqlServer.ReturnValueType.NoReturnValue, 360)

        Item.TimeStamp = StoreProc.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Filter and Sort are inserted verbatim as SQL using the view's column names. For example,
    ''' Filter "IDRegCassa = 3" with Sort "Data DESC" gives SELECT * FROM viewRegistratoreCassa_EOD
    ''' WHERE IDRegCassa = 3 ORDER BY Data DESC.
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
    ''' Writes 1 to FLEsportato in the base table; no method in this class clears it.
    ''' </summary>
    Public Sub SetExportFlag(IDRegCassaEOD As Long)
        Dim MSDB As MSSqlServer = New MSSqlServer()
        MSDB.ExecuteNonQuery(String.Format("UPDATE {0} SET FLEsportato = 1 WHERE IDRegCassaEOD = {1}", TableName, IDRegCassaEOD), _DBConn, 30)
    End Sub

    ''' <summary>
    ''' Each instance opens its own connection here and holds it until Dispose.
    ''' </summary>
    Public Sub New(DBParams As MSSqlServer.DBParameters)
        MyBase.New()

        Dim MSDB As New MSSqlServer
        _DBConn = MSDB.OpenDBConn(DBParams, 400S, 120S)
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag makes repeated Dispose calls do nothing; after the first, _DBConn is Nothing
        ' and later method calls pass Nothing as the connection.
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
