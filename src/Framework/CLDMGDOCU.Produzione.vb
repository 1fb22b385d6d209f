Imports System.Data.Common

' Services of the base class for sizes and projects: what a document's per-size quantities do to the
' size progressives (lotcprotc) and to the sizes of the order lines they fulfil (movordtc), and the
' project progress of its lines (proeseb).
Partial Public Class CLDMGDOCU

#Region "Sizes"
    ' The document's lines that have sizes (movmagtc, t.*), with article, warehouses, phase, job, lot, the
    ' stock sign of each causale (xx_esist, xx_esist2; 0 without) and the order line they fulfil.
    Private Function RigheTC(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                             ByVal lNumdoc As Integer, ByVal dbConn As DbConnection) As DataTable
        Return LeggiPar("SELECT m.mm_codart, m.mm_magaz, m.mm_magaz2, m.mm_fase, m.mm_commeca, m.mm_lotto, m.mm_ortipo," & _
            " m.mm_oranno, m.mm_orserie, m.mm_ornum, m.mm_orriga, COALESCE(c1.tb_esist, 0) AS xx_esist," & _
            " COALESCE(c2.tb_esist, 0) AS xx_esist2, t.*" & _
            " FROM ((" & IIf(strTipork = "W", "movprb", "movmag").ToString & " m INNER JOIN movmagtc t ON t.codditt = m.codditt" & _
            " AND t.mm_tipork = m.mm_tipork AND t.mm_anno = m.mm_anno AND t.mm_serie = m.mm_serie" & _
            " AND t.mm_numdoc = m.mm_numdoc AND t.mm_riga = m.mm_riga)" & _
            " LEFT JOIN tabcaum c1 ON c1.codditt = m.codditt AND c1.tb_codcaum = m.mm_causale)" & _
            " LEFT JOIN tabcaum c2 ON c2.codditt = m.codditt AND c2.tb_codcaum = m.mm_causale2 AND m.mm_causale2 <> 0" & _
            " WHERE m.codditt = @p0 AND m.mm_tipork = @p1 AND m.mm_anno = @p2 AND m.mm_serie = @p3 AND m.mm_numdoc = @p4", _
            dbConn, strDitta, strTipork, nAnno, strSerie, lNumdoc)
    End Function

    ' The values of a statement on a line's sizes: oChiave (its key, from @p0 on), then the line's 24 size
    ' quantities (mm_quant01..24) times dFattore.
    Private Shared Function QuantTaglie(ByVal oChiave() As Object, ByVal dtr As DataRow, ByVal dFattore As Decimal) As Object()
        Dim oValori(oChiave.Length + 23) As Object
        oChiave.CopyTo(oValori, 0)
        For i As Integer = 1 To 24
            oValori(oChiave.Length + i - 1) = dFattore * NTSCDec(dtr("mm_quant" & i.ToString("00")))
        Next
        Return oValori
    End Function

    ' "strCampo01 = strCampo01 + @pN, ..." for the 24 sizes, their quantities the parameters from @p(nPrimo) on.
    Private Shared Function SommaTaglie(ByVal strCampo As String, ByVal nPrimo As Integer) As String
        Dim strSomme As String = ""
        For i As Integer = 1 To 24
            strSomme &= IIf(i = 1, "", ", ").ToString & strCampo & i.ToString("00") & " = " & strCampo & i.ToString("00") & " + @p" & (nPrimo + i - 1)
        Next
        Return strSomme
    End Function

    ''' <summary>
    ''' Applies (nStorna 0) or takes back (1) a document's per-size quantities on the size progressives of
    ''' article, warehouse, phase, job and lot (lotcprotc, no location), as bussp_bsveboll9_faggiorn2 does for
    ''' the whole line on artpro: each size moves by its quantity times the stock sign of the line's causale,
    ''' and of the second causale on the second warehouse; a missing row is created. Picking notes (W) move
    ''' no stock. Runs on dbConn, in its transaction.
    ''' </summary>
    Public Function AggArtproTC(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                ByVal lNumdoc As Integer, ByVal nStorna As Integer, ByVal dbConn As DbConnection) As Boolean
        Dim strSQL As String = ""
        If strTipork = "W" Then Return True
        ' The row's key (@p0 to @p5) and its 24 sizes (@p6 on), the same for every line.
        Dim strCampi() As String = {"codditt", "apt_codart", "apt_magaz", "apt_fase", "apt_commeca", "apt_lotto"}
        Dim strWhere As String = ""
        For i As Integer = 0 To strCampi.Length - 1
            strWhere &= " AND " & strCampi(i) & " = @p" & i
        Next
        Dim strTaglie As String = ""
        For i As Integer = 1 To 24
            strTaglie &= ", apt_esist" & i.ToString("00")
        Next
        Dim strUpdate As String = "UPDATE lotcprotc SET " & SommaTaglie("apt_esist", 6) & " WHERE apt_ubicaz = ''" & strWhere
        Dim strInsert As String = "INSERT INTO lotcprotc (" & String.Join(", ", strCampi) & strTaglie & ") VALUES (" & NomiPar(0, 30) & ")"
        Try
            For Each dtr As DataRow In RigheTC(strDitta, strTipork, nAnno, strSerie, lNumdoc, dbConn).Rows
                For Each oMagaz() As Object In {New Object() {dtr("mm_magaz"), dtr("xx_esist")}, New Object() {dtr("mm_magaz2"), dtr("xx_esist2")}}
                    If NTSCInt(oMagaz(1)) = 0 Then Continue For
                    Dim oValori() As Object = QuantTaglie({strDitta, NTSCStr(dtr("mm_codart")), NTSCInt(oMagaz(0)), NTSCInt(dtr("mm_fase")), _
                                                           NTSCInt(dtr("mm_commeca")), NTSCInt(dtr("mm_lotto"))}, dtr, IIf(nStorna = 0, 1, -1) * NTSCInt(oMagaz(1)))
                    strSQL = strUpdate
                    If EseguiPar(strSQL, dbConn, oValori) = 0 Then
                        strSQL = strInsert
                        EseguiPar(strSQL, dbConn, oValori)
                    End If
                Next
            Next
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Applies (nStorna 0) or takes back (1) a document's per-size quantities on the sizes of the order lines
    ''' its lines fulfil (mm_ortipo .. mm_orriga), as bussp_bsveboll9_faggiorn2 does for the whole line: stock
    ''' documents move the fulfilled sizes (movordtc mo_quaeva01..24), picking notes (W, movprb) the picked
    ''' ones (mo_quapre01..24). Runs on dbConn, in its transaction.
    ''' </summary>
    Public Function AggMovOrdTC(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                ByVal lNumdoc As Integer, ByVal nStorna As Integer, ByVal dbConn As DbConnection) As Boolean
        Dim strSQL As String = ""
        Try
            For Each dtr As DataRow In RigheTC(strDitta, strTipork, nAnno, strSerie, lNumdoc, dbConn).Select("mm_ornum <> 0")
                strSQL = "UPDATE movordtc SET " & SommaTaglie(IIf(strTipork = "W", "mo_quapre", "mo_quaeva").ToString, 6) & _
                         " WHERE codditt = @p0 AND mo_tipork = @p1 AND mo_anno = @p2 AND mo_serie = @p3 AND mo_numord = @p4 AND mo_riga = @p5"
                EseguiPar(strSQL, dbConn, QuantTaglie({strDitta, NTSCStr(dtr("mm_ortipo")), NTSCInt(dtr("mm_oranno")), NTSCStr(dtr("mm_orserie")), _
                                                       NTSCInt(dtr("mm_ornum")), NTSCInt(dtr("mm_orriga"))}, dtr, IIf(nStorna = 0, 1, -1)))
            Next
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function
#End Region

#Region "Project progress"
    ''' <summary>
    ''' Keeps the project progress of one document line (proeseb, one row per line booked on a task) in
    ''' step: nStorna 1 removes the line's row (strOrigine "MOVMAG", the saved line), 0 writes it anew from
    ''' the line being saved (strOrigine "MMTRANS": the ec_ fields of the dttCorpo row with ec_riga lRiga),
    ''' dated strData; a line without a task writes none. strDestinazione is "PROESEB", the only one; nPar1
    ''' and nPar2 are taken as callers pass them. Runs on dbConn, in its transaction.
    ''' </summary>
    Public Function AggProesebDaMovmagDao(ByVal strDitta As String, ByVal nStorna As Integer, ByVal strOrigine As String, ByVal nPar1 As Integer, _
                                          ByVal strDestinazione As String, ByVal nPar2 As Integer, ByVal strTipork As String, ByVal nAnno As Integer, _
                                          ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal lRiga As Integer, ByVal strData As String, _
                                          ByVal dbConn As DbConnection, ByVal dttCorpo As DataTable) As Boolean
        Dim oChiave() As Object = {strDitta, strTipork, nAnno, strSerie, lNumdoc, lRiga}
        Dim strSQL As String = "DELETE FROM proeseb WHERE codditt = @p0 AND peb_tipork = @p1 AND peb_anno = @p2 AND peb_serie = @p3" & _
                               " AND peb_numdoc = @p4 AND peb_riga = @p5"
        Try
            EseguiPar(strSQL, dbConn, oChiave)
            If nStorna <> 0 Then Return True
            Dim dtr As DataRow = dttCorpo.Select("ec_riga = " & lRiga)(0)
            If NTSCInt(dtr("ec_pmtaskid")) = 0 Then Return True
            strSQL = "INSERT INTO proeseb (codditt, peb_tipork, peb_anno, peb_serie, peb_numdoc, peb_riga, peb_taskid, peb_commeca," & _
                     " peb_data, peb_quant, peb_valore, peb_qtadis, peb_valdis, peb_salcon) VALUES (" & NomiPar(0, 14) & ")"
            EseguiPar(strSQL, dbConn, strDitta, strTipork, nAnno, strSerie, lNumdoc, lRiga, NTSCInt(dtr("ec_pmtaskid")), _
                      NTSCInt(dtr("ec_commeca")), DataPar(strData), NTSCDec(dtr("ec_quant")), NTSCDec(dtr("ec_valore")), _
                      NTSCDec(dtr("ec_pmqtadis")), NTSCDec(dtr("ec_pmvaldis")), NTSCStr(dtr("ec_pmsalcon")))
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function
#End Region

End Class
