''' <summary>
''' Checks modal analysis and response spectra against cases solvable by hand: a two-storey shear
''' frame and one-floor 3D models with closed-form frequencies, shapes, participation factors and
''' modal masses, plus error codes, CQC coefficients and printed tables. Spectrum data go through
''' Voci, which loads a string the way a data file is loaded. InputSpettro then fills a DatiSpettro,
''' and Risposta samples it at chosen periods.
''' </summary>
Public Class MoAnaTests
    ' Two-storey shear frame: k1 = 2000, k2 = 1000, m1 = 20, m2 = 10 give omega^2 = 50 and 200,
    ' shapes (1, 2) and (1, -1), modal masses 8/9 and 1/9 of the total. Only the symmetric part of
    ' the condensed stiffness counts.
    <Fact>
    Public Sub TelaioDuePianiModiNoti()
        ' The off-diagonal terms -900 and -1100 average to -1000, so the symmetric part is the
        ' frame's [3000 -1000; -1000 1000], where 3000 = k1 + k2.
        Dim K(,) As Double = {{0, 0, 0}, {0, 3000, -900}, {0, -1100, 1000}}
        Dim Kcopia(,) As Double = CType(K.Clone(), Double(,))
        Dim Ma() As Double = {0, 20, 10}
        Dim EV(2), EW(2, 2), T(2), P(2), MM(2), F(2, 2), VM(2) As Double, ErCod As Integer = 11
        MoAna.AnalisiModale(K, Ma, 30, 2, 2, False, EV, EW, T, P, MM, F, VM, ErCod)
        Assert.Equal(0, ErCod)
        Assert.Equal(Kcopia, K)
        ' (3000 − 20λ)(1000 − 10λ) − 1000² = 0 reduces to λ² − 250λ + 10000 = 0, whose roots are
        ' 50 and 200.
        Assert.Equal(50, EV(1), 9) : Assert.Equal(200, EV(2), 9)
        Assert.Equal(2 * Math.PI / Math.Sqrt(50), T(1), 12)
        Assert.Equal(2.0, EW(2, 1) / EW(1, 1), 12) : Assert.Equal(-1.0, EW(2, 2) / EW(1, 2), 12)
        Assert.Equal(1.0, 20 * EW(1, 1) ^ 2 + 10 * EW(2, 1) ^ 2, 12)
        ' The shapes have unit modal mass. Mode 1 is (1, 2)/√60, so Part = (20·1 + 10·2)/√60; mode
        ' 2 is (1, −1)/√30, giving (20 − 10)/√30.
        Assert.Equal(40 / Math.Sqrt(60), P(1), 12) : Assert.Equal(10 / Math.Sqrt(30), P(2), 12)
        ' Each modal mass is Part² over the total 30: (1600/60)/30 = 8/9.
        Assert.Equal(8 / 9, MM(1), 12) : Assert.Equal(1 / 9, MM(2), 12)
        Assert.Equal(20 * EW(1, 2), F(1, 2), 12) : Assert.Equal(10 * EW(2, 2), F(2, 2), 12)
    End Sub

    <Fact>
    Public Sub ErroriComeCodici()
        Dim EV(2), EW(2, 2), T(2), P(2), MM(2), F(2, 2), VM(2) As Double, ErCod As Integer
        Dim K(,) As Double = {{0, 0, 0}, {0, 3000, -1000}, {0, -1000, 1000}}
        ' Asking for three modes of two storeys gives code 21, and a zero storey mass gives 22.
        MoAna.AnalisiModale(K, {0, 20, 10}, 30, 2, 3, False, EV, EW, T, P, MM, F, VM, ErCod)
        Assert.Equal(21, ErCod)
        MoAna.AnalisiModale(K, {0, 20, 0}, 20, 2, 1, False, EV, EW, T, P, MM, F, VM, ErCod)
        Assert.Equal(22, ErCod)
        ' a mechanism: the two storeys move together without resistance
        Dim Kl(,) As Double = {{0, 0, 0}, {0, 1000, -1000}, {0, -1000, 1000}}
        ' Each row sums to zero, so K is singular and the rigid mode (1, 1) meets no stiffness.
        MoAna.AnalisiModale(Kl, {0, 20, 10}, 30, 2, 1, False, EV, EW, T, P, MM, F, VM, ErCod)
        Assert.Equal(23, ErCod)
    End Sub

    ' One floor with the mass at (0, 1), rho = 1, m = 1, stiffness kx = 100, ky = 1000, kt = 200 at
    ' the origin: x and rotation couple, omega^2 = 200 -+ sqrt(20000), x masses (2 +- sqrt 2)/4.
    <Fact>
    Public Sub Impalcati3DSimmetricoEdEccentrico()
        Dim EV(3), EW(3, 3), T(3), P(3), MM(3), F(3, 3), RM(3) As Double, ER As Boolean
        Dim Kd(,) As Double = {{0, 0, 0, 0}, {0, 1000, 0, 0}, {0, 0, 4000, 0}, {0, 0, 0, 10000}}
        Dim Md(,) As Double = {{0, 0, 0, 0}, {0, 10, 0, 0}, {0, 0, 10, 0}, {0, 0, 0, 40}}
        ' The floor is uncoupled, so ω² is 1000/10 = 100, 10000/40 = 250 and 4000/10 = 400,
        ' returned in ascending order. The 210 acts as the excitation direction (cos 210°, sin
        ' 210°).
        MoAna.AnalisiModale3D(Kd, Md, 10, 1, 3, 210, EV, EW, T, P, MM, F, RM, ER)
        Assert.False(ER)
        Assert.Equal({100.0, 250.0, 400.0}, {EV(1), EV(2), EV(3)}, New Tolleranza(0.000000001))
        ' The x mode has shape −1/√10, so Part = 10·(1/√10)·(√3/2) = √7.5 and Part²/10 = 0.75,
        ' shown as 75 %. The y mode takes sin² 210° = 25 %, and the rotation takes none.
        Assert.Equal({75.0, 0.0, 25.0}, {MM(1), MM(2), MM(3)}, New Tolleranza(0.000000001))
        ' the shapes are turned so that Part >= 0
        Assert.Equal(Math.Sqrt(7.5), P(1), 12) : Assert.Equal(-Math.Sqrt(0.1), EW(1, 1), 12)
        Dim K(,) As Double = {{0, 0, 0, 0}, {0, 100, 0, 0}, {0, 0, 1000, 0}, {0, 0, 0, 200}}
        Dim M(,) As Double = {{0, 0, 0, 0}, {0, 1, 0, -1}, {0, 0, 1, 0}, {0, -1, 0, 2}}
        MoAna.AnalisiModale3D(K, M, 1, 1, 3, 0, EV, EW, T, P, MM, F, RM, ER)
        Assert.False(ER)
        ' The x–rotation block gives λ² − 400λ + 20000 = 0; y stays alone at 1000/1.
        Assert.Equal({200 - Math.Sqrt(20000), 200 + Math.Sqrt(20000), 1000}, {EV(1), EV(2), EV(3)}, New Tolleranza(0.000000001))
        Assert.Equal({(2 + Math.Sqrt(2)) * 25, (2 - Math.Sqrt(2)) * 25, 0}, {MM(1), MM(2), MM(3)}, New Tolleranza(0.000000001))
        ' From (100 − λ)x + λθ = 0, θ/x = (λ − 100)/λ = −√0.5 at λ = 200 − √20000.
        Assert.Equal(-Math.Sqrt(0.5), EW(3, 1) / EW(1, 1), 12)
        ' sum of Part * M fi over the modes gives M r, the floor's inertia for a unit x acceleration
        For I As Integer = 1 To 3
            ' With r = (1, 0, 0), M r is the first column of M, (1, 0, −1).
            Assert.Equal(M(I, 1), P(1) * F(I, 1) + P(2) * F(I, 2) + P(3) * F(I, 3), 12)
        Next
        Assert.Equal(MM(1) / 100, RM(1), 12)
    End Sub

    <Fact>
    Public Sub CoefficientiCQC()
        Dim R(3, 3) As Double
        ' With β = 10/12 and ξ = 0.05, ρ = 8ξ²(1+β)β^1.5 / ((1−β²)² + 4ξ²β(1+β)²) gives 0.2298.
        ' The widely spaced 10 and 40 correlate below 0.01.
        MoAna.CoeffInvMod(3, {0, 10, 12, 40}, 0.05, R)
        Assert.Equal(1.0, R(2, 2))
        Assert.Equal(0.2298, R(1, 2), 4)
        Assert.Equal(R(1, 2), R(2, 1), 15) : Assert.Equal(R(1, 3), R(3, 1), 15)
        Assert.True(R(1, 3) < 0.01)
    End Sub

    <Fact>
    Public Sub SpettroPerPuntiLettoEInterpolato()
        Dim Inp, Eco As New Testo, Sp As New DatiSpettro, ER As Integer = 0
        Inp = Voci("1 3   0 0.2   0.5 0.6   2 0.6")
        MoAna.InputSpettro(Inp, Eco, False, Sp, ER)
        Assert.Equal(0, ER)
        ' The points are (0, 0.2), (0.5, 0.6) and (2, 0.6), and TC takes the last period, 2.
        Assert.Equal(2.0, Sp.TC)
        ' Between points the ordinate is linear, so 0.25 lies halfway from 0.2 to 0.6. Below 0 and
        ' beyond 2 the end values hold.
        Assert.Equal({0.2, 0.2, 0.4, 0.6, 0.6}, {MoAna.Risposta(-1, Sp), MoAna.Risposta(0, Sp), MoAna.Risposta(0.25, Sp), MoAna.Risposta(1.25, Sp), MoAna.Risposta(10, Sp)}, New Tolleranza(0.000000000001))
        ' data that run out give ER = -1 to an Integer caller and no message
        Inp = Voci("2 0.25 1.2")
        MoAna.InputSpettro(Inp, Eco, False, Sp, ER)
        Assert.Equal(-1, ER)
    End Sub

    <Fact>
    Public Sub SpettroParametricoDiProgetto()
        Dim Inp, Eco As New Testo, Sp As New DatiSpettro, ER As Boolean
        Inp = Voci("2  0.25 1.2 2.5  0.2 0.6 2  1 2  5   1.2 2 0.2")
        ' Tracing the checks: below TB = 0.2, 0.36·(1 + 0.1/0.2·(2.5·0.5 − 1)) = 0.36·1.125. The
        ' plateau is 0.36·2.5·0.5, and past TC = 0.6 it scales by 0.6/T. Beyond TD = 2 it scales
        ' by 0.6·2/T², and at 2.5 this is 0.192 = 0.3·0.8². At 10 s the curve lies under the floor
        ' 0.06.
        MoAna.InputSpettro(Inp, Eco, False, Sp, ER)
        Assert.False(ER)
        ' a = 0.3 x 1.2 = 0.36 with I = 1.2; eta -> 1/q = 0.5; minimum 0.2 x 0.3
        Assert.Equal({0.36 * 1.125, 0.36 * 1.25, 0.45 * 0.5, 0.45 * 0.3 * 0.8 ^ 2, 0.06},
                     {MoAna.Risposta(0.1, Sp), MoAna.Risposta(0.4, Sp), MoAna.Risposta(1.2, Sp), MoAna.Risposta(2.5, Sp), MoAna.Risposta(10, Sp)}, New Tolleranza(0.000000000001))
        ' a pushover reads no I, q, Rmin: elastic spectrum, eta from 5 %
        Inp = Voci("2  0.25 1.2 2.5  0.2 0.6 2  1 2  5")
        MoAna.InputSpettro(Inp, Eco, True, Sp, ER)
        Assert.False(ER)
        ' On the plateau the value is 0.3·2.5·1 = 0.75, with η = 1 and no importance factor.
        Assert.Equal(0.75, MoAna.Risposta(0.4, Sp), 12)
        Assert.True(HaRiga(Eco, "pushover", "elastico"))
    End Sub

    <Fact>
    Public Sub SpettroNTCElastico()
        Dim Inp, Eco As New Testo, Sp As New DatiSpettro, ER As Boolean
        Inp = Voci("3  0.2 2.5 0.4  b t1 0  5 0 0")
        MoAna.InputSpettro(Inp, Eco, True, Sp, ER)
        Assert.False(ER)
        ' TB = TC/3 and TD = 4·0.2 + 1.6 = 2.4.
        Assert.Equal({1.2, 0.52849475095183, 0.17616491698394, 2.4, 5, 10, 1},
                     {Sp.S, Sp.TC, Sp.TB, Sp.TD, Sp.TE, Sp.TF, Sp.q}, New Tolleranza(0.0000000001))
        ' From TB to TC the ordinate is 0.2·1.2·2.5 = 0.6. It then falls as TC/T (0.317 at 1 s)
        ' and, past TD, as TC·TD/T² (0.0846 at 3 s).
        Assert.Equal({0.44435396908955, 0.6, 0.31709685057110, 0.08455916015229, 0.00934713314294},
                     {MoAna.Risposta(0.1, Sp), MoAna.Risposta(0.3, Sp), MoAna.Risposta(1, Sp), MoAna.Risposta(3, Sp), MoAna.Risposta(7.5, Sp)}, New Tolleranza(0.0000000001))
        ' at 10 s the spectral displacement is dg = 0.025 ag S TC TD
        Assert.Equal(0.025 * 0.2 * 1.2 * Sp.TC * 2.4 * 9.81, MoAna.Risposta(10.0#, Sp) * 9.81 * 2.533029591058445, 12)
        ' isolation: eta of the isolators from 0.8 Tiso on
        Sp.Tiso = 2 : Sp.EtaAP = 0.5
        ' 0.8·Tiso = 1.6 s, so 1 s is unchanged while 3 s is scaled by EtaAP = 0.5.
        Assert.Equal(0.31709685057110, MoAna.Risposta(1, Sp), 10)
        Assert.Equal(0.08455916015229 / 2, MoAna.Risposta(3, Sp), 10)
    End Sub

    <Fact>
    Public Sub StampaModiESpettro()
        Dim Txt As New Testo : InpOut.ResetTesto(Txt)
        MoAna.OutputModi(Txt, True, 2, 1, {0, 50, 200}, {{0, 0, 0}, {0, 0.1, 0.2}, {0, 0.2, -0.1}}, {0, 0.8886}, {0, 0.5}, {0, 5.164}, {0, 0.8889}, {{0, 0}, {0, 10}, {0, 20}})
        Assert.True(HaRiga(Txt, "massa modale", "88.89 %"))
        ' storeys from the top down
        Assert.True(Array.FindIndex(Txt.a, Function(S) S = "     2         0.200000           20.00") <
                    Array.FindIndex(Txt.a, Function(S) S = "     1         0.100000           10.00"))
        Dim NuMod As Integer = 2
        MoAna.OutputModi3D(Txt, True, 1, NuMod, {0, 50, 200}, {{0, 0, 0}, {0, 0.1, 0.2}, {0, 0, 0}, {0, 0.003, 0}}, {0, 0.8, 0.4}, {0, 0.5, 0.5}, {0, 3, 1}, {0, 85.3, 14.7}, 0, 0, 0)
        ' NuMod, passed by reference, stays 2; the 3D percentages arrive already scaled, and shape
        ' values print in exponent form.
        Assert.Equal(2, NuMod)
        Assert.True(HaRiga(Txt, "massa modale", "14.70 %"))
        Assert.True(HaRiga(Txt, "modo n. 2")) : Assert.True(HaRiga(Txt, "2.0000E-01"))
        Dim Inp, Eco As New Testo, Sp As New DatiSpettro, ER As Boolean
        Inp = Voci("3  0.2 2.5 0.4  B T2 50  5 0 0  3")
        MoAna.InputSpettro(Inp, Eco, False, Sp, ER)
        MoAna.OutputSpettro(Txt, Sp)
        Assert.True(HaRiga(Txt, "S = SS x ST =  1.320")) : Assert.True(HaRiga(Txt, "ordinata minima =  0.200"))
    End Sub

    ' The items of a data text in a local text, read as the start reads a data file.
    Private Shared Function Voci(ByVal Dati As String) As Testo
        Dim T As New Testo, F As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(F, Dati)
        ' Unlike Carica, this fills a local Testo and leaves TxtInp and the shared state
        ' untouched.
        InpOut.LeggiDati(F, T.a, T.NumRighe)
        IO.File.Delete(F)
        Return T
    End Function

    Private Class Tolleranza
        Implements IEqualityComparer(Of Double)
        Private ReadOnly Eps As Double
        Public Sub New(ByVal E As Double)
            Eps = E
        End Sub
        Public Overloads Function Equals(ByVal X As Double, ByVal Y As Double) As Boolean Implements IEqualityComparer(Of Double).Equals
            Return Math.Abs(X - Y) <= Eps
        End Function
        Public Overloads Function GetHashCode(ByVal X As Double) As Integer Implements IEqualityComparer(Of Double).GetHashCode
            ' A constant hash keeps values that are equal within Eps on the same hash, which an
            ' equality comparer requires.
            Return 0
        End Function
    End Class
End Class
