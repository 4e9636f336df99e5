' Reads, solves and prints a general plane frame of nodes, members (aste) and traversi, with
' linear load cases and incremental pushover analyses. LeggiDatiGen parses the input text into the
' shared records TelG, MatCorr, SezCorr and DomRes, echoing and printing as it reads, and copies
' TelG to TelCorr only when reading finishes without error. EseguiCalcoloGen builds the stiffness
' with CalcoloGen_1_MatRig and solves each case with CalcoloGen_2_Risol. It then steps each
' pushover, changing member types and end springs in TelG as member ends reach their limits and
' restoring them at the end. CalcoloGen_2_Risol reads the counts and matrices left in TelG by the
' last CalcoloGen_1_MatRig, so the stiffness must be rebuilt after any change to the members.
' StampaGen reprints everything from the stored results.
Imports Tel2020.Funzioni
Imports Tel2020.Matrix

Module TelGen

    ''' <summary>
    ''' Reads one frame in input order: header, counts, nodes, traversi, units, materials, sections,
    ''' domains and members, then any number of load blocks. Every reader sets ER on error, and the
    ''' sub returns at the first one, so TelCorr keeps its earlier value whenever reading fails.
    ''' </summary>
    Public Sub LeggiDatiGen(ByRef ER As Boolean)
        ' When the header read sets ER, nothing else is read.
        InputIntestaz(TxtInp, TxtEco, Info.Prog, Info.Vers, TelG.Intest, ER)
        If Not ER Then
            Dim I, J As Integer
            ' The counts of nodes, members and traversi come first because every array below is
            ' sized from them.
            InputIndGen(TxtInp, TxtEco, TelG.Nodi, TelG.Aste, TelG.Traversi, ER)
            If ER Then Exit Sub
            ' The counts of materials, sections and resistance domains are read here, before any
            ' table, with the version from the header passed on.
            InputIndMatSez(TxtInp, TxtEco, Info.Vers, MatCorr.NumMat, SezCorr.NumSez, DomRes.nDom, ER)
            If ER Then Exit Sub
            Dim M, N, O, P, Q As Integer
            M = TelG.Nodi
            N = TelG.Aste
            O = TelG.Traversi
            P = SezCorr.NumSez
            Q = MatCorr.NumMat
            ' Arrays run from 1 to their count, and index 0 is left unused. NI holds, for each
            ' traverso, a list of node numbers closed by a 0, which is what the scans in
            ' EseguiCalcoloGen and CalcoloGen_2_Risol rely on, so M + O slots cover every node
            ' plus one terminator per traverso. Example: two traversi with nodes 4,5 and 7 give NI
            ' = 4,5,0,7,0.
            ReDim TelG.X(M), TelG.Y(M), TelG.V(M), TelG.KV(M, 3), TelG.SiglaN(M), TelG.SN(M), TelG.NI(M + O), TelG.NodTrav(O), TelG.TipoAsta(N)
            ReDim TelG.Estr(N, 2), TelG.NT(N), TelG.SA(N), TelG.B(N), TelG.K(N), TelG.TrRig(N, 2), TelG.KrMol(N, 2), TelG.Dom(N, 2), TelG.Easta(N), TelG.Gasta(N)
            ReDim MatCorr.E(Q), MatCorr.G(Q), MatCorr.Ni(Q)
            ReDim SezCorr.FS(P), SezCorr.B(P), SezCorr.H(P), SezCorr.A(P), SezCorr.AT(P), SezCorr.I(P), SezCorr.Sigla(P), SezCorr.Mat(P)
            ReDim DomRes.DatiR(DomRes.nDom)
            ' Carp starts off and only InputNodiGen can turn it on.
            TelG.Carp = False
            InputNodiGen(TxtInp, TxtEco, TelG.Nodi, TelG.X, TelG.Y, TelG.V, TelG.VCed, TelG.KV, TelG.SiglaN, TelG.Carp, ER)
            If ER Then Exit Sub
            ' Without traversi the Carp flag is cleared, so DefinisciCarpenteria runs only on
            ' frames that have traversi.
            If O = 0 Then TelG.Carp = False
            InputTraversiGen(TxtInp, TxtEco, O, M, TelG.NI, TelG.NodTrav, ER)
            If ER Then Exit Sub
            InputSistMisura(TxtInp, TxtEco, Info.SistInt, ER)
            If ER Then Exit Sub
            Dim E0, E1, G0, G1 As Double
            ' With no material table, one material is built at index 1 from the moduli E0 and G0,
            ' and Ni is fixed at 0.1. E1 and G1 are read but not kept. NumMat stays 0, which
            ' StampaGeomGen uses to print the moduli instead of a table.
            If Q = 0 Then
                InputModElast(TxtInp, TxtEco, Info.SistInt, E1, G1, E0, G0, ER)
                If ER Then Exit Sub
                ' The earlier ReDim with Q = 0 left only index 0, so the arrays are grown to hold
                ' material 1.
                ReDim MatCorr.E(1), MatCorr.G(1), MatCorr.Ni(1)
                MatCorr.E(1) = E0
                MatCorr.G(1) = G0
                MatCorr.Ni(1) = 0.1
            Else
                InputMateriali(TxtInp, TxtEco, Info.SistInt, MatCorr.NumMat, MatCorr.E, MatCorr.G, MatCorr.Ni, ER)
                If ER Then Exit Sub
            End If
            InputSezioni(TxtInp, TxtEco, MatCorr.NumMat, SezCorr.NumSez, SezCorr.FS, SezCorr.B, SezCorr.H, SezCorr.A, SezCorr.I, SezCorr.AT, SezCorr.Sigla, SezCorr.Mat, ER)
            If ER Then Exit Sub
            InputDatiDomini(TxtInp, TxtEco, Info.Vers, DomRes.nDom, DomRes.DatiR, ER)
            If ER Then Exit Sub
            InputAsteGen(TxtInp, TxtEco, M, N, P, DomRes.nDom, TelG.Estr, TelG.NT, TelG.TipoAsta, TelG.Wnkl, TelG.B, TelG.K, TelG.TraRig, TelG.TrRig, TelG.MolRot, TelG.KrMol, TelG.Dom, ER)
            If ER Then Exit Sub

            ' Builds Res1 and Res2 from each member's Dom entries and the domain data.
            ' Verifica_AsteGen and the pushover limit checks read these later.
            AssegnaDomini(TelG.Aste, TelG.Dom, DomRes.DatiR, TelG.Res1, TelG.Res2)
            If TelG.Carp Then
                DefinisciCarpenteria(M, N, O, TelG.X, TelG.NI, TelG.SiglaN, TelG.Estr, TelG.SN, TelG.SA)
            End If

            For I = 1 To N
                J = TelG.NT(I)
                TelG.Easta(I) = MatCorr.E(SezCorr.Mat(J))
                TelG.Gasta(I) = MatCorr.G(SezCorr.Mat(J))
            Next

            ' Output is reset and the geometry printed before any load block, so each block's
            ' printout follows it.
            ResetTesto(TxtOut)
            StampaGeomGen(TxtOut, Info, TelG, MatCorr, SezCorr, DomRes)
            ' Both counters grow by one for each block read, and they also index TelG.Car and
            ' TelG.PO.
            TelG.nCar = 0
            TelG.nPO = 0
            Dim IntestC As String = ""
            Dim PushOv As Boolean = False
            Dim MoAn As Boolean = False
            Dim nMod As Short = 0
            Dim TipoAna As Short
            ' Each block after the geometry is either a linear load case or a pushover, chosen by
            ' PushOv; blocks are read until no data remain.
            Do Until Not AncoraDati(TxtInp, 1)
                InputIntestCar(TxtInp, TxtEco, IntestC, Info.Vers, ER)
                ' Val reads the leading number of the version string, and versions up to 5.1 use
                ' the older analysis-type line.
                If Val(Info.Vers) <= 5.1 Then
                    InputTipoAnalisi51Gen(TxtInp, TxtEco, TipoAna, PushOv, MoAn, nMod, ER)
                Else
                    InputTipoAnalisi(TxtInp, TxtEco, TipoAna, PushOv, MoAn, nMod, Info.Vers, ER)
                End If
                If Not PushOv Then
                    'Schema di carico
                    TelG.nCar += 1
                    ' IP is the new case number, equal to the count just incremented.
                    Dim IP As Integer = TelG.nCar
                    EcoDati(TxtEco, "    Schema di carico n. " & IP, ER)
                    ' ReDim Preserve grows the case arrays by one and keeps the earlier cases.
                    ' FMod is grown here as well, although EseguiCalcoloGen sizes it again.
                    ReDim Preserve TelG.Car(IP), TelG.IntestCar(IP), TelG.FMod(IP)
                    ' The new case's load arrays are sized to the geometry, and the third
                    ' dimension of Fast is nMaxFasta.
                    ReDim TelG.Car(IP).F(M, 3), TelG.Car(IP).Fast(N, nMaxFasta, 4), TelG.Car(IP).P(N, 2), TelG.Car(IP).CarAsta(N)
                    For I = 1 To N
                        ' Each member's list of loads starts with the single slot 0, so the arrays
                        ' exist before the readers fill them.
                        ReDim TelG.Car(IP).CarAsta(I).x0(0), TelG.Car(IP).CarAsta(I).Fx(0), TelG.Car(IP).CarAsta(I).Fy(0), TelG.Car(IP).CarAsta(I).Mz(0)
                    Next
                    ReDim TelG.Car(IP).Mas(0)
                    TelG.IntestCar(IP) = IntestC
                    TelG.Car(IP).TipoAna = TipoAna
                    TelG.Car(IP).MoAn = MoAn
                    ' On the old layout nMod comes from the analysis-type line, while the newer
                    ' InputCarGen returns it itself.
                    If Val(Info.Vers) <= 5.1 Then
                        TelG.Car(IP).nMod = nMod
                        InputCarGen51(TxtInp, TxtEco, TelG.Car(IP).MoAn, M, N, O, Info.SistInt, TelG.Car(IP).QN, TelG.Car(IP).QA, TelG.Car(IP).F, TelG.Car(IP).P, TelG.Car(IP).Mas, TelG.Car(IP).Spettro, ER)
                        If ER Then Exit Sub
                    Else
                        InputCarGen(TxtInp, TxtEco, TelG.Car(IP).TipoAna, M, N, O, Info.SistInt, TelG.TipoAsta, TelG.Car(IP).QN, TelG.Car(IP).QA, TelG.Car(IP).QAf, TelG.Car(IP).F, TelG.Car(IP).CarAsta, TelG.Car(IP).Fast, TelG.Car(IP).P, TelG.Car(IP).nMod, TelG.Car(IP).Mas, TelG.Car(IP).Spettro, TelG.Car(IP).SpoTrav, ER)
                        If ER Then Exit Sub
                    End If
                    ' Each case is printed as soon as it has been read, after the geometry.
                    StampaCarIntest(TxtOut, TelG.IntestCar(IP), TelG.Car(IP).TipoAna, IP)
                    StampaCarGenLin(TxtOut, IP, M, N, O, TelG.Car(IP), TelG.FMod(IP))
                Else
                    'Pushover
                    TelG.nPO += 1
                    Dim IP As Integer = TelG.nPO
                    EcoDati(TxtEco, "    Pushover n. " & IP, ER)
                    ' Pushover arrays grow by one in the same way, keeping the earlier pushovers.
                    ReDim Preserve TelG.PO(IP), TelG.IntestPO(IP)
                    ' Both the vertical loads (CarV) and the lateral force pattern (CarF) are
                    ' sized, though CarF is filled only for TipoPO 1.
                    ReDim TelG.PO(IP).CarV.F(M, 3), TelG.PO(IP).CarV.Fast(N, nMaxFasta, 4), TelG.PO(IP).CarV.P(N, 2), TelG.PO(IP).CarV.CarAsta(N)
                    For I = 1 To N
                        ReDim TelG.PO(IP).CarV.CarAsta(I).x0(0), TelG.PO(IP).CarV.CarAsta(I).Fx(0), TelG.PO(IP).CarV.CarAsta(I).Fy(0), TelG.PO(IP).CarV.CarAsta(I).Mz(0)
                    Next
                    ReDim TelG.PO(IP).CarF.F(M, 3), TelG.PO(IP).CarF.Fast(N, nMaxFasta, 4), TelG.PO(IP).CarF.P(N, 2), TelG.PO(IP).CarF.CarAsta(N)
                    For I = 1 To N
                        ReDim TelG.PO(IP).CarF.CarAsta(I).x0(0), TelG.PO(IP).CarF.CarAsta(I).Fx(0), TelG.PO(IP).CarF.CarAsta(I).Fy(0), TelG.PO(IP).CarF.CarAsta(I).Mz(0)
                    Next
                    ' Pushover masses have one entry per traverso.
                    ReDim TelG.PO(IP).Mas(O)
                    TelG.IntestPO(IP) = IntestC
                    With TelG.PO(IP)
                        InputDatiPO(TxtInp, TxtEco, M, .TipoPO, .MetVal, .MetBil, .MetSpo, .SegnoPO, .nModiPO, .ModPO, .PassoPO, .PassoVbPO, .NodoRif, .SpoMax, ER)
                    End With
                    If ER Then Exit Sub
                    InputMasseGen(TxtInp, TxtEco, O, TelG.PO(IP).Mas, ER)
                    If ER Then Exit Sub
                    InputSpettro(TxtInp, TxtEco, PushOv, TelG.PO(IP).Spettro, ER)
                    If ER Then Exit Sub
                    ' The vertical loads of a pushover are always read as a static case (type 1).
                    TelG.PO(IP).CarV.TipoAna = 1
                    InputCarGen(TxtInp, TxtEco, TelG.PO(IP).CarV.TipoAna, M, N, O, Info.SistInt, TelG.TipoAsta, TelG.PO(IP).CarV.QN, TelG.PO(IP).CarV.QA, TelG.PO(IP).CarV.QAf, TelG.PO(IP).CarV.F, TelG.PO(IP).CarV.CarAsta, TelG.PO(IP).CarV.Fast, TelG.PO(IP).CarV.P, TelG.PO(IP).CarV.nMod, TelG.PO(IP).CarV.Mas, TelG.PO(IP).CarV.Spettro, TelG.PO(IP).CarV.SpoTrav, ER)
                    If ER Then Exit Sub
                    ' A node force pattern is read only for TipoPO 1. The other types build their
                    ' lateral loads from modal analysis in EseguiCalcoloGen_DeterminaRisF.
                    If TelG.PO(IP).TipoPO = 1 Then
                        InputForPO(TxtInp, TxtEco, "G", M, O, TelG.NodTrav, TelG.PO(IP).CarF, ER)
                        If ER Then Exit Sub
                    End If
                    ' Pushover headers use the fixed type code 111, as StampaGen does.
                    StampaCarIntest(TxtOut, TelG.IntestPO(IP), 111, IP)
                    StampaCarGenPO(TxtOut, IP, M, N, O, TelG.PO(IP))
                End If
            Loop
            ' Reached only after every block has been read without error.
            TelCorr = TelG
        End If
    End Sub

    ''' <summary>
    ''' Solves every linear case, then runs every pushover in order. Each pushover begins from the
    ''' vertical-load solution, advances in steps of the lateral pattern until the top displacement
    ''' reaches SpoMax or the analysis stops, and finally computes ag, Vy, Dy and Mu for types 1 and
    ''' 4. ER is set when a step fails. Results go into TelG and then into TelCorr.
    ''' </summary>
    Public Sub EseguiCalcoloGen(ByRef TelG As TelaioGen, ByRef ER As Boolean)
        Dim I As Integer
        Dim J As Integer
        Dim K As Integer = 0
        Dim C As CarGen
        Dim F As FormaModale
        Dim R As RisultatiGen
        ' K carries the error code. Code 5 means a zero on the main diagonal while factoring,
        ' reported as a labile frame.
        CalcoloGen_1_MatRig(TelG, "", K)
        If K <> 0 Then
            If K = 5 Then MsgBox("ERRORE 5 in TriangK2 - valore 0 nella diagonale principale di KAA (lo schema è labile)")
            Stop
            ER = True : Exit Sub
        End If
        ' Earlier results are discarded. FMod(0) is never used by a case, and the pushovers below
        ' use it as a scratch modal record.
        ReDim TelG.FMod(TelG.nCar), TelG.Ris(TelG.nCar)
        For I = 1 To TelG.nCar
            ' The case, its modal record and its results are worked on as locals and written back
            ' after the solve.
            C = TelG.Car(I)
            F = TelG.FMod(I)
            R = TelG.Ris(I)
            CalcoloGen_2_Risol(Info, TelG, C, R, F, True, K)
            If K <> 0 Then
                ' Code 11 means unbalanced nodes (ctet above 10 in CalcoloGen_2_Risol), and the
                ' user may keep the results anyway. Any other code sets ER, but the loop still
                ' solves the remaining cases.
                If K = 11 Then
                    If MsgBox("Squilibri non accettabili nei nodi; devo comunque stampare i risultati?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                        ER = True
                    End If
                Else
                    ER = True
                End If
            End If
            TelG.Car(I) = C
            TelG.FMod(I) = F
            TelG.Ris(I) = R
        Next I
        Dim ip As Integer
        For ip = 1 To TelG.nPO
            With TelG.PO(ip)
                ' A NodoRif of 0 means the highest node on the traversi is used as the control
                ' node.
                Dim Ntop As Short = .NodoRif
                If Ntop = 0 Then
                    'Determinazioni nodi più alti presenti
                    Dim YMax As Double = 0.0#
                    I = 0
                    For J = 1 To TelG.Traversi
                        Do
                            I = I + 1
                            If TelG.NI(I) <> 0 Then
                                If Ntop = 0 Or TelG.Y(TelG.NI(I)) > YMax Then
                                    Ntop = TelG.NI(I)
                                    YMax = TelG.Y(TelG.NI(I))
                                End If
                            End If
                        Loop Until TelG.NI(I) = 0
                    Next
                End If
                .NodoTop = Ntop

                ' Copies of the member types, section numbers and end springs, taken because
                ' DefinisciAsta_PO rewrites them in TelG during the steps. They are written back
                ' after the step loops.
                Dim TipAstaI(TelG.Aste) As String
                Dim NT(TelG.Aste) As Integer
                Dim KrMolI(TelG.Aste, 2) As Double
                For I = 1 To TelG.Aste
                    TipAstaI(I) = TelG.TipoAsta(I)
                    NT(I) = TelG.NT(I)
                    KrMolI(I, 1) = TelG.KrMol(I, 1)
                    KrMolI(I, 2) = TelG.KrMol(I, 2)
                Next I

                ' Index 1 and index 2 flags belong to the two member ends, matching columns 1 and
                ' 2 of KrMol. Each flag starts at -1 and is set to 0 only for the types and zero
                ' end springs listed below.
                ReDim .Stato.Cer1(TelG.Aste), .Stato.CrV1(TelG.Aste), .Stato.Snr1(TelG.Aste), .Stato.CrN1(TelG.Aste)
                ReDim .Stato.Cer2(TelG.Aste), .Stato.CrV2(TelG.Aste), .Stato.Snr2(TelG.Aste), .Stato.CrN2(TelG.Aste)
                For I = 1 To TelG.Aste
                    .Stato.Cer1(I) = -1
                    .Stato.CrV1(I) = -1
                    .Stato.Snr1(I) = -1
                    .Stato.CrN1(I) = -1
                    .Stato.Cer2(I) = -1
                    .Stato.CrV2(I) = -1
                    .Stato.Snr2(I) = -1
                    .Stato.CrN2(I) = -1
                    If TipAstaI(I) = "P" Or TipAstaI(I) = "C1" Then .Stato.Cer1(I) = 0
                    If TipAstaI(I) = "P" Or TipAstaI(I) = "C2" Then .Stato.Cer2(I) = 0
                    If (TipAstaI(I) = "M" Or TipAstaI(I) = "M1") And KrMolI(I, 1) = 0.0# Then .Stato.Cer1(I) = 0
                    If (TipAstaI(I) = "M" Or TipAstaI(I) = "M2") And KrMolI(I, 2) = 0.0# Then .Stato.Cer2(I) = 0
                Next I

                ' Ris(0) is reset to minimal arrays and will hold the vertical-load solution that
                ' the steps start from.
                ReDim .Ris(0), .Ris(0).R(0), .Ris(0).SpAs(0), .Ris(0).SpRe(0), .Ris(0).ForPia(0), .Ris(0).TagPia(0), .Ris(0).AzSquil(0, 3), .Ris(0).AzVel(0, 3), .Ris(0).AzVfix(0, 3), .Ris(0).vx(0), .Ris(0).vy(0), .Ris(0).rot(0), .Ris(0).M1(0), .Ris(0).M2(0), .Ris(0).V1(0), .Ris(0).V2(0), .Ris(0).N1(0), .Ris(0).N2(0), .Ris(0).CarSoll(0), .Ris(0).fi1(0), .Ris(0).fi2(0), .Ris(0).Delta(0)

                ReDim .Vb(0), .Dt(0), .ag(0), .Vy(0), .Dy(0), .Mu(0)
                C = .CarV
                ' F is only a workspace for the solver calls below.
                F = TelG.FMod(0)
                R = .Ris(0)
                ' Step 0 needs the stiffness of the input frame, which a pushover before this one
                ' may have left degraded.
                CalcoloGen_1_MatRig(TelG, "", K)
                CalcoloGen_2_Risol(Info, TelG, C, R, F, True, K)
                If K <> 0 Then ER = True
                .CarV = C
                .Ris(0) = R
                .Vb(0) = 0.0#
                ' Dt(0) is the control-node displacement under vertical loads alone. The step
                ' size, the stop test and SpoMax are measured from it.
                .Dt(0) = .Ris(0).vx(Ntop)
                .ag(0) = 0.0#
                Dim Ero As Boolean = False
                Dim Strutt As String = ""
                ' If the vertical loads alone exceed a member's resistance, Exit For abandons this
                ' pushover and every one after it.
                Verifica_AsteGen(TelG.Aste, TelG.Res1, TelG.Res2, .Ris(0), Ero, Strutt)
                If Ero Then
                    MsgBox("Esecuzione interrotta: superata resistenza per carichi verticali di PO " & ip & Strutt & " - le PO non verranno eseguite", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Sub EseguiCalcoloGen")
                    Exit For
                End If

                ' CarFor is the lateral-pattern case re-solved at each step. Its arrays are
                ' allocated once and reused.
                Dim RisFor As RisultatiGen, CarFor As CarGen, Molt As Double, MoltSpo As Double, TipoLim As Short
                CarFor.F = New Double(TelG.Nodi, 3) {}
                CarFor.Mas = New Double(TelG.Traversi) {}
                CarFor.SpoTrav = New Double(TelG.Traversi) {}
                CarFor.Fast = New Double(TelG.Aste, nMaxFasta, 4) {}
                CarFor.P = New Double(TelG.Aste, 2) {}
                CarFor.CarAsta = New CarAstaGen(TelG.Aste) {}
                For I = 1 To TelG.Aste
                    ReDim CarFor.CarAsta(I).x0(nMaxFasta), CarFor.CarAsta(I).Fx(nMaxFasta), CarFor.CarAsta(I).Fy(nMaxFasta), CarFor.CarAsta(I).Mz(nMaxFasta)
                Next I
                CarFor.Spettro = .Spettro

                Dim DeltaVb As Double
                Dim TagAto As Double

                ReDim RisFor.R(0), RisFor.SpAs(0), RisFor.SpRe(0), RisFor.ForPia(0), RisFor.TagPia(0), RisFor.AzSquil(0, 3), RisFor.AzVel(0, 3), RisFor.AzVfix(0, 3), RisFor.vx(0), RisFor.vy(0), RisFor.rot(0), RisFor.M1(0), RisFor.M2(0), RisFor.V1(0), RisFor.V2(0), RisFor.N1(0), RisFor.N2(0), RisFor.CarSoll(0), RisFor.fi1(0), RisFor.fi2(0), RisFor.Delta(0)

                ' Vm says whether the pattern is re-solved on the current frame. AggiornaStatoPO_F
                ' resets it after every step.
                Dim Vm As Boolean = True
                Dim Ksp As Short = 0
                Do
                    Ksp += 1
                    If Vm Then
                        ' A solver error ends the loop with Ksp back at the last completed step.
                        EseguiCalcoloGen_DeterminaRisF(TelG.PO(ip), CarFor, RisFor, F, False, K)
                        If K <> 0 Then
                            Ksp -= 1
                            Exit Do
                        End If
                        ' The checks run only when the base shear TagPia(1) and the control
                        ' displacement have opposite signs or one of them is zero. A zero
                        ' displacement stops the loop. Otherwise it stops when the ratio
                        ' TagPia(1)/vx is below 0.1% of the secant Vb/Dt of the last step.
                        ' Example: Vb = 200 and Dt = 0.05 give a secant of 4000 and a threshold of
                        ' 4, so TagPia(1) = -0.3 with vx = 0.1 (ratio 3) stops.
                        If RisFor.vx(Ntop) * RisFor.TagPia(1) <= 0.0# Then
                            If RisFor.vx(Ntop) = 0.0# Then
                                Ksp -= 1
                                Exit Do
                            End If
                            If Math.Abs(RisFor.TagPia(1) / RisFor.vx(Ntop)) < 0.001 * Math.Abs(TelG.PO(ip).Vb(Ksp - 1) / TelG.PO(ip).Dt(Ksp - 1)) Then
                                Ksp -= 1
                                Exit Do
                            End If
                        End If
                        ' TagAto is the base shear of the unit pattern. EseguiCalcoloGen_PassoPO
                        ' multiplies it by the step multiplier to add to Vb.
                        TagAto = RisFor.Vb
                    End If
                    Dim RhoM(TelG.Aste, 2) As Double, RhoV(TelG.Aste, 2) As Double, RhoN(TelG.Aste, 2) As Double
                    ' From the last stored step and the unit-pattern solution, MoltF_AstePO
                    ' returns the multiplier Molt allowed by the member limits, the kind of limit
                    ' TipoLim, and the per-member ratios RhoM, RhoV and RhoN used to update the
                    ' state.
                    MoltF_AstePO(TelG.Aste, TelG.Res1, TelG.Res2, TelG.PO(ip).Ris(Ksp - 1), RisFor, TelG.PO(ip).Stato, Molt, TipoLim, RhoM, RhoV, RhoN)
                    ' AvvLab is the progress of the control node since step 0, and NumPasL the
                    ' progress proposed for the step: AvvLab plus the displacement Molt would add.
                    Dim AvvLab As Double = TelG.PO(ip).Dt(Ksp - 1) - TelG.PO(ip).Dt(0)
                    Dim NumPasL As Double = AvvLab + Molt * RisFor.vx(Ntop)
                    ' ModPO 0 clamps only a step longer than PassoPO, and the clamp goes to the
                    ' next multiple of PassoPO past AvvLab. Otherwise any step crossing that
                    ' multiple is cut at it. Example with PassoPO 0.01 and AvvLab 0.023: a
                    ' proposal of 0.05 becomes Int(2.3 + 1.00001) * 0.01 = 0.03, while 0.027 stays
                    ' as it is under the second rule. The 1.00001 moves a value lying on a
                    ' multiple on to the next one.
                    If TelG.PO(ip).ModPO = 0 Then
                        If Math.Abs(NumPasL - AvvLab) > TelG.PO(ip).PassoPO Then NumPasL = Math.Sign(NumPasL) * Int(Math.Abs(AvvLab) / TelG.PO(ip).PassoPO + 1.00001) * TelG.PO(ip).PassoPO
                    Else
                        If Int(Math.Abs(AvvLab) / TelG.PO(ip).PassoPO + 1.00001) * TelG.PO(ip).PassoPO < Math.Abs(NumPasL) Then NumPasL = Math.Sign(NumPasL) * Int(Math.Abs(AvvLab) / TelG.PO(ip).PassoPO + 1.00001) * TelG.PO(ip).PassoPO
                    End If
                    ' The step multiplier is the advance divided by the unit-pattern control
                    ' displacement. Example: (0.03 - 0.023) / 0.1 = 0.07.
                    DeltaVb = (NumPasL - AvvLab) / RisFor.vx(Ntop)
                    EseguiCalcoloGen_PassoPO(Ksp, DeltaVb, TagAto, Ntop, RisFor, TelG.PO(ip))
                    ' Updates the member-end states by the step multiplier and returns Vm, which
                    ' decides whether the correction below runs and whether the pattern is
                    ' re-solved next time.
                    AggiornaStatoPO_F(TelG.Aste, RhoM, RhoV, RhoN, DeltaVb, TelG.PO(ip).Stato, Vm)
                    If Vm Then
                        ' With TipoLim 4, a step that needs correction is first stored again as an
                        ' extra zero-multiplier step, which advances Ksp.
                        Dim AzCor As Boolean = ChkAzioniCorr(TelG.Aste, TelG.PO(ip).Stato, TelG.PO(ip).Ris(Ksp), TelG.Res1, TelG.Res2)
                        If TipoLim = 4 Then
                            If AzCor Then EseguiCalcoloGen_SalvaPassoPO(Ksp, TagAto, Ntop, RisFor, TelG.PO(ip))
                        End If
                        If AzCor Then
                            ' Results are passed in with the value 3 and the originals saved
                            ' above. An error here sets K, which ends the loop.
                            CorrezionePassoPO_Gen(Ksp, TelG, TipAstaI, KrMolI, Ntop, F, 3, TelG.PO(ip), ER)
                            If ER Then K = 1
                        End If
                        ' Writes the new member types, sections and end springs into TelG from the
                        ' states and the saved originals, so the next stiffness build sees the
                        ' changed frame.
                        DefinisciAsta_PO(TelG.Aste, TelG.PO(ip).Stato, TipAstaI, KrMolI, TelG.TipoAsta, TelG.NT, TelG.KrMol)
                    End If
                Loop Until K > 0 Or Math.Abs(TelG.PO(ip).Dt(Ksp) - TelG.PO(ip).Dt(0)) + 0.00001 >= TelG.PO(ip).SpoMax
                ' nPassoLab records how many steps the force-controlled phase reached.
                .nPassoLab = Ksp

                ' When the target was not reached, a second phase imposes the displacement. It
                ' solves for the pattern multiplier that gives the top traverso the displacement
                ' Sa, then keeps stepping that solution until SpoMax is reached. This loop tests
                ' |Dt| itself, not the progress from Dt(0).
                If Math.Abs(TelG.PO(ip).Dt(Ksp) - TelG.PO(ip).Dt(0)) + 0.00001 < TelG.PO(ip).SpoMax Then
                    Dim PPO As Double = TelG.PO(ip).PassoPO
                    ' Sa is the spectral response at period 10.0 scaled by fixed factors. It is
                    ' imposed on traverso TelG.Traversi, the last one.
                    Dim Sa As Double = Risposta(10.0#, .Spettro) * 9.81 * 2.533029591058445
                    EseguiCalcoloGen_DeterminaRisF_SpoAss(TelG.Traversi, CSng(Sa), TelG.PO(ip), CarFor, RisFor, F, MoltSpo, False, K)
                    ' Codes 5 and 6 from the stiffness build leave this phase unrun and show a
                    ' message.
                    If K = 5 Or K = 6 Then
                        MsgBox("Pushover " & ip & ": non è stato possibile arrivare allo spostamento richiesto")
                    Else
                        TagAto = RisFor.Vb
                        Do
                            Ksp += 1
                            Dim AvvLab As Double = TelG.PO(ip).Dt(Ksp - 1) - TelG.PO(ip).Dt(0)
                            Dim NumPasL As Double = AvvLab + Math.Sign(AvvLab) * PPO
                            ' Each step goes to the next multiple of PPO past AvvLab, which
                            ' replaces the value just computed.
                            NumPasL = Math.Sign(NumPasL) * Int(Math.Abs(AvvLab) / PPO + 1.00001) * PPO
                            ' The solution was computed for an imposed Sa stored ×1000, so the
                            ' multiplier divides the advance by 1000 and by Sa.
                            DeltaVb = (NumPasL - AvvLab) / 1000.0# / Sa
                            EseguiCalcoloGen_PassoPO(Ksp, DeltaVb, TagAto, Ntop, RisFor, TelG.PO(ip))
                        Loop Until Math.Abs(TelG.PO(ip).Dt(Ksp)) + 0.00001 >= TelG.PO(ip).SpoMax
                    End If
                End If
                ' The frame returns to its input members before any later pushover, the printout
                ' or the modal run below.
                For I = 1 To TelG.Aste
                    TelG.TipoAsta(I) = TipAstaI(I)
                    TelG.NT(I) = NT(I)
                    TelG.KrMol(I, 1) = KrMolI(I, 1)
                    TelG.KrMol(I, 2) = KrMolI(I, 2)
                Next I

                ' For types 1 and 4, a modal analysis with as many modes as traversi is run on the
                ' restored frame. Its first period FB, top displacement dve and base shear Vb feed
                ' the CalcoloAg routines, which fill ag, Vy, Dy and Mu.
                If .TipoPO = 1 Or .TipoPO = 4 Then
                    'Nel caso di PO con Ncicli ancora da definire è bene calcolare qui la eventuale sollecitazione ultima
                    CarFor.TipoAna = 2
                    CarFor.MoAn = True
                    CarFor.nMod = TelG.Traversi
                    CarFor.Mas = .Mas
                    CarFor.Spettro = .Spettro
                    ' K and ER are cleared, so an error from this pushover's steps does not carry
                    ' into this analysis.
                    K = 0
                    ER = False
                    CalcoloGen_1_MatRig(TelG, "", K)
                    If K <> 0 Then
                        If K = 5 Then MsgBox("ERRORE 5 in TriangK2 - valore 0 nella diagonale principale di KAA (lo schema è labile)")
                        Stop
                    End If
                    CalcoloGen_2_Risol(Info, TelG, CarFor, RisFor, F, True, K)
                    If K <> 0 Then ER = True
                    If ER Then Stop
                    Dim FB As Double = F.T(1)
                    Dim dve As Double = RisFor.vx(Ntop)
                    Dim Vb As Double = RisFor.Vb
                    If .TipoPO = 1 Then
                        ' Masses as the modal analysis takes them (divided by 10 outside SI).
                        CalcoloAg(.MetVal, .MetBil, TelG.Traversi, .Vb, .Dt, FB, Vb, dve, .Spettro, .Ris(1).ForPia, If(Info.SistInt, .Mas, .Mas.Select(Function(X) X / 10.0#).ToArray()), .ag, .Vy, .Dy, .Mu)
                    ElseIf .TipoPO = 4 Then
                        CalcoloAg_4(.Vb, .Dt, FB, .ag, .Vy, .Dy, .Mu)
                    End If
                Else
                    'CalcoloAg_0 (In VBA) - Ma anche qua deve essere definito come aggiuntivo
                End If
                EseguiCalcoloGen_VbAssegnati("", .ag, .Vb, .Dt)

                ' Only the grid-stepping mode (ModPO other than 0) passes its steps to
                ' CancellaPassi, with the step size, after everything above has used them.
                If TelG.PO(ip).ModPO <> 0 Then
                    CancellaPassi(TelG.PO(ip).PassoPO, TelG.Aste, TelG.PO(ip))
                End If
            End With
        Next ip
        TelCorr = TelG
    End Sub

    ''' <summary>
    ''' Solves the frame under the pushover's lateral pattern on the current stiffness. TipoPO 1
    ''' applies the x components of the CarF node forces as a static case. Type 2 uses the modal
    ''' combination of up to nModiPO modes. Types 3 and 4 run that modal case and then a
    ''' displacement-imposed case built from its traversi displacements. ErCod returns the first
    ''' failing stage.
    ''' </summary>
    Private Sub EseguiCalcoloGen_DeterminaRisF(ByRef PO As Pushover, ByRef CarF As CarGen, ByRef RisF As RisultatiGen, ByRef FM As FormaModale, ByVal MostraEr As Boolean, ByRef ErCod As Integer)
        Dim I As Short
        ' On an early exit these arrays hold only index 0, so nothing from the previous step
        ' survives in them.
        ReDim RisF.vx(0), RisF.vy(0), RisF.rot(0), RisF.M1(0), RisF.M2(0), RisF.V1(0), RisF.V2(0), RisF.N1(0), RisF.N2(0), RisF.ForPia(0), RisF.SpAs(0), RisF.SpRe(0), RisF.AzSquil(0, 3), RisF.R(0)
        ErCod = 0
        CalcoloGen_1_MatRig(TelG, "", ErCod)
        If ErCod <> 0 Then Exit Sub
        If PO.TipoPO = 1 Then
            ' Only the x component (column 1) of each node force is copied, and the other
            ' components stay zero.
            CarF.F = New Double(TelG.Nodi, 3) {}
            For I = 1 To TelG.Nodi
                CarF.F(I, 1) = PO.CarF.F(I, 1)
            Next
            CarF.QN = TelG.Nodi
            CarF.QAf = 0
            CarF.QA = 0
            CarF.MoAn = False
            CarF.TipoAna = 1
            CarF.Spettro = PO.Spettro
            CalcoloGen_2_Risol(Info, TelG, CarF, RisF, FM, MostraEr, ErCod)
            If ErCod <> 0 Then Exit Sub
            ' Storey forces are replaced by those obtained from the node forces on each traverso.
            ProGen.CalcolaForzeTraversi(TelG.Traversi, TelG.NI, CarF.F, RisF.ForPia)
        ElseIf PO.TipoPO = 2 Then
            CarF.TipoAna = 2
            CarF.MoAn = True
            ' The number of modes is capped at the number of traversi.
            CarF.nMod = Math.Min(PO.nModiPO, TelG.Traversi)
            CarF.Mas = PO.Mas
            CarF.Spettro = PO.Spettro
            CalcoloGen_2_Risol(Info, TelG, CarF, RisF, FM, MostraEr, ErCod)
            If ErCod <> 0 Then Exit Sub
        ElseIf PO.TipoPO = 3 Or PO.TipoPO = 4 Then
            CarF.TipoAna = 2
            CarF.MoAn = True
            CarF.nMod = Math.Min(PO.nModiPO, TelG.Traversi)
            CarF.Mas = PO.Mas
            CarF.Spettro = PO.Spettro
            CalcoloGen_2_Risol(Info, TelG, CarF, RisF, FM, MostraEr, ErCod)
            If ErCod <> 0 Then Exit Sub
            ' The second solve imposes traversi displacements stored ×1000. MetSpo 1 takes the
            ' absolute values SpAs. Otherwise it sums the relative values SpRe from traverso 1
            ' upward, starting from SpoTrav(0) = 0. Example: SpRe 0.002 and 0.003 give 2 and 5.
            CarF.TipoAna = 3
            CarF.MoAn = False
            CarF.SpoTrav = New Double(TelG.Traversi) {}
            For I = 1 To TelG.Traversi
                If PO.MetSpo = 1 Then
                    CarF.SpoTrav(I) = RisF.SpAs(I) * 1000.0#
                Else
                    CarF.SpoTrav(I) = CarF.SpoTrav(I - 1) + RisF.SpRe(I) * 1000.0#
                End If
            Next I
            CalcoloGen_2_Risol(Info, TelG, CarF, RisF, FM, MostraEr, ErCod)
            If ErCod <> 0 Then Exit Sub
        End If
        ' SegnoPO 2 reverses the direction for the modal types by negating every result field and
        ' Vb. Type 1 keeps the sign of its input forces.
        If (PO.TipoPO = 2 Or PO.TipoPO = 3 Or PO.TipoPO = 4) And PO.SegnoPO = 2 Then
            'Nel caso in cui il segno sia negativo cambia il segno dei risultati calcolati normalmente in segno positivo
            ProdottoCostVet(-1.0#, RisF.R, RisF.R, ErCod)
            ProdottoCostVet(-1.0#, RisF.SpAs, RisF.SpAs, ErCod)
            ProdottoCostVet(-1.0#, RisF.SpRe, RisF.SpRe, ErCod)
            ProdottoCostMat(-1.0#, RisF.AzSquil, RisF.AzSquil, ErCod)
            ProdottoCostVet(-1.0#, RisF.ForPia, RisF.ForPia, ErCod)
            ProdottoCostVet(-1.0#, RisF.TagPia, RisF.TagPia, ErCod)
            ProdottoCostVet(-1.0#, RisF.vx, RisF.vx, ErCod)
            ProdottoCostVet(-1.0#, RisF.vy, RisF.vy, ErCod)
            ProdottoCostVet(-1.0#, RisF.rot, RisF.rot, ErCod)
            ProdottoCostVet(-1.0#, RisF.M1, RisF.M1, ErCod)
            ProdottoCostVet(-1.0#, RisF.M2, RisF.M2, ErCod)
            ProdottoCostVet(-1.0#, RisF.V1, RisF.V1, ErCod)
            ProdottoCostVet(-1.0#, RisF.V2, RisF.V2, ErCod)
            ProdottoCostVet(-1.0#, RisF.N1, RisF.N1, ErCod)
            ProdottoCostVet(-1.0#, RisF.N2, RisF.N2, ErCod)
            ProdottoCostVet(-1.0#, RisF.fi1, RisF.fi1, ErCod)
            ProdottoCostVet(-1.0#, RisF.fi2, RisF.fi2, ErCod)
            ProdottoCostVet(-1.0#, RisF.Delta, RisF.Delta, ErCod)
            RisF.Vb = -RisF.Vb
        End If
    End Sub

    ''' <summary>
    ''' Finds the multiplier Molt of the TipoPO-1 pattern f and the other traversi displacements u
    ''' for which traverso NumTrav moves by SpoTrav, with Klat·u = Molt·f. Column NumTrav of a copy
    ''' of Klat is replaced by -f, the right-hand side becomes -Klat(:,NumTrav)·SpoTrav, and the
    ''' solved entry NumTrav is then Molt. The scaled forces are then solved as an
    ''' imposed-displacement case.
    ''' </summary>
    Private Sub EseguiCalcoloGen_DeterminaRisF_SpoAss(ByVal NumTrav As Integer, ByVal SpoTrav As Single, ByRef PO As Pushover, ByRef CarF As CarGen, ByRef RisF As RisultatiGen, ByRef FM As FormaModale, ByRef Molt As Double, ByVal MostraEr As Boolean, ByRef ErCod As Integer)
        Dim NumTr As Integer = TelG.Traversi
        Dim ForTrav As Double()
        Dim F_Ipot(NumTr, NumTr) As Double, FlessIpot(NumTr, NumTr) As Double
        Dim TmpVec As Double() = New Double(NumTr) {}, SpoIpot As Double() = New Double(NumTr) {}
        Dim I As Short, J As Integer
        ReDim RisF.vx(0), RisF.vy(0), RisF.rot(0), RisF.M1(0), RisF.M2(0), RisF.V1(0), RisF.V2(0), RisF.N1(0), RisF.N2(0), RisF.ForPia(0), RisF.SpAs(0), RisF.SpRe(0), RisF.AzSquil(0, 3), RisF.R(0)
        ErCod = 0
        CalcoloGen_1_MatRig(TelG, "", ErCod)
        ' Codes 5 and 6 return to the caller, which reports that the displacement could not be
        ' reached.
        If ErCod = 5 Or ErCod = 6 Then Exit Sub
        If ErCod <> 0 And ErCod <> 5 And ErCod <> 6 Then Stop
        CarF.F = New Double(TelG.Nodi, 3) {}
        For I = 1 To TelG.Nodi
            CarF.F(I, 1) = PO.CarF.F(I, 1)
        Next
        ReDim ForTrav(TelG.Traversi)
        ProGen.CalcolaForzeTraversi(TelG.Traversi, TelG.NI, CarF.F, ForTrav)
        ' A pattern with no force on any traverso is replaced by a unit force on each one.
        Dim CondNorm As Boolean = True
        For J = 1 To TelG.Traversi
            If ForTrav(J) <> 0.0# Then CondNorm = False
        Next
        If CondNorm Then
            For J = 1 To TelG.Traversi
                ForTrav(J) = 1.0#
            Next
        End If
        DuplicaMat(TelG.Klat, F_Ipot, ErCod)
        If ErCod <> 0 Then Stop
        For I = 1 To TelG.Traversi
            ' The right-hand side is built from the original column before that column is
            ' overwritten with the pattern.
            TmpVec(I) = -F_Ipot(I, NumTrav) * SpoTrav
            F_Ipot(I, NumTrav) = -ForTrav(I)
        Next I
        DuplicaMat(F_Ipot, FlessIpot, ErCod)
        If ErCod <> 0 Then Stop
        InversaMat(FlessIpot, ErCod)
        If ErCod <> 0 Then Stop
        ProdottoMatVet(FlessIpot, TmpVec, SpoIpot, ErCod)
        If ErCod <> 0 Then Stop
        For I = 1 To TelG.Traversi
            If I = NumTrav Then
                ' Displacements are stored ×1000, the scale CalcoloGen_2_Risol divides out for
                ' type 3.
                CarF.SpoTrav(I) = SpoTrav * 1000
                Molt = SpoIpot(I)
            Else
                CarF.SpoTrav(I) = SpoIpot(I) * 1000.0#
            End If
        Next I
        ' Node forces are scaled by Molt so that the printed forces and ForPia match the imposed
        ' displacement.
        For I = 1 To TelG.Nodi
            CarF.F(I, 1) = CarF.F(I, 1) * Molt
        Next
        CarF.QN = TelG.Nodi
        CarF.QAf = 0
        CarF.QA = 0
        CarF.MoAn = False
        CarF.TipoAna = 3
        CarF.Spettro = PO.Spettro
        CalcoloGen_2_Risol(Info, TelG, CarF, RisF, FM, MostraEr, ErCod)
        If ErCod <> 0 Then Stop
        ProGen.CalcolaForzeTraversi(TelG.Traversi, TelG.NI, CarF.F, RisF.ForPia)
    End Sub

    ''' <summary>
    ''' Appends step Passo to the pushover. Vb grows by the unit base shear times MoltF, and the
    ''' results combine the previous step with RisF scaled by MoltF. Dt is the new control
    ''' displacement. For types 2 to 4, ag grows by MoltF times the spectrum value Qv. Example:
    ''' Vb(Passo - 1) = 120, Vb = 50 and MoltF = 0.4 give 140.
    ''' </summary>
    Private Sub EseguiCalcoloGen_PassoPO(ByVal Passo As Short, ByVal MoltF As Double, ByVal Vb As Double, ByVal NodoTop As Short, ByVal RisF As RisultatiGen, ByRef PO As Pushover)
        ReDim Preserve PO.Ris(Passo)
        ' The new step's result arrays are set to size 0, and RisultatiFinePassoPO fills them.
        ReDim PO.Ris(Passo).R(0), PO.Ris(Passo).SpAs(0), PO.Ris(Passo).SpRe(0), PO.Ris(Passo).ForPia(0), PO.Ris(Passo).TagPia(0), PO.Ris(Passo).AzSquil(0, 3), PO.Ris(Passo).AzVel(0, 3), PO.Ris(Passo).AzVfix(0, 3), PO.Ris(Passo).vx(0), PO.Ris(Passo).vy(0), PO.Ris(Passo).rot(0), PO.Ris(Passo).M1(0), PO.Ris(Passo).M2(0), PO.Ris(Passo).V1(0), PO.Ris(Passo).V2(0), PO.Ris(Passo).N1(0), PO.Ris(Passo).N2(0), PO.Ris(Passo).CarSoll(0), PO.Ris(Passo).fi1(0), PO.Ris(Passo).fi2(0), PO.Ris(Passo).Delta(0)
        ReDim Preserve PO.MoltF(Passo), PO.Vb(Passo), PO.Dt(Passo), PO.ag(Passo)
        Dim Qv As Double
        ' Qv is Asp(1) for spectrum type 1, otherwise Alfa.
        If PO.Spettro.TipoSpettro = 1 Then Qv = PO.Spettro.Asp(1) Else Qv = PO.Spettro.Alfa
        PO.Stato.Passo = Passo
        PO.MoltF(Passo) = MoltF
        PO.Vb(Passo) = PO.Vb(Passo - 1) + Vb * MoltF
        RisultatiFinePassoPO(TelG.Nodi, TelG.Aste, TelG.Traversi, TelG.X, TelG.Y, TelG.Estr, PO.CarV.CarAsta, MoltF, PO.Ris(Passo - 1), RisF, PO.Ris(Passo))
        PO.Dt(Passo) = PO.Ris(Passo).vx(NodoTop)
        If PO.TipoPO = 2 Or PO.TipoPO = 3 Or PO.TipoPO = 4 Then
            PO.ag(Passo) = PO.ag(Passo - 1) + MoltF * Qv
        End If
    End Sub

    ''' <summary>
    ''' Records an extra step with a zero multiplier. Passo is ByRef, so the caller's step count
    ''' advances too. Vb and ag repeat the previous step, and the results are built from it with a
    ''' zero multiplier.
    ''' </summary>
    Private Sub EseguiCalcoloGen_SalvaPassoPO(ByRef Passo As Short, ByVal Vb As Double, ByVal NodoTop As Short, ByVal RisF As RisultatiGen, ByRef PO As Pushover)
        Passo += 1
        ReDim Preserve PO.Ris(Passo), PO.MoltF(Passo), PO.Vb(Passo), PO.Dt(Passo), PO.ag(Passo)
        Dim MoltF As Double = 0.0#
        PO.Stato.Passo = Passo
        PO.MoltF(Passo) = MoltF
        PO.Vb(Passo) = PO.Vb(Passo - 1) + Vb * MoltF
        RisultatiFinePassoPO(TelG.Nodi, TelG.Aste, TelG.Traversi, TelG.X, TelG.Y, TelG.Estr, PO.CarV.CarAsta, MoltF, PO.Ris(Passo - 1), RisF, PO.Ris(Passo))
        PO.Dt(Passo) = PO.Ris(Passo).vx(NodoTop)
        If PO.TipoPO = 2 Or PO.TipoPO = 3 Or PO.TipoPO = 4 Then PO.ag(Passo) = PO.ag(Passo - 1)
    End Sub

    ''' <summary>
    ''' Given a non-empty file name, reads a list of base-shear values from it and writes a file
    ''' with the same name and extension .out. The first line is 0, 0, Dt(0), then one line of ag,
    ''' Vb and Dt for each value lying strictly between two stored steps, with ag and Dt
    ''' interpolated. NN only moves forward, so values must ascend. Once NN passes the last step the
    ''' remaining values are not written.
    ''' </summary>
    Private Sub EseguiCalcoloGen_VbAssegnati(ByVal FI As String, ByVal ag As Double(), ByVal Vb As Double(), ByVal Dt As Double())
        If FI = "" Then Exit Sub
        Dim NVb As Short
        Dim FO As Short, PB, Dta, agI As Double, NumV As String()
        ReDim NumV(0)
        LeggiDati(FI, NumV, NVb)
        FO = FreeFile()
        FileOpen(FO, NomeSenzaEstens(FI) & ".out", OpenMode.Output)
        Print(FO, 0, 0, Dt(0), ControlChars.Cr)
        Dim NN As Short = 1
        Dim PassP As Short
        For PassP = 1 To NVb
            PB = Val(NumV(PassP))
            Do
                If PB > Vb(NN - 1) And PB < Vb(NN) Then
                    Dta = ValInterpol(PB, Vb(NN - 1), Vb(NN), Dt(NN - 1), Dt(NN))
                    agI = ValInterpol(PB, Vb(NN - 1), Vb(NN), ag(NN - 1), ag(NN))
                    Print(FO, agI, PB, Dta, ControlChars.Cr)
                    Exit Do
                End If
                NN = NN + 1
                If NN > UBound(Vb) Then Exit For
            Loop
        Next
        FileClose(FO)
    End Sub

    ''' <summary>
    ''' Numbers the unknowns, assembles the stiffness split into the traversi block KTT, the
    ''' coupling KTA and the banded block KAA of half-band SB, then has Triangolarizza factor them
    ''' and fill Klat (Ntrav by Ntrav). The counts Ntr, Nlat, NZ and SB are kept in TelG for
    ''' CalcoloGen_2_Risol. A non-empty OutMatLat writes Klat row by row to that file.
    ''' </summary>
    Public Sub CalcoloGen_1_MatRig(ByRef TelG As TelaioGen, ByVal OutMatLat As String, ByRef ErCod As Integer)
        Dim FO As Short
        Dim I, J, NumT, NumAS As Integer
        Dim NumN As Integer = TelG.Nodi
        Dim Ntrav As Integer, Nlat As Integer, NZ As Integer, SB As Integer
        NumAS = TelG.Aste
        NumT = TelG.Traversi
        ' Klat is cleared first, so without traversi it stays a 0 by 0 matrix.
        ReDim TelG.Klat(0, 0)
        ReDim TelG.N(NumN, 3)
        ReDim TelG.PI(NumT)
        ' Traversi keep their input order, 1 to NumT.
        For I = 1 To NumT
            TelG.PI(I) = I
        Next I

        Incognite(NumN, NumAS, NumT, TelG.TipoAsta, TelG.Estr, TelG.V, TelG.NI, TelG.PI, TelG.NodFond, TelG.F_nodo, TelG.N, TelG.F_spo, Ntrav, Nlat, NZ, SB)
        TelG.Ntr = Ntrav
        TelG.Nlat = Nlat
        TelG.NZ = NZ
        TelG.SB = SB
        If Ntrav <> Nlat Then Stop      'caso mai verificatosi
        If Ntrav = 0 Then
            ' The columns of KTA and the rows of KAA cover the NZ - Ntrav unknowns that are not
            ' traversi translations.
            ReDim TelG.KTT(0, 0), TelG.KTA(0, NZ - Ntrav)
        Else
            ReDim TelG.KTT(Ntrav, Ntrav), TelG.KTA(Ntrav, NZ - Ntrav), TelG.Klat(Ntrav, Ntrav)
        End If
        ReDim TelG.KAA(NZ - Ntrav, SB)
        MatRigStruttura(Info.DefTag, TelG.VCed, NumN, NumAS, TelG.Estr, TelG.TipoAsta, TelG.NT, TelG.TrRig, TelG.KrMol, TelG.X, TelG.Y, TelG.KV, SezCorr.A, SezCorr.AT, SezCorr.I, TelG.K, TelG.B, TelG.Easta, TelG.Gasta, TelG.N, Ntrav, SB, TelG.KTT, TelG.KTA, TelG.KAA)
        Triangolarizza(Ntrav, SB, TelG.KTT, TelG.KTA, TelG.KAA, TelG.Klat, ErCod)
        If ErCod <> 0 Then Exit Sub
        If OutMatLat <> "" Then
            FO = FreeFile()
            FileOpen(FO, OutMatLat, OpenMode.Output)
            For I = 1 To Ntrav
                For J = 1 To Ntrav
                    Print(FO, TelG.Klat(I, J))
                Next
            Next
            FileClose(FO)
        End If
    End Sub

    ''' <summary>
    ''' Solves one case on the matrices left by CalcoloGen_1_MatRig. Type 1 is static loads, type 2
    ''' a response-spectrum modal analysis combined by SRSS or CQC, and type 3 imposed traversi
    ''' displacements. RG gets node displacements, member end forces, storey forces and shears, and
    ''' the checks when domains exist. ErCod 11 flags ctet from CarSoll above 10.
    ''' </summary>
    Public Sub CalcoloGen_2_Risol(ByVal Info As InformazioniPerEsecuzione, ByRef TelG As TelaioGen, ByRef CG As CarGen, ByRef RG As RisultatiGen, ByRef FM As FormaModale, ByVal MostraEr As Boolean, ByRef ErCod As Integer)
        Dim I, J, NoTrav, IoM As Integer, NumN, NumAsta, NumTrav As Integer, VetMa() As Double
        Dim Mcr, Wcr As Double, VTagPi As Double(), ctet As Double, VetMod As Double()
        Dim Ntr As Integer, Nlat As Integer, NZ As Integer, SB As Integer
        Dim SistIntI As Boolean = Info.SistInt
        NumN = TelG.Nodi
        NumAsta = TelG.Aste
        NumTrav = TelG.Traversi
        Ntr = TelG.Ntr
        Nlat = TelG.Nlat
        NZ = TelG.NZ
        SB = TelG.SB
        Dim TipoAnalisi As Short = CG.TipoAna
        ReDim VetMa(NumTrav)
        ' A static case with no loads of any kind is solved too: its results are zero and fully
        ' sized (the vertical loads of a pushover may be absent).
        If TipoAnalisi = 1 Then
            ReDim RG.vx(NumN), RG.vy(NumN), RG.rot(NumN), RG.M1(NumAsta), RG.M2(NumAsta), RG.V1(NumAsta), RG.V2(NumAsta), RG.N1(NumAsta), RG.N2(NumAsta), RG.M1chk(NumAsta), RG.M2chk(NumAsta), RG.V1chk(NumAsta), RG.V2chk(NumAsta), RG.N1chk(NumAsta), RG.N2chk(NumAsta), RG.CarSoll(NumAsta), RG.RigTrasl(NumAsta), RG.fi1(NumAsta), RG.fi2(NumAsta), RG.Delta(NumAsta), RG.ForPia(Ntr), RG.TagPia(Ntr), RG.SpAs(Ntr), RG.SpRe(Ntr), RG.AzSquil(NumN, 3), RG.R(NZ), VTagPi(NZ)
            ' TermNoto builds the load vector VTagPi. Its first Ntr entries are the traversi
            ' forces, copied to ForPia and summed into Vb.
            TermNoto(TelG.TraRig, NumN, NumAsta, TelG.X, TelG.Y, SezCorr.A, SezCorr.I, TelG.Easta, TelG.TipoAsta, TelG.Estr, TelG.NT, TelG.K, TelG.B, TelG.TrRig, TelG.KrMol, TelG.N, CG.P, CG.F, CG.Fast, VTagPi)
            RG.Vb = 0.0#
            For I = 1 To Ntr
                RG.ForPia(I) = VTagPi(I)
                RG.Vb += RG.ForPia(I)
            Next
            ' TagPia is the storey shear accumulated from the top. Example: ForPia 10, 20, 30
            ' gives TagPia 60, 50, 30 and Vb 60.
            For I = Ntr To 1 Step -1
                If I = Ntr Then
                    RG.TagPia(I) = RG.ForPia(I)
                Else
                    RG.TagPia(I) = RG.TagPia(I + 1) + RG.ForPia(I)
                End If
            Next
            ' Mode 0 solves in place, so VTagPi now holds the unknown displacements, with the
            ' traversi translations first.
            RisolveK2(TelG.KTT, TelG.KTA, TelG.KAA, SB, 0, VTagPi, True, ErCod)
            If ErCod > 0 Then Exit Sub
            For I = 1 To Ntr
                RG.SpAs(I) = VTagPi(I)
                RG.SpRe(I) = VTagPi(I) - VTagPi(I - 1)
            Next
            CarSoll(Info.DefTag, TelG.TraRig, NumN, TelG.V, TelG.KV, NumAsta, TelG.X, TelG.Y, SezCorr.A, SezCorr.AT, SezCorr.I, TelG.Easta, TelG.Gasta, TelG.TipoAsta, TelG.Estr, TelG.NT, TelG.K, TelG.B, TelG.TrRig, TelG.KrMol, TelG.N, CG.CarAsta, CG.P, CG.Fast, CG.F, VTagPi, RG.AzSquil, RG.AzVel, RG.AzVfix, RG.N1, RG.V1, RG.M1, RG.N2, RG.V2, RG.M2, RG.CarSoll, ctet)
            ' Checks run only when resistance domains were read.
            If DomRes.nDom > 0 Then
                Dim Ero As Boolean = False
                Dim Strutt As String = ""
                Verifica_AsteGen(TelG.Aste, TelG.Res1, TelG.Res2, RG, Ero, Strutt)
            End If
            RG.R = VTagPi
            SpostamentiNodiGen(NumN, TelG.N, VTagPi, RG.vx, RG.vy, RG.rot)
            RigidezzaTraslazionale(NumN, NumAsta, TelG.X, TelG.Y, RG.vx, RG.vy, TelG.Estr, RG.CarSoll, RG.RigTrasl)
            RotazioneEstremi(NumAsta, TelG.Estr, TelG.X, TelG.Y, TelG.NT, SezCorr.A, SezCorr.I, TelG.Easta, RG.vx, RG.vy, RG.M1, RG.M2, RG.N2, CG.P, CG.Fast, RG.fi1, RG.fi2, RG.Delta)
        ElseIf TipoAnalisi = 2 Then
            Dim NMod As Integer = CG.nMod
            ' Modal records are sized by the number of traversi for eigenvalues and by nMod for
            ' everything per mode.
            ReDim FM.EigVal(NumTrav), FM.EigVet(NumTrav, NumTrav), FM.T(NMod), FM.Beta(NMod), FM.Part(NMod), FM.MasMod(NMod), FM.Forze(NumTrav, NMod), FM.FX(NumTrav, NMod), FM.RMod(NMod), VetMod(NMod)
            Dim MasTot As Double = 0.0#
            For I = 1 To NumTrav
                ' Outside SI the masses are divided by 10, as in the pushover's CalcoloAg call.
                If SistIntI Then VetMa(I) = CG.Mas(I) Else VetMa(I) = CG.Mas(I) / 10.0#
                MasTot += VetMa(I)
            Next
            AnalisiModale(TelG.Klat, VetMa, MasTot, NumTrav, NMod, MostraEr, FM.EigVal, FM.EigVet, FM.T, FM.Part, FM.MasMod, FM.Forze, VetMod, ErCod)
            If ErCod > 0 Then Exit Sub
            Mcr = 0.0#
            For I = 1 To NMod
                ' Beta is the spectrum response at each period, and each mode's storey forces FX
                ' scale its Forze by Beta and its participation factor. ModPrinc is the mode with
                ' the largest modal mass, the first one on ties.
                FM.Beta(I) = Risposta(FM.T(I), CG.Spettro)
                Wcr = FM.Beta(I) * FM.Part(I) * 9.81
                For J = 1 To NumTrav
                    FM.FX(J, I) = Wcr * FM.Forze(J, I)
                Next
                If FM.MasMod(I) > Mcr Then
                    FM.ModPrinc = I
                    Mcr = FM.MasMod(I)
                End If
            Next
            For IoM = 1 To NMod
                ReDim RG.vx(NumN), RG.vy(NumN), RG.rot(NumN), RG.M1(NumAsta), RG.M2(NumAsta), RG.V1(NumAsta), RG.V2(NumAsta), RG.N1(NumAsta), RG.N2(NumAsta), RG.fi1(NumAsta), RG.fi2(NumAsta), RG.Delta(NumAsta), RG.ForPia(Nlat), RG.TagPia(Nlat), RG.SpAs(Ntr), RG.SpRe(Ntr), RG.AzSquil(NumN, 3), RG.R(NZ), VTagPi(NZ)
                ' The case's own loads are cleared and replaced by each mode's inertial forces, so
                ' the caller's CarGen comes back changed.
                AzzeraMat(CG.P)
                AzzeraMat(CG.F)
                Wcr = FM.Beta(IoM) * FM.Part(IoM) * 9.81 / FM.EigVal(IoM)
                NoTrav = 0
                For I = 1 To NumTrav
                    ' Lateral unknowns are the eigenvector scaled by Wcr, which includes the
                    ' division by the eigenvalue.
                    VTagPi(I) = Wcr * FM.EigVet(I, IoM)
                    NoTrav += 1
                    ' The storey force goes on the first node of each traverso's NI list, and the
                    ' inner loop skips to its closing 0. With NI = 4,5,0,7,0, traverso 1 loads
                    ' node 4 and traverso 2 loads node 7.
                    CG.F(TelG.NI(NoTrav), 1) = FM.FX(I, IoM)
                    Do
                        NoTrav += 1
                    Loop Until TelG.NI(NoTrav) = 0
                Next
                ' Mode 2 is given Klat with the traversi entries already set, and it yields the
                ' full unknown vector.
                RisolveK2(TelG.Klat, TelG.KTA, TelG.KAA, SB, 2, VTagPi, True, ErCod)
                If ErCod > 0 Then Exit Sub
                RG.Vb = 0.0#
                For J = 1 To Ntr
                    RG.SpAs(J) = VTagPi(J)
                    RG.SpRe(J) = VTagPi(J) - VTagPi(J - 1)
                    RG.ForPia(J) = FM.FX(J, IoM)
                    RG.Vb += RG.ForPia(J)
                Next
                For J = Ntr To 1 Step -1
                    If J = Ntr Then
                        RG.TagPia(J) = RG.ForPia(J)
                    Else
                        RG.TagPia(J) = RG.TagPia(J + 1) + RG.ForPia(J)
                    End If
                Next
                CarSoll(Info.DefTag, TelG.TraRig, NumN, TelG.V, TelG.KV, NumAsta, TelG.X, TelG.Y, SezCorr.A, SezCorr.AT, SezCorr.I, TelG.Easta, TelG.Gasta, TelG.TipoAsta, TelG.Estr, TelG.NT, TelG.K, TelG.B, TelG.TrRig, TelG.KrMol, TelG.N, CG.CarAsta, CG.P, CG.Fast, CG.F, VTagPi, RG.AzSquil, RG.AzVel, RG.AzVfix, RG.N1, RG.V1, RG.M1, RG.N2, RG.V2, RG.M2, RG.CarSoll, ctet)
                RG.R = VTagPi
                SpostamentiNodiGen(NumN, TelG.N, VTagPi, RG.vx, RG.vy, RG.rot)
                RigidezzaTraslazionale(NumN, NumAsta, TelG.X, TelG.Y, RG.vx, RG.vy, TelG.Estr, RG.CarSoll, RG.RigTrasl)
                RotazioneEstremi(NumAsta, TelG.Estr, TelG.X, TelG.Y, TelG.NT, SezCorr.A, SezCorr.I, TelG.Easta, RG.vx, RG.vy, RG.M1, RG.M2, RG.N2, CG.P, CG.Fast, RG.fi1, RG.fi2, RG.Delta)
                ' Each mode's full result is kept in RMod for printing and for the combination.
                FM.RMod(IoM) = RG
                ReDim VTagPi(NZ)
            Next
            If Not Info.SovrCQC Then
                RG = SovrapposizioneSRSS(FM.RMod, NumN, NumAsta, Ntr, Nlat, NZ, NMod, FM.ModPrinc)
            Else
                ReDim FM.Omega(NMod), FM.Rgrec(NMod, NMod)
                ' CQC uses a constant damping ratio of 0.05, and Omega is the square root of each
                ' eigenvalue.
                FM.zita = 0.05
                For IoM = 1 To NMod
                    FM.Omega(IoM) = Math.Sqrt(FM.EigVal(IoM))
                Next
                'Posso porre il coefficiente di smorzamento costante e = 5% (valore accettabile nel caso di strutture in c.a. rivestita. 
                CoeffInvMod(NMod, FM.Omega, FM.zita, FM.Rgrec)
                RG = SovrapposizioneCQC(FM.RMod, NumN, NumAsta, Ntr, Nlat, NZ, NMod, FM.ModPrinc, FM.Rgrec)
            End If
            If DomRes.nDom > 0 Then
                Dim Ero As Boolean = False
                Dim Strutt As String = ""
                ' The combined result gets fresh check arrays before the verification.
                ReDim RG.M1chk(TelG.Aste), RG.M2chk(TelG.Aste), RG.V1chk(TelG.Aste), RG.V2chk(TelG.Aste), RG.N1chk(TelG.Aste), RG.N2chk(TelG.Aste)
                Verifica_AsteGen(TelG.Aste, TelG.Res1, TelG.Res2, RG, Ero, Strutt)
            End If
            CarSoll_X0(NumAsta, TelG.X, TelG.Y, TelG.Estr, RG.CarSoll)
        ElseIf TipoAnalisi = 3 Then
            ReDim RG.vx(NumN), RG.vy(NumN), RG.rot(NumN), RG.M1(NumAsta), RG.M2(NumAsta), RG.V1(NumAsta), RG.V2(NumAsta), RG.N1(NumAsta), RG.N2(NumAsta), RG.M1chk(NumAsta), RG.M2chk(NumAsta), RG.V1chk(NumAsta), RG.V2chk(NumAsta), RG.N1chk(NumAsta), RG.N2chk(NumAsta), RG.fi1(NumAsta), RG.fi2(NumAsta), RG.Delta(NumAsta), RG.ForPia(Ntr), RG.TagPia(Ntr), RG.SpAs(Ntr), RG.SpRe(Ntr), RG.AzSquil(NumN, 3), RG.R(NZ)
            ' Storey forces are Klat times the imposed displacements, divided by 1000 to undo
            ' their storage scale.
            ProdottoMatVet(TelG.Klat, CG.SpoTrav, RG.ForPia, ErCod)
            If ErCod > 0 Then Exit Sub
            For I = 1 To NumTrav
                RG.ForPia(I) = RG.ForPia(I) / 1000.0#
            Next
            ' Storey shears are summed from the top, and the base shear is that of traverso 1.
            RG.TagPia(NumTrav) = RG.ForPia(NumTrav)
            For I = NumTrav - 1 To 1 Step -1
                RG.TagPia(I) = RG.TagPia(I + 1) + RG.ForPia(I)
            Next
            RG.Vb = RG.TagPia(1)
            For I = 1 To NumTrav
                RG.R(I) = CG.SpoTrav(I) / 1000.0#
            Next
            ' The traversi entries of R are set first, and mode 2 yields the full vector from
            ' them.
            RisolveK2(TelG.Klat, TelG.KTA, TelG.KAA, SB, 2, RG.R, True, ErCod)
            If ErCod > 0 Then Exit Sub
            For I = 1 To Ntr
                RG.SpAs(I) = RG.R(I)
                RG.SpRe(I) = RG.R(I) - RG.R(I - 1)
            Next
            CarSoll(Info.DefTag, TelG.TraRig, NumN, TelG.V, TelG.KV, NumAsta, TelG.X, TelG.Y, SezCorr.A, SezCorr.AT, SezCorr.I, TelG.Easta, TelG.Gasta, TelG.TipoAsta, TelG.Estr, TelG.NT, TelG.K, TelG.B, TelG.TrRig, TelG.KrMol, TelG.N, CG.CarAsta, CG.P, CG.Fast, CG.F, RG.R, RG.AzSquil, RG.AzVel, RG.AzVfix, RG.N1, RG.V1, RG.M1, RG.N2, RG.V2, RG.M2, RG.CarSoll, ctet)
            If DomRes.nDom > 0 Then
                Dim Ero As Boolean = False
                Dim Strutt As String = ""
                Verifica_AsteGen(TelG.Aste, TelG.Res1, TelG.Res2, RG, Ero, Strutt)
            End If
            SpostamentiNodiGen(NumN, TelG.N, RG.R, RG.vx, RG.vy, RG.rot)
            RigidezzaTraslazionale(NumN, NumAsta, TelG.X, TelG.Y, RG.vx, RG.vy, TelG.Estr, RG.CarSoll, RG.RigTrasl)
            RotazioneEstremi(NumAsta, TelG.Estr, TelG.X, TelG.Y, TelG.NT, SezCorr.A, SezCorr.I, TelG.Easta, RG.vx, RG.vy, RG.M1, RG.M2, RG.N2, CG.P, CG.Fast, RG.fi1, RG.fi2, RG.Delta)
        ElseIf TipoAnalisi = 4 Then
            ' Type 4 is not solved.
            Stop
        Else
            Stop
        End If
        ' ctet is set by the last CarSoll call. A value above 10 returns code 11, which
        ' EseguiCalcoloGen reports as unbalanced nodes.
        If ctet > 10.0# Then ErCod = 11
    End Sub

    ''' <summary>
    ''' Prints the data that define a linear case according to its type: node and member loads for
    ''' type 1, masses and spectrum for type 2, traversi displacements for type 3.
    ''' </summary>
    Public Sub StampaCarGenLin(ByRef TxtOut As Testo, ByVal Car As Short, ByVal IZ As Integer, ByVal JZ As Integer, ByVal KZ As Integer, ByVal CG As CarGen, ByVal FM As FormaModale)
        If CG.TipoAna = 1 Then
            'stampa carichi su nodi
            OutputCarGen(TxtOut, Info.SistInt, IZ, JZ, CG.QN, CG.QAf, CG.QA, CG.F, CG.Fast, CG.P)
        ElseIf CG.TipoAna = 2 Then
            'Masse scattering e forze inerziali (+ forze di piano se già definite)
            OutputMasseGen(TxtOut, KZ, CG.Mas)
            'Stampa dello spettro utilizzato
            OutputSpettro(TxtOut, CG.Spettro)
        ElseIf CG.TipoAna = 3 Then
            'spostamenti traversi
            OutputSpoTrav(TxtOut, KZ, CG.SpoTrav)
        End If
    End Sub

    ''' <summary>
    ''' Prints a pushover's settings, masses, spectrum and vertical loads, and the node force
    ''' pattern only for TipoPO 1.
    ''' </summary>
    Public Sub StampaCarGenPO(ByRef TxtOut As Testo, ByVal POcor As Short, ByVal IZ As Integer, ByVal JZ As Integer, ByVal KZ As Integer, ByVal PO As Pushover)
        OutputDatiPO(TxtOut, PO.TipoPO, PO.ModPO, PO.PassoPO, PO.NodoTop, PO.MetVal, PO.MetBil)
        OutputMasseGen(TxtOut, KZ, PO.Mas)
        OutputSpettro(TxtOut, PO.Spettro)
        OutputCarGen(TxtOut, Info.SistInt, IZ, JZ, PO.CarV.QN, PO.CarV.QAf, PO.CarV.QA, PO.CarV.F, PO.CarV.Fast, PO.CarV.P)
        If PO.TipoPO = 1 Then
            OutputForPOgen(TxtOut, IZ, PO.CarF.F)
        End If
    End Sub

    ''' <summary>
    ''' Prints the header, nodes, members, section table and materials. With NumMat 0 it prints the
    ''' single moduli stored at index 1 by LeggiDatiGen. Domains are printed only when some were
    ''' read.
    ''' </summary>
    Public Sub StampaGeomGen(ByRef TxtOut As Testo, ByVal Info As InformazioniPerEsecuzione, ByVal TelG As TelaioGen, ByVal MatCorr As Materiali, ByVal SezCorr As Sezioni, ByVal DomRes As DominiResistenza)
        OutputIntestaz(TxtOut, "TELGEN " & VersioneProgramma, Info.FI, TelG.Intest)
        OutputNodiGen(TxtOut, TelG.Nodi, TelG.X, TelG.Y, TelG.V, TelG.VCed, TelG.KV, TelG.Ntr, TelG.N, TelG.Carp, TelG.SN)
        OutputAsteGen(TxtOut, Info.SistInt, Info.DefTag, TelG.Wnkl, TelG.TraRig, TelG.MolRot, TelG.Aste, TelG.NT, TelG.TipoAsta, TelG.Estr, SezCorr.FS, SezCorr.B, SezCorr.H, SezCorr.A, SezCorr.AT, SezCorr.I, SezCorr.Sigla, SezCorr.Mat, TelG.B, TelG.K, TelG.TrRig, TelG.KrMol, TelG.Carp, TelG.SA, DomRes.nDom, TelG.Dom)
        OutputTabSez(TxtOut, Info.DefTag, SezCorr.NumSez, SezCorr.FS, SezCorr.B, SezCorr.H, SezCorr.A, SezCorr.AT, SezCorr.I, SezCorr.Sigla, SezCorr.Mat)
        If MatCorr.NumMat = 0 Then
            OutputModElast(TxtOut, Info.SistInt, Info.DefTag, MatCorr.E(1), MatCorr.G(1))
        Else
            OutputMateriali(TxtOut, Info.SistInt, MatCorr.NumMat, MatCorr.E, MatCorr.G, MatCorr.Ni)
        End If
        If DomRes.nDom > 0 Then
            OutputDomini(TxtOut, DomRes.nDom, DomRes.DatiR)
        End If
    End Sub

    ''' <summary>
    ''' Reprints the whole run from stored data: geometry, then each linear case's data and results,
    ''' then each pushover with its Vb-Dt curve up to Stato.Passo. For modal cases each mode is
    ''' listed, and its full results appear only when its modal mass reaches Info.OutMod.
    ''' </summary>
    Public Sub StampaGen(ByRef TxtOut As Testo, ByVal TelG As TelaioGen)
        Dim I As Integer
        Dim CG As CarGen
        Dim M As Short
        Dim FM As FormaModale
        Dim R As RisultatiGen
        ResetTesto(TxtOut)
        Dim NumN, NumAS, NumT As Integer
        NumN = TelG.Nodi
        NumAS = TelG.Aste
        NumT = TelG.Traversi
        StampaGeomGen(TxtOut, Info, TelG, MatCorr, SezCorr, DomRes)
        For I = 1 To TelG.nCar
            StampaCarIntest(TxtOut, TelG.IntestCar(I), TelG.Car(I).TipoAna, I)
            StampaCarGenLin(TxtOut, I, NumN, NumAS, NumT, TelG.Car(I), TelG.FMod(I))
            CG = TelG.Car(I)
            If CG.TipoAna = 1 Then
                R = TelG.Ris(I)
                With R
                    If TelG.Ntr > 0 Then OutputSpoOriz(TxtOut, True, TelG.Ntr, .SpAs, .SpRe)
                    OutputRisGen(TxtOut, Info.SistInt, NumN, NumAS, TelG.Ntr, TelG.Carp, TelG.SA, DomRes.nDom, TelG.Nlat, TelG.V, TelG.KV, TelG.NI, TelG.PI, TelG.N, .R, .vx, .vy, .rot, .M1, .M2, .V1, .V2, .N1, .N2, .M1chk, .M2chk, .V1chk, .V2chk, .N1chk, .N2chk, .AzSquil, .AzVel, .AzVfix, False)
                    'Stampa degli azionamenti presenti nei nodi se definiti come azionati o vincolati al loro baricentro
                    OutputIpotesiGen(TxtOut, Info.DefTag, TelG.Wnkl)
                End With
            ElseIf CG.TipoAna = 2 Then
                FM = TelG.FMod(I)
                For M = 1 To CG.nMod
                    R = FM.RMod(M)
                    With R
                        OutputModi(TxtOut, Info.SistInt, NumT, M, FM.EigVal, FM.EigVet, FM.T, FM.Beta, FM.Part, FM.MasMod, FM.FX)
                        If FM.MasMod(M) >= Info.OutMod Then
                            ' Node displacements are rebuilt from the mode's stored unknown vector
                            ' R before printing.
                            SpostamentiNodiGen(NumN, TelG.N, .R, .vx, .vy, .rot)
                            ' Per-mode printouts pass 0 domains, so checks appear only with the
                            ' combined result.
                            OutputRisGen(TxtOut, Info.SistInt, NumN, NumAS, NumT, TelG.Carp, TelG.SA, 0, TelG.Nlat, TelG.V, TelG.KV, TelG.NI, TelG.PI, TelG.N, .R, .vx, .vy, .rot, .M1, .M2, .V1, .V2, .N1, .N2, .M1chk, .M2chk, .V1chk, .V2chk, .N1chk, .N2chk, .AzSquil, .AzVel, .AzVfix, False)
                        Else
                            'stampa di non riportare
                            AggiungiRiga(TxtOut, "")
                            AggiungiRiga(TxtOut, "Spostamenti e caratteristiche di sollecitazione presi in considerazione ma non stampati")
                        End If
                    End With
                Next
                ' Ris(I) holds the SRSS or CQC combination, printed after the modes with its
                ' method or CQC coefficients.
                R = TelG.Ris(I)
                With R
                    AggiungiRiga(TxtOut, "")
                    If Not Info.SovrCQC Then
                        AggiungiRiga(TxtOut, "Sovrapposizione modale effettuata col metodo SRSS")
                    Else
                        OutputCoeffCQC(TxtOut, CG.nMod, FM.Omega, FM.zita, FM.Rgrec)
                    End If
                    AggiungiRiga(TxtOut, "")
                    AggiungiRiga(TxtOut, "")
                    AggiungiRiga(TxtOut, "ANALISI MODALE - inviluppo dei modi")
                    If NumT > 0 Then OutputSpoOriz(TxtOut, True, NumT, .SpAs, .SpRe)       'Stampa della deformata dei traversi
                    OutputRisGen(TxtOut, Info.SistInt, NumN, NumAS, NumT, TelG.Carp, TelG.SA, DomRes.nDom, TelG.Nlat, TelG.V, TelG.KV, TelG.NI, TelG.PI, TelG.N, .R, .vx, .vy, .rot, .M1, .M2, .V1, .V2, .N1, .N2, .M1chk, .M2chk, .V1chk, .V2chk, .N1chk, .N2chk, .AzSquil, .AzVel, .AzVfix, True)
                    OutputIpotesiGen(TxtOut, Info.DefTag, TelG.Wnkl)
                End With
            ElseIf CG.TipoAna = 3 Then
                R = TelG.Ris(I)
                With R
                    If NumT > 0 Then OutputSpoOriz(TxtOut, True, NumT, .SpAs, .SpRe)
                    OutputRisGen(TxtOut, Info.SistInt, NumN, NumAS, NumT, TelG.Carp, TelG.SA, DomRes.nDom, TelG.Nlat, TelG.V, TelG.KV, TelG.NI, TelG.PI, TelG.N, .R, .vx, .vy, .rot, .M1, .M2, .V1, .V2, .N1, .N2, .M1chk, .M2chk, .V1chk, .V2chk, .N1chk, .N2chk, .AzSquil, .AzVel, .AzVfix, False)
                    'Stampa degli azionamenti presenti nei nodi se definiti come azionati o vincolati al loro baricentro
                    OutputIpotesiGen(TxtOut, Info.DefTag, TelG.Wnkl)
                End With
            End If
        Next I

        For I = 1 To TelG.nPO
            StampaCarIntest(TxtOut, TelG.IntestPO(I), 111, I)
            StampaCarGenPO(TxtOut, I, NumN, NumAS, NumT, TelG.PO(I))
            OutputVbDt(TxtOut, TelG.PO(I).Stato.Passo, TelG.PO(I).Vb, TelG.PO(I).Dt, TelG.PO(I).ag, TelG.PO(I).Stato, TelG.TipoAsta)
        Next
    End Sub

End Module
