''' <summary>Does a document or line exist, last and neighbouring documents, protocol numbering.</summary>
Public Class EsistenzaDocumentiTests

    ''' <summary>
    ''' Writes a header to testprb for type W and to testmag for any other type, always in 2026. IIf
    ''' evaluates both branches, so the default date New Date(2026, 1, lNumdoc) is built even when
    ''' dtData is given, which means lNumdoc must lie between 1 and 31.
    ''' </summary>
    Private Shared Sub Testata(ByVal strDitta As String, ByVal strTipo As String, ByVal lNumdoc As Integer, _
                               Optional ByVal strSerie As String = " ", Optional ByVal dtData As Date = Nothing)
        Inserisci(IIf(strTipo = "W", "testprb", "testmag").ToString, "codditt", strDitta, "tm_tipork", strTipo, "tm_anno", 2026, _
                  "tm_serie", strSerie, "tm_numdoc", lNumdoc, "tm_datdoc", IIf(dtData = Nothing, New Date(2026, 1, lNumdoc), dtData))
    End Sub

    <Fact>
    Public Sub EsisteDocTrovaIlDocumentoNelGruppoDiNumerazione()
        Dim strDitta As String = NuovaDitta()
        Testata(strDitta, "N", 5)
        Dim oCl As CLDVEBOLL = NuovaClasse()
        Dim dtt As New DataTable

        Assert.True(oCl.EsisteDoc(strDitta, "A", 2026, " ", 5))
        Assert.True(oCl.EsisteDoc(strDitta, "£", 2026, " ", 5, dtt))
        Assert.Equal("N", CStr(dtt.Rows(0)!tm_tipork))
        Assert.False(oCl.EsisteDoc(strDitta, "B", 2026, " ", 5))
    End Sub

    <Fact>
    Public Sub EsisteDocLeggeTestprbPerW()
        Dim strDitta As String = NuovaDitta()
        Testata(strDitta, "W", 3)
        Testata(strDitta, "B", 4)

        Assert.True(NuovaClasse().EsisteDoc(strDitta, "W", 2026, " ", 3))
        Assert.False(NuovaClasse().EsisteDoc(strDitta, "W", 2026, " ", 4))
    End Sub

    <Fact>
    Public Sub CheckEsistDiceIlTipoTrovatoECercaLaSerieVuotaComeSpazio()
        Dim strDitta As String = NuovaDitta()
        Testata(strDitta, "K", 7)
        Dim bEsiste As Boolean
        Dim strTipo As String = "x"

        Assert.True(NuovaClasse().CheckEsist(strDitta, "L", 2026, "", 7, bEsiste, strTipo))
        Assert.True(bEsiste)
        Assert.Equal("K", strTipo)

        ' Asked for as F, the K header is not found, and both outputs are reset.
        Assert.True(NuovaClasse().CheckEsist(strDitta, "F", 2026, "", 7, bEsiste, strTipo))
        Assert.False(bEsiste)
        Assert.Equal("", strTipo)
    End Sub

    <Fact>
    Public Sub SerieConApiceNonRompeLaQuery()
        Dim strDitta As String = NuovaDitta()
        Testata(strDitta, "B", 1, "A'")

        Assert.True(NuovaClasse().EsisteDoc(strDitta, "B", 2026, "A'", 1))
    End Sub

    <Fact>
    Public Sub RigaDelDocumentoEsisteESiLegge()
        Dim strDitta As String = NuovaDitta()
        Inserisci("movmag", "codditt", strDitta, "mm_tipork", "B", "mm_anno", 2026, "mm_serie", " ", "mm_numdoc", 2, "mm_riga", 1, "mm_codart", "ART1")
        Inserisci("movprb", "codditt", strDitta, "mm_tipork", "W", "mm_anno", 2026, "mm_serie", " ", "mm_numdoc", 2, "mm_riga", 1, "mm_codart", "ARTW")
        Dim oCl As CLDVEBOLL = NuovaClasse()
        Dim dtt As DataTable = Nothing

        Assert.True(oCl.EsisteMovmagRiga(strDitta, "B", 2026, " ", 2, 1))
        Assert.False(oCl.EsisteMovmagRiga(strDitta, "B", 2026, " ", 2, 2))

        Assert.True(oCl.GetMovmagRiga(strDitta, "B", 2026, " ", 2, 1, dtt))
        Assert.Equal("MOVMAG", dtt.TableName)
        Assert.Equal("ART1", CStr(dtt.Rows(0)!mm_codart))

        oCl.GetMovmagRiga(strDitta, "W", 2026, " ", 2, 1, dtt)
        Assert.Equal("MOVMAG", dtt.TableName)
        Assert.Equal("ARTW", CStr(dtt.Rows(0)!mm_codart))
    End Sub

    <Fact>
    Public Sub GetDatdocLastDocDaUltimoPrecedenteESuccessivo()
        Dim strDitta As String = NuovaDitta()
        For Each n As Integer In {8, 9, 12, 15}
            Testata(strDitta, IIf(n = 12, "E", "A").ToString, n)
        Next
        Dim oCl As CLDVEBOLL = NuovaClasse()
        Dim strTipo As String = ""
        Dim strDataDopo As String = ""
        Dim strTipoDopo As String = ""

        ' Without a number, D gives the date of the highest-numbered document its lookup reaches:
        ' 15 January, from number 15, typed A.
        Assert.Equal(New Date(2026, 1, 15), oCl.GetDatdocLastDoc(strDitta, "D", 2026, " ", strTipo))
        Assert.Equal("A", strTipo)

        ' Number 10 does not exist. The document before it is 9, dated 9 January. The one after is
        ' 12, whose date comes back as a string and whose type is E.
        Assert.Equal(New Date(2026, 1, 9), oCl.GetDatdocLastDoc(strDitta, "A", 2026, " ", strTipo, 10, strDataDopo, strTipoDopo))
        Assert.Equal(New Date(2026, 1, 12), CDate(strDataDopo))
        Assert.Equal("E", strTipoDopo)
    End Sub

    <Fact>
    Public Sub GetDatdocLastDocSenzaDocumenti()
        Dim strTipo As String = "x"
        Dim strDataDopo As String = "x"
        Dim strTipoDopo As String = "x"

        Assert.Equal(New Date(1900, 1, 1), NuovaClasse().GetDatdocLastDoc(NuovaDitta(), "B", 2026, " ", strTipo, 4, strDataDopo, strTipoDopo))
        Assert.Equal("", strTipo & strDataDopo & strTipoDopo)
    End Sub

    <Fact>
    Public Sub GetNregivaPerNumprotLeggeLaNumerazioneL()
        Dim strDitta As String = NuovaDitta()
        Inserisci("tabnuma", "codditt", strDitta, "tb_numtipo", "L", "tb_numserie", "B", "tb_numcodl", 2026, "tb_numval", 41, "tb_alfpro", "X")
        Dim strAlfpro As String = "old"

        Assert.Equal(41, NuovaClasse().GetNregivaPerNumprot(strDitta, "B", 2026))
        Assert.Equal(41, NuovaClasse().GetNregivaPerNumprot(strDitta, "B", 2026, strAlfpro))
        Assert.Equal("X", strAlfpro)

        Assert.Equal(0, NuovaClasse().GetNregivaPerNumprot(strDitta, "B", 2025, strAlfpro))
        Assert.Equal("", strAlfpro)
    End Sub

End Class
