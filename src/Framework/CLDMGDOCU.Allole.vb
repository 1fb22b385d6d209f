Imports System.Data.Common

' Services of the base class for deleting a document: the documents its allocations generated.
Partial Public Class CLDMGDOCU

    ''' <summary>
    ''' Removes the documents that a document's allocations and reversals generated (allole links them to
    ''' it, e.g. the reversal of an advance-payment invoice): each one's effects are taken back and its
    ''' rows removed (bussp_bsveboll9_fcancella, size rows included), then the links. Runs on dbConn;
    ''' bPar comes False from DeleteDoc and is not used here.
    ''' </summary>
    Public Function DeleteDocAllole(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                    ByVal lNumdoc As Integer, ByVal bPar As Boolean, ByVal dbConn As DbConnection) As Boolean
        Dim strWhere As String = " WHERE codditt = @p0 AND ale_tipork = @p1 AND ale_anno = @p2 AND ale_serie = @p3 AND ale_numdoc = @p4"
        Dim oChiave() As Object = {strDitta, strTipork, nAnno, strSerie, lNumdoc}
        Dim strSQL As String = "SELECT ale_tiporkl, ale_annol, ale_seriel, ale_numdocl FROM allole" & strWhere
        Try
            For Each dtr As DataRow In LeggiPar(strSQL, dbConn, oChiave).Rows
                ' fcancella takes the start of the financial year as its callers pass it, and needs none (@p5).
                strSQL = "bussp_bsveboll9_fcancella @p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8"
                EseguiPar(strSQL, dbConn, NTSCStr(dtr("ale_tiporkl")), NTSCInt(dtr("ale_annol")), NTSCStr(dtr("ale_seriel")), NTSCInt(dtr("ale_numdocl")), _
                          1, Nothing, TrovaNdecSuPrzUn(0), strDitta, "S")
            Next
            strSQL = "DELETE FROM allole" & strWhere
            EseguiPar(strSQL, dbConn, oChiave)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

End Class
