' Stand-in for Microsoft.Office.Interop.Access.Dao (Access's DAO engine, a Windows COM library
' that can't be had here), over the same SQLite files as the OLE DB stand-in: tables and fields
' are altered in the file, links are kept in the linking file's MSysObjects table and are read
' and written through its OLE DB connection.
Imports System.Data.OleDb
Imports System.Globalization

Namespace Global.Microsoft.Office.Interop.Access.Dao

    Public Enum DataTypeEnum
        dbInteger = 3
        dbLong = 4
        dbDouble = 7
        dbText = 10
        dbMemo = 12
    End Enum

    Public Enum FieldAttributeEnum
        dbAutoIncrField = 16
    End Enum

    Public Enum TableDefAttributeEnum
        dbAttachSavePWD = 131072
    End Enum

    Public Class DBEngine
        ''' <summary>
        ''' Opens an existing file; passwords are not checked.
        ''' </summary>
        Public Function OpenDatabase(ByVal vstrFile As String, ByVal vblnExclusive As Boolean, ByVal vblnReadOnly As Boolean, ByVal vstrConnect As String) As Database
            ' vblnExclusive, vblnReadOnly and vstrConnect are ignored in this stub, whereas DAO
            ' opens the file exclusive or read-only as asked and refuses a wrong password given in
            ' the connect string.
            Return New Database(vstrFile)
        End Function
    End Class

    Public Class Database
        Friend ReadOnly Connection As OleDbConnection

        Friend Sub New(ByVal vstrFile As String)
            Connection = New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & vstrFile)
            Connection.Open()
        End Sub

        Public ReadOnly Property TableDefs As TableDefs
            Get
                Return New TableDefs(Me)
            End Get
        End Property

        ''' <summary>
        ''' A link to vstrSourceTable of the file in vstrConnect, made by TableDefs.Append.
        ''' </summary>
        Public Function CreateTableDef(ByVal vstrName As String, ByVal vintAttributes As TableDefAttributeEnum, ByVal vstrSourceTable As String, ByVal vstrConnect As String) As TableDef
            ' vintAttributes is ignored here, so dbAttachSavePWD changes nothing, while in DAO it
            ' makes the link keep its password.
            Return New TableDef(Me, vstrName, vstrSourceTable, vstrConnect)
        End Function

        Public Sub Execute(ByVal vstrSql As String)
            Call New OleDbCommand(vstrSql, Connection).ExecuteNonQuery()
        End Sub

        Public Sub Close()
            Connection.Close()
        End Sub
    End Class

    Public Class TableDefs
        Private ReadOnly mdbData As Database

        Friend Sub New(ByVal vdbData As Database)
            mdbData = vdbData
        End Sub

        Default Public ReadOnly Property Item(ByVal vstrName As String) As TableDef
            Get
                ' Only tables stored in the file itself are found, so asking for a linked table
                ' kept in MSysObjects throws here, whereas DAO's TableDefs lists links too.
                If Not mdbData.Connection.HasTable(vstrName) Then Throw New ArgumentException("Elemento non trovato nell'insieme: " & vstrName)
                Return New TableDef(mdbData, vstrName, "", "")
            End Get
        End Property

        ''' <summary>
        ''' Removes a link, else drops the table.
        ''' </summary>
        Public Sub Delete(ByVal vstrName As String)
            If mdbData.Connection.HasTable(OleDbConnection.LINKS_TABLE) Then
                Using cmdSql = mdbData.Connection.Command("DELETE FROM " & OleDbConnection.LINKS_TABLE & " WHERE Name = @p0 COLLATE NOCASE", vstrName)
                    If cmdSql.ExecuteNonQuery() > 0 Then Exit Sub
                End Using
            End If
            If Not mdbData.Connection.HasTable(vstrName) Then Throw New ArgumentException("Elemento non trovato nell'insieme: " & vstrName)
            Using cmdSql = mdbData.Connection.Command("DROP TABLE [" & vstrName & "]")
                cmdSql.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Stores a link made by CreateTableDef; its source table must exist and its name be free.
        ''' </summary>
        Public Sub Append(ByVal vobjTable As TableDef)
            Dim strFile = OleDbConnection.LinkedFile(vobjTable.Connect)
            Using conSource As New OleDbConnection("Data Source=" & strFile)
                conSource.Open()
                If Not conSource.HasTable(vobjTable.SourceTableName) Then Throw New ArgumentException("Tabella non trovata: " & vobjTable.SourceTableName & " in " & strFile)
            End Using
            Using cmdSql = mdbData.Connection.Command("CREATE TABLE IF NOT EXISTS " & OleDbConnection.LINKS_TABLE & " (Name TEXT PRIMARY KEY COLLATE NOCASE, ForeignName TEXT, Connect TEXT)")
                cmdSql.ExecuteNonQuery()
            End Using
            If mdbData.Connection.HasTable(vobjTable.Name) Then Throw New ArgumentException("L'oggetto esiste già: " & vobjTable.Name)
            Using cmdSql = mdbData.Connection.Command("INSERT INTO " & OleDbConnection.LINKS_TABLE & " (Name, ForeignName, Connect) VALUES (@p0, @p1, @p2)", vobjTable.Name, vobjTable.SourceTableName, vobjTable.Connect)
                cmdSql.ExecuteNonQuery()
            End Using
        End Sub
    End Class

    Public Class TableDef
        Friend ReadOnly Database As Database
        Public ReadOnly Property Name As String
        Public ReadOnly Property SourceTableName As String
        Public ReadOnly Property Connect As String

        Friend Sub New(ByVal vdbData As Database, ByVal vstrName As String, ByVal vstrSourceTable As String, ByVal vstrConnect As String)
            Database = vdbData
            Name = vstrName
            SourceTableName = vstrSourceTable
            Connect = vstrConnect
        End Sub

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Me)
            End Get
        End Property

        Public Function CreateField(ByVal vstrName As String, ByVal vintType As DataTypeEnum, ByVal vintSize As Integer) As Field
            Return New Field With {.Name = vstrName, .Type = vintType, .Size = vintSize}
        End Function
    End Class

    Public Class Fields
        Private ReadOnly mtdfTable As TableDef

        Friend Sub New(ByVal vtdfTable As TableDef)
            mtdfTable = vtdfTable
        End Sub

        Default Public ReadOnly Property Item(ByVal vstrName As String) As Field
            Get
                Using cmdSql = mtdfTable.Database.Connection.Command("SELECT COUNT(*) FROM pragma_table_info(@p0) WHERE name = @p1 COLLATE NOCASE", mtdfTable.Name, vstrName)
                    If CInt(cmdSql.ExecuteScalar()) = 0 Then Throw New ArgumentException("Elemento non trovato nell'insieme: " & vstrName)
                End Using
                ' Only Name is set on the returned Field; Type, Size and the other properties keep
                ' their defaults, whereas DAO reports the column's own.
                Return New Field With {.Name = vstrName}
            End Get
        End Property

        ''' <summary>
        ''' Adds the column to the table, with its type, size, default and Required.
        ''' </summary>
        Public Sub Append(ByVal vobjField As Field)
            ' Attributes is never read, so dbAutoIncrField adds a plain long column rather than
            ' the AutoNumber column that DAO makes.
            Dim strType As String
            Select Case vobjField.Type
                Case DataTypeEnum.dbText : strType = "TEXT(" & vobjField.Size & ")"
                Case DataTypeEnum.dbMemo : strType = "MEMO"
                Case DataTypeEnum.dbInteger : strType = "SMALLINT"
                Case DataTypeEnum.dbLong : strType = "INTEGER"
                Case Else : strType = "DOUBLE"
            End Select
            If vobjField.DefaultValue IsNot Nothing Then strType &= " DEFAULT " & Convert.ToString(vobjField.DefaultValue, CultureInfo.InvariantCulture)
            If vobjField.Required Then strType &= " NOT NULL"
            Using cmdSql = mtdfTable.Database.Connection.Command("ALTER TABLE [" & mtdfTable.Name & "] ADD COLUMN [" & vobjField.Name & "] " & strType)
                cmdSql.ExecuteNonQuery()
            End Using
        End Sub
    End Class

    Public Class Field
        Public Property Name As String
        Public Property Type As DataTypeEnum
        Public Property Size As Integer
        ' SQLite's text columns take empty strings.
        Public Property AllowZeroLength As Boolean
        Public Property DefaultValue As Object
        Public Property Required As Boolean
        Public Property Attributes As FieldAttributeEnum
    End Class

End Namespace
