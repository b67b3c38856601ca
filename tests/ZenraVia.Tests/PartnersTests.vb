Imports System.Data.SqlClient

''' <summary>Suppliers, manufacturers and invoiced customers, through the stand-in.</summary>
<Collection("Database")>
Public Class PartnersTests
    Private ReadOnly Db As DatabaseFixture

    Public Sub New(Db As DatabaseFixture)
        Me.Db = Db
    End Sub

    ''' <summary>
    ''' Fornitori stores a byte array (FLVarArtInfo), a date and a Byte priority, and the array must
    ''' survive both AddItem and a later UpdItem. GetItemIDCeDi finds the supplier flagged IsCeDi,
    ''' the one-argument GetItemID matches the PartitaIVA, and GetItemID with a code and False
    ''' matches the code without creating a row.
    ''' </summary>
    <Fact>
    Public Sub Fornitori_Maintain_ReadAndSaveKeepsEveryField()
        Using Forn As New Fornitori(Db.DBParams)
            Dim Item As New Fornitori.Fornitore
            Item.SetDefault()
            Item.Codice = "F1" : Item.Descrizione = "Fornitore uno" : Item.CodPriorita = 2 : Item.PartitaIVA = "01234567897"
            Item.DataImportAnag = #3/4/2025 10:30:00 AM# : Item.FLVarArtInfo = {1, 2, 3} : Item.Referente5_IndEMail = "a@b.it" : Item.IsCeDi = True
            Item.CodTipoFileOrdini = Fornitori.TipoFileOrdini.Nessuno
            Forn.AddItem(Item)

            Dim Read = Forn.GetItem(Item.ID)
            Assert.Equal((CByte(2), #3/4/2025 10:30:00 AM#, "a@b.it", True), (Read.CodPriorita, Read.DataImportAnag, Read.Referente5_IndEMail, Read.IsCeDi))
            Assert.Equal(New Byte() {1, 2, 3}, Read.FLVarArtInfo)
            Read.Descrizione = "Fornitore 1"
            Forn.UpdItem(Read)
            Assert.Equal(New Byte() {1, 2, 3}, Forn.GetItem(Item.ID).FLVarArtInfo)

            ' This expects no other supplier in the shared database to have IsCeDi set.
            Assert.Equal(Item.ID, Forn.GetItemIDCeDi())
            Assert.Equal(Item.ID, Forn.GetItemID("01234567897"))
            Assert.Equal(Item.ID, Forn.GetItemID("F1", False))
            ' ItemList adds the computed column FLScadenzePagamentoAperte, which is 0 for this new
            ' supplier.
            Assert.Equal(0, CInt(Forn.ItemList(Nothing, "IDFornitore = " & Item.ID).Rows(0)("FLScadenzePagamentoAperte")))
            Assert.Equal("F1", Forn.GetItemCode(Item.ID))
            ' Item still has the TimeStamp from AddItem; the update through Read replaced it, so
            ' only Read can delete the row.
            Assert.Throws(Of SqlException)(Sub() Forn.DelItem(Item))
            Forn.DelItem(Read)
            Assert.Equal(-1, Forn.GetItemID("F1", False))
            ' The create form describes the supplier as "Fornitore " plus the code.
            Assert.Equal("Fornitore F2", Forn.GetItem(Forn.GetItemID("F2", True)).Descrizione)
        End Using
    End Sub

    ''' <summary>
    ''' The first flag of CheckItem makes the code required, and the second turns on the tax-number
    ''' checks. The order traced here is: code missing, duplicate code, description; then PartitaIVA
    ''' missing, malformed or used by another supplier; then CodiceFiscale missing, malformed or
    ''' already used. With the first flag False, a blank code is skipped and the description is
    ''' reported instead.
    ''' </summary>
    <Fact>
    Public Sub Fornitori_CheckItem_RulesInOrder()
        Using Forn As New Fornitori(Db.DBParams)
            Dim Saved As New Fornitori.Fornitore
            Saved.SetDefault()
            Saved.Codice = "FCHK" : Saved.Descrizione = "Esistente" : Saved.PartitaIVA = "12345678903" : Saved.CodiceFiscale = "RSRLWX43Y41X667P"
            Forn.AddItem(Saved)

            Dim Item As New Fornitori.Fornitore
            Item.SetDefault()
            Assert.Equal(Fornitori.CheckItemResult.CodiceObbligatorio, Forn.CheckItem(Item, True, False))
            Assert.Equal(Fornitori.CheckItemResult.DescrizioneObbligatoria, Forn.CheckItem(Item, False, False))
            Item.Codice = "FCHK"
            Assert.Equal(Fornitori.CheckItemResult.CodiceNonUnivoco, Forn.CheckItem(Item, False, False))
            Item.Codice = "FCHK2" : Item.Descrizione = "Nuovo"
            Assert.Equal(Fornitori.CheckItemResult.OK, Forn.CheckItem(Item, True, False))
            Assert.Equal(Fornitori.CheckItemResult.PartitaIVAObbligatoria, Forn.CheckItem(Item, True, True))
            Item.PartitaIVA = "12345678901"
            ' The test expects this value to fail the format check, while 01234567897 passes it.
            Assert.Equal(Fornitori.CheckItemResult.PartitaIVANonCorretta, Forn.CheckItem(Item, True, True))
            Item.PartitaIVA = "12345678903"
            ' This is the same number as the saved supplier's, so it is already in use.
            Assert.Equal(Fornitori.CheckItemResult.PartitaIVAGiaAssociata, Forn.CheckItem(Item, True, True))
            Item.PartitaIVA = "01234567897"
            Assert.Equal(Fornitori.CheckItemResult.CodiceFiscaleObbligatorio, Forn.CheckItem(Item, True, True))
            Item.CodiceFiscale = "RSSMRA80A01H501X"
            Assert.Equal(Fornitori.CheckItemResult.CodiceFiscaleNonCorretto, Forn.CheckItem(Item, True, True))
            Item.CodiceFiscale = "RSRLWX43Y41X667P"
            Assert.Equal(Fornitori.CheckItemResult.CodiceFiscaleGiaAssociato, Forn.CheckItem(Item, True, True))
            ' An 11-digit number is accepted as CodiceFiscale, as is the 16-character form used
            ' above.
            Item.CodiceFiscale = "01234567897"
            Assert.Equal(Fornitori.CheckItemResult.OK, Forn.CheckItem(Item, True, True))
        End Using
    End Sub

    ''' <summary>
    ''' Deposit codes are unique per supplier: D1 under supplier 40 is not found for 41. IDReparti
    ''' is a string array that must round-trip, and GetItemIDs returns the IDs matching a filter.
    ''' CheckItem reports a blank code, then a duplicate within the same supplier, then the blank
    ''' description.
    ''' </summary>
    <Fact>
    Public Sub FornitoreDepositi_MaintainPerSupplier()
        Using Dep As New FornitoreDepositi(Db.DBParams)
            Dim ID = Dep.GetItemID(40, "D1", True)
            Assert.Equal(-1, Dep.GetItemID(41, "D1"))
            Dim Item = Dep.GetItem(ID)
            Assert.Equal("Deposito D1", Item.Descrizione)
            Item.IDReparti = {"3", "5"}
            Dep.UpdItem(Item)
            Assert.Equal({"3", "5"}, Dep.GetItem(ID).IDReparti)
            Assert.Equal({ID}, Dep.GetItemIDs("IDFornitore = 40"))
            Assert.Equal(1, Dep.ItemList(Nothing, "IDFornitore = 40").Rows.Count)

            Dim Other As New FornitoreDepositi.FornitoreDeposito
            Other.SetDefault()
            Assert.Equal(FornitoreDepositi.CheckItemResult.CodiceObbligatorio, Dep.CheckItem(Other))
            Other.IDFornitore = 40 : Other.Codice = "D1"
            Assert.Equal(FornitoreDepositi.CheckItemResult.CodiceNonUnivoco, Dep.CheckItem(Other))
            Other.Codice = "D2"
            Assert.Equal(FornitoreDepositi.CheckItemResult.DescrizioneObbligatoria, Dep.CheckItem(Other))
            Dep.DelItem(Dep.GetItem(ID))
            Assert.Equal(-1, Dep.GetItemID(40, "D1"))
        End Using
    End Sub

    ''' <summary>
    ''' Here the parameterless constructor is followed by InitDBConn. The store row is inserted
    ''' directly so that ItemList can join its code as CodPV. CodIDMercato is stored trimmed, and an
    ''' unknown supplier and store pair gives "". The FTP password is not stored as entered, yet
    ''' GetItem returns it as set. Ordini_FTPNumRetry, which the test never sets, reads back as 3.
    ''' </summary>
    <Fact>
    Public Sub FornitorePuntiVendita_Maintain_PasswordStoredEncoded()
        Dim IDPV = CInt(Db.Run("INSERT INTO PuntoVendita (Codice, Descrizione) VALUES ('FPV', 'Negozio'); SELECT SCOPE_IDENTITY()"))
        Using FornPV As New FornitorePuntiVendita()
            FornPV.InitDBConn(Db.DBParams)
            Dim Item As New FornitorePuntiVendita.FornitorePuntoVendita
            Item.SetDefault()
            Item.IDFornitore = 50 : Item.IDPV = IDPV : Item.CodIDMercato = " M7 " : Item.DocAcqScontoVal = 1.25D
            Item.CodTipoTrasmOrdine = FornitorePuntiVendita.TipoTrasmOrdine.FTP : Item.Ordini_FTPUserPwd = "segreta"
            FornPV.AddItem(Item)

            Assert.Equal(Item.ID, FornPV.GetItemID(50, IDPV))
            Assert.Equal("M7", FornPV.GetItemCodIDMercato(50, IDPV))
            Assert.Equal("", FornPV.GetItemCodIDMercato(51, IDPV))
            ' Reads the raw column directly, without going through the class, to see what was
            ' actually stored.
            Assert.NotEqual("segreta", CStr(Db.Run("SELECT Ordini_FTPUserPwd FROM Fornitore_PuntoVendita WHERE IDPVForn = " & Item.ID)))
            Dim Read = FornPV.GetItem(50, IDPV)
            Assert.Equal(("segreta", 1.25D, CByte(3), FornitorePuntiVendita.TipoTrasmOrdine.FTP), (Read.Ordini_FTPUserPwd, Read.DocAcqScontoVal, Read.Ordini_FTPNumRetry, Read.CodTipoTrasmOrdine))

            Dim Table = FornPV.ItemList(Nothing, "IDFornitore = 50")
            ' The key of ItemList's table is the pair of store and supplier, so Find takes the
            ' values in that order.
            Dim Row = Table.Rows.Find(New Object() {IDPV, 50})
            Assert.Equal(("FPV", "FTP"), (CStr(Row("CodPV")), CStr(Row("DescrTipoTrasmOrdine"))))

            Read.GiorniConsegna = FornitorePuntiVendita.GiorniConsegna.Sabato
            FornPV.UpdItem(Read)
            ' GetItem also accepts the row ID alone, as well as the supplier and store pair.
            Assert.Equal(FornitorePuntiVendita.GiorniConsegna.Sabato, FornPV.GetItem(Item.ID).GiorniConsegna)
            ' Item's TimeStamp is outdated after the update made through Read.
            Assert.Throws(Of SqlException)(Sub() FornPV.DelItem(Item))
            FornPV.DelItem(Read)
            Assert.Equal(-1L, FornPV.GetItemID(50, IDPV))
        End Using
    End Sub

    ''' <summary>
    ''' Created producers read "Produttore " plus the code. The e-commerce image flag, the image
    ''' path and a contact name must round-trip. A blank producer fails on its description, so the
    ''' code is optional, but a code that is given must be unique.
    ''' </summary>
    <Fact>
    Public Sub Produttori_Maintain()
        Using Prod As New Produttori(Db.DBParams)
            Dim ID = Prod.GetItemID("P1", True)
            Dim Item = Prod.GetItem(ID)
            Assert.Equal("Produttore P1", Item.Descrizione)
            Item.FLImgToEComm = True : Item.PathImmagine = "p1.png" : Item.Referente3_Nominativo = "Rossi"
            Prod.UpdItem(Item)
            Dim Read = Prod.GetItem(ID)
            Assert.Equal((True, "p1.png", "Rossi"), (Read.FLImgToEComm, Read.PathImmagine, Read.Referente3_Nominativo))
            Assert.Equal(1, Prod.ItemList(Nothing, "Codice = 'P1'").Rows.Count)

            Dim Other As New Produttori.Produttore
            Other.SetDefault()
            Assert.Equal(Produttori.CheckItemResult.DescrizioneObbligatoria, Prod.CheckItem(Other))
            Other.Codice = "P1"
            Assert.Equal(Produttori.CheckItemResult.CodiceNonUnivoco, Prod.CheckItem(Other))
            Prod.DelItem(Read)
            Assert.Equal(-1, Prod.GetItemID("P1", False))
        End Using
    End Sub

    ''' <summary>
    ''' Builds an Italian customer that passes the address, nation and e-invoicing checks; each test
    ''' then changes fields from this starting point.
    ''' </summary>
    Private Function Italiano() As ClientiFatt.ClienteFatt
        Dim Item As New ClientiFatt.ClienteFatt
        Item.SetDefault()
        Item.RagioneSociale = "Cliente" : Item.Indirizzo = "Via Roma 1" : Item.CAP = "00100" : Item.Citta = "Roma" : Item.Provincia = "RM"
        Item.IDNazione = 1 : Item.SiglaNazione = "IT" : Item.FatturaPA_IDNazione = 1
        Item.PartitaIVA = "01234567897" : Item.CodiceFiscale = "01234567897"
        Item.FatturaPA_EsigibilitaIVA = ClientiFatt.FatturaPA_EsigibilitaIVA.IVAImmediata
        Return Item
    End Function

    ''' <summary>
    ''' FatturaPA_SiglaNazione reads back as IT, although only FatturaPA_IDNazione was set.
    ''' GetItemID matches on PartitaIVA, falls back to CodiceFiscale when the VAT number is unknown,
    ''' and gives -1 for two blanks. ItemList's Nominativo joins RagioneSociale and Cognome with a
    ''' space, and SetExportFlag sets FLEsportato to 1.
    ''' </summary>
    <Fact>
    Public Sub ClientiFatt_Maintain_LookupsAndExportFlag()
        Using Cli As New ClientiFatt(Db.DBParams)
            Dim Item = Italiano()
            Item.Codice = "C1" : Item.PartitaIVA = "11111111115" : Item.CodiceFiscale = "RSRLWX43Y41X667P" : Item.Cognome = "Bianchi"
            Cli.AddItem(Item)

            Dim Read = Cli.GetItem(Item.ID)
            Assert.Equal(("IT", "IT", ClientiFatt.FatturaPA_EsigibilitaIVA.IVAImmediata), (Read.SiglaNazione, Read.FatturaPA_SiglaNazione, Read.FatturaPA_EsigibilitaIVA))
            Assert.Equal(Item.ID, Cli.GetItemID("11111111115", Nothing))
            Assert.Equal(Item.ID, Cli.GetItemID("99999999999", "RSRLWX43Y41X667P"))
            Assert.Equal(-1, Cli.GetItemID("", ""))
            Assert.Equal("Cliente Bianchi", CStr(Cli.ItemList(Nothing, "IDClienteFatt = " & Item.ID).Rows(0)("Nominativo")))

            Read.Telefono = "06 123"
            Cli.UpdItem(Read)
            Assert.Equal("06 123", Cli.GetItem(Item.ID).Telefono)
            Cli.SetExportFlag(Item.ID)
            Assert.Equal(1, Cli.Count("FLEsportato = 1 AND IDClienteFatt = " & Item.ID))
            Cli.DelItem(Cli.GetItem(Item.ID))
            Assert.Equal(-1, Cli.GetItem(Item.ID).ID)
        End Using
    End Sub

    ''' <summary>
    ''' The rules run in this order: code, duplicate code, RagioneSociale (a single space counts as
    ''' blank), address including province, FatturaPA_Codice, PartitaIVA format then duplicate,
    ''' CodiceFiscale format then duplicate, and finally the PEC address. A six-character
    ''' FatturaPA_Codice is rejected and a seven-character one is accepted.
    ''' </summary>
    <Fact>
    Public Sub ClientiFatt_CheckItem_EInvoicingRules()
        Using Cli As New ClientiFatt(Db.DBParams)
            Dim Saved = Italiano()
            Saved.Codice = "CCHK" : Saved.PartitaIVA = "12345678903" : Saved.CodiceFiscale = "12345678903"
            Cli.AddItem(Saved)

            Dim Item = Italiano()
            Assert.Equal(ClientiFatt.ClientiFatt_CheckItemResult.CodiceObbligatorio, Cli.CheckItem(Item, True, True))
            Item.Codice = "CCHK"
            Assert.Equal(ClientiFatt.ClientiFatt_CheckItemResult.CodiceNonUnivoco, Cli.CheckItem(Item, True, True))
            Item.Codice = "CCHK2" : Item.RagioneSociale = " "
            Assert.Equal(ClientiFatt.ClientiFatt_CheckItemResult.RagioneSocialeObbligatoria, Cli.CheckItem(Item, True, True))
            Item.RagioneSociale = "Cliente" : Item.Provincia = ""
            Assert.Equal(ClientiFatt.ClientiFatt_CheckItemResult.FatturaPA_IndirizzoSedeNonCorretto, Cli.CheckItem(Item, True, True))
            Item.Provincia = "RM" : Item.FatturaPA_Codice = "123456"
            Assert.Equal(ClientiFatt.ClientiFatt_CheckItemResult.FatturaPA_CodiceNonCorretto, Cli.CheckItem(Item, True, True))
            Item.FatturaPA_Codice = "0000000" : Item.PartitaIVA = "12345678901"
            Assert.Equal(ClientiFatt.ClientiFatt_CheckItemResult.PartitaIVANonCorretta, Cli.CheckItem(Item, True, True))
            Item.PartitaIVA = "12345678903"
            Assert.Equal(ClientiFatt.ClientiFatt_CheckItemResult.PartitaIVAGiaAssociata, Cli.CheckItem(Item, True, True))
            Item.PartitaIVA = "01234567897" : Item.CodiceFiscale = "RSSMRA80A01H501X"
            Assert.Equal(ClientiFatt.ClientiFatt_CheckItemResult.CodiceFiscaleNonCorretto, Cli.CheckItem(Item, True, True))
            Item.CodiceFiscale = "12345678903"
            Assert.Equal(ClientiFatt.ClientiFatt_CheckItemResult.CodiceFiscaleGiaAssociato, Cli.CheckItem(Item, True, True))
            Item.CodiceFiscale = "VRDLGU70B02F205V" : Item.FatturaPA_IndirizzoPEC = "non-valida"
            Assert.Equal(ClientiFatt.ClientiFatt_CheckItemResult.FatturaPA_IndirizzoPECNonCorretto, Cli.CheckItem(Item, True, True))
            Item.FatturaPA_IndirizzoPEC = "pec@pec.it"
            Assert.Equal(ClientiFatt.ClientiFatt_CheckItemResult.OK, Cli.CheckItem(Item, True, True))

            ' A customer outside Italy needs an explicit FatturaPA_Codice, and seven X characters
            ' satisfy that check. The first flag is False here, so the blank Codice inherited from
            ' Italiano is not reported.
            Dim Estero = Italiano()
            Estero.SiglaNazione = "FR"
            Assert.Equal(ClientiFatt.ClientiFatt_CheckItemResult.FatturaPA_CodiceEsteroOmesso, Cli.CheckItem(Estero, False, True))
            Estero.FatturaPA_Codice = "XXXXXXX"
            Assert.Equal(ClientiFatt.ClientiFatt_CheckItemResult.OK, Cli.CheckItem(Estero, False, True))
        End Using
    End Sub

    ''' <summary>
    ''' CheckItem reports Citta, CAP, SiglaProv and Indirizzo, in that order. ItemList builds
    ''' Localita as the CAP, a space, the city and the province in brackets, and IndirizzoCompleto
    ''' as Indirizzo, a spaced dash and Localita.
    ''' </summary>
    <Fact>
    Public Sub ClienteFattDestinazioni_Maintain_AndRequiredFields()
        Using Dest As New ClienteFattDestinazioni(Db.DBParams)
            Dim Item As New ClienteFattDestinazioni.ClienteFattDestinazione
            Item.SetDefault()
            Assert.Equal(ClienteFattDestinazioni.CheckItemResult.CittaObbligatoria, Dest.CheckItem(Item))
            Item.Citta = "Roma"
            Assert.Equal(ClienteFattDestinazioni.CheckItemResult.CAPOgglicatorio, Dest.CheckItem(Item))
            Item.CAP = "00100"
            Assert.Equal(ClienteFattDestinazioni.CheckItemResult.SiglaProvObbligatoria, Dest.CheckItem(Item))
            Item.SiglaProv = "RM"
            Assert.Equal(ClienteFattDestinazioni.CheckItemResult.IndirizzoObbligatorio, Dest.CheckItem(Item))
            Item.Indirizzo = "Via Po 2" : Item.IDClienteFatt = 60
            Assert.Equal(ClienteFattDestinazioni.CheckItemResult.OK, Dest.CheckItem(Item))

            Dest.AddItem(Item)
            Dim Read = Dest.GetItem(Item.ID)
            Assert.Equal((60, "Via Po 2"), (Read.IDClienteFatt, Read.Indirizzo))
            Dim Row = Dest.ItemList(Nothing, "IDClienteFatt = 60").Rows(0)
            Assert.Equal(("00100 Roma (RM)", "Via Po 2 - 00100 Roma (RM)"), (CStr(Row("Localita")), CStr(Row("IndirizzoCompleto"))))
            Read.Nota = "citofono"
            Dest.UpdItem(Read)
            Assert.Equal("citofono", Dest.GetItem(Item.ID).Nota)
            Dest.DelItem(Read)
            Assert.Equal(-1, Dest.GetItem(Item.ID).ID)
        End Using
    End Sub
End Class
