Imports S = SytaVan.Tests.SalvaDocumentoTests

''' <summary>
''' These tests run alone, after the others: saves in parallel transactions deadlock on the stand-in's gap locks
''' (a numbering row not there yet, tabnuma), which SQL Server's read-committed updates do not take.
''' </summary>
<CollectionDefinition("Produzione", DisableParallelization:=True)>
Public Class ProduzioneCollezione
End Class

''' <summary>Production documents (T with its U), sizes, project progress, production lookups.</summary>
<Collection("Produzione")>
Public Class ProduzioneTests

    ''' <summary>
    ''' A production load T number 1, invoiced, of product ART (2 on warehouse 1) unloading 4 of C1 (type U), with its
    ''' work-centre row and serials of types T, U and B.
    ''' </summary>
    Private Shared Function Carico(ByVal d As String) As DataSet
        ' The test starts from type T number 1 and adds invoice references to the header. When
        ' TESTA lacks a column, it is created with the value's own type: String, Integer or Date.
        Dim ds As DataSet = S.Documento(d, "T", 1)
        For Each oCol() As Object In {New Object() {"et_alffat", "F"}, New Object() {"et_annfat", 2026}, New Object() {"et_datfat", Date.Today}, _
                                      New Object() {"et_tiporkfat", "A"}, New Object() {"et_numfat", 9}}
            If Not ds.Tables("TESTA").Columns.Contains(CStr(oCol(0))) Then ds.Tables("TESTA").Columns.Add(CStr(oCol(0)), oCol(1).GetType)
            ds.Tables("TESTA").Rows(0)(CStr(oCol(0))) = oCol(1)
        Next
        S.Linea(ds, 1, 1, S.Causale(d, 1), 2D, Ordine("H", 1))
        S.Riga(ds, "CORPOIMP", Chiave("ec_", d, "U", 1).Concat({"ec_riga", 1, "ec_codart", "C1", "ec_magaz", 1, "ec_causale", S.Causale(d, -1), _
               "ec_quant", 4D, "ec_ricimp", "S"}).Concat(Ordine("Y", 2)).ToArray)
        S.Riga(ds, "LAVCENT", Chiave("lce_", d, "T", 1).Concat({"lce_riga", 1, "lce_rigaa", 1, "lce_qtaes", 2D, "xx_codlavo", ""}).ToArray)
        For Each strTipo As String In {"T", "U", "B"}
            S.Riga(ds, "MOVMATR", Chiave("mma_", d, strTipo, 1).Concat({"mma_riga", 1, "mma_rigaa", 1, "mma_matric", "SN-" & strTipo}).ToArray)
        Next
        Return ds
    End Function

    <Fact>
    Public Sub CaricoDiProduzioneScriveLoScaricoULavorazioniEMatricoleERiapre()
        Dim d As String = NuovaDitta()
        Dim strError As String = ""
        Dim ds As DataSet = Carico(d)
        ' "N" saves a new document, and the error text becomes the assertion message.
        Assert.True(Salva(ds, "N", strError), strError)

        ' The unload has the load's number, not its invoice.
        Assert.Equal({"T|1|9|0", "U|1|0|1"}, Tab(d, "tm_tipork, tm_numdoc, tm_numfat, tm_datfat IS NULL", "testmag"))
        ' Both the load and the unload also get a testmagc row.
        Assert.Equal({"T", "U"}, Tab(d, "tm_tipork", "testmagc"))
        ' The two causali give km_carscar +1 for the load and -1 for the unload.
        Assert.Equal({"T|ART|1", "U|C1|-1"}, Tab(d, "km_tipork, km_codart, km_carscar", "keymag"))
        ' With no stock beforehand, ART goes to 2 and C1 to -4.
        Assert.Equal({"ART|2.000000", "C1|-4.000000"}, Tab(d, "ap_codart, ap_esist", "artpro"))
        Assert.Equal({"SN-T", "SN-U"}, Tab(d, "mma_matric", "movmatr"))
        ' Both numberings now give 2 as the next number.
        Assert.Equal({2, 2}, {"T", "U"}.Select(Function(t) NuovaClasse().LegNuma(d, t, " ", 2026, False, Nothing)))

        ' The screen changes the unloaded quantity and saves again.
        ds.Tables("CORPOIMP").Rows(0)!ec_quant = 3D
        ' "U" saves again. C1 ends at -3, so the earlier -4 is taken back before 3 is unloaded;
        ' otherwise it would be -7.
        Assert.True(Salva(ds, "U", strError), strError)
        Assert.Equal({"T|2.000000", "U|3.000000"}, Tab(d, "mm_tipork, mm_quant", "movmag"))
        Assert.Equal({"ART|2.000000", "C1|-3.000000"}, Tab(d, "ap_codart, ap_esist", "artpro"))

        Dim dsA As DataSet = Nothing
        ' On reopening, the U lines come back in MOVMAGIMP, together with the work-centre and
        ' serial rows.
        Assert.True(NuovaClasse().ApriDocumento(d, False, "T", 2026, " ", 1, dsA, False, False))
        Assert.Equal("C1", CStr(dsA.Tables("MOVMAGIMP").Rows(0)!mm_codart))
        Assert.Equal(2D, CDec(dsA.Tables("LAVCENT").Rows(0)!lce_qtaes))
        Assert.Equal({"SN-T", "SN-U"}, dsA.Tables("MOVMATR").Rows.Cast(Of DataRow).Select(Function(r) CStr(r!mma_matric)))
    End Sub

    <Fact>
    Public Sub CaricoDiProduzioneCancellatoRiportaGiacenzeOrdiniERigheU()
        Dim d As String = NuovaDitta()
        Dim strError As String = ""
        ' C1 holds 10 before the load.
        Inserisci("artpro", "codditt", d, "ap_codart", "C1", "ap_magaz", 1, "ap_fase", 0, "ap_esist", 10)
        For Each oOrd() As Object In {New Object() {"H", 1, 5}, New Object() {"Y", 2, 4}}
            Inserisci("movord", "codditt", d, "mo_tipork", oOrd(0), "mo_anno", 2026, "mo_numord", 3, "mo_riga", oOrd(1), _
                      "mo_quant", oOrd(2), "mo_quaeva", 1, "mo_flevas", "C")
        Next
        Dim ds As DataSet = Carico(d)
        Assert.True(Salva(ds, "N", strError), strError)
        ' H gets 1 + 2 = 3 and keeps flag C. Y gets 1 + 4 = 5, which is past its 4, and takes flag
        ' S.
        Assert.Equal({"H|3.000000|C", "Y|5.000000|S"}, Tab(d, "mo_tipork, mo_quaeva, mo_flevas", "movord"))

        ' "D" deletes the document. C1 is back at 10 and ART at 0, which the filter hides.
        Assert.True(Salva(ds, "D", strError), strError)
        Assert.Equal({"C1|10.000000"}, Tab(d, "ap_codart, ap_esist", "artpro", " AND ap_esist <> 0"))
        ' Both orders return to 1 evaded and flag C.
        Assert.Equal({"H|1.000000|C", "Y|1.000000|C"}, Tab(d, "mo_tipork, mo_quaeva, mo_flevas", "movord"))
        Assert.All({"testmag", "testmagc", "movmag", "keymag", "movmatr", "lavcent"}, Sub(t) Assert.Equal(0, S.Conta(d, t)))
        ' With document 1 gone, numbering T gives 1 again.
        Assert.Equal(1, NuovaClasse().LegNuma(d, "T", " ", 2026, False, Nothing))
    End Sub

    ''' <summary>The sizes of a line (CORPOTC or CORPOIMPTC): its key and the size columns given in pairs.</summary>
    Private Shared Sub Taglie(ByVal ds As DataSet, ByVal strTab As String, ByVal strTipo As String, ByVal ParamArray oTaglie() As Object)
        Dim dtrT As DataRow = ds.Tables("TESTA").Rows(0)
        S.Riga(ds, strTab, Chiave("ec_", CStr(dtrT!codditt), strTipo, CInt(dtrT!et_numdoc)).Concat({"ec_riga", 1}).Concat(oTaglie).ToArray)
    End Sub

    ''' <summary>
    ''' These are the article, the warehouse and the first three size stocks of lotcprotc.
    ''' </summary>
    Private Const strTaglie As String = "apt_codart, apt_magaz, apt_esist01, apt_esist02, apt_esist03"

    <Fact>
    Public Sub TaglieDiCaricoEScaricoMuovonoIProgressiviPerTaglia()
        Dim d As String = NuovaDitta()
        Dim strError As String = ""
        Dim ds As DataSet = Carico(d)
        ' The T line's 2 is split 1 and 1 over sizes 01 and 02.
        Taglie(ds, "CORPOTC", "T", "ec_quant01", 1D, "ec_quant02", 1D)
        ' All 4 of the U line go on size 03.
        Taglie(ds, "CORPOIMPTC", "U", "ec_quant03", 4D)
        Assert.True(Salva(ds, "N", strError, bModTCO:=True), strError)

        Assert.Equal({"T|1.000000|1.000000|0.000000", "U|0.000000|0.000000|4.000000"}, _
                     Tab(d, "mm_tipork, mm_quant01, mm_quant02, mm_quant03", "movmagtc"))
        ' Stock moves size by size: ART +1 on 01 and 02, C1 -4 on 03.
        Assert.Equal({"ART|1|1.000000|1.000000|0.000000", "C1|1|0.000000|0.000000|-4.000000"}, Tab(d, strTaglie, "lotcprotc"))

        ' Deleting removes the movmagtc rows, while the lotcprotc rows stay with 0.
        Assert.True(Salva(ds, "D", strError, bModTCO:=True), strError)
        Assert.Equal(0, S.Conta(d, "movmagtc"))
        Assert.Equal({"ART|1|0.000000|0.000000|0.000000", "C1|1|0.000000|0.000000|0.000000"}, Tab(d, strTaglie, "lotcprotc"))
    End Sub

    <Fact>
    Public Sub UnaRigaATaglieEvadeLaSuaTagliaDellOrdine()
        Dim d As String = NuovaDitta()
        Dim strError As String = ""
        Inserisci("movord", "codditt", d, "mo_tipork", "O", "mo_anno", 2026, "mo_numord", 3, "mo_riga", 1, "mo_quant", 5, "mo_flevas", "C")
        Inserisci("movordtc", "codditt", d, "mo_tipork", "O", "mo_anno", 2026, "mo_numord", 3, "mo_riga", 1, "mo_quant02", 5, "mo_quaeva02", 1)
        Inserisci("lotcprotc", "codditt", d, "apt_codart", "ART", "apt_magaz", 1, "apt_esist02", 7)
        Dim ds As DataSet = S.Documento(d, "B", 1)
        ' The transfer's second causale loads the sizes on warehouse 5.
        S.Linea(ds, 1, 1, S.Causale(d, -1), 3D, Ordine("O", 1).Concat({"ec_magaz2", 5, "ec_causale2", S.Causale(d, 1)}).ToArray)
        ' 3 goes on size 02, and ec_qtadis02 evades 3 of the order.
        Taglie(ds, "CORPOTC", "B", "ec_quant02", 3D, "ec_qtadis02", 3D)
        Assert.True(Salva(ds, "N", strError, bModTCO:=True), strError)

        ' 1 + 3 = 4 is now evaded on size 02.
        Assert.Equal({"4.000000"}, Tab(d, "mo_quaeva02", "movordtc"))
        ' Warehouse 1 has 7 - 3 = 4 left, and warehouse 5 gets the 3.
        Assert.Equal({"ART|1|0.000000|4.000000|0.000000", "ART|5|0.000000|3.000000|0.000000"}, Tab(d, strTaglie, "lotcprotc"))
        ' The array has 25 slots, size indexes 0 to 24, so dQuaEvasa(2) is size 02.
        Dim dQuaEvasa(24) As Decimal, dtt As DataTable = Nothing
        Assert.True(NuovaClasse().GetQuaevaORDtc(d, "B", 2026, " ", 1, "O", 2026, " ", 3, 1, dQuaEvasa, dtt))
        Assert.Equal("C", CStr(dtt.Rows(0)!Flevas))
        ' QuaDiff02 is what remains, 5 - 4 = 1. dQuaEvasa(2) is the 3 this document evades.
        Assert.Equal({1D, 3D}, {CDec(dtt.Rows(0)!QuaDiff02), dQuaEvasa(2)})

        ' Reversing the document puts the order back to 1 evaded and the stock back to 7 and 0.
        Assert.True(NuovaClasse().DocStornaImportExport(d, True, New Date(2026, 1, 1).ToShortDateString, "B", 2026, " ", 1, strError), strError)
        Assert.Equal({"1.000000"}, Tab(d, "mo_quaeva02", "movordtc"))
        Assert.Equal({"ART|1|0.000000|7.000000|0.000000", "ART|5|0.000000|0.000000|0.000000"}, Tab(d, strTaglie, "lotcprotc"))

        ' A picking note picks the size and moves no stock.
        ds = S.Documento(d, "W", 1)
        S.Linea(ds, 1, 1, S.Causale(d, -1), 2D, Ordine("O", 1))
        Taglie(ds, "CORPOTC", "W", "ec_quant02", 2D)
        Assert.True(Salva(ds, "N", strError, bModTCO:=True), strError)
        ' The 2 picked go into mo_quapre02, and evaded stays at 1.
        Assert.Equal({"1.000000|2.000000"}, Tab(d, "mo_quaeva02, mo_quapre02", "movordtc"))
        Assert.Equal({"1|7.000000", "5|0.000000"}, Tab(d, "apt_magaz, apt_esist02", "lotcprotc"))
    End Sub

    <Fact>
    Public Sub TaglieDegliOrdiniEDelleNoteLetteConLaLoroEtichetta()
        Dim d As String = NuovaDitta()
        Inserisci("artico", "codditt", d, "ar_codart", "ART", "ar_codtagl", 5)
        ' Size table 5 labels size 02 " m " and size 04 "xl".
        Inserisci("tabtagl", "codditt", d, "tb_codtagl", 5, "tb_dest02", " m ", "tb_dest04", "xl")
        ' The order line carries its own size index, 4, in mo_tcindtagl.
        Inserisci("movord", "codditt", d, "mo_tipork", "Y", "mo_anno", 2026, "mo_numord", 3, "mo_riga", 2, "mo_codart", "ART", "mo_rigaor", 1, "mo_tcindtagl", 4)
        Inserisci("movordtc", "codditt", d, "mo_tipork", "Y", "mo_anno", 2026, "mo_numord", 3, "mo_riga", 2, "mo_quant02", 6, "mo_quaeva02", 1)
        Dim dtrRiga As DataRow = S.Riga(New DataSet, "CORPO", "codditt", d, "ec_ortipo", "Y", "ec_oranno", 2026, "ec_orserie", " ", "ec_ornum", 3, "ec_orriga", 2)
        Dim dtt As DataTable = Nothing, dttLav As DataTable = Nothing

        Assert.True(NuovaClasse().TCOOrdiniCollegati(dtrRiga, dtt))
        ' The linked order line's size row shows 6 ordered and 1 evaded on 02.
        Assert.Equal({6D, 1D}, {CDec(dtt.Rows(0)!mo_quant02), CDec(dtt.Rows(0)!mo_quaeva02)})
        ' The label is the first size with a quantity; without sizes the line keeps its own index.
        Assert.True(NuovaClasse().GetMovordY(d, "Y", 2026, " ", 3, 1, dtt, dttLav))
        Assert.True(NuovaClasse().GetMovordY_TC(dtt))
        ' Size 02 has a quantity, so the index is 2 and the label is " m " trimmed and uppercased.
        Assert.Equal({"2", "M"}, {dtt.Rows(0)!xxo_tcindtaglf.ToString, CStr(dtt.Rows(0)!xxo_tctagliaf)})
        NuovaClasse().Execute("UPDATE movordtc SET mo_quant02 = 0 WHERE codditt = '" & d & "'")
        ' And evaluates both calls. With no size quantities left, index 4 gives XL.
        Assert.True(NuovaClasse().GetMovordY(d, "Y", 2026, " ", 3, 1, dtt, dttLav) And NuovaClasse().GetMovordY_TC(dtt))
        Assert.Equal("XL", CStr(dtt.Rows(0)!xxo_tctagliaf))

        ' A picking note's line: 6 of size 02, 2 already taken, 3 by document B 1.
        Inserisci("movprb", Chiave("mm_", d, "W", 5).Concat({"mm_riga", 1, "mm_nprflevas", "C"}).ToArray)
        ' The note line holds 6 on size 02, of which 2 are already taken.
        Inserisci("movmagtc", Chiave("mm_", d, "W", 5).Concat({"mm_riga", 1, "mm_quant02", 6, "mm_nprquae02", 2}).ToArray)
        Inserisci("movmag", Chiave("mm_", d, "B", 1).Concat({"mm_riga", 1, "mm_nptipo", "W", "mm_npanno", 2026, "mm_npnum", 5, "mm_npriga", 1}).ToArray)
        Inserisci("movmagtc", Chiave("mm_", d, "B", 1).Concat({"mm_riga", 1, "mm_qtadis02", 3}).ToArray)
        Dim dQuaEvasa(24) As Decimal
        Assert.True(NuovaClasse().GetQuaevaNOTAtc(d, "B", 2026, " ", 1, "W", 2026, " ", 5, 1, dQuaEvasa, dtt))
        ' QuaDiff02 is 6 - 2 = 4, and dQuaEvasa(2) is B 1's 3.
        Assert.Equal({4D, 3D}, {CDec(dtt.Rows(0)!QuaDiff02), dQuaEvasa(2)})
    End Sub

    <Fact>
    Public Sub RigheDiNotaEComponentiConLeLoroTaglie()
        Dim d As String = NuovaDitta()
        Inserisci("tabmaga", "codditt", d, "tb_codmaga", 1)
        Inserisci("tabtagl", "codditt", d, "tb_codtagl", 5, "tb_dest03", "l")
        ' Each entry is the article, its bill of materials and its stock: ART has no bill (-1), C1
        ' has DB (-2) and C2 has DB (4).
        For Each oArt() As Object In {New Object() {"ART", "", -1}, New Object() {"C1", "DB", -2}, New Object() {"C2", "DB", 4}}
            Inserisci("artico", "codditt", d, "ar_codart", oArt(0), "ar_codtagl", 5, "ar_coddb", oArt(1), "ar_makebuy", "M")
            Inserisci("artpro", "codditt", d, "ap_codart", oArt(0), "ap_magaz", 1, "ap_esist", oArt(2))
        Next
        Inserisci("movprb", Chiave("mm_", d, "W", 5).Concat({"mm_riga", 1, "mm_codart", "ART", "mm_magaz", 1, "mm_ortipo", "O", "mm_oranno", 2026, "mm_ornum", 3, "mm_orriga", 1}).ToArray)
        Inserisci("movmagtc", Chiave("mm_", d, "W", 5).Concat({"mm_riga", 1, "mm_quant03", 2}).ToArray)
        Dim dtt As DataTable = Nothing, dttTc As DataTable = Nothing, dttMatr As DataTable = Nothing

        Assert.True(NuovaClasse().GetMovprb(d, False, "W", 2026, " ", 5, 0, dtt, dttTc))
        ' Read by note number, ART's size 03 gives index 3, label L and the 2 in the size table.
        Assert.Equal({"ART", "3", "L", "2.000000"}, {CStr(dtt.Rows(0)!mm_codart), dtt.Rows(0)!xxo_tcindtaglf.ToString, _
                     CStr(dtt.Rows(0)!xxo_tctagliaf), CDec(dttTc.Rows(0)!mm_quant03).ToString(Globalization.CultureInfo.InvariantCulture)})
        dttTc = Nothing
        Assert.True(NuovaClasse().GetMovprb(d, True, "O", 2026, " ", 3, 1, dtt, dttTc, False))
        Assert.Equal({"ART", " "}, {CStr(dtt.Rows(0)!mm_codart), CStr(dtt.Rows(0)!xxo_tctagliaf)})
        Assert.Null(dttTc)

        ' Components of a production unload: only those with a bill of materials, with stock below zero.
        For n As Integer = 1 To 3
            Inserisci("movmag", Chiave("mm_", d, "U", 1).Concat({"mm_riga", n, "mm_codart", {"ART", "C1", "C2"}(n - 1), "mm_magaz", 1}).ToArray)
            Inserisci("movmatr", Chiave("mma_", d, "U", 1).Concat({"mma_riga", n, "mma_matric", "SN" & n}).ToArray)
            Inserisci("movmagtc", Chiave("mm_", d, "U", 1).Concat({"mm_riga", n, "mm_quant03", n}).ToArray)
        Next
        Assert.True(NuovaClasse().GetMovmagPerAutoCarprod(d, "U", 2026, " ", 1, True, dtt, dttMatr))
        Assert.Equal({"C1", "SN2"}, {CStr(dtt.Rows(0)!mm_codart), CStr(dttMatr.Rows(0)!mma_matric)})
        Assert.True(NuovaClasse().GetMovmagPerAutoCarprod(d, "U", 2026, " ", 1, False, dtt, dttMatr, dttTc))
        Assert.Equal({"2", "3"}, dttTc.Rows.Cast(Of DataRow).Select(Function(r) r!mm_riga.ToString))
    End Sub

    <Fact>
    Public Sub LavorazioniAttivitaEMagazzinoDelTerzista()
        Dim d As String = NuovaDitta()
        Dim oOrd() As Object = {"lce_ortipo", "O", "lce_oranno", 2026, "lce_ornum", 3, "lce_orriga", 1, "lce_orfase", 2}
        Inserisci("lavcent", Chiave("lce_", d, "G", 8).Concat({"lce_riga", 1, "lce_rigaa", 1, "lce_qtaes", 10, "lce_qtascart", 2, _
                  "lce_tempatte", 1, "lce_tempese", 5, "lce_grqtaeva", 4, "lce_grflevas", "C"}).Concat(oOrd).ToArray)
        Inserisci("lavcent", Chiave("lce_", d, "G", 8).Concat({"lce_riga", 2, "lce_grflevas", "S"}).Concat(oOrd).ToArray)
        Inserisci("lavcent", Chiave("lce_", d, "T", 1).Concat({"lce_riga", 1, "lce_qtaes", 3, "lce_qtascart", 1, "lce_qtadisimp", 2, "lce_tempese", 2, _
                  "lce_gtipork", "G", "lce_ganno", 2026, "lce_gserie", " ", "lce_gnumdoc", 8, "lce_griga", 1, "lce_grigaa", 1}).Concat(oOrd).ToArray)
        Inserisci("attivit", "codditt", d, "at_tipork", "O", "at_anno", 2026, "at_numord", 3, "at_riga", 1, "at_fase", 2, "at_qtapr", 10, "at_qtaes", 4)
        Dim dtt As DataTable = Nothing
        Dim dQ(3) As Decimal

        Assert.True(NuovaClasse().GetLavcentFromOrd(d, "O", 2026, " ", 3, 1, 2, dtt))
        Assert.Equal({"G|8|1"}, Testo(dtt.DefaultView.ToTable(False, "lce_tipork", "lce_numdoc", "lce_riga")))
        Assert.True(NuovaClasse().GetQuaevaAttivit(d, "T", 2026, " ", 1, "O", 2026, " ", 3, 1, 2, dQ(0), dQ(1), dtt))
        ' QuantDiff is the activity's 10 planned minus 4 done, which is 6.
        Assert.Equal({6D, 4D, 2D}, {CDec(dtt.Rows(0)!QuantDiff), dQ(0), dQ(1)})
        Assert.True(NuovaClasse().GetQuaevaLavcentG(d, "T", 2026, " ", 1, "G", 2026, " ", 8, 1, 1, dtt, dQ(0), dQ(1), dQ(2), dQ(3)))
        ' QuaDiff is 10 - 4 = 6. The four outputs 3, 1, 0 and 2 match T 1's qtaes, qtascart, unset
        ' tempatte and tempese.
        Assert.Equal({6D, 5D, 3D, 1D, 0D, 2D}, {CDec(dtt.Rows(0)!QuaDiff), CDec(dtt.Rows(0)!TeseDiff), dQ(0), dQ(1), dQ(2), dQ(3)})

        Inserisci("avlavp", Chiave("lce_", d, "T", 1).Concat({"lce_riga", 1, "lce_rigaa", 2}).ToArray)
        Assert.Equal({True, False, True}, {NuovaClasse().CheckInAvlavp(d, "T", 2026, " ", 1, 1, 2), _
                     NuovaClasse().CheckInAvlavp(d, "T", 2026, " ", 1, 1, 1), NuovaClasse().CheckInAvlavp(d, "T", 2026, " ", 1, 0, 0)})

        Inserisci("tabcent", "codditt", d, "tb_codcent", 4, "tb_magterz", 9)
        Inserisci("tabmaga", "codditt", d, "tb_codmaga", 9, "tb_desmaga", "Terzista")
        Assert.True(NuovaClasse().GetTebmagaTerzFormTabcent(d, 4, dtt))
        Assert.Equal("Terzista", CStr(dtt.Rows(0)!tb_desmaga))
        ' Centre 5 does not exist, yet the result is True with an empty table.
        Assert.True(NuovaClasse().GetTebmagaTerzFormTabcent(d, 5, dtt))
        Assert.Equal(0, dtt.Rows.Count)
    End Sub

    ''' <summary>A line's project fields: job, task, quantity, value.</summary>
    Private Shared Function Progetto(ByVal nTask As Integer, ByVal dQuant As Decimal) As Object()
        Return {"ec_commeca", 7, "ec_pmtaskid", nTask, "ec_valore", dQuant * 10, "ec_pmqtadis", 0D, "ec_pmvaldis", 0D, "ec_pmsalcon", "N"}
    End Function

    <Fact>
    Public Sub RigheSuUnTaskScrivonoLAvanzamentoDelProgetto()
        Dim d As String = NuovaDitta()
        Dim strError As String = ""
        Inserisci("proesec", "codditt", d, "pes_commeca", 7)
        Dim ds As DataSet = S.Documento(d, "B", 1)
        S.Linea(ds, 1, 1, S.Causale(d, -1), 2D, Progetto(10, 2D))
        S.Linea(ds, 2, 1, S.Causale(d, -1), 1D, Progetto(0, 1D))
        Assert.True(Salva(ds, "N", strError, bModPM:=True), strError)

        Assert.Equal({"1|10|7|2026-03-10 00:00:00|2.000000|20.000000|N"}, _
                     Tab(d, "peb_riga, peb_taskid, peb_commeca, DATE_FORMAT(peb_data, '%Y-%m-%d %T'), peb_quant, peb_valore, peb_salcon", "proeseb"))
        Dim dtt As DataTable = Nothing
        Assert.True(NuovaClasse().CheckPM(d, "B", 2026, " ", 1, dtt))
        Assert.Equal(1, CInt(dtt.Rows(0)!Records))
        Dim dsA As DataSet = Nothing
        ' With the last argument True, PROESEC comes back empty but with its columns.
        Assert.True(NuovaClasse().ApriDocumento(d, False, "B", 2026, " ", 1, dsA, False, True))
        Assert.Equal(0, dsA.Tables("PROESEC").Rows.Count)
        Assert.True(dsA.Tables("PROESEC").Columns.Contains("pes_commeca"))
    End Sub

    <Fact>
    Public Sub UnaRigaCheCambiaTaskSpostaLAvanzamento()
        Dim d As String = NuovaDitta()
        Dim strError As String = ""
        Dim nCau As Integer = S.Causale(d, -1)
        Dim ds As DataSet = S.Documento(d, "B", 1)
        S.Linea(ds, 1, 1, nCau, 2D, Progetto(10, 2D))
        S.Linea(ds, 2, 1, nCau, 1D, Progetto(20, 1D))
        S.Linea(ds, 3, 1, nCau, 5D, Progetto(20, 5D))
        Assert.True(Salva(ds, "N", strError, bModPM:=True), strError)

        ' Line 1 moves to task 30, line 2 leaves the document, line 3 stays as it was, line 4 is new.
        ds.Tables("CORPO").Rows(0)!ec_pmtaskid = 30
        ' RemoveAt takes the row out of the table without marking it deleted, yet the update still
        ' drops its progress row.
        ds.Tables("CORPO").Rows.RemoveAt(1)
        S.Linea(ds, 4, 1, nCau, 3D, Progetto(10, 3D))
        Assert.True(Salva(ds, "U", strError, bModPM:=True), strError)
        Assert.Equal({"1|30|2.000000", "3|20|5.000000", "4|10|3.000000"}, Tab(d, "peb_riga, peb_taskid, peb_quant", "proeseb"))

        ' Deleting the document removes all of its progress rows.
        Assert.True(Salva(ds, "D", strError, bModPM:=True), strError)
        Assert.Equal(0, S.Conta(d, "proeseb"))
    End Sub

End Class
