Imports System.Data.SqlClient

''' <summary>HoReCa, production and Excel import templates, through the stand-in.</summary>
<Collection("Database")>
Public Class ProductionTests
    ''' <summary>
    ''' Same shared database fixture as the payment tests; each test keeps to its own store or key
    ''' IDs.
    ''' </summary>
    Private ReadOnly Db As DatabaseFixture

    Public Sub New(Db As DatabaseFixture)
        Me.Db = Db
    End Sub

    <Fact>
    Public Sub HoReCaReparti_MaintainPerStore_AndExports()
        ' This VAT rate, code '10' at 10, is used both as a sales rate and as the rate passed when
        ' creating a department.
        Dim Iva = CInt(Db.Run("INSERT INTO AliquotaIVA (Codice, Descrizione, Aliquota) VALUES ('10', 'Ridotta', 10); SELECT SCOPE_IDENTITY()"))
        Using Rep As New HoReCaReparti(Db.DBParams)
            ' Arguments are store, code, description and a create flag. Nothing as the description
            ' makes the created department use a default one.
            Dim ID = Rep.GetItemID(1001, "BAR", Nothing, True)
            ' Codes are per store: "BAR" in store 1002 is not found.
            Assert.Equal(-1, Rep.GetItemID(1002, "BAR"))
            Dim Read = Rep.GetItem(ID)
            ' The defaults are a description built as "Reparto " plus the code, a medium key, font
            ' size 8 and Arial.
            Assert.Equal(("Reparto BAR", HoReCaReparti.DimensioneTasto.Medio, CByte(8), "Arial"), (Read.Descrizione, Read.TastoCodDimensione, Read.TastoFontSize, Read.TastoFontName))
            Read.IDAliquotaIVAVendita = Iva : Read.Tavoli = True
            Rep.UpdItem(Read)
            Dim Row = Rep.ItemList(Nothing, "IDHoReCaReparto = " & ID).Rows(0)
            ' The list joins the sales VAT rate's code and percentage into the row.
            Assert.Equal(("10", 10D), (CStr(Row("CodAliquotaIVAVendita")), CDec(Row("AliquotaIVAVendita"))))
            Assert.True(Rep.GetItem(ID).Tavoli)

            Dim ByDescr = Rep.GetItemID_ByDescr(1001, "Cucina", Iva, -1)
            ' The padded " Cucina " finds the same department, so the description is matched after
            ' trimming.
            Assert.Equal(ByDescr, Rep.GetItemID_ByDescr(1001, " Cucina ", -1, -1))
            ' A blank description creates nothing and returns -1.
            Assert.Equal(-1, Rep.GetItemID_ByDescr(1001, " ", -1, -1))
            ' A department created by description has an empty code. Its IDAliquotaIVAMescita is
            ' the Iva passed when it was created.
            Assert.Equal(("", Iva), (Rep.GetItem(ByDescr).Codice, Rep.GetItem(ByDescr).IDAliquotaIVAMescita))
            ' The export list holds both departments of store 1001: the empty code comes before
            ' "BAR".
            Assert.Equal({"", "BAR"}, Rep.ItemListExports(1001).Rows.Cast(Of DataRow).Select(Function(R) CStr(R("Codice"))))
            ' The second call finds the department the first call created, so both return one ID.
            Assert.Equal(Rep.GetItemID_ByDescr(1001, " Sala", -1, -1), Rep.GetItemID_ByDescr(1001, " Sala", -1, -1))

            Dim Item = Rep.GetItem(ByDescr)
            Assert.Equal(HoReCaReparti.CheckItemResult.CodiceObbligatorio, Rep.CheckItem(Item))
            Item.Codice = "BAR"
            ' "BAR" is already used in this store, so the code is rejected as not unique.
            Assert.Equal(HoReCaReparti.CheckItemResult.CodiceNonUnivoco, Rep.CheckItem(Item))
            Item.Codice = "CUC" : Item.Descrizione = ""
            Assert.Equal(HoReCaReparti.CheckItemResult.DescrizioneObbligatoria, Rep.CheckItem(Item))
            Rep.DelItem(Rep.GetItem(ID))
            Assert.Equal(-1, Rep.GetItemID(1001, "BAR"))
        End Using
    End Sub

    <Fact>
    Public Sub HoReCaCentriPreparazione_MaintainPerStore()
        Using Centri As New HoReCaCentriPreparazione(Db.DBParams)
            ' An empty code is refused even with create True, returning -1.
            Assert.Equal(-1, Centri.GetItemID(1003, "", Nothing, True))
            ' The padded description is stored trimmed, as the next assert shows.
            Dim ID = Centri.GetItemID(1003, "CP1", " Forno ", True)
            Dim Read = Centri.GetItem(ID)
            Assert.Equal("Forno", Read.Descrizione)
            ' A Nothing description gives "Centro Preparazione " plus the code.
            Assert.Equal("Centro Preparazione CP2", Centri.GetItem(Centri.GetItemID(1003, "CP2", Nothing, True)).Descrizione)
            Read.Descrizione = "Forno a legna"
            Centri.UpdItem(Read)
            Assert.Equal(2, Centri.ItemList(Nothing, "IDPV = 1003").Rows.Count)
            ' ID -1 makes CheckItem treat the record as new, so its code CP1 clashes with the
            ' stored centre.
            Read.ID = -1
            Assert.Equal(HoReCaCentriPreparazione.CheckItemResult.CodiceNonUnivoco, Centri.CheckItem(Read))
            Centri.DelItem(Centri.GetItem(ID))
            Assert.Equal(-1, Centri.GetItemID(1003, "CP1"))
        End Using
    End Sub

    <Fact>
    Public Sub MagazziniProduzione_Maintain()
        Using Mag As New MagazziniProduzione(Db.DBParams)
            Dim Item As New MagazziniProduzione.MagazzinoProduzione
            Item.SetDefault()
            ' A defaulted warehouse fails on its store ID before anything else.
            Assert.Equal(MagazziniProduzione.CheckItemResult.IDPVErrato, Mag.CheckItem(Item))
            Item.IDPV = 1004
            Assert.Equal(MagazziniProduzione.CheckItemResult.DescrizioneObbligatoria, Mag.CheckItem(Item))
            ' The padded code is stored trimmed as "M1".
            Item.Codice = " M1 " : Item.Descrizione = "Laboratorio"
            Mag.AddItem(Item)
            Assert.Equal("M1", Mag.GetItemCode(Item.ID))
            Assert.Equal("", Mag.GetItemCode(-1))
            Dim Read = Mag.GetItem(Item.ID)
            Read.Descrizione = "Laboratorio 2"
            Mag.UpdItem(Read)
            Assert.Equal("Laboratorio 2", CStr(Mag.ItemList(Nothing, "IDPV = 1004").Rows(0)("Descrizione")))
            ' Item was not refreshed after the UpdItem on Read, so deleting it raises
            ' SqlException.
            Assert.Throws(Of SqlException)(Sub() Mag.DelItem(Item))
            Mag.DelItem(Read)
            Assert.Equal(-1, Mag.GetItem(Item.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub OperatoriProduzione_Maintain_DeleteRemovesTheOperator()
        Using Op As New OperatoriProduzione(Db.DBParams), Rep As New RepartiProduzione(Db.DBParams)
            Dim Department As New RepartiProduzione.RepartoProduzione
            Department.SetDefault()
            Department.IDPV = 1005 : Department.Codice = "R1" : Department.Descrizione = "Pasticceria"
            Rep.AddItem(Department)

            Dim Item As New OperatoriProduzione.OperatoreProduzione
            Item.SetDefault()
            Assert.Equal(OperatoriProduzione.CheckItemResult.IDPVErrato, Op.CheckItem(Item))
            Item.IDPV = 1005
            Assert.Equal(OperatoriProduzione.CheckItemResult.DescrizioneObbligatoria, Op.CheckItem(Item))
            Item.Codice = "O1" : Item.Descrizione = "Luigi" : Item.CostoOrario = 18.5D
            Op.AddItem(Item)
            Dim Read = Op.GetItem(Item.ID)
            ' SetDefault makes a new operator active.
            Assert.Equal((18.5D, True), (Read.CostoOrario, Read.Attivo))
            Read.Attivo = False
            Op.UpdItem(Read)
            Assert.Equal("O1", Op.GetItemCode(Item.ID))
            Assert.False(CBool(Op.ItemList(Nothing, "IDOperatoreProd = " & Item.ID).Rows(0)("FLAttivo")))

            Op.DelItem(Read)
            Assert.Equal(-1, Op.GetItem(Item.ID).ID)
            ' Deleting the operator leaves the department of the same store untouched.
            Assert.Equal("Pasticceria", Rep.GetItem(Department.ID).Descrizione)
        End Using
    End Sub

    <Fact>
    Public Sub RepartiProduzione_Maintain()
        Using Rep As New RepartiProduzione(Db.DBParams)
            Dim Item As New RepartiProduzione.RepartoProduzione
            Item.SetDefault()
            ' Unlike warehouses and operators, a defaulted department reports the missing
            ' description, not IDPVErrato.
            Assert.Equal(RepartiProduzione.CheckItemResult.DescrizioneObbligatoria, Rep.CheckItem(Item))
            Item.IDPV = 1006 : Item.Codice = "R2" : Item.Descrizione = "Panetteria"
            Rep.AddItem(Item)
            Assert.Equal("R2", Rep.GetItemCode(Item.ID))
            Dim Read = Rep.GetItem(Item.ID)
            Read.Descrizione = "Forno"
            Rep.UpdItem(Read)
            Assert.Equal("Forno", CStr(Rep.ItemList(Nothing, "IDPV = 1006").Rows(0)("Descrizione")))
            Rep.DelItem(Read)
            Assert.Equal(-1, Rep.GetItem(Item.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub ComponentiDistintaBase_Maintain_AndWarehouseStock()
        Using Comp As New ComponentiDistintaBase(Db.DBParams), Stock As New AssortimentoComponentiMagazzinoProduzione(Db.DBParams)
            Dim Item As New ComponentiDistintaBase.ComponenteDistintaBase
            Item.SetDefault()
            Assert.Equal(ComponentiDistintaBase.CheckItemResult.DescrizioneObbligatoria, Comp.CheckItem(Item))
            Item.Codice = "FAR" : Item.Descrizione = "Farina" : Item.CodTipoUtilizzo = ComponentiDistintaBase.TipoUtilizzo.Misura_Peso : Item.PercScarto = 2.5D
            Comp.AddItem(Item)
            Dim Read = Comp.GetItem(Item.ID)
            ' A new component is not yet in use, and its type description defaults to "Materia
            ' prima".
            Assert.Equal((ComponentiDistintaBase.TipoUtilizzo.Misura_Peso, 2.5D, False, "Materia prima"), (Read.CodTipoUtilizzo, Read.PercScarto, Read.Utilizzato, Read.DescrTipo))
            Assert.Equal("FAR", Comp.GetItemCode(Item.ID))

            Dim Um = CInt(Db.Run("INSERT INTO UnitaMisura (Codice, Sigla) VALUES ('KGP', 'chili'); SELECT SCOPE_IDENTITY()"))
            ' SaveDiffInv records a stock difference for component, warehouse, unit and date. Here
            ' 12.5 + 0 − 2.5 = 10.
            Stock.SaveDiffInv(Item.ID, 1007, Um, #8/1/2026#, 12.5D)
            Stock.SaveDiffInv(Item.ID, 1007, Um, #8/2/2026#, 0D)
            Stock.SaveDiffInv(Item.ID, 1007, Um, #8/3/2026#, -2.5D)
            Dim Row = Stock.ItemList(1007).Select("IDCompDistintaBase = " & Item.ID).Single()
            Assert.Equal((10D, "chili", Um), (CDec(Row("QtaGiacenza")), CStr(Row("SiglaUM")), CInt(Row("IDUnitaMisura"))))
            ' Only two difference rows exist for warehouse 1007, so the zero difference is not
            ' stored.
            Assert.Equal(2, CInt(Db.Run("SELECT COUNT(*) FROM ComponenteMagazzinoProduzione_DiffInv WHERE IDMagProd = 1007")))
            ' Warehouse 1008 has no differences yet still lists the component, with stock 0.
            Assert.Equal(0D, CDec(Stock.ItemList(1008).Select("IDCompDistintaBase = " & Item.ID).Single()("QtaGiacenza")))
            ' Recording stock differences marks the component as in use.
            Assert.True(Comp.GetItem(Item.ID).Utilizzato)

            ' Read is fetched again because the earlier copy predates the stock moves.
            Read = Comp.GetItem(Item.ID)
            Read.Descrizione = "Farina 00"
            Comp.UpdItem(Read)
            Dim Listed = Comp.ItemList(Nothing, "Codice = 'FAR'").Rows(0)
            ' DescrTipoUtilizzo shows the text for the Misura_Peso usage type.
            Assert.Equal(("Farina 00", "Misura Peso"), (CStr(Listed("Descrizione")), CStr(Listed("DescrTipoUtilizzo"))))
            Comp.DelItem(Read)
            Assert.Equal(-1, Comp.GetItem(Item.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub ImpExcelTestate_Maintain_WithLookups()
        Using Heads As New ImpExcelTestate(Db.DBParams), Rep As New RepartiCassa(Db.DBParams)
            Dim Item As New ImpExcelTestate.ImpExcelTestata
            Item.SetDefault()
            Item.CodTipo = ImpExcelAnagInfo.TipoAnag.ArtForn : Item.Descrizione = "Listino"
            ' With a type and a description set, the first failing check is the missing cash
            ' department.
            Assert.Equal(ImpExcelTestate.CheckItemResult.RepartoCassaObbligatorio, Heads.CheckItem(Item))
            ' True creates the cash department coded 71 if missing. The header later reports "71"
            ' as CodRepCassa.
            Item.IDReparto = Rep.GetItemID(71, True)
            Assert.Equal(ImpExcelTestate.CheckItemResult.ClusterPrezziObbligatorio, Heads.CheckItem(Item))
            Item.IDClusterPrezzi = 1
            Assert.Equal(ImpExcelTestate.CheckItemResult.OK, Heads.CheckItem(Item))
            Item.RigaTestata = True : Item.OffSetRighe = 2 : Item.SpostaCodiciCassa = True
            Heads.AddItem(Item)

            Dim Read = Heads.GetItem(Item.ID)
            ' With no VAT rate set, AliquotaIVA reads -1. DecArrotondamento is the default 3.
            Assert.Equal(("Listino", "71", -1D, True, CShort(2), CByte(3)), (Read.Descrizione, Read.CodRepCassa, Read.AliquotaIVA, Read.SpostaCodiciCassa, Read.OffSetRighe, Read.DecArrotondamento))
            Read.NomeFoglio = "Foglio1"
            Heads.UpdItem(Read)
            Assert.Equal("Foglio1", Heads.GetItem(Item.ID).NomeFoglio)
            Assert.Equal(1, Heads.Count("IDImpExcelTestata = " & Item.ID))
            Assert.Equal(1, Heads.ItemList(Nothing, "IDImpExcelTestata = " & Item.ID).Rows.Count)
            Heads.DelItem(Heads.GetItem(Item.ID))
            Assert.Equal(-1, Heads.GetItem(Item.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub ImpExcelMapColonne_AddClearAndCodeLookup()
        Using Map As New ImpExcelMapColonne(Db.DBParams)
            Dim Rows As New DataTable
            ' The column names come from the class's own constants, so AddItems can find each
            ' field in the table.
            For Each Name In {ImpExcelMapColonne.TableField_NomeColonna, ImpExcelMapColonne.TableField_CodColonna, ImpExcelMapColonne.TableField_NumColonna, ImpExcelMapColonne.TableField_CodInfoAnagExcel}
                Rows.Columns.Add(Name)
            Next
            Rows.Rows.Add("Codice", "A", 1, ImpExcelAnagInfo.ArtForn_CodArtForn)
            Rows.Rows.Add("Note", "B", 2, "")
            ' Both rows are stored under header 1100, including the one with an empty info code.
            Map.AddItems(1100, Rows)
            Dim Single1 As New ImpExcelMapColonne.ImpExcelMapColonna
            Single1.SetDefault()
            Single1.IDImpExcelTestata = 1100 : Single1.CodColonna = "C" : Single1.CodInfoAnagExcel = ImpExcelAnagInfo.ArtForn_PrezzoListino
            Map.AddItem(Single1)
            ' AddItem fills in the record's TimeStamp.
            Assert.NotNull(Single1.TimeStamp)
            ' Adding the same mapping a second time raises SqlException.
            Assert.Throws(Of SqlException)(Sub() Map.AddItem(Single1))

            ' Arguments are header and info code; the result is the mapped column letter.
            Assert.Equal("A", Map.GetItemCode(1100, ImpExcelAnagInfo.ArtForn_CodArtForn))
            Assert.Equal("C", Map.GetItemCode(1100, ImpExcelAnagInfo.ArtForn_PrezzoListino))
            ' An info code with no mapping gives an empty string.
            Assert.Equal("", Map.GetItemCode(1100, ImpExcelAnagInfo.ArtForn_DataListino))
            ' The listed table is keyed by column code, so Find("B") works.
            Assert.NotNull(Map.ItemList(Nothing, "IDImpExcelTestata = 1100").Rows.Find("B"))
            ' Clear removes every mapping of the header.
            Map.Clear(1100)
            Assert.Equal(0, Map.Count("IDImpExcelTestata = 1100"))
        End Using
    End Sub

    <Fact>
    Public Sub ImpExcelAnagInfo_ListAndCount()
        ' The same code '001' is used under two types. The second row leaves FLObbligatoria to its
        ' column default.
        Db.Run("INSERT INTO ImpExcelAnagInfo (Codice, CodTipo, Descrizione, FLObbligatoria) VALUES ('001', 1, 'Codice fornitore', 1)")
        Db.Run("INSERT INTO ImpExcelAnagInfo (Codice, CodTipo, Descrizione) VALUES ('001', 2, 'Codice articolo fornitore')")
        Using Info As New ImpExcelAnagInfo(Db.DBParams)
            Assert.Equal(1, Info.Count("CodTipo = 1"))
            ' The arguments are the column list, the filter and the order text.
            Dim Table = Info.ItemList({"Codice", "Descrizione"}, "FLObbligatoria = 1", "Codice")
            Assert.Equal("Codice fornitore", CStr(Table.Rows(0)("Descrizione")))
        End Using
    End Sub
End Class
