Imports System.Data.SqlClient

''' <summary>Payment terms, schedules and payments, through the stand-in.</summary>
<Collection("Database")>
Public Class PaymentsTests
    ''' <summary>
    ''' Fixture shared by every test in the "Database" collection. Each test filters by its own key
    ''' values, such as 700, 720 or 1001, so rows written by other tests through the same fixture do
    ''' not change its counts.
    ''' </summary>
    Private ReadOnly Db As DatabaseFixture

    Public Sub New(Db As DatabaseFixture)
        Me.Db = Db
    End Sub

    <Fact>
    Public Sub ContiCorrente_ItemList()
        Db.Run("INSERT INTO ContoCorrente (Descrizione, IBAN) VALUES ('Banca uno', 'IT60X0542811101000000123456')")
        Using Conti As New ContiCorrente(Db.DBParams)
            ' ItemList takes a column list and a SQL filter text. The row it reads back was
            ' inserted directly with Db.Run, so the class reads existing rows as well as its own.
            Dim Table = Conti.ItemList({"IDContoCorrente", "IBAN"}, "Descrizione = 'Banca uno'")
            Assert.Equal("IT60X0542811101000000123456", CStr(Table.Rows(0)("IBAN")))
        End Using
    End Sub

    <Fact>
    Public Sub SchemiPagClienteFatt_Maintain_DefaultsAndLookups()
        Using Schemi As New SchemiPagClienteFatt(Db.DBParams)
            Dim Item As New SchemiPagClienteFatt.SchemaPagClienteFatt
            Item.SetDefault()
            ' A defaulted item has no description, and CheckItem is expected to report exactly
            ' that rather than OK.
            Assert.Equal(SchemiPagClienteFatt.CheckItemResult.DescrizioneObbligatoria, Schemi.CheckItem(Item))
            ' FLDefault is set here so that GetDefaultItemID below returns this item.
            Item.Codice = "RB30" : Item.Descrizione = "RiBa 30 gg" : Item.CodTipoPagamento = PagamentiBase.PagamentiBase_Tipo.RiBa : Item.FLDefault = True
            Assert.Equal(SchemiPagClienteFatt.CheckItemResult.OK, Schemi.CheckItem(Item))
            Schemi.AddItem(Item)

            ' The trailing space in the code still finds the item.
            Assert.Equal(Item.ID, Schemi.GetItemID("RB30 "))
            ' The string is matched against the description. False means nothing is created when
            ' no row matches.
            Assert.Equal(Item.ID, Schemi.GetItemID("RiBa 30 gg", False))
            Assert.Equal(Item.ID, Schemi.GetDefaultItemID())
            Assert.Equal("RB30", Schemi.GetItemCode(Item.ID))
            ' An unknown ID yields an empty code rather than an exception.
            Assert.Equal("", Schemi.GetItemCode(-1))
            ' DescrTipoPagamento is a text column derived from CodTipoPagamento: the RiBa type
            ' lists as "RiBa".
            Assert.Equal("RiBa", CStr(Schemi.ItemList(Nothing, "Codice = 'RB30'").Rows(0)("DescrTipoPagamento")))
            Dim Read = Schemi.GetItem(Item.ID)
            Assert.Equal(PagamentiBase.PagamentiBase_Tipo.RiBa, Read.CodTipoPagamento)

            Read.FLDefaultEComm = True
            Schemi.UpdItem(Read)
            ' Only the UpdItem on Read sets the e-commerce default, so the ID comes back from the
            ' updated record.
            Assert.Equal(Item.ID, Schemi.GetDefaultECommItemID())
            ' Item was not refreshed after the UpdItem on Read, so deleting it raises
            ' SqlException. Deleting the re-read Read succeeds on the next line.
            Assert.Throws(Of SqlException)(Sub() Schemi.DelItem(Item))
            Schemi.DelItem(Read)
            ' With the only default deleted, the lookup falls back to -1.
            Assert.Equal(-1, Schemi.GetDefaultItemID())

            ' Code, description and True create the item when no match exists, and return its new
            ' ID.
            Dim Made = Schemi.GetItemID("BON", "Bonifico", True)
            Assert.Equal(("BON", "Bonifico"), (Schemi.GetItem(Made).Codice, Schemi.GetItem(Made).Descrizione))
            Dim ByDescr = Schemi.GetItemID("Rimessa diretta", True)
            ' An item created from a description alone gets an empty code.
            Assert.Equal("", Schemi.GetItem(ByDescr).Codice)
        End Using
    End Sub

    <Fact>
    Public Sub SchemiPagFornitore_Maintain_DefaultAndCount()
        Using Schemi As New SchemiPagFornitore(Db.DBParams)
            Dim Item As New SchemiPagFornitore.SchemaPagFornitore
            Item.SetDefault()
            Assert.Equal(SchemiPagFornitore.CheckItemResult.DescrizioneObbligatoria, Schemi.CheckItem(Item))
            Item.Codice = "BB60" : Item.Descrizione = "Bonifico 60 gg" : Item.CodTipoPagamento = PagamentiBase.PagamentiBase_Tipo.Bonifico : Item.FLDefault = True
            Schemi.AddItem(Item)
            Assert.Equal(Item.ID, Schemi.GetDefaultItemID())
            Assert.Equal("BB60", Schemi.GetItemCode(Item.ID))
            Assert.Equal("", Schemi.GetItemCode(-1))
            Assert.Equal(1, Schemi.Count("Codice = 'BB60'"))
            Dim Read = Schemi.GetItem(Item.ID)
            Assert.Equal((PagamentiBase.PagamentiBase_Tipo.Bonifico, True), (Read.CodTipoPagamento, Read.FLDefault))
            Read.FLDefault = False
            Schemi.UpdItem(Read)
            Assert.Equal(-1, Schemi.GetDefaultItemID())
            Assert.Equal("Bonifico", CStr(Schemi.ItemList(Nothing, "Codice = 'BB60'").Rows(0)("DescrTipoPagamento")))
            Schemi.DelItem(Read)
            Assert.Equal(0, Schemi.Count("Codice = 'BB60'"))
        End Using
    End Sub

    <Fact>
    Public Sub SchemaPagamentoClienteFattRate_Maintain()
        Using Rate As New SchemaPagamentoClienteFattRate(Db.DBParams)
            Dim Item As New SchemaPagamentoClienteFattRate.SchemaPagamentoClienteFattRata
            Item.SetDefault()
            ' Parent 800 has no schema row in this test; the installment is stored and read by its
            ' own ID regardless.
            Item.IDSchemaPagClienteFatt = 800 : Item.Giorni = 30 : Item.Percentuale = 50D : Item.FineMese = True
            Rate.AddItem(Item)
            Dim Read = Rate.GetItem(Item.ID)
            ' Giorni is a Short, hence CShort in the expected tuple.
            Assert.Equal((CShort(30), 50D, True), (Read.Giorni, Read.Percentuale, Read.FineMese))
            Read.CostoAggVal = 2.5D
            Rate.UpdItem(Read)
            ' Rows.Find by Item.ID relies on the listed table's primary key being the installment
            ' ID.
            Dim Row = Rate.ItemList(Nothing, "IDSchemaPagClienteFatt = 800").Rows.Find(Item.ID)
            ' DataRow2Item is shared and turns a listed row back into an item, so the updated
            ' CostoAggVal must survive both the list and the conversion.
            Assert.Equal(2.5D, SchemaPagamentoClienteFattRate.DataRow2Item(Row).CostoAggVal)
            Assert.Equal(1, Rate.Count("IDSchemaPagClienteFatt = 800"))
            Rate.DelItem(Read)
            Assert.Equal(0, Rate.Count("IDSchemaPagClienteFatt = 800"))
        End Using
    End Sub

    <Fact>
    Public Sub SchemaPagamentoFornitoreRate_Maintain()
        Using Rate As New SchemaPagamentoFornitoreRate(Db.DBParams)
            Dim Item As New SchemaPagamentoFornitoreRate.SchemaPagamentoFornitoreRata
            Item.SetDefault()
            Item.IDSchemaPagForn = 801 : Item.Giorni = 60 : Item.Percentuale = 100D
            Rate.AddItem(Item)
            Dim Read = Rate.GetItem(Item.ID)
            Assert.Equal((CShort(60), 100D), (Read.Giorni, Read.Percentuale))
            Read.CostoAggPerc = 1.5D
            Rate.UpdItem(Read)
            Assert.Equal(1.5D, Rate.GetItem(Item.ID).CostoAggPerc)
            Assert.Equal(1, Rate.ItemList(Nothing, "IDSchemaPagForn = 801").Rows.Count)
            ' As with the schemes, the copy not refreshed after UpdItem cannot be deleted.
            Assert.Throws(Of SqlException)(Sub() Rate.DelItem(Item))
            Rate.DelItem(Read)
            ' GetItem on a deleted ID returns an item whose ID is -1, not Nothing.
            Assert.Equal(-1, Rate.GetItem(Item.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub PagamentiClienteFatt_AllocatedToInstallments_ScheduleShowsWhatIsPaid()
        ' SCOPE_IDENTITY in the same batch returns the new installment ID, which Db.Run hands
        ' back. Client 700 owes 100, then 50 on a later date. The row for 701 must never appear
        ' under the 700 filters.
        Dim Scad1 = CLng(Db.Run("INSERT INTO ClienteFatturazione_ScadenzarioPagamenti (IDClienteFatt, Data, Importo) VALUES (700, '20260110', 100); SELECT SCOPE_IDENTITY()"))
        Dim Scad2 = CLng(Db.Run("INSERT INTO ClienteFatturazione_ScadenzarioPagamenti (IDClienteFatt, Data, Importo) VALUES (700, '20260210', 50); SELECT SCOPE_IDENTITY()"))
        Db.Run("INSERT INTO ClienteFatturazione_ScadenzarioPagamenti (IDClienteFatt, Data, Importo) VALUES (701, '20260110', 30)")
        Using Pag As New PagamentiClienteFatt(Db.DBParams), Alloc As New PagamentoScadenzeClienteFatt(Db.DBParams), Scad As New ScadenzarioPagamentiClientiFatt(Db.DBParams)
            Dim Item As New PagamentiClienteFatt.PagamentoClienteFatt
            Item.SetDefault()
            Item.IDClienteFatt = 700 : Item.CodTipo = PagamentiBase.PagamentiBase_Tipo.Bonifico : Item.Data = #1/15/2026# : Item.CROBonifico = "CRO1"
            Pag.AddItem(Item)
            ' Later is added as a second payment with a later date; the paging asserts expect two
            ' different IDs.
            Dim Later = Item
            Later.Data = #1/20/2026#
            Pag.AddItem(Later)
            ' GetPageIDs takes page number, page size and filter. With page size 1, page 1 holds
            ' the later payment, so the default order is newest date first.
            Assert.Equal({Later.ID.ToString}, Pag.GetPageIDs(1, 1, "IDClienteFatt = 700"))
            Assert.Equal({Item.ID.ToString}, Pag.GetPageIDs(2, 1, "IDClienteFatt = 700"))

            Dim Link As New PagamentoScadenzeClienteFatt.PagamentoScadenzaClienteFatt
            Link.SetDefault()
            ' The payment covers all 100 of the first installment.
            Link.IDPagamentoClienteFatt = Item.ID : Link.IDScadenzaPagClienteFatt = Scad1 : Link.Importo = 100D
            Alloc.AddItem(Link)
            Assert.Equal(Link.ID, Alloc.GetItemID(Item.ID, Scad1))
            ' No link exists to the second installment, so the lookup gives -1.
            Assert.Equal(-1L, Alloc.GetItemID(Item.ID, Scad2))
            Assert.Equal(100D, Alloc.GetItem(Link.ID).Importo)
            ' The allocation list carries the installment's due date as DataScadenza.
            Assert.Equal(#1/10/2026#, CDate(Alloc.ItemList(Nothing, "IDPagamentoClienteFatt = " & Item.ID).Rows(0)("DataScadenza")))

            Dim Read = Pag.GetItem(Item.ID)
            ' IDsScadenzePagamento is text naming the linked installments. With one link it is
            ' just Scad1.
            Assert.Equal((PagamentiBase.PagamentiBase_Tipo.Bonifico, #1/15/2026#, "CRO1", Scad1.ToString), (Read.CodTipo, Read.Data, Read.CROBonifico, Read.IDsScadenzePagamento))
            ' The listed payment amount comes from its allocations: one link of 100 gives 100.
            Assert.Equal(100D, CDec(Pag.ItemList(Nothing, "IDPagamentoClienteFatt = " & Item.ID).Rows(0)("Importo")))
            Dim Schedule = Scad.ItemList(Nothing, "IDClienteFatt = 700")
            ' FLPagata is 1 for the fully covered installment and 0 for the one with no
            ' allocation. The unpaid one still has its full 50 to pay.
            Assert.Equal((1, 0), (CInt(Schedule.Rows.Find(Scad1)("FLPagata")), CInt(Schedule.Rows.Find(Scad2)("FLPagata"))))
            Assert.Equal(50D, CDec(Schedule.Rows.Find(Scad2)("ImportoPagare")))

            Link.Importo = 60D
            Alloc.UpdItem(Link)
            ' Lowering the allocation to 60 leaves 100 − 60 = 40 to pay on the first installment.
            Assert.Equal(40D, CDec(Scad.ItemList(Nothing, "IDScadenzaPagClienteFatt = " & Scad1).Rows(0)("ImportoPagare")))
            Alloc.DelItem(Link)
            Read.Nota = "saldo"
            Pag.UpdItem(Read)
            ' Once its only link is deleted, the payment lists no installments: an empty string,
            ' not Nothing.
            Assert.Equal(("saldo", ""), (Pag.GetItem(Item.ID).Nota, Pag.GetItem(Item.ID).IDsScadenzePagamento))
            Pag.DelItem(Read)
            Assert.Equal(-1L, Pag.GetItem(Item.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub ScadenzarioPagamentiClientiFatt_PagingAndGroups()
        Dim IDs As New List(Of String)
        ' Client 710 has two rows on the same date and one on a later date; client 711 has one
        ' row.
        For Each Row In {(710, "20260105", 10), (710, "20260105", 20), (710, "20260205", 30), (711, "20260105", 40)}
            IDs.Add(Db.Run(String.Format("INSERT INTO ClienteFatturazione_ScadenzarioPagamenti (IDClienteFatt, Data, Importo) VALUES ({0}, '{1}', {2}); SELECT SCOPE_IDENTITY()", Row.Item1, Row.Item2, Row.Item3)).ToString)
        Next
        Using Scad As New ScadenzarioPagamentiClientiFatt(Db.DBParams)
            Const Filter = "IDClienteFatt IN (710, 711)"
            ' Four rows but only three client-and-date groups, so a page size of 2 gives 2 pages.
            Assert.Equal(2, Scad.GetPageCount(2, Filter))
            ' Page 1 holds the two 710 groups and returns every row ID in them (three IDs).
            ' Sorting makes the check independent of row order within the page.
            Assert.Equal(IDs.Take(3).OrderBy(Function(S) S), Scad.GetPageIDs(1, 2, Filter).OrderBy(Function(S) S))
            Assert.Equal({IDs(3)}, Scad.GetPageIDs(2, 2, Filter))

            Dim Group = Scad.ItemGroupList({IDs(0), IDs(1), IDs(3)})
            ' Rows are summed per client and date: 10 + 20 = 30 for the shared 710 date, and 40
            ' for 711. ID 2 is not asked for, so its 30 is absent.
            Assert.Equal({30D, 40D}, Group.Rows.Cast(Of DataRow).Select(Function(R) CDec(R("Importo"))))
            ' An empty ID list yields an empty table.
            Assert.Equal(0, Scad.ItemGroupList(New String() {}).Rows.Count)
            ' The overload taking a filter and an order text still returns one row per group:
            ' three.
            Assert.Equal(3, Scad.ItemGroupList(Filter, "IDClienteFatt, Data").Rows.Count)
            Db.Run("UPDATE ClienteFatturazione_ScadenzarioPagamenti SET IDSchemaPagClienteFattRata = 5 WHERE IDScadenzaPagClienteFatt = " & IDs(1))
            ' Setting a rate ID on one of the two same-date rows is expected to leave three
            ' groups, one per page.
            Assert.Equal(3, Scad.GetPageCount(1, Filter))
        End Using
    End Sub

    <Fact>
    Public Sub ScadenzarioPagamentiFornitori_PagingGroupsAndCount()
        Dim IDs As New List(Of String)
        For Each Row In {(720, "20260105", 10), (720, "20260205", 30), (721, "20260105", 40)}
            IDs.Add(Db.Run(String.Format("INSERT INTO Fornitore_ScadenzarioPagamenti (IDFornitore, Data, Importo) VALUES ({0}, '{1}', {2}); SELECT SCOPE_IDENTITY()", Row.Item1, Row.Item2, Row.Item3)).ToString)
        Next
        Using Scad As New ScadenzarioPagamentiFornitori(Db.DBParams)
            Const Filter = "IDFornitore IN (720, 721)"
            ' Count counts rows, while GetPageCount below counts groups: three groups at size 2
            ' give 2 pages.
            Assert.Equal(3, Scad.Count(Filter))
            Assert.Equal(2, Scad.GetPageCount(2, Filter))
            Assert.Equal({IDs(2)}, Scad.GetPageIDs(2, 2, Filter))
            ' With no allocations, ImportoPagare equals the full 40. The key is numeric, so the
            ' string ID is converted before Find.
            Assert.Equal(40D, CDec(Scad.ItemList(Nothing, Filter).Rows.Find(CLng(IDs(2)))("ImportoPagare")))
            ' IDs 0 and 2 belong to different suppliers, so they form two groups.
            Assert.Equal(2, Scad.ItemGroupList({IDs(0), IDs(2)}).Rows.Count)
            Assert.Equal(0, Scad.ItemGroupList(New String() {}).Rows.Count)
            Assert.Equal(3, Scad.ItemGroupList(Filter, "Data").Rows.Count)
            Db.Run("INSERT INTO Fornitore_ScadenzarioPagamenti (IDFornitore, Data, Importo, IDSchemaPagFornRata) VALUES (720, '20260105', 5, 5)")
            ' A new row with a rate ID, on a supplier and date that already form a group, is
            ' expected to leave three groups.
            Assert.Equal(3, Scad.GetPageCount(1, Filter))
        End Using
    End Sub

    <Fact>
    Public Sub PagamentiFornitore_MaintainAndPage_WithAllocations()
        Dim Scad = CLng(Db.Run("INSERT INTO Fornitore_ScadenzarioPagamenti (IDFornitore, Data, Importo) VALUES (730, '20260301', 80); SELECT SCOPE_IDENTITY()"))
        Using Pag As New PagamentiFornitore(Db.DBParams), Alloc As New PagamentoScadenzeFornitore(Db.DBParams), Forn As New Fornitori(Db.DBParams)
            Dim First As New PagamentiFornitore.PagamentoFornitore, Second As New PagamentiFornitore.PagamentoFornitore
            First.SetDefault() : Second.SetDefault()
            First.IDFornitore = 730 : First.Data = #3/1/2026# : First.CodTipo = PagamentiBase.PagamentiBase_Tipo.Assegno : First.NumeroAssegno = "A1"
            Second.IDFornitore = 730 : Second.Data = #3/5/2026# : Second.CodTipo = PagamentiBase.PagamentiBase_Tipo.Contanti
            Pag.AddItem(First) : Pag.AddItem(Second)
            ' The default order puts the later payment (Second) first.
            Assert.Equal({Second.ID.ToString}, Pag.GetPageIDs(1, 1, "IDFornitore = 730"))
            ' The explicit "Data" order reverses that, so First leads.
            Assert.Equal({First.ID.ToString}, Pag.GetPageIDs(1, 1, "IDFornitore = 730", "Data"))

            Dim Link As New PagamentoScadenzeFornitore.PagamentoScadenzaFornitore
            Link.SetDefault()
            Link.IDPagamentoFornitore = First.ID : Link.IDScadenzaPagFornitore = Scad : Link.Importo = 80D
            Alloc.AddItem(Link)
            Assert.Equal(Link.ID, Alloc.GetItemID(First.ID, Scad))
            ' The installment amount is 80, the same as the link, so the column shows 80.
            Assert.Equal(80D, CDec(Alloc.ItemList(Nothing, "IDPagamentoForn = " & First.ID).Rows(0)("ImportoScadenza")))
            Dim Read = Pag.GetItem(First.ID)
            Assert.Equal(("A1", Scad.ToString), (Read.NumeroAssegno, Read.IDsScadenzePagamento))
            ' DescrTipo is derived from CodTipo.
            Assert.Equal("Assegno", CStr(Pag.ItemList(Nothing, "IDPagamentoForn = " & First.ID).Rows(0)("DescrTipo")))

            Link.Importo = 30D
            Alloc.UpdItem(Link)
            Assert.Equal(30D, Alloc.GetItem(Link.ID).Importo)
            ' True creates a supplier coded "F730" if none exists. The installment is then moved
            ' to it so the supplier list can be checked.
            Dim IDForn = Forn.GetItemID("F730", True)
            Db.Run("UPDATE Fornitore_ScadenzarioPagamenti SET IDFornitore = " & IDForn & " WHERE IDScadenzaPagForn = " & Scad)
            ' The 80 installment still has only 30 allocated, so the supplier shows open
            ' installments.
            Assert.Equal(1, CInt(Forn.ItemList(Nothing, "IDFornitore = " & IDForn).Rows(0)("FLScadenzePagamentoAperte")))
            ' The link is deleted before the payment it refers to.
            Alloc.DelItem(Link)
            Read.Nota = "x"
            Pag.UpdItem(Read)
            Pag.DelItem(Read)
            Assert.Equal(-1L, Pag.GetItem(First.ID).ID)
        End Using
    End Sub
End Class
