' Reads, writes and validates point-of-sale records stored in the PuntoVendita table, building on
' AnagBase, which receives the table, view, ID and code column names and supplies the shared
' _DBConn. Reads are built as SQL text and run through MSSqlServer, against the table or, in
' GetItem, the view. Inserts, updates and deletes go through stored procedures. The nested
' PuntoVendita structure carries one record. SetDefault gives it baseline values, GetItem overlays
' a row, and CheckItem applies the validation rules. The TimeStamp that GetItem, AddItem and
' UpdItem leave on the structure is what UpdItem and DelItem later send back, so each write should
' use the copy refreshed by the previous one.
Imports System.Collections.ObjectModel
Imports TPCommon
Imports TPSqlServer

Public Class PuntiVendita
    Inherits AnagBase

    ''' <summary>
    ''' Used both in the SQL text below and in the base constructor; several methods also spell
    ''' PuntoVendita inline, so a rename must touch those strings too.
    ''' </summary>
    Public Const TableName As String = "PuntoVendita"
    ''' <summary>
    ''' Only GetItem reads from the view. That is where the SiglaNazione columns used by CheckItem
    ''' come from.
    ''' </summary>
    Public Const ViewName As String = "viewPuntoVendita"
    ''' <summary>
    ''' Column names shared by the SQL text, the reader lookups in GetItem and the base constructor.
    ''' They must match the table and view column names exactly.
    ''' </summary>
    Public Const TableField_ID As String = "IDPV"
    Public Const TableField_IDClusterPrezzi As String = "IDClusterPrezzi"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_CodChiusuraSettimanale As String = "CodChiusuraSettimanale"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_RagioneSociale1 As String = "RagioneSociale1"
    Public Const TableField_RagioneSociale2 As String = "RagioneSociale2"
    Public Const TableField_IndirizzoSede As String = "IndirizzoSede"
    Public Const TableField_CAPSede As String = "CAPSede"
    Public Const TableField_CittaSede As String = "CittaSede"
    Public Const TableField_IDNazioneSede As String = "IDNazioneSede"
    Public Const TableField_ProvinciaSede As String = "ProvinciaSede"
    Public Const TableField_PartitaIVA As String = "PartitaIVA"
    Public Const TableField_CodiceFiscale As String = "CodiceFiscale"
    Public Const TableField_CAPAttivita As String = "CAPAttivita"
    Public Const TableField_IndirizzoAttivita As String = "IndirizzoAttivita"
    Public Const TableField_ProvinciaAttivita As String = "ProvinciaAttivita"
    Public Const TableField_CittaAttivita As String = "CittaAttivita"
    Public Const TableField_IDNazioneAttivita As String = "IDNazioneAttivita"
    Public Const TableField_DataAttivazione As String = "DataAttivazione"
    Public Const TableField_DataDisattivazione As String = "DataDisattivazione"
    Public Const TableField_IndirizzoEMail As String = "IndirizzoEMail"
    Public Const TableField_FatturaPA_FLAbilitaExport As String = "FatturaPA_FLAbilitaExport"
    Public Const TableField_FatturaPA_IDNazione As String = "FatturaPA_IDNazione"
    Public Const TableField_FatturaPA_Codice As String = "FatturaPA_Codice"
    Public Const TableField_FatturaPA_CodRegimeFiscale As String = "FatturaPA_CodRegimeFiscale"
    Public Const TableField_FatturaPA_ProgressivoInvio As String = "FatturaPA_ProgressivoInvio"
    Public Const TableField_FLAbilitaInsDocVend As String = "FLAbilitaInsDocVend"
    Public Const TableField_FLCorrispettiviVentilazioneIVA As String = "FLCorrispettiviVentilazioneIVA"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    Public Const TableField_DescrClusterPrezzi As String = "DescrClusterPrezzi"
    Public Const TableField_DescrModelloCasse As String = "DescrModelloCasse"
    Public Const TableField_DescrModelloBilance As String = "DescrModelloBilance"
    Public Const TableField_CodModelloCasse As String = "CodModelloCasse"
    Public Const TableField_CodModelloBilance As String = "CodModelloBilance"
    Public Const TableField_CodModelloEtichette As String = "CodModelloEtichette"
    Public Const TableField_ECommDataInvioVariazioni As String = "ECommDataInvioVariazioni"
    Public Const TableField_ECommDataRicezioneOrdini As String = "ECommDataRicezioneOrdini"
    Public Const TableField_FLMagEsterno As String = "FLMagEsterno"
    Public Const TableField_FLDeposito As String = "FLDeposito"
    Public Const TableField_TPVariazioniCodVersione As String = "TPVariazioniCodVersione"
    Public Const TableField_FatturaPA_SiglaNazione As String = "FatturaPA_SiglaNazione"
    Public Const TableField_SiglaNazioneSede As String = "SiglaNazioneSede"

    ''' <summary>
    ''' Display captions for the columns above; the three Descr captions put a line break between
    ''' their two words.
    ''' </summary>
    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_Descrizione As String = "Descrizione"
    Public Const CaptionField_RagioneSociale1 As String = "Ragione Sociale"
    Public Const CaptionField_IndirizzoSede As String = "Indirizzo Sede"
    Public Const CaptionField_CAPSede As String = "C.A.P. Sede"
    Public Const CaptionField_CittaSede As String = "Città Sede"
    Public Const CaptionField_ProvinciaSede As String = "Provincia Sede"
    Public Const CaptionField_PartitaIVA As String = "Partita I.V.A."
    Public Const CaptionField_CodiceFiscale As String = "Codice Fiscale"
    Public Const CaptionField_CAPAttivita As String = "C.A.P."
    Public Const CaptionField_IndirizzoAttivita As String = "Indirizzo"
    Public Const CaptionField_ProvinciaAttivita As String = "Prov."
    Public Const CaptionField_CittaAttivita As String = "Città"
    Public Const CaptionField_DescrClusterPrezzi As String = "Cluster" & vbCrLf & "Prezzi"
    Public Const CaptionField_DescrModelloCasse As String = "Modello" & vbCrLf & "Casse"
    Public Const CaptionField_DescrModelloBilance As String = "Modello" & vbCrLf & "Bilance"

    ''' <summary>
    ''' True when no other row already uses the trimmed code. Quotes are doubled so a code such as
    ''' O'1 stays a single SQL literal. With ItemID -1, the unsaved value from SetDefault, every row
    ''' is counted. Otherwise the item's own row is excluded, so re-saving item 5 with its unchanged
    ''' code "A01" counts only rows with IDPV other than 5 and still passes.
    ''' </summary>
    Private Function CheckUniqueItemCod(Codice As String, ItemID As Integer) As Boolean
        Dim SQLQuery As String
        If ItemID = -1 Then
            SQLQuery = String.Format("SELECT COUNT(*) FROM {0} WHERE Codice = '{1}'", TableName,
                                     Codice.Trim.Replace("'", "''"))
        Else
            SQLQuery = String.Format("SELECT COUNT(*) FROM {0} WHERE IDPV <> {1} AND Codice = '{2}'", TableName,
                                     ItemID, Codice.Trim.Replace("'", "''"))
        End If
        Dim DBMng As New MSSqlServer
        ' ExecuteScalar returns the COUNT(*) value; any count above zero means a clash.
        CheckUniqueItemCod = CInt(DBMng.ExecuteScalar(SQLQuery, _DBConn)) = 0
    End Function

    ''' <summary>
    ''' Looks up the price cluster of one point of sale directly in the table, returning -1 when no
    ''' row or no value is found.
    ''' </summary>
    Public Function GetClusterID(IDPV As Integer) As Integer
        Dim ReturnValue As Integer = -1
        Dim SQLQuery As String

        SQLQuery = String.Format("SELECT {0} FROM {1} WHERE IDPV = {2}", TableField_IDClusterPrezzi, TableName, IDPV)
        Dim DBMng As New MSSqlServer
        Dim objRes As Object

        objRes = DBMng.ExecuteScalar(SQLQuery, _DBConn)
        ' Nothing covers a missing row and DBNull a NULL column; both leave the -1 default.
        If Not objRes Is Nothing AndAlso Not IsDBNull(objRes) Then ReturnValue = CInt(objRes)

        GetClusterID = ReturnValue
    End Function

    ''' <summary>
    ''' Finds a point of sale by VAT number, also requiring the fiscal code when one is supplied,
    ''' and returns -1 when nothing matches. A null PartitaIVA is searched as an empty string.
    ''' </summary>
    Public Function GetItemID(PartitaIVA As String, CodiceFiscale As String) As Integer
        Dim ReturnValue As Integer = -1
        Dim SQLQuery As String

        ' With an empty or null fiscal code the match rests on PartitaIVA alone. TOP 1 has no
        ' ORDER BY, so which row comes back when several share the number is up to the server.
        If String.IsNullOrEmpty(CodiceFiscale) Then
            SQLQuery = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = '{3}'", TableField_ID, TableName,
                                     TableField_PartitaIVA, If(PartitaIVA, String.Empty).Replace("'", "''"))
        Else
            SQLQuery = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = '{3}' AND {4} = '{5}'", TableField_ID,
                                     TableName, TableField_PartitaIVA, If(PartitaIVA, String.Empty).Replace("'", "''"),
                                     TableField_CodiceFiscale, CodiceFiscale.Replace("'", "''"))
        End If
        Dim DBMng As New MSSqlServer
        Dim objRes As Object

        objRes = DBMng.ExecuteScalar(SQLQuery, _DBConn)
        If Not objRes Is Nothing Then ReturnValue = CInt(objRes)

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Returns the ID of the first row whose FLMagEsterno flag is zero, or -1 when there is none or
    ''' the value is NULL. Row choice among several such rows is not ordered.
    ''' </summary>
    Public Function GetItemID() As Integer
        Dim ReturnValue As Integer = -1
        Dim SQLQuery As String
        Dim DBMng As New MSSqlServer
        Dim objRes As Object

        SQLQuery = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = 0", TableField_ID, TableName,
                                 TableField_FLMagEsterno)

        objRes = DBMng.ExecuteScalar(SQLQuery, _DBConn)
        If Not objRes Is Nothing Then
            If Not IsDBNull(objRes) Then ReturnValue = CInt(objRes)
        End If

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Passes the ID picked by the parameterless GetItemID to the base class's GetItemCode
    ''' overload.
    ''' </summary>
    Public Overloads Function GetItemCode() As String
        Return GetItemCode(GetItemID)
    End Function

    ''' <summary>
    ''' Filter and Sort are appended as raw SQL fragments, so they must be valid T-SQL over the
    ''' table's columns. Blank or whitespace-only values are ignored. For example, Filter
    ''' "FLDeposito = 1" with Sort "Codice" gives SELECT Codice FROM PuntoVendita WHERE FLDeposito =
    ''' 1 ORDER BY Codice.
    ''' </summary>
    Public Function GetItemCodes(Optional Filter As String = Nothing, Optional Sort As String = Nothing) _
        As Collection(Of String)
        Dim SQLQuery As String

        SQLQuery = String.Format("SELECT {0} FROM {1}", TableField_Codice, TableName)

        If Not String.IsNullOrWhiteSpace(Filter) Then
            SQLQuery = String.Concat(SQLQuery, " WHERE ", Filter)
        End If

        If Not String.IsNullOrWhiteSpace(Sort) Then
            SQLQuery = String.Concat(SQLQuery, " ORDER BY ", Sort)
        End If

        Dim Res As New Collection(Of String)
        Dim DBMng As New MSSqlServer

        ' The Using block closes the reader even if reading a row throws.
        Using SQLDataReader As SqlClient.SqlDataReader = DBMng.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)
            While SQLDataReader.Read
                Res.Add(SQLDataReader(TableField_Codice).ToString)
            End While
        End Using

        Return Res
    End Function

    ''' <summary>
    ''' Loads one point of sale from the view. The structure is reset with SetDefault first, so an
    ''' unknown ID returns an item whose ID is still -1, and callers can test for that. Every column
    ''' converted with CInt, CDate or CBool must be non-NULL in the view, since those conversions
    ''' throw on DBNull.
    ''' </summary>
    Public Function GetItem(IDPV As Integer) As PuntoVendita
        Dim SQLDataReader As SqlClient.SqlDataReader
        Dim DBMng As New MSSqlServer
        Dim Item As PuntoVendita

        SQLDataReader = DBMng.ExecuteReader(String.Format("SELECT * FROM {0} WHERE {1} = {2}", ViewName, TableField_ID, IDPV),
                                            _DBConn, CommandBehavior.SingleResult, 360)
        Item = New PuntoVendita
        Item.SetDefault()
        If SQLDataReader.Read Then
            ' Values are read by column name, so the order of these assignments is free, but each
            ' name must exist in the view.
            Item.ID = CInt(SQLDataReader(TableField_ID))
            Item.IDClusterPrezzi = CInt(SQLDataReader(TableField_IDClusterPrezzi))
            Item.Codice = SQLDataReader(TableField_Codice).ToString
            Item.Descrizione = SQLDataReader(TableField_Descrizione).ToString
            Item.RagioneSociale1 = SQLDataReader(TableField_RagioneSociale1).ToString
            Item.RagioneSociale2 = SQLDataReader(TableField_RagioneSociale2).ToString
            Item.IndirizzoSede = SQLDataReader(TableField_IndirizzoSede).ToString
            Item.CAPSede = SQLDataReader(TableField_CAPSede).ToString
            Item.CittaSede = SQLDataReader(TableField_CittaSede).ToString
            Item.ProvinciaSede = SQLDataReader(TableField_ProvinciaSede).ToString
            Item.IDNazioneSede = CInt(SQLDataReader(TableField_IDNazioneSede))
            Item.PartitaIVA = SQLDataReader(TableField_PartitaIVA).ToString
            Item.CodiceFiscale = SQLDataReader(TableField_CodiceFiscale).ToString
            ' The Attivita columns fill the unsuffixed fields (CAP, Indirizzo, Provincia, Citta,
            ' IDNazione), while the Sede columns fill the fields ending in Sede.
            Item.CAP = SQLDataReader(TableField_CAPAttivita).ToString
            Item.Indirizzo = SQLDataReader(TableField_IndirizzoAttivita).ToString
            Item.Provincia = SQLDataReader(TableField_ProvinciaAttivita).ToString
            Item.Citta = SQLDataReader(TableField_CittaAttivita).ToString
            Item.IDNazione = CInt(SQLDataReader(TableField_IDNazioneAttivita))
            ' CType to an enum does not check membership, so a stored number with no named member
            ' still loads as that raw value.
            Item.TPVariazioniCodVersione = CType(SQLDataReader(TableField_TPVariazioniCodVersione), VerTPVariazioni)
            Item.CodModelloCasse = CType(SQLDataReader(TableField_CodModelloCasse), CodModelloCasse)
            Item.CodModelloBilance = CType(SQLDataReader(TableField_CodModelloBilance), CodModelloBilance)
            Item.CodModelloEtichette = CType(SQLDataReader(TableField_CodModelloEtichette), CodModelloEtichette)
            Item.DataAttivazione = CDate(SQLDataReader(TableField_DataAttivazione))
            Item.DataDisattivazione = CDate(SQLDataReader(TableField_DataDisattivazione))
            Item.IndirizzoEMail = SQLDataReader(TableField_IndirizzoEMail).ToString
            Item.MagEsterno = CBool(SQLDataReader(TableField_FLMagEsterno))
            Item.Deposito = CBool(SQLDataReader(TableField_FLDeposito))
            Item.ECommDataInvioVariazioni = CDate(SQLDataReader(TableField_ECommDataInvioVariazioni))
            Item.ECommDataRicezioneOrdini = CDate(SQLDataReader(TableField_ECommDataRicezioneOrdini))
            Item.FatturaPA_AbilitaExport = CBool(SQLDataReader(TableField_FatturaPA_FLAbilitaExport))
            Item.FatturaPA_IDNazione = CInt(SQLDataReader(TableField_FatturaPA_IDNazione))
            Item.FatturaPA_Codice = SQLDataReader(TableField_FatturaPA_Codice).ToString
            Item.FatturaPA_RegimeFiscale = CType(SQLDataReader(TableField_FatturaPA_CodRegimeFiscale), FatturaPA_RegimeFiscale)
            ' Both SiglaNazione values come only from the view. They are not sent by AddItem or
            ' UpdItem, yet CheckItem reads SiglaNazioneSede.
            Item.FatturaPA_SiglaNazione = SQLDataReader(TableField_FatturaPA_SiglaNazione).ToString
            Item.SiglaNazioneSede = SQLDataReader(TableField_SiglaNazioneSede).ToString
            Item.CorrispettiviVentilazioneIVA = CBool(SQLDataReader(TableField_FLCorrispettiviVentilazioneIVA))
            Item.CodChiusuraSettimanale = CType(SQLDataReader(TableField_CodChiusuraSettimanale), DateFunction.WeekDays)
            ' The row-version value is kept as an untyped object and passed back unchanged to
            ' UpdItem and DelItem.
            Item.TimeStamp = SQLDataReader(TableField_TimeStampCol)
        End If
        SQLDataReader.Close()

        Return Item
    End Function

    ''' <summary>
    ''' ByRef is needed because PuntoVendita is a structure. The new ID and timestamp must land in
    ''' the caller's variable, not in a copy. Names and values are matched by position, 36 of each,
    ''' so inserting a parameter means inserting its value at the same index.
    ''' </summary>
    Public Sub AddItem(ByRef Item As PuntoVendita)
        ' The constructor is given the timestamp and ID parameter names. After execution their
        ' values are read back through TimeStampFieldValue and IDFieldValue.
        Dim SPInfo As New MSSqlServer.StoredProcedureProperty("uspInsPuntoVendita", "@TimeStampCol", "@IDPV")

        SPInfo.ParametersName = New String() {"@IDClusterPrezzi", "@Codice", "@CodChiusuraSettimanale",
                                              "@RagioneSociale1", "@RagioneSociale2", "@IndirizzoSede", "@CAPSede", "@CittaSede",
                                              "@ProvinciaSede", "@IDNazioneSede", "@PartitaIVA",
                                              "@CodiceFiscale", "@CAPAttivita", "@IndirizzoAttivita",
                                              "@ProvinciaAttivita", "@CittaAttivita", "@IDNazioneAttivita",
                                              "@Descrizione", "@TPVariazioniCodVersione", "@CodModelloCasse",
                                              "@CodModelloBilance", "@CodModelloEtichette", "@IndirizzoEMail",
                                              "@FLMagEsterno", "@FLDeposito", "@ECommDataInvioVariazioni",
                                              "@ECommDataRicezioneOrdini",
                                              "@FatturaPA_FLAbilitaExport", "@FatturaPA_IDNazione",
                                              "@FatturaPA_Codice", "@FatturaPA_CodRegimeFiscale",
                                              "@DataAttivazione", "@DataDisattivazione", "@FLCorrispettiviVentilazioneIVA",
                                              "@TimeStampCol", "@IDPV"}
        ' ToString("D") sends an enum as the decimal string of its number, so
        ' CodModelloCasse.TPTouch goes out as "998". TPVariazioniCodVersione is passed as the enum
        ' itself.
        SPInfo.ParametersValue = New Object() {Item.IDClusterPrezzi, Item.Codice, Item.CodChiusuraSettimanale.ToString("D"), Item.RagioneSociale1, Item.RagioneSociale2,
                                               Item.IndirizzoSede, Item.CAPSede, Item.CittaSede,
                                               Item.ProvinciaSede, Item.IDNazioneSede, Item.PartitaIVA,
                                               Item.CodiceFiscale, Item.CAP, Item.Indirizzo,
                                               Item.Provincia, Item.Citta, Item.IDNazione, Item.Descrizione,
                                               Item.TPVariazioniCodVersione, Item.CodModelloCasse.ToString("D"), Item.CodModelloBilance.ToString("D"), Item.CodModelloEtichette.ToString("D"),
                                               Item.IndirizzoEMail,
                                               Item.MagEsterno, Item.Deposito, Item.ECommDataInvioVariazioni, Item.ECommDataRicezioneOrdini,
                                               Item.FatturaPA_AbilitaExport, Item.FatturaPA_IDNazione,
                                               Item.FatturaPA_Codice, Item.FatturaPA_RegimeFiscale.ToString("D"),
                                               Item.DataAttivazione, Item.DataDisattivazione, Item.CorrispettiviVentilazioneIVA,
                                               Nothing, -1}

        Dim DBMng As New MSSqlServer
        DBMng.ExecStoredProcedure(SPInfo, _DBConn, MSSqlServer.ReturnValueType.None, 360)
        ' Without these two assignments the caller's item would keep ID -1 and no timestamp, and a
        ' following UpdItem or DelItem would send those values.
        Item.ID = SPInfo.IDFieldValue
        Item.TimeStamp = SPInfo.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As PuntoVendita)
        Dim SPInfo As New MSSqlServer.StoredProcedureProperty("uspUpdPuntoVendita", "@TimeStampCol", Nothing)

        SPInfo.ParametersName = New String() {"@IDPV", "@IDClusterPrezzi", "@Codice", "@CodChiusuraSettimanale",
                                              "@RagioneSociale1", "@RagioneSociale2",
                                              "@IndirizzoSede", "@CAPSede", "@CittaSede", "@ProvinciaSede",
                                              "@IDNazioneSede", "@PartitaIVA",
                                              "@CodiceFiscale", "@CAPAttivita", "@IndirizzoAttivita",
                                              "@ProvinciaAttivita", "@CittaAttivita", "@IDNazioneAttivita",
                                              "@Descrizione", "@TPVariazioniCodVersione", "@CodModelloCasse",
                                              "@CodModelloBilance", "@CodModelloEtichette", "@IndirizzoEMail",
                                              "@FLMagEsterno", "@FLDeposito", "@ECommDataInvioVariazioni", "@ECommDataRicezioneOrdini",
                                              "@FatturaPA_FLAbilitaExport", "@FatturaPA_IDNazione",
                                              "@FatturaPA_Codice", "@FatturaPA_CodRegimeFiscale",
                                              "@DataAttivazione", "@DataDisattivazione", "@FLCorrispettiviVentilazioneIVA",
                                              "@OriginalTimeStampCol", "@TimeStampCol"}
        SPInfo.ParametersValue = New Object() {Item.ID, Item.IDClusterPrezzi, Item.Codice, Item.CodChiusuraSettimanale.ToString("D"), Item.RagioneSociale1, Item.RagioneSociale2,
                                               Item.IndirizzoSede, Item.CAPSede, Item.CittaSede,
                                               Item.ProvinciaSede, Item.IDNazioneSede, Item.PartitaIVA,
                                               Item.CodiceFiscale, Item.CAP, Item.Indirizzo,
                                               Item.Provincia, Item.Citta, Item.IDNazione, Item.Descrizione,
                                               Item.TPVariazioniCodVersione, Item.CodModelloCasse.ToString("D"),
                                               Item.CodModelloBilance.ToString("D"), Item.CodModelloEtichette.ToString("D"),
                                               Item.IndirizzoEMail,
                                               Item.MagEsterno, Item.Deposito, Item.ECommDataInvioVariazioni, Item.ECommDataRicezioneOrdini,
                                               Item.FatturaPA_AbilitaExport, Item.FatturaPA_IDNazione,
                                               Item.FatturaPA_Codice, Item.FatturaPA_RegimeFiscale.ToString("D"),
                                               Item.DataAttivazione, Item.DataDisattivazione, Item.CorrispettiviVentilazioneIVA,
                                               Item.TimeStamp, Nothing}

        Dim DBMng As New MSSqlServer
        DBMng.ExecStoredProcedure(SPInfo, _DBConn, MSSqlServer.ReturnValueType.None, 360)
        ' Refreshing the timestamp lets the same variable be passed to UpdItem or DelItem again.
        ' An older copy of the item would still carry the previous value.
        Item.TimeStamp = SPInfo.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Deletes by ID and sends the item's current timestamp along. Nothing is read back into the
    ''' item.
    ''' </summary>
    Public Sub DelItem(ByRef Item As PuntoVendita)
        Dim SPInfo As New MSSqlServer.StoredProcedureProperty("uspDelPuntoVendita", Nothing, Nothing)

        SPInfo.ParametersName = New String() {"@IDPV", "@TimeStampCol"}
        SPInfo.ParametersValue = New Object() {Item.ID, Item.TimeStamp}

        Dim DBMng As New MSSqlServer
        DBMng.ExecStoredProcedure(SPInfo, _DBConn, MSSqlServer.ReturnValueType.None, 360)
    End Sub

    ''' <summary>
    ''' Returns the first rule the item breaks, in a fixed order: code present, code unique,
    ''' description present, e-mail accepted, then the electronic-invoice rules. The invoice rules
    ''' run only when the caller passes True; the item's own FatturaPA_AbilitaExport is not
    ''' consulted. An item with both a blank code and a blank description therefore yields only
    ''' CodiceObbligatorio. The string fields are trimmed, so they must not be Nothing; SetDefault
    ''' and GetItem both leave them non-null.
    ''' </summary>
    Public Function CheckItem(ByRef Item As PuntoVendita, GestioneFatturaElettronicaAttiva As Boolean) As _
        CheckItemResult
        'Controlli sul campo Codice
        If String.IsNullOrWhiteSpace(Item.Codice) Then
            Return CheckItemResult.CodiceObbligatorio
        ElseIf Not CheckUniqueItemCod(Item.Codice, Item.ID) Then
            Return CheckItemResult.CodiceNonUnivoco
        End If

        'Controlli sul campo Descrizione
        If String.IsNullOrWhiteSpace(Item.Descrizione) Then
            Return CheckItemResult.DescrizioneObbligatoria
        End If

        'Controlli sul campo E-Mail
        If Not TPCommon.Stringhe.ISIndirizzoEMailOK(Item.IndirizzoEMail) Then
            Return CheckItemResult.IndirizzoEMailNonCorretto
        End If

        'Controlli se gestione fatturazione elettronica attiva
        If GestioneFatturaElettronicaAttiva Then
            ' All five head-office address conditions map to the same result, so the caller cannot
            ' tell which part is missing.
            If String.IsNullOrEmpty(Item.IndirizzoSede.Trim) Then
                Return CheckItemResult.FatturaPA_IndirizzoSedeNonCorretto
            ElseIf String.IsNullOrEmpty(Item.CAPSede.Trim) Then
                Return CheckItemResult.FatturaPA_IndirizzoSedeNonCorretto
            ElseIf String.IsNullOrEmpty(Item.CittaSede.Trim) Then
                Return CheckItemResult.FatturaPA_IndirizzoSedeNonCorretto
            ElseIf Item.IDNazioneSede = -1 Then
                Return CheckItemResult.FatturaPA_IndirizzoSedeNonCorretto
            ElseIf Item.SiglaNazioneSede.Equals("IT") AndAlso String.IsNullOrEmpty(Item.ProvinciaSede.Trim) Then
                Return CheckItemResult.FatturaPA_IndirizzoSedeNonCorretto
            ElseIf Item.FatturaPA_IDNazione = -1 Then
                Return CheckItemResult.FatturaPA_IDNazioneObbligatorio
            ElseIf String.IsNullOrEmpty(Item.FatturaPA_Codice.Trim) Then
                Return CheckItemResult.FatturaPA_CodiceObbligatorio
            ElseIf Item.FatturaPA_Codice.Trim.Length <> 7 Then
                Return CheckItemResult.FatturaPA_CodiceNonCorretto
            ElseIf Item.FatturaPA_RegimeFiscale = FatturaPA_RegimeFiscale.Nessuno Then
                Return CheckItemResult.FatturaPA_RegimeFiscaleObbligatorio
            End If
        End If

        Return CheckItemResult.OK
    End Function

    ''' <summary>
    ''' Same query as GetItemCodes without sorting, returned as an untyped ArrayList; the filter is
    ''' likewise appended as raw SQL.
    ''' </summary>
    Public Function GetItemsCodArrayList(Optional strFilter As String = Nothing) As ArrayList
        Dim Ris As New ArrayList
        Dim DBMng As New MSSqlServer
        Dim strSQL As String
        Dim SQLDr As SqlClient.SqlDataReader

        strSQL = "SELECT Codice FROM PuntoVendita"
        If Not String.IsNullOrWhiteSpace(strFilter) Then
            strSQL &= " WHERE " & strFilter
        End If

        SQLDr = DBMng.ExecuteReader(strSQL, _DBConn, CommandBehavior.SingleResult, 360)
        While SQLDr.Read
            Ris.Add(SQLDr(TableField_Codice).ToString)
        End While
        SQLDr.Close()

        Return Ris
    End Function

    ''' <summary>
    ''' Writes the date as a literal in yyyyMMdd HH:mm:ss form, a layout SQL Server reads the same
    ''' way whatever its language setting. Milliseconds are dropped.
    ''' </summary>
    Public Sub SetECommDataRicezioneOrdini(IDPV As Integer, Data As Date)
        Dim SQLCmd As String
        Dim DBMng As New MSSqlServer

        SQLCmd = String.Format("UPDATE PuntoVendita SET ECommDataRicezioneOrdini = '{0:yyyyMMdd HH:mm:ss}' WHERE IDPV = {1}",
                               Data, IDPV)
        DBMng.ExecuteNonQuery(SQLCmd, _DBConn, 30)
    End Sub

    ''' <summary>
    ''' Same literal format as SetECommDataRicezioneOrdini, applied to the other e-commerce date
    ''' column.
    ''' </summary>
    Public Sub SetECommDataInvioVariazioni(IDPV As Integer, Data As Date)
        Dim SQLCmd As String
        Dim DBMng As New MSSqlServer

        SQLCmd = String.Format("UPDATE PuntoVendita SET ECommDataInvioVariazioni = '{0:yyyyMMdd HH:mm:ss}' WHERE IDPV = {1}",
                               Data, IDPV)
        DBMng.ExecuteNonQuery(SQLCmd, _DBConn, 30)
    End Sub

    ''' <summary>
    ''' Reads UltimaDataImportDocVend straight from the table. That column has no constant and is
    ''' not loaded into the structure by GetItem.
    ''' </summary>
    Public Function GetUltimaDataImportDocVend(IDPV As Integer) As Date
        Dim SQLCmd As String
        Dim DBMng As New MSSqlServer

        SQLCmd = String.Format("SELECT UltimaDataImportDocVend FROM PuntoVendita  WHERE IDPV = {0}", IDPV)
        Return CDate(DBMng.ExecuteScalar(SQLCmd, _DBConn))
    End Function

    Public Sub SetUltimaDataImportDocVend(IDPV As Integer, Data As Date)
        Dim DBMng As New MSSqlServer
        Dim SQLCmd As String

        ' The .fff part keeps milliseconds in this column, unlike the two e-commerce dates.
        SQLCmd = String.Format("UPDATE {0} SET UltimaDataImportDocVend = '{1:yyyyMMdd HH:mm:ss.fff}' WHERE {2} = {3}",
                               TableName, Data, TableField_ID, IDPV)
        DBMng.ExecuteNonQuery(SQLCmd, _DBConn, 30)
    End Sub

    ''' <summary>
    ''' Returns the stored send counter. Reading it and writing it with
    ''' UpdFatturaPA_ProgressivoInvio are separate statements, so any increment happens in the
    ''' caller between the two calls.
    ''' </summary>
    Public Function GetFatturaPA_ProgressivoInvio(IDPV As Integer) As Integer
        Dim SQLCmd As String
        Dim DBMng As New MSSqlServer

        SQLCmd = String.Format("SELECT {0} FROM {1} WHERE {2} = {3}", TableField_FatturaPA_ProgressivoInvio, TableName,
                               TableField_ID, IDPV)

        Return CInt(DBMng.ExecuteScalar(SQLCmd, _DBConn))
    End Function

    ''' <summary>
    ''' Overwrites the counter with the given value and returns the result of ExecuteNonQuery
    ''' unchanged.
    ''' </summary>
    Public Function UpdFatturaPA_ProgressivoInvio(IDPV As Integer, ProgressivoInvio As Integer) As Integer
        Dim SQLCmd As String
        Dim DBMng As New MSSqlServer

        SQLCmd = String.Format("UPDATE {0} SET {1} = {2} WHERE {3} = {4}", TableName, TableField_FatturaPA_ProgressivoInvio, ProgressivoInvio,
                               TableField_ID, IDPV)

        Return DBMng.ExecuteNonQuery(SQLCmd, _DBConn, 30)
    End Function

    ''' <summary>
    ''' Passes the table, view, ID and code column names to AnagBase, along with an array holding
    ''' only the ID column.
    ''' </summary>
    Public Sub New(DBParams As MSSqlServer.DBParameters)
        MyBase.New(DBParams, TableName, ViewName, TableField_ID, TableField_Codice, New String() {TableField_ID})
    End Sub

    ''' <summary>
    ''' A value type holding one record. Copies are independent, which is why the write methods take
    ''' it ByRef. A freshly declared instance has Nothing strings and zero IDs, so SetDefault should
    ''' run before it is filled or checked.
    ''' </summary>
    Public Structure PuntoVendita
        Dim ID As Integer
        Dim IDClusterPrezzi As Integer
        Dim Codice As String
        Dim CodChiusuraSettimanale As DateFunction.WeekDays
        Dim Descrizione As String
        Dim RagioneSociale1 As String
        Dim RagioneSociale2 As String
        Dim IndirizzoSede As String
        Dim CAPSede As String
        Dim CittaSede As String
        Dim ProvinciaSede As String
        Dim IDNazioneSede As Integer
        Dim PartitaIVA As String
        Dim CodiceFiscale As String
        Dim CAP As String
        Dim Indirizzo As String
        Dim Provincia As String
        Dim Citta As String
        Dim IDNazione As Integer
        Dim TPVariazioniCodVersione As VerTPVariazioni
        Dim CodModelloCasse As CodModelloCasse
        Dim CodModelloBilance As CodModelloBilance
        Dim CodModelloEtichette As CodModelloEtichette
        Dim DataAttivazione As Date
        Dim DataDisattivazione As Date
        Dim IndirizzoEMail As String
        Dim MagEsterno As Boolean
        Dim Deposito As Boolean
        Dim ECommDataInvioVariazioni As Date
        Dim ECommDataRicezioneOrdini As Date
        Dim FatturaPA_AbilitaExport As Boolean
        Dim FatturaPA_IDNazione As Integer
        Dim FatturaPA_Codice As String
        Dim FatturaPA_RegimeFiscale As FatturaPA_RegimeFiscale
        Dim CorrispettiviVentilazioneIVA As Boolean
        Dim FatturaPA_SiglaNazione As String
        Dim SiglaNazioneSede As String

        Dim TimeStamp As Object

        ''' <summary>
        ''' -1 in the ID fields marks "unsaved" or "none chosen". CheckUniqueItemCod and CheckItem
        ''' test for exactly -1. The activation window defaults to a fixed early start and a
        ''' far-future end.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            IDClusterPrezzi = -1
            Codice = String.Empty
            CodChiusuraSettimanale = 0
            Descrizione = String.Empty
            RagioneSociale1 = String.Empty
            RagioneSociale2 = String.Empty
            IndirizzoSede = String.Empty
            CAPSede = String.Empty
            CittaSede = String.Empty
            ProvinciaSede = String.Empty
            IDNazioneSede = -1
            PartitaIVA = String.Empty
            CodiceFiscale = String.Empty
            CAP = String.Empty
            Indirizzo = String.Empty
            Provincia = String.Empty
            Citta = String.Empty
            IDNazione = -1
            TPVariazioniCodVersione = VerTPVariazioni.Standard
            ' CodModelloCasse has no zero member, so this line is what gives new items a named
            ' value.
            CodModelloCasse = CodModelloCasse.System
            CodModelloBilance = CodModelloBilance.Nessuno
            CodModelloEtichette = CodModelloEtichette.None
            IndirizzoEMail = String.Empty
            MagEsterno = False
            Deposito = False
            ECommDataInvioVariazioni = New Date(1900, 1, 1)
            ECommDataRicezioneOrdini = New Date(1900, 1, 1)
            FatturaPA_AbilitaExport = False
            FatturaPA_IDNazione = -1
            ' Seven zeros satisfy CheckItem's 7-character length rule, so only the caller's own
            ' value can make that check fail.
            FatturaPA_Codice = "0000000"
            FatturaPA_RegimeFiscale = FatturaPA_RegimeFiscale.Nessuno
            FatturaPA_SiglaNazione = String.Empty
            SiglaNazioneSede = String.Empty
            CorrispettiviVentilazioneIVA = False
            TimeStamp = Nothing
            DataAttivazione = New Date(1900, 1, 1)
            DataDisattivazione = New Date(2050, 12, 31)
        End Sub

    End Structure

    ''' <summary>
    ''' One code per CheckItem rule, with OK as zero. Every head-office address problem shares code
    ''' 5.
    ''' </summary>
    Public Enum CheckItemResult As Integer
        OK = 0
        CodiceObbligatorio = 1
        CodiceNonUnivoco = 2
        DescrizioneObbligatoria = 3
        IndirizzoEMailNonCorretto = 4
        FatturaPA_IndirizzoSedeNonCorretto = 5
        FatturaPA_IDNazioneObbligatorio = 6
        FatturaPA_CodiceObbligatorio = 7
        FatturaPA_CodiceNonCorretto = 8
        FatturaPA_RegimeFiscaleObbligatorio = 9
    End Enum

    ''' <summary>
    ''' Stored as the member's number, sent as a "D" string by AddItem and UpdItem and cast back in
    ''' GetItem. Nessuno (0) is the SetDefault value.
    ''' </summary>
    Public Enum CodModelloBilance As Short
        Nessuno = 0
        Mettler_WinShop = 1
        Omega = 2
        Bizerba_WinSWGX = 3
        Zenith = 4
    End Enum

    ''' <summary>
    ''' No member is zero, so a structure that skipped SetDefault holds an unnamed value. The
    ''' numbers, such as 997 to 999, are what the database stores.
    ''' </summary>
    Public Enum CodModelloCasse As Short
        NetPos = 1
        Orange = 2
        System = 3
        Wincor_UGalaxy = 4
        CavalieriDelTAU = 5
        IlConto = 6
        SystemSQLite = 7
        TPPosWS = 997
        TPTouch = 998
        TPVariazioni = 999
    End Enum

    ''' <summary>
    ''' None (0) is the SetDefault value; the number is stored and sent as a "D" string.
    ''' </summary>
    Public Enum CodModelloEtichette As Short
        None = 0
        NicolisProfimax = 1
        NicolisProfimaxPers1 = 2
    End Enum

    ''' <summary>
    ''' Each member's number matches its suffix, so RF12 is stored and sent as "12". There is no
    ''' member 3, and Nessuno (0) is the value CheckItem rejects when invoice rules apply.
    ''' </summary>
    Public Enum FatturaPA_RegimeFiscale As Integer
        Nessuno = 0
        RF01 = 1
        RF02 = 2
        RF04 = 4
        RF05 = 5
        RF06 = 6
        RF07 = 7
        RF08 = 8
        RF09 = 9
        RF10 = 10
        RF11 = 11
        RF12 = 12
        RF13 = 13
        RF14 = 14
        RF15 = 15
        RF16 = 16
        RF17 = 17
        RF18 = 18
        RF19 = 19
    End Enum

    ''' <summary>
    ''' Unlike the other enums, this one is passed to the stored procedures as the enum object, not
    ''' as a "D" string. Standard (0) is the SetDefault value.
    ''' </summary>
    Public Enum VerTPVariazioni As Integer
        Standard = 0
        Franchising = 99
    End Enum
End Class
