' Matrix and SolSist. The banded system has lateral unknowns T1, T2 and others A1, A2, A3:
' springs T1-T2 4, T1-A1 2, A1-A2 3, A2-ground 6, T2-A3 2, A3-ground 2. The chain T1-A1-A2-ground
' is 1 in series and T2-A3-ground is 1 too, so the condensed lateral stiffness is
' K* = [5 -4; -4 5]. With x = (1, 2, 3, 4, 5) the loads are b = (-8, -2, 1, 27, 16).
Public Class MatrixTests
    Private Shared ReadOnly X As Double() = {0, 1, 2, 3, 4, 5}

    Private Shared Sub Sistema(ByRef KTT(,) As Double, ByRef KTA(,) As Double, ByRef KAA(,) As Double)
        KTT = New Double(2, 2) {}
        KTT(1, 1) = 6 : KTT(1, 2) = -4 : KTT(2, 2) = 6
        KTA = New Double(2, 3) {}
        KTA(1, 1) = -2 : KTA(2, 3) = -2
        KAA = New Double(3, 2) {}
        KAA(1, 1) = 5 : KAA(1, 2) = -3 : KAA(2, 1) = 9 : KAA(3, 1) = 4
    End Sub

    Private Shared Function Carichi() As Double()
        Return {99, -8, -2, 1, 27, 16}
    End Function

    Private Shared Sub Uguali(ByVal Atteso() As Double, ByVal V() As Double, Optional ByVal Da As Integer = 1)
        For I As Integer = Da To UBound(Atteso)
            Assert.Equal(Atteso(I), V(I), 9)
        Next
    End Sub

    <Fact>
    Public Sub TriangK2Modo0RisolveTutto()
        Dim KTT(,), KTA(,), KAA(,) As Double
        Sistema(KTT, KTA, KAA)
        Dim Er As Integer = 11
        SolSist.TriangK2(KTT, KTA, KAA, 2, 0, Er)
        Assert.Equal(0, Er)
        Dim R() As Double = Carichi()
        Er = 11
        SolSist.RisolveK2(KTT, KTA, KAA, 2, 0, R, True, Er)
        Assert.Equal(0, Er)
        Uguali(X, R)
        Assert.Equal(99.0, R(0))
    End Sub

    <Fact>
    Public Sub FlussoTelGenCondensaELaterale()
        Dim KTT(,), KTA(,), KAA(,) As Double
        Sistema(KTT, KTA, KAA)
        Dim Er As Integer
        SolSist.TriangK2(KTT, KTA, KAA, 2, 1, Er)
        Assert.Equal(0, Er)
        ' mode 1 leaves K* in the upper triangle of KTT
        Assert.Equal(5.0, KTT(1, 1), 9) : Assert.Equal(-4.0, KTT(1, 2), 9) : Assert.Equal(5.0, KTT(2, 2), 9)
        Dim Klat(2, 2) As Double
        For I As Integer = 1 To 2
            For J As Integer = I To 2
                Klat(I, J) = KTT(I, J) : Klat(J, I) = KTT(I, J)
            Next
        Next
        SolSist.TriangK2(KTT, KTA, KAA, 2, 2, Er)
        Assert.Equal(0, Er)
        Dim R() As Double = Carichi()
        SolSist.RisolveK2(KTT, KTA, KAA, 2, 0, R, True, Er)
        Uguali(X, R)
        ' mode 2 with Klat: storey displacements (1, 2) and no other loads give
        ' 5 a1 - 3 a2 = 2, -3 a1 + 9 a2 = 0, 4 a3 = 4
        R = {0, 1, 2, 0, 0, 0}
        SolSist.RisolveK2(Klat, KTA, KAA, 2, 2, R, True, Er)
        Assert.Equal(0, Er)
        Uguali({0, 1, 2, 0.5, 1 / 6, 1}, R)
        ' mode 1 gives the condensed loads K*·(1, 2); mode 2 from the known (1, 2) gives the rest
        R = Carichi()
        SolSist.RisolveK2(Nothing, KTA, KAA, 2, 1, R, True, Er)
        Uguali({0, -3, 6}, R)
        R(1) = 1 : R(2) = 2
        SolSist.RisolveK2(Nothing, KTA, KAA, 2, 2, R, True, Er)
        Uguali(X, R)
        Assert.Equal(99.0, R(0))
    End Sub

    <Fact>
    Public Sub SenzaLateraliOSenzaAltre()
        ' NL = 0: only the A block, A·(3, 4, 5) = (3, 27, 20)
        Dim KTT(0, 0), KTA(0, 3), T(,), TA(,), KAA(,) As Double
        Sistema(T, TA, KAA)
        Dim Er As Integer = 11
        SolSist.TriangK2(KTT, KTA, KAA, 2, 0, Er)
        Assert.Equal(0, Er)
        Dim R() As Double = {0, 3, 27, 20}
        SolSist.RisolveK2(KTT, KTA, KAA, 2, 0, R, True, Er)
        Uguali({0, 3, 4, 5}, R)
        ' NA = 0: only K* = [5 -4; -4 5], K*·(1, 2) = (-3, 6)
        Dim Kl(2, 2), KTA0(2, 0), KAA0(0, 1) As Double
        Kl(1, 1) = 5 : Kl(1, 2) = -4 : Kl(2, 2) = 5
        Er = 11
        SolSist.TriangK2(Kl, KTA0, KAA0, 1, 0, Er)
        Assert.Equal(0, Er)
        R = {0, -3, 6}
        SolSist.RisolveK2(Kl, KTA0, KAA0, 1, 0, R, True, Er)
        Assert.Equal(0, Er)
        Uguali({0, 1, 2}, R)
    End Sub

    <Fact>
    Public Sub PivotNulliCodici5e6()
        ' a mechanism in KAA leaves only round-off: 0.9 - 0.3·0.3/0.1
        Dim KTT(0, 0), KTA(0, 2), KAA(,) As Double
        KAA = {{0, 0, 0}, {0, 0.1, 0.3}, {0, 0.9, 0}}
        Dim Er As Integer
        SolSist.TriangK2(KTT, KTA, KAA, 2, 0, Er)
        Assert.Equal(5, Er)
        ' a lateral spring 2 in series with a free end: K* = 2 - 2·2/2 = 0
        Dim T(1, 1), TA(1, 1), A(1, 1) As Double
        T(1, 1) = 2 : TA(1, 1) = 2 : A(1, 1) = 2
        SolSist.TriangK2(T, TA, A, 1, 1, Er)
        Assert.Equal(0, Er)
        SolSist.TriangK2(T, TA, A, 1, 2, Er)
        Assert.Equal(6, Er)
        T(1, 1) = 2 : TA(1, 1) = 2 : A(1, 1) = 2
        SolSist.TriangK2(T, TA, A, 1, 0, Er)
        Assert.Equal(6, Er)
    End Sub

    <Fact>
    Public Sub TriangRisolveConScambiESingolare()
        ' zero first diagonal needs a row swap; A·(1, 2, 3) = (8, 5, 5)
        Dim A(,) As Double = {{0, 0, 0, 0}, {0, 0, 1, 2}, {0, 1, 2, 0}, {0, 2, 0, 1}}
        Dim Numer(3) As Integer
        Dim Er As Integer = 11
        SolSist.Triang(A, Numer, Er)
        Assert.Equal(0, Er)
        Dim B() As Double = {99, 8, 5, 5}
        Er = 11
        SolSist.Risolve(A, B, Numer, Er)
        Assert.Equal(0, Er)
        Uguali({99, 1, 2, 3}, B, 0)
        Dim S(,) As Double = {{0, 0, 0}, {0, 1, 2}, {0, 2, 4}}
        ReDim Numer(2)
        SolSist.Triang(S, Numer, Er)
        Assert.True(Er > 1)
    End Sub

    <Fact>
    Public Sub InversaMatNonSimmetrica()
        Dim A(,) As Double = {{0, 0, 0, 0}, {0, 0, 1, 2}, {0, 1, 0, 3}, {0, 4, -3, 8}}
        Dim Inv(,) As Double = CType(A.Clone(), Double(,))
        Dim Er As Integer = 11
        InversaMat(Inv, Er)
        Assert.Equal(0, Er)
        For I As Integer = 1 To 3
            For J As Integer = 1 To 3
                Dim S As Double = 0
                For K As Integer = 1 To 3 : S += A(I, K) * Inv(K, J) : Next
                Assert.Equal(If(I = J, 1.0, 0.0), S, 9)
            Next
        Next
        Dim Sing(,) As Double = {{0, 0, 0}, {0, 1, 2}, {0, 2, 4}}
        InversaMat(Sing, Er)
        Assert.Equal(2, Er)
    End Sub

    <Fact>
    Public Sub ProdottoMatConAliasEDuplicaIndipendente()
        ' [1 2; 3 4]·[0 1; 1 0] = [2 1; 4 3], result written over the first factor
        Dim T(,) As Double = {{0, 0, 0}, {0, 1, 2}, {0, 3, 4}}
        Dim Sc(,) As Double = {{0, 0, 0}, {0, 0, 1}, {0, 1, 0}}
        Dim Er As Integer = 11
        ProdottoMat(T, Sc, T, Er)
        Assert.Equal(0, Er)
        Assert.Equal(New Double(,) {{0, 0, 0}, {0, 2, 1}, {0, 4, 3}}, T)
        Dim Copia(2, 2) As Double
        DuplicaMat(T, Copia, Er)
        Copia(1, 1) = 7
        Assert.Equal(2.0, T(1, 1))
        Assert.Equal(4.0, Copia(2, 1))
        Assert.Equal(0, Er)
    End Sub
End Class
