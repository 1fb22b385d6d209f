' Loads the production-related parts of a document into DataSets and reports lines whose stored
' flags no longer match their linked records. ApriDocumentoProd fills the caller's DataSet in a
' fixed order: a stored procedure loads MOVMAGIMP, then ApriDocumentoCaricaTimestamp stamps those
' rows with the timestamps and flags of linked movprb and movord rows, then LAVCENT is loaded with
' lookup descriptions and derived time columns, and its lce_flevas is replaced from linked attivit
' rows. ApriDocumentoGetOrdSalcon works on its own and returns the mismatching lines in three
' ByRef tables. Type "W" documents read the movprb family of tables instead of movmag.
Option Strict Off
Option Explicit On

Imports System.Data.Common
Imports CLE__CLDR
Imports SytaVan.CLN__STD
Imports SytaVan.CLDPRZBL

Partial Public Class CLDVEBOLL
    Inherits CLDMGDOCU
    '---------------------------------------------------------------------------------------
    ' Procedure : ApriDocumentoGetOrdSalcon
    ' DateTime  : 02/12/2011 12.45
    '---------------------------------------------------------------------------------------
    Public Overridable Function ApriDocumentoGetOrdSalcon(ByVal strDitta As String, _
                                                    ByVal strTipoDoc As String, _
                                                    ByVal nAnno As Integer, _
                                                    ByVal strSerie As String, _
                                                    ByVal lNumdoc As Integer, _
                                                    ByRef dttOrdOut As DataTable, _
                                                    ByRef dttNotaOut As DataTable, _
                                                    ByRef dttLavcentOut As DataTable) As Boolean

        ' strSQL is declared outside the Try so the catch block can pass the last statement built
        ' to GestError.
        Dim strSQL As String = ""
        Dim strMovmag As String = "movmag"
        Try
            ' Type "W" documents keep their lines in movprb, so every reference to the line table
            ' is built from this variable.
            If strTipoDoc = "W" Then strMovmag = "movprb"

            'movmag
            strSQL = "SELECT " & strMovmag & ".mm_riga, " & strMovmag & ".mm_salcon, MOVORD.mo_flevas " & _
                     " FROM " & strMovmag & _
                            " INNER JOIN MOVORD ON " & strMovmag & ".codditt = MOVORD.codditt " & _
                            " AND " & strMovmag & ".mm_orriga = MOVORD.mo_riga AND " & strMovmag & ".mm_ornum = MOVORD.mo_numord " & _
                            " AND " & strMovmag & ".mm_orserie = MOVORD.mo_serie AND " & strMovmag & ".mm_oranno = MOVORD.mo_anno " & _
                            " AND " & strMovmag & ".mm_ortipo = MOVORD.mo_tipork " & _
                     " WHERE " & strMovmag & ".codditt = " & CStrSQL(strDitta) & _
                            " AND " & strMovmag & ".mm_tipork = " & CStrSQL(strTipoDoc) & _
                            " AND " & strMovmag & ".mm_anno = " & nAnno & _
                            " AND " & strMovmag & ".mm_serie = " & CStrSQL(strSerie) & _
                            " AND " & strMovmag & ".mm_numdoc = " & lNumdoc & _
                            " AND " & strMovmag & ".mm_salcon <> MOVORD.mo_flevas " & _
                     " GROUP BY " & strMovmag & ".mm_riga, " & strMovmag & ".mm_salcon, MOVORD.mo_flevas "

            ' The join matches each line to its order row on company, type, year, series, number
            ' and order line. The GROUP BY has no aggregates, so it only removes duplicate
            ' line/flag combinations. Under standard SQL, a row where either flag is NULL fails
            ' the <> test and is not returned.
            dttOrdOut = OpenRecordset(strSQL)

            ' Only non-"W" documents link lines to movprb through the mm_np* columns, so
            ' dttNotaOut is left as the caller passed it for type "W".
            If Not strTipoDoc = "W" Then
                'nota 
                strSQL = "SELECT MOVMAG.mm_riga, MOVMAG.mm_salcon, movprb.mm_salcon as xx_salcon FROM MOVMAG INNER JOIN movprb ON MOVMAG.codditt = movprb.codditt " & _
                            " AND MOVMAG.mm_npriga = movprb.mm_riga AND MOVMAG.mm_npnum = movprb.mm_numdoc  AND MOVMAG.mm_npserie = movprb.mm_serie AND " & _
                            "MOVMAG.mm_npanno = movprb.mm_anno  AND MOVMAG.mm_nptipo = movprb.mm_tipork " & _
                         " WHERE MOVMAG.codditt = " & CStrSQL(strDitta) & _
                            " AND MOVMAG.mm_tipork = " & CStrSQL(strTipoDoc) & _
                            " AND MOVMAG.mm_anno = " & nAnno & _
                            " AND MOVMAG.mm_serie = " & CStrSQL(strSerie) & _
                            " AND MOVMAG.mm_numdoc = " & lNumdoc & _
                            " AND MOVMAG.mm_salcon <> movprb.mm_salcon " & _
                         " GROUP BY MOVMAG.mm_riga, MOVMAG.mm_salcon, movprb.mm_salcon "

                ' Each row pairs the document line's mm_salcon with the linked movprb line's
                ' mm_salcon, returned as xx_salcon, but only where the two differ.
                dttNotaOut = OpenRecordset(strSQL)
            End If

            ' Only type "T" has lavcent rows tied to attivit phases. For any other type,
            ' dttLavcentOut keeps the caller's value.
            If strTipoDoc = "T" Then
                'Lavcent
                strSQL = "SELECT lavcent.lce_riga, lavcent.lce_rigaa, lavcent.lce_flevas, attivit.at_flevas " & _
                            " FROM lavcent INNER JOIN attivit ON (lavcent.codditt = attivit.codditt) AND " & _
                            " (lavcent.lce_orfase = attivit.at_fase) AND (lavcent.lce_orriga = attivit.at_riga) AND " & _
                            " (lavcent.lce_ornum = attivit.at_numord) AND (lavcent.lce_orserie = attivit.at_serie) AND " & _
                            " (lavcent.lce_oranno = attivit.at_anno) AND (lavcent.lce_ortipo = attivit.at_tipork) " & _
                            " WHERE lavcent.codditt = " & CStrSQL(strDitta) & _
                            " AND lavcent.lce_tipork = " & CStrSQL(strTipoDoc) & _
                            " AND lavcent.lce_anno = " & nAnno & _
                            " AND lavcent.lce_serie = " & CStrSQL(strSerie) & _
                            " AND lavcent.lce_numdoc = " & lNumdoc & _
                            " AND lavcent.lce_flevas <> attivit.at_flevas " & _
                            " GROUP BY lavcent.lce_riga, lavcent.lce_rigaa, lavcent.lce_flevas, attivit.at_flevas "

                ' Rows are keyed by lce_riga plus lce_rigaa, so one document line can yield
                ' several rows with different lce_rigaa values.
                dttLavcentOut = OpenRecordset(strSQL)
            End If

            ' True means the queries ran, not that any mismatches were found. Empty tables are a
            ' normal result.
            Return True
        Catch ex As Exception
            ' Every error is rethrown as NTSException, so callers never see False from this
            ' method.
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try

    End Function


    '---------------------------------------------------------------------------------------
    ' Procedure : ApriDocumentoProd
    ' DateTime  : 23/03/2011 10.00
    '---------------------------------------------------------------------------------------
    Public Overridable Function ApriDocumentoProd(ByVal strDitta As String, _
                                                    ByVal bNew As Boolean, _
                                                    ByVal strTipoDoc As String, _
                                                    ByVal nAnno As Integer, _
                                                    ByVal strSerie As String, _
                                                    ByVal lNumdoc As Integer, _
                                                    ByRef ds As DataSet, _
                                                    ByVal bModTCO As Boolean, _
                                                    ByVal bModPM As Boolean) As Boolean

        ' Kept outside the Try so the SQL text in progress reaches the error handler.
        Dim strSQL As String = ""

        ' Switched to testprb for type "W" but not used afterwards in this method.
        Dim strTestmag As String = "testmag"
        ' Passed to ApriDocumentoCaricaTimestamp, which replaces it with "movmag" because it is
        ' called with type "U".
        Dim strMovmag As String = "movmag"
        ' Holds the attivit flags used to overwrite lce_flevas in the loaded LAVCENT rows.
        Dim dttLavcent As New DataTable
        Dim rwLavcent As DataRow

        Dim rwRilevaz As DataRow

        ' Receives the LAVCENT rows matching each attivit result. It can hold zero, one or several
        ' rows.
        Dim aRowsLavcent() As DataRow = Nothing

        Dim iCount As Integer = 0

        Try

            If strTipoDoc = "W" Then
                'Estrazione TESTPRB
                strTestmag = "testprb"
                strMovmag = "movprb"
            End If

            '-+-+-+-+-+- Ricarica MOVMAG  -+-+-+-+-+-+-+-+-+
            strSQL = "bussp_bsveboll_aprimovmag 0 , " & _
                        CStrSQL(strDitta) & ", " & _
                        CStrSQL(IIf(strTipoDoc = "T", "U", ".")) & ", " & _
                        nAnno & ", " & _
                        CStrSQL(strSerie) & ", " & _
                        IIf(bNew Or strTipoDoc <> "T", -1, lNumdoc).ToString & _
                            ", 0"

            ' The result goes into the MOVMAGIMP table of ds. The timestamp step below writes into
            ' that same table.
            ds = OpenRecordset(strSQL, , "MOVMAGIMP", ds)

            '--- Carica il timestamp aggiornato 
            If Not Me.ApriDocumentoCaricaTimestamp(strDitta, "U", _
                                                    nAnno, strSerie, lNumdoc, _
                                                    ds, strMovmag) Then Return False

            ' The zero columns xx_tempatte through xx_tempesem are placeholders filled by the loop
            ' after the load. Each LEFT JOIN only adds a description, so lavcent rows without a
            ' match still load, with NULL descriptions.
            strSQL = "SELECT lavcent.*, tb_deslavo as xx_codlavo, " & _
                        " 0.0 as xx_tempatte, 0.0 as xx_tempese, " & _
                        " 0.0 as xx_tempattem, 0.0 as xx_tempesem, " & _
                        " tb_magterz as xx_magterz, tb_descent as xx_codcent, " & _
                        " tb_descove as xx_controp, tb_descena as xx_codcena, co_descr1 as xx_commeca, " & _
                        " tb_descfam as xx_codcfam, ar_descr as xx_codart, tb_descope as xx_codcope " & _
                        " FROM (((((((lavcent LEFT JOIN tablavo ON lavcent.codditt = tablavo.codditt AND lavcent.lce_codlavo = tablavo.tb_codlavo) " & _
                        " LEFT JOIN tabcent ON lavcent.codditt = tabcent.codditt AND lavcent.lce_codcent = tabcent.tb_codcent) " & _
                        " LEFT JOIN tabcove ON lavcent.codditt = tabcove.codditt AND lavcent.lce_controp = tabcove.tb_codcove) " & _
                        " LEFT JOIN tabcena ON lavcent.codditt = tabcena.codditt AND lavcent.lce_codcena = tabcena.tb_codcena) " & _
                        " LEFT JOIN tabcfam ON lavcent.codditt = tabcfam.codditt AND lavcent.lce_codcfam = tabcfam.tb_codcfam) " & _
                        " LEFT JOIN artico ON lavcent.codditt = artico.codditt AND lavcent.lce_codart = artico.ar_codart) " & _
                        " LEFT JOIN tabcope ON lavcent.codditt = tabcope.codditt AND lavcent.lce_codcope = tabcope.tb_codcope) " & _
                        " LEFT JOIN commess ON lavcent.codditt = commess.codditt AND lavcent.lce_commeca = commess.co_comme"

            'carico la tabella lavcent con variazioni al flusso di attività 
            '--- lavcent
            strSQL = strSQL & " WHERE lavcent.codditt = " & CStrSQL(strDitta) & " AND lce_tipork = " & "'T'" & " AND lce_anno = " & nAnno & _
                                " AND lce_serie = " & CStrSQL(strSerie)

            ' Uses the same document-number rule as the stored procedure call, so MOVMAGIMP and
            ' LAVCENT describe the same document.
            If bNew Or strTipoDoc <> "T" Then
                strSQL = strSQL & " AND lce_numdoc = " & -1
            Else
                strSQL = strSQL & " AND lce_numdoc = " & lNumdoc
            End If
            ' Ordering by line and sub-line keeps the grid rows in document order.
            strSQL = strSQL & " ORDER BY lce_riga ASC, lce_rigaa ASC "


            ' Loaded under the name LAVCENT. The loop and the Select calls below depend on that
            ' table name.
            ds = OpenRecordset(strSQL, , "LAVCENT", ds)
            'calcolo delle ore minuti in funzione delle ore per i dati presente nei campi hidden
            '------------------------
            For Each rwLavcent In ds.Tables("LAVCENT").Rows
                ' Both stored times pass through NTSCDec before ConvOra100Ora60, so a NULL or
                ' non-numeric field is converted rather than cast directly.
                rwLavcent("xx_tempatte") = ConvOra100Ora60(NTSCDec(rwLavcent("lce_tempatte")))
                rwLavcent("xx_tempese") = ConvOra100Ora60(NTSCDec(rwLavcent("lce_tempese")))
                ' The minute columns are derived from the already converted xx_ columns, so these
                ' two lines must stay after the two above.
                rwLavcent("xx_tempattem") = ConvOra60Minuti(NTSCDec(rwLavcent("xx_tempatte")))
                rwLavcent("xx_tempesem") = ConvOra60Minuti(NTSCDec(rwLavcent("xx_tempese")))
            Next
            '-------------------------

            'cerco se c è flusso lavorazione già inserito -------------
            strSQL = "SELECT lavcent.lce_riga, lavcent.lce_rigaa, at_flevas " & _
                        " FROM lavcent INNER JOIN attivit ON (lavcent.codditt = attivit.codditt) AND " & _
                        " (lavcent.lce_orfase = attivit.at_fase) AND (lavcent.lce_orriga = attivit.at_riga) AND " & _
                        " (lavcent.lce_ornum = attivit.at_numord) AND (lavcent.lce_orserie = attivit.at_serie) AND " & _
                        " (lavcent.lce_oranno = attivit.at_anno) AND (lavcent.lce_ortipo = attivit.at_tipork) " & _
                        " WHERE lavcent.codditt = " & CStrSQL(strDitta) & _
                        " AND lce_tipork = " & "'T'" & _
                        " AND lce_anno = " & nAnno & _
                        " AND lce_serie = " & CStrSQL(strSerie) & _
                        " AND lce_numdoc = " & lNumdoc
            ' The filter uses lNumdoc as given and fixed type "T". Results are matched back to
            ' LAVCENT only by lce_riga and lce_rigaa.
            dttLavcent = Me.OpenRecordset(strSQL)


            For Each rwRilevaz In dttLavcent.Rows

                ' Builds a filter such as "lce_riga = 3 AND lce_rigaa = 1" from the attivit row.
                ' The columns are numeric, so the values are not quoted.
                aRowsLavcent = ds.Tables("LAVCENT").Select("lce_riga = " & rwRilevaz("lce_riga").ToString & _
                                                    " AND lce_rigaa = " & rwRilevaz("lce_rigaa").ToString)
                For iCount = 0 To aRowsLavcent.Length - 1
                    ' Overwrites the stored lce_flevas with the phase's current at_flevas, so the
                    ' loaded rows show the present flow state.
                    aRowsLavcent(iCount)("lce_flevas") = rwRilevaz("at_flevas")
                Next
            Next

            ' Callers get True here. Every failure is thrown, so the only False comes from the
            ' timestamp step.
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try

    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : ApriDocumentoCaricaTimestamp
    ' DateTime  : 01/04/2011 15.33
    '---------------------------------------------------------------------------------------
    Public Overridable Function ApriDocumentoCaricaTimestamp(ByVal strDitta As String, _
                                                                ByVal strTipoDoc As String, _
                                                                ByVal nAnno As Integer, _
                                                                ByVal strSerie As String, _
                                                                ByVal lNumdoc As Integer, _
                                                                ByRef ds As DataSet, _
                                                                ByVal strMovmag As String) As Boolean

        ' Kept outside the Try so GestError receives the statement that failed.
        Dim strSQL As String = ""
        ' Name of the DataSet table whose rows get the timestamps. It changes to MOVMAGIMP for
        ' type "U".
        Dim strTableMovmag As String = "MOVMAG"

        Dim dttTimeStamp As New DataTable
        Dim aRowNewMovmag() As DataRow = Nothing
        Dim iCount As Integer = 0

        Dim rwMovmag As DataRow
        Dim rwMovord As DataRow
        Dim rwTestmag As DataRow

        ' Name of the line column joined to movord.mo_numord. It switches to mm_commen for
        ' pro-forma documents.
        Dim strNumord As String = "mm_ornum"
        ' Name of the key table checked before any timestamps are loaded.
        Dim strKeymag As String = "keymag"

        Try
            ' ApriDocumentoProd calls this with "U". The caller's strMovmag is then replaced, so
            ' the queries read movmag and the writes go to MOVMAGIMP.
            If strTipoDoc = "U" Then
                strTableMovmag = "MOVMAGIMP"
                strMovmag = "movmag"
            End If
            ' Type "W" documents record their keys in keyprb instead of keymag.
            If strTipoDoc = "W" Then strKeymag = "keyprb"

            ' ds must already hold a TESTMAG table, because the indexer returns Nothing for a
            ' missing name and the row count would then throw. With an empty TESTMAG the method
            ' returns True and changes nothing.
            If ds.Tables("TESTMAG").Rows.Count > 0 Then
                ' A pro-forma header (tm_proforma "S", case-insensitive) makes the movord join use
                ' mm_commen. It also stops mm_salcon from being overwritten for types other than
                ' "W".
                If NTSCStr(ds.Tables("TESTMAG").Rows(0)("tm_proforma")).ToUpper = "S" Then strNumord = "mm_commen"
            Else
                Return True
            End If

            '---
            If ds.Tables("MOVMAG").Rows.Count > 0 Then
                ' The key check runs only when MOVMAG has rows. If no key row exists for the
                ' document, the method returns True and no timestamps are copied. If MOVMAG is
                ' empty, the check is skipped.
                strSQL = "SELECT top 1 km_riga FROM " & strKeymag & " WHERE codditt = " & CStrSQL(strDitta) & _
                            " AND km_tipork = " & CStrSQL(strTipoDoc) & _
                            " AND km_anno = " & nAnno & _
                            " AND km_serie = " & CStrSQL(strSerie) & _
                            " AND km_numdoc = " & lNumdoc
                dttTimeStamp = Me.OpenRecordset(strSQL)
                If dttTimeStamp.Rows.Count = 0 Then
                    Return True
                End If
            End If
            ' movprb   timestamp e flevas
            If strTipoDoc <> "W" Then
                ' Finds the movprb line each document line was drawn from, through the mm_np*
                ' columns, and reads its mm_ultagg and mm_nprflevas.
                strSQL = "SELECT " & strMovmag & ".mm_riga, movprb.mm_ultagg, movprb.mm_nprflevas " & _
                                " FROM " & strMovmag & " INNER JOIN movprb ON (" & strMovmag & ".codditt = movprb.codditt) AND (" & _
                                strMovmag & ".mm_npriga = movprb.mm_riga) AND (" & strMovmag & ".mm_npnum = movprb.mm_numdoc) AND (" & _
                                strMovmag & ".mm_npserie = movprb.mm_serie) AND (" & strMovmag & ".mm_npanno = movprb.mm_anno) AND (" & _
                                strMovmag & ".mm_nptipo = movprb.mm_tipork) " & _
                            " WHERE " & strMovmag & ".codditt = " & CStrSQL(strDitta) & _
                                " AND " & strMovmag & ".mm_tipork = " & CStrSQL(strTipoDoc) & _
                                " AND " & strMovmag & ".mm_anno = " & nAnno & _
                                " AND " & strMovmag & ".mm_serie = " & CStrSQL(strSerie) & _
                                " AND " & strMovmag & ".mm_numdoc = " & lNumdoc

                dttTimeStamp = OpenRecordset(strSQL)

                ' A movprb line can link to several document rows with the same mm_riga, so every
                ' matching row is updated.
                For Each rwMovmag In dttTimeStamp.Rows
                    'se gestito più scarichi da prelievi
                    aRowNewMovmag = ds.Tables(strTableMovmag).Select("mm_riga = " & rwMovmag("mm_riga").ToString)

                    For iCount = 0 To aRowNewMovmag.Length - 1
                        ' xxo_npultagg keeps the movprb timestamp alongside the row, next to
                        ' mm_npsalcon taken from mm_nprflevas.
                        aRowNewMovmag(iCount)("xxo_npultagg") = rwMovmag("mm_ultagg")
                        ' carica il flusso lavorazione variato 
                        aRowNewMovmag(iCount)("mm_npsalcon") = rwMovmag("mm_nprflevas")
                    Next iCount
                Next

            End If

            ' movord  timestamp e flevas (ex salcon)
            strSQL = "SELECT " & strMovmag & ".mm_riga, mo_ultagg, mo_flevapre, mo_flevas " & _
                        " FROM " & strMovmag & " INNER JOIN movord ON (" & strMovmag & ".codditt = movord.codditt) AND (" & _
                        strMovmag & ".mm_orriga = movord.mo_riga) AND (" & strMovmag & "." & strNumord & " = movord.mo_numord) AND (" & _
                        strMovmag & ".mm_orserie = movord.mo_serie) AND (" & strMovmag & ".mm_oranno = movord.mo_anno) AND (" & _
                        strMovmag & ".mm_ortipo = movord.mo_tipork) " & _
                    " WHERE " & strMovmag & ".codditt = " & CStrSQL(strDitta) & _
                        " AND " & strMovmag & ".mm_tipork = " & CStrSQL(strTipoDoc) & _
                        " AND " & strMovmag & ".mm_anno = " & nAnno & _
                        " AND " & strMovmag & ".mm_serie = " & CStrSQL(strSerie) & _
                        " AND " & strMovmag & ".mm_numdoc = " & lNumdoc

            ' Each document line with a linked order row returns that row's timestamp and both
            ' flags, mo_flevapre and mo_flevas.
            dttTimeStamp = OpenRecordset(strSQL)

            For Each rwMovord In dttTimeStamp.Rows
                'se gestito più scarichi da prelievi
                aRowNewMovmag = ds.Tables(strTableMovmag).Select("mm_riga = " & rwMovord("mm_riga").ToString)

                For iCount = 0 To aRowNewMovmag.Length - 1
                    ' The movord timestamp goes into xxo_orultagg for every matching row, whatever
                    ' the document type.
                    aRowNewMovmag(iCount)("xxo_orultagg") = rwMovord("mo_ultagg")

                    ' For type "W", mm_salcon takes mo_flevapre; for other types it takes
                    ' mo_flevas. The value is stored as text through ToString.
                    If strTipoDoc = "W" Then
                        '--- inserito il controllo 20201022
                        aRowNewMovmag(iCount)("mm_salcon") = rwMovord("mo_flevapre").ToString  'mm_orsalcon torna comodo mm_nprflevas è utile solo al carico
                    Else
                        ' For pro-forma documents mm_salcon is left as loaded, and only the
                        ' timestamp is copied.
                        If strNumord = "mm_commen" Then
                        Else
                            ' carica il flusso lavorazione originale
                            aRowNewMovmag(iCount)("mm_salcon") = rwMovord("mo_flevas").ToString
                        End If
                    End If
                Next iCount
            Next

            ' Inventory documents (type "I") reach the header through the mm_pr* columns. They
            ' store its tm_ultagg in xxo_orultagg, which replaces the movord value written above
            ' for the same rows.
            If strTipoDoc = "I" Then
                ' timestamp testmag x inventario
                strSQL = "SELECT " & strMovmag & ".mm_riga, testmag.tm_ultagg " & _
                            " FROM " & strMovmag & " INNER JOIN testmag ON (" & strMovmag & ".codditt = testmag.codditt) AND (" & _
                            strMovmag & ".mm_prnum = testmag.tm_numdoc) AND (" & strMovmag & ".mm_prserie = testmag.tm_serie) AND (" & _
                            strMovmag & ".mm_pranno = testmag.tm_anno) AND (" & strMovmag & ".mm_prtipo = testmag.tm_tipork) " & _
                        " WHERE " & strMovmag & ".codditt = " & CStrSQL(strDitta) & _
                            " AND " & strMovmag & ".mm_tipork = " & CStrSQL(strTipoDoc) & _
                            " AND " & strMovmag & ".mm_anno = " & nAnno & _
                            " AND " & strMovmag & ".mm_serie = " & CStrSQL(strSerie) & _
                            " AND " & strMovmag & ".mm_numdoc = " & lNumdoc

                dttTimeStamp = OpenRecordset(strSQL)
                For Each rwTestmag In dttTimeStamp.Rows
                    ' The fixed name MOVMAG here matches strTableMovmag, since that variable
                    ' changes only for type "U".
                    aRowNewMovmag = ds.Tables("MOVMAG").Select("mm_riga = " & rwTestmag("mm_riga").ToString)

                    For iCount = 0 To aRowNewMovmag.Length - 1
                        ' campi di appoggio TS testata x ritornarli al carico
                        aRowNewMovmag(iCount)("xxo_orultagg") = rwTestmag("tm_ultagg")
                    Next iCount
                Next
            End If

            ' True is returned whether or not any rows were matched. Errors are thrown rather than
            ' returned.
            Return True

        Catch ex As Exception

            ' The NTSException carries the SQL text of the step that failed, so the failing query
            ' can be identified.
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try

    End Function

End Class
