''' <summary>
''' 700v5v6: Professionisti and RelTecnica from UsFile.data into UsFile.sdf, each only while empty.
''' </summary>
Public Class EC700Tests

    ''' <summary>
    ''' Every copied field except ID, ordered by ID, so comparing the old and new files checks the
    ''' values and their order while the new file is free to number its keys differently.
    ''' </summary>
    Private Const PROFESSIONISTI As String = "SELECT Titolo, Cognome, Nome, IndirizzoVia, IndirizzoNum, IndirizzoComune, IndirizzoCAP, IndirizzoProvincia, Telefono, Email, OrdineAlbo, ProvinciaAlbo, NumeroAlbo FROM Professionisti ORDER BY ID"
    Private Const RELTECNICA As String = "SELECT Tipo, Valore FROM RelTecnica ORDER BY ID"

    ''' <summary>
    ''' Returns the ini folder and hands back both file paths by reference. EC700.INI points
    ''' ARCHIVIUT at the old folder and EC700v6.INI at the new one. Both files are built from the
    ''' same UsFile.sql script, so they share a schema, and only the old one receives rows.
    ''' </summary>
    Private Shared Function Archivi(ByRef strOld As String, ByRef strNew As String) As String
        Dim strIni = NewFolder()
        Dim strOldDir = NewFolder()
        Dim strNewDir = NewFolder()
        WriteIni(strIni, "EC700.INI", "PERCORSI", "ARCHIVIUT=" & strOldDir)
        WriteIni(strIni, "EC700v6.INI", "PERCORSI", "ARCHIVIUT=" & strNewDir)
        strOld = Path.Combine(strOldDir, "UsFile.data")
        strNew = Path.Combine(strNewDir, "UsFile.sdf")
        ExecScript(strOld, "UsFile.sql")
        ExecScript(strNew, "UsFile.sql")
        For intI = 1 To 3
            ' Each of the three professionals has a surname written with a doubled quote, so a
            ' text holding an apostrophe must survive the copy.
            Exec(strOld, String.Format("INSERT INTO Professionisti (Titolo, Cognome, Nome, IndirizzoVia, IndirizzoNum, IndirizzoComune, IndirizzoCAP, IndirizzoProvincia, Telefono, Email, OrdineAlbo, ProvinciaAlbo, NumeroAlbo) " &
                                       "VALUES ('Ing.', 'D''Arco {0}', 'Nome {0}', 'Via {0}', '{0}', 'Comune', '0000{0}', 'PR', '555-{0}', 'p{0}@x.it', 'Ingegneri', 'PR', 'A{0}')", intI))
        Next
        Exec(strOld, "INSERT INTO RelTecnica (Tipo, Valore) VALUES (1, 'Relazione uno'), (2, 'Relazione due')")
        Return strIni
    End Function

    <Fact>
    Public Sub CopiesBothTablesFieldByFieldOnce()
        ' The ByRef arguments need initialised variables before Archivi fills them.
        Dim strOld = "", strNew = ""
        Dim strIni = Archivi(strOld, strNew)
        Assert.Equal(0, RunMiroTro(strIni, 60, "700v5v6"))
        Assert.Equal(Query(strOld, PROFESSIONISTI), Query(strNew, PROFESSIONISTI))
        Assert.Equal(Query(strOld, RELTECNICA), Query(strNew, RELTECNICA))
        ' A second run finds both tables filled and doubles nothing.
        Assert.Equal(0, RunMiroTro(strIni, 60, "700v5v6"))
        ' After the second run the counts are still 3 and 2, as they were after the first.
        Assert.Equal(3, Query(strNew, PROFESSIONISTI).Count)
        Assert.Equal(2, Query(strNew, RELTECNICA).Count)
    End Sub

    <Fact>
    Public Sub ATableThatHoldsRowsIsLeftAlone()
        Dim strOld = "", strNew = ""
        Dim strIni = Archivi(strOld, strNew)
        ' Only RelTecnica is pre-filled here, so Professionisti is still copied (3 rows) while
        ' RelTecnica keeps its one row; r(1) is Valore because RELTECNICA selects Tipo first.
        Exec(strNew, "INSERT INTO RelTecnica (Tipo, Valore) VALUES (9, 'Già presente')")
        Assert.Equal(0, RunMiroTro(strIni, 60, "700v5v6"))
        Assert.Equal(3, Query(strNew, PROFESSIONISTI).Count)
        Assert.Equal({"Già presente"}, Query(strNew, RELTECNICA).Select(Function(r) CStr(r(1))).ToArray())
    End Sub

End Class
