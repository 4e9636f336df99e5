' Reads a frame described as a grid of nPilas column lines by nPianit floors, echoes the input,
' turns it into the general node-and-bar frame TelG, converts results back to the grid layout, and
' prints them. LeggiDatiRet reads input in a fixed order: header, counts, materials, sections,
' domains, bars, then load cases and pushovers until the input ends. It sizes the TelR arrays from
' the counts, builds TelG through ConverteGeomRet, and converts each load into TelG form. Every
' reader reports through Er, and LeggiDatiRet stops at the first error. ConvRisultatiRet maps the
' TelG results back onto TelR, and StampaRet prints geometry, loads and results from both. The
' module works on shared module-level state rather than parameters: Info, MatCorr, SezCorr,
' DomRes, TelR, TelG, TelCorr and the texts TxtInp, TxtEco and TxtOut.
Option Strict Off
Option Explicit On

Module TelRet

    ''' <summary>
    ''' Reads and echoes the whole input, filling TelR, MatCorr, SezCorr, DomRes and TelG. Er is
    ''' checked after each reader, and any error returns at once, before TelCorr is assigned.
    ''' </summary>
    Friend Sub LeggiDatiRet(ByRef Er As Boolean)

        'Legge i dati relativi all'elemento retto
        Dim Ca As Integer, NR As Integer
        Dim II As Integer
        Dim nP As Integer
        Dim E1 As Double, G1 As Double 'moduli elastico e tangenziale come letti; E0, G0 quelli usati
        Dim E0 As Double
        Dim G0 As Double
        Dim IVert As Integer, IMom As Integer, INod As Integer, IOriz As Integer
        Dim nMod As Integer
        Dim Pt As Integer
        Dim nPilas As Integer, nPianit As Integer
        Dim NumSez As Integer
        Dim NumMat As Integer
        Dim i As Integer, j As Integer
        Dim InfNFor() As Integer
        Dim N As Integer, NBar As Integer, NTrav As Integer
        Dim NodoRif As Integer

        ' The four Input* calls up to InputIndRet2 supply the counts and flags that every later
        ' ReDim depends on, so they must come first.
        InputIntestaz(TxtInp, TxtEco, Info.Prog, Info.Vers, TelR.Intest, Er)

        If Er Then Exit Sub

        InputIndRet1(TxtInp, TxtEco, TelR.Pilastri, TelR.Piani, Er)

        If Er Then Exit Sub

        InputIndMatSez(TxtInp, TxtEco, Info.Vers, MatCorr.NumMat, SezCorr.NumSez, DomRes.nDom, Er)

        If Er Then Exit Sub

        InputIndRet2(TxtInp, TxtEco, Info.Vers, Info.DefEst, TelR.Wnkl, TelR.TraRig, Er)

        If Er Then Exit Sub

        nPilas = TelR.Pilastri
        nPianit = TelR.Piani

        NumSez = SezCorr.NumSez
        NumMat = MatCorr.NumMat

        ' Arrays are 0-based with these upper bounds, and the loops use index 1 upward. Beam-type
        ' arrays (NB, DomB) have nPilas - 1 columns, one per gap between column lines, while
        ' column arrays (NR, DomR) have nPilas.
        ReDim TelR.NP(nPilas)
        ReDim TelR.HI(nPianit), TelR.H(nPilas, nPianit)
        ReDim TelR.DL(nPilas)
        ReDim TelR.NB(nPilas - 1, nPianit), TelR.NR(nPilas, nPianit)
        ReDim TelR.DomB(nPilas - 1, nPianit, 2), TelR.DomR(nPilas, nPianit, 2)

        ' NF, BF and KF exist only when TelR.Wnkl is set. Otherwise they stay unsized but are
        ' still passed to InputAsteRet and ConverteGeomRet.
        If TelR.Wnkl Then
            ReDim TelR.NF(nPilas), TelR.BF(nPilas), TelR.KF(nPilas)
        End If

        ' Any nonzero TraRig sizes TrRigTra, and only the value 2 also sizes TrRigFon. TrRigPil is
        ' always sized.
        If TelR.TraRig Then ReDim TelR.TrRigTra(nPilas - 1, nPianit, 2)
        ReDim TelR.TrRigPil(nPilas, nPianit, 2)
        If TelR.TraRig = 2 Then ReDim TelR.TrRigFon(nPilas, 2)

        ReDim MatCorr.E(NumMat), MatCorr.G(NumMat), MatCorr.Ni(NumMat)
        ReDim SezCorr.FS(NumSez), SezCorr.B(NumSez), SezCorr.H(NumSez), SezCorr.A(NumSez), SezCorr.AT(NumSez), SezCorr.I(NumSez)
        ReDim SezCorr.Sigla(NumSez), SezCorr.Mat(NumSez)
        ReDim DomRes.DatiR(DomRes.nDom)

        InputNumRitti(TxtInp, TxtEco, nPilas, TelR.NP, Er)

        If Er Then Exit Sub

        InputAltezze(TxtInp, TxtEco, nPianit, nPilas, TelR.AltVar, TelR.HI, TelR.H, Er)

        If Er Then Exit Sub

        InputLuci(TxtInp, TxtEco, TelR.Wnkl, nPilas, TelR.DL, Er)

        If Er Then Exit Sub

        InputSistMisura(TxtInp, TxtEco, Info.SistInt, Er)

        If Er Then Exit Sub

        ' With no material table, a single material is built from the elastic moduli read here. It
        ' goes in slot 1, with Ni fixed at 0.1. StampaGeomRet later prints just this E and G pair
        ' when NumMat is 0.
        If NumMat = 0 Then
            InputModElast(TxtInp, TxtEco, Info.SistInt, E1, G1, E0, G0, Er)
            If Er Then Exit Sub
            ReDim MatCorr.E(1), MatCorr.G(1), MatCorr.Ni(1)
            MatCorr.E(1) = E0
            MatCorr.G(1) = G0
            MatCorr.Ni(1) = 0.1
        Else
            InputMateriali(TxtInp, TxtEco, Info.SistInt, MatCorr.NumMat, MatCorr.E, MatCorr.G, MatCorr.Ni, Er)

            If Er Then Exit Sub
        End If

        InputSezioni(TxtInp, TxtEco, MatCorr.NumMat, SezCorr.NumSez, SezCorr.FS, SezCorr.B, SezCorr.H, SezCorr.A, SezCorr.I, SezCorr.AT, SezCorr.Sigla, SezCorr.Mat, Er)

        If Er Then Exit Sub

        InputDatiDomini(TxtInp, TxtEco, Info.Vers, DomRes.nDom, DomRes.DatiR, Er)

        If Er Then Exit Sub

        InputAsteRet(TxtInp, TxtEco, TelR.Wnkl, TelR.TraRig, nPianit, nPilas, NumSez, DomRes.nDom, TelR.NP, TelR.NB, TelR.NR, TelR.DomB, TelR.DomR, TelR.NF, TelR.BF, TelR.KF, TelR.TrRigTra, TelR.TrRigPil, TelR.TrRigFon, Er)

        If Er Then Exit Sub

        ' The ContrRitti check on the columns runs only when Info.DefEst is False.
        If Not Info.DefEst Then ContrRitti(nPianit, nPilas, TelR.NP, TelR.NB, TelR.NR, SezCorr.A, SezCorr.I, Er)

        If Er Then Exit Sub

        ResetTesto(TxtOut)

        StampaGeomRet(TxtOut, Info, TelR, MatCorr, SezCorr, DomRes)

        ' For each gap i between column lines, Pt becomes 1 if the beam section on any floor has
        ' nonzero I. Gaps where every floor's section has I = 0 are listed in InfNFor from index
        ' 1, and nPilas is appended after them.
        ReDim InfNFor(20)
        If Info.CalcRig Then
            II = 1
            For i = 1 To nPilas - 1
                Pt = 0
                For j = 1 To nPianit
                    NR = TelR.NB(i, j)
                    If SezCorr.I(NR) <> 0 Then Pt = 1
                Next j
                ' In a single-line If, both statements after Then are conditional. II only
                ' advances when a gap is recorded.
                If Pt = 0 Then InfNFor(II) = i : II = II + 1
            Next i
            InfNFor(II) = nPilas
        End If

        ' The node and bar counts come from the grid size. For example, with nPilas = 3 and
        ' nPianit = 2: N = 3*3 + 2 = 11, NBar = (6 - 1)*2 + 3 + 1 = 14, and NTrav = Int(6 / 2) =
        ' 3.
        N = nPilas * (nPianit + 1) + 2
        NBar = (2 * nPilas - 1) * nPianit + nPilas + 1
        ' "/" is floating division and Int truncates. So nPilas = 3 and nPianit = 3 gives 4.5,
        ' which becomes 4. This value sizes NodTrav and NI before the conversion.
        NTrav = Int(nPilas * nPianit / 2)
        TelG.Nodi = N
        TelG.Aste = NBar
        TelG.Traversi = NTrav

        ReDim TelG.X(N), TelG.Y(N), TelG.V(N)
        ReDim TelG.KV(0, 0), TelG.NI(N + NTrav)
        ReDim TelG.NodTrav(NTrav)
        ReDim TelG.Estr(NBar, 2), TelG.TipoAsta(NBar)
        ReDim TelG.NT(NBar), TelG.B(NBar), TelG.K(NBar)
        ReDim TelG.TrRig(NBar, 2), TelG.KrMol(NBar, 2), TelG.Dom(NBar, 2)
        ReDim TelG.Easta(NBar), TelG.Gasta(NBar)

        ConverteGeomRet(nPianit, nPilas, TelR.Wnkl, TelR.TraRig, Info.DefEst, TelR.DL, TelR.H, TelR.NB, TelR.NR, TelR.NF, TelR.BF, TelR.KF, TelR.TrRigTra, TelR.TrRigPil, TelR.TrRigFon, TelR.DomB, TelR.DomR, DomRes.nDom, SezCorr.A, SezCorr.I,
                         TelG.Nodi, TelG.Aste, TelG.Traversi, TelG.X, TelG.Y, TelG.V, TelG.NI, TelG.NodTrav, TelG.TipoAsta, TelG.Estr, TelG.NT, TelG.B, TelG.K, TelG.TrRig, TelG.Dom)

        ' the converted frame has rigid ends wherever the rectangular one has them
        TelG.TraRig = (TelR.TraRig <> 0)

        NTrav = TelG.Traversi

        TelG.VCed = False

        ' Each bar takes E and G through two lookups: bar i gives section TelG.NT(i), that
        ' section's Mat index gives the material, and the material gives MatCorr.E and MatCorr.G.
        For i = 1 To NBar
            TelG.Easta(i) = MatCorr.E(SezCorr.Mat(TelG.NT(i)))
            TelG.Gasta(i) = MatCorr.G(SezCorr.Mat(TelG.NT(i)))
        Next i

        AssegnaDomini(TelG.Aste, TelG.Dom, DomRes.DatiR, TelG.Res1, TelG.Res2)

        ' Case counters restart here. Each analysis block that follows increments exactly one of
        ' them.
        TelR.nCar = 0 : TelR.nPO = 0

        ' Each pass reads one analysis block. AnaStaPO, set by InputTipoAnalisi, decides whether
        ' it is stored as a load case or as a pushover.
        Do While AncoraDati(TxtInp, 1)

            Dim intest As String = ""
            Dim TipoAna As Short = 1
            Dim AnaStaPO As Boolean = False

            InputIntestCar(TxtInp, TxtEco, intest, Info.Vers, Er)

            Dim MoAn As Boolean
            Dim Str As String

            ' For input versions up to 5.1, the analysis type is not read explicitly. It is
            ' inferred from the fourth value of the block instead.
            If Val(Info.Vers) <= 5.1 Then

                'corregge errore su pushover

                Str = Val(PrelevaStringa(TxtInp, Er))
                Str = Val(PrelevaStringa(TxtInp, Er))
                Str = Val(PrelevaStringa(TxtInp, Er))
                Str = PrelevaStringa(TxtInp, Er)

                ' The fourth value selects modal analysis in two ways: a leading "M" in either
                ' case, or a number above 1. For example, "modale" or "3" gives MoAn = True and
                ' TipoAna = 2, while "1" leaves TipoAna at 1.
                If Left(UCase(Str), 1) = "M" Then
                    MoAn = True
                ElseIf Val(Str) > 1 Then
                    MoAn = True
                Else
                    MoAn = False
                End If

                If MoAn Then TipoAna = 2

                ' Called with 4, matching the four values read above. InputCarRet then reads the
                ' block from its start.
                DecrementaRiga(TxtInp, 4, Er)

            Else

                InputTipoAnalisi(TxtInp, TxtEco, TipoAna, AnaStaPO, MoAn, nMod, Info.Vers, Er)

            End If

            ' Ordinary load case. Ca counts these cases only, so pushovers never take a Ca slot.
            If Not AnaStaPO Then

                TelR.nCar = TelR.nCar + 1
                TelG.nCar = TelR.nCar
                Ca = TelR.nCar
                EcoDati(TxtEco, "    Schema di carico n. " & Ca, Er)

                ' ReDim Preserve grows the per-case arrays by one slot and keeps the cases already
                ' read.
                ReDim Preserve TelR.Car(Ca), TelR.IntestCar(Ca), TelR.FMod(Ca)
                ReDim Preserve TelG.Car(Ca), TelG.IntestCar(Ca)

                TelR.Car(Ca).TipoAna = TipoAna
                TelR.IntestCar(Ca) = intest
                ' Q is per gap and floor, MN and FYN are per column line and floor, and FX is per
                ' entry of NTrav. The TelG arrays below are per node (N) and per bar (NBar).
                ReDim TelR.Car(Ca).Q(nPilas - 1, nPianit), TelR.Car(Ca).MN(nPilas, nPianit), TelR.Car(Ca).FYN(nPilas, nPianit)
                ReDim TelR.Car(Ca).FX(NTrav)

                If TelR.Wnkl Then ReDim TelR.Car(Ca).QF(nPilas), TelR.Car(Ca).MNF(nPilas + 1), TelR.Car(Ca).FYF(nPilas + 1)
                ReDim TelR.Car(Ca).Mas(NTrav)
                ReDim TelG.Car(Ca).F(N, 3), TelG.Car(Ca).Fast(NBar, nMaxFasta, 4), TelG.Car(Ca).P(NBar, 2), TelG.Car(Ca).CarAsta(NBar)
                For i = 1 To NBar
                    ReDim TelG.Car(Ca).CarAsta(i).x0(0), TelG.Car(Ca).CarAsta(i).Fx(0), TelG.Car(Ca).CarAsta(i).Fy(0), TelG.Car(Ca).CarAsta(i).Mz(0)
                    TelG.Car(Ca).CarAsta(i).nCarConc = 0
                Next i

                InputCarRet(TxtInp, TxtEco, Info.Vers, TipoAna, TelR.Wnkl, nPianit, nPilas, NTrav, TelR.NP, TelG.V, TelR.NB, TelR.NF, SezCorr.A, SezCorr.I, IVert, IMom, INod, IOriz, _
                                    TelR.Car(Ca).Q, TelR.Car(Ca).QF, TelR.Car(Ca).MN, TelR.Car(Ca).MNF, TelR.Car(Ca).FYN, TelR.Car(Ca).FYF, TelR.Car(Ca).FX, TelR.Car(Ca).nMod, TelR.Car(Ca).Mas, TelR.Car(Ca).MassaTot, TelR.Car(Ca).Spettro, Er)

                If Er Then Exit Sub

                TelR.Car(Ca).IVert = IVert : TelR.Car(Ca).IMom = IMom : TelR.Car(Ca).INod = INod : TelR.Car(Ca).IOriz = IOriz : TelR.Car(Ca).MoAn = MoAn

                ConverteCarRet(nPilas, nPianit, TelR.Wnkl, TelR.NB, TelR.NF, SezCorr.A, SezCorr.I, TelR.Car(Ca).IVert, TelR.Car(Ca).IMom, TelR.Car(Ca).INod, TelR.Car(Ca).IOriz,
                               TelR.Car(Ca).Q, TelR.Car(Ca).QF, TelR.Car(Ca).MN, TelR.Car(Ca).MNF, TelR.Car(Ca).FYN, TelR.Car(Ca).FYF, TelR.Car(Ca).FX, NTrav, TelG.V, TelG.NI, TelG.Car(Ca).QN, TelG.Car(Ca).QA, TelG.Car(Ca).P, TelG.Car(Ca).F, _
                               TelG.Car(Ca).TipoAna, TelG.Car(Ca).CarAsta)

                TelG.Car(Ca).TipoAna = TelR.Car(Ca).TipoAna
                TelG.Car(Ca).Spettro = TelR.Car(Ca).Spettro
                TelG.IntestCar(Ca) = TelR.IntestCar(Ca)

                TelG.Car(Ca).MoAn = TelR.Car(Ca).MoAn : TelG.Car(Ca).nMod = TelR.Car(Ca).nMod : TelG.Car(Ca).Mas = TelR.Car(Ca).Mas

                ' When any load flag is active, QA and QN are overwritten with the full bar and
                ' node counts. This replaces whatever ConverteCarRet left there.
                If IOriz = 1 Or (IVert + IMom + INod) > 0 Then TelG.Car(Ca).QA = NBar : TelG.Car(Ca).QN = N

                StampaCarIntest(TxtOut, TelR.IntestCar(Ca), TelR.Car(Ca).TipoAna, Ca)

                StampaCarRetLin(TxtOut, Info, SezCorr, Ca, nPianit, nPilas, NTrav, TelR, TelR.Car(Ca), TelR.FMod(Ca))


            Else
                'pushover

                TelG.nPO = TelG.nPO + 1 : TelR.nPO = TelG.nPO
                ' Pushovers are numbered separately from load cases, through TelG.nPO, which
                ' TelR.nPO mirrors.
                nP = TelG.nPO

                EcoDati(TxtEco, "    Pushover n. " & nP, Er)

                ' A pushover keeps its vertical loads in two forms: CarVret in the grid layout,
                ' read by InputCarRet, and CarV in TelG form, filled by ConverteCarRet. The
                ' horizontal forces CarF are read only for TipoPO = 1.
                ReDim Preserve TelG.PO(nP), TelG.IntestPO(nP)
                ReDim TelG.PO(nP).Mas(NTrav)
                TelG.IntestPO(nP) = intest

                ReDim TelG.PO(nP).CarV.F(N, 3), TelG.PO(nP).CarV.Fast(NBar, nMaxFasta, 4), TelG.PO(nP).CarV.P(NBar, 2), TelG.PO(nP).CarV.CarAsta(NBar)
                For i = 1 To NBar
                    ReDim TelG.PO(nP).CarV.CarAsta(i).x0(0), TelG.PO(nP).CarV.CarAsta(i).Fx(0), TelG.PO(nP).CarV.CarAsta(i).Fy(0), TelG.PO(nP).CarV.CarAsta(i).Mz(0)
                Next

                ReDim TelG.PO(nP).CarF.F(N, 3), TelG.PO(nP).CarF.Fast(NBar, nMaxFasta, 4), TelG.PO(nP).CarF.P(NBar, 2), TelG.PO(nP).CarF.CarAsta(NBar)
                For i = 1 To NBar
                    ReDim TelG.PO(nP).CarF.CarAsta(i).x0(0), TelG.PO(nP).CarF.CarAsta(i).Fx(0), TelG.PO(nP).CarF.CarAsta(i).Fy(0), TelG.PO(nP).CarF.CarAsta(i).Mz(0)
                Next

                ReDim TelG.PO(nP).CarVret.Q(nPilas - 1, nPianit), TelG.PO(nP).CarVret.MN(nPilas, nPianit), TelG.PO(nP).CarVret.FYN(nPilas, nPianit)
                ReDim TelG.PO(nP).CarVret.FX(NTrav)

                If TelR.Wnkl Then ReDim TelG.PO(nP).CarVret.QF(nPilas), TelG.PO(nP).CarVret.MNF(nPilas + 1), TelG.PO(nP).CarVret.FYF(nPilas + 1)


                InputDatiPO(TxtInp, TxtEco, NTrav, TelG.PO(nP).TipoPO, TelG.PO(nP).MetVal, TelG.PO(nP).MetBil, TelG.PO(nP).MetSpo, TelG.PO(nP).SegnoPO, TelG.PO(nP).nModiPO, TelG.PO(nP).ModPO, _
                                TelG.PO(nP).PassoPO, TelG.PO(nP).PassoVbPO, NodoRif, TelG.PO(nP).SpoMax, Er)

                If Er Then Exit Sub

                InputMasseRet(TxtInp, TxtEco, NTrav, TelG.PO(nP).Mas, Er)

                If Er Then Exit Sub

                InputSpettro(TxtInp, TxtEco, AnaStaPO, TelG.PO(nP).Spettro, Er)

                If Er Then Exit Sub

                ' The vertical loads of a pushover are stored as analysis type 1 in both forms.
                ' TelG.PO(nP).CarV.TipoAna is the value passed on to ConverteCarRet.
                TelG.PO(nP).CarVret.TipoAna = 1 : TelG.PO(nP).CarV.TipoAna = 1

                InputCarRet(TxtInp, TxtEco, Info.Vers, TipoAna, TelR.Wnkl, nPianit, nPilas, NTrav, TelR.NP, TelG.V, TelR.NB, TelR.NF, SezCorr.A, SezCorr.I, IVert, IMom, INod, IOriz, _
                                     TelG.PO(nP).CarVret.Q, TelG.PO(nP).CarVret.QF, TelG.PO(nP).CarVret.MN, TelG.PO(nP).CarVret.MNF, TelG.PO(nP).CarVret.FYN, TelG.PO(nP).CarVret.FYF, TelG.PO(nP).CarVret.FX, TelG.PO(nP).CarVret.nMod, _
                                     TelG.PO(nP).CarVret.Mas, TelG.PO(nP).CarVret.MassaTot, TelG.PO(nP).CarVret.Spettro, Er)

                If Er Then Exit Sub

                TelG.PO(nP).CarVret.IVert = IVert : TelG.PO(nP).CarVret.IMom = IMom : TelG.PO(nP).CarVret.INod = INod : TelG.PO(nP).CarVret.IOriz = IOriz : TelG.PO(nP).CarVret.MoAn = MoAn

                ' For TipoPO = 1, the forces read in TelG form are copied into CarFret.FX. Each
                ' entry i takes column 1 of the force row of node TelG.NodTrav(i). StampaCarRetPO
                ' prints this copy only for the same TipoPO.
                If TelG.PO(nP).TipoPO = 1 Then
                    InputForPO(TxtInp, TxtEco, "R", N, NTrav, TelG.NodTrav, TelG.PO(nP).CarF, Er)
                    ReDim TelG.PO(nP).CarFret.FX(NTrav)
                    For i = 1 To NTrav
                        TelG.PO(nP).CarFret.FX(i) = TelG.PO(nP).CarF.F(TelG.NodTrav(i), 1)
                    Next i
                    If Er Then Exit Sub
                End If

                ConverteCarRet(nPilas, nPianit, TelR.Wnkl, TelR.NB, TelR.NF, SezCorr.A, SezCorr.I, TelG.PO(nP).CarVret.IVert, TelG.PO(nP).CarVret.IMom, TelG.PO(nP).CarVret.INod, TelG.PO(nP).CarVret.IOriz, TelG.PO(nP).CarVret.Q, TelG.PO(nP).CarVret.QF, TelG.PO(nP).CarVret.MN,
                               TelG.PO(nP).CarVret.MNF, TelG.PO(nP).CarVret.FYN, TelG.PO(nP).CarVret.FYF, TelG.PO(nP).CarVret.FX, NTrav, TelG.V, TelG.NI, TelG.PO(nP).CarV.QN, TelG.PO(nP).CarV.QA, TelG.PO(nP).CarV.P, TelG.PO(nP).CarV.F, TelG.PO(nP).CarV.TipoAna, TelG.PO(nP).CarV.CarAsta)

                TelG.PO(nP).CarV.TipoAna = TelG.PO(nP).CarVret.TipoAna
                TelG.PO(nP).CarV.Spettro = TelG.PO(nP).CarVret.Spettro
                ' a pushover may come before any load case (Ca = 0)
                If Ca > 0 Then TelG.IntestCar(Ca) = TelR.IntestCar(Ca)

                TelG.PO(nP).CarV.MoAn = TelG.PO(nP).CarVret.MoAn : TelG.PO(nP).CarV.nMod = TelG.PO(nP).CarVret.nMod : TelG.PO(nP).CarV.Mas = TelG.PO(nP).CarVret.Mas

                ' NodoRif is an index into NodTrav, not a node number. A value of 0 selects the
                ' last entry, TelG.NodTrav(NTrav).
                If NodoRif = 0 Then
                    TelG.PO(nP).NodoRif = TelG.NodTrav(NTrav)
                Else
                    TelG.PO(nP).NodoRif = TelG.NodTrav(NodoRif)
                End If

                StampaCarIntest(TxtOut, TelG.IntestPO(nP), 111, nP)

                StampaCarRetPO(TxtOut, Info, nP, nPianit, nPilas, NTrav, TelG, TelR, SezCorr, TelG.PO(nP))

            End If

        Loop

        ' TelCorr is assigned only when every block has been read without error. Any earlier Exit
        ' Sub leaves TelCorr as it was.
        TelCorr = TelG

    End Sub

    ''' <summary>
    ''' Rebuilds TelR.Ris and TelR.FMod from the TelG results, one case at a time. The loop bound
    ''' TelG.nCar and the flags read from TelR.Car must refer to the same cases, and LeggiDatiRet
    ''' keeps TelG.nCar equal to TelR.nCar for this reason.
    ''' </summary>
    Friend Sub ConvRisultatiRet(ByVal TelG As TelaioGen, ByRef TelR As TelaioRet)

        Dim Ca As Short
        Dim m As Short
        Dim Fm As FormaModale
        'variabili temporanee
        Dim R As RisultatiGen

        'Converte i risultati ottenuti con TelG in formato "telaio retto"


        Dim N As Integer = TelG.Nodi


        ' ReDim without Preserve discards any earlier converted results before they are refilled.
        ReDim TelR.Ris(TelG.nCar)

        ReDim TelR.FMod(TelG.nCar)

        For Ca = 1 To TelG.nCar
            Dim MoAna As Boolean = TelR.Car(Ca).MoAn
            Dim nMod As Integer = TelR.Car(Ca).nMod
            ' Non-modal cases need a single conversion of TelG.Ris(Ca). Modal cases also copy the
            ' modal quantities and convert every mode.
            If Not MoAna Then

                R = TelG.Ris(Ca)
                ConverteRisRet(DomRes.nDom, TelR.Pilastri, TelR.Piani, N, TelR.Wnkl, Info.DefEst, TelR.NB, TelR.NR, TelR.NF, SezCorr.A, SezCorr.I, _
                               TelG.Traversi, TelG.NI, TelG.PI, TelG.N, R, TelR.Ris(Ca))

            ElseIf MoAna Then

                ' Rmod gets one slot per mode, and m runs from 1 to nMod.
                ReDim TelR.FMod(Ca).Rmod(nMod)

                Fm = TelG.FMod(Ca)

                TelR.FMod(Ca).ModPrinc = Fm.ModPrinc
                TelR.FMod(Ca).EigVal = Fm.EigVal
                TelR.FMod(Ca).EigVet = Fm.EigVet
                TelR.FMod(Ca).T = Fm.T
                TelR.FMod(Ca).Omega = Fm.Omega
                TelR.FMod(Ca).zita = Fm.zita
                TelR.FMod(Ca).Rgrec = Fm.Rgrec
                TelR.FMod(Ca).Beta = Fm.Beta
                TelR.FMod(Ca).Part = Fm.Part
                TelR.FMod(Ca).MasMod = Fm.MasMod
                TelR.FMod(Ca).Forze = Fm.Forze
                TelR.FMod(Ca).FX = Fm.FX

                ' Each mode is converted with 0 domains, so the domain data are applied only to
                ' the envelope below.
                For m = 1 To nMod
                    R = Fm.RMod(m)
                    ConverteRisRet(0, TelR.Pilastri, TelR.Piani, N, TelR.Wnkl, Info.DefEst, TelR.NB, TelR.NR, TelR.NF, SezCorr.A, SezCorr.I, _
                                   TelG.Traversi, TelG.NI, TelG.PI, TelG.N, R, TelR.FMod(Ca).Rmod(m))
                Next m

                ' The envelope in TelG.Ris(Ca) is converted last. Unlike the single-mode
                ' conversions, it also receives the already-filled TelR.FMod(Ca).
                R = TelG.Ris(Ca)
                ' i modi servono allo sforzo normale dei pilastri nell'inviluppo
                ConverteRisRet(DomRes.nDom, TelR.Pilastri, TelR.Piani, N, TelR.Wnkl, Info.DefEst, TelR.NB, TelR.NR, TelR.NF, SezCorr.A, SezCorr.I, _
                               TelG.Traversi, TelG.NI, TelG.PI, TelG.N, R, TelR.Ris(Ca), TelR.FMod(Ca))

            End If

        Next Ca

    End Sub

    ''' <summary>
    ''' Prints one load case. LeggiDatiRet and StampaRet pass floors, column lines and NTrav as PZ,
    ''' RZ and KZ, which go straight to the output routines. A TipoAna other than 1 or 2 prints
    ''' nothing.
    ''' </summary>
    Friend Sub StampaCarRetLin(ByRef TxtOut As Testo, ByVal Info As InformazioniPerEsecuzione, ByVal SezCorr As Sezioni, ByVal Car As Short _
                    , ByVal PZ As Integer, ByVal RZ As Integer, ByVal KZ As Integer, ByVal TelR As TelaioRet, ByVal CR As CarRet, ByVal FM As FormaModaleRet)

        'Stampa il carico nel testo d'uscita
        If CR.TipoAna = 1 Then

            ' With every load flag at zero, a "nessun carico definito" line is printed instead of
            ' the load table.
            If CR.IOriz + CR.IVert + CR.IMom + CR.INod > 0 Then

                OutputCarRet(TxtOut, Info.SistInt, TelR.Wnkl, CR.IVert, CR.IMom, CR.INod, CR.IOriz, PZ, RZ, KZ, TelR.NP, TelG.V, TelR.NB, TelR.NF, SezCorr.A, SezCorr.I, _
                             CR.Q, CR.QF, CR.MN, CR.MNF, CR.FYN, CR.FYF, CR.FX)

            Else

                AggiungiRiga(TxtOut, "") : AggiungiRiga(TxtOut, "nessun carico definito")

            End If

        ElseIf CR.TipoAna = 2 Then

            ' Modal cases have no load table. Their input is the floor masses and the spectrum.
            OutputMasseRet(TxtOut, KZ, CR.Mas)
            OutputSpettro(TxtOut, CR.Spettro)

        End If

    End Sub

    ''' <summary>
    ''' Prints a pushover's input in a fixed order: control data, masses, spectrum, the vertical
    ''' loads in grid form, and for TipoPO = 1 the horizontal forces.
    ''' </summary>
    Friend Sub StampaCarRetPO(ByRef TxtOut As Testo, ByVal Info As InformazioniPerEsecuzione, ByVal POcor As Short, ByVal PZ As Integer _
                              , ByVal RZ As Integer, ByVal KZ As Integer, ByVal TelG As TelaioGen, ByVal TelR As TelaioRet, ByVal SezCorr As Sezioni, ByVal PO As Pushover)

        OutputDatiPO(TxtOut, PO.TipoPO, PO.ModPO, PO.PassoPO, PO.NodoTop, PO.MetVal, PO.MetBil)

        OutputMasseRet(TxtOut, KZ, PO.Mas)

        OutputSpettro(TxtOut, PO.Spettro)

        OutputCarRet(TxtOut, Info.SistInt, TelR.Wnkl, PO.CarVret.IVert, PO.CarVret.IMom, PO.CarVret.INod, PO.CarVret.IOriz, PZ, RZ, KZ, TelR.NP, TelG.V, TelR.NB, TelR.NF, SezCorr.A, SezCorr.I, _
                     PO.CarVret.Q, PO.CarVret.QF, PO.CarVret.MN, PO.CarVret.MNF, PO.CarVret.FYN, PO.CarVret.FYF, PO.CarVret.FX)

        ' CarFret.FX is filled only for TipoPO = 1 (see LeggiDatiRet), so the guard matches the
        ' data that exists.
        If PO.TipoPO = 1 Then OutputForPOret(TxtOut, Info, KZ, PO.CarFret.FX)

    End Sub

    ''' <summary>
    ''' Prints the geometry, the section table, the materials and any resistance domains. This comes
    ''' before any load output, both after input and in StampaRet.
    ''' </summary>
    Friend Sub StampaGeomRet(ByRef TxtOut As Testo, ByVal Info As InformazioniPerEsecuzione, ByVal TelR As TelaioRet, ByVal MatCorr As Materiali, ByVal SezCorr As Sezioni, ByVal DomRes As DominiResistenza)

        'Stampa le caratteristice geometriche del telaio piano nel testo d'uscita

        OutputIntestaz(TxtOut, "TELRET " & VersioneProgramma, Info.FI, TelR.Intest)

        OutputPiani(TxtOut, TelR.AltVar, TelR.Piani, TelR.Pilastri, TelR.NP, TelR.HI, TelR.H)

        OutputAsteRet(TxtOut, Info.SistInt, TelR.Piani, TelR.Pilastri, TelR.Wnkl, TelR.TraRig, TelR.NP, TelR.DL, TelR.NB, TelR.NR, TelR.NF, TelR.BF, TelR.KF, _
                       TelR.TrRigTra, TelR.TrRigPil, TelR.TrRigFon, SezCorr.FS, SezCorr.B, SezCorr.H, SezCorr.I, SezCorr.Mat, DomRes.nDom, TelR.DomB, TelR.DomR)

        OutputTabSez(TxtOut, Info.DefTag, SezCorr.NumSez, SezCorr.FS, SezCorr.B, SezCorr.H, SezCorr.A, SezCorr.AT, SezCorr.I, SezCorr.Sigla, SezCorr.Mat)

        ' NumMat = 0 means LeggiDatiRet stored a single material in slot 1, so only that E and G
        ' pair is printed.
        If MatCorr.NumMat = 0 Then
            OutputModElast(TxtOut, Info.SistInt, Info.DefTag, MatCorr.E(1), MatCorr.G(1))
        Else
            OutputMateriali(TxtOut, Info.SistInt, MatCorr.NumMat, MatCorr.E, MatCorr.G, MatCorr.Ni)
        End If

        If DomRes.nDom > 0 Then OutputDomini(TxtOut, DomRes.nDom, DomRes.DatiR)

    End Sub

    ''' <summary>
    ''' Clears TxtOut and rewrites the whole report. It prints the geometry first, then each load
    ''' case with its converted results, then each pushover with its step results, so
    ''' ConvRisultatiRet must already have filled TelR.Ris and TelR.FMod.
    ''' </summary>
    Friend Sub StampaRet(ByRef TxtOut As Testo, ByVal TelG As TelaioGen, ByVal TelR As TelaioRet)

        ResetTesto(TxtOut)

        Dim NTrav As Integer
        Dim nPil As Integer = TelR.Pilastri, nPian As Integer = TelR.Piani
        Dim N As Integer = TelG.Nodi
        Dim Ca As Short

        NTrav = TelG.Traversi

        StampaGeomRet(TxtOut, Info, TelR, MatCorr, SezCorr, DomRes)

        For Ca = 1 To TelR.nCar

            Dim CR As CarRet
            Dim R As RisultatiRet
            Dim Fm As FormaModaleRet
            Dim m As Short
            Dim SpOriz As Boolean

            StampaCarIntest(TxtOut, TelR.IntestCar(Ca), TelR.Car(Ca).TipoAna, Ca)

            StampaCarRetLin(TxtOut, Info, SezCorr, Ca, nPian, nPil, NTrav, TelR, TelR.Car(Ca), TelR.FMod(Ca))
            'Stampa i risultati a secondo del tipo di carico e al tipo di analisi

            CR = TelR.Car(Ca)

            If CR.TipoAna = 1 Then

                If CR.IOriz = 1 Or (CR.IVert + CR.IMom + CR.INod) > 0 Then

                    R = TelR.Ris(Ca)

                    ' SpOriz is True only when the number of floors equals NTrav. For example, 3
                    ' floors with NTrav = 3 gives True, while NTrav = 4 gives False.
                    If nPian = NTrav Then SpOriz = True Else SpOriz = False

                    OutputSpoOriz(TxtOut, SpOriz, NTrav, R.SpAs, R.SpRe)

                    OutputRisRet(TxtOut, Info.SistInt, 0, nPil, nPian, DomRes.nDom, TelR.Wnkl, TelR.NP, TelR.NB, TelR.NR, TelR.NF, SezCorr.A, SezCorr.I, R.vy, R.rot, R.MS, R.MD, R.VS, R.VD, R.MP, R.MT, R.VR, R.SN, R.MFS, R.MFD, R.VFS, R.VFD, _
                                  R.MSchk, R.MDchk, R.VSchk, R.VDchk, R.MPchk, R.MTchk, R.VRchk, R.SNchk, N, NTrav, TelG.Nlat, TelG.V, TelG.N)

                    OutputSquilRet(TxtOut, Info.SistInt, TelR.Wnkl, nPil, nPian, TelR.NP, R.SqF, R.SqTrav, N, NTrav, TelG.Nlat, TelG.V, TelCorr.N)

                    If Info.CalcRig Then OutputRigidezze(TxtOut, TelG.Nlat, TelG.Ris(Ca).ForPia, TelG.Ris(Ca).R)

                    OutputIpotesiRet(TxtOut, Info.DefEst, Info.DefTag, TelR.Wnkl)

                End If


            ElseIf CR.TipoAna = 2 Then

                Fm = TelR.FMod(Ca)

                ' The mode table is printed for every mode, but the detailed results are printed
                ' only for selected modes.
                For m = 1 To CR.nMod

                    R = Fm.Rmod(m)

                    OutputModi(TxtOut, Info.SistInt, NTrav, m, Fm.EigVal, Fm.EigVet, Fm.T, Fm.Beta, Fm.Part, Fm.MasMod, Fm.FX)

                    ' Detailed results are printed only when the mode's modal mass reaches
                    ' Info.OutMod. For example, with OutMod = 0.05, a mode with MasMod = 0.02 gets
                    ' just its mode table.
                    If Fm.MasMod(m) >= Info.OutMod Then

                        If nPian = NTrav Then SpOriz = True Else SpOriz = False

                        OutputSpoOriz(TxtOut, SpOriz, NTrav, TelR.FMod(Ca).Rmod(m).SpAs, TelR.FMod(Ca).Rmod(m).SpRe)

                        OutputRisRet(TxtOut, Info.SistInt, 0, nPil, nPian, 0, TelR.Wnkl, TelR.NP, TelR.NB, TelR.NR, TelR.NF, SezCorr.A, SezCorr.I, R.vy, R.rot, R.MS, R.MD, R.VS, R.VD, R.MP, R.MT, R.VR, R.SN, R.MFS, R.MFD, R.VFS, R.VFD, _
                                      R.MSchk, R.MDchk, R.VSchk, R.VDchk, R.MPchk, R.MTchk, R.VRchk, R.SNchk, N, NTrav, TelG.Nlat, TelG.V, TelG.N)

                        OutputSquilRet(TxtOut, Info.SistInt, TelR.Wnkl, nPil, nPian, TelR.NP, R.SqF, R.SqTrav, N, NTrav, TelG.Nlat, TelG.V, TelCorr.N)

                    End If

                Next m

                R = TelR.Ris(Ca)

                AggiungiRiga(TxtOut, "")

                ' The combination note depends on Info.SovrCQC: SRSS gets a single line, while CQC
                ' prints its coefficients from Omega, zita and Rgrec.
                If Not Info.SovrCQC Then

                    AggiungiRiga(TxtOut, "Sovrapposizione modale effettuata col metodo SRSS")

                Else

                    OutputCoeffCQC(TxtOut, TelR.Car(Ca).nMod, Fm.Omega, Fm.zita, Fm.Rgrec)

                End If

                AggiungiRiga(TxtOut, "") : AggiungiRiga(TxtOut, "")
                AggiungiRiga(TxtOut, "ANALISI MODALE - inviluppo dei modi")

                If nPian = NTrav Then SpOriz = True Else SpOriz = False
                OutputSpoOriz(TxtOut, SpOriz, NTrav, R.SpAs, R.SpRe)

                OutputRisRet(TxtOut, Info.SistInt, 0, nPil, nPian, DomRes.nDom, TelR.Wnkl, TelR.NP, TelR.NB, TelR.NR, TelR.NF, SezCorr.A, SezCorr.I, R.vy, R.rot, R.MS, R.MD, R.VS, R.VD, R.MP, R.MT, R.VR, R.SN, R.MFS, R.MFD, R.VFS, R.VFD, _
                                  R.MSchk, R.MDchk, R.VSchk, R.VDchk, R.MPchk, R.MTchk, R.VRchk, R.SNchk, N, NTrav, TelG.Nlat, TelG.V, TelG.N)

                If Info.CalcRig Then OutputRigidezze(TxtOut, TelG.Nlat, TelG.Ris(Ca).ForPia, TelG.Ris(Ca).R)

                OutputIpotesiRet(TxtOut, Info.DefEst, Info.DefTag, TelR.Wnkl)

            End If

        Next Ca

        ' Pushovers are printed after all load cases, each with its input followed by the per-step
        ' values of Vb, Dt and ag taken from TelG.PO.
        For nP As Short = 1 To TelR.nPO

            StampaCarRetPO(TxtOut, Info, nP, nPian, nPil, NTrav, TelG, TelR, SezCorr, TelG.PO(nP))

            OutputVbDt(TxtOut, TelG.PO(nP).Stato.Passo, TelG.PO(nP).Vb, TelG.PO(nP).Dt, TelG.PO(nP).ag, TelG.PO(nP).Stato, TelG.TipoAsta)

        Next nP

    End Sub


End Module
