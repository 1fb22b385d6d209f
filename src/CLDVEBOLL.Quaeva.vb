' Builds SQL by string concatenation and runs it through OpenRecordset on the DBAZI database.
' String arguments are quoted with CLN__STD.CStrSQL, and numeric ones are appended as plain
' numbers. The GetQuaeva and GetValeva methods share one pattern: the first query puts the
' residual of a linked source row or document (total minus processed) into dttOut. When the
' current document number is nonzero, a second query sums what the current document already holds
' against that source, so the caller gets both figures. Every method wraps failures in
' NTSException through GestError, passing the SQL being built when the error occurred.
Option Strict Off
Option Explicit On


Partial Public Class CLDVEBOLL
	Inherits CLDMGDOCU
	
	''' <summary>
	''' Returns True without reading or changing ds, strState, strError or dbConn. Being
	''' Overridable, a derived class can replace it. strSQL stays empty, so an error here would
	''' reach GestError with no query text.
	''' </summary>
	Public Overridable Function SalvaDocumentoBeforeChiudiTrans(ByRef ds As System.Data.DataSet, ByVal strState As String, ByRef strError As String, ByRef dbConn As System.Data.Common.DbConnection) As Boolean
		
		Dim strSQL As String
		
		strSQL = ""
		
		Try
			
			Return True
			
		Catch ex As Exception
			Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError, "", False))
		End Try
		
	End Function
	
	''' <summary>
	''' Only builds and returns the SQL text; nothing is executed. The filter fixes every key column
	''' of one document, so at most that document's header row is selected.
	''' </summary>
	Public Overridable Function GetQueryStampaPdf(ByVal strDitta As String, ByVal strTipoDoc As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer) As String
		
		Dim strSQL As String
		
		strSQL = ""
		
		Try
			
			strSQL = " SELECT tm_tipork as tipork, tm_anno as anno, tm_serie as serie, tm_numdoc as numero," & " tm_conto as conto, tm_valuta as valuta, tm_scorpo as scorpo, tm_codagen as agente," & " tm_coddest AS destin " & " FROM testmag " & " WHERE testmag.codditt = " & CLN__STD.CStrSQL(strDitta) & " AND tm_tipork = " & CLN__STD.CStrSQL(strTipoDoc) & " AND tm_anno = " & nAnno & " AND tm_serie = " & CLN__STD.CStrSQL(strSerie) & " AND tm_numdoc = " & lNumdoc.ToString & " ORDER BY tm_valuta, tm_scorpo, tm_tipork, tm_anno, tm_serie, tm_numdoc "
			
			' Replace changes every lowercase "testmag" in the text, including the
			' "testmag.codditt" qualifier. For type "W", both FROM and WHERE therefore point to
			' testprb. Replace is case-sensitive, so the column names with the tm_ prefix are
			' untouched.
			If strTipoDoc = "W" Then
				strSQL = strSQL.Replace("testmag", "testprb")
			End If
			
			Return strSQL
			
		Catch ex As Exception
			Throw New NTSException(CLN__STD.GestError(ex, Me, "", Me.oApp.InfoError, "", False))
		End Try
		
	End Function
	
	''' <summary>
	''' The LEFT JOIN keeps the tabcent row even when tb_magterz matches no TABMAGA row. Because
	''' only tabmaga columns are selected, that case yields one row of nulls, while an unknown
	''' nCodcent yields an empty table. The method returns True or throws, never False.
	''' </summary>
	Public Overridable Function GetTebmagaTerzFormTabcent(ByVal strDitta As String, ByVal nCodcent As Integer, ByRef dttOut As System.Data.DataTable) As Boolean
		Dim strSQL As String = ""
		
		Try
			
			strSQL = "SELECT tabmaga.*  " & "FROM tabcent LEFT JOIN TABMAGA ON tabcent.codditt = TABMAGA.codditt  AND tabcent.tb_magterz = TABMAGA.tb_codmaga " & "WHERE tabcent.codditt  =" & CLN__STD.CStrSQL(strDitta) & " AND tb_codcent = " & nCodcent.ToString
			
			dttOut = Me.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
			
			Return True
		Catch ex As Exception
			Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError, "", False))
		End Try
	End Function
	
	''' <summary>
	''' The INNER JOIN adds artico's ar_perqta as xx_perqta to each artcona row. It also drops
	''' artcona rows whose article has no artico record. Rows come back in ak_riga order.
	''' </summary>
	Public Overridable Function GetArticoFigliconai(ByVal strDitta As String, ByVal strCodart As String, ByRef dttOut As System.Data.DataTable) As Boolean
		
		Dim strSQL As String
		
		strSQL = ""
		
		Try
			
			strSQL = "SELECT artcona.*, ar_perqta as xx_perqta " & " FROM artcona INNER JOIN artico ON artcona.codditt = artico.codditt" & " AND artcona.ak_codart = artico.ar_codart" & " WHERE artcona.codditt = " & CLN__STD.CStrSQL(strDitta) & " AND ak_codart = " & CLN__STD.CStrSQL(strCodart) & " ORDER BY ak_riga"
			
			dttOut = Me.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
			
			Return True
			
		Catch ex As Exception
			Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError, "", False))
		End Try
		
	End Function
	
	Public Overridable Function GetQuaevaORD(ByVal strDitta As String, ByVal strTipoDoc As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal strTipoDocORD As String, ByVal nAnnoORD As Integer, ByVal strSerieORD As String, ByVal lNumdocORD As Integer, ByVal nRigaORD As Integer, ByRef QuaEvasa As Decimal, ByRef QuaDisEvasa As Decimal, ByRef ColDisEvasa As Decimal, ByRef ValDisEvasa As Decimal, ByRef dttOut As System.Data.DataTable) As Boolean
		
		' Created up front so the Finally block can call Clear even when the second query is
		' skipped or the first one throws.
		Dim dttCheck As New System.Data.DataTable
		Dim strSQL As String
		Dim strTbMov As String
		
		strSQL = ""
		strTbMov = ""
		
		Try
			
			' Only the table for the second query changes with type "W". The first query always
			' reads movord.
			If strTipoDoc <> "W" Then
				strTbMov = "movmag"
			Else
				strTbMov = "movprb"
			End If
			
			' For type "W", the pre-assigned quantities and packages are also subtracted. With
			' mo_quant 10, mo_quaeva 4 and mo_quapre 3, QuaDiff is 3 for "W" and 6 for any other
			' type.
			strSQL = "SELECT mo_quant - mo_quaeva " & IIf(strTipoDoc = "W", "- mo_quapre", "").ToString & " as QuaDiff, " & " mo_colli - mo_coleva " & IIf(strTipoDoc = "W", "- mo_colpre", "").ToString & " AS ColDiff, " & " mo_valore, mo_flevas, " & " mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga " & " FROM movord" & " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " AND mo_tipork = " & CLN__STD.CStrSQL(strTipoDocORD) & " AND mo_anno = " & nAnnoORD.ToString & " AND mo_serie = " & CLN__STD.CStrSQL(strSerieORD) & " AND mo_numord = " & lNumdocORD.ToString & " AND mo_riga = " & nRigaORD.ToString
			
			dttOut = Me.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
			
			' With lNumdoc 0 the second query is skipped, and the ByRef totals keep whatever
			' values the caller passed in; they are not reset here.
			If lNumdoc <> 0 Then
				
				' Sums the current document's movement rows that point back to this order row
				' through the mm_or columns. An aggregate without GROUP BY always returns one row,
				' so the Rows.Count check passes even when no movement matches.
				strSQL = "SELECT Sum(mm_quant) AS QuaEvasa, Sum(mm_qtadisimp) AS QuaDisEvasa," & " Sum(mm_coldisimp) AS ColDisEvasa, " & " Sum(mm_valdisimp) AS ValDisEvasa " & " FROM " & strTbMov & " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " AND mm_tipork = " & CLN__STD.CStrSQL(strTipoDoc) & " AND mm_anno = " & nAnno.ToString & " AND mm_serie = " & CLN__STD.CStrSQL(strSerie) & " AND mm_numdoc = " & lNumdoc.ToString & " AND mm_ortipo = " & CLN__STD.CStrSQL(strTipoDocORD) & " AND mm_oranno = " & nAnnoORD.ToString & " AND mm_orserie = " & CLN__STD.CStrSQL(strSerieORD) & " AND mm_ornum = " & lNumdocORD.ToString & " AND mm_orriga = " & nRigaORD.ToString
				
				dttCheck = Me.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
				
				If dttCheck.Rows.Count > 0 Then
					
					QuaEvasa = CLN__STD.NTSCDec(dttCheck.Rows(0).Item("QuaEvasa"))
					QuaDisEvasa = CLN__STD.NTSCDec(dttCheck.Rows(0).Item("QuaDisEvasa"))
					ColDisEvasa = CLN__STD.NTSCDec(dttCheck.Rows(0).Item("ColDisEvasa"))
					ValDisEvasa = CLN__STD.NTSCDec(dttCheck.Rows(0).Item("ValDisEvasa"))
					
				End If
				
			End If
			
			Return True
			
		Catch ex As Exception
			Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError, "", False))
		Finally
			' Empties only the working table; dttOut, which belongs to the caller, is not touched.
			dttCheck.Clear()
		End Try
		
	End Function
	
	Public Overridable Function GetQuaevaNOTA(ByVal strDitta As String, ByVal strTipoDoc As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal strTipoDocNOTA As String, ByVal nAnnoNOTA As Integer, ByVal strSerieNOTA As String, ByVal lNumdocNOTA As Integer, ByVal nRigaNOTA As Integer, ByRef QuaEvasa As Decimal, ByRef QuaDisEvasa As Decimal, ByRef ColDisEvasa As Decimal, ByRef ValDisEvasa As Decimal, ByRef dttOut As System.Data.DataTable) As Boolean
		
		Dim dttCheck As New System.Data.DataTable
		Dim strSQL As String
		
		strSQL = ""
		
		Try
			
			' Always reads the source row from movprb, whatever strTipoDoc is, using the mm_npr
			' residual columns. For example, mm_quant 12 with mm_nprquaeva 5 gives QuaDiff 7.
			strSQL = "SELECT mm_quant - mm_nprquaeva as QuaDiff, " & " mm_colli - mm_nprcoleva AS ColDiff, mm_nprvalore, mm_nprflevas, " & " mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga " & " FROM movprb" & " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " AND mm_tipork = " & CLN__STD.CStrSQL(strTipoDocNOTA) & " AND mm_anno = " & nAnnoNOTA.ToString & " AND mm_serie = " & CLN__STD.CStrSQL(strSerieNOTA) & " AND mm_numdoc = " & lNumdocNOTA.ToString & " AND mm_riga = " & nRigaNOTA.ToString
			
			dttOut = Me.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
			
			If lNumdoc <> 0 Then
				
				' Always sums from movmag. Rows are linked to the source row through the mm_np
				' columns rather than mm_or, and the four totals come from the mm_np distribution
				' columns.
				strSQL = "SELECT Sum(mm_quant) AS QuaEvasa, Sum(mm_npqtadis) AS QuaDisEvasa, " & " Sum(mm_npcoldis) AS ColDisEvasa," & " Sum(mm_npvaldis) AS ValDisEvasa " & " FROM movmag " & " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " AND mm_tipork = " & CLN__STD.CStrSQL(strTipoDoc) & " AND mm_anno = " & nAnno.ToString & " AND mm_serie = " & CLN__STD.CStrSQL(strSerie) & " AND mm_numdoc = " & lNumdoc.ToString & " AND mm_nptipo = " & CLN__STD.CStrSQL(strTipoDocNOTA) & " AND mm_npanno = " & nAnnoNOTA.ToString & " AND mm_npserie = " & CLN__STD.CStrSQL(strSerieNOTA) & " AND mm_npnum = " & lNumdocNOTA.ToString & " AND mm_npriga = " & nRigaNOTA.ToString
				
				dttCheck = Me.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
				
				If dttCheck.Rows.Count > 0 Then
					
					QuaEvasa = CLN__STD.NTSCDec(dttCheck.Rows(0).Item("QuaEvasa"))
					QuaDisEvasa = CLN__STD.NTSCDec(dttCheck.Rows(0).Item("QuaDisEvasa"))
					ColDisEvasa = CLN__STD.NTSCDec(dttCheck.Rows(0).Item("ColDisEvasa"))
					ValDisEvasa = CLN__STD.NTSCDec(dttCheck.Rows(0).Item("ValDisEvasa"))
					
				End If
				
			End If
			
			Return True
			
		Catch ex As Exception
			Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError, "", False))
		Finally
			dttCheck.Clear()
		End Try
		
	End Function
	
	Public Overridable Function GetQuaevaAttivit(ByVal strDitta As String, ByVal strTipoDoc As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal strTipoDocORD As String, ByVal nAnnoORD As Integer, ByVal strSerieORD As String, ByVal lNumdocORD As Integer, ByVal nRigaORD As Integer, ByVal nFaseORD As Integer, ByRef QuaEvasa As Decimal, ByRef QuaDisEvasa As Decimal, ByRef dttOut As System.Data.DataTable) As Boolean
		
		Dim dttCheck As New System.Data.DataTable
		Dim strSQL As String
		
		strSQL = ""
		
		Try
			
			' The source row is identified by the order key plus nFaseORD. The residual is planned
			' minus processed quantity (at_qtapr - at_qtaes).
			strSQL = "SELECT at_qtapr - at_qtaes AS QuantDiff, at_flevas " & " FROM attivit" & " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " AND at_tipork = " & CLN__STD.CStrSQL(strTipoDocORD) & " AND at_anno = " & nAnnoORD.ToString & " AND at_serie = " & CLN__STD.CStrSQL(strSerieORD) & " AND at_numord = " & lNumdocORD.ToString & " AND at_riga = " & nRigaORD.ToString & " AND at_fase = " & nFaseORD.ToString
			
			dttOut = Me.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
			
			If lNumdoc <> 0 Then
				
				' The lce_or columns, including the phase, tie each lavcent row of the current
				' document to the attivit phase read above.
				strSQL = "SELECT Sum(lce_qtaes) AS QuantBuonaEva, Sum(lce_qtascart) AS QuantScartEva, " & " Sum(lce_qtadisimp) AS QuantEvasa " & " FROM lavcent " & " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " AND lce_tipork = " & CLN__STD.CStrSQL(strTipoDoc) & " AND lce_anno = " & nAnno.ToString & " AND lce_serie = " & CLN__STD.CStrSQL(strSerie) & " AND lce_numdoc = " & lNumdoc.ToString & " AND lce_ortipo = " & CLN__STD.CStrSQL(strTipoDocORD) & " AND lce_oranno = " & nAnnoORD.ToString & " AND lce_orserie = " & CLN__STD.CStrSQL(strSerieORD) & " AND lce_ornum = " & lNumdocORD.ToString & " AND lce_orriga = " & nRigaORD.ToString & " AND lce_orfase = " & nFaseORD.ToString
				
				dttCheck = Me.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
				
				If dttCheck.Rows.Count > 0 Then
					
					' Good and scrapped quantities are added together, so 8 good plus 2 scrapped
					' gives QuaEvasa 10. QuaDisEvasa comes from the lce_qtadisimp sum, which the
					' query aliases QuantEvasa.
					QuaEvasa = CLN__STD.NTSCDec(dttCheck.Rows(0).Item("QuantBuonaEva")) + CLN__STD.NTSCDec(dttCheck.Rows(0).Item("QuantScartEva"))
					QuaDisEvasa = CLN__STD.NTSCDec(dttCheck.Rows(0).Item("QuantEvasa"))
					
				End If
				
			End If
			
			Return True
			
		Catch ex As Exception
			Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError, "", False))
		Finally
			dttCheck.Clear()
		End Try
		
	End Function
	
	Public Overridable Function GetQuaevaLavcentG(ByVal strDitta As String, ByVal strTipoDoc As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal strTipoDocG As String, ByVal nAnnoG As Integer, ByVal strSerieG As String, ByVal lNumdocG As Integer, ByVal nRigaG As Integer, ByVal nRigaaG As Integer, ByRef dttOut As System.Data.DataTable, ByRef QuaEva As Decimal, ByRef QuascaEva As Decimal, ByRef TattEva As Decimal, ByRef TeseEva As Decimal) As Boolean
		
		Dim dttCheck As New System.Data.DataTable
		Dim strSQL As String
		
		strSQL = ""
		
		Try
			
			' The source row is keyed by lce_riga and lce_rigaa in lavcent. The residuals cover
			' quantity, scrap and the two time columns, each minus its lce_gr counterpart.
			strSQL = "SELECT lce_qtaes - lce_grqtaeva AS QuaDiff, " & "lce_qtascart - lce_grqtaevasca AS QuascaDiff, " & "lce_tempatte - lce_grtatteva AS TattDiff, " & "lce_tempese - lce_grteseeva AS TeseDiff " & " FROM lavcent" & " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " AND lce_tipork = " & CLN__STD.CStrSQL(strTipoDocG) & " AND lce_anno = " & nAnnoG.ToString & " AND lce_serie = " & CLN__STD.CStrSQL(strSerieG) & " AND lce_numdoc = " & lNumdocG.ToString & " AND lce_riga = " & nRigaG.ToString & " AND lce_rigaa = " & nRigaaG.ToString
			
			dttOut = Me.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
			
			If lNumdoc <> 0 Then
				
				' Reads the same lavcent table again, this time selecting the current document's
				' rows whose lce_g columns point at the source row. Note that dttOut comes before
				' the four ByRef totals in this method's signature, unlike the other GetQuaeva
				' methods.
				strSQL = "SELECT Sum(lce_qtaes) AS QuaEva, Sum(lce_qtascart) AS QuascaEva, " & " Sum(lce_tempatte) AS TattEva, Sum(lce_tempese) AS TeseEva " & " FROM lavcent " & " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " AND lce_tipork = " & CLN__STD.CStrSQL(strTipoDoc) & " AND lce_anno = " & nAnno.ToString & " AND lce_serie = " & CLN__STD.CStrSQL(strSerie) & " AND lce_numdoc = " & lNumdoc.ToString & " AND lce_gtipork = " & CLN__STD.CStrSQL(strTipoDocG) & " AND lce_ganno = " & nAnnoG.ToString & " AND lce_gserie = " & CLN__STD.CStrSQL(strSerieG) & " AND lce_gnumdoc = " & lNumdocG.ToString & " AND lce_griga = " & nRigaG.ToString & " AND lce_grigaa = " & nRigaaG.ToString
				
				dttCheck = Me.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
				
				If dttCheck.Rows.Count > 0 Then
					
					QuaEva = CLN__STD.NTSCDec(dttCheck.Rows(0).Item("QuaEva"))
					QuascaEva = CLN__STD.NTSCDec(dttCheck.Rows(0).Item("QuascaEva"))
					TattEva = CLN__STD.NTSCDec(dttCheck.Rows(0).Item("TattEva"))
					TeseEva = CLN__STD.NTSCDec(dttCheck.Rows(0).Item("TeseEva"))
					
				End If
				
			End If
			
			Return True
			
		Catch ex As Exception
			Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError, "", False))
		Finally
			dttCheck.Clear()
		End Try
		
	End Function
	
	Public Overridable Function GetValevaAcconti(ByVal strDitta As String, ByVal strTipoDoc As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal strTipoDocA As String, ByVal nAnnoA As Integer, ByVal strSerieA As String, ByVal lNumdocA As Integer, ByRef dttOut As System.Data.DataTable, ByRef ConsidOld As Decimal, ByRef ConsidOldv As Decimal) As Boolean
		
		Dim dttCheck As New System.Data.DataTable
		Dim strSQL As String
		
		
		strSQL = ""
		
		Try
			
			' Works at document level with no row key. The residual is tm_totmerce - tm_totacceva,
			' plus the same difference on the v columns. For example, 1000 - 300 gives Resid 700.
			strSQL = "SELECT tm_totmerce - tm_totacceva AS Resid, " & " tm_totmercev - tm_totaccevav AS Residv " & " FROM testmag" & " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " AND tm_tipork = " & CLN__STD.CStrSQL(strTipoDocA) & " AND tm_anno = " & nAnnoA.ToString & " AND tm_serie = " & CLN__STD.CStrSQL(strSerieA) & " AND tm_numdoc = " & lNumdocA.ToString
			
			dttOut = Me.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
			
			If lNumdoc <> 0 Then
				
				' Sums mm_valore and mm_valorev over the current document's rows linked through
				' the mm_ac columns. If those rows total 200, ConsidOld is 200 next to a Resid of
				' 700.
				strSQL = "SELECT Sum(mm_valore) AS ConsidOld, Sum(mm_valorev) AS ConsidOldv " & " FROM movmag " & " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " AND mm_tipork = " & CLN__STD.CStrSQL(strTipoDoc) & " AND mm_anno = " & nAnno.ToString & " AND mm_serie = " & CLN__STD.CStrSQL(strSerie) & " AND mm_numdoc = " & lNumdoc.ToString & " AND mm_actipo = " & CLN__STD.CStrSQL(strTipoDocA) & " AND mm_acanno = " & nAnnoA.ToString & " AND mm_acserie = " & CLN__STD.CStrSQL(strSerieA) & " AND mm_acnum = " & lNumdocA.ToString
				
				dttCheck = Me.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
				
				If dttCheck.Rows.Count > 0 Then
					
					ConsidOld = CLN__STD.NTSCDec(dttCheck.Rows(0).Item("ConsidOld"))
					ConsidOldv = CLN__STD.NTSCDec(dttCheck.Rows(0).Item("ConsidOldv"))
					
				End If
				
			End If
			
			Return True
			
		Catch ex As Exception
			Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError, "", False))
		Finally
			' Runs on both success and failure. It clears only the local result, so the tables
			' already handed back in dttOut are unaffected.
			dttCheck.Clear()
		End Try
		
	End Function
	
End Class
