' Pushover analyses of TELGEN (PO, types 1 to 4): capacity curve, hinge events, ag/g and tables.
' Expected values come from hand solutions (a plane-frame stiffness solver, event to event, with
' the hinges released at the member ends) and from the methods' formulas worked by hand.
Public Class PushoverTests

    ' Portal 6 x 3 m, columns 0.30 x 0.50, beam 0.30 x 0.60, E = 30000 N/mm2, fixed feet; MV
    ' domain (MRd = 100 kNm) at both column feet only. Lateral stiffness 55.9287 kN/mm.
    Private Const Geo As String =
        "0 0 111  6 0 111  0 3 000  6 3 000  3 4 0  SISINT  30000 0.2  R 0.30 0.50 1  R 0.30 0.60 1" & vbLf
    Private Const Portale As String = """TELGEN 5.5"" ""portale"" 4 3 1  1 2 NRES 1" & vbLf & Geo &
        "MV 100 100 0 0.02 0.02  T 1 3 1 1 0  T 2 4 1 1 0  T 3 4 2 0 0" & vbLf

    ' The same frame over two storeys: domain 1 (150 kNm) at the feet, domain 2 (60 kNm) at the top
    ' ends of the upper columns.
    Private Const DuePiani As String =
        """TELGEN 5.5"" ""due piani"" 6 6 2  1 2 NRES 2" & vbLf &
        "0 0 111  6 0 111  0 3 000  6 3 000  0 6 000  6 6 000  3 4 0  5 6 0  SISINT  30000 0.2" & vbLf &
        "R 0.30 0.50 1  R 0.30 0.60 1  MV 150 150 0 0.02 0.02  MV 60 60 0 0.02 0.02" & vbLf &
        "T 1 3 1 1 0  T 2 4 1 1 0  T 3 5 1 0 2  T 4 6 1 0 2  T 3 4 2 0 0  T 5 6 2 0 0" & vbLf

    ' Elastic spectrum by points (ag/g = 0.25, plateau up to 0.5 s) and 20 kN/m on the beams.
    Private Const Spettro As String = "  1 3 0 0.25 0.5 0.625 2 0.156  "

    Private Shared Function Po(ByVal Dati As String, ByVal Optional Forze As String = "1 3 10") As String
        Return """po"" PO " & Dati & "  20" & Spettro & "0 0 1 3 0 -20  " & If(Dati.StartsWith("1 "), Forze, "") & vbLf
    End Function

    Private Shared Function Po2(ByVal Dati As String) As String
        Return """po"" PO " & Dati & "  20 20" & Spettro & "0 0 2 5 0 -20 6 0 -20" & vbLf
    End Function

    ' Reads, solves and prints as the start does; none of these runs reaches a message box.
    Private Shared Sub Esegui(ByVal Dati As String)
        Dim ER As Boolean
        Carica(Dati)
        LeggiDatiGen(ER)
        Assert.False(ER)
        EseguiCalcoloGen(TelG, ER)
        Assert.False(ER)
        StampaGen(TxtOut, TelG)
    End Sub

    Private Shared Sub Curva(ByVal P As Pushover, ByVal K As Integer, ByVal Vb As Double, ByVal Dt As Double, ByVal Ag As Double)
        Assert.Equal(Vb, P.Vb(K), 0.002)
        Assert.Equal(Dt, P.Dt(K), 0.0005)
        Assert.Equal(Ag, P.ag(K), 0.0001)
    End Sub

    Private Shared Sub Vicini(ByVal Tol As Double, ByVal Valori As IEnumerable(Of Double), ParamArray Attesi() As Double)
        Assert.Equal(Attesi.Length, Valori.Count())
        For I As Integer = 0 To Attesi.Length - 1
            Assert.Equal(Attesi(I), Valori(I), Tol)
        Next
    End Sub

    ' Type 1 without domains (elastic to SpoMax), method N1 with the bilinearisation of the
    ' Circolare: ag = ag,ref * Dt / dve (elastic), dve = Se(T1) g T1^2 / 4 pi^2 = 1.18962 mm,
    ' T1 = 2 pi sqrt(20 t / 55928.7 kN/m) = 0.118817 s.
    <Fact>
    Public Sub Tipo1SenzaDominiMetodoN1()
        Esegui("""TELGEN 5.5"" ""portale"" 4 3 1  1 2" & vbLf & Geo & "T 1 3 1  T 2 4 1  T 3 4 2" & vbLf & Po("1 32 0 5 0 10"))
        Dim P As Pushover = TelG.PO(1)
        Assert.Equal({1S, 3S, 2S}, {P.TipoPO, P.MetVal, P.MetBil})
        Assert.Equal(2S, P.Stato.Passo)
        Assert.Equal(55.9287, P.Vb(1) / P.Dt(1), 0.0005)
        Curva(P, 1, 279.643, 5, 1.05076)
        Curva(P, 2, 559.287, 10, 2.10151)
        Assert.True(P.Stato.Cer1.Skip(1).Concat(P.Stato.Cer2.Skip(1)).All(Function(S) S = -1))
        Assert.True(HaRiga(TxtOut, "metodo N1", "bilinearizzazione secondo Circolare"))
        Assert.True(HaRiga(TxtOut, "   1        1.0508        279.64         5.000"))
        Assert.True(HaRiga(TxtOut, "  3          10.00"))
        ' the per-pushover table of the traverse (.spopo1): displacement and storey force per step
        Dim T(1) As Testo
        OutputExcel_SpoTravPO(T, True, 0, TelG)
        Assert.True(HaRiga(T(1), "SpAs", "0.000", "5.000", "10.000"))
        Assert.True(HaRiga(T(1), "Fpia", "279.643", "559.287"))
        ' without vertical loads step 0 is the unloaded frame and the curve is the same
        Esegui("""TELGEN 5.5"" ""portale"" 4 3 1  1 2" & vbLf & Geo & "T 1 3 1  T 2 4 1  T 3 4 2" & vbLf & Po("1 32 0 5 0 10").Replace("0 0 1 3 0 -20", "0 0 0"))
        Assert.Equal(0.0, TelG.PO(1).Dt(0))
        Curva(TelG.PO(1), 1, 279.643, 5, 1.05076)
    End Sub

    ' The same frame in technical units (t, m; E = 300000 kg/cm2, 1 t at the top, 20 t of mass
    ' taken /10 as in the modal analysis): the curve is the SI one /10 and ag is the same.
    ' Freeman's method with the EC8 bilinear: T* = 2 pi sqrt(2 / 5592.87) = 0.118817 s, eta at
    ' mu = 1 = 0.99613, ag = 0.25 Dt / (eta Se(T*) g T*^2 / 4 pi^2).
    <Fact>
    Public Sub Tipo1InUnitaTecniche()
        Esegui(("""TELGEN 5.5"" ""portale"" 4 3 1  1 2" & vbLf & Geo & "T 1 3 1  T 2 4 1  T 3 4 2" & vbLf).
               Replace("SISINT  30000", "SISTEC  300000") & Po("1 11 0 5 0 10", "1 3 1").Replace("-20", "-2"))
        Curva(TelG.PO(1), 1, 27.9643, 5, 1.05483)
        Curva(TelG.PO(1), 2, 55.9287, 10, 2.10967)
    End Sub

    ' Type 2 (modal adaptive, 2 modes, SRSS with the sign of the main mode): the force pattern of
    ' each stage comes from the modes of the degraded frame; ag grows by ag,ref times the step's
    ' multiplier of the spectral response.
    <Fact>
    Public Sub Tipo2AdattivoModale()
        Esegui(DuePiani & Po2("2 1 2 0 5 0 15"))
        Dim P As Pushover = TelG.PO(1)
        Assert.Equal(7S, P.Stato.Passo)
        Assert.Equal(5, P.NodoTop)
        Curva(P, 1, 26.567, 1.174, 0.04501)
        Curva(P, 3, 139.7129, 8.2491, 0.23839)
        Curva(P, 4, 144.3315, 8.6037, 0.24538)
        Curva(P, 5, 155.965, 9.8439, 0.26296)
        Curva(P, 7, 186.0687, 15, 0.29796)
        Assert.Equal({5.0, 10}, {P.Dt(2), P.Dt(6)})
        ' hinge order: top of the right upper column, right foot, top of the left upper column, left foot
        Assert.Equal({5S, 3S, -1S, -1S}, P.Stato.Cer1.Skip(1).Take(4))
        Assert.Equal({-1S, -1S, 4S, 1S}, P.Stato.Cer2.Skip(1).Take(4))
        Assert.True(HaRiga(TxtOut, "analisi adattiva modale - MAP"))
        Assert.True(HaRiga(TxtOut, "   1        0.0450         26.57         1.174      cer    4-2"))
    End Sub

    ' Type 3 (DAP): the storey displacements of the modal analysis are imposed, as they are (3 =
    ' 31) or rebuilt from the SRSS drifts (32). Two pushovers in one file: the second starts again
    ' from the input frame.
    <Fact>
    Public Sub Tipo3AdattivoInSpostamenti()
        Esegui(DuePiani & Po2("3 1 2 0 5 0 15") & Po2("32 1 2 0 5 0 15"))
        Dim P As Pushover = TelG.PO(1), Q As Pushover = TelG.PO(2)
        Assert.Equal({3S, 1S, 3S, 2S}, {P.TipoPO, P.MetSpo, Q.TipoPO, Q.MetSpo})
        Curva(P, 1, 26.655, 1.1802, 0.04525)
        Curva(P, 3, 139.2734, 8.259, 0.23873)
        Curva(P, 4, 144.4855, 8.66, 0.24664)
        Curva(P, 5, 155.6016, 9.8507, 0.26352)
        Curva(P, 7, 185.6433, 15, 0.29847)
        Curva(Q, 1, 26.5268, 1.1777, 0.04508)
        Curva(Q, 3, 139.1281, 8.2842, 0.23887)
        Curva(Q, 4, 143.6486, 8.6328, 0.24574)
        Curva(Q, 5, 155.4233, 9.8982, 0.26364)
        Curva(Q, 7, 185.1593, 15, 0.29826)
        For Each S As StatoTelGen In {P.Stato, Q.Stato}
            Assert.Equal({5S, 3S, -1S, -1S}, S.Cer1.Skip(1).Take(4))
            Assert.Equal({-1S, -1S, 4S, 1S}, S.Cer2.Skip(1).Take(4))
        Next
        ' the input member types are back after the pushovers
        Assert.Equal({"T", "T", "T", "T", "T", "T"}, TelG.TipoAsta.Skip(1))
        Assert.True(HaRiga(TxtOut, "analisi adattiva modale - DAP(GL)"))
    End Sub

    ' Type 4 (D-DAP) in the negative direction: the curve mirrors the positive one, and ag is the
    ' DAP value divided by sqrt(5 / (5 + min(65 T1, 5.4 / T1^0.3) (1 - 1/mu))), mu from the
    ' bilinear of the Circolare (elastic up to 60 % of Vb, equal areas). Hand: stages 55.929,
    ' 33.724, 13.139 kN/mm; first hinge at 90.602 kN, 1.620 mm (M foot = 20.950 + 0.8725 V).
    <Fact>
    Public Sub Tipo4VersoNegativo()
        Esegui(Portale & Po("4 2 1 0 5 0 15"))
        Dim P As Pushover = TelG.PO(1)
        Assert.Equal({4S, 2S, 1S}, {P.TipoPO, P.SegnoPO, P.MetSpo})
        Curva(P, 1, -90.6022, -1.62, 0.34044)
        Curva(P, 2, -120.698, -2.51238, 0.51688)
        Curva(P, 3, -153.382, -5, 0.72563)
        Curva(P, 4, -219.0754, -10, 0.98633)
        Curva(P, 5, -284.7689, -15, 1.14142)
        Assert.Equal({1S, 2S}, {P.Stato.Cer1(1), P.Stato.Cer1(2)})
        Assert.Equal({100.0, 100.0}, {P.Ris(5).M1(1), P.Ris(5).M1(2)}.Select(Function(M) Math.Round(M, 6)))
        Assert.True(HaRiga(TxtOut, "   2        0.5169       -120.70        -2.512      cer    2-1"))
        ' the storey shear and the end rotations turn with the push: the beam stays elastic
        Assert.Equal(P.Vb(5), P.Ris(5).TagPia(1), 3)
        Assert.Equal(P.Ris(5).rot(3), P.Ris(5).fi1(3), 6)
    End Sub

    ' Step control with hinges at 1.620 and 2.512 mm and PassoPO = 2 mm: ModPO 0 goes straight to
    ' each hinge (an increment below one step is kept); ModPO 2 also stops on 2 mm and keeps only
    ' the steps on the 2 mm grid, each hinge moved to the next kept step. The third pushover is
    ' ModPO 2 in the negative direction. Type 1 uses Freeman's method with the EC8 bilinear.
    <Fact>
    Public Sub PassoConModPO0E2()
        Esegui(Portale & Po("1 1 0 2 0 6") & Po("1 1 2 2 0 6") & Po("2 2 1 2 2 0 6"))
        Dim P As Pushover = TelG.PO(1), Q As Pushover = TelG.PO(2), R As Pushover = TelG.PO(3)
        Assert.Equal(4S, P.Stato.Passo)
        Curva(P, 1, 90.6022, 1.61996, 0.34176)
        Curva(P, 2, 120.698, 2.51238, 0.54613)
        Curva(P, 3, 140.2433, 4, 0.89328)
        Curva(P, 4, 166.5207, 6, 1.1465)
        Assert.Equal({2S, 1S}, {P.Stato.Cer1(1), P.Stato.Cer1(2)})
        Assert.Equal(3S, Q.Stato.Passo)
        Curva(Q, 1, 103.4185, 2, 0.4374)
        Curva(Q, 2, 140.2433, 4, 0.89328)
        Curva(Q, 3, 166.5207, 6, 1.1465)
        Assert.Equal({2S, 1S}, {Q.Stato.Cer1(1), Q.Stato.Cer1(2)})
        ' the kept steps keep their results, and the tables end on the last one
        Assert.Equal(3, UBound(Q.Dt))
        Assert.Equal(Q.Vb(1), Q.Ris(1).TagPia(1), 3)
        Assert.Equal(3S, R.Stato.Passo)
        Curva(R, 1, -103.4185, -2, 0.38521)
        Curva(R, 2, -140.2433, -4, 0.50297)
        Curva(R, 3, -166.5207, -6, 0.58015)
        Assert.Equal({1S, 2S}, {R.Stato.Cer1(1), R.Stato.Cer1(2)})
        Assert.True(HaRiga(TxtOut, "   1        0.4374        103.42         2.000      cer    2-1"))
    End Sub

    ' A hinge at the end of an M1/M2 member that has no spring releases that end: left column M2
    ' (spring 20000 kNm/rad at the top, domain at the foot), right column M1 (spring at the foot,
    ' domain at the top). Hand: 23.2856 kN/mm elastic, 3.3526 kN/mm with both hinges.
    <Fact>
    Public Sub CerniereInAsteConMolle()
        Esegui(Portale.Replace("T 1 3 1 1 0  T 2 4 1 1 0", "M2 1 3 1 20000 1 0  M1 2 4 1 20000 0 1") & Po("1 11 0 5 0 20"))
        Dim P As Pushover = TelG.PO(1)
        Assert.Equal({2S, 1S}, {P.Stato.Cer1(1), P.Stato.Cer2(2)})
        Assert.Equal(23.2856, P.Vb(1) / (P.Dt(1) - P.Dt(0)), 0.001)
        Assert.Equal(3.3526, (P.Vb(6) - P.Vb(5)) / (P.Dt(6) - P.Dt(5)), 0.001)
        Assert.Equal(20.0, P.Dt(6) - P.Dt(0), 0.0001)
        ' the hinged ends stay at their resistance
        Assert.Equal(-100.0, P.Ris(6).M1(1), 0.001)
        Assert.Equal(100.0, P.Ris(6).M2(2), 0.001)
        Assert.Equal({"M2", "M1"}, {TelG.TipoAsta(1), TelG.TipoAsta(2)})
        Assert.Equal({20000.0, 20000.0}, {TelG.KrMol(1, 2), TelG.KrMol(2, 1)})
    End Sub

    ' A brace with an N2 domain (NRd- = 100, Nu- = 50 kN) buckles: the step where it yields is
    ' saved, then corrected for the drop to Nu- at the same base shear (type 4 keeps ag there),
    ' and the curve ends on SpoMax. Hand: hinges at 102.262 and 138.707 kN, buckling at 341.508 kN
    ' and 12.526 mm, 15.922 mm after the drop, then 13.1387 kN/mm.
    <Fact>
    Public Sub ControventoCheSbanda()
        Esegui(Portale.Replace("4 3 1  1 2 NRES 1", "4 4 1  1 3 NRES 2").Replace("0.60 1" & vbLf, "0.60 1  G 0.002 0.002 0.000001 UPN 1" & vbLf).
               Replace("0.02  T", "0.02  N2 300 300 100 50  T") & "P 1 4 3 2 2  " & Po("3 2 1 0 5 0 20") & Po("4 2 1 0 5 0 20"))
        For Each P As Pushover In TelG.PO.Skip(1)
            Assert.Equal(7S, P.Stato.Passo)
            Assert.Equal(0.00226, P.Dt(0), 0.00001)
            Assert.Equal({1S, 2S, 5S, 5S}, {P.Stato.Cer1(1), P.Stato.Cer1(2), P.Stato.Snr1(4), P.Stato.Snr2(4)})
            Vicini(0.002, {P.Vb(1), P.Vb(2), P.Vb(5), P.Vb(6), P.Vb(7)}, -102.2616, -138.7075, -341.5081, -341.5081, -395.056)
            Vicini(0.0005, {P.Dt(1), P.Dt(2), P.Dt(5), P.Dt(6), P.Dt(7)}, -1.6204, -2.5131, -12.5258, -15.9221, -19.9977)
        Next
        Vicini(0.0001, TelG.PO(1).ag.Skip(1), 0.39019, 0.52126, 0.68235, 1.0065, 1.1704, 1.1704, 1.32767)
        Vicini(0.0001, TelG.PO(2).ag.Skip(1), 0.39019, 0.5958, 0.87699, 1.23445, 1.37291, 1.47564, 1.69112)
        ' up to the first hinge mu = 1 (measured from Dt(0)), so D-DAP gives the DAP value
        Assert.Equal(TelG.PO(1).ag(1), TelG.PO(2).ag(1), 0.000001)
        Assert.True(HaRiga(TxtOut, "snr    4-1  snr    4-2"))
        ' with pinned columns the brace alone holds the frame: its buckling (N = -100 kN at Vb =
        ' -100 cos a = -89.44 kN) leaves a mechanism that the correction cannot solve, and the
        ' curve ends on the saved step
        Esegui(Portale.Replace("4 3 1  1 2 NRES 1", "4 4 1  1 3 NRES 2").Replace("0.60 1" & vbLf, "0.60 1  G 0.002 0.002 0.000001 UPN 1" & vbLf).
               Replace("0.02  T 1 3 1 1 0  T 2 4 1 1 0", "0.02  N2 300 300 100 50  P 1 3 1 0 0  P 2 4 1 0 0") & "P 1 4 3 2 2  " & Po("4 2 1 0 5 0 12.5"))
        Assert.Equal(4S, TelG.PO(1).Stato.Passo)
        Vicini(0.01, {TelG.PO(1).Vb(3), TelG.PO(1).Vb(4)}, -89.44, -89.44)
    End Sub

    ' An axial hinge (member 1 from (0, 0) to (0, 3), Nu = 50 kN) needs a correction when either
    ' end is beyond Nu, and the member takes the excess of the end that has one: N1 = -40 and N2
    ' = -70 give N = -20 along the axis.
    <Fact>
    Public Sub AzioniCorrettiveDelloSforzoNormale()
        Dim Stato As New StatoTelGen With {.Cer1 = {-1S, -1S}, .Cer2 = {-1S, -1S}, .Snr1 = {-1S, 0S}, .Snr2 = {-1S, 0S}}
        Dim Res() As Resistenza = {New Resistenza, New Resistenza With {.NuN = 50, .NuP = 50}}
        Dim R As New RisultatiGen With {.M1 = {0, 0.0}, .M2 = {0, 0.0}, .N1 = {0, -70.0}, .N2 = {0, -40.0}}
        Assert.True(ChkAzioniCorr(1, Stato, R, Res, Res))
        R.N1 = {0, -40.0} : R.N2 = {0, -70.0}
        Dim F(2, 3), Fast(1, 3, 4) As Double, Az As Boolean
        DefinisciAzioniCorr(1, {{0, 0, 0}, {0, 1, 2}}, {0, 0, 0.0}, {0, 0, 3.0}, Stato, R, Res, Res, F, Fast, Az)
        Assert.True(Az)
        Assert.Equal({-20.0, 20.0, 20.0, -20.0}, {Fast(1, 1, 2), Fast(1, 2, 2), F(1, 2), F(2, 2)})
    End Sub

    ' Bilinearisations of Vb = 0, 50, 150, 160 kN over Dt = 0, 1, 2.5, 4 mm (area 407.5):
    ' 1 EC8, Vy = Vb at the end, Dy = 2 (du - A / Vy); 2 Circolare, elastic through 0.6 Vb (at
    ' 1.69 mm), equal areas; 3 Fajfar, secants through 60 % of yield, the first that passes the
    ' area interpolated. A negative curve gives the mirror image. N2 (method 2) with Se of the
    ' table, T* = 2 pi sqrt(20 / k*) below TC: ag = 0.25 Dt / Sd(T*) (1 + (mu - 1) T*/TC) / mu.
    <Fact>
    Public Sub Bilinearizzazioni()
        Dim Vb = {0, 50, 150, 160.0}, Dt = {0, 1, 2.5, 4.0}, Vy, Dy, K As Double
        Dim Attesi As Double(,) = {{160, 2.90625}, {154.1944, 2.71446}, {150.2816, 2.57685}}
        For M = 1 To 3
            For Each S In {1, -1}
                CalcoloAg_Bilin(M, 3, Vb.Select(Function(V) S * V).ToArray(), Dt.Select(Function(D) S * D).ToArray(), 407.5, Vy, Dy, K)
                Assert.Equal(S * Attesi(M - 1, 0), Vy, 0.0002)
                Assert.Equal(S * Attesi(M - 1, 1), Dy, 0.00002)
                Assert.Equal(Vy / Dy, K, 0.000001)
            Next
        Next
        Dim Sp As New DatiSpettro With {.TipoSpettro = 1, .nCop = 3, .Tsp = {0, 0, 0.5, 2}, .Asp = {0, 0.25, 0.625, 0.156}, .TC = 0.5}
        Dim Ag(3) As Double, VyV(), DyV(), Mu() As Double
        CalcoloAg(2, 1, 1, Vb, Dt, 0, 0, 0, Sp, {0, 1.0}, {0, 20.0}, Ag, VyV, DyV, Mu)
        Vicini(0.00001, Ag.Skip(1), 0.18507, 0.55569, 0.65403)
        Assert.Equal(4 / 2.90625, Mu(3), 0.000001)
    End Sub

End Class
