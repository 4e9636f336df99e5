Module SolSist
    '============================================================================================
    Public Sub TriangK2(ByRef KTT(,) As Double, ByRef KTA(,) As Double, ByRef KAA(,) As Double,
                        ByVal SB As Integer, ByVal Modo As Integer, ByRef ErCod As Integer)
        '============================================================================================
        ' eliminazione simmetrica senza pivot: prima le incognite A (KAA a banda, colonna 1 =
        ' diagonale), poi le laterali (triangolo superiore di KTT); KTA è l'accoppiamento.
        ' Modo 1: condensa, KTT diventa K* = KTT - KTA·KAA^-1·KTA^T; Modo 2: triangolarizza KTT;
        ' Modo 0: entrambi. ErCod = 5 pivot nullo in KAA, 6 pivot nullo in KTT
        Dim NL As Integer = UBound(KTA, 1), NA As Integer = UBound(KAA, 1)
        Dim I, J, K, L, Ult As Integer
        Dim D, C As Double
        Dim D0() As Double
        ErCod = 0
        If Modo <> 2 Then
            ' pivot nullo se piccolo rispetto alla diagonale assemblata
            ReDim D0(NA)
            For K = 1 To NA : D0(K) = Math.Abs(KAA(K, 1)) : Next K
            For K = 1 To NA
                D = KAA(K, 1)
                If Math.Abs(D) <= 0.000000000001 * D0(K) Then ErCod = 5 : Exit Sub
                Ult = Math.Min(NA, K + SB - 1)
                For J = K + 1 To Ult
                    C = KAA(K, J - K + 1) / D
                    For L = J To Ult : KAA(J, L - J + 1) -= C * KAA(K, L - K + 1) : Next L
                    For I = 1 To NL : KTA(I, J) -= C * KTA(I, K) : Next I
                Next J
                For I = 1 To NL
                    C = KTA(I, K) / D
                    For J = I To NL : KTT(I, J) -= C * KTA(J, K) : Next J
                Next I
            Next K
        End If
        If Modo <> 1 Then
            ReDim D0(NL)
            For K = 1 To NL : D0(K) = Math.Abs(KTT(K, K)) : Next K
            For K = 1 To NL
                D = KTT(K, K)
                If Math.Abs(D) <= 0.000000000001 * D0(K) Then ErCod = 6 : Exit Sub
                For I = K + 1 To NL
                    C = KTT(K, I) / D
                    For J = I To NL : KTT(I, J) -= C * KTT(K, J) : Next J
                Next I
            Next K
        End If
    End Sub
    '============================================================================================
    Public Sub RisolveK2(ByVal KTT(,) As Double, ByVal KTA(,) As Double, ByVal KAA(,) As Double,
                         ByVal SB As Integer, ByVal Modo As Integer, ByRef R() As Double,
                         ByVal Flag As Boolean, ByRef ErCod As Integer)
        '============================================================================================
        ' soluzione con i fattori di TriangK2; R(1..NL) laterali, R(NL+1..NL+NA) le altre.
        ' Modo 1: carichi laterali condensati; Modo 2: da spostamenti laterali noti ricava le
        ' altre incognite (KTT non è letta); Modo 0: soluzione completa. Flag non è usato
        Dim NL As Integer = UBound(KTA, 1), NA As Integer = UBound(KAA, 1)
        Dim I, J, K, Ult As Integer
        Dim C, S As Double
        If Modo <> 2 Then
            ' riduzione dei termini noti
            For K = 1 To NA
                C = R(NL + K) / KAA(K, 1)
                Ult = Math.Min(NA, K + SB - 1)
                For J = K + 1 To Ult : R(NL + J) -= KAA(K, J - K + 1) * C : Next J
                For I = 1 To NL : R(I) -= KTA(I, K) * C : Next I
            Next K
        End If
        If Modo = 0 Then
            ' sistema laterale con KTT triangolarizzata
            For K = 1 To NL
                C = R(K) / KTT(K, K)
                For I = K + 1 To NL : R(I) -= KTT(K, I) * C : Next I
            Next K
            For K = NL To 1 Step -1
                S = R(K)
                For I = K + 1 To NL : S -= KTT(K, I) * R(I) : Next I
                R(K) = S / KTT(K, K)
            Next K
        End If
        If Modo <> 1 Then
            ' sostituzione all'indietro delle incognite A
            For K = NA To 1 Step -1
                S = R(NL + K)
                Ult = Math.Min(NA, K + SB - 1)
                For J = K + 1 To Ult : S -= KAA(K, J - K + 1) * R(NL + J) : Next J
                For I = 1 To NL : S -= KTA(I, K) * R(I) : Next I
                R(NL + K) = S / KAA(K, 1)
            Next K
        End If
        ErCod = 0
    End Sub
    '============================================================================================
    Public Sub Triang(ByRef A(,) As Double, ByRef Numer() As Integer, ByRef ErCod As Integer)
        '============================================================================================
        ' fattorizzazione LU sul posto con pivot parziale: Numer(K) = riga scambiata con la K,
        ' sotto la diagonale i moltiplicatori; ErCod = 6 se la matrice è singolare
        Dim N As Integer = UBound(A, 1)
        Dim I, J, K, P As Integer
        Dim Tmp, Toll As Double
        For I = 1 To N : Toll = Math.Max(Toll, Math.Abs(A(I, I))) : Next I
        Toll *= 0.000000000001
        For K = 1 To N
            P = K
            For I = K + 1 To N
                If Math.Abs(A(I, K)) > Math.Abs(A(P, K)) Then P = I
            Next I
            Numer(K) = P
            If Math.Abs(A(P, K)) <= Toll Then ErCod = 6 : Exit Sub
            If P <> K Then
                For J = 1 To N
                    Tmp = A(K, J) : A(K, J) = A(P, J) : A(P, J) = Tmp
                Next J
            End If
            For I = K + 1 To N
                A(I, K) /= A(K, K)
                For J = K + 1 To N : A(I, J) -= A(I, K) * A(K, J) : Next J
            Next I
        Next K
        ErCod = 0
    End Sub
    '============================================================================================
    Public Sub Risolve(ByVal A(,) As Double, ByRef B() As Double, ByVal Numer() As Integer, ByRef ErCod As Integer)
        '============================================================================================
        ' soluzione con i fattori di Triang: scambi, sostituzione in avanti e all'indietro
        Dim N As Integer = UBound(A, 1)
        Dim I, K As Integer
        Dim Tmp As Double
        For K = 1 To N
            Tmp = B(K) : B(K) = B(Numer(K)) : B(Numer(K)) = Tmp
        Next K
        For K = 1 To N
            For I = K + 1 To N : B(I) -= A(I, K) * B(K) : Next I
        Next K
        For K = N To 1 Step -1
            Tmp = B(K)
            For I = K + 1 To N : Tmp -= A(K, I) * B(I) : Next I
            B(K) = Tmp / A(K, K)
        Next K
        ErCod = 0
    End Sub
End Module
