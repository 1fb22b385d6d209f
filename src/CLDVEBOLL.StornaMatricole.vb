' Reverses the serial-number registry effects of one stock document when it is saved again or
' deleted. It reads the document header's tipobf and the company setting in tabpecs, and goes on
' only when tb_agganmatr is 'S' and the tb_agganmatrtpbf list is empty or holds that tipobf. It
' then loads the nnmatrics rows reached through keymag and movmatr from the document's lines whose
' causal has tb_carfor or tb_scacli set. For each one it either clears some fields or deletes the
' serial with its anaext row. On save, the in-memory MOVMATR and CORPO tables of ds decide whether
' a serial is still on the document; all SQL runs on the caller's dbConn.
#Region "Imports"

Imports System.Data.Common


#End Region

Partial Public Class CLDVEBOLL
    Inherits CLDMGDOCU

    '---------------------------------------------------------------------------------------
    ' Procedure	: SalvaDocumentoStornaAnagraficaMatricole
    '---------------------------------------------------------------------------------------
    '
    Public Overridable Function SalvaDocumentoStornaAnagraficaMatricole(ByVal strDitta As String, _
                                                                         ByVal strTipork As String, _
                                                                         ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, _
                                                                         ByVal bDelete As Boolean, _
                                                                         ByRef ds As DataSet, _
                                                                         ByRef dbConn As DbConnection) As Boolean
        Dim bAgganmatr As Boolean
        Dim strSQL As String = ""
        Dim rs As New DataTable
        Dim Dc() As DataRow
        Dim Dd() As DataRow
        Dim i As Integer
        Dim bMatricolaTrovata As Boolean = False
        Dim bUpdateEsegui As Boolean = False

        Dim nTipoBF As Integer = 0
        Dim aTipoBF As String()
        Dim k As Integer

        Dim dtrMatricola As DataRow

        Try

            ' Documents of type "W" leave the serial registry untouched, so the function reports
            ' success at once.
            If strTipork = "W" Then Return True

            bAgganmatr = False

            'carico tipobf
            strSQL = "SELECT tm_tipobf FROM testmag WHERE codditt = " & CStrSQL(strDitta) & _
                        " AND tm_tipork = " & CStrSQL(strTipork) & _
                        " AND tm_anno = " & nAnno & _
                        " AND tm_serie = " & CStrSQL(strSerie) & _
                        " AND tm_numdoc = " & lNumdoc

            rs = OpenRecordset(strSQL, , dbConn)
            ' Reads the first row with no count check, so a document missing from testmag raises
            ' an error here, which the Catch wraps.
            nTipoBF = NTSCInt(rs.Rows(0)("tm_tipobf"))
            rs.Clear()
            rs.Dispose()

            'caricamento da tabella
            strSQL = "SELECT tb_agganmatr, tb_agganmatrtpbf FROM tabpecs " & _
                    "WHERE codditt = " & CStrSQL(strDitta) & " AND tb_codpecs = 1 " & _
                    "AND tb_agganmatr = 'S'"

            rs = OpenRecordset(strSQL, , dbConn)

            If rs.Rows.Count > 0 Then
                ' A blank tipobf list means every document type qualifies, as long as tb_agganmatr
                ' is 'S'.
                If NTSCStr(rs.Rows(0)("tb_agganmatrtpbf")).Trim = "" Then
                    bAgganmatr = True
                Else
                    'letto in lista presente in tabella
                    'Verifica se tipobf in lista---------------------------------------------------------
                    aTipoBF = NTSCStr(rs.Rows(0)("tb_agganmatrtpbf")).Trim.Split(";"c)
                    ' The list is split on ";" and each item is compared as an integer. For
                    ' example "1;3" with tipobf 3 matches on the second item; with tipobf 2
                    ' nothing matches and bAgganmatr stays False.
                    For k = 0 To aTipoBF.Length - 1
                        If NTSCInt(aTipoBF(k)) = nTipoBF Then
                            bAgganmatr = True
                            Exit For
                        End If
                    Next
                End If
            End If

            rs.Clear()
            rs.Dispose()

            ' Returning True here leaves all serials as they are but still counts as success for
            ' the caller.
            If Not bAgganmatr Then Return True
            ' impostazione flag storno ********************************************************************
            If Not bDelete Then
                'prende i righi corpo
                Dd = ds.Tables("MOVMATR").Select()
            End If

            ' Only lines whose causal has tb_carfor = 1 or tb_scacli = 1 are returned, and a row
            ' matches nnmatrics on both serial and article. The whole nnmatrics record plus both
            ' flags is loaded, so later branches can test rl_conto and rl_dtacqf.
            strSQL = "SELECT nnmatrics.*, tb_carfor, tb_scacli  FROM ((keymag INNER JOIN movmatr " & _
                     "ON keymag.codditt = movmatr.codditt AND  " & _
                     "keymag.km_tipork = movmatr.mma_tipork AND keymag.km_anno = movmatr.mma_anno AND  " & _
                     "keymag.km_serie = movmatr.mma_serie AND keymag.km_numdoc = movmatr.mma_numdoc AND  " & _
                     "keymag.km_riga = movmatr.mma_riga)  INNER JOIN tabcaum " & _
                     "ON keymag.km_causale = tabcaum.tb_codcaum)  INNER JOIN nnmatrics " & _
                     "ON movmatr.codditt = nnmatrics.codditt AND  " & _
                     "movmatr.mma_matric = nnmatrics.rl_matric AND  keymag.km_codart = nnmatrics.rl_codart  " & _
                     "WHERE keymag.codditt = " & CStrSQL(strDitta) & " AND km_tipork = " & CStrSQL(strTipork) & _
                     " AND km_anno = " & nAnno & " AND km_serie = " & CStrSQL(strSerie) & _
                     " AND km_numdoc = " & lNumdoc & " AND (tb_carfor = 1 OR tb_scacli = 1)"

            rs = OpenRecordset(strSQL, , dbConn)

            For Each dtrMatricola In rs.Rows

                ' bUpdateEsegui starts as True, so a serial is updated rather than deleted unless
                ' a branch below sets it to False.
                bMatricolaTrovata = False
                bUpdateEsegui = True

                If NTSCInt(dtrMatricola("tb_carfor")) = 1 Then
                    ' A nonzero rl_conto means the serial is still tied to an account, so the
                    ' record is kept and only its rl_dtacqf is cleared, whatever the operation.
                    If NTSCInt(dtrMatricola("rl_conto")) <> 0 Then
                        'se valorizzato conto allora qualsiasi sia il movimento devo fare solo update dei campi impostati
                        bUpdateEsegui = True
                    Else
                        ' On deletion a serial with no account is removed outright, because the
                        ' document no longer exists to justify it.
                        If bDelete Then
                            bUpdateEsegui = False
                        Else
                            ' Dd comes from ds's MOVMATR table and is filled only on save, which
                            ' is the only path that reads it.
                            For i = 0 To Dd.Length - 1
                                ' Each MOVMATR line is linked to its CORPO row by line number to
                                ' get the article. For example mma_riga 5 selects "ec_riga = 5",
                                ' and the serial counts as still present only if both serial and
                                ' ec_codart match this record.
                                Dc = ds.Tables("CORPO").Select("ec_riga = " & Dd(i)("mma_riga").ToString)
                                If Dc.Length > 0 Then
                                    If NTSCStr(Dd(i)("mma_matric")) = NTSCStr(dtrMatricola("rl_matric")) And _
                                    NTSCStr(dtrMatricola("rl_codart")) = NTSCStr(Dc(0)("ec_codart")) Then
                                        bMatricolaTrovata = True
                                        Exit For
                                    End If
                                End If
                            Next i
                            ' A serial still on the saved document is updated; one no longer on it
                            ' is deleted.
                            bUpdateEsegui = bMatricolaTrovata
                        End If

                    End If


                    ' Update stamps rl_ultagg with the current time and rl_opnome with the current
                    ' user.
                    If bUpdateEsegui Then
                        'fare update sul record
                        strSQL = "UPDATE nnmatrics SET rl_dtacqf = null, rl_ultagg = " & _
                                CDataOraSQL(Now) & ", rl_opnome = " & CStrSQL(Me.oApp.User.Nome) & _
                                " WHERE codditt = " & CStrSQL(strDitta) & _
                                " AND rl_codart = " & CStrSQL(dtrMatricola("rl_codart")) & _
                                " AND rl_matric = " & CStrSQL(dtrMatricola("rl_matric"))

                        Execute(strSQL, , dbConn)
                    Else

                        ' The registry row and the matching anaext row (type 'M', with zero
                        ' account, destination and lead) are both removed, so no extra data is
                        ' left behind without its serial.
                        strSQL = "DELETE FROM nnmatrics " & _
                                " WHERE codditt = " & CStrSQL(strDitta) & _
                                " AND rl_codart = " & CStrSQL(dtrMatricola("rl_codart")) & _
                                " AND rl_matric = " & CStrSQL(dtrMatricola("rl_matric"))

                        Execute(strSQL, , dbConn)

                        'delete da anaext
                        strSQL = "DELETE FROM anaext WHERE codditt = " & CStrSQL(strDitta) & _
                                " AND ax_conto = 0 AND ax_coddest = 0 AND ax_codlead = 0 AND ax_tipork = 'M'" & _
                                " AND ax_codart = " & CStrSQL(dtrMatricola("rl_codart")) & _
                                " AND ax_matric = " & CStrSQL(dtrMatricola("rl_matric"))
                        Execute(strSQL, , dbConn)
                    End If
                End If

                If NTSCInt(dtrMatricola("tb_scacli")) = 1 Then
                    ' Here a filled rl_dtacqf keeps the record. Its value is the one read by the
                    ' query above, before any update this loop made in the tb_carfor branch.
                    If Not dtrMatricola("rl_dtacqf").Equals(DBNull.Value) Then
                        'se valorizzata data acquisto allora qualsiasi sia il movimento devo fare solo update dei campi impostati
                        bUpdateEsegui = True
                    Else
                        ' Same rule as the tb_carfor branch: on deletion a serial with no purchase
                        ' date is removed.
                        If bDelete Then
                            bUpdateEsegui = False
                        Else
                            ' Same document search as above, deciding between update and delete on
                            ' save.
                            For i = 0 To Dd.Length - 1
                                Dc = ds.Tables("CORPO").Select("ec_riga = " & Dd(i)("mma_riga").ToString)
                                If Dc.Length > 0 Then
                                    If NTSCStr(Dd(i)("mma_matric")) = NTSCStr(dtrMatricola("rl_matric")) And _
                                    NTSCStr(dtrMatricola("rl_codart")) = NTSCStr(Dc(0)("ec_codart")) Then
                                        bMatricolaTrovata = True
                                        Exit For
                                    End If
                                End If
                            Next i
                            bUpdateEsegui = bMatricolaTrovata
                        End If

                    End If


                    ' Clears the release date and the account and destination links while keeping
                    ' the serial itself.
                    If bUpdateEsegui Then
                        'fare update sul record
                        strSQL = "UPDATE nnmatrics SET rl_dtrilascio = null, rl_conto = 0,  " & _
                                "rl_coddest = 0,  " & _
                                "rl_ultagg = " & CDataOraSQL(Now) & ", rl_opnome = " & CStrSQL(Me.oApp.User.Nome) & _
                                " WHERE codditt = " & CStrSQL(strDitta) & _
                                " AND rl_codart = " & CStrSQL(dtrMatricola("rl_codart")) & _
                                " AND rl_matric = " & CStrSQL(dtrMatricola("rl_matric"))

                        Execute(strSQL, , dbConn)
                    Else
                        ' Same paired removal from nnmatrics and anaext as in the tb_carfor
                        ' branch.
                        strSQL = "DELETE FROM nnmatrics " & _
                                " WHERE codditt = " & CStrSQL(strDitta) & _
                                " AND rl_codart = " & CStrSQL(dtrMatricola("rl_codart")) & _
                                " AND rl_matric = " & CStrSQL(dtrMatricola("rl_matric"))

                        Execute(strSQL, , dbConn)

                        'delete da anaext
                        strSQL = "DELETE FROM anaext WHERE codditt = " & CStrSQL(strDitta) & _
                                " AND ax_conto = 0 AND ax_coddest = 0 AND ax_codlead = 0 AND ax_tipork = 'M'" & _
                                " AND ax_codart = " & CStrSQL(dtrMatricola("rl_codart")) & _
                                " AND ax_matric = " & CStrSQL(dtrMatricola("rl_matric"))
                        Execute(strSQL, , dbConn)
                    End If
                End If

            Next

            ' Only the last DataTable is cleared here. The earlier ones were cleared and disposed
            ' right after use.
            rs.Clear()

            ' Success is returned whether or not any serial rows were found.
            Return True

        Catch ex As Exception
            ' Any failure, including a missing header row, is rethrown as NTSException, with the
            ' last SQL text passed to GestError.
            Throw New NTSException(GestError(ex, Me, strSQL, Me.oApp.InfoError))
        End Try

    End Function

End Class
