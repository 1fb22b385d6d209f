Imports System.Globalization
Imports SytaVan.Tests.SalvaDocumentoTests

''' <summary>Save options that reach other systems (analytic accounting, the order database) and custom classes.</summary>
Public Class EsterniTests

    ''' <summary>
    ''' Schema of the order database. It prefixes statoord in the queries and is passed to Salva as
    ''' strNetProDB.
    ''' </summary>
    Private Const strNetPro As String = "sytavan_netpro"

    ''' <summary>
    ''' Current value of the TTKEYS counter in tblinstid, or 0 when there is no row. The tests
    ''' predict the next transaction key from it and check it again after the save.
    ''' </summary>
    Private Shared Function UltimoTTKey() As Integer
        Dim dtt As DataTable = Leggi("SELECT ti_instid FROM tblinstid WHERE ti_nome = 'TTKEYS'")
        Return If(dtt.Rows.Count = 0, 0, CInt(dtt.Rows(0)(0)))
    End Function

    ''' <summary>
    ''' Analytic entries of the company in pa2_progr order, leaving out the seed row numbered 99.
    ''' The asserts compare each row as these columns joined by |.
    ''' </summary>
    Private Shared Function Priana2(ByVal strDitta As String) As String()
        Return Righe("SELECT pa2_progr, pa2_numreg, pa2_mmtipork, pa2_mmnumdoc, pa2_mmriga, pa2_datreg, pa2_conto, pa2_commeca," & _
                     " pa2_importo, pa2_ttkey FROM priana2 WHERE codditt = '" & strDitta & "' AND pa2_mmnumdoc <> 99 ORDER BY pa2_progr")
    End Function

    ''' <summary>A delivery note on account 4010 with a line of value 40 on job 12, one of no value and one of value 10.</summary>
    Private Shared Function BollaValorizzata(ByVal strDitta As String, ByVal lNumdoc As Integer) As DataSet
        Dim ds As DataSet = Documento(strDitta, "B", lNumdoc)
        ' Columns.Add throws on an existing name, so the head table comes without et_controp. The
        ' 4010 set here is the account expected in pa2_conto.
        ds.Tables("TESTA").Columns.Add("et_controp", GetType(Integer))
        ds.Tables("TESTA").Rows(0)!et_controp = 4010
        Dim nCau As Integer = Causale(strDitta, -1)
        Linea(ds, 1, 1, nCau, 2D, "ec_valore", 40D, "ec_commeca", 12)
        Linea(ds, 2, 1, nCau, 1D, "ec_valore", 0D, "ec_commeca", 12)
        Linea(ds, 3, 1, nCau, 1D, "ec_valore", 10D, "ec_commeca", 0)
        Return ds
    End Function

    <Fact>
    Public Sub BollaValorizzataScriveLaPrimaNotaAnaliticaConLaChiaveDiTransazione()
        Dim strDitta As String = NuovaDitta()
        Dim strError As String = ""
        ' The seed row sits at pa2_progr 7 for document 99, so the new entries must continue from
        ' it as 8 and 9.
        Inserisci("priana2", "codditt", strDitta, "pa2_progr", 7, "pa2_mmtipork", "B", "pa2_mmnumdoc", 99)
        ' The key the save is expected to take is the one after the counter's current value.
        Dim nTTKey As Integer = UltimoTTKey() + 1

        ' bCa2 turns on analytic writing for this save.
        Assert.True(Salva(BollaValorizzata(strDitta, 1), "N", strError, bCa2:=True), strError)
        ' One entry per valued line, numbered on from the company's last, not yet in general accounting.
        Dim strComune As String = "|" & New Date(2026, 3, 10).ToString(CultureInfo.InvariantCulture) & "|4010|"
        Assert.Equal({"8|0|B|1|1" & strComune & "12|40.000000|" & nTTKey, "9|0|B|1|3" & strComune & "0|10.000000|" & nTTKey}, _
                     Priana2(strDitta))
        Assert.False(NuovaClasse().TestCa2InCG(strDitta, "B", 2026, " ", 1))
        ' The transaction key is given back after the save.
        Assert.Equal(nTTKey - 1, UltimoTTKey())
    End Sub

    <Fact>
    Public Sub SenzaValoreOSenzaCa2NessunaPrimaNotaAnalitica()
        Dim strDitta As String = NuovaDitta()
        Dim strError As String = ""
        Dim nTTKey As Integer = UltimoTTKey()
        Dim ds As DataSet = BollaValorizzata(strDitta, 1)
        ds.Tables("TESTA").Rows(0)!et_flfatt = "S"

        Assert.True(Salva(ds, "N", strError, bCa2:=True), strError)
        Assert.True(Salva(BollaValorizzata(strDitta, 2), "N", strError), strError)
        Dim dsFattura As DataSet = BollaValorizzata(strDitta, 3)
        dsFattura.Tables("TESTA").Rows(0)!et_tipork = "A"
        Assert.True(Salva(dsFattura, "N", strError, bCa2:=True), strError)
        Assert.Empty(Priana2(strDitta))
        Assert.Equal(nTTKey, UltimoTTKey())
    End Sub

    ''' <summary>
    ''' Order O 2026/3: line 1 of 10 with 3 fulfilled (its status in the order database stale), line 2 of 5;
    ''' a delivery note fulfilling 7 of line 1 and 1 of line 2, with a line on no order and one on a type X.
    ''' </summary>
    Private Shared Function BollaSuOrdine(ByVal strDitta As String) As DataSet
        For Each n As Integer In {1, 2}
            Inserisci("movord", "codditt", strDitta, "mo_tipork", "O", "mo_anno", 2026, "mo_serie", " ", "mo_numord", 3, "mo_riga", n, _
                      "mo_quant", If(n = 1, 10, 5), "mo_quaeva", If(n = 1, 3, 0), "mo_flevas", "C")
        Next
        Inserisci("movord", "codditt", strDitta, "mo_tipork", "X", "mo_anno", 2026, "mo_serie", " ", "mo_numord", 3, "mo_riga", 1, "mo_quant", 9)
        Inserisci(strNetPro & ".statoord", "codditt", strDitta, "so_tipork", "O", "so_anno", 2026, "so_serie", " ", "so_numord", 3, _
                  "so_riga", 1, "so_quant", 10, "so_quaeva", 0, "so_flevas", "C")
        Dim ds As DataSet = Documento(strDitta, "B", 1)
        Dim nCau As Integer = Causale(strDitta, -1)
        ' Pairs of field name and value. Index 1 is the order type, 7 the number and 9 the line,
        ' and each is changed in place for the following lines.
        Dim oOrd() As Object = {"ec_ortipo", "O", "ec_oranno", 2026, "ec_orserie", " ", "ec_ornum", 3, "ec_orriga", 1}
        Linea(ds, 1, 1, nCau, 7D, oOrd)
        oOrd(9) = 2
        Linea(ds, 2, 1, nCau, 1D, oOrd)
        oOrd(1) = "X"
        Linea(ds, 3, 1, nCau, 1D, oOrd)
        oOrd(1) = " " : oOrd(7) = 0 : oOrd(9) = 0
        Linea(ds, 4, 1, nCau, 1D, oOrd)
        Return ds
    End Function

    ''' <summary>
    ''' Order status rows of the company in the order database, sorted by type and then line, and
    ''' compared as pipe-joined columns.
    ''' </summary>
    Private Shared Function StatoOrdini(ByVal strDitta As String) As String()
        Return Righe("SELECT so_tipork, so_riga, so_quant, so_quaeva, so_flevas FROM " & strNetPro & ".statoord" & _
                     " WHERE codditt = '" & strDitta & "' ORDER BY so_tipork, so_riga")
    End Function

    <Fact>
    Public Sub SalvataggioScriveLoStatoDegliOrdiniNelDatabaseOrdini()
        Dim strDitta As String = NuovaDitta()
        Dim strError As String = ""
        Dim ds As DataSet = BollaSuOrdine(strDitta)

        Assert.True(Salva(ds, "N", strError, strNetProDB:=strNetPro), strError)
        Assert.Equal("", strError)
        ' Read from movord after the save: line 1 now fulfilled; the X order is not one the order database keeps.
        Assert.Equal({"O|1|10.000000|10.000000|S", "O|2|5.000000|1.000000|C"}, StatoOrdini(strDitta))
        ' Without an order database nothing is written.
        Dim strAltra As String = NuovaDitta()
        Assert.True(Salva(BollaSuOrdine(strAltra), "N", strError), strError)
        ' The second company's stale row, 0 of 10 fulfilled, stays exactly as inserted.
        Assert.Equal({"O|1|10.000000|0.000000|C"}, StatoOrdini(strAltra))
    End Sub

    <Fact>
    Public Sub CancellazioneRiportaLoStatoDegliOrdiniNelDatabaseOrdini()
        Dim strDitta As String = NuovaDitta()
        Dim strError As String = ""
        Dim ds As DataSet = BollaSuOrdine(strDitta)
        Assert.True(Salva(ds, "N", strError, strNetProDB:=strNetPro), strError)

        Assert.True(Salva(ds, "D", strError, strNetProDB:=strNetPro), strError)
        Assert.Equal({"O|1|10.000000|3.000000|C", "O|2|5.000000|0.000000|C"}, StatoOrdini(strDitta))
    End Sub

    ''' <summary>
    ''' Object set as CustomClass. The tests expect CLDVEBOLL to answer these calls through the
    ''' methods of the same name here and to hand back their ByRef values.
    ''' </summary>
    Public Class Personalizzata
        Public Function GetDatdocLastDoc(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                         ByRef strTiporkOut As String, ByVal lNumdoc As Integer, ByRef strDatdocOut1 As String, _
                                         ByRef strTiporkOut1 As String) As DateTime
            ' The outputs are marked so the test can tell they came from here: the type with an
            ' asterisk, 2 January of the year as a string, and type M.
            strTiporkOut = strTipork & "*"
            strDatdocOut1 = "02/01/" & nAnno
            strTiporkOut1 = "M"
            Return New Date(nAnno, 1, 1)
        End Function

        Public Function GetMovprb(ByVal strDitta As String, ByVal bEstremiOrdine As Boolean, ByVal strTipork As String, ByVal nAnno As Integer, _
                                  ByVal strSerie As String, ByVal lnumdoc As Integer, ByVal nRiga As Integer, ByRef dttOut As DataTable, _
                                  ByRef dttOutTc As DataTable, ByVal bModTco As Boolean) As Boolean
            dttOut = New DataTable("righe")
            dttOutTc = New DataTable("taglie")
            Return True
        End Function

        Public Function EsisteDoc(ByVal strDitta As String, ByVal strTipoDoc As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                  ByVal lNumdoc As Integer, ByRef dttTmp As DataTable) As Boolean
            ' Fails on every call so the test can check that the error reaches the caller with its
            ' message.
            Throw New InvalidOperationException("archivio personalizzato non raggiungibile")
        End Function
    End Class

    <Fact>
    Public Sub LaClassePersonalizzataRispondeERestituisceIRisultatiPerRiferimento()
        Dim oCl As CLDVEBOLL = NuovaClasse()
        oCl.CustomClass = New Personalizzata
        Dim strTiporkOut As String = "", strDatdocOut1 As String = "", strTiporkOut1 As String = ""

        Assert.Equal(New Date(2026, 1, 1), oCl.GetDatdocLastDoc(NuovaDitta(), "B", 2026, " ", strTiporkOut, 5, strDatdocOut1, strTiporkOut1))
        Assert.Equal({"B*", "02/01/2026", "M"}, {strTiporkOut, strDatdocOut1, strTiporkOut1})
        ' The shorter overload reaches the custom one through the full one.
        strTiporkOut = ""
        ' The five-argument call for year 2025 yields 1 January 2025 and M*.
        Assert.Equal(New Date(2025, 1, 1), oCl.GetDatdocLastDoc(NuovaDitta(), "M", 2025, " ", strTiporkOut))
        Assert.Equal("M*", strTiporkOut)
    End Sub

    <Fact>
    Public Sub LaClassePersonalizzataRestituisceOgniTabellaESegnalaIlSuoErrore()
        Dim oCl As CLDVEBOLL = NuovaClasse()
        oCl.CustomClass = New Personalizzata
        Dim dttOut As DataTable = Nothing, dttOutTc As DataTable = Nothing

        ' Called with nine arguments while the custom method takes ten. Both tables still come
        ' back, named righe and taglie.
        Assert.True(oCl.GetMovprb(NuovaDitta(), False, "W", 2026, " ", 1, 0, dttOut, dttOutTc))
        Assert.Equal({"righe", "taglie"}, {dttOut.TableName, dttOutTc.TableName})
        ' ThrowsAny accepts any exception type. The message is only checked to contain the custom
        ' text, and the call passes one argument fewer than the custom EsisteDoc takes.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() oCl.EsisteDoc(NuovaDitta(), "B", 2026, " ", 1))
        Assert.Contains("archivio personalizzato non raggiungibile", ex.Message)
    End Sub

End Class
