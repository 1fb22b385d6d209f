' Builds SQL text and runs queries for this document class, covering advance-payment documents,
' fully paid 'C' documents, order rows, stock by warehouse, picking and receiving tables, and
' pallet labels. Most methods build a SELECT or DELETE by joining the company code and key fields
' into a string, then pass it to OpenRecordset or Execute. Results come back as a DataTable
' through a ByRef parameter, as a single value, or as True. The Where-builder functions return
' only a clause fragment, without the WHERE keyword, for callers to combine. Each method turns any
' failure into an NTSException built by GestError.
Option Strict Off
Option Explicit On

Imports System.Data
Imports System.Data.OleDb
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Math
Imports System.collections.Generic
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__CLDP
Imports SytaVan.CLDP__DTTM
Imports SytaVan.CLE__APP
Imports SytaVan.CLS__STD
Imports SytaVan.CLN__STR
Imports SytaVan.CLU_OLED_RPT
Imports System.Reflection
Imports SytaVan.CLR__RPT

Partial Public Class CLDVEBOLL
    Inherits CLDMGDOCU

    ''' <summary>
    ''' Returns a filter fragment for open advance documents of account lConto dated on or before
    ''' strDatdoc. When bDocemesso is True it accepts types A, F or S, otherwise only L. Both
    ''' branches require tm_salacceva = 'N', tb_flacconto = 'S' and a merchandise total not below
    ''' the amount already settled. Because the fragment refers to tb_flacconto, the caller's query
    ''' must include the table that has that column.
    ''' </summary>
    Public Overloads Overridable Function GetWhereHltmAcconti(ByVal strDitta As String, ByVal bDocemesso As Boolean, ByVal nValuta As Integer, ByVal lConto As Integer, ByVal strScorpo As String, ByVal lCommeca As Integer, ByVal strDatdoc As String) As String
        Dim strTmp As String = ""
        Dim bSelAccontiCommeca As Boolean = False
        Try
            ' The company setting defaults to "0", which converts to False, so the job-code filter
            ' is off unless it is configured.
            bSelAccontiCommeca = GetSettingBusDitt(strDitta, "Bsveboll", "Opzioni", ".", "SelAccontiCommeca", "0", " ", "0")

            If bDocemesso = True Then
                strTmp = " tm_conto = " & lConto.ToString & " " & _
                         "AND (testmag.tm_tipork = 'A' OR testmag.tm_tipork = 'F' OR testmag.tm_tipork = 'S') " & _
                         "AND tm_salacceva = 'N' " & _
                         "AND tm_totmerce >= tm_totacceva " & _
                         "AND tb_flacconto = 'S' " & _
                         "AND tm_datdoc <= " & CDataSQL(strDatdoc) & " "
            Else
                strTmp = " tm_conto = " & lConto.ToString & " " & _
                         "AND testmag.tm_tipork = 'L' " & _
                         "AND tm_salacceva = 'N' " & _
                         "AND tm_totmerce >= tm_totacceva " & _
                         "AND tb_flacconto = 'S' " & _
                         "AND tm_datdoc <= " & CDataSQL(strDatdoc) & " "
            End If

            ' The job filter applies only when the setting is on and lCommeca is not zero, so
            ' passing 0 means no job restriction.
            If bSelAccontiCommeca = True And lCommeca <> 0 Then
                strTmp = strTmp & " AND tm_commeca = " & lCommeca
            End If

            ' strScorpo "S" selects tm_scorpo = 'S' in any currency. Otherwise a non-zero nValuta
            ' selects that currency whatever its scorpo value, and nValuta 0 requires both
            ' tm_scorpo 'N' and currency 0. For example, strScorpo "N" with nValuta 3 adds " AND
            ' tm_valuta = 3 ".
            If strScorpo = "S" Then
                strTmp = strTmp & " AND tm_scorpo = 'S' "
            Else
                If nValuta <> 0 Then
                    strTmp = strTmp & " AND tm_valuta = " & nValuta.ToString & " "
                Else
                    strTmp = strTmp & " AND tm_scorpo = 'N' AND tm_valuta = 0 "
                End If
            End If

            Return strTmp

        Catch ex As Exception
            ' GestError receives the fragment built so far, so the error report shows how far
            ' construction got.
            Throw New NTSException(GestError(ex, Me, strTmp, Me.oApp.InfoError))
        End Try
    End Function


    ''' <summary>
    ''' Loads the row with the lowest mm_riga of the given document, together with the header agent
    ''' codes, through the strJoinTestmagMovmag join. dttOut is empty when the document has no rows,
    ''' and the method returns True whenever the query runs.
    ''' </summary>
    Public Overridable Function GetContropAccontiPrimaRiga(ByVal strDitta As String, ByVal strTipoDoc As String, _
                                                           ByVal nAnno As Integer, ByVal strSerie As String, _
                                                           ByVal lNumdoc As Integer, ByRef dttOut As DataTable) _
                                                           As Boolean
        Dim sSQL As String = ""
        Try
            sSQL = "SELECT top 1 movmag.*, tm_codagen, tm_codagen2  FROM " & strJoinTestmagMovmag _
                & " WHERE movmag.codditt = " & CStrSQL(strDitta) _
                & " AND mm_tipork = " & CStrSQL(strTipoDoc) _
                & " AND mm_anno = " & nAnno _
                & " AND mm_serie = " & CStrSQL(strSerie) _
                & " AND mm_numdoc = " & lNumdoc.ToString _
                & " ORDER BY mm_riga"
            dttOut = OpenRecordset(sSQL)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Shorter overload that passes "N" as the scorporo value.
    ''' </summary>
    Overridable Function GetWhereHltmFatturaFigurativa(ByVal strDitta As String, ByVal lConto As Integer, ByVal lAnno As Integer) As String
        Try
            Return GetWhereHltmFatturaFigurativa(strDitta, lConto, lAnno, "N")
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", Me.oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Builds the filter for type 'C' documents of the account and year that have currency 0, no
    ''' agents, tm_flfatt 'N', and are fully paid. For example, a total of 100 with an abbuono of 2,
    ''' totomag 0 and resto 0 requires tm_pagato + tm_pagato2 = 98.
    ''' </summary>
    Public Overridable Function GetWhereHltmFatturaFigurativa(ByVal strDitta As String, ByVal lConto As Integer, ByVal lAnno As Integer, ByVal strScorporo As String) As String
        Dim sSQL As String = ""
        Try
            Dim CVRet As Object = Nothing
            Dim CVPars As New ArrayList(New Object() {strDitta, lConto, lAnno, strScorporo})
            ' When CheckInvokeCustomFunction returns True, its output in CVRet is returned as a
            ' string and the standard clause is never built.
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod, CVPars, CVRet) Then Return NTSCStr(CVRet)

            'Stringa da ritornare: clausole Where
            sSQL = " tm_tipork = 'C' " & _
            " AND tm_conto = " & lConto & _
            " AND tm_anno = " & lAnno & _
            " AND tm_valuta = 0 " & _
            " AND tm_codagen = 0 " & _
            " AND tm_codagen2 = 0 " & _
            " AND tm_flfatt = 'N' " & _
            " AND tm_scorpo = " & CStrSQL(strScorporo) & _
            " AND tm_totdoc - tm_abbuono - tm_totomag + tm_resto = tm_pagato + tm_pagato2 "

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError))
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Reads the packages, quantity, unit and value of one movord row. The outputs are zeroed
    ''' first, so a missing row still returns True with 0 and "" values.
    ''' </summary>
    Public Overridable Function GetMovordValoremmQuant(ByVal strDitta As String, ByVal strTipork As String, _
                                                       ByVal nAnno As Integer, ByVal strSerie As String, _
                                                       ByVal lnumdoc As Integer, ByVal nRiga As Integer, _
                                                       ByRef dQtaOrig As Decimal, ByRef dColliOrig As Decimal, _
                                                       ByRef strUnmis As String, ByRef dValoreOrig As Decimal) _
                                                       As Boolean
        Dim sSQL As String = ""
        Dim dttTmp As New DataTable
        Try
            strUnmis = ""
            dColliOrig = 0
            dQtaOrig = 0
            dValoreOrig = 0

            sSQL = "SELECT mo_colli, mo_unmis, mo_quant, mo_valoremm FROM movord " & _
                   " WHERE codditt = " & CStrSQL(strDitta) & _
                   " AND mo_tipork = " & CStrSQL(strTipork) & _
                   " AND mo_anno = " & nAnno & _
                   " AND mo_serie = " & CStrSQL(strSerie) & _
                   " AND mo_numord = " & lnumdoc & _
                   " AND mo_riga = " & nRiga.ToString
            dttTmp = OpenRecordset(sSQL)
            If dttTmp.Rows.Count <> 0 Then
                dColliOrig = NTSCDec(dttTmp.Rows(0).Item("mo_colli"))
                dQtaOrig = NTSCDec(dttTmp.Rows(0).Item("mo_quant"))
                dValoreOrig = NTSCDec(dttTmp.Rows(0).Item("mo_valoremm"))
                strUnmis = NTSCStr(dttTmp.Rows(0).Item("mo_unmis"))
            End If

            ' For type "H" only the value is reduced, by the sum of mo_valoremm on rows whose
            ' mo_*or fields point to this row. For example, 500 minus 320 leaves 180, while
            ' quantity and packages stay as read. A SUM with no GROUP BY always yields one row, so
            ' Rows(0) exists.
            If strTipork = "H" Then
                sSQL = "SELECT sum(mo_valoremm) as valorescarichi FROM movord " & _
                       " WHERE codditt = " & CStrSQL(strDitta) & _
                       " AND mo_tiporkor = " & CStrSQL(strTipork) & _
                       " AND mo_annoor = " & nAnno & _
                       " AND mo_serieor = " & CStrSQL(strSerie) & _
                       " AND mo_numordor = " & lnumdoc & _
                       " AND mo_rigaor = " & nRiga.ToString
                dttTmp = OpenRecordset(sSQL)
                dValoreOrig -= NTSCDec(dttTmp.Rows(0).Item("valorescarichi"))
            End If
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError))
        Finally
            ' Runs on both success and failure, emptying the temporary table.
            dttTmp.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Returns tb_codcove from one tabcove row of the company. TOP 1 with no ORDER BY leaves the
    ''' choice of row to the database. If the company has no rows, Rows(0) throws and the error is
    ''' raised as an NTSException.
    ''' </summary>
    Public Overridable Function GetFirstTabcove(ByVal strDitta As String) As Integer
        Dim sSQL As String = ""
        Dim dttTmp As New DataTable
        Dim nCodcove As Integer

        Try
            sSQL = "SELECT TOP 1 * FROM tabcove WHERE codditt = " & CStrSQL(strDitta)
            dttTmp = OpenRecordset(sSQL)
            nCodcove = NTSCInt(dttTmp.Rows(0).Item("tb_codcove"))
            dttTmp.Clear()
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError))
        End Try

        Return nCodcove
    End Function

    ''' <summary>
    ''' Loads the nnchiam rows of the company with op_codchia equal to nCodchia into dttOut.
    ''' </summary>
    Public Overridable Function GetNnchiam(ByVal strDitta As String, ByVal nCodchia As Integer, ByRef dttOut As DataTable) As Boolean
        Dim sSQL As String = ""

        Try
            sSQL = "SELECT * FROM nnchiam WHERE codditt = " & CStrSQL(strDitta) & _
                         " AND op_codchia = " & nCodchia
            dttOut = OpenRecordset(sSQL)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Net unit price is mm_valore divided by mm_quant, times mm_perqta, rounded by ArrDbl to
    ''' TrovaNdecSuPrzUn decimals. For example, value 120, quantity 10 and perqta 1 give 12. Type
    ''' "W" reads movprb, and any other type reads movmag.
    ''' </summary>
    Public Overridable Function GetPrezzoNetto(ByVal strDitta As String, ByVal strTipoDoc As String, ByVal nAnno As Integer, _
                                     ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal lRiga As Integer) As Decimal
        Dim sSQL As String = ""
        Dim dttTmp As New DataTable
        ' Preset to 0, which is returned when the row is missing or its quantity is zero, so no
        ' division by zero occurs.
        GetPrezzoNetto = 0

        Try
            sSQL = "SELECT mm_quant, mm_valore, mm_perqta FROM " _
                    & IIf(strTipoDoc = "W", "movprb", "movmag").ToString _
                    & " WHERE codditt = " & CStrSQL(strDitta) _
                    & " AND mm_tipork = " & CStrSQL(strTipoDoc) _
                    & " AND mm_anno = " & nAnno _
                    & " AND mm_serie = " & CStrSQL(strSerie) _
                    & " AND mm_numdoc = " & lNumdoc.ToString _
                    & " AND mm_riga = " & lRiga.ToString
            dttTmp = OpenRecordset(sSQL)

            If dttTmp.Rows.Count > 0 Then
                If NTSCDec(dttTmp.Rows(0).Item("mm_quant")) <> 0 Then
                    GetPrezzoNetto = ArrDbl((NTSCDec(dttTmp.Rows(0).Item("mm_valore")) / NTSCDec(dttTmp.Rows(0).Item("mm_quant"))) * NTSCDec(dttTmp.Rows(0).Item("mm_perqta")), TrovaNdecSuPrzUn)
                End If
            End If
            dttTmp.Clear()
            Return GetPrezzoNetto
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", Me.oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Lists non-zero stock in warehouse nMagazScar with UNION ALL. Articles with ar_codtagl 0 come
    ''' from lotcpro, and articles with a size code come from lotcprotc. For lotcprotc the 24
    ''' per-size columns are summed into one total and also returned one by one. Column names come
    ''' from the first SELECT, which is why ORDER BY uses the lp_ names.
    ''' </summary>
    Public Overridable Function ScaricaMagazGetEsist(ByVal strDitta As String, ByVal nMagazScar As Integer, ByRef dttOut As DataTable) As Boolean
        Dim sSQL As String = ""
        Dim sSQL_Ig As String = ""
        Dim sSQL_Tc As String = ""
        Dim sSQL_IgTc As String = ""
        Dim sSQL_LpEsist As String = ""
        Dim nNum%
        Dim StrNum$
        Try
            ' Imposto le sottoclausole SQL per igidia e tagliacaglie
            For nNum = 1 To 24
                StrNum = nNum.ToString("00")

                sSQL_IgTc += "apt_esist" & StrNum & " <> 0 OR "
                sSQL_Ig += "apt_esist" & StrNum & " + "
                sSQL_Tc += "apt_esist" & StrNum & " , "

                sSQL_LpEsist += "0 AS lp_esist" & StrNum & " , "
            Next
            ' Removing the last three characters strips a trailing " + " or " , " completely. From
            ' the OR chain it strips "OR " and leaves only a harmless space.
            sSQL_IgTc = "(" & sSQL_IgTc.Remove(sSQL_IgTc.Length - 3) & ")"
            sSQL_Ig = sSQL_Ig.Remove(sSQL_Ig.Length - 3)
            sSQL_Tc = sSQL_Tc.Remove(sSQL_Tc.Length - 3)

            sSQL_LpEsist = sSQL_LpEsist.Remove(sSQL_LpEsist.Length - 3)

            sSQL = "SELECT lp_codart, lp_magaz, lp_commeca, lp_lotto, lp_fase, lp_ubicaz, lp_esist, ar_codtagl, " & sSQL_LpEsist & " FROM lotcpro " &
                   "  INNER JOIN artico ON lotcpro.codditt = artico.codditt AND lotcpro.lp_codart = artico.ar_codart" &
                   " WHERE lotcpro.codditt = " & CStrSQL(strDitta) &
                   "   AND ar_codtagl = 0 " &
                   "   AND lp_esist <> 0 " &
                   "   AND lp_magaz = " & nMagazScar.ToString & _
                   " UNION ALL SELECT apt_codart, apt_magaz, apt_commeca, apt_lotto, apt_fase, apt_ubicaz, " &
                   sSQL_Ig & " AS apt_esist, ar_codtagl, " & sSQL_Tc & " FROM lotcprotc " &
                   "  INNER JOIN artico ON lotcprotc.codditt = artico.codditt AND lotcprotc.apt_codart = artico.ar_codart" &
                   " WHERE lotcprotc.codditt = " & CStrSQL(strDitta) &
                   "   AND ar_codtagl <> 0 " &
                   "  AND " & sSQL_IgTc &
                   "   AND apt_magaz = " & nMagazScar.ToString & _
                   " ORDER BY lp_codart, lp_fase, lp_lotto, lp_commeca, lp_ubicaz "

            dttOut = OpenRecordset(sSQL)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Loads the movmag rows whose mm_np* fields point back to the given source row, with their
    ''' keys, quantity and mm_npqtadis.
    ''' </summary>
    Public Overridable Function GetDettaglioEvasioneNota(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, _
                                                         ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal lRiga As Integer, _
                                                         ByRef dttOut As DataTable) As Boolean
        Dim sSQL As String = ""
        Try
            sSQL = "SELECT mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, " & _
                   "mm_quant, mm_npqtadis  FROM movmag " & _
                   " WHERE codditt = " & CStrSQL(strDitta) & _
                   " AND mm_nptipo = " & CStrSQL(strTipork) & _
                   " AND mm_npanno = " & nAnno & _
                   " AND mm_npserie = " & CStrSQL(strSerie) & _
                   " AND mm_npnum = " & lNumdoc.ToString & _
                   " AND mm_npriga = " & lRiga.ToString
            dttOut = OpenRecordset(sSQL)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Deletes the picking data in this order: movpic rows, then testpic headers, then the tabpick
    ''' entry, whose key column is tb_codpick. If a delete fails, sSQL holds the statement that
    ''' failed when it reaches GestError.
    ''' </summary>
    Public Overridable Function CancellaTabellePickingRicevimento(ByVal strDitta As String, ByVal lIdPIck As Integer) As Boolean
        Dim sSQL As String = ""
        Try
            sSQL = "DELETE FROM movpic WHERE codditt = " & CStrSQL(strDitta) & _
                   " AND mp_idpick = " & lIdPIck

            Execute(sSQL)

            sSQL = "DELETE FROM testpic WHERE codditt = " & CStrSQL(strDitta) & _
                   " AND tp_idpick = " & lIdPIck

            Execute(sSQL)

            sSQL = "DELETE FROM tabpick WHERE codditt = " & CStrSQL(strDitta) & _
                   " AND tb_codpick = " & lIdPIck

            Execute(sSQL)

            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Returns every testpic header that shares the picking id, so the caller can count how many
    ''' there are.
    ''' </summary>
    Public Overridable Function PickingConPiuNote(ByVal strDitta As String, ByVal lIdPick As Integer, _
                                                  ByRef dttOut As DataTable) As Boolean
        Dim sSQL As String = ""
        Try
            sSQL = "SELECT testpic.* FROM testpic " & _
                   "WHERE codditt = " & CStrSQL(strDitta) & _
                   " AND tp_idpick = " & lIdPick
            dttOut = OpenRecordset(sSQL)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Reads tb_chiuso for the picking id. The table is empty when the id is not found.
    ''' </summary>
    Public Overridable Function StatoPickingRicevimento(ByVal strDitta As String, ByVal lIdPick As Integer, _
                                                        ByRef dttOut As DataTable) As Boolean
        Dim sSQL As String = ""
        Try
            sSQL = "SELECT tb_chiuso FROM tabpick " & _
                   "WHERE codditt = " & CStrSQL(strDitta) & _
                   " AND tb_codpick = " & lIdPick
            dttOut = OpenRecordset(sSQL)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Reads tb_chiuso of the picking linked through tm_idpick to the 'W' document in testprb with
    ''' the given year, series and number.
    ''' </summary>
    Overridable Function CheckNotaPrelVistatoDB(ByVal strDitta As String, ByVal lAnno As Integer, ByVal strSerie As String, ByVal lNum As Integer, ByRef dttOut As DataTable) As Boolean
        Dim sSQL As String = ""
        Try
            sSQL = "SELECT tb_chiuso FROM tabpick " & _
                     " INNER JOIN testprb ON tm_idpick = tb_codpick AND testprb.codditt = tabpick.codditt " & _
                     " WHERE testprb.codditt = " & CStrSQL(strDitta) & _
                     " AND tm_tipork = 'W' " & _
                     " AND tm_anno = " & lAnno & _
                     " AND tm_serie = " & CStrSQL(strSerie) & _
                     " AND tm_numdoc = " & lNum
            dttOut = OpenRecordset(sSQL)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Only row 0 of dttIn supplies the document key, so dttIn must have at least one row or
    ''' Rows(0) throws. All mpallet rows of that document are returned.
    ''' </summary>
    Public Overridable Function RicevimentoEtichetteGenerate(ByVal strDitta As String, ByVal dttIn As DataTable, ByRef dttOut As DataTable) As Boolean
        Dim sSQL As String = ""
        Try
            'leggo i dati già generati per l'intera nota
            sSQL = "SELECT mpallet.* FROM mpallet " & _
                   " WHERE codditt = " & CStrSQL(strDitta) & _
                   " AND mp_mxtipork = " & CStrSQL(dttIn.Rows(0).Item("et_tipork")) & _
                   " AND mp_mxanno = " & NTSCInt(dttIn.Rows(0).Item("et_anno")) & _
                   " AND mp_mxserie = " & CStrSQL(dttIn.Rows(0).Item("et_serie")) & _
                   " AND mp_mxnumdoc = " & NTSCInt(dttIn.Rows(0).Item("et_numdoc"))

            dttOut = OpenRecordset(sSQL)
            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Uses the document key in row 0 of dttEt. tpallet is deleted first because it is found
    ''' through its join to mpallet. Deleting mpallet first would leave those tpallet rows
    ''' unmatched.
    ''' </summary>
    Public Overridable Function CancellaEtichetteUdC(ByVal dttEt As DataTable) As Boolean
        Dim sSQL As String = ""
        Try
            sSQL = "DELETE tpallet FROM tpallet " & _
                    " INNER JOIN mpallet ON tp_idpall = mp_idpall AND mpallet.codditt = tpallet.codditt" & _
                    " WHERE mpallet.codditt = " & CStrSQL(dttEt.Rows(0).Item("codditt")) & _
                    " AND mp_mxtipork = " & CStrSQL(dttEt.Rows(0).Item("et_tipork")) & _
                    " AND mp_mxanno = " & NTSCInt(dttEt.Rows(0).Item("et_anno")) & _
                    " AND mp_mxserie = " & CStrSQL(dttEt.Rows(0).Item("et_serie")) & _
                    " AND mp_mxnumdoc = " & NTSCInt(dttEt.Rows(0).Item("et_numdoc"))
            Execute(sSQL)

            sSQL = "DELETE FROM mpallet " & _
                   " WHERE codditt = " & CStrSQL(dttEt.Rows(0).Item("codditt")) & _
                   " AND mp_mxtipork = " & CStrSQL(dttEt.Rows(0).Item("et_tipork")) & _
                   " AND mp_mxanno = " & NTSCInt(dttEt.Rows(0).Item("et_anno")) & _
                   " AND mp_mxserie = " & CStrSQL(dttEt.Rows(0).Item("et_serie")) & _
                   " AND mp_mxnumdoc = " & NTSCInt(dttEt.Rows(0).Item("et_numdoc"))
            Execute(sSQL)

            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Returns True when at least one priana2 row with a non-zero pa2_numreg refers to the
    ''' document, and False otherwise.
    ''' </summary>
    Public Overridable Function TestCa2InCG(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, _
                                  ByVal strSerie As String, ByVal lNumdoc As Integer) As Boolean
        Dim sSQL As String = ""
        Dim dttTmp As New DataTable
        Try
            sSQL = "SELECT top 1 pa2_progr FROM priana2 WHERE " & _
                   " codditt = " & CStrSQL(strDitta) & _
                   " AND pa2_numreg <> 0 " & _
                   " AND pa2_mmtipork = " & CStrSQL(strTipork) & _
                   " AND pa2_mmanno = " & nAnno.ToString & _
                   " AND pa2_mmserie = " & CStrSQL(strSerie) & _
                   " AND pa2_mmnumdoc = " & lNumdoc.ToString
            dttTmp = OpenRecordset(sSQL)
            If dttTmp.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError))
        Finally
            dttTmp.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Returns the upper-cased tb_ttipcena of cost centre nCodcena through the tabtcdc join, or "*"
    ''' when no row is found. The company filter applies only to tabcena.
    ''' </summary>
    Public Overridable Function GetTipcenaCa2(ByVal strDitta As String, ByVal nCodcena As Integer) As String
        Dim dttTmp As New DataTable
        Dim sSQL As String = ""
        Dim strTmp As String = ""
        Try
            strTmp = "*"
            sSQL = "SELECT tb_ttipcena FROM tabcena INNER JOIN tabtcdc ON tabcena.tb_codtcdc = tabtcdc.tb_codtcdc " & _
                   " WHERE tabcena.codditt = " & CStrSQL(strDitta) & _
                   " AND tb_codcena = " & nCodcena
            dttTmp = OpenRecordset(sSQL)
            If dttTmp.Rows.Count > 0 Then
                strTmp = NTSCStr(dttTmp.Rows(0).Item("tb_ttipcena")).ToUpper
            Else
                strTmp = "*"
            End If
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError))
        Finally
            dttTmp.Clear()
        End Try
        Return strTmp
    End Function

End Class
