Imports System.Diagnostics
Imports Mono.Data.Sqlite

''' <summary>
''' Runs MiroTro.exe as a user does, and builds and reads the SQLite files it works on.
''' </summary>
Friend Module Helpers

    Friend Function NewFolder() As String
        Dim strDir = Path.Combine(Path.GetTempPath(), "mirotro-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strDir)
        Return strDir
    End Function

    ''' <summary>
    ''' Starts MiroTro.exe under Mono with the ini files of iniDir; returns its exit code, or
    ''' Nothing when it is still running after the given seconds (then it is stopped).
    ''' </summary>
    Friend Function RunMiroTro(ByVal strIniDir As String, ByVal intSeconds As Integer, ByVal ParamArray astrArgs() As String) As Integer?
        Dim objInfo As New ProcessStartInfo("mono", "MiroTro.exe " & String.Join(" ", astrArgs.Select(Function(s) """" & s & """")))
        objInfo.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory
        objInfo.UseShellExecute = False
        objInfo.EnvironmentVariables("MONO_IOMAP") = "all"
        objInfo.EnvironmentVariables("MIROTRO_INI_DIR") = strIniDir
        objInfo.EnvironmentVariables("MIROTRO_ECARCH_DIR") = strIniDir
        Using objProcess = Process.Start(objInfo)
            If objProcess.WaitForExit(intSeconds * 1000) Then Return objProcess.ExitCode
            objProcess.Kill()
            Return Nothing
        End Using
    End Function

    Friend Sub WriteIni(ByVal strDir As String, ByVal strName As String, ByVal strSection As String, ByVal ParamArray astrKeys() As String)
        File.WriteAllText(Path.Combine(strDir, strName), "[" & strSection & "]" & vbLf & String.Join(vbLf, astrKeys) & vbLf)
    End Sub

    Friend Sub Exec(ByVal strFile As String, ByVal strSql As String)
        Using conDb As New SqliteConnection("Data Source=" & strFile)
            conDb.Open()
            Using cmdSql As New SqliteCommand(strSql, conDb)
                cmdSql.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Builds a SQLite file from a script of tests/data.
    ''' </summary>
    Friend Sub ExecScript(ByVal strFile As String, ByVal strScript As String)
        Exec(strFile, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", strScript)))
    End Sub

    Friend Function Query(ByVal strFile As String, ByVal strSql As String) As List(Of Object())
        Dim lstRows As New List(Of Object())
        Using conDb As New SqliteConnection("Data Source=" & strFile)
            conDb.Open()
            Using cmdSql As New SqliteCommand(strSql, conDb)
                Using rdRows = cmdSql.ExecuteReader()
                    While rdRows.Read()
                        Dim aobjRow(rdRows.FieldCount - 1) As Object
                        rdRows.GetValues(aobjRow)
                        lstRows.Add(aobjRow)
                    End While
                End Using
            End Using
        End Using
        Return lstRows
    End Function

End Module
