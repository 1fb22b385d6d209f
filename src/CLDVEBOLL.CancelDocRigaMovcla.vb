Imports System.Data.SqlClient
Imports SytaVan.CLN__STD
Imports SytaVan.CLDBORDER
Imports SytaVan.CLE__APP
Imports SytaVan.CLDUTIORDINI
Imports SytaVan.CLDUTIGIACENZE


Partial Public Class CLDVEBOLL
    Inherits CLDMGDOCU

    ''' <summary>
    ''' Builds and runs lookup queries used when cancelling documents or their rows. Three functions
    ''' search for the first record that ties the given document (or one of its rows) to some other
    ''' document: one searches movcla, and two search movmag through two different sets of link
    ''' columns. Another reads the 72 quantity columns from movordtc for the order row referenced by
    ''' a given data row, and an overload of ApriDocumento forwards its call with a trailing 0.
    ''' Every query function hands its result back through a ByRef DataTable, returns True and wraps
    ''' any error in an NTSException.
    ''' </summary>
    Public Overridable Function CheckCancelDocRiga_movcla(ByVal strDitta As String, ByVal strTipo As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal lRiga As Integer, _
                                        ByRef dttTmp As DataTable) As Boolean
        'Funzione che controlla l'annullamento 
        Dim strSQL As String = ""

        Try
            ' The movcla row must point in to this document through its mc_in columns, and the OR
            ' group rejects rows whose mc_ou columns name that same document. If lRiga is 0 the
            ' row test is left out of both groups, so the whole document is checked. If lRiga is
            ' 3, a link to row 4 of the same document still counts as another document. If lRiga
            ' is 0, that same link is treated as a self-reference and skipped.
            strSQL = "SELECT TOP 1 mc_outipo, mc_ouanno, mc_ouserie, mc_ounum, mc_ouriga" & _
                        " FROM movcla" & _
                        " WHERE codditt = " & CStrSQL(strDitta) & _
                        " AND mc_intipo = " & CStrSQL(strTipo) & _
                        " AND mc_inanno = " & nAnno & _
                        " AND mc_inserie = " & CStrSQL(strSerie) & _
                        " AND mc_innum = " & lNumdoc & _
                        IIf(lRiga > 0, " AND mc_inriga = " & lRiga, "").ToString & _
                        " AND (mc_outipo <> " & CStrSQL(strTipo) & _
                        " OR mc_ouanno <> " & nAnno & _
                        " OR mc_ouserie <> " & CStrSQL(strSerie) & _
                        " OR mc_ounum <> " & lNumdoc & _
                        IIf(lRiga > 0, " OR mc_ouriga <> " & lRiga, "").ToString & _
                     ")"
            ' TOP 1 returns at most one row, so an empty table means nothing else is linked and a
            ' single row names the first linked document found.
            dttTmp = OpenRecordset(strSQL)
            Return True
        Catch ex As Exception
            ' GestError receives the SQL text, so a failure report shows the exact statement that
            ' ran.
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    Public Overridable Function CheckCancelDocRiga_movcla2(ByVal strDitta As String, ByVal strTipo As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal lRiga As Integer, _
                                        ByRef dttTmp As DataTable) As Boolean
        'Funzione che controlla l'annullamento 
        Dim strSQL As String = ""

        Try
            ' The query follows the same pattern against movmag, matching the mm_cl link columns
            ' to the document and excluding movmag rows that are that same document.
            strSQL = "SELECT TOP 1 mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga" & _
                        " FROM movmag" & _
                        " WHERE codditt = " & CStrSQL(strDitta) & _
                        " AND mm_cltipo = " & CStrSQL(strTipo) & _
                        " AND mm_clanno = " & nAnno & _
                        " AND mm_clserie = " & CStrSQL(strSerie) & _
                        " AND mm_clnum = " & lNumdoc & _
                        IIf(lRiga > 0, " AND mm_clriga = " & lRiga, "").ToString & _
                        " AND (mm_tipork <> " & CStrSQL(strTipo) & _
                         " OR mm_anno <> " & nAnno & _
                        " OR mm_serie <> " & CStrSQL(strSerie) & _
                        " OR mm_numdoc <> " & lNumdoc & _
                        IIf(lRiga > 0, " OR mm_riga <> " & lRiga, "").ToString & _
                     ")"
            ' An empty result means no movmag row other than the document itself carries this
            ' mm_cl link.
            dttTmp = OpenRecordset(strSQL)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    Public Overridable Function CheckCancelDocRiga_movcla3(ByVal strDitta As String, ByVal strTipo As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal lRiga As Integer, _
                                        ByRef dttTmp As DataTable) As Boolean
        'Funzione che controlla l'annullamento 
        Dim strSQL As String = ""

        Try
            ' The query repeats the mm_cl check but uses the mm_cc link columns, so the same
            ' document can be linked to movmag by either column set.
            strSQL = "SELECT TOP 1 mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga" & _
                        " FROM movmag" & _
                        " WHERE codditt = " & CStrSQL(strDitta) & _
                        " AND mm_cctipo = " & CStrSQL(strTipo) & _
                        " AND mm_ccanno = " & nAnno & _
                        " AND mm_ccserie = " & CStrSQL(strSerie) & _
                        " AND mm_ccnum = " & lNumdoc & _
                        IIf(lRiga > 0, " AND mm_ccriga = " & lRiga, "").ToString & _
                        " AND (mm_tipork <> " & CStrSQL(strTipo) & _
                        " OR mm_anno <> " & nAnno & _
                        " OR mm_serie <> " & CStrSQL(strSerie) & _
                        " OR mm_numdoc <> " & lNumdoc & _
                        IIf(lRiga > 0, " OR mm_riga <> " & lRiga, "").ToString & _
                     ")"
            ' As above, at most one row is returned and an empty table means no such link was
            ' found.
            dttTmp = OpenRecordset(strSQL)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))

        End Try
    End Function

    ''' <summary>
    ''' Returns the current, previous and evaded quantity groups (24 columns each) of the order row
    ''' that dtrRow points to through its ec_or columns.
    ''' </summary>
    Public Overridable Function TCOOrdiniCollegati(ByVal dtrRow As DataRow, ByRef dttOut As DataTable) As Boolean
        Dim strSQL As String = ""

        Try
            With dtrRow
                ' The key comes from dtrRow. A missing column makes Item throw, which the Catch
                ' below wraps. Numeric parts go through NTSCInt before being concatenated.
                strSQL = " SELECT " & _
                        "mo_quant01, mo_quant02, mo_quant03, mo_quant04, mo_quant05, mo_quant06, " & _
                        "mo_quant07, mo_quant08, mo_quant09, mo_quant10, mo_quant11, mo_quant12, " & _
                        "mo_quant13, mo_quant14, mo_quant15, mo_quant16, mo_quant17, mo_quant18, " & _
                        "mo_quant19, mo_quant20, mo_quant21, mo_quant22, mo_quant23, mo_quant24, " & _
                        "mo_quapre01, mo_quapre02, mo_quapre03, mo_quapre04, mo_quapre05, " & _
                        "mo_quapre06, mo_quapre07, mo_quapre08, mo_quapre09, mo_quapre10, " & _
                        "mo_quapre11, mo_quapre12, mo_quapre13, mo_quapre14, mo_quapre15, " & _
                        "mo_quapre16, mo_quapre17, mo_quapre18, mo_quapre19, mo_quapre20, " & _
                        "mo_quapre21, mo_quapre22, mo_quapre23, mo_quapre24, mo_quaeva01, " & _
                        "mo_quaeva02, mo_quaeva03, mo_quaeva04, mo_quaeva05, mo_quaeva06, " & _
                        "mo_quaeva07, mo_quaeva08, mo_quaeva09, mo_quaeva10, mo_quaeva11, " & _
                        "mo_quaeva12, mo_quaeva13, mo_quaeva14, mo_quaeva15, mo_quaeva16, " & _
                        "mo_quaeva17, mo_quaeva18, mo_quaeva19, mo_quaeva20, mo_quaeva21, " & _
                        "mo_quaeva22, mo_quaeva23, mo_quaeva24 " & _
                        "FROM movordtc  " & _
                        "WHERE codditt = " & CStrSQL(.Item("codditt")) & _
                        " AND mo_tipork = " & CStrSQL(.Item("ec_ortipo")) & _
                        " AND mo_anno = " & NTSCInt(.Item("ec_oranno")) & _
                        " AND mo_serie = " & CStrSQL(.Item("ec_orserie")) & _
                        " AND mo_numord = " & NTSCInt(.Item("ec_ornum")) & _
                        " AND mo_riga = " & NTSCInt(.Item("ec_orriga"))
            End With
            ' There is no TOP here, so every movordtc row that matches the key is returned, and
            ' dttOut is empty when the referenced order row does not exist.
            dttOut = OpenRecordset(strSQL)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    Public Overridable Function ApriDocumento(ByVal strDitta As String, ByVal bNew As Boolean, ByVal strTipoDoc As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, _
        ByRef ds As DataSet, ByVal bModTCO As Boolean, ByVal bModPM As Boolean) As Boolean
        ' Forwards to the ten-argument overload, passing 0 as the last argument.
        Return ApriDocumento(strDitta, bNew, strTipoDoc, nAnno, strSerie, lNumdoc, ds, bModTCO, bModPM, 0)
    End Function

End Class
