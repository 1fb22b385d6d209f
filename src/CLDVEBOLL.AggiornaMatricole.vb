' Brings the serial-number registry table nnmatrics into line with a document that has already
' been saved, and gives callers a chain of DeleteDoc overloads.
' SalvaDocumentoAggiornaAnagraficaMatricole first reads the document's tm_tipobf and the tabpecs
' settings to decide whether to act. It then walks every serial-number movement whose causal flags
' tb_scacli or tb_carfor are set, updating or inserting the matching nnmatrics row; each new
' registry row also ensures a tabaext 'M' row and an anaext row. Every DeleteDoc overload fills
' the parameters it lacks with fixed defaults and ends in the fifteen-argument overload, and all
' but the shortest first offer the call to CheckInvokeCustomFunction.
Imports System.Data.Common
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP

Partial Public Class CLDVEBOLL : Inherits CLDMGDOCU

#Region "Classe entità documenti Vendita e Acquisto"

#Region "Metodi Documento Vendita e Acquisto"

    ''' <summary>
    ''' Returns True both when it skips and when it finishes, and throws NTSException on any
    ''' failure, so callers never see False from this method. Every read and write goes through the
    ''' caller's dbConn, which means any transaction on that connection covers the registry changes
    ''' too. The five key parameters identify one testmag header that must already exist.
    ''' </summary>
    Public Overridable Function SalvaDocumentoAggiornaAnagraficaMatricole(ByVal strDitta As String, _
                                                                    ByVal strTipork As String, _
                                                                    ByVal nAnno As Integer, _
                                                                    ByVal strSerie As String, _
                                                                    ByVal lNumdoc As Integer, _
                                                                    ByRef dbConn As DbConnection) As Boolean
        ' i is shared by the tipobf split loop and by the padding loops that build the tabaext and
        ' anaext INSERTs.
        Dim i As Integer = 0
        ' strSQL always holds the last statement built, so the Catch block can pass it to
        ' GestError together with the error.
        Dim strSQL As String = ""
        Dim dtr As DataRow
        Dim bAgganmatr As Boolean = False
        ' dtTemp is disposed and then replaced by a fresh table from OpenRecordset several times,
        ' and the Finally block clears whichever one it holds last.
        Dim dtTemp As New DataTable
        Dim dtMovMag As New DataTable
        Dim dtNNMatricsCarico As New DataTable
        Dim strField As String = ""
        Dim strFieldTabAext As String = ""
        Dim strFieldAnaext As String = ""
        ' nTipoOperazione holds the document's tm_tipobf value, which is matched against the
        ' tb_agganmatrtpbf list below.
        Dim nTipoOperazione As Integer = 0
        Dim arrStr() As String

        Try
            ' Documents of type "W" never touch the registry. The Finally block still runs on this
            ' early return.
            If strTipork = "W" Then Return True
            ' Reads the operation type from the document header. The method assumes the header row
            ' exists: with no row, Rows(0) throws and the error leaves as an NTSException.
            strSQL = "SELECT tm_tipobf FROM testmag " & _
                    "WHERE codditt = " & CStrSQL(strDitta) & " AND " & _
                    "tm_tipork = " & CStrSQL(strTipork) & " AND " & _
                    "tm_anno = " & nAnno & " AND " & _
                    "tm_serie = " & CStrSQL(strSerie) & " AND " & _
                    "tm_numdoc = " & lNumdoc
            dtTemp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)
            nTipoOperazione = NTSCInt(dtTemp.Rows(0).Item("tm_tipobf"))
            dtTemp.Clear()
            dtTemp.Dispose()

            ' SE NECESSARIO AGGIORNO LE ANAGRAFICHE DELLE MATRICOLE
            strSQL = "SELECT tb_agganmatr, tb_agganmatrtpbf" & _
                     " FROM tabpecs" & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND tb_codpecs = 1" & _
                     " AND tb_agganmatr = 'S'"
            dtTemp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)
            ' The settings row only matches when tb_agganmatr = 'S'. With no row,
            ' bAgganmatr stays False and the method returns True at the next check without
            ' writing anything.
            If dtTemp.Rows.Count > 0 Then
                ' A blank tb_agganmatrtpbf means the update applies to every operation type.
                ' Otherwise it is a semicolon-separated list of allowed tm_tipobf values.
                If NTSCStr(dtTemp.Rows(0).Item("tb_agganmatrtpbf")).Trim = "" Then
                    bAgganmatr = True
                Else
                    ' Example: "1;3" splits into {"1","3"}. With tm_tipobf 3, the second item
                    ' matches, bAgganmatr becomes True and the loop stops early. With tm_tipobf 2,
                    ' nothing matches and the method returns at the next check.
                    arrStr = NTSCStr(dtTemp.Rows(0).Item("tb_agganmatrtpbf")).Trim.Split(";"c)
                    For i = 0 To arrStr.Length - 1
                        If NTSCInt(arrStr(i)) = nTipoOperazione Then
                            bAgganmatr = True
                            Exit For
                        End If
                    Next
                End If
            End If
            dtTemp.Clear()
            dtTemp.Dispose()

            ' The method only goes past this point when company setting 1 has tb_agganmatr = 'S'
            ' and the document's type is allowed.
            If bAgganmatr = False Then Return True

            ' Gives one row per serial-number movement (movmatr) of the document, carrying the
            ' line's article, the keymag account and date, the header destination and the causal
            ' flags. Rows whose km_carscar is 0, or whose causal has neither tb_scacli nor
            ' tb_carfor set to 1, are left out. Ordering by line number makes the registry writes
            ' follow the document's line order.
            strSQL = "SELECT tm_coddest, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, " & _
                        "km_conto, km_aammgg, mma_quant, mma_matric, tb_scacli, tb_carfor " & _
                        "FROM (((testmag INNER JOIN movmag ON testmag.codditt = movmag.codditt AND " & _
                        "testmag.tm_tipork = movmag.mm_tipork AND " & _
                        "testmag.tm_anno = movmag.mm_anno AND " & _
                        "testmag.tm_serie = movmag.mm_serie AND " & _
                        "testmag.tm_numdoc = movmag.mm_numdoc) " & _
                        "INNER JOIN keymag ON movmag.codditt = keymag.codditt AND " & _
                        "movmag.mm_tipork = keymag.km_tipork AND " & _
                        "movmag.mm_anno = keymag.km_anno AND " & _
                        "movmag.mm_serie = keymag.km_serie AND " & _
                        "movmag.mm_numdoc = keymag.km_numdoc AND " & _
                        "movmag.mm_riga = keymag.km_riga) " & _
                        "INNER JOIN movmatr ON movmag.codditt = movmatr.codditt AND " & _
                        "movmag.mm_tipork = movmatr.mma_tipork AND " & _
                        "movmag.mm_anno = movmatr.mma_anno AND " & _
                        "movmag.mm_serie = movmatr.mma_serie AND " & _
                        "movmag.mm_numdoc = movmatr.mma_numdoc AND " & _
                        "movmag.mm_riga = movmatr.mma_riga) " & _
                        "INNER JOIN tabcaum ON keymag.km_causale = tabcaum.tb_codcaum " & _
                        "WHERE keymag.codditt = " & CStrSQL(strDitta) & " AND " & _
                        "km_tipork = " & CStrSQL(strTipork) & " AND " & _
                        "km_anno = " & nAnno & " AND " & _
                        "km_serie = " & CStrSQL(strSerie) & " AND " & _
                        "km_numdoc = " & lNumdoc & " AND " & _
                        "km_carscar <> 0 AND (tb_scacli = 1 OR tb_carfor = 1) " & _
                        "ORDER BY movmag.codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga"

            dtMovMag = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)

            ' With no qualifying movements, nothing is written and the method still returns True.
            If dtMovMag.Rows.Count > 0 Then
                ' Column list for the 17-value nnmatrics INSERT. The VALUES clause built below
                ' must keep exactly this order and count.
                strField = "codditt, " & _
                            "rl_codart, " & _
                            "rl_matric, " & _
                            "rl_quant, " & _
                            "rl_conto, " & _
                            "rl_coddest, " & _
                            "rl_dtrilascio, " & _
                            "rl_datman1, " & _
                            "rl_datman2, " & _
                            "rl_codtipa, " & _
                            "rl_incarass, " & _
                            "rl_note, " & _
                            "rl_ultagg, " & _
                            "rl_opnome, " & _
                            "rl_matrprod, " & _
                            "rl_numcont, " & _
                            "rl_dtacqf"
                ' Column list of 92 tabaext columns: codditt and tb_tipork, then 23 columns from
                ' tb_tipo1 to tb_data5, 10 tb_num columns, and 57 more from tb_check1 to
                ' tb_destab6. The padding loops below produce exactly these counts: 23 NULL, 10
                ' zeros and 57 NULL.
                strFieldTabAext = "codditt, " & _
                                "tb_tipork, " & _
                                "tb_tipo1, " & _
                                "tb_tipo2, " & _
                                "tb_tipo3, " & _
                                "tb_descr1, " & _
                                "tb_descr2, " & _
                                "tb_descr3, " & _
                                "tb_descr4, " & _
                                "tb_descr5, " & _
                                "tb_descr6, " & _
                                "tb_descr7, " & _
                                "tb_descr8, " & _
                                "tb_descr9, " & _
                                "tb_descr10, " & _
                                "tb_desext1, " & _
                                "tb_desext2, " & _
                                "tb_desext3, " & _
                                "tb_memo1, " & _
                                "tb_memo2, " & _
                                "tb_data1, " & _
                                "tb_data2, " & _
                                "tb_data3, " & _
                                "tb_data4, " & _
                                "tb_data5, " & _
                                "tb_num1, " & _
                                "tb_num2, " & _
                                "tb_num3, " & _
                                "tb_num4, " & _
                                "tb_num5, " & _
                                "tb_num6, " & _
                                "tb_num7, " & _
                                "tb_num8, " & _
                                "tb_num9, " & _
                                "tb_num10, " & _
                                "tb_check1, " & _
                                "tb_check2, " & _
                                "tb_check3, " & _
                                "tb_check4, " & _
                                "tb_check5, " & _
                                "tb_check6, " & _
                                "tb_check7, " & _
                                "tb_check8, " & _
                                "tb_check9, " & _
                                "tb_check10, " & _
                                "tb_combo1, " & _
                                "tb_combo2, " & _
                                "tb_combo3, " & _
                                "tb_helptipo1, " & _
                                "tb_helptipo2, " & _
                                "tb_helptipo3, " & _
                                "tb_helpcom1_A, " & _
                                "tb_helpcom1_B, " & _
                                "tb_helpcom1_C, " & _
                                "tb_helpcom1_D, " & _
                                "tb_helpcom1_E, " & _
                                "tb_helpcom1_F, " & _
                                "tb_helpcom1_G, " & _
                                "tb_helpcom1_H, " & _
                                "tb_helpcom1_I, " & _
                                "tb_helpcom1_L, " & _
                                "tb_helpcom2_A, " & _
                                "tb_helpcom2_B, " & _
                                "tb_helpcom2_C, " & _
                                "tb_helpcom2_D, " & _
                                "tb_helpcom2_E, " & _
                                "tb_helpcom3_A, " & _
                                "tb_helpcom3_B, " & _
                                "tb_helpcom3_C, " & _
                                "tb_helpcom3_D, " & _
                                "tb_helpcom3_E, " & _
                                "tb_helpcom3_F, " & _
                                "tb_helpcom3_G, " & _
                                "tb_helpcom3_H, " & _
                                "tb_helpcom3_I, " & _
                                "tb_helpcom3_L, " & _
                                "tb_helpcom3_M, " & _
                                "tb_helpcom3_N, " & _
                                "tb_helpcom3_O, " & _
                                "tb_helpcom3_P, " & _
                                "tb_helpcom3_Q, " & _
                                "tb_helpcom3_R, " & _
                                "tb_helpcom3_S, " & _
                                "tb_helpcom3_T , " & _
                                "tb_helpcom3_U, " & _
                                "tb_helpcom3_V, " & _
                                "tb_destab1, " & _
                                "tb_destab2, " & _
                                "tb_destab3, " & _
                                "tb_destab4, " & _
                                "tb_destab5, " & _
                                "tb_destab6"

                ' Column list of 55 anaext columns: five key columns, 16 text columns from
                ' ax_tipo1 to ax_desext3, seven memo and date columns, ten num, ten check, three
                ' combo, then ax_ultagg, ax_opnome, ax_codart and ax_matric. The anaext INSERT
                ' must keep this order.
                strFieldAnaext = "codditt, " & _
                        "ax_conto, " & _
                        "ax_coddest, " & _
                        "ax_codlead, " & _
                        "ax_tipork, " & _
                        "ax_tipo1, " & _
                        "ax_tipo2, " & _
                        "ax_tipo3, " & _
                        "ax_descr1, " & _
                        "ax_descr2, " & _
                        "ax_descr3, " & _
                        "ax_descr4, " & _
                        "ax_descr5, " & _
                        "ax_descr6, " & _
                        "ax_descr7, " & _
                        "ax_descr8, " & _
                        "ax_descr9, " & _
                        "ax_descr10, " & _
                        "ax_desext1, " & _
                        "ax_desext2, " & _
                        "ax_desext3, " & _
                        "ax_memo1, " & _
                        "ax_memo2, " & _
                        "ax_data1, " & _
                        "ax_data2, " & _
                        "ax_data3, " & _
                        "ax_data4, " & _
                        "ax_data5, " & _
                        "ax_num1, " & _
                        "ax_num2, " & _
                        "ax_num3, " & _
                        "ax_num4, " & _
                        "ax_num5, " & _
                        "ax_num6, " & _
                        "ax_num7, " & _
                        "ax_num8, " & _
                        "ax_num9, " & _
                        "ax_num10, " & _
                        "ax_check1, " & _
                        "ax_check2, " & _
                        "ax_check3, " & _
                        "ax_check4, " & _
                        "ax_check5, " & _
                        "ax_check6, " & _
                        "ax_check7, " & _
                        "ax_check8, " & _
                        "ax_check9, " & _
                        "ax_check10, " & _
                        "ax_combo1, " & _
                        "ax_combo2, " & _
                        "ax_combo3, " & _
                        "ax_ultagg, " & _
                        "ax_opnome, " & _
                        "ax_codart, " & _
                        "ax_matric"
                ' Each movement row is handled on its own: look up the registry row by company,
                ' article and serial number, then update it if found, or create it if not.
                For Each dtr In dtMovMag.Rows
                    ' RECUPERO PRODOTTO E MATRICOLA NELLE ANAGRAFICHE
                    strSQL = "SELECT rl_codart, rl_matric" & _
                             " FROM nnmatrics" & _
                             " WHERE codditt = " & CStrSQL(strDitta) & _
                             " AND rl_codart = " & CStrSQL(dtr.Item("mm_codart")) & _
                             " AND rl_matric = " & CStrSQL(dtr.Item("mma_matric"))
                    dtNNMatricsCarico = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)
                    ' An existing registry entry is changed in place. Only the columns tied to the
                    ' causal flag are overwritten; the other registry fields keep their values.
                    If dtNNMatricsCarico.Rows.Count > 0 Then
                        ' A carfor movement records the quantity and sets rl_dtacqf from
                        ' km_aammgg, reduced to its date part by ToShortDateString.
                        If CLN__STD.NTSCInt(dtr.Item("tb_carfor")) = 1 Then
                            strSQL = "UPDATE nnmatrics" & _
                                    " SET rl_quant = " & CDblSQL(CLN__STD.NTSCDec(dtr.Item("mma_quant"))) & ", " & _
                                    "rl_ultagg = " & CDataOraSQL(Now) & ", " & _
                                    "rl_opnome = " & CStrSQL(oApp.User.Nome) & ", " & _
                                    " rl_dtacqf = " & CDataSQL(CLN__STD.NTSCDate(dtr.Item("km_aammgg")).ToShortDateString)
                        End If

                        ' A scacli movement records the customer account and destination and sets
                        ' rl_dtrilascio. When both flags are 1, strSQL is rebuilt here, so the
                        ' executed UPDATE carries only these columns. km_conto and tm_coddest are
                        ' written without quotes, as numbers.
                        If CLN__STD.NTSCInt(dtr.Item("tb_scacli")) = 1 Then
                            strSQL = "UPDATE nnmatrics" & _
                                    " SET rl_conto = " & dtr.Item("km_conto").ToString & ", " & _
                                    "rl_coddest = " & dtr.Item("tm_coddest").ToString & ", " & _
                                    "rl_ultagg = " & CDataOraSQL(Now) & ", " & _
                                    "rl_opnome = " & CStrSQL(oApp.User.Nome) & ", " & _
                                    " rl_dtrilascio = " & CDataSQL(CLN__STD.NTSCDate(dtr.Item("km_aammgg")).ToShortDateString)
                        End If

                        ' The WHERE clause is appended to whichever UPDATE text was built last.
                        ' The row query keeps only rows with at least one flag set, so one of the
                        ' two assignments above has always run.
                        strSQL &= " WHERE codditt = " & CStrSQL(strDitta) & _
                                " AND rl_codart = " & CStrSQL(dtr.Item("mm_codart")) & _
                                " AND rl_matric = " & CStrSQL(dtr.Item("mma_matric"))
                        Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)
                    Else
                        ' This is the same flag test as the row query's filter. A new registry row
                        ' fills the account, destination and release date only for scacli, and the
                        ' acquisition date only for carfor.
                        If CLN__STD.NTSCInt(dtr.Item("tb_scacli")) = 1 Or CLN__STD.NTSCInt(dtr.Item("tb_carfor")) = 1 Then
                            ' Values follow strField: the customer fields take 0 and the date
                            ' takes an empty string when tb_scacli is not 1; then NULL rl_datman1
                            ' and rl_datman2, 0 rl_codtipa and rl_incarass, NULL rl_note, the
                            ' timestamp and operator, NULL rl_matrprod, 0 rl_numcont, and last
                            ' rl_dtacqf.
                            strSQL = "INSERT INTO nnmatrics (" & strField & ") VALUES (" & _
                                    CStrSQL(strDitta) & ", " & _
                                    CStrSQL(dtr.Item("mm_codart")) & ", " & _
                                    CStrSQL(dtr.Item("mma_matric")) & ", " & _
                                    CDblSQL(CLN__STD.NTSCDec(dtr.Item("mma_quant"))) & ", " & _
                               IIf(CLN__STD.NTSCInt(dtr.Item("tb_scacli")) = 1, dtr.Item("km_conto"), 0).ToString & ", " & _
                               IIf(CLN__STD.NTSCInt(dtr.Item("tb_scacli")) = 1, dtr.Item("tm_coddest"), 0).ToString & ", " & _
                               CDataSQL(IIf(CLN__STD.NTSCInt(dtr.Item("tb_scacli")) = 1, CLN__STD.NTSCDate(dtr.Item("km_aammgg")).ToShortDateString, "").ToString) & ", " & _
                               "NULL, NULL, 0, 0, NULL, " & _
                                    CDataOraSQL(Now) & ", " & _
                                    CStrSQL(oApp.User.Nome) & ", " & _
                                    "NULL, 0, " & _
                               CDataSQL(IIf(CLN__STD.NTSCInt(dtr.Item("tb_carfor")) = 1, CLN__STD.NTSCDate(dtr.Item("km_aammgg")).ToShortDateString, "").ToString) & ")"
                            Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)

                            ' VERIFICO SE ESISTE IL TIPORK NELLA TABAEXT
                            strSQL = "SELECT tb_tipork FROM tabaext" & _
                                      " WHERE codditt = " & CStrSQL(strDitta) & _
                                      " AND tb_tipork = 'M'"
                            dtTemp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)
                            If dtTemp.Rows.Count = 0 Then
                                strSQL = "INSERT INTO tabaext (" & strFieldTabAext & ") VALUES (" & _
                                         CStrSQL(strDitta) & ", " & _
                                         "'M', "
                                ' The padding loops fill the 90 columns after tb_tipork as 23
                                ' NULL, then 10 zeros for tb_num1 to tb_num10, then 57 NULL. The
                                ' last one closes the VALUES list with ")". Changing
                                ' strFieldTabAext means changing these counts too.
                                For i = 1 To 23
                                    strSQL &= "NULL, "
                                Next
                                For i = 1 To 10
                                    strSQL &= "0, "
                                Next
                                For i = 1 To 57
                                    strSQL &= "NULL" & IIf(i < 57, ", ", ")").ToString
                                Next
                                Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)
                            End If
                            ' The result table is cleared before it is reused for the anaext
                            ' lookup.
                            dtTemp.Clear()

                            ' The anaext entry for a serial number is keyed by article and serial
                            ' number, with ax_conto, ax_coddest and ax_codlead all 0 and ax_tipork
                            ' 'M'. A second document for the same serial number finds this row and
                            ' adds none.
                            strSQL = "SELECT ax_tipork FROM anaext" & _
                            " WHERE codditt = " & CStrSQL(strDitta) & _
                            " AND ax_conto = 0 AND ax_coddest = 0 AND ax_codlead = 0" & _
                            " AND ax_tipork = 'M'" & _
                            " AND ax_codart = " & CStrSQL(dtr.Item("mm_codart")) & _
                            " AND ax_matric = " & CStrSQL(dtr.Item("mma_matric"))

                            dtTemp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)
                            If dtTemp.Rows.Count = 0 Then
                                ' Defaults follow strFieldAnaext: a single space for the 16 text
                                ' columns, NULL for the two memos and five dates, 0 for the ten
                                ' numbers, 'N' for the ten checks, and a space for the three
                                ' combos. Then come the timestamp, the operator, the article and
                                ' the serial number.
                                strSQL = "INSERT INTO anaext (" & strFieldAnaext & ") VALUES (" & _
                                         CStrSQL(strDitta) & ", " & _
                                         "0, " & _
                                         "0, " & _
                                         "0, " & _
                                         "'M',"
                                For i = 1 To 16
                                    strSQL &= " ' ',"
                                Next
                                For i = 1 To 7
                                    strSQL &= " NULL,"
                                Next
                                For i = 1 To 10
                                    strSQL &= " 0,"
                                Next
                                For i = 1 To 10
                                    strSQL &= " 'N',"
                                Next
                                For i = 1 To 3
                                    strSQL &= " ' ',"
                                Next
                                strSQL &= " " & CDataOraSQL(Now) & ", " & _
                                    CStrSQL(oApp.User.Nome) & ", " & _
                                    CStrSQL(dtr.Item("mm_codart")) & ", " & _
                                    CStrSQL(dtr.Item("mma_matric")) & ")"
                                ' The two extended rows are only created together with a new
                                ' nnmatrics row. Updating an existing registry entry never adds
                                ' them.
                                Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)
                            End If
                            dtTemp.Clear()
                        End If
                    End If
                    ' The lookup table is cleared at the end of each pass, before the next row
                    ' reloads it.
                    dtNNMatricsCarico.Clear()
                Next
            End If
            dtMovMag.Clear()
            Return True
        Catch ex As Exception
            ' Any database or conversion error, including a missing header row, leaves as an
            ' NTSException built by GestError with the last SQL text. Statements already run on
            ' dbConn are not undone here.
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        Finally
            ' Finally runs on the early returns as well, so all three tables are cleared whatever
            ' path the method takes.
            dtTemp.Clear()
            dtMovMag.Clear()
            dtNNMatricsCarico.Clear()
        End Try
    End Function

    ''' <summary>
    ''' This shortest overload goes straight to the twelve-argument overload, passing False for
    ''' bCa2, bModSQ and bTerzista and "" for strNetProDB. It does not offer the call to
    ''' CheckInvokeCustomFunction itself; the twelve-argument overload does that.
    ''' </summary>
    Public Overridable Overloads Function DeleteDoc(ByVal strState As String, ByRef ds As DataSet, ByRef dbConn As DbConnection, ByVal bModPM As Boolean _
                                           , ByVal bModTCO As Boolean, ByVal dtInizEser As Date _
                                           , ByVal bCarichiProdDaAvmg As Boolean, ByVal bNuovoDaImportExport As Boolean) As Boolean
        Try
            Return DeleteDoc(strState, ds, dbConn, bModPM, bModTCO _
                    , dtInizEser, bCarichiProdDaAvmg, bNuovoDaImportExport, False, False, False, "")
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Adds bCa2 to the eight base parameters. The chain passes False for bModSQ and bTerzista and
    ''' "" for strNetProDB.
    ''' </summary>
    Public Overridable Overloads Function DeleteDoc(ByVal strState As String, ByRef ds As DataSet, ByRef dbConn As DbConnection, ByVal bModPM As Boolean _
                                         , ByVal bModTCO As Boolean, ByVal dtInizEser As Date _
                                         , ByVal bCarichiProdDaAvmg As Boolean, ByVal bNuovoDaImportExport As Boolean, ByVal bCa2 As Boolean) As Boolean
        Dim oParArray As ArrayList
        Dim objResult As Object = Nothing
        Dim ex As Exception
        Dim objPars() As Object

        Try
            ' The argument array must list the parameters in declaration order: the code below
            ' reads ds back from index 1 and dbConn from index 2.
            objPars = New Object() {strState, ds, dbConn, bModPM, bModTCO _
                                   , dtInizEser, bCarichiProdDaAvmg, bNuovoDaImportExport, bCa2}
            oParArray = New ArrayList(objPars)

            ' When CheckInvokeCustomFunction returns True, its outcome takes the place of the
            ' normal chain. The possibly replaced DataSet and connection are copied back to the
            ' ByRef parameters, and objResult is converted to the Boolean result.
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod, oParArray, objResult) Then
                ds = CType(oParArray(1), DataSet)
                dbConn = CType(oParArray(2), DbConnection)
                DeleteDoc = CBool(objResult)
            Else
                ' Without a custom handler, the call goes on down the chain to the twelve-argument
                ' overload.
                Return DeleteDoc(strState, ds, dbConn, bModPM, bModTCO _
                                            , dtInizEser, bCarichiProdDaAvmg, bNuovoDaImportExport, bCa2, False, False, "")
            End If
        Catch ex
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Adds bModSQ. It follows the same handler-or-forward pattern and passes False for bTerzista
    ''' and "" for strNetProDB.
    ''' </summary>
    Public Overridable Overloads Function DeleteDoc(ByVal strState As String, ByRef ds As DataSet, ByRef dbConn As DbConnection, ByVal bModPM As Boolean _
                                         , ByVal bModTCO As Boolean, ByVal dtInizEser As Date _
                                         , ByVal bCarichiProdDaAvmg As Boolean, ByVal bNuovoDaImportExport As Boolean, ByVal bCa2 As Boolean, ByVal bModSQ As Boolean) As Boolean
        Dim oParArray As ArrayList
        Dim objResult As Object = Nothing
        Dim ex As Exception
        Dim objPars() As Object

        Try
            objPars = New Object() {strState, ds, dbConn, bModPM, bModTCO _
                                   , dtInizEser, bCarichiProdDaAvmg, bNuovoDaImportExport, bCa2, bModSQ}
            oParArray = New ArrayList(objPars)

            ' If a handler is found for this signature, the call stops here and never reaches the
            ' longer overloads.
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod, oParArray, objResult) Then
                ds = CType(oParArray(1), DataSet)
                dbConn = CType(oParArray(2), DbConnection)
                DeleteDoc = CBool(objResult)
            Else
                Return DeleteDoc(strState, ds, dbConn, bModPM, bModTCO _
                                            , dtInizEser, bCarichiProdDaAvmg, bNuovoDaImportExport, bCa2, bModSQ, False, "")
            End If
        Catch ex
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' The twelve-argument overload passes True for bFlagRielabFattDiffSuVariazioneDDT. So every
    ''' shorter overload ends up calling the thirteen-argument overload with that flag set to True.
    ''' </summary>
    Public Overridable Overloads Function DeleteDoc(ByVal strState As String, ByRef ds As DataSet, ByRef dbConn As DbConnection, ByVal bModPM As Boolean _
                                         , ByVal bModTCO As Boolean, ByVal dtInizEser As Date _
                                         , ByVal bCarichiProdDaAvmg As Boolean, ByVal bNuovoDaImportExport As Boolean _
                                         , ByVal bCa2 As Boolean, ByVal bModSQ As Boolean, ByVal bTerzista As Boolean, ByVal strNetProDB As String) As Boolean
        Dim oParArray As ArrayList
        Dim objResult As Object = Nothing
        Dim ex As Exception
        Dim objPars() As Object

        Try
            objPars = New Object() {strState, ds, dbConn, bModPM, bModTCO _
                                   , dtInizEser, bCarichiProdDaAvmg, bNuovoDaImportExport, bCa2, bModSQ, bTerzista, strNetProDB}
            oParArray = New ArrayList(objPars)

            ' The handler receives twelve arguments, in the same order as this overload's
            ' parameters.
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod, oParArray, objResult) Then
                ds = CType(oParArray(1), DataSet)
                dbConn = CType(oParArray(2), DbConnection)
                DeleteDoc = CBool(objResult)
            Else
                Return DeleteDoc(strState, ds, dbConn, bModPM, bModTCO _
                    , dtInizEser, bCarichiProdDaAvmg, bNuovoDaImportExport, bCa2, bModSQ _
                    , bTerzista, strNetProDB, True)
            End If
        Catch ex
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Last overload in this file. After the handler check, it forwards to the fifteen-argument
    ''' overload with two added False arguments.
    ''' </summary>
    Public Overridable Overloads Function DeleteDoc(ByVal strState As String, ByRef ds As DataSet, ByRef dbConn As DbConnection, ByVal bModPM As Boolean, _
                                          ByVal bModTCO As Boolean, ByVal dtInizEser As Date, ByVal bCarichiProdDaAvmg As Boolean, _
                                          ByVal bNuovoDaImportExport As Boolean, ByVal bCa2 As Boolean, ByVal bModSQ As Boolean, _
                                          ByVal bTerzista As Boolean, ByVal strNetProDB As String, _
                                          ByVal bFlagRielabFattDiffSuVariazioneDDT As Boolean) As Boolean
        Dim oParArray As ArrayList
        Dim objResult As Object = Nothing
        Dim ex As Exception
        Dim objPars() As Object

        Try
            objPars = New Object() {strState, ds, dbConn, bModPM, bModTCO _
                    , dtInizEser, bCarichiProdDaAvmg, bNuovoDaImportExport, bCa2, bModSQ _
                    , bTerzista, strNetProDB, bFlagRielabFattDiffSuVariazioneDDT}
            oParArray = New ArrayList(objPars)

            ' As in the other overloads, only ds and dbConn are copied back from the handler's
            ' argument list; the other parameters are passed by value.
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod, oParArray, objResult) Then
                ds = CType(oParArray(1), DataSet)
                dbConn = CType(oParArray(2), DbConnection)
                DeleteDoc = CBool(objResult)
            Else
                ' The two trailing False values are the defaults this file passes for the
                ' parameters that only the fifteen-argument overload declares.
                Return DeleteDoc(strState, ds, dbConn, bModPM, bModTCO _
                    , dtInizEser, bCarichiProdDaAvmg, bNuovoDaImportExport, bCa2, bModSQ _
                    , bTerzista, strNetProDB, bFlagRielabFattDiffSuVariazioneDDT, False, False)
            End If
        Catch ex
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

#End Region 'Metodi Documento Vendita e Acquisto

#End Region 'Classe entità documenti Vendita e Acquisto

End Class
