' Runs read-only queries over movcla, movmag, testmag, tabmaga, tabcaum and tabtpbf for CLDVEBOLL.
' Results come back either through a ByRef DataTable or as a Boolean that says whether a row
' exists. Each method builds one SQL string by concatenation, passes it to the inherited
' OpenRecordset, and on any exception rethrows an NTSException built by CLN__STD.GestError, with
' the SQL text attached. The methods keep no shared state of their own. AggMovcla1 returns CodartU
' values of the same kind that AggMovcla2 takes as strCodartU, and both are keyed on the mm_pr*
' link of one document line.
Option Strict Off
Option Explicit On
Imports BDMGDOCU
Imports BN__STD
Imports BE__APP
Imports System.Data.Common
Imports System.Reflection

Partial Public Class CLDVEBOLL
	Inherits CLDMGDOCU
	
	''' <summary>
	''' Searches movcla for at most one row whose mc_in* key equals the given document line but
	''' whose mc_ou* key differs in at least one part. For example, a row with in key (T,1,S,10,3)
	''' and out key (T,1,S,10,3) is skipped, while the same row with mc_ounum 11 is returned. A True
	''' result only means the query ran, so callers must test dttOut.Rows.Count.
	''' </summary>
	Public Overridable Function CheckScaricoMovcla(ByVal strDitta As String, ByVal strTipo As String, _
                                               ByVal nAnno As Integer, ByVal strSerie As String, _
                                               ByVal lNumdoc As Integer, ByVal lRiga As Integer, _
                                               ByRef dttOut As DataTable) As Boolean
        Dim strSQL As String = ""

        ' The Catch always rethrows, so a call that returns at all returns True.
        CheckScaricoMovcla = False

        Try


            ' String arguments go through CStrSQL and numeric ones are concatenated as text. The
            ' OR group keeps only rows whose out key is not the in key itself.
            strSQL = "SELECT TOP 1 mc_outipo, mc_ouanno, mc_ouserie, mc_ounum, mc_ouriga" & " " & _
                    "FROM movcla" & " " & _
                     "WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " " & _
                     "AND mc_intipo = " & CLN__STD.CStrSQL(strTipo) & " " & _
                     "AND mc_inanno = " & nAnno & " " & _
                     "AND mc_inserie = " & CLN__STD.CStrSQL(strSerie) & " " & _
                     "AND mc_innum = " & lNumdoc & " " & _
                     "AND mc_inriga = " & lRiga & " " & _
                     "AND (" & _
                       "mc_outipo <> " & CLN__STD.CStrSQL(strTipo) & " OR mc_ouanno <> " & nAnno & " OR mc_ouserie <> " & CLN__STD.CStrSQL(strSerie) & " OR " & _
                       "mc_ounum <> " & lNumdoc & " OR mc_ouriga <> " & lRiga & ")"
            dttOut = OpenRecordset(strSQL)

            CheckScaricoMovcla = True


        Catch Err As Exception
            Throw New NTSException(CLN__STD.GestError(Err, Me, strSQL, oApp.InfoError, "", False))
        End Try
	End Function
    ''' <summary>
    ''' Same check on movmag through the mm_cl* link columns: returns a movmag line, other than the
    ''' given one, whose mm_cl* key points at the given line.
    ''' </summary>
    Public Overridable Function CheckScaricoMovcla1(ByVal strDitta As String, ByVal strTipo As String, _
                                               ByVal nAnno As Integer, ByVal strSerie As String, _
                                               ByVal lNumdoc As Integer, ByVal lRiga As Integer, _
                                               ByRef dttOut As DataTable) As Boolean
        Dim strSQL As String = ""

        CheckScaricoMovcla1 = False

        Try


            strSQL = "SELECT TOP 1 mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga" & " " & _
                    "FROM movmag" & " " & _
                     "WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " " & _
                     "AND mm_cltipo = " & CLN__STD.CStrSQL(strTipo) & " " & _
                     "AND mm_clanno = " & nAnno & " " & _
                     "AND mm_clserie = " & CLN__STD.CStrSQL(strSerie) & " " & _
                     "AND mm_clnum = " & lNumdoc & " " & _
                     "AND mm_clriga = " & lRiga & " " & _
                     "AND (" & _
                       "mm_tipork <> " & CLN__STD.CStrSQL(strTipo) & " OR mm_anno <> " & nAnno & " OR mm_serie <> " & CLN__STD.CStrSQL(strSerie) & " OR " & _
                       "mm_numdoc <> " & lNumdoc & " OR mm_riga <> " & lRiga & ")"
            dttOut = OpenRecordset(strSQL)

            CheckScaricoMovcla1 = True


        Catch Err As Exception
            Throw New NTSException(CLN__STD.GestError(Err, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function
    ''' <summary>
    ''' Same check as CheckScaricoMovcla1, but matched through the mm_cc* link columns instead of
    ''' mm_cl*.
    ''' </summary>
    Public Overridable Function CheckScaricoMovcla2(ByVal strDitta As String, ByVal strTipo As String, _
                                               ByVal nAnno As Integer, ByVal strSerie As String, _
                                               ByVal lNumdoc As Integer, ByVal lRiga As Integer, _
                                               ByRef dttOut As DataTable) As Boolean
        Dim strSQL As String = ""

        CheckScaricoMovcla2 = False

        Try


            strSQL = "SELECT TOP 1 mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga" & " " & _
                    "FROM movmag" & " " & _
                     "WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " " & _
                     "AND mm_cctipo = " & CLN__STD.CStrSQL(strTipo) & " " & _
                     "AND mm_ccanno = " & nAnno & " " & _
                     "AND mm_ccserie = " & CLN__STD.CStrSQL(strSerie) & " " & _
                     "AND mm_ccnum = " & lNumdoc & " " & _
                     "AND mm_ccriga = " & lRiga & " " & _
                     "AND (" & _
                       "mm_tipork <> " & CLN__STD.CStrSQL(strTipo) & " OR mm_anno <> " & nAnno & " OR mm_serie <> " & CLN__STD.CStrSQL(strSerie) & " OR " & _
                       "mm_numdoc <> " & lNumdoc & " OR mm_riga <> " & lRiga & ")"
            dttOut = OpenRecordset(strSQL)

            CheckScaricoMovcla2 = True


        Catch Err As Exception
            Throw New NTSException(CLN__STD.GestError(Err, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Self-joins movmag. movmagT is the single given line, at fase 0. movmagU holds the rows whose
    ''' mm_pr* key points at movmagT. The LEFT JOIN on tabmaga1 acts as an inner join, because the
    ''' WHERE requires tb_flclavo = 'C'. The result has one row per distinct movmagU article, and
    ''' Min only carries movmagT's single quantity and article through the GROUP BY. Example:
    ''' movmagT quantity 10, with two movmagU rows for article P of 4 and 6, gives QuantT 10,
    ''' CodartU P, SommaQuantU 10.
    ''' </summary>
    Public Overridable Function AggMovcla1(ByVal strDitta As String, ByVal strTipoDoc As String, _
                               ByVal nAnno As Integer, ByVal strSerie As String, _
                               ByVal lNumdoc As Integer, ByVal lRiga As Integer, _
                               ByRef dttOut As DataTable) As Boolean

        Dim strSQL As String = ""

        AggMovcla1 = False

        Try

            strSQL = "SELECT Min(movmagT.mm_quant) AS QuantT, movmagU.mm_codart AS CodartU, " & _
                       " Sum(movmagU.mm_quant) AS SommaQuantU, Sum(movmagU.mm_colli) AS SommaColliU, " & _
                       " Min(movmagT.mm_codart) AS CodartT" & _
                       " FROM (movmag AS movmagU INNER JOIN movmag AS movmagT ON (movmagU.mm_prtipo = movmagT.mm_tipork) " & _
                       " AND (movmagU.mm_pranno = movmagT.mm_anno) AND (movmagU.mm_prserie = movmagT.mm_serie) " & _
                       " AND (movmagU.mm_prnum = movmagT.mm_numdoc) AND (movmagU.mm_prriga = movmagT.mm_riga) " & _
                       " AND (movmagU.codditt = movmagT.codditt)) LEFT JOIN tabmaga AS tabmaga1 ON " & _
                       " (movmagU.mm_magaz = tabmaga1.tb_codmaga) AND (movmagU.codditt = tabmaga1.codditt)" & _
                       " WHERE movmagT.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                       " AND movmagT.mm_tipork = " & CLN__STD.CStrSQL(strTipoDoc) & _
                       " AND movmagT.mm_anno = " & nAnno.ToString & _
                       " AND movmagT.mm_serie = " & CLN__STD.CStrSQL(strSerie) & _
                       " AND movmagT.mm_numdoc = " & lNumdoc.ToString & _
                       " AND movmagT.mm_riga = " & lRiga.ToString & _
                       " AND tabmaga1.tb_flclavo = 'C'" & _
                       " AND movmagT.mm_fase = 0" & _
                       " GROUP BY movmagT.mm_riga, movmagU.mm_codart " & _
                       " ORDER BY movmagT.mm_riga"

            dttOut = OpenRecordset(strSQL)

            AggMovcla1 = True


        Catch Err As Exception
            Throw New NTSException(CLN__STD.GestError(Err, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Lists each movmag row linked through mm_pr* to the given line for article strCodartU,
    ''' skipping rows with mm_clnum 0. Rows are sorted by mm_riga and carry their mm_cl* link and
    ''' note.
    ''' </summary>
    Public Overridable Function AggMovcla2(ByVal strDitta As String, ByVal strTipoT As String, _
                               ByVal nAnno As Integer, ByVal strSerie As String, _
                               ByVal lNumdoc As Integer, ByVal lRiga As Integer, _
                               ByVal strCodartU As String, _
                               ByRef dttOut As DataTable) As Boolean

        Dim strSQL As String = ""

        AggMovcla2 = False


        Try

            strSQL = "SELECT mm_quant, mm_colli, mm_cltipo, mm_clanno, mm_clserie, mm_clnum, mm_clriga, mm_note " & _
                      " FROM movmag " & _
                      " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                      "  AND mm_prtipo = " & CLN__STD.CStrSQL(strTipoT) & " AND mm_pranno = " & nAnno & " AND mm_prserie = " & CLN__STD.CStrSQL(strSerie) & " AND mm_prnum = " & lNumdoc & " AND mm_prriga = " & lRiga & _
                      " AND mm_codart = " & CLN__STD.CStrSQL(strCodartU) & _
                      " AND mm_clnum <> 0 " & _
                      " ORDER BY mm_riga"
            dttOut = OpenRecordset(strSQL)

            AggMovcla2 = True


        Catch Err As Exception
            Throw New NTSException(CLN__STD.GestError(Err, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

    Public Overridable Function AggMovcla3(ByVal strDitta As String, ByVal strTipo As String, _
                                           ByVal nAnno As Integer, ByVal strSerie As String, _
                                           ByVal lNumdoc As Integer, ByVal strClTipo As String, _
                                           ByVal nClAnno As Integer, ByVal strClSerie As String, _
                                           ByVal lClNumdoc As Integer, ByVal lClRiga As Integer, _
                                           ByVal bNew As Boolean, _
                                           ByRef dttOut As DataTable) As Boolean
        Dim strSQL As String = ""

        Try


            strSQL = "SELECT Sum(mc_inquant * mc_carscar) AS QuantCla" & " " & _
                           "FROM movcla" & " " & _
                           "WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " " & _
                             "AND mc_intipo = " & CLN__STD.CStrSQL(strClTipo) & " AND mc_inanno = " & nClAnno & " AND mc_inserie = " & CLN__STD.CStrSQL(strClSerie) & " AND " & _
                             "mc_innum = " & lClNumdoc & " AND mc_inriga = " & lClRiga & " "

            ' Existing document: the NOT clause leaves out rows whose out key belongs to the given
            ' document on any line, since mc_ouriga is not tested.
            If Not bNew Then
                strSQL = strSQL & "AND NOT (mc_outipo = " & CLN__STD.CStrSQL(strTipo) & " AND mc_ouanno = " & nAnno & " AND mc_ouserie = " & CLN__STD.CStrSQL(strSerie) & " AND " & _
                              "mc_ounum = " & lNumdoc & ") "
            End If


            dttOut = OpenRecordset(strSQL)

            AggMovcla3 = True


        Catch Err As Exception
            Throw New NTSException(CLN__STD.GestError(Err, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Totals movmag quantity per phase from 0 up to nFase for one article and commessa. Only
    ''' warehouses with tb_flclavo C or X and causals with tb_tipcaum 'P' are counted. For example,
    ''' nFase 3 yields at most one row per phase up to 3, in ascending phase order. The tabcaum join
    ''' matches on causal code only.
    ''' </summary>
    Public Overridable Function AggMovcla4(ByVal strDitta As String, ByVal strCodart As String, _
                               ByVal nFase As Integer, _
                               ByVal lCommeca As Integer, ByRef dttOut As DataTable) As Boolean
        Dim strSQL As String = ""

        AggMovcla4 = False

        Try

            strSQL = "SELECT Sum(movmagT.mm_quant) AS QuantT, movmagT.mm_fase " & _
                        " FROM (movmag AS movmagT INNER JOIN tabcaum ON movmagT.mm_causale = tabcaum.tb_codcaum) " & _
                        " INNER JOIN tabmaga ON movmagT.codditt = tabmaga.codditt AND movmagT.mm_magaz = tabmaga.tb_codmaga " & _
                        " WHERE movmagT.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                         "  AND movmagT.mm_codart = " & CLN__STD.CStrSQL(strCodart) & _
                         " AND movmagT.mm_commeca = " & lCommeca & _
                         " AND (tabmaga.tb_flclavo = 'C' OR tabmaga.tb_flclavo = 'X') AND tabcaum.tb_tipcaum = 'P' " & _
                         " AND movmagT.mm_fase <= " & nFase & " " & _
                         " GROUP BY movmagT.mm_fase " & _
                         " ORDER BY movmagT.mm_fase "

            dttOut = OpenRecordset(strSQL)

            AggMovcla4 = True


        Catch Err As Exception
            Throw New NTSException(CLN__STD.GestError(Err, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Single total (QtaGiaResa) for exactly phase nFase, under the same warehouse filter but with
    ''' causals of tb_tipcaum 'E'.
    ''' </summary>
    Public Overridable Function AggMovcla5(ByVal strDitta As String, ByVal strTipo As String, _
                               ByVal nAnno As Integer, ByVal strSerie As String, _
                               ByVal lNumdoc As Integer, ByVal strCodart As String, _
                               ByVal nFase As Integer, ByVal lCommeca As Integer, _
                               ByVal bNew As Boolean, ByRef dttOut As DataTable) As Boolean
        Dim strSQL As String = ""

        AggMovcla5 = False

        Try
            strSQL = "SELECT Sum(mm_quant) AS QtaGiaResa" & _
                    " FROM (movmag INNER JOIN tabmaga ON movmag.codditt = tabmaga.codditt AND movmag.mm_magaz = tabmaga.tb_codmaga) INNER JOIN tabcaum ON movmag.mm_causale = tabcaum.tb_codcaum" & _
                    " WHERE movmag.codditt = " & CLN__STD.CStrSQL(strDitta) & " AND (tabmaga.tb_flclavo = 'C' OR tabmaga.tb_flclavo = 'X') AND" & _
                        " tabcaum.tb_tipcaum = 'E'" & _
                          " AND movmag.mm_codart = " & CLN__STD.CStrSQL(strCodart) & _
                        " AND movmag.mm_fase = " & nFase & _
                        " AND movmag.mm_commeca = " & lCommeca & " "

            ' Existing document: leaves out all of its own lines from the total.
            If Not bNew Then
                strSQL = strSQL & "AND NOT (mm_tipork = " & CLN__STD.CStrSQL(strTipo) & " AND mm_anno = " & nAnno & " AND mm_serie = " & CLN__STD.CStrSQL(strSerie) & " AND" & _
                        " mm_numdoc = " & lNumdoc & ") "
            End If

            dttOut = OpenRecordset(strSQL)

            AggMovcla5 = True


        Catch Err As Exception
            Throw New NTSException(CLN__STD.GestError(Err, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' movmagT rows are the lines for article strCodart at phase nFase with a 'P' causal. movmagU
    ''' rows are the phase-0 lines linked to them through mm_pr*, and their quantities are summed
    ''' per article. tabmaga and tabmaga1 are separate aliases so the T and U warehouses are each
    ''' checked for tb_flclavo C or X.
    ''' </summary>
    Public Overridable Function AggMovcla6(ByVal strDitta As String, ByVal strCodart As String, _
                           ByVal nFase As Integer, _
                           ByVal lCommeca As Integer, ByRef dttOut As DataTable) As Boolean
        Dim strSQL As String = ""

        AggMovcla6 = False

        Try

            strSQL = "SELECT movmagU.mm_codart, Sum(movmagU.mm_quant) AS QuantU FROM (((movmag AS movmagU" & _
                     " INNER JOIN movmag AS movmagT ON (movmagU.codditt = movmagT.codditt) AND (movmagU.mm_prtipo = movmagT.mm_tipork)" & _
                     " AND (movmagU.mm_pranno = movmagT.mm_anno) AND (movmagU.mm_prserie = movmagT.mm_serie)" & _
                     " AND (movmagU.mm_prnum = movmagT.mm_numdoc) AND (movmagU.mm_prriga = movmagT.mm_riga))" & _
                     " INNER JOIN tabmaga AS tabmaga1 ON movmagU.codditt = tabmaga1.codditt AND movmagU.mm_magaz = tabmaga1.tb_codmaga)" & _
                     " INNER JOIN tabcaum ON movmagT.mm_causale = tabcaum.tb_codcaum)" & _
                     " INNER JOIN tabmaga ON movmagT.codditt = tabmaga.codditt AND movmagT.mm_magaz = tabmaga.tb_codmaga" & _
                     " WHERE movmagT.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                      " AND movmagT.mm_codart = " & CLN__STD.CStrSQL(strCodart) & _
                      " AND movmagT.mm_commeca = " & lCommeca.ToString & _
                      " AND (tabmaga.tb_flclavo = 'C' OR tabmaga.tb_flclavo = 'X') AND tabcaum.tb_tipcaum = 'P' " & _
                      " AND (tabmaga1.tb_flclavo = 'C' OR tabmaga1.tb_flclavo = 'X') AND movmagT.mm_fase = " & nFase.ToString & _
                      " AND movmagU.mm_fase = 0" & _
                      " GROUP BY movmagU.mm_codart ORDER BY movmagU.mm_codart "

            dttOut = OpenRecordset(strSQL)

            AggMovcla6 = True


        Catch Err As Exception
            Throw New NTSException(CLN__STD.GestError(Err, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function


    ''' <summary>
    ''' Forwards to the full overload with the customer filter off (False, conto 0). Because that
    ''' overload is Overridable, an override of it is reached from here too.
    ''' </summary>
    Public Overridable Function AggMovcla7(ByVal strDitta As String, ByVal strTipo As String, _
                           ByVal nAnno As Integer, ByVal strSerie As String, _
                           ByVal lNumdoc As Integer, _
                           ByVal strCodart As String, _
                           ByVal lCommeca As Integer, _
                           ByVal strDatdoc As String, ByVal bAggMovClaFasiPerCommessa As Boolean, _
                           ByVal bNew As Boolean, _
                           ByRef dttOut As DataTable) As Boolean

        Dim strSQL As String = ""

        Try

            AggMovcla7 = Me.AggMovcla7(strDitta, strTipo, nAnno, strSerie, lNumdoc, strCodart, lCommeca, strDatdoc, _
                                        bAggMovClaFasiPerCommessa, bNew, dttOut, False, 0)


        Catch Err As Exception
            Throw New NTSException(CLN__STD.GestError(Err, Me, strSQL, oApp.InfoError, "", False))
        End Try

    End Function

    ''' <summary>
    ''' Returns, per mc_in* key, the net signed movcla quantity for one article from documents dated
    ''' up to strDatdoc. Rows come in the order a caller would consume them.
    ''' </summary>
    Public Overridable Function AggMovcla7(ByVal strDitta As String, ByVal strTipo As String, _
                           ByVal nAnno As Integer, ByVal strSerie As String, _
                           ByVal lNumdoc As Integer, _
                           ByVal strCodart As String, _
                           ByVal lCommeca As Integer, _
                           ByVal strDatdoc As String, ByVal bAggMovClaFasiPerCommessa As Boolean, _
                           ByVal bNew As Boolean, _
                           ByRef dttOut As DataTable, ByVal bAggMovClaFasiFiltroCliente As Boolean, _
                           ByVal lConto As Integer) As Boolean
        Dim strSQL As String = ""

        Try
            Dim vntRet As Object = Nothing
            ' ******************* 
            ' Call CUSTOMEXIT
            ' ******************* 
            Dim arrParams As New ArrayList(New Object() {strDitta, strTipo, nAnno, strSerie, lNumdoc, strCodart, lCommeca, strDatdoc, _
                                                        bAggMovClaFasiPerCommessa, bNew, dttOut, bAggMovClaFasiFiltroCliente, lConto})
            ' When a custom function handles the call, its result replaces the standard query.
            ' dttOut is read back from index 10, its position in arrParams, so the array order
            ' must match this signature.
            If CLN__STD.CheckInvokeCustomFunction(CustomClass, Me, MethodInfo.GetCurrentMethod, arrParams, vntRet) Then
                dttOut = CType(arrParams(10), DataTable)
                Return CType(vntRet, Boolean)
            End If


            ' The per-commessa variant also joins movmag so that mm_commeca can be filtered and
            ' sorted. The other variant joins movcla straight to testmag.
            If bAggMovClaFasiPerCommessa Then
                strSQL = "SELECT mc_intipo, mc_inanno, mc_inserie, mc_innum, mc_inriga, " & _
                               " Sum(mc_inquant * mc_carscar) AS QuantCar " & _
                                "FROM testmag INNER JOIN (movcla INNER JOIN movmag ON (movcla.mc_inriga = movmag.mm_riga) " & _
                                " AND (movcla.mc_innum = movmag.mm_numdoc) AND (movcla.mc_inserie = movmag.mm_serie) " & _
                                " AND (movcla.mc_inanno = movmag.mm_anno) AND (movcla.mc_intipo = movmag.mm_tipork) " & _
                                " AND (movcla.codditt = movmag.codditt)) ON (testmag.codditt = movmag.codditt) " & _
                                " AND (testmag.tm_tipork = movmag.mm_tipork) AND (testmag.tm_serie = movmag.mm_serie) " & _
                                " AND (testmag.tm_anno = movmag.mm_anno) AND (testmag.tm_numdoc = movmag.mm_numdoc) "
            Else

                strSQL = "SELECT mc_intipo, mc_inanno, mc_inserie, mc_innum, mc_inriga, " & _
                               " Sum(mc_inquant * mc_carscar) AS QuantCar " & _
                            "FROM movcla INNER JOIN testmag ON (movcla.codditt = testmag.codditt) AND " & _
                            " (movcla.mc_innum = testmag.tm_numdoc) AND (movcla.mc_inserie = testmag.tm_serie) " & _
                            " AND (movcla.mc_inanno = testmag.tm_anno) AND (movcla.mc_intipo = testmag.tm_tipork) "
            End If
            ' This clause is added before WHERE, so it joins the testmag ON condition. Both FROM
            ' variants end with that ON, and for inner joins the effect is the same as a WHERE
            ' filter.
            If bAggMovClaFasiFiltroCliente Then
                strSQL = strSQL & "AND tm_conto = " & lConto & " "
            End If
            ' tm_datdoc <= strDatdoc keeps only documents dated on or before the given date.
            strSQL = strSQL & "WHERE movcla.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                               " AND mc_incodart = " & CLN__STD.CStrSQL(strCodart) & _
                               " AND tm_datdoc <= " & CLN__STD.CDataSQL(strDatdoc) & " "
            ' Existing document: its own out rows, on any line, are not counted.
            If Not bNew Then
                strSQL = strSQL & "AND NOT (mc_outipo = " & CLN__STD.CStrSQL(strTipo) & " AND mc_ouanno = " & nAnno & " AND mc_ouserie = " & CLN__STD.CStrSQL(strSerie) & " AND " & _
                                   "mc_ounum = " & lNumdoc & ") "
            End If
            ' Rows with commessa 0 stay eligible alongside the requested commessa.
            If bAggMovClaFasiPerCommessa Then
                strSQL = strSQL & "AND (mm_commeca = " & lCommeca.ToString & " OR mm_commeca = 0) "
            End If

            ' One row per mc_in* key. The next HAVING drops keys whose net is 0.0001 or less. For
            ' example, a key whose products are +5 and -5 nets 0 and is not returned.
            strSQL = strSQL & "GROUP BY mc_intipo, mc_inanno, mc_inserie, mc_innum, mc_inriga "

            'TOLGO QUELLI SUPER UGUALI CHE NON PRENDONO NESSUNA FASE: RISOLVO DEGENERAZIONE NATA DA (mc_inquant<>mc_outquant OR mc_inrigadoc<>mc_ourigadoc)
            strSQL = strSQL & "HAVING Sum(mc_inquant * mc_carscar) > 0.0001 "

            ' Each group is one movcla in key, and so one movmag line, so Min only satisfies GROUP
            ' BY. With lCommeca 7, groups on commessa 7 sort before those on 0, then the oldest
            ' document date comes first, then the key.
            If bAggMovClaFasiPerCommessa Then
                strSQL = strSQL & "ORDER BY Min(mm_commeca) DESC, Min(testmag.tm_datdoc), mc_intipo, mc_inanno, mc_inserie, mc_innum, mc_inriga "
            Else
                strSQL = strSQL & "ORDER BY Min(testmag.tm_datdoc), mc_intipo, mc_inanno, mc_inserie, mc_innum, mc_inriga "
            End If

            dttOut = OpenRecordset(strSQL)

            AggMovcla7 = True


        Catch Err As Exception
            Throw New NTSException(CLN__STD.GestError(Err, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Returns True if at least one testmag document of conto lConto, joined to tabtpbf with
    ''' tb_flacconto 'S', passes the filters.
    ''' </summary>
    Public Overridable Function CheckAcconti(ByVal strDitta As String, ByVal bDocemesso As Boolean, ByVal lConto As Integer, _
                                   ByVal bScorp As Boolean, ByVal nValuta As Integer, ByVal lCommeca As Integer, ByVal strDatdoc As String) As Boolean
        Dim strSQL As String = ""
        Dim oData As New DataTable
        Dim bSelAccontiCommeca As Boolean = False

        CheckAcconti = False
        Try
            ' With the default "0" the commessa filter stays off unless the company setting
            ' enables it.
            bSelAccontiCommeca = CBool(GetSettingBusDitt(strDitta, "Bsveboll", "Opzioni", ".", "SelAccontiCommeca", "0", " ", "0"))
            ' Emitted documents look at tm_tipork A, F or S; the other branch looks only at L.
            ' Both require tm_salacceva 'N', tm_totmerce >= tm_totacceva and a date no later than
            ' strDatdoc.
            If bDocemesso Then
                strSQL = " tm_conto = " & lConto.ToString & _
                                " AND (tm_tipork = 'A' OR tm_tipork = 'F' OR tm_tipork = 'S') AND " & _
                                " tm_salacceva = 'N' AND tm_totmerce >= tm_totacceva AND tb_flacconto = 'S'" & _
                                 " AND tm_datdoc <= " & CLN__STD.CDataSQL(strDatdoc) & " "
                'FILTRABILITA' PER COMMESSA
                If bSelAccontiCommeca And lCommeca <> 0 Then
                    ' Applied only when the setting is on and a non-zero commessa is given.
                    strSQL = strSQL & " AND tm_commeca = " & lCommeca.ToString
                End If
            Else
                strSQL = " tm_conto = " & lConto.ToString & " AND" & _
                        " tm_tipork = 'L' AND tm_salacceva = 'N' AND " & _
                        " tm_totmerce >= tm_totacceva AND tb_flacconto = 'S'" & _
                         " AND tm_datdoc <= " & CLN__STD.CDataSQL(strDatdoc) & " "
                'FILTRABILITA' PER COMMESSA
                If bSelAccontiCommeca And lCommeca <> 0 Then
                    ' Same commessa rule as the emitted branch.
                    strSQL = strSQL & " AND tm_commeca = " & lCommeca.ToString
                End If
            End If

            ' Order matters: bScorp wins over nValuta. For example, bScorp False with nValuta 2
            ' filters tm_valuta = 2, and bScorp False with nValuta 0 requires tm_scorpo 'N' and
            ' tm_valuta 0.
            If bScorp Then
                strSQL = strSQL & " AND tm_scorpo = 'S' "
            ElseIf nValuta <> 0 Then
                strSQL = strSQL & " AND tm_valuta = " & nValuta.ToString & " "
            Else
                strSQL = strSQL & " AND tm_scorpo = 'N' AND tm_valuta = 0 "
            End If

            ' The filter built above is wrapped here, so every filter piece must start with a
            ' clause that can follow AND.
            strSQL = "SELECT top 1 tm_conto" & _
                    " FROM testmag INNER JOIN tabtpbf ON testmag.codditt = tabtpbf.codditt AND " & _
                    " testmag.tm_tipobf = tabtpbf.tb_codtpbf" & _
                    " WHERE testmag.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                    " AND " & strSQL

            ' Only the row count matters; TOP 1 stops at the first match.
            oData = OpenRecordset(strSQL)
            If oData.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If



        Catch Err As Exception
            Throw New NTSException(CLN__STD.GestError(Err, Me, strSQL, oApp.InfoError, "", False))
        Finally
            'distruggo l'oggetto
            oData.Clear()
        End Try

    End Function


    ''' <summary>
    ''' Returns True if conto lConto has any tm_tipork 'A' document dated from strDatini to
    ''' strDatfin; BETWEEN includes both ends.
    ''' </summary>
    Public Overridable Function CheckAltriDocNelMese_SpeseIncSoloSuPrimaFatt(ByVal strDitta As String, ByVal lConto As Integer, _
                               ByVal strDatini As String, ByVal strDatfin As String) As Boolean
        Dim strSQL As String = ""
        Dim oData As New DataTable

        Try

            strSQL = "SELECT TOP 1 tm_tipork FROM testmag" & _
                        " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " AND tm_tipork = 'A' AND tm_conto = " & lConto & _
                           " AND tm_datdoc BETWEEN " & CLN__STD.CDataSQL(strDatini) & _
                           " AND " & CLN__STD.CDataSQL(strDatfin)

            oData = OpenRecordset(strSQL)

            If oData.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If

        Catch Err As Exception
            Throw New NTSException(CLN__STD.GestError(Err, Me, strSQL, oApp.InfoError, "", False))
        Finally
            'distruggo l'oggetto
            oData.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Delegates to the base implementation and wraps any error in an NTSException. strSQL stays
    ''' empty, so the error report carries no SQL text.
    ''' </summary>
    Public Overrides Function ChekEsistenzaFinale(ByVal strDitta As String, ByVal strCodart As String, _
                           ByVal nFase As Integer, _
                           ByVal nMagaz As Integer, _
                           ByRef dttOut As DataTable) As Boolean
        Dim strSQL As String = ""

        ChekEsistenzaFinale = False

        Try
            ChekEsistenzaFinale = MyBase.ChekEsistenzaFinale(strDitta, strCodart, nFase, nMagaz, dttOut)
           
        Catch Err As Exception
            Throw New NTSException(CLN__STD.GestError(Err, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function
End Class
