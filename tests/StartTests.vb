Public Class StartTests

    <Fact>
    Public Sub UnknownSwitchLeavesTheWindowOpenAndAKnownOneCloses()
        Dim strIni = NewFolder()
        Assert.Null(RunMiroTro(strIni, 8, "XYZ"))
        ' A known switch with nothing to convert runs, closes the window and ends with 0.
        Assert.Equal(0, RunMiroTro(strIni, 60, "700v5v6"))
    End Sub

End Class
