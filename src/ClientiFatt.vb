' Reads, writes, validates and flags billing-customer records kept in the ClienteFatturazione
' table. Reads go through viewClienteFatturazione so that the country abbreviations come along
' with each record. A ClienteFatt structure carries one record: GetItem fills it from the view,
' AddItem and UpdItem send it to stored procedures and write the new ID and TimeStamp back into
' it, and DelItem removes the row using that same ID and TimeStamp. CheckItem is separate from the
' save methods, so callers must run it themselves; it returns the first rule the record breaks,
' using the private COUNT queries for uniqueness. All database work goes through MSSqlServer on
' _DBConn, and each insert, update and delete writes an Info line to the log.
Imports System.Data.SqlClient
Imports TPCommon
Imports TPSqlServer

Public Class ClientiFatt
    Inherits AnagBase

    ''' <summary>
    ''' Inserts, updates, deletes, the COUNT checks and SetExportFlag work on the table. GetItem
    ''' reads the view, which must expose every TableField_ column it reads, including the two
    ''' SiglaNazione columns.
    ''' </summary>
    Public Const TableName As String = "ClienteFatturazione"
    Public Const ViewName As String = "viewClienteFatturazione"

    ''' <summary>
    ''' These column names also serve as stored-procedure parameter names once "@" is prefixed, so
    ''' renaming a constant renames the SQL parameter as well.
    ''' </summary>
    Public Const TableField_ID As String = "IDClienteFatt"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_RagioneSociale As String = "RagioneSociale"
    Public Const TableField_Cognome As String = "Cognome"
    Public Const TableField_Indirizzo As String = "Indirizzo"
    Public Const TableField_Citta As String = "Citta"
    Public Const TableField_Provincia As String = "Provincia"
    Public Const TableField_CAP As String = "CAP"
    Public Const TableField_IDNazione As String = "IDNazione"
    Public Const TableField_PartitaIVA As String = "PartitaIVA"
    Public Const TableField_CodiceFiscale As String = "CodiceFiscale"
    Public Const TableField_Telefono As String = "Telefono"
    Public Const TableField_IndirizzoEMail As String = "IndirizzoEMail"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_IDSchemaPagClienteFatt As String = "IDSchemaPagClienteFatt"
    Public Const TableField_IDClusterPrezzi As String = "IDClusterPrezzi"
    Public Const TableField_CodPrezzo As String = "CodPrezzo"
    Public Const TableField_FLSoloOrdini As String = "FLSoloOrdini"
    Public Const TableField_FLExportListinoArt As String = "FLExportListinoArt"
    Public Const TableField_FLExportDocVend As String = "FLExportDocVend"
    Public Const TableField_FLEsportato As String = "FLEsportato"
    Public Const TableField_FatturaPA_CodTipo As String = "FatturaPA_CodTipo"
    Public Const TableField_FatturaPA_IDNazione As String = "FatturaPA_IDNazione"
    Public Const TableField_FatturaPA_Codice As String = "FatturaPA_Codice"
    Public Const TableField_FatturaPA_CodEsigibilitaIVA As String = "FatturaPA_CodEsigibilitaIVA"
    Public Const TableField_FatturaPA_IndirizzoPEC As String = "FatturaPA_IndirizzoPEC"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    ''' <summary>
    ''' SiglaNazione and FatturaPA_SiglaNazione are read only from the view in GetItem, and none of
    ''' the names from here down is sent to the stored procedures.
    ''' </summary>
    Public Const TableField_FLScadenzePagamentoAperte As String = "FLScadenzePagamentoAperte"
    Public Const TableField_SiglaNazione As String = "SiglaNazione"
    Public Const TableField_FatturaPA_SiglaNazione As String = "FatturaPA_SiglaNazione"
    Public Const TableField_Nominativo As String = "Nominativo"


    ''' <summary>
    ''' Display labels paired with the column constants of the same suffix.
    ''' </summary>
    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_RagioneSociale As String = "Ragione Sociale"
    Public Const CaptionField_Cognome As String = "Cognome"
    Public Const CaptionField_PartitaIVA As String = "Partita I.V.A."
    Public Const CaptionField_CodiceFiscale As String = "Codice Fiscale"
    Public Const CaptionField_Nominativo As String = "Nominativo"

    ''' <summary>
    ''' CheckItem returns OK, which is 0 as the first member, or the single rule that failed first;
    ''' callers compare by name, so the member order carries no meaning.
    ''' </summary>
    Public Enum ClientiFatt_CheckItemResult
        OK
        CodiceObbligatorio
        CodiceNonUnivoco
        RagioneSocialeObbligatoria
        PartitaIVAObbligatoria
        PartitaIVANonCorretta
        PartitaIVAGiaAssociata
        CodiceFiscaleObbligatorio
        CodiceFiscaleNonCorretto
        CodiceFiscaleGiaAssociato
        FatturaPA_CognomeObbligatorio
        FatturaPA_IndirizzoSedeNonCorretto
        FatturaPA_IDNazioneObbligatorio
        FatturaPA_TipoObbligatorio
        FatturaPA_CodiceObbligatorio
        FatturaPA_CodiceNonCorretto
        FatturaPA_CodiceEsteroOmesso
        FatturaPA_EsigibilitaIVAObbligatoria
        FatturaPA_IndirizzoPECNonCorretto
    End Enum

    ''' <summary>
    ''' Stored as a Short: GetItem reads it with CShort, and AddItem and UpdItem send it as its
    ''' numeric string, for example PubblicaAmministrazione as "2". The code length CheckItem
    ''' demands depends on this value.
    ''' </summary>
    Public Enum FatturaPA_Tipo As Short
        Nessuno = 0
        Ditta = 1
        PubblicaAmministrazione = 2
        ConsumatoreFinale = 3
        Associazione = 4
    End Enum

    ''' <summary>
    ''' Nessuno means no choice has been made, and CheckItem rejects it whenever electronic
    ''' invoicing is active.
    ''' </summary>
    Public Enum FatturaPA_EsigibilitaIVA
        Nessuno = 0
        IVAImmediata = 1
        IVADifferita = 2
        ScissionePagamenti = 3
    End Enum

    ''' <summary>
    ''' A value type, so AddItem and UpdItem take it ByRef; only then do the returned ID and
    ''' TimeStamp reach the caller's copy. Integer IDs of -1 mean no row or no selection.
    ''' </summary>
    Public Structure ClienteFatt
        Public ID As Integer
        Public Codice As String
        Public RagioneSociale As String
        Public Cognome As String
        Public Indirizzo As String
        Public Citta As String
        Public Provincia As String
        Public CAP As String
        Public IDNazione As Integer
        Public PartitaIVA As String
        Public CodiceFiscale As String
        Public Telefono As String
        Public IndirizzoEMail As String
        Public Nota As String
        Public IDSchemaPagClienteFatt As Integer
        Public IDClusterPrezzi As Integer
        Public CodPrezzo As Int16
        Public SoloOrdini As Boolean
        Public ExportListinoArt As Boolean
        Public ExportDocVend As Boolean

        'Fatturazione elettronica
        Public FatturaPA_CodTipo As FatturaPA_Tipo
        Public FatturaPA_IDNazione As Integer
        Public FatturaPA_Codice As String
        Public FatturaPA_EsigibilitaIVA As FatturaPA_EsigibilitaIVA
        Public FatturaPA_IndirizzoPEC As String

        ''' <summary>
        ''' Kept as the raw object returned by the reader or the stored procedure and passed back
        ''' unchanged on update and delete; it is Nothing for a record that has not been saved.
        ''' </summary>
        Public TimeStamp As Object

        'extended Properties
        Public SiglaNazione As String
        ''' <summary>
        ''' Together with SiglaNazione, this is filled only by GetItem from the view. CheckItem
        ''' tests SiglaNazione against "IT", so an item built with SetDefault alone has an empty
        ''' value there and is treated as foreign.
        ''' </summary>
        Public FatturaPA_SiglaNazione As String

        ''' <summary>
        ''' A structure starts with Nothing strings and zero numbers, so this must run before use.
        ''' ID = -1 is how CheckItem and the uniqueness queries tell a new record from an existing
        ''' one.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            Codice = String.Empty
            RagioneSociale = String.Empty
            Cognome = String.Empty
            Indirizzo = String.Empty
            Citta = String.Empty
            Provincia = String.Empty
            CAP = String.Empty
            IDNazione = -1
            PartitaIVA = String.Empty
            CodiceFiscale = String.Empty
            Telefono = String.Empty
            IndirizzoEMail = String.Empty
            Nota = String.Empty
            IDSchemaPagClienteFatt = -1
            IDClusterPrezzi = -1
            CodPrezzo = 1
            SoloOrdini = False
            ExportListinoArt = False
            ExportDocVend = False

            'Fatturazione elettronica
            FatturaPA_CodTipo = FatturaPA_Tipo.Ditta
            FatturaPA_IDNazione = -1
            ' The seven-character default satisfies the length CheckItem requires for the default
            ' type, Ditta.
            FatturaPA_Codice = "0000000"
            FatturaPA_EsigibilitaIVA = FatturaPA_EsigibilitaIVA.Nessuno
            FatturaPA_IndirizzoPEC = String.Empty

            TimeStamp = Nothing

            'extended Properties
            SiglaNazione = String.Empty
            FatturaPA_SiglaNazione = String.Empty
        End Sub
    End Structure


    ''' <summary>
    ''' Counts the other rows that have the same trimmed code and returns True when there are none.
    ''' For a new item (ID -1) every row counts. For an existing one, say ID 42, row 42 is excluded
    ''' so the record does not clash with itself. Single quotes are doubled so that a code such as
    ''' O'B stays one literal, 'O''B'.
    ''' </summary>
    Private Function CheckUniqueItemCod(ByVal Codice As String, ByVal ItemID As Integer) As Boolean
        Dim sqlQuery As String
        Dim objMSDBUtility As MSSqlServer
        Dim RecordNum As Integer

        If ItemID = -1 Then
            sqlQuery = String.Format("SELECT COUNT(*) FROM {0} WHERE Codice = '{1}'", TableName, Codice.Trim.Replace("'", "''"))
        Else
            sqlQuery = String.Format("SELECT COUNT(*) FROM {0} WHERE IDClienteFatt <> {1} AND Codice = '{2}'", TableName, ItemID, Codice.Trim.Replace("'", "''"))
        End If

        objMSDBUtility = New MSSqlServer
        RecordNum = objMSDBUtility.ExecuteScalar(sqlQuery, _DBConn)

        CheckUniqueItemCod = (RecordNum = 0)
    End Function

    ''' <summary>
    ''' Same pattern as CheckUniqueItemCod, applied to the Partita IVA column; CheckItem calls it
    ''' only for new items.
    ''' </summary>
    Private Function ControllaPartitaIVAUnivoca(ByVal PartitaIVA As String, ByVal ItemID As Integer) As Boolean
        Dim sqlQuery As String
        Dim objMSDBUtility As MSSqlServer
        Dim RecordNum As Integer

        If ItemID = -1 Then
            sqlQuery = String.Format("SELECT COUNT(*) FROM {0} WHERE PartitaIVA = '{1}'", TableName, PartitaIVA.Trim.Replace("'", "''"))
        Else
            sqlQuery = String.Format("SELECT COUNT(*) FROM {0} WHERE IDClienteFatt <> {1} AND PartitaIVA = '{2}'", TableName, ItemID, PartitaIVA.Trim.Replace("'", "''"))
        End If

        objMSDBUtility = New MSSqlServer()
        RecordNum = objMSDBUtility.ExecuteScalar(sqlQuery, _DBConn)

        ControllaPartitaIVAUnivoca = (RecordNum = 0)
    End Function


    ''' <summary>
    ''' Same pattern again for the Codice Fiscale column, also called only for new items.
    ''' </summary>
    Private Function ControllaCodiceFiscaleUnivoco(ByVal CodiceFiscale As String, ByVal ItemID As Integer) As Boolean
        Dim sqlQuery As String
        Dim objMSDBUtility As MSSqlServer
        Dim RecordNum As Integer

        If ItemID = -1 Then
            sqlQuery = String.Format("SELECT COUNT(*) FROM {0} WHERE CodiceFiscale = '{1}'", TableName, CodiceFiscale.Trim.Replace("'", "''"))
        Else
            sqlQuery = String.Format("SELECT COUNT(*) FROM {0} WHERE IDClienteFatt <> {1} AND CodiceFiscale = '{2}'", TableName, ItemID, CodiceFiscale.Trim.Replace("'", "''"))
        End If

        objMSDBUtility = New MSSqlServer
        RecordNum = objMSDBUtility.ExecuteScalar(sqlQuery, _DBConn)

        ControllaCodiceFiscaleUnivoco = (RecordNum = 0)
    End Function

    ''' <summary>
    ''' Looks up the ID by Partita IVA first and falls back to Codice Fiscale only when that finds
    ''' nothing. It returns -1 when both arguments are empty or neither lookup matches. Unlike the
    ''' uniqueness checks, the values are not trimmed, so stray spaces make the lookup miss.
    ''' </summary>
    Public Function GetItemID(ByVal PartitaIVA As String, ByVal CodiceFiscale As String) As Integer
        Dim objValue As Object
        Dim ItemID As Integer = -1

        If Not String.IsNullOrEmpty(PartitaIVA) Then
            objValue = (New MSSqlServer).ExecuteScalar(String.Format("SELECT {0} FROM {1} WHERE {2} = '{3}'", TableField_ID, TableName, TableField_PartitaIVA, PartitaIVA.Replace("'", "''")), _DBConn)

            ' A lookup that yields Nothing is mapped to -1, the same "not found" marker used by
            ' ClienteFatt.ID.
            ItemID = If(objValue Is Nothing, -1, CInt(objValue))
        End If

        If ItemID = -1 AndAlso Not String.IsNullOrEmpty(CodiceFiscale) Then
            objValue = (New MSSqlServer).ExecuteScalar(String.Format("SELECT {0} FROM {1} WHERE {2} = '{3}'", TableField_ID, TableName, TableField_CodiceFiscale, CodiceFiscale.Replace("'", "''")), _DBConn)

            ItemID = If(objValue Is Nothing, -1, CInt(objValue))
        End If

        Return ItemID
    End Function

    ''' <summary>
    ''' SetDefault runs before the read, so when no row matches, the returned structure has ID -1
    ''' and default values rather than an error; callers test ID to tell the cases apart.
    ''' </summary>
    Public Function GetItem(ByVal IDClienteFatt As Integer) As ClienteFatt
        Dim sqlQuery As String
        Dim objReader As SqlDataReader
        Dim newItem As ClienteFatt


        ' Reads the view rather than the table so that the SiglaNazione columns are available.
        sqlQuery = String.Format("SELECT * FROM {0} WHERE {1} = {2}", ViewName, TableField_ID, IDClienteFatt)
        ' SingleResult with a 360-second timeout; the reader is closed below whether or not a row
        ' was found.
        objReader = (New MSSqlServer).ExecuteReader(sqlQuery, _DBConn, CommandBehavior.SingleResult, 360)

        With newItem
            .SetDefault()
            If objReader.Read Then
                .ID = CInt(objReader.Item(TableField_ID))
                .Codice = objReader.Item(TableField_Codice).ToString
                .RagioneSociale = objReader.Item(TableField_RagioneSociale).ToString
                .Cognome = objReader.Item(TableField_Cognome).ToString
                .Indirizzo = objReader.Item(TableField_Indirizzo).ToString
                .Citta = objReader.Item(TableField_Citta).ToString
                .Provincia = objReader.Item(TableField_Provincia).ToString
                .CAP = objReader.Item(TableField_CAP).ToString
                .IDNazione = CInt(objReader.Item(TableField_IDNazione))
                .PartitaIVA = objReader.Item(TableField_PartitaIVA).ToString
                .CodiceFiscale = objReader.Item(TableField_CodiceFiscale).ToString
                .Telefono = objReader.Item(TableField_Telefono).ToString
                .IndirizzoEMail = objReader.Item(TableField_IndirizzoEMail).ToString
                .Nota = objReader.Item(TableField_Nota).ToString
                .IDSchemaPagClienteFatt = CInt(objReader.Item(TableField_IDSchemaPagClienteFatt))
                .IDClusterPrezzi = CInt(objReader.Item(TableField_IDClusterPrezzi))
                .CodPrezzo = CShort(objReader.Item(TableField_CodPrezzo))
                .SoloOrdini = CBool(objReader.Item(TableField_FLSoloOrdini))
                .ExportListinoArt = CBool(objReader.Item(TableField_FLExportListinoArt))
                .ExportDocVend = CBool(objReader.Item(TableField_FLExportDocVend))

                ' The Short column is converted into the FatturaPA_Tipo enum; the next line
                ' converts the Integer esigibilità code in the same way.
                .FatturaPA_CodTipo = CShort(objReader.Item(TableField_FatturaPA_CodTipo))
                .FatturaPA_IDNazione = CInt(objReader.Item(TableField_FatturaPA_IDNazione))
                .FatturaPA_Codice = objReader.Item(TableField_FatturaPA_Codice).ToString
                .FatturaPA_EsigibilitaIVA = CInt(objReader.Item(TableField_FatturaPA_CodEsigibilitaIVA))
                .FatturaPA_IndirizzoPEC = objReader.Item(TableField_FatturaPA_IndirizzoPEC).ToString
                ' The stored TimeStamp must be kept; UpdItem and DelItem send it back to identify
                ' the version that was read.
                .TimeStamp = objReader.Item(TableField_TimeStampCol)

                .SiglaNazione = objReader.Item(TableField_SiglaNazione).ToString
                .FatturaPA_SiglaNazione = objReader.Item(TableField_FatturaPA_SiglaNazione).ToString
            End If
            ' Closes the reader in both branches, because the method has no Using block.
            objReader.Close()
        End With

        Return newItem
    End Function

    Public Sub AddItem(ByRef Item As ClienteFatt)
        Dim SPParams As MSSqlServer.StoredProcedureProperty

        SPParams = New MSSqlServer.StoredProcedureProperty("uspInsClienteFatt", "@" & TableField_TimeStampCol, "@" & TableField_ID)
        SPParams.ParametersName = {
            "@" & TableField_Codice,
            "@" & TableField_RagioneSociale,
            "@" & TableField_Cognome,
            "@" & TableField_Indirizzo,
            "@" & TableField_Citta,
            "@" & TableField_Provincia,
            "@" & TableField_CAP,
            "@" & TableField_IDNazione,
            "@" & TableField_PartitaIVA,
            "@" & TableField_CodiceFiscale,
            "@" & TableField_Telefono,
            "@" & TableField_IndirizzoEMail,
            "@" & TableField_Nota,
            "@" & TableField_IDSchemaPagClienteFatt,
            "@" & TableField_IDClusterPrezzi,
            "@" & TableField_CodPrezzo,
            "@" & TableField_FLSoloOrdini,
            "@" & TableField_FLExportListinoArt,
            "@" & TableField_FLExportDocVend,
            "@" & TableField_FatturaPA_CodTipo,
            "@" & TableField_FatturaPA_IDNazione,
            "@" & TableField_FatturaPA_Codice,
            "@" & TableField_FatturaPA_CodEsigibilitaIVA,
            "@" & TableField_FatturaPA_IndirizzoPEC,
            "@" & TableField_TimeStampCol,
            "@" & TableField_ID}
        ' Booleans are sent as 1 or 0, and enums as their numeric string via ToString("D"), so
        ' Ditta becomes "1". The last two entries, Nothing and -1, are placeholders in the
        ' timestamp and ID slots.
        SPParams.ParametersValue = {
            Item.Codice,
            Item.RagioneSociale,
            Item.Cognome,
            Item.Indirizzo,
            Item.Citta,
            Item.Provincia,
            Item.CAP,
            Item.IDNazione,
            Item.PartitaIVA,
            Item.CodiceFiscale,
            Item.Telefono,
            Item.IndirizzoEMail,
            Item.Nota,
            Item.IDSchemaPagClienteFatt,
            Item.IDClusterPrezzi,
            Item.CodPrezzo,
            IIf(Item.SoloOrdini, 1, 0),
            IIf(Item.ExportListinoArt, 1, 0),
            IIf(Item.ExportDocVend, 1, 0),
            Item.FatturaPA_CodTipo.ToString("D"),
            Item.FatturaPA_IDNazione,
            Item.FatturaPA_Codice,
            Item.FatturaPA_EsigibilitaIVA.ToString("D"),
            Item.FatturaPA_IndirizzoPEC,
            Nothing,
            -1}

        Dim objMSDBUtility As MSSqlServer = New MSSqlServer
        objMSDBUtility.ExecStoredProcedure(SPParams, _DBConn, MSSqlServer.ReturnValueType.None, 360)
        ' The new ID and TimeStamp read back from SPParams are copied into the caller's item
        ' through ByRef, so the item can be updated or deleted at once.
        Item.ID = SPParams.IDFieldValue
        Item.TimeStamp = SPParams.TimeStampFieldValue

        ' The log line records ID, code, name, Partita IVA and Codice Fiscale under the TPSincro
        ' logger; UpdItem and DelItem write the same shape.
        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.TPSincro, "Clienti Fatturazione AddItem " & Item.ID & " - " & Item.Codice & " - " & Item.RagioneSociale & " - " & Item.PartitaIVA & " - " & Item.CodiceFiscale, Nothing, Nothing)
    End Sub

    Public Sub UpdItem(ByRef Item As ClienteFatt)
        Dim SPParams As MSSqlServer.StoredProcedureProperty

        SPParams = New MSSqlServer.StoredProcedureProperty("uspUpdClienteFatt", "@" & TableField_TimeStampCol, Nothing)
        SPParams.ParametersName = {
            "@" & TableField_ID,
            "@" & TableField_Codice,
            "@" & TableField_RagioneSociale,
            "@" & TableField_Cognome,
            "@" & TableField_Indirizzo,
            "@" & TableField_Citta,
            "@" & TableField_Provincia,
            "@" & TableField_CAP,
            "@" & TableField_IDNazione,
            "@" & TableField_PartitaIVA,
            "@" & TableField_CodiceFiscale,
            "@" & TableField_Telefono,
            "@" & TableField_IndirizzoEMail,
            "@" & TableField_Nota,
            "@" & TableField_IDSchemaPagClienteFatt,
            "@" & TableField_IDClusterPrezzi,
            "@" & TableField_CodPrezzo,
            "@" & TableField_FLSoloOrdini,
            "@" & TableField_FLExportListinoArt,
            "@" & TableField_FLExportDocVend,
            "@" & TableField_FatturaPA_CodTipo,
            "@" & TableField_FatturaPA_IDNazione,
            "@" & TableField_FatturaPA_Codice,
            "@" & TableField_FatturaPA_CodEsigibilitaIVA,
            "@" & TableField_FatturaPA_IndirizzoPEC,
            "@OriginalTimeStampCol",
            "@" & TableField_TimeStampCol}
        SPParams.ParametersValue = {
            Item.ID,
            Item.Codice,
            Item.RagioneSociale,
            Item.Cognome,
            Item.Indirizzo,
            Item.Citta,
            Item.Provincia,
            Item.CAP,
            Item.IDNazione,
            Item.PartitaIVA,
            Item.CodiceFiscale,
            Item.Telefono,
            Item.IndirizzoEMail,
            Item.Nota,
            Item.IDSchemaPagClienteFatt,
            Item.IDClusterPrezzi,
            Item.CodPrezzo,
            IIf(Item.SoloOrdini, 1, 0),
            IIf(Item.ExportListinoArt, 1, 0),
            IIf(Item.ExportDocVend, 1, 0),
            Item.FatturaPA_CodTipo.ToString("D"),
            Item.FatturaPA_IDNazione,
            Item.FatturaPA_Codice,
            Item.FatturaPA_EsigibilitaIVA.ToString("D"),
            Item.FatturaPA_IndirizzoPEC,
            Item.TimeStamp,
            Nothing}
        Dim objMSDBUtility As MSSqlServer = New MSSqlServer
        objMSDBUtility.ExecStoredProcedure(SPParams, _DBConn, MSSqlServer.ReturnValueType.None, 360)
        ' The refreshed TimeStamp is stored in the item; without this, a following UpdItem or
        ' DelItem would send the value from before this update.
        Item.TimeStamp = SPParams.TimeStampFieldValue

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.TPSincro, "Clienti Fatturazione UpdItem " & Item.ID & " - " & Item.Codice & " - " & Item.RagioneSociale & " - " & Item.PartitaIVA & " - " & Item.CodiceFiscale, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Deletes through uspDelClienteFatt with no values read back, sending the ID and the TimeStamp
    ''' last read. The item is not modified; its code and names serve only the log line.
    ''' </summary>
    Public Sub DelItem(ByRef Item As ClienteFatt)
        Dim SPParams As MSSqlServer.StoredProcedureProperty

        SPParams = New MSSqlServer.StoredProcedureProperty("uspDelClienteFatt", Nothing, Nothing)
        SPParams.ParametersName = {
            "@" & TableField_ID,
            "@" & TableField_TimeStampCol}
        SPParams.ParametersValue = {
            Item.ID,
            Item.TimeStamp}

        Dim objMSDBUtility As MSSqlServer = New MSSqlServer
        objMSDBUtility.ExecStoredProcedure(SPParams, _DBConn, MSSqlServer.ReturnValueType.None, 360)

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.TPSincro, "Clienti Fatturazione DelItem " & Item.ID & " - " & Item.Codice & " - " & Item.RagioneSociale & " - " & Item.PartitaIVA & " - " & Item.CodiceFiscale, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Rules run in a fixed order, and the first failure is returned. Codice is required only when
    ''' CodRequired is set, but any non-blank code must be unique. RagioneSociale is always
    ''' required. Everything after that applies only when electronic invoicing is active, so with
    ''' the flag off a record with a name and a valid code returns OK.
    ''' </summary>
    Public Function CheckItem(ByRef Item As ClienteFatt, ByVal CodRequired As Boolean, ByVal GestioneFatturaElettronicaAttiva As Boolean) As ClientiFatt_CheckItemResult

        If CodRequired AndAlso String.IsNullOrWhiteSpace(Item.Codice) Then Return ClientiFatt_CheckItemResult.CodiceObbligatorio

        If Not String.IsNullOrWhiteSpace(Item.Codice) AndAlso
           Not CheckUniqueItemCod(Item.Codice, Item.ID) Then Return ClientiFatt_CheckItemResult.CodiceNonUnivoco

        If String.IsNullOrWhiteSpace(Item.RagioneSociale) Then Return ClientiFatt_CheckItemResult.RagioneSocialeObbligatoria

        'Controlli specifici FATTURA PA
        If GestioneFatturaElettronicaAttiva Then
            ' The registered address needs Indirizzo, CAP, Citta and a nation. Provincia is added
            ' only when SiglaNazione is exactly "IT"; Equals is case-sensitive, so "it" does not
            ' match.
            If String.IsNullOrEmpty(Item.Indirizzo.Trim()) Then Return ClientiFatt_CheckItemResult.FatturaPA_IndirizzoSedeNonCorretto
            If String.IsNullOrEmpty(Item.CAP.Trim()) Then Return ClientiFatt_CheckItemResult.FatturaPA_IndirizzoSedeNonCorretto
            If String.IsNullOrEmpty(Item.Citta.Trim()) Then Return ClientiFatt_CheckItemResult.FatturaPA_IndirizzoSedeNonCorretto
            If Item.IDNazione = -1 Then Return ClientiFatt_CheckItemResult.FatturaPA_IndirizzoSedeNonCorretto
            If Item.SiglaNazione.Equals("IT") Then
                If String.IsNullOrEmpty(Item.Provincia.Trim()) Then Return ClientiFatt_CheckItemResult.FatturaPA_IndirizzoSedeNonCorretto
            End If

            ' The invoicing nation and the recipient type must both be chosen before the code
            ' itself is examined.
            If Item.FatturaPA_IDNazione = -1 Then Return ClientiFatt_CheckItemResult.FatturaPA_IDNazioneObbligatorio
            If Item.FatturaPA_CodTipo = FatturaPA_Tipo.Nessuno Then Return ClientiFatt_CheckItemResult.FatturaPA_TipoObbligatorio

            If String.IsNullOrEmpty(Item.FatturaPA_Codice.Trim()) Then Return ClientiFatt_CheckItemResult.FatturaPA_CodiceObbligatorio
            ' Code length depends on the type, measured after trimming: Ditta and Associazione
            ' need 7 characters, PubblicaAmministrazione 6. For example, the default "0000000"
            ' passes for Ditta but fails once the type is switched to PubblicaAmministrazione.
            ' ConsumatoreFinale has no length rule but needs Cognome.
            If Item.FatturaPA_CodTipo = FatturaPA_Tipo.Ditta OrElse Item.FatturaPA_CodTipo = FatturaPA_Tipo.Associazione Then
                If Item.FatturaPA_Codice.Trim.Length <> 7 Then Return ClientiFatt_CheckItemResult.FatturaPA_CodiceNonCorretto
            End If
            If Item.FatturaPA_CodTipo = FatturaPA_Tipo.PubblicaAmministrazione Then
                If Item.FatturaPA_Codice.Trim.Length <> 6 Then Return ClientiFatt_CheckItemResult.FatturaPA_CodiceNonCorretto
            End If
            If Item.FatturaPA_CodTipo = FatturaPA_Tipo.ConsumatoreFinale Then
                If String.IsNullOrWhiteSpace(Item.Cognome) Then Return ClientiFatt_CheckItemResult.FatturaPA_CognomeObbligatorio
            End If

            ' Italian clients: only Ditta must have a Partita IVA that passes
            ' Stringhe.IsVatNumberOK, while other types may leave it blank. Codice Fiscale is
            ' required and validated for every type. Duplicates of either are checked only when ID
            ' is -1, so updates skip them. Any other SiglaNazione, including empty, takes the Else
            ' branch, where FatturaPA_Codice must equal "XXXXXXX" exactly, with no trimming.
            If Item.SiglaNazione.Equals("IT") Then
                If Item.FatturaPA_CodTipo = FatturaPA_Tipo.Ditta Then
                    If String.IsNullOrWhiteSpace(Item.PartitaIVA) Then Return ClientiFatt_CheckItemResult.PartitaIVAObbligatoria
                End If

                If Item.FatturaPA_CodTipo = FatturaPA_Tipo.Ditta Then
                    If Not Stringhe.IsVatNumberOK(Item.PartitaIVA) Then Return ClientiFatt_CheckItemResult.PartitaIVANonCorretta
                End If

                If Item.ID = -1 AndAlso Not String.IsNullOrWhiteSpace(Item.PartitaIVA) AndAlso
                    Not ControllaPartitaIVAUnivoca(Item.PartitaIVA, Item.ID) Then Return ClientiFatt_CheckItemResult.PartitaIVAGiaAssociata

                'se il cliente è italiano allora il codice fiscale è obbligatorio
                If String.IsNullOrWhiteSpace(Item.CodiceFiscale) Then Return ClientiFatt_CheckItemResult.CodiceFiscaleObbligatorio
                'controllo di validità
                If Not Stringhe.IsFiscalCodeOK(Item.CodiceFiscale) Then Return ClientiFatt_CheckItemResult.CodiceFiscaleNonCorretto

                If Item.ID = -1 AndAlso Not ControllaCodiceFiscaleUnivoco(Item.CodiceFiscale, Item.ID) Then Return ClientiFatt_CheckItemResult.CodiceFiscaleGiaAssociato
            Else
                'Per i clienti esteri mettere il seguente codice per campo FatturaPA_Codice: XXXXXXX

                If Item.FatturaPA_Codice <> "XXXXXXX" Then Return ClientiFatt_CheckItemResult.FatturaPA_CodiceEsteroOmesso
            End If

            ' An esigibilità choice is required for every client, Italian or foreign.
            If Item.FatturaPA_EsigibilitaIVA = FatturaPA_EsigibilitaIVA.Nessuno Then Return ClientiFatt_CheckItemResult.FatturaPA_EsigibilitaIVAObbligatoria

            ' The PEC address is optional; it is validated with Stringhe.ISIndirizzoEMailOK only
            ' when it is non-empty.
            If Not String.IsNullOrEmpty(Item.FatturaPA_IndirizzoPEC) AndAlso
                Not Stringhe.ISIndirizzoEMailOK(Item.FatturaPA_IndirizzoPEC) Then Return ClientiFatt_CheckItemResult.FatturaPA_IndirizzoPECNonCorretto
        End If

        Return ClientiFatt_CheckItemResult.OK
    End Function

    ''' <summary>
    ''' Sets FLEsportato to 1 with a direct UPDATE and a 30-second timeout instead of a stored
    ''' procedure. It takes only the ID and changes no ClienteFatt held by the caller.
    ''' </summary>
    Public Sub SetExportFlag(ByVal IDClienteFatt As Integer)
        Dim objMSDBUtility As MSSqlServer = New MSSqlServer
        Dim sqlCommand As String

        sqlCommand = String.Format("UPDATE {0} SET {1} = 1 WHERE {2} = {3}", TableName, TableField_FLEsportato, TableField_ID, IDClienteFatt)

        objMSDBUtility.ExecuteNonQuery(sqlCommand, _DBConn, 30)
    End Sub

    ''' <summary>
    ''' Passes the table, view, ID-column and code-column names to AnagBase, together with the
    ''' connection parameters.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)
        MyBase.New(DBParams, TableName, ViewName, TableField_ID, TableField_Codice, Nothing)
    End Sub
End Class
