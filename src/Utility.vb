''' <summary>
''' Funzioni di servizio usate dalle conversioni e dal modello del lavoro.
''' </summary>
Public Module Utility

    ''' <summary>
    ''' True se il reader ha una colonna con questo nome (senza distinzione di maiuscole).
    ''' </summary>
    Public Function IsKey(ByVal vobjReader As IDataRecord, ByVal vstrColonna As String) As Boolean
        For intI As Integer = 0 To vobjReader.FieldCount - 1
            If String.Compare(vobjReader.GetName(intI), vstrColonna, True) = 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Valore numerico di un testo, con la virgola o il punto come separatore decimale: "2,5" e
    ''' "2.5" danno 2.5, un testo non numerico dà 0.
    ''' </summary>
    Public Function Val_(ByVal vstrTesto As String) As Double
        Return Val(If(vstrTesto, "").Replace(",", "."))
    End Function

    ''' <summary>
    ''' Interpolazione lineare nella tabella: la riga 0 è d'intestazione, le righe da 1 in poi
    ''' portano la x nella colonna 0, con x crescente. Ritorna il valore della colonna vintColonna
    ''' alla x data; oltre l'ultima riga prosegue la retta degli ultimi due punti.
    ''' </summary>
    Public Function InterpolaXY(ByVal vdblX As Double, ByVal vintColonna As Integer, ByVal vadblTabella(,) As Double) As Double
        Dim intUltima As Integer = vadblTabella.GetUpperBound(0)
        Dim intI As Integer = Math.Min(2, intUltima)
        Do While intI < intUltima AndAlso vadblTabella(intI, 0) < vdblX
            intI += 1
        Loop
        Dim dblX0 As Double = vadblTabella(intI - 1, 0)
        Dim dblY0 As Double = vadblTabella(intI - 1, vintColonna)
        Dim dblX1 As Double = vadblTabella(intI, 0)
        Dim dblY1 As Double = vadblTabella(intI, vintColonna)
        If dblX1 = dblX0 Then Return dblY1
        Return dblY0 + (vdblX - dblX0) * (dblY1 - dblY0) / (dblX1 - dblX0)
    End Function

End Module
