' Saves the secondary parts of a document on a connection the caller supplies. Body rows of
' CORPOTC and CORPOIMPTC are inserted one by one into movmagtc. The pick records tied to the
' document are closed and updated. Quality-inspection records are created for each CORPO line
' flagged ec_flcom = 'S'. Every method builds its SQL by joining strings with the quoting helpers
' CStrSQL, CDblSQL and NTSCInt, and runs it through Execute or OpenRecordset on dbConn. Any
' exception, including the ones thrown on purpose inside the Try blocks, is caught and wrapped
' again into an NTSException by GestError.
Imports System.XML
Imports NtsNetLib.ClassEsterne.Windows.Forms

Imports SytaVan.CLN__STD
Imports SytaVan.CLNETLIB

Partial Public Class CLDVEBOLL
    Inherits CLDMGDOCU

#Region "Salvataggio Documento"

    ''' <summary>
    ''' Writes every CORPOTC row into movmagtc with a separate INSERT. The column list is built once
    ''' from the table's schema and reused. Only the VALUES part is rebuilt for each row. Returns
    ''' True when every row is written and never returns False; any failure ends in an exception.
    ''' </summary>
    Public Overridable Function SalvaDocumentoMOVMAGTC(ByRef ds As DataSet, ByVal strState As String, _
                                                                  ByRef strError As String, _
                                                                  ByRef dttFieldAlias As DataTable, _
                                                                  ByRef dbConn As Common.DbConnection) As Boolean
        Dim strSQL As String = ""
        Dim strSQLValues As String = ""
        Dim intCount As Integer = 0
        Dim intRows As Integer = 0

        Try

            'SCRIVO I DATI NEL DATABASE MOVMAGTC
            strSQL = "INSERT INTO movmagtc " & GetQueryInsertField(ds.Tables("CORPOTC"), "mm_", , "ec_", dttFieldAlias)
            ' An empty CORPOTC runs no INSERT, and the method still returns True.
            For intCount = 0 To ds.Tables("CORPOTC").Rows.Count - 1
                strSQLValues = GetQueryInsertValue(ds.Tables("CORPOTC"), ds.Tables("CORPOTC").Rows(intCount), "mm_", , "ec_")
                intRows = Execute(strSQL & " VALUES " & strSQLValues, , dbConn)
                ' Execute returning -1 is treated as a failed write. Any other count, including
                ' zero, counts as success.
                If intRows = -1 Then
                    ' On failure, AnnullaTrans is called only if a transaction is open, and the
                    ' connection is then closed. The caller must not reuse dbConn after this path.
                    If Me.IsInTrans = True Then
                        Me.AnnullaTrans()
                    End If
                    dbConn.Close()

                    ' This throw sits inside the Try, so the Catch below wraps it again through
                    ' GestError instead of letting it reach the caller unchanged.
                    Throw New NTSException(Me.oApp.Tr(Me, 128523786354886000, "Si è verificato un errore in fase di scrittura riga documento TC: Documento non salvato"))
                End If
                ' Each row is accepted right after its own INSERT succeeds. If row 3 of 5 fails,
                ' rows 0 to 2 are already unchanged in the DataSet while rows 3 and 4 still carry
                ' their pending state.
                ds.Tables("CORPOTC").Rows(intCount).AcceptChanges()
            Next intCount
            Return True

        Catch ex As Exception
            ' strSQL still holds the column-list part of the INSERT, so GestError receives the
            ' statement prefix that was in use when the error happened.
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Same row-by-row insert as SalvaDocumentoMOVMAGTC, but the rows come from CORPOIMPTC. They go
    ''' to the same movmagtc table, and the failure message is different.
    ''' </summary>
    Public Overridable Function SalvaDocumentoMOVMAGIMPTC(ByRef ds As DataSet, ByVal strState As String, _
                                        ByRef strError As String, _
                                        ByRef dttFieldAlias As DataTable, _
                                        ByRef dbConn As Common.DbConnection) As Boolean
        Dim strSQL As String = ""
        Dim strSQLValues As String = ""
        Dim intCount As Integer = 0
        Dim intRows As Integer = 0

        Try

            'SCRIVO I DATI NEL DATABASE MOVMAGTC
            strSQL = "INSERT INTO movmagtc " & GetQueryInsertField(ds.Tables("CORPOIMPTC"), "mm_", , "ec_", dttFieldAlias)
            ' No rows in CORPOIMPTC means no INSERT and a True result.
            For intCount = 0 To ds.Tables("CORPOIMPTC").Rows.Count - 1
                strSQLValues = GetQueryInsertValue(ds.Tables("CORPOIMPTC"), ds.Tables("CORPOIMPTC").Rows(intCount), "mm_", , "ec_")
                intRows = Execute(strSQL & " VALUES " & strSQLValues, , dbConn)
                ' Same failure handling as above: AnnullaTrans if a transaction is open,
                ' connection closed, then a throw that the Catch wraps again.
                If intRows = -1 Then
                    If Me.IsInTrans = True Then
                        Me.AnnullaTrans()
                    End If
                    dbConn.Close()

                    Throw New NTSException(Me.oApp.Tr(Me, 128523786566422000, "Si è verificato un errore in fase di scrittura riga Documento TC scarico a produzione: Documento non salvato"))
                End If
                ' Accepting row by row leaves the earlier rows marked as saved if a later INSERT
                ' fails.
                ds.Tables("CORPOIMPTC").Rows(intCount).AcceptChanges()
            Next intCount
            Return True

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError, "", False))
        End Try
    End Function


    ''' <summary>
    ''' Runs three UPDATEs keyed on the document in ESTREMI row 0 (tm_anno, tm_serie, tm_numdoc,
    ''' tm_tipork) and on the company code in DITTA row 0 (xx_ditta). Both tables must have at least
    ''' one row, or the row access throws. Execute results are ignored, so an UPDATE that matches no
    ''' rows is not an error.
    ''' </summary>
    Overridable Function SalvaDocumentoMOVPIC(ByRef ds As DataSet, ByVal strState As String, _
                                              ByRef strError As String, _
                                              ByRef dbConn As Common.DbConnection) As Boolean
        Dim strSQL As String = ""
        Try

            'CHIUDO LA TABELLA DI PICK per le linee di pick FATTURATE
            With ds.Tables("ESTREMI").Rows(0)
                ' Sets tb_chiuso = 'S' on every tabpick entry whose code is the tp_idpick of a
                ' testpic row linked to this document. Both the subquery and the outer filter are
                ' limited to the same company.
                strSQL = "UPDATE tabpick SET tb_chiuso = " & CStrSQL("S") & _
                         " WHERE tb_codpick IN (SELECT testpic.tp_idpick FROM testpic WHERE tp_mxanno = " & NTSCInt(.Item("tm_anno")) & _
                         " AND tp_mxserie = " & CStrSQL(.Item("tm_serie")) & _
                         " AND tp_mxnumdoc = " & NTSCInt(.Item("tm_numdoc")) & _
                         " AND tp_mxtipork = " & CStrSQL(.Item("tm_tipork")) & _
                         " AND codditt = " & CStrSQL(ds.Tables("DITTA").Rows(0).Item("xx_ditta")) & ")" & _
                         " And codditt = " & CStrSQL(ds.Tables("DITTA").Rows(0).Item("xx_ditta"))
                ' The return count is ignored, so having no pick entries for the document is
                ' accepted silently.
                Execute(strSQL, , dbConn)

                'SEGNO COME VISTATO LE TESTE DI PICK
                strSQL = "UPDATE testpic SET tp_vistato = " & CStrSQL("S") & _
                         " WHERE tp_mxanno = " & NTSCInt(.Item("tm_anno")) & _
                         " AND tp_mxserie = " & CStrSQL(.Item("tm_serie")) & _
                         " AND tp_mxnumdoc = " & NTSCInt(.Item("tm_numdoc")) & _
                         " AND tp_mxtipork = " & CStrSQL(.Item("tm_tipork")) & _
                         " AND codditt = " & CStrSQL(ds.Tables("DITTA").Rows(0).Item("xx_ditta"))
                ' Marks all pick headers of this document as tp_vistato = 'S', using the same
                ' document key as above.
                Execute(strSQL, , dbConn)

                ' Sets tp_totcoll to the sum of mp_colliriscr over the movpic rows with the same
                ' document key. Under standard SQL, if no movpic rows match, SUM yields NULL and
                ' tp_totcoll becomes NULL, not 0.
                strSQL = "UPDATE testpic SET tp_totcoll = (SELECT SUM(mp_colliriscr) FROM movpic" & _
                         " WHERE mp_mxanno = " & NTSCInt(.Item("tm_anno")) & _
                         " AND mp_mxserie = " & CStrSQL(.Item("tm_serie")) & _
                         " AND mp_mxnumdoc = " & NTSCInt(.Item("tm_numdoc")) & _
                         " AND mp_mxtipork = " & CStrSQL(.Item("tm_tipork")) & _
                         " AND codditt = " & CStrSQL(ds.Tables("DITTA").Rows(0).Item("xx_ditta")) & ")" & _
                         " WHERE tp_mxanno = " & NTSCInt(.Item("tm_anno")) & _
                         " AND tp_mxserie = " & CStrSQL(.Item("tm_serie")) & _
                         " AND tp_mxnumdoc = " & NTSCInt(.Item("tm_numdoc")) & _
                         " AND tp_mxtipork = " & CStrSQL(.Item("tm_tipork")) & _
                         " AND codditt = " & CStrSQL(ds.Tables("DITTA").Rows(0).Item("xx_ditta"))
                ' This runs last, so the total is computed from movpic as it is at this point on
                ' dbConn.
                Execute(strSQL, , dbConn)
            End With
            Return True
        Catch ex As Exception
            ' strSQL holds whichever of the three UPDATEs was being run, so the error report names
            ' that statement.
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Creates one inspection for each CORPO line flagged ec_flcom = 'S'. Each inspection is a
    ''' collaudi header, one COLLSOTL sub-lot row, one VALCOLL row per field of the inspection type,
    ''' and a KEYCOLL row linking it to the document line. Unlike the other save methods, strState
    ''' comes first here.
    ''' </summary>
    Public Overridable Function SalvaDocumentoCOLLAUDI(ByVal strState As String, ByRef ds As DataSet, _
                                      ByVal bModSQ As Boolean, _
                                      ByRef dbConn As Common.DbConnection) As Boolean
        Dim strSQL As String = ""
        Dim intProgrColl As Integer = 0
        Dim dttKeyColl As DataTable = New DataTable
        Dim dttValColl As New DataTable
        Dim intCount As Integer = 0
        Dim intTipoCollaudo As Integer = 0
        Dim intCodPiano As Integer = 0
        Dim intCodLivello As Integer = 0
        Dim intFinoAQta As Integer = 0
        Dim dblQtaDaCon As Decimal = 0
        Dim strCombo As String = " "
        Dim strValore As String = " "
        Dim strResult As String = "C"

        Try
            ' When bModSQ is False nothing is written and the method reports success.
            If bModSQ = False Then Return True

            Dim drRows As DataRow
            Dim drRows2 As DataRow()

            ' Only flagged lines are processed. If no line is flagged, the loop does not run and
            ' True is returned.
            drRows2 = ds.Tables("CORPO").Select("ec_flcom = 'S'")

            For Each drRows In drRows2
                ' TIPO COLLAUDO PER TIPO ORDINE
                If strState = "U" Then
                    strSQL = "SELECT cm_annocoll, cm_progrcoll FROM keycoll" & _
                             " WHERE codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                             " AND cm_tipork = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString) & _
                             " AND cm_anno = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString) & _
                             " AND cm_serie = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString) & _
                             " AND cm_numdoc = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString) & _
                             " AND cm_riga = " & drRows.Item("ec_riga").ToString
                    dttKeyColl = Me.OpenRecordset(strSQL, , dbConn)
                    ' GoTo jumps to the label at the end of the loop body, leaving that line's
                    ' existing inspection untouched.
                    If dttKeyColl.Rows.Count > 0 Then GoTo nextriga
                    dttKeyColl.Clear()
                End If

                ' CercaContrda supplies the four integers later written to ce_codtcon, ce_codpcam,
                ' ce_codclaq and ce_codlivq. They are declared once outside the loop. A False
                ' result makes the whole method return False, but inspections already inserted for
                ' earlier lines in this call are not removed here.
                If Not Me.CercaContrda(ds.Tables("TESTA").Rows(0).Item("codditt").ToString, _
                                          "BSVEBOLL", _
                                          ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString, _
                                          NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_magimp")), _
                                          NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_conto")), _
                                          0, _
                                          NTSCStr(drRows.Item("ec_codart")), _
                                          NTSCInt(drRows.Item("ec_causale")), _
                                          NTSCInt(drRows.Item("ec_fase")), _
                                          NTSCDate(ds.Tables("TESTA").Rows(0).Item("et_datdoc")).ToShortDateString, _
                                          True, _
                                          intTipoCollaudo, _
                                          intCodPiano, _
                                          intCodLivello, _
                                          intFinoAQta, _
                                          dbConn) Then Return False

                ' The progressive read from the "CL" numbering for et_anno is saved back with
                ' AggNuma. It is then used as the shared key (year plus progressive) for all four
                ' inserts of this line.
                intProgrColl = Me.LegNuma(ds.Tables("TESTA").Rows(0).Item("codditt").ToString, _
                    "CL", _
                    " ", _
                    NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_anno")), _
                    True, _
                    dbConn)

                Me.AggNuma(ds.Tables("TESTA").Rows(0).Item("codditt").ToString, _
                           "CL", _
                           " ", _
                           NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_anno")), _
                           intProgrColl, _
                           False, _
                           False, _
                           "", _
                           dbConn)

                ' The quantity to inspect starts as the line quantity. The first compcam row whose
                ' cc_finoaqta is at least that quantity, ordered ascending, can then lower it. For
                ' example, ec_quant 50 with cc_qtadacon 8 gives 8, while ec_quant 5 with
                ' cc_qtadacon 8 stays 5.
                dblQtaDaCon = NTSCDec(drRows.Item("ec_quant"))
                strSQL = "SELECT TOP 1 cc_qtadacon FROM compcam" & _
                    " WHERE codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                    " AND cc_codpcam = " & intCodPiano & _
                    " AND cc_codclaq = " & intCodLivello & _
                    " AND cc_codlivq = " & intFinoAQta & _
                    " AND cc_finoaqta >= " & CDblSQL(dblQtaDaCon) & _
                    " ORDER BY cc_codpcam, cc_codclaq, cc_codlivq, cc_finoaqta"
                dttKeyColl = Me.OpenRecordset(strSQL, , dbConn)
                If dttKeyColl.Rows.Count > 0 Then
                    ' The compcam value replaces the line quantity only when the line quantity is
                    ' greater than or equal to it. So the result is never above ec_quant, except
                    ' for the zero case below.
                    If NTSCDec(drRows.Item("ec_quant")) >= NTSCDec(dttKeyColl.Rows(0).Item("cc_qtadacon")) Then dblQtaDaCon = NTSCDec(dttKeyColl.Rows(0).Item("cc_qtadacon"))
                End If
                dttKeyColl.Clear()

                ' A zero result is raised to 1. This covers a line with zero quantity, or a
                ' compcam row with cc_qtadacon 0: for example ec_quant 10 and cc_qtadacon 0 gives
                ' 0, then 1.
                If dblQtaDaCon = 0 Then dblQtaDaCon = 1

                ' The header starts with result 'C', no control date, zero inspected and
                ' nonconforming quantities, and 'N' for ce_insdati and ce_trattato.
                strSQL = "INSERT INTO collaudi (codditt, ce_annocoll, ce_progrcoll, ce_codtcon, ce_codpcam, ce_codclaq, ce_codlivq, ce_dtcontr, ce_qtadacon, ce_qtacontr, ce_result, ce_qtanconf, ce_insdati, ce_trattato, ce_rilev, ce_codtdif, ce_numdif)" & _
                        " VALUES (" & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                        ", " & NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_anno")) & _
                        ", " & intProgrColl & _
                        ", " & intTipoCollaudo & _
                        ", " & intCodPiano & _
                        ", " & intCodLivello & _
                        ", " & intFinoAQta & _
                        ", null" & _
                        ", " & CDblSQL(dblQtaDaCon) & _
                        ", 0" & _
                        ", 'C'" & _
                      ", 0" & _
                        ", 'N'" & _
                        ", 'N'" & _
                        ", null" & _
                        ", 0" & _
                        ", 0)"
                Execute(strSQL, , dbConn)

                ' Each inspection gets a single sub-lot, number 0, with the same starting result
                ' 'C'.
                strSQL = "INSERT INTO COLLSOTL (codditt, csl_annocoll, csl_progrcoll, csl_sottolotto, csl_result, csl_qtacontr, csl_codtdif)" & _
                          " VALUES (" & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                          ", " & NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_anno")) & _
                          ", " & intProgrColl & _
                          ", 0" & _
                          ", 'C'" & _
                          ", 0" & _
                          ", 0)"
                Execute(strSQL, , dbConn)


                ' The UNION returns every camtcon field of the inspection type once. The first
                ' half covers fields that have rows in comtcon, and the second half covers fields
                ' with none. The result is sorted by field number, which gives the VALCOLL rows
                ' below their order.
                strSQL = "SELECT DISTINCT ct_codtcon, ct_ncampo, ct_tipcamp, ct_descamp" & _
                          " FROM camtcon" & _
                          " INNER JOIN comtcon ON camtcon.codditt = comtcon.codditt " & _
                          " AND camtcon.ct_codtcon = comtcon.vt_codtcon" & _
                          " AND camtcon.ct_ncampo = comtcon.vt_ncampo" & _
                          " WHERE comtcon.codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                          " AND camtcon.ct_codtcon = " & intTipoCollaudo & _
                          " UNION" & _
                          " SELECT DISTINCT ct_codtcon, ct_ncampo, ct_tipcamp, ct_descamp" & _
                          " FROM camtcon" & _
                          " LEFT OUTER JOIN comtcon ON camtcon.codditt = comtcon.codditt" & _
                          " AND camtcon.ct_codtcon = comtcon.vt_codtcon" & _
                          " AND camtcon.ct_ncampo = comtcon.vt_ncampo" & _
                          " WHERE camtcon.codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                          " AND camtcon.ct_codtcon = " & intTipoCollaudo & _
                          " AND vt_codtcon Is Null" & _
                          " AND vt_ncampo is Null" & _
                          " ORDER BY ct_codtcon, ct_ncampo"
                dttKeyColl = Me.OpenRecordset(strSQL, , dbConn)
                For intCount = 0 To dttKeyColl.Rows.Count - 1
                    ' Defaults are reset for each field so that a value from the previous field
                    ' cannot carry over.
                    strCombo = " "
                    strValore = " "
                    strResult = "C"
                    ' Only field types 7 and 20 take defaults from comtcon, using the first value
                    ' by vt_item. Type 7 takes only the result. Type 20 also takes the stored
                    ' value and its description. All other types keep " ", " " and "C".
                    If NTSCInt(dttKeyColl.Rows(intCount).Item("ct_tipcamp")) = 7 Or NTSCInt(dttKeyColl.Rows(intCount).Item("ct_tipcamp")) = 20 Then
                        strSQL = "SELECT TOP 1 vt_valore, vt_desval, vt_result " & _
                                " FROM camtcon" & _
                                " INNER JOIN comtcon ON camtcon.codditt = comtcon.codditt " & _
                                " AND camtcon.ct_codtcon = comtcon.vt_codtcon" & _
                                " AND camtcon.ct_ncampo = comtcon.vt_ncampo" & _
                                " WHERE camtcon.codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                                " AND camtcon.ct_codtcon = " & intTipoCollaudo & _
                                " AND ct_ncampo = " & dttKeyColl.Rows(intCount).Item("ct_ncampo").ToString & _
                                " AND ct_tipcamp = " & dttKeyColl.Rows(intCount).Item("ct_tipcamp").ToString & _
                                " ORDER BY vt_codtcon, vt_ncampo, vt_item"
                        dttValColl = Me.OpenRecordset(strSQL, , dbConn)
                        If dttValColl.Rows.Count > 0 Then
                            If NTSCInt(dttKeyColl.Rows(intCount).Item("ct_tipcamp")) = 7 Then
                                strResult = NTSCStr(dttValColl.Rows(0).Item("vt_result"))
                            Else
                                strCombo = NTSCStr(dttValColl.Rows(0).Item("vt_valore"))
                                strValore = NTSCStr(dttValColl.Rows(0).Item("vt_desval"))
                                strResult = NTSCStr(dttValColl.Rows(0).Item("vt_result"))
                            End If
                        End If
                        dttValColl.Clear()
                    End If

                    ' Each field row starts with numeric value 0 and NULL date and text. Its type,
                    ' description and defaults come from the queries above, and it belongs to
                    ' sub-lot 0.
                    strSQL = "INSERT INTO VALCOLL (codditt, alv_annocoll, alv_progrcoll, alv_ncampo, alv_valdouble, alv_valdata, alv_valtext, alv_valcombo, alv_tipcamp, alv_result, alv_codtcon, alv_desval, alv_descamp, avl_sottolotto)" & _
                        " VALUES (" & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                        ", " & NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_anno")) & _
                        ", " & intProgrColl & _
                        ", " & dttKeyColl.Rows(intCount).Item("ct_ncampo").ToString & _
                        ", 0" & _
                        ", NULL" & _
                        ", NULL" & _
                        ", " & CStrSQL(strCombo) & _
                        ", " & dttKeyColl.Rows(intCount).Item("ct_tipcamp").ToString & _
                        ", " & CStrSQL(strResult) & _
                        ", " & intTipoCollaudo & _
                        ", " & CStrSQL(strValore) & _
                        ", " & CStrSQL(dttKeyColl.Rows(intCount).Item("ct_descamp")) & _
                        ", 0)"
                    Me.Execute(strSQL, , dbConn)
                Next
                ' dttKeyColl is cleared here because the next line reuses it for the KEYCOLL
                ' lookup in state "U".
                dttKeyColl.Clear()

                ' This link row, with cm_primario 'S' and cm_rigaa 0, is the one the state "U"
                ' lookup finds. A later save therefore skips this line instead of creating a
                ' second inspection.
                strSQL = "INSERT INTO KEYCOLL (codditt, cm_annocoll, cm_progrcoll, cm_tipork, cm_anno, cm_serie, cm_numdoc, cm_riga, cm_rigaa, cm_fase, cm_primario)" & _
                           " VALUES (" & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                        ", " & NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_anno")) & _
                        ", " & intProgrColl & _
                           ", " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString) & _
                           ", " & ds.Tables("TESTA").Rows(0).Item("et_anno").ToString & _
                           ", " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString) & _
                           ", " & ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString & _
                           ", " & drRows.Item("ec_riga").ToString & _
                          ", 0" & _
                           ", " & drRows.Item("ec_fase").ToString & _
                           ", " & "'S')"
                Me.Execute(strSQL, , dbConn)
' Target of the skip jump for lines that already have an inspection.
nextriga:
            Next drRows

            ' Reached only when every flagged line was either processed or skipped without
            ' CercaContrda returning False.
            Return True

        Catch ex As Exception
            ' strSQL holds the last statement built, whether it was a SELECT or an INSERT, so the
            ' error report shows the query that was in use when the failure happened.
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError, "", False))

        Finally
            ' The Finally block runs on every exit, including the early True and False returns and
            ' the rethrow. Both work tables are emptied there.
            dttKeyColl.Clear()
            dttValColl.Clear()
        End Try

    End Function

#End Region


End Class
