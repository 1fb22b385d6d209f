Imports System.Data
Imports System.Data.Common
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Math

Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports SytaVan.CLU__STR
Imports SytaVan.CLN__SQL
Imports SytaVan.CLEMGDOCU

Partial Public Class CLDVEBOLL
	Inherits CLDMGDOCU

    ''' <summary>
    ''' Saves one document held in ds: the header in TESTA row 0, with TESTAC, CORPO, MOVMATR,
    ''' SCHETRASP and, when present, MOVPIC. A state of "N" inserts, "D" deletes, and any other
    ''' value first deletes the stored copy through DeleteDoc and then writes it again. All of this
    ''' happens on one connection and one transaction. It returns True after commit. It returns
    ''' False, often with strError set, when a step refuses. Unexpected errors are rethrown as
    ''' NTSException through GestError.
    ''' </summary>
    Overridable Function SalvaDocumento(ByRef ds As DataSet, _
                                        ByVal strState As String, _
                                        ByVal bModPM As Boolean, _
                                        ByVal bModTCO As Boolean, _
                                        ByVal bProgrCambiato As Boolean, _
                                        ByVal bNuovoDaImportExport As Boolean, _
                                        ByVal dtInizEser As Date, _
                                        ByVal bCarichiProdDaAvmg As Boolean, _
                                        ByVal bAggnumprot As Boolean, _
                                        ByRef strError As String, _
                                        ByVal bCa2 As Boolean, _
                                        ByVal bModSQ As Boolean, _
                                        ByVal bTerzista As Boolean, _
                                        ByVal strNetProDB As String, _
                                        ByVal bFlagRielabFattDiffSuVariazioneDDT As Boolean, _
                                        ByVal bModDII As Boolean, _
                                        ByVal bCollegaMG_DI As Boolean) As Boolean
        ' The single connection passed to every helper and every Execute call below, so all writes
        ' share the transaction opened by ApriTrans. It stays Nothing until ApriDB runs, which is
        ' why the Catch block tests it before closing.
        Dim dbPM As DbConnection = Nothing

        ' Filled only for an existing document (state other than "N"). When it is not empty, an
        ' activity-log entry is written once the transaction is open.
        Dim strActLogRow As String = ""

        ' Two-column map from a dataset column name to a differently named database column. It is
        ' handed to GetQueryInsertField and to every SalvaDocumento helper that builds INSERT
        ' statements.
        Dim dttmpINSERT As System.Data.DataTable

        Dim strSqlInsert As String

        Dim strValoriInsert As String
        Dim strSQL As String
        ' Header table name, also used as the base of the header-detail table by appending "c".
        ' For example, "testmag" gives "testmagc", and the type-W value "testprb" gives
        ' "testprbc". The last-update UPDATE and the activity log use it as well.
        Dim strTMPRV As String = ""
        ' Row table that the closing UPDATE statements work on to fill the cl/cv/cc link columns.
        ' It becomes "movprb" for type W documents.
        Dim strMOVMAG As String = ""
        ' Log text for the "U" document that is paired with a type "T" document. It stays empty
        ' for every other type, so the second ScriviActLog call is skipped.
        Dim strProTAB As String = ""
        ' Serves both as the affected-row result of Execute, where -1 is treated as failure, and
        ' as the backward index in the MOVMATR cleanup loop.
        Dim i As Integer

        ' Number returned by AggNuma. Zero is handled as a hard failure; any other value is
        ' compared with the number already in the header.
        Dim ntmp As Integer
        Dim strtmp As String = ""
        ' Numbering series key used by LegNuma and AggNuma, chosen from et_tipork in the insert
        ' branch.
        Dim strProgr As String = ""
        strTMPRV = "testmag"
        strMOVMAG = "movmag"
        ' TTKEYS instance id, read only when bCa2 is set. It is passed to ScriviPriana2DaTestmag
        ' and handed back to ResetTblInstId in the Finally block. If the method exits before
        ' GetTblInstId runs, it is still 0 there.
        Dim nNewTTKEY As Integer = 0
        ' Document key written as a list of SQL literals: quoted company, quoted type, bare year,
        ' quoted series, bare number. It is passed to ScriviActLog as the record key.
        Dim strChiave As String = ""

        Dim strStatoOriginario As String = ""
        ' Same key shape as strChiave, but with the type fixed to 'U'. It points the second log
        ' entry at the document paired with a type "T" document.
        Dim strProDB As String = ""

        ' True when IsFatturaFigurativa accepts the header. On delete it triggers
        ' SganciaDocConFattFigurativa, and on save it triggers EvadiDocConFattFigurativa.
        Dim bFatturaFigurativa As Boolean = False

        '<275> 
        Try
            '<275> Richiamo il CustomClass.
            Dim InfoCustomClass As New ArrayList

            ' Receives the return value of a custom implementation. It is read only when
            ' CheckInvokeCustomFunction reports that one ran.
            Dim retObj As Object = Nothing

            ' The arguments are packed in declaration order, so index 0 is ds and index 9 is
            ' strError. These are the two ByRef parameters read back from the list when a custom
            ' implementation handles the save.
            InfoCustomClass.AddRange(New Object() {ds, _
                                                   strState, _
                                                   bModPM, _
                                                   bModTCO, _
                                                   bProgrCambiato, _
                                                   bNuovoDaImportExport, _
                                                   dtInizEser, _
                                                   bCarichiProdDaAvmg, _
                                                   bAggnumprot, _
                                                   strError, _
                                                   bCa2, _
                                                   bModSQ, _
                                                   bTerzista, _
                                                   strNetProDB, _
                                                   bFlagRielabFattDiffSuVariazioneDDT, _
                                                   bModDII, _
                                                   bCollegaMG_DI})

            ' When a custom implementation takes over, its updated ds and strError are copied back
            ' and its result, converted to Boolean, is returned. Nothing below runs, and no
            ' connection or transaction is opened.
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodInfo.GetCurrentMethod(), InfoCustomClass, retObj) = True Then
                ds = CType(InfoCustomClass(0), DataSet)
                strError = NTSCStr(InfoCustomClass(9))
                Return CBool(retObj)
            End If

            ' Every later step reads the header from row 0 of TESTA. An empty TESTA makes Rows(0)
            ' throw, and the Catch block turns that into an NTSException.
            Dim drTESTA As DataRow = ds.Tables("TESTA").Rows(0)

            '<59>
            If NTSCStr(drTESTA("et_tipork")) = "W" Then
                ' Type W documents are written to testprb, testprbc and movprb instead of the
                ' testmag family. That is why the table names are variables rather than literals
                ' in all the SQL below.
                strTMPRV = "testprb"
                strMOVMAG = "movprb"
            Else
                'controllo se è un documento emesso a seguito di una fattura figurativa
                If IsFatturaFigurativa(NTSCStr(drTESTA("codditt")), NTSCStr(drTESTA("et_tipork")), NTSCInt(drTESTA("et_anno")), NTSCStr(drTESTA("et_serie"))) Then bFatturaFigurativa = True
            End If
            ' The local row reference is released. Later code reads ds.Tables("TESTA").Rows(0)
            ' directly each time.
            drTESTA = Nothing

            ' Builds the name map: et_flboll is stored as tm_flbolli, and ec_ricimp is stored as
            ' mm_flstat. The other columns are matched by prefix replacement in the insert
            ' helpers.
            dttmpINSERT = New System.Data.DataTable
            dttmpINSERT.Columns.Add("datatable", GetType(System.String))
            dttmpINSERT.Columns.Add("database", GetType(System.String))
            dttmpINSERT.Rows.Add(New Object() {"et_flboll", "tm_flbolli"})
            dttmpINSERT.Rows.Add(New Object() {"ec_ricimp", "mm_flstat"})
            dttmpINSERT.AcceptChanges()

            ' For an existing document, the readable log text and the log key are built before the
            ' transaction starts, from the values the header was loaded with.
            If strState <> "N" Then
                Dim strNomeFile As String = ""
                Dim StrTipo As String = ""

                ' A type missing from this list leaves strNomeFile empty, so the text starts at "
                ' n. ". For example, type B, number 12, series "A" gives "DDT emesso n. 12/A del "
                ' followed by the short date.
                StrTipo = ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString.ToUpper
                Select Case StrTipo
                    Case "A"
                        strNomeFile = "Fattura Imm. emessa"
                    Case "B"
                        strNomeFile = "DDT emesso"
                    Case "C"
                        strNomeFile = "Corrispettivo emesso"
                    Case "E"
                        strNomeFile = "Nota di Addeb. emessa"
                    Case "F"
                        strNomeFile = "Ric.Fiscale Emessa"
                    Case "I"
                        strNomeFile = "Riemissione Ric.Fiscali"
                    Case "J"
                        strNomeFile = "Nota Accr. ricevuta"
                    Case "L"
                        strNomeFile = "Fattura Imm. ricevuta"
                    Case "M"
                        strNomeFile = "DDT ricevuto"
                    Case "N"
                        strNomeFile = "Nota Accr. emessa"
                    Case "S"
                        strNomeFile = "Fatt.Ric.Fisc. Emessa"
                    Case "T"
                        strNomeFile = "Carico da produz."
                    Case "U"
                        strNomeFile = "Scarico a produz."
                    Case "W"
                        strNomeFile = "Nota di prelievo"
                    Case "Z"
                        strNomeFile = "Bolla di mov. interna"
                End Select

                strNomeFile = strNomeFile & " n. " & NTSCStr(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString)

                If ds.Tables("TESTA").Rows(0).Item("et_serie").ToString.Trim <> "" Then
                    strNomeFile = strNomeFile & "/" & ds.Tables("TESTA").Rows(0).Item("et_serie").ToString
                End If

                ' Uses the Original version of et_datdoc so the log shows the date the document
                ' was loaded with, even if the user changed it. A row that was never accepted has
                ' no Original version, and reading it would throw.
                strNomeFile = strNomeFile & " del " & NTSCDate(ds.Tables("TESTA").Rows(0).Item("et_datdoc", DataRowVersion.Original)).ToShortDateString

                strStatoOriginario = strNomeFile

                ' For example, a delete of a type C document number 7 with no series logs
                ' "Cancella Corrispettivo emesso n. 7 del " plus the date. Any other state starts
                ' with "Modifica".
                strActLogRow = IIf(strState = "D", "Cancella", "Modifica").ToString & " " & strNomeFile

                ' Gives a key shaped like 'company', 'B', year, 'series', number. Year and number
                ' are not quoted, so they must already be numeric text.
                strChiave = "'" & ds.Tables("TESTA").Rows(0).Item("codditt").ToString & _
                            "', '" & ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString & _
                            "', " & ds.Tables("TESTA").Rows(0).Item("et_anno").ToString & _
                            ", '" & ds.Tables("TESTA").Rows(0).Item("et_serie").ToString & _
                            "', " & ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString

                ' inserimento storico movpro'

                If ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString.ToUpper = "T" Then
                    ' For a type "T" document a second log key is built for the "U" document with
                    ' the same year, series and number. This matches the later steps that treat T
                    ' and U as a pair.
                    strProDB = "'" & ds.Tables("TESTA").Rows(0).Item("codditt").ToString & _
                               "','U'," & _
                               ds.Tables("TESTA").Rows(0).Item("et_anno").ToString & _
                               ", " & "'" & ds.Tables("TESTA").Rows(0).Item("et_serie").ToString & _
                               "'" & ", " & ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString

                    strProTAB = IIf(strState = "D", "Cancella", "Modifica").ToString
                    strProTAB = strProTAB & " scarico a produzione n. " & NTSCStr(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString)
                    If ds.Tables("TESTA").Rows(0).Item("et_serie").ToString.Trim <> "" Then
                        strProTAB = strProTAB & "/" & ds.Tables("TESTA").Rows(0).Item("et_serie").ToString
                    End If
                    ' Unlike the header text, the date here is the Original value's default string
                    ' form. It can therefore include a time portion.
                    strProTAB = strProTAB & " del " & ds.Tables("TESTA").Rows(0).Item("et_datdoc", DataRowVersion.Original).ToString

                End If

            End If

            ' From here on an imported document counts as a modification, so DeleteDoc runs on it.
            ' Its numbering is still handled by the bNuovoDaImportExport checks in the insert
            ' branch.
            If bNuovoDaImportExport Then strState = "U"
            'se sono dentro una transazione CA2 via servizio . il numero transazione va riportato al valore iniziale altrimenti continua ad aumentare sullo stesso oggetto cliente e si superano i 100 ahimè!!
            If bCa2 Then nNewTTKEY = GetTblInstId("TTKEYS", False)

            ' Nuova Connessione
            dbPM = ApriDB()
            ' Everything after this point must run inside this transaction. Each failure exit
            ' below tests IsInTrans and calls AnnullaTrans before returning or throwing.
            ApriTrans(dbPM)

            ' One log entry per save. The action code is "A" for delete and "M" for modify, and
            ' the table name is passed as both source and target table.
            If strActLogRow <> "" Then
                ScriviActLog(ds.Tables("TESTA").Rows(0).Item("codditt").ToString, _
                             "BSVEBOLL", _
                             strTMPRV, _
                             strTMPRV, _
                             strChiave, _
                             IIf(strState = "D", "A", "M").ToString, _
                             "D", _
                             strActLogRow, _
                             False) '<17bis>
            End If

            ' inserimento storico movpro'
            If strProTAB <> "" Then
                ' The second entry exists only for type "T" and records the paired "U" document
                ' with its own key and text.
                ScriviActLog(ds.Tables("TESTA").Rows(0).Item("codditt").ToString, _
                             "BSVEBOLL", _
                             strTMPRV, _
                             strTMPRV, _
                             strProDB, _
                             IIf(strState = "D", "A", "M").ToString, _
                             "D", _
                             strProTAB, _
                             False) '<17bis>
            End If

            ' Overridable-style hook that runs before anything is deleted. A False result cancels
            ' the whole save with the state unchanged.
            If SalvaDocumentoBeforeDelete(ds, strState, strError, dbPM) = False Then
                If IsInTrans Then AnnullaTrans()
                Return False
            End If
            ' Runs for every state except on type W documents. It receives the CORPO rows and the
            ' state so it can adjust its data on the same connection before the document is
            ' removed or rewritten.
            If bModPM = True And ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString <> "W" Then
                Dim drPM As DataRow = ds.Tables("TESTA").Rows(0)
                If AggProesebMovmag(dbPM, drPM("codditt").ToString, _
                         drPM("et_tipork").ToString, _
                         NTSCInt(drPM("et_anno")), _
                         drPM("et_serie").ToString, _
                         NTSCInt(drPM("et_numdoc")), _
                         NTSCDate(drPM("et_datdoc")).ToShortDateString, _
                         ds.Tables("CORPO"), strState) = False Then
                    If IsInTrans Then AnnullaTrans()
                    Return False
                End If
                drPM = Nothing
            End If

            ' For modify and delete, the stored document is removed first. On modify, the Else
            ' branch below then inserts it again, so a modification is a delete plus an insert
            ' inside one transaction.
            If strState <> "N" Then
                If DeleteDoc(strState, _
                             ds, _
                             dbPM, _
                             bModPM, _
                             bModTCO, _
                             dtInizEser, _
                             bCarichiProdDaAvmg, _
                             bNuovoDaImportExport, _
                             bCa2, _
                             bModSQ, _
                             bTerzista, _
                             strNetProDB, _
                             bFlagRielabFattDiffSuVariazioneDDT, _
                             bModDII, _
                             bCollegaMG_DI) = False Then
                    If IsInTrans Then AnnullaTrans()
                    Return False
                End If
            End If

            If strState = "D" Then
                ' Pallet cleanup for received documents (M, L) marked with et_vistato "E". tpallet
                ' is deleted first through a join on mpallet, because once the mpallet rows are
                ' gone the join can no longer find the pallet headers.
                If NTSCStr(ds.Tables("TESTA").Rows(0).Item("et_tipork")) = "M" Or _
                    NTSCStr(ds.Tables("TESTA").Rows(0).Item("et_tipork")) = "L" Then
                    ' cancello anche le corrispondenti testate pallet
                    If NTSCStr(ds.Tables("TESTA").Rows(0).Item("et_vistato")) = "E" Then
                        strSQL = "DELETE tpallet " & _
                            "FROM tpallet " & _
                            " INNER JOIN mpallet ON tp_idpall = mp_idpall AND mpallet.codditt = tpallet.codditt " & _
                            "WHERE mpallet.codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt")) & _
                            " AND mp_mxtipork = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_tipork")) & _
                            " AND mp_mxanno = " & NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_anno")) & _
                            " AND mp_mxserie = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie")) & _
                            " AND mp_mxnumdoc = " & NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numdoc"))

                        ' The row count is ignored. Finding no pallet rows is a normal outcome,
                        ' not an error.
                        Execute(strSQL, , dbPM)

                        strSQL = "DELETE FROM mpallet " & _
                                 " WHERE codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt")) & _
                                 " AND mp_mxtipork = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_tipork")) & _
                                 " AND mp_mxanno = " & NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_anno")) & _
                                 " AND mp_mxserie = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie")) & _
                                 " AND mp_mxnumdoc = " & NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numdoc"))

                        Execute(strSQL, , dbPM)
                    End If
                End If

                ' cancello anche le corrispondenti testate picking
                If NTSCStr(ds.Tables("TESTA").Rows(0).Item("et_tipork")) = "W" And _
                    NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_idpick")) > 0 And _
                    CBool(GetSettingBus("BSVEBOLL", "OPZIONI", ".", "CancellaAnchePicking", "0", ".", "0")) Then

                    ' Runs only for type W with a pick id above zero and when the
                    ' CancellaAnchePicking setting is on; the default "0" leaves it off. movpic is
                    ' deleted first through a join on testpic, for the same reason as with
                    ' pallets.
                    strSQL = "DELETE movpic " & _
                             "FROM movpic INNER JOIN testpic ON movpic.codditt = testpic.codditt " & _
                             "      AND mp_idpick = tp_idpick AND mp_rigapick = tp_rigapick " & _
                             "WHERE movpic.codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt")) & _
                             " AND tp_mxtipork = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_tipork")) & _
                             " AND tp_mxanno = " & NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_anno")) & _
                             " AND tp_mxserie = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie")) & _
                             " AND tp_mxnumdoc = " & NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numdoc"))

                    Execute(strSQL, , dbPM)

                    strSQL = "DELETE FROM testpic " & _
                             "WHERE codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt")) & _
                             " AND tp_mxtipork = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_tipork")) & _
                             " AND tp_mxanno = " & NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_anno")) & _
                             " AND tp_mxserie = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie")) & _
                             " AND tp_mxnumdoc = " & NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numdoc"))
                    Execute(strSQL, , dbPM)

                    ' The pick-table entry is removed only when no testpic rows for that pick code
                    ' remain. A pick code still referenced by another document keeps its entry.
                    strSQL = "DELETE FROM tabpick " & _
                             " WHERE codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt")) & _
                             " AND tb_codpick = " & NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_idpick")) & _
                             " AND 0 = (SELECT COUNT(codditt) FROM testpic " & _
                             "         WHERE tp_idpick = tb_codpick AND testpic.codditt = tabpick.codditt)"
                    Execute(strSQL, , dbPM)
                End If
                ' se devo eliminare un documento emesso a seguito di un documento figurativo devo sganciare il doc.
                If bFatturaFigurativa Then
                    ' Releases the link to the fictitious invoice before the transaction commits.
                    ' A failure aborts the delete.
                    If SganciaDocConFattFigurativa(ds, dbPM) = False Then
                        If IsInTrans Then AnnullaTrans()
                        Return False
                    End If
                End If

            Else
                Select Case ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString
                    Case "A", "D", "E", "N", "£"
                        strProgr = "A"
                    Case "B"
                        strProgr = "B"
                    Case "C"
                        strProgr = "C"
                    Case "M"
                        strProgr = "M"
                    Case "Z"
                        strProgr = "Z"
                    Case "L", "K", "J", "("
                        strProgr = "L"
                    Case "W"
                        strProgr = "W"
                    Case "T"
                        strProgr = "T"
                    Case "U"
                        strProgr = "U"
                    Case "F", "I"
                        strProgr = "F"
                    Case "S"
                        strProgr = "S"
                End Select

                ' For an import whose number the caller did not mark as changed, the stored
                ' counter is read without advancing it. If header number 15 is imported while
                ' LegNuma returns 16, the number counts as changed and AggNuma is skipped.
                If bNuovoDaImportExport And Not bProgrCambiato Then
                    ' controllo se il progr. in testa e' = al progr. che avrei letto
                    If Not NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString) = LegNuma(ds.Tables("TESTA").Rows(0).Item("codditt").ToString, _
                                                                                                                    strProgr, _
                                                                                                                    ds.Tables("TESTA").Rows(0).Item("et_serie").ToString, _
                                                                                                                    NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString), _
                                                                                                                    False, _
                                                                                                                    dbPM) Then
                        bProgrCambiato = True
                    End If
                End If

                ' Advances the counter for new documents and for imports whose number matches it.
                ' The current header number is offered to AggNuma, and its returned number is
                ' compared with it.
                If (strState = "N" Or bNuovoDaImportExport) And Not bProgrCambiato Then
                    ntmp = AggNuma(ds.Tables("TESTA").Rows(0).Item("codditt").ToString, _
                                   strProgr, _
                                   ds.Tables("TESTA").Rows(0).Item("et_serie").ToString, _
                                   NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString), _
                                   NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString), _
                                   True, _
                                   True, _
                                   strError, _
                                   dbPM)
                    ' Zero from AggNuma is fatal. The NTSException thrown here is caught below and
                    ' wrapped again by GestError.
                    If ntmp = 0 Then
                        If IsInTrans Then AnnullaTrans()
                        dbPM.Close()
                        Throw New NTSException(strError)
                    End If
                    ' A different number or a message means the number was taken. The save is
                    ' abandoned with strError prefixed by "*N*" and et_numdoc set to the returned
                    ' value. For example, a header with 15 and a return of 16 leaves et_numdoc at
                    ' 16 for the caller to retry.
                    If Not ntmp = NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString) Or Not strError = "" Then
                        If IsInTrans Then AnnullaTrans()
                        strError = "*N*" & strError
                        ds.Tables("TESTA").Rows(0).Item("et_numdoc") = ntmp
                        Return False
                    End If
                    ' The paired "U" series is advanced with the same number. Its return value is
                    ' not checked.
                    If ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString = "T" Then ' riaggiorno la numerazione su MI
                        ' NB: Non svuoto la strError prima in quanto ho gia verificato che non si sia verificato un errore prima di entrare qui
                        ntmp = AggNuma(ds.Tables("TESTA").Rows(0).Item("codditt").ToString, _
                                      "U", _
                                      ds.Tables("TESTA").Rows(0).Item("et_serie").ToString, _
                                      NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString), _
                                      NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString), _
                                      False, _
                                      False, _
                                      strError, _
                                      dbPM)
                    End If
                End If

                ' Protocol numbering key: "A", then et_alfpro (blank becomes one space), then
                ' et_nregiva as three digits. Register 2 with no prefix gives "A 002". Unlike the
                ' document number, a different returned value simply replaces et_numprot without
                ' aborting.
                If bAggnumprot Then
                    strtmp = NTSCStr(ds.Tables("TESTA").Rows(0).Item("et_alfpro"))
                    If strtmp = "" Then strtmp = " "
                    ntmp = AggNuma(ds.Tables("TESTA").Rows(0).Item("codditt").ToString, _
                                   "P", _
                                   "A" & strtmp & NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_nregiva")).ToString("000"), _
                                   NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString), _
                                   NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numprot")), _
                                   True, _
                                   False, _
                                   strError, _
                                   dbPM)
                    If ntmp = 0 Then
                        If IsInTrans Then AnnullaTrans()
                        dbPM.Close()
                        Throw New NTSException(strError)
                    End If
                    If ntmp <> NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numprot")) Then
                        ds.Tables("TESTA").Rows(0).Item("et_numprot") = ntmp
                    End If
                End If

                ' Header insert. GetQueryInsertField builds the column list by turning et_ columns
                ' into tm_ columns, with dttmpINSERT supplying the two columns whose names differ.
                ' A result of -1 aborts and throws.
                strSqlInsert = "INSERT INTO " & strTMPRV & " " & GetQueryInsertField(ds.Tables("TESTA"), "tm_", "", "et_", dttmpINSERT)
                strValoriInsert = GetQueryInsertValue(ds.Tables("TESTA"), ds.Tables("TESTA").Rows(0), "tm_", "", "et_")

                i = Execute(strSqlInsert & " VALUES " & strValoriInsert, , dbPM)
                If i = -1 Then
                    If IsInTrans Then AnnullaTrans()
                    dbPM.Close()
                    Throw New NTSException(oApp.Tr(Me, 127791221369687500, "Si è verificato un errore in fase di scrittura testata Documento: Documento non salvato"))
                End If

                ' Header detail goes to the same table name plus "c". It uses the tm_ prefix
                ' directly and no name map, so TESTAC columns must already carry database names.
                strSqlInsert = "INSERT INTO " & strTMPRV & "c " & GetQueryInsertField(ds.Tables("TESTAC"), "tm_", "")
                strValoriInsert = GetQueryInsertValue(ds.Tables("TESTAC"), ds.Tables("TESTAC").Rows(0), "tm_", "")

                i = Execute(strSqlInsert & " VALUES " & strValoriInsert, , dbPM)
                If i = -1 Then
                    If IsInTrans Then AnnullaTrans()
                    dbPM.Close()
                    Throw New NTSException(oApp.Tr(Me, 128656110249687500, "Si è verificato un errore in fase di scrittura testata Documento - dettaglio contropartite: Documento non salvato"))
                End If

                ' The rows are written only after both header tables exist: the warehouse rows
                ' first, then the counterpart rows when bModTCO is set, then the MOVCLA rows. Each
                ' helper's False result ends the save.
                If Not SalvaDocumentoMOVMAG(ds, strState, strError, dttmpINSERT, dbPM) Then Return False

                ' contropartite movmag
                If bModTCO Then
                    If Not SalvaDocumentoMOVMAGTC(ds, strState, strError, dttmpINSERT, dbPM) Then Return False
                End If

                If Not SalvaDocumentoMOVCLA(ds, strState, strError, dttmpINSERT, dbPM) Then Return False

                ' nello stato precedente giro i movimenti anche a produzione e a lav. presso terzi
                If ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString = "T" Then
                    ' preparo la testata di movmag per produzione
                    If Not SalvaDocumentoTestmagIMP(ds, strState, strError, dttmpINSERT, dbPM) Then Return False

                    ' A type "T" document also writes the paired production entries: the header
                    ' prepared by SalvaDocumentoTestmagIMP, then its rows, its counterpart rows
                    ' under bModTCO, and finally the LAVCENT data.
                    If Not SalvaDocumentoMOVMAGIMP(ds, strState, strError, dttmpINSERT, dbPM) Then Return False

                    If bModTCO Then
                        If Not SalvaDocumentoMOVMAGIMPTC(ds, strState, strError, dttmpINSERT, dbPM) Then Return False
                    End If

                    If Not SalvaDocumentoLAVCENT(ds, strState, strError, dbPM) Then Return False

                End If


                '<140>
                With ds.Tables("MOVMATR")
                    ' Iterates backwards because Delete on a newly added row removes it from the
                    ' collection at once. Going forward would skip the row after each removed one.
                    ' Type "T" keeps serial rows of type T or U; other types keep only rows of
                    ' their own type.
                    For i = .Rows.Count - 1 To 0 Step -1
                        With .Rows(i)
                            If ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString = "T" Then
                                If Not (NTSCStr(.Item("mma_tipork")) = "T" Or (NTSCStr(.Item("mma_tipork")) = "U")) Then
                                    .Delete()
                                End If
                            Else
                                If NTSCStr(.Item("mma_tipork")) <> ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString Then
                                    .Delete()
                                End If
                            End If
                        End With
                    Next
                End With
                ' Drops the rows marked for deletion from memory, so SalvaDocumentoMOVMATR sees
                ' only the serial rows that belong to this document.
                ds.Tables("MOVMATR").AcceptChanges()
                If Not SalvaDocumentoMOVMATR(ds, strState, strError, dttmpINSERT, dbPM) Then Return False


                ' aggiorno data ultima modifica
                strSQL = "UPDATE " & strTMPRV & _
                           " SET tm_ultagg = " & CDataOraSQL(System.DateTime.Now.ToString) & _
                           " WHERE" & _
                           " (tm_tipork = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString) & _
                           IIf(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString = "T", " OR tm_tipork = 'U') ", ") ").ToString & _
                           " AND tm_anno = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString) & _
                           " AND tm_serie = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString) & _
                           " AND tm_numdoc = " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString) & _
                           " AND codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString)
                ' Stamps the last-update time after all header and row inserts. For type "T" the
                ' parenthesised OR also stamps the "U" header, for example "(tm_tipork = 'T' OR
                ' tm_tipork = 'U')".
                i = Execute(strSQL, , dbPM)
                If i = -1 Then
                    If IsInTrans Then AnnullaTrans()
                    dbPM.Close()
                    Throw New NTSException(oApp.Tr(Me, 127791221370000000, "Si è verificato un errore in fase aggiornamento data ultimo aggiornamento in testata Documento: Documento non salvato"))
                End If

                ' aggiorno disponibilità giacenza x: bolle-per bolla-prima bolla-doc a valore
                strSQL = "bussp_bsveboll9_faggiorn2 " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString) & _
                            ", " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString) & _
                            ", " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString) & _
                            ", " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString) & _
                            ", 0, " & CDataSQL(dtInizEser) & _
                            ", " & TrovaNdecSuPrzUn(0) & _
                            ", " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString)
                ' Stored procedure called with type, year, series, number, a zero, the
                ' financial-year start and the price decimals from TrovaNdecSuPrzUn(0). It runs
                ' only after the rows are written, and for type "T" it runs a second time for the
                ' "U" document.
                i = Execute(strSQL, , dbPM)
                If i = -1 Then
                    If IsInTrans Then AnnullaTrans()
                    dbPM.Close()
                    Throw New NTSException(oApp.Tr(Me, 128735426945666801, "Si è verificato un errore in fase di inserimento/modifica Documento (bussp_bsveboll9_faggiorn2): Documento non aggiornato"))
                End If
                If ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString = "T" Then
                    ' aggiorno disponibilità giacenza x scarichi collegati: doc a valore
                    strSQL = "bussp_bsveboll9_faggiorn2 " & _
                                "'U', " & _
                                CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString) & _
                                ", " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString) & _
                                ", " & CDblSQL(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString) & _
                                ", 0, " & CDataSQL(dtInizEser) & _
                                ", " & TrovaNdecSuPrzUn(0) & _
                                ", " & CStrSQL(ds.Tables("TESTA").Rows(0).Item("codditt").ToString)
                    i = Execute(strSQL, , dbPM)
                    If i = -1 Then
                        If IsInTrans Then AnnullaTrans()
                        dbPM.Close()
                        Throw New NTSException(oApp.Tr(Me, 127791221370156250, "Si è verificato un errore in fase di inserimento/modifica Documento (bussp_bsveboll9_faggiorn2 - scarichi collegati): Documento non aggiornato"))
                    End If
                End If

                ' Further rows are written only after the stock procedure has run.
                If Not SalvaDocumentoMOVCONA(ds, strState, strError, dttmpINSERT, dbPM) Then Return False

                ' 3.0 CICLO DOC MA MI : aggiorna il num/data documento ordine di trasf.ne su articolo e su movord x contropartita

                If bModTCO And Not (ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString = "A" And ds.Tables("TESTA").Rows(0).Item("et_proforma").ToString = "S") Then ' aggiorno num/data documenti order di trasferimento solo se non è un doc. di clausura proforma 
                    ' Runs only with bModTCO, and not for a type A document with et_proforma "S".
                    ' Article data is updated first, then the order rows. Either failure ends the
                    ' save.
                    If Not AggArtproTC(ds.Tables("TESTA").Rows(0).Item("codditt").ToString, _
                                                        NTSCStr(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString), _
                                                        NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString), _
                                                        NTSCStr(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString), _
                                                        NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString), _
                                                        0, _
                                                        dbPM) Then
                        If IsInTrans Then AnnullaTrans()
                        dbPM.Close()
                        Return False
                    End If
                    If Not AggMovOrdTC(ds.Tables("TESTA").Rows(0).Item("codditt").ToString, _
                                                        NTSCStr(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString), _
                                                        NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString), _
                                                        NTSCStr(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString), _
                                                        NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString), _
                                                        0, _
                                                        dbPM) Then
                        If IsInTrans Then AnnullaTrans()
                        dbPM.Close()
                        Return False
                    Else
                        ' 3.2 Ciclo doc MP MO : aggiorna il num/data documento ordine di trasf.ne su articolo e su movord x contropartita per causali DI di lavoro presso terzi
                        If ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString = "T" Then
                            ' For type "T", the same two updates are repeated for the paired "U"
                            ' document. This happens only after the T-side order update succeeded.
                            If Not AggArtproTC(ds.Tables("TESTA").Rows(0).Item("codditt").ToString, _
                                                                "U", _
                                                                NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString), _
                                                                NTSCStr(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString), _
                                                                NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString), _
                                                                0, _
                                                                dbPM) Then
                                If IsInTrans Then AnnullaTrans()
                                dbPM.Close()
                                Return False
                            End If
                            If Not AggMovOrdTC(ds.Tables("TESTA").Rows(0).Item("codditt").ToString, _
                                                                "U", _
                                                                NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_anno").ToString), _
                                                                NTSCStr(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString), _
                                                                NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numdoc").ToString), _
                                                                0, _
                                                                dbPM) Then
                                If IsInTrans Then AnnullaTrans()
                                dbPM.Close()
                                Return False
                            End If
                        End If
                    End If
                End If

                ' AGGIORNAMENTO MOVMAG DOPO SCRITTURA DOCUMENTO(NUMERAZIONE-DATA-STATUS)
                With ds.Tables("TESTA").Rows(0)
                    ' For this document's rows on warehouses whose tb_flclavo is not blank, each
                    ' row links to itself by copying its own type, year, series, number and line
                    ' into the mm_cl columns. This first pass matches the main causal of type C or
                    ' K.
                    strSQL = "UPDATE " & strMOVMAG & _
                               " SET mm_cltipo = mm_tipork, " & _
                                   "mm_clanno = mm_anno, " & _
                                   "mm_clserie = mm_serie, " & _
                                   "mm_clnum = mm_numdoc, " & _
                                   "mm_clriga = mm_riga " & _
                                   "FROM (" & strMOVMAG & " " & _
                                   "INNER JOIN tabcaum ON " & strMOVMAG & ".mm_causale = tabcaum.tb_codcaum) " & _
                                   "INNER JOIN tabmaga ON " & strMOVMAG & ".codditt = tabmaga.codditt AND " & strMOVMAG & ".mm_magaz = tabmaga.tb_codmaga " & _
                                   "WHERE " & strMOVMAG & ".codditt = " & CStrSQL(.Item("codditt")) & _
                                   " AND " & strMOVMAG & ".mm_tipork = " & CStrSQL(.Item("et_tipork")) & _
                                   " AND " & strMOVMAG & ".mm_anno = " & .Item("et_anno").ToString & _
                                   " AND " & strMOVMAG & ".mm_serie = " & CStrSQL(.Item("et_serie")) & _
                                   " AND " & strMOVMAG & ".mm_numdoc = " & .Item("et_numdoc").ToString & _
                                   " AND tabmaga.tb_flclavo <> ' ' AND (tabcaum.tb_tipcaum = 'C' OR tabcaum.tb_tipcaum = 'K')"

                    ' The count is ignored. Zero matching rows is normal for documents without
                    ' such warehouses.
                    i = Execute(strSQL, , dbPM)

                    ' Second pass on the second causal and warehouse. Only causal type C qualifies
                    ' here, not K.
                    strSQL = "UPDATE " & strMOVMAG & _
                               " SET mm_cltipo = mm_tipork, " & _
                                   "mm_clanno = mm_anno, " & _
                                   "mm_clserie = mm_serie, " & _
                                   "mm_clnum = mm_numdoc, " & _
                                   "mm_clriga = mm_riga " & _
                                   "FROM (" & strMOVMAG & " " & _
                                   "INNER JOIN tabcaum ON " & strMOVMAG & ".mm_causale2 = tabcaum.tb_codcaum) " & _
                                   "INNER JOIN tabmaga ON " & strMOVMAG & ".codditt = tabmaga.codditt AND " & strMOVMAG & ".mm_magaz2 = tabmaga.tb_codmaga " & _
                                   "WHERE " & strMOVMAG & ".codditt = " & CStrSQL(.Item("codditt")) & _
                                   " AND " & strMOVMAG & ".mm_tipork = " & CStrSQL(.Item("et_tipork")) & _
                                   " AND " & strMOVMAG & ".mm_anno = " & .Item("et_anno").ToString & _
                                   " AND " & strMOVMAG & ".mm_serie = " & CStrSQL(.Item("et_serie")) & _
                                   " AND " & strMOVMAG & ".mm_numdoc = " & .Item("et_numdoc").ToString & _
                                   " AND tabmaga.tb_flclavo <> ' ' AND tabcaum.tb_tipcaum = 'C'"

                    i = Execute(strSQL, , dbPM)

                    ' The mm_cv self-links for causal type V are skipped for type W documents.
                    If ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString <> "W" Then

                        ' Same self-link, into the mm_cv columns, for rows whose main causal has
                        ' type V on a warehouse with a non-blank tb_flclavo.
                        strSQL = "UPDATE " & strMOVMAG & _
                                   " SET mm_cvtipo = mm_tipork, " & _
                                       "mm_cvanno = mm_anno, " & _
                                       "mm_cvserie = mm_serie, " & _
                                       "mm_cvnum = mm_numdoc, " & _
                                       "mm_cvriga = mm_riga " & _
                                       "FROM (" & strMOVMAG & " " & _
                                       "INNER JOIN tabcaum ON " & strMOVMAG & ".mm_causale = tabcaum.tb_codcaum) " & _
                                       "INNER JOIN tabmaga ON " & strMOVMAG & ".codditt = tabmaga.codditt AND " & strMOVMAG & ".mm_magaz = tabmaga.tb_codmaga " & _
                                       "WHERE " & strMOVMAG & ".codditt = " & CStrSQL(.Item("codditt")) & _
                                       " AND " & strMOVMAG & ".mm_tipork = " & CStrSQL(.Item("et_tipork")) & _
                                       " AND " & strMOVMAG & ".mm_anno = " & .Item("et_anno").ToString & _
                                       " AND " & strMOVMAG & ".mm_serie = " & CStrSQL(.Item("et_serie")) & _
                                       " AND " & strMOVMAG & ".mm_numdoc = " & .Item("et_numdoc").ToString & _
                                       " AND tabmaga.tb_flclavo <> ' ' AND tabcaum.tb_tipcaum = 'V'"

                        i = Execute(strSQL, , dbPM)

                        ' Repeats the mm_cv self-link using the second causal and the second
                        ' warehouse.
                        strSQL = "UPDATE " & strMOVMAG & _
                                   " SET mm_cvtipo = mm_tipork, " & _
                                       "mm_cvanno = mm_anno, " & _
                                       "mm_cvserie = mm_serie, " & _
                                       "mm_cvnum = mm_numdoc, " & _
                                       "mm_cvriga = mm_riga " & _
                                       "FROM (" & strMOVMAG & " " & _
                                       "INNER JOIN tabcaum ON " & strMOVMAG & ".mm_causale2 = tabcaum.tb_codcaum) " & _
                                       "INNER JOIN tabmaga ON " & strMOVMAG & ".codditt = tabmaga.codditt AND " & strMOVMAG & ".mm_magaz2 = tabmaga.tb_codmaga " & _
                                       "WHERE " & strMOVMAG & ".codditt = " & CStrSQL(.Item("codditt")) & _
                                       " AND " & strMOVMAG & ".mm_tipork = " & CStrSQL(.Item("et_tipork")) & _
                                       " AND " & strMOVMAG & ".mm_anno = " & .Item("et_anno").ToString & _
                                       " AND " & strMOVMAG & ".mm_serie = " & CStrSQL(.Item("et_serie")) & _
                                       " AND " & strMOVMAG & ".mm_numdoc = " & .Item("et_numdoc").ToString & _
                                       " AND tabmaga.tb_flclavo <> ' ' AND tabcaum.tb_tipcaum = 'V'"

                        i = Execute(strSQL, , dbPM)

                    End If
                    '/////////////////////////// AGGIUNGO GESTIONE CONTO TERZI DEPOSITI CC //////////////////////////////////
                    If .Item("et_tipork").ToString = "T" Then
                        ' Only for type "T": rows on warehouses with tb_flclavo C or X, causal
                        ' type P and mm_fase 0 get their own key copied into the mm_cc columns.
                        strSQL = "UPDATE " & strMOVMAG & _
                                   " SET mm_cctipo = mm_tipork, " & _
                                       "mm_ccanno = mm_anno, " & _
                                       "mm_ccserie = mm_serie, " & _
                                       "mm_ccnum = mm_numdoc, " & _
                                       "mm_ccriga = mm_riga " & _
                                       "FROM (" & strMOVMAG & " " & _
                                       "INNER JOIN tabcaum ON " & strMOVMAG & ".mm_causale = tabcaum.tb_codcaum) " & _
                                       "INNER JOIN tabmaga ON " & strMOVMAG & ".codditt = tabmaga.codditt AND " & strMOVMAG & ".mm_magaz = tabmaga.tb_codmaga " & _
                                       "WHERE " & strMOVMAG & ".codditt = " & CStrSQL(.Item("codditt")) & _
                                       " AND " & strMOVMAG & ".mm_tipork = " & CStrSQL(.Item("et_tipork")) & _
                                       " AND " & strMOVMAG & ".mm_anno = " & .Item("et_anno").ToString & _
                                       " AND " & strMOVMAG & ".mm_serie = " & CStrSQL(.Item("et_serie")) & _
                                       " AND " & strMOVMAG & ".mm_numdoc = " & .Item("et_numdoc").ToString & _
                                       " AND (tabmaga.tb_flclavo = 'C' OR tabmaga.tb_flclavo = 'X')" & _
                                       " AND tabcaum.tb_tipcaum = 'P' AND mm_fase = 0"

                        i = Execute(strSQL, , dbPM)
                    End If
                End With


                ' ANAGRAFICA MATRICOLE
                If Not SalvaDocumentoAggiornaAnagraficaMatricole(NTSCStr(ds.Tables("TESTA").Rows(0).Item("codditt").ToString), _
                                                                 NTSCStr(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString), _
                                                                 NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_anno")), _
                                                                 NTSCStr(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString), _
                                                                 NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numdoc")), _
                                                                 dbPM) Then
                    If IsInTrans Then AnnullaTrans()
                    dbPM.Close()
                    Return False
                End If

                ' PICKING
                If ds.Tables.Contains("MOVPIC") = True Then
                    ' MOVPIC is optional in the dataset. Picking rows are saved only when the
                    ' table exists.
                    If Not SalvaDocumentoMOVPIC(ds, strState, strError, dbPM) Then
                        If IsInTrans Then AnnullaTrans()
                        dbPM.Close()
                        Return False
                    End If
                End If

                '---TABELLA SCHETRASP
                If ds.Tables("SCHETRASP").Rows.Count > 0 Then
                    ' Only the first SCHETRASP row is inserted, with its et_ columns renamed to
                    ' sct_, and only when the table has rows.
                    strSqlInsert = "INSERT INTO schetrasp " & GetQueryInsertField(ds.Tables("SCHETRASP"), "sct_", "", "et_")
                    strValoriInsert = GetQueryInsertValue(ds.Tables("SCHETRASP"), ds.Tables("SCHETRASP").Rows(0), "sct_", "", "et_")

                    i = Execute(strSqlInsert & " VALUES " & strValoriInsert, , dbPM)
                    If i = -1 Then
                        If IsInTrans Then AnnullaTrans()
                        dbPM.Close()
                        Throw New NTSException(oApp.Tr(Me, 128988829130475181, "Si è verificato un errore in fase di scrittura schetrasp Documento: Documento non salvato"))
                    End If
                End If


                ' With bCa2, types B, M, Z and T whose et_flfatt is "N" are also written through
                ' ScriviPriana2DaTestmag, using the TTKEYS id captured before the transaction.
                If bCa2 Then

                    Select Case NTSCStr(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString)
                        Case "B", "M", "Z", "T"
                            If NTSCStr(ds.Tables("TESTA").Rows(0).Item("et_flfatt")) = "N" Then ' è una bolla a valore
                                If Not ScriviPriana2DaTestmag(NTSCStr(ds.Tables("TESTA").Rows(0).Item("codditt").ToString), _
                                                              NTSCStr(ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString), _
                                                              NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_anno")), _
                                                              NTSCStr(ds.Tables("TESTA").Rows(0).Item("et_serie").ToString), _
                                                              NTSCInt(ds.Tables("TESTA").Rows(0).Item("et_numdoc")), _
                                                              NTSCStr(ds.Tables("TESTA").Rows(0).Item("et_datdoc")), _
                                                              dbPM, _
                                                              nNewTTKEY, _
                                                              False) Then
                                    Return False
                                End If
                            End If
                        Case Else
                            'niente
                    End Select
                End If

                ' Collaudi sotto controllo qualità
                If Not SalvaDocumentoCOLLAUDI(strState, ds, bModSQ, dbPM) Then Return False

                ' Se NON faccio un doc. di evasione da un DI del ns. lavoro su terzi
                ' Se NON faccio un documento di carico terzista
                ' Se Esiste il DB di NETPRO
                ' --> AGGIORNO LO STATUS DELL'ORDINE 
                If (Not bTerzista And ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString = "T") Or _
                    ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString = "W" Or _
                    strNetProDB = "" Then
                Else
                    ' The empty Then branch skips the update for a type "T" document when
                    ' bTerzista is off, for type W, and when no database name is given. For
                    ' example, T with bTerzista on and a name set does run SalvaOrdineAggNetPro.
                    If Not SalvaOrdineAggNetPro(ds, strState, strNetProDB, strError, dbPM) Then
                        If IsInTrans Then AnnullaTrans()
                        dbPM.Close()
                        Return False
                    End If
                End If

                ' Updates the closing flag of the linked document only when both modules are on,
                ' the type is neither Z nor W, and TESTAC holds a nonzero linked year and number.
                ' The type passed is the header's xx_tipo.
                If bModDII = True And _
                   bCollegaMG_DI = True And _
                   ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString <> "Z" And _
                   ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString <> "W" Then

                    If NTSCInt(ds.Tables("TESTAC").Rows(0).Item("tm_dianno")) <> 0 And _
                       NTSCInt(ds.Tables("TESTAC").Rows(0).Item("tm_dinumero")) <> 0 Then

                        If GestisciFlagChiusura("I", ds.Tables("TESTA").Rows(0).Item("codditt").ToString, ds.Tables("TESTA").Rows(0).Item("xx_tipo").ToString, NTSCInt(ds.Tables("TESTAC").Rows(0).Item("tm_dianno")), NTSCInt(ds.Tables("TESTAC").Rows(0).Item("tm_dinumero")), dbPM) = False Then
                            If IsInTrans Then AnnullaTrans()
                            dbPM.Close()
                            Return False
                        End If

                    End If

                End If

                ' Runs only when the document follows a fictitious invoice and CORPO carries the
                ' xx_rifcorr column that the helper needs.
                If bFatturaFigurativa AndAlso ds.Tables("CORPO").Columns.Contains("xx_rifcorr") Then
                    'se ho una fattura figurativa ed un documento emesso in seguito a fatt. figurativa sulla maga che movimento il documento emesso devo andare
                    'A svuotare il campo riferimento per farlo risultare come "NON VALORIZZATO", 
                    'cosi' facendo sulle elaborazioni non verra' più puntato il documento emesso bensi' il documento 
                    'FIGURATIVO (su valore a zero) che è giusto che risulti come proprietario della giacenza   
                    'se lo trovo sulla maga che movimento.
                    If EvadiDocConFattFigurativa(ds, dbPM) = False Then
                        If IsInTrans Then AnnullaTrans()
                        dbPM.Close()
                        Return False
                    End If
                End If
            End If

            ' Last hook before commit. It runs for deletes and saves alike, and a False result
            ' undoes the whole operation.
            If SalvaDocumentoBeforeChiudiTrans(ds, strState, strError, dbPM) = False Then
                If IsInTrans Then AnnullaTrans()
                dbPM.Close()
                Return False
            End If

            ' Chiudo la Transazione
            ChiudiTrans()

            ' Chiudo il DataBase
            dbPM.Close()

            ' Row states are accepted only after the commit. A failed save leaves the dataset's
            ' pending changes in place for a retry, apart from the MOVMATR cleanup and any number
            ' adjustments made above.
            ds.AcceptChanges()

            Return True

            '<275>
        Catch ex As Exception
            ' Any exception, including the NTSException thrown above, ends here. The transaction
            ' is abandoned, the connection is closed if it was opened, and the error is rewrapped
            ' through GestError.
            If IsInTrans Then AnnullaTrans()
            If Not dbPM Is Nothing Then
                If dbPM.State = ConnectionState.Open Then dbPM.Close()
            End If
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        Finally
            ' Runs on every exit, including the early return of a custom implementation, and gives
            ' back the TTKEYS id captured at the start. Errors here are swallowed so they cannot
            ' replace the method's result or exception.
            If bCa2 Then
                Try
                    ResetTblInstId("TTKEYS", False, nNewTTKEY)
                Catch ex As Exception
                End Try
            End If

        End Try

    End Function

End Class
