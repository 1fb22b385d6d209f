' Saves a document's header and row tables to the database and keeps task-progress entries in step
' with the document's warehouse movement rows. AggProesebMovmag compares each body row with the
' stored movement row for the same line number. For lines whose task data changed, for stored task
' lines no longer in the body, and for new body lines, it calls AggProesebDaMovmagDao. Each
' SalvaDocumento* writer builds one INSERT column list from a named DataSet table and then
' executes one INSERT per row on the caller's connection. A result of -1 rolls back any open
' transaction, closes the connection and throws.
Imports System.Text

Imports SytaVan.CLN__STD
Imports System.Data.Common

Partial Public Class CLDVEBOLL
	Inherits CLDMGDOCU

  ''' <summary>
  ''' Refreshes task-progress entries for one document by calling AggProesebDaMovmagDao in three
  ''' passes: changed lines, stored task lines missing from the body, and body lines with no stored
  ''' row. strState "D" means deletion: the first pass is skipped and every stored task line is
  ''' refreshed. It returns True or throws an NTSException. On exit the primary key of dttCorpo is
  ''' always cleared again.
  ''' </summary>
  Public Overridable Function AggProesebMovmag(ByRef dbConn As DbConnection, _
                                                ByVal strDitta As String, _
                                                ByVal strTipork As String, _
                                                ByVal nAnno As Integer, _
                                                ByVal strSerie As String, _
                                                ByVal lNumdoc As Integer, _
                                                ByVal strDatdoc As String, _
                                                ByRef dttCorpo As DataTable, _
                                                ByVal strState As String) _
    As Boolean
    Dim strSQL As String = ""
    Dim strJoinMovmagTestmag As String = ""
    Dim dttMovmagTestmag As New DataTable
    Dim strRigaMOVMAG As String = ""
    Dim strRigaMMTRANS As String = ""
    Dim sb As New StringBuilder

    Try
      '----------------  
      If strState = "D" Then
        'Cancellazione 
        strRigaMOVMAG = "'0'"
        ' In delete mode the MOVMAG list holds the marker '0', so the step that removes body lines
        ' from the stored set is skipped. The empty MMTRANS list skips the final pass.
        strRigaMMTRANS = ""
      Else
        'Aggiornamento e inserimento
        For Each objMTRA As DataRow In dttCorpo.Rows
          ' Each body row adds a quoted key of the form 'codditt.tipork.anno.serie.numdoc.riga'
          ' followed by ", ". For example, values D1, B, 5, A, 7, 3 give 'D1.B.5.A.7.3', and the
          ' separator after the last key is trimmed later.
          strRigaMOVMAG = strRigaMOVMAG & _
                          "'" & _
                          objMTRA("codditt").ToString & _
                          "." & _
                          objMTRA("ec_tipork").ToString & _
                          "." & _
                          objMTRA("ec_anno").ToString & _
                          "." & _
                          objMTRA("ec_serie").ToString & _
                          "." & _
                          objMTRA("ec_numdoc").ToString & _
                          "." & _
                          objMTRA("ec_riga").ToString & _
                          "', "

          '-----------------
          strJoinMovmagTestmag = "SELECT tm_datdoc, mm_commeca, mm_tipork, mm_anno, " & _
                                 "mm_serie, mm_numdoc, mm_riga, mm_quant, " & _
                                 " mm_valore, mm_perqta, mm_pmtaskid, mm_pmsalcon, mm_pmqtadis, mm_pmvaldis " & _
                                 " FROM " & strJoinTestmagMovmag & _
                                 " WHERE movmag.codditt = " & CStrSQL(strDitta) & _
                                 " AND mm_tipork = " & CStrSQL(strTipork) & _
                                 " AND mm_anno = " & nAnno.ToString & _
                                 " AND mm_serie = " & CStrSQL(strSerie.ToString) & _
                                 " AND mm_numdoc = " & lNumdoc.ToString & _
                                 " AND mm_riga = " & objMTRA("ec_riga").ToString
          ' Reads the stored movement row, joined to its header for tm_datdoc, that has the same
          ' line number as this body row. The key fields come from the method parameters, not from
          ' the body row.
          dttMovmagTestmag = OpenRecordset(strJoinMovmagTestmag, CLE__APP.DBTIPO.QAPPLIC, dbConn)
          '----------------  
          If dttMovmagTestmag.Rows.Count = 0 Then
            ' A body line with no stored movement row is new. Its key is queued for the MMTRANS
            ' pass at the end, which uses strDatdoc because there is no stored header date.
            strRigaMMTRANS = strRigaMMTRANS & _
                             "'" & _
                             objMTRA("codditt").ToString & _
                             "." & _
                             objMTRA("ec_tipork").ToString & _
                             "." & _
                             objMTRA("ec_anno").ToString & _
                             "." & _
                             objMTRA("ec_serie").ToString & _
                             "." & _
                             objMTRA("ec_numdoc").ToString & _
                             "." & _
                             objMTRA("ec_riga").ToString & _
                             "', "
          End If

          For Each obj As DataRow In dttMovmagTestmag.Rows
            ' The condition fires only when at least one of the seven compared values differs and
            ' at least one side has a nonzero task id. For example, ec_quant 10 against mm_quant 8
            ' with ec_pmtaskid 5 and mm_pmtaskid 0 fires, and only the MMTRANS call below runs.
            ' The operators are And/Or, so every comparison is evaluated.
            If Not ((NTSCInt(objMTRA("ec_commeca")) = NTSCInt(obj("mm_commeca"))) And _
                    (NTSCInt(objMTRA("ec_pmtaskid")) = NTSCInt(obj("mm_pmtaskid"))) And _
                    (NTSCDec(objMTRA("ec_quant")) = NTSCDec(obj("mm_quant"))) And _
                    (NTSCDec(objMTRA("ec_valore")) = NTSCDec(obj("mm_valore"))) And _
                    (NTSCDec(objMTRA("ec_pmvaldis")) = NTSCDec(obj("mm_pmvaldis"))) And _
                    (NTSCStr(objMTRA("ec_pmsalcon")) = NTSCStr(obj("mm_pmsalcon"))) And _
                    (NTSCDec(objMTRA("ec_pmqtadis")) = NTSCDec(obj("mm_pmqtadis"))) _
                   ) And _
                   ((NTSCInt(objMTRA("ec_pmtaskid")) <> 0) Or (NTSCInt(obj("mm_pmtaskid")) <> 0)) Then
              ' If the stored row had a task, its MOVMAG-side progress is refreshed with no body
              ' table. The body side is handled separately below, so a task that moved from one id
              ' to another updates both.
              If NTSCInt(obj("mm_pmtaskid")) <> 0 Then
                'MOVMAG PROESEB
                AggProesebDaMovmagDao(strDitta, 1, "MOVMAG", 0, "PROESEB", 0, strTipork, _
                                         nAnno, strSerie, lNumdoc, NTSCInt(obj("mm_riga")), _
                                         NTSCDate(obj("tm_datdoc")).ToShortDateString, dbConn, Nothing)
              End If
              ' If the body row has a task, the MMTRANS side is refreshed and dttCorpo is passed.
              ' The line number and date still come from the stored row.
              If NTSCInt(objMTRA("ec_pmtaskid")) <> 0 Then
                'MMTRANS PROESEB
                AggProesebDaMovmagDao(strDitta, 0, "MMTRANS", 0, "PROESEB", 0, strTipork, _
                                         nAnno, strSerie, lNumdoc, NTSCInt(obj("mm_riga")), _
                                         NTSCDate(obj("tm_datdoc")).ToShortDateString, dbConn, dttCorpo)
              End If
            End If
          Next
          ' Emptied before the next body row reloads it.
          dttMovmagTestmag.Clear()
        Next
        If strRigaMOVMAG.Length > 0 Then
          ' Drops the trailing ", ". For example, "'a', 'b', " becomes "'a', 'b'".
          strRigaMOVMAG = strRigaMOVMAG.Substring(0, strRigaMOVMAG.Length - 2) 'tolgo l'ultima virgola
        End If
      End If

      'Nota: qui ci vuole la stessa query che ha ricevuto la funzione AggiornaRigheMovMagMMTRANS
      '-----------------
      strJoinMovmagTestmag = "SELECT mm_riga, tm_datdoc" & _
                             " FROM " & strJoinTestmagMovmag & _
                             " WHERE movmag.codditt = " & CStrSQL(strDitta) & _
                             " AND mm_tipork = " & CStrSQL(strTipork) & _
                             " AND mm_anno = " & nAnno.ToString & _
                             " AND mm_serie = " & CStrSQL(strSerie) & _
                             " AND mm_numdoc = " & lNumdoc.ToString & _
                             " AND mm_pmtaskid <> 0"


      ' Loads every stored movement line of the document that has a task, as candidates for the
      ' MOVMAG refresh below.
      dttMovmagTestmag = OpenRecordset(strJoinMovmagTestmag, CLE__APP.DBTIPO.QAPPLIC, dbConn)
      '----------------  
      If strRigaMOVMAG <> "'0'" Then
        'Togliere MOVMAG da cancellazione
        Dim primaryCol(0) As DataColumn
        ' A primary key on ec_riga lets the Select below match by line number. Setting the key
        ' throws if ec_riga holds duplicates or nulls.
        primaryCol(0) = dttCorpo.Columns("ec_riga")
        dttCorpo.PrimaryKey = primaryCol

        For Each objRow As DataRow In dttMovmagTestmag.Rows
          ' A stored task line that is still present in the body was already handled in the first
          ' pass, so it is marked for removal here.
          If dttCorpo.Select("ec_riga = " & objRow("mm_riga").ToString).Length > 0 Then
            objRow.Delete()
          End If
        Next
        ' The key is cleared right after use. The Finally block clears it as well, for the case
        ' where an exception left it set.
        dttCorpo.PrimaryKey = Nothing
        ' AcceptChanges removes the rows marked by Delete, so the loop below sees only stored task
        ' lines that are missing from the body.
        dttMovmagTestmag.AcceptChanges()
      End If

      ' Refreshes MOVMAG-side progress for each remaining stored task line. In delete mode this
      ' covers every stored task line of the document.
      For Each objMOVMAG As DataRow In dttMovmagTestmag.Rows
        'MOVMAG PROESEB
        AggProesebDaMovmagDao(strDitta, 1, "MOVMAG", 0, "PROESEB", 0, strTipork, _
                              nAnno, strSerie, lNumdoc, NTSCInt(objMOVMAG("mm_riga")), _
                              NTSCDate(objMOVMAG("tm_datdoc")).ToShortDateString, dbConn, Nothing)
      Next
      ' The table is cleared and disposed here and again in Finally.
      dttMovmagTestmag.Clear()
      dttMovmagTestmag.Dispose()

      'MMTRANS PROESEB ''''''''''''''''''''''''''''''''''''''''''''''
      If strRigaMMTRANS.Length > 0 Then
        'intialmente ad agosto 2008 era solo questa la query, ora è stata aumentata per contemplare il caso
        'che siano eliminate le presentazioni di magazzino vedere AggiornaRigheMovMagMMTRANS per spiegazione
        strRigaMMTRANS = strRigaMMTRANS.Substring(0, strRigaMMTRANS.Length - 2) 'tolgo l'ultima virgola
        ' Matches body rows that have a task against the queued keys. It rebuilds the same dotted
        ' key in a DataTable filter expression and compares it with the IN list.
        For Each objMMTRANS As DataRow In dttCorpo.Select("ec_pmtaskid <> 0 AND " & _
                                             "(codditt + '.' + ec_tipork + '.' + ec_anno + '.' + " & _
                                             "ec_serie + '.' + ec_numdoc + '.' + ec_riga) " & _
                                             "IN (" & strRigaMMTRANS & ")")
          AggProesebDaMovmagDao(strDitta, 0, "MMTRANS", 0, "PROESEB", 0, strTipork, _
                                nAnno, strSerie, lNumdoc, NTSCInt(objMMTRANS("ec_riga")), _
                                strDatdoc, dbConn, dttCorpo)
        Next
      End If

      Return True

    Catch ex As Exception
      ' Any failure, including ones raised inside the Try, is rethrown as an NTSException built by
      ' GestError with the last movement query text.
      Throw New NTSException(GestError(ex, Me, strJoinMovmagTestmag, Me.oApp.InfoError, "", False))
    Finally
      ' Restores dttCorpo so that callers never receive it with a primary key left set.
      If Not dttCorpo Is Nothing Then dttCorpo.PrimaryKey = Nothing

      'distruggo oggetti
      dttMovmagTestmag.Clear()
      dttMovmagTestmag.Dispose()

    End Try

  End Function

  ''' <summary>
  ''' Sets bGestDateComp to True when counterpart code nControp for the company has a linked anagra
  ''' account with an_accperi 'S'. When bCa is set, a linked anagca account with ac_accperi 'S' also
  ''' counts. Only the first row returned is tested. For example, with bCa False, an_accperi 'N' and
  ''' ac_accperi 'S', the WHERE clause returns no row and the flag stays False. The method returns
  ''' True unless the query fails.
  ''' </summary>
  Public Overridable Function SalvaDocumentoTestDataComp(ByVal strDitta As String, _
                                                         ByVal nControp As Integer, _
                                                         ByVal bCa As Boolean, _
                                                         ByRef bGestDateComp As Boolean) _
      As Boolean

    Dim strSQL As String = ""
    Dim dttCausale As New DataTable

    Try
      bGestDateComp = False
      strSQL = "SELECT an_accperi, ac_accperi FROM (tabcove LEFT JOIN anagra ON tabcove.codditt = anagra.codditt AND tabcove.tb_concove = anagra.an_conto) " & _
               "LEFT JOIN anagca ON tabcove.codditt = anagca.codditt AND tabcove.tb_concova = anagca.ac_conto " & _
               "WHERE tabcove.codditt = " & CStrSQL(strDitta) & " AND tb_codcove = " & nControp & " AND (an_accperi = 'S' " & IIf(bCa, "OR ac_accperi = 'S'", "").ToString & ")"
      ' The query runs with Nothing as the connection rather than a caller connection.
      dttCausale = OpenRecordset(strSQL, CLE__APP.DBTIPO.QAPPLIC, Nothing)
      If dttCausale.Rows.Count > 0 Then
        If dttCausale.Rows(0)("an_accperi").ToString = "S" Or dttCausale.Rows(0)("ac_accperi").ToString = "S" Then
          bGestDateComp = True
        End If
      End If

      Return True
    Catch ex As Exception
      Throw New NTSException(GestError(ex, Me, strSQL, Me.oApp.InfoError, "", False))
    Finally
      dttCausale.Clear()
    End Try
  End Function

  ''' <summary>
  ''' Writes the TESTA header into testmag and the TESTAC header into testmagc as a type "U"
  ''' document. The TESTA copy has its invoice references cleared and et_flfatt set to "N". Each row
  ''' is given AcceptChanges, then edited, turned into INSERT text, and then given RejectChanges.
  ''' This restores the caller's values, so the DataSet is left as it was except that any pending
  ''' edits on those two rows are committed.
  ''' </summary>
  Public Overridable Function SalvaDocumentoTestmagIMP(ByRef ds As DataSet, _
                                                       ByVal strState As String, _
                                                       ByRef strError As String, _
                                                       ByRef dttFieldAlias As DataTable, _
                                                       ByRef dbConn As DbConnection) _
      As Boolean

    Dim strSQLTestmag As String = ""
    Dim strSQLValues As String = ""
    Dim nCountTestmag As Integer = 0

    Try
      ds.Tables("TESTA").Rows(0).AcceptChanges()
      ds.Tables("TESTA").Rows(0)("et_tipork") = "U"
      ds.Tables("TESTA").Rows(0)("et_flfatt") = "N"
      ds.Tables("TESTA").Rows(0)("et_alffat") = " "
      ds.Tables("TESTA").Rows(0)("et_numfat") = 0
      ds.Tables("TESTA").Rows(0)("et_datfat") = System.DBNull.Value
      ds.Tables("TESTA").Rows(0)("et_annfat") = 0
      ds.Tables("TESTA").Rows(0)("et_tiporkfat") = " "

      ' Source columns with prefix et_ are mapped to target prefix tm_, and dttFieldAlias is
      ' passed for column name aliases.
      strSQLTestmag = "INSERT INTO testmag " & Me.GetQueryInsertField(ds.Tables("TESTA"), "tm_", "", "et_", dttFieldAlias)
      strSQLValues = Me.GetQueryInsertValue(ds.Tables("TESTA"), ds.Tables("TESTA").Rows(0), "tm_", "", "et_")

      ds.Tables("TESTA").Rows(0).RejectChanges()

      nCountTestmag = Execute(strSQLTestmag & " VALUES " & strSQLValues, CLE__APP.DBTIPO.QAPPLIC, dbConn)

      ' A result of -1 counts as a failed write. Any open transaction is rolled back and the
      ' connection is closed before throwing. The Catch below wraps the exception again through
      ' GestError.
      If nCountTestmag = -1 Then
        If Me.IsInTrans Then Me.AnnullaTrans()
        dbConn.Close()
        Throw New NTSException(oApp.Tr(Me, _
                                       128523812467798000, _
                                       "Si è verificato un errore in fase di scrittura testata Documento impegno di produzione: Documento non salvato"))
      End If

      ' TESTAC already uses tm_ names, so no source prefix or alias table is passed.
      ds.Tables("TESTAC").Rows(0).AcceptChanges()
      ds.Tables("TESTAC").Rows(0)("tm_tipork") = "U"
      strSQLTestmag = "INSERT INTO testmagc " & Me.GetQueryInsertField(ds.Tables("TESTAC"), "tm_", "")
      strSQLValues = Me.GetQueryInsertValue(ds.Tables("TESTAC"), ds.Tables("TESTAC").Rows(0), "tm_", "")
      ds.Tables("TESTAC").Rows(0).RejectChanges()

      nCountTestmag = Execute(strSQLTestmag & " VALUES " & strSQLValues, CLE__APP.DBTIPO.QAPPLIC, dbConn)
      If nCountTestmag = -1 Then
        If Me.IsInTrans Then Me.AnnullaTrans()
        dbConn.Close()
        Throw New NTSException(oApp.Tr(Me, _
                                       128656111896562500, _
                                       "Si è verificato un errore in fase di scrittura testata Documento scarico a produzione: Documento non salvato"))
      End If

      Return True

    Catch ex As Exception
      Throw New NTSException(GestError(ex, Me, strSQLTestmag, Me.oApp.InfoError, "", False))
    End Try
  End Function

  ''' <summary>
  ''' Inserts every CORPO row into movmag, or into movprb when the header et_tipork is "W". The
  ''' column list is built once from the table, mapping ec_ to tm_-style mm_ names, and a VALUES
  ''' clause is built for each row.
  ''' </summary>
  Public Overridable Function SalvaDocumentoMOVMAG(ByRef ds As DataSet, _
                                                   ByVal strState As String, _
                                                   ByRef strError As String, _
                                                   ByRef dttFieldAlias As DataTable, _
                                                   ByRef dbConn As DbConnection) _
      As Boolean

    Dim strSQLMovmag As String = ""
    Dim strSQLValues As String = ""
    Dim nCount1 As Integer = 0
    Dim nCountMovmag As Integer = 0
    Dim strTable As String = "movmag"

    Try
      If ds.Tables("TESTA").Rows(0)("et_tipork").ToString = "W" Then strTable = "movprb"
      strSQLMovmag = "INSERT INTO " & strTable & " " & _
             Me.GetQueryInsertField(ds.Tables("CORPO"), "mm_", "", "ec_", dttFieldAlias)

      For nCount1 = 0 To ds.Tables("CORPO").Rows.Count - 1
        strSQLValues = Me.GetQueryInsertValue(ds.Tables("CORPO"), ds.Tables("CORPO").Rows(nCount1), "mm_", "", "ec_")
        nCountMovmag = Execute(strSQLMovmag & " VALUES " & strSQLValues, CLE__APP.DBTIPO.QAPPLIC, dbConn)

        If nCountMovmag = -1 Then
          If Me.IsInTrans Then Me.AnnullaTrans()
          dbConn.Close()
          Throw New NTSException(oApp.Tr(Me, _
                                         128735427036032801, _
                                         "Si è verificato un errore in fase di scrittura riga Documento: Documento non salvato"))
        End If
        ' Each row is marked Unchanged only after its INSERT succeeds. If a later row fails,
        ' earlier rows are already accepted while the rest stay pending.
        ds.Tables("CORPO").Rows(nCount1).AcceptChanges()
      Next

      Return True

    Catch ex As Exception
      Throw New NTSException(GestError(ex, Me, strSQLMovmag, Me.oApp.InfoError, "", False))
    End Try
  End Function

  ''' <summary>
  ''' Inserts every MOVMATR row into movmatr using mma_ column names, with no source prefix or
  ''' aliases. It follows the same failure path and per-row AcceptChanges as SalvaDocumentoMOVMAG.
  ''' </summary>
  Public Overridable Function SalvaDocumentoMOVMATR(ByRef ds As DataSet, _
                                                   ByVal strState As String, _
                                                   ByRef strError As String, _
                                                   ByRef dttFieldAlias As DataTable, _
                                                   ByRef dbConn As DbConnection) _
      As Boolean

    Dim strSQLMovmatr As String = ""
    Dim strSQLValues As String = ""
    Dim nCount1 As Integer = 0
    Dim nCountMovmatr As Integer = 0

    Try
      strSQLMovmatr = "INSERT INTO movmatr " & Me.GetQueryInsertField(ds.Tables("MOVMATR"), "mma_", "")

      For nCount1 = 0 To ds.Tables("MOVMATR").Rows.Count - 1
        strSQLValues = Me.GetQueryInsertValue(ds.Tables("MOVMATR"), ds.Tables("MOVMATR").Rows(nCount1), "mma_", "")
        nCountMovmatr = Execute(strSQLMovmatr & " VALUES " & strSQLValues, CLE__APP.DBTIPO.QAPPLIC, dbConn)
        If nCountMovmatr = -1 Then
          If Me.IsInTrans Then Me.AnnullaTrans()
          dbConn.Close()
          Throw New NTSException(oApp.Tr(Me, _
                                         128735427054752801, _
                                         "Si è verificato un errore in fase di scrittura riga matricole: Documento non salvato"))
        End If
        ds.Tables("MOVMATR").Rows(nCount1).AcceptChanges()
      Next

      Return True

    Catch ex As Exception
      Throw New NTSException(GestError(ex, Me, strSQLMovmatr, Me.oApp.InfoError, "", False))
    End Try
  End Function

  ''' <summary>
  ''' Inserts every MOVCLA row into movcla with mc_ column names. It uses the same per-row INSERT,
  ''' failure rollback and AcceptChanges pattern as the other writers.
  ''' </summary>
  Public Overridable Function SalvaDocumentoMOVCLA(ByRef ds As DataSet, _
                                                   ByVal strState As String, _
                                                   ByRef strError As String, _
                                                   ByRef dttFieldAlias As DataTable, _
                                                   ByRef dbConn As DbConnection) _
      As Boolean

    Dim strSQLMovcla As String = ""
    Dim strSQLValues As String = ""
    Dim nCount1 As Integer = 0
    Dim nCountMovcla As Integer = 0

    Try
      strSQLMovcla = "INSERT INTO movcla " & Me.GetQueryInsertField(ds.Tables("MOVCLA"), "mc_", "")

      For nCount1 = 0 To ds.Tables("MOVCLA").Rows.Count - 1
        strSQLValues = Me.GetQueryInsertValue(ds.Tables("MOVCLA"), ds.Tables("MOVCLA").Rows(nCount1), "mc_", "")
        nCountMovcla = Execute(strSQLMovcla & " VALUES " & strSQLValues, CLE__APP.DBTIPO.QAPPLIC, dbConn)
        If nCountMovcla = -1 Then
          If Me.IsInTrans Then Me.AnnullaTrans()
          dbConn.Close()
          Throw New NTSException(oApp.Tr(Me, _
                                         128735427070820801, _
                                         "Si è verificato un errore in fase di scrittura riga movimenti conto lavoro attivo: Documento non salvato"))
        End If
        ds.Tables("MOVCLA").Rows(nCount1).AcceptChanges()
      Next

      Return True

    Catch ex As Exception
      Throw New NTSException(GestError(ex, Me, strSQLMovcla, Me.oApp.InfoError, "", False))
    End Try
  End Function

  ''' <summary>
  ''' Inserts every MOVCONA row into movcona, building column and value lists with the mma_ prefix.
  ''' Failure handling matches the other row writers.
  ''' </summary>
  Public Overridable Function SalvaDocumentoMOVCONA(ByRef ds As DataSet, _
                                                    ByVal strState As String, _
                                                    ByRef strError As String, _
                                                    ByRef dttFieldAlias As DataTable, _
                                                    ByRef dbConn As DbConnection) _
      As Boolean
    Dim strSQLMovcona As String = ""
    Dim strSQLValues As String = ""
    Dim nCount1 As Integer = 0
    Dim nCountMovcona As Integer = 0

    Try
      strSQLMovcona = "INSERT INTO movcona " & Me.GetQueryInsertField(ds.Tables("MOVCONA"), "mma_", "")

      For nCount1 = 0 To ds.Tables("MOVCONA").Rows.Count - 1
        strSQLValues = Me.GetQueryInsertValue(ds.Tables("MOVCONA"), ds.Tables("MOVCONA").Rows(nCount1), "mma_", "")
        nCountMovcona = Execute(strSQLMovcona & " VALUES " & strSQLValues, CLE__APP.DBTIPO.QAPPLIC, dbConn)
        If nCountMovcona = -1 Then
          If Me.IsInTrans Then Me.AnnullaTrans()
          dbConn.Close()
          Throw New NTSException(oApp.Tr(Me, _
                                         127791221369843750, _
                                         "Si è verificato un errore in fase di scrittura riga CONAI: Documento non salvato"))
        End If
        ds.Tables("MOVCONA").Rows(nCount1).AcceptChanges()
      Next

      Return True

    Catch ex As Exception
      Throw New NTSException(GestError(ex, Me, strSQLMovcona, Me.oApp.InfoError, "", False))
    End Try
  End Function

  ''' <summary>
  ''' Inserts every CORPOIMP row into movmag regardless of the header type, mapping ec_ source
  ''' columns to mm_ target columns through dttFieldAlias. This is the row counterpart of
  ''' SalvaDocumentoTestmagIMP.
  ''' </summary>
  Public Overridable Function SalvaDocumentoMOVMAGIMP(ByRef ds As DataSet, _
                                                   ByVal strState As String, _
                                                   ByRef strError As String, _
                                                   ByRef dttFieldAlias As DataTable, _
                                                   ByRef dbConn As DbConnection) _
  As Boolean
    Dim strSQLMovmagIMP As String = ""
    Dim strSQLValues As String = ""
    Dim nCount1 As Integer = 0
    Dim nCountMovmagIMP As Integer = 0

    Try
      strSQLMovmagIMP = "INSERT INTO movmag " & _
                     Me.GetQueryInsertField(ds.Tables("CORPOIMP"), "mm_", "", "ec_", dttFieldAlias)

      For nCount1 = 0 To ds.Tables("CORPOIMP").Rows.Count - 1
        strSQLValues = Me.GetQueryInsertValue(ds.Tables("CORPOIMP"), ds.Tables("CORPOIMP").Rows(nCount1), "mm_", "", "ec_")
        nCountMovmagIMP = Execute(strSQLMovmagIMP & " VALUES " & strSQLValues, CLE__APP.DBTIPO.QAPPLIC, dbConn)

        If nCountMovmagIMP = -1 Then
          If Me.IsInTrans Then Me.AnnullaTrans()
          dbConn.Close()
          Throw New NTSException(oApp.Tr(Me, _
                                         128523786078922000, _
                                         "Si è verificato un errore in fase di scrittura riga Documento impegno di produzione: Documento non salvato"))
        End If
        ds.Tables("CORPOIMP").Rows(nCount1).AcceptChanges()
      Next

      Return True

    Catch ex As Exception
      Throw New NTSException(GestError(ex, Me, strSQLMovmagIMP, Me.oApp.InfoError, "", False))
    End Try
  End Function

  ''' <summary>
  ''' Inserts every LAVCENT row into lavcent with lce_ column names and no alias table. Each row is
  ''' accepted only after its own INSERT succeeds.
  ''' </summary>
  Public Overridable Function SalvaDocumentoLAVCENT(ByRef ds As DataSet, _
                                                   ByVal strState As String, _
                                                   ByRef strError As String, _
                                                   ByRef dbConn As DbConnection) _
  As Boolean

    Dim strSQLLavcent As String = ""
    Dim strSQLValues As String = ""
    Dim nCount1 As Integer = 0
    Dim nCountLavcent As Integer = 0

    Try
      strSQLLavcent = "INSERT INTO lavcent " & _
                     Me.GetQueryInsertField(ds.Tables("LAVCENT"), "lce_", "")

      For nCount1 = 0 To ds.Tables("LAVCENT").Rows.Count - 1
        strSQLValues = Me.GetQueryInsertValue(ds.Tables("LAVCENT"), ds.Tables("LAVCENT").Rows(nCount1), "lce_", "")
        nCountLavcent = Execute(strSQLLavcent & " VALUES " & strSQLValues, CLE__APP.DBTIPO.QAPPLIC, dbConn)

        If nCountLavcent = -1 Then
          If Me.IsInTrans Then Me.AnnullaTrans()
          dbConn.Close()
          Throw New NTSException(oApp.Tr(Me, _
                                         128523787185586000, _
                                         "Si è verificato un errore in fase di scrittura riga LAVORAZIONI: Documento non salvato"))
        End If
        ds.Tables("LAVCENT").Rows(nCount1).AcceptChanges()
      Next

      Return True

    Catch ex As Exception
      Throw New NTSException(GestError(ex, Me, strSQLLavcent, Me.oApp.InfoError, "", False))
    End Try
  End Function

End Class
