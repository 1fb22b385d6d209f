Imports System.Data.Common
Imports System.Globalization
Imports System.Threading

''' <summary>
''' The tests' way to the stand-in database: the stand-in's factory registered under the provider
''' name the application uses, a class as the document screens create it, its own company code for
''' each test, and rows written straight to the tables.
''' </summary>
Public Module Db

    Private nDitta As Integer

    Public Function NuovaClasse() As CLDVEBOLL
        Dim oCl As New CLDVEBOLL
        DbProviderFactories.RegisterFactory(oCl.oApp.ProviderName, SqlServerStandIn.StandInFactory.Instance)
        ' A stand-in started on another port (SYTAVAN_DB_PORT, as stubs/start-db.sh takes it).
        Dim strPorta As String = Environment.GetEnvironmentVariable("SYTAVAN_DB_PORT")
        If strPorta <> "" Then oCl.oApp.ConnectionString = oCl.oApp.ConnectionString.Replace("Port=3307", "Port=" & strPorta)
        Return oCl
    End Function

    ''' <summary>A company code no other test uses.</summary>
    Public Function NuovaDitta() As String
        Return "T" & Environment.ProcessId Mod 10000 & "_" & Interlocked.Increment(nDitta)
    End Function

    ''' <summary>Inserts one row: the columns and values given in pairs.</summary>
    Public Sub Inserisci(ByVal strTabella As String, ByVal ParamArray oCampi() As Object)
        Using dbConn As DbConnection = NuovaClasse().ApriDB, dbCmd As DbCommand = dbConn.CreateCommand
            Dim strCampi As New List(Of String)
            For i As Integer = 0 To oCampi.Length - 1 Step 2
                strCampi.Add(CStr(oCampi(i)))
                Dim dbPar As DbParameter = dbCmd.CreateParameter
                dbPar.ParameterName = "@p" & i
                dbPar.Value = oCampi(i + 1)
                dbCmd.Parameters.Add(dbPar)
            Next
            dbCmd.CommandText = "INSERT INTO " & strTabella & " (" & String.Join(", ", strCampi) & ") VALUES (" & _
                                String.Join(", ", strCampi.Select(Function(s, i) "@p" & i * 2)) & ")"
            dbCmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Leggi(ByVal strSQL As String) As DataTable
        Return NuovaClasse().OpenRecordset(strSQL)
    End Function

    Public Function Righe(ByVal strSQL As String) As String()
        Return Testo(Leggi(strSQL))
    End Function

    ''' <summary>Each row as its values joined by "|".</summary>
    Public Function Testo(ByVal dtt As DataTable) As String()
        Return dtt.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Select(Function(o) Convert.ToString(o, CultureInfo.InvariantCulture)))).ToArray
    End Function

    ''' <summary>The rows of a table of the company (the columns given), in their order.</summary>
    Public Function Tab(ByVal strDitta As String, ByVal strCampi As String, ByVal strTab As String, Optional ByVal strAnd As String = "") As String()
        Return Righe("SELECT " & strCampi & " FROM " & strTab & " WHERE codditt = '" & strDitta & "'" & strAnd & " ORDER BY " & strCampi)
    End Function

    ''' <summary>The key fields of a document (or of one of its lines) in 2026 with a blank series, under the table's prefix.</summary>
    Public Function Chiave(ByVal strPref As String, ByVal strDitta As String, ByVal strTipo As String, ByVal lNum As Integer) As Object()
        Return {"codditt", strDitta, strPref & "tipork", strTipo, strPref & "anno", 2026, strPref & "serie", " ", strPref & "numdoc", lNum}
    End Function

    ''' <summary>The fields of a document line that fulfils line nRiga of order strTipo 2026/3.</summary>
    Public Function Ordine(ByVal strTipo As String, ByVal nRiga As Integer) As Object()
        Return {"ec_ortipo", strTipo, "ec_oranno", 2026, "ec_orserie", " ", "ec_ornum", 3, "ec_orriga", nRiga}
    End Function

    ''' <summary>Saves ds in strState as the document screens do (financial year from 1/1/2026), with the options given.</summary>
    Public Function Salva(ByVal ds As DataSet, ByVal strState As String, ByRef strError As String, Optional ByVal bModPM As Boolean = False, _
                          Optional ByVal bModTCO As Boolean = False, Optional ByVal bNuovoDaImportExport As Boolean = False, _
                          Optional ByVal bAggnumprot As Boolean = False, Optional ByVal bCa2 As Boolean = False, _
                          Optional ByVal bModSQ As Boolean = False, Optional ByVal strNetProDB As String = "", _
                          Optional ByVal oCl As CLDVEBOLL = Nothing) As Boolean
        Return If(oCl, NuovaClasse()).SalvaDocumento(ds, strState, bModPM, bModTCO, False, bNuovoDaImportExport, New Date(2026, 1, 1), False, _
                                                    bAggnumprot, strError, bCa2, bModSQ, False, strNetProDB)
    End Function

End Module
