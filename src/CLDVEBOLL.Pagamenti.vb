' Data-access helpers for the sales delivery-note class: each one builds a SQL string from its
' arguments, runs it through OpenRecordset, and returns a flag, a code or a DataTable passed back
' by reference. Most of them check whether rows exist in a related table for a document key made
' of company, type, year, series and number. The payment-band lookup is a chain of three
' overloads. The shortest forwards to the middle one. The middle one first offers the call to
' CustomClass, then forwards with bDocArtDeterior False to the full one, which makes the same
' custom check before choosing a code from the customer's bands. Every failure is rethrown as an
' NTSException built by GestError, with the SQL text where the method has one.
Imports System.Data.SqlClient
Imports SytaVan.CLN__STD
Imports SytaVan.CLDFUNC
Imports SytaVan.CLDCKCF
Imports SytaVan.CLE__CLN
Imports SytaVan.CLDMGDOCU
Imports SytaVan.CLDCPLAN_V
Imports SytaVan.CLDCOMON_V

Partial Public Class CLDVEBOLL
    Inherits CLDMGDOCU

    ''' <summary>
    '''     Ricersa se tra le bolle di vendita non ancora fatturate della ditta strDitta esiste
    '''     la bolla di vendita di uscite dalla produzione interna 
    ''' </summary>
    Public Overridable Function GetTipoBfProdInterna(ByVal strDitta As String) As Integer
        Dim strSQL As String = ""
        Dim dtb As New DataTable
        Dim lTipoBf As Integer = 0

        Try

            ' Only booking types whose warehouse has tb_flclavo equal to a single space and whose
            ' tb_tmagimp is non-zero qualify; the ascending order makes the first row the lowest
            ' matching code.
            strSQL = "SELECT tb_codtpbf FROM tabtpbf " & _
                     "INNER JOIN tabmaga ON  tabtpbf.codditt = tabmaga.codditt AND tabtpbf.tb_tmagazz = tabmaga.tb_codmaga " & _
                     "WHERE tabtpbf.codditt = " & CStrSQL(strDitta) & " " & _
                     "AND tabmaga.tb_flclavo = ' '  " & _
                     "AND tabtpbf.tb_tmagimp <> 0 " & _
                     "ORDER BY tb_codtpbf ASC"

            dtb = OpenRecordset(strSQL)

            ' Only the first row is read, so if codes 3 and 7 both qualify the result is 3; with
            ' no match the result is 0, which callers must read as "none found".
            If dtb.Rows.Count > 0 Then
                lTipoBf = CLN__STD.NTSCInt(dtb.Rows(0).Item("tb_codtpbf"))
            Else
                lTipoBf = 0
            End If

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError))
        Finally
            ' The code has already been copied into lTipoBf, so clearing the table here does not
            ' affect the value returned, on success or failure.
            dtb.Clear()
        End Try
        Return lTipoBf
    End Function

    ''' <summary>
    ''' The result is the reverse of a lookup: True means no gift-card movement references this
    ''' document.
    ''' </summary>
    Public Overridable Function VerificaMovimentoGiftCard(ByVal strDitta As String, ByVal strTipo As String, ByVal lAnno As Integer, ByVal strSerie As String, ByVal lNum As Integer) As Boolean
        Dim strSQL As String = ""

        Try
            strSQL = "SELECT codditt FROM movgift  " & _
                "WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " AND " & _
                "mg_tipork = " & CLN__STD.CStrSQL(strTipo) & " AND " & _
                "mg_anno = " & lAnno & " AND " & _
                "mg_serie = " & CLN__STD.CStrSQL(strSerie) & " AND " & _
                "mg_numdoc = " & lNum
            ' String keys go through CStrSQL while year and number are concatenated as plain
            ' integers; a count of zero gives True.
            Return OpenRecordset(strSQL).Rows.Count = 0

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Same rule as the gift-card check, applied to movpunti: True only when no points movement
    ''' exists for the document key.
    ''' </summary>
    Public Overridable Function VerificaMovimentoPunti(ByVal strDitta As String, ByVal strTipo As String, ByVal lAnno As Integer, ByVal strSerie As String, ByVal lNum As Integer) As Boolean
        Dim strSQL As String = ""

        Try
            strSQL = "SELECT codditt FROM movpunti  " & _
                "WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " AND " & _
                "mp_tipork = " & CLN__STD.CStrSQL(strTipo) & " AND " & _
                "mp_anno = " & lAnno & " AND " & _
                "mp_serie = " & CLN__STD.CStrSQL(strSerie) & " AND " & _
                "mp_numdoc = " & lNum
            Return OpenRecordset(strSQL).Rows.Count = 0

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Legge le note di prelievo generate dalla riga di ordine specificata
    ''' </summary>
    Public Overridable Function GetNoteDiPrelievoDaOrdine(ByVal strDitta As String, ByVal strOrTipo As String, _
                                        ByVal lOrAnno As Integer, ByVal strOrSerie As String, _
                                        ByVal lOrNum As Integer, ByVal lOrRiga As Integer, _
                                        ByRef dttOut As DataTable) As Boolean
        Dim strSQL As String = ""

        Try
            ' The LEFT JOIN marks each pick-note line with xx_evaso 'S' when some movmag row
            ' points back to it through the mm_np* columns, otherwise 'N'; if several movmag rows
            ' point to the same line, that line appears once per match.
            strSQL = "SELECT movprb.*, " & _
                        "CASE WHEN movmag.codditt IS null THEN 'N' " & _
                        "ELSE 'S' " & _
                        "END AS xx_evaso FROM movprb  " & _
                        "LEFT JOIN movmag ON movmag.codditt = movprb.codditt " & _
                        "AND movprb.mm_tipork = movmag.mm_nptipo AND movprb.mm_anno = movmag.mm_npanno " & _
                        " AND movprb.mm_serie = movmag.mm_npserie AND movprb.mm_numdoc = movmag.mm_npnum" & _
                        " AND movprb.mm_riga = movmag.mm_npriga " & _
                        " WHERE movprb.codditt = " & CStrSQL(strDitta) & _
                        " AND movprb.mm_ortipo = " & CStrSQL(strOrTipo) & _
                        " AND movprb.mm_oranno = " & lOrAnno & _
                        " AND movprb.mm_orserie = " & CStrSQL(strOrSerie) & _
                        " AND movprb.mm_ornum = " & lOrNum & _
                        " AND movprb.mm_orriga = " & lOrRiga

            ' The caller receives a new table in dttOut; an empty table means the order line
            ' produced no notes. The method never returns False, because errors are thrown
            ' instead.
            dttOut = OpenRecordset(strSQL)

            Return True
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Questa Func state copiata dal CLDCMGD0 la sola ragione è per chiudere tutti i recordset che la funzione lasciava aperti
    ''' </summary>
    Public Overridable Function CheckDatiIntra(ByVal strDitta As String, ByVal strTipo As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer) As Boolean

        Dim strSQL As String = ""
        Dim dttDichInt As New DataTable

        Try

            ' Only existence matters, so TOP 1 is enough to decide the result.
            strSQL = "SELECT top 1 codditt  FROM intrac " & _
                        " WHERE codditt = " & CStrSQL(strDitta) & _
                        " AND ik_tmtipork = " & CStrSQL(strTipo) & _
                        " AND ik_tmanno = " & nAnno & _
                        " AND ik_tmserie = " & CStrSQL(strSerie) & _
                        " AND ik_tmnumdoc = " & lNumdoc
            dttDichInt = OpenRecordset(strSQL)

            If dttDichInt.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError))
        Finally
            ' Clear runs after the Boolean has already been chosen, so it cannot change what is
            ' returned.
            dttDichInt.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Legge la tabella TABDURI 
    ''' </summary>
    Public Overridable Function GetTabduri(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, _
    ByRef dttOut As System.Data.DataTable) As Boolean

        Dim strSQL As String = ""

        Try
            ' DISTINCT collapses duplicates when several moviva lines of the same registration map
            ' to one tabduri row; the join matches tabduri's year to the year of mi_datreg, and
            ' rows with mi_nregiva 0 are left out.
            strSQL = "SELECT DISTINCT " & _
                        "tb_utipreg, tb_udatreg, tb_unureg " & _
                        " FROM tabduri " & _
                        "INNER JOIN moviva ON tabduri.codditt = moviva.codditt AND tabduri.tb_utipreg = moviva.mi_tregiva " & _
                            "AND tabduri.tb_unumreg = moviva.mi_nregiva AND tabduri.tb_anno = year(moviva.mi_datreg) " & _
                        "WHERE moviva.codditt = " & CStrSQL(strDitta) & " AND moviva.mi_datreg = " & CDataSQL(strDatreg) & _
                            " AND moviva.mi_numreg = " & CStr(lNumreg) & " AND moviva.mi_nregiva <> 0"
            ' Keeps entries at or after the given date and number pair; for day D and number 5, a
            ' row on day D with number 4 is dropped, D with 5 is kept, and any later day is kept
            ' whatever its number.
            strSQL = strSQL & " AND (tb_udatreg > " & CDataSQL(strDatreg) & " " & _
                            "OR (tb_udatreg = " & CDataSQL(strDatreg) & " AND tb_unureg >= " & CStr(lNumreg) & "))"
            ' Success always returns True; an empty dttOut is the only sign that nothing matched.
            dttOut = OpenRecordset(strSQL)

            Return True

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError))
        End Try


    End Function

    ''' <summary>
    ''' Legge tutti gli effetti  di un conto effetti
    ''' </summary>
    Public Overridable Function GetScadEffetti(ByVal strDitta As String, ByVal lContoEff As Integer, ByVal nAnnpar As Integer, _
                                        ByVal strAlfpar As String, ByVal lNumpar As Integer, ByVal nRata As Integer, _
                                        ByRef dttOut As DataTable) As Boolean
        Dim strSQL As String = ""

        Try
            ' The match is on the full installment key (account, year, alpha part, number,
            ' installment), and only date, registration number and the settled flag are returned.
            strSQL = "SELECT sc_datreg, sc_numreg, sc_flsaldato FROM scaden WHERE " & _
            "codditt = " & CStrSQL(strDitta) & " AND " & _
            "sc_conto = " & lContoEff & " AND " & _
            "sc_annpar = " & nAnnpar & " AND " & _
            "sc_alfpar = " & CStrSQL(strAlfpar) & " AND " & _
            "sc_numpar = " & lNumpar & " AND " & _
            "sc_numrata = " & nRata

            ' As with the other readers, the result is True or an exception, never False.
            dttOut = OpenRecordset(strSQL)

            Return True

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    '''  Ritorna True perché c'è ed è già stato gestito la dichiarazione di intento
    ''' </summary>
    Public Overridable Function TestDichint(ByVal strDitta As String, ByVal strTipo As String, _
                                   ByVal nAnno As Integer, ByVal lNumdoc As Integer) As Boolean
        Dim dttDichInt As New DataTable
        Dim strSQL As String = ""

        Try

            strSQL = " SELECT * FROM dichint WHERE codditt = " & _
                               CStrSQL(strDitta) & " AND " & _
                                "di_tipo = " & CStrSQL(strTipo) & " AND " & _
                                "di_anno = " & nAnno & " AND " & _
                                "di_numero = " & lNumdoc

            dttDichInt = OpenRecordset(strSQL)

            ' True when at least one dichint row matches company, type, year and number; series is
            ' not part of this key.
            If dttDichInt.Rows.Count = 0 Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError))
        Finally
            ' The table is cleared and disposed on every path, including after Return and after an
            ' exception.
            dttDichInt.Clear()
            dttDichInt.Dispose()
        End Try


    End Function

    Public Overridable Function RitornaCodicePagamentoPerScaglioni(ByVal strDitta As String, ByVal strTipork As String, ByVal nCodtpbf As Integer, ByVal lConto As Integer, _
                                                       ByVal lImportoIn As Decimal, ByRef lImportoOut As Decimal, _
                                                       ByVal nCodpagaIn As Integer, ByRef nCodpagaOut As Integer, _
                                                       ByRef strDespagaOut As String, ByRef bInferioreAImportoMinimo As Boolean) As Boolean

        ' Passo is never assigned, so errors from this overload reach GestError without any SQL
        ' text.
        Dim Passo As String = ""

        Try

            ' Decimal.Zero and False are passed to ByRef parameters as temporaries. Whatever the
            ' full overload writes into them is lost, so callers of this overload never see
            ' lImportoOut2 or bInferioreAImportoMassimo.
            Return RitornaCodicePagamentoPerScaglioni(strDitta, strTipork, nCodtpbf, lConto, lImportoIn, lImportoOut, nCodpagaIn, nCodpagaOut, strDespagaOut, bInferioreAImportoMinimo, Decimal.Zero, False)

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, Passo, Me.oApp.InfoError))
        End Try
    End Function

    Public Overridable Function RitornaCodicePagamentoPerScaglioni(ByVal strDitta As String, ByVal strTipork As String, ByVal nCodtpbf As Integer, ByVal lConto As Integer, _
                                                       ByVal lImportoIn As Decimal, ByRef lImportoOut As Decimal, _
                                                       ByVal nCodpagaIn As Integer, ByRef nCodpagaOut As Integer, _
                                                       ByRef strDespagaOut As String, ByRef bInferioreAImportoMinimo As Boolean, _
                                                       ByRef lImportoOut2 As Decimal, ByRef bInferioreAImportoMassimo As Boolean) As Boolean
        Try

            Dim oRitorno As Object = Nothing
            ' Arguments are packed in declaration order, so the ByRef outputs sit at indexes 5, 7,
            ' 8, 9, 10 and 11, which is where they are read back from if the custom class handles
            ' the call.
            Dim oParPassaggio As New System.Collections.ArrayList(New Object() {strDitta, strTipork, nCodtpbf, lConto, lImportoIn, lImportoOut, nCodpagaIn, nCodpagaOut, strDespagaOut, bInferioreAImportoMinimo, lImportoOut2, bInferioreAImportoMassimo})
            ' When the custom function runs, its list values and return value replace the standard
            ' logic entirely; otherwise control falls through to the full overload.
            If CLN__STD.CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), oParPassaggio, oRitorno) Then
                lImportoOut = NTSCDec(oParPassaggio(5))
                nCodpagaOut = NTSCInt(oParPassaggio(7))
                strDespagaOut = NTSCStr(oParPassaggio(8))
                bInferioreAImportoMinimo = oParPassaggio(9)
                lImportoOut2 = NTSCDec(oParPassaggio(10))
                bInferioreAImportoMassimo = oParPassaggio(11)
                Return CBool(oRitorno)
            End If

            ' Passing False selects the standard payment columns rather than the
            ' deteriorated-article ones.
            Return RitornaCodicePagamentoPerScaglioni(strDitta, strTipork, nCodtpbf, lConto, lImportoIn, lImportoOut, nCodpagaIn, nCodpagaOut, strDespagaOut, bInferioreAImportoMinimo, lImportoOut2, bInferioreAImportoMassimo, False)


        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, "", Me.oApp.InfoError))
        End Try
    End Function

    Public Overridable Function RitornaCodicePagamentoPerScaglioni(ByVal strDitta As String, ByVal strTipork As String, ByVal nCodtpbf As Integer, ByVal lConto As Integer, _
                                                       ByVal lImportoIn As Decimal, ByRef lImportoOut As Decimal, _
                                                       ByVal nCodpagaIn As Integer, ByRef nCodpagaOut As Integer, _
                                                       ByRef strDespagaOut As String, ByRef bInferioreAImportoMinimo As Boolean, _
                                                       ByRef lImportoOut2 As Decimal, ByRef bInferioreAImportoMassimo As Boolean, ByVal bDocArtDeterior As Boolean) As Boolean
        Dim strSQL As String = ""
        Dim dttResult As New DataTable
        Dim strCampiPagamenti As String = ""
        Dim strColPagamenti() As String

        Try
            Dim oRitorno As Object = Nothing
            ' The list carries bDocArtDeterior at index 12, but the outputs are read back from the
            ' same indexes as in the shorter overload.
            Dim oParPassaggio As New System.Collections.ArrayList(New Object() {strDitta, strTipork, nCodtpbf, lConto, lImportoIn, lImportoOut, nCodpagaIn, nCodpagaOut, strDespagaOut, bInferioreAImportoMinimo, lImportoOut2, bInferioreAImportoMassimo, bDocArtDeterior})
            If CLN__STD.CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), oParPassaggio, oRitorno) Then
                lImportoOut = NTSCDec(oParPassaggio(5))
                nCodpagaOut = NTSCInt(oParPassaggio(7))
                strDespagaOut = NTSCStr(oParPassaggio(8))
                bInferioreAImportoMinimo = oParPassaggio(9)
                lImportoOut2 = NTSCDec(oParPassaggio(10))
                bInferioreAImportoMassimo = oParPassaggio(11)
                Return CBool(oRitorno)
            End If

            ' The deteriorated-article columns are aliased to the standard names, so the band
            ' logic below reads the same column names in both cases; the descriptions are joined
            ' on the columns selected.
            If bDocArtDeterior = True Then
                strCampiPagamenti = "an_codpagadet AS an_codpag, an_codpagadet2 AS an_codpaga2, an_codpagadet3 AS an_codpaga3,"
                strColPagamenti = New String() {"an_codpagadet2", "an_codpagadet3", "an_codpagadet"}
            Else
                strCampiPagamenti = "an_codpag, an_codpaga2, an_codpaga3,"
                strColPagamenti = New String() {"an_codpaga2", "an_codpaga3", "an_codpag"}
            End If
            ' Types B, M, I, T, U, W and Z never get a band code. For F, the lookup stops when the
            ' booking type has tb_flresocl 'N'; if that type has no tabtpbf row, the lookup
            ' continues. Every other type goes straight to the customer lookup.
            Select Case strTipork
                Case "B", "M", "I", "T", "U", "W", "Z"
                    Return False
                Case "F" 'tipo fatture solo Fatture Differite e Indifferenziate
                    'Inizio 20201006 RQC20200811
                    strSQL = "SELECT tb_flresocl FROM tabtpbf WHERE codditt = " & CStrSQL(strDitta) & _
                    "   AND tb_codtpbf = " & nCodtpbf & _
                    "   AND tb_flresocl = 'N'"
                    dttResult = OpenRecordset(strSQL)
                    If dttResult.Rows.Count > 0 Then
                        Return False
                    End If
                    'fine 20201006 RQC20200811
            End Select
            ' The joins are crossed on purpose: tabpaga_1 (Despaga1) describes the second code,
            ' tabpaga_2 (Despaga2) the third, and tabpaga_3 (Despaga) the first, matching the
            ' branches below. The WHERE clause skips customers with both thresholds at zero.
            strSQL = "SELECT " & strCampiPagamenti & " an_codpagscagl1, an_codpagscagl2, " & _
                     "      tabpaga_1.tb_despaga AS Despaga1, tabpaga_2.tb_despaga AS Despaga2, tabpaga_3.tb_despaga AS Despaga " & _
                     " FROM anagra  " & _
                     " LEFT JOIN tabpaga AS tabpaga_1 ON anagra." & strColPagamenti(0) & " = tabpaga_1.tb_codpaga " & _
                     " LEFT JOIN tabpaga AS tabpaga_2 ON anagra." & strColPagamenti(1) & " = tabpaga_2.tb_codpaga " & _
                     " LEFT JOIN tabpaga AS tabpaga_3 ON anagra." & strColPagamenti(2) & " = tabpaga_3.tb_codpaga" & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     "   AND an_conto = " & CStr(lConto) & _
                     "   AND (an_codpagscagl1 <> 0 OR an_codpagscagl2 <> 0)"
            dttResult = OpenRecordset(strSQL)
            ' No band configured for this customer means no substitution; only the first row is
            ' read.
            If dttResult.Rows.Count = 0 Then Return False
            With dttResult.Rows(0)
                ' The branches are tested in order. Example with thresholds 1000 and 5000, codes
                ' an_codpag 10, an_codpaga2 20, an_codpaga3 30 and nCodpagaIn 10: an amount of 800
                ' or exactly 1000 gives 20, and 5000 or more gives 30. An amount of 3000 would
                ' give 10, but that equals nCodpagaIn, so the result is False. If the thresholds
                ' overlap, the first branch wins.
                If CLN__STD.NTSCInt(.Item("an_codpaga2")) <> 0 And CLN__STD.NTSCInt(.Item("an_codpaga2")) <> nCodpagaIn _
                            And NTSCDec(.Item("an_codpagscagl1")) <> 0 And lImportoIn <= NTSCDec(.Item("an_codpagscagl1")) Then
                    '' ho trovato la prima capochiave per cui faccio tale sostituzione
                    nCodpagaOut = CLN__STD.NTSCInt(.Item("an_codpaga2"))
                    ' Below the first threshold, both flags are True and only lImportoOut carries
                    ' a limit; lImportoOut2 is reset to 0.
                    bInferioreAImportoMinimo = True
                    bInferioreAImportoMassimo = True
                    lImportoOut = NTSCDec(.Item("an_codpagscagl1"))
                    lImportoOut2 = 0
                    strDespagaOut = CLN__STD.NTSCStr(.Item("Despaga1"))
                    Return True
                ElseIf CLN__STD.NTSCInt(.Item("an_codpaga3")) <> 0 And CLN__STD.NTSCInt(.Item("an_codpaga3")) <> nCodpagaIn _
                                    And NTSCDec(.Item("an_codpagscagl2")) <> 0 And lImportoIn >= NTSCDec(.Item("an_codpagscagl2")) Then
                    '' ho trovato la seconda capochiave per cui faccio tale sostituzione
                    nCodpagaOut = CLN__STD.NTSCInt(.Item("an_codpaga3"))
                    ' At or above the second threshold, both flags are False, and lImportoOut
                    ' holds the second threshold rather than the first.
                    bInferioreAImportoMinimo = False
                    bInferioreAImportoMassimo = False
                    lImportoOut = NTSCDec(.Item("an_codpagscagl2"))
                    lImportoOut2 = 0
                    strDespagaOut = CLN__STD.NTSCStr(.Item("Despaga2"))
                    Return True
                ElseIf CLN__STD.NTSCInt(.Item("an_codpag")) <> 0 And CLN__STD.NTSCInt(.Item("an_codpag")) <> nCodpagaIn _
                                  And _
                                    (NTSCDec(.Item("an_codpagscagl1")) <> 0 And lImportoIn >= NTSCDec(.Item("an_codpagscagl1"))) And _
                                        (NTSCDec(.Item("an_codpagscagl2")) <> 0 And lImportoIn < NTSCDec(.Item("an_codpagscagl2"))) Then
                    '' ho trovato la terza capochiave per cui faccio tale sostituzione
                    nCodpagaOut = CLN__STD.NTSCInt(.Item("an_codpag"))
                    ' The middle band needs both thresholds non-zero and reports both of them:
                    ' lImportoOut is the lower limit and lImportoOut2 the upper one.
                    bInferioreAImportoMinimo = False
                    bInferioreAImportoMassimo = True
                    lImportoOut = NTSCDec(.Item("an_codpagscagl1"))
                    lImportoOut2 = NTSCDec(.Item("an_codpagscagl2"))
                    strDespagaOut = CLN__STD.NTSCStr(.Item("Despaga"))
                    Return True
                End If
            End With

            ' When no branch applies, none of the ByRef outputs is written, so callers should use
            ' them only after a True result.
            Return False
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError))
        Finally
            ' Only the table from the last query is cleared and disposed here.
            dttResult.Clear()
            dttResult.Dispose()
        End Try

    End Function

End Class
