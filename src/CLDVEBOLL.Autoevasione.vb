' Data-access helpers for CLDVEBOLL that build SQL text and run it through OpenRecordset on the
' company database (DBTIPO.DBAZI). GetMovmatrRigaNotaPrel returns the serial-number rows of a type
' 'W' document row, minus what other linked documents have already moved. The two _TC functions
' fill size columns on rows of a caller-supplied table from the per-size quantity tables and
' TABTAGL. The last two return one matching open-order account and build a WHERE fragment over
' testmag. Every function rethrows errors as NTSException through GestError, passing the SQL or
' clause text built so far.
Option Strict Off
Option Explicit On

Imports MSXML2
Imports CLE__CLDP
Imports SytaVan.CLN__STD
Imports SytaVan.CLS__LOG
Imports start

Partial Public Class CLDVEBOLL
  Inherits CLDMGDOCU

  ''' <summary>
  ''' Returns in dttOut the movmatr rows of the 'W' row (nNpAnno, strNpSerie, lNpnumdoc, nNpRiga).
  ''' Each row's mma_quant is reduced by the quantities of the same serial already recorded on other
  ''' document rows that point back to it. Rows whose quantity drops to zero or below are removed.
  ''' The document given by strTipork, nAnno, strSerie and lNumdoc is excluded from that count.
  ''' </summary>
  Public Overridable Function GetMovmatrRigaNotaPrel(ByVal strDitta As String, ByVal nNpAnno As Integer, ByVal strNpSerie As String, ByVal lNpnumdoc As Integer, _
                                              ByVal nNpRiga As Integer, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                              ByVal lNumdoc As Integer, ByRef dttOut As DataTable) As Boolean

    Dim strSQLQuery As String = ""
    Dim dtrRigaNotaPrel As DataRow
    Dim dttRigaNotaPrelInProgress As New DataTable
    Dim dtrRigaNotaPrelInProgress As DataRow


    Try


      strSQLQuery = "SELECT * FROM movmatr " & _
                    "WHERE codditt = " & CStrSQL(strDitta) & " AND " & _
                    "mma_tipork  = 'W' AND " & _
                    "mma_anno = " & nNpAnno.ToString & " AND " & _
                    "mma_serie = " & CStrSQL(strNpSerie) & " AND " & _
                    "mma_numdoc = " & lNpnumdoc.ToString & " AND " & _
                    "mma_riga = " & nNpRiga.ToString
      'Per ogni matricola sottratta ad origine, cerco le matricole sottratte dai bolla di tipo preparazione
      strSQLQuery &= " ORDER BY mma_rigaa"

      ' dttOut is replaced by the query result, so whatever table the caller passed in is
      ' discarded.
      dttOut = OpenRecordset(strSQLQuery, CLE__APP.DBTIPO.DBAZI, Nothing)

      ' With no serial rows there is nothing to subtract, so an empty table is returned as a
      ' success.
      If dttOut.Rows.Count = 0 Then
        Return (True)
      End If


      'Per ogni riga di semilavorato prelevata dall'ordine in questione, discorro
      For Each dtrRigaNotaPrel In dttOut.Rows

        ' The query below joins movmatr to movmag and keeps rows whose mm_np* fields reference
        ' this 'W' row and whose serial equals this row's mma_matric. The NOT clause drops the
        ' document currently being read, so its own movements are not subtracted.
        Dim strDataFine As String

        'Cerco le matricole lette nelle bolle di prelievo da ordine
        ' solo che in questo caso devo accertarmi che la bolla da cui sono state
        'prelevate, sia la stessa che si sta leggendo, cioè quella che è stata inviata a produzione
        strSQLQuery = "SELECT movmatr.*  FROM movmatr " & _
                      "INNER JOIN movmag " & _
                      "ON movmatr.codditt = movmag.codditt " & _
                      " AND movmatr.mma_tipork = movmag.mm_tipork" & _
                      " AND movmatr.mma_anno = movmag.mm_anno " & _
                      " AND movmatr.mma_serie = movmag.mm_serie" & _
                      " AND movmatr.mma_numdoc = movmag.mm_numdoc " & _
                      " AND movmatr.mma_riga = movmag.mm_riga " & _
                      " WHERE movmag.codditt = " & CStrSQL(strDitta) & " AND " & _
                      "mm_nptipo  = 'W' AND " & _
                      "mm_npanno = " & dtrRigaNotaPrel("mma_anno").ToString & " AND " & _
                      "mm_npserie = " & CStrSQL(dtrRigaNotaPrel("mma_serie")) & " AND " & _
                      "mm_npnum = " & dtrRigaNotaPrel("mma_numdoc").ToString & " AND " & _
                      "mm_npriga = " & dtrRigaNotaPrel("mma_riga").ToString & " AND " & _
                      "mma_matric  =" & CStrSQL(dtrRigaNotaPrel("mma_matric"))
        'Controllo che i movimenti che io trovo non siano quelli della bolla di prel che sto leggendo!
        strSQLQuery &= " AND NOT (mm_tipork = " & CStrSQL(strTipork) & " AND " & _
                        "mm_anno = " & nAnno.ToString & " AND " & _
                        "mm_serie = " & CStrSQL(strSerie) & " AND " & _
                        "mm_numdoc = " & lNumdoc.ToString & ") "

        strSQLQuery &= " ORDER BY mma_rigaa"

        dttRigaNotaPrelInProgress = OpenRecordset(strSQLQuery, CLE__APP.DBTIPO.DBAZI, Nothing)

        ' Subtracts each matching movement from this row's quantity in mma_rigaa order, stopping
        ' at the first movement that uses it up.
        For Each dtrRigaNotaPrelInProgress In dttRigaNotaPrelInProgress.Rows

          ' Example: a quantity of 5 with movements of 2 and 4 gives 3 after the first movement
          ' and -1 after the second. The row is then deleted and any further movements are not
          ' read.
          dtrRigaNotaPrel("mma_quant") = NTSCDec(dtrRigaNotaPrel("mma_quant")) - NTSCDec(dtrRigaNotaPrelInProgress("mma_quant"))
          If NTSCDec(dtrRigaNotaPrel("mma_quant")) <= 0 Then
            ' Delete marks the row inside the table being iterated by the outer loop rather than
            ' detaching it at once. The actual removal is left to AcceptChanges after the loop.
            dtrRigaNotaPrel.Delete()
            Exit For
          End If
        Next
        ' Emptied before the next serial row; the following OpenRecordset call assigns a fresh
        ' result to the variable anyway.
        dttRigaNotaPrelInProgress.Clear()

      Next

      ' Commits the reduced quantities and removes the deleted rows, so the caller sees only
      ' serials that still have a positive residual quantity, with no pending changes.
      dttOut.AcceptChanges()

      Return True
    Catch ex As Exception
      ' The last SQL text built, either the outer query or the query for the serial row that
      ' failed, is passed to GestError.
      Throw New NTSException(GestError(ex, Me, strSQLQuery, Me.oApp.InfoError, "", False))

    Finally
      ' Runs on every exit, including the early return, where the variable still holds the empty
      ' table created at declaration.
      dttRigaNotaPrelInProgress.Clear()
    End Try

  End Function



  ''' <summary>
  ''' Gestione colonne aggiuntive righe movim di magazzino raggruppate dalle originali righe ordine 
  ''' </summary>
  Public Overridable Function GetMovordY_TC(ByRef dttOut As DataTable) As Boolean

    Dim strSQLQuery As String = ""
    Dim dttMovordTc As New DataTable
    Dim dttTabTagl As New DataTable
    Dim dtr As DataRow
    Dim nIndTcQtaOrdV As Integer

    Try
      For Each dtr In dttOut.Rows
        ' dttOut must expose the order-row key columns (codditt, mo_tipork, mo_anno, mo_serie,
        ' mo_numord, mo_riga) plus mo_tcindtagl, ar_codtagl and writable xxo_tcindtaglf and
        ' xxo_tctagliaf.
        strSQLQuery = " SELECT * FROM movordtc" _
                    & " WHERE codditt = " & CStrSQL(dtr("codditt")) _
                    & " AND mo_tipork = " & CStrSQL(dtr("mo_tipork")) _
                    & " AND mo_anno = " & NTSCInt(dtr("mo_anno")) _
                    & " AND mo_serie = " & CStrSQL(dtr("mo_serie")) _
                    & " AND mo_numord = " & NTSCInt(dtr("mo_numord")) _
                    & " AND mo_riga = " & NTSCInt(dtr("mo_riga"))

        dttMovordTc = OpenRecordset(strSQLQuery, CLE__APP.DBTIPO.DBAZI, Nothing)

        ' Rows without a movordtc record keep their existing values and are not marked as
        ' accepted.
        If dttMovordTc.Rows.Count > 0 Then
                    nIndTcQtaOrdV = 0

                    ' Only the first movordtc row is read, and the first size slot from 01 to 24
                    ' with a non-zero quantity wins. Example: mo_quant01 to 03 are zero and
                    ' mo_quant04 is 2, giving index 4.
                    If NTSCDec(dttMovordTc.Rows(0).Item("mo_quant01")) <> 0 Then
                        nIndTcQtaOrdV = 1
                    ElseIf NTSCDec(dttMovordTc.Rows(0).Item("mo_quant02")) <> 0 Then
                        nIndTcQtaOrdV = 2
                    ElseIf NTSCDec(dttMovordTc.Rows(0).Item("mo_quant03")) <> 0 Then
                        nIndTcQtaOrdV = 3
                    ElseIf NTSCDec(dttMovordTc.Rows(0).Item("mo_quant04")) <> 0 Then
                        nIndTcQtaOrdV = 4
                    ElseIf NTSCDec(dttMovordTc.Rows(0).Item("mo_quant05")) <> 0 Then
                        nIndTcQtaOrdV = 5
                    ElseIf NTSCDec(dttMovordTc.Rows(0).Item("mo_quant06")) <> 0 Then
                        nIndTcQtaOrdV = 6
                    ElseIf NTSCDec(dttMovordTc.Rows(0).Item("mo_quant07")) <> 0 Then
                        nIndTcQtaOrdV = 7
                    ElseIf NTSCDec(dttMovordTc.Rows(0).Item("mo_quant08")) <> 0 Then
                        nIndTcQtaOrdV = 8
                    ElseIf NTSCDec(dttMovordTc.Rows(0).Item("mo_quant09")) <> 0 Then
                        nIndTcQtaOrdV = 9
                    ElseIf NTSCDec(dttMovordTc.Rows(0).Item("mo_quant10")) <> 0 Then
                        nIndTcQtaOrdV = 10
                    ElseIf NTSCDec(dttMovordTc.Rows(0).Item("mo_quant11")) <> 0 Then
                        nIndTcQtaOrdV = 11
                    ElseIf NTSCDec(dttMovordTc.Rows(0).Item("mo_quant12")) <> 0 Then
                        nIndTcQtaOrdV = 12
                    ElseIf NTSCDec(dttMovordTc.Rows(0).Item("mo_quant13")) <> 0 Then
                        nIndTcQtaOrdV = 13
                    ElseIf NTSCDec(dttMovordTc.Rows(0).Item("mo_quant14")) <> 0 Then
                        nIndTcQtaOrdV = 14
                    ElseIf NTSCDec(dttMovordTc.Rows(0).Item("mo_quant15")) <> 0 Then
                        nIndTcQtaOrdV = 15
                    ElseIf NTSCDec(dttMovordTc.Rows(0).Item("mo_quant16")) <> 0 Then
                        nIndTcQtaOrdV = 16
                    ElseIf NTSCDec(dttMovordTc.Rows(0).Item("mo_quant17")) <> 0 Then
                        nIndTcQtaOrdV = 17
                    ElseIf NTSCDec(dttMovordTc.Rows(0).Item("mo_quant18")) <> 0 Then
                        nIndTcQtaOrdV = 18
                    ElseIf NTSCDec(dttMovordTc.Rows(0).Item("mo_quant19")) <> 0 Then
                        nIndTcQtaOrdV = 19
                    ElseIf NTSCDec(dttMovordTc.Rows(0).Item("mo_quant20")) <> 0 Then
                        nIndTcQtaOrdV = 20
                    ElseIf NTSCDec(dttMovordTc.Rows(0).Item("mo_quant21")) <> 0 Then
                        nIndTcQtaOrdV = 21
                    ElseIf NTSCDec(dttMovordTc.Rows(0).Item("mo_quant22")) <> 0 Then
                        nIndTcQtaOrdV = 22
                    ElseIf NTSCDec(dttMovordTc.Rows(0).Item("mo_quant23")) <> 0 Then
                        nIndTcQtaOrdV = 23
                    ElseIf NTSCDec(dttMovordTc.Rows(0).Item("mo_quant24")) <> 0 Then
                        nIndTcQtaOrdV = 24
                    End If

                    ' When all 24 slots are zero, the index stored on the order row (mo_tcindtagl)
                    ' is used instead.
                    dtr("xxo_tcindtaglf") = NTSCInt(IIf(nIndTcQtaOrdV = 0, dtr("mo_tcindtagl"), nIndTcQtaOrdV))

                    'determino il valore della taglia indicato sul famigliare 
          ValCodiceDb(NTSCInt(dtr("ar_codtagl")).ToString(), NTSCStr(dtr("codditt")), "TABTAGL", "N", "", dttTabTagl, "", "", "")
                    ' Reads from the TABTAGL row returned for the article's ar_codtagl the column
                    ' tb_dest followed by the two-digit index, e.g. index 4 reads tb_dest04. If
                    ' dttTabTagl has no rows, Rows(0) throws and the error goes to the Catch
                    ' block.
                    dtr("xxo_tctagliaf") = NTSCStr(dttTabTagl.Rows(0).Item("tb_dest" & dtr("xxo_tcindtaglf").ToString.PadLeft(2, "0"c))).ToUpper.Trim


          ' Accepting the row keeps the two computed columns from showing as pending edits on
          ' dttOut.
          dtr.AcceptChanges()
        End If
      Next

      Return (True)

    Catch ex As Exception
      Throw New NTSException(GestError(ex, Me, strSQLQuery, Me.oApp.InfoError, "", False))

    End Try

  End Function


  ''' <summary>
  ''' Same size-index and size-label logic as GetMovordY_TC, but for warehouse movement rows. It
  ''' reads movmagtc by the mm_* row key and falls back to mm_tcindtagl.
  ''' </summary>
  Public Overridable Function GetMovmagU_TC(ByRef dttOut As DataTable) As Boolean

    Dim strSQLQuery As String = ""
    Dim dttMovmagTc As New DataTable
    Dim dttTabTagl As New DataTable
    Dim dtr As DataRow
    Dim nIndTcQtaOrdV As Integer

    Try
      For Each dtr In dttOut.Rows
        strSQLQuery = " SELECT * FROM movmagtc" _
                    & " WHERE codditt = " & CStrSQL(dtr("codditt")) _
                    & " AND mm_tipork = " & CStrSQL(dtr("mm_tipork")) _
                    & " AND mm_anno = " & NTSCInt(dtr("mm_anno")) _
                    & " AND mm_serie = " & CStrSQL(dtr("mm_serie")) _
                    & " AND mm_numdoc = " & NTSCInt(dtr("mm_numdoc")) _
                    & " AND mm_riga = " & NTSCInt(dtr("mm_riga"))

        dttMovmagTc = OpenRecordset(strSQLQuery, CLE__APP.DBTIPO.DBAZI, Nothing)

        If dttMovmagTc.Rows.Count > 0 Then
                    nIndTcQtaOrdV = 0

                    ' The first non-zero mm_quantNN from 01 to 24 gives the index, e.g. only
                    ' mm_quant07 non-zero gives 7.
                    If NTSCDec(dttMovmagTc.Rows(0).Item("mm_quant01")) <> 0 Then
                        nIndTcQtaOrdV = 1
                    ElseIf NTSCDec(dttMovmagTc.Rows(0).Item("mm_quant02")) <> 0 Then
                        nIndTcQtaOrdV = 2
                    ElseIf NTSCDec(dttMovmagTc.Rows(0).Item("mm_quant03")) <> 0 Then
                        nIndTcQtaOrdV = 3
                    ElseIf NTSCDec(dttMovmagTc.Rows(0).Item("mm_quant04")) <> 0 Then
                        nIndTcQtaOrdV = 4
                    ElseIf NTSCDec(dttMovmagTc.Rows(0).Item("mm_quant05")) <> 0 Then
                        nIndTcQtaOrdV = 5
                    ElseIf NTSCDec(dttMovmagTc.Rows(0).Item("mm_quant06")) <> 0 Then
                        nIndTcQtaOrdV = 6
                    ElseIf NTSCDec(dttMovmagTc.Rows(0).Item("mm_quant07")) <> 0 Then
                        nIndTcQtaOrdV = 7
                    ElseIf NTSCDec(dttMovmagTc.Rows(0).Item("mm_quant08")) <> 0 Then
                        nIndTcQtaOrdV = 8
                    ElseIf NTSCDec(dttMovmagTc.Rows(0).Item("mm_quant09")) <> 0 Then
                        nIndTcQtaOrdV = 9
                    ElseIf NTSCDec(dttMovmagTc.Rows(0).Item("mm_quant10")) <> 0 Then
                        nIndTcQtaOrdV = 10
                    ElseIf NTSCDec(dttMovmagTc.Rows(0).Item("mm_quant11")) <> 0 Then
                        nIndTcQtaOrdV = 11
                    ElseIf NTSCDec(dttMovmagTc.Rows(0).Item("mm_quant12")) <> 0 Then
                        nIndTcQtaOrdV = 12
                    ElseIf NTSCDec(dttMovmagTc.Rows(0).Item("mm_quant13")) <> 0 Then
                        nIndTcQtaOrdV = 13
                    ElseIf NTSCDec(dttMovmagTc.Rows(0).Item("mm_quant14")) <> 0 Then
                        nIndTcQtaOrdV = 14
                    ElseIf NTSCDec(dttMovmagTc.Rows(0).Item("mm_quant15")) <> 0 Then
                        nIndTcQtaOrdV = 15
                    ElseIf NTSCDec(dttMovmagTc.Rows(0).Item("mm_quant16")) <> 0 Then
                        nIndTcQtaOrdV = 16
                    ElseIf NTSCDec(dttMovmagTc.Rows(0).Item("mm_quant17")) <> 0 Then
                        nIndTcQtaOrdV = 17
                    ElseIf NTSCDec(dttMovmagTc.Rows(0).Item("mm_quant18")) <> 0 Then
                        nIndTcQtaOrdV = 18
                    ElseIf NTSCDec(dttMovmagTc.Rows(0).Item("mm_quant19")) <> 0 Then
                        nIndTcQtaOrdV = 19
                    ElseIf NTSCDec(dttMovmagTc.Rows(0).Item("mm_quant20")) <> 0 Then
                        nIndTcQtaOrdV = 20
                    ElseIf NTSCDec(dttMovmagTc.Rows(0).Item("mm_quant21")) <> 0 Then
                        nIndTcQtaOrdV = 21
                    ElseIf NTSCDec(dttMovmagTc.Rows(0).Item("mm_quant22")) <> 0 Then
                        nIndTcQtaOrdV = 22
                    ElseIf NTSCDec(dttMovmagTc.Rows(0).Item("mm_quant23")) <> 0 Then
                        nIndTcQtaOrdV = 23
                    ElseIf NTSCDec(dttMovmagTc.Rows(0).Item("mm_quant24")) <> 0 Then
                        nIndTcQtaOrdV = 24
                    End If

                    ' An index of 0 means every slot was zero, so the row's own mm_tcindtagl is
                    ' kept.
                    dtr("xxo_tcindtaglf") = NTSCInt(IIf(nIndTcQtaOrdV = 0, dtr("mm_tcindtagl"), nIndTcQtaOrdV))

                    'determino il valore della taglia indicato sul famigliare 
          ValCodiceDb(NTSCInt(dtr("ar_codtagl")).ToString(), NTSCStr(dtr("codditt")), "TABTAGL", "N", "", dttTabTagl, "", "", "")
                    ' Column name is tb_dest plus the index padded to two digits, e.g. 7 becomes
                    ' tb_dest07. An empty dttTabTagl raises an error at Rows(0).
                    dtr("xxo_tctagliaf") = NTSCStr(dttTabTagl.Rows(0).Item("tb_dest" & dtr("xxo_tcindtaglf").ToString.PadLeft(2, "0"c))).ToUpper.Trim


          dtr.AcceptChanges()
        End If
      Next

      Return (True)

    Catch ex As Exception
      Throw New NTSException(GestError(ex, Me, strSQLQuery, Me.oApp.InfoError, "", False))

    End Try

  End Function


  ''' <summary>
  ''' Fills dttOut with at most one td_conto value taken from orders that match the article, phase,
  ''' account, currency and td_scorpo. An empty table means no such order exists.
  ''' </summary>
  Public Overridable Function GetOrdiniPerAutoevasione(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal lConto As Integer, _
                                                ByVal nValuta As Integer, ByVal strScorpo As String, ByRef dttOut As DataTable) As Boolean

    Dim strSQLQuery As String = ""
    Dim strTabEle() As String = Nothing
    Dim strTabImp() As String = Nothing
    Dim strKeyField As String = ""
    Dim nKeyAbbuono As Integer = 0

    Try

      ' Orders must not be suspended (td_sospeso 'N') and must be of type H, O, R or X. The order
      ' line must not already be flagged evaded (mo_flevas 'S'). TOP 1 is enough because only
      ' existence and the account are read.
      strSQLQuery = "SELECT TOP 1 td_conto " & _
                    " FROM " & strJoinTestordMovord & " WHERE testord.codditt = " & CStrSQL(strDitta) & _
                    " AND mo_codart = " & CStrSQL(strCodart) & _
                    " AND mo_fase = " & nFase & _
                    " AND testord.td_sospeso = 'N' AND testord.td_conto = " & lConto & _
                    " AND mo_flevas <> 'S' AND td_valuta = " & nValuta & _
                    " AND td_scorpo = " & CStrSQL(strScorpo) & _
                    " AND (testord.td_tipork = 'H' OR testord.td_tipork = 'O' Or testord.td_tipork = 'R' Or testord.td_tipork = 'X') "

      dttOut = OpenRecordset(strSQLQuery, CLE__APP.DBTIPO.DBAZI, Nothing)


      Return (True)
    Catch ex As Exception
      Throw New NTSException(GestError(ex, Me, strSQLQuery, Me.oApp.InfoError, "", False))
    End Try

  End Function
  ''' <summary>
  ''' Returns a clause without the WHERE keyword for type 'F' testmag documents of the account dated
  ''' up to strDatdoc. The document's residual total (tm_totdoc - tm_totomag) must be non-zero and
  ''' exceed tm_pagato plus tm_abbuono. The summed taxable amounts must cover tm_totriemrf. The
  ''' clause also uses tb_flresocl and tb_prestserv, so the caller's query must join a table
  ''' supplying those columns.
  ''' </summary>
  Public Overridable Function GetWhereHlri(ByVal strDitta As String, ByVal nValuta As Integer, ByVal lConto As Integer, ByVal strScorpo As String, ByVal strDatdoc As String, ByVal strPrestServ As String) As String

    Dim strWhere As String = ""

    Try

      strWhere = " tm_conto = " & lConto.ToString() & _
                 " AND testmag.tm_tipork = 'F' " & _
                 " AND tm_salriemrf = 'N' " & _
                 " AND tm_totdoc - tm_totomag <> 0 AND (tm_totdoc - tm_totomag) > (tm_pagato + tm_abbuono) " & _
                 " AND tm_imponib_1 + tm_imponib_2 + tm_imponib_3 + tm_imponib_4 + tm_imponib_5 + tm_imponib_6 + tm_imponib_7 + tm_imponib_8 >= tm_totriemrf " & _
                 " AND tb_flresocl = 'N' " & _
                 " AND tm_datdoc <= " & CDataSQL(strDatdoc) & _
                 " AND tb_prestserv = " & CStrSQL(strPrestServ)
      ' With scorporo only tm_scorpo is checked. Otherwise a non-zero currency filters on that
      ' currency, and currency 0 requires both no scorporo and currency 0. Example: strScorpo "N"
      ' with nValuta 0 appends " AND tm_scorpo = 'N' AND tm_valuta = 0 ".
      If strScorpo = "S" Then
        strWhere &= " AND tm_scorpo = 'S' "
      Else
        If nValuta <> 0 Then
          strWhere &= " AND tm_valuta = " & nValuta.ToString
        Else
          strWhere &= " AND tm_scorpo = 'N' AND tm_valuta = 0 "
        End If
      End If

      Return strWhere

    Catch ex As Exception
      ' The clause built so far is what GestError receives in place of a SQL statement.
      Throw New NTSException(GestError(ex, Me, strWhere, Me.oApp.InfoError, "", False))

    End Try

  End Function

End Class
