Imports System.Data.Common

' Quality control: how the goods a document brings in are inspected.
Partial Public Class CLDMGDOCU

    ''' <summary>
    ''' The quality agreement (contrda) that covers strCodart on the date strData: the most specific
    ''' one for the supplier lConto, the causale and the phase (a 0 there covers any), the latest
    ''' started among equals. It gives the type of inspection (camtcon), the sampling plan (compcam)
    ''' and, in nCodLivello and nFinoAQta, the quality class and level the plan is read with; all 0
    ''' when no agreement covers the article. strProgramma, strTipork, nMagaz, nPar and bPar tell
    ''' the caller's context and are not used here. Errors are thrown.
    ''' </summary>
    Public Function CercaContrda(ByVal strDitta As String, ByVal strProgramma As String, ByVal strTipork As String, ByVal nMagaz As Integer, _
                                 ByVal lConto As Integer, ByVal nPar As Integer, ByVal strCodart As String, ByVal nCausale As Integer, _
                                 ByVal nFase As Integer, ByVal strData As String, ByVal bPar As Boolean, ByRef nTipoCollaudo As Integer, _
                                 ByRef nCodPiano As Integer, ByRef nCodLivello As Integer, ByRef nFinoAQta As Integer, _
                                 ByVal dbConn As DbConnection) As Boolean
        Dim strSQL As String = "SELECT TOP 1 cd_codtcon, cd_codpcam, cd_codclaq, cd_codlivq FROM contrda" & _
                               " WHERE codditt = @p0 AND cd_codart = @p1 AND cd_conto IN (0, @p2) AND cd_causale IN (0, @p3)" & _
                               " AND cd_fase IN (0, @p4) AND cd_dtinival <= @p5 AND (cd_dtfinval IS NULL OR cd_dtfinval >= @p5)" & _
                               " ORDER BY cd_conto DESC, cd_causale DESC, cd_fase DESC, cd_dtinival DESC"
        Try
            Dim dttTmp As DataTable = LeggiPar(strSQL, dbConn, strDitta, strCodart, lConto, nCausale, nFase, DataPar(strData))
            Dim dtr As DataRow = dttTmp.NewRow
            If dttTmp.Rows.Count > 0 Then dtr = dttTmp.Rows(0)
            nTipoCollaudo = NTSCInt(dtr("cd_codtcon"))
            nCodPiano = NTSCInt(dtr("cd_codpcam"))
            nCodLivello = NTSCInt(dtr("cd_codclaq"))
            nFinoAQta = NTSCInt(dtr("cd_codlivq"))
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

End Class
