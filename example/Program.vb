Imports System.Data.Common
Imports SytaVan

' Calls CLDVEBOLL the way the document screens do, against the database stand-in.
Module Program

    Sub Main()
        Dim oCl As New CLDVEBOLL
        ' Registers the factory under the provider name that oCl.oApp carries, so that a
        ' DbProviderFactories lookup by that name returns this factory instead of an installed
        ' provider.
        DbProviderFactories.RegisterFactory(oCl.oApp.ProviderName, SqlServerStandIn.StandInFactory.Instance)
        ' A stand-in started on another port (SYTAVAN_DB_PORT, as stubs/start-db.sh takes it).
        Dim strPorta As String = Environment.GetEnvironmentVariable("SYTAVAN_DB_PORT")
        ' An unset variable comes back as Nothing, which VB's <> treats as equal to "", so the
        ' connection string is left alone. The Replace only takes effect when the string holds
        ' exactly "Port=3307".
        If strPorta <> "" Then oCl.oApp.ConnectionString = oCl.oApp.ConnectionString.Replace("Port=3307", "Port=" & strPorta)
        Const strDitta As String = "ESEMPIO"

        ' Two delivery notes and a protocol numbering, as other programs would have left them.
        oCl.Execute("DELETE FROM testmag WHERE codditt = 'ESEMPIO'")
        ' Clearing the company's rows first lets the program run again and start from the same
        ' data each time.
        oCl.Execute("DELETE FROM tabnuma WHERE codditt = 'ESEMPIO'")
        ' tm_datdoc is written as a yyyymmdd string. Numbers 1 and 3 are taken and 2 is left free,
        ' so the next two checks cover one present and one absent number.
        oCl.Execute("INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_datdoc) VALUES ('ESEMPIO', 'B', 2026, ' ', 1, '20260110')")
        oCl.Execute("INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_datdoc) VALUES ('ESEMPIO', 'B', 2026, ' ', 3, '20260120')")
        oCl.Execute("INSERT INTO tabnuma (codditt, tb_numtipo, tb_numserie, tb_numcodl, tb_numval, tb_alfpro) VALUES ('ESEMPIO', 'L', 'B', 2026, 17, ' ')")

        Console.WriteLine("EsisteDoc B 2026/1: " & oCl.EsisteDoc(strDitta, "B", 2026, " ", 1))
        Console.WriteLine("EsisteDoc B 2026/2: " & oCl.EsisteDoc(strDitta, "B", 2026, " ", 2))

        Dim strTipo As String = "", strDataDopo As String = "", strTipoDopo As String = ""
        Console.WriteLine("Last document's date: " & oCl.GetDatdocLastDoc(strDitta, "B", 2026, " ", strTipo).ToShortDateString & " (" & strTipo & ")")
        ' This overload also gets number 2 and fills strDataDopo and strTipoDopo by reference.
        ' Only strDataDopo is printed.
        Console.WriteLine("Before number 2: " & oCl.GetDatdocLastDoc(strDitta, "B", 2026, " ", strTipo, 2, strDataDopo, strTipoDopo).ToShortDateString & _
                          ", after it: " & strDataDopo)
        Console.WriteLine("Protocol numbering of series B: " & oCl.GetNregivaPerNumprot(strDitta, "B", 2026))

        SalvaNuovoDocumento(oCl, strDitta)
    End Sub

    ' Saves a new delivery note with two lines as the document screen passes it, then opens it again.
    Private Sub SalvaNuovoDocumento(ByVal oCl As CLDVEBOLL, ByVal strDitta As String)
        ' Only this company's rows are deleted from these tables. movmag is among them, so later
        ' counts on movmag see only the document saved here.
        For Each strTab As String In {"testmagc", "movmag", "keymag", "artpro", "tabcaum"}
            oCl.Execute("DELETE FROM " & strTab & " WHERE codditt = 'ESEMPIO'")
        Next
        ' Delivery notes 1 and 3 above are the last ones taken; causale 901 unloads stock.
        oCl.Execute("INSERT INTO tabnuma (codditt, tb_numtipo, tb_numserie, tb_numcodl, tb_numval) VALUES ('ESEMPIO', 'B', ' ', 2026, 3)")
        oCl.Execute("INSERT INTO tabcaum (codditt, tb_codcaum, tb_descaum, tb_esist) VALUES ('ESEMPIO', 901, 'Vendita', -1)")
        oCl.Execute("INSERT INTO artpro (codditt, ap_codart, ap_magaz, ap_fase, ap_esist) VALUES ('ESEMPIO', 'VITE', 1, 0, 100)")

        ' The returned number is used for the header, the TESTAC row and every line, so all of
        ' them carry the same key.
        Dim lNumdoc As Integer = oCl.LegNuma(strDitta, "B", " ", 2026, False, Nothing)
        Dim ds As New DataSet
        ' Each value's .NET type becomes its column's type. 2026 and lNumdoc make Integer columns,
        ' and the dates make DateTime columns.
        Riga(ds, "TESTA", "codditt", strDitta, "et_tipork", "B", "et_anno", 2026, "et_serie", " ", "et_numdoc", lNumdoc, _
             "et_datdoc", New Date(2026, 1, 25), "et_conto", 1001, "et_alfpro", " ", "et_nregiva", 0, "et_numprot", 0, _
             "et_proforma", "N", "et_flfatt", "N", "et_vistato", " ", "et_idpick", 0, "xx_tipo", "B", _
             "et_flcont", "N", "et_numcontr", 0, "et_rinnid", 0, "et_codchia", 0, "et_numfat", 0)
        Riga(ds, "TESTAC", "codditt", strDitta, "tm_tipork", "B", "tm_anno", 2026, "tm_serie", " ", "tm_numdoc", lNumdoc, _
             "tm_dianno", 0, "tm_dinumero", 0)
        ' These tables are added with no columns and no rows.
        For Each strTab As String In {"MOVMATR", "MOVCLA", "MOVCONA", "SCHETRASP"}
            ds.Tables.Add(strTab)
        Next
        For nRiga As Integer = 1 To 2
            ' 10D * nRiga gives quantities 10 and 20 as Decimal values, with line numbers 1 and 2.
            Riga(ds, "CORPO", "codditt", strDitta, "ec_tipork", "B", "ec_anno", 2026, "ec_serie", " ", "ec_numdoc", lNumdoc, _
                 "ec_riga", nRiga, "ec_codart", "VITE", "ec_magaz", 1, "ec_causale", 901, "ec_quant", 10D * nRiga)
        Next

        Dim strError As String = ""
        ' strError is printed after the call's result.
        Console.WriteLine("SalvaDocumento B 2026/" & lNumdoc & ": " & _
                          oCl.SalvaDocumento(ds, "N", False, False, False, False, New Date(2026, 1, 1), False, False, strError) & " " & strError)
        Console.WriteLine("EsisteDoc B 2026/" & lNumdoc & ": " & oCl.EsisteDoc(strDitta, "B", 2026, " ", lNumdoc))
        ' Rows(0) throws if artpro has no row for the company. Only one row was inserted, for VITE
        ' in warehouse 1.
        Console.WriteLine("Stock of VITE in warehouse 1: " & oCl.OpenRecordset("SELECT ap_esist FROM artpro WHERE codditt = 'ESEMPIO'").Rows(0)!ap_esist.ToString)

        Dim dsAperto As DataSet = Nothing
        Try
            ' Any failure, including missing TESTMAG or MOVMAG tables in dsAperto, is caught
            ' below. Only its message is printed, and the program still goes on to the change and
            ' the delete.
            oCl.ApriDocumento(strDitta, False, "B", 2026, " ", lNumdoc, dsAperto, False, False)
            With dsAperto.Tables("TESTMAG").Rows(0)
                Console.WriteLine("Opened: " & !tm_tipork.ToString & " " & !tm_anno.ToString & "/" & !tm_numdoc.ToString & " of " & _
                                  CDate(!tm_datdoc).ToShortDateString & ", account " & !tm_conto.ToString)
            End With
            For Each dtr As DataRow In dsAperto.Tables("MOVMAG").Rows
                Console.WriteLine("  line " & dtr!mm_riga.ToString & ": " & dtr!mm_codart.ToString & " x " & dtr!mm_quant.ToString)
            Next
        Catch ex As Exception
            Console.WriteLine("ApriDocumento: " & ex.Message)
        End Try

        ' The same DataSet used for the insert is passed on, so its rows carry the saved keys for
        ' the "U" and "D" calls.
        CambiaECancella(oCl, strDitta, ds, lNumdoc)
    End Sub

    ' Changes the saved delivery note (line 2 down to 5, a third line of 1), then deletes it.
    Private Sub CambiaECancella(ByVal oCl As CLDVEBOLL, ByVal strDitta As String, ByVal ds As DataSet, ByVal lNumdoc As Integer)
        ' The lambda runs the query again on each call, so each print shows the stock at that
        ' moment.
        Dim Giacenza = Function() oCl.OpenRecordset("SELECT ap_esist FROM artpro WHERE codditt = 'ESEMPIO'").Rows(0)!ap_esist.ToString
        Dim strError As String = ""
        ds.Tables("CORPO").Rows(1)!ec_quant = 5D
        Riga(ds, "CORPO", "codditt", strDitta, "ec_tipork", "B", "ec_anno", 2026, "ec_serie", " ", "ec_numdoc", lNumdoc, _
             "ec_riga", 3, "ec_codart", "VITE", "ec_magaz", 1, "ec_causale", 901, "ec_quant", 1D)
        Console.WriteLine("SalvaDocumento U (changed): " & _
                          oCl.SalvaDocumento(ds, "U", False, False, False, False, New Date(2026, 1, 1), False, False, strError) & " " & strError)
        ' COUNT(*) covers every movmag row of the company.
        Console.WriteLine("  lines now: " & oCl.OpenRecordset("SELECT COUNT(*) FROM movmag WHERE codditt = 'ESEMPIO'").Rows(0)(0).ToString & _
                          ", stock of VITE: " & Giacenza())

        Console.WriteLine("SalvaDocumento D (deleted): " & _
                          oCl.SalvaDocumento(ds, "D", False, False, False, False, New Date(2026, 1, 1), False, False, strError) & " " & strError)
        ' LegNuma is called again after the delete, so the printed number shows what the numbering
        ' gives once the document is gone.
        Console.WriteLine("  EsisteDoc B 2026/" & lNumdoc & ": " & oCl.EsisteDoc(strDitta, "B", 2026, " ", lNumdoc) & _
                          ", stock of VITE: " & Giacenza() & ", next number: " & oCl.LegNuma(strDitta, "B", " ", 2026, False, Nothing))
    End Sub

    ' Adds a row to a table of ds: columns and values in pairs, a missing column made with the value's type.
    Private Sub Riga(ByVal ds As DataSet, ByVal strTab As String, ByVal ParamArray oCampi() As Object)
        ' If with two arguments evaluates the Add only when the indexer returns Nothing for a
        ' missing table name. An existing table is reused.
        Dim dtt As DataTable = If(ds.Tables(strTab), ds.Tables.Add(strTab))
        Dim dtr As DataRow = dtt.NewRow
        ' Names and values come in pairs. An odd count makes oCampi(i + 1) go out of range on the
        ' last name.
        For i As Integer = 0 To oCampi.Length - 1 Step 2
            ' A column is typed by the first value given for it. A Nothing value makes GetType
            ' throw.
            If Not dtt.Columns.Contains(CStr(oCampi(i))) Then dtt.Columns.Add(CStr(oCampi(i)), oCampi(i + 1).GetType)
            dtr(CStr(oCampi(i))) = oCampi(i + 1)
        Next
        ' The row is added only after every pair is set, so a failure partway leaves the table
        ' without a half-filled row.
        dtt.Rows.Add(dtr)
    End Sub

End Module
