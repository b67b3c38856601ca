Imports System.Data.SqlClient

''' <summary>Stores, labels, cash registers and their closings, through the stand-in.</summary>
<Collection("Database")>
Public Class StoresTests
    ''' <summary>
    ''' Shared database fixture; every test opens its data classes with its DBParams and seeds or
    ''' inspects rows through its Run method.
    ''' </summary>
    Private ReadOnly Db As DatabaseFixture

    ''' <summary>
    ''' xUnit passes in the fixture of the "Database" collection, so all tests in this class use the
    ''' same database and its rows carry over between tests.
    ''' </summary>
    Public Sub New(Db As DatabaseFixture)
        Me.Db = Db
    End Sub

    ''' <summary>
    ''' Builds a store with default values, the given code and the description "Negozio " plus that
    ''' code, and saves it so its ID is filled in. Later tests check that description when lists
    ''' show a store's description.
    ''' </summary>
    Private Function NewStore(Pv As PuntiVendita, Codice As String) As PuntiVendita.PuntoVendita
        Dim Item As New PuntiVendita.PuntoVendita
        Item.SetDefault()
        Item.Codice = Codice : Item.Descrizione = "Negozio " & Codice
        Pv.AddItem(Item)
        Return Item
    End Function

    ''' <summary>
    ''' Covers one store end to end: insert, read back, list, the lookups by ID, VAT number and
    ''' code, update, and delete.
    ''' </summary>
    <Fact>
    Public Sub PuntiVendita_Maintain_AndLookups()
        Using Pv As New PuntiVendita(Db.DBParams), Cluster As New ClusterPrezzi(Db.DBParams)
            Dim Cp As New ClusterPrezzi.Cluster
            Cp.SetDefault()
            Cp.Codice = "CLPV" : Cp.Descrizione = "Listino negozi"
            Cluster.AddItem(Cp)
            Dim Item As New PuntiVendita.PuntoVendita
            Item.SetDefault()
            ' A price cluster saved just before gives a real IDClusterPrezzi, so the list can show
            ' the cluster's description and GetClusterID can return it.
            Item.Codice = "PV1" : Item.Descrizione = "Centro" : Item.IDClusterPrezzi = Cp.ID : Item.PartitaIVA = "01234567897" : Item.CodiceFiscale = "CF1"
            Item.CodChiusuraSettimanale = TPCommon.DateFunction.WeekDays.Lunedi : Item.CodModelloCasse = PuntiVendita.CodModelloCasse.TPTouch
            Item.IDNazioneSede = 1
            Pv.AddItem(Item)

            Dim Read = Pv.GetItem(Item.ID)
            ' Only IDNazioneSede 1 is set, yet SiglaNazioneSede reads back as "IT", so GetItem
            ' fills the country code from the nation ID.
            Assert.Equal((Cp.ID, TPCommon.DateFunction.WeekDays.Lunedi, PuntiVendita.CodModelloCasse.TPTouch, "IT"),
                         (Read.IDClusterPrezzi, Read.CodChiusuraSettimanale, Read.CodModelloCasse, Read.SiglaNazioneSede))
            ' The store never sets these dates, so the expected values show what SetDefault puts
            ' in the activation and deactivation dates.
            Assert.Equal((#1/1/1900#, #12/31/2050#), (Read.DataAttivazione, Read.DataDisattivazione))
            Dim Listed = Pv.ItemList(Nothing, "IDPV = " & Item.ID).Rows(0)
            ' The list returns readable descriptions for the cluster, the register model and the
            ' scale model. A scale model that was never set shows as "Nessuno".
            Assert.Equal(("Listino negozi", "TPTouch", "Nessuno"), (CStr(Listed("DescrClusterPrezzi")), CStr(Listed("DescrModelloCasse")), CStr(Listed("DescrModelloBilance"))))
            Assert.Equal(Cp.ID, Pv.GetClusterID(Item.ID))
            ' An ID with no store returns -1 instead of raising an error.
            Assert.Equal(-1, Pv.GetClusterID(-5))
            ' A Nothing tax code leaves only the VAT number to match. With a tax code, both must
            ' match, so "CF2" gives -1.
            Assert.Equal(Item.ID, Pv.GetItemID("01234567897", Nothing))
            Assert.Equal(Item.ID, Pv.GetItemID("01234567897", "CF1"))
            Assert.Equal(-1, Pv.GetItemID("01234567897", "CF2"))
            Assert.Equal({"PV1"}, Pv.GetItemCodes("IDPV = " & Item.ID))
            Assert.Equal("PV1", CStr(Pv.GetItemsCodArrayList("IDPV = " & Item.ID)(0)))
            Assert.Equal("PV1", CStr(Pv.GetItemsCodArrayList("IDPV = " & Item.ID)(0)))
            ' The store returned by the parameterless GetItemID is expected to have MagEsterno
            ' False, and the next line expects the parameterless GetItemCode to give that same
            ' store's code.
            Assert.False(Pv.GetItem(Pv.GetItemID()).MagEsterno)
            Assert.Equal(Pv.GetItemCode(Pv.GetItemID()), Pv.GetItemCode())

            Read.Descrizione = "Centro 2" : Read.RagioneSociale2 = "Srl" : Read.DataAttivazione = #2/1/2024# : Read.CorrispettiviVentilazioneIVA = True
            Pv.UpdItem(Read)
            Dim Saved = Pv.GetItem(Item.ID)
            Assert.Equal(("Centro 2", "Srl", #2/1/2024#, True), (Saved.Descrizione, Saved.RagioneSociale2, Saved.DataAttivazione, Saved.CorrispettiviVentilazioneIVA))
            ' Item still holds the row state from AddItem, while Read went through UpdItem, which
            ' evidently refreshes the timestamp. Deleting through the stale Item raises
            ' SqlException, and deleting through Read succeeds.
            Assert.Throws(Of SqlException)(Sub() Pv.DelItem(Item))
            Pv.DelItem(Read)
            ' After deletion GetItem still returns an object, but with ID -1.
            Assert.Equal(-1, Pv.GetItem(Item.ID).ID)
        End Using
    End Sub

    ''' <summary>
    ''' Checks the setters for the e-commerce dates, the date of the last sales-document import, and
    ''' the electronic-invoice send counter.
    ''' </summary>
    <Fact>
    Public Sub PuntiVendita_ECommerceAndImportDates_AndInvoiceNumber()
        Using Pv As New PuntiVendita(Db.DBParams)
            Dim Item = NewStore(Pv, "PVD")
            Pv.SetECommDataRicezioneOrdini(Item.ID, #5/6/2026 10:11:12 AM#)
            Pv.SetECommDataInvioVariazioni(Item.ID, #5/7/2026 8:00:00 PM#)
            Dim Read = Pv.GetItem(Item.ID)
            Assert.Equal((#5/6/2026 10:11:12 AM#, #5/7/2026 8:00:00 PM#), (Read.ECommDataRicezioneOrdini, Read.ECommDataInvioVariazioni))

            ' A store with nothing imported reports 1900-01-01 rather than Nothing.
            Assert.Equal(#1/1/1900#, Pv.GetUltimaDataImportDocVend(Item.ID))
            ' The 250 ms part lets the round trip check that the stored import time keeps
            ' sub-second precision.
            Dim Imported = New Date(2026, 5, 8, 9, 30, 15, 250)
            Pv.SetUltimaDataImportDocVend(Item.ID, Imported)
            Assert.Equal(Imported, Pv.GetUltimaDataImportDocVend(Item.ID))

            Assert.Equal(0, Pv.GetFatturaPA_ProgressivoInvio(Item.ID))
            ' The expected 1 matches the single store row that is updated. The counter starts at 0
            ' for a new store.
            Assert.Equal(1, Pv.UpdFatturaPA_ProgressivoInvio(Item.ID, 42))
            Assert.Equal(42, Pv.GetFatturaPA_ProgressivoInvio(Item.ID))
        End Using
    End Sub

    ''' <summary>
    ''' CheckItem reports only the first rule that fails. Each step fixes exactly that rule, so the
    ''' next rule in order shows up. The second argument turns on the electronic-invoice checks.
    ''' </summary>
    <Fact>
    Public Sub PuntiVendita_CheckItem_RulesInOrder()
        Using Pv As New PuntiVendita(Db.DBParams)
            NewStore(Pv, "PVC")
            Dim Item As New PuntiVendita.PuntoVendita
            Item.SetDefault()
            Assert.Equal(PuntiVendita.CheckItemResult.CodiceObbligatorio, Pv.CheckItem(Item, False))
            Item.Codice = "PVC"
            ' "PVC" was saved by NewStore above. A new item with ID from SetDefault that uses the
            ' same code counts as a duplicate.
            Assert.Equal(PuntiVendita.CheckItemResult.CodiceNonUnivoco, Pv.CheckItem(Item, False))
            Item.Codice = "PVC2"
            Assert.Equal(PuntiVendita.CheckItemResult.DescrizioneObbligatoria, Pv.CheckItem(Item, False))
            Item.Descrizione = "Nuovo" : Item.IndirizzoEMail = "posta"
            ' "posta" has no domain part and is rejected. An empty address is accepted, as the
            ' next check shows.
            Assert.Equal(PuntiVendita.CheckItemResult.IndirizzoEMailNonCorretto, Pv.CheckItem(Item, False))
            Item.IndirizzoEMail = ""
            Assert.Equal(PuntiVendita.CheckItemResult.OK, Pv.CheckItem(Item, False))
            ' The item passes the basic rules, but with the invoice flag set, the headquarters
            ' address is checked first.
            Assert.Equal(PuntiVendita.CheckItemResult.FatturaPA_IndirizzoSedeNonCorretto, Pv.CheckItem(Item, True))
            Item.IndirizzoSede = "Via A" : Item.CAPSede = "20100" : Item.CittaSede = "Milano" : Item.IDNazioneSede = 1 : Item.SiglaNazioneSede = "IT"
            ' Street, postcode, city and country are not enough: the check passes only once
            ' ProvinciaSede is also set.
            Assert.Equal(PuntiVendita.CheckItemResult.FatturaPA_IndirizzoSedeNonCorretto, Pv.CheckItem(Item, True))
            Item.ProvinciaSede = "MI"
            Assert.Equal(PuntiVendita.CheckItemResult.FatturaPA_IDNazioneObbligatorio, Pv.CheckItem(Item, True))
            Item.FatturaPA_IDNazione = 1 : Item.FatturaPA_Codice = "ABC"
            ' A 3-character FatturaPA code is rejected and a 7-character one is accepted, so
            ' length is part of the check.
            Assert.Equal(PuntiVendita.CheckItemResult.FatturaPA_CodiceNonCorretto, Pv.CheckItem(Item, True))
            Item.FatturaPA_Codice = "ABCDEFG"
            Assert.Equal(PuntiVendita.CheckItemResult.FatturaPA_RegimeFiscaleObbligatorio, Pv.CheckItem(Item, True))
            Item.FatturaPA_RegimeFiscale = PuntiVendita.FatturaPA_RegimeFiscale.RF01
            Assert.Equal(PuntiVendita.CheckItemResult.OK, Pv.CheckItem(Item, True))
        End Using
    End Sub

    ''' <summary>
    ''' Raw calendar rows for store 901 span two years, and one of them is marked as imported. The
    ''' test checks the year list, the day list and the closing-day flag.
    ''' </summary>
    <Fact>
    Public Sub PuntoVenditaCalendario_YearsDaysAndClosings()
        Db.Run("INSERT INTO PuntoVendita_Calendario (IDPV, Data, FLDCImportato) VALUES (901, '20240301', 1)")
        Db.Run("INSERT INTO PuntoVendita_Calendario (IDPV, Data) VALUES (901, '20240302')")
        Db.Run("INSERT INTO PuntoVendita_Calendario (IDPV, Data) VALUES (901, '20230105')")
        Using Cal As New PuntoVenditaCalendario(Db.DBParams)
            Dim Years = Cal.YearList(901).Rows.Cast(Of DataRow).Select(Function(R) CInt(R("Anno"))).ToArray()
            ' The list gives the years that have rows, newest first, and then the current year.
            ' Store 902 has no rows and gets only the current year.
            Assert.Equal({2024, 2023, Now.Year}, Years)
            Assert.Equal(Now.Year, Cal.YearList(902).Rows.Cast(Of DataRow).Single()("Anno"))
            Dim Days = Cal.GetCalendarioPV(901, 2024)
            ' For 2024, store 901 has rows on the 1st and 2nd of March, and GetCalendarioPV
            ' returns their day numbers.
            Assert.Equal({1, 2}, Days.Rows.Cast(Of DataRow).Select(Function(R) CInt(R("Giorno"))))

            ' Store 900 has a row on the same date but without FLDCImportato, so it must not count
            ' as imported. This shows the check looks at both the store and the flag.
            Db.Run("INSERT INTO PuntoVendita_Calendario (IDPV, Data) VALUES (900, '20240301')")
            Assert.True(Cal.CheckImportedDC(901, #3/1/2024#))
            Assert.False(Cal.CheckImportedDC(900, #3/1/2024#))
            Assert.False(Cal.CheckImportedDC(901, #3/2/2024#))
            ' Marking 2 March as a closing day updates the existing row: the total for store 901
            ' stays at 3 and only one row has FLGiornoChiusura set.
            Cal.SetGiornoChisura(901, #3/2/2024#, True)
            Assert.Equal(1, Cal.Count("IDPV = 901 AND FLGiornoChiusura = 1"))
            Assert.Equal(3, Cal.ItemList(Nothing, "IDPV = 901").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ClusterPrezzi_Maintain_AndDefaultCluster()
        ' Empties the table because the parameterless GetItemID depends on how many clusters
        ' exist.
        Db.Run("DELETE FROM ClusterPrezzi")
        Using Cluster As New ClusterPrezzi(Db.DBParams)
            ' The parameterless GetItemID gives the default cluster. With no clusters it is -1.
            ' With exactly one cluster that one is used, even without FLDefault. With two clusters
            ' and none flagged it is -1 again, until one has FLDefault = 1.
            Assert.Equal(-1, Cluster.GetItemID())
            Dim First As New ClusterPrezzi.Cluster, Second As New ClusterPrezzi.Cluster
            First.SetDefault() : Second.SetDefault()
            First.Codice = "C1" : First.Descrizione = "Uno"
            Cluster.AddItem(First)
            Assert.Equal(First.ID, Cluster.GetItemID())
            Second.Codice = "C2" : Second.Descrizione = "Due"
            Cluster.AddItem(Second)
            Assert.Equal(-1, Cluster.GetItemID())
            Db.Run("UPDATE ClusterPrezzi SET FLDefault = 1 WHERE IDClusterPrezzi = " & Second.ID)
            Assert.Equal(Second.ID, Cluster.GetItemID())

            Dim Read = Cluster.GetItem(First.ID)
            Read.Descrizione = "Uno bis"
            Cluster.UpdItem(Read)
            Assert.Equal("Uno bis", Cluster.GetItem(First.ID).Descrizione)
            Assert.Equal("C1", Cluster.GetItemCode(First.ID))
            ' First still holds its row state from insertion, while Read came back from UpdItem.
            ' The stale object fails with SqlException.
            Assert.Throws(Of SqlException)(Sub() Cluster.DelItem(First))
            Cluster.DelItem(Read)
            Cluster.DelItem(Cluster.GetItem(Second.ID))
            ' Both clusters are deleted, so the table this test emptied is empty again.
            Assert.Equal(0, Cluster.Count())
        End Using
    End Sub

    ''' <summary>
    ''' Checks the layout rules in order: code, then type (a layout with no type is reported as
    ''' missing its file), then OK. It also checks lookups of the default layout by one type or by a
    ''' list of type codes.
    ''' </summary>
    <Fact>
    Public Sub LayoutEtichette_Maintain_DefaultPerType()
        Using Layout As New LayoutEtichette(Db.DBParams)
            Dim Item As New LayoutEtichette.LayoutEtichetta
            Item.SetDefault()
            Assert.Equal(LayoutEtichette.CheckItemResult.CodiceObbligatorio, Layout.CheckItem(Item))
            Item.Codice = "L1" : Item.Descrizione = "Standard"
            Assert.Equal(LayoutEtichette.CheckItemResult.FileLayoutObbligatorio, Layout.CheckItem(Item))
            Item.Tipo = LayoutEtichette.TipoLayout.ElettronicaSmall
            Assert.Equal(LayoutEtichette.CheckItemResult.OK, Layout.CheckItem(Item))
            Item.[Default] = True
            Layout.AddItem(Item)

            ' The code lookup trims spaces, so " L1 " finds "L1".
            Assert.Equal(Item.ID, Layout.GetItemID(" L1 "))
            Assert.Equal(Item.ID, Layout.GetDefaultItemID(LayoutEtichette.TipoLayout.ElettronicaSmall))
            Assert.Equal(-1, Layout.GetDefaultItemID(LayoutEtichette.TipoLayout.Standard))
            ' The array overload takes type codes as strings and returns the default layout whose
            ' type is in the list.
            Assert.Equal(Item.ID, Layout.GetDefaultItemID({"1", "11"}))
            Assert.Equal({Item.ID}, Layout.GetItemIDs("Codice = 'L1'"))
            ' The list shows "Elettronica" as the description of the ElettronicaSmall type.
            Assert.Equal("Elettronica", CStr(Layout.ItemList(Nothing, "Codice = 'L1'").Rows(0)("DescrTipo")))

            Dim Read = Layout.GetItem(Item.ID)
            Assert.Equal((LayoutEtichette.TipoLayout.ElettronicaSmall, True), (Read.Tipo, Read.[Default]))
            ' With ID -1 the read-back layout counts as a new record, so its own code "L1" now
            ' counts as a duplicate.
            Read.ID = -1
            Assert.Equal(LayoutEtichette.CheckItemResult.CodiceNonUnivoco, Layout.CheckItem(Read))
            Read = Layout.GetItem(Item.ID)
            Read.[Default] = False
            Layout.UpdItem(Read)
            ' Once Default is cleared and saved, the list lookup no longer finds a default.
            Assert.Equal(-1, Layout.GetDefaultItemID({"11"}))
            Layout.DelItem(Read)
            Assert.Equal(-1, Layout.GetItemID("L1"))
        End Using
    End Sub

    ''' <summary>
    ''' A register is created on demand from its number and the store code. The test checks the
    ''' default values, that the create call is repeatable, and that register numbers are unique per
    ''' store.
    ''' </summary>
    <Fact>
    Public Sub RegistratoriCassa_MaintainByStoreCode()
        Using Pv As New PuntiVendita(Db.DBParams), Reg As New RegistratoriCassa(Db.DBParams)
            Dim Store = NewStore(Pv, "PVR")
            ' A cluster ID on the store lets the test check that the register takes its
            ' IDClusterPrezzi from the store.
            Store.IDClusterPrezzi = 7
            Pv.UpdItem(Store)
            ' The True flag creates the register if it is missing. The new register gets the
            ' description "Cassa " plus its number and the printer model DitronZip.
            Dim ID = Reg.GetItemID("01", "PVR", True)
            Dim Read = Reg.GetItem("01", "PVR")
            Assert.Equal((ID, Store.ID, "Cassa 01", RegistratoriCassa.ModelloPrinter.DitronZip, Pv.GetClusterID(Store.ID)), (Read.ID, Read.IDPV, Read.Descrizione, Read.CodModelloPrinter, Read.IDClusterPrezzi))
            ' Two calls with the create flag return the same ID, so the second call finds the
            ' register made by the first instead of adding another. This also works with a leading
            ' space in the number.
            Assert.Equal(Reg.GetItemID(" 02", Store.ID, True), Reg.GetItemID(" 02", Store.ID, True))
            Dim Listed = Reg.ItemList(Nothing, "IDRegCassa = " & ID).Rows(0)
            Assert.Equal(("Negozio PVR", "DitronZip"), (CStr(Listed("DescrPV")), CStr(Listed("DescrModelloPrinter"))))

            Read.FP_ComPort = "COM3" : Read.FP_BaudRate = 9600 : Read.CodModelloPrinter = RegistratoriCassa.ModelloPrinter.Virtuale
            Reg.UpdItem(Read)
            Dim Saved = Reg.GetItem(ID)
            Assert.Equal(("COM3", 9600, RegistratoriCassa.ModelloPrinter.Virtuale), (Saved.FP_ComPort, Saved.FP_BaudRate, Saved.CodModelloPrinter))

            ' Other is given ID -1 to count as a new register. With the same number in the same
            ' store it is a duplicate. Moved to a store ID 1000 higher, it is accepted, so
            ' uniqueness is per store.
            Dim Other = Saved
            Other.ID = -1
            Assert.Equal(RegistratoriCassa.CheckItemResult.CodiceNonUnivoco, Reg.CheckItem(Other))
            Other.IDPV = Store.ID + 1000
            Assert.Equal(RegistratoriCassa.CheckItemResult.OK, Reg.CheckItem(Other))
            Reg.DelItem(Saved)
            Assert.Equal(-1, Reg.GetItemID("01", Store.ID))
        End Using
    End Sub

    ''' <summary>
    ''' Covers one cashier operator: the stored password, lookup by code, store code and password,
    ''' creation on demand, and the validation order.
    ''' </summary>
    <Fact>
    Public Sub OperatoriRegistratoreCassa_PasswordEncoded_LookupByCodeStoreAndPassword()
        Using Pv As New PuntiVendita(Db.DBParams), Op As New OperatoriRegistratoreCassa(Db.DBParams)
            Dim Store = NewStore(Pv, "PVO")
            Dim Item As New OperatoriRegistratoreCassa.OperatoreRegistratoreCassa
            Item.SetDefault()
            Item.IDPV = Store.ID : Item.Codice = "OP1" : Item.Descrizione = "Mario" : Item.Password = "1234"
            Item.CodAbilitazioni = OperatoriRegistratoreCassa.Abilitazioni.Vendita Or OperatoriRegistratoreCassa.Abilitazioni.Sconti
            Op.AddItem(Item)

            ' The raw column holds something other than "1234", yet the next line reads back
            ' "1234", so the password is stored in an encoded form and decoded on read.
            Assert.NotEqual("1234", CStr(Db.Run("SELECT Password FROM RegistratoreCassa_Operatore WHERE IDOperatoreRegCassa = " & Item.ID)))
            Dim Read = Op.GetItem("OP1", "PVO", "1234")
            ' PrelievoMax was never set, so 9999999999.99 is the value SetDefault gives.
            Assert.Equal((Item.ID, "1234", Item.CodAbilitazioni, 9999999999.99D), (Read.ID, Read.Password, Read.CodAbilitazioni, Read.PrelievoMax))
            ' A wrong password gives an object with ID -1 rather than an error.
            Assert.Equal(-1, Op.GetItem("OP1", "PVO", "0000").ID)
            Assert.Equal(Item.ID, Op.GetItemID("OP1", Store.ID))
            ' Creating from the 12-character code "0123456789AB" gives the description "Operatore
            ' 0123456789", which uses only the first ten characters.
            Assert.Equal("Operatore 0123456789", Op.GetItem(Op.GetItemID("0123456789AB", Store.ID, True)).Descrizione)
            Assert.Equal("Negozio PVO", CStr(Op.ItemList(Nothing, "IDOperatoreRegCassa = " & Item.ID).Rows(0)("DescrPV")))

            Dim Dup As New OperatoriRegistratoreCassa.OperatoreRegistratoreCassa
            Dup.SetDefault()
            Assert.Equal(OperatoriRegistratoreCassa.CheckItemResult.CodiceObbligatorio, Op.CheckItem(Dup))
            Dup.IDPV = Store.ID : Dup.Codice = "OP1"
            Assert.Equal(OperatoriRegistratoreCassa.CheckItemResult.CodiceNonUnivoco, Op.CheckItem(Dup))
            Dup.Codice = "OP2"
            ' Code first, then uniqueness within the store, then description. Changing the code to
            ' "OP2" moves the failure on to the missing description.
            Assert.Equal(OperatoriRegistratoreCassa.CheckItemResult.DescrizioneObbligatoria, Op.CheckItem(Dup))

            ' Changing the password through UpdItem stores it again, and the lookup then succeeds
            ' with the new value.
            Read.Password = "9999"
            Op.UpdItem(Read)
            Assert.Equal(Item.ID, Op.GetItem("OP1", "PVO", "9999").ID)
            Op.DelItem(Read)
            Assert.Equal(-1, Op.GetItemID("OP1", Store.ID))
        End Using
    End Sub

    ''' <summary>
    ''' Tenders can be created and found by code or by description within a store, and the store can
    ''' be given by ID or by code.
    ''' </summary>
    <Fact>
    Public Sub TendersRegistratoreCassa_MaintainPerStore()
        Using Pv As New PuntiVendita(Db.DBParams), Tenders As New TendersRegistratoreCassa(Db.DBParams)
            Dim Store = NewStore(Pv, "PVT")
            Dim ID = Tenders.GetItemID("T1", "PVT", " buoni pasto ", True)
            Assert.Equal(ID, Tenders.GetItemID("T1", Store.ID))
            Assert.Equal("T1", Tenders.GetItemCode(ID))
            Assert.Equal("", Tenders.GetItemCode(-1))
            ' An unknown store code returns -1 even when creation is asked for.
            Assert.Equal(-1, Tenders.GetItemID("T9", "NOPV", Nothing, True))
            Assert.Equal(ID, Tenders.GetItemID("BUONI PASTO", Store.ID, False))
            ' A description alone with the create flag makes a tender whose code is empty, as the
            ' next check shows.
            Dim ByDescr = Tenders.GetItemID("contanti", Store.ID, True)
            Assert.Equal("", Tenders.GetItemCode(ByDescr))

            Dim Row = Tenders.ItemList(Nothing, "IDTenderRegCassa = " & ByDescr).Rows(0)
            ' The item is rebuilt from the list row so it carries the row's TimeStampCol value,
            ' which UpdItem needs to save the change.
            Dim Item As New TendersRegistratoreCassa.TenderRegistratoreCassa With {
                .ID = ByDescr, .IDPV = Store.ID, .Codice = "T2", .Descrizione = CStr(Row("Descrizione")), .IsContanti = True, .Nota = "", .TimeStamp = Row("TimeStampCol")}
            Tenders.UpdItem(Item)
            Assert.Equal((ByDescr, True), (Tenders.GetItemID("T2", Store.ID), CBool(Tenders.ItemList(Nothing, "Codice = 'T2'").Rows(0)("FLContanti"))))
            Tenders.DelItem(Item)
            Assert.Equal(-1, Tenders.GetItemID("T2", Store.ID))
        End Using
    End Sub

    ''' <summary>
    ''' Closings of register 950 and their VAT lines. Once a row is marked as exported, later
    ''' updates to it fail.
    ''' </summary>
    <Fact>
    Public Sub RegistratoriCassaEOD_AndVatSummaries_LookupsAndExportFlags()
        Using Eod As New RegistratoriCassaEOD(Db.DBParams), Vat As New RegCassaRiepiloghiIVA(Db.DBParams)
            Dim Morning As New RegistratoriCassaEOD.RegistratoreCassaEOD, Evening As New RegistratoriCassaEOD.RegistratoreCassaEOD
            Morning.SetDefault() : Evening.SetDefault()
            Morning.IDRegCassa = 950 : Morning.NumChiusura = 7 : Morning.Data = #6/1/2026 1:02:03 PM# : Morning.Corrispettivo = 1200.5D
            Evening.IDRegCassa = 950 : Evening.NumChiusura = 8 : Evening.Data = #6/1/2026 11:00:00 PM#
            Evening.CodStatoTrasm = RegistratoriCassaEOD.StatoTrasm.Trasmesso
            Eod.AddItem(Morning) : Eod.AddItem(Evening)
            Assert.Equal(Morning.ID, Eod.GetItemID(950, 7, #6/1/2026 1:02:03 PM#))
            ' The lookup needs the exact closing date and time. The same day at midnight gives -1.
            Assert.Equal(-1L, Eod.GetItemID(950, 7, #6/1/2026#))
            ' With number 0 the lookup matches by register and day only, and the test expects
            ' Evening rather than Morning. Another day gives -1.
            Assert.Equal(Evening.ID, Eod.GetItemIDTemporaneo(950, 0, #6/1/2026#))
            Assert.Equal(-1L, Eod.GetItemIDTemporaneo(950, 0, #6/2/2026#))
            Assert.Equal("Trasmesso", CStr(Eod.ItemList(Nothing, "IDRegCassaEOD = " & Evening.ID).Rows(0)("DescrStatoTrasm")))

            Dim Read = Eod.GetItem(Morning.ID)
            ' IDTrasm was never set and reads back as -1.
            Assert.Equal((1200.5D, -1L), (Read.Corrispettivo, Read.IDTrasm))
            Read.ValResi = 3D
            Eod.UpdItem(Read)
            Assert.Equal(3D, Eod.GetItem(Morning.ID).ValResi)
            Eod.SetExportFlag(Morning.ID)
            ' SetExportFlag changes the row, so saving Read again raises SqlException.
            Assert.Throws(Of SqlException)(Sub() Eod.UpdItem(Read))

            Dim Summary As New RegCassaRiepiloghiIVA.RegCassaRiepilogoIVA
            Summary.SetDefault()
            Summary.IDRegCassaEOD = Morning.ID : Summary.Aliquota = 22.5D : Summary.Imponibile = 100D : Summary.Imposta = 22.5D : Summary.Totale = 122.5D
            Vat.AddItem(Summary)
            ' A VAT line is found by its closing and its rate. A rate with no line gives -1.
            Assert.Equal(Summary.ID, Vat.GetItemID(Morning.ID, 22.5D))
            Assert.Equal(-1L, Vat.GetItemID(Morning.ID, 10D))
            Dim VatRead = Vat.GetItem(Summary.ID)
            VatRead.Totale = 123D
            Vat.UpdItem(VatRead)
            Assert.Equal(123D, Vat.GetItem(Summary.ID).Totale)
            Vat.SetExportFlag(Summary.ID)
            Dim Row = Vat.ItemList(Nothing, "IDRegCassaRiepilogoIVA = " & Summary.ID).Rows(0)
            ' The VAT list row has the closing number from the parent closing (7 for Morning),
            ' along with the export flag just set.
            Assert.Equal((7, True), (CInt(Row("NumChiusura")), CBool(Row("FLEsportato"))))
        End Using
    End Sub

    <Fact>
    Public Sub InfoCtrlIncassi_DailySheet_WithVatAndCashlessBreakdown()
        ' The batch inserts a cashless circuit and returns its new ID, which is then used as the
        ' circuit of the card row.
        Dim Circuito = CInt(Db.Run("INSERT INTO CircuitoCashless (Codice, Descrizione) VALUES ('SAT', 'Satispay'); SELECT SCOPE_IDENTITY()"))
        Using Info As New InfoCtrlIncassi(Db.DBParams), Vat As New InfoCtrlIncassi_AliquoteIVA(Db.DBParams), Cards As New InfoCtrlIncassi_CircuitiCashless(Db.DBParams)
            ' A missing store, register and date combination gives an object with ID -1.
            Assert.Equal(-1, Info.GetItem(960, 961, #7/1/2026#).ID)
            Dim Item As New InfoCtrlIncassi.InfoCtrlIncasso
            Item.SetDefault()
            Item.IDPV = 960 : Item.IDRegCassa = 961 : Item.Data = #7/1/2026# : Item.Corrispettivo = 500D : Item.InfoVerificate = True
            Info.AddItem(Item)
            Assert.Equal(Item.ID, Info.GetItemID(960, 961, #7/1/2026#))
            Dim Read = Info.GetItem(960, 961, #7/1/2026#)
            Assert.Equal((500D, True), (Read.Corrispettivo, Read.InfoVerificate))
            Read.UsciteCassa = 20D
            Info.UpdItem(Read)
            ' UpdLogModifiche writes the log on its own, after UpdItem. Reading again by ID shows
            ' both the amount change and the log text.
            Info.UpdLogModifiche(Item.ID, "cambiato l'importo")
            Read = Info.GetItem(Item.ID)
            Assert.Equal((20D, "cambiato l'importo"), (Read.UsciteCassa, Read.LogModifiche))
            ' Find with two values works only if the list table's key is register ID plus date, so
            ' the list sets that key on the table it returns.
            Assert.NotNull(Info.ItemList(Nothing, "IDPV = 960").Rows.Find(New Object() {961, #7/1/2026#}))

            Dim Rate As New InfoCtrlIncassi_AliquoteIVA.InfoCtrlIncasso_AliquoteIVA
            Rate.SetDefault()
            Rate.IDInfoCtrlIncasso = Item.ID : Rate.Aliquota = 22.5D : Rate.Importo = 400D
            Vat.AddItem(Rate)
            ' AddItem fills in the rate's TimeStamp, so the same object could be updated later
            ' without reading it again.
            Assert.NotNull(Rate.TimeStamp)
            Assert.Equal(400D, Vat.GetItem(Item.ID, 22.5D).Importo)
            ' A rate with no row gives an object whose IDInfoCtrlIncasso is -1.
            Assert.Equal(-1L, Vat.GetItem(Item.ID, 10D).IDInfoCtrlIncasso)

            Dim Card As New InfoCtrlIncassi_CircuitiCashless.InfoCtrlIncasso_CircuitiCashless
            Card.SetDefault()
            Card.IDInfoCtrlIncasso = Item.ID : Card.IDCircuitoCassless = Circuito : Card.Importo = 100D : Card.Nota = "POS 2"
            Cards.AddItem(Card)
            Dim CardRead = Cards.GetItem(Item.ID, Circuito)
            ' The card row read back has the circuit's description, "Satispay", taken from
            ' CircuitoCashless.
            Assert.Equal((100D, "Satispay", "POS 2"), (CardRead.Importo, CardRead.DescrCircuitoCashless, CardRead.Nota))
            ' Adding the same sheet and circuit pair a second time raises SqlException, so each
            ' circuit can appear only once per sheet.
            Assert.Throws(Of SqlException)(Sub() Cards.AddItem(Card))
        End Using
    End Sub
End Class
