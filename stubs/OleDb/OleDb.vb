' Stand-in for System.Data.OleDb with the Access (ACE) and SQL Server Compact providers, which
' Mono lacks: every file the program opens (.data, .mdb, .dat, .sdf) is a SQLite database at the
' same path, reached through Mono.Data.Sqlite; the program's SQL is brought to SQLite's form,
' tables linked through DAO are reached in their files, and SQL Server Compact's ALTERs that
' SQLite lacks rebuild the table.
Imports System.Data.Common
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Inherits DbConnection

        Private Shared ReadOnly mlstOpen As New List(Of OleDbConnection)
        Private mstrConnectionString As String = ""
        Private mconSqlite As SqliteConnection

        Public Sub New()
        End Sub

        Public Sub New(ByVal vstrConnectionString As String)
            mstrConnectionString = vstrConnectionString
        End Sub

        Public Overrides Property ConnectionString As String
            Get
                Return mstrConnectionString
            End Get
            Set(ByVal value As String)
                mstrConnectionString = value
            End Set
        End Property

        ''' <summary>
        ''' A part of the connection string, as it was given there.
        ''' </summary>
        Private Function Part(ByVal vstrName As String) As String
            For Each strPart In mstrConnectionString.Split(";"c)
                Dim intEq = strPart.IndexOf("="c)
                ' The value is taken as written, with no unquoting, and a semicolon inside quotes
                ' still splits it, unlike the real connection string parser, which accepts quoted
                ' values.
                If intEq > 0 AndAlso String.Compare(strPart.Substring(0, intEq).Trim(), vstrName, True) = 0 Then Return strPart.Substring(intEq + 1).Trim()
            Next
            Return ""
        End Function

        Public ReadOnly Property Provider As String
            Get
                Return Part("Provider")
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                Return Part("Data Source")
            End Get
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                ' On a closed connection this throws NullReferenceException, where OleDbConnection
                ' throws InvalidOperationException.
                Return mconSqlite.ServerVersion
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return If(mconSqlite Is Nothing, ConnectionState.Closed, ConnectionState.Open)
            End Get
        End Property

        ''' <summary>
        ''' The file's path on this machine: a backslash is a folder separator.
        ''' </summary>
        Friend Shared Function LocalPath(ByVal vstrFile As String) As String
            Return If(Path.DirectorySeparatorChar = "/"c, vstrFile.Replace("\"c, "/"c), vstrFile)
        End Function

        ''' <summary>
        ''' Opens the file; like the real engines, it creates none.
        ''' </summary>
        Public Overrides Sub Open()
            If mconSqlite IsNot Nothing Then Throw New InvalidOperationException("La connessione è già aperta.")
            Dim strFile = LocalPath(DataSource)
            ' A missing file raises FileNotFoundException here, where the real provider raises
            ' OleDbException.
            If Not File.Exists(strFile) Then Throw New FileNotFoundException("File non trovato: " & DataSource, DataSource)
            ' The Provider part is never read, so a string without one, or naming any provider,
            ' opens the SQLite file, while the real OleDbConnection rejects a connection string
            ' with no Provider.
            mconSqlite = New SqliteConnection("Data Source=" & strFile)
            mconSqlite.Open()
            SyncLock mlstOpen
                mlstOpen.Add(Me)
            End SyncLock
        End Sub

        Public Overrides Sub Close()
            If mconSqlite Is Nothing Then Exit Sub
            mconSqlite.Dispose()
            mconSqlite = Nothing
            SyncLock mlstOpen
                mlstOpen.Remove(Me)
            End SyncLock
        End Sub

        ''' <summary>
        ''' True when another open connection holds the same file.
        ''' </summary>
        Friend Function HeldByOthers() As Boolean
            Dim strFile = Path.GetFullPath(LocalPath(DataSource))
            SyncLock mlstOpen
                Return mlstOpen.Exists(Function(c) c IsNot Me AndAlso String.Compare(Path.GetFullPath(LocalPath(c.DataSource)), strFile, True) = 0)
            End SyncLock
        End Function

        Friend ReadOnly Property Sqlite As SqliteConnection
            Get
                If mconSqlite Is Nothing Then Throw New InvalidOperationException("La connessione non è aperta.")
                Return mconSqlite
            End Get
        End Property

        ''' <summary>
        ''' Tables linked through DAO: their name here, the table in the source file and the
        ''' connect string (";DATABASE=file;pwd=..."). Access keeps them in its system table.
        ''' </summary>
        Friend Const LINKS_TABLE As String = "MSysObjects"

        ' Source files attached to this connection, the least recently used first: SQLite
        ' attaches at most 10.
        Private ReadOnly mlstAttached As New List(Of KeyValuePair(Of String, String))
        Private mintAliases As Integer

        ''' <summary>
        ''' A statement on the SQLite file with its values as parameters @p0, @p1, ...
        ''' </summary>
        Friend Function Command(ByVal vstrSql As String, ByVal ParamArray aobjValues() As Object) As SqliteCommand
            Dim cmdSql As New SqliteCommand(vstrSql, Sqlite)
            For intI = 0 To aobjValues.Length - 1
                cmdSql.Parameters.AddWithValue("@p" & intI, aobjValues(intI))
            Next
            Return cmdSql
        End Function

        Friend Function HasTable(ByVal vstrName As String) As Boolean
            Using cmdSql = Command("SELECT COUNT(*) FROM sqlite_master WHERE type = 'table' AND name = @p0 COLLATE NOCASE", vstrName)
                Return CInt(cmdSql.ExecuteScalar()) > 0
            End Using
        End Function

        ''' <summary>
        ''' The file named by a link's connect string.
        ''' </summary>
        Friend Shared Function LinkedFile(ByVal vstrConnect As String) As String
            Dim objFile = Regex.Match(vstrConnect, ";\s*DATABASE=([^;]*)", RegexOptions.IgnoreCase)
            Return LocalPath(objFile.Groups(1).Value)
        End Function

        ''' <summary>
        ''' The statement with each linked table, where a table stands (after FROM, JOIN, UPDATE,
        ''' INTO or TABLE), named in its attached source file.
        ''' </summary>
        Friend Function ResolveLinks(ByVal vstrSql As String) As String
            If Not HasTable(LINKS_TABLE) Then Return vstrSql
            Dim dicLinks As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
            Using cmdSql = Command("SELECT Name, ForeignName, Connect FROM " & LINKS_TABLE)
                Using rdLinks = cmdSql.ExecuteReader()
                    While rdLinks.Read()
                        dicLinks(rdLinks.GetString(0)) = {rdLinks.GetString(1), LinkedFile(rdLinks.GetString(2))}
                    End While
                End Using
            End Using
            Dim lstFiles As New List(Of String)
            ' A linked table is swapped only where its name directly follows FROM, JOIN, UPDATE,
            ' INTO or TABLE. A later name in a comma list, or a link's name used as a qualifier
            ' such as Name.Field, keeps its local name, which the SQLite file does not hold. In
            ' Access a link stands for its table everywhere.
            Return Regex.Replace(vstrSql, "(?<=\b(?:FROM|JOIN|UPDATE|INTO|TABLE)\s+)(?:\[([^\]]+)\]|(\w+))",
                Function(m)
                    Dim strName = m.Groups(1).Value & m.Groups(2).Value
                    If Not dicLinks.ContainsKey(strName) Then Return m.Value
                    lstFiles.Add(dicLinks(strName)(1))
                    Return Attach(dicLinks(strName)(1), lstFiles) & ".[" & dicLinks(strName)(0) & "]"
                End Function, RegexOptions.IgnoreCase)
        End Function

        ''' <summary>
        ''' The schema name of the attached file; when 10 are attached, one that this statement
        ''' does not need and no open reader holds is detached first.
        ''' </summary>
        Private Function Attach(ByVal vstrFile As String, ByVal vlstNeeded As List(Of String)) As String
            Dim strKey = Path.GetFullPath(vstrFile)
            Dim intFound = mlstAttached.FindIndex(Function(p) p.Key = strKey)
            If intFound >= 0 Then
                Dim objItem = mlstAttached(intFound)
                mlstAttached.RemoveAt(intFound)
                mlstAttached.Add(objItem)
                Return objItem.Value
            End If
            If Not File.Exists(strKey) Then Throw New FileNotFoundException("File non trovato: " & vstrFile, vstrFile)
            For intI = 0 To mlstAttached.Count - 1
                If mlstAttached.Count < 10 Then Exit For
                If vlstNeeded.Exists(Function(f) Path.GetFullPath(f) = mlstAttached(intI).Key) Then Continue For
                Try
                    Using cmdSql = Command("DETACH DATABASE " & mlstAttached(intI).Value)
                        cmdSql.ExecuteNonQuery()
                    End Using
                    mlstAttached.RemoveAt(intI)
                    Exit For
                Catch ex As SqliteException
                End Try
            Next
            mintAliases += 1
            Dim strAlias = "lnk" & mintAliases
            Using cmdSql = Command("ATTACH DATABASE @p0 AS " & strAlias, strKey)
                cmdSql.ExecuteNonQuery()
            End Using
            mlstAttached.Add(New KeyValuePair(Of String, String)(strKey, strAlias))
            Return strAlias
        End Function

        ''' <summary>
        ''' Rebuilds a table, which SQLite cannot alter in place, with the definition that
        ''' vfnDefinition makes of its columns and constraints; its rows and indexes are kept.
        ''' </summary>
        Friend Sub RebuildTable(ByVal vstrTable As String, ByVal vfnDefinition As Func(Of List(Of String), List(Of String)))
            Dim strCreate As String = Nothing
            Dim lstIndexes As New List(Of String)
            Using cmdSql = Command("SELECT type, sql FROM sqlite_master WHERE tbl_name = @p0 COLLATE NOCASE AND sql IS NOT NULL", vstrTable)
                Using rdSchema = cmdSql.ExecuteReader()
                    While rdSchema.Read()
                        If rdSchema.GetString(0) = "table" Then strCreate = rdSchema.GetString(1) Else lstIndexes.Add(rdSchema.GetString(1))
                    End While
                End Using
            End Using
            If strCreate Is Nothing Then Throw New InvalidOperationException("Tabella non trovata: " & vstrTable)
            ' The parts between the outer parentheses, split at the commas outside parentheses.
            Dim strBody = strCreate.Substring(strCreate.IndexOf("("c) + 1, strCreate.LastIndexOf(")"c) - strCreate.IndexOf("("c) - 1)
            Dim lstParts As New List(Of String)
            Dim intDepth = 0, intStart = 0
            For intI = 0 To strBody.Length - 1
                If strBody(intI) = "("c Then intDepth += 1
                If strBody(intI) = ")"c Then intDepth -= 1
                If strBody(intI) = ","c AndAlso intDepth = 0 Then
                    lstParts.Add(strBody.Substring(intStart, intI - intStart).Trim())
                    intStart = intI + 1
                End If
            Next
            lstParts.Add(strBody.Substring(intStart).Trim())
            Dim strTemp = "[" & vstrTable & "_rebuild]"
            Using trnRebuild = Sqlite.BeginTransaction()
                For Each strSql In {"CREATE TABLE " & strTemp & " (" & String.Join(", ", vfnDefinition(lstParts)) & ")",
                                    "INSERT INTO " & strTemp & " SELECT * FROM [" & vstrTable & "]",
                                    "DROP TABLE [" & vstrTable & "]",
                                    "ALTER TABLE " & strTemp & " RENAME TO [" & vstrTable & "]"}.Concat(lstIndexes)
                    Using cmdSql As New SqliteCommand(strSql, Sqlite, trnRebuild)
                        cmdSql.ExecuteNonQuery()
                    End Using
                Next
                trnRebuild.Commit()
            End Using
        End Sub

        Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
            Throw New NotSupportedException()
        End Sub

        Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
            ' The transaction is SQLite's own, and commands run inside it without being given it,
            ' whereas OleDbCommand will not execute on a connection with a pending transaction
            ' unless its Transaction is set.
            Return Sqlite.BeginTransaction(isolationLevel)
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            ' The real connection's CreateCommand returns an OleDbCommand bound to it, but here it
            ' throws.
            Throw New NotSupportedException("Usare OleDbCommand.")
        End Function

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then Close()
            MyBase.Dispose(disposing)
        End Sub

    End Class

    ''' <summary>
    ''' A statement in the Access or SQL Server Compact form, run in SQLite's.
    ''' </summary>
    Public Class OleDbCommand

        Public Property CommandText As String
        Public Property Connection As OleDbConnection

        Public Sub New(ByVal vstrSql As String, ByVal vconData As OleDbConnection)
            CommandText = vstrSql
            Connection = vconData
        End Sub

        Private Function SqliteCommand() As SqliteCommand
            Dim strSql = CommandText.Trim()
            ' SELECT TOP n ... becomes SELECT ... LIMIT n.
            Dim objTop = Regex.Match(strSql, "^SELECT\s+TOP\s+(\d+)\s+", RegexOptions.IgnoreCase)
            ' Only a TOP right after the opening SELECT is rewritten, so DISTINCT TOP or a TOP
            ' inside a subquery reaches SQLite unchanged, though Access accepts both.
            If objTop.Success Then strSql = "SELECT " & strSql.Substring(objTop.Length) & " LIMIT " & objTop.Groups(1).Value
            ' Access's UPDATE A, B SET B.x = A.y WHERE ... becomes UPDATE B SET x = A.y FROM A WHERE ...
            Dim objJoin = Regex.Match(strSql, "^UPDATE\s+(\w+)\s*,\s*(\w+)\s+SET\s+(\w+)\.(.*?)\s+WHERE\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            ' Only this shape is rewritten: two plain table names, the target named as the
            ' qualifier of the first SET column, and a WHERE clause. Access also accepts such an
            ' UPDATE with no WHERE or with more tables, and those reach SQLite as written.
            If objJoin.Success Then
                Dim strTarget = objJoin.Groups(3).Value
                Dim strSource = If(String.Compare(strTarget, objJoin.Groups(1).Value, True) = 0, objJoin.Groups(2).Value, objJoin.Groups(1).Value)
                Dim strSet = Regex.Replace(objJoin.Groups(4).Value, "(?<=,\s*)" & strTarget & "\.(?=\w+\s*=)", "", RegexOptions.IgnoreCase)
                strSql = "UPDATE " & strTarget & " SET " & strSet & " FROM " & strSource & " WHERE " & objJoin.Groups(5).Value
            End If
            Return New SqliteCommand(Connection.ResolveLinks(strSql), Connection.Sqlite)
        End Function

        ''' <summary>
        ''' SQL Server Compact's ALTER TABLE ... ALTER COLUMN ... SET DEFAULT and ALTER TABLE ... ADD
        ''' CONSTRAINT, which SQLite lacks, done by rebuilding the table; False for any other statement.
        ''' </summary>
        Private Function AlterByRebuild() As Boolean
            Dim objDefault = Regex.Match(CommandText.Trim(), "^ALTER\s+TABLE\s+\[?(\w+)\]?\s+ALTER\s+COLUMN\s+\[?(\w+)\]?\s+SET\s+DEFAULT\s+(.+)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim objConstraint = Regex.Match(CommandText.Trim(), "^ALTER\s+TABLE\s+\[?(\w+)\]?\s+ADD\s+(CONSTRAINT\s.+)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If objDefault.Success Then
                Connection.RebuildTable(objDefault.Groups(1).Value,
                    Function(lstParts)
                        Dim intColumn = lstParts.FindIndex(Function(p) Regex.IsMatch(p, "^[\[""`]?" & objDefault.Groups(2).Value & "[\]""`]?\s", RegexOptions.IgnoreCase))
                        If intColumn < 0 Then Throw New InvalidOperationException("Colonna non trovata: " & objDefault.Groups(2).Value)
                        lstParts(intColumn) = Regex.Replace(lstParts(intColumn), "\s+DEFAULT\s+(\([^)]*\)|'[^']*'|\S+)", "", RegexOptions.IgnoreCase) & " DEFAULT " & objDefault.Groups(3).Value
                        Return lstParts
                    End Function)
            ElseIf objConstraint.Success Then
                Connection.RebuildTable(objConstraint.Groups(1).Value,
                    Function(lstParts)
                        lstParts.Add(objConstraint.Groups(2).Value)
                        Return lstParts
                    End Function)
            End If
            Return objDefault.Success OrElse objConstraint.Success
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(SqliteCommand().ExecuteReader())
        End Function

        Public Function ExecuteNonQuery() As Integer
            If AlterByRebuild() Then Return 0
            Using cmdSqlite = SqliteCommand()
                Return cmdSqlite.ExecuteNonQuery()
            End Using
        End Function

    End Class

    ''' <summary>
    ''' Rows of a query. As in Access, a column of SELECT * whose name stands in more than one
    ''' table is named table.column.
    ''' </summary>
    Public Class OleDbDataReader
        Inherits DbDataReader

        Private ReadOnly mrdSqlite As SqliteDataReader
        Private ReadOnly mastrNames() As String

        Friend Sub New(ByVal vrdSqlite As SqliteDataReader)
            mrdSqlite = vrdSqlite
            ReDim mastrNames(vrdSqlite.FieldCount - 1)
            Dim lstPlain As New List(Of String)
            For intI = 0 To vrdSqlite.FieldCount - 1
                lstPlain.Add(vrdSqlite.GetName(intI))
            Next
            Dim tblSchema = If(vrdSqlite.FieldCount > 0, vrdSqlite.GetSchemaTable(), Nothing)
            For intI = 0 To lstPlain.Count - 1
                Dim strName = lstPlain(intI)
                mastrNames(intI) = strName
                If lstPlain.FindAll(Function(s) String.Compare(s, strName, True) = 0).Count > 1 Then
                    Dim strTable = tblSchema.Rows(intI)("BaseTableName").ToString()
                    If strTable <> "" Then mastrNames(intI) = strTable & "." & strName
                End If
            Next
        End Sub

        Public Overrides Function GetName(ByVal ordinal As Integer) As String
            Return mastrNames(ordinal)
        End Function

        Public Overrides Function GetOrdinal(ByVal name As String) As Integer
            For intI = 0 To mastrNames.Length - 1
                If String.Compare(mastrNames(intI), name, True) = 0 Then Return intI
            Next
            Throw New IndexOutOfRangeException("Campo non trovato: " & name)
        End Function

        Default Public Overrides ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return GetValue(GetOrdinal(name))
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(ByVal ordinal As Integer) As Object
            Get
                Return GetValue(ordinal)
            End Get
        End Property

        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return mrdSqlite.FieldCount
            End Get
        End Property

        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return mrdSqlite.HasRows
            End Get
        End Property

        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return mrdSqlite.IsClosed
            End Get
        End Property

        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return mrdSqlite.RecordsAffected
            End Get
        End Property

        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return 0
            End Get
        End Property

        Public Overrides Function Read() As Boolean
            Return mrdSqlite.Read()
        End Function

        Public Overrides Function NextResult() As Boolean
            Return mrdSqlite.NextResult()
        End Function

        Public Overrides Sub Close()
            mrdSqlite.Close()
        End Sub

        Public Overrides Function GetValue(ByVal ordinal As Integer) As Object
            Return mrdSqlite.GetValue(ordinal)
        End Function

        Public Overrides Function GetValues(ByVal values() As Object) As Integer
            Return mrdSqlite.GetValues(values)
        End Function

        Public Overrides Function IsDBNull(ByVal ordinal As Integer) As Boolean
            Return mrdSqlite.IsDBNull(ordinal)
        End Function

        Public Overrides Function GetString(ByVal ordinal As Integer) As String
            ' Values are converted with VB's CStr, CInt and the like, so a stored number reads
            ' through GetString and numeric text through GetInt32. The real reader throws
            ' InvalidCastException when the column's type differs from the getter's.
            Return CStr(GetValue(ordinal))
        End Function

        Public Overrides Function GetBoolean(ByVal ordinal As Integer) As Boolean
            Return CBool(GetValue(ordinal))
        End Function

        Public Overrides Function GetByte(ByVal ordinal As Integer) As Byte
            Return CByte(GetValue(ordinal))
        End Function

        Public Overrides Function GetBytes(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer() As Byte, ByVal bufferOffset As Integer, ByVal length As Integer) As Long
            Return mrdSqlite.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function

        Public Overrides Function GetChar(ByVal ordinal As Integer) As Char
            Return CChar(GetValue(ordinal))
        End Function

        Public Overrides Function GetChars(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer() As Char, ByVal bufferOffset As Integer, ByVal length As Integer) As Long
            Return mrdSqlite.GetChars(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function

        Public Overrides Function GetDataTypeName(ByVal ordinal As Integer) As String
            Return mrdSqlite.GetDataTypeName(ordinal)
        End Function

        Public Overrides Function GetDateTime(ByVal ordinal As Integer) As Date
            Return CDate(GetValue(ordinal))
        End Function

        Public Overrides Function GetDecimal(ByVal ordinal As Integer) As Decimal
            Return CDec(GetValue(ordinal))
        End Function

        Public Overrides Function GetDouble(ByVal ordinal As Integer) As Double
            Return CDbl(GetValue(ordinal))
        End Function

        Public Overrides Function GetFloat(ByVal ordinal As Integer) As Single
            Return CSng(GetValue(ordinal))
        End Function

        Public Overrides Function GetGuid(ByVal ordinal As Integer) As Guid
            Return mrdSqlite.GetGuid(ordinal)
        End Function

        Public Overrides Function GetInt16(ByVal ordinal As Integer) As Short
            Return CShort(GetValue(ordinal))
        End Function

        Public Overrides Function GetInt32(ByVal ordinal As Integer) As Integer
            Return CInt(GetValue(ordinal))
        End Function

        Public Overrides Function GetInt64(ByVal ordinal As Integer) As Long
            Return CLng(GetValue(ordinal))
        End Function

        Public Overrides Function GetFieldType(ByVal ordinal As Integer) As Type
            Return mrdSqlite.GetFieldType(ordinal)
        End Function

        Public Overrides Function GetEnumerator() As IEnumerator
            Return New DbEnumerator(Me)
        End Function

    End Class

End Namespace
