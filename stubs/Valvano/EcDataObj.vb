' Stand-in for the maker's Valvano library (not available): opening databases and running SQL
' through the OLE DB layer.
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Globalization

Namespace Global.Valvano

    Public Module EcDataObj

        ''' <summary>
        ''' Results of the calls below. Several names stand for one result: an open or a query that
        ''' works, one that fails, a query with no rows, a file another connection holds.
        ''' </summary>
        Public Enum eDataErr
            NoError = 0
            Nop = 0
            No_ERROR = 0
            Read = 0
            Err = 1
            ReadError = 1
            DB_Failed = 1
            GenericError = 1
            Empty_Set = 2
            MultiUser = 3
        End Enum

        ''' <summary>
        ''' Opens the file through the provider. An open connection is not opened again. With
        ''' vblnShared False the file must be held by no other connection (else MultiUser).
        ''' </summary>
        Public Function EcDatabase(ByVal vconData As DbConnection, ByVal vstrProvider As String, ByVal vstrFile As String,
                                   ByVal vstrUser As String, ByVal vstrPassword As String, ByRef rstrMsg As String,
                                   Optional ByVal vblnShared As Boolean = True) As eDataErr
            Dim conOleDb = CType(vconData, OleDbConnection)
            Try
                If conOleDb.State <> ConnectionState.Open Then
                    conOleDb.ConnectionString = String.Format("Provider={0};Data Source={1};User ID={2};Password={3}", vstrProvider, vstrFile, vstrUser, vstrPassword)
                    conOleDb.Open()
                End If
            Catch ex As Exception
                rstrMsg = ex.Message
                Return eDataErr.Err
            End Try
            If Not vblnShared AndAlso conOleDb.HeldByOthers() Then
                rstrMsg = "Archivio in uso da un altro utente: " & vstrFile
                Return eDataErr.MultiUser
            End If
            Return eDataErr.NoError
        End Function

        ''' <summary>
        ''' Opens an Access file; with vblnExclusive no other connection may hold it.
        ''' </summary>
        Public Function EcDatabase(ByVal vconData As DbConnection, ByVal vstrFile As String, ByVal vstrUser As String,
                                   ByVal vstrPassword As String, ByRef rstrMsg As String,
                                   ByVal vblnAccess As Boolean, ByVal vblnExclusive As Boolean) As eDataErr
            Return EcDatabase(vconData, "Microsoft.ACE.OLEDB.12.0", vstrFile, vstrUser, vstrPassword, rstrMsg, Not vblnExclusive)
        End Function

        ''' <summary>
        ''' Runs a query: Read with rows, Empty_Set with an empty reader, ReadError on failure.
        ''' </summary>
        Public Function EcForwardOnly(ByRef rrdReader As DbDataReader, ByVal vstrSql As String, ByVal vconData As DbConnection, ByRef rstrMsg As String) As eDataErr
            Try
                rrdReader = New OleDbCommand(vstrSql, CType(vconData, OleDbConnection)).ExecuteReader()
                Return If(rrdReader.HasRows, eDataErr.Read, eDataErr.Empty_Set)
            Catch ex As Exception
                rstrMsg = ex.Message
                Return eDataErr.ReadError
            End Try
        End Function

        ''' <summary>
        ''' Runs a statement: "" when it works, else the error. The rows it touched go back in
        ''' rintRows.
        ''' </summary>
        Public Function EcSqlExec(ByVal vconData As DbConnection, ByVal vstrSql As String, Optional ByRef rintRows As Integer = 0,
                                  Optional ByVal vobjTrans As DbTransaction = Nothing) As String
            Try
                rintRows = New OleDbCommand(vstrSql, CType(vconData, OleDbConnection)).ExecuteNonQuery()
                Return ""
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

        ''' <summary>
        ''' Field vintField of the query's first row in the given type; with no row or a null, that
        ''' type's empty value.
        ''' </summary>
        Public Function SqlField(ByVal vconData As DbConnection, ByVal vstrSql As String, ByVal vintField As Integer,
                                 ByVal vintType As VariantType, Optional ByVal vobjTrans As DbTransaction = Nothing) As Object
            Dim objValue As Object = Nothing
            Using rdReader = New OleDbCommand(vstrSql, CType(vconData, OleDbConnection)).ExecuteReader()
                If rdReader.Read() Then objValue = rdReader.GetValue(vintField)
            End Using
            If objValue Is Nothing OrElse IsDBNull(objValue) Then objValue = If(vintType = VariantType.String, "", CObj(0))
            Select Case vintType
                Case VariantType.String : Return CStr(objValue)
                Case VariantType.Integer : Return CInt(objValue)
                Case VariantType.Long : Return CLng(objValue)
                Case VariantType.Short : Return CShort(objValue)
                Case VariantType.Byte : Return CByte(objValue)
                Case VariantType.Double : Return CDbl(objValue)
                Case VariantType.Boolean : Return CBool(objValue)
                Case Else : Return objValue
            End Select
        End Function

        ''' <summary>
        ''' The value as an SQL literal: text quoted, numbers with a point, Nothing and DBNull as
        ''' NULL. With VariantType.Empty the value's own type decides.
        ''' </summary>
        Public Function SqlFormatField(ByVal vobjValue As Object, ByVal vintType As VariantType) As String
            If vobjValue Is Nothing OrElse IsDBNull(vobjValue) Then Return "NULL"
            If vintType = VariantType.Empty Then vintType = VarType(vobjValue)
            Select Case vintType
                Case VariantType.String, VariantType.Char
                    Return "'" & CStr(vobjValue).Replace("'", "''") & "'"
                Case VariantType.Boolean
                    Return If(CBool(vobjValue), "1", "0")
                Case VariantType.Date
                    Return "'" & CDate(vobjValue).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
                Case VariantType.Array Or VariantType.Byte
                    Return "X'" & BitConverter.ToString(CType(vobjValue, Byte())).Replace("-", "") & "'"
                Case Else
                    Return Convert.ToString(vobjValue, CultureInfo.InvariantCulture)
            End Select
        End Function

        ''' <summary>
        ''' Closes a reader or a connection and lets go of it.
        ''' </summary>
        Public Sub EcObjClose(ByRef robjItem As Object)
            If TypeOf robjItem Is DbDataReader Then CType(robjItem, DbDataReader).Close()
            If TypeOf robjItem Is DbConnection Then CType(robjItem, DbConnection).Close()
            robjItem = Nothing
        End Sub

    End Module

    ''' <summary>
    ''' Collects field names and values and makes the INSERT statement that stores them.
    ''' </summary>
    Public Class EcDataLoad

        Private ReadOnly mlstFields As New List(Of String)
        Private ReadOnly mlstValues As New List(Of String)

        Public Sub SqlLoadClear()
            mlstFields.Clear()
            mlstValues.Clear()
        End Sub

        Public Sub SqlLoad(ByVal vstrField As String, ByVal vobjValue As Object, ByVal vintType As VariantType)
            mlstFields.Add("[" & vstrField & "]")
            mlstValues.Add(SqlFormatField(vobjValue, vintType))
        End Sub

        Public Function SqlFormatInsert(ByVal vstrTable As String) As String
            Return String.Format("INSERT INTO [{0}] ({1}) VALUES ({2})", vstrTable, String.Join(", ", mlstFields), String.Join(", ", mlstValues))
        End Function

    End Class

End Namespace
