Imports System.Data.SqlClient

''' <summary>Product classification and departments, through the stand-in.</summary>
<Collection("Database")>
Public Class ClassificationTests
    Private ReadOnly Db As DatabaseFixture

    Public Sub New(Db As DatabaseFixture)
        Me.Db = Db
    End Sub

    ''' <summary>
    ''' A class belongs to a category. GetItem reads back the category ID and IDRepartoCassa set
    ''' here, and ItemList carries the parent's code as CodCategoria.
    ''' </summary>
    <Fact>
    Public Sub Classi_MaintainWithinCategory()
        Using Cls As New Classi(Db.DBParams), Cat As New Categorie(Db.DBParams)
            Dim IDCategoria = Cat.GetItemID("CLSCAT", True)
            Dim Item As New Classi.Classe
            Item.SetDefault()
            Item.IDCategoria = IDCategoria : Item.Codice = "C1" : Item.Descrizione = "Classe uno" : Item.IDRepartoCassa = 4
            Cls.AddItem(Item)
            Dim Read = Cls.GetItem(Item.ID)
            Assert.Equal((IDCategoria, "C1", "Classe uno", 4), (Read.IDCategoria, Read.Codice, Read.Descrizione, Read.IDRepartoCassa))
            Assert.Equal("CLSCAT", CStr(Cls.ItemList(Nothing, "IDClasse = " & Item.ID).Rows(0)("CodCategoria")))

            Read.Descrizione = "Classe 1"
            Cls.UpdItem(Read)
            Assert.Equal("Classe 1", Cls.GetItem(Item.ID).Descrizione)
            ' Item still holds the TimeStamp from AddItem, which the update through Read made
            ' outdated; Read deletes the row on the next line.
            Assert.Throws(Of SqlException)(Sub() Cls.DelItem(Item))
            Cls.DelItem(Read)
            Assert.Equal(-1, Cls.GetItem(Item.ID).ID)
        End Using
    End Sub

    ''' <summary>
    ''' Class codes are unique per category. No class is created under category -1, even with the
    ''' create flag. A created class is described as "Classe " plus its code, and a supplied
    ''' description is trimmed (" Data " becomes "Data"). CheckItem flags the blank code, then X as
    ''' a duplicate in Cat1; once the item moves to Cat2, only the blank description remains.
    ''' </summary>
    <Fact>
    Public Sub Classi_GetItemID_AndCheckItem_PerCategory()
        Using Cls As New Classi(Db.DBParams), Cat As New Categorie(Db.DBParams)
            Dim Cat1 = Cat.GetItemID("CLSA", True), Cat2 = Cat.GetItemID("CLSB", True)
            Assert.Equal(-1, Cls.GetItemID(-1, "X", True))
            Assert.Equal(-1, Cls.GetItemID(Cat1, "X"))
            Dim ID = Cls.GetItemID(Cat1, "X", True)
            Assert.Equal("Classe X", Cls.GetItem(ID).Descrizione)
            Assert.Equal("Data", Cls.GetItem(Cls.GetItemID(Cat1, "Y", True, " Data ")).Descrizione)

            Dim Item As New Classi.Classe
            Item.SetDefault()
            Item.IDCategoria = Cat1
            Assert.Equal(Classi.CheckItemResult.CodiceObbligatorio, Cls.CheckItem(Item))
            Item.Codice = "X"
            Assert.Equal(Classi.CheckItemResult.CodiceNonUnivoco, Cls.CheckItem(Item))
            Item.IDCategoria = Cat2
            Assert.Equal(Classi.CheckItemResult.DescrizioneObbligatoria, Cls.CheckItem(Item))
        End Using
    End Sub

    ''' <summary>
    ''' Builds the chain category SCCAT, class SCCLS and subclass S1 through the create form of each
    ''' GetItemID. The default description is "Sotto Classe " plus the code, and ItemList joins in
    ''' both parent codes.
    ''' </summary>
    <Fact>
    Public Sub SottoClassi_MaintainWithinClass()
        Using Sub1 As New SottoClassi(Db.DBParams), Cls As New Classi(Db.DBParams), Cat As New Categorie(Db.DBParams)
            Dim IDClasse = Cls.GetItemID(Cat.GetItemID("SCCAT", True), "SCCLS", True)
            Dim ID = Sub1.GetItemID(IDClasse, "S1", True)
            Dim Read = Sub1.GetItem(ID)
            Assert.Equal(("S1", "Sotto Classe S1"), (Read.Codice, Read.Descrizione))
            Dim Row = Sub1.ItemList(Nothing, "IDSottoClasse = " & ID).Rows(0)
            Assert.Equal(("SCCAT", "SCCLS"), (CStr(Row("CodCategoria")), CStr(Row("CodClasse"))))

            Read.Nota = "n"
            Sub1.UpdItem(Read)
            Assert.Equal("n", Sub1.GetItem(ID).Nota)
            Dim Item = Sub1.GetItem(ID)
            ' With ID set to -1 the copy looks like a new record, so the uniqueness check compares
            ' it against the saved row with the same class and code and reports a duplicate.
            Item.ID = -1
            Assert.Equal(SottoClassi.CheckItemResult.CodiceNonUnivoco, Sub1.CheckItem(Item))
            Sub1.DelItem(Read)
            Assert.Equal(-1, Sub1.GetItemID(IDClasse, "S1"))
        End Using
    End Sub

    ''' <summary>
    ''' A created group reads "Gruppo Articoli " plus the code. GetItemCode turns an ID into its
    ''' code and gives an empty string for an ID that does not exist.
    ''' </summary>
    <Fact>
    Public Sub GruppiArticoli_Maintain_CodeOptional()
        Using Grp As New GruppiArticoli(Db.DBParams)
            Dim ID = Grp.GetItemID("G1", True)
            Assert.Equal("Gruppo Articoli G1", Grp.GetItem(ID).Descrizione)
            Assert.Equal("G1", Grp.GetItemCode(ID))
            Assert.Equal("", Grp.GetItemCode(-1))
            Dim Item = Grp.GetItem(ID)
            Item.Descrizione = "Gruppo"
            Grp.UpdItem(Item)
            Assert.Equal(1, Grp.ItemList(Nothing, "Descrizione = 'Gruppo'").Rows.Count)

            Dim Blank As New GruppiArticoli.GruppoArticoli
            Blank.SetDefault()
            ' A blank group fails only on its description, so the code is optional here, unlike in
            ' Categorie. Once code G1 is given, the duplicate is reported before the description
            ' that is still missing.
            Assert.Equal(GruppiArticoli.CheckItemResult.DescrizioneObbligatoria, Grp.CheckItem(Blank))
            Blank.Codice = "G1"
            Assert.Equal(GruppiArticoli.CheckItemResult.CodiceNonUnivoco, Grp.CheckItem(Blank))
            Grp.DelItem(Item)
            Assert.Equal(-1, Grp.GetItemID("G1"))
        End Using
    End Sub

    ''' <summary>
    ''' Created rows read "Provenienza " plus the code. The copy with ID -1 then collides with the
    ''' saved IT row.
    ''' </summary>
    <Fact>
    Public Sub Provenienze_Maintain()
        Using Prov As New Provenienze(Db.DBParams)
            Dim ID = Prov.GetItemID("IT", True)
            Dim Item = Prov.GetItem(ID)
            Assert.Equal("Provenienza IT", Item.Descrizione)
            Item.Descrizione = "Italia"
            Prov.UpdItem(Item)
            Assert.Equal("Italia", CStr(Prov.ItemList(Nothing, "Codice = 'IT'").Rows(0)("Descrizione")))
            Item.ID = -1
            Assert.Equal(Provenienze.CheckItemResult.CodiceNonUnivoco, Prov.CheckItem(Item))
            Prov.DelItem(Prov.GetItem(ID))
            Assert.Equal(-1, Prov.GetItemID("IT"))
        End Using
    End Sub

    ''' <summary>
    ''' A blank code is never created: the create form returns -1. The LIKE filter counting one row
    ''' shows that the update changed COT in place rather than adding a second row.
    ''' </summary>
    <Fact>
    Public Sub Composizioni_Maintain_BlankCodeNeverCreated()
        Using Comp As New Composizioni(Db.DBParams)
            Assert.Equal(-1, Comp.GetItemID(" ", True))
            Dim ID = Comp.GetItemID("COT", True)
            Dim Item = Comp.GetItem(ID)
            Assert.Equal("Composizione COT", Item.Descrizione)
            Item.Descrizione = "Cotone"
            Comp.UpdItem(Item)
            Assert.Equal(1, Comp.ItemList(Nothing, "Codice LIKE 'CO%'").Rows.Count)
            Item.ID = -1
            Assert.Equal(Composizioni.CheckItemResult.CodiceNonUnivoco, Comp.CheckItem(Item))
            Comp.DelItem(Comp.GetItem(ID))
            Assert.Equal(-1, Comp.GetItem(ID).ID)
        End Using
    End Sub

    ''' <summary>
    ''' The library only reads units here, so the rows go in by direct SQL. KG is found by its
    ''' Sigla, and PZ is the default because its FLDefault is 1. For KG, FLUMVendPeso maps to
    ''' UMVendPeso, and the unset FLDefault leaves Predefinito False.
    ''' </summary>
    <Fact>
    Public Sub UnitaMisura_LookUps()
        Db.Run("INSERT INTO UnitaMisura (Codice, Descrizione, Sigla, CoefConvUMRif, FLUMVendPeso) VALUES ('KG', 'Chilogrammi', 'kg', 1000, 1)")
        Db.Run("INSERT INTO UnitaMisura (Codice, Descrizione, Sigla, FLDefault) VALUES ('PZ', 'Pezzi', 'pz', 1)")
        Using Um As New UnitaMisura(Db.DBParams)
            Dim KG = Um.GetItemID("KG")
            Assert.Equal(KG, Um.GetItemIDBySigla("kg"))
            Assert.Equal(Um.GetItemID("PZ"), Um.GetDefaultItemID())
            Assert.Equal(-1, Um.GetItemID("XX"))
            Dim Item = Um.GetItem(KG)
            Assert.Equal(("Chilogrammi", 1000D, True, False), (Item.Descrizione, Item.CoefConvUMRif, Item.UMVendPeso, Item.Predefinito))
            Assert.Equal(2, Um.ItemList(Nothing, "Codice IN ('KG', 'PZ')").Rows.Count)
        End Using
    End Sub

    ''' <summary>
    ''' Codice is stored as the string "12", yet GetItemID takes the number 12. IDBancoBilancia
    ''' links the department to scale counter 9, whose created description "Banco 9" appears in
    ''' ItemList as DescrBancoBilancia. The create form for 13 describes the new department as
    ''' "Reparto 13".
    ''' </summary>
    <Fact>
    Public Sub RepartiCassa_Maintain_AndSpecialLookups()
        Using Rep As New RepartiCassa(Db.DBParams), Banchi As New BanchiBilancia(Db.DBParams)
            Dim IDBanco = Banchi.GetItemID(9, True)
            Dim Item As New RepartiCassa.RepartoCassa
            Item.SetDefault()
            Item.Codice = "12" : Item.Descrizione = "Alimentari" : Item.AliquotaIVA = 22D : Item.PercMargine = 12.5D : Item.IDBancoBilancia = IDBanco
            Rep.AddItem(Item)
            Assert.Equal(Item.ID, Rep.GetItemID(12))
            Dim Read = Rep.GetItem(Item.ID)
            Assert.Equal((22D, 12.5D, IDBanco), (Read.AliquotaIVA, Read.PercMargine, Read.IDBancoBilancia))
            Assert.Equal(IDBanco, Rep.GetItemIDBancoBilancia(Item.ID))
            Assert.Equal("Banco 9", CStr(Rep.ItemList(Nothing, "IDRepartoCassa = " & Item.ID).Rows(0)("DescrBancoBilancia")))
            ' Sets CodiceCassa and FLDefault directly in the table. GetItemCodiceCassa must trim '
            ' 07 ' to "07" and give "" for an unknown ID, and GetDefaultItemID must pick the row
            ' whose FLDefault is 1.
            Db.Run("UPDATE RepartiCassa SET CodiceCassa = ' 07 ', FLDefault = 1 WHERE IDRepartoCassa = " & Item.ID)
            Assert.Equal("07", Rep.GetItemCodiceCassa(Item.ID))
            Assert.Equal("", Rep.GetItemCodiceCassa(-5))
            Assert.Equal(Item.ID, Rep.GetDefaultItemID())

            Read = Rep.GetItem(Item.ID)
            Read.PercMargine = 10D
            Rep.UpdItem(Read)
            Assert.Equal(10D, Rep.GetItem(Item.ID).PercMargine)
            Assert.Equal("Reparto 13", Rep.GetItem(Rep.GetItemID(13, True)).Descrizione)
            Rep.DelItem(Read)
            Assert.Equal(-1, Rep.GetItemID(12))
        End Using
    End Sub

    ''' <summary>
    ''' GetTabacchiItemID creates the Tabacchi department on its first call and returns the same row
    ''' afterwards. That row has no code, so CheckItem reports the code as missing until one is set.
    ''' </summary>
    <Fact>
    Public Sub RepartiCassa_Tabacchi_CreatedOnce_AndCheckItem()
        Using Rep As New RepartiCassa(Db.DBParams)
            Dim ID = Rep.GetTabacchiItemID()
            Assert.Equal(ID, Rep.GetTabacchiItemID())
            Dim Item = Rep.GetItem(ID)
            Assert.Equal(("", "Tabacchi", True), (Item.Codice, Item.Descrizione, Item.IsTabacchi))
            Assert.Equal(RepartiCassa.CheckItemResult.CodiceObbligatorio, Rep.CheckItem(Item))
            Item.Codice = "20"
            Rep.UpdItem(Item)
            Item.ID = -1
            Assert.Equal(RepartiCassa.CheckItemResult.CodiceNonUnivoco, Rep.CheckItem(Item))
        End Using
    End Sub

    ''' <summary>
    ''' Calling the create form twice must give one ID and leave a single RS1 row.
    ''' </summary>
    <Fact>
    Public Sub RepartiStatSede_MakeItemFindsTheRowItMade()
        Using Rep As New RepartiStatSede(Db.DBParams)
            Dim ID = Rep.GetItemID(3, "RS1", True)
            Assert.Equal(ID, Rep.GetItemID(3, "RS1", True))
            Assert.Equal(1, Rep.ItemList(Nothing, "Codice = 'RS1'").Rows.Count)
            Dim Item = Rep.GetItem(ID)
            Assert.Equal("Reparto RS1", Item.Descrizione)
            Item.Descrizione = "Sede"
            Rep.UpdItem(Item)
            Item.ID = -1
            Assert.Equal(RepartiStatSede.CheckItemResult.CodiceNonUnivoco, Rep.CheckItem(Item))
            Rep.DelItem(Rep.GetItem(ID))
            Assert.Equal(-1, Rep.GetItemID(3, "RS1"))
        End Using
    End Sub

    ''' <summary>
    ''' Codes are unique per store: PV1 in store 1 is not found in store 2, and the same code under
    ''' store 2 passes CheckItem. A new row leaves IDRepStatSede at -1 and is described as "Reparto
    ''' " plus the code; GetItemID here returns a Long.
    ''' </summary>
    <Fact>
    Public Sub RepartiStatPV_MaintainPerStore()
        Using Rep As New RepartiStatPV(Db.DBParams)
            Dim ID = Rep.GetItemID(1, "PV1", True)
            Assert.Equal(-1L, Rep.GetItemID(2, "PV1"))
            Dim Item = Rep.GetItem(ID)
            Assert.Equal((1, -1, "Reparto PV1"), (Item.IDPV, Item.IDRepStatSede, Item.Descrizione))
            Item.IDRepStatSede = 8
            Rep.UpdItem(Item)
            Assert.Equal(8, Rep.GetItem(ID).IDRepStatSede)
            Item.ID = -1
            Assert.Equal(RepartiStatPV.CheckItemResult.CodiceNonUnivoco, Rep.CheckItem(Item))
            Item.IDPV = 2
            Assert.Equal(RepartiStatPV.CheckItemResult.OK, Rep.CheckItem(Item))
            Rep.DelItem(Rep.GetItem(ID))
            Assert.Equal(0, Rep.ItemList(Nothing, "Codice = 'PV1'").Rows.Count)
        End Using
    End Sub

    ''' <summary>
    ''' Numero is a Byte: 255, its largest value, can be created and found again, and GetItemCode
    ''' returns the number as text. A default item fails on the number first; number 3 then clashes
    ''' with the saved counter, and number 4 leaves only the blank description.
    ''' </summary>
    <Fact>
    Public Sub BanchiBilancia_Maintain_NumberRules()
        Using Banchi As New BanchiBilancia(Db.DBParams)
            Dim ID = Banchi.GetItemID(3, True)
            Dim Item = Banchi.GetItem(ID)
            Assert.Equal((CByte(3), "Banco 3"), (Item.Numero, Item.Descrizione))
            Item.PrefissoEANSingleTicket = "21"
            Banchi.UpdItem(Item)
            Assert.Equal("21", Banchi.GetItem(ID).PrefissoEANSingleTicket)
            Assert.Equal(1, Banchi.ItemList(Nothing, "Numero = 3").Rows.Count)
            Assert.Equal("3", Banchi.GetItemCode(ID))
            Assert.Equal(Banchi.GetItemID(255, True), Banchi.GetItemID(255))

            Dim Other As New BanchiBilancia.BancoBilancia
            Other.SetDefault()
            Assert.Equal(BanchiBilancia.CheckItemResult.NumeroObbligatorio, Banchi.CheckItem(Other))
            Other.Numero = 3
            Assert.Equal(BanchiBilancia.CheckItemResult.NumeroNonUnivoco, Banchi.CheckItem(Other))
            Other.Numero = 4
            Assert.Equal(BanchiBilancia.CheckItemResult.DescrizioneObbligatoria, Banchi.CheckItem(Other))
            Banchi.DelItem(Item)
            Assert.Equal(-1, Banchi.GetItemID(3))
        End Using
    End Sub

    ''' <summary>
    ''' The code is inserted with blanks around it, and GetItemCode returns it trimmed. ItemList
    ''' keys its table on the single IDCircuitoCashless column, and Count takes the same kind of
    ''' filter as ItemList.
    ''' </summary>
    <Fact>
    Public Sub CircuitiCashless_ListCountAndCode()
        Db.Run("INSERT INTO CircuitoCashless (Codice, Descrizione) VALUES (' BAN ', 'Bancomat')")
        Using Circuiti As New CircuitiCashless(Db.DBParams)
            Dim Table = Circuiti.ItemList(Nothing, "Descrizione = 'Bancomat'")
            Dim ID = CInt(Table.Rows(0)("IDCircuitoCashless"))
            Assert.Same(Table.Columns("IDCircuitoCashless"), Table.PrimaryKey.Single())
            Assert.Equal(1, Circuiti.Count("Descrizione = 'Bancomat'"))
            Assert.Equal("BAN", Circuiti.GetItemCode(ID))
        End Using
    End Sub
End Class
