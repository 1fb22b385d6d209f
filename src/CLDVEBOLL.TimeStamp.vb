' Data-access helpers for document rows. Each builds a SQL string with CStrSQL and plain number
' concatenation, runs it through OpenRecordset, and wraps any failure in an NTSException that
' carries the last query text. Two methods read the 24 quantity slots of a linked order row or
' picking-note row into dttOut and, when a document number is given, add up how much of that
' source row this document already moves. The remaining methods compare stored last-update
' timestamps against the database, either for one header or in batches driven by the rows of
' dttEc, with a tolerance of 3 seconds.
Imports System.Math
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports CL_PARAMENTRI
Imports SytaVan.CLD_PARAMAZI
Imports SytaVan.CLDALLIVE
Imports SytaVan.CLDCLFOR
Imports SytaVan.CLDMULTIMAG
Imports SytaVan.CLDRIGDOCU
Imports SytaVan.CLDMGDOCU


Partial Public Class CLDVEBOLL
    Inherits CLDMGDOCU

    ''' <summary>
    ''' The two result paths are independent. dttOut receives the per-slot quantity still open on
    ''' the order row, and QuaEvasa receives the per-slot sum of mm_qtadis over the rows of this
    ''' document that point to that order row. The method returns True on every path that does not
    ''' throw.
    ''' </summary>
    Public Overridable Function GetQuaevaORDtc(ByVal strDitta As String, ByVal strTipoDoc As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, _
                                                ByVal strTipoDocORD As String, ByVal nAnnoORD As Integer, ByVal strSerieORD As String, ByVal lNumdocORD As Integer, ByVal nRigaORD As Integer, _
                                                ByRef QuaEvasa() As Decimal, ByRef dttOut As DataTable) As Boolean

        'funzione che ritorna la qta evasa da una riga di ordine tramite il dataset dttEc
        'cioe la qta messo in scarico/carico per un determianto ORDINE-RIGA
        Dim strSql As String = ""
        Dim dtbEc As New DataTable
        Dim strTabella As String = ""
        Dim i As Integer = 0

        Try
            'formatto la riga
            If strTipoDoc = "W" Then
                strTabella = "movprb"
                strSql = "SELECT mo_flevapre AS Flevas"
            Else
                strTabella = "movmag"
                strSql = "SELECT mo_flevas AS Flevas"
            End If
            ' For slot 1 and type "W" this builds ", mo_quant01 - mo_quaeva01 - mo_quapre01 as
            ' QuaDiff01". Other types drop the mo_quapre term, so the slot reads quantity minus
            ' evaded.
            For i = 1 To 24
                strSql = strSql & ", mo_quant" & i.ToString("00") & " - mo_quaeva" & i.ToString("00") & _
                        IIf(strTipoDoc = "W", " - mo_quapre" & i.ToString("00"), "").ToString & " as QuaDiff" & i.ToString("00")
            Next i
            ' The inner join on the full six-part key keeps only order rows that also have a
            ' movordtc row. The WHERE clause narrows the result to the single order row named by
            ' the ORD parameters.
            strSql = strSql & " FROM " & _
                            "movord INNER JOIN movordtc ON movordtc.codditt = movord.codditt " & _
                            " AND movordtc.mo_tipork = movord.mo_tipork " & _
                            "AND movordtc.mo_anno = movord.mo_anno  AND movordtc.mo_serie = movord.mo_serie " & _
                            "AND movordtc.mo_numord = movord.mo_numord  AND movordtc.mo_riga = movord.mo_riga " & _
                            " WHERE movord.codditt = " & CStrSQL(strDitta) & _
                            " AND movord.mo_tipork = " & CStrSQL(strTipoDocORD) & _
                            " AND movord.mo_anno = " & nAnnoORD.ToString & _
                            " AND movord.mo_serie = " & CStrSQL(strSerieORD) & _
                            " AND movord.mo_numord = " & lNumdocORD.ToString & _
                            " AND movord.mo_riga = " & nRigaORD.ToString
            ' dttOut is replaced by the new table, so whatever the caller passed in is not filled
            ' in place.
            dttOut = OpenRecordset(strSql)

            ' With lNumdoc equal to 0, no summing is done and QuaEvasa keeps whatever values the
            ' caller put in it.
            If lNumdoc <> 0 Then
                strSql = ""
                For i = 1 To 24
                    strSql = strSql & _
                            ", SUM(mm_qtadis" & i.ToString("00") & ") as QuaEvasa" & i.ToString("00")
                Next i
                'tolgo la prima ","
                strSql = "SELECT" & strSql.Substring(1)
                ' Rows are matched by their order reference fields mm_ortipo through mm_orriga.
                ' Only lines of the current document that were loaded from that order row are
                ' summed.
                strSql = strSql & " FROM " & _
                                strTabella & _
                                " INNER JOIN movmagtc ON " & strTabella & ".codditt = movmagtc.codditt " & _
                                " AND " & strTabella & ".mm_tipork = movmagtc.mm_tipork AND " & strTabella & ".mm_anno = movmagtc.mm_anno " & _
                                " AND " & strTabella & ".mm_serie = movmagtc.mm_serie AND " & strTabella & ".mm_numdoc = movmagtc.mm_numdoc " & _
                                " AND " & strTabella & ".mm_riga = movmagtc.mm_riga  WHERE " & strTabella & ".codditt = " & CStrSQL(strDitta) & _
                                " AND " & strTabella & ".mm_tipork = " & CStrSQL(strTipoDoc) & _
                                " AND " & strTabella & ".mm_anno = " & nAnno.ToString & _
                                " AND " & strTabella & ".mm_serie = " & CStrSQL(strSerie) & _
                                " AND " & strTabella & ".mm_numdoc = " & lNumdoc.ToString & _
                                " AND " & strTabella & ".mm_ortipo = " & CStrSQL(strTipoDocORD) & _
                                " AND " & strTabella & ".mm_oranno = " & nAnnoORD.ToString & _
                                " AND " & strTabella & ".mm_orserie = " & CStrSQL(strSerieORD) & _
                                " AND " & strTabella & ".mm_ornum = " & lNumdocORD.ToString & _
                                " AND " & strTabella & ".mm_orriga = " & nRigaORD.ToString
                dtbEc = OpenRecordset(strSql)
                ' An aggregate with no GROUP BY returns one row even when no line matches. In that
                ' case each QuaEvasa value comes from NTSCDec applied to a NULL sum.
                If dtbEc.Rows.Count > 0 Then
                    For i = 1 To 24
                        ' Slots are written at indexes 1 to 24, so the caller's array needs an
                        ' upper bound of at least 24. Index 0 is not touched.
                        QuaEvasa(i) = NTSCDec(dtbEc.Rows(0)("QuaEvasa" & i.ToString("00")))
                    Next i
                End If
            End If
            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSql, Me.oApp.InfoError))
        Finally
            ' Only the local summing table is cleared here; dttOut stays with the caller.
            dtbEc.Clear()
        End Try

    End Function
    ''' <summary>
    ''' This mirrors GetQuaevaORDtc, but the source row is a picking-note row in movprb. The sum is
    ''' always taken from movmag, whatever strTipoDoc is, and document lines are matched through
    ''' their mm_np reference fields.
    ''' </summary>
    Public Overridable Function GetQuaevaNOTAtc(ByVal strDitta As String, ByVal strTipoDoc As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, _
                                                ByVal strTipoDocNOTA As String, ByVal nAnnoNOTA As Integer, ByVal strSerieNOTA As String, ByVal lNumdocNOTA As Integer, ByVal nRigaNOTA As Integer, _
                                                ByRef QuaEvasa() As Decimal, ByRef dttOut As DataTable) As Boolean

        'funzione che ritorna la qta evasa da una riga di nota di prelievo
        'cioe la qta messo in scarico/carico per una determinata NOTA-RIGA
        Dim strSql As String = ""
        Dim dtbEc As New DataTable
        Dim i As Integer = 0

        Try
            'formatto la riga

            strSql = "SELECT mm_nprflevas"
            For i = 1 To 24
                ' For slot 1 this gives ", mm_quant01 - mm_nprquae01 as QuaDiff01", which is the
                ' note quantity not yet evaded by notes. Unlike the order version, there is no
                ' pre-evaded term.
                strSql = strSql & ", mm_quant" & i.ToString("00") & " - mm_nprquae" & i.ToString("00") & " as QuaDiff" & i.ToString("00")
            Next i
            strSql = strSql & " FROM " & _
                              "movprb INNER JOIN movmagtc ON movprb.codditt = movmagtc.codditt  AND movprb.mm_tipork = movmagtc.mm_tipork" & _
                              " AND movprb.mm_anno = movmagtc.mm_anno  AND movprb.mm_serie = movmagtc.mm_serie AND movprb.mm_numdoc = movmagtc.mm_numdoc " & _
                              " AND movprb.mm_riga = movmagtc.mm_riga  WHERE movprb.codditt = " & CStrSQL(strDitta) & _
                              " AND movprb.mm_tipork = " & CStrSQL(strTipoDocNOTA) & _
                              " AND movprb.mm_anno = " & nAnnoNOTA.ToString & _
                              " AND movprb.mm_serie = " & CStrSQL(strSerieNOTA) & _
                              " AND movprb.mm_numdoc = " & lNumdocNOTA.ToString & _
                              " AND movprb.mm_riga = " & nRigaNOTA.ToString
            ' dttOut holds the note row joined to its movmagtc row, or no rows if either side is
            ' absent.
            dttOut = OpenRecordset(strSql)

            ' A zero document number leaves QuaEvasa unchanged, as in the order version.
            If lNumdoc <> 0 Then
                strSql = ""
                For i = 1 To 24
                    strSql = strSql & _
                            ", SUM(mm_qtadis" & i.ToString("00") & ") as QuaEvasa" & i.ToString("00")
                Next i
                'tolgo la prima ","
                strSql = "SELECT" & strSql.Substring(1)
                strSql = strSql & " FROM " & _
                                    "movmag" & _
                                   " INNER JOIN movmagtc ON movmag.codditt = movmagtc.codditt " & _
                                   " AND movmag.mm_tipork = movmagtc.mm_tipork AND movmag.mm_anno = movmagtc.mm_anno " & _
                                   " AND movmag.mm_serie = movmagtc.mm_serie AND movmag.mm_numdoc = movmagtc.mm_numdoc " & _
                                   " AND movmag.mm_riga = movmagtc.mm_riga  WHERE movmag.codditt = " & CStrSQL(strDitta) & _
                                   " AND movmag.mm_tipork = " & CStrSQL(strTipoDoc) & _
                                   " AND movmag.mm_anno = " & nAnno.ToString & _
                                   " AND movmag.mm_serie = " & CStrSQL(strSerie) & _
                                   " AND movmag.mm_numdoc = " & lNumdoc.ToString & _
                                   " AND movmag.mm_nptipo = " & CStrSQL(strTipoDocNOTA) & _
                                   " AND movmag.mm_npanno = " & nAnnoNOTA.ToString & _
                                   " AND movmag.mm_npserie = " & CStrSQL(strSerieNOTA) & _
                                   " AND movmag.mm_npnum = " & lNumdocNOTA.ToString & _
                                   " AND movmag.mm_npriga = " & nRigaNOTA.ToString
                dtbEc = OpenRecordset(strSql)
                ' The single aggregate row is always present, so this branch runs whenever the
                ' query succeeds.
                If dtbEc.Rows.Count > 0 Then
                    For i = 1 To 24
                        QuaEvasa(i) = NTSCDec(dtbEc.Rows(0)("QuaEvasa" & i.ToString("00")))
                    Next i
                End If
            End If
            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSql, Me.oApp.InfoError))
        Finally
            dtbEc.Clear()
        End Try

    End Function
    ''' <summary>
    ''' The result is the tm_ultagg of one document header, which the caller can compare later to
    ''' detect edits made in the meantime.
    ''' </summary>
    Public Overridable Function GetTimeStampTestmag(ByVal strDitta As String, ByVal strTipoDoc As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer) As Date
        Dim strSQL As String = ""
        Dim DtblTmp As New DataTable
        Dim DataAgg As DateTime

        Try
            ' 01/01/1900 is the value returned when the header does not exist. The batch methods
            ' below treat this same date as "no timestamp".
            DataAgg = NTSCDate(IntSetDate("01/01/1900"))
            ' Type "W" headers are read from testprb and every other type from testmag, matching
            ' the table choice in GetQuaevaORDtc.
            strSQL = "SELECT tm_ultagg FROM " & IIf(strTipoDoc = "W", "testprb", "testmag").ToString & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND tm_tipork = " & CStrSQL(strTipoDoc) & _
                     " AND tm_anno = " & nAnno & _
                     " AND tm_serie = " & CStrSQL(strSerie) & _
                     " AND tm_numdoc = " & lNumdoc
            DtblTmp = OpenRecordset(strSQL)
            ' If several headers matched, only the first row's value would be used. With the full
            ' key in the WHERE clause, at most one is expected.
            If DtblTmp.Rows.Count > 0 Then
                DataAgg = NTSCDate(DtblTmp.Rows(0).Item("tm_ultagg"))
            End If
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, Me.oApp.InfoError))
        End Try

        Return DataAgg
    End Function

    ''' <summary>
    ''' The method returns False as soon as one order row in dttEc carries an xxo_orultagg that
    ''' differs from movord.mo_ultagg by more than 3 seconds, and True otherwise. dttOut must not be
    ''' Nothing on entry, because it is cleared before any query and again in Finally. It is cleared
    ''' and disposed on every exit, so nothing comes back through it.
    ''' </summary>
    Public Overridable Function GetTimeStampTestmagOrdin(ByVal strDitta As String, ByVal dttEc As DataTable, ByRef dttOut As DataTable) As Boolean
        'ricavo dalle tabelle testate gli ultimi aggiornamenti
        Dim strSql As String = ""
        Dim strSelect As String = ""
        Dim strWher As String = ""
        Dim Rows() As DataRow = Nothing
        Dim RowsI() As DataRow = Nothing
        Dim sbSql As New Text.StringBuilder
        Dim c As Integer = 0
        Dim app As Integer = 0
        Dim dtData As Date

        Try
            ' Only rows that reference an order, meaning ec_ornum is greater than 0, take part. An
            ' empty selection returns True at once.
            Rows = dttEc.Select("ec_ornum > 0")
            If Rows.Length = 0 Then
                Return True
            End If

            strSelect = "SELECT mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga, mo_ultagg " & _
                            " FROM movord WHERE codditt = " & CStrSQL(strDitta)
' The conditions are collected in chunks. A chunk is closed when c reaches 50 or at the end of the
' rows, then checked after Tera. app holds the row offset where the next pass starts.
Riesegui:
            For c = 0 To Rows.Length - 1
                If c + app >= Rows.Length Then
                    Exit For
                End If 'sicurezza
                ' Rows without a stored timestamp, whether blank or 01/01/1900, are left out both
                ' when building the query and when comparing.
                If NTSCStr(Rows(c + app)("xxo_orultagg")).Trim <> "" And NTSCDate(Rows(c + app)("xxo_orultagg")) <> New Date(1900, 1, 1) Then
                    ' Each condition ends in ") OR ". The trailing four characters are cut off
                    ' when the WHERE clause is closed.
                    sbSql.Append(vbCrLf & _
                                    "(mo_tipork = " & CStrSQL(Rows(c + app)("ec_ortipo")) & _
                                    " AND mo_anno = " & Rows(c + app)("ec_oranno").ToString & _
                                    " AND mo_serie = " & CStrSQL(Rows(c + app)("ec_orserie")) & _
                                    " AND mo_numord = " & Rows(c + app)("ec_ornum").ToString & _
                                    " AND mo_riga = " & Rows(c + app)("ec_orriga").ToString & _
                                            ") OR ")

                    ' With 120 qualifying rows, the passes cover rows 0–50 (app 0), then 50–100
                    ' (app 50), then 100–119 (app 100). Each pass closes its chunk here, either at
                    ' c = 50 or at the last row.
                    If c = 50 Or c + app = Rows.Length - 1 Then
                        strWher = strSelect & " AND (" & sbSql.ToString.Substring(0, sbSql.Length - 4) & ")"
                        sbSql = New Text.StringBuilder
                        GoTo Tera
                    End If
                End If
            Next c
            ' This is reached only when the loop ends without closing a chunk. No pending
            ' conditions means no row could be compared, so the check passes.
            If sbSql.Length = 0 Then Return True

            strWher = strSelect & " AND (" & sbSql.ToString.Substring(0, sbSql.Length - 4) & ")"
Tera:
            dttOut.Clear()
            ' One query returns the current mo_ultagg of every order row named in the chunk.
            dttOut = OpenRecordset(strWher)

            ' The second loop walks the same offset range as the one that built the chunk, so each
            ' row is looked up in the rows just fetched.
            For c = 0 To Rows.Length - 1
                If c + app >= Rows.Length Then
                    Return True
                End If 'sicurezza
                If NTSCStr(Rows(c + app)("xxo_orultagg")).Trim <> "" And NTSCDate(Rows(c + app)("xxo_orultagg")) <> New Date(1900, 1, 1) Then
                    RowsI = dttOut.Select("mo_tipork = " & CStrSQL(Rows(c + app)("ec_ortipo")) & _
                                            " AND mo_anno = " & Rows(c + app)("ec_oranno").ToString & _
                                            " AND mo_serie = " & CStrSQL(Rows(c + app)("ec_orserie")) & _
                                            " AND mo_numord = " & Rows(c + app)("ec_ornum").ToString & _
                                            " AND mo_riga = " & Rows(c + app)("ec_orriga").ToString)
                    ' An order row that no longer exists in movord produces no match and is not
                    ' counted as a difference.
                    If RowsI.Length > 0 Then
                        dtData = NTSCDate(Rows(c + app)("xxo_orultagg"))
                        Dim Tspan As TimeSpan = dtData.Subtract(NTSCDate(RowsI(0)("mo_ultagg")))
                        ' Example: 10:00:00 stored against 10:00:04 in the database is 4 seconds,
                        ' which returns False. 10:00:02 is within tolerance.
                        If Abs(Tspan.TotalSeconds) > 3 Then Return False
                    End If
                    ' The last row ends the pass, and with it the whole check, returning True
                    ' below.
                    If c + app = Rows.Length - 1 Then Exit For
                    ' Reaching c = 50 with rows still left moves app forward by 50 and starts the
                    ' next chunk from the same position.
                    If c = 50 Then
                        If c + app < Rows.Length - 1 Then
                            app = app + c
                            GoTo Riesegui
                        End If
                    End If
                End If
            Next c
            dttOut.Clear()
            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strWher, Me.oApp.InfoError))
        Finally
            ' Finally runs after every Return, so even the True and False results leave dttOut
            ' cleared and disposed.
            dttOut.Clear()
            dttOut.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' This works the same way as GetTimeStampTestmagOrdin, but for picking-note rows. It selects
    ''' on ec_npnum, uses the xxo_npultagg timestamps, and compares them with movprb.mm_ultagg
    ''' through the mm_ key fields.
    ''' </summary>
    Public Overridable Function GetTimeStampTestmagNotePrel(ByVal strDitta As String, ByVal dttEc As DataTable, ByRef dttOut As DataTable) As Boolean
        'ricavo dalle tabelle testate gli ultimi aggiornamenti
        Dim strSql As String = ""
        Dim strSelect As String = ""
        Dim strWher As String = ""
        Dim Rows() As DataRow = Nothing
        Dim RowsI() As DataRow = Nothing
        Dim sbSql As New Text.StringBuilder
        Dim c As Integer = 0
        Dim app As Integer = 0
        Dim dtData As Date

        Try
            ' Only rows that reference a picking note take part. With none, the method returns
            ' True.
            Rows = dttEc.Select("ec_npnum > 0")
            If Rows.Length = 0 Then
                Return True
            End If

            strSelect = "SELECT mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_ultagg " & _
                            " FROM movprb WHERE codditt = " & CStrSQL(strDitta)
Riesegui:
            For c = 0 To Rows.Length - 1
                If c + app >= Rows.Length Then
                    Exit For
                End If 'sicurezza
                ' Blank values and 01/01/1900 mean the note row's timestamp was never captured, so
                ' the row is skipped.
                If NTSCStr(Rows(c + app)("xxo_npultagg")).Trim <> "" And NTSCDate(Rows(c + app)("xxo_npultagg")) <> New Date(1900, 1, 1) Then
                    sbSql.Append(vbCrLf & _
                                    "(mm_tipork = " & CStrSQL(Rows(c + app)("ec_nptipo")) & _
                                    " AND mm_anno = " & Rows(c + app)("ec_npanno").ToString & _
                                    " AND mm_serie = " & CStrSQL(Rows(c + app)("ec_npserie")) & _
                                    " AND mm_numdoc = " & Rows(c + app)("ec_npnum").ToString & _
                                    " AND mm_riga = " & Rows(c + app)("ec_npriga").ToString & _
                                            ") OR ")

                    ' Chunks are closed at c = 50 or on the last row, with the same row ranges as
                    ' in the order version.
                    If c = 50 Or c + app = Rows.Length - 1 Then
                        strWher = strSelect & " AND (" & sbSql.ToString.Substring(0, sbSql.Length - 4) & ")"
                        sbSql = New Text.StringBuilder
                        GoTo Tera
                    End If
                End If
            Next c
            If sbSql.Length = 0 Then Return True

            strWher = strSelect & " AND (" & sbSql.ToString.Substring(0, sbSql.Length - 4) & ")"
Tera:
            dttOut.Clear()
            dttOut = OpenRecordset(strWher)

            For c = 0 To Rows.Length - 1
                If c + app >= Rows.Length Then
                    Return True
                End If 'sicurezza
                If NTSCStr(Rows(c + app)("xxo_npultagg")).Trim <> "" And NTSCDate(Rows(c + app)("xxo_npultagg")) <> New Date(1900, 1, 1) Then
                    RowsI = dttOut.Select("mm_tipork = " & CStrSQL(Rows(c + app)("ec_nptipo")) & _
                                            " AND mm_anno = " & Rows(c + app)("ec_npanno").ToString & _
                                            " AND mm_serie = " & CStrSQL(Rows(c + app)("ec_npserie")) & _
                                            " AND mm_numdoc = " & Rows(c + app)("ec_npnum").ToString & _
                                            " AND mm_riga = " & Rows(c + app)("ec_npriga").ToString)
                    If RowsI.Length > 0 Then
                        dtData = NTSCDate(Rows(c + app)("xxo_npultagg"))
                        Dim Tspan As TimeSpan = dtData.Subtract(NTSCDate(RowsI(0)("mm_ultagg")))
                        ' A gap of more than 3 seconds between the captured and current mm_ultagg
                        ' stops the check with False.
                        If Abs(Tspan.TotalSeconds) > 3 Then Return False
                    End If
                    If c + app = Rows.Length - 1 Then Exit For
                    If c = 50 Then
                        If c + app < Rows.Length - 1 Then
                            app = app + c
                            GoTo Riesegui
                        End If
                    End If
                End If
            Next c
            dttOut.Clear()
            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strWher, Me.oApp.InfoError))
        Finally
            dttOut.Clear()
            ' Because of this cleanup, callers get no data back through dttOut; only the Boolean
            ' result matters.
            dttOut.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Here the comparison runs on the server. Each condition asks testmag for a header whose
    ''' tm_ultagg differs by more than 3 seconds from the value stored in the row, and Top 1 keeps
    ''' at most one such header. The method returns True on every path that does not throw, so the
    ''' caller must test dttOut.Rows.Count to know whether a difference was found.
    ''' </summary>
    Public Overridable Function GetTimeStampTestmagRicFisc(ByVal strDitta As String, ByVal dttEc As DataTable, ByRef dttOut As DataTable) As Boolean
        'ricavo dalle tabelle testate gli ultimi aggiornamenti
        Dim strSelect As String = ""
        Dim strWher As String = ""
        Dim Rows() As DataRow = Nothing
        Dim sbSql As New Text.StringBuilder
        Dim c As Integer = 0, app As Integer = 0
        Dim count As Integer = 0
        Dim strCondAgg As String = ""

        Try
            ' Rows are chosen on ec_prnum, but the timestamp read below is xxo_orultagg, as the
            ' code stands.
            Rows = dttEc.Select("ec_prnum > 0")
            If Rows.Length = 0 Then
                Return True
            End If

            strSelect = "SELECT Top 1 tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_ultagg " & _
                            " FROM testmag WHERE codditt = " & CStrSQL(strDitta)

            For c = 0 To Rows.Length - 1
                ' Only rows with a non-blank timestamp are counted and added; rows with a blank
                ' value are never checked.
                If NTSCStr(Rows(c)("xxo_orultagg")).Trim <> "" Then
                    count = count + 1
                    ' Dates before 2000, including the 01/01/1900 default, are compared as
                    ' 01/01/2000. This keeps the span that DATEDIFF in seconds must cover small.
                    ' SQL Server raises an overflow error when the result goes past the int range,
                    ' roughly 68 years of seconds.
                    If NTSCDate(Rows(c)("xxo_orultagg")).Year < 2000 Then
                        strCondAgg = CDataOraSQL(NTSCDate(IntSetDate("01/01/2000")))
                    Else
                        strCondAgg = CDataOraSQL(NTSCDate(Rows(c)("xxo_orultagg")))
                    End If

                    ' For a stored 10:00:00, a header with tm_ultagg 10:00:05 gives abs(DATEDIFF)
                    ' = 5, which is greater than 3, so that header is returned.
                    sbSql.Append(vbCrLf & _
                                    "(tm_tipork = " & CStrSQL(Rows(c)("ec_prtipo")) & _
                                    " AND tm_anno = " & Rows(c)("ec_pranno").ToString & _
                                    " AND tm_serie = " & CStrSQL(Rows(c)("ec_prserie")) & _
                                    " AND tm_numdoc = " & Rows(c)("ec_prnum").ToString & _
                                    " AND abs(DATEDIFF ( s, tm_ultagg, " & strCondAgg & ")) > 3) OR ")
                    strCondAgg = ""

                    ' Every 500 conditions form one query. If it finds a differing header, the
                    ' method returns right away with that row in dttOut; otherwise the buffer
                    ' restarts.
                    If count = 500 Then
                        strCondAgg = sbSql.ToString.Substring(0, sbSql.Length - 4)
                        strWher = strSelect & " AND (" & strCondAgg & ")"
                        dttOut = OpenRecordset(strWher)
                        ' These intermediate chunk queries do not go through the overflow retry
                        ' used for the last chunk.
                        If dttOut.Rows.Count > 0 Then Return True

                        count = 0
                        sbSql = New Text.StringBuilder
                        strCondAgg = ""
                    End If
                End If
            Next c

            ' This is reached with nothing pending when no row had a timestamp or the count ended
            ' exactly on a 500 boundary. In the second case, dttOut still holds the last, empty
            ' chunk result.
            If sbSql.Length = 0 Then Return True

            strCondAgg = sbSql.ToString.Substring(0, sbSql.Length - 4)
            strWher = strSelect & " AND (" & strCondAgg & ")"
Retry:
            Try
                ' dttOut ends with either one differing header or no rows.
                dttOut = OpenRecordset(strWher)
            Catch ex As Exception
                ' Only the DATEDIFF overflow message is retried. Any other error is rethrown at
                ' once and wrapped by the outer handler.
                If ex.Message.ToLower.Contains("datediff function resulted in an overflow") Then
                    ' app counts retries, so at most four attempts are made in total before the
                    ' error is rethrown.
                    If app < 3 Then
                        app = app + 1
                        ' A 100 ms pause separates attempts; the same query text is sent again
                        ' unchanged.
                        Threading.Thread.Sleep(100)
                        GoTo Retry
                    Else
                        Throw ex
                    End If
                Else
                    Throw ex
                End If
            End Try

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strWher, Me.oApp.InfoError))
        End Try
    End Function

End Class
