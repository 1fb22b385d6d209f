' Loads and writes the database rows used when documents are evaded against orders, and when
' deleting or evading must be refused. Most methods build a SQL string from the company code and a
' document key (type, year, series, number, and often a row). They run it with OpenRecordset or
' Execute on the DBAZI database and hand the results back through ByRef DataTable parameters. A
' True result only means the queries ran; callers decide from the returned tables, and several
' lookups use TOP 1 because only the presence of a row matters. Every failure is rethrown as an
' NTSException built by GestError with the last SQL text, and the 9-argument GetMovprb overload
' delegates to the 10-argument one.
Imports System.Data.Common
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__CLDB__DEFINE
Imports SytaVan.CLS__LOGMSG
Imports SytaVan.CLDBDOCUMENTI.CLECOSTANTIDOCUMENTI

Partial Public Class CLDVEBOLL
Inherits CLDMGDOCU

    ''' <summary>
    ''' Checks whether a document, or one row of it when lRiga &gt; 0, is linked to another
    ''' document. It runs up to three TOP 1 queries: movcla rows where the document is on the mc_in
    ''' side, movmag rows whose mm_cl fields point at it, and, for type "T" only, movmag rows whose
    ''' mm_cc fields point at it. A non-empty dttMcla, dttOut or dttOutT tells the caller a link
    ''' exists.
    ''' </summary>
    Public Overridable Function CheckCancelDocRiga_Ctolavoro(ByVal strDitta As String, ByVal strTipo As String, _
                                       ByVal nAnno As Integer, ByVal strSerie As String, _
                                       ByVal lNumdoc As Integer, ByVal lRiga As Integer, _
                                       ByRef dttMcla As DataTable, _
                                       ByRef dttOut As DataTable, ByRef dttOutT As DataTable) As Boolean

        ' Declared outside Try so the Catch can pass the last query built to GestError.
        Dim strSQL As String = ""

        ' The IIf parts make the row optional in both filters. With lRiga = 0 the whole document
        ' is checked, and links from the document to itself are excluded. With lRiga = 3 the query
        ' adds "AND mc_inriga = 3" and "OR mc_ouriga <> 3", so a link from row 3 to row 5 of the
        ' same document also counts.
        Try
            'aggiunto blocco cancellazioni se doc. Collegato a doc. Lavoro Inevaso in Cto/Lav
            strSQL = "SELECT TOP 1 mc_outipo, mc_ouanno, mc_ouserie, mc_ounum, mc_ouriga " & _
                     "FROM movcla WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND mc_intipo = " & CStrSQL(strTipo) & _
                     " AND mc_inanno = " & CStr(nAnno) & _
                     " AND mc_inserie = " & CStrSQL(strSerie) & _
                     " AND mc_innum = " & CStr(lNumdoc) & _
                         IIf(lRiga > 0, " AND mc_inriga = " & CStr(lRiga), "").ToString & _
                     " AND (mc_outipo <> " & CStrSQL(strTipo) & _
                     " OR mc_ouanno <> " & CStr(nAnno) & _
                     " OR mc_ouserie <> " & CStrSQL(strSerie) & _
                     " OR mc_ounum <> " & CStr(lNumdoc) & _
                         IIf(lRiga > 0, " OR mc_ouriga <> " & CStr(lRiga), "").ToString & ")"
            ' Only whether the table has a row matters; TOP 1 returns at most one link.
            dttMcla = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)

            ' Same check on movmag: rows that name this document in their mm_cl fields but are
            ' themselves a different document or row.
            strSQL = "SELECT TOP 1 mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga " & _
                        "FROM movmag WHERE codditt = " & CStrSQL(strDitta) & _
                        " AND mm_cltipo = " & CStrSQL(strTipo) & _
                        " AND mm_clanno = " & CStr(nAnno) & _
                        " AND mm_clserie = " & CStrSQL(strSerie) & _
                        " AND mm_clnum = " & CStr(lNumdoc) & _
                              IIf(lRiga > 0, " AND mm_clriga = " & CStr(lRiga), "").ToString & _
                        " AND (mm_tipork <> " & CStrSQL(strTipo) & _
                        " OR mm_anno <> " & CStr(nAnno) & _
                        " OR mm_serie <> " & CStrSQL(strSerie) & _
                        " OR mm_numdoc <> " & CStr(lNumdoc) & _
                              IIf(lRiga > 0, " OR mm_riga <> " & CStr(lRiga), "").ToString & ")"
            dttOut = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)

            ' The third check runs only for type "T"; for other types dttOutT is left as the
            ' caller passed it.
            If strTipo = "T" Then

                strSQL = "SELECT TOP 1 mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga " & _
                            "FROM movmag WHERE codditt = " & CStrSQL(strDitta) & _
                            " AND mm_cctipo = " & CStrSQL(strTipo) & _
                            " AND mm_ccanno = " & CStr(nAnno) & _
                            " AND mm_ccserie = " & CStrSQL(strSerie) & _
                            " AND mm_ccnum = " & CStr(lNumdoc) & _
                                  IIf(lRiga > 0, " AND mm_ccriga = " & CStr(lRiga), "").ToString & _
                            " AND (mm_tipork <> " & CStrSQL(strTipo) & _
                            " OR mm_anno <> " & CStr(nAnno) & _
                            " OR mm_serie <> " & CStrSQL(strSerie) & _
                            " OR mm_numdoc <> " & CStr(lNumdoc) & _
                                  IIf(lRiga > 0, " OR mm_riga <> " & CStr(lRiga), "").ToString & ")"
                dttOutT = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)

            End If

            ' True does not mean that no link exists; the caller must inspect the three tables.
            Return True

        Catch ex As Exception
            ' GestError gets the last SQL text so the logged error shows the query that failed.
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try

    End Function

    ''' <summary>
    ''' Looks for a movprb row whose mm_or fields match exactly the given order row and whose
    ''' mm_nprflevas is 'C'. dttOut gets at most one row; a row there is the caller's signal to
    ''' block evasion. Unlike CheckCancelDocRiga_Ctolavoro, the row filter is always applied, so
    ''' lOrriga = 0 only matches rows with mm_orriga = 0.
    ''' </summary>
    Public Overridable Function BloccaEvasione(ByVal strDitta As String, _
                                                 ByVal strOrtipo As String, ByVal nOranno As Integer, _
                                                 ByVal strOrserie As String, ByVal lOrnum As Integer, _
                                                 ByVal lOrriga As Integer, ByRef dttOut As DataTable) As Boolean

        Dim strSQL As String = ""

        Try

            strSQL = "SELECT TOP 1 mm_anno, mm_serie, mm_numdoc, mm_riga " & _
                        "FROM movprb WHERE codditt = " & CStrSQL(strDitta) & _
                        " AND mm_ortipo = " & CStrSQL(strOrtipo) & _
                        " AND mm_oranno = " & CStr(nOranno) & _
                        " AND mm_orserie = " & CStrSQL(strOrserie) & _
                        " AND mm_ornum = " & CStr(lOrnum) & _
                        " AND mm_orriga = " & CStr(lOrriga) & _
                        " AND mm_nprflevas = 'C'"
            dttOut = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try

    End Function


    ''' <summary>
    ''' Same 'C' check for orders of type 'Y', reached through a chain of joins. The movprb row must
    ''' reference a movmag row of the order, and that movmag row must reference an existing origin
    ''' row (movmag_1) through its mm_tiporkor, mm_annoor, mm_serieor, mm_numdocor and mm_rigaor
    ''' fields. The row filter is on movmag.mm_rigaor, not on movprb.mm_orriga. So lOrriga = 4
    ''' matches any movprb row pointing at a 'Y' row whose origin row number is 4.
    ''' </summary>
    Public Overridable Function BloccaEvasioneY(ByVal strDitta As String, _
                                                 ByVal strOrtipo As String, ByVal nOranno As Integer, _
                                                 ByVal strOrserie As String, ByVal lOrnum As Integer, _
                                                 ByVal lOrriga As Integer, ByRef dttOut As DataTable) As Boolean

        Dim strSQL As String = ""

        Try

            strSQL = "SELECT TOP 1 movprb.mm_anno, movprb.mm_serie, movprb.mm_numdoc " & _
                    "FROM (movprb INNER JOIN movmag ON movprb.codditt = movmag.codditt AND movprb.mm_ortipo = movmag.mm_tipork AND movprb.mm_oranno = movmag.mm_anno AND movprb.mm_orserie = movmag.mm_serie AND movprb.mm_ornum = movmag.mm_numdoc AND movprb.mm_orriga = movmag.mm_riga) INNER JOIN movmag As movmag_1 ON movmag.codditt = movmag_1.codditt AND movmag.mm_tiporkor = movmag_1.mm_tipork AND movmag.mm_annoor = movmag_1.mm_anno AND movmag.mm_serieor = movmag_1.mm_serie AND movmag.mm_numdocor = movmag_1.mm_numdoc AND movmag.mm_rigaor = movmag_1.mm_riga" & _
                    " WHERE movprb.codditt = " & CStrSQL(strDitta) & _
                    " AND movmag.mm_rigaor = " & CStr(lOrriga) & _
                    " AND movprb.mm_ortipo = 'Y'" & _
                    " AND movprb.mm_oranno = " & CStr(nOranno) & _
                    " AND movprb.mm_orserie = " & CStrSQL(strOrserie) & _
                    " AND movprb.mm_ornum = " & CStr(lOrnum) & _
                    " AND movprb.mm_nprflevas = 'C'"
            dttOut = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try

    End Function

    ''' <summary>
    ''' Inserts one motrans row for each row of dttEc, each stamped with lIIMotrans in the instid
    ''' column. An empty dttEc inserts nothing and returns True. If dttEc lacks one of the columns
    ''' removed or renamed below, DataTable throws, and the error surfaces as an NTSException.
    ''' </summary>
    Public Overridable Function ScriviMotransPerCreaNota(ByVal strDitta As String, ByVal lIIMotrans As Integer, ByVal dttEc As DataTable) As Boolean

        Dim strSQL As String = ""
        Dim strSQLValue As String = ""
        Dim i As Integer = 0
        Dim dtb As New DataTable
        Try
            'travaso il contenuto della table EC in dtb

            dtb = dttEc.Clone
            ' Working on a copy leaves the caller's table structure unchanged while columns are
            ' removed and renamed.
            For i = 0 To dttEc.Rows.Count - 1
                dtb.ImportRow(dttEc.Rows.Item(i))
            Next
            ' These four key columns are dropped so they take no part in the generated column and
            ' value lists.
            dtb.Columns.Remove("ec_tipork")
            dtb.Columns.Remove("ec_anno")
            dtb.Columns.Remove("ec_serie")
            dtb.Columns.Remove("ec_numdoc")
            ' The two xxo_ columns are renamed so they carry the same ec_ prefix as the other
            ' columns passed to the insert helpers.
            dtb.Columns("xxo_qtadaass").ColumnName = "ec_qtadaass"
            dtb.Columns("xxo_flevasass").ColumnName = "ec_flevasass"

            ' The column list is built once from the copied structure and reused for every row.
            strSQL = "INSERT INTO motrans " & GetQueryInsertField(dtb, "mm_", "", "ec_")
            ' Drops the last character of the trimmed list, which is expected to be its closing
            ' parenthesis, then appends the instid column and closes the list again.
            strSQL = strSQL.Trim.Substring(0, strSQL.Trim.Length - 1) & ", instid) "

            For i = 0 To dtb.Rows.Count - 1

                strSQLValue = GetQueryInsertValue(dtb, dtb.Rows.Item(i), "mm_", "", "ec_")
                ' Same trick on the values: "(a, b)" with lIIMotrans = 17 becomes "(a, b, 17)",
                ' keeping the values in step with the extended column list.
                strSQLValue = strSQLValue.Trim.Substring(0, strSQLValue.Trim.Length - 1) & ", " & lIIMotrans & ")"

                ' One INSERT per row; a failure partway through leaves the rows already inserted
                ' in place.
                Execute(strSQL & " VALUES " & strSQLValue, CLE__APP.DBTIPO.DBAZI, Nothing)
            Next

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        Finally
            ' Runs on success and on failure: the copy is emptied and all of dttEc is marked
            ' unchanged, so its earlier row states are lost either way.
            dtb.Clear()
            dttEc.AcceptChanges()
        End Try

    End Function


    ''' <summary>
    ''' Convenience overload that always passes bModTco = True, so the movmagtc rows are loaded and
    ''' GetMovmagU_TC runs.
    ''' </summary>
    Public Overridable Function GetMovprb(ByVal strDitta As String, _
                                           ByVal bEstremiOrdine As Boolean, _
                                           ByVal strTipork As String, ByVal nAnno As Integer, _
                                           ByVal strSerie As String, ByVal lnumdoc As Integer, _
                                           ByVal nRiga As Integer, _
                                           ByRef dttOut As DataTable, _
                                           ByRef dttOutTc As DataTable) As Boolean
        Try
            ' Exceptions from the full overload are wrapped again here, with an empty SQL text.
            Return GetMovprb(strDitta, bEstremiOrdine, strTipork, _
                              nAnno, strSerie, lnumdoc, nRiga, _
                              dttOut, dttOutTc, True)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Loads the movprb rows for a document or for the order they evade, with article, VAT and
    ''' order-row data. When bModTco is set it also loads the matching movmagtc rows and then calls
    ''' GetMovmagU_TC on the main table. A custom implementation can replace all of this.
    ''' </summary>
    Public Overridable Function GetMovprb(ByVal strDitta As String, _
                                          ByVal bEstremiOrdine As Boolean, _
                                          ByVal strTipork As String, ByVal nAnno As Integer, _
                                          ByVal strSerie As String, ByVal lnumdoc As Integer, _
                                          ByVal nRiga As Integer, _
                                          ByRef dttOut As DataTable, _
                                          ByRef dttOutTc As DataTable, ByVal bModTco As Boolean) As Boolean

        Dim strSQL As String = ""
        Try

            Dim myRetValue As Object = Nothing
            ' The argument order here sets the indices read back below; dttOut is item 7 and
            ' dttOutTc is item 8.
            Dim myArgs As New ArrayList(New Object() {strDitta, _
                                                      bEstremiOrdine, _
                                                      strTipork, _
                                                      nAnno, _
                                                      strSerie, _
                                                      lnumdoc, _
                                                      nRiga, _
                                                      dttOut, _
                                                      dttOutTc, _
                                                      bModTco})

            ' When a custom function handles the call, its ByRef tables are copied back from
            ' myArgs and its result is returned in place of the standard queries.
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), myArgs, myRetValue) Then
                dttOut = CType(myArgs.Item(7), DataTable)
                dttOutTc = CType(myArgs.Item(8), DataTable)
                Return CBool(myRetValue)
            Else

                ' The inner joins drop movprb rows whose warehouse or article is missing; the VAT
                ' and order joins are LEFT, so their columns may be null. The two xxo_ columns are
                ' constants (0 and a blank) so the result always carries those fields.
                strSQL = "SELECT movprb.*, movord.mo_ultagg, movord.mo_tctaglia, movord.mo_tcindtagl, " & _
                         "0 as xxo_tcindtaglf, ' ' as xxo_tctagliaf, " & _
                         " ar_unmis, ar_codnomc, ar_percvst, ar_prorig, ar_pesolor, ar_pesonet, ar_codiva, ar_gesfasi, ar_codtagl " & _
                         " FROM ((((tabmaga INNER JOIN movprb ON tabmaga.codditt = movprb.codditt AND tabmaga.tb_codmaga = movprb.mm_magaz) INNER JOIN artico ON movprb.codditt = artico.codditt AND movprb.mm_codart = artico.ar_codart) LEFT JOIN tabciva ON movprb.mm_codiva = tabciva.tb_codciva) LEFT JOIN movord ON (movprb.codditt = movord.codditt) AND (movprb.mm_ortipo = movord.mo_tipork) AND (movprb.mm_oranno = movord.mo_anno) AND (movprb.mm_orserie = movord.mo_serie) AND (movprb.mm_ornum = movord.mo_numord) AND (movprb.mm_orriga = movord.mo_riga))" & _
                         " WHERE movprb.codditt = " & CStrSQL(strDitta)

                ' bEstremiOrdine picks the key. True matches rows that reference the given order
                ' through mm_or fields; False matches the rows of the given document itself and
                ' leaves out those tied to type 'Y' orders. Both skip rows with mm_nprflevas =
                ' 'S', and nRiga = 0 means all rows.
                If bEstremiOrdine Then
                    strSQL = strSQL & " AND mm_ortipo = " & CStrSQL(strTipork) & _
                    " AND mm_oranno = " & CStr(nAnno) & _
                    " AND mm_orserie = " & CStrSQL(strSerie) & _
                    " AND mm_ornum = " & CStr(lnumdoc)
                    If nRiga <> 0 Then strSQL = strSQL & " AND mm_orriga = " & nRiga.ToString
                    strSQL = strSQL & "  AND mm_nprflevas <> 'S'"
                Else
                    strSQL = strSQL & " AND mm_tipork = " & CStrSQL(strTipork) & _
                    " AND mm_anno = " & CStr(nAnno) & _
                    " AND mm_serie = " & CStrSQL(strSerie) & _
                    " AND mm_numdoc = " & CStr(lnumdoc)
                    If nRiga <> 0 Then strSQL = strSQL & " AND mm_riga = " & nRiga.ToString
                    strSQL = strSQL & " AND mm_ortipo <> 'Y' " & _
                    " AND mm_nprflevas <> 'S'"
                End If

                ' Rows come back in document and row order whichever key was used.
                strSQL = strSQL & " ORDER BY mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga"
                dttOut = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)


                ' With bModTco False, dttOutTc keeps what the caller passed and GetMovmagU_TC is
                ' not called.
                If bModTco Then

                    ' Uses the same filters as the main query, but without the tabmaga and artico
                    ' joins. movmagtc rows are included here even if their movprb row was dropped
                    ' above for a missing warehouse or article.
                    strSQL = "SELECT movmagtc.*  FROM movprb" & _
                             " INNER JOIN movmagtc ON movprb.codditt = movmagtc.codditt " & _
                             " AND movprb.mm_tipork = movmagtc.mm_tipork AND movprb.mm_anno = movmagtc.mm_anno " & _
                             " AND movprb.mm_serie = movmagtc.mm_serie AND movprb.mm_numdoc = movmagtc.mm_numdoc " & _
                             " AND movprb.mm_riga = movmagtc.mm_riga " & _
                             " WHERE movprb.codditt = " & CStrSQL(strDitta)

                    If bEstremiOrdine Then
                        strSQL = strSQL & " AND mm_ortipo = " & CStrSQL(strTipork) & _
                        " AND mm_oranno = " & CStr(nAnno) & _
                        " AND mm_orserie = " & CStrSQL(strSerie) & _
                        " AND mm_ornum = " & CStr(lnumdoc)
                        If nRiga <> 0 Then strSQL = strSQL & " AND mm_orriga = " & nRiga.ToString
                        strSQL = strSQL & "  AND mm_nprflevas <> 'S'"
                    Else
                        strSQL = strSQL & " AND movprb.mm_tipork = " & CStrSQL(strTipork) & _
                        " AND movprb.mm_anno = " & CStr(nAnno) & _
                        " AND movprb.mm_serie = " & CStrSQL(strSerie) & _
                        " AND movprb.mm_numdoc = " & CStr(lnumdoc)
                        If nRiga <> 0 Then strSQL = strSQL & " AND movprb.mm_riga = " & nRiga.ToString
                        strSQL = strSQL & " AND mm_ortipo <> 'Y' AND mm_nprflevas <> 'S'"
                    End If

                    dttOutTc = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)

                    ' A False from GetMovmagU_TC is passed straight back, with dttOut and dttOutTc
                    ' already filled.
                    If Not GetMovmagU_TC(dttOut) Then
                        Return False
                    End If

                End If

                Return True

            End If

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try

    End Function

    ''' <summary>
    ''' Loads the testmag header of the given document; dttOut is empty when none exists, and True
    ''' is still returned.
    ''' </summary>
    Public Overridable Function GetTestmag(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, _
                                        ByVal strSerie As String, ByVal lnumdoc As Integer, _
                                        ByRef dttOut As DataTable) As Boolean

        Dim strSQL As String = ""
        Try

            strSQL = "SELECT * FROM testmag " & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND tm_tipork = " & CStrSQL(strTipork) & _
                     " AND tm_anno = " & CStr(nAnno) & _
                     " AND tm_serie = " & CStrSQL(strSerie) & _
                     " AND tm_numdoc = " & CStr(lnumdoc)

            dttOut = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try


    End Function

    ''' <summary>
    ''' Same lookup on testord, keyed by td_numord; an empty table means no such order.
    ''' </summary>
    Public Overridable Function GetTestord(ByVal strDitta As String, ByVal strTipo As String, ByVal nAnno As Integer, _
                                        ByVal strSerie As String, ByVal lNumdoc As Integer, _
                                        ByRef dttOut As DataTable) As Boolean

        Dim strSQL As String = ""
        Try

            strSQL = "SELECT * FROM testord " & _
                     "WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND td_tipork = " & CStrSQL(strTipo) & _
                     " AND td_anno = " & CStr(nAnno) & _
                     " AND td_serie = " & CStrSQL(strSerie) & _
                     " AND td_numord = " & CStr(lNumdoc)
            dttOut = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try


    End Function

    ''' <summary>
    ''' Loads the rows of an order that are not fully evaded (mo_flevas &lt;&gt; 'S'), together with
    ''' their movordtc rows. nRiga = 0 returns every row. Both queries use the same filters, so
    ''' dttOutTc covers the same order rows as dttOut.
    ''' </summary>
    Public Overridable Function GetMovord(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, _
                                        ByVal strSerie As String, ByVal lnumdoc As Integer, ByVal nRiga As Integer, _
                                        ByRef dttOut As DataTable, ByRef dttOutTc As DataTable) As Boolean

        Dim strSQL As String = ""
        Try
            ' The inner join on artico leaves out order rows whose article is missing. The two
            ' xxo_ columns are added as constants, as in GetMovprb.
            strSQL = "SELECT movord.*, ar_gesfasi, ar_codiva, " & _
                        "0 as xxo_tcindtaglf, ' ' as xxo_tctagliaf " & _
                        " FROM movord INNER JOIN artico ON movord.codditt = artico.codditt AND" & _
                        " movord.mo_codart = artico.ar_codart " & _
                        " WHERE movord.codditt = " & CStrSQL(strDitta) & _
                        " AND mo_tipork = " & CStrSQL(strTipork) & _
                        " AND mo_anno = " & CStr(nAnno) & _
                        " AND mo_serie = " & CStrSQL(strSerie) & _
                        " AND mo_numord = " & CStr(lnumdoc)
            If nRiga <> 0 Then strSQL = strSQL & " AND mo_riga = " & nRiga.ToString
            strSQL = strSQL & " AND mo_flevas <> 'S'" & _
                            " ORDER BY mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga"

            dttOut = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)


            ' Joining back to movord lets the mo_flevas filter also limit the movordtc rows.
            strSQL = "SELECT movordtc.*  FROM movordtc INNER JOIN movord" & _
                    " ON movord.codditt = movordtc.codditt AND movord.mo_tipork = movordtc.mo_tipork " & _
                    " AND movord.mo_anno = movordtc.mo_anno AND movord.mo_serie = movordtc.mo_serie" & _
                    " AND movord.mo_numord = movordtc.mo_numord " & _
                    " AND movord.mo_riga = movordtc.mo_riga " & _
                    " WHERE movord.codditt = " & CStrSQL(strDitta) & _
                    " AND movord.mo_tipork = " & CStrSQL(strTipork) & _
                    " AND movord.mo_anno = " & CStr(nAnno) & _
                    " AND movord.mo_serie = " & CStrSQL(strSerie) & _
                    " AND movord.mo_numord = " & CStr(lnumdoc)
            If nRiga <> 0 Then strSQL = strSQL & " AND movord.mo_riga = " & nRiga.ToString
            strSQL = strSQL & " AND movord.mo_flevas <> 'S'"
            dttOutTc = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try


    End Function

    ''' <summary>
    ''' Loads the not-evaded rows of an order whose mo_rigaor equals nRigaOr, ordered by mo_riga. It
    ''' also loads the attivit rows, with their assris data, for row nRigaOr of the type 'H' order
    ''' with the same year, series and number.
    ''' </summary>
    Public Overridable Function GetMovordY(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, _
                                        ByVal strSerie As String, ByVal lnumdoc As Integer, _
                                        ByVal nRigaOr As Integer, _
                                        ByRef dttOut As DataTable, _
                                        ByRef dttLav As DataTable) As Boolean

        Dim strSQL As String = ""

        Try
            strSQL = "SELECT movord.*, ar_gesfasi, ar_codiva, ar_codtagl, " & _
                        "0 as xxo_tcindtaglf, ' ' as xxo_tctagliaf" & _
                        " FROM movord INNER JOIN artico ON movord.codditt = artico.codditt AND" & _
                        " movord.mo_codart = artico.ar_codart " & _
                        " WHERE movord.codditt = " & CStrSQL(strDitta) & _
                        " AND mo_tipork = " & CStrSQL(strTipork) & _
                        " AND mo_anno = " & CStr(nAnno) & _
                        " AND mo_serie = " & CStrSQL(strSerie) & _
                        " AND mo_numord = " & lnumdoc.ToString & _
                        " AND mo_rigaor = " & nRigaOr.ToString & _
                        " AND mo_flevas <> 'S' ORDER BY mo_riga"

            dttOut = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)


            ' The type here is fixed to 'H', whatever strTipork is. Through the LEFT JOIN, an
            ' activity with no assris row still appears with null assris columns, and one with
            ' several appears once for each.
            strSQL = "SELECT attivit.*, assris.* " & _
                         "FROM (attivit LEFT JOIN assris ON attivit.codditt = assris.codditt AND " & _
                    " attivit.at_fase = assris.as_fase AND attivit.at_riga = assris.as_riga AND " & _
                    " attivit.at_numord = assris.as_numord AND attivit.at_serie = assris.as_serie AND " & _
                    " attivit.at_anno = assris.as_anno AND attivit.at_tipork = assris.as_tipork)" & _
                    " WHERE attivit.codditt = " & CStrSQL(strDitta) & _
                    " AND at_tipork = 'H'" & _
                    " AND at_anno = " & CStr(nAnno) & _
                    " AND at_serie = " & CStrSQL(strSerie) & _
                    " AND at_numord = " & lnumdoc.ToString & _
                    " AND at_riga = " & nRigaOr.ToString & _
                    " ORDER BY at_riga, at_fase"

            dttLav = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try

    End Function

    ''' <summary>
    ''' Loads the lavcent rows of type 'G' that reference the given order row and phase and are not
    ''' evaded (lce_grflevas &lt;&gt; 'S'). The phase filter is always applied, so nFase = 0 matches
    ''' only rows with lce_orfase = 0.
    ''' </summary>
    Public Overridable Function GetLavcentFromOrd(ByVal strDitta As String, ByVal strTipork As String, _
                                                  ByVal nAnno As Integer, ByVal strSerie As String, _
                                                  ByVal lnumdoc As Integer, ByVal nRiga As Integer, ByVal nFase As Integer, _
                                                  ByRef dttOut As DataTable) As Boolean

        Dim strSQL As String = ""

        Try

            ' The integer keys are concatenated directly; the string keys go through CStrSQL like
            ' everywhere else in the class.
            strSQL = "SELECT * FROM lavcent WHERE codditt = " & CStrSQL(strDitta) & _
                        " AND lce_ortipo = " & CStrSQL(strTipork) & _
                        " AND lce_oranno = " & nAnno & _
                        " AND lce_orserie = " & CStrSQL(strSerie) & _
                        " AND lce_ornum = " & lnumdoc & _
                        " AND lce_orriga = " & nRiga & _
                        " AND lce_orfase = " & nFase & _
                        " AND lce_grflevas <> 'S'" & _
                        " AND lce_tipork = 'G'" & _
                        " ORDER BY lce_numdoc, lce_riga, lce_rigaa"

            dttOut = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try

    End Function

End Class
