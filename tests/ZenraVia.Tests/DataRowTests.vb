''' <summary>Item2DataRow / DataRow2Item: the jobs that need no database.</summary>
Public Class DataRowTests

    ''' <summary>
    ''' Every column is typed Object, so the conversions are checked against a bare DataTable with
    ''' no database schema behind it.
    ''' </summary>
    Private Shared Function TableOf(ParamArray Columns As String()) As DataTable
        Dim Table As New DataTable
        For Each Name In Columns
            Table.Columns.Add(Name, GetType(Object))
        Next
        Return Table
    End Function

    ''' <summary>
    ''' Item2DataRow takes a lookup table of Codice and Descrizione pairs and fills
    ''' DescrTipoTrasmOrdine from it. The test expects "FTP", the row whose Codice is 2, for
    ''' TipoTrasmOrdine.FTP. DataRow2Item must then rebuild an item equal to the original.
    ''' </summary>
    <Fact>
    Public Sub FornitorePuntoVendita_RowRoundTrip_WithoutConnection()
        Dim Tipi = TableOf("Codice", "Descrizione")
        Tipi.Rows.Add(0, "Solo export")
        Tipi.Rows.Add(2, "FTP")
        Dim Table = TableOf(FornitorePuntiVendita.TableField_ID, FornitorePuntiVendita.TableField_IDFornitore, FornitorePuntiVendita.TableField_IDPV,
                            FornitorePuntiVendita.TableField_CodIDMercato, FornitorePuntiVendita.TableField_GiorniConsegna,
                            FornitorePuntiVendita.TableField_DocAcqCostoAggPerc, FornitorePuntiVendita.TableField_DocAcqCostoAggVal,
                            FornitorePuntiVendita.TableField_DocAcqScontoPerc, FornitorePuntiVendita.TableField_DocAcqScontoVal,
                            FornitorePuntiVendita.TableField_DocAcqSpeseTrasportoPerc, FornitorePuntiVendita.TableField_DocAcqSpeseTrasportoVal,
                            FornitorePuntiVendita.TableField_FLOrdinePezzi, FornitorePuntiVendita.TableField_CodTipoTrasmOrdine,
                            FornitorePuntiVendita.TableField_DescrTipoTrasmOrdine, FornitorePuntiVendita.TableField_Ordini_IndirizzoMail,
                            FornitorePuntiVendita.TableField_Ordini_FTPCheckUploadSize, FornitorePuntiVendita.TableField_Ordini_FTPNumRetry,
                            FornitorePuntiVendita.TableField_Ordini_FTPOverwrite, FornitorePuntiVendita.TableField_Ordini_FTPPassive,
                            FornitorePuntiVendita.TableField_Ordini_FTPServerAddress, FornitorePuntiVendita.TableField_Ordini_FTPServerRoot,
                            FornitorePuntiVendita.TableField_Ordini_FTPUserName, FornitorePuntiVendita.TableField_Ordini_FTPUserPwd,
                            FornitorePuntiVendita.TableField_Ordini_FTPTimeOut)
        Dim Item As New FornitorePuntiVendita.FornitorePuntoVendita
        Item.SetDefault()
        Item.ID = 7 : Item.IDFornitore = 3 : Item.IDPV = 4 : Item.CodIDMercato = "M1"
        ' Two GiorniConsegna flags are combined with Or, and the round trip must keep both bits.
        Item.GiorniConsegna = FornitorePuntiVendita.GiorniConsegna.Lunedi Or FornitorePuntiVendita.GiorniConsegna.Venerdi
        Item.DocAcqScontoPerc = 2.5D : Item.FLOrdinePezzi = True
        Item.CodTipoTrasmOrdine = FornitorePuntiVendita.TipoTrasmOrdine.FTP
        Item.Ordini_FTPUserName = "user" : Item.Ordini_FTPUserPwd = "secret" : Item.Ordini_FTPNumRetry = 5 : Item.Ordini_FTPTimeOut = 90

        ' The object is built without connection parameters, because neither conversion needs the
        ' database.
        Using Fornitori As New FornitorePuntiVendita()
            Dim Row = Table.NewRow()
            Fornitori.Item2DataRow(Item, Row, Tipi)
            Assert.Equal("FTP", CStr(Row(FornitorePuntiVendita.TableField_DescrTipoTrasmOrdine)))
            ' Assert.Equal compares the two items as values, so every field set above must come
            ' back, including the FTP settings.
            Assert.Equal(Item, Fornitori.DataRow2Item(Row))
        End Using
    End Sub

    ''' <summary>
    ''' Here the conversions are Shared. TimeStamp, a byte array, is compared on its own first and
    ''' then copied into Back, so the whole-item comparison does not depend on how the array field
    ''' itself is compared.
    ''' </summary>
    <Fact>
    Public Sub SchemaPagamentoClienteFattRata_RowRoundTrip_AndParentOverride()
        Dim Table = TableOf(SchemaPagamentoClienteFattRate.TableField_ID, SchemaPagamentoClienteFattRate.TableField_IDSchemaPagClienteFatt,
                            SchemaPagamentoClienteFattRate.TableField_Giorni, SchemaPagamentoClienteFattRate.TableField_Percentuale,
                            SchemaPagamentoClienteFattRate.TableField_FLFineMese, SchemaPagamentoClienteFattRate.TableField_CostoAggVal,
                            SchemaPagamentoClienteFattRate.TableField_CostoAggPerc, SchemaPagamentoClienteFattRate.TableField_TimeStampCol)
        Dim Item As New SchemaPagamentoClienteFattRate.SchemaPagamentoClienteFattRata With {
            .ID = 5, .IDSchemaPagClienteFatt = 2, .Giorni = 30, .Percentuale = 50.5D, .FineMese = True, .CostoAggVal = 1.25D, .CostoAggPerc = 0.5D,
            .TimeStamp = New Byte() {0, 0, 0, 0, 0, 0, 0, 9}}
        Dim Row = Table.NewRow()
        SchemaPagamentoClienteFattRate.Item2DataRow(Item, Row)

        Dim Back = SchemaPagamentoClienteFattRate.DataRow2Item(Row)
        Assert.Equal(Item.TimeStamp, Back.TimeStamp)
        Back.TimeStamp = Item.TimeStamp
        Assert.Equal(Item, Back)
        ' The optional second argument replaces the parent ID read from the row: 12 overrides the
        ' 2 stored in it.
        Assert.Equal(12, SchemaPagamentoClienteFattRate.DataRow2Item(Row, 12).IDSchemaPagClienteFatt)
    End Sub

    <Fact>
    Public Sub SchemaPagamentoFornitoreRata_RowRoundTrip_AndParentOverride()
        Dim Table = TableOf(SchemaPagamentoFornitoreRate.TableField_ID, SchemaPagamentoFornitoreRate.TableField_IDSchemaPagForn,
                            SchemaPagamentoFornitoreRate.TableField_Giorni, SchemaPagamentoFornitoreRate.TableField_Percentuale,
                            SchemaPagamentoFornitoreRate.TableField_FLFineMese, SchemaPagamentoFornitoreRate.TableField_CostoAggVal,
                            SchemaPagamentoFornitoreRate.TableField_CostoAggPerc, SchemaPagamentoFornitoreRate.TableField_TimeStampCol)
        ' TimeStamp here is DBNull.Value, as for a rate that was never saved, and it must survive
        ' the round trip unchanged.
        Dim Item As New SchemaPagamentoFornitoreRate.SchemaPagamentoFornitoreRata With {
            .ID = 6, .IDSchemaPagForn = 3, .Giorni = 60, .Percentuale = 100D, .FineMese = False, .CostoAggVal = 2D, .CostoAggPerc = 1.5D,
            .TimeStamp = DBNull.Value}
        Dim Row = Table.NewRow()
        SchemaPagamentoFornitoreRate.Item2DataRow(Item, Row)

        Assert.Equal(Item, SchemaPagamentoFornitoreRate.DataRow2Item(Row))
        Assert.Equal(12, SchemaPagamentoFornitoreRate.DataRow2Item(Row, 12).IDSchemaPagForn)
    End Sub

End Class
