Imports System.Threading

''' <summary>Lookups and rules for document entry (discounts, payment bands, stock, master data).</summary>
Public Class LookupTests

    ''' <summary>
    ''' Counter behind NuovoCodice, shared by every test of the class and changed only through
    ''' Interlocked, so parallel tests each get their own value from it.
    ''' </summary>
    Private Shared nCodice As Integer

    ''' <summary>A code no other test uses, for the tables read without codditt (tabpaga, tabtcdc, tabcaum).</summary>
    Private Shared Function NuovoCodice() As Integer
        ' In Visual Basic * binds tighter than Mod, so the process id is taken Mod 20,000,000 and
        ' then the counter is added. In process 12345 the first call returns 12346 and the second
        ' 12347.
        Return Environment.ProcessId Mod 20000 * 1000 + Interlocked.Increment(nCodice)
    End Function

    ''' <summary>
    ''' The document date for the lookups is 10 March 2026, passed as text in the current culture's
    ''' short format. It equals the so_datscad of every Sconto row, so those rows are still in force
    ''' on it.
    ''' </summary>
    Private Shared ReadOnly strData As String = New Date(2026, 3, 10).ToShortDateString

    ''' <summary>
    ''' Writes one sconti row, either for customer lConto or, with lConto 0, for customer class
    ''' lClasse. so_scont2 is always 1. By default the article class is 999, the quantity range is 5
    ''' to 100 and the start month is January.
    ''' </summary>
    Private Shared Sub Sconto(ByVal strDitta As String, ByVal lConto As Integer, ByVal lClasse As Integer, ByVal dScont1 As Decimal, _
                              Optional ByVal nClscar As Integer = 999, Optional ByVal dAquant As Decimal = 100, Optional ByVal nMese As Integer = 1)
        ' Each row is valid from the first day of month nMese of 2026 to 10 March 2026. A row with
        ' nMese 2 therefore started later than one with the default 1.
        Inserisci("sconti", "codditt", strDitta, "so_conto", lConto, "so_clscan", lClasse, "so_clscar", nClscar, "so_scont1", dScont1, _
                  "so_scont2", 1, "so_datagg", New Date(2026, nMese, 1), "so_datscad", New Date(2026, 3, 10), "so_daquant", 5, "so_aquant", dAquant)
    End Sub

    <Fact>
    Public Sub ScontiDiTestataDelClienteOppureDellaClasse()
        Dim strDitta As String = NuovaDitta()
        ' Customer 100 gets 10 from January and 15 from February. Customer 200 gets one row of
        ' article class 5 and one with quantity range 5 to 50. Conto 0 with class 3 gives 7 to the
        ' whole customer class.
        Sconto(strDitta, 100, 0, 10)
        Sconto(strDitta, 100, 0, 15, nMese:=2)
        Sconto(strDitta, 200, 0, 11, 5)
        Sconto(strDitta, 200, 0, 12, 999, 50)
        Sconto(strDitta, 0, 3, 7)
        Dim oCl As CLDVEBOLL = NuovaClasse()
        Dim dScont1, dScont2 As Decimal
        Dim bTrovati As Boolean

        ' The quantity 60 lies inside the default 5 to 100 range but above 50, and 3 is the class
        ' of the class row. Both of customer 100's rows are in force, and 15, the February one, is
        ' taken.
        Assert.True(oCl.CalcolaScontiTestataTrovaSconti(strDitta, 100, strData, 60, dScont1, dScont2, 3, bTrovati))
        ' Of the customer's rows in force, the one that started last counts.
        Assert.Equal({True, 15D, 1D}, New Object() {bTrovati, dScont1, dScont2})
        ' The customer's rows of another article class or below the quantity do not count.
        oCl.CalcolaScontiTestataTrovaSconti(strDitta, 200, strData, 60, dScont1, dScont2, 3, bTrovati)
        ' Both of customer 200's own rows drop out: one has article class 5, and the other's range
        ' ends at 50, below 60. The class-3 row applies and gives 7.
        Assert.Equal({True, 7D}, New Object() {bTrovati, dScont1})

        ' Class 4 matches no row. The call still returns True, and discounts that were 7 and 1
        ' come back as 0, so the outputs are cleared when nothing is found.
        Assert.True(oCl.CalcolaScontiTestataTrovaSconti(strDitta, 200, strData, 60, dScont1, dScont2, 4, bTrovati))
        Assert.Equal({False, 0D, 0D}, New Object() {bTrovati, dScont1, dScont2})
        ' 11 March is one day past every row's so_datscad, so no row of customer 100 or of its
        ' class is in force.
        oCl.CalcolaScontiTestataTrovaSconti(strDitta, 100, New Date(2026, 3, 11).ToShortDateString, 60, dScont1, dScont2, 3, bTrovati)
        Assert.False(bTrovati)
    End Sub

    ''' <summary>Bands 1000/5000; codes (between, below, above) are returned, the last three (Det1-3) for deteriorated articles.</summary>
    Private Shared Function Cliente(ByVal strDitta As String, ByVal lConto As Integer) As Integer()
        ' tabpaga is written without codditt, so its codes are shared across firms. Fresh codes
        ' from NuovoCodice keep tests from colliding.
        Dim nCod() As Integer = {NuovoCodice(), NuovoCodice(), NuovoCodice(), NuovoCodice(), NuovoCodice(), NuovoCodice()}
        For i As Integer = 0 To 5
            ' & binds after Mod and +, so i 0 to 2 give Pag1 to Pag3 and i 3 to 5 give Det1 to
            ' Det3. For example, i = 4 gives "Det" & 2.
            Inserisci("tabpaga", "tb_codpaga", nCod(i), "tb_despaga", IIf(i < 3, "Pag", "Det").ToString & i Mod 3 + 1)
        Next
        ' an_codpag is the code between the thresholds, an_codpaga2 the code below and an_codpaga3
        ' the code above. The three det codes follow the same order. The thresholds are 1000 and
        ' 5000.
        Inserisci("anagra", "codditt", strDitta, "an_conto", lConto, "an_codpag", nCod(0), "an_codpaga2", nCod(1), "an_codpaga3", nCod(2), _
                  "an_codpagadet", nCod(3), "an_codpagadet2", nCod(4), "an_codpagadet3", nCod(5), "an_codpagscagl1", 1000, "an_codpagscagl2", 5000)
        Return nCod
    End Function

    <Fact>
    Public Sub PagamentoPerScaglioniSottoTraESopraLeSoglieEDeteriorati()
        Dim strDitta As String = NuovaDitta()
        Dim nCod() As Integer = Cliente(strDitta, 100)
        Dim oCl As CLDVEBOLL = NuovaClasse()
        Dim dOut, dOut2 As Decimal
        Dim nCodOut As Integer
        Dim strDes As String = ""
        Dim bMin, bMax As Boolean

        ' Each case holds the amount, the expected index into nCod, then dOut, dOut2, bMin and
        ' bMax. A threshold belongs to the outer band: 1000 takes the below code (index 1) and
        ' 5000 the above code (index 2). 3000 takes index 0, with both bounds, 1000 and 5000,
        ' returned.
        For Each oCaso As Object() In {New Object() {1000D, 1, 1000D, 0D, True, True}, New Object() {3000D, 0, 1000D, 5000D, False, True}, _
                                       New Object() {5000D, 2, 5000D, 0D, False, False}}
            ' The arguments are document type A, 0, customer 100, the amount, and the document's
            ' current payment code 0, followed by the outputs.
            Assert.True(oCl.RitornaCodicePagamentoPerScaglioni(strDitta, "A", 0, 100, CDec(oCaso(0)), dOut, 0, nCodOut, strDes, bMin, dOut2, bMax))
            Assert.Equal(nCod(CInt(oCaso(1))), nCodOut)
            Assert.Equal("Pag" & CInt(oCaso(1)) + 1, strDes)
            Assert.Equal({oCaso(2), oCaso(3), oCaso(4), oCaso(5)}, New Object() {dOut, dOut2, bMin, bMax})
        Next

        ' Documents of deteriorated articles take the an_codpagadet codes, with their descriptions.
        Assert.True(oCl.RitornaCodicePagamentoPerScaglioni(strDitta, "A", 0, 100, 3000, dOut, 0, nCodOut, strDes, bMin, dOut2, bMax, True))
        ' 3000 lies between the thresholds, so the deteriorated call gives the first det code,
        ' nCod(3), with its description Det1.
        Assert.Equal({nCod(3), "Det1"}, New Object() {nCodOut, strDes})
    End Sub

    <Fact>
    Public Sub PagamentoPerScaglioniFormaBreveENonSostituito()
        Dim strDitta As String = NuovaDitta()
        Dim nCod() As Integer = Cliente(strDitta, 100)
        ' Customer 200 has a payment code but no thresholds.
        Inserisci("anagra", "codditt", strDitta, "an_conto", 200, "an_codpag", nCod(0))
        ' Two document types are set up: 1 with tb_flresocl N and 2 with S. They decide the F
        ' calls below.
        Inserisci("tabtpbf", "codditt", strDitta, "tb_codtpbf", 1, "tb_flresocl", "N")
        Inserisci("tabtpbf", "codditt", strDitta, "tb_codtpbf", 2, "tb_flresocl", "S")
        Dim oCl As CLDVEBOLL = NuovaClasse()
        ' These sentinels are checked after the calls that return False, to show those calls leave
        ' every output untouched.
        Dim dOut As Decimal = -1
        Dim nCodOut As Integer = -1
        Dim strDes As String = "x"
        Dim bMin As Boolean

        Assert.False(oCl.RitornaCodicePagamentoPerScaglioni(strDitta, "B", 0, 100, 800, dOut, 0, nCodOut, strDes, bMin))
        ' An F document of type 1, whose tb_flresocl is N, gives False like the B document.
        Assert.False(oCl.RitornaCodicePagamentoPerScaglioni(strDitta, "F", 1, 100, 800, dOut, 0, nCodOut, strDes, bMin))
        ' No thresholds, or the band's code is the one the document already has.
        Assert.False(oCl.RitornaCodicePagamentoPerScaglioni(strDitta, "A", 0, 200, 800, dOut, 0, nCodOut, strDes, bMin))
        ' 800 is below 1000, so the band code is nCod(1). The document already has that code, so
        ' the result is False.
        Assert.False(oCl.RitornaCodicePagamentoPerScaglioni(strDitta, "A", 0, 100, 800, dOut, nCod(1), nCodOut, strDes, bMin))
        Assert.Equal({-1, -1D, "x"}, New Object() {nCodOut, dOut, strDes})

        ' Type 2 has tb_flresocl S, so the F document gets the below band: nCod(1), bound 1000,
        ' with bMin True.
        Assert.True(oCl.RitornaCodicePagamentoPerScaglioni(strDitta, "F", 2, 100, 800, dOut, 0, nCodOut, strDes, bMin))
        Assert.Equal({nCod(1), 1000D, "Pag2", True}, New Object() {nCodOut, dOut, strDes, bMin})
    End Sub

    <Fact>
    Public Sub StampaPdfLeggeIlDocumentoDaTestmagODaTestprb()
        Dim strDitta As String = NuovaDitta()
        ' A W document sits in both testmag and testprb under the same key but with different
        ' customers. The B document exists only in testmag.
        Inserisci("testmag", "codditt", strDitta, "tm_tipork", "W", "tm_anno", 2026, "tm_serie", "A", "tm_numdoc", 4, "tm_conto", 100)
        Inserisci("testprb", "codditt", strDitta, "tm_tipork", "W", "tm_anno", 2026, "tm_serie", "A", "tm_numdoc", 4, "tm_conto", 200)
        Inserisci("testmag", "codditt", strDitta, "tm_tipork", "B", "tm_anno", 2026, "tm_serie", "A", "tm_numdoc", 4, "tm_conto", 300)
        Dim oCl As CLDVEBOLL = NuovaClasse()

        ' For type W the query reads testprb alone. Single fails if testmag's row also comes back,
        ' and the customer is 200.
        Assert.Equal(200, CInt(Leggi(oCl.GetQueryStampaPdf(strDitta, "W", 2026, "A", 4)).Rows.Cast(Of DataRow).Single!conto))
        ' Type B reads testmag and gets customer 300.
        Assert.Equal(300, CInt(Leggi(oCl.GetQueryStampaPdf(strDitta, "B", 2026, "A", 4)).Rows(0)!conto))
    End Sub

    <Fact>
    Public Sub EsistenzaFinaleDellArticoloNelMagazzinoENellaFase()
        Dim strDitta As String = NuovaDitta()
        ' One stock row is written: warehouse 1, phase 2, 12 in stock.
        Inserisci("artpro", "codditt", strDitta, "ap_codart", "ART", "ap_magaz", 1, "ap_fase", 2, "ap_esist", 12)
        Dim dtt As DataTable = Nothing

        ' Arguments 2 and 1 match the row's phase and warehouse, and the row read back carries the
        ' 12.
        Assert.True(NuovaClasse().ChekEsistenzaFinale(strDitta, "ART", 2, 1, dtt))
        Assert.Equal(12D, CDec(dtt.Rows(0)!ap_esist))
        ' With 0 in place of 2, no row matches.
        Assert.False(NuovaClasse().ChekEsistenzaFinale(strDitta, "ART", 0, 1, dtt))
    End Sub

    <Fact>
    Public Sub ScaricaMagazzinoLeggeLottiETaglieConEsistenza()
        Dim strDitta As String = NuovaDitta()
        ' Article A has no sizes (ar_codtagl 0); article T uses size table 1.
        Inserisci("artico", "codditt", strDitta, "ar_codart", "A", "ar_codtagl", 0)
        Inserisci("artico", "codditt", strDitta, "ar_codart", "T", "ar_codtagl", 1)
        ' Of A's rows, only this one is both in warehouse 1 and above zero. The lot-2 row has 0 in
        ' stock and the third row is in warehouse 2.
        Inserisci("lotcpro", "codditt", strDitta, "lp_codart", "A", "lp_magaz", 1, "lp_esist", 5)
        Inserisci("lotcpro", "codditt", strDitta, "lp_codart", "A", "lp_magaz", 1, "lp_lotto", 2, "lp_esist", 0)
        Inserisci("lotcpro", "codditt", strDitta, "lp_codart", "A", "lp_magaz", 2, "lp_esist", 7)
        ' T's lotcpro row says 9, while its size rows sum to 2 + 3 = 5.
        Inserisci("lotcpro", "codditt", strDitta, "lp_codart", "T", "lp_magaz", 1, "lp_esist", 9)
        Inserisci("lotcprotc", "codditt", strDitta, "apt_codart", "T", "apt_magaz", 1, "apt_esist01", 2, "apt_esist24", 3)
        Dim dtt As DataTable = Nothing

        Assert.True(NuovaClasse().ScaricaMagazGetEsist(strDitta, 1, dtt))
        Assert.Equal({"A", "T"}, dtt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r!lp_codart)))
        ' A keeps its 5. T's 5 is the sum of its size stocks, not lotcpro's 9.
        Assert.Equal({5D, 5D}, dtt.Rows.Cast(Of DataRow).Select(Function(r) CDec(r!lp_esist)))
        ' The size columns come along too: lp_esist24 holds the 3 of apt_esist24.
        Assert.Equal(3D, CDec(dtt.Rows(1)!lp_esist24))
    End Sub

    <Fact>
    Public Sub SaldiContoVisioneNettiSenzaIlDocumentoInModifica()
        Dim strDitta As String = NuovaDitta()
        ' tabcaum is written without codditt, so the causale code comes from NuovoCodice.
        Dim nCaus As Integer = NuovoCodice()
        Inserisci("tabcaum", "codditt", strDitta, "tb_codcaum", nCaus, "tb_tipcaum", "V")
        Inserisci("artico", "codditt", strDitta, "ar_codart", "ART")
        ' Each entry is the document number, the quantity and km_carscar: +1 for 10 on number 1,
        ' and -1 for 4 and 3 on numbers 2 and 3.
        For Each oRiga As Integer() In {New Integer() {1, 10, 1}, New Integer() {2, 4, -1}, New Integer() {3, 3, -1}}
            Inserisci("testmag", "codditt", strDitta, "tm_tipork", "B", "tm_anno", 2026, "tm_serie", " ", "tm_numdoc", oRiga(0), "tm_conto", 100)
            Inserisci("movmag", "codditt", strDitta, "mm_tipork", "B", "mm_anno", 2026, "mm_serie", " ", "mm_numdoc", oRiga(0), "mm_riga", 1, _
                      "mm_codart", "ART", "mm_quant", oRiga(1))
            Inserisci("keymag", "codditt", strDitta, "km_tipork", "B", "km_anno", 2026, "km_serie", " ", "km_numdoc", oRiga(0), "km_riga", 1, _
                      "km_codart", "ART", "km_magaz", 1, "km_causale", nCaus, "km_carscar", oRiga(2))
        Next
        Dim ds As DataSet = Nothing

        ' Document 3 is the one being edited, so its 3 is left out. Customer 100's balance is 10 -
        ' 4 = 6, not 10 - 4 - 3 = 3.
        Assert.True(NuovaClasse().CreaSaldiCtoVisione(strDitta, "B", 2026, " ", 3, 1, 100, 0, "", 0, ds))
        Assert.Equal(6D, CDec(ds.Tables("SALDI").Rows.Cast(Of DataRow).Single!mm_qtares))
        ' Customer 200 has no documents, so SALDI is empty.
        NuovaClasse().CreaSaldiCtoVisione(strDitta, "B", 2026, " ", 3, 1, 200, 0, "", 0, ds)
        Assert.Empty(ds.Tables("SALDI").Rows)
    End Sub

    <Fact>
    Public Sub ConfezioniPrimaControparteEChiamata()
        Dim strDitta As String = NuovaDitta()
        ' ART's ar_perqta of 10 is joined onto every linked row as xx_perqta.
        Inserisci("artico", "codditt", strDitta, "ar_codart", "ART", "ar_perqta", 10)
        Inserisci("artcona", "codditt", strDitta, "ak_codart", "ART", "ak_riga", 2)
        Inserisci("artcona", "codditt", strDitta, "ak_codart", "ART", "ak_riga", 1)
        Inserisci("tabcove", "codditt", strDitta, "tb_codcove", 7)
        Inserisci("nnchiam", "codditt", strDitta, "op_codchia", 4)
        Dim oCl As CLDVEBOLL = NuovaClasse()
        Dim dtt As DataTable = Nothing

        Assert.True(oCl.GetArticoFigliconai(strDitta, "ART", dtt))
        Assert.Equal({1, 2}, dtt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r!ak_riga)))
        Assert.Equal(10D, CDec(dtt.Rows(0)!xx_perqta))

        Assert.Equal(7, oCl.GetFirstTabcove(strDitta))
        ' A firm with no tabcove rows makes GetFirstTabcove throw NTSException rather than return
        ' a default.
        Assert.Throws(Of CLN__STD.NTSException)(Sub() oCl.GetFirstTabcove(NuovaDitta()))

        Assert.True(oCl.GetNnchiam(strDitta, 4, dtt))
        Assert.Equal(1, dtt.Rows.Count)
        ' Code 5 does not exist, so dtt is left as an empty table, not Nothing.
        oCl.GetNnchiam(strDitta, 5, dtt)
        Assert.Empty(dtt.Rows)
    End Sub

    <Fact>
    Public Sub TipiContrattoEInizioEsercizio()
        Dim strDitta As String = NuovaDitta()
        Inserisci("tabtcon", "codditt", strDitta, "tb_codtcon", 1)
        ' tb_escomp 2026 selects which of the two tabesco exercises is read.
        Inserisci("tabanaz", "codditt", strDitta, "tb_escomp", "2026")
        Inserisci("tabesco", "codditt", strDitta, "tb_codesco", "2025", "tb_dtineser", New Date(2025, 1, 1))
        Inserisci("tabesco", "codditt", strDitta, "tb_codesco", "2026", "tb_dtineser", New Date(2026, 1, 1))
        Dim oCl As CLDVEBOLL = NuovaClasse()
        Dim dtt As DataTable = Nothing

        ' The result is True when the firm has a tabtcon row; a new firm gives False.
        Assert.True(oCl.CheckRkinTabtcon(strDitta))
        Assert.False(oCl.CheckRkinTabtcon(NuovaDitta()))

        Assert.True(oCl.DataInizioEsercizio(strDitta, dtt))
        Assert.Equal(New Date(2026, 1, 1), CDate(dtt.Rows.Cast(Of DataRow).Single!tb_dtineser))
    End Sub

    <Fact>
    Public Sub CausaleCentroDiCostoETipoBollaDiProduzione()
        Dim strDitta As String = NuovaDitta()
        ' Fresh codes are needed because tabcaum and tabtcdc are written without codditt.
        Dim nCaus() As Integer = {NuovoCodice(), NuovoCodice()}
        Dim nTcdc As Integer = NuovoCodice()
        ' tb_esist 0 makes a causale null and 1 does not. IsCausaleNulla takes no firm.
        Inserisci("tabcaum", "codditt", strDitta, "tb_codcaum", nCaus(0), "tb_esist", 0)
        Inserisci("tabcaum", "codditt", strDitta, "tb_codcaum", nCaus(1), "tb_esist", 1)
        ' The centre type is stored as lowercase r.
        Inserisci("tabtcdc", "tb_codtcdc", nTcdc, "tb_ttipcena", "r")
        Inserisci("tabcena", "codditt", strDitta, "tb_codcena", 3, "tb_codtcdc", nTcdc)
        Inserisci("tabmaga", "codditt", strDitta, "tb_codmaga", 1, "tb_flclavo", " ")
        Inserisci("tabmaga", "codditt", strDitta, "tb_codmaga", 2, "tb_flclavo", "S")
        ' Each triple is tb_codtpbf, tb_tmagazz and tb_tmagimp. Only 6 and 8 have both 1 and 5.
        For Each n As Integer() In {New Integer() {2, 2, 5}, New Integer() {3, 1, 0}, New Integer() {6, 1, 5}, New Integer() {8, 1, 5}}
            Inserisci("tabtpbf", "codditt", strDitta, "tb_codtpbf", n(0), "tb_tmagazz", n(1), "tb_tmagimp", n(2))
        Next
        Dim oCl As CLDVEBOLL = NuovaClasse()

        Assert.True(oCl.IsCausaleNulla(nCaus(0)))
        Assert.False(oCl.IsCausaleNulla(nCaus(1)))

        ' Centre 3's type r comes back uppercase as R. Centre 4 does not exist and gives *.
        Assert.Equal("R", oCl.GetTipcenaCa2(strDitta, 3))
        Assert.Equal("*", oCl.GetTipcenaCa2(strDitta, 4))

        ' Of types 6 and 8, 6 comes back. A firm with neither gives 0.
        Assert.Equal(6, oCl.GetTipoBfProdInterna(strDitta))
        Assert.Equal(0, oCl.GetTipoBfProdInterna(NuovaDitta()))
    End Sub

    <Fact>
    Public Sub ContoScadenzeECorrispettivo()
        Dim strDitta As String = NuovaDitta()
        Inserisci("anacona", "codditt", strDitta, "acn_conto", 100, "acn_sotgru", 2, "acn_perescon", 12.5D)
        ' These are instalments 2 and 3 of partita 2026/A/9, and only instalment 2 is settled.
        Inserisci("scaden", "codditt", strDitta, "sc_conto", 300, "sc_annpar", 2026, "sc_alfpar", "A", "sc_numpar", 9, "sc_numrata", 2, "sc_flsaldato", "S")
        Inserisci("scaden", "codditt", strDitta, "sc_conto", 300, "sc_annpar", 2026, "sc_alfpar", "A", "sc_numpar", 9, "sc_numrata", 3)
        Inserisci("testmagc", "codditt", strDitta, "tm_tipork", "B", "tm_anno", 2026, "tm_serie", "A", "tm_numdoc", 1, "tm_numsco", 77)
        Inserisci("testmagc", "codditt", strDitta, "tm_tipork", "B", "tm_anno", 2026, "tm_serie", "A", "tm_numdoc", 2, "tm_numsco", 78)
        Dim oCl As CLDVEBOLL = NuovaClasse()
        Dim dtt As DataTable = Nothing

        Assert.True(oCl.GetAnaCona(strDitta, 100, 2, dtt))
        Assert.Equal(12.5D, CDec(dtt.Rows(0)!acn_perescon))

        Assert.True(oCl.GetScadEffetti(strDitta, 300, 2026, "A", 9, 2, dtt))
        Assert.Equal("S", CStr(dtt.Rows.Cast(Of DataRow).Single!sc_flsaldato))

        ' The document key travels in a SOLNONEXDoc. Document 2's receipt number is 78, not
        ' document 1's 77.
        dtt = oCl.EstremiCorrispettivo(New SOLNONEXDoc With {.strDitta = strDitta, .strTipork = "B", .nAnno = 2026, .strSerie = "A", .lNumdoc = 2})
        Assert.Equal(78, CInt(dtt.Rows.Cast(Of DataRow).Single!tm_numsco))
    End Sub

    <Fact>
    Public Sub PartitaGiaUsataDaUnAltroDocumentoDelConto()
        Dim strDitta As String = NuovaDitta()
        Inserisci("anagra", "codditt", strDitta, "an_conto", 100, "an_descr1", "Rossi")
        ' Two documents of customer 100, numbers 6 and then 5, share partita 2026/P/9.
        For Each n As Integer In {6, 5}
            Inserisci("testmag", "codditt", strDitta, "tm_tipork", "A", "tm_anno", 2026, "tm_serie", " ", "tm_numdoc", n, "tm_conto", 100, _
                      "tm_annpar", 2026, "tm_alfpar", "P", "tm_numpar", 9)
        Next
        ' Columns added without a type are strings, so the header row holds its values as text.
        Dim dttT As New DataTable
        For Each strCol As String In {"et_tipork", "et_conto", "et_annpar", "et_alfpar", "et_numpar"}
            dttT.Columns.Add(strCol)
        Next
        Dim dtrT As DataRow = dttT.Rows.Add("A", 100, 2026, "P", 9)
        Dim dtt As DataTable = Nothing

        ' Row 0 is document 5 even though it was inserted after 6, and an_descr1 comes from the
        ' customer's anagra row.
        Assert.True(NuovaClasse().PartitaGiàEsistente(strDitta, dtrT, dtt))
        Assert.Equal({5, "Rossi"}, New Object() {CInt(dtt.Rows(0)!tm_numdoc), dtt.Rows(0)!an_descr1})
        ' No document uses partita 8.
        dtrT!et_numpar = 8
        Assert.False(NuovaClasse().PartitaGiàEsistente(strDitta, dtrT, dtt))
    End Sub

    <Fact>
    Public Sub RegistriIvaAllaRegistrazioneODopo()
        Dim strDitta As String = NuovaDitta()
        ' Register 1's last entry is number 61 of 11/03; register 2, whose last entry is later still, is another register.
        Inserisci("tabduri", "codditt", strDitta, "tb_anno", 2026, "tb_utipreg", "V", "tb_unumreg", 1, "tb_udatreg", New Date(2026, 3, 11), "tb_unureg", 61)
        Inserisci("tabduri", "codditt", strDitta, "tb_anno", 2026, "tb_utipreg", "V", "tb_unumreg", 2, "tb_udatreg", New Date(2026, 3, 12), "tb_unureg", 1)
        ' The last entries (tb_unureg) of the registers found for a registration on register 1.
        Dim Registri = Function(nGiorno As Integer, lNumreg As Integer) As Integer()
                           Inserisci("moviva", "codditt", strDitta, "mi_tregiva", "V", "mi_nregiva", 1, "mi_datreg", New Date(2026, 3, nGiorno), "mi_numreg", lNumreg)
                           Dim dtt As DataTable = Nothing
                           Assert.True(NuovaClasse().GetTabduri(strDitta, New Date(2026, 3, nGiorno).ToShortDateString, lNumreg, dtt))
                           Return dtt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r!tb_unureg)).ToArray
                       End Function

        ' 10 March is before register 1's last date, 11 March, so register 1 with last entry 61 is
        ' returned. Register 2 is not.
        Assert.Equal({61}, Registri(10, 50))
        ' On the date of the last entry its number decides: 61 is that entry, 62 comes after it.
        Assert.Equal({61}, Registri(11, 61))
        Assert.Empty(Registri(11, 62))
    End Sub

    <Fact>
    Public Sub ClientePrivatoEAzienda()
        Dim strDitta As String = NuovaDitta()
        ' Customer 100 is listed under RetailClieGenerico and 200 under another type.
        Inserisci("repers", "codditt", strDitta, "re_tipo", "RetailClieGenerico", "re_valnum", 100)
        Inserisci("repers", "codditt", strDitta, "re_tipo", "Altro", "re_valnum", 200)

        Assert.True(NuovaClasse().IsClientePrivato(strDitta, 100))
        Assert.False(NuovaClasse().IsClientePrivato(strDitta, 200))
    End Sub

    <Fact>
    Public Sub DateDiCompetenzaDaContropartitaEContoAnalitico()
        Dim strDitta As String = NuovaDitta()
        ' Code 1 posts to account 100 (an_accperi N) with analytic account 200 (ac_accperi S).
        ' Code 2 posts to account 101 (S).
        Inserisci("tabcove", "codditt", strDitta, "tb_codcove", 1, "tb_concove", 100, "tb_concova", 200)
        Inserisci("tabcove", "codditt", strDitta, "tb_codcove", 2, "tb_concove", 101)
        Inserisci("anagra", "codditt", strDitta, "an_conto", 100, "an_accperi", "N")
        Inserisci("anagra", "codditt", strDitta, "an_conto", 101, "an_accperi", "S")
        Inserisci("anagca", "codditt", strDitta, "ac_conto", 200, "ac_accperi", "S")
        Dim oCl As CLDVEBOLL = NuovaClasse()
        Dim bGest As Boolean = True

        ' With False only account 100's N counts, so bGest, which was True, is set to False.
        Assert.True(oCl.SalvaDocumentoTestDataComp(strDitta, 1, False, bGest))
        Assert.False(bGest)
        ' With True the result follows analytic account 200's S.
        oCl.SalvaDocumentoTestDataComp(strDitta, 1, True, bGest)
        Assert.True(bGest)
        ' Code 2's account 101 has S, so the result is True even with False.
        oCl.SalvaDocumentoTestDataComp(strDitta, 2, False, bGest)
        Assert.True(bGest)
    End Sub

End Class
