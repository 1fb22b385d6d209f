' Builds the DataSet for one document, or for a blank one when bNew is set, and returns True once
' it is loaded. The first OpenRecordset call creates ds with the header table TESTMAG. Each later
' call passes ds back in, adding the tables TESTMAGC, MOVMAG, MOVMATR, MOVCLA, MOVCONA, PROESEC
' (only in some cases) and SCHETRASP to the same object. Between loads, lookups fill the xx_
' description columns, and the helpers ApriDocumentoProd, ApriDocumentoCaricaTimestamp and
' ApriDocumentoTCO run at fixed points; a False from any of them ends the load with False. A
' custom hook can replace the whole method, and a final AcceptChanges makes the loaded state the
' baseline for later edits.
Imports System.Reflection

Partial Public Class CLDVEBOLL
    Inherits CLDMGDOCU

#Region "Metodi"

    'Funzione invocata dalla toolbar per l'apertura/nuovo documento
    Public Overridable Function ApriDocumento(ByVal strDitta As String, _
                                              ByVal bNew As Boolean, _
                                              ByVal strTipoDoc As String, _
                                              ByVal nAnno As Integer, _
                                              ByVal strSerie As String, _
                                              ByVal lNumdoc As Integer, _
                                              ByRef ds As DataSet, _
                                              ByVal bModTCO As Boolean, _
                                              ByVal bModPM As Boolean, _
                                              ByVal nOrdrig As Integer) As Boolean

        ' strSQL is reused for each query in turn, and it also holds the built destination text;
        ' dt is reassigned by every lookup.
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Dim i As Integer = 0
        Dim rsaRighe() As DataRow = Nothing
        ' These defaults hold for every document type except "W", which switches both names to the
        ' production tables.
        Dim strTabpar As String = "testmag"
        Dim strMovmag As String = "movmag"

        Try
            '======================================
            '=== CHIAMATA CUSTOM(prima) ===
            '======================================
            Dim objPars As New ArrayList(New Object() {strDitta, bNew, strTipoDoc, nAnno, _
                                                strSerie, lNumdoc, ds, bModTCO, bModPM, nOrdrig})
            Dim objReturnValue As Object = Nothing
            ' The arguments are packed in order, so index 6 is ds. Because a ByRef argument cannot
            ' come back through the ArrayList, ds is read back from objPars(6) when the custom
            ' function handles the call. Its return value then becomes the result, and none of the
            ' standard loading runs.
            If CLN__STD.CheckInvokeCustomFunction(Me.CustomClass, Me, MethodBase.GetCurrentMethod, objPars, objReturnValue) Then
                ds = DirectCast(objPars(6), System.Data.DataSet)
                Return CBool(objReturnValue)
            End If
            '======================================
            '======================================


            ' *** Condizioni per trattare i dai dati in  produz. 
            If strTipoDoc = "W" Then
                ' Production documents read their header, carriers and lines from the
                ' testprb/movprb tables. strTabpar also names the carrier table through the "c"
                ' suffix, and strMovmag names the line table used for supplier codes.
                strTabpar = "testprb"
                strMovmag = "movprb"
            End If

            ' *** apro testata (tabella temporanea)
            strSQL = "bussp_bsveboll_apritestmag" & " " & IIf(strTipoDoc = "W", 1, 0).ToString & " , " & CLN__STD.CStrSQL(strDitta) & ", " & _
                     CLN__STD.CStrSQL(strTipoDoc) & ", " & _
                     nAnno & ", " & _
                     CLN__STD.CStrSQL(strSerie) & ", " & _
                     IIf(bNew, "-1", lNumdoc).ToString

            ' The stored procedure gets 1 for a "W" document and 0 otherwise, followed by company,
            ' type, year and series. The number is -1 for a new document and lNumdoc otherwise, so
            ' bNew=True with lNumdoc=57 still reads number -1. This call passes no DataSet, so ds
            ' is replaced by a new one and anything the caller passed in is dropped.
            ds = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, "TESTMAG")
            ' Only xx_codmodi, xx_coderog and xx_totpunti are added here. The lookups below also
            ' write xx_contfatt, xx_codcli, xx_controp, xx_coddest and xx_coddest2, so those
            ' columns must already be in the procedure's result set.
            ds.Tables("TESTMAG").Columns.Add("xx_codmodi", GetType(String))
            ds.Tables("TESTMAG").Columns.Add("xx_coderog", GetType(String))
            'C'è il totale punti
            ds.Tables("TESTMAG").Columns.Add("xx_totpunti", GetType(Integer))

            '=== Cliente/Fornitore e contropart. in fatt.
            If ds.Tables("TESTMAG").Rows.Count > 0 Then
                ' Every lookup reads only the first header row and is skipped when its code
                ' evaluates to 0; an empty TESTMAG skips the whole block, and the description
                ' columns stay empty.
                If CLN__STD.NTSCInt(ds.Tables("TESTMAG").Rows(0).Item("tm_contfatt")) <> 0 Then
                    strSQL = "SELECT an_descr1 FROM anagra WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " AND an_conto = " & CLN__STD.NTSCInt(ds.Tables("TESTMAG").Rows(0).Item("tm_contfatt")).ToString
                    dt = OpenRecordset(strSQL)

                    If dt.Rows.Count > 0 Then
                        ds.Tables("TESTMAG").Rows(0).Item("xx_contfatt") = CLN__STD.NTSCStr(dt.Rows(0).Item("an_descr1"))
                    End If
                    dt.Clear()
                End If

                ' Same pattern as the invoice account: the customer/supplier account is looked up
                ' in anagra, and its first description fills xx_codcli.
                If CLN__STD.NTSCInt(ds.Tables("TESTMAG").Rows(0).Item("tm_codcli")) <> 0 Then
                    strSQL = "SELECT an_descr1 FROM anagra WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " AND an_conto = " & CLN__STD.NTSCInt(ds.Tables("TESTMAG").Rows(0).Item("tm_codcli")).ToString
                    dt = OpenRecordset(strSQL)

                    If dt.Rows.Count > 0 Then
                        ds.Tables("TESTMAG").Rows(0).Item("xx_codcli") = CLN__STD.NTSCStr(dt.Rows(0).Item("an_descr1"))
                    End If
                    dt.Clear()
                End If

                If CLN__STD.NTSCInt(ds.Tables("TESTMAG").Rows(0).Item("tm_controp")) <> 0 Then
                    ' The counterpart code does not hold an account itself. The query goes through
                    ' tabcove, whose tb_concove names the anagra account that supplies the
                    ' description.
                    strSQL = "SELECT an_descr1 " & _
                        " FROM tabcove " & _
                        "INNER JOIN anagra ON tabcove.codditt = anagra.codditt " & _
                        " AND tabcove.tb_concove = anagra.an_conto " & _
                        " WHERE tabcove.codditt = " & CLN__STD.CStrSQL(strDitta) & " AND tb_codcove = " & CLN__STD.NTSCInt(ds.Tables("TESTMAG").Rows(0).Item("tm_controp")).ToString
                    dt = OpenRecordset(strSQL)

                    If dt.Rows.Count > 0 Then
                        ds.Tables("TESTMAG").Rows(0).Item("xx_controp") = CLN__STD.NTSCStr(dt.Rows(0).Item("an_descr1"))
                    End If
                    dt.Clear()
                End If

                '=== Modalità e caraterristiche 
                'Causale di trasporto (tm_coderog)*
                If CLN__STD.NTSCInt(ds.Tables("TESTMAG").Rows(0).Item("tm_coderog")) <> 0 Then
                    ' The code is tested as an integer but put into the query as a quoted value
                    ' through CStrSQL, unlike the account lookups above.
                    strSQL = "SELECT tb_deserog " & _
                        " FROM taberog WHERE tb_coderog = " & CLN__STD.CStrSQL(ds.Tables("TESTMAG").Rows(0).Item("tm_coderog"))
                    dt = OpenRecordset(strSQL)

                    If dt.Rows.Count > 0 Then
                        ds.Tables("TESTMAG").Rows(0).Item("xx_coderog") = CLN__STD.NTSCStr(dt.Rows(0).Item("tb_deserog"))
                    End If
                    dt.Clear()
                End If

                'Modalita' di trasporto (tm_codmodi)
                If CLN__STD.NTSCInt(ds.Tables("TESTMAG").Rows(0).Item("tm_codmodi")) <> 0 Then
                    strSQL = "SELECT tb_desmodi " & _
                        " FROM tabmodi WHERE tb_codmodi = " & CLN__STD.CStrSQL(ds.Tables("TESTMAG").Rows(0).Item("tm_codmodi"))
                    dt = OpenRecordset(strSQL)

                    If dt.Rows.Count > 0 Then
                        ds.Tables("TESTMAG").Rows(0).Item("xx_codmodi") = CLN__STD.NTSCStr(dt.Rows(0).Item("tb_desmodi"))
                    End If
                    dt.Clear()
                End If


                '========================================================
                '== RECUPERO DESCRIZIONE destinazione (Prima)
                '========================================================
                If CLN__STD.NTSCInt(ds.Tables("TESTMAG").Rows(0).Item("tm_coddest")) <> 0 Then
                    With ds.Tables("TESTMAG").Rows(0)
                        ' The destination is found by the pair tm_conto plus tm_coddest, so the
                        ' same destination code under another account gives a different row.
                        strSQL = "SELECT * FROM destdiv " & _
                                 "WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " " & _
                                 "AND dd_conto = " & CLN__STD.NTSCInt(.Item("tm_conto")).ToString & " " & _
                                 "AND dd_coddest = " & CLN__STD.NTSCInt(.Item("tm_coddest")).ToString
                    End With
                    dt = OpenRecordset(strSQL)
                    If dt.Rows.Count > 0 Then
                        strSQL = ""
                        With dt.Rows(0)
                            ' The name is followed by the address and the place, each added with "
                            ' - " only when not blank. For example, name "N", blank address and
                            ' place "L" give "N - L".
                            strSQL = CLN__STD.NTSCStr(.Item("dd_nomdest")).Trim & _
                                     IIf(CLN__STD.NTSCStr(.Item("dd_inddest")).Trim <> "", " - " & CLN__STD.NTSCStr(.Item("dd_inddest")).Trim, "").ToString & _
                                     IIf(CLN__STD.NTSCStr(.Item("dd_locdest")).Trim <> "", " - " & CLN__STD.NTSCStr(.Item("dd_locdest")).Trim, "").ToString

                        End With
                        ' When name, address and place are all blank, xx_coddest keeps whatever
                        ' value the procedure returned.
                        If strSQL.Trim <> "" Then
                            ds.Tables("TESTMAG").Rows(0).Item("xx_coddest") = strSQL
                        End If
                    End If
                    dt.Clear()
                    dt.Dispose()
                End If
                '========================================================

                '========================================================
                '== RECUPERO DESCRIZIONE destinazione (Dopo)
                '========================================================
                If CLN__STD.NTSCInt(ds.Tables("TESTMAG").Rows(0).Item("tm_coddest2")) <> 0 Then
                    ' The second destination uses the same account tm_conto, differing only in the
                    ' code taken from tm_coddest2.
                    With ds.Tables("TESTMAG").Rows(0)
                        strSQL = "SELECT * FROM destdiv " & _
                                 "WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " " & _
                                 "AND dd_conto = " & CLN__STD.NTSCInt(.Item("tm_conto")).ToString & " " & _
                                 "AND dd_coddest = " & CLN__STD.NTSCInt(.Item("tm_coddest2")).ToString
                    End With
                    dt = OpenRecordset(strSQL)
                    If dt.Rows.Count > 0 Then
                        strSQL = ""
                        With dt.Rows(0)
                            strSQL = CLN__STD.NTSCStr(.Item("dd_nomdest")).Trim & _
                                     IIf(CLN__STD.NTSCStr(.Item("dd_inddest")).Trim <> "", " - " & CLN__STD.NTSCStr(.Item("dd_inddest")).Trim, "").ToString & _
                                     IIf(CLN__STD.NTSCStr(.Item("dd_locdest")).Trim <> "", " - " & CLN__STD.NTSCStr(.Item("dd_locdest")).Trim, "").ToString

                        End With
                        If strSQL.Trim <> "" Then
                            ds.Tables("TESTMAG").Rows(0).Item("xx_coddest2") = strSQL
                        End If
                    End If
                    dt.Clear()
                    dt.Dispose()
                End If
                '========================================================
            End If


            '== Corriere consegnatario
            '-- apro corrieri consegnatari (tabella temporanea)
            strSQL = "SELECT * FROM " & strTabpar & "c " & _
                       "WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                       " AND tm_tipork = " & CLN__STD.CStrSQL(strTipoDoc) & _
                       " AND tm_anno = " & nAnno & _
                       " AND tm_serie = " & CLN__STD.CStrSQL(strSerie)
            ' A new document's carrier rows are stored under number -1, matching the key used for
            ' the header.
            If bNew Then
                strSQL = strSQL & " AND tm_numdoc = -1"
            Else
                strSQL = strSQL & " AND tm_numdoc = " & lNumdoc
            End If

            ' The table name is strTabpar plus "c", so it is testmagc, or testprbc for "W"; the
            ' result is added to ds as TESTMAGC.
            ds = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, "TESTMAGC", ds)
            ' i.ToString.Trim("1"c) removes the digit 1, so i=1 gives "xx_codtes" with no suffix
            ' and i=2 to 6 give "xx_codtes2" to "xx_codtes6". This matches the naming of the
            ' tm_codtes columns read below.
            For i = 1 To 6
                ds.Tables("TESTMAGC").Columns.Add("xx_codtes" & i.ToString.Trim("1"c), GetType(String))
            Next

            If ds.Tables("TESTMAGC").Rows.Count > 0 Then
                For i = 1 To 6
                    ' Only the first carrier row is described, and a carrier slot whose code
                    ' evaluates to 0 is skipped, leaving its xx_codtes column empty.
                    If CLN__STD.NTSCInt(ds.Tables("TESTMAGC").Rows(0).Item("tm_codtes" & i.ToString.Trim("1"c))) = 0 Then Continue For
                    strSQL = "SELECT ret_destes" & _
                        " FROM refites " & _
                        " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                        "   AND ret_codtes = " & CLN__STD.NTSCStr(ds.Tables("TESTMAGC").Rows(0).Item("tm_codtes" & i.ToString.Trim("1"c)))
                    dt = OpenRecordset(strSQL)

                    If dt.Rows.Count > 0 Then
                        ds.Tables("TESTMAGC").Rows(0).Item("xx_codtes" & i.ToString.Trim("1"c)) = CLN__STD.NTSCStr(dt.Rows(0).Item("ret_destes"))
                    End If
                    dt.Clear()
                Next
            End If

            '-- apro righe (tabella temporanea)
            strSQL = "bussp_bsveboll_aprimovmag" & " " & IIf(strTipoDoc = "W", 1, 0).ToString & " , " & CLN__STD.CStrSQL(strDitta) & ", " & _
                     CLN__STD.CStrSQL(strTipoDoc) & ", " & _
                     nAnno & ", " & _
                     CLN__STD.CStrSQL(strSerie) & ", " & _
                     IIf(bNew, "-1", lNumdoc).ToString & ", " _
                     & nOrdrig.ToString

            ' The lines procedure takes the same arguments as the header procedure plus nOrdrig as
            ' the last one, and its result becomes MOVMAG.
            ds = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, "MOVMAG", ds)

            '=== GESTIONE CARICO VALUTA IN FASE DI APERTURA
            If Not ApriDocumentoProd(strDitta, bNew, strTipoDoc, nAnno, strSerie, lNumdoc, ds, bModTCO, bModPM) Then Return False

            '== Trasformo i valori SENZA iva in valori CON iva
            ds.Tables("MOVMAG").Columns.Add("xxo_valoreiva", GetType(Decimal))

            ' When this test runs, ApriDocumentoProd has already worked on ds and xxo_valoreiva
            ' exists. If there are no lines, the proforma step, the timestamp load, the supplier
            ' codes and the tax-inclusive value are all skipped, and the column stays empty.
            If ds.Tables("MOVMAG").Rows.Count > 0 Then
                'Setto per le righe proforma l'ordinato
                If ds.Tables("TESTMAG").Rows(0)("tm_proforma").ToString = "S" And strTipoDoc = "A" Then
                    ' For a proforma document of type "A", each line with a nonzero mm_commen gets
                    ' that value copied into mm_ornum.
                    rsaRighe = ds.Tables("MOVMAG").Select("mm_commen <> 0")
                    For i = 0 To rsaRighe.Length - 1
                        rsaRighe(i).Item("mm_ornum") = rsaRighe(i).Item("mm_commen")
                    Next
                End If

                '== Carico il campo del timestamp per cambi situaz.
                If Not ApriDocumentoCaricaTimestamp(strDitta, strTipoDoc, nAnno, strSerie, lNumdoc, ds, strMovmag) Then Return False

                '== RECUPERO EVENTUALI CODICI ARTICOLO FORNITORE
                strSQL = "SELECT caf_codart, caf_codarfo" & _
                         " FROM codarfo" & _
                         " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                                " AND caf_conto = " & ds.Tables("TESTMAG").Rows(0).Item("tm_conto").ToString & _
                                " AND caf_codart IN (SELECT mm_codart FROM " & strMovmag & " WHERE " & strMovmag & ".codditt = " & CLN__STD.CStrSQL(strDitta) & _
                                                                                " AND " & strMovmag & ".mm_tipork = " & CLN__STD.CStrSQL(strTipoDoc) & _
                                                                                " AND " & strMovmag & ".mm_anno = " & nAnno & _
                                                                                " AND " & strMovmag & ".mm_serie = " & CLN__STD.CStrSQL(strSerie) & _
                                                                                " GROUP BY mm_codart)"
                ' The supplier codes come from the header account tm_conto. The subquery collects
                ' articles from the line table for the same company, type, year and series without
                ' filtering by document number, so the loop below keeps only the articles that
                ' really appear on this document.
                dt = OpenRecordset(strSQL)
                If dt.Rows.Count > 0 Then
                    For i = 0 To ds.Tables("MOVMAG").Rows.Count - 1
                        ' Each line takes the first matching supplier code. Lines with no match
                        ' leave xxo_codarfo unchanged, and that column must already come from the
                        ' lines procedure.
                        rsaRighe = dt.Select("caf_codart = " & CLN__STD.CStrSQL(ds.Tables("MOVMAG").Rows(i).Item("mm_codart")))
                        If rsaRighe.Length > 0 Then ds.Tables("MOVMAG").Rows(i).Item("xxo_codarfo") = CLN__STD.NTSCStr(rsaRighe(0).Item("caf_codarfo"))
                    Next
                End If
                dt.Clear()

                '=== SCORPORO (aggiunta campo x valore scorporato)
                If ds.Tables("TESTMAG").Rows(0)("tm_scorpo").ToString = "S" Then
                    ' This runs only when the header's tm_scorpo is "S", in which case each line's
                    ' xxo_valoreiva is filled.
                    For Each rwRiga As DataRow In ds.Tables("MOVMAG").Rows
                        ' The value is price times quantity over mm_perqta, reduced by each line
                        ' discount as a percentage, minus the value discount mm_scontv, then
                        ' rounded with TrovaNdec(0). The header discounts tm_scont1, tm_scont2 and
                        ' tm_scopag are then applied and the result is rounded again. Example:
                        ' price 10, quantity 3, perqta 1, scont1 10 and the rest 0 give 27; a
                        ' header tm_scont1 of 5 then gives 25.65 before the final rounding. A zero
                        ' mm_perqta makes the Decimal division throw, which ends in the Catch.
                        rwRiga("xxo_valoreiva") = CLN__STD.ArrDbl(CLN__STD.ArrDbl(CLN__STD.NTSCDec(rwRiga("mm_preziva")) * CLN__STD.NTSCDec(rwRiga("mm_quant")) / CLN__STD.NTSCDec(rwRiga("mm_perqta")) _
                                                    * (100 - CLN__STD.NTSCDec(rwRiga("mm_scont1"))) / 100 _
                                                    * (100 - CLN__STD.NTSCDec(rwRiga("mm_scont2"))) / 100 _
                                                    * (100 - CLN__STD.NTSCDec(rwRiga("mm_scont3"))) / 100 _
                                                    * (100 - CLN__STD.NTSCDec(rwRiga("mm_scont4"))) / 100 _
                                                    * (100 - CLN__STD.NTSCDec(rwRiga("mm_scont5"))) / 100 _
                                                    * (100 - CLN__STD.NTSCDec(rwRiga("mm_scont6"))) / 100 _
                                                    * (100 - CLN__STD.NTSCDec(rwRiga("mm_scontp"))) / 100 _
                                                    - CLN__STD.NTSCDec(rwRiga("mm_scontv")), TrovaNdec(0)) _
                                                    * (100 - CLN__STD.NTSCDec(ds.Tables("TESTMAG").Rows(0)("tm_scont1"))) / 100 _
                                                    * (100 - CLN__STD.NTSCDec(ds.Tables("TESTMAG").Rows(0)("tm_scont2"))) / 100 _
                                                    * (100 - CLN__STD.NTSCDec(ds.Tables("TESTMAG").Rows(0)("tm_scopag"))) / 100, TrovaNdec(0))
                    Next
                End If
            End If

            '-- apro tabella MOVMATR (con anche movmatraappoggio)
            strSQL = "SELECT * FROM movmatr WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                     " AND (mma_tipork = " & CLN__STD.CStrSQL(strTipoDoc) & _
                     IIf(strTipoDoc = "T", " OR mma_tipork = 'U')", ")").ToString & _
                     " AND mma_anno = " & nAnno & _
                     " AND mma_serie = " & CLN__STD.CStrSQL(strSerie) & _
                     " AND mma_numdoc = " & IIf(bNew, -1, lNumdoc).ToString & _
                     " ORDER BY mma_riga ASC, mma_rigaa ASC "

            ' For type "T", rows of type "U" are loaded as well, thanks to the OR placed inside
            ' the parentheses. The rows are ordered by line and then sub-line.
            ds = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, "MOVMATR", ds)

            ' mail 19 feb 2008 tipo documento "T" in DbTemp 
            strSQL = "SELECT * FROM movcla WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                     " AND mc_outipo = " & CLN__STD.CStrSQL(strTipoDoc) & _
                     " AND mc_ouanno = " & nAnno & _
                     " AND mc_ouserie = " & CLN__STD.CStrSQL(strSerie) & _
                     " AND mc_ounum = " & IIf(bNew, -1, lNumdoc).ToString

            ' MOVCLA is keyed by the mc_ou fields rather than tm_ or mma_ fields, with -1 again
            ' standing for a new document.
            ds = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, "MOVCLA", ds)

            ' mail 12 feb 2009 tipo documento tipo "T" da DbTemp a DbSTANDARD
            strSQL = "SELECT movcona.*, ar_descr as xx_codart, ar_unmis as xx_unmis " & _
                     " FROM movcona " & _
                     "LEFT JOIN artico ON movcona.codditt = artico.codditt " & _
                     "AND movcona.mma_codart = artico.ar_codart " & _
                     " WHERE movcona.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                     " AND mma_tipork = " & CLN__STD.CStrSQL(strTipoDoc) & _
                     " AND mma_anno = " & nAnno & _
                     " AND mma_serie = " & CLN__STD.CStrSQL(strSerie) & _
                     " AND mma_numdoc = " & IIf(bNew, -1, lNumdoc).ToString & _
                     " ORDER BY mma_riga ASC, mma_rigaa ASC "


            ' Because of the LEFT JOIN, MOVCONA rows are kept even when the article is missing
            ' from artico; xx_codart then holds the article description, or null when there is
            ' none, and xx_unmis holds its unit of measure.
            ds = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, "MOVCONA", ds)

            '=== GESTIONE CARICO TCO IN FASE DI APERTURA
            If Not ApriDocumentoTCO(strDitta, bNew, strTipoDoc, nAnno, strSerie, lNumdoc, ds, bModTCO, bModPM) Then Return False

            '== Se documento caricato con la PM 
            '== oppure se documento nuovo apro la proesec 
            If bModPM Or lNumdoc = 0 Then
                ' PROESEC is loaded only when bModPM is set or lNumdoc is 0; the test uses lNumdoc
                ' and not bNew. When the condition fails, ds has no PROESEC table, so code reading
                ' it must check that the table exists.
                strSQL = "SELECT * FROM proesec" & _
                         " WHERE proesec.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                         " AND pes_commeca = -1"

                ' Only rows with pes_commeca = -1 for the company are read, so the table is not
                ' linked to this document's key.
                ds = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, "PROESEC", ds)
            End If

            ' The eight xx_ columns are returned as empty strings from the query, so they are
            ' present in SCHETRASP and can be filled later without adding columns.
            strSQL = "SELECT schetrasp.*, '' as xx_vettcod, " & _
                         "'' as xx_commstat, " & _
                         "'' as xx_caristat, " & _
                         "'' as xx_propstat, " & _
                         "'' as xx_lcstat, " & _
                         "'' as xx_lsstat, " & _
                         "'' as xx_datcomp, " & _
                         "'' as xx_riferim " & _
                         "FROM schetrasp " & _
                         " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                         " AND sct_tipork = " & CLN__STD.CStrSQL(strTipoDoc) & _
                         " AND sct_anno = " & nAnno & _
                         " AND sct_serie = " & CLN__STD.CStrSQL(strSerie)
            ' As with the carriers, a new document reads its SCHETRASP rows under number -1.
            If bNew Then
                strSQL = strSQL & " AND sct_numdoc = -1"
            Else
                strSQL = strSQL & " AND sct_numdoc = " & lNumdoc
            End If

            ds = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, "SCHETRASP", ds)

            ' AcceptChanges marks every row of every table as unchanged, so the descriptions,
            ' supplier codes and computed values set above do not count as pending edits. Any
            ' change made after this call is the first one the DataSet tracks.
            ds.AcceptChanges()

            ' This point is reached only when ApriDocumentoProd, ApriDocumentoCaricaTimestamp and
            ' ApriDocumentoTCO all returned True; an earlier False leaves ds partly loaded,
            ' without AcceptChanges.
            Return True

        Catch Err As Exception
            ' Any exception, from a query or from a Decimal division, is passed to GestError and
            ' thrown again as an NTSException, so no exception from this method returns False.
            Throw New NTSException(CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

#End Region

End Class
