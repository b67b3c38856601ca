' Reads and writes rows of the HoReCa_Reparto table through one SQL Server connection that the
' constructor opens and Dispose closes. GetItem fills a HoReCaReparto value from the view,
' CheckItem validates it, and AddItem, UpdItem and DelItem hand it to stored procedures. AddItem
' and UpdItem write the new ID and timestamp back into the caller's value by reference. UpdItem
' and DelItem send the timestamp last read, so the value returned by one write should be the one
' used for the next. GetItemID and GetItemID_ByDescr look a row up by code or by description
' within an IDPV, and can insert it through AddItem when it is missing.
Imports TPSqlServer
Imports TPSqlServer.MSSqlServer

Public Class HoReCaReparti
    Implements IDisposable

    ''' <summary>
    ''' Shared by every query and stored procedure call in the class; it stays open from New until
    ''' Dispose sets it to Nothing.
    ''' </summary>
    Private _DBConn As SqlClient.SqlConnection = Nothing

    ''' <summary>
    ''' Writes and the uniqueness check use the table. GetItem and ItemList read from the view,
    ''' which also carries the extra columns named below.
    ''' </summary>
    Public Const TableName As String = "HoReCa_Reparto"
    Public Const ViewName As String = "viewHoReCa_Reparto"

    Public Const TableField_ID As String = "IDHoReCaReparto"
    Public Const TableField_IDPV As String = "IDPV"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_FLLotterie As String = "FLLotterie"
    Public Const TableField_FLBanco As String = "FLBanco"
    Public Const TableField_FLTavoli As String = "FLTavoli"
    Public Const TableField_FLProfiloTerm1 As String = "FLProfiloTerm1"
    Public Const TableField_FLProfiloTerm2 As String = "FLProfiloTerm2"
    Public Const TableField_FLProfiloTerm3 As String = "FLProfiloTerm3"
    Public Const TableField_IDAliquotaIVAVendita As String = "IDAliquotaIVAVendita"
    Public Const TableField_IDAliquotaIVAMescita As String = "IDAliquotaIVAMescita"
    Public Const TableField_TastoCodDimensione As String = "TastoCodDimensione"
    Public Const TableField_TastoColoreSfondo As String = "TastoColoreSfondo"
    Public Const TableField_TastoColoreCarattere As String = "TastoColoreCarattere"
    Public Const TableField_TastoFontFLPredefinito As String = "TastoFontFLPredefinito"
    Public Const TableField_TastoFontSize As String = "TastoFontSize"
    Public Const TableField_TastoFontName As String = "TastoFontName"
    Public Const TableField_TastoFontFLGrassetto As String = "TastoFontFLGrassetto"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    ''' <summary>
    ''' Column names that GetItem does not read and that the insert and update do not send.
    ''' </summary>
    Public Const TableField_CodRepartoCassa As String = "CodRepartoCassa"
    Public Const TableField_CodAliquotaIVAVendita As String = "CodAliquotaIVAVendita"
    Public Const TableField_AliquotaIVAVendita As String = "AliquotaIVAVendita"
    Public Const TableField_CodAliquotaIVAMescita As String = "CodAliquotaIVAMescita"
    Public Const TableField_AliquotaIVAMescita As String = "AliquotaIVAMescita"
    Public Const TableField_CodPV As String = "CodPV"
    Public Const TableField_DescrPV As String = "DescrPV"

    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_Descrizione As String = "Descrizione"
    Public Const CaptionField_CodPV As String = "Codice P.V."
    Public Const CaptionField_DescrPV As String = "Descr. P.V."

    ''' <summary>
    ''' One row in memory. An ID of -1 marks a value not yet saved: CheckUniqueItemCod then skips
    ''' the self-exclusion, and AddItem replaces the -1 with the new key.
    ''' </summary>
    Public Structure HoReCaReparto
        Dim ID As Integer
        Dim IDPV As Integer
        Dim Codice As String
        Dim Descrizione As String
        Dim Lotterie As Boolean
        Dim Banco As Boolean
        Dim Tavoli As Boolean
        Dim ProfiloTerm1 As Boolean
        Dim ProfiloTerm2 As Boolean
        Dim ProfiloTerm3 As Boolean
        Dim IDAliquotaIVAVendita As Integer
        Dim IDAliquotaIVAMescita As Integer
        ''' <summary>
        ''' Sent to the stored procedures as its numeric text, so Medio travels as "2".
        ''' </summary>
        Dim TastoCodDimensione As DimensioneTasto
        Dim TastoColoreSfondo As Integer
        Dim TastoColoreCarattere As Integer
        Dim TastoFontFLPredefinito As Boolean
        ''' <summary>
        ''' GetItem converts with CByte, so the stored value must fit in 0 to 255.
        ''' </summary>
        Dim TastoFontSize As Byte
        Dim TastoFontName As String
        Dim TastoFontFLGrassetto As Boolean
        ''' <summary>
        ''' Kept as an opaque Object. It comes from the row and is handed back unchanged to UpdItem
        ''' and DelItem.
        ''' </summary>
        Dim TimeStamp As Object
        '---------------------------------------------------------------------------------------------------
        Public Sub SetDefault()
            ID = -1
            IDPV = -1
            Codice = String.Empty
            Descrizione = String.Empty
            Lotterie = False
            Banco = False
            Tavoli = False
            ProfiloTerm1 = False
            ProfiloTerm2 = False
            ProfiloTerm3 = False
            IDAliquotaIVAVendita = -1
            IDAliquotaIVAMescita = -1
            TastoCodDimensione = DimensioneTasto.Medio
            TastoColoreSfondo = 16777215
            TastoColoreCarattere = 0
            TastoFontFLPredefinito = True
            TastoFontSize = 8
            TastoFontName = "Arial"
            TastoFontFLGrassetto = True
            TimeStamp = Nothing
        End Sub
    End Structure

    Public Enum CheckItemResult
        OK
        CodiceObbligatorio
        CodiceNonUnivoco
        DescrizioneObbligatoria
    End Enum

    Public Enum DimensioneTasto As Short
        Piccolo = 1
        Medio = 2
        Grande = 3
    End Enum
    '------------------------------------------------------------------------------------------------------------------
    Private Function CheckUniqueItemCod(Codice As String, IDPV As Integer, ItemID As Integer) As Boolean
        Dim SQLQuery As String

        If ItemID = -1 Then
            SQLQuery = String.Format("SELECT COUNT(*) FROM {0} WHERE IDPV = {1} AND Codice = '{2}'",
                                     TableName, IDPV, Codice.Trim().Replace("'", "''"))
        Else
            SQLQuery = String.Format("SELECT COUNT(*) FROM {0} WHERE IDHoReCaReparto <> {1} AND IDPV = {2} AND Codice = '{3}'",
                                     TableName, ItemID, IDPV, Codice.Trim().Replace("'", "''"))
        End If
        Dim SQLServer As New MSSqlServer

        ' COUNT(*) always yields one number, so CInt is applied directly without a Nothing check.
        Return (CInt(SQLServer.ExecuteScalar(SQLQuery, _DBConn)) = 0)
    End Function
    '------------------------------------------------------------------------------------------------------------------
    Public Function GetItemID(ByVal IDPV As Integer, ByVal Codice As String, Optional ByVal Descrizione As String = Nothing, Optional MakeItem As Boolean = False) As Integer
        Dim ItemID As Integer = -1

        Dim ItemRepartoID As Object

        Dim SQLServer As New MSSqlServer

        ' Single quotes are doubled so a code like O'Neil still matches as text.
        Dim SQLQuery As String = String.Format("SELECT {0} FROM {1} WHERE {2} = {3} AND {4} = '{5}'",
                                               TableField_ID, TableName, TableField_IDPV, IDPV, TableField_Codice, If(Codice, String.Empty).Replace("'", "''"))

        ItemRepartoID = SQLServer.ExecuteScalar(SQLQuery, _DBConn)

        ' When the lookup gives Nothing, no row matched and ItemID keeps -1.
        If Not ItemRepartoID Is Nothing Then
            ItemID = CInt(ItemRepartoID)
        End If

        If ItemID = -1 AndAlso MakeItem Then
            Dim ItemReparto As HoReCaReparto
            ItemReparto.SetDefault()

            ItemReparto.IDPV = IDPV
            ItemReparto.Codice = If(Codice, String.Empty)
            If String.IsNullOrEmpty(Descrizione) Then
                ' With no description, the code is reused as one. For example, Codice "05" gives
                ' "Reparto 05".
                ItemReparto.Descrizione = "Reparto " & Codice
            Else
                ItemReparto.Descrizione = Descrizione.Trim
            End If
            Me.AddItem(ItemReparto)

            ' AddItem takes the structure ByRef, so after the call its ID holds the key created by
            ' the insert.
            ItemID = ItemReparto.ID

        End If

        Return ItemID
    End Function

    ''' <summary>
    ''' Unlike GetItemID, a missing description is always inserted. The new row gets the two VAT
    ''' rate IDs and an empty code left by SetDefault. A blank description returns -1 before any
    ''' query runs.
    ''' </summary>
    Public Function GetItemID_ByDescr(ByVal IDPV As Integer, ByVal Descrizione As String, ByVal IDAliquotaIVAMescita As Integer, ByVal IDAliquotaIVAVendita As Integer) As Integer

        If String.IsNullOrWhiteSpace(Descrizione) Then
            Return -1
        End If

        Dim ItemRepartoID As Object
        Dim SQLServer As New MSSqlServer

        Dim SQLQuery As String = String.Format("SELECT {0} FROM {1} WHERE {2} = {3} AND {4} = '{5}'",
                                                   TableField_ID, TableName, TableField_IDPV, IDPV, TableField_Descrizione, Descrizione.Trim.Replace("'", "''"))

        ItemRepartoID = SQLServer.ExecuteScalar(SQLQuery, _DBConn)

        Dim ItemID = If(ItemRepartoID Is Nothing, -1, CInt(ItemRepartoID))

        If ItemID = -1 Then
            Dim ItemReparto As HoReCaReparto
            ItemReparto.SetDefault()

            ItemReparto.IDPV = IDPV

            ItemReparto.Descrizione = Descrizione.Trim
            ItemReparto.IDAliquotaIVAMescita = IDAliquotaIVAMescita
            ItemReparto.IDAliquotaIVAVendita = IDAliquotaIVAVendita

            Me.AddItem(ItemReparto)

            ItemID = ItemReparto.ID
        End If

        Return ItemID
    End Function
    '------------------------------------------------------------------------------------------------------------------
    Public Function GetItem(ByVal IDHoReCaReparto As Integer) As HoReCaReparto
        Dim Item As HoReCaReparto


        Dim SQLQuery As String = String.Format("SELECT * FROM {0} WHERE IDHoReCaReparto = {1}",
                                               ViewName, IDHoReCaReparto)

        Dim SQLServer As New MSSqlServer
        Dim DRItem As SqlClient.SqlDataReader

        DRItem = SQLServer.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)

        Item.SetDefault()
        If DRItem.Read Then
            Item.ID = DRItem.Item(TableField_ID)
            Item.IDPV = DRItem.Item(TableField_IDPV)
            Item.Codice = DRItem.Item(TableField_Codice).ToString
            Item.Descrizione = DRItem.Item(TableField_Descrizione).ToString
            Item.Lotterie = CBool(DRItem.Item(TableField_FLLotterie))
            Item.Banco = CBool(DRItem.Item(TableField_FLBanco))
            Item.Tavoli = CBool(DRItem.Item(TableField_FLTavoli))
            Item.ProfiloTerm1 = CBool(DRItem.Item(TableField_FLProfiloTerm1))
            Item.ProfiloTerm2 = CBool(DRItem.Item(TableField_FLProfiloTerm2))
            Item.ProfiloTerm3 = CBool(DRItem.Item(TableField_FLProfiloTerm3))
            Item.IDAliquotaIVAVendita = DRItem.Item(TableField_IDAliquotaIVAVendita)
            Item.IDAliquotaIVAMescita = DRItem.Item(TableField_IDAliquotaIVAMescita)
            Item.TastoCodDimensione = DRItem.Item(TableField_TastoCodDimensione)
            Item.TastoColoreSfondo = DRItem.Item(TableField_TastoColoreSfondo)
            Item.TastoColoreCarattere = DRItem.Item(TableField_TastoColoreCarattere)
            Item.TastoFontFLPredefinito = CBool(DRItem.Item(TableField_TastoFontFLPredefinito))
            Item.TastoFontSize = CByte(DRItem.Item(TableField_TastoFontSize))
            Item.TastoFontName = DRItem.Item(TableField_TastoFontName).ToString
            Item.TastoFontFLGrassetto = CBool(DRItem.Item(TableField_TastoFontFLGrassetto))
            ' This must be stored for a later UpdItem or DelItem of the same row.
            Item.TimeStamp = DRItem.Item(TableField_TimeStampCol)
        End If
        ' Closed before returning so the shared connection is free for the next command; ADO.NET
        ' allows one open reader per connection by default.
        DRItem.Close()

        Return Item
    End Function

    ''' <summary>
    ''' Names and values are parallel arrays: each value sits at the same index as its parameter
    ''' name. The last two entries fill the output parameters given to the constructor, which return
    ''' the timestamp and the new ID.
    ''' </summary>
    Public Sub AddItem(ByRef Item As HoReCaReparto)

        Dim SQLStoredProcedure As New StoredProcedureProperty("uspInsHoReCaReparto", "@TimeStampCol", "@IDHoReCaReparto")

        With SQLStoredProcedure
            .ParametersName = {"@IDPV", "@Codice", "@Descrizione", "@FLLotterie", "@FLBanco", "@FLTavoli",
                               "@FLProfiloTerm1", "@FLProfiloTerm2", "@FLProfiloTerm3",
                               "@IDAliquotaIVAVendita", "@IDAliquotaIVAMescita", "@TastoCodDimensione",
                               "@TastoColoreSfondo", "@TastoColoreCarattere", "@TastoFontFLPredefinito",
                               "@TastoFontSize", "@TastoFontName", "@TastoFontFLGrassetto", "@TimeStampCol", "@IDHoReCaReparto"}
            .ParametersValue = {Item.IDPV, Item.Codice, Item.Descrizione, Item.Lotterie, Item.Banco, Item.Tavoli,
                                Item.ProfiloTerm1, Item.ProfiloTerm2, Item.ProfiloTerm3,
                                Item.IDAliquotaIVAVendita, Item.IDAliquotaIVAMescita, Item.TastoCodDimensione.ToString("D"),
                                Item.TastoColoreSfondo, Item.TastoColoreCarattere, Item.TastoFontFLPredefinito,
                                Item.TastoFontSize, Item.TastoFontName, Item.TastoFontFLGrassetto, Nothing, -1}
        End With

        Dim SQLServer As New MSSqlServer

        SQLServer.ExecStoredProcedure(SQLStoredProcedure, _DBConn, , 360)

        ' Read back after execution; these writes reach the caller because Item is ByRef.
        Item.ID = SQLStoredProcedure.IDFieldValue
        Item.TimeStamp = SQLStoredProcedure.TimeStampFieldValue

    End Sub

    Public Sub UpdItem(ByRef Item As HoReCaReparto)
        Dim SQLStoredProcedure As New StoredProcedureProperty("uspUpdHoReCaReparto", "@TimeStampCol", Nothing)

        With SQLStoredProcedure
            .ParametersName = {"@IDHoReCaReparto", "@IDPV", "@Codice", "@Descrizione", "@FLLotterie", "@FLBanco", "@FLTavoli",
                               "@FLProfiloTerm1", "@FLProfiloTerm2", "@FLProfiloTerm3",
                               "@IDAliquotaIVAVendita", "@IDAliquotaIVAMescita", "@TastoCodDimensione",
                               "@TastoColoreSfondo", "@TastoColoreCarattere", "@TastoFontFLPredefinito",
                               "@TastoFontSize", "@TastoFontName", "@TastoFontFLGrassetto", "@OriginalTimeStampCol", "@TimeStampCol"}
            .ParametersValue = {Item.ID, Item.IDPV, Item.Codice, Item.Descrizione, Item.Lotterie, Item.Banco, Item.Tavoli,
                                Item.ProfiloTerm1, Item.ProfiloTerm2, Item.ProfiloTerm3,
                                Item.IDAliquotaIVAVendita, Item.IDAliquotaIVAMescita, Item.TastoCodDimensione.ToString("D"),
                                Item.TastoColoreSfondo, Item.TastoColoreCarattere, Item.TastoFontFLPredefinito,
                                Item.TastoFontSize, Item.TastoFontName, Item.TastoFontFLGrassetto, Item.TimeStamp, Nothing}
        End With

        Dim SQLServer As New MSSqlServer

        SQLServer.ExecStoredProcedure(SQLStoredProcedure, _DBConn, , 360)

        Item.TimeStamp = SQLStoredProcedure.TimeStampFieldValue


    End Sub

    ''' <summary>
    ''' Sends only the key and the timestamp last read. The structure is not changed afterwards.
    ''' </summary>
    Public Sub DelItem(ByRef Item As HoReCaReparto)
        Dim SQLStoredProcedure As New StoredProcedureProperty("uspDelHoReCaReparto", Nothing, Nothing)

        With SQLStoredProcedure
            .ParametersName = {"@IDHoReCaReparto", "@TimeStampCol"}
            .ParametersValue = {Item.ID, Item.TimeStamp}
        End With

        Dim SQLServer As New MSSqlServer

        SQLServer.ExecStoredProcedure(SQLStoredProcedure, _DBConn, , 360)

    End Sub

    ''' <summary>
    ''' Builds the SELECT text from its parts. Fields are joined with commas, and Filter and Sort
    ''' are appended verbatim as SQL. For example, Fields {"Codice","Descrizione"}, Filter "IDPV =
    ''' 3" and Sort "Codice" give "SELECT Codice,Descrizione FROM viewHoReCa_Reparto WHERE IDPV = 3
    ''' ORDER BY Codice".
    ''' </summary>
    Public Function ItemList(Optional Fields() As String = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable

        Dim SQLQuery As String = "SELECT {0} FROM {1}"
        ' A null or empty field list selects every column of the view.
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

        Dim SQLServer As New MSSqlServer

        Return SQLServer.GetDataTable(SQLQuery, _DBConn, TableField_ID, 360)
    End Function

    ''' <summary>
    ''' Returns the first failed rule in order: blank code, duplicate code, blank description. A
    ''' blank code returns before any database query. A row with a duplicate code and an empty
    ''' description reports CodiceNonUnivoco.
    ''' </summary>
    Public Function CheckItem(ByRef Item As HoReCaReparto) As CheckItemResult

        If String.IsNullOrWhiteSpace(Item.Codice) Then Return CheckItemResult.CodiceObbligatorio
        If Not Me.CheckUniqueItemCod(Item.Codice, Item.IDPV, Item.ID) Then Return CheckItemResult.CodiceNonUnivoco
        If String.IsNullOrWhiteSpace(Item.Descrizione) Then Return CheckItemResult.DescrizioneObbligatoria

        Return CheckItemResult.OK
    End Function

    ''' <summary>
    ''' Returns the stored procedure's result for one IDPV as a DataTable; its columns come from the
    ''' procedure, not from the constants above.
    ''' </summary>
    Public Function ItemListExports(IDPV As Integer) As DataTable

        Dim SQLStoredProcedure As New StoredProcedureProperty("uspGetElencoHoReCaRepartiExport", Nothing, Nothing)

        SQLStoredProcedure.ParametersName = {"@IDPV"}
        SQLStoredProcedure.ParametersValue = {IDPV}

        Dim SQLServer As New MSSqlServer

        Return SQLServer.GetDataTable(SQLStoredProcedure, _DBConn)
    End Function
    '------------------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal DBParams As DBParameters)
        Dim SQLServer As New MSSqlServer

        _DBConn = SQLServer.OpenDBConn(DBParams, 400, 120)
    End Sub
    '------------------------------------------------------------------------------------------------------------------
    Private disposedValue As Boolean

    ''' <summary>
    ''' Only the first call with disposing True releases the connection. A call with disposing False
    ''' still marks the object disposed.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' The connection is closed and released whatever its state; disposedValue is set
                ' either way, so later calls do nothing.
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
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub


End Class
