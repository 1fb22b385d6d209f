' Partial class members that undo side effects when a document is deleted or its lines change,
' plus a discount lookup used when computing header discounts. Each method reads the document from
' the TESTA table (always row 0) and, where needed, the CORPO line table of the passed DataSet.
' Deletes and updates run on the caller's open connection, so they join whatever transaction it
' carries. SQL text is built by concatenating values through CStrSQL, CDblSQL and CDataSQL. Any
' exception is rethrown as an NTSException built by GestError from the last SQL string assigned.
Imports System.Data.Common
Imports SytaVan.CLN__STD

Partial Public Class CLDVEBOLL
    Inherits CLDMGDOCU


    ''' <summary>
    ''' Removes keycoll link rows for the document and, unless the document's causale blocks it, the
    ''' valcoll, collsotl and collaudi rows those links point to; returns True when done or when
    ''' there is nothing to do.
    ''' </summary>
    Public Overridable Function DeleteDocCOLLAUDI(ByVal strState As String, ByRef ds As System.Data.DataSet, ByVal bModSQ As Boolean, ByRef dbConn As System.Data.Common.DbConnection) As Boolean

        Dim strSQL As String = ""
        Dim strWhere As String = ""
        Dim strRighe As String = ""
        Dim dtrMov As System.Data.DataRow
        Dim aRowCorpo() As System.Data.DataRow
        Dim dtm As New DataTable
        Dim bResetCollaudo As Boolean

        Try

            ' When bModSQ is False the method succeeds at once without touching the database.
            If Not bModSQ Then Return True

            ' The base filter matches keycoll rows by company and the document key (type, year,
            ' series, number), so in the "D" state every line of the document is affected.
            strWhere = " WHERE keycoll.codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                         " AND cm_tipork = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString) & _
                         " AND cm_anno = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString) & _
                         " AND cm_serie = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString) & _
                         " AND cm_numdoc = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString)

            'cancella le righe (e partite) delle tabelle collaudo
            If strState = "D" Then

            Else

                ' For states other than "D", the stored movmag lines are compared with the edited
                ' CORPO lines to find which line numbers need their links dropped.
                strSQL = "SELECT mm_riga, mm_codart, mm_fase, mm_quant FROM movmag WHERE codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                          " AND mm_tipork = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString) & _
                          " AND mm_anno = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString) & _
                          " AND mm_serie = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString) & _
                          " AND mm_numdoc = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString) & _
                          " ORDER BY mm_riga"

                dtm = OpenRecordset(strSQL, , dbConn)

                For Each dtrMov In dtm.Rows

                    ' A CORPO row is matched to a stored movement by line number only; if several
                    ' share it, only the first is compared.
                    aRowCorpo = ds.Tables("CORPO").Select("ec_riga = " & NTSCInt(dtrMov("mm_riga")))

                    'se riga eliminata
                    If aRowCorpo.Length = 0 Then
                        strRighe &= NTSCInt(dtrMov("mm_riga")).ToString & ", "
                    Else
                        If NTSCStr(aRowCorpo(0).Item("ec_codart")) <> NTSCStr(dtrMov("mm_codart")) Or NTSCInt(aRowCorpo(0).Item("ec_fase")) <> NTSCInt(dtrMov("mm_fase")) Or NTSCDec(aRowCorpo(0).Item("ec_quant")) <> NTSCDec(dtrMov("mm_quant")) Then
                            strRighe &= NTSCInt(dtrMov("mm_riga")).ToString & ", "
                        End If
                    End If

                Next

                dtm.Clear()

                ' If no line was removed or changed, nothing is deleted.
                If strRighe.Trim = "" Then Return True

                ' Strips the trailing ", " so the example becomes "AND cm_riga IN (2, 3)".
                strRighe = strRighe.Substring(0, strRighe.Length - 2)
                strWhere &= " AND cm_riga IN (" & strRighe & ")"

            End If


            bResetCollaudo = True


            ' Looks up the document causale in TABCAUM into dtm; a False result aborts with False
            ' before anything is deleted.
            If Not ValCodiceDb(ds.Tables("TESTA").Rows(0).Item("et_causale").ToString, ds.Tables("TESTA").Rows(0).Item("codditt").ToString, "TABCAUM", "N", "", dtm, "", "", "") Then Return False

            If dtm.Rows.Count > 0 Then
                ' A nonzero tb_causec keeps the valcoll, collsotl and collaudi rows, and only the
                ' keycoll links below are removed.
                If NTSCInt(dtm.Rows(0).Item("tb_causec")) <> 0 Then bResetCollaudo = False
            End If
            dtm.Clear()

            If bResetCollaudo Then

                ' The three detail deletes find their rows by joining on keycoll with strWhere, so
                ' they must run before keycoll itself is emptied; afterwards this filter could no
                ' longer reach them.
                strSQL = "DELETE valcoll " & _
                         " FROM valcoll INNER JOIN keycoll ON valcoll.codditt = keycoll.codditt " & _
                         " AND valcoll.alv_annocoll = keycoll.cm_annocoll " & _
                         " AND valcoll.alv_progrcoll = keycoll.cm_progrcoll " & _
                         strWhere
                Execute(strSQL, , dbConn)

                strSQL = "DELETE collsotl " & _
                  " FROM collsotl INNER JOIN keycoll ON collsotl.codditt = keycoll.codditt " & _
                 " AND collsotl.csl_annocoll = keycoll.cm_annocoll " & _
                 " AND collsotl.csl_progrcoll = keycoll.cm_progrcoll " & _
                 strWhere
                Execute(strSQL, , dbConn)

                strSQL = "DELETE collaudi " & _
                        " FROM collaudi INNER JOIN keycoll ON collaudi.codditt = keycoll.codditt " & _
                        " AND collaudi.ce_annocoll = keycoll.cm_annocoll " & _
                        " AND collaudi.ce_progrcoll = keycoll.cm_progrcoll " & _
                         strWhere

                Execute(strSQL, , dbConn)

            End If

            'cancella la tabella di link
            strSQL = "DELETE FROM keycoll" & strWhere

            ' Runs whether or not the detail rows were kept.
            Execute(strSQL, , dbConn)

            Return True

        Catch ex As Exception

            ' strSQL holds the last statement assigned before the failure, so GestError receives
            ' it along with the exception.
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        Finally
            dtm.Clear()

        End Try

    End Function

    ''' <summary>
    ''' Rolls back the effect of a delivery document on its contract renewal: the billed amount is
    ''' reduced by the document's total and the last-billed date moves back one billing period, not
    ''' earlier than the day before nnr_datadec.
    ''' </summary>
    Public Overridable Function DeleteDocCustomerServiceContratti(ByVal strState As String, ByRef ds As System.Data.DataSet, ByRef dbConn As System.Data.Common.DbConnection) As Boolean

        Dim strSQL As String = ""
        Dim dtContratto As New System.Data.DataTable
        Dim strDataNuovaDtFcUlt As String = ""
        Dim bAddContr As Boolean = False
        Dim nImpCanonBolla As Decimal = 0
        Dim nRelazione As Decimal
        Dim row As DataRow
        Dim strPeriod As String
        Dim nMesiPeriod As Integer
        Dim strData As String
        Dim dDataPrec As Date

        Try

            ' Documents with a negative number are skipped.
            If NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numdoc")) < 0 Then Return True

            'verifica che ci sia corrispondenza tra riga e rinnovo
            If NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numcontr").ToString) <> 0 And NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_rinnid").ToString) <> 0 And NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_codchia")) = 0 Then
            Else
                Return True
            End If

            'verifica che sia l'ultimo documento dell'ultimo rinnovo
            strSQL = "SELECT tm_rinnid FROM testmag " & _
                        " WHERE codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                        " AND tm_codchia = 0" & _
                        " AND tm_numcontr = " & NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numcontr").ToString).ToString & _
                        " AND tm_rinnid > " & NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_rinnid").ToString).ToString
            dtContratto = OpenRecordset(strSQL, , dbConn)

            If dtContratto.Rows.Count > 0 Then
                Return True
            End If
            dtContratto.Clear()

            ' nImpCanonBolla is the plain sum of ec_prezzo over all CORPO rows, with no quantity
            ' factor.
            For Each row In ds.Tables("CORPO").Rows
                nImpCanonBolla += NTSCDec(row("ec_prezzo"))
            Next


            'torna indietro nell'ora engagement del rinnovo precedente
            strSQL = "SELECT nnr_canonefat, nnc_fatratei, nnr_tpdetcan, nnr_datadec, nnr_dtfcultf, nnr_periodfc " & _
                   " FROM nncontras INNER JOIN nnrinnovi ON nncontras.codditt = nnrinnovi.codditt AND nncontras.nnc_numcontr = nnrinnovi.nnr_numcontr " & _
                   " WHERE nncontras.codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                   " AND nnc_numcontr = " & NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numcontr").ToString).ToString

            dtContratto = OpenRecordset(strSQL, , dbConn)
            If dtContratto.Rows.Count = 0 Then Return True

            ' With no last-billed date or a zero billed amount there is nothing to roll back; the
            ' zero check also keeps the division at 181 from dividing by zero.
            If NTSCStr(dtContratto.Rows(0).Item("nnr_dtfcultf")).Trim = "" Then
                Return True
            End If
            If NTSCDec(dtContratto.Rows(0).Item("nnr_canonefat")) = 0 Then
                Return True
            End If
            If NTSCStr(dtContratto.Rows(0).Item("nnr_tpdetcan")) <> "S" Then
                bAddContr = True
                ' nRelazione is the share of the billed amount covered by this document: 300 on a
                ' billed 1200 gives 0.25, so nnmovctra is later reduced by 25%.
                nRelazione = nImpCanonBolla / NTSCDec(dtContratto.Rows(0).Item("nnr_canonefat"))
            End If

            If NTSCStr(dtContratto.Rows(0).Item("nnc_fatratei")) = "S" Then

                ' With nnc_fatratei "S", the new date is the end of the previous calendar period,
                ' chosen from the month of nnr_dtfcultf.
                strPeriod = NTSCStr(dtContratto.Rows(0).Item("nnr_periodfc"))

                Select Case strPeriod

                    Case "U" 'Semestrale

                        Select Case Month(NTSCDate(dtContratto.Rows(0).Item("nnr_dtfcultf")))

                            Case 12
                                strDataNuovaDtFcUlt = IntSetDate("30/06/" & Year(NTSCDate(dtContratto.Rows(0).Item("nnr_dtfcultf"))))
                            Case Else
                                ' Year(...) - 1 is computed before the & concatenation, so any
                                ' month other than the listed ones falls back to 31/12 of the
                                ' previous year; for example 30/06/2024 in the semiannual case
                                ' gives 31/12/2023.
                                strDataNuovaDtFcUlt = IntSetDate("31/12/" & Year(NTSCDate(dtContratto.Rows(0).Item("nnr_dtfcultf"))) - 1)

                        End Select

                    Case "R" 'Quadrimestrale

                        Select Case Month(NTSCDate(dtContratto.Rows(0).Item("nnr_dtfcultf")))

                            Case 12
                                strDataNuovaDtFcUlt = IntSetDate("31/08/" & Year(NTSCDate(dtContratto.Rows(0).Item("nnr_dtfcultf"))))
                            Case 8
                                strDataNuovaDtFcUlt = IntSetDate("30/04/" & Year(NTSCDate(dtContratto.Rows(0).Item("nnr_dtfcultf"))))
                            Case Else
                                strDataNuovaDtFcUlt = IntSetDate("31/12/" & Year(NTSCDate(dtContratto.Rows(0).Item("nnr_dtfcultf"))) - 1)

                        End Select

                    Case "T" 'Trimestrale

                        Select Case Month(NTSCDate(dtContratto.Rows(0).Item("nnr_dtfcultf")))

                            Case 12
                                strDataNuovaDtFcUlt = IntSetDate("30/09/" & Year(NTSCDate(dtContratto.Rows(0).Item("nnr_dtfcultf"))))
                            Case 9
                                strDataNuovaDtFcUlt = IntSetDate("30/06/" & Year(NTSCDate(dtContratto.Rows(0).Item("nnr_dtfcultf"))))
                            Case 6
                                strDataNuovaDtFcUlt = IntSetDate("31/03/" & Year(NTSCDate(dtContratto.Rows(0).Item("nnr_dtfcultf"))))
                            Case Else
                                strDataNuovaDtFcUlt = IntSetDate("31/12/" & Year(NTSCDate(dtContratto.Rows(0).Item("nnr_dtfcultf"))) - 1)
                        End Select

                    Case "B" 'Bimestrale 

                        Select Case Month(NTSCDate(dtContratto.Rows(0).Item("nnr_dtfcultf")))

                            Case 12
                                strDataNuovaDtFcUlt = IntSetDate("31/10/" & Year(NTSCDate(dtContratto.Rows(0).Item("nnr_dtfcultf"))))
                            Case 10
                                strDataNuovaDtFcUlt = IntSetDate("31/08/" & Year(NTSCDate(dtContratto.Rows(0).Item("nnr_dtfcultf"))))
                            Case 8
                                strDataNuovaDtFcUlt = IntSetDate("30/06/" & Year(NTSCDate(dtContratto.Rows(0).Item("nnr_dtfcultf"))))
                            Case 6
                                strDataNuovaDtFcUlt = IntSetDate("30/04/" & Year(NTSCDate(dtContratto.Rows(0).Item("nnr_dtfcultf"))))
                            Case 4
                                ' Goes through FineMese after fixing day 28 for February.
                                strDataNuovaDtFcUlt = IntSetDate("28/02/" & Year(NTSCDate(dtContratto.Rows(0).Item("nnr_dtfcultf"))))
                                strDataNuovaDtFcUlt = FineMese(strDataNuovaDtFcUlt)
                            Case Else
                                strDataNuovaDtFcUlt = IntSetDate("31/12/" & Year(NTSCDate(dtContratto.Rows(0).Item("nnr_dtfcultf"))) - 1)
                        End Select

                    Case "M" 'Mensile

                        ' Monthly billing steps back one month; AddMonths keeps the day valid, so
                        ' 31/03 gives 29/02 in a leap year before FineMese runs.
                        strData = NTSCDate(dtContratto.Rows(0).Item("nnr_dtfcultf")).AddMonths(-1).ToShortDateString
                        strDataNuovaDtFcUlt = strData

                        strDataNuovaDtFcUlt = FineMese(NTSCStr(strDataNuovaDtFcUlt))
                End Select

            Else

                ' Without nnc_fatratei the date moves back by the period length in months; an
                ' unlisted code leaves nMesiPeriod at 0, so AddMonths(0) keeps the date.
                Select Case NTSCStr(dtContratto.Rows(0).Item("nnr_periodfc"))

                    Case "A" 'Annuale

                        nMesiPeriod = 12

                    Case "U" 'Semestrale

                        nMesiPeriod = 6

                    Case "R" 'Quadrimestrale

                        nMesiPeriod = 4

                    Case "T" 'Trimestrale

                        nMesiPeriod = 3

                    Case "B" 'Bimestrale

                        nMesiPeriod = 2

                    Case "M" 'Mensile

                        nMesiPeriod = 1

                End Select

                ' Example: quarterly "T" with nnr_dtfcultf 31/05/2024 gives AddMonths(-3) =
                ' 29/02/2024, then FineMese.
                strData = NTSCDate(dtContratto.Rows(0).Item("nnr_dtfcultf")).AddMonths(nMesiPeriod * -1).ToShortDateString
                strDataNuovaDtFcUlt = strData

                strDataNuovaDtFcUlt = FineMese(NTSCStr(strDataNuovaDtFcUlt))

            End If

            dDataPrec = NTSCDate(strDataNuovaDtFcUlt)

            ' The date is kept no earlier than the day before nnr_datadec; with nnr_datadec
            ' 15/03/2024, a computed 31/12/2023 becomes 14/03/2024.
            If dDataPrec < NTSCDate(dtContratto.Rows(0).Item("nnr_datadec")).AddDays(-1) Then

                strDataNuovaDtFcUlt = NTSCDate(dtContratto.Rows(0).Item("nnr_datadec")).AddDays(-1).ToShortDateString

            End If

            ' Period code "X" clears the last-billed date whatever was computed above.
            If NTSCStr(dtContratto.Rows(0).Item("nnr_periodfc")) = "X" Then
                strDataNuovaDtFcUlt = ""
            End If

            dtContratto.Clear()

            ' Only when nnr_tpdetcan is not "S" is nnmovctra reduced proportionally with
            ' nRelazione.
            If bAddContr Then
                strSQL = "UPDATE nnmovctra SET "
                ' On the first renewal the billed flag is also reset to 'N'.
                If NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_rinnid").ToString) = 1 Then
                    strSQL &= " nnr_fatturato = 'N', "
                End If


                strSQL &= " nnr_canonefat = nnr_canonefat - (nnr_canonefat * " & CDblSQL(nRelazione) & ") " & _
                    " WHERE codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                    " AND nnr_numcontr = " & NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numcontr").ToString).ToString & _
                    " AND nnr_rinnid = " & NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_rinnid").ToString).ToString
                Execute(strSQL, , dbConn)

                ' A second statement rounds the reduced amount to the decimals returned by
                ' TrovaNdecSuPrzUn(0).
                strSQL = "UPDATE nnmovctra SET nnr_canonefat = round(nnr_canonefat, " & TrovaNdecSuPrzUn(0) & ") " & _
                        " WHERE codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
                        " AND nnr_numcontr = " & NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numcontr").ToString).ToString & _
                        " AND nnr_rinnid = " & NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_rinnid").ToString).ToString
                Execute(strSQL, , dbConn)
            End If


            strSQL = "UPDATE nnrinnovi SET "
            If NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_rinnid").ToString) = 1 Then
                strSQL &= " nnr_fatturato = 'N', "
            End If

            ' nnrinnovi gets the new last-billed date and loses the absolute amount
            ' nImpCanonBolla, not the proportional share used for nnmovctra.
            strSQL &= " nnr_dtfcultf = " & CDataSQL(strDataNuovaDtFcUlt) & ", " & _
            " nnr_canonefat = nnr_canonefat - " & CDblSQL(nImpCanonBolla) & " " & _
            " WHERE codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString) & _
            " AND nnr_numcontr = " & NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numcontr").ToString).ToString & _
            " AND nnr_rinnid = " & NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_rinnid").ToString).ToString
            Execute(strSQL, , dbConn)

            Return True

        Catch ex As Exception

            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        Finally
            dtContratto.Clear()

        End Try

    End Function

    ''' <summary>
    ''' Finds the two header discounts for a customer, document date and quantity, writing them to
    ''' dScont1 and dScont2 and setting bTrovati when a row matches.
    ''' </summary>
    Public Overridable Function CalcolaScontiTestataTrovaSconti(ByVal strDitta As String, ByVal lConto As Integer, ByVal strDatdoc As String, ByVal dQta As Decimal, ByRef dScont1 As Decimal, ByRef dScont2 As Decimal, ByVal lClaSconCli As Integer, ByRef bTrovati As Boolean) As Boolean

        Dim strSQL As String = ""
        Dim dtTemp As New DataTable

        Try

            ' The outputs are reset first, so when no row matches the caller gets zeros and
            ' bTrovati False while the function still returns True.
            dScont1 = 0
            dScont2 = 0
            bTrovati = False
            ' The first query wants a row for this customer account with so_coddest 0 and
            ' so_clscar 999, valid on strDatdoc, with dQta inside so_daquant..so_aquant; both
            ' bounds are inclusive.
            strSQL = "SELECT so_scont1, so_scont2 FROM sconti WHERE codditt = " & CStrSQL(strDitta) & _
                " AND so_conto = " & lConto.ToString & " AND so_coddest = 0" & _
                " AND so_clscar = 999" & _
                " AND so_datagg <= " & CDataSQL(strDatdoc) & _
                " AND so_datscad >= " & CDataSQL(strDatdoc) & _
                " AND so_daquant <= " & CDblSQL(dQta) & _
                " AND so_aquant >= " & CDblSQL(dQta) & _
                " ORDER BY so_datagg DESC "
            dtTemp = OpenRecordset(strSQL)

            ' With ORDER BY so_datagg DESC, the first row is the match with the latest start
            ' date.
            If dtTemp.Rows.Count > 0 Then
                dScont1 = NTSCDec(dtTemp.Rows(0).Item("so_scont1"))
                dScont2 = NTSCDec(dtTemp.Rows(0).Item("so_scont2"))
                bTrovati = True
            Else

                ' Fallback: the same date and quantity rules keyed by the customer discount class
                ' lClaSconCli instead of the account.
                strSQL = "SELECT so_scont1, so_scont2 FROM sconti WHERE codditt = " & CStrSQL(strDitta) & _
                " AND so_clscan = " & lClaSconCli.ToString & _
                " AND so_clscar = 999" & _
                " AND so_datagg <= " & CDataSQL(strDatdoc) & _
                " AND so_datscad >= " & CDataSQL(strDatdoc) & _
                " AND so_daquant <= " & CDblSQL(dQta) & _
                " AND so_aquant >= " & CDblSQL(dQta) & _
                " ORDER BY so_datagg DESC "
                dtTemp = OpenRecordset(strSQL)

                If dtTemp.Rows.Count > 0 Then
                    dScont1 = NTSCDec(dtTemp.Rows(0).Item("so_scont1"))
                    dScont2 = NTSCDec(dtTemp.Rows(0).Item("so_scont2"))
                    bTrovati = True
                End If

            End If

            ' True only means no exception occurred; bTrovati tells whether discounts were found.
            Return True

        Catch ex As Exception

            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try

    End Function

    ''' <summary>
    ''' Returns True without reading or changing its arguments; being Overridable, a derived class
    ''' can replace it.
    ''' </summary>
    Public Overridable Function SalvaDocumentoBeforeDelete(ByRef ds As System.Data.DataSet, ByVal strState As String, ByRef strError As String, ByRef dbConn As System.Data.Common.DbConnection) As Boolean

        Dim strSQL As String = ""

        Try

            Return True

        Catch ex As Exception

            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try

    End Function
End Class
