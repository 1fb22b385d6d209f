' Removes or rolls back the data tied to a warehouse document whose key (company, type, year,
' series, number) is read from the first row of the dataset's "TESTA" table. A custom handler may
' take over the whole call first. Otherwise a strState of "D" first releases allocation links,
' contract amounts and numbering records. The cleanup then takes one of two paths: direct DELETE
' statements on the movement and header tables when bNuovoDaImportExport is set, or else a stored
' procedure preceded by order, TC and Intrastat adjustments. Both paths end by deleting schetrasp
' rows, optional CA2 rows and an invoice flag. The steps share dbConn and any open transaction,
' and most failed steps roll back, close the connection and return False.
#Region " Imports "

Imports System

Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports SytaVan.CLDMGDOCU

#End Region

Partial Public Class CLDVEBOLL
    Inherits CLDMGDOCU

#Region " Metodi "

    ''' <summary>
    ''' Returns True when every step completes, and False when a step reports failure; in the False
    ''' cases the transaction, if any, has usually been rolled back and dbConn closed. Unexpected
    ''' errors, and a -1 result from the stored procedure, end as an NTSException instead. ds and
    ''' dbConn are ByRef so that a custom handler can hand back different instances. strState "D"
    ''' enables the deletion-only steps, "N" skips the serial-number step, and each flag switches on
    ''' one optional block below.
    ''' </summary>
    Public Overridable Overloads Function DeleteDoc(ByVal strState As String, _
                                          ByRef ds As DataSet, _
                                          ByRef dbConn As System.Data.Common.DbConnection, _
                                          ByVal bModPM As Boolean, _
                                          ByVal bModTCO As Boolean, _
                                          ByVal dtInizEser As Date, _
                                          ByVal bCarichiProdDaAvmg As Boolean, _
                                          ByVal bNuovoDaImportExport As Boolean, _
                                          ByVal bCa2 As Boolean, _
                                          ByVal bModSQ As Boolean, _
                                          ByVal bTerzista As Boolean, _
                                          ByVal strNetProDB As String, _
                                          ByVal bFlagRielabFattDiffSuVariazioneDDT As Boolean, _
                                          ByVal bModDII As Boolean, _
                                          ByVal bCollegaMG_DI As Boolean) As Boolean


        ' strSQL is declared outside the Try so the Catch can pass the last statement built to
        ' GestError. strTipoNumerazione keeps its initial value when et_tipork matches no Case
        ' below.
        Dim strSQL As String = "", strTipoNumerazione As String = ""
        ' Receives each Execute result. Only the two stored procedure calls test it, for -1; the
        ' other results are overwritten unread.
        Dim intRecAff As Integer
        ' Filled only by the NET/PRO preparation in the non-import branch, and emptied in the
        ' Finally block on every exit.
        Dim dsOrdini As New DataSet
        Dim dtMovimMagOrd As New DataTable

        Try

            '----------------------------------------------------------------
            'Eventuale contabilizzazione parametrizzata
            Dim objReturn As Object = Nothing
            ' The array holds the parameters in declaration order, so index 1 is ds and index 2 is
            ' dbConn; the custom handler receives these entries and may replace them.
            Dim aPar As New ArrayList(New Object() {strState, ds, dbConn, bModPM, bModTCO, dtInizEser, _
                                                    bCarichiProdDaAvmg, bNuovoDaImportExport, _
                                                    bCa2, bModSQ, bTerzista, strNetProDB, _
                                                    bFlagRielabFattDiffSuVariazioneDDT, bModDII, bCollegaMG_DI})
            ' When CheckInvokeCustomFunction returns True, the custom code has handled the call:
            ' objReturn becomes the return value and none of the standard steps below run.
            ' GetCurrentMethod identifies this DeleteDoc overload to the check.
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), aPar, objReturn) = True Then
                ' Because ds and dbConn are ByRef, copying them back from the array lets the
                ' caller see any dataset or connection the custom code substituted.
                ds = aPar(1)
                dbConn = aPar(2)
                Return CBool(objReturn)
            End If
            '----------------------------------------------------------------

            If strState = "D" Then 'Delete

                'Cancella i documenti legati ad allocazioni/Storni di un documento (anche di tipo D,E,M,K,£ c/acconto,...)
                If Not DeleteDocAllole(ds.Tables("TESTA").Rows(0).Item("codditt").ToString, _
                                       ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString, _
                                       NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString), _
                                       ds.Tables("TESTA").Rows(0).Item("et_serie").ToString, _
                                       NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString), False, dbConn) Then
                    ' Only a strState of "D" reaches this block. Each failure here takes the same
                    ' exit: roll back only if a transaction is open, close dbConn and return
                    ' False, so the caller gets back a closed connection.
                    If IsInTrans Then Me.AnnullaTrans()
                    dbConn.Close()
                    Return False
                End If

                'Cancella importi da saldare su documenti di lavorazioni per il docum. Customer Service Contratti
                If Not DeleteDocCustomerServiceContratti(strState, ds, dbConn) Then
                    ' DeleteDocCustomerServiceContratti gets strState and the whole dataset rather
                    ' than the single key fields.
                    If IsInTrans Then Me.AnnullaTrans()
                    dbConn.Close()
                    Return False
                End If

                ' Maps the document type to the numbering type that DelNuma releases. Several
                ' types share one numbering: for example, "D" and "£" both map to "A", and "K",
                ' "J" and "(" all map to "L". A type matched by no Case leaves strTipoNumerazione
                ' at its initial value, and DelNuma is still called with it.
                Select Case ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString

                    Case "A", "D", "E", "N", "£" 'N.C.,Fatt.diff, Corr.e Registraz.Corrispostivi, Fat.ver. (o Acc.), Scor
                        strTipoNumerazione = "A"
                    Case "B"
                        strTipoNumerazione = "B"
                    Case "C"
                        strTipoNumerazione = "C"
                    Case "M"
                        strTipoNumerazione = "M"
                    Case "Z"
                        strTipoNumerazione = "Z"
                    ' Four document types release the same "L" numbering.
                    Case "L", "K", "J", "("
                        strTipoNumerazione = "L"
                    Case "W"
                        strTipoNumerazione = "W"
                    Case "T"
                        strTipoNumerazione = "T"
                    Case "U"
                        strTipoNumerazione = "U"
                    ' "I" documents release the "F" numbering, the same as "F" documents.
                    Case "F", "I"
                        strTipoNumerazione = "F"
                    Case "S"
                        strTipoNumerazione = "S"

                End Select

                'Aggiorna CONSUNTIVO PER DOCUMENTI DI ACQUISTO CON FLAG CONTAB. NO E NUMERAZIONI VARIE 
                If Not Me.DelNuma(ds.Tables("TESTA").Rows(0).Item("codditt").ToString, strTipoNumerazione, ds.Tables("TESTA").Rows(0).Item("et_serie").ToString, NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString), NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString), dbConn) Then
                    ' DelNuma failed for the document's main numbering (company, numbering type,
                    ' series, year, number); same exit as above.
                    If IsInTrans Then Me.AnnullaTrans()
                    dbConn.Close()
                    Return False
                End If

                'AGGIORNA CONSUNTIVO PER NUMERAZIONE REGISTRO IVA IN FORMATO AL PER QUANTO RIGUARDA
                '  LA TIPOLOGIA DOCUMENTO = "ALT (Fatture)" O "RVG (Richieste Verso Ges.comm.)". 
                With ds.Tables("TESTA").Rows(0)
                    ' The VAT protocol numbering is released only for types "L" or "J" that carry
                    ' a non-zero protocol number and VAT register and have et_flcont "N". The
                    ' parentheses limit the Or to the type test. Because VB Or and And do not
                    ' short-circuit, every field is converted even for other types.
                    If (.Item("et_tipork").ToString = "L" Or .Item("et_tipork").ToString = "J") _
                            And NTSCInt(.Item("et_numprot")) <> 0 _
                            And NTSCInt(.Item("et_nregiva")) <> 0 _
                            And NTSCStr(.Item("et_flcont")) = "N" Then

                        ' The series passed to DelNuma is "A", then et_alfpro, then the register
                        ' number padded to three digits. With et_alfpro "X" and et_nregiva 5 it
                        ' becomes "AX005", released for numbering "P" with et_anno and et_numprot.
                        If Not Me.DelNuma(.Item("codditt").ToString, "P", "A" & NTSCStr(.Item("et_alfpro")) & NTSCInt(.Item("et_nregiva")).ToString("000"), NTSCInt(.Item("et_anno")), NTSCInt(.Item("et_numprot")), dbConn) Then
                            If IsInTrans Then Me.AnnullaTrans()
                            dbConn.Close()
                            Return False
                        End If

                    End If
                End With

                'EVENTUALE cancellazione carichi di produzione / ciclo lavorazione esterna
                If bCarichiProdDaAvmg And ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString = "T" Then

                    ' For a "T" document with bCarichiProdDaAvmg, the avlavp rows linked to it
                    ' lose their document link: year, series, number and both row fields are
                    ' reset. A row with lce_qtaes 0 gets lce_flevas 'C' and lce_stato 'S'. Any
                    ' other row keeps lce_flevas and gets lce_stato 'C'. The lce_tipork filter
                    ' equals et_tipork, which is "T" here.
                    strSQL = "UPDATE avlavp SET lce_anno = 0, lce_serie = ' ', lce_numdoc = 0, lce_riga = 0, lce_rigaa = 0, lce_flevas = CASE WHEN lce_qtaes = 0 THEN  'C' ELSE lce_flevas END, lce_stato = CASE WHEN lce_qtaes = 0 THEN  'S' ELSE 'C' END " & _
                             " WHERE codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                             " AND lce_tipork = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString) & _
                             " AND lce_anno = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString) & _
                             " AND lce_serie = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString) & _
                             " AND lce_numdoc = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString)
                    ' The affected-row count is not checked.
                    intRecAff = Execute(strSQL, CLE__APP.DBTIPO.BASEDAT, dbConn)

                End If

            End If

            'EVENTUALI ELIMINAZIONI & AGGIORNAMENTI SE IL DOCUMENTO E' DI MOVIMENTAZIONE MATRICOLE     
            If Not strState = "N" Then
                ' Runs for every strState except "N", including "D". The boolean argument is True
                ' only when strState is "D", and the whole dataset is passed along with the key
                ' fields.
                If Not SalvaDocumentoStornaAnagraficaMatricole(NTSCStr(ds.Tables("TESTA").Rows(0).Item("codditt").ToString), NTSCStr(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString), NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_anno")), NTSCStr(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString), NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numdoc")), IIf(strState = "D", True, False), ds, dbConn) Then
                    If IsInTrans Then Me.AnnullaTrans()
                    dbConn.Close()
                    Return False
                End If
            End If

            'EVENTUALI AGGIUNTE PER PROGETTO NEW_PROD
            If bNuovoDaImportExport Then
                'Eliminazione dei movimenti di MOVMATR
                strSQL = "DELETE" & " FROM movmatr" & _
                         " WHERE codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                         " AND mma_tipork = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString) & _
                         " AND mma_anno = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString) & _
                         " AND mma_serie = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString) & _
                         " AND mma_numdoc = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString)
                ' With bNuovoDaImportExport set, the document's rows are removed by direct DELETE
                ' statements, and the stored procedure path in the Else branch is not used. The
                ' Execute results in this block are stored but never checked.
                intRecAff = Execute(strSQL, CLE__APP.DBTIPO.BASEDAT, dbConn)
                'Eliminazione dei movimenti di MOVCONA
                strSQL = "DELETE" & " FROM movcona" & _
                         " WHERE codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                         " AND mma_tipork = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString) & _
                         " AND mma_anno = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString) & _
                         " AND mma_serie = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString) & _
                         " AND mma_numdoc = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString)
                ' movcona is filtered on the same mma_ key columns as movmatr.
                intRecAff = Execute(strSQL, CLE__APP.DBTIPO.BASEDAT, dbConn)
                'Eliminazione dei movimenti di MOVCLA
                strSQL = "DELETE" & " FROM movcla" & _
                         " WHERE codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                         " AND mc_outipo = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString) & _
                         " AND mc_ouanno = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString) & _
                         " AND mc_ouserie = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString) & _
                         " AND mc_ounum = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString)
                ' movcla stores the document key in its mc_outipo, mc_ouanno, mc_ouserie and
                ' mc_ounum columns.
                intRecAff = Execute(strSQL, CLE__APP.DBTIPO.BASEDAT, dbConn)
                'Eliminazione dei movimenti di MOVMAG
                strSQL = "DELETE" & _
                         " FROM " & IIf(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString = "W", "movprb", "movmag").ToString & _
                         " WHERE codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                         " AND mm_tipork = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString) & _
                         " AND mm_anno = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString) & _
                         " AND mm_serie = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString) & _
                         " AND mm_numdoc = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString)
                ' "W" documents keep their movements in movprb instead of movmag. The header
                ' deletes below make the same switch, to testprbc and testprb.
                intRecAff = Execute(strSQL, CLE__APP.DBTIPO.BASEDAT, dbConn)
                'Eliminazione dei movimenti di MOVMAGTC
                strSQL = "DELETE" & " FROM movmagtc" & _
                       " WHERE codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                       " AND mm_tipork = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString) & _
                       " AND mm_anno = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString) & _
                       " AND mm_serie = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString) & _
                       " AND mm_numdoc = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString)
                ' movmagtc has no "W" alternative and is always used.
                intRecAff = Execute(strSQL, CLE__APP.DBTIPO.BASEDAT, dbConn)

                ' A "T" document has a companion "U" document with the same year, series and
                ' number. Its movement, lavcent and header rows are removed here, before the
                ' document's own headers. Inside this block et_tipork is "T", so every "W" test
                ' below selects movmag, testmagc and testmag.
                If ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString = "T" Then

                    'Eliminazione dei movimenti di MOVMATR
                    strSQL = "DELETE" & " FROM movmatr" & _
                             " WHERE codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                             " AND mma_tipork = " & CStrSQL("U") & _
                             " AND mma_anno = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString) & _
                             " AND mma_serie = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString) & _
                             " AND mma_numdoc = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString)
                    ' The companion deletions mirror the document's own deletions above, table by
                    ' table, with the type fixed to "U".
                    intRecAff = Execute(strSQL, CLE__APP.DBTIPO.BASEDAT, dbConn)
                    'Eliminazione dei movimenti di MOVCONA
                    strSQL = "DELETE" & " FROM movcona" & _
                             " WHERE codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                             " AND mma_tipork = " & CStrSQL("U") & _
                             " AND mma_anno = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString) & _
                             " AND mma_serie = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString) & _
                             " AND mma_numdoc = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString)
                    intRecAff = Execute(strSQL, CLE__APP.DBTIPO.BASEDAT, dbConn)
                    'Eliminazione dei movimenti di MOVCLA
                    strSQL = "DELETE" & " FROM movcla" & _
                             " WHERE codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                             " AND mc_outipo = " & CStrSQL("U") & _
                             " AND mc_ouanno = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString) & _
                             " AND mc_ouserie = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString) & _
                             " AND mc_ounum = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString)
                    intRecAff = Execute(strSQL, CLE__APP.DBTIPO.BASEDAT, dbConn)
                    'Eliminazione dei movimenti di MOVMAG
                    strSQL = "DELETE" & _
                             " FROM " & IIf(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString = "W", "movprb", "movmag").ToString & _
                             " WHERE codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                             " AND mm_tipork = " & CStrSQL("U") & _
                             " AND mm_anno = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString) & _
                             " AND mm_serie = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString) & _
                             " AND mm_numdoc = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString)
                    intRecAff = Execute(strSQL, CLE__APP.DBTIPO.BASEDAT, dbConn)
                    'Eliminazione dei movimenti di MOVMAGTC
                    strSQL = "DELETE" & " FROM movmagtc" & _
                       " WHERE codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                       " AND mm_tipork = " & CStrSQL("U") & _
                       " AND mm_anno = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString) & _
                       " AND mm_serie = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString) & _
                       " AND mm_numdoc = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString)
                    intRecAff = Execute(strSQL, CLE__APP.DBTIPO.BASEDAT, dbConn)
                    'Eliminazione dei movimenti di LAVCENT
                    strSQL = "DELETE" & " FROM lavcent" & _
                             " WHERE codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                             " AND lce_tipork = " & CStrSQL("T") & _
                             " AND lce_anno = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString) & _
                             " AND lce_serie = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString) & _
                             " AND lce_numdoc = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString)
                    ' lavcent rows are matched on lce_tipork "T", the document's own type, not
                    ' "U".
                    intRecAff = Execute(strSQL, CLE__APP.DBTIPO.BASEDAT, dbConn)
                    'Eliminazione dei movimenti di TESTMBAR
                    strSQL = "DELETE" & _
                             " FROM " & IIf(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString = "W", "testprbc", "testmagc").ToString & _
                             " WHERE codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                             " AND tm_tipork = " & CStrSQL("U") & _
                             " AND tm_anno = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString) & _
                             " AND tm_serie = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString) & _
                             " AND tm_numdoc = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString)
                    ' For the "U" document, testmagc is cleared before testmag, the same order
                    ' used for the document itself below.
                    intRecAff = Execute(strSQL, CLE__APP.DBTIPO.BASEDAT, dbConn)
                    'Eliminazione dei movimenti di TESTMAG    
                    strSQL = "DELETE" & _
                             " FROM " & IIf(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString = "W", "testprb", "testmag").ToString & _
                             " WHERE codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                             " AND tm_tipork = " & CStrSQL("U") & _
                             " AND tm_anno = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString) & _
                             " AND tm_serie = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString) & _
                             " AND tm_numdoc = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString)
                    intRecAff = Execute(strSQL, CLE__APP.DBTIPO.BASEDAT, dbConn)

                End If

                'Eliminazione dei movimenti di TESTMBAR
                strSQL = "DELETE" & _
                         " FROM " & IIf(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString = "W", "testprbc", "testmagc").ToString & _
                         " WHERE codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                         " AND tm_tipork = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString) & _
                         " AND tm_anno = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString) & _
                         " AND tm_serie = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString) & _
                         " AND tm_numdoc = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString)
                ' After any companion rows, the document's own testmagc and then testmag rows are
                ' deleted, so its headers are the last rows removed in this branch.
                intRecAff = Execute(strSQL, CLE__APP.DBTIPO.BASEDAT, dbConn)
                'Eliminazione dei movimenti di TESTMAG    
                strSQL = "DELETE" & _
                         " FROM " & IIf(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString = "W", "testprb", "testmag").ToString & _
                         " WHERE codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                         " AND tm_tipork = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString) & _
                         " AND tm_anno = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString) & _
                         " AND tm_serie = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString) & _
                         " AND tm_numdoc = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString)
                intRecAff = Execute(strSQL, CLE__APP.DBTIPO.BASEDAT, dbConn)

            Else 'Modify

                '------------------------------------------------------------------------
                'AGGIORNAMENTI DATI DI TESTATA LAVORAZIONE (AUTOLAV)
                'tipo rec: (3) da lav.es./doc.ProductionPump -> Non gestiti in Ribalt.OE/Ric.fornit.
                'Eventuali movimenti archiviati su ORDCLI/ORDFOR/AUTCLI/AUTFOR 
                'sono riaggiornati in NETPRO tramite la Stored Procedure
                If Not bTerzista And ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString = "T" _
                        Or ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString = "W" _
                        Or strNetProDB = "" Then
                    ' Nop!
                    '--------------------------------------------------------------------------
                Else 'NET/PRO
                    'prepara dataset a parte
                    '--------------------------------------------------------------------------
                    dsOrdini.Tables.Add(ds.Tables("TESTA").Copy())
                    ' This branch runs when bNuovoDaImportExport is False, whatever strState is.
                    ' Because And binds tighter than Or, the NET/PRO preparation is skipped for a
                    ' "T" document without bTerzista, for a "W" document, or when strNetProDB is
                    ' empty. Otherwise a copy of TESTA has just been added to dsOrdini, and this
                    ' With block builds the order lookup.
                    With ds.Tables("TESTA").Rows(0)
                        ' Collects each distinct order reference (type, year, series, number, row)
                        ' from this document's movmag rows that have a non-zero order number and
                        ' order type R, O or H. The result is loaded as table "CORPO_DEL" in
                        ' dsOrdini. SalvaOrdineAggNetPro uses it at the end of this branch, and it
                        ' is read before the stored procedure call further down.
                        strSQL = "SELECT DISTINCT mm_ortipo, mm_oranno, mm_orserie, mm_ornum, mm_orriga" & _
                                 " FROM movmag " & _
                                 " WHERE codditt = " & CStrSQL(.Item("codditt")) & _
                                 " AND mm_tipork = " & CStrSQL(.Item("et_tipork")) & _
                                 " AND mm_anno = " & .Item("et_anno").ToString & _
                                 " AND mm_serie = " & CStrSQL(.Item("et_serie")) & _
                                 " AND mm_numdoc = " & .Item("et_numdoc").ToString & _
                                 " AND mm_ornum <> 0 " & _
                                 " AND mm_ortipo IN ('R', 'O', 'H')"
                    End With
                    'Carica il dataset con solo gli ordini!
                    Me.OpenRecordset(strSQL, CLE__APP.DBTIPO.BASEDAT, "CORPO_DEL", dsOrdini, dbConn)
                End If
                '--------------------------------------------------------------------------

                If ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString = "T" Then

                    'Rimette il campo artpro modificando TC
                    If bModTCO Then
                        ' For a "T" document with bModTCO, the TC updates are first applied to the
                        ' companion "U" document with the same year, series and number. The
                        ' document's own type is handled in the next block.
                        If Not AggArtproTC(ds.Tables("TESTA").Rows(0).Item("codditt").ToString, "U", NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString), NTSCStr(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString), NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString), 1, dbConn) Then
                            If IsInTrans Then Me.AnnullaTrans()
                            dbConn.Close()
                            Return False
                        End If

                        'Scarica movordt 
                        If Not AggMovOrdTC(ds.Tables("TESTA").Rows(0).Item("codditt").ToString, "U", NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString), NTSCStr(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString), NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString), 1, dbConn) Then
                            If IsInTrans Then Me.AnnullaTrans()
                            dbConn.Close()
                            Return False
                        End If
                    End If

                    'Cancella i carichi di produzione
                    '********************************************************************************
                    strSQL = "bussp_bsveboll9_fcancella 'U', " & _
                              CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString) & ", " & _
                              CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString) & ", " & _
                              CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString) & ", 1, " & _
                              CDataSQL(dtInizEser) & ", " & _
                              TrovaNdecSuPrzUn(0) & ", " & _
                              CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & ", " & _
                              CStrSQL(IIf(bModTCO, "S", "N").ToString)

                    ' The stored procedure first processes the companion "U" document. It receives
                    ' the same year, series and number, the fiscal-year start date,
                    ' TrovaNdecSuPrzUn(0), the company, and 'S' or 'N' from bModTCO.
                    intRecAff = Execute(strSQL, CLE__APP.DBTIPO.BASEDAT, dbConn)
                    ' A result of -1 counts as failure. After the rollback and close, the error is
                    ' thrown instead of returning False, and the Catch below wraps it again
                    ' through GestError.
                    If intRecAff = -1 Then
                        If IsInTrans Then Me.AnnullaTrans()
                        dbConn.Close()
                        Throw New NTSException(Me.oApp.Tr(Me, 128526341060870000, "Si è verificato un errore in fase di cancellazione scarico a produzione: Documento non cancellato"))
                    End If

                End If

                'Rimette il campo artpro modificando TC
                If bModTCO And _
                        Not (ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString = "A" And _
                        ds.Tables("TESTA").Rows(0).Item("et_proforma").ToString = "S") Then

                    'Rimette il campo artpro modificando TC
                    If Not AggArtproTC(ds.Tables("TESTA").Rows(0).Item("codditt").ToString, NTSCStr(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString), NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString), NTSCStr(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString), NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString), 1, dbConn) Then
                        ' Reached when bModTCO is set, except for a type "A" document with
                        ' et_proforma "S". The TC updates now use the document's own type, so a
                        ' "T" document goes through them twice: once as "U" and once as "T".
                        If IsInTrans Then Me.AnnullaTrans()
                        dbConn.Close()
                        Return False
                    End If

                    'Scarica movordt 
                    If Not AggMovOrdTC(ds.Tables("TESTA").Rows(0).Item("codditt").ToString, NTSCStr(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString), NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString), NTSCStr(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString), NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString), 1, dbConn) Then
                        If IsInTrans Then Me.AnnullaTrans()
                        dbConn.Close()
                        Return False
                    End If

                End If

                ' DeleteDocCOLLAUDI receives strState, the dataset and bModSQ, and a False result
                ' ends the method with False.
                If Not DeleteDocCOLLAUDI(strState, ds, bModSQ, dbConn) Then
                    Return False
                End If


                '------------------------------------------------------------------------------
                'CONTROLLI DOCUMENTO NON FISSATO DEFINITIVAMENTE SU DIARIO DIFFERITO INTRASTAT
                '------------------------------------------------------------------------------
                If bModDII And bCollegaMG_DI _
                        And ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString <> "Z" _
                        And ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString <> "W" Then
                    ' The Intrastat check needs both bModDII and bCollegaMG_DI, and it skips types
                    ' "Z" and "W". Its key comes from the "TESTAC" table (tm_ columns), not from
                    ' TESTA.
                    Dim testmagTMP As New DataTable
                    ' Joins testmagc to testmag on the full document key, and testmag to anagra on
                    ' the account, to read the diary year and number together with the account's
                    ' an_tipo.
                    strSQL = " SELECT tm_dianno, tm_dinumero, an_tipo" & _
                             " FROM (testmagc INNER JOIN testmag ON testmagc.codditt = testmag.codditt AND testmagc.tm_tipork = testmag.tm_tipork AND testmagc.tm_anno = testmag.tm_anno AND testmagc.tm_serie = testmag.tm_serie AND testmagc.tm_numdoc = testmag.tm_numdoc) " & _
                             " INNER JOIN anagra ON testmag.codditt = anagra.codditt AND testmag.tm_conto = anagra.an_conto" & _
                             " WHERE testmagc.codditt = " & CStrSQL(ds.Tables("TESTAC").Rows(0).Item("codditt")) & _
                             " AND testmagc.tm_tipork = " & CStrSQL(ds.Tables("TESTAC").Rows(0).Item("tm_tipork")) & _
                             " AND testmagc.tm_anno = " & NTSCInt(ds.Tables("TESTAC").Rows(0).Item("tm_anno")) & _
                             " AND testmagc.tm_serie = " & CStrSQL(ds.Tables("TESTAC").Rows(0).Item("tm_serie")) & _
                             " AND testmagc.tm_numdoc = " & NTSCInt(ds.Tables("TESTAC").Rows(0).Item("tm_numdoc"))
                    testmagTMP = Me.OpenRecordset(strSQL, CLE__APP.DBTIPO.BASEDAT, dbConn)
                    ' GestisciFlagChiusura is called, with "C", the company, an_tipo and that
                    ' diary year and number, only when both diary values are non-zero; a zero in
                    ' either skips it. Only the first returned row is examined.
                    If NTSCInt(testmagTMP.Rows(0).Item("tm_dianno")) <> 0 _
                            And NTSCInt(testmagTMP.Rows(0).Item("tm_dinumero")) <> 0 Then
                        'vuol dire documento già fissato finalmente su Diario Differito
                        If Not GestisciFlagChiusura("C", ds.Tables("TESTA").Rows(0).Item("codditt").ToString, testmagTMP.Rows(0).Item("an_tipo").ToString, NTSCInt(testmagTMP.Rows(0).Item("tm_dianno")), NTSCInt(testmagTMP.Rows(0).Item("tm_dinumero")), dbConn) Then
                            If IsInTrans Then Me.AnnullaTrans()
                            dbConn.Close()
                            Return False
                        End If
                    End If
                End If
                '------------------------------------------------------------------------------

                'Cancella i carichi di produzione
                '********************************************************************************
                strSQL = "bussp_bsveboll9_fcancella " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString) & ", " & _
                          CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString) & ", " & _
                          CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString) & ", " & _
                          CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString) & ", 1, " & _
                          CDataSQL(dtInizEser) & ", " & _
                          TrovaNdecSuPrzUn(0) & ", " & _
                          CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & ", " & _
                          CStrSQL(IIf(bModTCO, "S", "N").ToString)

                ' The same stored procedure now runs for the document's own type. For "T"
                ' documents it runs after the "U" call above, with otherwise matching arguments.
                intRecAff = Execute(strSQL, CLE__APP.DBTIPO.BASEDAT, dbConn)
                ' As with the "U" call, -1 throws after the rollback and close.
                If intRecAff = -1 Then
                    If IsInTrans Then Me.AnnullaTrans()
                    dbConn.Close()
                    Throw New NTSException(Me.oApp.Tr(Me, 127791221369375000, "Si è verificato un errore in fase di cancellazione Documento: Documento non cancellato"))
                End If

                'Se si tratta di una nota di credito collegata a documento fiscale
                'e flag check box crediti di fine anno inserito va eliminato il
                'flag Iva in quanto documento che contribuisce alla creazione dei crediti
                If bCa2 And Not NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numfat")) = 0 Then
                    ' With bCa2 and a non-zero et_numfat, tm_flagiva_1 is set to NULL on the
                    ' testmag header of the linked document, identified by et_tiporkfat,
                    ' et_annfat, et_alffat, et_numfat and the company.
                    strSQL = "UPDATE testmag" & _
                            " SET tm_flagiva_1 = null " & _
                            " WHERE testmag.tm_tipork = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_tiporkfat").ToString) & _
                                    " AND testmag.tm_anno = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_annfat").ToString) & _
                                    " AND testmag.tm_serie = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_alffat").ToString) & _
                                    " AND testmag.tm_numdoc = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_numfat").ToString) & _
                                    " AND testmag.codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString)
                    ' The result is not checked.
                    Execute(strSQL, CLE__APP.DBTIPO.BASEDAT, dbConn)
                End If

                ' NET/PRO orders are updated for every type except a "T" document without
                ' bTerzista and a "W" document. The update uses strState and the dsOrdini gathered
                ' before the stored procedure ran.
                If (Not bTerzista And ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString = "T") _
                        Or ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString = "W" Then
                    ' Nop!
                    '-----------------------------------------------------
                Else 'NET/PRO
                    ' A False from SalvaOrdineAggNetPro takes the usual rollback, close and False
                    ' exit.
                    If Not Me.SalvaOrdineAggNetPro(dsOrdini, strState, strNetProDB, "", dbConn) Then
                        If IsInTrans Then Me.AnnullaTrans()
                        dbConn.Close()
                        Return False
                    End If
                End If

            End If
            '-----------------------------------------------------------------------

            'Cancella SOTTOCONTI
            '***********************************************************************
            strSQL = "DELETE FROM schetrasp" & _
                                " WHERE codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                                " AND sct_tipork = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString) & _
                                " AND sct_anno = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString) & _
                                " AND sct_serie = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString) & _
                                " AND sct_numdoc = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString)
            ' Runs for every strState and in both branches: schetrasp rows keyed by the sct_
            ' columns are deleted, and the count is not checked.
            intRecAff = Execute(strSQL, CLE__APP.DBTIPO.BASEDAT, dbConn)
            '***********************************************************************

            'cancella CA2 COMPONENTI
            If bCa2 Then
                ' Components are deleted before priana2 because the IN subquery finds them through
                ' priana2 rows with pa2_numreg 0. Deleting priana2 first would leave the subquery
                ' empty and the components in place.
                strSQL = "DELETE FROM pria2comp" & _
                         " WHERE codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                         " AND pac_progr IN " & _
                            "(SELECT pa2_progr FROM priana2 WHERE  codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                            " AND pa2_numreg = 0 " & _
                            " AND (pa2_mmtipork = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_tipork"))
                ' For a "T" document the type test also accepts "U", giving "(pa2_mmtipork =
                ' <type> OR pa2_mmtipork = 'U' )". The following append closes that parenthesis in
                ' either case.
                If ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString = "T" Then strSQL += " OR pa2_mmtipork = 'U' "
                ' The final ")" closes the IN subquery opened after pac_progr.
                strSQL &= ") AND pa2_mmanno = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString) & _
                          " AND pa2_mmserie = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString) & _
                          " AND pa2_mmnumdoc = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString) & ")"
                Execute(strSQL, CLE__APP.DBTIPO.BASEDAT, dbConn)

                'Cancella il CA2
                strSQL = "DELETE FROM priana2" & _
                            " WHERE  codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                            " AND pa2_numreg = 0 " & _
                            " AND (pa2_mmtipork = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_tipork"))
                ' The same type group as above, so a "T" document also loses its companion "U"
                ' rows.
                If ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString = "T" Then strSQL += " OR pa2_mmtipork = 'U' "
                strSQL &= ") AND pa2_mmanno = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString) & _
                          " AND pa2_mmserie = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString) & _
                          " AND pa2_mmnumdoc = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString)
                ' Only priana2 rows with pa2_numreg 0 are removed; any other rows for the document
                ' stay.
                Execute(strSQL, CLE__APP.DBTIPO.BASEDAT, dbConn)
            End If

            'CONTROLLER FLAG RIELABORA DOCUMENTI DIFFERENZE SU VARIAZIONE BOLLA
            If Not bFlagRielabFattDiffSuVariazioneDDT Then
                ' Only when bFlagRielabFattDiffSuVariazioneDDT is False and the type is "B", "M",
                ' "F" or "T". The linked document header's tm_flagiva_1 is then set to NULL, as in
                ' the bCa2 step, with year and number inserted through NTSCInt.
                Select Case NTSCStr(ds.Tables("TESTA").Rows(0).Item("et_tipork"))
                    Case "B", "M", "F", "T"
                        With ds.Tables("TESTA").Rows(0)
                            strSQL = "UPDATE testmag SET tm_flagiva_1 = NULL" & _
                                     " WHERE codditt = " & CStrSQL(NTSCStr(.Item("codditt"))) & _
                                     " AND tm_tipork = " & CStrSQL(NTSCStr(.Item("et_tiporkfat"))) & _
                                     " AND tm_anno = " & NTSCInt(.Item("et_annfat")) & _
                                     " AND tm_serie = " & CStrSQL(NTSCStr(.Item("et_alffat"))) & _
                                     " AND tm_numdoc = " & NTSCInt(.Item("et_numfat"))
                        End With
                        ' The result is not checked.
                        Execute(strSQL, CLE__APP.DBTIPO.BASEDAT, dbConn)
                End Select
            End If
            '--------------------------------------

            Return True

        Catch ex As Exception
            ' A path that threw after its own rollback has already closed dbConn, so the close
            ' here is guarded by the connection state. The rollback again happens only if a
            ' transaction is still open.
            If IsInTrans Then Me.AnnullaTrans()
            If Not dbConn Is Nothing Then
                If dbConn.State = ConnectionState.Open Then dbConn.Close()
            End If
            ' strSQL holds the last statement built before the error, and GestError receives it
            ' together with the exception.
            Throw New NTSException(GestError(ex, Me, strSQL, Me.oApp.InfoError, "", False))
        Finally
            ' Finally runs on every exit, including the early False returns and the custom-handler
            ' return, so dsOrdini is emptied each time.
            dsOrdini.Clear()
        End Try

    End Function

#End Region

End Class
