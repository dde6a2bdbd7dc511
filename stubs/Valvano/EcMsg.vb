' Stand-in for the maker's Valvano library (not available): message boxes.
Namespace Global.Valvano

    Public Class EcMsg

        Public Property MsgTitle As String = ""

        ''' <summary>
        ''' Shows the text: "!" a warning, "x" an error, "i" information; vstrExtra, when given, on
        ''' a line of its own below.
        ''' </summary>
        Public Function Message(ByVal vstrText As String, ByVal vstrKind As String, ByVal vstrExtra As String) As MsgBoxResult
            Dim intStyle As MsgBoxStyle
            Select Case vstrKind
                Case "!" : intStyle = MsgBoxStyle.Exclamation
                Case "x" : intStyle = MsgBoxStyle.Critical
                Case Else : intStyle = MsgBoxStyle.Information
            End Select
            If vstrExtra <> "" Then vstrText &= vbCr & vstrExtra
            Return MsgBox(vstrText, intStyle, MsgTitle)
        End Function

    End Class

End Namespace
