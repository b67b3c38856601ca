' Reads, writes and checks supplier records in the Fornitore table, moving each row through the
' Fornitore structure over the _DBConn connection. GetItem fills a structure from one row.
' AddItem, UpdItem and DelItem send the structure's fields to stored procedures, and AddItem and
' UpdItem write the returned ID and row timestamp back into the caller's variable. The timestamp
' read by GetItem, or returned by the last AddItem or UpdItem, must be kept in the structure and
' sent back on the next update or delete. CheckItem runs the validation and uniqueness queries;
' AddItem and UpdItem do not call it themselves.
Imports TPCommon
Imports TPSqlServer

''' <summary>
''' Supplier master-data access built on AnagBase; every query here reads the Fornitore table
''' directly, and changes go through the uspInsFornitore, uspUpdFornitore and uspDelFornitore
''' procedures.
''' </summary>
Public Class Fornitori
    Inherits AnagBase

#Region "Constant"
    ''' <summary>
    ''' Used as the table in every SELECT in this class and passed to the base constructor.
    ''' </summary>
    Public Const TableName As String = "Fornitore"
    ''' <summary>
    ''' Passed only to the base constructor; none of the queries in this class read the view.
    ''' </summary>
    Public Const ViewName As String = "viewFornitore"

    ''' <summary>
    ''' Key column, selected by GetItemIDCeDi and both GetItemID overloads, and also passed to the
    ''' base constructor as the sole entry of its key-field array.
    ''' </summary>
    Public Const TableField_ID As String = "IDFornitore" 'Primary Key
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_CodPriorita As String = "CodPriorita"
    Public Const TableField_RagioneSociale As String = "RagioneSociale"
    Public Const TableField_Indirizzo As String = "Indirizzo"
    Public Const TableField_Citta As String = "Citta"
    Public Const TableField_CAP As String = "CAP"
    Public Const TableField_IndirizzoMail As String = "IndirizzoMail"
    Public Const TableField_Telefono1 As String = "Telefono1"
    Public Const TableField_Telefono2 As String = "Telefono2"
    Public Const TableField_PartitaIVA As String = "PartitaIVA"
    Public Const TableField_CodiceFiscale As String = "CodiceFiscale"
    ''' <summary>
    ''' This and the next two columns hold the numeric values of TipoFileAnagArt, TipoFileDoc and
    ''' TipoFileOrdini; AddItem and UpdItem write them with ToString("D") and GetItem converts them
    ''' back to the enums.
    ''' </summary>
    Public Const TableField_CodTipoFileAnag As String = "CodTipoFileAnag"
    Public Const TableField_CodTipoFileDoc As String = "CodTipoFileDoc"
    Public Const TableField_CodTipoFileOrdini As String = "CodTipoFileOrdini"
    Public Const TableField_PathFileAnag As String = "PathFileAnag"
    Public Const TableField_PathFileDoc As String = "PathFileDoc"
    Public Const TableField_PathFileOrdini As String = "PathFileOrdini"
    Public Const TableField_FileAnag As String = "FileAnag"
    Public Const TableField_FileDoc As String = "FileDoc"
    Public Const TableField_FileOrdini As String = "FileOrdini"
    ''' <summary>
    ''' Read into a Date field; SetDefault starts new records at 1/1/1900, and that value is
    ''' inserted as is unless the caller sets another one.
    ''' </summary>
    Public Const TableField_DataImportAnag As String = "DataImportAnag"
    ''' <summary>
    ''' A new record starts at -1 here, and that value is sent to the insert procedure unless the
    ''' caller sets it.
    ''' </summary>
    Public Const TableField_IDUnitaMisuraAcq As String = "IDUnitaMisuraAcq"
    Public Const TableField_FLPrezziCartone As String = "FLPrezziCartone"
    ''' <summary>
    ''' The column is read into a byte array (Fornitore.FLVarArtInfo), not a Boolean, despite the FL
    ''' prefix shared with the flag columns.
    ''' </summary>
    Public Const TableField_FLVarArtInfo As String = "FLVarArtInfo"
    Public Const TableField_IDSchemaPagForn As String = "IDSchemaPagForn"
    ''' <summary>
    ''' Five contact groups follow (Referente1 to Referente5), each with the same six columns; the
    ''' structure, GetItem and both procedure calls repeat them in this same order.
    ''' </summary>
    Public Const TableField_Referente1_Nominativo As String = "Referente1_Nominativo"
    Public Const TableField_Referente1_Titolo As String = "Referente1_Titolo"
    Public Const TableField_Referente1_NumTelUff As String = "Referente1_NumTelUff"
    Public Const TableField_Referente1_NumTelCell As String = "Referente1_NumTelCell"
    Public Const TableField_Referente1_NumTelFax As String = "Referente1_NumTelFax"
    Public Const TableField_Referente1_IndEMail As String = "Referente1_IndEMail"
    Public Const TableField_Referente2_Nominativo As String = "Referente2_Nominativo"
    Public Const TableField_Referente2_Titolo As String = "Referente2_Titolo"
    Public Const TableField_Referente2_NumTelUff As String = "Referente2_NumTelUff"
    Public Const TableField_Referente2_NumTelCell As String = "Referente2_NumTelCell"
    Public Const TableField_Referente2_NumTelFax As String = "Referente2_NumTelFax"
    Public Const TableField_Referente2_IndEMail As String = "Referente2_IndEMail"
    Public Const TableField_Referente3_Nominativo As String = "Referente3_Nominativo"
    Public Const TableField_Referente3_Titolo As String = "Referente3_Titolo"
    Public Const TableField_Referente3_NumTelUff As String = "Referente3_NumTelUff"
    Public Const TableField_Referente3_NumTelCell As String = "Referente3_NumTelCell"
    Public Const TableField_Referente3_NumTelFax As String = "Referente3_NumTelFax"
    Public Const TableField_Referente3_IndEMail As String = "Referente3_IndEMail"
    Public Const TableField_Referente4_Nominativo As String = "Referente4_Nominativo"
    Public Const TableField_Referente4_Titolo As String = "Referente4_Titolo"
    Public Const TableField_Referente4_NumTelUff As String = "Referente4_NumTelUff"
    Public Const TableField_Referente4_NumTelCell As String = "Referente4_NumTelCell"
    Public Const TableField_Referente4_NumTelFax As String = "Referente4_NumTelFax"
    Public Const TableField_Referente4_IndEMail As String = "Referente4_IndEMail"
    Public Const TableField_Referente5_Nominativo As String = "Referente5_Nominativo"
    Public Const TableField_Referente5_Titolo As String = "Referente5_Titolo"
    Public Const TableField_Referente5_NumTelUff As String = "Referente5_NumTelUff"
    Public Const TableField_Referente5_NumTelCell As String = "Referente5_NumTelCell"
    Public Const TableField_Referente5_NumTelFax As String = "Referente5_NumTelFax"
    Public Const TableField_Referente5_IndEMail As String = "Referente5_IndEMail"
    Public Const TableField_Nota As String = "Nota"
    ''' <summary>
    ''' GetItemIDCeDi looks for rows where this column equals 1; the structure keeps it in IsCeDi.
    ''' </summary>
    Public Const TableField_FLCeDi As String = "FLCeDi"
    Public Const TableField_FLDocAcqNumAuto As String = "FLDocAcqNumAuto"
    Public Const TableField_FLDocAcqDataMovMerceNow As String = "FLDocAcqDataMovMerceNow"

    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    ''' <summary>
    ''' Declared for the table, but it is not part of the structure, GetItem or the procedure
    ''' parameter lists.
    ''' </summary>
    Public Const TableField_FLScadenzePagamentoAperte As String = "FLScadenzePagamentoAperte"


    ''' <summary>
    ''' Display captions for columns; the Referente captions below carry no group number, so one set
    ''' serves all five contact groups.
    ''' </summary>
    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_Descrizione As String = "Descrizione"
    Public Const CaptionField_RagioneSociale As String = "Ragione Sociale"
    Public Const CaptionField_CodPriorita As String = "Priorità"
    Public Const CaptionField_PartitaIVA As String = "Partita I.V.A."
    Public Const CaptionField_CodiceFiscale As String = "Codice Fiscale"
    Public Const CaptionField_DataImportAnag As String = "Agg.to Anag."
    Public Const CaptionField_Referente_Nominativo As String = "Nominativo"
    Public Const CaptionField_Referente_Titolo As String = "Titolo"
    Public Const CaptionField_Referente_NumTelUff As String = "Num. Tel. Uff."
    Public Const CaptionField_Referente_NumTelCell As String = "Num. Tel. Cell."
    Public Const CaptionField_Referente_NumTelFax As String = "Num. Tel. Fax"
    Public Const CaptionField_Referente_IndEMail As String = "Ind. E-Mail"
    Public Const CaptionField_Nota As String = "Nota"
    Public Const CaptionField_FLCeDi As String = "Ce.Di."
#End Region

#Region "Enum"
    ''' <summary>
    ''' No explicit values, so Nessuno is 0 and each name counts up from it; the numbers are what
    ''' the CodTipoFileAnag column stores, so inserting or reordering names changes the meaning of
    ''' codes already saved.
    ''' </summary>
    Public Enum TipoFileAnagArt
        Nessuno
        Moderna
        Moderna_Rifatturazione
        SidisTelisoftRoma
        ECOR
        Gambardella
        SidisWinCosmos
        CraiTirreno
        SISACentroSud
    End Enum

    ''' <summary>
    ''' Values are implicit as in TipoFileAnagArt, counting from Nessuno = 0, and they are stored in
    ''' CodTipoFileDoc, so new names must go at the end to keep saved codes valid.
    ''' </summary>
    Public Enum TipoFileDoc
        Nessuno
        SAIS
        PAC
        Maiorana
        Gambardella
        Pilato
        SidisTelisoftRoma
        Crai
        SDA
        NewGrieco
        IngroMarket
        Prodis
        Viscio
        Moderna
        UnicoopTirreno
        SISACentroSud
        MaioranaAffiliato
        DolceCapanna
        Gottardo
        StarHolding
        Pratesi
        DiPalo
        MagoSolProf
        Caramico
        SidisWinCosmos
        Monge
        LeDelizie
        Bava
        SigmaCampania
        OveralGDO
        Petrillo
        Bellu
        CasaPiù
        Vitulano
        BirImport
        TPDocCliente
        DolceCapannaCash
        Fatigati
        Esseci
        Cesar
        GrandiMagazziniFiorini
    End Enum

    ''' <summary>
    ''' Explicit Short values fix each stored CodTipoFileOrdini code, so entries can be added
    ''' anywhere without shifting the existing ones; for example Cesar is always saved as "10".
    ''' </summary>
    Public Enum TipoFileOrdini As Short
        Nessuno = 0
        Moderna = 1
        UnicoopTirreno = 2
        Majorana = 3
        Gambardella = 4
        TotoDistribuzione = 5
        ICLFood = 6
        SigmaLazio = 7
        SigmaCampania = 8
        TPOrdini = 9
        Cesar = 10
        ExcelGenerico = 9999
        ExcelGenericoNumRiga = 10000
    End Enum

    ''' <summary>
    ''' CheckItem returns exactly one of these: OK or the first failing check, in the order the
    ''' checks are coded there, not the order listed here.
    ''' </summary>
    Public Enum CheckItemResult
        OK
        CodiceObbligatorio
        CodiceNonUnivoco
        DescrizioneObbligatoria
        PartitaIVAObbligatoria
        CodiceFiscaleObbligatorio
        PartitaIVANonCorretta
        CodiceFiscaleNonCorretto
        PartitaIVAGiaAssociata
        CodiceFiscaleGiaAssociato
    End Enum
#End Region

    ''' <summary>
    ''' Returns True when no other supplier has the trimmed code. ItemID -1 means a record not yet
    ''' saved (SetDefault's ID), so every row counts; any other ID excludes that row, so re-saving
    ''' supplier 7 with its own unchanged code "F01" counts 0 and passes.
    ''' </summary>
    Private Function CheckUniqueItemCod(ByVal Codice As String, ByVal ItemID As Integer) As Boolean
        Dim SQL As String

        If ItemID = -1 Then
            ' Single quotes in the value are doubled so they stay inside the SQL string literal;
            ' the code is also trimmed before comparison.
            SQL = String.Format("SELECT COUNT(*) FROM {0} WHERE Codice = '{1}'",
                                TableName, Codice.Trim.Replace("'", "''"))
        Else
            SQL = String.Format("SELECT COUNT(*) FROM {0} WHERE IDFornitore <> {1} AND Codice = '{2}'",
                TableName, ItemID, Codice.Trim.Replace("'", "''"))
        End If

        Dim DB As New MSSqlServer
        ' COUNT(*) always returns one row, so the scalar converts straight to an integer; zero
        ' matches means unique.
        Return CInt(DB.ExecuteScalar(SQL, _DBConn)) = 0
    End Function

    ''' <summary>
    ''' Same pattern as CheckUniqueItemCod for the PartitaIVA column: True when no other row (other
    ''' than ItemID, unless it is -1) holds the trimmed value.
    ''' </summary>
    Private Function ControllaPartitaIVAUnivoca(ByVal PartitaIVA As String, ByVal ItemID As Integer) As Boolean
        Dim SQL As String

        If ItemID = -1 Then
            SQL = String.Format("SELECT COUNT(*) FROM {0} WHERE PartitaIVA = '{1}'", TableName, PartitaIVA.Trim.Replace("'", "''"))
        Else
            SQL = String.Format("SELECT COUNT(*) FROM {0} WHERE IDFornitore <> {1} AND PartitaIVA = '{2}'", TableName, ItemID, PartitaIVA.Trim.Replace("'", "''"))
        End If

        Dim DB As New MSSqlServer
        Return CInt(DB.ExecuteScalar(SQL, _DBConn)) = 0
    End Function

    ''' <summary>
    ''' Same pattern again for CodiceFiscale; CheckItem reaches it only after the presence and
    ''' format checks on the fiscal code have passed.
    ''' </summary>
    Private Function ControllaCodiceFiscaleUnivoco(ByVal CodiceFiscale As String, ByVal ItemID As Integer) As Boolean
        Dim SQL As String

        If ItemID = -1 Then
            SQL = String.Format("SELECT COUNT(*) FROM {0} WHERE CodiceFiscale = '{1}'", TableName, CodiceFiscale.Trim.Replace("'", "''"))
        Else
            SQL = String.Format("SELECT COUNT(*) FROM {0} WHERE IDFornitore <> {1} AND CodiceFiscale = '{2}'", TableName, ItemID, CodiceFiscale.Trim.Replace("'", "''"))
        End If

        Dim DB As New MSSqlServer
        Return CInt(DB.ExecuteScalar(SQL, _DBConn)) = 0
    End Function

#Region "Structure/Class"

    ''' <summary>
    ''' One supplier record with one field per table column (TimeStamp for TimeStampCol and IsCeDi,
    ''' DocAcqNumAuto, DocAcqDataMovMerceNow for the FL flags). As a Structure it is copied on
    ''' assignment, which is why AddItem and UpdItem take it ByRef to hand back the new ID and
    ''' timestamp; the FLVarArtInfo array is still shared between copies.
    ''' </summary>
    Public Structure Fornitore
        ''' <summary>
        ''' -1 marks a record that has not been saved; GetItem leaves it at -1 when no row matches,
        ''' and the uniqueness checks treat -1 as "exclude nothing".
        ''' </summary>
        Dim ID As Integer
        Dim CodPriorita As Byte
        Dim Descrizione As String
        Dim RagioneSociale As String
        Dim Codice As String
        Dim Indirizzo As String
        Dim Citta As String
        Dim CAP As String
        Dim IndirizzoMail As String
        Dim Telefono1 As String
        Dim Telefono2 As String
        Dim PartitaIVA As String
        Dim CodiceFiscale As String
        Dim CodTipoFileAnag As TipoFileAnagArt
        Dim CodTipoFileDoc As TipoFileDoc
        Dim CodTipoFileOrdini As TipoFileOrdini
        Dim PathFileAnag As String
        Dim PathFileDoc As String
        Dim PathFileOrdini As String
        Dim FileAnag As String
        Dim FileDoc As String
        Dim FileOrdini As String
        Dim DataImportAnag As Date
        ''' <summary>
        ''' Byte array filled from the FLVarArtInfo column; SetDefault gives it a zero-length array.
        ''' </summary>
        Dim FLVarArtInfo() As Byte
        Dim IDUnitaMisuraAcq As Integer
        Dim FLPrezziCartone As Boolean
        Dim IDSchemaPagForn As Integer

        Dim Referente1_Nominativo As String
        Dim Referente1_Titolo As String
        Dim Referente1_NumTelUff As String
        Dim Referente1_NumTelCell As String
        Dim Referente1_NumTelFax As String
        Dim Referente1_IndEMail As String

        Dim Referente2_Nominativo As String
        Dim Referente2_Titolo As String
        Dim Referente2_NumTelUff As String
        Dim Referente2_NumTelCell As String
        Dim Referente2_NumTelFax As String
        Dim Referente2_IndEMail As String

        Dim Referente3_Nominativo As String
        Dim Referente3_Titolo As String
        Dim Referente3_NumTelUff As String
        Dim Referente3_NumTelCell As String
        Dim Referente3_NumTelFax As String
        Dim Referente3_IndEMail As String

        Dim Referente4_Nominativo As String
        Dim Referente4_Titolo As String
        Dim Referente4_NumTelUff As String
        Dim Referente4_NumTelCell As String
        Dim Referente4_NumTelFax As String
        Dim Referente4_IndEMail As String

        Dim Referente5_Nominativo As String
        Dim Referente5_Titolo As String
        Dim Referente5_NumTelUff As String
        Dim Referente5_NumTelCell As String
        Dim Referente5_NumTelFax As String
        Dim Referente5_IndEMail As String

        Dim Nota As String
        ''' <summary>
        ''' Mapped to the FLCeDi column; GetItemIDCeDi finds the supplier that has it set.
        ''' </summary>
        Dim IsCeDi As Boolean
        Dim DocAcqNumAuto As Boolean
        Dim DocAcqDataMovMerceNow As Boolean

        Dim TimeStamp As Object

        ''' <summary>
        ''' Must run before the structure is filled or saved: a Fornitore declared as Nothing has
        ''' Nothing strings, and CheckItem calls PartitaIVA.Trim and CodiceFiscale.Trim, which need
        ''' real strings. GetItem and the MakeItem path of GetItemID both call it first.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            ' Nothing assigned to a Byte gives 0.
            CodPriorita = Nothing
            Descrizione = String.Empty
            RagioneSociale = String.Empty
            Codice = String.Empty
            Indirizzo = String.Empty
            Citta = String.Empty
            CAP = String.Empty
            IndirizzoMail = String.Empty
            Telefono1 = String.Empty
            Telefono2 = String.Empty
            PartitaIVA = String.Empty
            CodiceFiscale = String.Empty
            ' Nothing on an enum field gives 0, which is Nessuno in all three file-type enums.
            CodTipoFileAnag = Nothing
            CodTipoFileDoc = Nothing
            CodTipoFileOrdini = Nothing
            PathFileAnag = String.Empty
            PathFileDoc = String.Empty
            PathFileOrdini = String.Empty
            FileAnag = String.Empty
            FileDoc = String.Empty
            FileOrdini = String.Empty
            DataImportAnag = #1/1/1900#
            IDUnitaMisuraAcq = -1
            FLPrezziCartone = False
            ' An empty array rather than Nothing, so the insert always receives a byte array.
            FLVarArtInfo = New Byte() {}

            Referente1_Nominativo = String.Empty
            Referente1_Titolo = String.Empty
            Referente1_NumTelUff = String.Empty
            Referente1_NumTelCell = String.Empty
            Referente1_NumTelFax = String.Empty
            Referente1_IndEMail = String.Empty

            Referente2_Nominativo = String.Empty
            Referente2_Titolo = String.Empty
            Referente2_NumTelUff = String.Empty
            Referente2_NumTelCell = String.Empty
            Referente2_NumTelFax = String.Empty
            Referente2_IndEMail = String.Empty

            Referente3_Nominativo = String.Empty
            Referente3_Titolo = String.Empty
            Referente3_NumTelUff = String.Empty
            Referente3_NumTelCell = String.Empty
            Referente3_NumTelFax = String.Empty
            Referente3_IndEMail = String.Empty

            Referente4_Nominativo = String.Empty
            Referente4_Titolo = String.Empty
            Referente4_NumTelUff = String.Empty
            Referente4_NumTelCell = String.Empty
            Referente4_NumTelFax = String.Empty
            Referente4_IndEMail = String.Empty

            Referente5_Nominativo = String.Empty
            Referente5_Titolo = String.Empty
            Referente5_NumTelUff = String.Empty
            Referente5_NumTelCell = String.Empty
            Referente5_NumTelFax = String.Empty
            Referente5_IndEMail = String.Empty
            ' Same -1 default as IDUnitaMisuraAcq, sent as is to the insert procedure unless the
            ' caller sets it.
            IDSchemaPagForn = -1

            Nota = String.Empty
            IsCeDi = False
            DocAcqNumAuto = False
            DocAcqDataMovMerceNow = False

            TimeStamp = Nothing
        End Sub
    End Structure

#End Region

#Region "Functions"

    ''' <summary>
    ''' Loads one supplier by key; when no row matches, it returns the SetDefault values with ID -1,
    ''' so callers test ID = -1 rather than Nothing.
    ''' </summary>
    Public Function GetItem(ByVal IDFornitore As Integer) As Fornitore
        Dim strSQL As String = String.Format("SELECT * FROM {0} WHERE IDFornitore = {1}",
                                             TableName, IDFornitore)

        Dim dbSQL As New MSSqlServer
        Dim dbRead As SqlClient.SqlDataReader
        ' SingleResult suits the single SELECT; at most one row is expected because the filter is
        ' on the key column.
        dbRead = dbSQL.ExecuteReader(strSQL, _DBConn, CommandBehavior.SingleResult)

        ' The function's own return variable is reset and defaulted first, so the not-found case
        ' already holds valid empty values.
        GetItem = Nothing
        GetItem.SetDefault()

        If dbRead.Read Then
            ' Non-string columns are converted by plain assignment, so they must hold non-NULL
            ' values; the text columns below go through ToString, which turns a NULL into an empty
            ' string.
            GetItem.ID = dbRead(TableField_ID)
            GetItem.CodPriorita = dbRead(TableField_CodPriorita)
            GetItem.Descrizione = dbRead(TableField_Descrizione).ToString
            GetItem.RagioneSociale = dbRead(TableField_RagioneSociale).ToString
            GetItem.Codice = dbRead(TableField_Codice).ToString
            GetItem.Indirizzo = dbRead(TableField_Indirizzo).ToString
            GetItem.Citta = dbRead(TableField_Citta).ToString
            GetItem.CAP = dbRead(TableField_CAP).ToString
            GetItem.IndirizzoMail = dbRead(TableField_IndirizzoMail).ToString
            GetItem.Telefono1 = dbRead(TableField_Telefono1).ToString
            GetItem.Telefono2 = dbRead(TableField_Telefono2).ToString
            GetItem.PartitaIVA = dbRead(TableField_PartitaIVA).ToString
            GetItem.CodiceFiscale = dbRead(TableField_CodiceFiscale).ToString
            ' The stored number becomes the enum value of the same number, the reverse of the
            ' ToString("D") used when saving.
            GetItem.CodTipoFileAnag = dbRead(TableField_CodTipoFileAnag)
            GetItem.CodTipoFileDoc = dbRead(TableField_CodTipoFileDoc)
            GetItem.CodTipoFileOrdini = dbRead(TableField_CodTipoFileOrdini)
            GetItem.PathFileAnag = dbRead(TableField_PathFileAnag).ToString
            GetItem.PathFileDoc = dbRead(TableField_PathFileDoc).ToString
            GetItem.PathFileOrdini = dbRead(TableField_PathFileOrdini).ToString
            GetItem.FileAnag = dbRead(TableField_FileAnag).ToString
            GetItem.FileDoc = dbRead(TableField_FileDoc).ToString
            GetItem.FileOrdini = dbRead(TableField_FileOrdini).ToString
            GetItem.DataImportAnag = dbRead(TableField_DataImportAnag)
            GetItem.IDUnitaMisuraAcq = dbRead(TableField_IDUnitaMisuraAcq)
            GetItem.FLPrezziCartone = dbRead(TableField_FLPrezziCartone)
            ' The byte column is assigned directly to the array field.
            GetItem.FLVarArtInfo = dbRead(TableField_FLVarArtInfo)
            GetItem.IDSchemaPagForn = dbRead(TableField_IDSchemaPagForn)

            GetItem.Referente1_Nominativo = dbRead(TableField_Referente1_Nominativo).ToString
            GetItem.Referente1_Titolo = dbRead(TableField_Referente1_Titolo).ToString
            GetItem.Referente1_NumTelUff = dbRead(TableField_Referente1_NumTelUff).ToString
            GetItem.Referente1_NumTelCell = dbRead(TableField_Referente1_NumTelCell).ToString
            GetItem.Referente1_NumTelFax = dbRead(TableField_Referente1_NumTelFax).ToString
            GetItem.Referente1_IndEMail = dbRead(TableField_Referente1_IndEMail).ToString

            GetItem.Referente2_Nominativo = dbRead(TableField_Referente2_Nominativo).ToString
            GetItem.Referente2_Titolo = dbRead(TableField_Referente2_Titolo).ToString
            GetItem.Referente2_NumTelUff = dbRead(TableField_Referente2_NumTelUff).ToString
            GetItem.Referente2_NumTelCell = dbRead(TableField_Referente2_NumTelCell).ToString
            GetItem.Referente2_NumTelFax = dbRead(TableField_Referente2_NumTelFax).ToString
            GetItem.Referente2_IndEMail = dbRead(TableField_Referente2_IndEMail).ToString

            GetItem.Referente3_Nominativo = dbRead(TableField_Referente3_Nominativo).ToString
            GetItem.Referente3_Titolo = dbRead(TableField_Referente3_Titolo).ToString
            GetItem.Referente3_NumTelUff = dbRead(TableField_Referente3_NumTelUff).ToString
            GetItem.Referente3_NumTelCell = dbRead(TableField_Referente3_NumTelCell).ToString
            GetItem.Referente3_NumTelFax = dbRead(TableField_Referente3_NumTelFax).ToString
            GetItem.Referente3_IndEMail = dbRead(TableField_Referente3_IndEMail).ToString

            GetItem.Referente4_Nominativo = dbRead(TableField_Referente4_Nominativo).ToString
            GetItem.Referente4_Titolo = dbRead(TableField_Referente4_Titolo).ToString
            GetItem.Referente4_NumTelUff = dbRead(TableField_Referente4_NumTelUff).ToString
            GetItem.Referente4_NumTelCell = dbRead(TableField_Referente4_NumTelCell).ToString
            GetItem.Referente4_NumTelFax = dbRead(TableField_Referente4_NumTelFax).ToString
            GetItem.Referente4_IndEMail = dbRead(TableField_Referente4_IndEMail).ToString

            GetItem.Referente5_Nominativo = dbRead(TableField_Referente5_Nominativo).ToString
            GetItem.Referente5_Titolo = dbRead(TableField_Referente5_Titolo).ToString
            GetItem.Referente5_NumTelUff = dbRead(TableField_Referente5_NumTelUff).ToString
            GetItem.Referente5_NumTelCell = dbRead(TableField_Referente5_NumTelCell).ToString
            GetItem.Referente5_NumTelFax = dbRead(TableField_Referente5_NumTelFax).ToString
            GetItem.Referente5_IndEMail = dbRead(TableField_Referente5_IndEMail).ToString

            GetItem.Nota = dbRead(TableField_Nota).ToString
            GetItem.IsCeDi = dbRead(TableField_FLCeDi)
            GetItem.DocAcqNumAuto = dbRead(TableField_FLDocAcqNumAuto)
            GetItem.DocAcqDataMovMerceNow = dbRead(TableField_FLDocAcqDataMovMerceNow)

            ' Kept so a later UpdItem or DelItem can pass it back to the stored procedure.
            GetItem.TimeStamp = dbRead(TableField_TimeStampCol)
        End If

        ' Closed after the single Read whether or not a row was found.
        dbRead.Close()
    End Function

    ''' <summary>
    ''' Returns the key of a supplier with FLCeDi = 1, or -1 when the scalar comes back Nothing; if
    ''' several rows are flagged, the one returned is the first row the server sends.
    ''' </summary>
    Public Function GetItemIDCeDi() As Integer
        Dim strSQL As String = String.Format("SELECT {0} FROM {1} WHERE FLCeDi = 1",
                                             TableField_ID, TableName)

        Dim db As New MSSqlServer
        Dim CeDiID As Object
        CeDiID = db.ExecuteScalar(strSQL, _DBConn)

        If CeDiID Is Nothing Then
            GetItemIDCeDi = -1
            Exit Function
        End If

        ' The Object result is converted implicitly to Integer on return.
        Return CeDiID
    End Function

    ''' <summary>
    ''' Finds a supplier by exact code (not trimmed, unlike CheckUniqueItemCod). When none exists
    ''' and MakeItem is True, it inserts a minimal record without running CheckItem. For example,
    ''' code "A12" not found becomes a new row with Descrizione "Fornitore A12", and the key
    ''' assigned by the insert is returned.
    ''' </summary>
    Public Overloads Function GetItemID(ByVal Codice As String, ByVal MakeItem As Boolean) As Integer
        Dim objID As Object
        Dim strSQL As String = String.Format("SELECT {0} FROM {1} WHERE Codice = '{2}'",
                                             TableField_ID, TableName, Codice.Replace("'", "''"))

        Dim db As New MSSqlServer
        objID = db.ExecuteScalar(strSQL, _DBConn)

        ' Starts at -1 so both "not found" and "found but MakeItem False" return -1.
        Dim ID As Integer = -1

        If Not objID Is Nothing Then
            ID = objID
        End If

        ' Only a missing code with MakeItem set creates a record; an existing code is returned
        ' unchanged.
        If ID = -1 AndAlso MakeItem Then
            Dim Item As Fornitore = Nothing
            Item.SetDefault()

            Item.Codice = Codice
            Item.Descrizione = "Fornitore " & Codice

            ' AddItem takes Item ByRef and writes the new key into Item.ID, which the next line
            ' returns.
            AddItem(Item)

            ID = Item.ID
        End If

        Return ID
    End Function

    ''' <summary>
    ''' Finds a supplier by exact VAT number, or -1 when the scalar is Nothing; with duplicate
    ''' numbers the first row the server returns wins, which CheckItem's uniqueness check prevents
    ''' only when electronic invoicing is active.
    ''' </summary>
    Public Overloads Function GetItemID(ByVal PartitaIVA As String) As Integer
        Dim strSQL As String = String.Format("SELECT {0} FROM {1} WHERE PartitaIVA = '{2}'",
                                             TableField_ID, TableName, PartitaIVA.Replace("'", "''"))
        Dim db As New MSSqlServer
        Dim objID As Object = db.ExecuteScalar(strSQL, _DBConn)
        If objID Is Nothing Then
            Return -1
        Else
            Return objID
        End If
    End Function

    ''' <summary>
    ''' Inserts the record through uspInsFornitore and writes the new key and timestamp back into
    ''' the caller's structure, so the same variable can go straight to UpdItem or DelItem. The
    ''' insert is logged first, with code and description.
    ''' </summary>
    Public Sub AddItem(ByRef Item As Fornitore)
        Log.WriteLog(Log.LevelType._Info, Log.LoggerType._Program, String.Format("Insert Fornitore: '{0} - {1}'", Item.Codice, Item.Descrizione))
        ' The two extra names tell the procedure wrapper which parameters return the timestamp and
        ' the key; after execution they are read from IDFieldValue and TimeStampFieldValue.
        Dim s As New MSSqlServer.StoredProcedureProperty("uspInsFornitore", "@TimeStampCol", "@IDFornitore")

        ' Names and values are matched by position, so any column added or moved must change both
        ' arrays at the same index; the last two names are the ones given to the constructor
        ' above.
        s.ParametersName = New String() {"@CodPriorita",
                                             "@Descrizione",
                                             "@RagioneSociale",
                                             "@Codice",
                                             "@Indirizzo",
                                             "@Citta",
                                             "@CAP",
                                             "@IndirizzoMail",
                                             "@Telefono1",
                                             "@Telefono2",
                                             "@PartitaIVA",
                                             "@CodiceFiscale",
                                             "@CodTipoFileAnag",
                                             "@CodTipoFileDoc",
                                             "@CodTipoFileOrdini",
                                             "@PathFileAnag",
                                             "@PathFileDoc",
                                             "@PathFileOrdini",
                                             "@FileAnag",
                                             "@FileDoc",
                                             "@FileOrdini",
                                             "@DataImportAnag",
                                             "@IDUnitaMisuraAcq",
                                             "@FLPrezziCartone",
                                             "@FLVarArtInfo",
                                             "@IDSchemaPagForn",
                                             "@Referente1_Nominativo",
                                             "@Referente1_Titolo",
                                             "@Referente1_NumTelUff",
                                             "@Referente1_NumTelCell",
                                             "@Referente1_NumTelFax",
                                             "@Referente1_IndEMail",
                                             "@Referente2_Nominativo",
                                             "@Referente2_Titolo",
                                             "@Referente2_NumTelUff",
                                             "@Referente2_NumTelCell",
                                             "@Referente2_NumTelFax",
                                             "@Referente2_IndEMail",
                                             "@Referente3_Nominativo",
                                             "@Referente3_Titolo",
                                             "@Referente3_NumTelUff",
                                             "@Referente3_NumTelCell",
                                             "@Referente3_NumTelFax",
                                             "@Referente3_IndEMail",
                                             "@Referente4_Nominativo",
                                             "@Referente4_Titolo",
                                             "@Referente4_NumTelUff",
                                             "@Referente4_NumTelCell",
                                             "@Referente4_NumTelFax",
                                             "@Referente4_IndEMail",
                                             "@Referente5_Nominativo",
                                             "@Referente5_Titolo",
                                             "@Referente5_NumTelUff",
                                             "@Referente5_NumTelCell",
                                             "@Referente5_NumTelFax",
                                             "@Referente5_IndEMail",
                                             "@Nota",
                                             "@FLCeDi",
                                             "@FLDocAcqNumAuto",
                                             "@FLDocAcqDataMovMerceNow",
                                             "@TimeStampCol",
                                             "@IDFornitore"}

        ' Enum fields are sent as their number in text, e.g. TipoFileOrdini.Cesar becomes "10" and
        ' Nessuno "0"; the final Nothing and -1 are the values given to @TimeStampCol and
        ' @IDFornitore.
        s.ParametersValue = New Object() {Item.CodPriorita,
                                              Item.Descrizione,
                                              Item.RagioneSociale,
                                              Item.Codice,
                                              Item.Indirizzo,
                                              Item.Citta,
                                              Item.CAP,
                                              Item.IndirizzoMail,
                                              Item.Telefono1,
                                              Item.Telefono2,
                                              Item.PartitaIVA,
                                              Item.CodiceFiscale,
                                              Item.CodTipoFileAnag.ToString("D"),
                                              Item.CodTipoFileDoc.ToString("D"),
                                              Item.CodTipoFileOrdini.ToString("D"),
                                              Item.PathFileAnag,
                                              Item.PathFileDoc,
                                              Item.PathFileOrdini,
                                              Item.FileAnag,
                                              Item.FileDoc,
                                              Item.FileOrdini,
                                              Item.DataImportAnag,
                                              Item.IDUnitaMisuraAcq,
                                              Item.FLPrezziCartone,
                                              Item.FLVarArtInfo,
                                              Item.IDSchemaPagForn,
                                              Item.Referente1_Nominativo,
                                              Item.Referente1_Titolo,
                                              Item.Referente1_NumTelUff,
                                              Item.Referente1_NumTelCell,
                                              Item.Referente1_NumTelFax,
                                              Item.Referente1_IndEMail,
                                              Item.Referente2_Nominativo,
                                              Item.Referente2_Titolo,
                                              Item.Referente2_NumTelUff,
                                              Item.Referente2_NumTelCell,
                                              Item.Referente2_NumTelFax,
                                              Item.Referente2_IndEMail,
                                              Item.Referente3_Nominativo,
                                              Item.Referente3_Titolo,
                                              Item.Referente3_NumTelUff,
                                              Item.Referente3_NumTelCell,
                                              Item.Referente3_NumTelFax,
                                              Item.Referente3_IndEMail,
                                              Item.Referente4_Nominativo,
                                              Item.Referente4_Titolo,
                                              Item.Referente4_NumTelUff,
                                              Item.Referente4_NumTelCell,
                                              Item.Referente4_NumTelFax,
                                              Item.Referente4_IndEMail,
                                              Item.Referente5_Nominativo,
                                              Item.Referente5_Titolo,
                                              Item.Referente5_NumTelUff,
                                              Item.Referente5_NumTelCell,
                                              Item.Referente5_NumTelFax,
                                              Item.Referente5_IndEMail,
                                              Item.Nota,
                                              Item.IsCeDi,
                                              Item.DocAcqNumAuto,
                                              Item.DocAcqDataMovMerceNow,
                                              Nothing,
                                              -1}

        Dim db As New MSSqlServer
        db.ExecStoredProcedure(s, _DBConn)

        ' Without ByRef the caller's copy would keep ID -1 and a Nothing timestamp; here they
        ' receive what the procedure returned.
        Item.ID = s.IDFieldValue
        Item.TimeStamp = s.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As Fornitore)
        Log.WriteLog(Log.LevelType._Info, Log.LoggerType._Program, String.Format("Update Fornitore: '{0} - {1}'", Item.Codice, Item.Descrizione))
        ' Only the timestamp is returned here; the key is an input, not an output, on update.
        Dim s As New MSSqlServer.StoredProcedureProperty("uspUpdFornitore", "@TimeStampCol")

        ' Same order as the insert list with @IDFornitore moved to the front and
        ' @OriginalTimeStampCol added before @TimeStampCol; keep it aligned with the values array
        ' below.
        s.ParametersName = New String() {"@IDFornitore",
                                             "@CodPriorita",
                                             "@Descrizione",
                                             "@RagioneSociale",
                                             "@Codice",
                                             "@Indirizzo",
                                             "@Citta",
                                             "@CAP",
                                             "@IndirizzoMail",
                                             "@Telefono1",
                                             "@Telefono2",
                                             "@PartitaIVA",
                                             "@CodiceFiscale",
                                             "@CodTipoFileAnag",
                                             "@CodTipoFileDoc",
                                             "@CodTipoFileOrdini",
                                             "@PathFileAnag",
                                             "@PathFileDoc",
                                             "@PathFileOrdini",
                                             "@FileAnag",
                                             "@FileDoc",
                                             "@FileOrdini",
                                             "@DataImportAnag",
                                             "@IDUnitaMisuraAcq",
                                             "@FLPrezziCartone",
                                             "@FLVarArtInfo",
                                             "@IDSchemaPagForn",
                                             "@Referente1_Nominativo",
                                             "@Referente1_Titolo",
                                             "@Referente1_NumTelUff",
                                             "@Referente1_NumTelCell",
                                             "@Referente1_NumTelFax",
                                             "@Referente1_IndEMail",
                                             "@Referente2_Nominativo",
                                             "@Referente2_Titolo",
                                             "@Referente2_NumTelUff",
                                             "@Referente2_NumTelCell",
                                             "@Referente2_NumTelFax",
                                             "@Referente2_IndEMail",
                                             "@Referente3_Nominativo",
                                             "@Referente3_Titolo",
                                             "@Referente3_NumTelUff",
                                             "@Referente3_NumTelCell",
                                             "@Referente3_NumTelFax",
                                             "@Referente3_IndEMail",
                                             "@Referente4_Nominativo",
                                             "@Referente4_Titolo",
                                             "@Referente4_NumTelUff",
                                             "@Referente4_NumTelCell",
                                             "@Referente4_NumTelFax",
                                             "@Referente4_IndEMail",
                                             "@Referente5_Nominativo",
                                             "@Referente5_Titolo",
                                             "@Referente5_NumTelUff",
                                             "@Referente5_NumTelCell",
                                             "@Referente5_NumTelFax",
                                             "@Referente5_IndEMail",
                                             "@Nota",
                                             "@FLCeDi",
                                             "@FLDocAcqNumAuto",
                                             "@FLDocAcqDataMovMerceNow",
                                             "@OriginalTimeStampCol",
                                             "@TimeStampCol"}

        ' Item.TimeStamp goes to @OriginalTimeStampCol and the final Nothing to @TimeStampCol,
        ' whose new value is read back after the call.
        s.ParametersValue = New Object() {Item.ID,
                                              Item.CodPriorita,
                                              Item.Descrizione,
                                              Item.RagioneSociale,
                                              Item.Codice,
                                              Item.Indirizzo,
                                              Item.Citta,
                                              Item.CAP,
                                              Item.IndirizzoMail,
                                              Item.Telefono1,
                                              Item.Telefono2,
                                              Item.PartitaIVA,
                                              Item.CodiceFiscale,
                                              Item.CodTipoFileAnag.ToString("D"),
                                              Item.CodTipoFileDoc.ToString("D"),
                                              Item.CodTipoFileOrdini.ToString("D"),
                                              Item.PathFileAnag,
                                              Item.PathFileDoc,
                                              Item.PathFileOrdini,
                                              Item.FileAnag,
                                              Item.FileDoc,
                                              Item.FileOrdini,
                                              Item.DataImportAnag,
                                              Item.IDUnitaMisuraAcq,
                                              Item.FLPrezziCartone,
                                              Item.FLVarArtInfo,
                                              Item.IDSchemaPagForn,
                                              Item.Referente1_Nominativo,
                                              Item.Referente1_Titolo,
                                              Item.Referente1_NumTelUff,
                                              Item.Referente1_NumTelCell,
                                              Item.Referente1_NumTelFax,
                                              Item.Referente1_IndEMail,
                                              Item.Referente2_Nominativo,
                                              Item.Referente2_Titolo,
                                              Item.Referente2_NumTelUff,
                                              Item.Referente2_NumTelCell,
                                              Item.Referente2_NumTelFax,
                                              Item.Referente2_IndEMail,
                                              Item.Referente3_Nominativo,
                                              Item.Referente3_Titolo,
                                              Item.Referente3_NumTelUff,
                                              Item.Referente3_NumTelCell,
                                              Item.Referente3_NumTelFax,
                                              Item.Referente3_IndEMail,
                                              Item.Referente4_Nominativo,
                                              Item.Referente4_Titolo,
                                              Item.Referente4_NumTelUff,
                                              Item.Referente4_NumTelCell,
                                              Item.Referente4_NumTelFax,
                                              Item.Referente4_IndEMail,
                                              Item.Referente5_Nominativo,
                                              Item.Referente5_Titolo,
                                              Item.Referente5_NumTelUff,
                                              Item.Referente5_NumTelCell,
                                              Item.Referente5_NumTelFax,
                                              Item.Referente5_IndEMail,
                                              Item.Nota,
                                              Item.IsCeDi,
                                              Item.DocAcqNumAuto,
                                              Item.DocAcqDataMovMerceNow,
                                              Item.TimeStamp,
                                              Nothing}

        Dim db As New MSSqlServer
        db.ExecStoredProcedure(s, _DBConn)

        ' Stored so that calling UpdItem again on the same variable sends the current row version.
        Item.TimeStamp = s.TimeStampFieldValue
    End Sub

    Public Sub DelItem(ByRef Item As Fornitore)
        Log.WriteLog(Log.LevelType._Info, Log.LoggerType._Program, String.Format("Delete Fornitore: '{0} - {1}'", Item.Codice, Item.Descrizione))
        Dim s As New MSSqlServer.StoredProcedureProperty("uspDelFornitore")

        s.ParametersName = New String() {"@IDFornitore",
                                             "@TimeStampCol"}

        s.ParametersValue = New Object() {Item.ID,
                                              Item.TimeStamp}

        Dim db As New MSSqlServer
        db.ExecStoredProcedure(s, _DBConn)
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order and the first failure is returned: code presence, code
    ''' uniqueness, description, then (only with electronic invoicing active) VAT presence, format
    ''' and uniqueness, and fiscal code presence, format and uniqueness. With invoicing off, a blank
    ''' optional code and Descrizione "X" return OK without any query.
    ''' </summary>
    Public Function CheckItem(ByRef Item As Fornitore, ByVal CodRequired As Boolean, ByVal GestioneFatturaElettronicaAttiva As Boolean) As CheckItemResult
        If CodRequired AndAlso String.IsNullOrWhiteSpace(Item.Codice) Then
            Return CheckItemResult.CodiceObbligatorio
        ElseIf Not String.IsNullOrWhiteSpace(Item.Codice) AndAlso Not CheckUniqueItemCod(Item.Codice, Item.ID) Then
            Return CheckItemResult.CodiceNonUnivoco
        ElseIf String.IsNullOrWhiteSpace(Item.Descrizione) Then
            Return CheckItemResult.DescrizioneObbligatoria
        ElseIf GestioneFatturaElettronicaAttiva AndAlso String.IsNullOrEmpty(Item.PartitaIVA.Trim) Then
            Return CheckItemResult.PartitaIVAObbligatoria
        ElseIf GestioneFatturaElettronicaAttiva AndAlso Not Stringhe.IsVatNumberOK(Item.PartitaIVA) Then
            Return CheckItemResult.PartitaIVANonCorretta
        ElseIf GestioneFatturaElettronicaAttiva AndAlso Not ControllaPartitaIVAUnivoca(Item.PartitaIVA, Item.ID) Then
            Return CheckItemResult.PartitaIVAGiaAssociata
        ElseIf GestioneFatturaElettronicaAttiva AndAlso String.IsNullOrEmpty(Item.CodiceFiscale.Trim) Then
            Return CheckItemResult.CodiceFiscaleObbligatorio
        ElseIf GestioneFatturaElettronicaAttiva AndAlso Not Stringhe.IsFiscalCodeOK(Item.CodiceFiscale) Then
            Return CheckItemResult.CodiceFiscaleNonCorretto
        ElseIf GestioneFatturaElettronicaAttiva AndAlso Not ControllaCodiceFiscaleUnivoco(Item.CodiceFiscale, Item.ID) Then
            Return CheckItemResult.CodiceFiscaleGiaAssociato
        Else
            Return CheckItemResult.OK
        End If
    End Function

#End Region

#Region "Construtor"

    ''' <summary>
    ''' Passes the table, view, key column, code column and a one-entry key-field array to AnagBase;
    ''' the queries here rely on the _DBConn connection used throughout the class.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)
        MyBase.New(DBParams, TableName, ViewName, TableField_ID, TableField_Codice, New String() {TableField_ID})
    End Sub

#End Region

End Class
