' Stand-in for the maker's Valvano library (not available): values, text, zip and XML files.
Imports System.IO
Imports System.IO.Compression
Imports System.Xml.Serialization

Namespace Global.Valvano

    Public Module EcBase

        ''' <summary>
        ''' The default for Nothing and DBNull, else the value itself.
        ''' </summary>
        Public Function NullDef(ByVal vobjValue As Object, ByVal vobjDefault As Object) As Object
            If vobjValue Is Nothing OrElse IsDBNull(vobjValue) Then Return vobjDefault
            Return vobjValue
        End Function

        ''' <summary>
        ''' String.Format where "\n" in the text is a new line.
        ''' </summary>
        Public Function ECStringFormat(ByVal vstrText As String, ByVal ParamArray vaobjArgs() As Object) As String
            Return String.Format(vstrText.Replace("\n", vbNewLine), vaobjArgs)
        End Function

        ''' <summary>
        ''' Extracts every entry of the zip file into the folder, replacing files already there.
        ''' </summary>
        Public Sub Unzip(ByVal vstrZipFile As String, ByVal vstrFolder As String)
            Using objZip = ZipFile.OpenRead(vstrZipFile)
                For Each objEntry In objZip.Entries
                    Dim strTarget = Path.Combine(vstrFolder, objEntry.FullName.Replace("\"c, "/"c))
                    Directory.CreateDirectory(Path.GetDirectoryName(strTarget))
                    If objEntry.Name <> "" Then objEntry.ExtractToFile(strTarget, True)
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Writes the object to the file as XML; a failure comes back in robjError.
        ''' </summary>
        Public Function XmlSaveToFile(ByVal vobjData As Object, ByVal vstrFile As String, ByVal vblnFlag As Boolean, ByRef robjError As Exception) As Boolean
            Try
                Using objStream As New FileStream(vstrFile, FileMode.Create)
                    Dim objSerializer As New XmlSerializer(vobjData.GetType())
                    objSerializer.Serialize(objStream, vobjData)
                End Using
                Return True
            Catch ex As Exception
                robjError = ex
                Return False
            End Try
        End Function

    End Module

End Namespace
