' Stand-in for Microsoft.Office.Interop.Access.Dao (Access's DAO engine, a Windows COM library
' that can't be had here). Its work over the SQLite files is the archive conversion's stand-in,
' still to come: until then each call says so.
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
        Public Function OpenDatabase(ByVal vstrFile As String, ByVal vblnExclusive As Boolean, ByVal vblnReadOnly As Boolean, ByVal vstrConnect As String) As Database
            Throw New NotImplementedException("DAO: filled by the DAO stand-in of the archive conversion (ACE2SQLCE)")
        End Function
    End Class

    Public Class Database
        Public ReadOnly Property TableDefs As TableDefs
            Get
                Throw New NotImplementedException("DAO: filled by the DAO stand-in of the archive conversion (ACE2SQLCE)")
            End Get
        End Property
        Public Function CreateTableDef(ByVal vstrName As String, ByVal vintAttributes As TableDefAttributeEnum, ByVal vstrSourceTable As String, ByVal vstrConnect As String) As TableDef
            Throw New NotImplementedException("DAO: filled by the DAO stand-in of the archive conversion (ACE2SQLCE)")
        End Function
        Public Sub Execute(ByVal vstrSql As String)
            Throw New NotImplementedException("DAO: filled by the DAO stand-in of the archive conversion (ACE2SQLCE)")
        End Sub
        Public Sub Close()
        End Sub
    End Class

    Public Class TableDefs
        Default Public ReadOnly Property Item(ByVal vstrName As String) As TableDef
            Get
                Throw New NotImplementedException("DAO: filled by the DAO stand-in of the archive conversion (ACE2SQLCE)")
            End Get
        End Property
        Public Sub Delete(ByVal vstrName As String)
            Throw New NotImplementedException("DAO: filled by the DAO stand-in of the archive conversion (ACE2SQLCE)")
        End Sub
        Public Sub Append(ByVal vobjTable As TableDef)
            Throw New NotImplementedException("DAO: filled by the DAO stand-in of the archive conversion (ACE2SQLCE)")
        End Sub
    End Class

    Public Class TableDef
        Public ReadOnly Property Fields As Fields
            Get
                Throw New NotImplementedException("DAO: filled by the DAO stand-in of the archive conversion (ACE2SQLCE)")
            End Get
        End Property
        Public Function CreateField(ByVal vstrName As String, ByVal vintType As DataTypeEnum, ByVal vintSize As Integer) As Field
            Throw New NotImplementedException("DAO: filled by the DAO stand-in of the archive conversion (ACE2SQLCE)")
        End Function
    End Class

    Public Class Fields
        Default Public ReadOnly Property Item(ByVal vstrName As String) As Field
            Get
                Throw New NotImplementedException("DAO: filled by the DAO stand-in of the archive conversion (ACE2SQLCE)")
            End Get
        End Property
        Public Sub Append(ByVal vobjField As Field)
            Throw New NotImplementedException("DAO: filled by the DAO stand-in of the archive conversion (ACE2SQLCE)")
        End Sub
    End Class

    Public Class Field
        Public Property AllowZeroLength As Boolean
        Public Property DefaultValue As Object
        Public Property Required As Boolean
        Public Property Attributes As FieldAttributeEnum
    End Class

End Namespace
