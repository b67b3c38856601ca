' Stores and reads the settings for importing Excel spreadsheets. A header record describes how to
' read one sheet: the file, the sheet, the row offset, whether there is a header row, a set of
' option flags, and default lookup IDs. Mapping rows link spreadsheet columns to info codes, and a
' set of constants lists those codes for each import kind. ImpExcelTestate reads a header through
' the view and writes it through stored procedures, which return the new ID and the row timestamp.
' That timestamp must stay on the item so that later update and delete calls can pass it back.
' ImpExcelMapColonne inserts mapping rows one at a time, deletes them in bulk per header, and
' caches a code-to-column lookup on first use.
Option Strict On
Option Explicit On

Imports System.Data.SqlClient
Imports TPSqlServer
Imports TPSqlServer.MSSqlServer

''' <summary>
''' Reads, inserts, updates, deletes and validates one import header record, with the row held in
''' the ImpExcelTestata structure.
''' </summary>
Public Class ImpExcelTestate
    Inherits AnagBase

    ''' <summary>
    ''' Passed to the base constructor. All writes in this class go through stored procedures, not
    ''' through this name directly.
    ''' </summary>
    Public Const TableName As String = "ImpExcelTestata"
    ''' <summary>
    ''' GetItem reads from this view rather than the table, because it also needs the code columns
    ''' declared further down.
    ''' </summary>
    Public Const ViewName As String = "viewImpExcelTestata"

    ''' <summary>
    ''' Column names used as keys into the data reader in GetItem. They must match the view's column
    ''' names exactly.
    ''' </summary>
    Public Const TableField_ID As String = "IDImpExcelTestata"
    Public Const TableField_CodTipo As String = "CodTipo"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_FullFileName As String = "FullFileName"
    Public Const TableField_FLRigaTestata As String = "FLRigaTestata"
    Public Const TableField_OffSetRighe As String = "OffSetRighe"
    Public Const TableField_NomeFoglio As String = "NomeFoglio"
    Public Const TableField_IDClusterPrezzi As String = "IDClusterPrezzi"
    Public Const TableField_IDFornitore As String = "IDFornitore"
    Public Const TableField_IDReparto As String = "IDReparto"
    Public Const TableField_IDCategoria As String = "IDCategoria"
    Public Const TableField_IDClasse As String = "IDClasse"
    Public Const TableField_IDAliquotaIVA As String = "IDAliquotaIVA"
    Public Const TableField_IDUnitaMisuraAcq As String = "IDUnitaMisuraAcq"
    Public Const TableField_FLSelFile As String = "FLSelFile"
    Public Const TableField_FLAzzeraOrdinabilita As String = "FLAzzeraOrdinabilita"
    Public Const TableField_FLChiediDateValidita As String = "FLChiediDateValidita"
    Public Const TableField_FLImportaDescArtForn As String = "FLImportaDescArtForn"
    Public Const TableField_FLUsaPrimoFoglio As String = "FLUsaPrimoFoglio"
    Public Const TableField_FLUsaDescrArtForn As String = "FLUsaDescrArtForn"
    Public Const TableField_FLUsaUnitaMisuraConf As String = "FLUsaUnitaMisuraConf"
    Public Const TableField_FLUsaUnitaMisuraAcq As String = "FLUsaUnitaMisuraAcq"
    Public Const TableField_FLUsaAlberoMerceologico As String = "FLUsaAlberoMerceologico"
    Public Const TableField_FLUsaPrezzoVendConsigliato As String = "FLUsaPrezzoVendConsigliato"
    Public Const TableField_FLSpostaCodiciCassa As String = "FLSpostaCodiciCassa"
    Public Const TableField_FLSpostaCodiciArtForn As String = "FLSpostaCodiciArtForn"
    Public Const TableField_DecArrotondamento As String = "DecArrotondamento"
    Public Const TableField_Nota As String = "Nota"
    ''' <summary>
    ''' Row-version column. Its value is read back after insert and update, and it is sent again
    ''' with update and delete.
    ''' </summary>
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    ''' <summary>
    ''' These columns exist only in the view. They are read into the structure by GetItem but never
    ''' sent by AddItem or UpdItem, so changing them on an item has no effect on the database.
    ''' </summary>
    Public Const TableField_DescrTipo As String = "DescrTipo"
    Public Const TableField_CodClusterPrezzi As String = "CodClusterPrezzi"
    Public Const TableField_CodForn As String = "CodForn"
    Public Const TableField_CodRepCassa As String = "CodRepCassa"
    Public Const TableField_CodCategoria As String = "CodCategoria"
    Public Const TableField_CodClasse As String = "CodClasse"
    Public Const TableField_SiglaUMAcq As String = "SiglaUMAcq"
    Public Const TableField_AliquotaIVA As String = "AliquotaIVA"


    ''' <summary>
    ''' Display captions. Several are identical to the column names, but they are kept separate so
    ''' the captions can change without touching SQL.
    ''' </summary>
    Public Const CaptionField_Descrizione As String = "Descrizione"
    Public Const CaptionField_FullFileName As String = "File Excel Riferimento"
    Public Const CaptionField_Nota As String = "Nota"

    Public Const CaptionField_DescrTipo As String = "Tipo"

    ''' <summary>
    ''' In-memory copy of one view row. Fields from CodClusterPrezzi onward are read-only values
    ''' filled only by GetItem.
    ''' </summary>
    Public Structure ImpExcelTestata
        Dim ID As Integer
        Dim CodTipo As ImpExcelAnagInfo.TipoAnag
        Dim Descrizione As String
        Dim FullFileName As String
        ''' <summary>
        ''' Short, because GetItem converts the column with CShort. A stored value outside the Short
        ''' range makes GetItem throw.
        ''' </summary>
        Dim OffSetRighe As Short
        Dim NomeFoglio As String
        Dim IDClusterPrezzi As Integer
        Dim IDFornitore As Integer
        Dim IDReparto As Integer
        Dim IDCategoria As Integer
        Dim IDClasse As Integer
        Dim IDAliquotaIVA As Integer
        Dim IDUnitaMisuraAcq As Integer
        ''' <summary>
        ''' Maps to the FLRigaTestata column, not to a column named RigaTestata.
        ''' </summary>
        Dim RigaTestata As Boolean
        Dim SelFile As Boolean
        Dim AzzeraOrdinabilita As Boolean
        Dim ChiediDateValidita As Boolean
        Dim ImportaDescArtForn As Boolean
        Dim UsaPrimoFoglio As Boolean
        Dim UsaDescrArtForn As Boolean
        Dim UsaUnitaMisuraConf As Boolean
        Dim UsaUnitaMisuraAcq As Boolean
        Dim UsaAlberoMerceologico As Boolean
        Dim UsaPrezzoVendConsigliato As Boolean
        Dim SpostaCodiciCassa As Boolean
        Dim SpostaCodiciArtForn As Boolean
        ''' <summary>
        ''' Byte, because GetItem converts with CByte, so only values 0 to 255 can be read.
        ''' </summary>
        Dim DecArrotondamento As Byte
        Dim Nota As String
        ''' <summary>
        ''' Holds the timestamp value exactly as the reader or the stored procedure returned it. It
        ''' stays Nothing until GetItem or AddItem fills it.
        ''' </summary>
        Dim TimeStamp As Object

        Dim CodClusterPrezzi As String
        Dim CodForn As String
        Dim CodRepCassa As String
        Dim CodCategoria As String
        Dim CodClasse As String
        Dim SiglaUMAcq As String
        Dim AliquotaIVA As Decimal

        ''' <summary>
        ''' Call this before use, because a New structure leaves strings as Nothing. The value -1
        ''' marks an unset ID, and CheckItem tests for exactly -1 on IDReparto and IDClusterPrezzi.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            CodTipo = ImpExcelAnagInfo.TipoAnag.None
            Descrizione = String.Empty
            FullFileName = String.Empty
            OffSetRighe = 0
            NomeFoglio = String.Empty
            IDClusterPrezzi = -1
            IDFornitore = -1
            IDReparto = -1
            IDCategoria = -1
            IDClasse = -1
            IDAliquotaIVA = -1
            IDUnitaMisuraAcq = -1
            RigaTestata = False
            SelFile = False
            AzzeraOrdinabilita = False
            ChiediDateValidita = False
            ImportaDescArtForn = False
            UsaPrimoFoglio = False
            UsaDescrArtForn = False
            UsaUnitaMisuraConf = False
            UsaUnitaMisuraAcq = False
            UsaAlberoMerceologico = False
            UsaPrezzoVendConsigliato = False
            SpostaCodiciCassa = False
            SpostaCodiciArtForn = False
            ' The default is 3, not 0, so a new header starts with three rounding decimals unless
            ' the caller changes it.
            DecArrotondamento = 3
            Nota = String.Empty
            TimeStamp = Nothing

            CodClusterPrezzi = String.Empty
            CodForn = String.Empty
            CodRepCassa = String.Empty
            CodCategoria = String.Empty
            CodClasse = String.Empty
            SiglaUMAcq = String.Empty
            ' Uses -1 as "not loaded" even though this is a Decimal rate rather than an ID.
            AliquotaIVA = -1
        End Sub
    End Structure

    ''' <summary>
    ''' Results of CheckItem. At most one reason is reported per call.
    ''' </summary>
    Public Enum CheckItemResult
        OK
        RepartoCassaObbligatorio
        ClusterPrezziObbligatorio
    End Enum

    ''' <summary>
    ''' Returns the header with the given ID. If the view has no such row, the structure comes back
    ''' with SetDefault values, so a returned ID of -1 means not found.
    ''' </summary>
    Public Function GetItem(ByVal IDImpExcelTestata As Integer) As ImpExcelTestata

        ' The ID is an Integer, so the formatted SQL can only hold digits and a sign.
        Dim strSQL As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}", ViewName, TableField_ID, IDImpExcelTestata)

        ' The reader is opened outside the Try. If the query itself fails, there is nothing to
        ' close and the exception goes straight to the caller.
        Dim rdr As SqlDataReader = New MSSqlServer().ExecuteReader(strSQL, _DBConn, CommandBehavior.SingleResult, 360)
        Dim r As New ImpExcelTestata

        r.SetDefault()

        Try
            ' Only the first row is read. Any further rows are ignored.
            If rdr.Read Then
                ' CInt, CShort, CBool, CByte and CDec all throw on DBNull. The view must therefore
                ' return non-null values for every ID, flag and number column read here.
                r.ID = CInt(rdr(TableField_ID))
                ' Converts to Short first, then casts to the enum. The cast does not validate, so
                ' a stored 5 gives a TipoAnag value with no named member, and a stored 2 gives
                ' DocMag.
                r.CodTipo = CType(CShort(rdr(TableField_CodTipo)), ImpExcelAnagInfo.TipoAnag)
                ' ToString on DBNull yields an empty string, so NULL text columns load as
                ' String.Empty instead of throwing.
                r.Descrizione = rdr(TableField_Descrizione).ToString
                r.FullFileName = rdr(TableField_FullFileName).ToString
                r.OffSetRighe = CShort(rdr(TableField_OffSetRighe))
                r.NomeFoglio = rdr(TableField_NomeFoglio).ToString
                r.IDClusterPrezzi = CInt(rdr(TableField_IDClusterPrezzi))
                r.IDFornitore = CInt(rdr(TableField_IDFornitore))
                r.IDReparto = CInt(rdr(TableField_IDReparto))
                r.IDCategoria = CInt(rdr(TableField_IDCategoria))
                r.IDClasse = CInt(rdr(TableField_IDClasse))
                r.IDAliquotaIVA = CInt(rdr(TableField_IDAliquotaIVA))
                r.IDUnitaMisuraAcq = CInt(rdr(TableField_IDUnitaMisuraAcq))
                r.SelFile = CBool(rdr(TableField_FLSelFile))
                r.RigaTestata = CBool(rdr(TableField_FLRigaTestata))
                r.AzzeraOrdinabilita = CBool(rdr(TableField_FLAzzeraOrdinabilita))
                r.ChiediDateValidita = CBool(rdr(TableField_FLChiediDateValidita))
                r.ImportaDescArtForn = CBool(rdr(TableField_FLImportaDescArtForn))
                r.UsaPrimoFoglio = CBool(rdr(TableField_FLUsaPrimoFoglio))
                r.UsaDescrArtForn = CBool(rdr(TableField_FLUsaDescrArtForn))
                r.UsaUnitaMisuraConf = CBool(rdr(TableField_FLUsaUnitaMisuraConf))
                r.UsaUnitaMisuraAcq = CBool(rdr(TableField_FLUsaUnitaMisuraAcq))
                r.UsaAlberoMerceologico = CBool(rdr(TableField_FLUsaAlberoMerceologico))
                r.UsaPrezzoVendConsigliato = CBool(rdr(TableField_FLUsaPrezzoVendConsigliato))
                r.SpostaCodiciCassa = CBool(rdr(TableField_FLSpostaCodiciCassa))
                r.SpostaCodiciArtForn = CBool(rdr(TableField_FLSpostaCodiciArtForn))
                r.DecArrotondamento = CByte(rdr(TableField_DecArrotondamento))
                r.Nota = rdr(TableField_Nota).ToString
                ' Stored as the raw object, so it keeps its original type for the later UpdItem
                ' and DelItem calls.
                r.TimeStamp = rdr(TableField_TimeStampCol)

                r.CodClusterPrezzi = rdr(TableField_CodClusterPrezzi).ToString
                r.CodForn = rdr(TableField_CodForn).ToString
                r.CodRepCassa = rdr(TableField_CodRepCassa).ToString
                r.CodCategoria = rdr(TableField_CodCategoria).ToString
                r.CodClasse = rdr(TableField_CodClasse).ToString
                r.SiglaUMAcq = rdr(TableField_SiglaUMAcq).ToString
                r.AliquotaIVA = CDec(rdr(TableField_AliquotaIVA))
            End If

        Finally
            ' Runs even when a conversion above throws, so the reader is released on every path
            ' after it was opened.
            rdr.Close()
        End Try

        Return r

    End Function

    ''' <summary>
    ''' Inserts the item through uspInsImpExcelTestata. Because Item is ByRef, the caller's variable
    ''' receives the new ID and timestamp. The Item.ID passed in is ignored, and -1 is sent in its
    ''' place.
    ''' </summary>
    Public Sub AddItem(ByRef Item As ImpExcelTestata)

        ' The second and third arguments name the output parameters whose values are read back
        ' after execution, through TimeStampFieldValue and IDFieldValue.
        Dim s As New MSSqlServer.StoredProcedureProperty("uspInsImpExcelTestata", "@TimeStampCol", "@IDImpExcelTestata")

        ' Names and values are matched by position. Both arrays hold 29 entries, so adding a
        ' column means inserting into both arrays at the same index.
        s.ParametersName = {"@CodTipo",
                            "@Descrizione",
                            "@FullFileName",
                            "@FLRigaTestata",
                            "@OffSetRighe", _
                            "@NomeFoglio", "@IDClusterPrezzi", "@IDFornitore", "@IDReparto", "@IDCategoria", "@IDClasse", "@IDAliquotaIVA", "@IDUnitaMisuraAcq", _
                            "@FLSelFile", "@FLAzzeraOrdinabilita", "@FLChiediDateValidita", "@FLImportaDescArtForn", "@FLUsaPrimoFoglio", _
                            "@FLUsaDescrArtForn", "@FLUsaUnitaMisuraConf", "@FLUsaUnitaMisuraAcq", "@FLUsaAlberoMerceologico", "@FLUsaPrezzoVendConsigliato", _
                            "@FLSpostaCodiciCassa", "@FLSpostaCodiciArtForn", _
                            "@DecArrotondamento", "@Nota", "@TimeStampCol", "@IDImpExcelTestata"}

        ' ToString("D") sends the enum as digits; for example, DocMag becomes "2". Booleans are
        ' sent as 1 or 0. The final Nothing and -1 only fill the two output slots.
        s.ParametersValue = {Item.CodTipo.ToString("D"),
                            Item.Descrizione,
                            Item.FullFileName,
                            IIf(Item.RigaTestata, 1, 0),
                            Item.OffSetRighe,
                            Item.NomeFoglio,
                            Item.IDClusterPrezzi,
                            Item.IDFornitore,
                            Item.IDReparto,
                            Item.IDCategoria,
                            Item.IDClasse,
                            Item.IDAliquotaIVA,
                            Item.IDUnitaMisuraAcq,
                            IIf(Item.SelFile, 1, 0),
                            IIf(Item.AzzeraOrdinabilita, 1, 0),
                            IIf(Item.ChiediDateValidita, 1, 0),
                            IIf(Item.ImportaDescArtForn, 1, 0),
                            IIf(Item.UsaPrimoFoglio, 1, 0),
                            IIf(Item.UsaDescrArtForn, 1, 0),
                            IIf(Item.UsaUnitaMisuraConf, 1, 0),
                            IIf(Item.UsaUnitaMisuraAcq, 1, 0),
                            IIf(Item.UsaAlberoMerceologico, 1, 0),
                            IIf(Item.UsaPrezzoVendConsigliato, 1, 0),
                            IIf(Item.SpostaCodiciCassa, 1, 0),
                            IIf(Item.SpostaCodiciArtForn, 1, 0),
                            Item.DecArrotondamento,
                            Item.Nota,
                            Nothing,
                            -1}

        Dim sqlServer As New MSSqlServer
        ' 360 is passed as the last argument, the same value used by every stored-procedure call
        ' in these classes.
        sqlServer.ExecStoredProcedure(s, _DBConn, MSSqlServer.ReturnValueType.None, 360)

        ' CInt throws if the procedure returns no ID. In that case Item keeps its old ID and
        ' TimeStamp.
        Item.ID = CInt(s.IDFieldValue)
        Item.TimeStamp = s.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Overwrites every editable column of the row with the given Item.ID. The item must carry the
    ''' TimeStamp from GetItem or from a previous AddItem or UpdItem call.
    ''' </summary>
    Public Sub UpdItem(ByRef Item As ImpExcelTestata)

        ' Only the timestamp is read back. The ID output name is Nothing because the ID does not
        ' change.
        Dim s As New MSSqlServer.StoredProcedureProperty("uspUpdImpExcelTestata", "@TimeStampCol", Nothing)

        ' Thirty entries, matched by position. This is the insert's list with the ID moved first
        ' and an original-timestamp parameter added before the output.
        s.ParametersName = {"@IDImpExcelTestata",
                            "@CodTipo",
                            "@Descrizione",
                            "@FullFileName",
                            "@FLRigaTestata",
                            "@OffSetRighe",
                            "@NomeFoglio",
                            "@IDClusterPrezzi",
                            "@IDFornitore",
                            "@IDReparto",
                            "@IDCategoria",
                            "@IDClasse",
                            "@IDAliquotaIVA",
                            "@IDUnitaMisuraAcq",
                            "@FLSelFile",
                            "@FLAzzeraOrdinabilita",
                            "@FLChiediDateValidita",
                            "@FLImportaDescArtForn",
                            "@FLUsaPrimoFoglio",
                            "@FLUsaDescrArtForn",
                            "@FLUsaUnitaMisuraConf",
                            "@FLUsaUnitaMisuraAcq",
                            "@FLUsaAlberoMerceologico",
                            "@FLUsaPrezzoVendConsigliato",
                            "@FLSpostaCodiciCassa",
                            "@FLSpostaCodiciArtForn",
                            "@DecArrotondamento",
                            "@Nota",
                            "@OriginalTimeStampCol",
                            "@TimeStampCol"}

        ' The current TimeStamp goes to @OriginalTimeStampCol, and the trailing Nothing fills the
        ' @TimeStampCol output slot.
        s.ParametersValue = {Item.ID,
                            Item.CodTipo.ToString("D"),
                            Item.Descrizione,
                            Item.FullFileName,
                            IIf(Item.RigaTestata, 1, 0),
                            Item.OffSetRighe,
                            Item.NomeFoglio,
                            Item.IDClusterPrezzi,
                            Item.IDFornitore,
                            Item.IDReparto,
                            Item.IDCategoria,
                            Item.IDClasse,
                            Item.IDAliquotaIVA,
                            Item.IDUnitaMisuraAcq,
                            IIf(Item.SelFile, 1, 0),
                            IIf(Item.AzzeraOrdinabilita, 1, 0),
                            IIf(Item.ChiediDateValidita, 1, 0),
                            IIf(Item.ImportaDescArtForn, 1, 0),
                            IIf(Item.UsaPrimoFoglio, 1, 0),
                            IIf(Item.UsaDescrArtForn, 1, 0),
                            IIf(Item.UsaUnitaMisuraConf, 1, 0),
                            IIf(Item.UsaUnitaMisuraAcq, 1, 0),
                            IIf(Item.UsaAlberoMerceologico, 1, 0),
                            IIf(Item.UsaPrezzoVendConsigliato, 1, 0),
                            IIf(Item.SpostaCodiciCassa, 1, 0),
                            IIf(Item.SpostaCodiciArtForn, 1, 0),
                            Item.DecArrotondamento,
                            Item.Nota,
                            Item.TimeStamp, _
                            Nothing}

        Dim sqlServer As New MSSqlServer
        sqlServer.ExecStoredProcedure(s, _DBConn, MSSqlServer.ReturnValueType.None, 360)

        ' Replacing the stored timestamp with the new one lets the same item be updated or deleted
        ' again without reloading it.
        Item.TimeStamp = s.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Deletes by ID and sends the item's TimeStamp with it. No output is read back, so Item is
    ''' left unchanged after the call.
    ''' </summary>
    Public Sub DelItem(ByRef Item As ImpExcelTestata)

        Dim s As New MSSqlServer.StoredProcedureProperty("uspDelImpExcelTestata", Nothing, Nothing)

        s.ParametersName = {"@IDImpExcelTestata", "@TimeStampCol"}
        s.ParametersValue = {Item.ID, Item.TimeStamp}

        Dim sqlServer As New MSSqlServer
        sqlServer.ExecStoredProcedure(s, _DBConn, MSSqlServer.ReturnValueType.None, 360)

    End Sub

    ''' <summary>
    ''' Checks the fields that are required for each import kind, before saving.
    ''' </summary>
    Public Function CheckItem(ByRef Item As ImpExcelTestata) As CheckItemResult

        Select Case Item.CodTipo
            ' Checks run in order, so an ArtForn item with both IDReparto and IDClusterPrezzi at
            ' -1 returns RepartoCassaObbligatorio. Only after IDReparto is set does the missing
            ' IDClusterPrezzi get reported.
            Case ImpExcelAnagInfo.TipoAnag.ArtForn
                If Item.IDReparto = -1 Then Return CheckItemResult.RepartoCassaObbligatorio
                If Item.IDClusterPrezzi = -1 Then Return CheckItemResult.ClusterPrezziObbligatorio
            ' DocMag has no required fields here, and neither does None, which matches no case.
            ' Both fall through to OK.
            Case ImpExcelAnagInfo.TipoAnag.DocMag

        End Select

        Return CheckItemResult.OK

    End Function

    ''' <summary>
    ''' Gives the base class the table, the view and the ID column declared above.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)
        MyBase.New(DBParams, TableName, ViewName, TableField_ID, String.Empty, Nothing)

    End Sub

End Class

''' <summary>
''' Column mappings for one header, linked only by IDImpExcelTestata. The rows have no ID of their
''' own, so they are added one by one and removed together per header.
''' </summary>
Public Class ImpExcelMapColonne
    Inherits AnagBase

    Public Const TableName As String = "ImpExcelMapColonna"

    Public Const TableField_IDImpExcelTestata As String = "IDImpExcelTestata"
    Public Const TableField_CodColonna As String = "CodColonna"
    Public Const TableField_NomeColonna As String = "NomeColonna"
    Public Const TableField_NumColonna As String = "NumColonna"
    Public Const TableField_CodInfoAnagExcel As String = "CodInfoAnagExcel"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    Public Const CaptionField_CodColonna As String = "Cod. Colonna"
    Public Const CaptionField_NomeColonna As String = "Nome Colonna"
    Public Const CaptionField_CodInfoAnagExcel As String = "Info. Anagrafica"

    ''' <summary>
    ''' Lazy cache from CodInfoAnagExcel to CodColonna. It is filled by the first GetItemCode call,
    ''' for that call's header ID, and is not refreshed by AddItems or Clear. Later calls use it
    ''' whatever ID they pass, so one instance serves one header.
    ''' </summary>
    Private _dtMaps As Hashtable

    Public Structure ImpExcelMapColonna
        Dim IDImpExcelTestata As Integer
        Dim CodColonna As String
        Dim NomeColonna As String
        Dim NumColonna As Short
        Dim CodInfoAnagExcel As String
        Dim TimeStamp As Object

        Public Sub SetDefault()
            IDImpExcelTestata = -1
            CodColonna = String.Empty
            NomeColonna = String.Empty
            NumColonna = 0
            CodInfoAnagExcel = String.Empty
            TimeStamp = Nothing
        End Sub

    End Structure

    ''' <summary>
    ''' Returns the spreadsheet column code mapped to an info code. For example, a row mapping "001"
    ''' to column "C" makes GetItemCode(id, "001") return "C", and an unmapped code returns an empty
    ''' string.
    ''' </summary>
    Public Function GetItemCode(ByVal IDImpExcelTestata As Integer, ByVal CodInfoAnagExcel As String) As String

        If _dtMaps Is Nothing Then
            ' Rows with an empty CodInfoAnagExcel are left out of the query, so unmapped columns
            ' never enter the lookup.
            Dim strSQL As String = String.Format("SELECT {0} FROM {1} WHERE {2} = {3} AND {4} <> ''", String.Join(",", {TableField_CodColonna, TableField_CodInfoAnagExcel}), TableName, TableField_IDImpExcelTestata, IDImpExcelTestata, TableField_CodInfoAnagExcel)

            _dtMaps = New MSSqlServer().GetHashTable(strSQL, TableField_CodInfoAnagExcel, TableField_CodColonna, _DBConn)
        End If

        ' Hashtable returns Nothing for a missing key instead of throwing, and the next line turns
        ' that into an empty string.
        Dim Obj = _dtMaps.Item(CodInfoAnagExcel)

        Return If(Obj Is Nothing, String.Empty, Obj.ToString)

    End Function

    ''' <summary>
    ''' Inserts one mapping row per DataRow. The table must have NomeColonna, CodColonna, NumColonna
    ''' and CodInfoAnagExcel columns, and a Nothing table does nothing.
    ''' </summary>
    Public Sub AddItems(ByVal IDImpExcelTestata As Integer, ByVal Items As DataTable)

        If Items Is Nothing Then Exit Sub

        Dim r As New ImpExcelMapColonna

        ' Each row is saved by its own AddItem call, so an exception on one row stops the loop
        ' with the earlier rows already written.
        For Each dtRow As DataRow In Items.Rows
            ' The single structure is reused for every row. Resetting it here keeps values, such
            ' as the previous TimeStamp, from carrying over.
            r.SetDefault()
            r.IDImpExcelTestata = IDImpExcelTestata
            r.NomeColonna = dtRow(TableField_NomeColonna).ToString
            r.CodColonna = dtRow(TableField_CodColonna).ToString
            ' CShort throws on DBNull or on non-numeric text, which stops the loop at that row.
            r.NumColonna = CShort(dtRow(TableField_NumColonna))
            r.CodInfoAnagExcel = dtRow(TableField_CodInfoAnagExcel).ToString

            AddItem(r)
        Next

    End Sub

    ''' <summary>
    ''' Deletes every mapping of the given header in one statement, with no timestamp check. It uses
    ''' 30 as its last argument, unlike the 360 used by the procedure calls.
    ''' </summary>
    Public Sub Clear(ByVal IDImpExcelTestata As Integer)

        Dim strSQL As String = String.Format("DELETE FROM {0} WHERE {1} = {2}", TableName, TableField_IDImpExcelTestata, IDImpExcelTestata)

        Dim sqlServer As New MSSqlServer

        sqlServer.ExecuteNonQuery(strSQL, Me._DBConn, 30)

    End Sub

    ''' <summary>
    ''' Inserts one mapping through uspInsImpExcelMapColonna and reads back only its timestamp. No
    ''' ID output is requested.
    ''' </summary>
    Public Sub AddItem(ByRef Item As ImpExcelMapColonna)

        Dim s As New MSSqlServer.StoredProcedureProperty("uspInsImpExcelMapColonna", "@TimeStampCol", Nothing)

        s.ParametersName = {"@IDImpExcelTestata", "@CodColonna", "@NomeColonna", "@NumColonna", "@CodInfoAnagExcel", "@TimeStampCol"}

        ' Six values, matched by position to the six names above. The trailing Nothing fills the
        ' output slot.
        s.ParametersValue = {Item.IDImpExcelTestata,
                                Item.CodColonna,
                                Item.NomeColonna,
                                Item.NumColonna,
                                Item.CodInfoAnagExcel,
                                Nothing}

        Dim sqlServer As New MSSqlServer
        sqlServer.ExecStoredProcedure(s, _DBConn, MSSqlServer.ReturnValueType.None, 360)

        Item.TimeStamp = s.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Passes TableName for both the table and the view, an empty ID column name, and an array
    ''' holding "CodColonna".
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)
        MyBase.New(DBParams, TableName, TableName, String.Empty, String.Empty, New String() {"CodColonna"})
    End Sub

End Class

''' <summary>
''' Defines the import kinds and the info codes of each kind.
''' </summary>
Public Class ImpExcelAnagInfo
    Inherits AnagBase

    Public Const TableName As String = "ImpExcelAnagInfo"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_CodTipo As String = "CodTipo"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_InfoAggiuntive As String = "InfoAggiuntive"
    Public Const TableField_GridIndex As String = "GridIndex"
    Public Const TableField_GridColWidth As String = "GridColWidth"
    Public Const TableField_FLObbligatoria As String = "FLObbligatoria"
    Public Const TableField_FLNumerico As String = "FLNumerico"
    Public Const TableField_FLNumericoPositivo As String = "FLNumericoPositivo"
    Public Const TableField_Enumerato As String = "Enumerato"

    ''' <summary>
    ''' Short-based, matching the CShort read in GetItem and the ToString("D") used when saving.
    ''' </summary>
    Public Enum TipoAnag As Short
        None = 0
        ArtForn = 1
        DocMag = 2
    End Enum

    ''' <summary>
    ''' Three-digit codes for ArtForn, numbered 001 to 033.
    ''' </summary>
    Public Const ArtForn_CodForn As String = "001"
    Public Const ArtForn_CodArtForn As String = "002"
    Public Const ArtForn_DescrArtForn As String = "003"
    Public Const ArtForn_DescrArtFornAgg As String = "004"
    Public Const ArtForn_DataListino As String = "005"
    Public Const ArtForn_CodVendita As String = "006"
    Public Const ArtForn_TipoVendArt As String = "007"
    Public Const ArtForn_AliquotaIVA As String = "008"
    Public Const ArtForn_UnitaMisuraConf As String = "009"
    Public Const ArtForn_PezziCartone As String = "010"
    Public Const ArtForn_CodRepCassa As String = "011"
    Public Const ArtForn_CodCategoria As String = "012"
    Public Const ArtForn_CodClasse As String = "013"
    Public Const ArtForn_PrezzoListino As String = "014"
    Public Const ArtForn_ScontoPerc1 As String = "015"
    Public Const ArtForn_ScontoPerc2 As String = "016"
    Public Const ArtForn_ScontoPerc3 As String = "017"
    Public Const ArtForn_ScontoPerc4 As String = "018"
    Public Const ArtForn_ScontoPerc5 As String = "019"
    Public Const ArtForn_ScontoPerc6 As String = "020"
    Public Const ArtForn_ScontoVal As String = "021"
    Public Const ArtForn_ScontoMerce As String = "022"
    Public Const ArtForn_CostoAggVal As String = "023"
    Public Const ArtForn_CostoAggPerc As String = "024"
    Public Const ArtForn_NumeroRiga As String = "025"
    Public Const ArtForn_UnitaMisuraAcq As String = "026"
    Public Const ArtForn_PrezzoVendCons As String = "027"
    Public Const ArtForn_QtaConf As String = "028"
    Public Const ArtForn_PrezzoVend As String = "029"
    Public Const ArtForn_PrezzoVend2 As String = "030"
    Public Const ArtForn_PrezzoVend3 As String = "031"
    Public Const ArtForn_PrezzoVend4 As String = "032"
    Public Const ArtForn_PrezzoVend5 As String = "033"

    ''' <summary>
    ''' DocMag reuses the same strings from 001, so "001" names a different item here than under
    ''' ArtForn. A code only has meaning together with its TipoAnag.
    ''' </summary>
    Public Const DocMag_CodArtForn As String = "001"
    Public Const DocMag_CodiceVendita As String = "002"
    Public Const DocMag_QtaConf As String = "003"
    Public Const DocMag_UnitaMisuraConf As String = "004"
    Public Const DocMag_Descrizione As String = "005"
    Public Const DocMag_UnitaMisuraAcq As String = "006"
    Public Const DocMag_PezziCartone As String = "007"
    Public Const DocMag_AliquotaIVA As String = "008"
    Public Const DocMag_CostoNetto As String = "009"
    Public Const DocMag_CostoAggVal As String = "010"
    Public Const DocMag_CostoAggPerc As String = "011"
    Public Const DocMag_ScontoVal As String = "012"
    Public Const DocMag_ScontoMerce As String = "013"
    Public Const DocMag_ScontoPerc1 As String = "014"
    Public Const DocMag_ScontoPerc2 As String = "015"
    Public Const DocMag_ScontoPerc3 As String = "016"
    Public Const DocMag_ScontoPerc4 As String = "017"
    Public Const DocMag_ScontoPerc5 As String = "018"
    Public Const DocMag_CostoLordo As String = "019"
    Public Const DocMag_Quantita As String = "020"
    Public Const DocMag_PrezzoVendCons As String = "021"
    Public Const DocMag_CodRepCassa As String = "022"

    Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)
        MyBase.New(DBParams, TableName, TableName, Nothing, String.Empty, Nothing)

    End Sub

End Class
