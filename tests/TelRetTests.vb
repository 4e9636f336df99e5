' TELRET data files run as the start runs them: LeggiDatiRet -> EseguiCalcoloGen -> ConvRisultatiRet -> StampaRet.
' Reference numbers: the same frames written as TELGEN files give the same values, and a numpy
' stiffness solver (rigid ends as stiff members, Winkler soil as 400 springs per span) agrees.
Public Class TelRetTests

    ' 3 lines (pillars 11 12 13), 2 floors 3 m and 4 m, spans 5 and 6 m; columns 30x50, beams 30x60.
    Private Const Telaio As String =
        """TELRET 5.5"" ""telaio"" 3 2  1 2  0 0  11 12 13  3 4  5 6  SISINT  30000 0.2" & vbLf &
        "R 0.3 0.5 1  R 0.3 0.6 1" & vbLf &
        "2 2  1 1 1" & vbLf & "2 2  1 1 1" & vbLf

    ' Winkler soil (B 1.2 m, K 30 N/cm3) with overhangs 1 and 0.8 m, rigid ends everywhere
    ' (TraRig = 2), heights per line (floor 2: 3 3.2 3, floor 1: 4 4 4.5), beam 12-13 of floor 2
    ' absent, so column 13 of floor 2 is a cantilever; every load flag on.
    Private Const Winkler As String =
        """TELRET 5.5"" ""winkler"" 3 2  1 3  1 2  11 12 13  VAR 3 3.2 3  4 4 4.5  1 5 6 0.8  SISINT  30000 0.2" & vbLf &
        "R 0.3 0.5 1  R 0.3 0.6 1  R 0.8 1.0 1" & vbLf &
        "2 0.15 0.2  0 0 0   1 0 0.3  1 0 0.3  1 0 0.3" & vbLf &
        "2 0.15 0.25  2 0.25 0.15   1 0.5 0.3  1 0.5 0.3  1 0.5 0.3" & vbLf &
        "3 1.2 30 0 0  3 1.2 30 0.15 0.25  3 1.2 30 0.25 0.15  3 1.2 30 0 0" & vbLf &
        """carichi"" FO  1 1 1 1  -20 0 -25 -35  -10 -5 -8 -4" & vbLf &
        "0 5 0  0 0 -3  0 0 0 0 7   -10 0 -15  0 -12 0  -6 0 0 0 -9   20 10"

    Private Const Spettro As String = "1 4  0 0.25  0.15 0.625  0.5 0.625  2 0.156"

    ' Runs the program's steps on a data text, with the switches set after Carica as the start sets them.
    Private Shared Sub Esegui(ByVal Dati As String, Optional ByVal DefEst As Boolean = False, Optional ByVal CQC As Boolean = False, Optional ByVal CalcRig As Boolean = False)
        Dim Er As Boolean
        Carica(Dati, "TELRET", Mid(Dati, 9, 3))
        Info.DefEst = DefEst : Info.SovrCQC = CQC : Info.CalcRig = CalcRig
        TelRet.LeggiDatiRet(Er)
        Assert.False(Er)
        TelGen.EseguiCalcoloGen(TelG, Er)
        Assert.False(Er)
        TelRet.ConvRisultatiRet(TelG, TelR)
        TelRet.StampaRet(TxtOut, TelG, TelR)
    End Sub

    <Fact>
    Public Sub StaticoSuSuoloAllaWinklerConTrattiRigidi()
        Esegui(Winkler)
        Dim R As RisultatiRet = TelR.Ris(1)
        ' the converted frame keeps the rigid ends in the load terms and in the member forces too
        Assert.True(TelG.TraRig)
        Assert.Equal(1.428, R.SpAs(2) * 1000, 3) : Assert.Equal(0.6, R.SpAs(1) * 1000, 3)
        Assert.Equal({-1.126, -1.139, -1.235}, {Math.Round(R.vy(0, 0), 3), Math.Round(R.vy(1, 0), 3), Math.Round(R.vy(1, 2), 3)})
        ' columns (foot, top, shear, axial force) and beams (left, right) at the nodes
        Assert.Equal({-15.41, 1.3, 4.18, -91.06}, {Math.Round(R.MP(1, 1), 2), Math.Round(R.MT(1, 1), 2), Math.Round(R.VR(1, 1), 2), Math.Round(R.SN(1, 1), 2)})
        Assert.Equal({0.04, -120.2, -108.6, -73.39}, {Math.Round(R.MS(1, 1), 2), Math.Round(R.MD(1, 1), 2), Math.Round(R.MS(2, 1), 2), Math.Round(R.MD(2, 1), 2)})
        ' the cantilever column carries only its top load
        Assert.Equal({0.0, -15}, {Math.Round(R.MP(3, 2), 6), Math.Round(R.SN(3, 2), 6)})
        ' foundation beams: the soil under the rigid ends is counted
        Assert.Equal({24.74, 158.43, -66.3, 124.42}, {Math.Round(R.MFS(1), 2), Math.Round(R.MFD(1), 2), Math.Round(R.VFS(1), 2), Math.Round(R.VFD(1), 2)})
        Assert.Equal({-6.0, 9.0}, {Math.Round(R.VFS(0), 2), Math.Round(R.VFD(3), 2)})
        Assert.True(HaRiga(TxtOut, "piano     pil.  11  pil.  12  pil.  13"))
        Assert.True(HaRiga(TxtOut, " fond. sbalzo des.", "-9.00", "7.00"))
        Assert.True(HaRiga(TxtOut, "    2     11-12", "-9.89", "-49.53", "42.08", "-57.92"))
        Assert.False(HaRiga(TxtOut, "    2     12-13"))
        Assert.False(HaRiga(TxtOut, "SQUILIBRIO NEI NODI"))
        Assert.True(HaRiga(TxtOut, "- tenendo conto della deformazione estensionale delle aste"))
    End Sub

    ' Periods, shapes and modal masses as the numpy eigen-solution of the condensed stiffness
    ' with masses 40 t (floor 1) and 30 t (floor 2); CQC coefficient 8z^2(1+r)r^1.5/((1-r^2)^2+4z^2r(1+r)^2).
    <Fact>
    Public Sub ModaleSRSSeCQC()
        Dim Dati As String = Telaio & """sisma"" MO 2  30 40  " & Spettro
        Esegui(Dati, DefEst:=True)
        Dim Fm As FormaModaleRet = TelR.FMod(1)
        Assert.Equal(0.294262, Fm.T(1), 5) : Assert.Equal(0.085233, Fm.T(2), 5)
        Assert.Equal(0.965696, Fm.MasMod(1), 5)
        Assert.Equal(0.143017 / 0.098283, Fm.EigVet(2, 1) / Fm.EigVet(1, 1), 3)
        ' mode 1 on the plateau: d = phi * Gamma * 0.625 g / omega^2
        Assert.Equal(15.813, Fm.Rmod(1).SpAs(2) * 1000, 3)
        Dim D1 As Double = Fm.Rmod(1).SpRe(2), D2 As Double = Fm.Rmod(2).SpRe(2)
        Assert.Equal(Math.Sqrt(D1 * D1 + D2 * D2), TelR.Ris(1).SpRe(2), 9)
        Assert.True(HaRiga(TxtOut, "Sovrapposizione modale effettuata col metodo SRSS"))
        Assert.True(HaRiga(TxtOut, "    2     11-12", "115.21", "-99.22"))
        Esegui(Dati, DefEst:=True, CQC:=True)
        Fm = TelR.FMod(1)
        Dim Rr As Double = Fm.Omega(1) / Fm.Omega(2), Z As Double = 0.05
        Dim Rho As Double = 8 * Z * Z * (1 + Rr) * Rr ^ 1.5 / ((1 - Rr * Rr) ^ 2 + 4 * Z * Z * Rr * (1 + Rr) ^ 2)
        Assert.Equal(Math.Sqrt(D1 * D1 + D2 * D2 + 2 * Rho * D1 * D2), TelR.Ris(1).SpRe(2), 9)
        Assert.True(HaRiga(TxtOut, "coefficienti =  1.000  0.005"))
        Assert.True(HaRiga(TxtOut, "    2", "15.813", "4.954"))
    End Sub

    ' Inextensible columns (the default): each mode's N is rebuilt from its restraint actions, and
    ' the envelope combines those N as every other value (SRSS, or CQC), with the principal mode's sign.
    <Fact>
    Public Sub ModaleSforzoNormaleDeiPilastriInestensibili()
        For Each CQC As Boolean In {False, True}
            Esegui(Telaio & """sisma"" MO 2  30 40  " & Spettro, CQC:=CQC)
            Dim Fm As FormaModaleRet = TelR.FMod(1)
            Dim N1 As Double = Fm.Rmod(1).SN(1, 1), N2 As Double = Fm.Rmod(2).SN(1, 1)
            Dim Rho As Double = If(CQC, Fm.Rgrec(1, 2), 0)
            Assert.Equal(Math.Sign(N1) * Math.Sqrt(N1 * N1 + N2 * N2 + 2 * Rho * N1 * N2), TelR.Ris(1).SN(1, 1), 6)
        Next
    End Sub

    ' First hinge where vertical + lambda * lateral moments reach MRd (numpy): column 12 foot
    ' (bar 6, end 1) at Vb = 253.16 kN; the stiffness of the elastic branch is 24.448 kN/mm.
    <Fact>
    Public Sub PushoverConDominiDopoUnCarico()
        Dim Verticali As String = "1 0 0 0  -20 -30 -25 -35" & vbLf
        Dim Telaio As String = """TELRET 5.5"" ""po"" 3 2  1 2 NRES 2  0 0  11 12 13  3 4  5 6  SISINT  30000 0.2" & vbLf &
               "R 0.3 0.5 1  R 0.3 0.6 1  MV 200 200 400 0.03 0.03  MV 250 200 400 0.03 0.03" & vbLf &
               "2 2 2  2 2 2  1 1 1  1 1 1  1 1 1" & vbLf & "2 2 2  2 2 2  1 1 1  1 1 1  1 1 1" & vbLf
        Dim Spinta As String = """spinta"" PO  1 1  0 1 0 11  30 40  3 0.2 2.5 0.4 B T1 0 5 0 0  " & Verticali & "2 1" & vbLf
        ' the pushover may also come before the load cases
        Esegui(Telaio & Spinta & """verticali"" FO " & Verticali, DefEst:=True)
        Assert.Equal(253.16, TelG.PO(1).Vb(11), 2)
        Esegui(Telaio & """verticali"" FO " & Verticali & Spinta, DefEst:=True)
        Dim P As Pushover = TelG.PO(1)
        ' reference node: the first node of the top traverse
        Assert.Equal(9S, P.NodoTop)
        Assert.Equal(-0.165, P.Dt(0), 3)
        Assert.Equal(24.448, P.Vb(1) / (P.Dt(1) - P.Dt(0)), 3)
        Assert.Equal({253.16, 10.191}, {Math.Round(P.Vb(11), 2), Math.Round(P.Dt(11), 3)})
        Assert.True(HaRiga(TxtOut, "  11 ", "253.16", "10.191", "cer    6-1"))
        Assert.True(HaRiga(TxtOut, "    2     11-12", "-27.62  0.110", "-58.03  0.232"))
        Assert.True(HaRiga(TxtOut, "      2             2.00"))
        Dim T(1) As Testo
        ProCom.OutputExcel_SpoTravPO(T, True, 0, TelG)
        Assert.True(HaRiga(T(1), "2", "SpAs", "-0.165", "0.835"))
    End Sub

    ' Default: columns inextensible on a fixed base (floor nodes held vertically, N rebuilt from
    ' the restraint actions, checked against numpy with the floors held); -defest: plain frame.
    <Fact>
    Public Sub DeformazioneEstensionaleDeiPilastriERigidezze()
        Dim Dati As String = Telaio & """carichi"" FO  1 1 1 1  -20 -30 -25 -35  0 5 0 0 0 -3  -10 0 -15 0 -12 0  20 10"
        Esegui(Dati, CalcRig:=True)
        Dim R As RisultatiRet = TelR.Ris(1)
        Assert.Equal({0.0, -0.175}, {R.vy(2, 1), Math.Round(R.rot(2, 1), 3)})
        Assert.Equal({-349.59, -155.57, -48.52}, {Math.Round(R.SN(2, 1), 2), Math.Round(R.SN(2, 2), 2), Math.Round(R.SN(1, 2), 2)})
        Assert.Equal({-13.61, -71.02}, {Math.Round(R.MS(1, 2), 2), Math.Round(R.MD(1, 2), 2)})
        Assert.True(HaRiga(TxtEco, "'--- deformazione estensionale dei pilastri: trascurata"))
        Assert.True(HaRiga(TxtOut, "- trascurando la deformazione estensionale dei pilastri"))
        ' storey stiffness = storey shear / drift
        Assert.True(HaRiga(TxtOut, "  2       20.00       20.00      0.9996      0.2721       73.5079"))
        Assert.Equal(73.5079, R.RigTrasl(1, 2) + R.RigTrasl(2, 2) + R.RigTrasl(3, 2), 3)
        Esegui(Dati, DefEst:=True)
        R = TelR.Ris(1)
        Assert.Equal({-0.305, -342.66, -17.76}, {Math.Round(R.vy(2, 1), 3), Math.Round(R.SN(2, 1), 2), Math.Round(R.MS(1, 2), 2)})
        Assert.True(HaRiga(TxtEco, "'--- deformazione estensionale dei pilastri: considerata"))
        Assert.False(HaRiga(TxtOut, "Rigidezza del telaio a ciascun piano"))
    End Sub

    ' Version 5.1: no FO/MO keyword, a 4th flag above 1 is the number of modes, the load title is
    ' optional (the modal block has none); results equal those of the 5.5 keywords.
    <Fact>
    Public Sub FileVersione51()
        Esegui(Replace(Telaio, "5.5", "5.1") & """carichi"" 1 0 0 1  -20 -30 -25 -35  20 10" & vbLf & "0 0 0 2  30 40  " & Spettro)
        Assert.Equal({1S, 2S}, {TelR.Car(1).TipoAna, TelR.Car(2).TipoAna})
        Assert.Equal({"carichi", ""}, {TelR.IntestCar(1), TelR.IntestCar(2)})
        Assert.Equal(2, TelR.Car(2).nMod)
        Dim SN As Double = TelR.Ris(1).SN(2, 1), T1 As Double = TelR.FMod(2).T(1)
        ' numpy with the floors held vertically: T1 = 0.29340 s
        Assert.Equal(0.2934, T1, 4)
        Esegui(Telaio & """carichi"" FO 1 0 0 1  -20 -30 -25 -35  20 10" & vbLf & """s"" MO 2  30 40  " & Spettro)
        Assert.Equal(TelR.Ris(1).SN(2, 1), SN, 9)
        Assert.Equal(TelR.FMod(2).T(1), T1, 9)
        ' the modal case may also be marked as in TELGEN 5.1, "M=2"
        Esegui(Replace(Telaio, "5.5", "5.1") & """carichi"" 1 0 0 1  -20 -30 -25 -35  20 10" & vbLf & "0 0 0 M=2  30 40  " & Spettro)
        Assert.Equal(TelR.FMod(2).T(1), T1, 9)
    End Sub

    ' The tables the start writes for TELRET, and the echo of the data read.
    <Fact>
    Public Sub TabelleEdEco()
        Esegui(Winkler)
        Dim PIL, TRA, RIG, SPO As Testo
        ProCom.OutputExcel_Pilastri(PIL, True, 0, TelR, SezCorr)
        ProCom.OutputExcel_Travi(TRA, True, 0, TelR, SezCorr)
        ProCom.OutputExcel_TraviFon(TRA, False, 0, TelR, SezCorr)
        ProCom.OutputExcel_Rigidezze(RIG, True, 0, TelR, SezCorr)
        ProCom.OutputExcel_SpoTrav(SPO, True, 0, TelG)
        Assert.True(HaRiga(PIL, "Pilastro", "Piano", "CondCar  1"))
        Assert.True(HaRiga(PIL, "11", "1", "Minf", "-15.405"))
        Assert.True(HaRiga(PIL, "13", "2", "N", "-15.000"))
        ' beams, the absent one skipped, then the foundation beams on floor 0 (0 = overhang end)
        Assert.False(HaRiga(TRA, "12          13           2"))
        Assert.True(HaRiga(TRA, "12          13           1        Msin", "-108.59"))
        Assert.True(HaRiga(TRA, "11          12           0        Vsin", "-66.30"))
        Assert.True(HaRiga(TRA, "0          11           0        Vsin", "-6.000"))
        Assert.True(HaRiga(TRA, "13           0           0        Mdes", "7.000"))
        Assert.True(HaRiga(RIG, "11", "2", "Rigid"))
        Assert.True(HaRiga(SPO, "2", "1.428"))
        Assert.True(HaRiga(TxtEco, "'--- travi di fondazione su suolo alla Winkler: si"))
        Assert.True(HaRiga(TxtEco, "'--- tratti rigidi: travi, pilastri e travi di fondazione"))
        Assert.True(HaRiga(TxtEco, "'--- piano 1   ritto 3   altezza = 4.5"))
        Assert.True(HaRiga(TxtEco, "'---    asta su suolo alla Winkler    B = 1.2   K = 30"))
        Assert.True(HaRiga(TxtEco, "'---    trave di fondazione sbalzo des.   q = -4"))
        Assert.True(HaRiga(TxtEco, "'---    fondazione  sbalzo des.   Fy = -9"))
    End Sub

    ' A floor whose middle beam is absent holds two traverses, numbered left to right, and the
    ' storey forces are read from the highest traverse down. Two equal portals (h 4, L 6, k = 2/3),
    ' only the right one loaded: closed form M top = Hh/2 * 3k/(6k+1) = 8, foot 12,
    ' d = Hh^3/(12 E Ic) * (3k+2)/(6k+1) = 0.4551 mm.
    <Fact>
    Public Sub DueTraversiSulloStessoPiano()
        Esegui("""TELRET 5.5"" ""portali"" 4 1  1 1  0 0  1 2 3 4  4  6 5 6  SISINT  30000 0.2  R 0.3 0.5 1" & vbLf &
               "1 0 1   1 1 1 1" & vbLf & """h"" FO 0 0 0 1  10 0")
        Assert.Equal(2S, TelG.Traversi)
        Assert.Equal({0, 7, 8, 0, 9, 10, 0}, TelG.NI.Take(7))
        Assert.Equal(10.0, TelG.Car(1).F(9, 1))
        Dim R As RisultatiRet = TelR.Ris(1)
        Assert.Equal({0.0, 0.4551}, {Math.Round(R.SpAs(1) * 1000, 4), Math.Round(R.SpAs(2) * 1000, 4)})
        Assert.Equal({8.0, -12, 5, 0}, {Math.Round(R.MT(3, 1), 6), Math.Round(R.MP(3, 1), 6), Math.Round(R.VR(4, 1), 6), Math.Round(R.MT(1, 1), 6)})
        ' not one traverse per floor: only absolute displacements
        Assert.True(HaRiga(TxtOut, "    2             0.455         "))
    End Sub
End Class
