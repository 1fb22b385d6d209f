Imports S = SytaVan.Tests.SalvaDocumentoTests

''' <summary>Quality inspections, picking, pallets and labels.</summary>
Public Class CollaudiPickingTests

    ''' <summary>A received delivery note (M) of supplier 1001 with header causale nCau; lines are added by the test.</summary>
    Private Shared Function Ricevuto(ByVal strDitta As String, ByVal nCau As Integer, Optional ByVal lNumdoc As Integer = 1) As DataSet
        Dim ds As DataSet = S.Documento(strDitta, "M", lNumdoc)
        ' Columns.Add fails on a name already present, so these header columns are not in the
        ' TESTA that S.Documento builds.
        ds.Tables("TESTA").Columns.Add("et_causale", GetType(Integer))
        ds.Tables("TESTA").Columns.Add("et_magimp", GetType(Integer))
        ds.Tables("TESTA").Rows(0)!et_causale = nCau
        ds.Tables("TESTA").Rows(0)!et_magimp = 0
        Return ds
    End Function

    ''' <summary>Agreements for ART: from 1001 type 3, plan 4, class 5, level 6 since February (type 8 in 2025); from anyone type 9 since January.</summary>
    Private Shared Sub Contratti(ByVal strDitta As String)
        ' Generic agreement: no cd_conto, so it applies to any supplier from January 2026.
        Inserisci("contrda", "codditt", strDitta, "cd_codart", "ART", "cd_dtinival", New Date(2026, 1, 1), "cd_codtcon", 9)
        Inserisci("contrda", "codditt", strDitta, "cd_codart", "ART", "cd_conto", 1001, "cd_dtinival", New Date(2026, 2, 1), _
                  "cd_codtcon", 3, "cd_codpcam", 4, "cd_codclaq", 5, "cd_codlivq", 6)
        Inserisci("contrda", "codditt", strDitta, "cd_codart", "ART", "cd_conto", 1001, "cd_dtinival", New Date(2025, 1, 1), _
                  "cd_dtfinval", New Date(2025, 12, 31), "cd_codtcon", 8)
        For Each d As Decimal In {20D, 100D}
            ' Two quantity bands: up to 20 asks 20 / 10 + 1 = 3 to inspect, up to 100 asks 100 /
            ' 10 + 1 = 11.
            Inserisci("compcam", "codditt", strDitta, "cc_codpcam", 4, "cc_codclaq", 5, "cc_codlivq", 6, "cc_finoaqta", d, "cc_qtadacon", d / 10D + 1D)
        Next
    End Sub

    <Fact>
    Public Sub LaRigaSottoControlloQualitaHaIlSuoCollaudo()
        Dim strDitta As String = NuovaDitta()
        Contratti(strDitta)
        ' Field 1 (type 7) takes the result of its first value, field 2 (type 20) value and description too, field 3 nothing.
        For Each o As Object() In {New Object() {1, 7, "Esito"}, New Object() {2, 20, "Colore"}, New Object() {3, 1, "Peso"}}
            Inserisci("camtcon", "codditt", strDitta, "ct_codtcon", 3, "ct_ncampo", o(0), "ct_tipcamp", o(1), "ct_descamp", o(2))
        Next
        ' Field 1's values are inserted out of order; the stored result S belongs to item 1, the
        ' first value.
        Inserisci("comtcon", "codditt", strDitta, "vt_codtcon", 3, "vt_ncampo", 1, "vt_item", 2, "vt_result", "N")
        Inserisci("comtcon", "codditt", strDitta, "vt_codtcon", 3, "vt_ncampo", 1, "vt_item", 1, "vt_result", "S")
        ' Field 2 keeps value R, its description and result N.
        Inserisci("comtcon", "codditt", strDitta, "vt_codtcon", 3, "vt_ncampo", 2, "vt_item", 1, "vt_valore", "R", "vt_desval", "Rosso", "vt_result", "N")
        Dim ds As DataSet = Ricevuto(strDitta, S.Causale(strDitta, 1))
        S.Linea(ds, 1, 1, S.Causale(strDitta, 1), 50D, "ec_flcom", "S")
        S.Linea(ds, 2, 1, S.Causale(strDitta, 1), 5D, "ec_flcom", "N")
        Dim strError As String = ""

        Assert.True(Salva(ds, "N", strError, bModSQ:=True), strError)
        ' 50 falls in the band up to 100, which asks for 11.
        Assert.Equal({"2026|1|3|4|5|6|11.000000|0.000000|C"}, Tab(strDitta, "ce_annocoll, ce_progrcoll, ce_codtcon, ce_codpcam, ce_codclaq, ce_codlivq, ce_qtadacon, ce_qtacontr, ce_result", "collaudi"))
        ' One sub-lot 0 per inspection, still open.
        Assert.Equal({"2026|1|0|C"}, Tab(strDitta, "csl_annocoll, csl_progrcoll, csl_sottolotto, csl_result", "collsotl"))
        Assert.Equal({"1|7| |S| |Esito", "2|20|R|N|Rosso|Colore", "3|1| |C| |Peso"}, _
                     Tab(strDitta, "alv_ncampo, alv_tipcamp, alv_valcombo, alv_result, alv_desval, alv_descamp", "valcoll"))
        Assert.Equal({"2026|1|M|2026|1|1|S"}, Tab(strDitta, "cm_annocoll, cm_progrcoll, cm_tipork, cm_anno, cm_numdoc, cm_riga, cm_primario", "keycoll"))
        Dim oCl As CLDVEBOLL = NuovaClasse()
        Assert.True(oCl.EsisteCollaudo(strDitta, "M", 2026, " ", 1, 1))
        Assert.False(oCl.EsisteCollaudo(strDitta, "M", 2026, " ", 1, 2))
        ' The inspection counter CL used number 1, so 2 is next.
        Assert.Equal(2, oCl.LegNuma(strDitta, "CL", " ", 2026, False, Nothing))
    End Sub

    <Fact>
    Public Sub IlCollaudoPrendeLAccordoInVigoreAllaDataDelDocumento()
        Dim strDitta As String = NuovaDitta()
        Contratti(strDitta)
        Dim strError As String = ""
        ' In mid January the supplier's old agreement has ended and the new one has not started: the generic one.
        ' Nothing is in force in 2024: an inspection of type 0, without a plan.
        For Each oDoc As Object() In {New Object() {1, New Date(2026, 1, 15)}, New Object() {2, New Date(2024, 3, 1)}}
            Dim ds As DataSet = Ricevuto(strDitta, S.Causale(strDitta, 1), CInt(oDoc(0)))
            ds.Tables("TESTA").Rows(0)!et_datdoc = oDoc(1)
            ' Ten pieces with ec_flcom "S", so each document gets an inspection whose type depends
            ' only on the date.
            S.Linea(ds, 1, 1, S.Causale(strDitta, 1), 10D, "ec_flcom", "S")
            Assert.True(Salva(ds, "N", strError, bModSQ:=True), strError)
        Next
        Assert.Equal({"0|0", "9|0"}, Tab(strDitta, "ce_codtcon, ce_codpcam", "collaudi"))
    End Sub

    <Fact>
    Public Sub LaRigaCambiataOCancellataPerdeIlCollaudo()
        Dim strDitta As String = NuovaDitta()
        Contratti(strDitta)
        Dim ds As DataSet = Ricevuto(strDitta, S.Causale(strDitta, 1))
        S.Linea(ds, 1, 1, S.Causale(strDitta, 1), 10D, "ec_flcom", "S")
        S.Linea(ds, 2, 1, S.Causale(strDitta, 1), 2D, "ec_flcom", "S")
        Dim strError As String = ""
        Assert.True(Salva(ds, "N", strError, bModSQ:=True), strError)
        Assert.Equal({"1|1", "2|2"}, Tab(strDitta, "cm_riga, cm_progrcoll", "keycoll"))

        ' Line 1 changes quantity: its inspection goes and a new one is numbered; line 2 keeps its own.
        ds.Tables("CORPO").Rows(0)!ec_quant = 50D
        Assert.True(Salva(ds, "U", strError, bModSQ:=True), strError)
        Assert.Equal({"1|3", "2|2"}, Tab(strDitta, "cm_riga, cm_progrcoll", "keycoll"))
        Assert.Equal({"2|2.000000", "3|11.000000"}, Tab(strDitta, "ce_progrcoll, ce_qtadacon", "collaudi"))
        Assert.Equal({"2", "3"}, Tab(strDitta, "csl_progrcoll", "collsotl"))

        Assert.True(Salva(ds, "D", strError, bModSQ:=True), strError)
        Assert.All({"keycoll", "collaudi", "collsotl", "valcoll"}, Sub(t) Assert.Equal(0, S.Conta(strDitta, t)))
    End Sub

    <Fact>
    Public Sub ConCausaleCollegataRestanoICollaudiSenzaLegame()
        Dim strDitta As String = NuovaDitta()
        Dim nCau As Integer = S.Causale(strDitta, 1)
        ' Gives the causale a linked causale, the case in which deletion keeps the inspections.
        NuovaClasse().Execute("UPDATE tabcaum SET tb_causec = 1 WHERE codditt = '" & strDitta & "' AND tb_codcaum = " & nCau)
        Dim ds As DataSet = Ricevuto(strDitta, nCau)
        S.Linea(ds, 1, 1, nCau, 10D, "ec_flcom", "S")
        Dim strError As String = ""
        Assert.True(Salva(ds, "N", strError, bModSQ:=True), strError)

        Assert.True(Salva(ds, "D", strError, bModSQ:=True), strError)
        Assert.Equal(0, S.Conta(strDitta, "keycoll"))
        ' The inspection and its sub-lot stay, with no link to any document line.
        Assert.Equal({1, 1}, {"collaudi", "collsotl"}.Select(Function(t) S.Conta(strDitta, t)))
    End Sub

    ''' <summary>Pickings 5 (two rows, for note W 1) and 6 (for note W 2), with their packages.</summary>
    Private Shared Sub Picking(ByVal strDitta As String)
        ' Each array is picking, row, note number and packages: picking 5 rows 1 and 2 with 2 and
        ' 3 packages for W 1, picking 6 with 4 for W 2.
        For Each o As Object() In {New Object() {5, 1, 1, 2D}, New Object() {5, 2, 1, 3D}, New Object() {6, 1, 2, 4D}}
            Inserisci("testpic", "codditt", strDitta, "tp_idpick", o(0), "tp_rigapick", o(1), "tp_mxtipork", "W", "tp_mxanno", 2026, "tp_mxnumdoc", o(2))
            Inserisci("movpic", "codditt", strDitta, "mp_idpick", o(0), "mp_rigapick", o(1), "mp_mxtipork", "W", "mp_mxanno", 2026, _
                      "mp_mxnumdoc", o(2), "mp_colliriscr", o(3))
        Next
        Inserisci("tabpick", "codditt", strDitta, "tb_codpick", 5, "tb_chiuso", "N")
        Inserisci("tabpick", "codditt", strDitta, "tb_codpick", 6, "tb_chiuso", "N")
    End Sub

    <Fact>
    Public Sub LaNotaSalvataChiudeIlSuoPicking()
        Dim strDitta As String = NuovaDitta()
        Picking(strDitta)
        Dim ds As DataSet = S.Documento(strDitta, "W", 1)
        ds.Tables("TESTA").Rows(0)!et_idpick = 5
        ' An empty MOVPIC table plus the ESTREMI and DITTA rows below go with a note that carries
        ' a picking.
        ds.Tables.Add("MOVPIC")
        S.Riga(ds, "ESTREMI", "tm_tipork", "W", "tm_anno", 2026, "tm_serie", " ", "tm_numdoc", 1)
        S.Riga(ds, "DITTA", "xx_ditta", strDitta)
        Dim oCl As CLDVEBOLL = NuovaClasse()
        Dim dtt As DataTable = Nothing

        ' Before the save, picking 5 is not marked as checked for note W 1, so the result is
        ' empty.
        Assert.True(oCl.CheckNotaPrelVistatoDB(strDitta, 2026, " ", 1, dtt))
        Assert.Equal(0, dtt.Rows.Count)
        Dim strError As String = ""
        Assert.True(Salva(ds, "N", strError), strError)
        Assert.Equal({"5|S", "6|N"}, Tab(strDitta, "tb_codpick, tb_chiuso", "tabpick"))
        ' Picking 5's packages 2 + 3 = 5 go on both its rows, marked "S"; picking 6 stays as it
        ' was.
        Assert.Equal({"5|1|S|5.000000", "5|2|S|5.000000", "6|1| |0.000000"}, Tab(strDitta, "tp_idpick, tp_rigapick, tp_vistato, tp_totcoll", "testpic"))
        Assert.True(oCl.CheckNotaPrelVistatoDB(strDitta, 2026, " ", 1, dtt))
        Assert.Equal({"S"}, Testo(dtt))
        ' Picking 6 still reads "N", being open and tied to another note.
        Assert.True(oCl.StatoPickingRicevimento(strDitta, 6, dtt))
        Assert.Equal({"N"}, Testo(dtt))
    End Sub

    <Fact>
    Public Sub CancellaTabellePickingTogliSoloQuelPicking()
        Dim strDitta As String = NuovaDitta()
        Picking(strDitta)
        Dim oCl As CLDVEBOLL = NuovaClasse()
        Dim dtt As DataTable = Nothing

        Assert.True(oCl.PickingConPiuNote(strDitta, 5, dtt))
        ' Two rows, as picking 5 has two rows for note W 1.
        Assert.Equal(2, dtt.Rows.Count)
        Assert.True(oCl.CancellaTabellePickingRicevimento(strDitta, 5))
        Assert.Equal({"6"}, Tab(strDitta, "tb_codpick", "tabpick"))
        Assert.Equal({"6"}, Tab(strDitta, "tp_idpick", "testpic"))
        Assert.Equal({"6"}, Tab(strDitta, "mp_idpick", "movpic"))
        Assert.True(oCl.StatoPickingRicevimento(strDitta, 5, dtt))
        ' Nothing is left for picking 5 after the cleanup.
        Assert.Equal(0, dtt.Rows.Count)
    End Sub

    <Fact>
    Public Sub EvasioneDellaNotaDiPrelievo()
        Dim strDitta As String = NuovaDitta()
        ' Note W 4 takes order R 9 line 1 in two lines; delivery note B 1 fulfils line 1 of the note, B 2 is being read.
        For n As Integer = 1 To 2
            Inserisci("movprb", "codditt", strDitta, "mm_tipork", "W", "mm_anno", 2026, "mm_numdoc", 4, "mm_riga", n, "mm_ortipo", "R", _
                      "mm_oranno", 2026, "mm_ornum", 9, "mm_orriga", 1)
            Inserisci("movmag", "codditt", strDitta, "mm_tipork", "B", "mm_anno", 2026, "mm_numdoc", n, "mm_riga", 1, "mm_quant", n, _
                      "mm_nptipo", "W", "mm_npanno", 2026, "mm_npnum", 4, "mm_npriga", 1, "mm_npqtadis", 5)
        Next
        ' Each array is document type, number, serial row, serial and quantity: the note's row 1
        ' has SN1 5 and row 2 SN2 1; B 1 delivered SN1 2 and SN2 1, B 2 SN1 3.
        For Each o As Object() In {New Object() {"W", 4, 1, "SN1", 5D}, New Object() {"W", 4, 2, "SN2", 1D}, New Object() {"B", 1, 1, "SN1", 2D}, New Object() {"B", 1, 2, "SN2", 1D}, New Object() {"B", 2, 1, "SN1", 3D}}
            Inserisci("movmatr", "codditt", strDitta, "mma_tipork", o(0), "mma_anno", 2026, "mma_numdoc", o(1), "mma_riga", 1, _
                      "mma_rigaa", o(2), "mma_matric", o(3), "mma_quant", o(4))
        Next
        Dim oCl As CLDVEBOLL = NuovaClasse()
        Dim dtt As DataTable = Nothing

        Assert.True(oCl.GetDettaglioEvasioneNota(strDitta, "W", 2026, " ", 4, 1, dtt))
        Assert.Equal({"B|2026| |1|1|1.000000|5.000000", "B|2026| |2|1|2.000000|5.000000"}, Testo(dtt).OrderBy(Function(s) s).ToArray)
        Assert.True(oCl.GetNoteDiPrelievoDaOrdine(strDitta, "R", 2026, " ", 9, 1, dtt))
        Assert.Equal({"1|S", "1|S", "2|N"}, dtt.Rows.Cast(Of DataRow).Select(Function(r) r!mm_riga.ToString & "|" & r!xx_evaso.ToString).OrderBy(Function(s) s).ToArray)
        ' SN1: 5 on the note less the 2 delivered by B 1 (B 2 is the document being read); SN2 is all delivered.
        Assert.True(oCl.GetMovmatrRigaNotaPrel(strDitta, 2026, " ", 4, 1, "B", 2026, " ", 2, dtt))
        Assert.Equal({"SN1|3.000000"}, dtt.Rows.Cast(Of DataRow).Select(Function(r) r!mma_matric.ToString & "|" & r!mma_quant.ToString).ToArray)
    End Sub

    <Fact>
    Public Sub EtichetteDelDocumentoLetteECancellate()
        Dim strDitta As String = NuovaDitta()
        For n As Integer = 1 To 3
            Inserisci("tpallet", "codditt", strDitta, "tp_idpall", n)
            ' Pallets 1 and 2 belong to M 1, pallet 3 to M 2.
            Inserisci("mpallet", "codditt", strDitta, "mp_idpall", n, "mp_mxtipork", "M", "mp_mxanno", 2026, "mp_mxnumdoc", If(n = 3, 2, 1))
        Next
        Dim dttEt As DataTable = S.Documento(strDitta, "M", 1).Tables("TESTA")
        Dim oCl As CLDVEBOLL = NuovaClasse()
        Dim dtt As DataTable = Nothing

        ' Pallets are found through the document in the TESTA row, so only those of M 1 come back.
        Assert.True(oCl.RicevimentoEtichetteGenerate(strDitta, dttEt, dtt))
        Assert.Equal({"1", "2"}, dtt.Rows.Cast(Of DataRow).Select(Function(r) r!mp_idpall.ToString).OrderBy(Function(s) s).ToArray)
        Assert.True(oCl.CancellaEtichetteUdC(dttEt))
        Assert.Equal({"3"}, Tab(strDitta, "tp_idpall", "tpallet"))
        Assert.Equal({"3"}, Tab(strDitta, "mp_idpall", "mpallet"))
        Assert.True(oCl.RicevimentoEtichetteGenerate(strDitta, dttEt, dtt))
        ' After the delete the same lookup finds nothing, while pallet 3 of M 2 is untouched.
        Assert.Equal(0, dtt.Rows.Count)
    End Sub

End Class
