' Stand-in for the maker's Valvano library (not available): names of the component archives.
Namespace Global.Valvano

    Public Module EcDitte

        Public Enum eArcDB
            ECANAGR
        End Enum

        Public Enum eArcTable
            tabDitte
            tabOperatori
        End Enum

        ''' <summary>
        ''' The archive's owner: the publisher's or the user's. -1 is a job that names none.
        ''' </summary>
        Public Enum eArcType
            Nessuno = -1
            Edi = 0
            Ute = 1
            Utente = Ute
        End Enum

    End Module

End Namespace
