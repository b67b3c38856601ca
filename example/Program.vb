' Adds two categories through ZenraVia and lists them.
' Usage: dotnet run --project example -- [server, default 127.0.0.1,14330]
Module Program
    Sub Main(Args As String())
        Dim Server = If(Args.Length > 0, Args(0), "127.0.0.1,14330")
        Using Categories As New ZenraVia.Categorie(New MSSqlServer.DBParameters(Server, "ZenraVia", "sa", "sa"))
            For Each Code In {"FRU", "VER"}
                Dim Item As New ZenraVia.Categorie.Categoria
                Item.SetDefault()
                Item.Codice = Code
                Item.Descrizione = If(Code = "FRU", "Frutta", "Verdura")
                ' Items for which CheckItem returns anything other than OK are skipped without a
                ' message, so only checked items reach AddItem.
                If Categories.CheckItem(Item) = ZenraVia.Categorie.CheckItemResult.OK Then Categories.AddItem(Item)
            Next
            For Each Row As DataRow In Categories.ItemList(Nothing, Nothing, "Codice").Rows
                ' Columns are read by name, so the returned table must contain IDCategoria, Codice
                ' and Descrizione.
                Console.WriteLine("{0} {1} {2}", Row("IDCategoria"), Row("Codice"), Row("Descrizione"))
            Next
        End Using
    End Sub
End Module
