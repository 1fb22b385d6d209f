' Runs read-only checks and lookups against the company database, plus one transactional reversal
' of stock and order progressives, for a document identified by company, type, year, series and
' number. Each method builds its SQL by concatenation, quoting text values with CLN__STD.CStrSQL
' and inlining numbers, then runs it through the inherited OpenRecordset or Execute. Any exception
' is wrapped in an NTSException that carries the SQL text, so callers see either a result or that
' exception. DocStornaImportExport is the only method that writes, and it keeps every step on one
' connection and transaction that it opens and closes itself. The other methods share no state
' beyond the inherited members. Option Strict Off allows the implicit Object conversions used
' here, such as the IIf result and the custom-hook return values.
Option Strict Off
Option Explicit On
Imports System.Data.Common
Partial Public Class CLDVEBOLL
    Inherits CLDMGDOCU

    ''' <summary>
    ''' Returns True when tabtcon has at least one row for the company. TOP 1 caps the read at one
    ''' row, so the ORDER BY only decides which row is fetched and does not change the result.
    ''' </summary>
    Public Overridable Function CheckRkinTabtcon(ByVal strDitta As String) As Boolean
        Dim rspTmp As DataTable
        Dim strSQL As String = ""
        ' Created up front so the Finally block's Clear has an object to work on even when
        ' OpenRecordset throws before the assignment.
        rspTmp = New DataTable
        Try
            strSQL = "SELECT TOP 1 * FROM tabtcon WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " ORDER BY tb_codtcon"
            rspTmp = OpenRecordset(strSQL)
            If rspTmp.Rows.Count > 0 Then
                CheckRkinTabtcon = True
            Else
                CheckRkinTabtcon = False
            End If
        Catch Excp As Exception
            Throw New NTSException(CLN__STD.GestError(Excp, Me, strSQL, oApp.InfoError))
        Finally
            rspTmp.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Returns True whenever the query runs, even if it finds no rows. Callers must check
    ''' dttOut.Rows for the exercise start date.
    ''' </summary>
    Public Overridable Function DataInizioEsercizio(ByVal strDitta As String, ByRef dttOut As DataTable) As Boolean
        Dim strSQL As String = ""
        Try
            ' The join keeps only the tabesco row whose code equals tabanaz.tb_escomp for the same
            ' company. A company without a matching exercise therefore yields an empty table, not
            ' an error.
            strSQL = "SELECT tb_dtineser FROM tabesco INNER JOIN tabanaz ON tabesco.codditt = tabanaz.codditt" & _
                    " AND tabesco.tb_codesco = tabanaz.tb_escomp WHERE tabanaz.codditt = " & CLN__STD.CStrSQL(strDitta)
            dttOut = OpenRecordset(strSQL)
            Return True
        Catch Excp As Exception
            Throw New NTSException(CLN__STD.GestError(Excp, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Counts the document's rows that carry a PM task id and returns the count in the single
    ''' column Records of dttOut. The Boolean result only means the query ran.
    ''' </summary>
    Public Overridable Function CheckPM(ByVal strDitta As String, ByVal strtipoRk As String, ByVal nAnno As Integer, _
                                        ByVal strSerie As String, ByVal lNumDoc As Integer, ByRef dttOut As DataTable) As Boolean
        Dim strSQL As String = ""
        Try
            ' Type "W" reads movprb and every other type reads movmag. Both tables must expose the
            ' same mm_ column names for this WHERE clause to work.
            strSQL = "SELECT Count(*) As Records FROM " & NTSCStr(IIf(strtipoRk = "W", "movprb", "movmag")) & _
                            " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                            " AND mm_tipork = " & CLN__STD.CStrSQL(strtipoRk) & _
                            " AND mm_anno = " & nAnno & _
                            " AND mm_serie = " & CLN__STD.CStrSQL(strSerie) & _
                            " AND mm_numdoc = " & lNumDoc & _
                                " AND mm_pmtaskid <> 0" 'Se il documento ha Task PM, devo segnalare documenti già importati per relazione con Manuali PM

            dttOut = OpenRecordset(strSQL)
            Return True
        Catch Excp As Exception
            Throw New NTSException(CLN__STD.GestError(Excp, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Reverses a document's effect on order and stock progressives inside a single transaction.
    ''' When bModTco is set, the TC routines run first, then two stored procedures. Type "T" repeats
    ''' every step for type "U" with the same year, series and number. A False return comes with a
    ''' translated message in strMsg. Any other failure throws.
    ''' </summary>
    Public Overridable Function DocStornaImportExport(ByVal strDitta As String, _
                                                  ByVal bModTco As Boolean, _
                                                  ByVal strInizioEsercizio As String, _
                                                  ByVal strTipoRk As String, _
                                                  ByVal nAnno As Integer, _
                                                  ByVal strSerie As String, _
                                                  ByVal lNumDoc As Integer, _
                                                  ByRef strMsg As String) As Boolean
        Dim cnTrans As DbConnection = Nothing
        Dim strSQL As String = ""
        Try
            ' Opens a dedicated connection. Every AggArtproTC, AggMovOrdTC and Execute call below
            ' receives it, so that all the updates commit or roll back together.
            cnTrans = ApriDB()
            ApriTrans(cnTrans)

            If bModTco Then
                ' The argument 1 is passed to every routine and stored procedure in this method.
                ' On failure, the method returns early, and the Finally block still sees the open
                ' transaction, rolls it back and closes the connection.
                If Not AggArtproTC(strDitta, strTipoRk, nAnno, strSerie, lNumDoc, 1, cnTrans) Then
                    strMsg = oApp.Tr(Me, 129381109519036898, "Si sono verificati degli errori nello storno progressivi TC (AggArtProTC)." & vbCrLf & "    Elaborazione non effettuata.")
                    Return False
                End If
                If Not AggMovOrdTC(strDitta, strTipoRk, nAnno, strSerie, lNumDoc, 1, cnTrans) Then
                    strMsg = oApp.Tr(Me, 129381110124017538, "Si sono verificati degli errori nello storno ordini TC (AggMovOrdTC)." & vbCrLf & "    Elaborazione non effettuata.")
                    Return False
                End If

                ' For a "T" document, the TC reversal is repeated with type "U" and the same year,
                ' series and number, before any stored procedure runs.
                If strTipoRk = "T" Then
                    If Not AggArtproTC(strDitta, "U", nAnno, strSerie, lNumDoc, 1, cnTrans) Then
                        strMsg = oApp.Tr(Me, 129381110452132038, "Si sono verificati degli errori nello storno progressivi TC U (AggArtProTC)." & vbCrLf & "    Elaborazione non effettuata.")
                        Return False
                    End If
                    If Not AggMovOrdTC(strDitta, "U", nAnno, strSerie, lNumDoc, 1, cnTrans) Then
                        strMsg = oApp.Tr(Me, 129381111076174568, "Si sono verificati degli errori nello storno ordini TC U (AggMovOrdTC)." & vbCrLf & "    Elaborazione non effettuata.")
                        Return False
                    End If
                End If
            End If

            ' Produces a command such as bussp_aggmovord9 'T', <anno>, '<serie>', <numdoc>, 1,
            ' '<ditta>'. It always runs before bussp_aggartpro9 for the same type.
            strSQL = "bussp_aggmovord9 " & CLN__STD.CStrSQL(strTipoRk) & ", " & _
                        nAnno & ", " & _
                        CLN__STD.CStrSQL(strSerie) & ", " & _
                        lNumDoc & ", 1, " & _
                        CLN__STD.CStrSQL(strDitta)

            Execute(strSQL, , cnTrans)

            ' Besides the document key, this procedure takes the exercise start date (formatted by
            ' CLN__STD.CDataSQL) and the application's unit-price decimal count, both passed as
            ' text.
            strSQL = "bussp_aggartpro9 " & CLN__STD.CStrSQL(strTipoRk) & ", " & _
                        nAnno & ", " & _
                        CLN__STD.CStrSQL(strSerie) & ", " & _
                        lNumDoc & ", 1, " & _
                        CLN__STD.CDataSQL(strInizioEsercizio) & ", " & _
                        CStr(oApp.NDecPrzUn) & ", " & _
                        CLN__STD.CStrSQL(strDitta)

            Execute(strSQL, , cnTrans)

            ' Repeats both procedures in the same order with the literal type 'U', mirroring the
            ' TC step above.
            If strTipoRk = "T" Then

                strSQL = "bussp_aggmovord9 'U', " & _
                            nAnno & ", " & _
                            CLN__STD.CStrSQL(strSerie) & ", " & _
                            lNumDoc & ", 1, " & _
                            CLN__STD.CStrSQL(strDitta)

                Execute(strSQL, , cnTrans)

                strSQL = "bussp_aggartpro9 'U', " & _
                            nAnno & ", " & _
                            CLN__STD.CStrSQL(strSerie) & ", " & _
                            lNumDoc & ", 1, " & _
                            CLN__STD.CDataSQL(strInizioEsercizio) & ", " & _
                            CStr(oApp.NDecPrzUn) & ", " & _
                            CLN__STD.CStrSQL(strDitta)

                Execute(strSQL, , cnTrans)

            End If

            ' ChiudiTrans runs only after every step has succeeded. The connection is then closed
            ' here, so the Finally checks find nothing left to undo on the success path.
            ChiudiTrans()
            cnTrans.Close()

            Return True

        Catch Excp As Exception
            ' On an exception, an open transaction is rolled back and the connection closed before
            ' the error is wrapped and rethrown with the last SQL text attempted.
            If IsInTrans Then AnnullaTrans()
            If Not cnTrans Is Nothing Then
                If cnTrans.State = ConnectionState.Open Then
                    cnTrans.Close()
                End If
            End If

            Throw New NTSException(CLN__STD.GestError(Excp, Me, strSQL, oApp.InfoError))
        Finally
            ' Runs on every exit path, including the early Return False branches, which neither
            ' commit nor roll back on their own.
            If IsInTrans Then AnnullaTrans()
            If Not cnTrans Is Nothing Then
                If cnTrans.State = ConnectionState.Open Then
                    cnTrans.Close()
                End If
            End If
        End Try
    End Function

    ''' <summary>
    ''' True when repers has a 'RetailClieGenerico' entry whose numeric value equals lConto for the
    ''' company. No match gives False.
    ''' </summary>
    Public Overridable Function IsClientePrivato(ByVal strDitta As String, ByVal lConto As Integer) As Boolean
        Dim strSQL As String = ""
        Try
            strSQL = "SELECT * FROM repers " & _
                    " WHERE re_tipo = 'RetailClieGenerico'" & _
                    " AND re_valnum = " & lConto & _
                    " AND codditt = " & CLN__STD.CStrSQL(strDitta)

            Return (OpenRecordset(strSQL).Rows.Count <> 0)

        Catch Excp As Exception
            Throw New NTSException(CLN__STD.GestError(Excp, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Returns, in the dataset table "SALDI", the positive net quantities per article, phase,
    ''' variant/size code and cv reference. These come from type V or U movements for the given
    ''' warehouse, account and destination, with the document being edited left out. Every row
    ''' starts unselected ('N') with a zero quantity to process, ready for the caller to fill in.
    ''' </summary>
    Public Overridable Function CreaSaldiCtoVisione(ByVal strDitta As String,
                                                    ByVal strTipork As String,
                                                    ByVal nAnno As Integer,
                                                    ByVal strSerie As String,
                                                    ByVal lNumdoc As Integer,
                                                    ByVal nMagaz As Integer,
                                                    ByVal lConto As Integer,
                                                    ByVal lCoddest As Integer,
                                                    ByVal strCodart As String,
                                                    ByVal nFase As Integer,
                                                    ByRef dsOut As DataSet) As Boolean
        Dim strSQL As String = ""
        Dim nCiclo As Integer = 0
        Try
            ' mm_qtares is the signed net quantity, sum(mm_quant * km_carscar). For example, a row
            ' of 10 with km_carscar 1 and a row of 4 with km_carscar -1 give 6. Descriptive
            ' columns use MIN or MAX, so they stay out of the GROUP BY.
            strSQL = "SELECT 'N' as xx_selez, mm_codart, mm_fase, min(mm_descr) as mm_descr, min(af_descr) as mm_desfase," & _
                    " min(mm_ump) as mm_ump, " & _
                    " sum(mm_quant * km_carscar) as mm_qtares, 0.0 as mm_quadaeva, " & _
                    " max(alo_lottox) as mm_lotto, min(mm_commeca) as mm_commeca, min(mm_subcommeca) as mm_subcommeca, " & _
                    " ar_codtagl as xx_codtagl," & _
                    " mm_cvtipo, mm_cvanno, mm_cvserie, mm_cvnum, mm_cvriga," & _
                    " min(mm_desint) as mm_desint, min(mm_note) as mm_note, "

            'Memorizzo anche le quantità delle singole mensole (max.24)
            For nCiclo = 1 To 24
                ' For nCiclo = 7, this appends "sum(mm_quant07 * km_carscar) as mm_qtares_07, 0.0
                ' as mm_quadaeva_07, ". The trailing comma is required because the magazine,
                ' account and destination columns follow.
                strSQL = strSQL & "sum(mm_quant" & nCiclo.ToString("00") & " * km_carscar) as mm_qtares_" & nCiclo.ToString("00") & ", " & _
                                    "0.0 as mm_quadaeva_" & nCiclo.ToString("00") & ", "
            Next

            'Prendo magazzino, conto e destino
            strSQL = strSQL & nMagaz.ToString & " as km_magaz, " & _
                                lConto.ToString & " as tm_conto, " & _
                                lCoddest.ToString & " as tm_coddest " & _
                        " FROM " & strJoinTestmagMovmag & _
                        " INNER JOIN keymag ON movmag.codditt = keymag.codditt " & _
                        " AND movmag.mm_tipork = keymag.km_tipork AND movmag.mm_anno = keymag.km_anno " & _
                        " AND movmag.mm_serie = keymag.km_serie AND movmag.mm_numdoc = keymag.km_numdoc " & _
                        " AND movmag.mm_riga = keymag.km_riga " & _
                        " LEFT JOIN movmagtc ON movmag.codditt = movmagtc.codditt " & _
                        " AND movmag.mm_tipork = movmagtc.mm_tipork AND movmag.mm_anno = movmagtc.mm_anno " & _
                        " AND movmag.mm_serie = movmagtc.mm_serie AND movmag.mm_numdoc = movmagtc.mm_numdoc " & _
                        " AND movmag.mm_riga = movmagtc.mm_riga " & _
                        " INNER JOIN tabcaum ON keymag.km_causale = tabcaum.tb_codcaum " & _
                        " INNER JOIN artico ON movmag.codditt = artico.codditt AND movmag.mm_codart = artico.ar_codart " & _
                        " LEFT JOIN artfasi ON movmag.codditt = artfasi.codditt AND movmag.mm_codart = artfasi.af_codart" & _
                        " AND movmag.mm_fase = artfasi.af_fase " & _
                        " LEFT JOIN analotti ON movmag.codditt = analotti.codditt" & _
                        " AND movmag.mm_codart = analotti.alo_codart" & _
                        " AND movmag.mm_lotto = analotti.alo_lotto " & _
                        " WHERE keymag.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                        " AND (tb_tipcaum = 'V' OR tb_tipcaum = 'U') AND tm_conto = " & lConto.ToString & _
                        " AND tm_coddest = " & lCoddest.ToString & _
                        " AND km_magaz = " & nMagaz.ToString & _
                        " AND km_codart <> 'D' AND km_codart <> 'M'"

            ' The article and phase filter applies only when an article code is given. nFase is
            ' ignored when strCodart is empty.
            If strCodart <> "" Then
                strSQL = strSQL & " AND km_codart = " & CLN__STD.CStrSQL(strCodart) & _
                                " AND km_fase = " & nFase.ToString
            End If

            ' Leaves out the document passed in, so that its own rows do not count toward the
            ' balance. HAVING then drops groups whose net quantity is zero or negative.
            strSQL = strSQL & " AND NOT(km_tipork = " & CLN__STD.CStrSQL(strTipork) & _
                                "         AND km_anno = " & nAnno.ToString & _
                                "         AND km_serie = " & CLN__STD.CStrSQL(strSerie) & _
                                "         AND km_numdoc = " & lNumdoc.ToString & ")" & _
                            " GROUP BY mm_codart, mm_fase, ar_codtagl, mm_cvtipo, mm_cvanno, mm_cvserie, mm_cvnum, mm_cvriga " & _
                            " HAVING sum(mm_quant * km_carscar) > 0"

            'Mensola
            dsOut = OpenRecordset(strSQL, , "SALDI")

            Return True

        Catch Excp As Exception
            Throw New NTSException(CLN__STD.GestError(Excp, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Reads one order line, identified by type, year, series, number and line, together with the
    ''' header, customer, article, job, agent, supplier-code and warehouse data, in the column
    ''' layout the caller expects. It returns True whenever the query runs, even with no matching
    ''' line.
    ''' </summary>
    Public Overridable Function GetRigaOrdineDaEvadereLikeHLMO(ByVal strDitta As String, _
                                                  ByVal strRipork As String, _
                                                  ByVal nAnno As Integer, _
                                                  ByVal strSerie As String, _
                                                  ByVal lNumord As Integer, _
                                                  ByVal lRiga As Integer, _
                                                  ByRef dttOut As DataTable) As Boolean

        'Simula il comportamento dell'hotlink-map per gestire i controlli e i calcoli da remoto.
        Dim strSQL As String = ""
        Dim strWhere As String

        Try
            ' Together with the company filter below, this key matches at most a single movord
            ' line.
            strWhere = "mo_tipork = " & CLN__STD.CStrSQL(strRipork) & _
                        " AND mo_anno = " & nAnno & _
                        " AND mo_serie = " & CLN__STD.CStrSQL(strSerie) & _
                        " AND mo_numord = " & lNumord & _
                        " AND mo_riga = " & lRiga

            ' xx_quadaeva and xx_qtares both start as the open quantity. For example, 10 ordered
            ' with 4 already fulfilled gives 6. The 'C' and 'S' columns are fixed defaults, and
            ' the two parent-article columns are empty strings.
            strSQL = "SELECT movord.*, td_conto as xx_conto, td_datord as xx_datord, td_annpar as xx_annpar," & _
                    " td_alfpar as xx_alfpar, td_numpar as xx_numpar, td_riferim as xx_riferim, td_codagen as xx_agente," & _
                    " ar_codappr as xx_codappr, an_descr1 as xx_desconto, tb_descage as xx_desagente, tb_desappr as xx_desappr," & _
                    " tb_desmaga as xx_magaz, co_descr1 as xx_commeca, mo_prezzo as xx_prezzonetto," & _
                    " '' as xx_articopadre, '' as xx_desarticopadre," & _
                    " (mo_quant - mo_quaeva) as xx_quadaeva," & _
                    " (mo_quant - mo_quaeva) as xx_qtares," & _
                    " tb_desmaga as xx_desmaga," & _
                    " 'C' as xx_flevasdaeva," & _
                    " 'S' as xx_seleziona," & _
                    " ar_codtagl as xx_codtagl " & _
                    " FROM ((((((movord INNER JOIN testord ON testord.codditt = movord.codditt" & _
                    " AND testord.td_tipork = movord.mo_tipork " & _
                    " AND testord.td_anno = movord.mo_anno AND testord.td_serie = movord.mo_serie" & _
                    " AND testord.td_numord = movord.mo_numord)" & _
                    " INNER JOIN anagra ON testord.codditt = anagra.codditt AND testord.td_conto = anagra.an_conto)" & _
                    " INNER JOIN artico ON artico.codditt = movord.codditt AND artico.ar_codart = movord.mo_codart)" & _
                    " LEFT JOIN commess ON movord.codditt = commess.codditt AND movord.mo_commeca = commess.co_comme)" & _
                    " LEFT JOIN tabappr ON artico.codditt = tabappr.codditt AND artico.ar_codappr = tabappr.tb_codappr)" & _
                    " LEFT JOIN tabcage ON testord.codditt = tabcage.codditt AND testord.td_codagen = tabcage.tb_codcage)" & _
                    " LEFT JOIN tabmaga ON movord.codditt = tabmaga.codditt AND movord.mo_magaz = tabmaga.tb_codmaga" & _
                    " WHERE " & strWhere & _
                    " AND testord.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                    " ORDER BY movord.mo_datcons, movord.mo_codart, movord.mo_fase, movord.mo_tipork, movord.mo_anno, movord.mo_serie, movord.mo_numord"

            ' anagra and artico are inner joins, so a line whose customer or article row is
            ' missing is not returned. The other lookups are left joins and can come back null.
            dttOut = OpenRecordset(strSQL)

            Return True

        Catch Excp As Exception
            Throw New NTSException(CLN__STD.GestError(Excp, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' True when keycoll has at least one row for this exact document line, matched on type, year,
    ''' series, number and line.
    ''' </summary>
    Public Overridable Function EsisteCollaudo(ByVal strDitta As String, _
                                               ByVal strTipork As String, _
                                               ByVal nAnno As Integer, _
                                               ByVal strSerie As String, _
                                               ByVal lNumdoc As Integer, _
                                               ByVal lRiga As Integer) As Boolean
        ' Created before the Try so the Finally block can clear and dispose it on both success and
        ' failure.
        Dim rsTmp As New System.Data.DataTable
        Dim strSQL As String = ""
        Try
            strSQL = "SELECT TOP 1 cm_annocoll FROM keycoll" & _
                     " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                     " AND cm_tipork = " & CLN__STD.CStrSQL(strTipork) & _
                     " AND cm_anno = " & nAnno & _
                     " AND cm_serie = " & CLN__STD.CStrSQL(strSerie) & _
                     " AND cm_numdoc = " & lNumdoc & _
                     " AND cm_riga = " & lRiga
            rsTmp = OpenRecordset(strSQL)

            If rsTmp.Rows.Count = 0 Then
                EsisteCollaudo = False
            Else
                EsisteCollaudo = True
            End If

        Catch Excp As Exception
            Throw New NTSException(CLN__STD.GestError(Excp, Me, strSQL, oApp.InfoError))
        Finally
            rsTmp.Clear()
            rsTmp.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' True when avlavp has rows for the document. When lRiga is nonzero, the match is narrowed to
    ''' that line and sub-line.
    ''' </summary>
    Public Overridable Function CheckInAvlavp(ByVal strDitta As String, ByVal strTipo As String, ByVal lAnno As Integer, ByVal strSerie As String, ByVal lNum As Integer, _
                                              ByVal lRiga As Integer, ByVal lRigaa As Integer) As Boolean
        Dim strSQL As String = ""

        Try
            strSQL = "SELECT * FROM avlavp " & _
                     " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                     " AND lce_tipork = " & CLN__STD.CStrSQL(strTipo) & _
                     " AND lce_anno = " & lAnno & _
                     " AND lce_serie = " & CLN__STD.CStrSQL(strSerie) & _
                     " AND lce_numdoc = " & lNum

            ' lRiga = 0 means "any line". In that case lRigaa is ignored entirely.
            If lRiga <> 0 Then strSQL = strSQL & _
                                        " AND lce_riga = " & lRiga & _
                                        " AND lce_rigaa = " & lRigaa

            If OpenRecordset(strSQL).Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If

        Catch Excp As Exception
            Throw New NTSException(CLN__STD.GestError(Excp, Me, strSQL, oApp.InfoError))
        End Try
    End Function


    ''' <summary>
    ''' Runs the full overload without a head/tail table. The movmagtc rows it reads are dropped,
    ''' and only dttMMOut and dttMatrOut reach the caller.
    ''' </summary>
    Public Overridable Function GetMovmagPerAutoCarprod(ByVal strDitta As String, ByVal strTipoDoc As String, ByVal nAnno As Integer, _
                                                        ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal bTestEsist As Boolean, _
                                                        ByRef dttMMOut As DataTable, _
                                                        ByRef dttMatrOut As DataTable) As Boolean
        'Estrae i componenti assegnati per la produzione del documento (componenti acquistati #ap_autoscarico_sn# = NO)
        Try
            Return GetMovmagPerAutoCarprod(strDitta, strTipoDoc, nAnno, strSerie, lNumdoc, bTestEsist, dttMMOut, dttMatrOut, Nothing)
        Catch Excp As Exception
            ' No SQL is available at this level, so the error is reported with an empty statement.
            Throw New NTSException(CLN__STD.GestError(Excp, Me, "", oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Fills three tables for the document's movmag component rows whose article has a non-empty
    ''' ar_coddb and ar_makebuy other than 'B': the movmag rows, their movmatr rows and their
    ''' movmagtc rows. When bTestEsist is set, only rows with negative ap_esist in the matching
    ''' artpro are kept.
    ''' </summary>
    Public Overridable Function GetMovmagPerAutoCarprod(ByVal strDitta As String, ByVal strTipoDoc As String, ByVal nAnno As Integer, _
                                                        ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal bTestEsist As Boolean, _
                                                        ByRef dttMMOut As DataTable, _
                                                        ByRef dttMatrOut As DataTable, _
                                                        ByRef dttTCOut As DataTable) As Boolean
        'Estrae i componenti assegnati per la produzione del documento (componenti acquistati #ap_autoscarico_sn# = NO)
        Dim strSQL As String = ""
        Dim myArgs As ArrayList
        Dim RetValue As Object = Nothing
        Try
            ' The argument order fixes the indexes used below. Positions 6, 7 and 8 hold the three
            ' output tables.
            myArgs = New ArrayList(New Object() {strDitta, strTipoDoc, nAnno, strSerie, lNumdoc, _
                                                 bTestEsist, _
                                                 dttMMOut, dttMatrOut, dttTCOut})
            ' When a custom implementation handles the call, its outputs are copied back from
            ' myArgs into the ByRef parameters. Its return value is passed through, and the
            ' built-in queries are skipped.
            If CLN__STD.CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), myArgs, RetValue) Then
                dttMMOut = myArgs(6)
                dttMatrOut = myArgs(7)
                dttTCOut = myArgs(8)
                Return RetValue
            End If

            'Componenti
            strSQL = "SELECT movmag.* FROM movmag" & _
                    " INNER JOIN artico ON movmag.codditt = artico.codditt AND movmag.mm_codart = artico.ar_codart" & _
                    " INNER JOIN artpro ON movmag.codditt = artpro.codditt AND movmag.mm_codart = artpro.ap_codart " & _
                    " AND movmag.mm_magaz = artpro.ap_magaz AND movmag.mm_fase = artpro.ap_fase " & _
                    " WHERE movmag.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                    " AND mm_tipork = " & CLN__STD.CStrSQL(strTipoDoc) & _
                    " AND mm_anno = " & nAnno & _
                    " AND mm_serie = " & CLN__STD.CStrSQL(strSerie) & _
                    " AND mm_numdoc = " & lNumdoc.ToString & _
                    " AND ar_coddb <> '' AND ar_makebuy <> 'B'"

            If bTestEsist Then strSQL = strSQL & _
                                    " AND ap_esist < 0"

            ' The movmag query decides whether to go on. With no component rows, the method
            ' returns True and leaves dttMatrOut and dttTCOut exactly as the caller passed them.
            dttMMOut = OpenRecordset(strSQL)

            If dttMMOut.Rows.Count = 0 Then
                Return True
            End If

            'con matricole
            strSQL = "SELECT movmatr.* FROM movmag" & _
                    " INNER JOIN artico ON movmag.codditt = artico.codditt AND movmag.mm_codart = artico.ar_codart" & _
                    " INNER JOIN artpro ON movmag.codditt = artpro.codditt AND movmag.mm_codart = artpro.ap_codart " & _
                    " AND movmag.mm_magaz = artpro.ap_magaz AND movmag.mm_fase = artpro.ap_fase " & _
                    " INNER JOIN movmatr ON movmag.codditt = movmatr.codditt AND movmag.mm_tipork = movmatr.mma_tipork " & _
                    " AND movmag.mm_anno = movmatr.mma_anno AND movmag.mm_serie = movmatr.mma_serie " & _
                    " AND movmag.mm_numdoc = movmatr.mma_numdoc AND movmag.mm_riga = movmatr.mma_riga " & _
                    " WHERE movmag.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                    " AND mm_tipork = " & CLN__STD.CStrSQL(strTipoDoc) & _
                    " AND mm_anno = " & nAnno & _
                    " AND mm_serie = " & CLN__STD.CStrSQL(strSerie) & _
                    " AND mm_numdoc = " & lNumdoc.ToString & _
                    " AND ar_coddb <> '' AND ar_makebuy <> 'B'"

            ' The same existence filter must be applied here, or serial numbers of rows excluded
            ' above would be returned.
            If bTestEsist Then strSQL = strSQL & _
                                    " AND ap_esist < 0"

            dttMatrOut = OpenRecordset(strSQL)

            'con testa/coda
            strSQL = "SELECT movmagtc.* " & _
                        " FROM movmag  " & _
                        " INNER JOIN artico ON movmag.codditt = artico.codditt AND movmag.mm_codart = artico.ar_codart " & _
                        " INNER JOIN artpro ON movmag.codditt = artpro.codditt AND movmag.mm_codart = artpro.ap_codart " & _
                                                "                   AND movmag.mm_magaz = artpro.ap_magaz AND movmag.mm_fase = artpro.ap_fase  " & _
                        " INNER JOIN movmagtc ON movmag.codditt = movmagtc.codditt AND movmag.mm_tipork = movmagtc.mm_tipork " & _
                                                "                   AND movmag.mm_anno = movmagtc.mm_anno AND movmag.mm_serie = movmagtc.mm_serie " & _
                                                "                   AND movmag.mm_numdoc = movmagtc.mm_numdoc AND movmag.mm_riga = movmagtc.mm_riga " & _
                        " WHERE movmag.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                            "   AND movmag.mm_tipork = " & CLN__STD.CStrSQL(strTipoDoc) & _
                            "   AND movmag.mm_anno = " & nAnno & _
                            "   AND movmag.mm_serie = " & CLN__STD.CStrSQL(strSerie) & _
                            "   AND movmag.mm_numdoc = " & lNumdoc.ToString & _
                            "   AND ar_coddb <> ''" & _
                            "   AND ar_makebuy <> 'B'"

            If bTestEsist Then strSQL = strSQL & _
                                    " AND ap_esist < 0"

            dttTCOut = OpenRecordset(strSQL)

            Return True

        Catch Excp As Exception
            Throw New NTSException(CLN__STD.GestError(Excp, Me, strSQL, oApp.InfoError))
        End Try
    End Function

End Class
