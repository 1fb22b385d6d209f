Imports System.Data.Common

' Services of the base class that saving a document rests on: the numberings (tabnuma), the INSERT
' of a DataTable row, and the activity log.
Partial Public Class CLDMGDOCU

#Region "Numberings"
    ' A numbering is a tabnuma row: company, type (numbering group), series and year (parameters @p0 to
    ' @p3 of the statements on it); tb_numval is the last number taken.
    Private Const strWhereNuma As String = " WHERE codditt = @p0 AND tb_numtipo = @p1 AND tb_numserie = @p2 AND tb_numcodl = @p3"

    ' The last number taken in a numbering, -1 when it has no row; with bBlocca the row stays locked
    ' until the transaction of dbConn ends.
    Private Function UltimoNuma(ByVal strDitta As String, ByVal strTipo As String, ByVal strSerie As String, ByVal nAnno As Integer, _
                                ByVal bBlocca As Boolean, ByVal dbConn As DbConnection) As Integer
        If bBlocca Then EseguiPar("UPDATE tabnuma SET tb_numval = tb_numval" & strWhereNuma, dbConn, strDitta, strTipo, strSerie, nAnno)
        Dim dttTmp As DataTable = LeggiPar("SELECT tb_numval FROM tabnuma" & strWhereNuma, dbConn, strDitta, strTipo, strSerie, nAnno)
        If dttTmp.Rows.Count = 0 Then Return -1
        Return NTSCInt(dttTmp.Rows(0).Item("tb_numval"))
    End Function

    ''' <summary>
    ''' The next free number of a numbering (the last taken + 1; 1 when it has no row yet), without
    ''' taking it. With bBlocca the row stays locked until the transaction of dbConn ends.
    ''' </summary>
    Public Function LegNuma(ByVal strDitta As String, ByVal strTipo As String, ByVal strSerie As String, ByVal nAnno As Integer, _
                            ByVal bBlocca As Boolean, ByVal dbConn As DbConnection) As Integer
        Return Math.Max(UltimoNuma(strDitta, strTipo, strSerie, nAnno, bBlocca, dbConn), 0) + 1
    End Function

    ''' <summary>
    ''' Takes lNumero in a numbering (creating its row when missing) and returns the number taken.
    ''' bControlla: check that lNumero is still free, i.e. above the last taken; without it the
    ''' number is recorded as given (the numbering never goes back). When the number is not free,
    ''' bSegnala returns the first free one with strError set and takes nothing; without bSegnala the
    ''' first free one is taken and returned. 0 on error, with strError saying why.
    ''' </summary>
    Public Function AggNuma(ByVal strDitta As String, ByVal strTipo As String, ByVal strSerie As String, ByVal nAnno As Integer, _
                            ByVal lNumero As Integer, ByVal bControlla As Boolean, ByVal bSegnala As Boolean, _
                            ByRef strError As String, ByVal dbConn As DbConnection) As Integer
        Dim strSQL As String = ""
        Try
            If lNumero <= 0 Then
                strError = "Numerazione " & strTipo & "/" & strSerie.Trim & "/" & nAnno & ": numero " & lNumero & " non valido"
                Return 0
            End If
            Dim lUltimo As Integer = UltimoNuma(strDitta, strTipo, strSerie, nAnno, True, dbConn)
            If lUltimo < 0 Then
                strSQL = "INSERT INTO tabnuma (codditt, tb_numtipo, tb_numserie, tb_numcodl, tb_numval) VALUES (@p0, @p1, @p2, @p3, 0)"
                EseguiPar(strSQL, dbConn, strDitta, strTipo, strSerie, nAnno)
                lUltimo = 0
            End If
            If bControlla AndAlso lNumero <= lUltimo Then
                If bSegnala Then
                    strError = "Il numero " & lNumero & " è già stato assegnato: il primo numero libero è " & (lUltimo + 1)
                    Return lUltimo + 1
                End If
                lNumero = lUltimo + 1
            End If
            If lNumero > lUltimo Then
                strSQL = "UPDATE tabnuma SET tb_numval = @p4" & strWhereNuma
                EseguiPar(strSQL, dbConn, strDitta, strTipo, strSerie, nAnno, lNumero)
            End If
            Return lNumero
        Catch ex As Exception
            strError = GestError(ex, Me, strSQL, oApp.InfoError, "", False)
            Return 0
        End Try
    End Function

    ''' <summary>Gives lNumero back to its numbering when it is the last one taken; True when done or nothing to do.</summary>
    Public Function DelNuma(ByVal strDitta As String, ByVal strTipo As String, ByVal strSerie As String, ByVal nAnno As Integer, _
                            ByVal lNumero As Integer, ByVal dbConn As DbConnection) As Boolean
        Dim strSQL As String = "UPDATE tabnuma SET tb_numval = @p4" & strWhereNuma & " AND tb_numval = @p5"
        Try
            EseguiPar(strSQL, dbConn, strDitta, strTipo, strSerie, nAnno, lNumero - 1, lNumero)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function
#End Region

#Region "Insert of a DataTable row"
    ' The columns of dtt an INSERT writes: codditt and those named with the DataTable's prefix
    ' (strPrefDt, or strPrefDb when it has none) or already with the database's, less strEscludi
    ' (names separated by commas). The rest (xx_, xxo_ ...) lives only in memory.
    Private Shared Function CampiInsert(ByVal dtt As DataTable, ByVal strPrefDb As String, ByVal strEscludi As String, _
                                        ByVal strPrefDt As String) As List(Of DataColumn)
        Dim strEscl As String = "," & strEscludi.Replace(" ", "").ToLower & ","
        Dim dtcCampi As New List(Of DataColumn)
        For Each dtc As DataColumn In dtt.Columns
            If strEscl.Contains("," & dtc.ColumnName.ToLower & ",") Then Continue For
            If dtc.ColumnName.ToLower = "codditt" OrElse _
               (strPrefDt <> "" AndAlso dtc.ColumnName.StartsWith(strPrefDt, StringComparison.OrdinalIgnoreCase)) OrElse _
               dtc.ColumnName.StartsWith(strPrefDb, StringComparison.OrdinalIgnoreCase) Then dtcCampi.Add(dtc)
        Next
        Return dtcCampi
    End Function

    ''' <summary>
    ''' "(col1, col2, ...)": the database columns of an INSERT of dtt's rows. A strPrefDt prefix
    ''' becomes strPrefDb, and dttAlias (columns "datatable", "database") renames single columns.
    ''' </summary>
    Public Function GetQueryInsertField(ByVal dtt As DataTable, ByVal strPrefDb As String, Optional ByVal strEscludi As String = "", _
                                        Optional ByVal strPrefDt As String = "", Optional ByVal dttAlias As DataTable = Nothing) As String
        Dim strCampi As New List(Of String)
        For Each dtc As DataColumn In CampiInsert(dtt, strPrefDb, strEscludi, strPrefDt)
            Dim strCampo As String = dtc.ColumnName
            If strPrefDt <> "" AndAlso strCampo.StartsWith(strPrefDt, StringComparison.OrdinalIgnoreCase) Then
                strCampo = strPrefDb & strCampo.Substring(strPrefDt.Length)
            End If
            If dttAlias IsNot Nothing Then
                Dim dtrAlias() As DataRow = dttAlias.Select("datatable = " & CStrSQL(dtc.ColumnName))
                If dtrAlias.Length > 0 Then strCampo = NTSCStr(dtrAlias(0).Item("database"))
            End If
            strCampi.Add(strCampo)
        Next
        Return "(" & String.Join(", ", strCampi) & ")"
    End Function

    ''' <summary>"(v1, v2, ...)": the values of dtr as SQL literals, in the order of GetQueryInsertField.</summary>
    Public Function GetQueryInsertValue(ByVal dtt As DataTable, ByVal dtr As DataRow, ByVal strPrefDb As String, _
                                        Optional ByVal strEscludi As String = "", Optional ByVal strPrefDt As String = "") As String
        Dim strValori As New List(Of String)
        For Each dtc As DataColumn In CampiInsert(dtt, strPrefDb, strEscludi, strPrefDt)
            strValori.Add(ValoreSQL(dtr(dtc), dtc.DataType))
        Next
        Return "(" & String.Join(", ", strValori) & ")"
    End Function

    Private Shared Function ValoreSQL(ByVal oValore As Object, ByVal tpCampo As Type) As String
        If IsDBNull(oValore) Then Return "NULL"
        Select Case Type.GetTypeCode(tpCampo)
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, _
                 TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                Return CDblSQL(oValore)
            Case TypeCode.Boolean
                Return IIf(CBool(oValore), "1", "0").ToString
            Case TypeCode.DateTime
                Return CDataOraSQL(oValore)
            Case Else
                Return CStrSQL(oValore)
        End Select
    End Function
#End Region

    ''' <summary>
    ''' Writes a line of the activity log (actlog), on its own connection so that it stays even
    ''' when the work it tells of is rolled back. A failure is raised only with bMostra.
    ''' </summary>
    Public Sub ScriviActLog(ByVal strDitta As String, ByVal strProgramma As String, ByVal strNomeTabella As String, ByVal strNomeFile As String, _
                            ByVal strChiave As String, ByVal strOperazione As String, ByVal strTipo As String, ByVal strDescr As String, _
                            ByVal bMostra As Boolean)
        Dim strSQL As String = "INSERT INTO actlog (codditt, al_data, al_opnome, al_programma, al_tabella, al_nomefile, al_chiave," & _
                               " al_operaz, al_tipo, al_descr) VALUES (" & NomiPar(0, 10) & ")"
        Try
            EseguiPar(strSQL, Nothing, strDitta, NTSCDate(Now.ToString("s")), oApp.User.Nome, strProgramma, strNomeTabella, _
                      strNomeFile, strChiave, strOperazione, strTipo, strDescr)
        Catch ex As Exception
            If bMostra Then Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Sub

End Class
