''' <summary>
''' Helpers over 1-based arrays whose index 0 is unused: a linear search that returns a position or
''' 0, a bounds-checked block copy that reports failure through an error code, and the last index of
''' a vector.
''' </summary>
Module Utility
    '============================================================================================
    Public Function Cerca(ByVal Valore As Integer, ByVal V() As Integer) As Integer
        '============================================================================================
        ' primo indice (da 1) con V(i) = Valore, 0 se manca
        Dim I As Integer
        For I = 1 To UBound(V)
            ' The first match wins: V = (_, 4, 7, 4) with Valore = 4 gives 1.
            If V(I) = Valore Then Return I
        Next I
        Return 0
    End Function
    '============================================================================================
    Public Sub InserVet(ByVal Vet() As Double, ByRef Dest() As Double, ByVal Pos As Integer, ByRef ErCod As Integer)
        '============================================================================================
        ' copia Vet(1..n) in Dest(Pos..Pos+n-1)
        Dim I As Integer
        ' With UBound(Vet) = 3 and Pos = 5, UBound(Dest) must be at least 7; ErCod is only set on
        ' failure and never cleared, so the caller resets it.
        If Pos < 1 Or Pos + UBound(Vet) - 1 > UBound(Dest) Then ErCod = 1 : Exit Sub
        For I = 1 To UBound(Vet) : Dest(Pos + I - 1) = Vet(I) : Next I
    End Sub
    '============================================================================================
    Public Sub LimitiVet(ByVal V() As Double, ByRef N As Short)
        '============================================================================================
        ' indice dell'ultimo passo
        N = UBound(V)
    End Sub
End Module
