''' <summary>
''' Costanti condivise dalle conversioni.
''' </summary>
Public Module Costanti

    ''' <summary>
    ''' Bitmask combustibile di partenza: nessun bit acceso. Se dopo la lettura del testo vale
    ''' ancora questo valore, nessuna parola chiave del combustibile è stata riconosciuta.
    ''' </summary>
    Public Const COMBUSTIBILE_INVALID As Integer = 0

End Module
