' Stand-in for the maker's EcArch library (the component archive manager, not available). The
' ECANAGR archive is the SQLite file ECANAGR.dat in the folder named by the environment variable
' MIROTRO_ECARCH_DIR, else in the folder of MiroTro.exe. Fields go by their position in the table.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite
Imports Valvano.EcDitte

Namespace Global.EcArch

    Public Module modArchivi

        ''' <summary>
        ''' The first record of the last FiltraDati, its fields by position; Nothing for an empty set.
        ''' </summary>
        Public Property CurrentRecord As Object()

        Private Function ApriArchivio(ByVal vintDB As eArcDB) As SqliteConnection
            Dim strDir = Environment.GetEnvironmentVariable("MIROTRO_ECARCH_DIR")
            If String.IsNullOrEmpty(strDir) Then strDir = AppDomain.CurrentDomain.BaseDirectory
            Dim strFile = Path.Combine(strDir, vintDB.ToString() & ".dat")
            If Not File.Exists(strFile) Then Throw New FileNotFoundException("Archivio non trovato: " & strFile, strFile)
            Dim conArchivio As New SqliteConnection("Data Source=" & strFile)
            conArchivio.Open()
            Return conArchivio
        End Function

        Private Function Campi(ByVal vconArchivio As SqliteConnection, ByVal vintTable As eArcTable) As List(Of String)
            Dim lstCampi As New List(Of String)
            Using cmdInfo As New SqliteCommand("PRAGMA table_info([" & vintTable.ToString() & "])", vconArchivio)
                Using rdInfo = cmdInfo.ExecuteReader()
                    While rdInfo.Read()
                        lstCampi.Add(rdInfo("name").ToString())
                    End While
                End Using
            End Using
            Return lstCampi
        End Function

        ''' <summary>
        ''' Selects the records of the table that pass the filter, in the given order; "@n@" in
        ''' either names field n. CurrentRecord becomes the first of them.
        ''' </summary>
        Public Function FiltraDati(ByVal vintDB As eArcDB, ByVal vintTable As eArcTable, ByVal vintType As eArcType,
                                   ByVal vstrFilter As String, ByVal vstrOrder As String) As Boolean
            CurrentRecord = Nothing
            Using conArchivio = ApriArchivio(vintDB)
                Dim lstCampi = Campi(conArchivio, vintTable)
                Dim fnCampo As MatchEvaluator = Function(m) "[" & lstCampi(CInt(m.Groups(1).Value)) & "]"
                Dim strSql = "SELECT * FROM [" & vintTable.ToString() & "]"
                If vstrFilter <> "" Then strSql &= " WHERE " & Regex.Replace(vstrFilter, "@(\d+)@", fnCampo)
                If vstrOrder <> "" Then strSql &= " ORDER BY " & Regex.Replace(vstrOrder, "@(\d+)@", fnCampo)
                Using cmdDati As New SqliteCommand(strSql, conArchivio)
                    Using rdDati = cmdDati.ExecuteReader()
                        If rdDati.Read() Then
                            Dim aobjRecord(rdDati.FieldCount - 1) As Object
                            rdDati.GetValues(aobjRecord)
                            CurrentRecord = aobjRecord
                        End If
                    End Using
                End Using
            End Using
            Return CurrentRecord IsNot Nothing
        End Function

        ''' <summary>
        ''' Adds a record: each key of the table is a field's position, its value that field's.
        ''' </summary>
        Public Function InsertDato(ByVal vintDB As eArcDB, ByVal vintTable As eArcTable, ByVal vhshRecord As Hashtable) As Boolean
            Try
                Using conArchivio = ApriArchivio(vintDB)
                    Dim lstCampi = Campi(conArchivio, vintTable)
                    Dim lstNomi As New List(Of String)
                    Using cmdInsert As New SqliteCommand(conArchivio)
                        For Each intCampo As Integer In vhshRecord.Keys
                            lstNomi.Add("[" & lstCampi(intCampo) & "]")
                            cmdInsert.Parameters.AddWithValue("@p" & intCampo, vhshRecord(intCampo))
                        Next
                        cmdInsert.CommandText = String.Format("INSERT INTO [{0}] ({1}) VALUES ({2})", vintTable.ToString(),
                                                              String.Join(", ", lstNomi), String.Join(", ", From n In vhshRecord.Keys.Cast(Of Integer)() Select "@p" & n))
                        cmdInsert.ExecuteNonQuery()
                    End Using
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

    End Module

End Namespace
