' Stand-in for the maker's Valvano library (not available): files, folders and ini settings.
' Ini files are read from the folder named by the environment variable MIROTRO_INI_DIR, else from
' the folder of MiroTro.exe.
Imports System.IO

Namespace Global.Valvano

    Public Module EcSystem

        ''' <summary>
        ''' The value of key in [section] of the ini file ("Ec-Menu" means Ec-Menu.ini), else the
        ''' default. Names of files, sections and keys match in any case.
        ''' </summary>
        Public Function IniGet(ByVal vstrIni As String, ByVal vstrSection As String, ByVal vstrKey As String, ByVal vstrDefault As String) As String
            Dim strFile = IniFile(vstrIni)
            If strFile Is Nothing Then Return vstrDefault
            Dim blnInSection = False
            For Each strLine In File.ReadAllLines(strFile)
                strLine = strLine.Trim()
                If strLine.StartsWith("[") Then
                    blnInSection = String.Compare(strLine.Trim("["c, "]"c).Trim(), vstrSection, True) = 0
                ElseIf blnInSection AndAlso strLine.Contains("=") Then
                    Dim intEq = strLine.IndexOf("="c)
                    If String.Compare(strLine.Substring(0, intEq).Trim(), vstrKey, True) = 0 Then Return strLine.Substring(intEq + 1).Trim()
                End If
            Next
            Return vstrDefault
        End Function

        ''' <summary>
        ''' A folder from the [PERCORSI] section of the ini file, with its separator at the end;
        ''' "" when neither the key nor the default gives one.
        ''' </summary>
        Public Function IniGetPath(ByVal vstrIni As String, ByVal vstrKey As String, ByVal vstrDefault As String) As String
            Return AddSlash(IniGet(vstrIni, "PERCORSI", vstrKey, vstrDefault))
        End Function

        Private Function IniFile(ByVal vstrIni As String) As String
            Dim strDir = Environment.GetEnvironmentVariable("MIROTRO_INI_DIR")
            If String.IsNullOrEmpty(strDir) Then strDir = AppDomain.CurrentDomain.BaseDirectory
            If Path.GetExtension(vstrIni) = "" Then vstrIni &= ".ini"
            If Not Directory.Exists(strDir) Then Return Nothing
            For Each strFile In Directory.GetFiles(strDir)
                If String.Compare(Path.GetFileName(strFile), vstrIni, True) = 0 Then Return strFile
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The folder with a separator at its end; "" stays "".
        ''' </summary>
        Public Function AddSlash(ByVal vstrPath As String) As String
            If String.IsNullOrEmpty(vstrPath) OrElse vstrPath.EndsWith("\") OrElse vstrPath.EndsWith("/") Then Return If(vstrPath, "")
            Return vstrPath & "\"
        End Function

        Public Function ExistFile(ByVal vstrFile As String) As Boolean
            Return File.Exists(vstrFile)
        End Function

        Public Function TempPath() As String
            Return AddSlash(Path.GetTempPath())
        End Function

    End Module

End Namespace
