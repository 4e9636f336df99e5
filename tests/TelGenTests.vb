' TELGEN data files run as the start runs them: LeggiDatiGen -> EseguiCalcoloGen -> StampaGen on a data
' text. Expected numbers come from closed forms or from an independent plane-frame solver (numpy:
' hinges and springs as released rotations, rigid ends and Winkler soil by a fine subdivision).
Public Class TelGenTests

    ' Two columns 0-3 m, beam 6 m; columns 30x50, beam 30x60, E 30000, traverse 3-4.
    Private Const Portale As String =
        """TELGEN 5.5"" ""portale"" 4 3 1  1 2" & vbLf &
        "0 0 111  6 0 111  0 3 000  6 3 000  3 4 0  SISINT  30000 0.2  R 0.30 0.50 1  R 0.30 0.60 1" & vbLf &
        "T 1 3 1  T 2 4 1  T 3 4 2" & vbLf

    ' Two storeys of the same bays, masses 30 t and 20 t, spectrum by points.
    Private Const DuePiani As String =
        """TELGEN 5.5"" ""due piani"" 6 6 2  1 2" & vbLf &
        "0 0 111  6 0 111  0 3 000  6 3 000  0 6 000  6 6 000  3 4 0  5 6 0" & vbLf &
        "SISINT  30000 0.2  R 0.30 0.50 1  R 0.30 0.60 1" & vbLf &
        "T 1 3 1  T 2 4 1  T 3 5 1  T 4 6 1  T 3 4 2  T 5 6 2" & vbLf &
        """sisma"" MO 2  30 20  1 4  0 0.25  0.15 0.625  0.5 0.625  2 0.156" & vbLf

    Private Shared Sub Esegui(ByVal Dati As String, Optional ByVal Vers As String = "5.5",
                              Optional ByVal DefTag As Boolean = False, Optional ByVal CQC As Boolean = False,
                              Optional ByVal OutMod As Single = 0)
        Dim Er As Boolean
        Carica(Dati, "TELGEN", Vers)
        Info.DefTag = DefTag : Info.SovrCQC = CQC : Info.OutMod = OutMod
        LeggiDatiGen(Er) : Assert.False(Er)
        EseguiCalcoloGen(TelG, Er) : Assert.False(Er)
        StampaGen(TxtOut, TelG)
    End Sub

    Private Shared Sub Circa(ByVal Atteso As Double, ByVal Valore As Double, Optional ByVal Toll As Double = 0.005)
        Assert.InRange(Valore, Atteso - Toll, Atteso + Toll)
    End Sub

    ' end forces of member J in the order of the report: M1 M2 V1 V2 N1 N2
    Private Shared Sub Forze(ByVal R As RisultatiGen, ByVal J As Integer, ParamArray Attese() As Double)
        Dim V() As Double = {R.M1(J), R.M2(J), R.V1(J), R.V2(J), R.N1(J), R.N2(J)}
        For K As Integer = 0 To 5 : Circa(Attese(K), V(K)) : Next
    End Sub

    '============================================================================================
    ' Every member type, an elastic support, two traverses, column-line labels and all
    ' three kinds of load (concentrated member loads given out of order, a fourth one ignored).
    Private Const Telaio As String =
        """TELGEN 5.5"" ""tipi di asta"" 8 11 2  1 3" & vbLf &
        "0 0 100 P1  6 0 000 P2  0 3 000 P1  6 3 000 P2  0 6 000 P1  6 6 000 P2" & vbLf &
        "12 0 1CC 100000 50000 P3  12 3 000 P3   3 4 8 0  5 6 0" & vbLf &
        "SISINT  30000 0.2  R 0.30 0.50 1  R 0.30 0.60 1  R 1.00 0.80 1" & vbLf &
        "W 1 2 3 1.0 3  T 1 3 1  TR 2 4 1 0 0.3  C1 3 5 1  M1 4 6 1 20000  T 3 4 2  P 5 6 2" & vbLf &
        "C2 4 8 2  M2 7 8 1 30000  WR 2 7 3 1.0 3 0.3 0.2  T 5 4 0" & vbLf &
        """carichi"" FO 2 6 7  5 20 0 0  8 0 -30 5" & vbLf &
        "6 0 -15 0 4  6 0 -10 0 1  6 2 0 5 2  6 0 -99 0 5  7 0 -8 0 2  8 0 -12 0 3" & vbLf &
        "6 0 -20  1 0 -30  3 2 0  5 3 0  10 0 -10  4 1 0  9 -2 0"

    <Fact>
    Public Sub StaticoConOgniTipoDiAsta()
        Esegui(Telaio)
        Dim R As RisultatiGen = TelG.Ris(1)
        Circa(-4.3145, R.vx(3)) : Circa(-4.3145, R.vx(8)) : Circa(5.187, R.vx(5))
        Circa(-20.5931, R.vy(1)) : Circa(-0.5862, R.vy(7)) : Circa(1.5436, R.rot(7))
        Forze(R, 1, 23.1566, 37.2608, -61.9355, 36.2717, 13.4305, 13.4305)     ' W
        Forze(R, 5, -78.0, 0.0, 30.5, 21.5, -2.6667, -2.6667)                  ' M1
        Forze(R, 6, -11.5348, -116.9217, 56.6022, -88.3978, 1.3333, -0.6667)   ' T, 3 loads
        Forze(R, 8, -3.6675, 0, 6.6112, -5.3888, 0, 0)                          ' C2
        Forze(R, 10, 77.2523, -87.3108, -61.404, -23.2348, -14.6514, -14.6514) ' WR
        Forze(R, 11, 0, 0, 0, 0, 0, 0)                                          ' section 0
        ' loads sorted by x0, the fourth on member 6 dropped
        Dim C As CarGen = TelG.Car(1)
        Assert.Equal({3, 1.0, 2, 4}, {C.CarAsta(6).nCarConc, C.CarAsta(6).x0(1), C.CarAsta(6).x0(2), C.CarAsta(6).x0(3)})
        Assert.Equal({-10.0, 0, -15}, {C.CarAsta(6).Fy(1), C.CarAsta(6).Fy(2), C.CarAsta(6).Fy(3)})
        Assert.True(HaRiga(TxtEco, "asta 6", "non considerato"))
        ' storey displacements (absolute, relative), spring actions k*v, reactions, no imbalance
        Assert.True(HaRiga(TxtOut, "    2             5.187            9.501"))
        Assert.True(HaRiga(TxtOut, "    1            -4.314           -4.314"))
        Assert.True(HaRiga(TxtOut, "  7           ----       -58.62        77.18"))
        Assert.True(HaRiga(TxtOut, "  1          17.30         ----         ----"))
        Assert.False(HaRiga(TxtOut, "SQUILIBRIO NEI NODI"))
        Assert.False(HaRiga(TxtOut, "squilibrio ="))
        ' framing labels: columns by line and level, beams between lines
        Assert.True(HaRiga(TxtOut, "  4          0.00       0.00       1.50      -1.50      -5.33      -5.33   P 1      2"))
        Assert.True(HaRiga(TxtOut, "  8", "T 2  -3  1"))
        Assert.True(HaRiga(TxtOut, "  7       12.00        0.00       1CC     0  p 3", "1.0000E+05  5.0000E+04"))
    End Sub

    ' Cantilever with a tip load and a fixed beam under q (two members).
    Private Const Mensola As String =
        """TELGEN 5.5"" ""forme chiuse"" 5 3 0  1 2" & vbLf &
        "0 0 111  3 0 000  0 -5 111  3 -5 000  6 -5 111  SISINT  30000 0.2  R 0.30 0.50 1  R 0.30 0.60 1" & vbLf &
        "T 1 2 1  T 3 4 2  T 4 5 2  ""c"" FO 1 0 2  2 0 -10 0  2 0 -20  3 0 -20"

    <Fact>
    Public Sub MensolaETraveIncastrata()
        Esegui(Mensola)
        Dim R As RisultatiGen = TelG.Ris(1), EI As Double = 30000000.0 * 0.003125
        Circa(-10 * 3 ^ 3 / (3 * EI) * 1000, R.vy(2), 0.0005)      ' PL^3/3EI = 0.96 mm
        Circa(-10 * 3 ^ 2 / (2 * EI) * 1000, R.rot(2), 0.0005)     ' PL^2/2EI
        Forze(R, 1, -30, 0, 10, 10, 0, 0)
        Circa(-20 * 6 ^ 4 / (384 * 30000000.0 * 0.0054) * 1000, R.vy(4), 0.0005)  ' wL^4/384EI
        Forze(R, 2, -60, 30, 60, 0, 0, 0)                             ' wL^2/12, wL^2/24
        Assert.True(HaRiga(TxtOut, "  5           0.00       -60.00        60.00"))
        Assert.True(HaRiga(TxtOut, "trascurando la deformazione a taglio"))
    End Sub

    '============================================================================================
    ' With shear deformation the tip moves PL^3/3EI + PL/(G A/chi), G = E/2(1+nu).
    <Fact>
    Public Sub DeformazioneATaglio()
        Esegui(Mensola, DefTag:=True)
        Dim R As RisultatiGen = TelG.Ris(1)
        Circa(-(0.96 + 10 * 3 / (12500000.0 * 0.15 / 1.2) * 1000), R.vy(2), 0.0005)
        Circa(-0.48, R.rot(2), 0.0005)
        Forze(R, 2, -60, 30, 60, 0, 0, 0)
        Assert.True(HaRiga(TxtOut, "tenendo conto della deformazione a taglio"))
        Assert.True(HaRiga(TxtOut, "A/Chi"))
        Assert.True(HaRiga(TxtOut, "  1     T     1   2    R    0.30  0.50   0.1500   0.1250   0.003125"))
    End Sub

    '============================================================================================
    ' MV, MNV1 (N from tension to compression), N1 and N2 domains on the portal.
    Private Const Domini As String =
        """TELGEN 5.5"" ""domini"" 4 3 1  1 2 NRES 4" & vbLf &
        "0 0 111  6 0 111  0 3 000  6 3 000  3 4 0  SISINT  30000 0.2  R 0.30 0.50 1  R 0.30 0.60 1" & vbLf &
        "MV 50 60 40 0.02 0.03   MNV1 3  100 20 0.02  0 60 0.02  -500 100 0.01  50" & vbLf &
        "N1 100 200   N2 100 120 200 250" & vbLf &
        "T 1 3 1 2 2  T 2 4 1 1 3  T 3 4 2 1 4" & vbLf &
        """c"" FO 1 1 1  3 10 0 0  3 0 -10 0 3  3 0 -20"

    <Fact>
    Public Sub DominiEVerifiche()
        Esegui(Domini)
        Dim R As RisultatiGen = TelG.Ris(1)
        ' column 1, MNV1 at N = -62.91: MRd = 60 + 40 * 62.91 / 500
        Circa(14.84 / 65.033, R.M1chk(1), 0.001) : Circa(40.86 / 65.033, R.M2chk(1), 0.001)
        Circa(18.57 / 50, R.V1chk(1), 0.001) : Assert.Equal(-1.0F, R.N1chk(1))
        Circa(32.29 / 50, R.M1chk(2), 0.001) : Circa(28.57 / 40, R.V1chk(2), 0.001)  ' MV, M < 0
        Circa(67.09 / 200, R.N2chk(2), 0.001) : Assert.Equal(-1.0F, R.M2chk(2))      ' N1 compression
        Circa(62.91 / 40, R.V1chk(3), 0.001) : Assert.Equal(0.0F, R.N2chk(3))        ' N2, N = 0
        Assert.True(HaRiga(TxtOut, "  1         14.84  0.228      -40.86  0.628      -18.57  0.371"))
        Assert.True(HaRiga(TxtOut, "  3        -40.86  0.817      -53.41   ---        62.91  1.573"))
        Assert.True(HaRiga(TxtOut, "  2     MNV1     var     var    50.0"))
        Assert.True(HaRiga(TxtEco, "--- rot corda U = 0.01"))
    End Sub

    ' The rules the checks rest on: the MNV1 table is interpolated in N and is 9999 outside it,
    ' MV with zero resistances leaves the end unchecked, before 5.5 MV has no chord rotations.
    <Fact>
    Public Sub RegoleDeiDomini()
        Carica("MV 0 0 0  MNV1 2  10 5 0.01  -10 15 0.02  7  MV 40 30 20", "TELGEN", "5.1")
        Dim D(3) As DatiResistenza, Er As Integer
        InputDatiDomini(TxtInp, TxtEco, "5.1", 3, D, Er)
        Assert.Equal(0, Er)
        Assert.Equal({40.0, 30, 20, 1, 1}, D(3).Dati)
        Dim Dom(2, 2) As Integer, R1() As Resistenza = Nothing, R2() As Resistenza = Nothing
        Dom(1, 1) = 2 : Dom(1, 2) = 1 : Dom(2, 1) = 3
        AssegnaDomini(2, Dom, D, R1, R2)
        Assert.Equal({-10.0, 10}, {R1(1).DatiMN(0, 1), R1(1).DatiMN(0, 2)})
        Assert.Equal({0.02, 0.01}, R1(1).RotCorU.Skip(1))
        Dim M, V, N As Single, No As Boolean
        Verifica_SezGen(-5, 3.5, 0, R1(1), M, V, N, No)                ' MRd(0) = 10
        Assert.Equal({0.5F, 0.5F, -1.0F}, {M, V, N}) : Assert.False(No)
        Verifica_SezGen(5, 0, 10, R1(1), M, V, N, No) : Circa(1.0, M, 0.00001)
        Verifica_SezGen(5, 0, 10.5, R1(1), M, V, N, No) : Assert.Equal(9999.0F, M) : Assert.True(No)
        Verifica_SezGen(100, 100, 0, R2(1), M, V, N, No)               ' MV 0 0 0: no check
        Assert.Equal({-1.0F, -1.0F}, {M, V}) : Assert.False(R2(1).ChkM)
        Verifica_SezGen(-20, 0, 0, R1(2), M, V, N, No) : Circa(0.5, M, 0.00001)       ' MRd- = 40
        Verifica_SezGen(15, 0, 0, R1(2), M, V, N, No) : Circa(0.5, M, 0.00001)        ' MRd+ = 30
        Assert.False(R2(2).ChkM Or R2(2).ChkV Or R2(2).ChkN)                         ' domain 0
    End Sub

    '============================================================================================
    ' Two modes against the eigenproblem of the condensed stiffness, SRSS, CQC, -outmod.
    <Fact>
    Public Sub AnalisiModaleSRSSeCQC()
        Esegui(DuePiani)
        Dim F As FormaModale = TelG.FMod(1), R As RisultatiGen = TelG.Ris(1)
        Circa(0.23852, F.T(1), 0.00001) : Circa(0.0805, F.T(2), 0.00001)
        Circa(0.89268, F.MasMod(1), 0.00001) : Circa(0.10732, F.MasMod(2), 0.00001)
        Circa(6.68088, F.Part(1), 0.0001) : Circa(0.625, F.Beta(1), 0.00001) : Circa(0.45125, F.Beta(2), 0.00001)
        Circa(117.7132, F.FX(1, 1), 0.001) : Circa(-24.0606, F.FX(2, 2), 0.001)
        Forze(F.RMod(1), 1, -254.64, 155.86, 136.83, 136.83, 129.93, 129.93)
        Forze(F.RMod(2), 3, 20.62, -15.47, -12.03, -12.03, -5.16, -5.16)
        Forze(R, 1, -255.23, 156.93, 137.35, 137.35, 130.06, 130.06)      ' SRSS
        Circa(5.601, R.SpRe(2) * 1000, 0.001)
        Assert.True(HaRiga(TxtOut, "Sovrapposizione modale effettuata col metodo SRSS"))
        Assert.True(HaRiga(TxtOut, "massa modale =  10.73 % della massa totale"))

        Esegui(DuePiani, CQC:=True, OutMod:=0.2)
        F = TelG.FMod(1) : R = TelG.Ris(1)
        Circa(0.0066289, F.Rgrec(1, 2), 0.0000001) : Circa(0.05, F.zita, 0)
        Forze(R, 1, -255.34, 157.05, 137.42, 137.42, 130.02, 130.02)      ' CQC
        Forze(R, 3, -97.57, 139.19, 78.82, 78.82, 46.4, 46.4)
        Assert.True(HaRiga(TxtOut, "coefficienti =  1.000  0.007"))
        Assert.Equal(1, TxtOut.a.Count(Function(S) S = "Spostamenti e caratteristiche di sollecitazione presi in considerazione ma non stampati"))
        Assert.Equal(2, TxtOut.a.Count(Function(S) S = "SPOSTAMENTI E ROTAZIONI DEI NODI"))
    End Sub

    '============================================================================================
    ' Imposed displacements and the one-storey period: an imposed 1 mm gives the storey
    ' stiffness k, and the modal case of the same frame has T = 2 pi sqrt(m/k).
    <Fact>
    Public Sub SpostamentiImpostiEPeriodo()
        Esegui(Portale & """sp"" SP 1" & vbLf & """mo"" MO 1 20  1 3  0 0.25  0.5 0.625  2 0.156")
        Dim R As RisultatiGen = TelG.Ris(1), K As Double = R.ForPia(1) * 1000
        Circa(55928.65, K, 0.05)
        Circa(1.0, R.vx(4), 0.0001) : Circa(0.0078, R.vy(3), 0.0001) : Circa(-0.2192, R.rot(3), 0.0001)
        Forze(R, 1, -48.7977, 35.0953, 27.9643, 27.9643, 11.6984, 11.6984)
        Forze(R, 3, 35.0953, -35.0953, -11.6984, -11.6984, 0, 0)
        Assert.True(HaRiga(TxtOut, "SPOSTAMENTI IMPOSTI AI TRAVERSI"))
        Assert.True(HaRiga(TxtOut, "squilibrio =   -55.93 kN"))
        Circa(2 * Math.PI * Math.Sqrt(20 / K), TelG.FMod(2).T(1), 0.000001)
        Circa(0.25 + 0.375 * TelG.FMod(2).T(1) / 0.5, TelG.FMod(2).Beta(1), 0.000001)
        Circa(20 * 0.3391 * 9.81 / K * 1000, TelG.Ris(2).vx(3), 0.002)
    End Sub

    '============================================================================================
    ' Format 5.1 (optional load titles, M=n modal record) and 3.0 (one E, no materials,
    ' generic section without label) give the results of the current format.
    <Fact>
    Public Sub FormatiFinoAlla51()
        Const Geom As String = "4 3 1  1 2  0 0 111  6 0 111  0 3 000  6 3 000  3 4 0  SISINT  30000 0.2" & vbLf &
            "R 0.30 0.50 1  R 0.30 0.60 1  T 1 3 1  T 2 4 1  T 3 4 2" & vbLf
        Esegui("""TELGEN 5.1"" ""v51"" " & Geom & """carichi"" 1 1  3 10 0 0  3 0 -20" & vbLf &
               "M=1 0 0  20  1 3  0 0.25  0.5 0.625  2 0.156" & vbLf & "1 0  4 0 -10 0", "5.1")
        Assert.Equal(3, TelG.nCar)
        Assert.Equal({"carichi", "", ""}, TelG.IntestCar.Skip(1))
        Assert.Equal({1S, 2S, 1S}, {TelG.Car(1).TipoAna, TelG.Car(2).TipoAna, TelG.Car(3).TipoAna})
        Forze(TelG.Ris(1), 1, 12.22, -35.62, -15.95, -15.95, -57.91, -57.91)
        Circa(0.11882, TelG.FMod(2).T(1), 0.00001)
        Circa(-0.0067, TelG.Ris(3).vy(4), 0.0001)
        Assert.True(HaRiga(TxtEco, "richiesta di analisi modale: ""M=1"""))

        Esegui("""TELGEN 3.0"" ""v30"" 4 3 1  2  0 0 111  6 0 111  0 3 000  6 3 000  3 4 0  SISINT  30000" & vbLf &
               "R 0.30 0.50  G 0.18 0.15 0.0054  T 1 3 1  T 2 4 1  T 3 4 2" & vbLf & "1 1  3 10 0 0  3 0 -20", "3.0", DefTag:=True)
        Assert.Equal({1, 1}, SezCorr.Mat.Skip(1))
        Circa(13500000.0, TelG.Gasta(3), 0.001)                  ' G = 0.45 E
        Assert.True(HaRiga(TxtOut, "Modulo di elasticita' normale =     30000 N/mm2"))
        Circa(0.189, TelG.Ris(1).vx(3), 0.0005)                  ' numpy, shear area 0.125 and 0.15
        Circa(-0.388, TelG.Ris(1).rot(3), 0.0005)
    End Sub

    '============================================================================================
    ' The echo of each datum and the tables the start writes (.ast, .spn, .spo).
    <Fact>
    Public Sub EcoETabelle()
        Esegui(Portale & """fo"" FO 1 0 1  3 10 0 0  3 0 -20" & vbLf & """sp"" SP 1" & vbLf & """v"" FO 1 0 0  4 0 -10 0")
        Assert.True(HaRiga(TxtEco, "'--- nodo 3   x = 0   y = 3   vincolo 000"))
        Assert.True(HaRiga(TxtEco, "'--- traverso orizzontale inestensibile 1 :   3 4"))
        Assert.True(HaRiga(TxtEco, "'--- asta 3   tipo asta ""T""  - estremi:   3 4    tipo di sezione 2"))
        Assert.True(HaRiga(TxtEco, "'---    asta 3   px = 0   py = -20"))
        Assert.True(HaRiga(TxtEco, "'--- traverso 1   spostamento imposto = 1"))
        Assert.Equal("'---    nodo 4   Fx = 0   Fy = -10   M = 0", TxtEco.a(TxtEco.NumRighe))
        ResetTesto(TxtAST) : ResetTesto(TxtSPN) : ResetTesto(TxtSPO)
        OutputExcel_Aste(TxtAST, True, 0, TelG, SezCorr)
        OutputExcel_SpoNod(TxtSPN, True, 0, TelG)
        OutputExcel_SpoTrav(TxtSPO, True, 0, TelG)
        Assert.Equal(1 + 3 * 6, TxtAST.NumRighe)
        Assert.True(HaRiga(TxtAST, "Asta      Estr.1      Estr.2", "CondCar  1  CondCar  2  CondCar  3"))
        Assert.True(HaRiga(TxtAST, "   1           1           3          M1      12.225     -48.798"))
        Assert.Equal(1 + 4 * 3, TxtSPN.NumRighe)
        Assert.True(HaRiga(TxtSPN, "   3          vx       0.179       1.000"))
        Assert.True(HaRiga(TxtSPO, "Traverso", "CondCar  3"))
        Assert.True(HaRiga(TxtSPO, "   1                   0.179       1.000"))
    End Sub
    '============================================================================================
    ' A traverse holding a node fixed in x has no unknown: the report numbers the free traverses
    ' by their unknown, as the node table does (2 traverses, Ntr = 1).
    <Fact>
    Public Sub TraversoConNodoFissoInX()
        Esegui(Split(DuePiani, """sisma""")(0).Replace("6 3 000", "6 3 100") & """o"" FO 1 0 1  5 10 0 0  5 0 -20")
        Assert.Equal(1, TelG.Ntr)
        Dim R As RisultatiGen = TelG.Ris(1)
        Circa(0, R.vx(3)) : Circa(0, R.vx(4)) : Circa(0.229, R.vx(5)) : Circa(15.06, R.M1(1))
        Assert.True(HaRiga(TxtOut, "    1             0.229            0.229"))
        Assert.True(HaRiga(TxtOut, "    1        5      13.65     6     -13.65"))
    End Sub
    ' A labile frame (hinged columns, no lateral stiffness: a zero pivot in KTT) stops the
    ' calculation with ER and leaves no results to print.
    <Fact>
    Public Sub SchemaLabileFermaIlCalcolo()
        Dim Er As Boolean
        Carica(Portale.Replace("T 1 3 1  T 2 4 1", "P 1 3 1  P 2 4 1") & """o"" FO 1 0 0  3 10 0 0")
        LeggiDatiGen(Er) : Assert.False(Er)
        EseguiCalcoloGen(TelG, Er)
        Assert.True(Er)
        Assert.Null(TelG.Ris)
    End Sub
End Class
