Imports System.Data.Common

' Services of the base class that the jobs of later issues fill in. Until then each one says which
' issue brings it.
Partial Public Class CLDMGDOCU

    Private Shared Function DaFare(ByVal strIssue As String) As Exception
        Return New NotImplementedException("Brought by issue " & strIssue)
    End Function

    Public Function AggArtproTC(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                ByVal lNumdoc As Integer, ByVal nStorna As Integer, ByVal dbConn As DbConnection) As Boolean
        Throw DaFare("6")
    End Function

    Public Function AggMovOrdTC(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                ByVal lNumdoc As Integer, ByVal nStorna As Integer, ByVal dbConn As DbConnection) As Boolean
        Throw DaFare("6")
    End Function

    Public Function AggProesebDaMovmagDao(ByVal strDitta As String, ByVal nStorna As Integer, ByVal strOrigine As String, ByVal nPar1 As Integer, _
                                          ByVal strDestinazione As String, ByVal nPar2 As Integer, ByVal strTipork As String, ByVal nAnno As Integer, _
                                          ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal lRiga As Integer, ByVal strData As String, _
                                          ByVal dbConn As DbConnection, ByVal dttCorpo As DataTable) As Boolean
        Throw DaFare("6")
    End Function

    Public Function CercaContrda(ByVal strDitta As String, ByVal strProgramma As String, ByVal strTipork As String, ByVal nMagaz As Integer, _
                                 ByVal lConto As Integer, ByVal nPar As Integer, ByVal strCodart As String, ByVal nCausale As Integer, _
                                 ByVal nFase As Integer, ByVal strData As String, ByVal bPar As Boolean, ByRef nTipoCollaudo As Integer, _
                                 ByRef nCodPiano As Integer, ByRef nCodLivello As Integer, ByRef nFinoAQta As Integer, _
                                 ByVal dbConn As DbConnection) As Boolean
        Throw DaFare("7")
    End Function

    Public Function DeleteDocAllole(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                    ByVal lNumdoc As Integer, ByVal bPar As Boolean, ByVal dbConn As DbConnection) As Boolean
        Throw DaFare("5")
    End Function

End Class
