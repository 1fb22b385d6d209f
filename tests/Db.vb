Imports System.Data.Common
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

End Module
