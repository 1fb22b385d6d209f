' Runs the data-access queries for a delivery-note document class: it builds SQL by string
' concatenation and runs it on the company database through OpenRecordset (reads) and Execute
' (updates). The "fattura figurativa" link works in three steps. EvadiDocConFattFigurativa writes
' the invoice reference onto the source testmag documents listed in each body row.
' SganciaDocConFattFigurativa clears every reference that matches the invoice header.
' VerificaInEvasioneFattFigurativa tests whether any such reference still exists. The other
' methods are lookups that return a Boolean and sometimes a DataTable through ByRef, and each one
' wraps failures in SOLNONEXException, passing the SQL text to GestError.
Imports System.Data.Common

Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports SytaVan.CLMD__APP

Partial Public Class CLDVEBOLL
    Inherits CLDMGDOCU

    ''' <summary>
    ''' Estrae le righe di movmag collegate a movord il cui prezzo netto differisce da quello dell'ordine.
    ''' </summary>
    Public Overridable Function GetRigheMovmagMovord(ByVal strDitta As String, ByVal dtrT As DataRow, ByRef dttOut As DataTable) As Boolean

        ' Declared outside the Try so the Catch can report the statement that was being built or
        ' run.
        Dim SQL As String = ""

        Try

            ' Net price is list price times (100 - discount)/100 for each of the seven discount
            ' columns in cascade, rounded to TrovaNdecSuPrzUn(0) decimals. Example: price 100 with
            ' scont1 = 10 and scont2 = 5 gives 100*0.9*0.95 = 85.5. The same expression is
            ' repeated in the WHERE because a SELECT alias cannot be used there. The join pairs
            ' each movmag row with the order row named by its mm_or* fields, and the query covers
            ' only the document whose keys come from dtrT.
            SQL = "SELECT mm_riga, mm_codart, mm_descr, " & _
                  "ROUND(mm_prezzo*(100-mm_scont1)/100*(100-mm_scont2)/100*(100-mm_scont3)/100*(100-mm_scont4)/100*(100-mm_scont5)/100*(100-mm_scont6)/100*(100-mm_scontP)/100, " & TrovaNdecSuPrzUn(0) & ") AS PrezzoDoc, " & _
                  "mo_riga, mo_codart, mo_descr, ROUND(mo_prezzo*(100-mo_scont1)/100*(100-mo_scont2)/100*(100-mo_scont3)/100*(100-mo_scont4)/100*(100-mo_scont5)/100*(100-mo_scont6)/100*(100-mo_scontP)/100, " & TrovaNdecSuPrzUn(0) & ") AS PrezzoOrd " & _
                  "FROM movmag INNER JOIN movord ON movmag.codditt = movord.codditt AND movmag.mm_ortipo = movord.mo_tipork AND movmag.mm_oranno = movord.mo_anno AND movmag.mm_orserie = movord.mo_serie AND movmag.mm_ornum = movord.mo_numord AND movmag.mm_orriga = movord.mo_riga " & _
                  "WHERE movmag.codditt = " & CStrSQL(strDitta) & " " & _
                    "AND mm_tipork = " & CStrSQL(NTSCStr(dtrT("et_tipork"))) & " " & _
                     "AND mm_anno = " & NTSCInt(dtrT("et_anno")) & " " & _
                    "AND mm_serie = " & CStrSQL(NTSCStr(dtrT("et_serie"))) & " " & _
                    "AND mm_numdoc = " & NTSCInt(dtrT("et_numdoc")) & " " & _
                    "AND ROUND(mm_prezzo*(100-mm_scont1)/100*(100-mm_scont2)/100*(100-mm_scont3)/100*(100-mm_scont4)/100*(100-mm_scont5)/100*(100-mm_scont6)/100*(100-mm_scontP)/100, " & TrovaNdecSuPrzUn(0) & ") " & _
                      "<> ROUND(mo_prezzo*(100-mo_scont1)/100*(100-mo_scont2)/100*(100-mo_scont3)/100*(100-mo_scont4)/100*(100-mo_scont5)/100*(100-mo_scont6)/100*(100-mo_scontP)/100, " & TrovaNdecSuPrzUn(0) & ") ORDER BY mm_riga"

            ' Nothing as the connection means this read does not run on a caller-supplied
            ' connection.
            dttOut = OpenRecordset(SQL, CLE__APP.DBTIPO.DBAZI, Nothing)

            ' On an empty result the table is cleared and disposed but still assigned to dttOut,
            ' so callers must use it only when the method returns True.
            If dttOut.Rows.Count = 0 Then
                dttOut.Clear()
                dttOut.Dispose()
            Else
                Return True
            End If
            Return False


        Catch ex As Exception
            ' Any failure, including a missing column in dtrT, surfaces as SOLNONEXException
            ' carrying the SQL text.
            Throw New SOLNONEXException(GestError(ex, Me, SQL, oApp.InfoError, "", False))
        End Try

    End Function

    ''' <summary>
    ''' Gestisce il flag di chiusura della dichiarazione d'intento
    ''' </summary>
    Public Overridable Function GestisciFlagChiusura(ByVal strState As String, ByVal strDitta As String, ByVal strTipo As String, ByVal nAnno As Integer, ByVal nNumero As Integer, ByRef dbConn As DbConnection) As Boolean
        Dim Sql As String = ""
        Dim dttTmp As New DataTable
        Dim nResult As Integer

        Try
            ' Only a dichint row with di_tipodich = '1' counts as a declaration of intent. With no
            ' such row the method returns True and changes nothing.
            Sql = " SELECT * FROM dichint" & _
                    " WHERE codditt = " & CStrSQL(strDitta) & _
                        " AND di_tipo = " & CStrSQL(strTipo) & _
                        " AND di_anno = " & nAnno & _
                        " AND di_numero = " & nNumero & _
                        " AND di_tipodich = '1'"
            ' Both reads and both updates go through the caller's dbConn, so they share its
            ' connection state.
            dttTmp = OpenRecordset(Sql, CLE__APP.DBTIPO.DBAZI, dbConn)

            'Non è una intenta
            If dttTmp.Rows.Count = 0 Then
                Return True
            End If

            'Cancellazione
            If strState = "C" Then

                ' When strState is "C" (deletion), this checks for at least one prinot accounting
                ' entry referring to this declaration year and number on an account whose anagra
                ' type matches strTipo. TOP 1 is enough because only existence matters.
                Sql = " SELECT TOP 1 * " & _
                        " FROM prinot INNER JOIN anagra ON prinot.codditt = anagra.codditt" & _
                                                " AND prinot.pn_conto = anagra.an_conto" & _
                            " WHERE prinot.codditt = " & CStrSQL(strDitta) & _
                                " AND an_tipo = " & CStrSQL(strTipo) & _
                                " AND pn_dianno = " & nAnno & _
                                " AND pn_dinumero = " & nNumero

                dttTmp = OpenRecordset(Sql, CLE__APP.DBTIPO.DBAZI, dbConn)

                'Non ha nessun movimento contabile. Posso liberare l'intenta
                If dttTmp.Rows.Count = 0 Then

                    ' The declaration is reopened only when no accounting entry refers to it. If
                    ' one does, the flag stays as it is and the method still returns True.
                    Sql = " UPDATE dichint SET di_chiusa = 'N'" & _
                            " WHERE codditt = " & CStrSQL(strDitta) & _
                                " AND di_tipo = " & CStrSQL(strTipo) & _
                                " AND di_anno = " & nAnno & _
                                " AND di_numero = " & nNumero

                    nResult = Execute(Sql, CLE__APP.DBTIPO.DBAZI, dbConn)

                    'Nessun record aggiornato
                    If nResult = 0 Then
                        ' False signals that no dichint row matched the keys, even though the
                        ' declaration row was found above.
                        Return False
                    End If
                End If

            'Inserimento, lo ripristino a chiuso
            Else

                ' Any strState other than "C" is treated as an insertion and marks the declaration
                ' closed again.
                Sql = " UPDATE dichint SET di_chiusa = 'S'" & _
                        " WHERE codditt = " & CStrSQL(strDitta) & _
                            " AND di_tipo = " & CStrSQL(strTipo) & _
                            " AND di_anno = " & nAnno & _
                            " AND di_numero = " & nNumero

                nResult = Execute(Sql, CLE__APP.DBTIPO.DBAZI, dbConn)

                'Nessun record aggiornato
                If nResult = 0 Then
                    Return False
                End If

            End If

            ' True on every path that reaches here, including deletion with accounting entries
            ' present.
            Return True

        Catch ex As Exception
            Throw New SOLNONEXException(GestError(ex, Me, Sql, oApp.InfoError, "", False))

        Finally
            ' Only the last table assigned to dttTmp is disposed here.
            dttTmp.Clear()
            dttTmp.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Imposta sui documenti evasi la fattura figurativa
    ''' </summary>
    Public Overridable Function EvadiDocConFattFigurativa(ByVal ds As DataSet, ByVal dbConn As DbConnection) As Boolean
        ' Holds the last statement built, so an error reports the update of the row that failed.
        Dim strSQL As String = ""

        Try

            'Riferimenti correlati collegati alla fattura di evasione
            For Each dtrMM As DataRow In ds.Tables("CORPO").Rows

                ' xx_rifcorr is read as a '|'-separated reference. Only a value with exactly five
                ' parts is processed: the first four give tipork, anno, serie and numdoc of the
                ' source document, and the fifth is not read. Each matching document gets the ec_*
                ' keys of this row as its invoice reference and the TESTA header date as invoice
                ' date. The count from Execute is ignored, so a reference matching no document
                ' changes nothing, without error.
                Dim strDati() As String = NTSCStr(dtrMM("xx_rifcorr")).Split("|"c)

                'è stata registrata la fattura di evasione
                If strDati.Length = 5 Then

                    'Aggiornamento documenti evasi
                    strSQL = "UPDATE testmag SET tm_ultagg = " & CDataOraSQL(Now()) & "," & _
                                               "                    tm_flfatt = 'S'," & _
                                               "                    tm_tiporkfat = " & CStrSQL(dtrMM("ec_tipork")) & "," & _
                                               "                    tm_annfat = " & NTSCInt(dtrMM("ec_anno")) & "," & _
                                               "                    tm_alffat = " & CStrSQL(dtrMM("ec_serie")) & "," & _
                                               "                    tm_numfat = " & NTSCInt(dtrMM("ec_numdoc")) & "," & _
                                               "                    tm_datfat = " & CDataSQL(NTSCDate(ds.Tables("TESTA").Rows(0)("et_datdoc"))) & _
                                    " WHERE codditt = " & CStrSQL(dtrMM("codditt")) & _
                                      "   AND tm_tipork = " & CStrSQL(strDati(0)) & _
                                      "   AND tm_anno = " & NTSCInt(strDati(1)) & _
                                      "   AND tm_serie = " & CStrSQL(strDati(2)) & _
                                      "   AND tm_numdoc = " & NTSCInt(strDati(3))

                    'Esegue i comandi
                    Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)
                End If

            Next

            ' Always True when no exception occurs, whether or not any row had a usable reference.
            Return True

        Catch ex As Exception
            Throw New SOLNONEXException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Rimuove il collegamento tra la fattura figurativa e i documenti originali. 
    ''' Ossia rimette i documenti come se non avessi fatto evasione
    ''' </summary>
    Public Overridable Function SganciaDocConFattFigurativa(ByVal ds As DataSet, ByVal dbConn As DbConnection) As Boolean
        Dim strSQL As String = ""

        Try
            ' Uses the first TESTA row as the invoice. Every testmag document with tm_flfatt = 'S'
            ' whose invoice reference equals this document's type, year, serie and number is reset
            ' to blank, zero or Null, which undoes the fields set by EvadiDocConFattFigurativa.
            With ds.Tables("TESTA").Rows(0)

                'No evasione
                strSQL = "UPDATE testmag SET tm_flfatt = 'N'," & _
                        "                    tm_alffat = ' '," & _
                        "                    tm_numfat = 0," & _
                        "                    tm_datfat = Null," & _
                        "                    tm_annfat = 0," & _
                        "                    tm_tiporkfat = ' '," & _
                        "                    tm_ultagg = " & CDataOraSQL(System.DateTime.Now) & " " & _
                        " WHERE codditt = " & CStrSQL(.Item("codditt")) & _
                        "   AND tm_flfatt = 'S' " & _
                        "   AND tm_tiporkfat = " & CStrSQL(.Item("et_tipork")) & _
                        "   AND tm_annfat = " & NTSCInt(.Item("et_anno")) & _
                        "   AND tm_alffat = " & CStrSQL(.Item("et_serie")) & _
                        "   AND tm_numfat = " & NTSCInt(.Item("et_numdoc"))

            End With

            'Esegue i comandi
            Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)

            ' True even when no document carried the reference, since the count from Execute is
            ' not checked.
            Return True

        Catch ex As Exception
            Throw New SOLNONEXException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Restituisce True se il documento è già usato come fattura di evasione (fattura figurativa)
    ''' </summary>
    Public Overridable Function VerificaInEvasioneFattFigurativa(ByVal strDitta As String, _
                                                                   ByVal strTipo As String, _
                                                                   ByVal lAnno As Integer, _
                                                                   ByVal strSerie As String, _
                                                                   ByVal lNumdoc As Integer) As Boolean
        Dim SQLS As String = ""
        Try

            ' Matches on the four invoice-reference fields only; tm_flfatt is not tested.
            SQLS = "SELECT TOP 1 codditt FROM testmag " & _
                    " WHERE codditt = " & CStrSQL(strDitta) & _
                        "   AND tm_tiporkfat = " & CStrSQL(strTipo) & _
                        "   AND tm_annfat = " & lAnno & _
                        "   AND tm_alffat = " & CStrSQL(strSerie) & _
                        "   AND tm_numfat = " & lNumdoc

            ' Runs without a caller connection; any matching row makes the result True.
            Return OpenRecordset(SQLS, CLE__APP.DBTIPO.DBAZI, Nothing).Rows.Count > 0

        Catch ex As Exception
            Throw New SOLNONEXException(GestError(ex, Me, SQLS, oApp.InfoError, "", False))
        End Try

    End Function

    ''' <summary>Verifica se il tipo documento è di tipo Fattura Figurativa</summary>
    Public Overridable Function IsFatturaFigurativa(ByVal strDitta As String, ByVal strTipork As String, _
                                                     ByVal nAnno As Integer, ByVal strSerie As String) As Boolean
        Dim SQLS As String = ""
        Try

            ' A numbering row in tabnuma counts only if it is flagged tb_ftfig = 'S' and has a
            ' tabduri row whose year, register type and register number equal tb_numcodl,
            ' tb_numflag and tb_numval. The year filter is on tb_numcodl, the same column used for
            ' the join.
            SQLS = "SELECT tb_numcodl, tb_numval, tb_numflag " & _
                     "FROM tabnuma INNER JOIN tabduri ON tabnuma.codditt = tabduri.codditt AND tabnuma.tb_numcodl = tabduri.tb_anno AND tabnuma.tb_numflag = tabduri.tb_utipreg AND tabnuma.tb_numval = tabduri.tb_unumreg " & _
                     "WHERE tabnuma.codditt = " & CStrSQL(strDitta) & _
                        " AND tb_numtipo = " & CStrSQL(strTipork) & _
                        " AND tb_numserie = " & CStrSQL(strSerie) & _
                        " AND tb_numcodl = " & nAnno & _
                        " AND tb_ftfig = 'S'"

            Return (OpenRecordset(SQLS, CLE__APP.DBTIPO.DBAZI, Nothing).Rows.Count > 0)

        Catch ex As Exception
            Throw New SOLNONEXException(GestError(ex, Me, SQLS, oApp.InfoError, "", False))
        End Try

    End Function

    ''' <summary>True se la causale ha la caratteristica di "Nessun movimento e quantità"</summary>
    Public Overridable Function IsCausaleNulla(ByVal nCausale As Integer) As Boolean
        Dim SQLS As String = ""
        Try

            ' The lookup is by causale code alone, with no company condition; a row with tb_esist
            ' = 0 makes the result True.
            SQLS = "SELECT tb_codcaum " & _
                     "FROM tabcaum " & _
                     "WHERE tb_codcaum = " & nCausale & " AND tb_esist = 0"

            Return (OpenRecordset(SQLS, CLE__APP.DBTIPO.DBAZI, Nothing).Rows.Count > 0)

        Catch ex As Exception
            Throw New SOLNONEXException(GestError(ex, Me, SQLS, oApp.InfoError, "", False))
        End Try

    End Function

    ''' <summary>
    ''' Estrae i dati da testmagc
    ''' </summary>
    Public Overridable Function EstremiCorrispettivo(ByVal oDoc As SOLNONEXDoc) As DataTable
        Dim SQL As String = ""
        Try
            ' Takes the WHERE clause built by oDoc and turns it into one for testmagc by replacing
            ' every occurrence of "testmag" in its text. The table is returned as-is and can be
            ' empty.
            SQL = "SELECT tm_numsco, tm_datsco " & _
                    " FROM testmagc " & _
                         " WHERE " & oDoc.GeneraWhere().Replace("testmag", "testmagc")
            Return OpenRecordset(SQL, CLE__APP.DBTIPO.DBAZI, Nothing)

        Catch ex As Exception
            Throw New SOLNONEXException(GestError(ex, Me, SQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Legge acn_perescon da anacona per il conto e sottogruppo indicati
    ''' </summary>
    Public Overridable Function GetAnaCona(ByVal strDitta As String, _
                                           ByVal lConto As Integer, ByVal lSotgru As Integer, _
                                           ByRef dttOut As DataTable) As Boolean
        Dim strSQLS As String = ""

        Try
            ' The method returns True whenever the query runs, so callers learn whether a row was
            ' found only from dttOut.Rows.Count.
            strSQLS = "SELECT acn_perescon FROM anacona " & _
                       " WHERE codditt = " & CStrSQL(strDitta) & _
                            " AND acn_conto = " & lConto.ToString & _
                            " AND acn_sotgru = " & lSotgru.ToString
            dttOut = OpenRecordset(strSQLS, CLE__APP.DBTIPO.DBAZI, Nothing)
            Return (True)

        Catch ex As Exception
            Throw New SOLNONEXException(GestError(ex, Me, strSQLS, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Controlla se anno, serie e numero partita sono già presenti in testmag per lo stesso tipo e conto
    ''' </summary>
    Public Overridable Function PartitaGiàEsistente(ByVal strDitta As String, ByRef dtrT As DataRow, _
                                                   ByRef dttOut As DataTable) As Boolean
        Dim strSQLS As String = ""

        Try
            ' The LEFT JOIN keeps documents whose account has no anagra row; an_descr1 is then
            ' null. Because tm_tipork is fixed by the filter, TOP 1 with this ORDER BY returns the
            ' match with the lowest year, then serie, then number. The rest of its row is passed
            ' back through dttOut.
            strSQLS = "SELECT TOP 1 tm_anno, tm_serie, tm_numdoc, tm_annpar, tm_alfpar, tm_numpar, tm_conto, an_descr1 " & _
                        "FROM testmag LEFT JOIN anagra ON testmag.codditt = anagra.codditt AND testmag.tm_conto = anagra.an_conto " & _
                       "WHERE testmag.codditt = " & CStrSQL(strDitta) & _
                        " AND tm_tipork = " & CStrSQL(NTSCStr(dtrT("et_tipork"))) & _
                        " AND tm_conto = " & NTSCInt(dtrT("et_conto")) & _
                        " AND tm_annpar = " & NTSCInt(dtrT("et_annpar")) & _
                        " AND tm_alfpar = " & CStrSQL(NTSCStr(dtrT("et_alfpar"))) & _
                        " AND tm_numpar = " & NTSCInt(dtrT("et_numpar")) & _
                    " ORDER BY tm_tipork, tm_anno, tm_serie, tm_numdoc"
            dttOut = OpenRecordset(strSQLS, CLE__APP.DBTIPO.DBAZI, Nothing)

            ' True means another testmag row of the same type and account already uses this year,
            ' serie and number of partita.
            If (dttOut.Rows.Count > 0) Then Return (True)
            Return (False)

        Catch ex As Exception
            Throw New SOLNONEXException(GestError(ex, Me, strSQLS, oApp.InfoError, "", False))
        End Try
    End Function

End Class
