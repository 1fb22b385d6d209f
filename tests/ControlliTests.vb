Imports System.Globalization
Imports SytaVan.Tests.SalvaDocumentoTests

''' <summary>Checks before changing or deleting, and the links between documents.</summary>
Public Class ControlliTests

    ''' <summary>
    ''' Adds a testmag header for document strTipo lNumdoc of 2026 with a blank series. oAltri is
    ''' appended after the key as further column/value pairs, so it must alternate name and value
    ''' the way Inserisci reads them.
    ''' </summary>
    Private Shared Sub Tm(ByVal strDitta As String, ByVal strTipo As String, ByVal lNumdoc As Integer, ByVal ParamArray oAltri() As Object)
        Inserisci("testmag", Chiave("tm_", strDitta, strTipo, lNumdoc).Concat(oAltri).ToArray)
    End Sub

    ''' <summary>
    ''' Gives a movmag line the same key as its header, plus mm_riga. Because the line number sits
    ''' in the key, a document's lines are told apart only by nRiga, and any extra pairs follow it.
    ''' </summary>
    Private Shared Sub Mm(ByVal strDitta As String, ByVal strTipo As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByVal ParamArray oAltri() As Object)
        Inserisci("movmag", Chiave("mm_", strDitta, strTipo, lNumdoc).Concat({"mm_riga", nRiga}).Concat(oAltri).ToArray)
    End Sub

    ''' <summary>The fields of a movcla row: line 1 of load strIn lIn, taken by line 1 of strOu lOu.</summary>
    Private Shared Function Cla(ByVal strDitta As String, ByVal strIn As String, ByVal lIn As Integer, ByVal strOu As String, ByVal lOu As Integer, _
                                ByVal dQuant As Decimal, ByVal nCarscar As Integer, Optional ByVal strArt As String = "COMP") As Object()
        Return {"codditt", strDitta, "mc_intipo", strIn, "mc_inanno", 2026, "mc_inserie", " ", "mc_innum", lIn, "mc_inriga", 1, "mc_incodart", strArt, _
                "mc_inquant", dQuant, "mc_outipo", strOu, "mc_ouanno", 2026, "mc_ouserie", " ", "mc_ounum", lOu, "mc_ouriga", 1, "mc_carscar", nCarscar}
    End Function

    ''' <summary>The documents a caller's query selects with the fragment (on testmag, joined with tabtpbf).</summary>
    Private Shared Function Scelti(ByVal strDitta As String, ByVal strWhere As String, Optional ByVal bTpbf As Boolean = True) As String()
        ' strWhere is pasted in raw after AND, so it must be a complete condition on the selected
        ' tables. With bTpbf False the join to tabtpbf is dropped, and the fragment may then use
        ' testmag only. Ordering by number keeps the arrays in the asserts stable, and Righe turns
        ' each number into its invariant text, such as "5".
        Return Righe("SELECT tm_numdoc FROM testmag" & If(bTpbf, " INNER JOIN tabtpbf ON testmag.codditt = tabtpbf.codditt AND testmag.tm_tipobf = tabtpbf.tb_codtpbf", "") & _
                     " WHERE testmag.codditt = '" & strDitta & "' AND " & strWhere & " ORDER BY tm_numdoc")
    End Function

    <Fact>
    Public Sub LeRigheCollegateSuiDepositiCcBloccanoLAnnullamento()
        Dim strDitta As String = NuovaDitta()
        Dim oCl As CLDVEBOLL = NuovaClasse()
        ' The production load T 1 line 1 links itself; line 2 of B 7 takes it over.
        Dim oCc() As Object = {"mm_cctipo", "T", "mm_ccanno", 2026, "mm_ccserie", " ", "mm_ccnum", 1, "mm_ccriga", 1}
        Mm(strDitta, "T", 1, 1, oCc)
        Mm(strDitta, "B", 7, 2, oCc)
        Dim dtt As DataTable = Nothing, dttMcla As DataTable = Nothing, dttOutT As DataTable = Nothing

        oCl.CheckScaricoMovcla2(strDitta, "T", 2026, " ", 1, 1, dtt)
        Assert.Equal({"B|2026| |7|2"}, Testo(dtt))
        oCl.CheckScaricoMovcla2(strDitta, "T", 2026, " ", 1, 2, dtt)
        Assert.Empty(Testo(dtt))
        ' Line 0: the whole document.
        oCl.CheckCancelDocRiga_movcla3(strDitta, "T", 2026, " ", 1, 0, dtt)
        Assert.Equal({"B|2026| |7|2"}, Testo(dtt))
        ' Of the three output tables, only the third (the cc links) gets the blocking row. The
        ' expected counts are listed in the same order as the arguments.
        Assert.True(oCl.CheckCancelDocRiga_Ctolavoro(strDitta, "T", 2026, " ", 1, 0, dttMcla, dtt, dttOutT))
        Assert.Equal({0, 0, 1}, {dttMcla, dtt, dttOutT}.Select(Function(t) t.Rows.Count))
        ' Only a production load looks at the cc links.
        dttOutT = Nothing
        ' dttOutT was reset to Nothing just before, so Assert.Null shows that a document of type B
        ' leaves this table untouched rather than emptying it.
        oCl.CheckCancelDocRiga_Ctolavoro(strDitta, "B", 2026, " ", 7, 0, dttMcla, dtt, dttOutT)
        Assert.Null(dttOutT)
    End Sub

    ''' <summary>
    ''' One data set feeds the seven AggMovcla queries. Each expected value can be traced to the
    ''' rows inserted below.
    ''' </summary>
    <Fact>
    Public Sub QuantitaPerAbbinareCarichiEScarichiDiContoLavoro()
        Dim strDitta As String = NuovaDitta()
        Dim oCl As CLDVEBOLL = NuovaClasse()
        ' Warehouse 1 carries flag "C" and warehouse 2 a blank. The two lines of U 1 differ in
        ' warehouse, quantity and cl link.
        Inserisci("tabmaga", "codditt", strDitta, "tb_codmaga", 1, "tb_flclavo", "C")
        Inserisci("tabmaga", "codditt", strDitta, "tb_codmaga", 2, "tb_flclavo", " ")
        Dim nP As Integer = Causale(strDitta, 1, "P"), nE As Integer = Causale(strDitta, 1, "E")
        Dim oPr() As Object = {"mm_prtipo", "T", "mm_pranno", 2026, "mm_prserie", " ", "mm_prnum", 1, "mm_prriga", 1, "mm_codart", "COMP"}
        ' Index 7 of this array is the value after "mm_causale". The M documents reuse the array
        ' with only that value changed.
        Dim oT() As Object = {"mm_codart", "PADRE", "mm_magaz", 1, "mm_commeca", 7, "mm_causale", nP}
        Mm(strDitta, "T", 1, 1, oT.Concat({"mm_quant", 5}).ToArray)
        Mm(strDitta, "T", 1, 2, oT.Concat({"mm_quant", 3, "mm_fase", 2}).ToArray)
        Mm(strDitta, "U", 1, 1, oPr.Concat({"mm_quant", 10, "mm_colli", 2, "mm_magaz", 1, "mm_cltipo", "B", "mm_clanno", 2026, "mm_clnum", 3, "mm_clriga", 1}).ToArray)
        Mm(strDitta, "U", 1, 2, oPr.Concat({"mm_quant", 4, "mm_colli", 1, "mm_magaz", 2}).ToArray)
        ' From here on the lines use causale E instead of P, keeping article PADRE, warehouse 1
        ' and job 7.
        oT(7) = nE
        Mm(strDitta, "M", 8, 1, oT.Concat({"mm_quant", 1}).ToArray)
        Mm(strDitta, "M", 9, 1, oT.Concat({"mm_quant", 2}).ToArray)
        ' B 3 loaded 10 COMP, U 1 has taken 4 of them.
        Tm(strDitta, "B", 3, "tm_datdoc", New Date(2026, 3, 1), "tm_conto", 1001)
        Mm(strDitta, "B", 3, 1, "mm_codart", "COMP", "mm_commeca", 7)
        Inserisci("movcla", Cla(strDitta, "B", 3, "B", 3, 10D, 1))
        Inserisci("movcla", Cla(strDitta, "B", 3, "U", 1, 4D, -1))
        Dim dtt As DataTable = Nothing

        oCl.AggMovcla1(strDitta, "T", 2026, " ", 1, 1, dtt)
        Assert.Equal({"5.000000|COMP|10.000000|2.000000|PADRE"}, Testo(dtt))
        oCl.AggMovcla2(strDitta, "T", 2026, " ", 1, 1, "COMP", dtt)
        Assert.Equal({"10.000000|2.000000|B|2026| |3|1|"}, Testo(dtt))
        oCl.AggMovcla3(strDitta, "U", 2026, " ", 1, "B", 2026, " ", 3, 1, True, dtt)
        Assert.Equal({"6.000000"}, Testo(dtt))
        oCl.AggMovcla3(strDitta, "U", 2026, " ", 1, "B", 2026, " ", 3, 1, False, dtt)
        Assert.Equal({"10.000000"}, Testo(dtt))
        oCl.AggMovcla4(strDitta, "PADRE", 1, 7, dtt)
        Assert.Equal({"5.000000|0"}, Testo(dtt))
        oCl.AggMovcla5(strDitta, "M", 2026, " ", 9, "PADRE", 0, 7, True, dtt)
        ' With True, the result 3 is the 1 of M 8 plus the 2 of M 9. With False it is 1, leaving
        ' out M 9, the document passed in.
        Assert.Equal({"3.000000"}, Testo(dtt))
        oCl.AggMovcla5(strDitta, "M", 2026, " ", 9, "PADRE", 0, 7, False, dtt)
        Assert.Equal({"1.000000"}, Testo(dtt))
        oCl.AggMovcla6(strDitta, "PADRE", 0, 7, dtt)
        ' COMP with the 10 loaded on B 3.
        Assert.Equal({"COMP|10.000000"}, Testo(dtt))

        oCl.AggMovcla7(strDitta, "U", 2026, " ", 1, "COMP", 7, "2026-03-10", False, True, dtt)
        Assert.Equal({"B|2026| |3|1|6.000000"}, Testo(dtt))
        ' The ninth argument is set to True. The customer is filtered only when lConto is not 0,
        ' and it is then passed as the account.
        Dim Agg7 = Function(nComm As Integer, strData As String, bNew As Boolean, lConto As Integer) As String()
                       oCl.AggMovcla7(strDitta, "U", 2026, " ", 1, "COMP", nComm, strData, True, bNew, dtt, lConto <> 0, lConto)
                       Return Testo(dtt)
                   End Function
        ' With the flag set to True and customer 1001 matching B 3, the full 10 is reported.
        Assert.Equal({"B|2026| |3|1|10.000000"}, Agg7(7, "2026-03-10", False, 1001))
        ' Another customer, another job, or a load dated later: nothing to unload from.
        Assert.Equal(0, {Agg7(7, "2026-03-10", True, 1002), Agg7(8, "2026-03-10", True, 0), Agg7(7, "2026-02-28", True, 0)}.Sum(Function(a) a.Length))
    End Sub

    <Fact>
    Public Sub AccontiApertiDelContoEFiltroPerCommessa()
        Dim strDitta As String = NuovaDitta()
        Dim oCl As CLDVEBOLL = NuovaClasse()
        ' Document type 1 is flagged as an advance, which is what both the check and the WHERE
        ' fragment look for.
        Inserisci("tabtpbf", "codditt", strDitta, "tb_codtpbf", 1, "tb_flacconto", "S")
        ' Index 7 holds the tm_totmerce value and index 9 the tm_totacceva value. A 1 has 100 of
        ' goods with 40 used, so it is still open.
        Dim oAcc() As Object = {"tm_conto", 1001, "tm_tipobf", 1, "tm_salacceva", "N", "tm_totmerce", 100, "tm_totacceva", 40, _
                                "tm_scorpo", "N", "tm_valuta", 0, "tm_datdoc", New Date(2026, 3, 1), "tm_commeca", 5}
        Tm(strDitta, "A", 1, oAcc)
        ' A 2 has used 101 of its 100, so only A 1 can be selected.
        oAcc(7) = 100 : oAcc(9) = 101
        Tm(strDitta, "A", 2, oAcc)
        Const strData As String = "2026-03-10"
        Dim Check = Function(bEmesso As Boolean, bScorp As Boolean, nComm As Integer) oCl.CheckAcconti(strDitta, bEmesso, 1001, bScorp, 0, nComm, strData)
        Dim Where = Function(nValuta As Integer, nComm As Integer) Scelti(strDitta, oCl.GetWhereHltmAcconti(strDitta, True, nValuta, 1001, "N", nComm, strData))

        ' While the option is off, job 6 does not exclude A 1, which is on job 5. A document not
        ' yet issued, or one with scorporo when the advances have "N", finds nothing.
        Assert.Equal({True, False, False}, {Check(True, False, 6), Check(False, False, 0), Check(True, True, 0)})
        ' A reference date before A 1's 1 March leaves no advance.
        Assert.False(oCl.CheckAcconti(strDitta, True, 1001, False, 0, 0, "2026-02-28"))
        ' Currency 0 matches A 1. Currency 3 matches nothing.
        Assert.Equal({"1"}, Where(0, 6))
        Assert.Empty(Where(3, 0))

        ' With the company's option on, a job filters the advances.
        Inserisci("settbus", "codditt", strDitta, "sb_programma", "Bsveboll", "sb_sezione", "Opzioni", "sb_sottosez", ".", _
                  "sb_chiave", "SelAccontiCommeca", "sb_valore", "1")
        ' With the option on, only the advance's own job 5 matches.
        Assert.Equal({False, True}, {Check(True, False, 6), Check(True, False, 5)})
        ' Job 6 now filters A 1 out, while job 0 still selects it, so 0 applies no job filter.
        Assert.Empty(Where(0, 6))
        Assert.Equal({"1"}, Where(0, 0))
    End Sub

    <Fact>
    Public Sub PrimaRigaDellAccontoERicevuteDaRiemettere()
        Dim strDitta As String = NuovaDitta()
        Dim oCl As CLDVEBOLL = NuovaClasse()
        ' The agents 3 and 4 sit on the header, and the query must bring them onto the line row.
        Tm(strDitta, "A", 1, "tm_codagen", 3, "tm_codagen2", 4)
        Mm(strDitta, "A", 1, 2, "mm_codart", "SECONDA")
        Mm(strDitta, "A", 1, 1, "mm_codart", "PRIMA")
        Dim dtt As DataTable = Nothing

        oCl.GetContropAccontiPrimaRiga(strDitta, "A", 2026, " ", 1, dtt)
        Assert.Equal({"PRIMA|3|4"}, dtt.Rows.Cast(Of DataRow).Select(Function(r) r!mm_codart & "|" & r!tm_codagen & "|" & r!tm_codagen2))

        ' Receipts still open: 1000 > 600 paid + 50 written off; receipt 3 is paid off.
        Inserisci("tabtpbf", "codditt", strDitta, "tb_codtpbf", 2, "tb_flresocl", "N", "tb_prestserv", "N")
        ' Index 11 is the tm_pagato value. F 2 has 600 paid plus 50 written off, which is less
        ' than its 1000 total, so it is still open.
        Dim oRic() As Object = {"tm_conto", 1001, "tm_tipobf", 2, "tm_salriemrf", "N", "tm_totdoc", 1000, "tm_totomag", 0, _
                                "tm_pagato", 600, "tm_abbuono", 50, "tm_imponib_1", 800, "tm_totriemrf", 0, "tm_scorpo", "N", _
                                "tm_valuta", 0, "tm_datdoc", New Date(2026, 3, 1)}
        Tm(strDitta, "F", 2, oRic)
        ' 950 paid plus 50 written off equals the 1000 total, so F 3 is settled.
        oRic(11) = 950
        Tm(strDitta, "F", 3, oRic)
        Dim Hlri = Function(strScorpo As String, strPrestServ As String) Scelti(strDitta, oCl.GetWhereHlri(strDitta, 0, 1001, strScorpo, "2026-03-10", strPrestServ))
        Assert.Equal({"2"}, Hlri("N", "N"))
        ' Type 2 has tb_prestserv "N", so asking for services finds nothing.
        Assert.Empty(Hlri("N", "S"))
        ' The receipts have tm_scorpo "N", so asking for "S" finds nothing.
        Assert.Empty(Hlri("S", "N"))
    End Sub

    <Fact>
    Public Sub SpeseDIncassoSoloSullaPrimaFatturaDelMese()
        Dim strDitta As String = NuovaDitta()
        ' Customer 1001 has A 1 on 31 March and B 2 on 2 April.
        Tm(strDitta, "A", 1, "tm_conto", 1001, "tm_datdoc", New Date(2026, 3, 31))
        Tm(strDitta, "B", 2, "tm_conto", 1001, "tm_datdoc", New Date(2026, 4, 2))
        Dim oCl As CLDVEBOLL = NuovaClasse()

        ' A 1 falls within March, so the check is true.
        Assert.True(oCl.CheckAltriDocNelMese_SpeseIncSoloSuPrimaFatt(strDitta, 1001, "2026-03-01", "2026-03-31"))
        ' B 2 is dated within the April range, yet the expected result is False.
        Assert.False(oCl.CheckAltriDocNelMese_SpeseIncSoloSuPrimaFatt(strDitta, 1001, "2026-04-01", "2026-04-30"))
        ' Customer 1002 has no documents.
        Assert.False(oCl.CheckAltriDocNelMese_SpeseIncSoloSuPrimaFatt(strDitta, 1002, "2026-03-01", "2026-03-31"))
    End Sub

    ''' <summary>Series F of type D writes on a register of notional invoices, series G on another.</summary>
    Private Shared Sub SerieFigurativa(ByVal strDitta As String, ByVal strSerie As String, ByVal nReg As Integer, ByVal strFtfig As String)
        ' Ties series strSerie of type D in 2026 to register nReg of kind V.
        Inserisci("tabnuma", "codditt", strDitta, "tb_numtipo", "D", "tb_numserie", strSerie, "tb_numcodl", 2026, "tb_numval", nReg, "tb_numflag", "V")
        ' tb_ftfig on the register row decides whether the series counts as notional, as the
        ' IsFatturaFigurativa asserts show for "S" and "N".
        Inserisci("tabduri", "codditt", strDitta, "tb_anno", 2026, "tb_utipreg", "V", "tb_unumreg", nReg, "tb_ftfig", strFtfig)
    End Sub

    <Fact>
    Public Sub FattureFigurativeESuoiCorrispettivi()
        Dim strDitta As String = NuovaDitta()
        Dim oCl As CLDVEBOLL = NuovaClasse()
        SerieFigurativa(strDitta, "F", 3, "S")
        SerieFigurativa(strDitta, "G", 4, "N")
        ' Index 5 is the tm_scorpo value and index 9 the tm_pagato value. C 5 is not invoiced, has
        ' no scorporo and is fully paid (100 of 100).
        Dim oCorr() As Object = {"tm_conto", 1001, "tm_flfatt", "N", "tm_scorpo", "N", "tm_totdoc", 100, "tm_pagato", 100}
        Tm(strDitta, "C", 5, oCorr)
        ' C 6 differs from C 5 only by scorporo "S".
        oCorr(5) = "S"
        Tm(strDitta, "C", 6, oCorr)
        ' C 7 is paid 50 of 100.
        oCorr(5) = "N" : oCorr(9) = 50
        Tm(strDitta, "C", 7, oCorr)
        ' C 8 is already invoiced on D 2026 F 1.
        Tm(strDitta, "C", 8, "tm_conto", 1001, "tm_flfatt", "S", "tm_tiporkfat", "D", "tm_annfat", 2026, "tm_alffat", "F", "tm_numfat", 1, _
           "tm_datfat", New Date(2026, 3, 10))

        Assert.True(oCl.IsFatturaFigurativa(strDitta, "D", 2026, "F"))
        Assert.False(oCl.IsFatturaFigurativa(strDitta, "D", 2026, "G"))
        ' Only C 5 qualifies. C 6 has scorporo, C 7 is half paid and C 8 is already invoiced.
        Assert.Equal({"5"}, Scelti(strDitta, oCl.GetWhereHltmFatturaFigurativa(strDitta, 1001, 2026), False))
        Assert.Equal({"6"}, Scelti(strDitta, oCl.GetWhereHltmFatturaFigurativa(strDitta, 1001, 2026, "S"), False))
        ' Invoice F 1 has C 8 attached, and invoice 2 has nothing.
        Assert.True(oCl.VerificaInEvasioneFattFigurativa(strDitta, "D", 2026, "F", 1))
        Assert.False(oCl.VerificaInEvasioneFattFigurativa(strDitta, "D", 2026, "F", 2))

        Dim ds As New DataSet
        ' The TESTA row holds only the invoice key, which is all this call is given to find the
        ' receipts.
        Riga(ds, "TESTA", "codditt", strDitta, "et_tipork", "D", "et_anno", 2026, "et_serie", "F", "et_numdoc", 1)
        Using dbConn As System.Data.Common.DbConnection = oCl.ApriDB
            Assert.True(oCl.SganciaDocConFattFigurativa(ds, dbConn))
        End Using
        Assert.False(oCl.VerificaInEvasioneFattFigurativa(strDitta, "D", 2026, "F", 1))
        ' C 8 is detached: flag N, number and year 0, type blank, and no date, which reads as 1
        ' from IS NULL.
        Assert.Equal({"N|0| |0|1"}, Righe("SELECT tm_flfatt, tm_numfat, tm_tiporkfat, tm_annfat, tm_datfat IS NULL FROM testmag WHERE codditt = '" & strDitta & "' AND tm_numdoc = 8"))
    End Sub

    <Fact>
    Public Sub DichiarazioniDIntentoSiRiapronoSenzaMovimentiContabili()
        Dim strDitta As String = NuovaDitta()
        Dim oCl As CLDVEBOLL = NuovaClasse()
        ' Three closed customer declarations; number 2 has declaration type "2".
        For Each n As Integer In {1, 2, 3}
            Inserisci("dichint", "codditt", strDitta, "di_tipo", "C", "di_anno", 2026, "di_numero", n, "di_tipodich", If(n = 2, "2", "1"), "di_chiusa", "S")
        Next
        ' Declaration 3 is already used by an accounting movement of a customer.
        Inserisci("anagra", "codditt", strDitta, "an_conto", 1001, "an_tipo", "C")
        ' A general-ledger movement of customer 1001 refers to declaration 3.
        Inserisci("prinot", "codditt", strDitta, "pn_conto", 1001, "pn_dianno", 2026, "pn_dinumero", 3)

        ' A type C declaration exists for 2026/1, and no type F does.
        Assert.True(oCl.TestDichint(strDitta, "C", 2026, 1))
        Assert.False(oCl.TestDichint(strDitta, "F", 2026, 1))
        Using dbConn As System.Data.Common.DbConnection = oCl.ApriDB
            For Each n As Integer In {1, 2, 3}
                ' The call reports True for all three, even for those it leaves closed.
                Assert.True(oCl.GestisciFlagChiusura("C", strDitta, "C", 2026, n, dbConn))
            Next
        End Using
        ' Only declaration 1 is reopened. Number 2 (type "2") and number 3 (used by the movement)
        ' stay closed.
        Assert.Equal({"1|N", "2|S", "3|S"}, Righe("SELECT di_numero, di_chiusa FROM dichint WHERE codditt = '" & strDitta & "' ORDER BY di_numero"))
    End Sub

    <Fact>
    Public Sub IntraContabilitaAnaliticaGiftCardEPunti()
        Dim strDitta As String = NuovaDitta()
        Dim oCl As CLDVEBOLL = NuovaClasse()
        ' Only A 1 has intra data.
        Inserisci("intrac", Chiave("ik_tm", strDitta, "A", 1))
        ' A 1's analytic line has register number 0, while A 2's has 9.
        Inserisci("priana2", Chiave("pa2_mm", strDitta, "A", 1).Concat({"pa2_progr", 1, "pa2_numreg", 0}).ToArray)
        Inserisci("priana2", Chiave("pa2_mm", strDitta, "A", 2).Concat({"pa2_progr", 2, "pa2_numreg", 9}).ToArray)
        ' A 1 has a gift-card movement and A 2 a points movement.
        Inserisci("movgift", Chiave("mg_", strDitta, "A", 1))
        Inserisci("movpunti", Chiave("mp_", strDitta, "A", 2))

        Assert.Equal({True, False}, {1, 2}.Select(Function(n) oCl.CheckDatiIntra(strDitta, "A", 2026, " ", n)))
        ' Only a line already registered in general accounting counts.
        Assert.Equal({False, True}, {1, 2}.Select(Function(n) oCl.TestCa2InCG(strDitta, "A", 2026, " ", n)))
        ' True: free of movements.
        Assert.Equal({False, True}, {1, 2}.Select(Function(n) oCl.VerificaMovimentoGiftCard(strDitta, "A", 2026, " ", n)))
        ' As with gift cards, True means no movement: A 1 has no points row, A 2 has one.
        Assert.Equal({True, False}, {1, 2}.Select(Function(n) oCl.VerificaMovimentoPunti(strDitta, "A", 2026, " ", n)))
    End Sub

    <Fact>
    Public Sub UnCaricoConsumatoDaUnoScaricoNonSiPuoAnnullare()
        Dim strDitta As String = NuovaDitta()
        Dim oCl As CLDVEBOLL = NuovaClasse()
        ' Here warehouse 1 carries flag "S".
        Inserisci("tabmaga", "codditt", strDitta, "tb_codmaga", 1, "tb_flclavo", "S")
        Dim dsCar As DataSet = Documento(strDitta, "B", 1)
        Linea(dsCar, 1, 1, Causale(strDitta, 1, "C"), 10D)
        ' The load B 1 links to itself with carscar 1 for 10 units of ART.
        Riga(dsCar, "MOVCLA", Cla(strDitta, "B", 1, "B", 1, 10D, 1, "ART"))
        Dim strError As String = ""
        Dim dtt As DataTable = Nothing, dttMm As DataTable = Nothing, dttT As DataTable = Nothing
        ' Joins the first two output tables of the cancellation check, the ones that hold the
        ' blocking documents.
        Dim Blocchi = Function() As String()
                          oCl.CheckCancelDocRiga_Ctolavoro(strDitta, "B", 2026, " ", 1, 0, dtt, dttMm, dttT)
                          Return Testo(dtt).Concat(Testo(dttMm)).ToArray
                      End Function

        ' strError is passed as the assert message, so a failed save shows its reason.
        Assert.True(Salva(dsCar, "N", strError), strError)
        ' The load only links itself.
        Assert.Empty(Blocchi())

        Dim dsSca As DataSet = Documento(strDitta, "M", 1)
        Linea(dsSca, 1, 1, Causale(strDitta, -1), 4D, "ec_cltipo", "B", "ec_clanno", 2026, "ec_clserie", " ", "ec_clnum", 1, "ec_clriga", 1)
        ' A matching movcla row records the take with carscar -1.
        Riga(dsSca, "MOVCLA", Cla(strDitta, "B", 1, "M", 1, 4D, -1, "ART"))
        Assert.True(Salva(dsSca, "N", strError), strError)

        Assert.Equal({"M|2026| |1|1", "M|2026| |1|1"}, Blocchi())
        Dim dtt4 As DataTable = Nothing
        oCl.CheckCancelDocRiga_movcla(strDitta, "B", 2026, " ", 1, 1, dtt)
        oCl.CheckCancelDocRiga_movcla2(strDitta, "B", 2026, " ", 1, 0, dttMm)
        oCl.CheckScaricoMovcla(strDitta, "B", 2026, " ", 1, 1, dttT)
        oCl.CheckScaricoMovcla1(strDitta, "B", 2026, " ", 1, 1, dtt4)
        ' Each of the four checks on the load finds exactly the one taking row.
        Assert.Equal({1, 1, 1, 1}, {dtt, dttMm, dttT, dtt4}.Select(Function(t) t.Rows.Count))
        ' The unload itself stays free to cancel.
        oCl.CheckCancelDocRiga_movcla(strDitta, "M", 2026, " ", 1, 0, dtt)
        ' The same checks on M 1 find nothing, since no document takes from the unload.
        oCl.CheckCancelDocRiga_movcla2(strDitta, "M", 2026, " ", 1, 0, dttMm)
        oCl.CheckScaricoMovcla1(strDitta, "M", 2026, " ", 1, 1, dttT)
        Assert.Equal({0, 0, 0}, {dtt, dttMm, dttT}.Select(Function(t) t.Rows.Count))
    End Sub

    <Fact>
    Public Sub FatturaFigurativaSalvataEvadeICorrispettiviECancellataLiSgancia()
        Dim strDitta As String = NuovaDitta()
        ' Type D numbers on A's numbering, so its tabnuma row only ties the series to its register.
        SerieFigurativa(strDitta, " ", 3, "S")
        ' C 5 is a receipt not yet invoiced that the invoice will take up.
        Tm(strDitta, "C", 5, "tm_conto", 1001, "tm_flfatt", "N")
        Dim ds As DataSet = Documento(strDitta, "D", 1)
        Linea(ds, 1, 1, Causale(strDitta, 0), 1D)
        ds.Tables("CORPO").Rows(0)!xx_rifcorr = "C|2026| |5|1"
        Dim strError As String = ""
        Dim strCorr As String = "SELECT tm_flfatt, tm_tiporkfat, tm_annfat, tm_numfat, tm_datfat FROM testmag WHERE codditt = '" & strDitta & "' AND tm_tipork = 'C'"

        Assert.True(Salva(ds, "N", strError), strError)
        ' After the save, C 5 is marked invoiced on D 2026 number 1, dated 10 March. The date is
        ' compared in invariant form because Righe converts with the invariant culture.
        Assert.Equal({"S|D|2026|1|" & New Date(2026, 3, 10).ToString(CultureInfo.InvariantCulture)}, Righe(strCorr))
        Assert.True(NuovaClasse().VerificaInEvasioneFattFigurativa(strDitta, "D", 2026, " ", 1))

        ' Saving the same data set with state "D" cancels the invoice.
        Assert.True(NuovaClasse().SalvaDocumento(ds, "D", False, False, False, False, New Date(2026, 1, 1), False, False, strError), strError)
        ' C 5 is back to N, blank type, year and number 0, and a null date, which shows as an
        ' empty string.
        Assert.Equal({"N| |0|0|"}, Righe(strCorr))
        ' No type D header is left for the company.
        Assert.Equal(0, Conta(strDitta, "testmag", " AND tm_tipork = 'D'"))
    End Sub

    <Fact>
    Public Sub IlSalvataggioChiudeLaDichiarazioneDIntentoSoloSeRichiesto()
        Dim strDitta As String = NuovaDitta()
        ' Declaration 4 is open. It is the company's only dichint row, which is why Chiusa can
        ' read row 0.
        Inserisci("dichint", "codditt", strDitta, "di_tipo", "C", "di_anno", 2026, "di_numero", 4, "di_tipodich", "1", "di_chiusa", "N")
        Dim strError As String = ""
        Dim Chiusa = Function() CStr(Leggi("SELECT di_chiusa FROM dichint WHERE codditt = '" & strDitta & "'").Rows(0)(0))
        ' Each document is of kind C and names declaration 2026/4 in TESTAC.
        Dim Doc = Function(n As Integer) As DataSet
                      Dim ds As DataSet = Documento(strDitta, "B", n)
                      ds.Tables("TESTA").Rows(0)!xx_tipo = "C"
                      ds.Tables("TESTAC").Rows(0)!tm_dianno = 2026
                      ds.Tables("TESTAC").Rows(0)!tm_dinumero = 4
                      Return ds
                  End Function

        ' The shorter overloads pass bModDII and bCollegaMG_DI as False.
        Assert.True(Salva(Doc(1), "N", strError), strError)
        ' A save through the short overload leaves the declaration open.
        Assert.Equal("N", Chiusa())
        ' The last two flags are True, and after this save the declaration is closed.
        Assert.True(NuovaClasse().SalvaDocumento(Doc(2), "N", False, False, False, False, New Date(2026, 1, 1), False, False, strError, _
                                                 False, False, False, "", False, True, True), strError)
        Assert.Equal("S", Chiusa())
        ' Both saved documents keep the reference to declaration 4.
        Assert.Equal(2, Conta(strDitta, "testmagc", " AND tm_dianno = 2026 AND tm_dinumero = 4"))
    End Sub

End Class
