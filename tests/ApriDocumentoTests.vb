''' <summary>Opening a document for editing or preparing a new one, its lines, statuses out of step.</summary>
Public Class ApriDocumentoTests

    ''' <summary>
    ''' Two different timestamps let a test tell whether a line's stored time came from the order
    ''' row (dtOrd) or from the prefattura line (dtPrb).
    ''' </summary>
    Private Shared ReadOnly dtOrd As New Date(2026, 3, 1, 10, 0, 0)
    Private Shared ReadOnly dtPrb As New Date(2026, 3, 2, 11, 0, 0)

    ''' <summary>A row keyed codditt, type, 2026, series " ", number under the table's prefix, plus the given columns.</summary>
    Private Shared Sub Ins(ByVal strTabella As String, ByVal strPref As String, ByVal strDitta As String, ByVal strTipo As String, _
                           ByVal lNumdoc As Integer, ByVal ParamArray oCampi() As Object)
        ' Inserisci takes alternating column names and values, so oCampi must also come as name,
        ' value pairs, as every call here passes them; the key pairs go first.
        Inserisci(strTabella, Chiave(strPref, strDitta, strTipo, lNumdoc).Concat(oCampi).ToArray)
    End Sub

    Private Shared Function Apri(ByVal strDitta As String, ByVal strTipo As String, ByVal lNumdoc As Integer, _
                                 Optional ByVal bModTCO As Boolean = False, Optional ByVal bNew As Boolean = False, _
                                 Optional ByVal bModPM As Boolean = False) As DataSet
        Dim ds As DataSet = Nothing
        ' ApriDocumento takes bNew second, before the type, and fills ds by reference; year 2026
        ' and series " " are the ones Ins writes into every key.
        Assert.True(NuovaClasse().ApriDocumento(strDitta, bNew, strTipo, 2026, " ", lNumdoc, ds, bModTCO, bModPM))
        ' Every test opened through here thus also checks that the descriptions and derived values
        ' filled in on load leave no row marked as changed.
        Assert.False(ds.HasChanges)
        Return ds
    End Function

    <Fact>
    Public Sub ApriDocumentoCaricaTestataDescrizioniRigheETabelle()
        Dim d As String = NuovaDitta()
        ' Ticks modulo 1e9 fits an Integer and varies from run to run, so the codes written here
        ' are unlikely to meet rows left in these shared tables by earlier runs.
        Dim nCod As Integer = CInt(Date.Now.Ticks Mod 1000000000) ' taberog and tabmodi have no company column
        ' Account 100 is the document's own: destinations and the supplier item code are looked up
        ' under it, while 101 and 102 take their names from anagra and counterpart 3 reaches
        ' account 200 through tabcove.
        Ins("testmag", "tm_", d, "A", 5, "tm_conto", 100, "tm_contfatt", 101, "tm_codcli", 102, "tm_controp", 3, _
            "tm_coderog", nCod, "tm_codmodi", nCod, "tm_coddest", 1, "tm_coddest2", 2)
        Inserisci("anagra", "codditt", d, "an_conto", 101, "an_descr1", "Fatturare")
        Inserisci("anagra", "codditt", d, "an_conto", 102, "an_descr1", "Cliente")
        Inserisci("anagra", "codditt", d, "an_conto", 200, "an_descr1", "Ricavi")
        Inserisci("tabcove", "codditt", d, "tb_codcove", 3, "tb_concove", 200)
        Inserisci("taberog", "tb_coderog", nCod, "tb_deserog", "Vendita")
        Inserisci("tabmodi", "tb_codmodi", nCod, "tb_desmodi", "Vettore")
        Inserisci("destdiv", "codditt", d, "dd_conto", 100, "dd_coddest", 1, "dd_nomdest", "Sede", "dd_inddest", "Via Po 1", "dd_locdest", "Roma")
        Inserisci("destdiv", "codditt", d, "dd_conto", 100, "dd_coddest", 2, "dd_nomdest", "Deposito", "dd_locdest", "Bari")
        Ins("testmagc", "tm_", d, "A", 5, "tm_codtes", 7, "tm_codtes3", 8)
        Inserisci("refites", "codditt", d, "ret_codtes", 7, "ret_destes", "Rossi")
        Inserisci("refites", "codditt", d, "ret_codtes", 8, "ret_destes", "Bianchi")
        Ins("movmag", "mm_", d, "A", 5, "mm_riga", 1, "mm_codart", "B")
        Ins("movmag", "mm_", d, "A", 5, "mm_riga", 2, "mm_codart", "A")
        Inserisci("codarfo", "codditt", d, "caf_conto", 100, "caf_codart", "A", "caf_codarfo", "FOR-A")
        Inserisci("artico", "codditt", d, "ar_codart", "A", "ar_descr", "Articolo A")
        Ins("movmatr", "mma_", d, "A", 5, "mma_riga", 1, "mma_matric", "M1")
        Ins("movcona", "mma_", d, "A", 5, "mma_riga", 2, "mma_codart", "A")
        Inserisci("movcla", "codditt", d, "mc_outipo", "A", "mc_ouanno", 2026, "mc_ounum", 5)
        Ins("schetrasp", "sct_", d, "A", 5)

        Dim ds As DataSet = Apri(d, "A", 5)
        With ds.Tables("TESTMAG").Rows(0)
            ' Each destination joins name, address and town with " - "; destination 2 has no
            ' address, so it reads "Deposito - Bari" with no empty part between.
            Assert.Equal("Fatturare|Cliente|Ricavi|Vendita|Vettore|Sede - Via Po 1 - Roma|Deposito - Bari", _
                         String.Join("|", !xx_contfatt, !xx_codcli, !xx_controp, !xx_coderog, !xx_codmodi, !xx_coddest, !xx_coddest2))
        End With
        Assert.Equal("Rossi", CStr(ds.Tables("TESTMAGC").Rows(0)!xx_codtes))
        Assert.Equal("Bianchi", CStr(ds.Tables("TESTMAGC").Rows(0)!xx_codtes3))
        ' tm_codtes2 was never set, so its description stays DBNull rather than becoming an empty
        ' string.
        Assert.True(IsDBNull(ds.Tables("TESTMAGC").Rows(0)!xx_codtes2))
        Assert.Equal("B,A", String.Join(",", ds.Tables("MOVMAG").Rows.Cast(Of DataRow).Select(Function(r) r!mm_codart)))
        Assert.Equal("FOR-A", CStr(ds.Tables("MOVMAG").Rows(1)!xxo_codarfo))
        Assert.Equal("Articolo A", CStr(ds.Tables("MOVCONA").Rows(0)!xx_codart))
        For Each strTab As String In {"MOVMATR", "MOVCLA", "SCHETRASP"}
            Assert.Equal(1, ds.Tables(strTab).Rows.Count)
        Next
        ' With bModTCO and bModPM both False, neither PROESEC nor MOVMAGTC is expected in the set.
        Assert.False(ds.Tables.Contains("PROESEC") Or ds.Tables.Contains("MOVMAGTC"))

        ' The ten-argument form takes the line order: 1 sorts by item code.
        Assert.True(NuovaClasse().ApriDocumento(d, False, "A", 2026, " ", 5, ds, False, False, 1))
        Assert.Equal("A", CStr(ds.Tables("MOVMAG").Rows(0)!mm_codart))
    End Sub

    <Fact>
    Public Sub NuovoDocumentoDaTabelleVuoteConTutteLeColonne()
        Dim d As String = NuovaDitta()
        ' The -1 rows match the key this new document is opened with, yet every table must come
        ' back empty, so a new document reads no stored rows.
        Ins("testmag", "tm_", d, "B", -1)
        Ins("movmag", "mm_", d, "B", -1, "mm_riga", 1)

        Dim ds As DataSet = Apri(d, "B", -1, True, True, True)
        Assert.Equal(12, ds.Tables.Count)
        Assert.All(ds.Tables.Cast(Of DataTable), Sub(dt) Assert.Equal(0, dt.Rows.Count))
        ' Columns filled only by lookups or computations on load must still exist on the empty
        ' tables of a new document.
        For Each strCol As String In {"TESTMAG.xx_contfatt", "TESTMAG.xx_coddest2", "TESTMAG.xx_totpunti", "TESTMAGC.xx_codtes6", _
                                      "MOVMAG.mm_tcindtagl", "MOVMAG.xxo_codarfo", "MOVMAG.xxo_valoreiva", "MOVMAGIMP.xxo_tctagliaf", _
                                      "LAVCENT.xx_tempesem", "MOVCONA.xx_unmis", "SCHETRASP.xx_riferim", "MOVMAGIMPTC.mm_quant24"}
            Dim s() As String = strCol.Split("."c)
            Assert.True(ds.Tables(s(0)).Columns.Contains(s(1)), strCol)
        Next
        ' Types are checked on tables with no rows, so they come from the schema rather than from
        ' loaded values: a destination description is text, and the order timestamp is a Date.
        Assert.Equal(GetType(String), ds.Tables("TESTMAG").Columns("xx_coddest").DataType)
        Assert.Equal(GetType(Date), ds.Tables("MOVMAG").Columns("xxo_orultagg").DataType)
    End Sub

    <Fact>
    Public Sub DocumentoWLeggeLeTabelleDiProduzioneELoStatoPrefatturato()
        Dim d As String = NuovaDitta()
        ' A W document lives in testprb, testprbc, movprb and keyprb, yet the set keeps the names
        ' TESTMAG, TESTMAGC and MOVMAG.
        Ins("testprb", "tm_", d, "W", 4, "tm_conto", 100)
        Ins("testprbc", "tm_", d, "W", 4, "tm_codtes", 7)
        Inserisci("refites", "codditt", d, "ret_codtes", 7, "ret_destes", "Rossi")
        Ins("movprb", "mm_", d, "W", 4, "mm_riga", 1, "mm_codart", "A", "mm_ortipo", "O", "mm_ornum", 42, "mm_orriga", 1)
        Ins("keyprb", "km_", d, "W", 4, "km_riga", 1)
        Inserisci("movord", "codditt", d, "mo_tipork", "O", "mo_numord", 42, "mo_riga", 1, "mo_flevas", "N", "mo_flevapre", "S", "mo_ultagg", dtOrd)
        Inserisci("codarfo", "codditt", d, "caf_conto", 100, "caf_codart", "A", "caf_codarfo", "FOR-A")

        Dim ds As DataSet = Apri(d, "W", 4)
        Assert.Equal(1, ds.Tables("TESTMAG").Rows.Count)
        Assert.Equal("Rossi", CStr(ds.Tables("TESTMAGC").Rows(0)!xx_codtes))
        With ds.Tables("MOVMAG").Rows(0)
            ' mm_salcon was never set on the movprb line; it reads S from the order's mo_flevapre,
            ' even though that order line's mo_flevas is N.
            Assert.Equal("S|FOR-A", CStr(!mm_salcon & "|" & !xxo_codarfo))
            Assert.Equal(dtOrd, CDate(!xxo_orultagg))
        End With
    End Sub

    <Fact>
    Public Sub ApriDocumentoCaricaTimestampPortaOrdineEPrefatturaSulleRighe()
        Dim d As String = NuovaDitta()
        Ins("testmag", "tm_", d, "B", 3)
        Ins("keymag", "km_", d, "B", 3, "km_riga", 1)
        Ins("movmag", "mm_", d, "B", 3, "mm_riga", 1, "mm_salcon", "N", "mm_ortipo", "O", "mm_ornum", 42, "mm_orriga", 1)
        Ins("movmag", "mm_", d, "B", 3, "mm_riga", 2, "mm_nptipo", "W", "mm_npanno", 2026, "mm_npnum", 3, "mm_npriga", 1)
        Inserisci("movord", "codditt", d, "mo_tipork", "O", "mo_numord", 42, "mo_riga", 1, "mo_flevas", "S", "mo_ultagg", dtOrd)
        Ins("movprb", "mm_", d, "W", 3, "mm_riga", 1, "mm_nprflevas", "S", "mm_ultagg", dtPrb)

        Dim dtr As DataRowCollection = Apri(d, "B", 3).Tables("MOVMAG").Rows
        Assert.Equal("S", CStr(dtr(0)!mm_salcon))
        Assert.Equal(dtOrd, CDate(dtr(0)!xxo_orultagg))
        Assert.Equal("S", CStr(dtr(1)!mm_npsalcon))
        Assert.Equal(dtPrb, CDate(dtr(1)!xxo_npultagg))
        Assert.True(IsDBNull(dtr(1)!xxo_orultagg))
    End Sub

    <Fact>
    Public Sub ProformaPortaIlNumeroImpegnoNellOrdine()
        Dim d As String = NuovaDitta()
        Ins("testmag", "tm_", d, "A", 6, "tm_proforma", "S")
        Ins("keymag", "km_", d, "A", 6, "km_riga", 1)
        Ins("movmag", "mm_", d, "A", 6, "mm_riga", 1, "mm_commen", 42, "mm_salcon", "N", "mm_ortipo", "O", "mm_orriga", 1)
        Ins("movmag", "mm_", d, "A", 6, "mm_riga", 2, "mm_ornum", 9)
        Inserisci("movord", "codditt", d, "mo_tipork", "O", "mo_numord", 42, "mo_riga", 1, "mo_flevas", "S", "mo_ultagg", dtOrd)

        Dim dtr As DataRowCollection = Apri(d, "A", 6).Tables("MOVMAG").Rows
        Assert.Equal(42, CInt(dtr(0)!mm_ornum))
        Assert.Equal(9, CInt(dtr(1)!mm_ornum))
        ' The order row is found through mm_commen; its timestamp is taken, its status is not.
        Assert.Equal(dtOrd, CDate(dtr(0)!xxo_orultagg))
        Assert.Equal("N", CStr(dtr(0)!mm_salcon))
    End Sub

    <Fact>
    Public Sub ScorporoDaIlValoreIvaCompresaDellaRiga()
        Dim d As String = NuovaDitta()
        Ins("testmag", "tm_", d, "A", 8, "tm_scorpo", "S", "tm_scont1", 5)
        Ins("movmag", "mm_", d, "A", 8, "mm_riga", 1, "mm_preziva", 122, "mm_quant", 10, "mm_perqta", 1, "mm_scont1", 10)

        ' Tax-inclusive price 122 × quantity 10 ÷ per-quantity 1 = 1220, less the line's 10% =
        ' 1098, less the header's 5% = 1043.1.
        Assert.Equal(1043.1D, CDec(Apri(d, "A", 8).Tables("MOVMAG").Rows(0)!xxo_valoreiva))
    End Sub

    <Fact>
    Public Sub ApriDocumentoProdCaricaRigheUOreEStatoAttivitaDiUnT()
        Dim d As String = NuovaDitta()
        Ins("testmag", "tm_", d, "T", 7)
        Ins("movmag", "mm_", d, "T", 7, "mm_riga", 1, "mm_codart", "PF")
        Ins("movmag", "mm_", d, "U", 7, "mm_riga", 1, "mm_codart", "C1")
        Ins("movmag", "mm_", d, "U", 7, "mm_riga", 2, "mm_codart", "C2")
        Ins("movmatr", "mma_", d, "T", 7, "mma_riga", 1)
        Ins("movmatr", "mma_", d, "U", 7, "mma_riga", 2)
        Ins("lavcent", "lce_", d, "T", 7, "lce_riga", 1, "lce_rigaa", 1, "lce_codlavo", 4, "lce_flevas", "N", _
            "lce_tempatte", 1.5D, "lce_tempese", 2.25D, "lce_ortipo", "O", "lce_ornum", 42)
        Ins("lavcent", "lce_", d, "T", 7, "lce_riga", 1, "lce_rigaa", 2, "lce_flevas", "N")
        Inserisci("attivit", "codditt", d, "at_tipork", "O", "at_numord", 42, "at_flevas", "S")
        Inserisci("tablavo", "codditt", d, "tb_codlavo", 4, "tb_deslavo", "Taglio")

        Dim ds As DataSet = Apri(d, "T", 7)
        ' U lines with the T document's number are its components and load into MOVMAGIMP, while
        ' the T's own line stays in MOVMAG; both movmatr rows are read.
        Assert.Equal("C1,C2", String.Join(",", ds.Tables("MOVMAGIMP").Rows.Cast(Of DataRow).Select(Function(r) r!mm_codart)))
        Assert.Equal(2, ds.Tables("MOVMATR").Rows.Count)
        ' Hours in hundredths become hours.minutes and minutes; the status is the activity's when linked.
        With ds.Tables("LAVCENT")
            ' 1.5 gives 1 + round(0.5 × 60)/100 = 1.30 and 60 + 30 = 90 minutes; 2.25 gives 2.15
            ' and 120 + 15 = 135; only the first line links to order 42, so only it takes the
            ' activity's S.
            Assert.Equal(New Object() {"Taglio", 1.3D, 90D, 2.15D, 135D, "S", "N"}, New Object() {.Rows(0)!xx_codlavo, .Rows(0)!xx_tempatte, _
                         .Rows(0)!xx_tempattem, .Rows(0)!xx_tempese, .Rows(0)!xx_tempesem, .Rows(0)!lce_flevas, .Rows(1)!lce_flevas})
        End With
    End Sub

    <Fact>
    Public Sub ApriDocumentoTCODaLaTagliaDiOgniRigaU()
        Dim d As String = NuovaDitta()
        Ins("testmag", "tm_", d, "T", 9)
        Ins("movmag", "mm_", d, "T", 9, "mm_riga", 1)
        Ins("movmagtc", "mm_", d, "T", 9, "mm_riga", 1, "mm_quant01", 2)
        Ins("movmag", "mm_", d, "U", 9, "mm_riga", 1, "mm_codart", "TG")
        Ins("movmag", "mm_", d, "U", 9, "mm_riga", 2, "mm_codart", "TG", "mm_tcindtagl", 7)
        Ins("movmagtc", "mm_", d, "U", 9, "mm_riga", 1, "mm_quant03", 5)
        Ins("movmagtc", "mm_", d, "U", 9, "mm_riga", 2)
        Inserisci("artico", "codditt", d, "ar_codart", "TG", "ar_codtagl", 5)
        Inserisci("tabtagl", "codditt", d, "tb_codtagl", 5, "tb_dest03", " s ", "tb_dest07", "xl")

        Dim ds As DataSet = Apri(d, "T", 9, True)
        Assert.Equal(1, ds.Tables("MOVMAGTC").Rows.Count)
        ' The second line has no size quantity: it keeps its stored index, not the first line's.
        Assert.Equal("3 S|7 XL", String.Join("|", ds.Tables("MOVMAGIMP").Rows.Cast(Of DataRow).Select(Function(r) r!xxo_tcindtaglf & " " & r!xxo_tctagliaf)))
    End Sub

    <Fact>
    Public Sub GetMovmagLeggeTutteLeRigheInOrdine()
        Dim d As String = NuovaDitta()
        Ins("movmag", "mm_", d, "B", 2, "mm_riga", 2, "mm_codart", "A")
        Ins("movmag", "mm_", d, "B", 2, "mm_riga", 1, "mm_codart", "B")
        Ins("movprb", "mm_", d, "W", 2, "mm_riga", 1, "mm_codart", "W")
        Dim dtt As DataTable = Nothing

        Assert.True(NuovaClasse().GetMovmag(d, "B", 2026, " ", 2, dtt))
        Assert.Equal("MOVMAG", dtt.TableName)
        Assert.Equal("B,A", String.Join(",", dtt.Rows.Cast(Of DataRow).Select(Function(r) r!mm_codart)))
        ' For type W the lines come from movprb, and the same dtt variable receives the new table.
        NuovaClasse().GetMovmag(d, "W", 2026, " ", 2, dtt)
        Assert.Equal("W", CStr(dtt.Rows(0)!mm_codart))
    End Sub

    <Fact>
    Public Sub ApriDocumentoGetOrdSalconTrovaLeRigheFuoriPasso()
        Dim d As String = NuovaDitta()
        Ins("movmag", "mm_", d, "T", 1, "mm_riga", 1, "mm_salcon", "N", "mm_ortipo", "O", "mm_ornum", 42, "mm_orriga", 1)
        Ins("movmag", "mm_", d, "T", 1, "mm_riga", 2, "mm_salcon", "S", "mm_ortipo", "O", "mm_ornum", 42, "mm_orriga", 2, _
            "mm_nptipo", "W", "mm_npanno", 2026, "mm_npnum", 3, "mm_npriga", 1)
        Inserisci("movord", "codditt", d, "mo_tipork", "O", "mo_numord", 42, "mo_riga", 1, "mo_flevas", "S")
        Inserisci("movord", "codditt", d, "mo_tipork", "O", "mo_numord", 42, "mo_riga", 2, "mo_flevas", "S")
        Ins("movprb", "mm_", d, "W", 3, "mm_riga", 1, "mm_salcon", "N")
        Ins("lavcent", "lce_", d, "T", 1, "lce_riga", 1, "lce_rigaa", 1, "lce_flevas", "N", "lce_ortipo", "O", "lce_ornum", 42)
        Inserisci("attivit", "codditt", d, "at_tipork", "O", "at_numord", 42, "at_flevas", "S")
        Dim dttOrd As DataTable = Nothing, dttNota As DataTable = Nothing, dttLav As DataTable = Nothing

        ' ApriDocumentoGetOrdSalcon returns three tables of lines whose stored status disagrees
        ' with its source; lines that agree are left out.
        Assert.True(NuovaClasse().ApriDocumentoGetOrdSalcon(d, "T", 2026, " ", 1, dttOrd, dttNota, dttLav))
        Assert.Equal("1 N S", String.Join(";", dttOrd.Rows.Cast(Of DataRow).Select(Function(r) r!mm_riga & " " & r!mm_salcon & " " & r!mo_flevas)))
        Assert.Equal("2 S N", String.Join(";", dttNota.Rows.Cast(Of DataRow).Select(Function(r) r!mm_riga & " " & r!mm_salcon & " " & r!xx_salcon)))
        ' The work-centre line's N differs from the S of order 42's activity.
        Assert.Equal("1 N S", String.Join(";", dttLav.Rows.Cast(Of DataRow).Select(Function(r) r!lce_riga & " " & r!lce_flevas & " " & r!at_flevas)))
    End Sub

End Class
