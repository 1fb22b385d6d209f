' Checks whether warehouse or production documents and their rows exist, and reads them, by
' building SQL text for the header tables (testmag, or testprb for type "W"), the row tables
' (movmag, movprb) and the numbering table tabnuma. Each query runs through OpenRecordset, and the
' answer comes from the first returned row. The shorter overloads pass fixed defaults to the
' fuller overload. The full overloads of EsisteDoc, GetDatdocLastDoc and GetNregivaPerNumprot
' first offer the call to CheckInvokeCustomFunction, and when it handles the call they return its
' results instead of querying. Every failure is rethrown as SOLNONEXException built by GestError.
Imports System.Data.Common
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports System.Runtime.InteropServices.Marshal

Partial Public Class CLDVEBOLL
    Inherits CLDMGDOCU

    ''' <summary>
    ''' Short form of EsisteDoc: it passes a new DataTable for the ByRef result, so the caller gets
    ''' only the Boolean and the matching row is thrown away.
    ''' </summary>
    Public Overridable Function EsisteDoc(ByVal strDitta As String, ByVal strTipoDoc As String, ByVal nAnno As Integer, _
                                          ByVal strSerie As String, ByVal lNumdoc As Integer) As Boolean
        Dim strSQL As String = ""
        Try
            Return EsisteDoc(strDitta, strTipoDoc, nAnno, strSerie, lNumdoc, New DataTable)
        Catch Err As Exception
            ' Wraps any failure from the full overload through GestError into a SOLNONEXException,
            ' so callers only ever catch that one exception type.
            Throw New SOLNONEXException(GestError(Err, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function


    ''' <summary>
    ''' Returns True when at least one header row matches the company, type group, year, series and
    ''' number; dttTmp receives the query result (zero or one row holding tm_tipork), so callers can
    ''' see which type matched.
    ''' </summary>
    Public Overridable Function EsisteDoc(ByVal strDitta As String, ByVal strTipoDoc As String, ByVal nAnno As Integer, _
                                          ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttTmp As DataTable _
                                          ) As Boolean

        EsisteDoc = False

        Dim strSQL As String = ""
        Dim strTipoFrom As String = ""

        Try
            Dim oOut As Object = Nothing
            ' The list order must match the parameter order, because index 5 (dttTmp) is read back
            ' from it after a custom implementation runs.
            Dim oParam As New ArrayList(New Object() {strDitta, strTipoDoc, nAnno, strSerie, lNumdoc, dttTmp})
            ' When CheckInvokeCustomFunction reports that it handled the call, its result comes
            ' from oOut and the updated table from oParam, and the built-in query below is
            ' skipped.
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), oParam, oOut) Then
                dttTmp = CType(oParam(5), DataTable)
                Return CBool(oOut)
            End If

            'Tipi che possono essere da magazzino o da produzione
            Select Case strTipoDoc
                ' Codes are grouped so that asking for any code in a group matches a document
                ' stored under any code of that group; for example "D" finds documents of type A,
                ' D, E, N or £, while "B" finds only B.
                Case "A", "D", "E", "N", "£"
                    strTipoFrom = "(tm_tipork = 'A' OR tm_tipork = 'D' OR tm_tipork = 'E' OR tm_tipork = 'N' OR tm_tipork = '£')"
                Case "B"
                    strTipoFrom = "tm_tipork = 'B'"
                Case "C"
                    strTipoFrom = "tm_tipork = 'C'"
                Case "M"
                    strTipoFrom = "tm_tipork = 'M'"
                Case "Z"
                    strTipoFrom = "tm_tipork = 'Z'"
                Case "L", "K", "J", "("
                    strTipoFrom = "(tm_tipork = 'L' OR tm_tipork = 'K' OR tm_tipork = 'J' OR tm_tipork = '(')"
                Case "T"
                    strTipoFrom = "tm_tipork = 'T'"
                Case "U"
                    strTipoFrom = "tm_tipork = 'U'"
                Case "W"
                    strTipoFrom = "tm_tipork = 'W'"
                Case "F", "I"
                    strTipoFrom = "(tm_tipork = 'I' OR tm_tipork = 'F')"
                Case "S", "P"
                    strTipoFrom = "(tm_tipork = 'S' OR tm_tipork = 'P')"
            End Select
            'AGGIUNGERE QUI QUALSIASI ALTRO TIPO DOCASSOCIATO!!!
            strSQL &= "SELECT top 1 tm_tipork FROM " & IIf(strTipoDoc = "W", "testprb", "testmag").ToString & _
                                   " WHERE codditt = " & CStrSQL(strDitta) & _
                                   " AND " & strTipoFrom & " AND tm_anno = " & nAnno & _
                                   " AND tm_serie = " & CStrSQL(strSerie) & _
                                   " AND tm_numdoc = " & lNumdoc.ToString
            ' TOP 1 limits the result to one row at most, which is enough because only existence
            ' and a sample type are needed.
            dttTmp = Me.OpenRecordset(strSQL)
            If dttTmp.Rows.Count > 0 Then EsisteDoc = True

            Return EsisteDoc

        Catch Err As Exception
            Throw New SOLNONEXException(GestError(Err, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    '------------------------------------------------------------------------------------------------------
    Public Overridable Function CheckEsist(ByVal strDitta As String, ByVal strTipo As String, ByVal nAnno As Integer, _
                                     ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef bEsiste As Boolean, _
                                     ByRef strTipoRestituito As String) As Boolean

        ' Controlla l'esistenza del documento restituendo il tipo di documento
        ' nel caso sia presente più di un documento con lo stesso numero:

        Dim strSQL As String = ""
        ' The function result is True on every path that returns normally; whether the document
        ' exists is reported through bEsiste, not through the return value.
        CheckEsist = False
        ' A blank series is turned into a single space before the query, so "" is searched as
        ' tm_serie = ' '; EsisteDoc and the other methods pass the series unchanged.
        If strSerie = "" Then strSerie = " "
        Dim strTipoFrom As String = ""
        Dim dttVerifc As New DataTable
        strTipoRestituito = ""
        Dim strCampoSql As String = ""

        Try
            'Tipi che possono essere da magazzino o da produzione
            Select Case strTipo
                Case "A", "D", "E", "N", "£"
                    strTipoFrom = "(tm_tipork = 'A' OR tm_tipork = 'D' OR tm_tipork = 'E' OR tm_tipork = 'N' OR tm_tipork = '£')"
                Case "B"
                    strTipoFrom = "tm_tipork = 'B'"
                Case "C"
                    strTipoFrom = "tm_tipork = 'C'"
                Case "M"
                    strTipoFrom = "tm_tipork = 'M'"
                Case "Z"
                    strTipoFrom = "tm_tipork = 'Z'"
                Case "L", "K", "J", "("
                    strTipoFrom = "(tm_tipork = 'L' OR tm_tipork = 'K' OR tm_tipork = 'J' OR tm_tipork = '(')"
                Case "T"
                    strTipoFrom = "tm_tipork = 'T'"
                Case "U"
                    strTipoFrom = "tm_tipork = 'U'"
                Case "W"
                    strTipoFrom = "tm_tipork = 'W'"
                Case "F", "I"
                    strTipoFrom = "(tm_tipork = 'I' OR tm_tipork = 'F')"
                Case "S", "P"
                    strTipoFrom = "(tm_tipork = 'S' OR tm_tipork = 'P')"

            End Select
            'AGGIUNGERE QUI QUALSIASI ALTRO TIPO DOCASSOCIATO!!!
            strSQL &= "SELECT tm_tipork FROM " & IIf(strTipo = "W", "testprb", "testmag").ToString() & _
                                       " WHERE codditt = " & CStrSQL(strDitta) & _
                                       " AND tm_numdoc = " & lNumdoc & _
                                       " AND tm_anno = " & nAnno & _
                                       " AND tm_serie = '" & strSerie.Replace("'", "''") & "'" & _
                                       " AND " & strTipoFrom
            dttVerifc = Me.OpenRecordset(strSQL)
            If dttVerifc.Rows.Count = 0 Then
                bEsiste = False
                Return True
            Else
                bEsiste = True
                ' No ORDER BY is used, so when several rows of the same type group share the
                ' number (for example both an A and an N), the database alone decides which row
                ' comes first and so which tm_tipork is returned.
                strTipoRestituito = dttVerifc.Rows(0).Item("tm_tipork").ToString()
                Return True
            End If

        Catch Err As Exception
            Throw New SOLNONEXException(GestError(Err, Me, strSQL, oApp.InfoError, "", False))
        Finally
            ' The Finally block clears the table on every path, including after the Return
            ' statements above.
            dttVerifc.Clear()
        End Try


    End Function
    '------------------------------------------------------------------------------------------------------
    Public Overridable Function EsisteMovmagRiga(ByVal strDitta As String, ByVal strTipoDoc As String, _
                                                 ByVal nAnno As Integer, ByVal strSerie As String, _
                                                 ByVal lNumdoc As Integer, ByVal lRiga As Integer) As Boolean
        Dim strSQL As String = ""
        Dim dttTmp As New DataTable
        Try

            ' Unlike the header checks, this uses the exact mm_tipork with no grouping and always
            ' reads movmag, even for type "W".
            strSQL = "SELECT top 1 mm_tipork FROM movmag " & _
                " WHERE codditt = " & CStrSQL(strDitta) & _
                " AND mm_tipork = " & CStrSQL(strTipoDoc) & _
                " AND mm_anno = " & nAnno & _
                " AND mm_serie = " & CStrSQL(strSerie) & _
                " AND mm_numdoc = " & lNumdoc.ToString & _
                " AND mm_riga = " & lRiga.ToString
            dttTmp = Me.OpenRecordset(strSQL)
            ' A single matching row is enough; True means the row number exists in that document.
            If dttTmp.Rows.Count = 0 Then Return False Else Return True

        Catch Err As Exception
            Throw New SOLNONEXException(GestError(Err, Me, strSQL, oApp.InfoError, "", False))
        Finally
            dttTmp.Clear()
        End Try


    End Function


    'Ritorna la data dell'ultimo documento inserito NON a seconda della data, ma a seconda del numdoc
    Public Overridable Function GetDatdocLastDoc(ByVal strDitta As String, ByVal strTipork As String, _
                                                  ByVal nAnno As Integer, ByVal strSerie As String, _
                                                  ByRef strTiporkOut As String) As DateTime

        Try
            ' Passes lNumdoc = -1 so the full overload takes the branch that returns the last
            ' document of the series; the next-document outputs are thrown away.
            Return GetDatdocLastDoc(strDitta, strTipork, nAnno, strSerie, strTiporkOut, -1, "", "")
        Catch Err As Exception
            Throw New SOLNONEXException(GestError(Err, Me, "", oApp.InfoError, "", False))
        End Try

    End Function


    'Ritorna la data dell'ultimo documento inserito NON a seconda della data, ma a seconda del numdoc; in Strdatdoc1 riotrerà
    'anche la data del documento successivo, se esiste
    Public Overridable Function GetDatdocLastDoc(ByVal strDitta As String, ByVal strTipork As String, _
                                                  ByVal nAnno As Integer, ByVal strSerie As String, _
                                                  ByRef strTiporkOut As String, ByVal lNumdoc As Integer, _
                                                  ByRef strDatdocOut1 As String, ByRef strTiporkOut1 As String _
                                                  ) As DateTime

        Dim strSQL As String = ""
        Dim strTipork_In As String = ""
        Dim dttTmp As New DataTable

        Try
            Dim oOut As Object = Nothing
            ' Indices 4, 6 and 7 hold the ByRef outputs and are read back below when a custom
            ' implementation handles the call.
            Dim oParam As New ArrayList(New Object() {strDitta, strTipork, nAnno, _
                                                      strSerie, strTiporkOut, lNumdoc, _
                                                      strDatdocOut1, strTiporkOut1})
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), oParam, oOut) Then

                strTiporkOut = NTSCStr(oParam(4))
                strDatdocOut1 = NTSCStr(oParam(6))
                strTiporkOut1 = NTSCStr(oParam(7))

                Return NTSCDate(oOut)
            End If


            ' Defaults returned when nothing matches: a fixed fallback date from IntSetDate and
            ' empty type and next-date strings, so callers must test for the fallback rather than
            ' for an exception.
            GetDatdocLastDoc = NTSCDate(IntSetDate("01/01/1900"))
            strTiporkOut = ""
            strDatdocOut1 = ""
            strTiporkOut1 = ""

            'Tipi che possono essere da magazzino o da produzione
            strTipork_In = CStrSQL(strTipork)
            ' strTipork_In starts as the single quoted code and is replaced by a comma list for
            ' grouped types, so the IN clause works for both; for example "K" becomes 'L', 'K',
            ' 'J', '(' while "B" stays as the single quoted value.
            Select Case strTipork
                Case "A", "D", "E", "N", "£"
                    strTipork_In = "'A', 'D', 'E', 'N', '£'"
                Case "L", "K", "J", "("
                    strTipork_In = "'L', 'K', 'J', '('"
                Case "F", "I"
                    strTipork_In = "'F', 'I'"
                Case "S", "P"
                    strTipork_In = "'S', 'P'"
            End Select

            ' A negative lNumdoc asks for the highest-numbered document of the series; because
            ' rows are ordered by number, not by date, a document numbered 7 is chosen over number
            ' 5 even when 7 carries the earlier date.
            If lNumdoc < 0 Then
                strSQL = "SELECT TOP 1 tm_datdoc, tm_tipork FROM " & IIf(strTipork = "W", "testprb", "testmag").ToString & " WHERE codditt = " & CStrSQL(strDitta) & _
                                       " AND tm_tipork IN (" & strTipork_In & ") " & _
                                       " AND tm_anno = " & nAnno.ToString & _
                                       " AND tm_serie = " & CStrSQL(strSerie) & _
                                       " ORDER BY tm_numdoc DESC"

                dttTmp = Me.OpenRecordset(strSQL)
                If dttTmp.Rows.Count > 0 Then
                    GetDatdocLastDoc = NTSCDate(dttTmp.Rows(0).Item("tm_datdoc"))
                    strTiporkOut = dttTmp.Rows(0).Item("tm_tipork").ToString
                End If
            Else
                ' With lNumdoc zero or more, the query finds the closest document numbered
                ' strictly below lNumdoc, so the document with number lNumdoc itself is never
                ' returned.
                strSQL = "SELECT TOP 1 tm_datdoc, tm_tipork, tm_numdoc FROM " & IIf(strTipork = "W", "testprb", "testmag").ToString & " WHERE codditt = " & CStrSQL(strDitta) & _
                                       " AND tm_tipork IN (" & strTipork_In & ") AND tm_anno = " & nAnno & _
                                       " AND tm_serie = " & CStrSQL(strSerie) & _
                                       " AND tm_numdoc < " & lNumdoc & " ORDER BY tm_numdoc DESC"

                dttTmp = Me.OpenRecordset(strSQL)
                If dttTmp.Rows.Count > 0 Then
                    GetDatdocLastDoc = NTSCDate(dttTmp.Rows(0).Item("tm_datdoc"))
                    strTiporkOut = NTSCStr(dttTmp.Rows(0).Item("tm_tipork"))
                End If

                ' This rewrite only works while the query above contains exactly " AND tm_numdoc <
                ' " and " ORDER BY tm_numdoc DESC". The rerun searches above lNumdoc with the same
                ' filters in ascending order, so it finds the next document. Example: with numbers
                ' 8, 9, 12 and 15 in the series and lNumdoc = 10, the first query returns document 9
                ' and the rerun returns 12.
                strSQL = strSQL.Replace(" AND tm_numdoc < ", " AND tm_numdoc > ").Replace(" ORDER BY tm_numdoc DESC", " ORDER BY tm_numdoc")
                dttTmp = Me.OpenRecordset(strSQL)
                If dttTmp.Rows.Count > 0 Then
                    ' The next document's date is returned as a string through NTSCStr, while the
                    ' previous document's date is the DateTime result; when there is no next
                    ' document both next-document outputs stay empty.
                    strDatdocOut1 = NTSCStr(dttTmp.Rows(0).Item("tm_datdoc"))
                    strTiporkOut1 = NTSCStr(dttTmp.Rows(0).Item("tm_tipork"))
                End If

            End If

        Catch Err As Exception
            Throw New SOLNONEXException(GestError(Err, Me, strSQL, oApp.InfoError, "", False))
        Finally
            ' Clear and Dispose run on every path, including when a custom implementation returned
            ' early, so dttTmp must not be handed back to the caller.
            dttTmp.Clear()
            dttTmp.Dispose()
        End Try

    End Function



    Public Overridable Function GetNregivaPerNumprot(ByVal strDitta As String, _
                                                     ByVal strSerie As String, _
                                                     ByVal nAnno As Integer) As Integer

        ' Ricerca della numerazione alfanumerica di prenotazione:

        Try
            Dim strAlfpro As String = ""
            ' Short form: the alphanumeric part found in tabnuma is discarded and only the numeric
            ' value is returned.
            Return GetNregivaPerNumprot(strDitta, strSerie, nAnno, strAlfpro)
        Catch Err As Exception
            Throw New SOLNONEXException(GestError(Err, Me, "", oApp.InfoError, "", False))
        End Try

    End Function

    Public Overridable Function GetNregivaPerNumprot(ByVal strDitta As String, _
                                                     ByVal strSerie As String, _
                                                     ByVal nAnno As Integer, _
                                                     ByRef strAlfpro As String) As Integer

        ' Ricerca della numerazione alfanumerica di prenotazione:

        Dim strSQL As String = ""
        Dim dttTmp As New DataTable

        Try
            Dim oOut As Object = Nothing
            Dim oParam As New ArrayList(New Object() {strDitta, strSerie, nAnno, strAlfpro})
            ' If the custom hook handles the call, the alphanumeric output is taken from index 3
            ' of the list and the number from oOut.
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), oParam, oOut) Then
                strAlfpro = NTSCStr(oParam(3))
                Return NTSCInt(oOut)
            End If


            ' Cleared first, so a caller that reuses the variable sees an empty string when no
            ' numbering row exists.
            strAlfpro = ""

            ' Reads the tabnuma row whose tb_numtipo is 'L', whose series matches, and whose
            ' tb_numcodl equals the year, so each year and series combination has its own counter.
            strSQL = "SELECT tb_numval, tb_alfpro FROM tabnuma" & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND tb_numtipo = 'L' AND tb_numserie = " & CStrSQL(strSerie) & _
                     " AND tb_numcodl = " & nAnno

            dttTmp = Me.OpenRecordset(strSQL)
            If dttTmp.Rows.Count > 0 Then
                strAlfpro = NTSCStr(dttTmp.Rows(0).Item("tb_alfpro"))
                Return NTSCInt(dttTmp.Rows(0).Item("tb_numval"))
            End If

            ' Zero means no numbering row was found; a stored value of zero looks the same to the
            ' caller.
            Return 0

        Catch Err As Exception
            Throw New SOLNONEXException(GestError(Err, Me, strSQL, oApp.InfoError, "", False))
        Finally
            dttTmp.Clear()
        End Try

    End Function

    Public Overridable Function GetMovmag(ByVal strDitta As String, ByVal strTipoDoc As String, _
                                          ByVal nAnno As Integer, ByVal strSerie As String, _
                                          ByVal lNumdoc As Integer, ByRef dttOut As DataTable) As Boolean
        Dim strSQL As String = ""
        Dim strTable As String = "movmag"

        Try
            ' Calls the stored procedure bussp_bsveboll_aprimovmag with a first argument of 1 for
            ' type "W" and 0 for every other type, then company, type, year, series, number and a
            ' fixed trailing 0; the procedure alone decides which rows come back.
            strSQL = "bussp_bsveboll_aprimovmag " & IIf(strTipoDoc = "W", 1, 0).ToString & " , " & CStrSQL(strDitta) & _
                                              ", " & CStrSQL(strTipoDoc) & ", " & nAnno & _
                                              ", " & CStrSQL(strSerie) & ", " & lNumdoc.ToString & ", 0"
            dttOut = Me.OpenRecordset(strSQL)
            ' The table is named "MOVMAG" whatever the type, so code that looks the table up by
            ' name finds it the same way for production and warehouse documents.
            dttOut.TableName = "MOVMAG"
            ' Always True when no exception occurs; an empty result still returns True, so callers
            ' must check dttOut.Rows.Count.
            Return (True)

        Catch Err As Exception
            Throw New SOLNONEXException(GestError(Err, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function
    '------------------------------------------------------------------------------------------------------------
    Public Overridable Function GetMovmagRiga(ByVal strDitta As String, ByVal strTipoDoc As String, _
                                             ByVal nAnno As Integer, ByVal strSerie As String, _
                                             ByVal lNumdoc As Integer, ByVal lRiga As Integer, ByRef dttOut As DataTable) As Boolean
        Dim strSQL As String = ""
        Dim strTable As String = "movmag"

        Try
            ' Type "W" reads its rows from movprb and every other type from movmag; both are
            ' queried with the same mm_ column names.
            If strTipoDoc = "W" Then strTable = "movprb"
            ' SELECT * returns every column of the one row that matches the full key, including
            ' the row number lRiga.
            strSQL = "SELECT * FROM " & strTable & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND mm_tipork = " & CStrSQL(strTipoDoc) & _
                     " AND mm_anno = " & nAnno & _
                     " AND mm_serie = " & CStrSQL(strSerie) & _
                     " AND mm_numdoc = " & lNumdoc & _
                     " AND mm_riga = " & lRiga
            dttOut = Me.OpenRecordset(strSQL)
            ' Given the same "MOVMAG" name as in GetMovmag, so a single row and a whole document
            ' can be handled by the same consumer code.
            dttOut.TableName = "MOVMAG"
            Return (True)

        Catch Err As Exception
            Throw New SOLNONEXException(GestError(Err, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

End Class
