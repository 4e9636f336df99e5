' Reading and conversion of rectangular frames (TELRET) into the general frame, and the way back.
Public Class ProRetTests

    ' 3 column lines (pillars 11 12 13), 2 floors (top storey 3 m, ground storey 4 m), spans 5 and
    ' 6 m, fixed base, inextensible columns (no -defest). Section 2 is null (A = I = 0), section 3 a
    ' link (I = 0). Floor 2: beam 11-12, null beam 12-13, column 13 null, so node (3,2) is isolated.
    Private Const Telaio As String =
        """TELRET 5.5"" ""prova"" 3 2  1 3  0 0  11 12 13  3 4  5 6  SISINT  30000 0.2" & vbLf &
        "R 0.3 0.5 1   G 0 0 0 nulla 1   G 0.1 0.08 0 biella 1" & vbLf &
        "1 2  1 1 2   1 1  1 3 1" & vbLf &
        """carichi"" FO  1 0 1 1  -10 0 -20 -30  0 -5 0 0 0 -7  8 4" & vbLf &
        """vuoto"" FO  0 0 0 0"

    Private Shared Function Leggi(ByVal Dati As String) As Boolean
        Dim Er As Boolean
        Carica(Dati, "TELRET")
        TelRet.LeggiDatiRet(Er)
        Return Er
    End Function

    <Fact>
    Public Sub ConversioneBaseFissaEPilastriInestensibili()
        Assert.False(Leggi(Telaio))
        ' ContrRitti accepts the column over the link: a link is not a null member
        Assert.False(ProRet.SezioneNulla(3, SezCorr.A, SezCorr.I))
        Assert.True(ProRet.SezioneNulla(2, SezCorr.A, SezCorr.I))
        Assert.True(ProRet.SezioneNulla(0, SezCorr.A, SezCorr.I))
        Dim G As TelaioGen = TelCorr
        Assert.Equal({11S, 14S, 2S}, {G.Nodi, G.Aste, G.Traversi})
        ' foundation row 1..5 (overhang ends 1 m out), floor 1 = 6..8 at y = 4, floor 2 = 9..11 at y = 7
        Assert.Equal({0, -1.0, 0, 5, 11, 12, 0, 5, 11, 0, 5, 11}, G.X)
        Assert.Equal({0, 0.0, 0, 0, 0, 0, 4, 4, 4, 7, 7, 7}, G.Y)
        Assert.Equal({Nothing, "111", "111", "111", "111", "111", "010", "010", "010", "010", "010", "111"}, G.V)
        ' bars: 4 dummy foundation bars, then per storey columns and beams
        Dim E1 = Enumerable.Range(1, 14).Select(Function(B) G.Estr(B, 1)).ToArray()
        Dim E2 = Enumerable.Range(1, 14).Select(Function(B) G.Estr(B, 2)).ToArray()
        Assert.Equal({1, 2, 3, 4, 2, 3, 4, 6, 7, 6, 7, 8, 9, 10}, E1)
        Assert.Equal({2, 3, 4, 5, 6, 7, 8, 7, 8, 9, 10, 11, 10, 11}, E2)
        Assert.Equal({0, 0, 0, 0, 0, 1, 3, 1, 1, 1, 1, 1, 0, 1, 0}, G.NT)
        Assert.Equal({"W", "W", "W", "W", "T", "T", "T", "T", "T", "T", "T", "T", "T", "T"}, G.TipoAsta.Skip(1))
        ' traverses bottom-up: 6 7 8 | 9 10, the isolated node is left out
        Assert.Equal({0, 6, 7, 8, 0, 9, 10, 0, 0, 0, 0, 0, 0, 0, 0}, G.NI)
        Assert.Equal({0, 6, 9, 0}, G.NodTrav)
        ' loads: q on beams 13, 8, 9; Fy on nodes 10 and 8; FX of traverse 2 on node 9, of 1 on node 6
        Dim C As CarGen = G.Car(1)
        Assert.Equal({-20.0, -30, -10}, {C.P(8, 2), C.P(9, 2), C.P(13, 2)})
        Assert.Equal(-10.0, C.CarAsta(13).Py)
        Assert.Equal(0.0, Enumerable.Range(1, 14).Sum(Function(B) Math.Abs(C.P(B, 1))))
        Assert.Equal({4.0, 8, -5, -7}, {C.F(6, 1), C.F(9, 1), C.F(10, 2), C.F(8, 2)})
        Assert.Equal(4.0 + 8 + 5 + 7, Enumerable.Range(1, 11).Sum(Function(Nd) Math.Abs(C.F(Nd, 1)) + Math.Abs(C.F(Nd, 2)) + Math.Abs(C.F(Nd, 3))))
        Assert.Equal(1S, C.TipoAna)
        ' a case with no load keeps QN = QA = 0, so it is not solved
        Assert.Equal({0, 0}, {G.Car(2).QN, G.Car(2).QA})
        Assert.True(HaRiga(TxtOut, "  2", "11-12", "-10.00"))
        Assert.True(HaRiga(TxtOut, "nessun carico definito"))
    End Sub

    ' 2 lines, 1 floor, per-line heights, Winkler foundation with a 1 m left overhang and no right
    ' one (length 0), rigid ends everywhere (TraRig = 2); on Winkler soil the columns stay extensible.
    <Fact>
    Public Sub ConversioneSuSuoloAllaWinkler()
        Assert.False(Leggi("""TELRET 5.5"" ""w"" 2 1  1 1  1 2  1 2  VAR 3 3.5  1 6 0  30000 0.2  R 0.3 0.5 1" & vbLf &
                           "1 0.1 0.2   1 0 0.3  1 0.4 0   1 1.2 30 0.05 0   1 1.2 30 0 0   1 1.2 30 0 0" & vbLf &
                           """c"" FO  1 1 0 0  -10 -3 -4 0  2 0  0 0 1.5 0"))
        Dim G As TelaioGen = TelCorr
        Assert.Equal({6S, 6S, 1S}, {G.Nodi, G.Aste, G.Traversi})
        Assert.Equal({0, -1.0, 0, 6, 7, 0, 6}, G.X)
        Assert.Equal({0, 0.0, 0, 0, 0, 3, 3.5}, G.Y)
        ' feet fixed in x only, left overhang end free, missing right overhang blocked
        Assert.Equal({Nothing, "000", "100", "100", "111", "000", "000"}, G.V)
        Assert.Equal({"WR", "WR", "WR", "TR", "TR", "TR"}, G.TipoAsta.Skip(1))
        Assert.Equal({0, 1, 1, 0, 1, 1, 1}, G.NT)
        Assert.Equal({1.2, 30.0, 0.05, 0, 1.2, 30}, {G.B(1), G.K(1), G.TrRig(1, 1), G.TrRig(1, 2), G.B(2), G.K(2)})
        ' column rigid ends foot/top, beam left/right
        Assert.Equal({0.0, 0.3, 0.1, 0.2}, {G.TrRig(4, 1), G.TrRig(4, 2), G.TrRig(6, 1), G.TrRig(6, 2)})
        Assert.Equal({0, 5, 6, 0}, G.NI.Take(4))
        Dim C As CarGen = G.Car(1)
        Assert.Equal({-3.0, -4, 0, -10}, {C.P(1, 2), C.P(2, 2), C.P(3, 2), C.P(6, 2)})
        Assert.Equal({2.0, 1.5}, {C.F(5, 3), C.F(3, 3)})
        Assert.True(HaRiga(TxtOut, "sbalzo sin.", "1.00", "1.20"))
        Assert.False(HaRiga(TxtOut, "sbalzo des."))
    End Sub

    <Fact>
    Public Sub RisultatiRiportatiAlTelaio()
        Assert.False(Leggi(Telaio))
        Dim G As TelaioGen = TelCorr
        Dim R As New RisultatiGen
        ReDim R.M1(14), R.M2(14), R.V1(14), R.V2(14), R.N1(14), R.N2(14), R.RigTrasl(14)
        ReDim R.M1chk(14), R.M2chk(14), R.V1chk(14), R.V2chk(14), R.N1chk(14), R.N2chk(14)
        ReDim R.vx(11), R.vy(11), R.rot(11), R.AzSquil(11, 3), R.AzVfix(11, 3)
        For B As Integer = 1 To 14
            R.M1(B) = B : R.M2(B) = 100 + B : R.V1(B) = 200 + B : R.V2(B) = 300 + B : R.N1(B) = 400 + B
            R.V1chk(B) = 0.5 : R.V2chk(B) = 0.7 : R.N1chk(B) = 0.9 : R.N2chk(B) = 0.2 : R.M1chk(B) = B / 100
        Next
        For Nd As Integer = 1 To 11
            R.vy(Nd) = 10 * Nd : R.rot(Nd) = -Nd : R.AzSquil(Nd, 1) = Nd : R.AzVfix(Nd, 2) = -Nd
        Next
        ' lateral unknowns swapped against the traverse order: traverse 1 is unknown 2
        R.SpAs = {0, 0.01, 0.004} : R.SpRe = {0, 0.006, 0.004}
        Dim NG(11, 3) As Integer
        For Nd As Integer = 1 To 11
            For Kc As Integer = 1 To 3
                If Mid(G.V(Nd), Kc, 1) = "0" Then NG(Nd, Kc) = 10 + 3 * Nd + Kc
            Next
        Next
        NG(6, 1) = 2 : NG(7, 1) = 2 : NG(8, 1) = 2 : NG(9, 1) = 1 : NG(10, 1) = 1
        Dim RR As RisultatiRet
        ProRet.ConverteRisRet(1, 3, 2, 11, True, False, TelR.NB, TelR.NR, Nothing, SezCorr.A, SezCorr.I, 2, G.NI, Nothing, NG, R, RR)
        ' beams (1,1) = bar 8 and (1,2) = bar 13; columns (2,1) = bar 6, (1,2) = bar 10
        Assert.Equal({8.0, 108, 208, 308}, {RR.MS(1, 1), RR.MD(1, 1), RR.VS(1, 1), RR.VD(1, 1)})
        Assert.Equal(13.0, RR.MS(1, 2))
        Assert.Equal({6.0, 106, 206}, {RR.MP(2, 1), RR.MT(2, 1), RR.VR(2, 1)})
        Assert.Equal({0.06F, 0.7F, 0.9F, 0.13F}, {RR.MPchk(2, 1), RR.VRchk(2, 1), RR.SNchk(2, 1), RR.MSchk(1, 2)})
        ' axial force of restrained columns summed down each line; the null column keeps N1
        Assert.Equal({-9.0, -9 - 6, -10, -10 - 7, 412, -8}, {RR.SN(1, 2), RR.SN(1, 1), RR.SN(2, 2), RR.SN(2, 1), RR.SN(3, 2), RR.SN(3, 1)})
        ' nodes: floor (1,2) = node 9, foundation row 0..4 = nodes 1..5
        Assert.Equal({90.0, -9, 10, 50, 9}, {RR.vy(1, 2), RR.rot(1, 2), RR.vy(0, 0), RR.vy(4, 0), RR.SqF(1, 2, 1)})
        Assert.Equal({1.0, 103, 201, 304}, {RR.MFS(0), RR.MFD(2), RR.VFS(0), RR.VFD(3)})
        ' traverses: displacement through the lateral unknown, unbalance summed over the nodes
        Assert.Equal({0, 0.004, 0.01}, RR.SpAs)
        Assert.Equal({0, 0.004, 0.006}, RR.SpRe)
        Assert.Equal({0, 21.0, 19}, RR.SqTrav)
        ' an unsolved case: arrays sized, every ratio "not computed"
        Dim R0 As RisultatiRet
        ProRet.ConverteRisRet(0, 3, 2, 11, False, False, TelR.NB, TelR.NR, Nothing, SezCorr.A, SezCorr.I, 2, G.NI, Nothing, NG, New RisultatiGen, R0)
        Assert.Equal({2, 2, 4, 2}, {R0.MS.GetUpperBound(0), R0.MS.GetUpperBound(1), R0.vy.GetUpperBound(0), R0.SqTrav.Length - 1})
        Assert.Equal({-1.0F, -1, -1}, {R0.MSchk(2, 2), R0.SNchk(3, 1), R0.VDchk(1, 1)})
    End Sub
End Class
