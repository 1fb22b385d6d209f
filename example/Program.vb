Imports System.Data.Common
Imports SytaVan

' Calls CLDVEBOLL the way the document screens do, against the database stand-in.
Module Program

    Sub Main()
        Dim oCl As New CLDVEBOLL
        DbProviderFactories.RegisterFactory(oCl.oApp.ProviderName, SqlServerStandIn.StandInFactory.Instance)
        Const strDitta As String = "ESEMPIO"

        ' Two delivery notes and a protocol numbering, as other programs would have left them.
        oCl.Execute("DELETE FROM testmag WHERE codditt = 'ESEMPIO'")
        oCl.Execute("DELETE FROM tabnuma WHERE codditt = 'ESEMPIO'")
        oCl.Execute("INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_datdoc) VALUES ('ESEMPIO', 'B', 2026, ' ', 1, '20260110')")
        oCl.Execute("INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_datdoc) VALUES ('ESEMPIO', 'B', 2026, ' ', 3, '20260120')")
        oCl.Execute("INSERT INTO tabnuma (codditt, tb_numtipo, tb_numserie, tb_numcodl, tb_numval, tb_alfpro) VALUES ('ESEMPIO', 'L', 'B', 2026, 17, ' ')")

        Console.WriteLine("EsisteDoc B 2026/1: " & oCl.EsisteDoc(strDitta, "B", 2026, " ", 1))
        Console.WriteLine("EsisteDoc B 2026/2: " & oCl.EsisteDoc(strDitta, "B", 2026, " ", 2))

        Dim strTipo As String = "", strDataDopo As String = "", strTipoDopo As String = ""
        Console.WriteLine("Last document's date: " & oCl.GetDatdocLastDoc(strDitta, "B", 2026, " ", strTipo).ToShortDateString & " (" & strTipo & ")")
        Console.WriteLine("Before number 2: " & oCl.GetDatdocLastDoc(strDitta, "B", 2026, " ", strTipo, 2, strDataDopo, strTipoDopo).ToShortDateString & _
                          ", after it: " & strDataDopo)
        Console.WriteLine("Protocol numbering of series B: " & oCl.GetNregivaPerNumprot(strDitta, "B", 2026))
    End Sub

End Module
