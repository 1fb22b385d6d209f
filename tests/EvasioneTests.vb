''' <summary>Reading orders and notes to fulfil them, residual quantities, change detection, blocked fulfilment.</summary>
Public Class EvasioneTests

    ''' <summary>
    ''' Fixed timestamp, 1 March 2026 at 10:00. It is stored as ultagg on source lines and used as
    ''' the loaded timestamp that the checks compare against.
    ''' </summary>
    Private Shared ReadOnly dtAgg As New Date(2026, 3, 1, 10, 0, 0)

    ''' <summary>One line of movord (keyed mo_numord), movmag or movprb, in 2026 with a blank series.</summary>
    Private Shared Sub Riga(ByVal strTabella As String, ByVal strDitta As String, ByVal strTipo As String, ByVal lNum As Integer, _
                            ByVal nRiga As Integer, ByVal ParamArray oAltri() As Object)
        ' The prefix is mo_ for movord and mm_ for the other tables. The number column is
        ' mo_numord or mm_numdoc, and the extra name/value pairs follow the key.
        Dim strPref As String = IIf(strTabella = "movord", "mo_", "mm_").ToString
        Inserisci(strTabella, New Object() {"codditt", strDitta, strPref & "tipork", strTipo, strPref & "anno", 2026, strPref & "serie", " ", _
                  IIf(strPref = "mo_", "mo_numord", "mm_numdoc"), lNum, strPref & "riga", nRiga}.Concat(oAltri).ToArray)
    End Sub

    ''' <summary>
    ''' Order header, always of type O in 2026 with a blank series.
    ''' </summary>
    Private Shared Sub Testord(ByVal strDitta As String, ByVal lNum As Integer, ByVal ParamArray oAltri() As Object)
        Inserisci("testord", New Object() {"codditt", strDitta, "td_tipork", "O", "td_anno", 2026, "td_serie", " ", "td_numord", lNum}.Concat(oAltri).ToArray)
    End Sub

    ''' <summary>Document lines linked by ec_&lt;strLink&gt;* to a source line, with its loaded timestamp.</summary>
    Private Shared Function Corpo(ByVal strLink As String, ByVal strUltagg As String) As DataTable
        ' Column order matters to the Rows.Add calls: type and series as strings, then year,
        ' number and line as Integer, then the timestamp.
        Dim dtt As New DataTable
        dtt.Columns.Add("ec_" & strLink & "tipo")
        dtt.Columns.Add("ec_" & strLink & "serie")
        For Each strCol As String In {"anno", "num", "riga"}
            dtt.Columns.Add("ec_" & strLink & strCol, GetType(Integer))
        Next
        dtt.Columns.Add(strUltagg, GetType(Date))
        Return dtt
    End Function

    ''' <summary>60 lines of document 1 stamped dtAgg but line 54, changed since; the last four have no loaded timestamp.</summary>
    Private Shared Function SessantaRighe(ByVal strTabella As String, ByVal strDitta As String, ByVal strTipo As String, _
                                          ByVal strLink As String, ByVal strUltagg As String) As DataTable
        Dim dttEc As DataTable = Corpo(strLink, strUltagg)
        For n As Integer = 1 To 60
            Riga(strTabella, strDitta, strTipo, 1, n, IIf(strTabella = "movord", "mo_", "mm_").ToString & "ultagg", IIf(n = 54, dtAgg.AddMinutes(1), dtAgg))
            dttEc.Rows.Add(strTipo, " ", 2026, 1, n, IIf(n > 56, DBNull.Value, dtAgg))
        Next
        Return dttEc
    End Function

    ''' <summary>
    ''' Values of one column as integers, in row order, for comparing with the expected arrays.
    ''' </summary>
    Private Shared Function Colonna(ByVal dtt As DataTable, ByVal strCol As String) As Integer()
        Return dtt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r(strCol))).ToArray
    End Function

    <Fact>
    Public Sub GetTestmagEGetTestordLeggonoLaTestata()
        Dim strDitta As String = NuovaDitta()
        Inserisci("testmag", "codditt", strDitta, "tm_tipork", "B", "tm_anno", 2026, "tm_serie", " ", "tm_numdoc", 1, "tm_conto", 77)
        Testord(strDitta, 1, "td_conto", 88)
        Dim oCl As CLDVEBOLL = NuovaClasse()
        Dim dtt As DataTable = Nothing

        ' Both calls refill the same variable, first with the testmag header and then with the
        ' testord one.
        Assert.True(oCl.GetTestmag(strDitta, "B", 2026, " ", 1, dtt))
        Assert.Equal(77, CInt(dtt.Rows(0)!tm_conto))
        Assert.True(oCl.GetTestord(strDitta, "O", 2026, " ", 1, dtt))
        Assert.Equal(88, CInt(dtt.Rows(0)!td_conto))
    End Sub

    <Fact>
    Public Sub GetMovordLasciaFuoriLeRigheEvaseAncheNelleTaglie()
        Dim strDitta As String = NuovaDitta()
        Inserisci("artico", "codditt", strDitta, "ar_codart", "ART")
        Riga("movord", strDitta, "O", 1, 1, "mo_codart", "ART")
        Riga("movord", strDitta, "O", 1, 2, "mo_codart", "ART", "mo_flevas", "S")
        Riga("movord", strDitta, "O", 1, 3, "mo_codart", "ART")
        For n As Integer = 1 To 2
            Inserisci("movordtc", "codditt", strDitta, "mo_tipork", "O", "mo_anno", 2026, "mo_serie", " ", "mo_numord", 1, "mo_riga", n, "mo_quant01", 4)
        Next
        Dim dtt As DataTable = Nothing
        Dim dttTc As DataTable = Nothing

        Assert.True(NuovaClasse().GetMovord(strDitta, "O", 2026, " ", 1, 0, dtt, dttTc))
        Assert.Equal({1, 3}, Colonna(dtt, "mo_riga"))
        Assert.Equal({1}, Colonna(dttTc, "mo_riga"))

        NuovaClasse().GetMovord(strDitta, "O", 2026, " ", 1, 3, dtt, dttTc)
        Assert.Equal({3}, Colonna(dtt, "mo_riga"))
        Assert.Equal(0, dttTc.Rows.Count)
    End Sub

    <Fact>
    Public Sub GetMovordYLeggeRigheFiglieEAttivitaDellaMadre()
        Dim strDitta As String = NuovaDitta()
        Inserisci("artico", "codditt", strDitta, "ar_codart", "ART")
        Riga("movord", strDitta, "Y", 1, 1, "mo_codart", "ART")
        Riga("movord", strDitta, "Y", 1, 2, "mo_codart", "ART", "mo_rigaor", 1)
        Riga("movord", strDitta, "Y", 1, 3, "mo_codart", "ART", "mo_rigaor", 1, "mo_flevas", "S")
        Riga("movord", strDitta, "Y", 1, 4, "mo_codart", "ART", "mo_rigaor", 2)
        For Each nFase As Integer In {2, 1}
            Inserisci("attivit", "codditt", strDitta, "at_tipork", "H", "at_anno", 2026, "at_serie", " ", "at_numord", 1, "at_riga", 1, "at_fase", nFase)
        Next
        Dim dtt As DataTable = Nothing
        Dim dttLav As DataTable = Nothing

        Assert.True(NuovaClasse().GetMovordY(strDitta, "Y", 2026, " ", 1, 1, dtt, dttLav))
        Assert.Equal({2}, Colonna(dtt, "mo_riga"))
        Assert.Equal({1, 2}, Colonna(dttLav, "at_fase"))
    End Sub

    <Fact>
    Public Sub GetRigaOrdineDaEvadereLikeHLMOConResiduoETestata()
        Dim strDitta As String = NuovaDitta()
        Testord(strDitta, 1, "td_conto", 5, "td_codagen", 3)
        Inserisci("anagra", "codditt", strDitta, "an_conto", 5, "an_descr1", "Cliente")
        Inserisci("tabcage", "codditt", strDitta, "tb_codcage", 3, "tb_descage", "Rossi")
        Inserisci("artico", "codditt", strDitta, "ar_codart", "ART", "ar_codtagl", 7)
        Riga("movord", strDitta, "O", 1, 1, "mo_codart", "ART", "mo_quant", 10, "mo_quaeva", 4)
        Dim dtt As DataTable = Nothing

        ' The residual is 10 - 4 = 6. The row also carries the header's account 5, the description
        ' from anagra, the one from tabcage, and ar_codtagl 7 from artico.
        Assert.True(NuovaClasse().GetRigaOrdineDaEvadereLikeHLMO(strDitta, "O", 2026, " ", 1, 1, dtt))
        Assert.Equal(1, dtt.Rows.Count)
        Assert.Equal(6D, CDec(dtt.Rows(0)!xx_quadaeva))
        Assert.Equal(5, CInt(dtt.Rows(0)!xx_conto))
        Assert.Equal("Cliente|Rossi|7", CStr(dtt.Rows(0)!xx_desconto & "|" & dtt.Rows(0)!xx_desagente & "|" & dtt.Rows(0)!xx_codtagl))
    End Sub

    <Fact>
    Public Sub GetMovordValoremmQuantTogliePerHIlValoreCollegato()
        Dim strDitta As String = NuovaDitta()
        Riga("movord", strDitta, "H", 1, 1, "mo_colli", 2, "mo_unmis", "PZ", "mo_quant", 10, "mo_valoremm", 1000)
        For Each n As Integer In {300, 200}
            Riga("movord", strDitta, "H", 2, n, "mo_valoremm", n, "mo_tiporkor", "H", "mo_annoor", 2026, "mo_serieor", " ", "mo_numordor", 1, "mo_rigaor", 1)
        Next
        Dim dQta, dColli, dValore As Decimal
        Dim strUnmis As String = ""

        ' Quantity, packages and unit come from the line itself. The value is 1000 - 300 - 200 =
        ' 500.
        Assert.True(NuovaClasse().GetMovordValoremmQuant(strDitta, "H", 2026, " ", 1, 1, dQta, dColli, strUnmis, dValore))
        Assert.Equal({10D, 2D, 500D}, {dQta, dColli, dValore})
        Assert.Equal("PZ", strUnmis)

        ' As type O nothing matches the H line, so every output is zero or empty.
        NuovaClasse().GetMovordValoremmQuant(strDitta, "O", 2026, " ", 1, 1, dQta, dColli, strUnmis, dValore)
        Assert.Equal({0D, 0D, 0D}, {dQta, dColli, dValore})
        Assert.Equal("", strUnmis)
    End Sub

    <Fact>
    Public Sub GetOrdiniPerAutoevasioneSoloOrdiniNonSospesi()
        Dim strDitta As String = NuovaDitta()
        ' Order 1 is open for account 5, while order 2, for account 6, is suspended.
        Testord(strDitta, 1, "td_conto", 5, "td_sospeso", "N", "td_scorpo", "N")
        Testord(strDitta, 2, "td_conto", 6, "td_sospeso", "S", "td_scorpo", "N")
        Riga("movord", strDitta, "O", 1, 1, "mo_codart", "ART", "mo_flevas", "C")
        Riga("movord", strDitta, "O", 2, 1, "mo_codart", "ART", "mo_flevas", "C")
        Dim dtt As DataTable = Nothing

        ' Account 5 returns order 1. Account 6 returns no row, since its only order has td_sospeso
        ' S.
        Assert.True(NuovaClasse().GetOrdiniPerAutoevasione(strDitta, "ART", 0, 5, 0, "N", dtt))
        Assert.Equal(5, CInt(dtt.Rows(0)!td_conto))
        NuovaClasse().GetOrdiniPerAutoevasione(strDitta, "ART", 0, 6, 0, "N", dtt)
        Assert.Equal(0, dtt.Rows.Count)
    End Sub

    <Fact>
    Public Sub GetRigheMovmagMovordDaLeRigheConPrezzoDiverso()
        Dim strDitta As String = NuovaDitta()
        Riga("movord", strDitta, "O", 1, 1, "mo_prezzo", 100, "mo_scont1", 10)
        Riga("movord", strDitta, "O", 1, 2, "mo_prezzo", 50)
        For Each n As Integer In {1, 2}
            Riga("movmag", strDitta, "B", n, n, "mm_prezzo", IIf(n = 1, 90, 45), "mm_ortipo", "O", "mm_oranno", 2026, "mm_orserie", " ", "mm_ornum", 1, "mm_orriga", n)
        Next
        ' The head columns are untyped. Rows.Add hands back the new row, which is passed straight
        ' to the call.
        Dim dttT As New DataTable
        For Each strCol As String In {"et_tipork", "et_anno", "et_serie", "et_numdoc"}
            dttT.Columns.Add(strCol)
        Next
        Dim dtt As DataTable = Nothing

        Assert.True(NuovaClasse().GetRigheMovmagMovord(strDitta, dttT.Rows.Add("B", 2026, " ", 2), dtt))
        Assert.Equal({2}, Colonna(dtt, "mm_riga"))
        Assert.Equal({45D, 50D}, {CDec(dtt.Rows(0)!PrezzoDoc), CDec(dtt.Rows(0)!PrezzoOrd)})
        ' Delivery 1's price of 90 equals 100 less 10, so no line differs and the call returns
        ' False.
        Assert.False(NuovaClasse().GetRigheMovmagMovord(strDitta, dttT.Rows.Add("B", 2026, " ", 1), dtt))
    End Sub

    <Fact>
    Public Sub GetPrezzoNettoDaValoreEQuantitaPerMovmagEMovprb()
        Dim strDitta As String = NuovaDitta()
        Riga("movmag", strDitta, "B", 1, 1, "mm_quant", 30, "mm_valore", 150, "mm_perqta", 100)
        Riga("movmag", strDitta, "B", 1, 2, "mm_quant", 0, "mm_valore", 150, "mm_perqta", 1)
        Riga("movprb", strDitta, "W", 1, 1, "mm_quant", 3, "mm_valore", 10, "mm_perqta", 1)

        Assert.Equal(500D, NuovaClasse().GetPrezzoNetto(strDitta, "B", 2026, " ", 1, 1))
        Assert.Equal(0D, NuovaClasse().GetPrezzoNetto(strDitta, "B", 2026, " ", 1, 2))
        Assert.Equal(3.33D, NuovaClasse().GetPrezzoNetto(strDitta, "W", 2026, " ", 1, 1))
    End Sub

    <Fact>
    Public Sub ScriviMotransPerCreaNotaScriveLeRigheConLIstanza()
        Dim strDitta As String = NuovaDitta()
        Dim dttEc As New DataTable
        ' The Rows.Add calls follow the column order: the five string columns first, then the five
        ' Decimal ones.
        For Each strCol As String In {"codditt", "ec_tipork", "ec_serie", "ec_codart", "xxo_flevasass"}
            dttEc.Columns.Add(strCol)
        Next
        For Each strCol As String In {"ec_anno", "ec_numdoc", "ec_riga", "ec_quant", "xxo_qtadaass"}
            dttEc.Columns.Add(strCol, GetType(Decimal))
        Next
        dttEc.Rows.Add(strDitta, "B", " ", "ART", "S", 2026, 9, 1, 5, 2)
        dttEc.Rows.Add(strDitta, "B", " ", "ART2", "N", 2026, 9, 2, 1, 0)

        ' Each row becomes a motrans row under instid 42, with the line, article, flag and
        ' quantity to assign copied across.
        Assert.True(NuovaClasse().ScriviMotransPerCreaNota(strDitta, 42, dttEc))
        Dim dtt As DataTable = Leggi("SELECT * FROM motrans WHERE codditt = '" & strDitta & "' AND instid = 42 ORDER BY mm_riga")
        Assert.Equal({1, 2}, Colonna(dtt, "mm_riga"))
        ' mm_numdoc is stored as 0, although the source row carries number 9.
        Assert.Equal("ART|S|0", CStr(dtt.Rows(0)!mm_codart & "|" & dtt.Rows(0)!mm_flevasass & "|" & dtt.Rows(0)!mm_numdoc))
        Assert.Equal(2D, CDec(dtt.Rows(0)!mm_qtadaass))
        ' The rows were in the Added state before the call, so a null GetChanges means the call
        ' leaves no pending changes on the table.
        Assert.Null(dttEc.GetChanges)
    End Sub

    <Fact>
    Public Sub GetQuaevaORDResiduoDiRigaEvasaInParteEQuotaDelDocumento()
        Dim strDitta As String = NuovaDitta()
        ' Order line: quantity 10 with mo_quaeva 4 and mo_quapre 2, and packages 5 with mo_coleva
        ' 2 and mo_colpre 1.
        Riga("movord", strDitta, "O", 1, 1, "mo_quant", 10, "mo_quaeva", 4, "mo_quapre", 2, "mo_colli", 5, "mo_coleva", 2, "mo_colpre", 1)
        Dim oLink() As Object = {"mm_ortipo", "O", "mm_oranno", 2026, "mm_orserie", " ", "mm_ornum", 1, "mm_orriga", 1}
        ' Delivery 1 draws 3 + 1 from the line over two lines. Delivery 2 and note W 1 draw 5 and
        ' 2 more.
        Riga("movmag", strDitta, "B", 1, 1, oLink.Concat({"mm_quant", 3, "mm_qtadisimp", 3, "mm_valdisimp", 30}).ToArray)
        Riga("movmag", strDitta, "B", 1, 2, oLink.Concat({"mm_quant", 1, "mm_qtadisimp", 1, "mm_valdisimp", 10}).ToArray)
        Riga("movmag", strDitta, "B", 2, 1, oLink.Concat({"mm_quant", 5}).ToArray)
        Riga("movprb", strDitta, "W", 1, 1, oLink.Concat({"mm_quant", 2}).ToArray)
        Dim dQta, dQtaDis, dColDis, dValDis As Decimal
        Dim dtt As DataTable = Nothing

        ' For B the residual leaves mo_quapre and mo_colpre out: 10 - 4 = 6 and 5 - 2 = 3.
        ' Delivery 1's share is 3 + 1 = 4 in quantity and in mm_qtadisimp, 0 packages, and 30 + 10
        ' = 40 in value.
        Assert.True(NuovaClasse().GetQuaevaORD(strDitta, "B", 2026, " ", 1, "O", 2026, " ", 1, 1, dQta, dQtaDis, dColDis, dValDis, dtt))
        Assert.Equal({6D, 3D}, {CDec(dtt.Rows(0)!QuaDiff), CDec(dtt.Rows(0)!ColDiff)})
        Assert.Equal({4D, 4D, 0D, 40D}, {dQta, dQtaDis, dColDis, dValDis})

        ' For W those are subtracted as well: 10 - 4 - 2 = 4 and 5 - 2 - 1 = 2. The note's own
        ' share is 2.
        NuovaClasse().GetQuaevaORD(strDitta, "W", 2026, " ", 1, "O", 2026, " ", 1, 1, dQta, dQtaDis, dColDis, dValDis, dtt)
        Assert.Equal({4D, 2D}, {CDec(dtt.Rows(0)!QuaDiff), CDec(dtt.Rows(0)!ColDiff)})
        Assert.Equal(2D, dQta)
    End Sub

    <Fact>
    Public Sub GetQuaevaNOTAResiduoEQuotaDelDocumento()
        Dim strDitta As String = NuovaDitta()
        ' Note line: quantity 8 with mm_nprquaeva 5, and 4 packages with mm_nprcoleva 1. Delivery
        ' 1 draws 2 from it through the np columns.
        Riga("movprb", strDitta, "W", 1, 1, "mm_quant", 8, "mm_nprquaeva", 5, "mm_colli", 4, "mm_nprcoleva", 1)
        Riga("movmag", strDitta, "B", 1, 1, "mm_quant", 2, "mm_npqtadis", 2, "mm_npvaldis", 20, _
             "mm_nptipo", "W", "mm_npanno", 2026, "mm_npserie", " ", "mm_npnum", 1, "mm_npriga", 1)
        Dim dQta, dQtaDis, dColDis, dValDis As Decimal
        Dim dtt As DataTable = Nothing

        ' The residual is 8 - 5 = 3 and 4 - 1 = 3. The delivery's share is 2 in quantity and
        ' mm_npqtadis, 0 packages, and 20 in value.
        Assert.True(NuovaClasse().GetQuaevaNOTA(strDitta, "B", 2026, " ", 1, "W", 2026, " ", 1, 1, dQta, dQtaDis, dColDis, dValDis, dtt))
        Assert.Equal({3D, 3D}, {CDec(dtt.Rows(0)!QuaDiff), CDec(dtt.Rows(0)!ColDiff)})
        Assert.Equal({2D, 2D, 0D, 20D}, {dQta, dQtaDis, dColDis, dValDis})
    End Sub

    <Fact>
    Public Sub GetValevaAccontiResiduoEQuotaDelDocumento()
        Dim strDitta As String = NuovaDitta()
        ' Type A document with tm_totmerce 1000 and tm_totacceva 400, and 10 and 4 in the v
        ' columns. Two lines of delivery 1 draw 100 and 200, and 1 and 2, from it.
        Inserisci("testmag", "codditt", strDitta, "tm_tipork", "A", "tm_anno", 2026, "tm_serie", " ", "tm_numdoc", 1, _
                  "tm_totmerce", 1000, "tm_totacceva", 400, "tm_totmercev", 10, "tm_totaccevav", 4)
        For Each n As Integer In {1, 2}
            Riga("movmag", strDitta, "B", 1, n, "mm_valore", n * 100, "mm_valorev", n, "mm_actipo", "A", "mm_acanno", 2026, "mm_acserie", " ", "mm_acnum", 1)
        Next
        Dim dOld, dOldv As Decimal
        Dim dtt As DataTable = Nothing

        ' The residual is 1000 - 400 = 600 and 10 - 4 = 6. Delivery 1's share is 100 + 200 = 300
        ' and 1 + 2 = 3.
        Assert.True(NuovaClasse().GetValevaAcconti(strDitta, "B", 2026, " ", 1, "A", 2026, " ", 1, dtt, dOld, dOldv))
        Assert.Equal({600D, 6D}, {CDec(dtt.Rows(0)!Resid), CDec(dtt.Rows(0)!Residv)})
        Assert.Equal({300D, 3D}, {dOld, dOldv})
    End Sub

    <Fact>
    Public Sub GetTimeStampTestmagLeggeTestmagOTestprb()
        Dim strDitta As String = NuovaDitta()
        Inserisci("testmag", "codditt", strDitta, "tm_tipork", "B", "tm_anno", 2026, "tm_serie", " ", "tm_numdoc", 1, "tm_ultagg", dtAgg)
        Inserisci("testprb", "codditt", strDitta, "tm_tipork", "W", "tm_anno", 2026, "tm_serie", " ", "tm_numdoc", 1, "tm_ultagg", dtAgg.AddDays(1))

        Assert.Equal(dtAgg, NuovaClasse().GetTimeStampTestmag(strDitta, "B", 2026, " ", 1))
        Assert.Equal(dtAgg.AddDays(1), NuovaClasse().GetTimeStampTestmag(strDitta, "W", 2026, " ", 1))
        Assert.Equal(New Date(1900, 1, 1), NuovaClasse().GetTimeStampTestmag(strDitta, "B", 2026, " ", 2))
    End Sub

    <Fact>
    Public Sub GetTimeStampTestmagOrdinVedeLaRigaCambiataDaAltriNonLIntatta()
        Dim strDitta As String = NuovaDitta()
        Inserisci("artico", "codditt", strDitta, "ar_codart", "ART")
        For Each n As Integer In {1, 2}
            Riga("movord", strDitta, "O", 1, n, "mo_codart", "ART", "mo_ultagg", dtAgg)
        Next
        Dim dttOrd As DataTable = Nothing
        NuovaClasse().GetMovord(strDitta, "O", 2026, " ", 1, 0, dttOrd, Nothing)
        Dim dttEc As DataTable = Corpo("or", "xxo_orultagg")
        For Each dtr As DataRow In dttOrd.Rows
            dttEc.Rows.Add("O", " ", 2026, 1, dtr!mo_riga, dtr!mo_ultagg)
        Next
        ' The loaded stamps, taken from GetMovord, still match the stored ones, so the check
        ' passes.
        Assert.True(NuovaClasse().GetTimeStampTestmagOrdin(strDitta, dttEc, New DataTable))

        NuovaClasse().Execute("UPDATE movord SET mo_ultagg = '2026-03-01T10:00:04' WHERE codditt = '" & strDitta & "' AND mo_riga = 2")
        ' The stored stamp now differs from the loaded one, so the check fails.
        Assert.False(NuovaClasse().GetTimeStampTestmagOrdin(strDitta, dttEc, New DataTable))
        dttEc.Rows.RemoveAt(1)
        ' Dropping the second loaded row leaves only a matching line, and the check passes again.
        Assert.True(NuovaClasse().GetTimeStampTestmagOrdin(strDitta, dttEc, New DataTable))
        ' Checked in passes of 50: the changed line is in the second, which ends on lines with no timestamp.
        Assert.False(NuovaClasse().GetTimeStampTestmagOrdin(strDitta, SessantaRighe("movord", strDitta, "Q", "or", "xxo_orultagg"), New DataTable))
    End Sub

    <Fact>
    Public Sub GetTimeStampTestmagNotePrelVedeLaRigaDellaNotaCambiata()
        Dim strDitta As String = NuovaDitta()
        Riga("movprb", strDitta, "W", 1, 1, "mm_ultagg", dtAgg)
        Dim dttEc As DataTable = Corpo("np", "xxo_npultagg")
        ' With the loaded stamp two seconds after the stored one, the check passes.
        dttEc.Rows.Add("W", " ", 2026, 1, 1, dtAgg.AddSeconds(2))

        Assert.True(NuovaClasse().GetTimeStampTestmagNotePrel(strDitta, dttEc, New DataTable))
        ' With the loaded stamp four seconds before the stored one, the check fails.
        dttEc.Rows(0)!xxo_npultagg = dtAgg.AddSeconds(-4)
        Assert.False(NuovaClasse().GetTimeStampTestmagNotePrel(strDitta, dttEc, New DataTable))
        ' Every line of the note is compared, in passes of 50.
        Assert.False(NuovaClasse().GetTimeStampTestmagNotePrel(strDitta, SessantaRighe("movprb", strDitta, "X", "np", "xxo_npultagg"), New DataTable))
    End Sub

    <Fact>
    Public Sub GetTimeStampTestmagRicFiscDaLaTestataCambiata()
        Dim strDitta As String = NuovaDitta()
        Inserisci("testmag", "codditt", strDitta, "tm_tipork", "R", "tm_anno", 2026, "tm_serie", " ", "tm_numdoc", 1, "tm_ultagg", dtAgg)
        Dim dttEc As DataTable = Corpo("pr", "xxo_orultagg")
        dttEc.Rows.Add("R", " ", 2026, 1, 1, dtAgg.AddSeconds(3))
        Dim dtt As DataTable = Nothing

        ' With the loaded stamp three seconds after the header's, the call returns True and no
        ' rows.
        Assert.True(NuovaClasse().GetTimeStampTestmagRicFisc(strDitta, dttEc, dtt))
        Assert.Equal(0, dtt.Rows.Count)
        ' With the loaded stamp a minute before, the header comes back in dtt as number 1.
        dttEc.Rows(0)!xxo_orultagg = dtAgg.AddMinutes(-1)
        NuovaClasse().GetTimeStampTestmagRicFisc(strDitta, dttEc, dtt)
        Assert.Equal({1}, Colonna(dtt, "tm_numdoc"))
    End Sub

    <Fact>
    Public Sub BloccaEvasioneBloccaLaRigaConNotaChiusaENonLAltra()
        Dim strDitta As String = NuovaDitta()
        For Each n As Integer In {1, 2}
            Riga("movprb", strDitta, "W", 3, n, "mm_ortipo", "O", "mm_oranno", 2026, "mm_orserie", " ", "mm_ornum", 1, "mm_orriga", n, _
                 "mm_nprflevas", IIf(n = 1, "C", " "))
        Next
        Dim dtt As DataTable = Nothing

        Assert.True(NuovaClasse().BloccaEvasione(strDitta, "O", 2026, " ", 1, 1, dtt))
        Assert.Equal({3}, Colonna(dtt, "mm_numdoc"))
        NuovaClasse().BloccaEvasione(strDitta, "O", 2026, " ", 1, 2, dtt)
        Assert.Equal(0, dtt.Rows.Count)
    End Sub

    <Fact>
    Public Sub BloccaEvasioneYGuardaLaRigaDOrigineDellaRigaY()
        Dim strDitta As String = NuovaDitta()
        For Each n As Integer In {1, 3}
            Riga("movmag", strDitta, "Y", 1, n)
            Riga("movmag", strDitta, "Y", 1, n + 1, "mm_tiporkor", "Y", "mm_annoor", 2026, "mm_serieor", " ", "mm_numdocor", 1, "mm_rigaor", n)
            Riga("movprb", strDitta, "W", 3, n, "mm_ortipo", "Y", "mm_oranno", 2026, "mm_orserie", " ", "mm_ornum", 1, "mm_orriga", n + 1, _
                 "mm_nprflevas", IIf(n = 1, "C", " "))
        Next
        Dim dtt As DataTable = Nothing

        Assert.True(NuovaClasse().BloccaEvasioneY(strDitta, "Y", 2026, " ", 1, 1, dtt))
        Assert.Equal({3}, Colonna(dtt, "mm_numdoc"))
        NuovaClasse().BloccaEvasioneY(strDitta, "Y", 2026, " ", 1, 3, dtt)
        Assert.Equal(0, dtt.Rows.Count)
    End Sub

End Class
