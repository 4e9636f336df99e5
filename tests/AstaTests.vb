' Member routines of Module Asta against closed-form values (E = 3e7 kN/m2, section 30x50).
Public Class AstaTests
    Const E As Double = 30000000.0#, A As Double = 0.15, I As Double = 0.003125, EI As Double = E * I

    ' Every value within Tol of the expected one, relative to the largest expected value.
    Private Shared Sub Verifica(Atteso As Double(), Valore As Double(), Optional Tol As Double = 0.000000001)
        Dim Scala As Double = Atteso.Max(Function(x) Math.Abs(x))
        For K As Integer = 0 To Atteso.Length - 1
            Assert.True(Math.Abs(Valore(K) - Atteso(K)) <= Tol * Scala, $"{K}: {Atteso(K)} <> {Valore(K)}")
        Next
    End Sub

    Private Shared Function Prendi(M(,) As Double, ParamArray Ij() As Integer) As Double()
        Return Enumerable.Range(0, Ij.Length \ 2).Select(Function(K) M(Ij(2 * K), Ij(2 * K + 1))).ToArray()
    End Function

    Private Shared Function Col(S(,) As Double) As Double()
        Return Enumerable.Range(1, 6).Select(Function(K) S(K, 1)).ToArray()
    End Function

    ' Horizontal member of length L from the origin, so that Kg is the member matrix.
    Private Shared Function Ld0(L As Double) As Double(,)
        Dim Ld(6, 6) As Double, Lun#, Sn#, Cs#
        Asta.Geometria(0, L, 0, 0, Lun, Sn, Cs, Ld)
        Return Ld
    End Function

    <Fact>
    Public Sub IncastratoInclinato()
        ' Member (1,2)-(4,6): L = 5, cos 0.6, sin 0.8, through MatAstaGlobale (type T).
        Dim Ld(6, 6) As Double, Kg(6, 6) As Double, L#, Sn#, Cs#
        For K As Integer = 1 To 6 : Kg(K, K) = 99 : Kg(1, K) = 99 : Next
        MatAstaGlobale("T", False, 1, 4, 2, 6, A, A / 1.2, I, 0, 0, 0, 0, 0, 0, E, E / 2.4, L, Sn, Cs, Ld, Kg)
        Verifica({5, 0.8, 0.6}, {L, Sn, Cs})
        Verifica({0.6, -0.8, 0.8, 0.6, 1, 0.6, -0.8, 0.8, 0.6, 1, 0}, Prendi(Ld, 1, 1, 1, 2, 2, 1, 2, 2, 3, 3, 4, 4, 4, 5, 5, 4, 5, 5, 6, 6, 1, 4))
        Dim ea = E * A / 5, k12 = 12 * EI / 125, k6 = 6 * EI / 25
        Dim x = ea * 0.36 + k12 * 0.64, xy = (ea - k12) * 0.48, y = ea * 0.64 + k12 * 0.36
        Dim Atteso(,) As Double = {{x, xy, -k6 * 0.8, -x, -xy, -k6 * 0.8}, {0, y, k6 * 0.6, -xy, -y, k6 * 0.6},
            {0, 0, 4 * EI / 5, k6 * 0.8, -k6 * 0.6, 2 * EI / 5}, {0, 0, 0, x, xy, k6 * 0.8}, {0, 0, 0, 0, y, -k6 * 0.6}, {0, 0, 0, 0, 0, 4 * EI / 5}}
        Dim Sim = Enumerable.Range(0, 36).Select(Function(K) Atteso(Math.Min(K \ 6, K Mod 6), Math.Max(K \ 6, K Mod 6))).ToArray()
        Verifica(Sim, Enumerable.Range(0, 36).Select(Function(K) Kg(K \ 6 + 1, K Mod 6 + 1)).ToArray())
    End Sub

    <Fact>
    Public Sub DeformazioneATaglio()
        ' Timoshenko T and C2 members, phi = 12 EI chi / (G A L^2) with chi = 1.2, G = E/2.4.
        Dim Ld(6, 6) As Double, Kg(6, 6) As Double, L#, Sn#, Cs#
        Dim fi = 12 * EI * 1.2 / (E / 2.4 * A * 16)
        MatAstaGlobale("T", True, 0, 4, 0, 0, A, A / 1.2, I, 0, 0, 0, 0, 0, 0, E, E / 2.4, L, Sn, Cs, Ld, Kg)
        Verifica({12 * EI / 64 / (1 + fi), 6 * EI / 16 / (1 + fi), (4 + fi) * EI / 4 / (1 + fi), (2 - fi) * EI / 4 / (1 + fi), E * A / 4},
                 Prendi(Kg, 2, 2, 2, 3, 3, 3, 3, 6, 1, 1))
        Asta.KgCerTag(2, E, E / 2.4, 1.2, A, I, 4, Ld, Kg)
        Verifica({12 * EI / 4 / (4 + fi), 12 * EI / 64 / (4 + fi), 0, 0, 0}, Prendi(Kg, 3, 3, 5, 5, 6, 6, 3, 6, 2, 6))
    End Sub

    <Fact>
    Public Sub CernieraEMolle()
        Dim Ld = Ld0(4), Kg(6, 6) As Double, Kv(6, 6) As Double
        ' C1: the fixed end 2 keeps 3EI/L; P, vertical, keeps only EA/L along global y.
        Asta.KgCer(1, E, A, I, 4, Ld, Kg)
        Verifica({3 * EI / 64, 0, 3 * EI / 16, 0, 3 * EI / 4, E * A / 4}, Prendi(Kg, 2, 2, 2, 3, 2, 6, 3, 3, 6, 6, 1, 1))
        Dim Lv(6, 6) As Double, Lun#, Sn#, Cs#
        Asta.Geometria(2, 2, 1, 5, Lun, Sn, Cs, Lv)
        Asta.KgCer(3, E, A, I, 4, Lv, Kv)
        Verifica({E * A / 4, 0, 0, -E * A / 4}, Prendi(Kv, 2, 2, 1, 1, 3, 3, 2, 5))
        ' M1 with Kr1 = 3EI/L (c1 = 1/2): Kr = EI/L [12 6; 6 24]/7. Kr1 = 0 is an exact hinge
        ' (the C1 values); a very stiff spring at both ends (M) tends to the fixed member.
        Asta.KgMol(1, E, A, I, 4, 3 * EI / 4, 0, Ld, Kv)
        Verifica({12 * EI / 28, 6 * EI / 28, 24 * EI / 28, 48 * EI / 448}, Prendi(Kv, 3, 3, 3, 6, 6, 6, 2, 2))
        Asta.KgMol(1, E, A, I, 4, 0, 0, Ld, Kv)
        Verifica(Prendi(Kg, 2, 2, 2, 3, 2, 6, 3, 3, 6, 6), Prendi(Kv, 2, 2, 2, 3, 2, 6, 3, 3, 6, 6))
        Asta.KgMol(3, E, A, I, 4, 1.0E+15, 1.0E+15, Ld, Kv)
        Verifica({4 * EI / 4, 2 * EI / 4, 12 * EI / 64}, Prendi(Kv, 3, 3, 3, 6, 2, 2), 0.000001)
        ' M2 ignores Kr1 (no spring at end 1).
        Asta.KgMol(2, E, A, I, 4, 0, 0, Ld, Kv)
        Verifica({3 * EI / 4, 0}, Prendi(Kv, 3, 3, 6, 6))
    End Sub

    <Fact>
    Public Sub TrattiRigidi()
        ' L = 5, rigid 0.5 at end 1 and 0.8 at end 2: flexible l = 3.7.
        Dim Kg(6, 6) As Double, l = 3.7, ra = 0.5, rb = 0.8
        Asta.KgRig(E, A, I, 5, 0.1, 0.16, Ld0(5), Kg)
        Verifica({12 * EI / l ^ 3, 6 * EI / l ^ 2 + 12 * EI * ra / l ^ 3, 6 * EI / l ^ 2 + 12 * EI * rb / l ^ 3,
                  4 * EI / l + 12 * EI * ra / l ^ 2 + 12 * EI * ra ^ 2 / l ^ 3, 2 * EI / l + 6 * EI * (ra + rb) / l ^ 2 + 12 * EI * ra * rb / l ^ 3,
                  4 * EI / l + 12 * EI * rb / l ^ 2 + 12 * EI * rb ^ 2 / l ^ 3, -12 * EI / l ^ 3, E * A / l},
                 Prendi(Kg, 2, 2, 2, 3, 2, 6, 3, 3, 3, 6, 6, 6, 5, 2, 1, 1))
    End Sub

    <Fact>
    Public Sub Winkler()
        ' EI = 3e5, kB = 3e4, L = 5; values of a fine finite-element model. WR: rigid 0.5 and 0.8
        ' with soil under them (finite elements, stiff ends extrapolated to rigid).
        Dim Kg(6, 6) As Double, S(6, 1) As Double
        Asta.KgWnk(30000, 1, 300000, 1, 1, 5, Ld0(5), Kg)
        Verifica({81455.07, 108082.02, -12247.74, 51785.36, 272319.17, 96480.65, 81455.07, -108082.02, 60000},
                 Prendi(Kg, 2, 2, 2, 3, 2, 5, 2, 6, 3, 3, 3, 6, 5, 5, 6, 5, 1, 1), 0.000001)
        Asta.SlWnkQunif(-20, 4, 5, 30000, 1, Kg, S)
        Verifica({-10, 46.13822, 37.53111, -10, 46.13822, -37.53111}, Col(S), 0.000001)
        Asta.KgWnkRig(15000, 2, 300000, 1, 1, 5, 0.1, 0.16, Ld0(5), Kg)
        Verifica({126567.3, 211960.3, -57460.27, 165274.06, 519918.4, 329820.5, 135567.39, 658755.7},
                 Prendi(Kg, 2, 2, 2, 3, 2, 5, 2, 6, 3, 3, 3, 6, 5, 5, 6, 6), 0.000001)
        Asta.SlWnkQunif(-20, 0, 5, 15000, 2, Kg, S)
        Verifica({0, 46.07141, 42.61625, 0, 52.07141, -57.33767}, Col(S), 0.000001)
        ' Without soil: the ordinary member.
        Asta.KgWnk(0, 1, 300000, 1, 1, 5, Ld0(5), Kg)
        Asta.SlWnkQunif(-20, 0, 5, 0, 1, Kg, S)
        Verifica({12 * 300000 / 125, 50, 125 / 3.0}, {Kg(2, 2), S(2, 1), S(3, 1)})
    End Sub

    <Fact>
    Public Sub CarichiUniformi()
        ' Through AzIncLocale, gravity 10 kN/m on the member (0,0)-(3,4): FX = -8, FY = -6.
        Dim S(6, 1) As Double, D(6, 6) As Double
        AzIncLocale(0, -10, "T", 0, 0, 0, 0, 0, 0, EI, 5, 0.8, 0.6, D, D, D, S)
        Verifica({20, 15, 12.5, 20, 15, -12.5}, Col(S))
        ' Horizontal, q = -10, L = 4: hinges, springs (EI = 2e4, Kr 1000 and 5000), rigid ends.
        AzIncLocale(0, -10, "C1", 0, 0, 0, 0, 0, 0, EI, 4, 0, 1, D, D, D, S)
        Verifica({0, 15, 0, 0, 25, -20}, Col(S))
        AzIncLocale(0, -10, "C2", 0, 0, 0, 0, 0, 0, EI, 4, 0, 1, D, D, D, S)
        Verifica({0, 25, 20, 0, 15, 0}, Col(S))
        AzIncLocale(0, -10, "P", 0, 0, 0, 0, 0, 0, EI, 4, 0, 1, D, D, D, S)
        Verifica({0, 20, 0, 0, 20, 0}, Col(S))
        AzIncLocale(0, -10, "M", 0, 0, 0, 0, 1000, 5000, 20000, 4, 0, 1, D, D, D, S)
        Verifica({0, 19.05882, 1.09804, 0, 20.94118, -4.86275}, Col(S), 0.000001)
        AzIncLocale(0, -10, "M1", 0, 0, 0, 0, 0, 0, 20000, 4, 0, 1, D, D, D, S)
        Verifica({0, 15, 0, 0, 25, -20}, Col(S))
        AzIncLocale(5, -10, "TR", 0, 0, 0.5, 0.8, 0, 0, EI, 4, 0, 1, D, D, D, S)
        Verifica({-9.25, 18.5, 14.075, -10.75, 21.5, -20.075}, Col(S))
    End Sub

    <Fact>
    Public Sub CarichiConcentrati()
        Dim S(6, 1) As Double, D(6, 6) As Double
        ' Vertical member (0,0)-(0,4): a global force -12 along x is FY = 12 at midspan.
        AzIncLocaleF(-12, 0, 0, 2, "T", 4, 1, 0, D, D, D, S)
        Verifica({0, -6, -6, 0, -6, 6}, Col(S))
        ' Off-centre force and axial force at a = 1, b = 3; a couple 8 at midspan; a couple at end 1.
        Asta.SlIncFM(4, -12, 0, 1, 4, S)
        Verifica({-3, 10.125, 6.75, -1, 1.875, -2.25}, Col(S))
        Asta.SlIncFM(0, 0, 8, 2, 4, S)
        Verifica({0, 3, 2, 0, -3, 2}, Col(S))
        Asta.SlIncFM(0, 0, 8, 0, 4, S)
        Verifica({0, 0, -8, 0, 0, 0}, Col(S))
        ' Hinged ends: L = 4, FY = -12, MZ = 7 at 1.1 (finite-element values).
        Asta.SlCerFM(1, 0, -12, 7, 1.1, 4, S)
        Verifica({0, 9.60127, 0, 0, 2.39873, -3.39494}, Col(S), 0.000001)
        Asta.SlCerFM(2, 0, -12, 7, 1.1, 4, S)
        Verifica({0, 12.00877, 6.23506, 0, -0.00877, 0}, Col(S), 0.000001)
        Asta.SlCerFM(3, 0, -12, 7, 1.1, 4, S)
        Verifica({0, 10.45, 0, 0, 1.55, 0}, Col(S))
    End Sub

    <Fact>
    Public Sub FlessibilitaAppoggiata()
        Dim q(3, 2) As Double, L = 4.0#
        ' Simply supported beam: uniform load, sagging moment M at both ends, force at midspan,
        ' couple at end 1, axial load; a member without section gives zeros.
        Asta.sfQunif(-6, 2, L, E, A, I, q)
        Verifica({-6 * L ^ 3 / 24 / EI, 6 * L ^ 3 / 24 / EI, 2 * L ^ 2 / 2 / E / A}, {q(1, 1), q(2, 1), q(3, 1)})
        Asta.sfMN(5, 5, 3, L, E, A, I, q)
        Verifica({-5 * L / 2 / EI, 5 * L / 2 / EI, 3 * L / E / A}, {q(1, 1), q(2, 1), q(3, 1)})
        Asta.sfFM(3, -8, 0, 2, L, E, A, I, q)
        Verifica({-8 * L ^ 2 / 16 / EI, 8 * L ^ 2 / 16 / EI, 3 * 2 / E / A}, {q(1, 1), q(2, 1), q(3, 1)})
        Asta.sfFM(0, 0, 9, 0, L, E, A, I, q)
        Verifica({9 * L / 3 / EI, -9 * L / 6 / EI, 0}, {q(1, 1), q(2, 1), q(3, 1)})
        Asta.sfFM(3, -8, 9, 1, L, 0, 0, 0, q)
        Verifica({0, 0, 0}, {q(1, 1), q(2, 1), q(3, 1)}, 0)
    End Sub

    <Fact>
    Public Sub MensolaRisoltaComeCarSoll()
        ' Cantilever (0,0)-(3,4) fixed at node 1, gravity 10 kN/m: solve Kff u = -(Ld S), then
        ' end forces Ld'Kg u + S as CarSoll and the end rotations as RotazioneEstremi.
        Dim Ld(6, 6) As Double, Kg(6, 6) As Double, S(6, 1) As Double, L#, Sn#, Cs#
        MatAstaGlobale("T", False, 0, 3, 0, 4, A, A / 1.2, I, 0, 0, 0, 0, 0, 0, E, E / 2.4, L, Sn, Cs, Ld, Kg)
        AzIncLocale(0, -10, "T", 0, 0, 0, 0, 0, 0, EI, L, Sn, Cs, Ld, Ld, Kg, S)
        Dim M(2, 3) As Double, u(6) As Double, Sf(6) As Double
        For R As Integer = 0 To 2
            For C2 As Integer = 0 To 2 : M(R, C2) = Kg(R + 4, C2 + 4) : Next
            M(R, 3) = -Enumerable.Range(1, 6).Sum(Function(K) Ld(R + 4, K) * S(K, 1))
        Next
        For Pv As Integer = 0 To 2
            For R As Integer = 0 To 2
                If R <> Pv Then
                    Dim f = M(R, Pv) / M(Pv, Pv)
                    For C2 As Integer = 0 To 3 : M(R, C2) -= f * M(Pv, C2) : Next
                End If
            Next
        Next
        For R As Integer = 0 To 2 : u(R + 4) = M(R, 3) / M(R, R) : Next
        For R As Integer = 1 To 6
            Sf(R) = S(R, 1) + Enumerable.Range(1, 6).Sum(Function(K) Ld(K, R) * Enumerable.Range(1, 6).Sum(Function(J) Kg(K, J) * u(J)))
        Next
        Verifica({40, 30, 75, 0, 0, 0}, Sf.Skip(1).ToArray())
        Dim v2 = -Sn * u(4) + Cs * u(5)
        Verifica({-6 * 625 / 8 / EI, -6 * 125 / 6 / EI, -8 * 25 / 2 / E / A}, {v2, u(6), Cs * u(4) + Sn * u(5)})
        Dim q(3, 2) As Double, fi1#, fi2#, De#
        Asta.sfMN(-Sf(3), Sf(6), Sf(4), L, E, A, I, q) : fi1 = q(1, 1) : fi2 = q(2, 1) : De = q(3, 1)
        Asta.sfQunif(-6, -8, L, E, A, I, q) : fi1 += q(1, 1) + v2 / L : fi2 += q(2, 1) + v2 / L : De += q(3, 1)
        Verifica({0, u(6), Cs * u(4) + Sn * u(5)}, {fi1, fi2, De})
    End Sub
End Class
