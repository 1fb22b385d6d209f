Imports System.Data.Common
Imports S = SytaVan.Tests.SalvaDocumentoTests

''' <summary>Changing and deleting a saved document (SalvaDocumento "U"/"D", DeleteDoc, DocStornaImportExport).</summary>
Public Class CancellaDocumentoTests

    ''' <summary>
    ''' Start-of-year date handed to DeleteDoc as its fiscal-year start when the picking-note test
    ''' calls it directly.
    ''' </summary>
    Private Shared ReadOnly dtInizio As New Date(2026, 1, 1)

    ''' <summary>
    ''' Seeds article ART in warehouse 1 with stock 10, plus one open ("C") line of order O 3 for
    ''' each quantity given, numbered from 1 and with nothing fulfilled yet; called with no
    ''' quantities, it writes only the stock row.
    ''' </summary>
    Private Shared Sub Stock(ByVal strDitta As String, ByVal ParamArray dQuant() As Decimal)
        Inserisci("artpro", "codditt", strDitta, "ap_codart", "ART", "ap_magaz", 1, "ap_fase", 0, "ap_esist", 10)
        For i As Integer = 0 To dQuant.Length - 1
            Inserisci("movord", "codditt", strDitta, "mo_tipork", "O", "mo_anno", 2026, "mo_serie", " ", "mo_numord", 3, "mo_riga", i + 1, _
                      "mo_quant", dQuant(i), "mo_quaeva", 0, "mo_flevas", "C")
        Next
    End Sub

    ''' <summary>A document that another one's reversal generated (type N, number 7), applied to stock and linked in allole.</summary>
    Private Shared Sub Collegato(ByVal strDitta As String, ByVal nCau As Integer)
        Inserisci("testmag", "codditt", strDitta, "tm_tipork", "N", "tm_anno", 2026, "tm_numdoc", 7)
        Inserisci("movmag", "codditt", strDitta, "mm_tipork", "N", "mm_anno", 2026, "mm_numdoc", 7, "mm_riga", 1, "mm_codart", "ART", _
                  "mm_magaz", 1, "mm_causale", nCau, "mm_quant", 1)
        ' After this, warehouse 1 has lost the 1 piece, which lets the delete test check that
        ' removing B 1 also puts back the stock of the linked N 7.
        NuovaClasse().Execute("bussp_bsveboll9_faggiorn2 'N', 2026, ' ', 7, 0, '20260101', 2, '" & strDitta & "'")
        ' This link row from B 1 to N 7 is what the delete tests rely on to see N 7 disappear
        ' together with B 1.
        Inserisci("allole", "codditt", strDitta, "ale_tipork", "B", "ale_anno", 2026, "ale_numdoc", 1, "ale_tiporkl", "N", "ale_annol", 2026, "ale_numdocl", 7)
    End Sub

    <Fact>
    Public Sub ModificaTogliendoUnaRigaEAggiungendoneUnaRifaGiacenzeEOrdini()
        Dim strDitta As String = NuovaDitta()
        ' A causale built with -1 takes stock out: the stock asserts below only balance when each
        ' quantity is subtracted.
        Dim nCau As Integer = S.Causale(strDitta, -1)
        Stock(strDitta, 4D)
        Dim ds As DataSet = S.Documento(strDitta, "B", 1)
        S.Linea(ds, 1, 1, nCau, 4D, Ordine("O", 1))
        S.Linea(ds, 2, 1, nCau, 3D)
        Dim strError As String = ""
        Assert.True(Salva(ds, "N", strError), strError)
        Assert.Equal({"4.000000|S"}, Tab(strDitta, "mo_quaeva, mo_flevas", "movord"))

        ' The screen drops line 1 (fulfilling the order), changes line 2, adds line 3 and moves the date.
        ds.Tables("CORPO").Rows.RemoveAt(0)
        ds.Tables("CORPO").Rows(0)!ec_quant = 1D
        S.Linea(ds, 3, 1, nCau, 5D)
        ds.Tables("TESTA").Rows(0)!et_datdoc = New Date(2026, 3, 12)
        Assert.True(Salva(ds, "U", strError), strError)

        Assert.Equal({"2|1.000000", "3|5.000000"}, Tab(strDitta, "mm_riga, mm_quant", "movmag"))
        Assert.Equal({"2", "3"}, Tab(strDitta, "km_riga", "keymag"))
        ' Stock 10 less the new quantities 1 and 5 gives 4: the old 4 and 3 were put back before
        ' the new lines were applied, not added on top.
        Assert.Equal({"4.000000"}, Tab(strDitta, "ap_esist", "artpro"))
        ' The order goes back to unfulfilled because the line that referenced it no longer exists.
        Assert.Equal({"0.000000|C"}, Tab(strDitta, "mo_quaeva, mo_flevas", "movord"))
        Assert.Equal(New Date(2026, 3, 12), CDate(Leggi("SELECT tm_datdoc FROM testmag WHERE codditt = '" & strDitta & "'").Rows(0)(0)))
        Assert.Equal(1, S.Conta(strDitta, "testmagc"))
        ' Next number is still 2: an update keeps number 1 and takes none.
        Assert.Equal(2, NuovaClasse().LegNuma(strDitta, "B", " ", 2026, False, Nothing))
        Assert.Equal(1, S.Conta(strDitta, "actlog", " AND al_operaz = 'M' AND al_descr LIKE 'Modifica DDT emesso n. 1 %'"))
    End Sub

    <Fact>
    Public Sub NuovoDaImportExportRiscriveIlDocumentoEPrendeIlNumero()
        Dim strDitta As String = NuovaDitta()
        Dim nCau As Integer = S.Causale(strDitta, -1)
        ' What the import wrote: header and line, neither numbered nor applied to stock.
        Inserisci("testmag", "codditt", strDitta, "tm_tipork", "B", "tm_anno", 2026, "tm_numdoc", 1)
        ' The imported line has quantity 9 and no causale; the asserts below expect it replaced by
        ' the screen's line with quantity 2.
        Inserisci("movmag", "codditt", strDitta, "mm_tipork", "B", "mm_anno", 2026, "mm_numdoc", 1, "mm_riga", 1, "mm_quant", 9)
        Dim ds As DataSet = S.Documento(strDitta, "B", 1)
        S.Linea(ds, 1, 1, nCau, 2D)
        Dim strError As String = ""

        Assert.True(Salva(ds, "N", strError, bNuovoDaImportExport:=True), strError)
        Assert.Equal({"1|2.000000"}, Tab(strDitta, "mm_riga, mm_quant", "movmag"))
        ' tm_conto 1001 comes from the dataset header, showing the imported header is rewritten as
        ' well.
        Assert.Equal({"1|1001"}, Tab(strDitta, "tm_numdoc, tm_conto", "testmag"))
        ' No artpro row was seeded, so the -2 shows the new line was applied to stock even though
        ' the document already existed.
        Assert.Equal({"-2.000000"}, Tab(strDitta, "ap_esist", "artpro"))
        ' Number 1 is taken as if the document were new, so the next free number is 2.
        Assert.Equal(2, NuovaClasse().LegNuma(strDitta, "B", " ", 2026, False, Nothing))
    End Sub

    <Fact>
    Public Sub CancellaConSalvaDocumentoRiportaTuttoComEra()
        Dim strDitta As String = NuovaDitta()
        Dim nCau As Integer = S.Causale(strDitta, -1)
        Stock(strDitta, 10D)
        ' Enables this tabpecs code for serial linking, which is what brings SN1 into nnmatrics on
        ' save.
        Inserisci("tabpecs", "codditt", strDitta, "tb_codpecs", 1, "tb_agganmatr", "S", "tb_agganmatrtpbf", "")
        Dim ds As DataSet = S.Documento(strDitta, "B", 1)
        ' A transfer line: 4 leave warehouse 1 and, through the second causale, enter warehouse 5.
        S.Linea(ds, 1, 1, S.Causale(strDitta, -1, " ", 1), 4D, Ordine("O", 1).Concat({"ec_magaz2", 5, "ec_causale2", S.Causale(strDitta, 1)}).ToArray)
        S.Riga(ds, "MOVCLA", "codditt", strDitta, "mc_outipo", "B", "mc_ouanno", 2026, "mc_ouserie", " ", "mc_ounum", 1, "mc_ouriga", 1)
        S.Riga(ds, "MOVCONA", "codditt", strDitta, "mma_tipork", "B", "mma_anno", 2026, "mma_serie", " ", "mma_numdoc", 1, "mma_riga", 1, "mma_rigaa", 1)
        S.Riga(ds, "MOVMATR", "codditt", strDitta, "mma_tipork", "B", "mma_anno", 2026, "mma_serie", " ", "mma_numdoc", 1, "mma_riga", 1, "mma_rigaa", 1, _
               "mma_matric", "SN1", "mma_quant", 1D)
        S.Riga(ds, "SCHETRASP", "codditt", strDitta, "sct_tipork", "B", "sct_anno", 2026, "sct_serie", " ", "sct_numdoc", 1)
        Dim strError As String = ""
        Assert.True(Salva(ds, "N", strError), strError)
        Collegato(strDitta, nCau)
        ' Warehouse 1: 10 − 4 transferred − 1 from linked N 7 = 5; warehouse 5 received 4.
        Assert.Equal({"1|5.000000", "5|4.000000"}, Tab(strDitta, "ap_magaz, ap_esist", "artpro"))
        Assert.Equal({"SN1"}, Tab(strDitta, "rl_matric", "nnmatrics"))

        ' Deleting through SalvaDocumento must undo every effect of both this document and the
        ' linked N 7.
        Assert.True(Salva(ds, "D", strError), strError)
        Assert.False(NuovaClasse().EsisteDoc(strDitta, "B", 2026, " ", 1))
        Assert.False(NuovaClasse().EsisteDoc(strDitta, "N", 2026, " ", 7))
        ' The serial shipped to the customer, never bought, leaves the register with the document.
        Assert.All({"testmag", "testmagc", "movmag", "keymag", "movcla", "movcona", "movmatr", "schetrasp", "allole", "nnmatrics", "anaext"}, _
                   Sub(t) Assert.Equal(0, S.Conta(strDitta, t)))
        ' Stock returns to 10 and 0, so both the transfer and N 7's movement were reversed.
        Assert.Equal({"1|10.000000", "5|0.000000"}, Tab(strDitta, "ap_magaz, ap_esist", "artpro"))
        Assert.Equal({"0.000000|C"}, Tab(strDitta, "mo_quaeva, mo_flevas", "movord"))
        ' Number 1 was the last one issued, so it becomes free again.
        Assert.Equal(1, NuovaClasse().LegNuma(strDitta, "B", " ", 2026, False, Nothing))
        Assert.Equal(1, S.Conta(strDitta, "actlog", " AND al_operaz = 'A' AND al_descr LIKE 'Cancella DDT emesso n. 1 %'"))
    End Sub

    <Fact>
    Public Sub DeleteDocCancellaUnaNotaDiPrelievoNellaTransazioneDelChiamante()
        Dim strDitta As String = NuovaDitta()
        ' A reservation order line of 3 that the pick note below will reserve from.
        Inserisci("movord", "codditt", strDitta, "mo_tipork", "R", "mo_anno", 2026, "mo_serie", " ", "mo_numord", 9, "mo_riga", 1, _
                  "mo_quant", 3, "mo_flevapre", "C")
        Dim ds As DataSet = S.Documento(strDitta, "W", 4)
        S.Linea(ds, 1, 1, S.Causale(strDitta, -1), 3D, "ec_ortipo", "R", "ec_oranno", 2026, "ec_orserie", " ", "ec_ornum", 9, "ec_orriga", 1)
        Dim strError As String = ""
        Assert.True(Salva(ds, "N", strError), strError)

        ' DeleteDoc is called here on its own, on a connection whose transaction the test opens
        ' and closes itself; the asserts after ChiudiTrans show the deletion was committed with
        ' it.
        Dim oCl As CLDVEBOLL = NuovaClasse()
        Dim dbConn As DbConnection = oCl.ApriDB()
        oCl.ApriTrans(dbConn)
        Assert.True(oCl.DeleteDoc("D", ds, dbConn, False, False, dtInizio, False, False))
        oCl.ChiudiTrans()
        dbConn.Close()

        Assert.Equal(0, {"testprb", "testprbc", "movprb", "keyprb"}.Sum(Function(t) S.Conta(strDitta, t)))
        ' The reserved quantity goes back to 0 and the line is open again.
        Assert.Equal({"0.000000|C"}, Tab(strDitta, "mo_quapre, mo_flevapre", "movord"))
        ' The note was the last W issued, so its number 4 is offered again.
        Assert.Equal(4, oCl.LegNuma(strDitta, "W", " ", 2026, False, Nothing))
    End Sub

    <Fact>
    Public Sub IlNumeroTornaLiberoSoloSeEraLUltimo()
        Dim strDitta As String = NuovaDitta()
        Dim oCl As CLDVEBOLL = NuovaClasse()
        Dim ds1 As DataSet = S.Documento(strDitta, "B", 1), ds2 As DataSet = S.Documento(strDitta, "B", 2)
        Dim strError As String = ""
        ' And, not AndAlso: both saves always run, taking numbers 1 and 2.
        Assert.True(Salva(ds1, "N", strError) And Salva(ds2, "N", strError), strError)

        Assert.True(Salva(ds1, "D", strError), strError)
        ' Deleting 1 while 2 exists leaves the counter at 3: a number in the middle is not given
        ' back.
        Assert.Equal(3, oCl.LegNuma(strDitta, "B", " ", 2026, False, Nothing))
        Assert.True(Salva(ds2, "D", strError), strError)
        ' Once 2 goes, the counter drops to 2 only; the gap at 1 is not filled.
        Assert.Equal(2, oCl.LegNuma(strDitta, "B", " ", 2026, False, Nothing))

        ' An invoice received, not yet posted, gives its VAT protocol number back too.
        Dim dsL As DataSet = S.Documento(strDitta, "L", 1)
        With dsL.Tables("TESTA").Rows(0)
            !et_alfpro = "X" : !et_nregiva = 2 : !et_numprot = 1
        End With
        Assert.True(Salva(dsL, "N", strError, bAggnumprot:=True), strError)
        ' With bAggnumprot the protocol counter for series "AX002" advances to 2.
        Assert.Equal(2, oCl.LegNuma(strDitta, "P", "AX002", 2026, False, Nothing))
        Assert.True(Salva(dsL, "D", strError), strError)
        ' The delete gives back both the protocol number and document number 1.
        Assert.Equal({1, 1}, {oCl.LegNuma(strDitta, "P", "AX002", 2026, False, Nothing), oCl.LegNuma(strDitta, "L", " ", 2026, False, Nothing)})
    End Sub

    <Fact>
    Public Sub CancellaIPalletDelDdtRicevutoEIlPickingDellaNota()
        Dim strDitta As String = NuovaDitta()
        Dim strError As String = ""
        Dim dsM As DataSet = S.Documento(strDitta, "M", 1)
        ' et_vistato "E" on the received note; the pallets are added after the save, so deletion
        ' finds them only by their document link.
        dsM.Tables("TESTA").Rows(0)!et_vistato = "E"
        Assert.True(Salva(dsM, "N", strError), strError)
        For n As Integer = 1 To 2
            Inserisci("tpallet", "codditt", strDitta, "tp_idpall", n)
            Inserisci("mpallet", "codditt", strDitta, "mp_idpall", n, "mp_mxtipork", "M", "mp_mxanno", 2026, "mp_mxnumdoc", n)
        Next
        ' Only pallet 1, linked to M 1, goes; pallet 2 belongs to M 2.
        Assert.True(Salva(dsM, "D", strError), strError)
        Assert.Equal({"2"}, Tab(strDitta, "tp_idpall", "tpallet"))
        Assert.Equal({"2"}, Tab(strDitta, "mp_idpall", "mpallet"))

        ' Turns on the option that makes deletion also remove the note's picking.
        NuovaClasse().Execute("REPLACE INTO settbus VALUES (' ', 'BSVEBOLL', 'OPZIONI', '.', 'CancellaAnchePicking', '1')")
        Dim dsW As DataSet = S.Documento(strDitta, "W", 1)
        dsW.Tables("TESTA").Rows(0)!et_idpick = 5
        Assert.True(Salva(dsW, "N", strError), strError)
        ' Picking 5 is this note's, picking 6 another's.
        For n As Integer = 5 To 6
            Inserisci("tabpick", "codditt", strDitta, "tb_codpick", n)
            ' n - 4 links picking 5 to note W 1 and picking 6 to W 2.
            Inserisci("testpic", "codditt", strDitta, "tp_idpick", n, "tp_rigapick", 1, "tp_mxtipork", "W", "tp_mxanno", 2026, "tp_mxnumdoc", n - 4)
            Inserisci("movpic", "codditt", strDitta, "mp_idpick", n, "mp_rigapick", 1)
        Next
        Assert.True(Salva(dsW, "D", strError), strError)
        Assert.Equal({"6"}, Tab(strDitta, "tb_codpick", "tabpick"))
        Assert.Equal({"6"}, Tab(strDitta, "tp_idpick", "testpic"))
        Assert.Equal({"6"}, Tab(strDitta, "mp_idpick", "movpic"))
    End Sub

    <Fact>
    Public Sub CancellareLUltimoDocumentoDelRinnovoLoRiapre()
        Dim strDitta As String = NuovaDitta()
        Inserisci("nncontras", "codditt", strDitta, "nnc_numcontr", 7, "nnc_fatratei", "S")
        Inserisci("nnrinnovi", "codditt", strDitta, "nnr_numcontr", 7, "nnr_rinnid", 1, "nnr_canonefat", 600, "nnr_fatturato", "S", _
                  "nnr_tpdetcan", "N", "nnr_datadec", New Date(2025, 1, 1), "nnr_dtfcultf", New Date(2026, 3, 31), "nnr_periodfc", "T")
        Inserisci("nnmovctra", "codditt", strDitta, "nnr_numcontr", 7, "nnr_rinnid", 1, "nnr_canonefat", 800, "nnr_fatturato", "S")
        Dim ds As DataSet = S.Documento(strDitta, "B", 1)
        ds.Tables("TESTA").Rows(0)!et_numcontr = 7
        ds.Tables("TESTA").Rows(0)!et_rinnid = 1
        ' Two lines at 100 and 50, quantity 1 each, so the document is worth the 150 that deletion
        ' takes back from the renewal.
        S.Linea(ds, 1, 1, S.Causale(strDitta, 0), 1D, "ec_prezzo", 100D)
        S.Linea(ds, 2, 1, S.Causale(strDitta, 0), 1D, "ec_prezzo", 50D)
        Dim strError As String = ""
        Assert.True(Salva(ds, "N", strError), strError)

        Assert.True(Salva(ds, "D", strError), strError)
        ' Quarterly rates billed to 31/03 go back to the end of the previous year; the note's 150 come off.
        Dim dtr As DataRow = Leggi("SELECT * FROM nnrinnovi WHERE codditt = '" & strDitta & "'").Rows(0)
        ' 600 − 150 = 450 and the renewal is marked not billed again.
        Assert.Equal({New Date(2025, 12, 31).ToString, "450.000000", "N"}, {CDate(dtr!nnr_dtfcultf).ToString, dtr!nnr_canonefat.ToString, dtr!nnr_fatturato.ToString})
        ' The movement fee loses the same share, 150 / 600 of 800.
        Assert.Equal({"600.000000|N"}, Tab(strDitta, "nnr_canonefat, nnr_fatturato", "nnmovctra"))
    End Sub

    Private Class ContrattoRifiutato
        Inherits CLDVEBOLL
        ''' <summary>
        ''' Always refusing makes DeleteDoc fail at this step, after earlier steps have already run.
        ''' </summary>
        Public Overrides Function DeleteDocCustomerServiceContratti(ByVal strState As String, ByRef ds As DataSet, ByRef dbConn As DbConnection) As Boolean
            Return False
        End Function
    End Class

    <Fact>
    Public Sub UnPassoCheFallisceLasciaIlDocumentoComEra()
        Dim strDitta As String = NuovaDitta()
        Dim nCau As Integer = S.Causale(strDitta, -1)
        ' Without quantities only the stock row exists, so no order is touched.
        Stock(strDitta)
        Dim ds As DataSet = S.Documento(strDitta, "B", 1)
        S.Linea(ds, 1, 1, nCau, 4D)
        Dim strError As String = ""
        Assert.True(Salva(ds, "N", strError), strError)
        Collegato(strDitta, nCau)
        ' Snapshot of the five tables as one string, so a single equality proves nothing changed.
        Dim Stato = Function() String.Join(";", {"mm_numdoc, mm_quant|movmag", "km_numdoc|keymag", "ap_esist|artpro", "tm_numdoc|testmag", "ale_numdocl|allole"} _
                                           .Select(Function(s) String.Join(",", Tab(strDitta, s.Split("|"c)(0), s.Split("|"c)(1)))))
        Dim strPrima As String = Stato()

        ' The new version's CONAI rows repeat a key: the INSERT fails after the stored version was taken back.
        ds.Tables("CORPO").Rows(0)!ec_quant = 1D
        ' Two identical CONAI rows with the same line keys, so the second INSERT breaks the key.
        For i As Integer = 1 To 2
            S.Riga(ds, "MOVCONA", "codditt", strDitta, "mma_tipork", "B", "mma_anno", 2026, "mma_serie", " ", "mma_numdoc", 1, "mma_riga", 1, "mma_rigaa", 1)
        Next
        ' The update throws instead of returning False, and the compare after it shows everything
        ' done before the failure was undone.
        Assert.Throws(Of CLN__STD.NTSException)(Function() Salva(ds, "U", strError))
        Assert.Equal(strPrima, Stato())

        ' A step of DeleteDoc refuses after the linked documents went: all is rolled back.
        Dim oCl As New ContrattoRifiutato With {.oApp = NuovaClasse().oApp}
        ' Here the failure comes back as False rather than an exception.
        Assert.False(Salva(ds, "D", strError, oCl:=oCl))
        Assert.Equal(strPrima, Stato())
        ' Number 1 was not released, since the whole deletion was rolled back.
        Assert.Equal(2, oCl.LegNuma(strDitta, "B", " ", 2026, False, Nothing))
    End Sub

    Public Class Personalizzata
        Public Argomenti() As Object
        Public Function DeleteDoc(ByVal strState As String, ByRef ds As DataSet, ByRef dbConn As DbConnection, ByVal bModPM As Boolean, _
                                  ByVal bModTCO As Boolean, ByVal dtInizEser As Date, ByVal bCarichiProdDaAvmg As Boolean, _
                                  ByVal bNuovoDaImportExport As Boolean, ByVal bCa2 As Boolean, ByVal bModSQ As Boolean, ByVal bTerzista As Boolean, _
                                  ByVal strNetProDB As String, ByVal bFlagRielab As Boolean, ByVal bModDII As Boolean, ByVal bCollegaMG_DI As Boolean) As Boolean
            ' Keeps only the last three flags, the ones the test checks arrive in order.
            Argomenti = {bFlagRielab, bModDII, bCollegaMG_DI}
            Return True
        End Function
    End Class

    <Fact>
    Public Sub LaClassePersonalizzataDiDeleteDocRiceveTuttiGliArgomenti()
        Dim oCl As CLDVEBOLL = NuovaClasse()
        Dim oCustom As New Personalizzata
        oCl.CustomClass = oCustom
        Dim ds As DataSet = S.Documento(NuovaDitta(), "B", 1)

        ' No connection is passed, yet the call returns True: the test expects DeleteDoc to hand
        ' over to the custom class and return its result.
        Assert.True(oCl.DeleteDoc("D", ds, Nothing, False, False, Date.Today, False, False, False, False, False, "", False, True, True))
        ' False, True, True differ from one another, so a swap or a missing argument would show.
        Assert.Equal(New Object() {False, True, True}, oCustom.Argomenti)
    End Sub

End Class
