Imports System.Xml.Linq

''' <summary>
''' 710v2v3: the job model built from an older job's Ec610.mdb, saved as DataModel.xml.
''' </summary>
Public Class EC710Tests

    ''' <summary>
    ''' Runs 710v2v3 on a folder with data/Ec610.sql as Ec610.mdb, changed first by the given
    ''' statements; returns the folder.
    ''' </summary>
    Private Shared Function EseguiSuLavoro(ByVal ParamArray astrSql() As String) As String
        ' Ec610.mdb is really a SQLite file built from the data script, and the statements run on
        ' it in the given order before the conversion.
        Dim strDir = NewFolder()
        Dim strMdb = Path.Combine(strDir, "Ec610.mdb")
        ExecScript(strMdb, "Ec610.sql")
        For Each strSql In astrSql
            Exec(strMdb, strSql)
        Next
        ' The ini folder is new and empty, and the job folder is the only argument; exit code 0 is
        ' expected even for a job that fails to convert.
        Assert.Equal(0, RunMiroTro(NewFolder(), 60, "710v2v3", strDir))
        Return strDir
    End Function

    ''' <summary>
    ''' Converts data/Ec610.sql, changed first by the given statements; returns DataModel.xml.
    ''' </summary>
    Private Shared Function Converti(ByVal ParamArray astrSql() As String) As XElement
        Dim strDir = EseguiSuLavoro(astrSql)
        ' After a successful conversion the source Ec610.mdb is gone. Compare
        ' AJobThatFailsToConvertIsKept, where it stays.
        Assert.False(File.Exists(Path.Combine(strDir, "Ec610.mdb")))
        Return XElement.Load(Path.Combine(strDir, "DataModel.xml"))
    End Function

    Private Shared Function Valori(ByVal objXml As XElement, ByVal strName As String) As String()
        ' Matches at any depth in document order, so on the whole model it collects one value per
        ' building, apartment or radiator in turn.
        Return objXml.Descendants(strName).Select(Function(x) x.Value).ToArray()
    End Function

    <Fact>
    Public Sub ConvertsTheJobWithItsBuildingsApartmentsRadiatorsAndCurves()
        ' Only building 2 is changed: its single apartment gets a cooling power and its single
        ' radiator a typed-in power.
        Dim objXml = Converti("UPDATE Appartamenti SET PotenzaInstallataRaffr = 1800 WHERE NumeroEdificio = 2",
                              "UPDATE Radiatori SET EditPotenzaRadiatore = 1, PotenzaRadiatore = 1234 WHERE NumeroEdificio = 2")
        Assert.Equal("NomeStudio L", objXml.Element("NomeStudio").Value)
        Assert.Equal("NomeCommittente L", objXml.Element("NomeCommittente").Value)
        Assert.Equal("Ute", objXml.Element("TipoV").Value)
        Assert.Equal("Radiatori_e_Ambiente", objXml.Element("SensoriTemperatura").Value)
        Dim lstEdifici = objXml.Element("Edifici").Elements("Edificio").ToList()
        Assert.Equal({"Descrizione E1", "Descrizione E2"}, lstEdifici.Select(Function(e) e.Element("Descrizione").Value).ToArray())
        ' Building 1 has two apartments and building 2 has one, so the three-value lists below are
        ' per apartment, and only the third, building 2's, is true.
        Assert.Equal({2, 1}, lstEdifici.Select(Function(e) e.Descendants("Appartamento").Count()).ToArray())
        ' A cooling power enables cooling; without one it stays off.
        Assert.Equal({"false", "false", "true"}, Valori(objXml, "EnableRaffr"))
        Assert.Equal({"0", "0", "1800"}, Valori(objXml, "PotenzaInstallataRaff"))
        Dim lstRadiatori = objXml.Descendants("Radiatore").ToList()
        Assert.Equal({"Descrizione 111", "Descrizione 112", "Descrizione 121", "Descrizione 211"}, lstRadiatori.Select(Function(r) r.Element("Descrizione").Value).ToArray())
        ' The positions are compared as the stored text, so "3,5" must come through unchanged.
        Assert.All(lstRadiatori, Sub(r) Assert.Equal({"1", "2", "3,5"}, Valori(r.Element("Curve"), "Posizione")))
        ' Regulation: each building's own, then the job's (one pump for all) from the first building.
        Assert.Equal({"21", "22", "21"}, Valori(objXml, "DTpr"))
        Dim objRad = lstRadiatori(0)
        Assert.Equal("V1", objRad.Element("Valvola").Element("Codice").Value)
        ' Stored codes are 1-based: 2 is EN 442.
        Assert.Equal("UNI_EN_442", objRad.Element("TipoCalcolo").Value)
        ' A power typed in replaces the computed one.
        Assert.Equal("false", objRad.Element("EditPotenzaRadiatore").Value)
        ' Index 3 is building 2's only radiator (Descrizione 211), the one the second statement
        ' updated.
        Assert.Equal({"true", "1234"}, {lstRadiatori(3).Element("EditPotenzaRadiatore").Value, lstRadiatori(3).Element("PotenzaRadiatore").Value})
    End Sub

    <Fact>
    Public Sub AVersion10JobHasNoRegulationAndNoCurves()
        ' At version 1.0 all four radiators are still converted, but without curves.
        Dim objXml = Converti("UPDATE Versione SET Versione = '1.0'")
        Assert.Equal(4, objXml.Descendants("Radiatore").Count())
        Assert.Empty(objXml.Descendants("Radiatore").Descendants("RadCurva"))
        ' One empty brand for each of the three regulation elements, matching the three DTpr
        ' values of the full job.
        Assert.Equal({"", "", ""}, Valori(objXml, "MarcaC"))
    End Sub

    <Fact>
    Public Sub ColumnsThatOlderFilesLackKeepTheirDefaults()
        ' Drops columns that older files lack and nulls stored codes and flags, so the defaults of
        ' the model show through.
        Dim objXml = Converti("ALTER TABLE Radiatori DROP COLUMN CodiceValvola", "ALTER TABLE Radiatori DROP COLUMN MontanteConRipartitore",
                              "ALTER TABLE Lavoro DROP COLUMN TipoV", "ALTER TABLE Appartamenti DROP COLUMN DescZonaEC700",
                              "UPDATE Lavoro SET ContabilizzazioneSeparata = NULL", "UPDATE Radiatori SET TipoCalcolo = NULL, MaterialeTuboValvola = NULL")
        Assert.All(objXml.Descendants("Radiatore"), Sub(r) Assert.Equal("", r.Element("Valvola").Element("Codice").Value))
        ' A missing TipoV column gives Nessuno rather than a failure.
        Assert.Equal("Nessuno", objXml.Element("TipoV").Value)
        Assert.All(Valori(objXml, "DescZonaEC700"), Sub(v) Assert.Equal("", v))
        ' A null code or flag reads 0 or False.
        Assert.Equal("false", objXml.Element("ContabilizzazioneSeparata").Value)
        ' A null TipoCalcolo goes through the same 1-based mapping and gives UNI_10200 on every
        ' radiator.
        Assert.All(objXml.Descendants("Radiatore"), Sub(r) Assert.Equal("UNI_10200", r.Element("TipoCalcolo").Value))
    End Sub

    <Fact>
    Public Sub AJobThatFailsToConvertIsKept()
        ' Without the Versione table the conversion fails; the job keeps its Ec610.mdb and gets no
        ' DataModel.xml.
        Dim strDir = EseguiSuLavoro("DROP TABLE Versione")
        Assert.True(File.Exists(Path.Combine(strDir, "Ec610.mdb")))
        Assert.False(File.Exists(Path.Combine(strDir, "DataModel.xml")))
    End Sub

    <Fact>
    Public Sub DeviceAndDiameterCodesMapToTheModel()
        ' The job code '01' and the code '04' on building 2's apartment; the first radiator of
        ' building 1 gets materials 1 and 2 with the same '05' diameter code.
        Dim objXml = Converti("UPDATE Lavoro SET CodiceDispositiviImpiegati = '01'",
                              "UPDATE Radiatori SET MaterialeTuboValvola = 1, DiametroTuboValvola = '05', MaterialeTuboDetentore = 2, DiametroTuboDetentore = '05' WHERE Numero = 1 AND NumeroEdificio = 1 AND NumeroAppartamento = 1",
                              "UPDATE Appartamenti SET CodiceDispositiviImpiegati = '04' WHERE NumeroEdificio = 2")
        Assert.Equal("true", objXml.Element("ContDiretti").Value)
        Assert.Equal("false", objXml.Element("Ripartitori").Value)
        ' Iron takes the inch codes only, so "05" is none; any other material reads millimetres.
        Dim objRad = objXml.Descendants("Radiatore").First()
        Assert.Equal("None", objRad.Element("Valvola").Element("DiametroTubo").Value)
        Assert.Equal("MILL_18", objRad.Element("Detentore").Element("DiametroTubo").Value)
        ' The last radiator is not touched by the update, so its diameter comes from the script's
        ' own values.
        Assert.Equal("INCH_1_2", objXml.Descendants("Radiatore").Last().Element("Valvola").Element("DiametroTubo").Value)
        Dim lstApp = objXml.Descendants("Appartamento").ToList()
        ' Only building 2's apartment received '04'; the job's '01' does not turn on ContDiretti
        ' for the other apartments.
        Assert.Equal({"false", "false", "true"}, lstApp.Select(Function(a) a.Element("ContDiretti").Value).ToArray())
        ' An apartment's allocators count only when the job has them.
        Assert.All(lstApp, Sub(a) Assert.Equal("false", a.Element("Ripartitori").Value))
    End Sub

End Class
