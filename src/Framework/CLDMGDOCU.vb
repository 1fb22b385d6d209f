Imports System.Data.Common
Imports SytaVan.CLE__APP

''' <summary>
''' Base of the stock-document data-access classes: database access (recordsets, statements, the
''' connection and its transaction), settings, decimals, and the services shared by every document.
''' </summary>
Partial Public Class CLDMGDOCU

    Public oApp As New Applicazione
    Public CustomClass As Object

    Private dbTrans As DbTransaction

    Public ReadOnly strJoinTestmagMovmag As String = "testmag INNER JOIN movmag ON testmag.codditt = movmag.codditt" & _
        " AND testmag.tm_tipork = movmag.mm_tipork AND testmag.tm_anno = movmag.mm_anno" & _
        " AND testmag.tm_serie = movmag.mm_serie AND testmag.tm_numdoc = movmag.mm_numdoc"

    Public ReadOnly strJoinTestordMovord As String = "testord INNER JOIN movord ON testord.codditt = movord.codditt" & _
        " AND testord.td_tipork = movord.mo_tipork AND testord.td_anno = movord.mo_anno" & _
        " AND testord.td_serie = movord.mo_serie AND testord.td_numord = movord.mo_numord"

#Region "Database"
    ''' <summary>A new open connection to the database, through the provider named by oApp.</summary>
    Public Function ApriDB() As DbConnection
        Dim dbConn As DbConnection = DbProviderFactories.GetFactory(oApp.ProviderName).CreateConnection
        dbConn.ConnectionString = oApp.ConnectionString
        dbConn.Open()
        Return dbConn
    End Function

    Public Sub ApriTrans(ByVal dbConn As DbConnection)
        dbTrans = dbConn.BeginTransaction
    End Sub

    Public Sub ChiudiTrans()
        dbTrans.Commit()
        dbTrans = Nothing
    End Sub

    Public Sub AnnullaTrans()
        dbTrans.Rollback()
        dbTrans = Nothing
    End Sub

    Public ReadOnly Property IsInTrans As Boolean
        Get
            Return dbTrans IsNot Nothing
        End Get
    End Property

    ' A command on the given connection (joined to the open transaction when it is that
    ' connection's), or on a new one that the caller must close when bNuova comes back True. oValori
    ' are the values of its parameters @p0, @p1, ...
    Private Function CreaComando(ByVal strSQL As String, ByVal dbConn As DbConnection, ByRef bNuova As Boolean, _
                                 ByVal oValori() As Object) As DbCommand
        bNuova = dbConn Is Nothing
        If bNuova Then dbConn = ApriDB()
        Dim dbCmd As DbCommand = dbConn.CreateCommand
        dbCmd.CommandText = strSQL
        If dbTrans IsNot Nothing AndAlso dbTrans.Connection Is dbConn Then dbCmd.Transaction = dbTrans
        For i As Integer = 0 To oValori.Length - 1
            Dim dbPar As DbParameter = dbCmd.CreateParameter
            dbPar.ParameterName = "@p" & i
            dbPar.Value = IIf(oValori(i) Is Nothing, DBNull.Value, oValori(i))
            dbCmd.Parameters.Add(dbPar)
        Next
        Return dbCmd
    End Function

    Private Sub Riempi(ByVal strSQL As String, ByVal dbConn As DbConnection, ByVal dttOut As DataTable, ByVal oValori() As Object)
        Dim bNuova As Boolean
        Dim dbCmd As DbCommand = CreaComando(strSQL, dbConn, bNuova, oValori)
        Try
            Using da As DbDataAdapter = DbProviderFactories.GetFactory(dbCmd.Connection).CreateDataAdapter
                da.SelectCommand = dbCmd
                da.Fill(dttOut)
            End Using
        Finally
            If bNuova Then dbCmd.Connection.Close()
        End Try
    End Sub

    ''' <summary>A query of the base's own on dbConn (a new connection when Nothing), its values as parameters @p0, @p1, ...</summary>
    Protected Function LeggiPar(ByVal strSQL As String, ByVal dbConn As DbConnection, ByVal ParamArray oValori() As Object) As DataTable
        Dim dttOut As New DataTable
        Riempi(strSQL, dbConn, dttOut, oValori)
        Return dttOut
    End Function

    ''' <summary>A statement of the base's own on dbConn (a new connection when Nothing), its values as parameters @p0, @p1, ...; the rows it affected.</summary>
    Protected Function EseguiPar(ByVal strSQL As String, ByVal dbConn As DbConnection, ByVal ParamArray oValori() As Object) As Integer
        Dim bNuova As Boolean
        Dim dbCmd As DbCommand = CreaComando(strSQL, dbConn, bNuova, oValori)
        Try
            Return dbCmd.ExecuteNonQuery
        Finally
            If bNuova Then dbCmd.Connection.Close()
        End Try
    End Function

    ' "@pN, @pN+1, ...": nQuanti parameter names from @p(nPrimo) on, e.g. a VALUES list.
    Private Shared Function NomiPar(ByVal nPrimo As Integer, ByVal nQuanti As Integer) As String
        Dim strNomi As String = ""
        For i As Integer = nPrimo To nPrimo + nQuanti - 1
            strNomi &= IIf(i = nPrimo, "", ", ").ToString & "@p" & i
        Next
        Return strNomi
    End Function

    ' A date as a parameter's value, as CDataSQL writes it: the day alone, Nothing (NULL) when empty.
    Private Shared Function DataPar(ByVal oValue As Object) As Object
        Dim dtValue As Date = NTSCDate(oValue)
        Return IIf(dtValue = Date.MinValue, Nothing, dtValue.Date)
    End Function

    Public Function OpenRecordset(ByVal strSQL As String) As DataTable
        Return OpenRecordset(strSQL, DBTIPO.DBAZI, CType(Nothing, DbConnection))
    End Function

    Public Function OpenRecordset(ByVal strSQL As String, Optional ByVal tipoDb As DBTIPO = DBTIPO.DBAZI, _
                                  Optional ByVal dbConn As DbConnection = Nothing) As DataTable
        Return LeggiPar(strSQL, dbConn)
    End Function

    ''' <summary>
    ''' Adds the result to ds (a new DataSet when none is given) as the table named oTable, and returns
    ''' ds. oTable is an Object so that a Nothing third argument picks the DataTable form above.
    ''' </summary>
    Public Function OpenRecordset(ByVal strSQL As String, Optional ByVal tipoDb As DBTIPO = DBTIPO.DBAZI, Optional ByVal oTable As Object = "", _
                                  Optional ByRef ds As DataSet = Nothing, Optional ByVal dbConn As DbConnection = Nothing) As DataSet
        Dim strTable As String = NTSCStr(oTable)
        If ds Is Nothing Then ds = New DataSet
        If Not ds.Tables.Contains(strTable) Then ds.Tables.Add(strTable)
        Riempi(strSQL, dbConn, ds.Tables(strTable), {})
        Return ds
    End Function

    ''' <summary>Runs a statement and returns the rows it affected.</summary>
    Public Function Execute(ByVal strSQL As String, Optional ByVal tipoDb As DBTIPO = DBTIPO.DBAZI, _
                            Optional ByVal dbConn As DbConnection = Nothing) As Integer
        Return EseguiPar(strSQL, dbConn)
    End Function
#End Region

#Region "Settings and decimals"
    ''' <summary>Decimals of amounts in currency nValuta (0: the company's own).</summary>
    Public Function TrovaNdec(ByVal nValuta As Integer) As Integer
        If nValuta = 0 Then Return oApp.NDecImporti
        Return NTSCInt(LeggiPar("SELECT tb_ndec FROM tabvalu WHERE tb_codvalu = @p0", Nothing, nValuta).Rows(0).Item("tb_ndec"))
    End Function

    ''' <summary>Decimals of unit prices in currency nValuta (0: the company's own).</summary>
    Public Function TrovaNdecSuPrzUn(Optional ByVal nValuta As Integer = 0) As Integer
        If nValuta = 0 Then Return oApp.NDecPrzUn
        Return NTSCInt(LeggiPar("SELECT tb_ndecpu FROM tabvalu WHERE tb_codvalu = @p0", Nothing, nValuta).Rows(0).Item("tb_ndecpu"))
    End Function

    ''' <summary>A setting of a program, from the settings table; the default when it is not there.</summary>
    Public Function GetSettingBus(ByVal strProgramma As String, ByVal strSezione As String, ByVal strSottosezione As String, _
                                  ByVal strChiave As String, ByVal strDefault As String, ByVal strNota As String, _
                                  ByVal strDefaultNota As String) As String
        Return GetSettingBusDitt(" ", strProgramma, strSezione, strSottosezione, strChiave, strDefault, strNota, strDefaultNota)
    End Function

    ''' <summary>A setting of a program for one company, from the settings table; the default when it is not there.</summary>
    Public Function GetSettingBusDitt(ByVal strDitta As String, ByVal strProgramma As String, ByVal strSezione As String, _
                                      ByVal strSottosezione As String, ByVal strChiave As String, ByVal strDefault As String, _
                                      ByVal strNota As String, ByVal strDefaultNota As String) As String
        Dim dttTmp As DataTable = LeggiPar("SELECT sb_valore FROM settbus WHERE codditt = @p0 AND sb_programma = @p1" & _
                                           " AND sb_sezione = @p2 AND sb_sottosez = @p3 AND sb_chiave = @p4", Nothing, _
                                           strDitta, strProgramma, strSezione, strSottosezione, strChiave)
        If dttTmp.Rows.Count = 0 Then Return strDefault
        Return NTSCStr(dttTmp.Rows(0).Item("sb_valore"))
    End Function

    ''' <summary>
    ''' Looks a code up in a table (tabXXXX, keyed by codditt and tb_codXXXX); "N" codes are numbers,
    ''' others text. Gives back the row in dttOut and its description (tb_desXXXX) in strDescr.
    ''' </summary>
    Public Function ValCodiceDb(ByVal strCodice As String, ByVal strDitta As String, ByVal strTabella As String, _
                                ByVal strTipoCodice As String, ByRef strDescr As String, ByRef dttOut As DataTable, _
                                Optional ByVal strPar1 As String = "", Optional ByVal strPar2 As String = "", _
                                Optional ByVal strPar3 As String = "") As Boolean
        Dim strSuffisso As String = strTabella.ToLower.Substring(3)
        dttOut = LeggiPar("SELECT * FROM " & strTabella.ToLower & " WHERE codditt = @p0 AND tb_cod" & strSuffisso & " = @p1", Nothing, _
                          strDitta, IIf(strTipoCodice = "N", NTSCInt(strCodice), strCodice))
        If dttOut.Rows.Count = 0 Then Return False
        If dttOut.Columns.Contains("tb_des" & strSuffisso) Then strDescr = NTSCStr(dttOut.Rows(0)("tb_des" & strSuffisso))
        Return True
    End Function
#End Region

#Region "Document services"
    ''' <summary>The final stock of an article in a warehouse and phase (artpro), in dttOut; True when there is a row.</summary>
    Public Overridable Function ChekEsistenzaFinale(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, _
                                                    ByVal nMagaz As Integer, ByRef dttOut As DataTable) As Boolean
        dttOut = LeggiPar("SELECT ap_esist FROM artpro WHERE codditt = @p0 AND ap_codart = @p1 AND ap_magaz = @p2 AND ap_fase = @p3", _
                          Nothing, strDitta, strCodart, nMagaz, nFase)
        Return dttOut.Rows.Count > 0
    End Function
#End Region

End Class
