Imports System.Data.SqlClient

''' <summary>
''' All classes in this collection share one DatabaseFixture and its database, so rows persist from
''' test to test; each test uses its own codes (CRUD, STALE, MK1 and so on) to avoid clashing with
''' rows that other tests leave behind.
''' </summary>
<Collection("Database")>
Public Class CategorieTests
    Private ReadOnly Db As DatabaseFixture

    Public Sub New(Db As DatabaseFixture)
        Me.Db = Db
    End Sub

    ''' <summary>
    ''' SetDefault runs first, so every field other than the code and the description keeps the
    ''' library's defaults.
    ''' </summary>
    Private Function NewItem(Codice As String, Descrizione As String) As Categorie.Categoria
        Dim Item As New Categorie.Categoria
        Item.SetDefault()
        Item.Codice = Codice
        Item.Descrizione = Descrizione
        Return Item
    End Function

    ''' <summary>
    ''' AddItem must write the new identity back into Item, so its ID is no longer -1. After
    ''' DelItem, GetItem returns an item whose ID is -1 rather than Nothing or an exception.
    ''' </summary>
    <Fact>
    Public Sub AddGetListUpdateDelete()
        Using Cat As New Categorie(Db.DBParams)
            Dim Item = NewItem("CRUD", "Crud")
            Item.Nota = "nota"
            Cat.AddItem(Item)
            Assert.NotEqual(-1, Item.ID)

            Dim Read = Cat.GetItem(Item.ID)
            Assert.Equal(("CRUD", "Crud", "nota"), (Read.Codice, Read.Descrizione, Read.Nota))
            Assert.Equal(Item.TimeStamp, Read.TimeStamp)
            Assert.NotNull(Cat.ItemList(Nothing, "Codice = 'CRUD'").Rows.Find(Item.ID))

            Read.Descrizione = "Crud 2"
            Cat.UpdItem(Read)
            ' UpdItem writes the row's new TimeStamp back into Read. That is why Read, not Item,
            ' is used for the delete below.
            Assert.NotEqual(Item.TimeStamp, Read.TimeStamp)
            Assert.Equal("Crud 2", Cat.GetItem(Item.ID).Descrizione)

            Cat.DelItem(Read)
            Assert.Equal(-1, Cat.GetItem(Item.ID).ID)
        End Using
    End Sub

    ''' <summary>
    ''' An update or a delete that carries an outdated TimeStamp must raise SqlException and leave
    ''' the row as the last successful update wrote it.
    ''' </summary>
    <Fact>
    Public Sub StaleTimeStamp_UpdateAndDeleteFail_AndChangeNothing()
        Using Cat As New Categorie(Db.DBParams)
            Dim Item = NewItem("STALE", "Prima")
            Cat.AddItem(Item)
            ' The test relies on Stale keeping the TimeStamp from AddItem while Item gets the
            ' newer one from UpdItem.
            Dim Stale = Item
            Item.Descrizione = "Seconda"
            Cat.UpdItem(Item)

            Stale.Descrizione = "Terza"
            Assert.Throws(Of SqlException)(Sub() Cat.UpdItem(Stale))
            Assert.Throws(Of SqlException)(Sub() Cat.DelItem(Stale))
            Assert.Equal("Seconda", Cat.GetItem(Item.ID).Descrizione)
        End Using
    End Sub

    ''' <summary>
    ''' With the second argument True, a missing code is created. Its description is "Categoria "
    ''' plus the code, unless a third argument supplies one. "mk1 " finding MK1 shows that case and
    ''' a trailing blank are ignored, and the two TRL calls yield one ID.
    ''' </summary>
    <Fact>
    Public Sub GetItemID_MissingCodeGivesMinusOne_MakeItemCreatesIt()
        Using Cat As New Categorie(Db.DBParams)
            Assert.Equal(-1, Cat.GetItemID("MK1"))
            Assert.Equal(-1, Cat.GetItemID(" "))
            Dim ID = Cat.GetItemID("MK1", True)
            Assert.NotEqual(-1, ID)
            Assert.Equal("Categoria MK1", Cat.GetItem(ID).Descrizione)
            Assert.Equal(ID, Cat.GetItemID("mk1 "))
            Assert.Equal(Cat.GetItemID("TRL ", True), Cat.GetItemID("TRL ", True))
            Assert.Equal("Data", Cat.GetItem(Cat.GetItemID("MK2", True, "Data")).Descrizione)
        End Using
    End Sub

    <Fact>
    Public Sub GetItemID_ByDescr_FindsOrCreates()
        Using Cat As New Categorie(Db.DBParams)
            Dim Item = NewItem("DESC1", "Per descrizione")
            Cat.AddItem(Item)
            Assert.Equal(Item.ID, Cat.GetItemID_ByDescr("Per descrizione"))
            Dim NewID = Cat.GetItemID_ByDescr("Nuova descrizione")
            Assert.NotEqual(-1, NewID)
            Assert.Equal(("", "Nuova descrizione"), (Cat.GetItem(NewID).Codice, Cat.GetItem(NewID).Descrizione))
        End Using
    End Sub

    ''' <summary>
    ''' A2 has CodStato 999 and A3 belongs to department 78, so only DEP1 qualifies for department
    ''' 77. Passing a store instead also requires stock there: store 5 holds 2.5 of A1 and gives one
    ''' row, while store 6 holds nothing and gives none.
    ''' </summary>
    <Fact>
    Public Sub ItemListByDepartmentID_OnlyActiveArticles_AndStockAtStore()
        Using Cat As New Categorie(Db.DBParams)
            Dim Used = NewItem("DEP1", "Usata"), Excluded = NewItem("DEP2", "Articoli esclusi"), Other = NewItem("DEP3", "Altro reparto")
            Cat.AddItem(Used) : Cat.AddItem(Excluded) : Cat.AddItem(Other)
            Dim Art = Db.Run(String.Format("INSERT INTO Articolo (Codice, IDCategoria, IDRepartoCassa, CodStato) VALUES ('A1', {0}, 77, 0); SELECT SCOPE_IDENTITY()", Used.ID))
            Db.Run(String.Format("INSERT INTO Articolo (Codice, IDCategoria, IDRepartoCassa, CodStato) VALUES ('A2', {0}, 77, 999)", Excluded.ID))
            Db.Run(String.Format("INSERT INTO Articolo (Codice, IDCategoria, IDRepartoCassa, CodStato) VALUES ('A3', {0}, 78, 0)", Other.ID))
            Db.Run(String.Format("INSERT INTO Articolo_PuntoVendita_Contatori (IDArt, IDPV, QtaGiacenza) VALUES ({0}, 5, 2.5)", Art))

            Dim List = Cat.ItemListByDepartmentID(77, {"IDCategoria", "Codice"}, "Codice")
            Assert.Equal({"DEP1"}, List.Rows.Cast(Of DataRow).Select(Function(R) R("Codice").ToString))
            Assert.Equal(1, Cat.ItemListByDepartmentID(77, 5).Rows.Count)
            Assert.Equal(0, Cat.ItemListByDepartmentID(77, 6).Rows.Count)
        End Using
    End Sub

    ''' <summary>
    ''' The rules fire in a fixed order: blank code (a single space counts as blank), then duplicate
    ''' code, then blank description. The saved item passes, because the uniqueness check does not
    ''' count the item's own row.
    ''' </summary>
    <Fact>
    Public Sub CheckItem_RulesInOrder()
        Using Cat As New Categorie(Db.DBParams)
            Dim Saved = NewItem("CHK", "Salvata")
            Cat.AddItem(Saved)
            Assert.Equal(Categorie.CheckItemResult.CodiceObbligatorio, Cat.CheckItem(NewItem(" ", "")))
            Assert.Equal(Categorie.CheckItemResult.CodiceNonUnivoco, Cat.CheckItem(NewItem("CHK", "")))
            Assert.Equal(Categorie.CheckItemResult.DescrizioneObbligatoria, Cat.CheckItem(NewItem("CHK2", " ")))
            Assert.Equal(Categorie.CheckItemResult.OK, Cat.CheckItem(Saved))
        End Using
    End Sub

    ''' <summary>
    ''' A code containing an apostrophe must pass CheckItem, be stored, be found again by GetItemID
    ''' and clash with a second item that has the same code.
    ''' </summary>
    <Fact>
    Public Sub CodeWithQuote_RoundTrips()
        Using Cat As New Categorie(Db.DBParams)
            Dim Item = NewItem("D'ORO", "Oro")
            Assert.Equal(Categorie.CheckItemResult.OK, Cat.CheckItem(Item))
            Cat.AddItem(Item)
            Assert.Equal(Item.ID, Cat.GetItemID("D'ORO"))
            Assert.Equal(Categorie.CheckItemResult.CodiceNonUnivoco, Cat.CheckItem(NewItem("D'ORO", "Altro")))
        End Using
    End Sub
End Class
