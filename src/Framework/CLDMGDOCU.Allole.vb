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
        Dim strWhere As String = " WHERE codditt = " & CStrSQL(strDitta) & " AND ale_tipork = " & CStrSQL(strTipork) & _
                                 " AND ale_anno = " & nAnno & " AND ale_serie = " & CStrSQL(strSerie) & " AND ale_numdoc = " & lNumdoc
        Dim strSQL As String = "SELECT ale_tiporkl, ale_annol, ale_seriel, ale_numdocl FROM allole" & strWhere
        Try
            For Each dtr As DataRow In OpenRecordset(strSQL, , dbConn).Rows
                ' fcancella takes the start of the financial year as its callers pass it, and needs none.
                strSQL = "bussp_bsveboll9_fcancella " & CStrSQL(dtr!ale_tiporkl) & ", " & NTSCInt(dtr!ale_annol) & ", " & _
                         CStrSQL(dtr!ale_seriel) & ", " & NTSCInt(dtr!ale_numdocl) & ", 1, NULL, " & TrovaNdecSuPrzUn(0) & ", " & _
                         CStrSQL(strDitta) & ", 'S'"
                Execute(strSQL, , dbConn)
            Next
            strSQL = "DELETE FROM allole" & strWhere
            Execute(strSQL, , dbConn)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

End Class
