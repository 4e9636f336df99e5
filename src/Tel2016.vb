Module Tel2016
    '============================================================================================
    Public Sub EcoDati(ByRef t As Testo, ByVal Riga As String, ByVal ER As Boolean)
        '============================================================================================
        ' eco di un dato letto; dopo un errore la riga e' segnata
        If ER Then Riga = Riga & "   <<< ERRORE"
        InpOut.AggiungiRiga(t, Riga)
    End Sub
    '============================================================================================
    Public Sub TrovaOrdine(ByVal V() As Double, ByRef Ordini() As Integer)
        '============================================================================================
        ' Ordini(1..n), n = UBound(Ordini): indici di V in ordine crescente (a parita' resta
        ' l'ordine dei dati)
        Dim I As Integer, J As Integer, K As Integer
        For I = 1 To UBound(Ordini)
            J = I - 1
            Do While J >= 1
                If V(Ordini(J)) <= V(I) Then Exit Do
                J = J - 1
            Loop
            For K = I To J + 2 Step -1 : Ordini(K) = Ordini(K - 1) : Next K
            Ordini(J + 1) = I
        Next I
    End Sub
End Module
