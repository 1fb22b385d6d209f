Imports System.Globalization
Imports System.Threading

''' <summary>Saving a new document (SalvaDocumento "N") and its numberings.</summary>
Public Class SalvaDocumentoTests

    ''' <summary>
    ''' Each process starts its causale codes at its own block of 100, for example process id 12345
    ''' gives 1234500, so its first Causale returns 1234501. The largest base is 19999 * 100 =
    ''' 1999900, which fits an Integer.
    ''' </summary>
    Private Shared nCodice As Integer = (Environment.ProcessId Mod 20000) * 100
    ''' <summary>
    ''' The fixed document date; later asserts compare the saved tm_datdoc and the release date of a
    ''' serial number against it.
    ''' </summary>
    Private Shared ReadOnly dtData As New Date(2026, 3, 10)

    ''' <summary>A causale with a code no other test or run uses: several joins on tabcaum leave codditt out.</summary>
    Friend Shared Function Causale(ByVal strDitta As String, ByVal nEsist As Integer, Optional ByVal strTipcaum As String = " ", _
                                    Optional ByVal nScacli As Integer = 0) As Integer
        ' Interlocked.Increment returns the value after adding one, so no two callers get the same
        ' code even when tests run in parallel.
        Dim nCod As Integer = Interlocked.Increment(nCodice)
        ' In these tests nEsist is -1 where the line should take stock out and 1 where it should
        ' put stock in; strTipcaum and nScacli stay blank and 0 unless a test needs them.
        Inserisci("tabcaum", "codditt", strDitta, "tb_codcaum", nCod, "tb_tipcaum", strTipcaum, "tb_esist", nEsist, "tb_scacli", nScacli)
        Return nCod
    End Function

    ''' <summary>Adds a row to a table of ds (columns given in pairs, created with the type of their value).</summary>
    Friend Shared Function Riga(ByVal ds As DataSet, ByVal strTab As String, ByVal ParamArray oCampi() As Object) As DataRow
        ' The two-argument If only evaluates ds.Tables.Add when the indexer gives Nothing, so an
        ' existing table is reused and a missing one is created once.
        Dim dtt As DataTable = If(ds.Tables(strTab), ds.Tables.Add(strTab))
        Dim dtr As DataRow = dtt.NewRow
        ' oCampi must hold name/value pairs, so its length must be even; an odd length makes
        ' oCampi(i + 1) go out of range.
        For i As Integer = 0 To oCampi.Length - 1 Step 2
            ' The first value seen for a column fixes its type, and a Nothing value cannot be
            ' passed because GetType needs an instance. Later rows must give values that convert
            ' to that type.
            If Not dtt.Columns.Contains(CStr(oCampi(i))) Then dtt.Columns.Add(CStr(oCampi(i)), oCampi(i + 1).GetType)
            dtr(CStr(oCampi(i))) = oCampi(i + 1)
        Next
        ' The row joins the table in the Added state; a test can still remove it with Delete, as
        ' the failing-save test does.
        dtt.Rows.Add(dtr)
        Return dtr
    End Function

    ''' <summary>The DataSet a document screen passes for a new document: TESTA, TESTAC, and the tables of lines, empty.</summary>
    Friend Shared Function Documento(ByVal strDitta As String, ByVal strTipo As String, ByVal lNumdoc As Integer) As DataSet
        Dim ds As New DataSet
        ' Every column of TESTA gets its type from the value given here, so numeric fields are
        ' Integer and flags are one-character strings.
        Riga(ds, "TESTA", "codditt", strDitta, "et_tipork", strTipo, "et_anno", 2026, "et_serie", " ", "et_numdoc", lNumdoc, _
             "et_datdoc", dtData, "et_conto", 1001, "et_coddest", 2, "et_alfpro", " ", "et_nregiva", 0, "et_numprot", 0, _
             "et_proforma", "N", "et_flfatt", "N", "et_flboll", "S", "et_vistato", " ", "et_idpick", 0, "xx_tipo", strTipo, _
             "et_flcont", "N", "et_numcontr", 0, "et_rinnid", 0, "et_codchia", 0, "et_numfat", 0)
        ' TESTAC repeats the document key of TESTA under tm_ names, so both heads describe the
        ' same document.
        Riga(ds, "TESTAC", "codditt", strDitta, "tm_tipork", strTipo, "tm_anno", 2026, "tm_serie", " ", "tm_numdoc", lNumdoc, _
             "tm_dianno", 0, "tm_dinumero", 0, "xx_codtes", "")
        ' These tables start with no columns; Riga gives each one the columns of the first row a
        ' test adds to it.
        For Each strTab As String In {"CORPO", "MOVMATR", "MOVCLA", "MOVCONA", "SCHETRASP"}
            ds.Tables.Add(strTab)
        Next
        Return ds
    End Function

    ''' <summary>A line of the document (CORPO), with more fields in pairs.</summary>
    Friend Shared Sub Linea(ByVal ds As DataSet, ByVal nRiga As Integer, ByVal nMagaz As Integer, ByVal nCausale As Integer, _
                             ByVal dQuant As Decimal, ByVal ParamArray oAltri() As Object)
        ' Documento must have been called first, because each line copies its company, type and
        ' number from the first TESTA row so it matches the head.
        Dim dtrT As DataRow = ds.Tables("TESTA").Rows(0)
        ' The extra pairs in oAltri are appended after the defaults, so a repeated name overrides
        ' its default (Riga assigns in order), and a new name such as ec_magaz2 adds a column.
        Riga(ds, "CORPO", New Object() {"codditt", dtrT!codditt, "ec_tipork", dtrT!et_tipork, "ec_anno", 2026, "ec_serie", " ", _
             "ec_numdoc", dtrT!et_numdoc, "ec_riga", nRiga, "ec_codart", "ART", "ec_magaz", nMagaz, "ec_causale", nCausale, _
             "ec_fase", 0, "ec_quant", dQuant, "ec_ricimp", "S", "xx_rifcorr", ""}.Concat(oAltri).ToArray)
    End Sub

    ''' <summary>
    ''' strAnd is pasted straight after the company filter, so it must start with " AND ". The count
    ''' always covers the given company only.
    ''' </summary>
    Friend Shared Function Conta(ByVal strDitta As String, ByVal strTab As String, Optional ByVal strAnd As String = "") As Integer
        ' The query returns one row with one cell, which CInt turns into the count.
        Return CInt(Leggi("SELECT COUNT(*) FROM " & strTab & " WHERE codditt = '" & strDitta & "'" & strAnd).Rows(0)(0))
    End Function

    <Fact>
    Public Sub SalvaUnDocumentoNuovoInUnaTransazione()
        Dim strDitta As String = NuovaDitta()
        Dim nCau As Integer = Causale(strDitta, -1)
        Dim ds As DataSet = Documento(strDitta, "B", 1)
        Linea(ds, 1, 1, nCau, 4D)
        Linea(ds, 2, 1, nCau, 1D)
        Riga(ds, "MOVCLA", "codditt", strDitta, "mc_outipo", "B", "mc_ouanno", 2026, "mc_ouserie", " ", "mc_ounum", 1, "mc_ouriga", 1)
        Riga(ds, "MOVCONA", "codditt", strDitta, "mma_tipork", "B", "mma_anno", 2026, "mma_serie", " ", "mma_numdoc", 1, _
             "mma_riga", 1, "mma_rigaa", 1, "mma_codart", "CONAI", "xx_codart", "descrizione")
        Riga(ds, "SCHETRASP", "codditt", strDitta, "sct_tipork", "B", "sct_anno", 2026, "sct_serie", " ", "sct_numdoc", 1, "xx_vettcod", "")
        Dim strError As String = ""

        ' strError is passed as the assert message, so a failed save shows its reason.
        Assert.True(Salva(ds, "N", strError), strError)
        Assert.Equal("", strError)
        Dim dtt As DataTable = Leggi("SELECT tm_conto, tm_flbolli, tm_datdoc, tm_ultagg FROM testmag WHERE codditt = '" & strDitta & "' AND tm_tipork = 'B' AND tm_numdoc = 1")
        Assert.Equal(1001, CInt(dtt.Rows(0)!tm_conto))
        ' The head's et_flboll "S" is expected to reach testmag as tm_flbolli.
        Assert.Equal("S", CStr(dtt.Rows(0)!tm_flbolli))
        Assert.Equal(dtData, CDate(dtt.Rows(0)!tm_datdoc))
        Assert.False(IsDBNull(dtt.Rows(0)!tm_ultagg))
        ' Two lines give two movmag rows, both with mm_flstat 'S'.
        Assert.Equal(2, Conta(strDitta, "movmag", " AND mm_numdoc = 1 AND mm_flstat = 'S'"))
        ' With a causale of tb_esist -1 each line is expected to leave a keymag row with
        ' km_carscar -1 for account 1001.
        Assert.Equal(2, Conta(strDitta, "keymag", " AND km_carscar = -1 AND km_conto = 1001"))
        Assert.Equal({1, 1, 1, 1}, {"testmagc", "movcla", "movcona", "schetrasp"}.Select(Function(t) Conta(strDitta, t)))
        ' Number 1 of type B was taken by the save, so the next free number read is 2.
        Assert.Equal(2, NuovaClasse().LegNuma(strDitta, "B", " ", 2026, False, Nothing))
        Assert.True(NuovaClasse().EsisteDoc(strDitta, "B", 2026, " ", 1))
    End Sub

    <Fact>
    Public Sub NumerazioneLeggePrendeERestituisce()
        Dim strDitta As String = NuovaDitta()
        Dim oCl As CLDVEBOLL = NuovaClasse()
        Dim strError As String = ""
        Dim Leg = Function() oCl.LegNuma(strDitta, "A", " ", 2026, False, Nothing)
        Dim Agg = Function(n As Integer, bControlla As Boolean, bSegnala As Boolean) oCl.AggNuma(strDitta, "A", " ", 2026, n, bControlla, bSegnala, strError, Nothing)

        ' A fresh company has no numbering yet, so the first free number is 1.
        Assert.Equal(1, Leg())
        Assert.Equal(1, Agg(1, True, True))
        Assert.Equal(2, Leg())
        ' Taken: bSegnala gives the free one back and says so, taking nothing; without it the free one is taken.
        Assert.Equal(2, Agg(1, True, True))
        Assert.Contains("libero è 2", strError)
        Assert.Equal(2, Leg())
        strError = ""
        Assert.Equal(2, Agg(1, True, False))
        Assert.Equal("", strError)
        ' Unchecked: recorded as given, but the numbering never goes back.
        Assert.Equal(7, Agg(7, False, False))
        Assert.Equal(5, Agg(5, False, False))
        Assert.Equal(8, Leg())
        ' Only the last number taken is given back.
        Assert.True(oCl.DelNuma(strDitta, "A", " ", 2026, 5, Nothing))
        Assert.Equal(8, Leg())
        Assert.True(oCl.DelNuma(strDitta, "A", " ", 2026, 7, Nothing))
        Assert.Equal(7, Leg())

        ' Zero is refused: it comes back as 0 and strError names it as not valid.
        Assert.Equal(0, Agg(0, True, True))
        Assert.Contains("non valido", strError)
    End Sub

    <Fact>
    Public Sub NotaDiPrelievoVaInTestprbEPrelevaDallOrdine()
        Dim strDitta As String = NuovaDitta()
        Dim nCau As Integer = Causale(strDitta, -1)
        ' Order R 9 row 1 has 5 ordered and 2 already fulfilled, with mo_flevapre 'C'.
        Inserisci("movord", "codditt", strDitta, "mo_tipork", "R", "mo_anno", 2026, "mo_serie", " ", "mo_numord", 9, "mo_riga", 1, _
                  "mo_quant", 5, "mo_quaeva", 2, "mo_flevapre", "C")
        Dim ds As DataSet = Documento(strDitta, "W", 4)
        Linea(ds, 1, 1, nCau, 3D, "ec_ortipo", "R", "ec_oranno", 2026, "ec_orserie", " ", "ec_ornum", 9, "ec_orriga", 1)
        Dim strError As String = ""

        Assert.True(Salva(ds, "N", strError), strError)
        ' Type W is saved in the testprb tables and writes nothing to testmag.
        Assert.Equal({1, 1, 1, 1, 0}, {"testprb", "testprbc", "movprb", "keyprb", "testmag"}.Select(Function(t) Conta(strDitta, t)))
        ' Document 4 of type W was taken, so the next free number is 5.
        Assert.Equal(5, NuovaClasse().LegNuma(strDitta, "W", " ", 2026, False, Nothing))
        Dim dtt As DataTable = Leggi("SELECT mo_quapre, mo_quaeva, mo_flevapre FROM movord WHERE codditt = '" & strDitta & "'")
        ' The 3 picked go to mo_quapre and leave mo_quaeva at 2; picked plus fulfilled reach the
        ' ordered 5, and the test expects mo_flevapre to turn to 'S'.
        Assert.Equal(3D, CDec(dtt.Rows(0)!mo_quapre))
        Assert.Equal(2D, CDec(dtt.Rows(0)!mo_quaeva))
        Assert.Equal("S", CStr(dtt.Rows(0)!mo_flevapre))
        ' No artpro row appears, so the picking note moves no stock.
        Assert.Equal(0, Conta(strDitta, "artpro"))
    End Sub

    <Fact>
    Public Sub NumeroGiaPresoAnnullaEDaIlPrimoLibero()
        Dim strDitta As String = NuovaDitta()
        ' Numbering A already stands at 5, so number 3 asked by this type N document is taken.
        Inserisci("tabnuma", "codditt", strDitta, "tb_numtipo", "A", "tb_numserie", " ", "tb_numcodl", 2026, "tb_numval", 5)
        Dim ds As DataSet = Documento(strDitta, "N", 3)
        Linea(ds, 1, 1, Causale(strDitta, 1), 2D)
        Dim strError As String = ""

        ' The save fails and reports a message starting with "*N*".
        Assert.False(Salva(ds, "N", strError))
        Assert.StartsWith("*N*", strError)
        ' The save writes the first free number, 6, back into the caller's head.
        Assert.Equal(6, CInt(ds.Tables("TESTA").Rows(0)!et_numdoc))
        Assert.Equal(6, NuovaClasse().LegNuma(strDitta, "A", " ", 2026, False, Nothing))
        Assert.Equal(0, Conta(strDitta, "testmag"))
    End Sub

    <Fact>
    Public Sub ProtocolloPrendeIlPrimoLiberoDellaSuaNumerazione()
        Dim strDitta As String = NuovaDitta()
        ' Protocol numbering P of series AX002 already stands at 4.
        Inserisci("tabnuma", "codditt", strDitta, "tb_numtipo", "P", "tb_numserie", "AX002", "tb_numcodl", 2026, "tb_numval", 4)
        Dim ds As DataSet = Documento(strDitta, "K", 1)
        ' These head values are expected to lead the save to numbering P of series AX002.
        ds.Tables("TESTA").Rows(0)!et_alfpro = "X"
        ds.Tables("TESTA").Rows(0)!et_nregiva = 2
        ds.Tables("TESTA").Rows(0)!et_numprot = 3
        Dim strError As String = ""

        ' With bAggnumprot the asked protocol 3 is below the numbering, so the first free
        ' protocol, 5, is used instead.
        Assert.True(Salva(ds, "N", strError, bAggnumprot:=True), strError)
        Assert.Equal({"5"}, Righe("SELECT tm_numprot FROM testmag WHERE codditt = '" & strDitta & "' AND tm_tipork = 'K'"))
        ' The chosen protocol is also written back into the caller's DataSet.
        Assert.Equal(5, CInt(ds.Tables("TESTA").Rows(0)!et_numprot))
        Assert.Equal(6, NuovaClasse().LegNuma(strDitta, "P", "AX002", 2026, False, Nothing))
        ' Type K document 1 is expected under numbering L, which then offers 2.
        Assert.Equal(2, NuovaClasse().LegNuma(strDitta, "L", " ", 2026, False, Nothing))
    End Sub

    <Fact>
    Public Sub RigheSuMagazzinoDiContoLavoroSiCollegano()
        Dim strDitta As String = NuovaDitta()
        ' Warehouse 1 is not flagged for contract work and warehouse 2 is.
        Inserisci("tabmaga", "codditt", strDitta, "tb_codmaga", 1, "tb_flclavo", " ")
        Inserisci("tabmaga", "codditt", strDitta, "tb_codmaga", 2, "tb_flclavo", "S")
        Dim ds As DataSet = Documento(strDitta, "B", 8)
        Linea(ds, 1, 2, Causale(strDitta, -1, "C"), 1D)
        Linea(ds, 2, 2, Causale(strDitta, -1, "V"), 1D)
        Linea(ds, 3, 1, Causale(strDitta, -1, "C"), 1D)
        Dim strError As String = ""

        Assert.True(Salva(ds, "N", strError), strError)
        Dim dtt As DataTable = Leggi("SELECT mm_cltipo, mm_clanno, mm_clnum, mm_clriga, mm_cvtipo, mm_cvriga FROM movmag" & _
                                     " WHERE codditt = '" & strDitta & "' ORDER BY mm_riga")
        Assert.Equal({"B", "2026", "8", "1", " ", "0"}, dtt.Rows(0).ItemArray.Select(Function(o) o.ToString))
        Assert.Equal({" ", "0", "0", "0", "B", "2"}, dtt.Rows(1).ItemArray.Select(Function(o) o.ToString))
        Assert.Equal({" ", "0", "0", "0", " ", "0"}, dtt.Rows(2).ItemArray.Select(Function(o) o.ToString))
    End Sub

    <Fact>
    Public Sub GiacenzeEOrdiniDopoIlSalvataggioESuoStorno()
        Dim strDitta As String = NuovaDitta()
        ' Article ART starts with 10 in stock in warehouse 1.
        Inserisci("artpro", "codditt", strDitta, "ap_codart", "ART", "ap_magaz", 1, "ap_fase", 0, "ap_esist", 10)
        For Each n As Integer In {1, 2}
            ' Both rows of order O 3 have 10 ordered and 3 fulfilled, still open ('C').
            Inserisci("movord", "codditt", strDitta, "mo_tipork", "O", "mo_anno", 2026, "mo_serie", " ", "mo_numord", 3, "mo_riga", n, _
                      "mo_quant", 10, "mo_quaeva", 3, "mo_flevas", "C")
        Next
        Dim ds As DataSet = Documento(strDitta, "B", 2)
        Linea(ds, 1, 1, Causale(strDitta, -1), 4D, Ordine("O", 1))
        Linea(ds, 2, 1, Causale(strDitta, -1), 3D, Ordine("O", 1))
        ' The third line moves stock between warehouses: its second causale, with tb_esist 1,
        ' loads the same 2 on warehouse 5.
        Linea(ds, 3, 1, Causale(strDitta, -1), 2D, Ordine("O", 2).Concat({"ec_magaz2", 5, "ec_causale2", Causale(strDitta, 1)}).ToArray)
        Dim strError As String = ""
        Const strArtpro As String = "SELECT ap_magaz, ap_esist FROM artpro WHERE codditt = '{0}' ORDER BY ap_magaz"
        Const strMovord As String = "SELECT mo_riga, mo_quaeva, mo_flevas FROM movord WHERE codditt = '{0}' ORDER BY mo_riga"

        Assert.True(Salva(ds, "N", strError), strError)
        ' Warehouse 1 loses 4 + 3 + 2; the transfer's second causale loads 2 on warehouse 5.
        Assert.Equal({"1|1.000000", "5|2.000000"}, Righe(String.Format(strArtpro, strDitta)))
        ' Row 1 reaches 3 + 4 + 3 = 10 fulfilled, the ordered 10, and is expected closed ('S');
        ' row 2 reaches 3 + 2 = 5 and stays open.
        Assert.Equal({"1|10.000000|S", "2|5.000000|C"}, Righe(String.Format(strMovord, strDitta)))

        ' The reversal of an import takes back exactly what the save applied, and leaves the lines.
        Assert.True(NuovaClasse().DocStornaImportExport(strDitta, False, New Date(2026, 1, 1).ToShortDateString, "B", 2026, " ", 2, strError), strError)
        ' Warehouse 1 gets back the 9 (1 + 9 = 10), and warehouse 5 loses its 2.
        Assert.Equal({"1|10.000000", "5|0.000000"}, Righe(String.Format(strArtpro, strDitta)))
        ' Both order rows return to 3 fulfilled and open.
        Assert.Equal({"1|3.000000|C", "2|3.000000|C"}, Righe(String.Format(strMovord, strDitta)))
        Assert.Equal(3, Conta(strDitta, "movmag"))
    End Sub

    <Fact>
    Public Sub MatricolaSuCausaleDiSpedizioneAlClienteVaInAnagrafica()
        Dim strDitta As String = NuovaDitta()
        ' Setting 1 has tb_agganmatr 'S', and the line's causale carries tb_scacli 1.
        Inserisci("tabpecs", "codditt", strDitta, "tb_codpecs", 1, "tb_agganmatr", "S", "tb_agganmatrtpbf", "")
        Dim ds As DataSet = Documento(strDitta, "B", 5)
        Linea(ds, 1, 1, Causale(strDitta, -1, " ", 1), 1D)
        For Each strTipo As String In {"B", "M"}
            Riga(ds, "MOVMATR", "codditt", strDitta, "mma_tipork", strTipo, "mma_anno", 2026, "mma_serie", " ", "mma_numdoc", 5, _
                 "mma_riga", 1, "mma_rigaa", 1, "mma_matric", "SN-" & strTipo, "mma_quant", 1D)
        Next
        Dim strError As String = ""

        Assert.True(Salva(ds, "N", strError), strError)
        ' Only the type B serial number is kept in movmatr.
        Assert.Equal({"SN-B"}, Righe("SELECT mma_matric FROM movmatr WHERE codditt = '" & strDitta & "'"))
        ' The release record is expected to take the head's account 1001, destination 2 and
        ' document date; InvariantCulture makes the expected text independent of the machine's
        ' culture.
        Assert.Equal({"SN-B|1001|2|" & dtData.ToString(CultureInfo.InvariantCulture)}, Righe("SELECT rl_matric, rl_conto, rl_coddest, rl_dtrilascio FROM nnmatrics WHERE codditt = '" & strDitta & "'"))
        ' The serial number is also expected in anaext under type M for the article, with one type
        ' M row in tabaext.
        Assert.Equal({"ART|SN-B"}, Righe("SELECT ax_codart, ax_matric FROM anaext WHERE codditt = '" & strDitta & "' AND ax_tipork = 'M'"))
        Assert.Equal(1, Conta(strDitta, "tabaext", " AND tb_tipork = 'M'"))
    End Sub

    Private Class Rifiuta
        Inherits CLDVEBOLL
        ''' <summary>
        ''' This override always refuses the save before the transaction closes, so the save must
        ''' leave nothing behind.
        ''' </summary>
        Public Overrides Function SalvaDocumentoBeforeChiudiTrans(ByRef ds As DataSet, ByVal strState As String, ByRef strError As String, _
                                                                  ByRef dbConn As System.Data.Common.DbConnection) As Boolean
            strError = "rifiutato"
            Return False
        End Function
    End Class

    <Fact>
    Public Sub UnPassoCheFallisceNonLasciaNulla()
        Dim strDitta As String = NuovaDitta()
        Dim ds As DataSet = Documento(strDitta, "B", 1)
        Linea(ds, 1, 1, Causale(strDitta, -1), 4D)
        For i As Integer = 1 To 2
            ' Both CONAI rows carry the same key fields, so the second one collides with the
            ' first.
            Riga(ds, "MOVCONA", "codditt", strDitta, "mma_tipork", "B", "mma_anno", 2026, "mma_serie", " ", "mma_numdoc", 1, "mma_riga", 1, "mma_rigaa", 1)
        Next
        Dim strError As String = ""
        Dim strTab() As String = {"testmag", "movmag", "keymag", "artpro", "tabnuma"}

        ' The second CONAI row repeats the key of the first: its INSERT fails after the lines and the stock were written.
        ' The levels of the save each catch and throw it again; the message tells it once, with its statement.
        Dim ex As CLN__STD.NTSException = Assert.Throws(Of CLN__STD.NTSException)(Function() Salva(ds, "N", strError))
        ' The save is expected to throw rather than return False, with the database's
        ' duplicate-key message.
        Assert.StartsWith("SytaVan - CLDVEBOLL: Duplicate entry", ex.Message)
        ' The first "SQL: INSERT INTO movcona" must also be the last "SQL: " in the message, so
        ' the statement appears only once.
        Assert.Equal(ex.Message.IndexOf("SQL: INSERT INTO movcona"), ex.Message.LastIndexOf("SQL: "))
        ' Rows already written, including the numbering in tabnuma, must all be rolled back.
        Assert.Equal(0, strTab.Sum(Function(t) Conta(strDitta, t)))

        ' The row is still in the Added state, so Delete removes it from the table and leaves a
        ' single CONAI row.
        ds.Tables("MOVCONA").Rows(1).Delete()
        ' The refusing class borrows oApp from a normal instance so that it can run the save.
        Dim oCl As New Rifiuta With {.oApp = NuovaClasse().oApp}
        Assert.False(Salva(ds, "N", strError, oCl:=oCl))
        Assert.Equal("rifiutato", strError)
        Assert.Equal(0, strTab.Sum(Function(t) Conta(strDitta, t)))
    End Sub

    Public Class Personalizzata
        ''' <summary>
        ''' Holds the last three arguments of the latest call, so the test can check they were
        ''' passed through.
        ''' </summary>
        Public Argomenti() As Object
        Public Function SalvaDocumento(ByRef ds As DataSet, ByVal strState As String, ByVal bModPM As Boolean, ByVal bModTCO As Boolean, _
                                       ByVal bProgrCambiato As Boolean, ByVal bNuovoDaImportExport As Boolean, ByVal dtInizEser As Date, _
                                       ByVal bCarichiProdDaAvmg As Boolean, ByVal bAggnumprot As Boolean, ByRef strError As String, _
                                       ByVal bCa2 As Boolean, ByVal bModSQ As Boolean, ByVal bTerzista As Boolean, ByVal strNetProDB As String, _
                                       ByVal bFlagRielab As Boolean, ByVal bModDII As Boolean, ByVal bCollegaMG_DI As Boolean) As Boolean
            ' The last three parameters are recorded in their declared order.
            Argomenti = {bFlagRielab, bModDII, bCollegaMG_DI}
            strError = "personalizzato"
            Return True
        End Function
    End Class

    <Fact>
    Public Sub LaClassePersonalizzataRiceveTuttiGliArgomenti()
        Dim oCl As CLDVEBOLL = NuovaClasse()
        Dim oCustom As New Personalizzata
        ' With CustomClass set, the test expects the result and strError to come from the custom
        ' class.
        oCl.CustomClass = oCustom
        Dim ds As DataSet = Documento(NuovaDitta(), "B", 1)
        Dim strError As String = ""

        ' The last three arguments are False, True and True, which the custom class must receive
        ' in the same order.
        Assert.True(oCl.SalvaDocumento(ds, "N", False, False, False, False, Date.Today, False, False, strError, False, False, False, "", False, True, True))
        Assert.Equal("personalizzato", strError)
        Assert.Equal(New Object() {False, True, True}, oCustom.Argomenti)
    End Sub

End Class
