Namespace My.Resources

    ''' <summary>
    ''' The program's texts, from Resources.resx.
    ''' </summary>
    Friend Module Resources

        Private mobjResourceManager As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If mobjResourceManager Is Nothing Then
                    mobjResourceManager = New Global.System.Resources.ResourceManager("MiroTro.Resources", GetType(Resources).Assembly)
                End If
                Return mobjResourceManager
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property strMsgboxTitle() As String
            Get
                Return ResourceManager.GetString("strMsgboxTitle", Culture)
            End Get
        End Property

        Friend ReadOnly Property strDbErr01() As String
            Get
                Return ResourceManager.GetString("strDbErr01", Culture)
            End Get
        End Property

        Friend ReadOnly Property strDbErr02() As String
            Get
                Return ResourceManager.GetString("strDbErr02", Culture)
            End Get
        End Property

        Friend ReadOnly Property strDbErr04() As String
            Get
                Return ResourceManager.GetString("strDbErr04", Culture)
            End Get
        End Property

        Friend ReadOnly Property strDbErr05() As String
            Get
                Return ResourceManager.GetString("strDbErr05", Culture)
            End Get
        End Property

        Friend ReadOnly Property strDbErr06() As String
            Get
                Return ResourceManager.GetString("strDbErr06", Culture)
            End Get
        End Property

        Friend ReadOnly Property strDbErrPaths() As String
            Get
                Return ResourceManager.GetString("strDbErrPaths", Culture)
            End Get
        End Property

        Friend ReadOnly Property strDbErrTimeout() As String
            Get
                Return ResourceManager.GetString("strDbErrTimeout", Culture)
            End Get
        End Property
    End Module

End Namespace
