Imports System.Data.Common

' Services of the base class that reach beyond the stock documents: analytic accounting (priana2),
' instance ids of work tables and key sets, and the order status in the external order database.
Partial Public Class CLDMGDOCU

#Region "Instance ids"
    ''' <summary>
    ''' Takes the next instance id of strNome (1 the first time) in tblinstid, on a connection and
    ''' transaction of its own so that two callers never get the same id. bPar is taken as callers pass it.
    ''' </summary>
    Public Function GetTblInstId(ByVal strNome As String, ByVal bPar As Boolean) As Integer
        Dim strWhere As String = " WHERE ti_nome = @p0"
        Using dbConn As DbConnection = ApriDB(), dbTr As DbTransaction = dbConn.BeginTransaction, _
              dbCmd As DbCommand = CreaComando("", dbConn, False, {strNome})
            Try
                dbCmd.Transaction = dbTr
                dbCmd.CommandText = "UPDATE tblinstid SET ti_instid = ti_instid + 1" & strWhere
                If dbCmd.ExecuteNonQuery = 0 Then
                    dbCmd.CommandText = "INSERT INTO tblinstid (ti_nome, ti_instid) VALUES (@p0, 1)"
                    dbCmd.ExecuteNonQuery()
                End If
                dbCmd.CommandText = "SELECT ti_instid FROM tblinstid" & strWhere
                GetTblInstId = NTSCInt(dbCmd.ExecuteScalar)
                dbTr.Commit()
            Catch ex As Exception
                Throw New NTSException(GestError(ex, Me, dbCmd.CommandText, oApp.InfoError, "", False))
            End Try
        End Using
    End Function

    ''' <summary>Gives nId back to strNome when it is still the last one taken, so that the ids do not keep growing.</summary>
    Public Sub ResetTblInstId(ByVal strNome As String, ByVal bPar As Boolean, ByVal nId As Integer)
        Dim strSQL As String = "UPDATE tblinstid SET ti_instid = @p0 WHERE ti_nome = @p1 AND ti_instid = @p2 AND ti_instid > 0"
        Try
            EseguiPar(strSQL, Nothing, nId - 1, strNome, nId)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Sub
#End Region

#Region "Analytic accounting"
    ''' <summary>
    ''' Writes the analytic entries of a saved document into priana2: one per line of nonzero value (for a
    ''' type T also those of its companion U), dated strDatdoc, on the header's counter-account and the
    ''' line's job, not yet registered in general accounting (pa2_numreg 0), numbered on from the
    ''' company's last pa2_progr and marked with the CA2 transaction key nTTKey. bPar is taken as callers pass it.
    ''' </summary>
    Public Function ScriviPriana2DaTestmag(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                           ByVal lNumdoc As Integer, ByVal strDatdoc As String, ByVal dbConn As DbConnection, _
                                           ByVal nTTKey As Integer, ByVal bPar As Boolean) As Boolean
        Dim strSQL As String = "INSERT INTO priana2 (codditt, pa2_progr, pa2_numreg, pa2_mmtipork, pa2_mmanno, pa2_mmserie, pa2_mmnumdoc," & _
            " pa2_mmriga, pa2_datreg, pa2_conto, pa2_commeca, pa2_importo, pa2_ttkey)" & _
            " SELECT testmag.codditt, (SELECT COALESCE(MAX(pa2_progr), 0) FROM priana2 WHERE codditt = @p0)" & _
            " + ROW_NUMBER() OVER (ORDER BY mm_tipork, mm_riga), 0, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga," & _
            " @p1, tm_controp, mm_commeca, mm_valore, @p2 FROM " & strJoinTestmagMovmag & _
            " WHERE testmag.codditt = @p0 AND testmag.tm_tipork IN (@p3" & IIf(strTipork = "T", ", 'U'", "").ToString & ")" & _
            " AND testmag.tm_anno = @p4 AND testmag.tm_serie = @p5 AND testmag.tm_numdoc = @p6 AND mm_valore <> 0"
        Try
            EseguiPar(strSQL, dbConn, strDitta, DataPar(strDatdoc), nTTKey, strTipork, nAnno, strSerie, lNumdoc)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function
#End Region

#Region "External order database"
    ''' <summary>
    ''' Writes into statoord of the order database strNetProDB (nothing to do when it is "") the status of
    ''' the order lines (types R, O, H) that the document's lines fulfil, as movord has it on dbConn after
    ''' the save or delete: ds holds TESTA and the lines, CORPO (ec_) or, from DeleteDoc, CORPO_DEL (mm_).
    ''' It runs in the transaction of dbConn, switching the connection to strNetProDB for the writes.
    ''' </summary>
    Public Function SalvaOrdineAggNetPro(ByVal ds As DataSet, ByVal strState As String, ByVal strNetProDB As String, _
                                         ByRef strError As String, ByVal dbConn As DbConnection) As Boolean
        Dim strSQL As String = ""
        If strNetProDB = "" Then Return True
        Dim strPref As String = IIf(ds.Tables.Contains("CORPO_DEL"), "mm_", "ec_").ToString
        Dim strDitta As String = NTSCStr(ds.Tables("TESTA").Rows(0).Item("codditt"))
        Dim strRighe As New List(Of String)
        Dim oValori As New List(Of Object) From {strDitta}
        For Each dtr As DataRow In ds.Tables(IIf(strPref = "mm_", "CORPO_DEL", "CORPO").ToString).Select( _
                strPref & "ornum <> 0 AND " & strPref & "ortipo IN ('R', 'O', 'H')")
            Dim n As Integer = oValori.Count
            strRighe.Add(String.Format("(mo_tipork = @p{0} AND mo_anno = @p{1} AND mo_serie = @p{2} AND mo_numord = @p{3} AND mo_riga = @p{4})", _
                                       n, n + 1, n + 2, n + 3, n + 4))
            oValori.AddRange({NTSCStr(dtr(strPref & "ortipo")), NTSCInt(dtr(strPref & "oranno")), NTSCStr(dtr(strPref & "orserie")), _
                              NTSCInt(dtr(strPref & "ornum")), NTSCInt(dtr(strPref & "orriga"))})
        Next
        If strRighe.Count = 0 Then Return True

        Dim strDb As String = dbConn.Database
        Try
            strSQL = "SELECT mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga, mo_quant, mo_quaeva, mo_flevas FROM movord" & _
                     " WHERE codditt = @p0 AND (" & String.Join(" OR ", strRighe) & ")"
            Dim dttOrd As DataTable = LeggiPar(strSQL, dbConn, oValori.ToArray)
            dbConn.ChangeDatabase(strNetProDB)
            For Each dtr As DataRow In dttOrd.Rows
                Dim oStato() As Object = {strDitta, NTSCStr(dtr("mo_tipork")), NTSCInt(dtr("mo_anno")), NTSCStr(dtr("mo_serie")), NTSCInt(dtr("mo_numord")), _
                                          NTSCInt(dtr("mo_riga")), NTSCDec(dtr("mo_quant")), NTSCDec(dtr("mo_quaeva")), NTSCStr(dtr("mo_flevas"))}
                strSQL = "DELETE FROM statoord WHERE codditt = @p0 AND so_tipork = @p1 AND so_anno = @p2 AND so_serie = @p3" & _
                         " AND so_numord = @p4 AND so_riga = @p5"
                EseguiPar(strSQL, dbConn, oStato(0), oStato(1), oStato(2), oStato(3), oStato(4), oStato(5))
                strSQL = "INSERT INTO statoord (codditt, so_tipork, so_anno, so_serie, so_numord, so_riga, so_quant, so_quaeva, so_flevas)" & _
                         " VALUES (" & NomiPar(0, 9) & ")"
                EseguiPar(strSQL, dbConn, oStato)
            Next
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        Finally
            If dbConn.State = ConnectionState.Open AndAlso dbConn.Database <> strDb Then dbConn.ChangeDatabase(strDb)
        End Try
    End Function
#End Region

End Class
