' Loads the TCO rows of a warehouse document into a caller-supplied DataSet and provides a chain
' of SalvaDocumento overloads. ApriDocumentoTCO runs two queries on the table named by MOVMAG plus
' "tc", filling the MOVMAGTC and MOVMAGIMPTC tables. When bModTCO is set, it copies a per-line
' index and its description into the matching rows of the MOVMAGIMP table, which must already be
' in the DataSet. The SalvaDocumento overloads forward down a chain, each adding parameters with
' fixed defaults. Those with eleven or more parameters first let CheckInvokeCustomFunction take
' over the call. Every method wraps failures in NTSException through GestError.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports SytaVan.CLDCOSTANTI
Imports System.Data.Common
Imports System.Reflection
Imports SytaVan.CLN_DATI

Partial Public Class CLDVEBOLL
	Inherits CLDMGDOCU

    '********************************************************************************
    '	Apre i dati TCO del Documento
    '********************************************************************************
    Public Overridable Function ApriDocumentoTCO(ByVal strDitta As String, ByVal bNew As Boolean, ByVal strTipoDoc As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef ds As DataSet, ByVal bModTCO As Boolean, ByVal bModPM As Boolean) As Boolean

        Dim nRigo As Integer
        Dim nTipo As Integer
        Dim dtr() As DataRow
        Dim dtb As DataTable
        Dim rowMM As DataRow
        Dim sSQL As String = ""
        Dim TESMAG As String = "testmag"
        Dim MOVMAG As String = "movmag"
        Dim i As Integer
        ' A single table reused by every ValCodiceDb lookup in the loop below, so each iteration
        ' overwrites the previous lookup result.
        dtb = New DataTable

        Try
            If strTipoDoc = "W" Then
                TESMAG = "testmag"
                MOVMAG = "movmag"
            End If

            ' Loading happens only for a TCO document or when no document number is given.
            ' Otherwise the method returns True and leaves ds untouched. When lNumdoc is 0 but
            ' bModTCO is off, both tables are loaded but the MOVMAGIMP rows are not updated.
            If bModTCO Or lNumdoc = 0 Then

                'Qui carico i dati originali
                sSQL = "SELECT * FROM " & MOVMAG & "tc" & _
                       " WHERE codditt = " & CStrSQL(strDitta) & _
                       " AND mm_tipork = " & CStrSQL(strTipoDoc) & _
                       " AND mm_anno = " & nAnno & _
                       " AND mm_serie = " & CStrSQL(strSerie)
                ' A new document filters on mm_numdoc = -1 instead of its own number, so the query
                ' only matches rows stored under that number while still giving MOVMAGTC its
                ' columns.
                If bNew Then
                    sSQL = sSQL & " AND mm_numdoc = -1"
                Else
                    sSQL = sSQL & " AND mm_numdoc = " & lNumdoc
                End If
                ' OpenRecordset receives the same DataSet and its return value replaces ds, adding
                ' the MOVMAGTC table alongside whatever ds already holds.
                ds = OpenRecordset(sSQL, DBTIPO.TESTI, "MOVMAGTC", ds)

                ' The second query switches the row type: with strTipoDoc "T" it reads type "U"
                ' rows, otherwise type "." rows. Example: an existing "T" document number 15
                ' filters on mm_tipork 'U' and mm_numdoc 15, while any other type always filters
                ' on mm_numdoc -1.
                sSQL = "SELECT * FROM " & MOVMAG & "tc" & _
                       " WHERE codditt = " & CStrSQL(strDitta) & _
                       " AND mm_tipork = " & CStrSQL(IIf(strTipoDoc = "T", "U", ".")) & _
                       " AND mm_anno = " & nAnno & _
                       " AND mm_serie = " & CStrSQL(strSerie)

                If bNew Or strTipoDoc <> "T" Then
                    sSQL = sSQL & " AND mm_numdoc = -1"
                Else
                    sSQL = sSQL & " AND mm_numdoc = " & lNumdoc
                End If
                ' MOVMAGIMPTC is the table the per-line loop below reads to find the first nonzero
                ' quantity.
                ds = OpenRecordset(sSQL, DBTIPO.TESTI, "MOVMAGIMPTC", ds)

                'SE IL DOCUMENTO E' TCO.
                If bModTCO Then
                    'PER LE RIGHE PRESENTI SUL DOCUMENTO, LEGGO LE QUANTITA VALORIZZATE E CONSIDERO L'INDICATORE 
                    ' DEL PRIMO VALORIZZATO..SE NON HO RIGHE, CONSIDERO L'INDICATORE DELLA PRIMA VARIANTE

                    Dim indT As Integer = 0
                    ' For each MOVMAGIMPTC line, indT becomes the number of the first quantity
                    ' column (01 to 24) that is not zero, or stays 0 if all are zero. Example:
                    ' mm_quant01 = 0, mm_quant02 = 0, mm_quant03 = 5 gives indT = 3, regardless of
                    ' later columns.
                    For Each dtRow As DataRow In ds.Tables("MOVMAGIMPTC").Rows
                        nRigo = NTSCInt(dtRow("mm_riga"))
                        ' Reset on every row so an index found for an earlier line never carries
                        ' over to a line whose quantities are all zero.
                        indT = 0

                        If (NTSCDec(dtRow("mm_quant01")) <> 0) Then
                            indT = 1
                        ElseIf (NTSCDec(dtRow("mm_quant02")) <> 0) Then
                            indT = 2
                        ElseIf (NTSCDec(dtRow("mm_quant03")) <> 0) Then
                            indT = 3
                        ElseIf (NTSCDec(dtRow("mm_quant04")) <> 0) Then
                            indT = 4
                        ElseIf (NTSCDec(dtRow("mm_quant05")) <> 0) Then
                            indT = 5
                        ElseIf (NTSCDec(dtRow("mm_quant06")) <> 0) Then
                            indT = 6
                        ElseIf (NTSCDec(dtRow("mm_quant07")) <> 0) Then
                            indT = 7
                        ElseIf (NTSCDec(dtRow("mm_quant08")) <> 0) Then
                            indT = 8
                        ElseIf (NTSCDec(dtRow("mm_quant09")) <> 0) Then
                            indT = 9
                        ElseIf (NTSCDec(dtRow("mm_quant10")) <> 0) Then
                            indT = 10
                        ElseIf (NTSCDec(dtRow("mm_quant11")) <> 0) Then
                            indT = 11
                        ElseIf (NTSCDec(dtRow("mm_quant12")) <> 0) Then
                            indT = 12
                        ElseIf (NTSCDec(dtRow("mm_quant13")) <> 0) Then
                            indT = 13
                        ElseIf (NTSCDec(dtRow("mm_quant14")) <> 0) Then
                            indT = 14
                        ElseIf (NTSCDec(dtRow("mm_quant15")) <> 0) Then
                            indT = 15
                        ElseIf (NTSCDec(dtRow("mm_quant16")) <> 0) Then
                            indT = 16
                        ElseIf (NTSCDec(dtRow("mm_quant17")) <> 0) Then
                            indT = 17
                        ElseIf (NTSCDec(dtRow("mm_quant18")) <> 0) Then
                            indT = 18
                        ElseIf (NTSCDec(dtRow("mm_quant19")) <> 0) Then
                            indT = 19
                        ElseIf (NTSCDec(dtRow("mm_quant20")) <> 0) Then
                            indT = 20
                        ElseIf (NTSCDec(dtRow("mm_quant21")) <> 0) Then
                            indT = 21
                        ElseIf (NTSCDec(dtRow("mm_quant22")) <> 0) Then
                            indT = 22
                        ElseIf (NTSCDec(dtRow("mm_quant23")) <> 0) Then
                            indT = 23
                        ElseIf (NTSCDec(dtRow("mm_quant24")) <> 0) Then
                            indT = 24
                        End If

                        ' Lines are matched on mm_riga, and only the first MOVMAGIMP row found is
                        ' updated. A line with no match is skipped. If MOVMAGIMP is not in ds, the
                        ' Select call fails and the error goes to the Catch block.
                        dtr = ds.Tables("MOVMAGIMP").Select("mm_riga = " & nRigo)
                        If dtr.Length > 0 Then
                            ' With no nonzero quantity, the row falls back to its own
                            ' mm_tcindtagl. Otherwise the derived index wins, e.g. indT = 3 stores
                            ' 3.
                            dtr(0)("xxo_tcindtaglf") = NTSCInt(IIf(indT = 0, dtr(0)("mm_tcindtagl"), indT))
                            ' Looks up the row's xxo_codtagl code in TABTAGL, filling dtb. The
                            ' next line reads dtb.Rows(0), so the lookup is expected to return at
                            ' least one row.
                            ValCodiceDb(CLN__STD.NTSCInt(dtr(0)("xxo_codtagl")).ToString, strDitta, "TABTAGL", "N", "", dtb)
                            ' The description column is chosen by the index padded to two digits.
                            ' Example: index 3 reads tb_dest03 and index 12 reads tb_dest12. The
                            ' text is stored uppercased and trimmed.
                            dtr(0)("xxo_tctagliaf") = NTSCStr(dtb.Rows(0)("tb_dest" & dtr(0)("xxo_tcindtaglf").ToString.PadLeft(2, "0"c))).ToUpper.Trim
                            ' Accepting the changes marks the row Unchanged, so the two derived
                            ' fields are not seen as pending edits to be saved.
                            dtr(0).AcceptChanges()
                        End If
                    Next
                End If

            End If

            ' True is returned on every path that does not throw, including when nothing was
            ' loaded.
            Return True
        Catch ex As Exception
            ' sSQL holds the last query built, so the error report carries the statement that was
            ' running, or an empty string if the failure came before any query.
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError))
        End Try


    End Function


    '********************************************************************************
    '	Salva situazione prec. di un documento
    '********************************************************************************
    Public Overridable Function SalvaDocumento(ByRef ds As DataSet, strState As String, bModPM As Boolean, bModTCO As Boolean, bProgrCambiato As Boolean,
                                               bNuovoDaImportExport As Boolean, dtInizEser As Date, bCarichiProdDaAvmg As Boolean, bAggnumprot As Boolean,
                                               ByRef strError As String) As Boolean

        Try

            ' This shortest overload does not check for a custom implementation. It forwards
            ' straight to the fourteen-parameter overload with bCa2, bModSQ and bTerzista False
            ' and strNetProDB empty.
            Return SalvaDocumento(ds, strState, bModPM, bModTCO, bProgrCambiato,
                                    bNuovoDaImportExport, dtInizEser, bCarichiProdDaAvmg, bAggnumprot, strError,
                                    False, False, False, "")

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try
    End Function

    '********************************************************************************
    '	Salva situazione prec. di un documento
    '********************************************************************************
    Public Overridable Function SalvaDocumento(ByRef ds As DataSet, strState As String, bModPM As Boolean, bModTCO As Boolean, bProgrCambiato As Boolean,
                                               bNuovoDaImportExport As Boolean, dtInizEser As Date, bCarichiProdDaAvmg As Boolean, bAggnumprot As Boolean,
                                               ByRef strError As String, bCa2 As Boolean) As Boolean

        Dim risu As Object = Nothing
        Dim myParams As ArrayList
        Try

            ' The list keeps the declared parameter order because a custom implementation reads
            ' and writes it by position. Index 0 (ds) and index 9 (strError) are the ByRef values
            ' copied back afterwards.
            myParams = New ArrayList(New Object() {ds, strState, bModPM, bModTCO, bProgrCambiato,
                                    bNuovoDaImportExport, dtInizEser, bCarichiProdDaAvmg, bAggnumprot, strError,
                                    bCa2})

            ' When a custom implementation handles the call, its result risu decides the return
            ' value, and ds and strError are taken from the list it may have changed. The standard
            ' chain below is then skipped.
            If CheckInvokeCustomFunction(CustomClass, Me, MethodBase.GetCurrentMethod(), myParams, risu) Then
                ds = CType(myParams(0), DataSet)
                strError = NTSCStr(myParams(9))
                Return CBool(risu)
            End If

            ' Without a custom implementation, the call moves to the fourteen-parameter overload
            ' with bModSQ and bTerzista False and strNetProDB empty.
            Return SalvaDocumento(ds, strState, bModPM, bModTCO, bProgrCambiato,
                                    bNuovoDaImportExport, dtInizEser, bCarichiProdDaAvmg, bAggnumprot, strError,
                                    bCa2, False, False, "")

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try
    End Function
    '********************************************************************************
    '	Salva situazione prec. di un documento
    '********************************************************************************
    Public Overridable Function SalvaDocumento(ByRef ds As DataSet, strState As String, bModPM As Boolean, bModTCO As Boolean, bProgrCambiato As Boolean,
                                                bNuovoDaImportExport As Boolean, dtInizEser As Date, bCarichiProdDaAvmg As Boolean, bAggnumprot As Boolean,
                                                ByRef strError As String, bCa2 As Boolean, bModSQ As Boolean) As Boolean

        Dim risu As Object = Nothing
        Dim myParams As ArrayList
        Try

            ' Same positional layout as the eleven-parameter overload, with bModSQ appended at
            ' index 11, so indices 0 and 9 still carry ds and strError.
            myParams = New ArrayList(New Object() {ds, strState, bModPM, bModTCO, bProgrCambiato,
                                    bNuovoDaImportExport, dtInizEser, bCarichiProdDaAvmg, bAggnumprot, strError,
                                    bCa2, bModSQ})

            If CheckInvokeCustomFunction(CustomClass, Me, MethodBase.GetCurrentMethod(), myParams, risu) Then
                ds = CType(myParams(0), DataSet)
                strError = NTSCStr(myParams(9))
                Return CBool(risu)
            End If

            ' Forwards with bTerzista False and strNetProDB empty to the fourteen-parameter
            ' overload.
            Return SalvaDocumento(ds, strState, bModPM, bModTCO, bProgrCambiato,
                                    bNuovoDaImportExport, dtInizEser, bCarichiProdDaAvmg, bAggnumprot, strError,
                                    bCa2, bModSQ, False, "")

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try
    End Function
    '********************************************************************************
    '	Salva situazione prec. di un documento
    '********************************************************************************
    Public Overridable Function SalvaDocumento(ByRef ds As DataSet, strState As String, bModPM As Boolean, bModTCO As Boolean, bProgrCambiato As Boolean,
                                                bNuovoDaImportExport As Boolean, dtInizEser As Date, bCarichiProdDaAvmg As Boolean, bAggnumprot As Boolean,
                                                ByRef strError As String, bCa2 As Boolean, bModSQ As Boolean,
                                               bTerzista As Boolean, strNetProDB As String) As Boolean

        Dim risu As Object = Nothing
        Dim myParams As ArrayList
        Try

            ' Adds bTerzista and strNetProDB at indices 12 and 13 for a custom implementation,
            ' keeping the earlier positions unchanged.
            myParams = New ArrayList(New Object() {ds, strState, bModPM, bModTCO, bProgrCambiato,
                                    bNuovoDaImportExport, dtInizEser, bCarichiProdDaAvmg, bAggnumprot, strError,
                                    bCa2, bModSQ, bTerzista, strNetProDB})

            If CheckInvokeCustomFunction(CustomClass, Me, MethodBase.GetCurrentMethod(), myParams, risu) Then
                ds = CType(myParams(0), DataSet)
                strError = NTSCStr(myParams(9))
                Return CBool(risu)
            End If

            ' At this step the chain passes True for bFlagRielabFattDiffSuVariazioneDDT. Every
            ' shorter overload reaches the fifteen-parameter version with that flag set.
            Return SalvaDocumento(ds, strState, bModPM, bModTCO, bProgrCambiato,
                                    bNuovoDaImportExport, dtInizEser, bCarichiProdDaAvmg, bAggnumprot, strError,
                                    bCa2, bModSQ, bTerzista, strNetProDB, True)

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try
    End Function
    '********************************************************************************
    '	Salva situazione prec. di un documento
    '********************************************************************************
    Public Overridable Function SalvaDocumento(ByRef ds As DataSet, strState As String, bModPM As Boolean, bModTCO As Boolean, bProgrCambiato As Boolean,
                                                bNuovoDaImportExport As Boolean, dtInizEser As Date, bCarichiProdDaAvmg As Boolean, bAggnumprot As Boolean,
                                                ByRef strError As String, bCa2 As Boolean, bModSQ As Boolean,
                                                bTerzista As Boolean, strNetProDB As String, bFlagRielabFattDiffSuVariazioneDDT As Boolean) As Boolean

        Dim risu As Object = Nothing
        Dim myParams As ArrayList
        Try

            ' The list now holds all fifteen arguments, with the flag at index 14. Only indices 0
            ' and 9 are copied back after a custom call.
            myParams = New ArrayList(New Object() {ds, strState, bModPM, bModTCO, bProgrCambiato,
                                    bNuovoDaImportExport, dtInizEser, bCarichiProdDaAvmg, bAggnumprot, strError,
                                    bCa2, bModSQ, bTerzista, strNetProDB, bFlagRielabFattDiffSuVariazioneDDT})

            If CheckInvokeCustomFunction(CustomClass, Me, MethodBase.GetCurrentMethod(), myParams, risu) Then
                ds = CType(myParams(0), DataSet)
                strError = NTSCStr(myParams(9))
                Return CBool(risu)
            End If

            ' The chain continues into a seventeen-argument SalvaDocumento, passing False for the
            ' two added arguments.
            Return SalvaDocumento(ds, strState, bModPM, bModTCO, bProgrCambiato,
                                    bNuovoDaImportExport, dtInizEser, bCarichiProdDaAvmg, bAggnumprot, strError,
                                    bCa2, bModSQ, bTerzista, strNetProDB, bFlagRielabFattDiffSuVariazioneDDT, False, False)

        Catch ex As Exception
            ' Errors from the custom check or from the deeper overload are wrapped again here, so
            ' a failure deep in the chain passes through each overload's handler on its way out.
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try
    End Function


End Class
