Option Explicit On
Option Strict On

Imports TPSqlServer
Imports System.Data.SqlClient
Imports TPCommon


''' <summary>
''' Reads and writes the rows that link a supplier (IDFornitore) to a sales point (IDPV), along with
''' their delivery days, purchase-document cost, discount and transport figures, and
''' order-transmission settings for mail or FTP. One row travels as a FornitorePuntoVendita
''' structure: GetItem fills it from the table, ItemList returns a DataTable from the view, and
''' AddItem, UpdItem and DelItem pass it to stored procedures. All calls share the single
''' SqlConnection in _DBConn, which the parameterised constructor or InitDBConn must open first and
''' Dispose closes. UpdItem and DelItem send the TimeStamp the structure holds, and only GetItem,
''' AddItem and UpdItem set that value. Item2DataRow and DataRow2Item copy the same fields between
''' the structure and a DataRow, leaving out the timestamp.
''' </summary>
Public Class FornitorePuntiVendita
    Implements IDisposable

#Region " Enum "
    ''' <summary>
    ''' Days combine as bits, so one integer column holds any set of days; Monday plus Friday is 1 +
    ''' 16 = 17, and Nessuno (0) means no day is set.
    ''' </summary>
    <Flags> Enum GiorniConsegna As Integer
        Nessuno = 0
        Lunedi = 1
        Martedi = 2
        Mercoledi = 4
        Giovedi = 8
        Venerdi = 16
        Sabato = 32
        Domenica = 64
    End Enum

    ''' <summary>
    ''' AddItem, UpdItem and Item2DataRow send this value as its number in text form through
    ''' ToString("D"), so FTP goes out as "2", not "FTP".
    ''' </summary>
    Enum TipoTrasmOrdine As Integer
        OnlyExport = 0
        Mail = 1
        FTP = 2
    End Enum

    ''' <summary>
    ''' OK is the only member, and CheckItem returns it.
    ''' </summary>
    Enum CheckItemResult As Integer
        OK
    End Enum
#End Region

#Region " Structures "
    ''' <summary>
    ''' Holds one supplier/sales-point row in memory. The field names follow the TableField_
    ''' constants, apart from ID, which maps to IDPVForn. TimeStamp is an Object because it only
    ''' carries the column value from a read back to UpdItem or DelItem.
    ''' </summary>
    Public Structure FornitorePuntoVendita
        Public ID As Long
        Public IDFornitore As Integer
        Public IDPV As Integer
        Public CodIDMercato As String
        Public GiorniConsegna As GiorniConsegna

        Public DocAcqCostoAggPerc As Decimal
        Public DocAcqCostoAggVal As Decimal
        Public DocAcqScontoPerc As Decimal
        Public DocAcqScontoVal As Decimal
        Public DocAcqSpeseTrasportoPerc As Decimal
        Public DocAcqSpeseTrasportoVal As Decimal

        Public FLOrdinePezzi As Boolean

        Public CodTipoTrasmOrdine As TipoTrasmOrdine
        Public Ordini_IndirizzoMail As String
        Public Ordini_FTPCheckUploadSize As Boolean
        Public Ordini_FTPNumRetry As Byte
        Public Ordini_FTPOverwrite As Boolean
        Public Ordini_FTPPassive As Boolean
        Public Ordini_FTPServerAddress As String
        Public Ordini_FTPServerRoot As String
        Public Ordini_FTPUserName As String
        Public Ordini_FTPUserPwd As String
        Public Ordini_FTPTimeOut As Short

        Public TimeStamp As Object

        ''' <summary>
        ''' A New structure has Nothing strings and zero IDs, so GetItem and DataRow2Item call this
        ''' first. ID = -1 is the same value GetItemID returns when no row matches, and it marks an
        ''' item that has not been read. TimeStamp is left as it is.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            IDFornitore = -1
            IDPV = -1
            CodIDMercato = String.Empty

            GiorniConsegna = FornitorePuntiVendita.GiorniConsegna.Nessuno

            DocAcqCostoAggPerc = 0
            DocAcqCostoAggVal = 0
            DocAcqScontoPerc = 0
            DocAcqScontoVal = 0
            DocAcqSpeseTrasportoPerc = 0
            DocAcqSpeseTrasportoVal = 0

            FLOrdinePezzi = False

            CodTipoTrasmOrdine = FornitorePuntiVendita.TipoTrasmOrdine.OnlyExport
            Ordini_IndirizzoMail = String.Empty
            ' The FTP defaults are upload size check, overwrite and passive mode all on, 3 retries
            ' and a timeout of 60; a new row gets these unless the caller changes them.
            Ordini_FTPCheckUploadSize = True
            Ordini_FTPNumRetry = 3
            Ordini_FTPOverwrite = True
            Ordini_FTPPassive = True
            Ordini_FTPServerAddress = String.Empty
            Ordini_FTPServerRoot = String.Empty
            Ordini_FTPUserName = String.Empty
            Ordini_FTPUserPwd = String.Empty
            Ordini_FTPTimeOut = 60

        End Sub
    End Structure
#End Region

#Region " Constants "
    ''' <summary>
    ''' GetItemID, GetItemCodIDMercato and GetItem query this table directly, while ItemList reads
    ''' ViewName, which adds the supplier and sales-point columns listed below.
    ''' </summary>
    Public Const TableName As String = "Fornitore_PuntoVendita"
    Public Const ViewName As String = "viewFornitore_PuntoVendita"

    Public Const TableField_ID As String = "IDPVForn"
    Public Const TableField_IDFornitore As String = "IDFornitore"
    Public Const TableField_IDPV As String = "IDPV"
    Public Const TableField_GiorniConsegna As String = "GiorniConsegna"

    Public Const TableField_DocAcqCostoAggPerc As String = "DocAcqCostoAggPerc"
    Public Const TableField_DocAcqCostoAggVal As String = "DocAcqCostoAggVal"
    Public Const TableField_DocAcqScontoPerc As String = "DocAcqScontoPerc"
    Public Const TableField_DocAcqScontoVal As String = "DocAcqScontoVal"
    Public Const TableField_DocAcqSpeseTrasportoPerc As String = "DocAcqSpeseTrasportoPerc"
    Public Const TableField_DocAcqSpeseTrasportoVal As String = "DocAcqSpeseTrasportoVal"

    Public Const TableField_Ordini_IndirizzoMail As String = "Ordini_IndirizzoMail"
    Public Const TableField_FLOrdinePezzi As String = "FLOrdinePezzi"
    Public Const TableField_CodTipoTrasmOrdine As String = "CodTipoTrasmOrdine"
    Public Const TableField_Ordini_FTPCheckUploadSize As String = "Ordini_FTPCheckUploadSize"
    Public Const TableField_Ordini_FTPNumRetry As String = "Ordini_FTPNumRetry"
    Public Const TableField_Ordini_FTPOverwrite As String = "Ordini_FTPOverwrite"
    Public Const TableField_Ordini_FTPPassive As String = "Ordini_FTPPassive"
    Public Const TableField_Ordini_FTPServerAddress As String = "Ordini_FTPServerAddress"
    Public Const TableField_Ordini_FTPServerRoot As String = "Ordini_FTPServerRoot"
    Public Const TableField_Ordini_FTPUserName As String = "Ordini_FTPUserName"
    Public Const TableField_Ordini_FTPUserPwd As String = "Ordini_FTPUserPwd"
    Public Const TableField_Ordini_FTPTimeOut As String = "Ordini_FTPTimeOut"

    Public Const TableField_CodIDMercato As String = "CodIDMercato"

    ''' <summary>
    ''' Of the columns from here down, GetItem reads only TimeStampCol. Item2DataRow writes only
    ''' DescrTipoTrasmOrdine, looked up from the transmission-type table.
    ''' </summary>
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    Public Const TableField_CodForn As String = "CodForn"
    Public Const TableField_DescrForn As String = "DescrForn"
    Public Const TableField_CodPrioritaForn As String = "CodPrioritaForn"
    Public Const TableField_CodPV As String = "CodPV"
    Public Const TableField_DescrPV As String = "DescrPV"
    Public Const TableField_OrdiniMF_PercCorrettiva As String = "OrdiniMF_PercCorrettiva"
    Public Const TableField_DescrTipoTrasmOrdine As String = "DescrTipoTrasmOrdine"
    Public Const TableField_CodTipoFileOrdini As String = "CodTipoFileOrdini"
    Public Const TableField_PathFileOrdini As String = "PathFileOrdini"
    Public Const TableField_FileOrdini As String = "FileOrdini"


    ''' <summary>
    ''' Column headings with vbCrLf inside them show on two lines, for example "Codice" above
    ''' "Fornitore".
    ''' </summary>
    Public Const CaptionField_CodForn As String = "Codice" & vbCrLf & "Fornitore"
    Public Const CaptionField_DescrForn As String = "Descrizione" & vbCrLf & "Fornitore"
    Public Const CaptionField_CodPrioritaForn As String = "Priorità" & vbCrLf & "Fornitore"
    Public Const CaptionField_CodPV As String = "Codice" & vbCrLf & "Punto Vendita"
    Public Const CaptionField_DescrPV As String = "Descrizione" & vbCrLf & "Punto Vendita"
    Public Const CaptionField_DescrTipoTrasmOrdine As String = "Modalità" & vbCrLf & "Trasm. Ordine"
    Public Const CaptionField_CodIDMercato As String = "Codice Mercato"
    Public Const CaptionField_OrdiniMF_PercCorrettiva As String = "% Correzione" & vbCrLf & "Listini"

#End Region

    ''' <summary>
    ''' Stays Nothing after the parameterless constructor and after Dispose. Every query method
    ''' passes it as it stands, so one of the opening paths must run before any read or write.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing

    ''' <summary>
    ''' Opens the shared connection the same way the parameterised constructor does, for objects
    ''' built with New().
    ''' </summary>
    Public Sub InitDBConn(ByVal DBParams As MSSqlServer.DBParameters)
        Dim SQLS As New MSSqlServer
        _DBConn = SQLS.OpenDBConn(DBParams, 400, 120)
    End Sub

    Public Function GetItemID(ByVal IDFornitore As Integer, ByVal IDPV As Integer) As Long
        ' The two integers go straight into the SQL text. Since the table is searched by the
        ' supplier/sales-point pair, the first IDPVForn returned is used.
        Dim Query As String = String.Format("SELECT {0} FROM {1} WHERE IDFornitore = {2} AND IDPV = {3}", TableField_ID, TableName, IDFornitore, IDPV)
        Dim SQLS As New MSSqlServer
        Dim ResObj As Object = SQLS.ExecuteScalar(Query, _DBConn)

        ' A result of Nothing is treated as no link, and -1 matches the default ID from
        ' SetDefault.
        If ResObj Is Nothing Then
            Return -1
        Else
            Return CLng(ResObj)
        End If

    End Function

    Public Function GetItemCodIDMercato(ByVal IDFornitore As Integer, ByVal IDPV As Integer) As String
        Dim Query As String = String.Format("SELECT {0} FROM {1} WHERE IDFornitore = {2} AND IDPV = {3}", TableField_CodIDMercato, TableName, IDFornitore, IDPV)
        Dim SQLS As New MSSqlServer
        Dim ResObj As Object = SQLS.ExecuteScalar(Query, _DBConn)

        If ResObj Is Nothing Then
            Return String.Empty
        Else
            ' Trimmed here, while GetItem stores CodIDMercato untrimmed, so the two can differ by
            ' trailing spaces.
            Return ResObj.ToString.Trim
        End If

    End Function

    Public Function GetItem(ByVal IDFornitore As Integer, ByVal IDPV As Integer) As FornitorePuntoVendita
        ' When the pair has no row, GetItemID gives -1 and the lookup by IDPVForn = -1 finds
        ' nothing, so the caller gets the SetDefault values with ID -1.
        Return GetItem(GetItemID(IDFornitore, IDPV))
    End Function

    ''' <summary>
    ''' SELECT * on the table, not the view, so only table columns are available. Every column read
    ''' below must exist there, or Item throws.
    ''' </summary>
    Public Function GetItem(ByVal IDPVForn As Long) As FornitorePuntoVendita
        Dim Query As String = String.Format("SELECT * FROM {0} WHERE IDPVForn = {1}", TableName, IDPVForn)
        Dim SQLS As New MSSqlServer
        Dim SQLDR As SqlDataReader = SQLS.ExecuteReader(Query, _DBConn, CommandBehavior.SingleResult, 360)
        Dim ReturnValue As New FornitorePuntoVendita

        ' Defaults go in before reading so that a missing row still returns a usable structure,
        ' recognised by ID = -1.
        ReturnValue.SetDefault()

        If SQLDR.Read Then
            ReturnValue.ID = CLng(SQLDR.Item(TableField_ID))
            ReturnValue.IDFornitore = CInt(SQLDR.Item(TableField_IDFornitore))
            ReturnValue.IDPV = CInt(SQLDR.Item(TableField_IDPV))

            ReturnValue.CodIDMercato = SQLDR.Item(TableField_CodIDMercato).ToString

            ReturnValue.GiorniConsegna = CType(SQLDR.Item(TableField_GiorniConsegna), GiorniConsegna)

            ReturnValue.DocAcqCostoAggPerc = CDec(SQLDR.Item(TableField_DocAcqCostoAggPerc))
            ReturnValue.DocAcqCostoAggVal = CDec(SQLDR.Item(TableField_DocAcqCostoAggVal))
            ReturnValue.DocAcqScontoPerc = CDec(SQLDR.Item(TableField_DocAcqScontoPerc))
            ReturnValue.DocAcqScontoVal = CDec(SQLDR.Item(TableField_DocAcqScontoVal))
            ReturnValue.DocAcqSpeseTrasportoPerc = CDec(SQLDR.Item(TableField_DocAcqSpeseTrasportoPerc))
            ReturnValue.DocAcqSpeseTrasportoVal = CDec(SQLDR.Item(TableField_DocAcqSpeseTrasportoVal))

            ReturnValue.FLOrdinePezzi = CBool(SQLDR.Item(TableField_FLOrdinePezzi))

            ReturnValue.CodTipoTrasmOrdine = CType(SQLDR.Item(TableField_CodTipoTrasmOrdine), TipoTrasmOrdine)
            ReturnValue.Ordini_IndirizzoMail = SQLDR.Item(TableField_Ordini_IndirizzoMail).ToString
            ReturnValue.Ordini_FTPCheckUploadSize = CBool(SQLDR.Item(TableField_Ordini_FTPCheckUploadSize))
            ReturnValue.Ordini_FTPNumRetry = CByte(SQLDR.Item(TableField_Ordini_FTPNumRetry))
            ReturnValue.Ordini_FTPOverwrite = CBool(SQLDR.Item(TableField_Ordini_FTPOverwrite))
            ReturnValue.Ordini_FTPPassive = CBool(SQLDR.Item(TableField_Ordini_FTPPassive))
            ReturnValue.Ordini_FTPServerAddress = SQLDR.Item(TableField_Ordini_FTPServerAddress).ToString
            ReturnValue.Ordini_FTPServerRoot = SQLDR.Item(TableField_Ordini_FTPServerRoot).ToString
            ReturnValue.Ordini_FTPUserName = SQLDR.Item(TableField_Ordini_FTPUserName).ToString
            ' The column is passed through Stringhe.Decode with the same key that AddItem and
            ' UpdItem give to Stringhe.Encode, so the structure holds the value before Encode and
            ' never the stored column text.
            ReturnValue.Ordini_FTPUserPwd = Stringhe.Decode(SQLDR.Item(TableField_Ordini_FTPUserPwd).ToString, "<ENCRYPTION_KEY>")
            ReturnValue.Ordini_FTPTimeOut = CShort(SQLDR.Item(TableField_Ordini_FTPTimeOut))

            ' Kept as the raw column value and handed back unchanged as @OriginalTimeStampCol in
            ' UpdItem and @TimeStampCol in DelItem.
            ReturnValue.TimeStamp = SQLDR.Item(TableField_TimeStampCol)
        End If

        ' Closing the reader frees the shared connection for the next command on _DBConn.
        SQLDR.Close()

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Builds the query from text. Fields {"CodPV","DescrPV"}, Filter "IDPV = 5" and Sort "CodForn"
    ''' give SELECT CodPV,DescrPV FROM viewFornitore_PuntoVendita WHERE IDPV = 5 ORDER BY CodForn.
    ''' Filter and Sort are appended exactly as passed.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
        Dim Query As String = "SELECT {0} FROM {1}"
        ' A Nothing or empty field array selects every view column with *.
        If Fields Is Nothing OrElse Fields.Length = 0 Then
            Query = String.Format(Query, "*", ViewName)
        Else
            Query = String.Format(Query, String.Join(",", Fields), ViewName)
        End If

        ' Whitespace-only Filter or Sort is skipped, so no empty WHERE or ORDER BY is produced.
        If Not String.IsNullOrWhiteSpace(Filter) Then
            Query &= " WHERE " & Filter
        End If

        If Not String.IsNullOrWhiteSpace(Sort) Then
            Query &= " ORDER BY " & Sort
        End If


        Dim SQLS As New MSSqlServer
        ' The IDPV and IDFornitore column names go to GetDataTable along with the query, matching
        ' the supplier/sales-point pair that identifies a row.
        Return SQLS.GetDataTable(Query, _DBConn, {TableField_IDPV, TableField_IDFornitore}, 360)
    End Function

    ''' <summary>
    ''' Item is ByRef because the new IDPVForn and timestamp are written back into the caller's
    ''' structure after the procedure runs.
    ''' </summary>
    Public Sub AddItem(ByRef Item As FornitorePuntoVendita)
        ' "@TimeStampCol" and "@IDPVForn" are given as the procedure's timestamp and ID
        ' parameters, and their results come back through TimeStampFieldValue and IDFieldValue.
        Dim SPP As New MSSqlServer.StoredProcedureProperty("uspInsFornPV", "@" & TableField_TimeStampCol, "@" & TableField_ID)

        ' Each parameter name sits at the same index as its value in ParametersValue, so adding a
        ' field means inserting it at the same position in both arrays.
        SPP.ParametersName = {"@" & TableField_IDFornitore,
                              "@" & TableField_IDPV,
                              "@" & TableField_CodIDMercato,
                              "@" & TableField_GiorniConsegna,
                              "@" & TableField_DocAcqCostoAggPerc,
                              "@" & TableField_DocAcqCostoAggVal,
                              "@" & TableField_DocAcqScontoPerc,
                              "@" & TableField_DocAcqScontoVal,
                              "@" & TableField_DocAcqSpeseTrasportoPerc,
                              "@" & TableField_DocAcqSpeseTrasportoVal,
                              "@" & TableField_FLOrdinePezzi,
                              "@" & TableField_CodTipoTrasmOrdine,
                              "@" & TableField_Ordini_IndirizzoMail,
                              "@" & TableField_Ordini_FTPCheckUploadSize,
                              "@" & TableField_Ordini_FTPNumRetry,
                              "@" & TableField_Ordini_FTPOverwrite,
                              "@" & TableField_Ordini_FTPPassive,
                              "@" & TableField_Ordini_FTPServerAddress,
                              "@" & TableField_Ordini_FTPServerRoot,
                              "@" & TableField_Ordini_FTPUserName,
                              "@" & TableField_Ordini_FTPUserPwd,
                              "@" & TableField_Ordini_FTPTimeOut,
                              "@" & TableField_TimeStampCol,
                              "@" & TableField_ID}

        SPP.ParametersValue = {Item.IDFornitore,
                               Item.IDPV,
                               Item.CodIDMercato,
                               Item.GiorniConsegna,
                               Item.DocAcqCostoAggPerc,
                               Item.DocAcqCostoAggVal,
                               Item.DocAcqScontoPerc,
                               Item.DocAcqScontoVal,
                               Item.DocAcqSpeseTrasportoPerc,
                               Item.DocAcqSpeseTrasportoVal,
                               Item.FLOrdinePezzi,
                               Item.CodTipoTrasmOrdine.ToString("D"),
                               Item.Ordini_IndirizzoMail,
                               Item.Ordini_FTPCheckUploadSize,
                               Item.Ordini_FTPNumRetry,
                               Item.Ordini_FTPOverwrite,
                               Item.Ordini_FTPPassive,
                               Item.Ordini_FTPServerAddress,
                               Item.Ordini_FTPServerRoot,
                               Item.Ordini_FTPUserName,
                               Stringhe.Encode(Item.Ordini_FTPUserPwd, "<ENCRYPTION_KEY>"),
                               Item.Ordini_FTPTimeOut,
                               Nothing,
                               -1}

        Dim SQLS As New MSSqlServer


        SQLS.ExecStoredProcedure(SPP, _DBConn, MSSqlServer.ReturnValueType.None, 360)


        ' The structure now carries its database ID and timestamp, so it can go straight to
        ' UpdItem or DelItem without a new GetItem.
        Item.ID = CInt(SPP.IDFieldValue)
        Item.TimeStamp = SPP.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Only the timestamp is named as a returned value here. The ID must already be in Item, coming
    ''' from GetItem or AddItem.
    ''' </summary>
    Public Sub UpdItem(ByRef Item As FornitorePuntoVendita)
        Dim SPP As New MSSqlServer.StoredProcedureProperty("uspUpdFornPV", "@" & TableField_TimeStampCol, Nothing)

        SPP.ParametersName = {"@" & TableField_ID,
                              "@" & TableField_IDFornitore,
                              "@" & TableField_IDPV,
                              "@" & TableField_CodIDMercato,
                              "@" & TableField_GiorniConsegna,
                              "@" & TableField_DocAcqCostoAggPerc,
                              "@" & TableField_DocAcqCostoAggVal,
                              "@" & TableField_DocAcqScontoPerc,
                              "@" & TableField_DocAcqScontoVal,
                              "@" & TableField_DocAcqSpeseTrasportoPerc,
                              "@" & TableField_DocAcqSpeseTrasportoVal,
                              "@" & TableField_FLOrdinePezzi,
                              "@" & TableField_CodTipoTrasmOrdine,
                              "@" & TableField_Ordini_IndirizzoMail,
                              "@" & TableField_Ordini_FTPCheckUploadSize,
                              "@" & TableField_Ordini_FTPNumRetry,
                              "@" & TableField_Ordini_FTPOverwrite,
                              "@" & TableField_Ordini_FTPPassive,
                              "@" & TableField_Ordini_FTPServerAddress,
                              "@" & TableField_Ordini_FTPServerRoot,
                              "@" & TableField_Ordini_FTPUserName,
                              "@" & TableField_Ordini_FTPUserPwd,
                              "@" & TableField_Ordini_FTPTimeOut,
                              "@Original" & TableField_TimeStampCol,
                              "@" & TableField_TimeStampCol}

        SPP.ParametersValue = {Item.ID,
                               Item.IDFornitore,
                               Item.IDPV,
                               Item.CodIDMercato,
                               Item.GiorniConsegna,
                               Item.DocAcqCostoAggPerc,
                               Item.DocAcqCostoAggVal,
                               Item.DocAcqScontoPerc,
                               Item.DocAcqScontoVal,
                               Item.DocAcqSpeseTrasportoPerc,
                               Item.DocAcqSpeseTrasportoVal,
                               Item.FLOrdinePezzi,
                               Item.CodTipoTrasmOrdine.ToString("D"),
                               Item.Ordini_IndirizzoMail,
                               Item.Ordini_FTPCheckUploadSize,
                               Item.Ordini_FTPNumRetry,
                               Item.Ordini_FTPOverwrite,
                               Item.Ordini_FTPPassive,
                               Item.Ordini_FTPServerAddress,
                               Item.Ordini_FTPServerRoot,
                               Item.Ordini_FTPUserName,
                               Stringhe.Encode(Item.Ordini_FTPUserPwd, "<ENCRYPTION_KEY>"),
                               Item.Ordini_FTPTimeOut,
                               Item.TimeStamp,
                               Nothing}

        Dim SQLS As New MSSqlServer
        SQLS.ExecStoredProcedure(SPP, _DBConn, MSSqlServer.ReturnValueType.None, 360)
        ' Replacing the held timestamp with the one returned means the next UpdItem or DelItem on
        ' this structure sends the value from this update, not the older one.
        Item.TimeStamp = SPP.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Sends only the ID and the held TimeStamp, so both must come from GetItem, AddItem or
    ''' UpdItem. The structure itself is left unchanged.
    ''' </summary>
    Public Sub DelItem(ByRef Item As FornitorePuntoVendita)
        Dim SPP As New MSSqlServer.StoredProcedureProperty("uspDelFornPV", Nothing, Nothing)

        SPP.ParametersName = {"@" & TableField_ID, "@" & TableField_TimeStampCol}
        SPP.ParametersValue = {Item.ID, Item.TimeStamp}

        Dim SQLS As New MSSqlServer
        SQLS.ExecStoredProcedure(SPP, _DBConn, MSSqlServer.ReturnValueType.None, 360)
    End Sub

    ''' <summary>
    ''' Returns OK whatever the item holds.
    ''' </summary>
    Public Function CheckItem(ByRef Item As FornitorePuntoVendita) As CheckItemResult
        Return CheckItemResult.OK
    End Function

    ''' <summary>
    ''' Converte la struttura FornitorePuntoVendita in un DataRow
    ''' </summary>
    Public Sub Item2DataRow(ByVal Item As FornitorePuntoVendita, ByRef ItemRow As DataRow, ByRef TipiTrasmOrdine As DataTable)
        ' Copies the decoded password as it is (no Encode) and leaves TimeStamp out, mirroring
        ' DataRow2Item.
        ItemRow.Item(TableField_ID) = Item.ID
        ItemRow.Item(TableField_IDFornitore) = Item.IDFornitore
        ItemRow.Item(TableField_IDPV) = Item.IDPV
        ItemRow.Item(TableField_CodIDMercato) = Item.CodIDMercato
        ItemRow.Item(TableField_GiorniConsegna) = Item.GiorniConsegna

        ItemRow.Item(TableField_DocAcqCostoAggPerc) = Item.DocAcqCostoAggPerc
        ItemRow.Item(TableField_DocAcqCostoAggVal) = Item.DocAcqCostoAggVal
        ItemRow.Item(TableField_DocAcqScontoPerc) = Item.DocAcqScontoPerc
        ItemRow.Item(TableField_DocAcqScontoVal) = Item.DocAcqScontoVal
        ItemRow.Item(TableField_DocAcqSpeseTrasportoPerc) = Item.DocAcqSpeseTrasportoPerc
        ItemRow.Item(TableField_DocAcqSpeseTrasportoVal) = Item.DocAcqSpeseTrasportoVal

        ItemRow.Item(TableField_FLOrdinePezzi) = Item.FLOrdinePezzi

        ' Stored as number text, the same form sent to the stored procedures.
        ItemRow.Item(TableField_CodTipoTrasmOrdine) = Item.CodTipoTrasmOrdine.ToString("D")

        ' Looks up the description in TipiTrasmOrdine by its Codice column. For Mail the filter is
        ' "Codice = 1". If no row matches, Select returns an empty array and indexing (0) throws
        ' IndexOutOfRangeException.
        Dim FiltroTipi As String = String.Format("{0} = {1:D}", "Codice", Item.CodTipoTrasmOrdine)
        ItemRow.Item(TableField_DescrTipoTrasmOrdine) = TipiTrasmOrdine.Select(FiltroTipi)(0).Item("Descrizione").ToString

        ItemRow.Item(TableField_Ordini_IndirizzoMail) = Item.Ordini_IndirizzoMail
        ItemRow.Item(TableField_Ordini_FTPCheckUploadSize) = Item.Ordini_FTPCheckUploadSize
        ItemRow.Item(TableField_Ordini_FTPNumRetry) = Item.Ordini_FTPNumRetry
        ItemRow.Item(TableField_Ordini_FTPOverwrite) = Item.Ordini_FTPOverwrite
        ItemRow.Item(TableField_Ordini_FTPPassive) = Item.Ordini_FTPPassive
        ItemRow.Item(TableField_Ordini_FTPServerAddress) = Item.Ordini_FTPServerAddress
        ItemRow.Item(TableField_Ordini_FTPServerRoot) = Item.Ordini_FTPServerRoot
        ItemRow.Item(TableField_Ordini_FTPUserName) = Item.Ordini_FTPUserName
        ItemRow.Item(TableField_Ordini_FTPUserPwd) = Item.Ordini_FTPUserPwd
        ItemRow.Item(TableField_Ordini_FTPTimeOut) = Item.Ordini_FTPTimeOut

    End Sub
    ''' <summary>
    ''' Converte un DataRow nella struttura FornitorePuntoVendita
    ''' </summary>
    Public Function DataRow2Item(ByVal ItemRow As DataRow) As FornitorePuntoVendita
        ' Converts each column with CLng, CInt, CDec, CBool, CByte or CShort, so the row must hold
        ' values of those shapes in every listed column.
        Dim Item As New FornitorePuntoVendita

        ' SetDefault does not touch TimeStamp and no column is read for it, so the result has
        ' TimeStamp Nothing, and UpdItem or DelItem would send that value.
        Item.SetDefault()

        Item.ID = CLng(ItemRow.Item(TableField_ID))
        Item.IDFornitore = CInt(ItemRow.Item(TableField_IDFornitore))
        Item.IDPV = CInt(ItemRow.Item(TableField_IDPV))

        Item.CodIDMercato = ItemRow.Item(TableField_CodIDMercato).ToString

        Item.GiorniConsegna = CType(ItemRow.Item(TableField_GiorniConsegna), GiorniConsegna)

        Item.DocAcqCostoAggPerc = CDec(ItemRow.Item(TableField_DocAcqCostoAggPerc))
        Item.DocAcqCostoAggVal = CDec(ItemRow.Item(TableField_DocAcqCostoAggVal))
        Item.DocAcqScontoPerc = CDec(ItemRow.Item(TableField_DocAcqScontoPerc))
        Item.DocAcqScontoVal = CDec(ItemRow.Item(TableField_DocAcqScontoVal))
        Item.DocAcqSpeseTrasportoPerc = CDec(ItemRow.Item(TableField_DocAcqSpeseTrasportoPerc))
        Item.DocAcqSpeseTrasportoVal = CDec(ItemRow.Item(TableField_DocAcqSpeseTrasportoVal))

        Item.FLOrdinePezzi = CBool(ItemRow.Item(TableField_FLOrdinePezzi))

        ' The column holds the number text written by Item2DataRow, for example "2", which
        ' converts back to FTP.
        Item.CodTipoTrasmOrdine = CType(ItemRow.Item(TableField_CodTipoTrasmOrdine), TipoTrasmOrdine)
        Item.Ordini_IndirizzoMail = ItemRow.Item(TableField_Ordini_IndirizzoMail).ToString
        Item.Ordini_FTPCheckUploadSize = CBool(ItemRow.Item(TableField_Ordini_FTPCheckUploadSize))
        Item.Ordini_FTPNumRetry = CByte(ItemRow.Item(TableField_Ordini_FTPNumRetry))
        Item.Ordini_FTPOverwrite = CBool(ItemRow.Item(TableField_Ordini_FTPOverwrite))
        Item.Ordini_FTPPassive = CBool(ItemRow.Item(TableField_Ordini_FTPPassive))
        Item.Ordini_FTPServerAddress = ItemRow.Item(TableField_Ordini_FTPServerAddress).ToString
        Item.Ordini_FTPServerRoot = ItemRow.Item(TableField_Ordini_FTPServerRoot).ToString
        Item.Ordini_FTPUserName = ItemRow.Item(TableField_Ordini_FTPUserName).ToString
        ' Read as it is, without Decode, because Item2DataRow writes the decoded value.
        Item.Ordini_FTPUserPwd = ItemRow.Item(TableField_Ordini_FTPUserPwd).ToString
        Item.Ordini_FTPTimeOut = CShort(ItemRow.Item(TableField_Ordini_FTPTimeOut))

        Return Item
    End Function

    ''' <summary>
    ''' Leaves the connection closed; InitDBConn must run before any query.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        _DBConn = Nothing
    End Sub

    ''' <summary>
    ''' Opens the connection at once with the same arguments InitDBConn uses.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)
        MyBase.New()

        Dim SQLS As New MSSqlServer
        _DBConn = SQLS.OpenDBConn(DBParams, 400, 120)
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The first call with disposing True closes, disposes and clears the connection. Any later
        ' call does nothing, because disposedValue is set on every pass.
        If Not Me.disposedValue Then
            If disposing Then
                If _DBConn IsNot Nothing Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If

            End If
        End If
        ' Also set when disposing is False, so the connection is never released by a later
        ' Dispose(True) on the same object.
        Me.disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        ' No finalizer is declared here, so this call only matters for a derived class that adds
        ' one.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
