Imports System.Reflection

''' <summary>
''' ANAG_CNV: companies and staff of Anagrafica.mdb into the ECANAGR archive.
''' </summary>
Public Class AnagraficaTests

    Private Const DITTE As String = "SELECT IDDitta, nome, tipoditta FROM tabDitte ORDER BY IDDitta"
    Private Const OPERATORI As String = "SELECT IDOperatore, IDDitta, cognome, titolo, albo, qualifica, telefono FROM tabOperatori ORDER BY IDOperatore"

    ''' <summary>
    ''' A folder with Ec-Menu.ini, the empty ECANAGR.dat and Anagrafica\Anagrafica.mdb.
    ''' </summary>
    Private Shared Function Archivi() As String
        Dim strDir = NewFolder()
        WriteIni(strDir, "Ec-Menu.ini", "PERCORSI", "ARCHIVI=" & strDir)
        ExecScript(Path.Combine(strDir, "ECANAGR.dat"), "ECANAGR.sql")
        Directory.CreateDirectory(Path.Combine(strDir, "Anagrafica"))
        ExecScript(Path.Combine(strDir, "Anagrafica", "Anagrafica.mdb"), "Anagrafica.sql")
        Return strDir
    End Function

    <Fact>
    Public Sub ImportsCompaniesAndStaffOnceIntoAnEmptyArchive()
        Dim strDir = Archivi()
        Dim strArch = Path.Combine(strDir, "ECANAGR.dat")
        Assert.Equal(0, RunMiroTro(strDir, 60, "ANAG_CNV"))
        ' Installer 2 + studio 1, and the bit of "ditta" or "altro"; company 1 without staff is left out.
        Assert.Equal({"1 Impianti Rossi 1073741827", "2 Studio Bianchi 1073741825", "3 Ditta Operatori individuali 3", "4 Ditta Senza 0"},
                     Query(strArch, DITTE).Select(Function(r) String.Join(" ", r)).ToArray())
        ' Mario Rossi works for both companies and is an operator of each.
        Assert.Equal({"101 1 Rossi Ing. Ingegneri Titolare T-1", "102 1 Verdi Geom.  Tecnico T-2",
                      "201 2 Neri   Titolare T-3", "202 2 Rossi Ing. Ingegneri Tecnico T-1",
                      "301 3 Gialli Ing. Ingegneri  T-4", "302 3 Blu Geom.   T-5"},
                     Query(strArch, OPERATORI).Select(Function(r) String.Join(" ", r)).ToArray())
        ' The archive is no longer empty: a second start adds nothing.
        Assert.Equal(0, RunMiroTro(strDir, 60, "ANAG_CNV"))
        Assert.Equal(4, Query(strArch, DITTE).Count)
        Assert.Equal(6, Query(strArch, OPERATORI).Count)
    End Sub

    ''' <summary>
    ''' The window's option 2, silent: the import forced on an archive that holds companies.
    ''' </summary>
    Private Shared Sub ImportaDallaFinestra(ByVal strDir As String)
        Environment.SetEnvironmentVariable("MIROTRO_INI_DIR", strDir)
        Environment.SetEnvironmentVariable("MIROTRO_ECARCH_DIR", strDir)
        Using objForm As New frmMain
            GetType(frmMain).GetField("mblnSilent", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(objForm, True)
            GetType(frmMain).GetMethod("ImportaAnagrafica", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(objForm, New Object() {True})
        End Using
    End Sub

    <Fact>
    Public Sub AForcedImportNumbersAfterTheHighestCompanyAndCapsStaffAt99()
        Dim strDir = Archivi()
        Dim strArch = Path.Combine(strDir, "ECANAGR.dat")
        Exec(strArch, "INSERT INTO tabDitte (IDDitta, nome) VALUES (40, 'Esistente'), (12, 'Altra')")
        ' 100 more persons for Impianti Rossi: 102 in all.
        Exec(Path.Combine(strDir, "Anagrafica", "Anagrafica.mdb"),
             "WITH RECURSIVE n(i) AS (SELECT 10 UNION ALL SELECT i + 1 FROM n WHERE i < 109) " &
             "INSERT INTO tabAnagrafica (IDPersona, cognome) SELECT i, 'P' || i FROM n; " &
             "INSERT INTO tabPersonaleDitte SELECT 5, IDPersona, 2 FROM tabAnagrafica WHERE IDPersona >= 10")
        ImportaDallaFinestra(strDir)
        Assert.Equal({12, 40, 41, 42, 43, 44}, Query(strArch, DITTE).Select(Function(r) CInt(r(0))).ToArray())
        Dim lstRossi = Query(strArch, OPERATORI).Where(Function(r) CInt(r(1)) = 41).ToList()
        Assert.Equal(99, lstRossi.Count)
        Assert.Equal(4101, CInt(lstRossi.First()(0)))
        Assert.Equal(4199, CInt(lstRossi.Last()(0)))
    End Sub

End Class
