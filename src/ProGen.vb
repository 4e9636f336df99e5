''' <summary>
''' Reads plane-frame data from a token stream, echoes it, prints result tables, and corrects
''' pushover steps where member end forces exceed their resistances. The input routines take tokens
''' one at a time with InpOut.PrelevaStringa, check ranges, and echo through Tel2016.EcoDati; a bad
''' value sets ER = 1 and stops reading. The counts from InputIndGen (nodes IZ, members JZ,
''' diaphragms KZ) set the loop bounds used everywhere else. Within a pushover step,
''' CorrezionePassoPO_Gen builds corrective loads with DefinisciAzioniCorr, changes member types
''' with DefinisciAsta_PO, re-solves, adds the increment with RisultatiFinePassoPO, strips the
''' loads' direct share with CorreggiMNAzioniCorr, and repeats while hinge states change. Hinge
''' stamps (Cer, CrV, Snr per member end) hold the step at which an event formed, and a non-negative
''' stamp marks a formed event; CancellaPassi and OutputVbDt relabel and list the same stamps.
''' </summary>
Module ProGen
    '============================================================================================
    Public Sub AzCorrett(ByVal CSed As Double, ByVal CSrdP As Double, ByVal CSrdN As Double, ByRef DeltaCS As Double)
        '============================================================================================
        ' eccedenza della sollecitazione rispetto alla resistenza (azione correttiva)
        '============================================================================================
        Dim CSmax As Double
        ' The result is the signed excess beyond the resistance on the side of the action's sign.
        ' A positive action is compared with CSrdP and a negative one with -CSrdN, so CSrdN is
        ' given as a magnitude. Example: CSed = 120, CSrdP = 100 gives 20; CSed = -90, CSrdN = 80
        ' gives -10. An action inside its range leaves 0.
        DeltaCS = 0
        If CSed > 0 And CSed > CSrdP Then
            DeltaCS = CSed - CSrdP
            ' CSmax is the larger of the action and resistance magnitudes. It is the reference for
            ' the relative tolerance below.
            CSmax = Math.Max(CSed, CSrdP)
        ElseIf CSed < 0 And CSed < -CSrdN Then
            DeltaCS = CSed + CSrdN
            CSmax = Math.Max(-CSed, CSrdN)
        End If
        If DeltaCS <> 0 Then
            ' The floor of 1e-6 keeps the division below away from a zero reference.
            CSmax = Math.Max(CSmax, 0.000001)
            ' An excess below one millionth of the reference counts as zero, so rounding noise
            ' raises no corrective action. Example: CSed = 100.00005 with CSrdP = 100 gives an
            ' excess of 5e-5 and a ratio of 5e-7, so DeltaCS is reset to 0.
            If Math.Abs(DeltaCS) / CSmax < 0.000001 Then DeltaCS = 0
        End If
    End Sub
    '============================================================================================
    Public Sub CalcolaForzeTraversi(ByVal KZ As Integer, ByVal NI() As Integer, ByVal F(,) As Double, ByRef Forza() As Double)
        '============================================================================================
        ' calcolo le forze nei traversi
        '============================================================================================
        Dim k As Short, NT As Short, N As Short
        ' NI holds the node lists of all KZ diaphragms back to back, each list ended by a 0. NT
        ' walks the whole array and N counts diaphragms. Example: NI = 3,4,0,7,0 with KZ = 2 gives
        ' Forza(1) = F(3,1) + F(4,1) and Forza(2) = F(7,1).
        NT = 0
        For k = 1 To KZ
            NT = NT + 1
            ' N is not set before the loop and relies on the language's default of 0 for locals,
            ' so Forza is filled from index 1.
            N = N + 1
            ' The first node of the group starts the sum with its horizontal force, column 1 of F.
            Forza(N) = F(NI(NT), 1)
            ' Further nodes are added until the terminating 0. NT is left on that 0, and the
            ' increment at the top of the next pass steps past it.
            Do : NT = NT + 1
                If NI(NT) Then Forza(N) = Forza(N) + F(NI(NT), 1)
            Loop While NI(NT)
        Next k
    End Sub
    '============================================================================================
    Public Sub CancellaPassi(ByVal DtAssegn As Single, ByVal nAste As Short, ByRef PO As Definizioni.Pushover)
        '============================================================================================
        Dim P As Integer, d As Integer
        Dim Pnew As Integer, NPa As Integer, A As Integer
        '... definisco lo spostamento assegnato per il primo passo:
        Pnew = 0
        ' Step 0 is the starting state and always stays in place. Only steps 1..Passo are tested
        ' and compacted.
        NPa = PO.Stato.Passo   ' numero di passi fatti
        For P = 1 To NPa
            ' The target is the next multiple, (Pnew + 1)·DtAssegn, matched by the size of
            ' Dt(P) - Dt(0) (either direction) within an absolute 0.001 in Dt units. It advances
            ' only on a match, so a step that passes a multiple without landing on it leaves the
            ' same target for the steps that follow.
            If Math.Abs(Math.Abs(PO.Dt(P) - PO.Dt(0)) - DtAssegn * (Pnew + 1)) < 0.001 Then
                ' A matching step is copied into slot Pnew. Pnew never exceeds P, so copying
                ' always moves data down and never overwrites a step not yet tested. Example:
                ' DtAssegn = 5, Dt(0) = 0, Dt = 2.5, 5, 7.5, 10 keeps steps 2 and 4 as slots 1 and
                ' 2, and Passo becomes 2.
                Pnew = Pnew + 1
                ' When no earlier step was dropped, P equals Pnew and the data are already in
                ' place.
                If P <> Pnew Then
                    ' cancello i passi inutili
                    ' resta aperta una finestra se nell'ultimo passo salvato restano delle cerniere aperte non chiuse 
                    ' (e viene comunicato nella finestra di output)
                    ' comunque le cerniere aperte vengono recuperate in un passo successivo 
                    ' (quindi non dovrebbe essere un problema)
                    PO.Dt(Pnew) = PO.Dt(P)
                    ' The step's curve values and results move down, and events recorded at step P
                    ' are relabelled to Pnew.
                    PO.Vb(Pnew) = PO.Vb(P)
                    PO.ag(Pnew) = PO.ag(P)
                    PO.Ris(Pnew) = PO.Ris(P) : PO.MoltF(Pnew) = PO.MoltF(P)
                    ' Hinge, shear and axial event stamps of every member that point at P are
                    ' moved with the step, so the event list still names the right row.
                    For A = 1 To nAste
                        If PO.Stato.Cer1(A) = P Then PO.Stato.Cer1(A) = Pnew
                        If PO.Stato.Cer2(A) = P Then PO.Stato.Cer2(A) = Pnew
                        If PO.Stato.CrV1(A) = P Then PO.Stato.CrV1(A) = Pnew
                        If PO.Stato.CrV2(A) = P Then PO.Stato.CrV2(A) = Pnew
                        If PO.Stato.Snr1(A) = P Then PO.Stato.Snr1(A) = Pnew
                        If PO.Stato.Snr2(A) = P Then PO.Stato.Snr2(A) = Pnew
                    Next A
                End If
            Else
                ' For a dropped step, its events are moved to P + 1. The next pass then treats
                ' them as its own, either relabelling them to its kept slot or carrying them on
                ' again.
                For A = 1 To nAste
                    If PO.Stato.Cer1(A) = P Then PO.Stato.Cer1(A) = P + 1
                    If PO.Stato.Cer2(A) = P Then PO.Stato.Cer2(A) = P + 1
                    If PO.Stato.CrV1(A) = P Then PO.Stato.CrV1(A) = P + 1
                    If PO.Stato.CrV2(A) = P Then PO.Stato.CrV2(A) = P + 1
                    If PO.Stato.Snr1(A) = P Then PO.Stato.Snr1(A) = P + 1
                    If PO.Stato.Snr2(A) = P Then PO.Stato.Snr2(A) = P + 1
                Next A
            End If
        Next P
        ' If no step matches, Passo becomes 0. The tables read the steps up to UBound(Dt).
        PO.Stato.Passo = Pnew
        ' ReDim Preserve cuts the step arrays to Pnew, keeping step 0 and the compacted steps in
        ' order.
        ReDim Preserve PO.Dt(Pnew), PO.Vb(Pnew), PO.ag(Pnew), PO.Ris(Pnew), PO.MoltF(Pnew)
    End Sub
    '============================================================================================
    Public Function ChkAzioniCorr(ByVal JZ As Short, ByVal Stato As Definizioni.StatoTelGen, ByVal Ris As Definizioni.RisultatiGen, ByVal Res1() As Definizioni.Resistenza, ByVal Res2() As Definizioni.Resistenza) As Boolean
        '============================================================================================
        ' Controllo se ci sono azioni correttive nelle aste e nei nodi 
        ' (le azioni correttive nelle aste divergono dalle corrispondenti
        '  alla fine del passo precedente di Call DefinisciAzioniCorr)
        '            vvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvv
        '============================================================================================
        Dim A As Short, M1 As Double, M2 As Double, M As Double
        Dim T1 As Double, T2 As Double, N As Double
        ' Returns True as soon as any checked member end still has a nonzero excess. Each check
        ' goes through AzCorrett, so its relative tolerance applies.
        ChkAzioniCorr = False
        For A = 1 To JZ
            '... azioni correttive nelle aste
            '... flessione al primo estremo:
            If Stato.Cer1(A) >= 0 Then
                ' Only ends whose hinge stamp is non-negative are tested, comparing the end moment
                ' with the positive and negative bending resistances.
                AzCorrett(Ris.M1(A), Res1(A).MRdP, Res1(A).MRdN, M1)
                If M1 Then ChkAzioniCorr = True
            End If
            '... flessione al secondo estremo:
            If Stato.Cer2(A) >= 0 Then
                ' The end-2 result is written into M1, the same scratch variable used for end 1,
                ' and is tested at once.
                AzCorrett(Ris.M2(A), Res2(A).MRdP, Res2(A).MRdN, M1)
                If M1 Then ChkAzioniCorr = True
            End If
            ' .. sforzo normale
            If Stato.Snr1(A) >= 0 Or Stato.Snr2(A) >= 0 Then
                ' Both end axial forces are tested whenever either axial stamp of the member is
                ' non-negative.
                AzCorrett(Ris.N1(A), Res1(A).NuP, Res1(A).NuN, N)
                AzCorrett(Ris.N2(A), Res2(A).NuP, Res2(A).NuN, M2)
                If N <> 0 Or M2 <> 0 Then ChkAzioniCorr = True
            End If
        Next A
    End Function
    '============================================================================================
    Public Sub CorreggiMNAzioniCorr(ByVal JZ As Short, ByVal X() As Double, ByVal Y() As Double, ByVal Estr(,) As Integer, ByVal Fast(,,) As Double, ByRef M1() As Double, ByRef M2() As Double, ByRef N1() As Double, ByRef N2() As Double)
        '============================================================================================
        Dim A As Short, KK As Double, Caz As Double, Saz As Double, d As Double
        Dim Xin As Double, Yin As Double, Xfi As Double, Yfi As Double
        '... riduco di un valore corrispondente i momenti ed gli sforzi normali calcolati
        For A = 1 To JZ
            ' The end moments lose the corrective moments stored by DefinisciAzioniCorr. End 2
            ' holds the negated excess there, so adding it also subtracts the excess. Example:
            ' end-2 excess 15 is stored as -15, and M2 = 115 becomes 100.
            If Fast(A, 1, 3) Then M1(A) = M1(A) - Fast(A, 1, 3)
            If Fast(A, 2, 3) Then M2(A) = M2(A) + Fast(A, 2, 3)
            Xin = X(Estr(A, 1)) : Yin = Y(Estr(A, 1))
            Xfi = X(Estr(A, 2)) : Yfi = Y(Estr(A, 2))
            ' Member length and direction cosines come from the end node coordinates. Nodes at the
            ' same point give d = 0.
            d = Math.Sqrt((Xfi - Xin) ^ 2 + (Yfi - Yin) ^ 2)
            Saz = (Yfi - Yin) / d
            Caz = (Xfi - Xin) / d
            ' KK is the end-1 corrective force projected onto the member axis. For the forces set
            ' by DefinisciAzioniCorr, N·Dx/L and N·Dy/L, the projection is exactly N, which is
            ' taken from N1.
            KK = Fast(A, 1, 1) * Caz + Fast(A, 1, 2) * Saz
            If KK Then N1(A) = N1(A) - KK
            ' End 2 holds -N along the axis, so adding KK lowers N2 by the same N as at end 1.
            KK = Fast(A, 2, 1) * Caz + Fast(A, 2, 2) * Saz
            If KK Then N2(A) = N2(A) + KK
        Next A
    End Sub
    '============================================================================================
    Public Sub CorrezionePassoPO_Gen(ByVal Passo As Short, ByVal TelG As Definizioni.TelaioGen, ByVal TipoAsta_ini() As String, ByVal KrMol_ini(,) As Double, ByVal NodoTop As Short, ByVal FM As Definizioni.FormaModale, ByVal nIterMax As Short, ByRef PO As Definizioni.Pushover, ByRef ER As Boolean)
        '============================================================================================
        ' Introduzione delle azioni correttive e ricalcolo dei risultati
        '              vvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvv
        '============================================================================================
        Dim rig As Boolean, Ris3 As Definizioni.RisultatiGen, ChkAzCorrett As Boolean, A As Short, i As Integer, ErCod As Integer
        Dim CarF As Definizioni.CarGen, RisF As Definizioni.RisultatiGen, StatoA As Definizioni.StatoTelGen, N As Short
        ' A fresh load case for the corrective actions is made, with three components per node
        ' (Fx, Fy, M) and all values starting at zero.
        ReDim CarF.F(TelG.Nodi, 3)
        ReDim CarF.Mas(0)
        ReDim CarF.SpoTrav(0)
        ' Fast holds per member up to nMaxFasta point loads, each with Fx, Fy, M and position x0
        ' in columns 1–4. Fast(A,0,0) counts the rows in use.
        ReDim CarF.Fast(TelG.Aste, nMaxFasta, 4)
        ReDim CarF.P(TelG.Aste, 2)
        ReDim CarF.CarAsta(TelG.Aste)
        For A = 1 To TelG.Aste
            ' Each member's point-load arrays get room for nMaxFasta entries before the solver
            ' reads them.
            ReDim CarF.CarAsta(A).x0(nMaxFasta)
            ReDim CarF.CarAsta(A).Fx(nMaxFasta)
            ReDim CarF.CarAsta(A).Fy(nMaxFasta)
            ReDim CarF.CarAsta(A).Mz(nMaxFasta)
        Next A
        ' The spectrum is copied from the pushover data, the case is marked static (TipoAna = 1),
        ' and QN and QAf are set to the full node and member counts.
        CarF.Spettro = PO.Spettro
        CarF.TipoAna = 1
        CarF.QN = TelG.Nodi
        CarF.QAf = TelG.Aste
        ' ... calcolo dei carichi relativi alle azioni correttive
        DefinisciAzioniCorr(TelG.Aste, TelG.Estr, TelG.X, TelG.Y, PO.Stato, PO.Ris(Passo), TelG.Res1, TelG.Res2, CarF.F, CarF.Fast, ChkAzCorrett)
        ' The loads were built from PO.Ris(Passo) and PO.Stato, the current results and event
        ' stamps of this step. When nothing exceeds a resistance, the step is left untouched.
        If ChkAzCorrett Then        ' se c'è qualche azione correttiva proseguo
            ' rig is set by ProCom.AggiornaStatoPO when some hinge state changed and drives
            ' another iteration.
            rig = False
            ' StatoA is a working copy of the stamps. The iterations change it, and PO.Stato is
            ' overwritten only after the loop ends.
            ReDim StatoA.Cer1(TelG.Aste)
            ReDim StatoA.CrV1(TelG.Aste)
            ReDim StatoA.Snr1(TelG.Aste)
            ReDim StatoA.CrN1(TelG.Aste)
            ReDim StatoA.Cer2(TelG.Aste)
            ReDim StatoA.CrV2(TelG.Aste)
            ReDim StatoA.Snr2(TelG.Aste)
            ReDim StatoA.CrN2(TelG.Aste)
            For A = 1 To TelG.Aste
                StatoA.Cer1(A) = PO.Stato.Cer1(A)
                StatoA.CrV1(A) = PO.Stato.CrV1(A)
                StatoA.Snr1(A) = PO.Stato.Snr1(A)
                StatoA.Cer2(A) = PO.Stato.Cer2(A)
                StatoA.CrV2(A) = PO.Stato.CrV2(A)
                StatoA.Snr2(A) = PO.Stato.Snr2(A)
            Next A
            ' The working state carries the current step number, so any hinge AggiornaStatoPO
            ' records during the iterations can be stamped with this step.
            StatoA.Passo = Passo
            ' N counts the solve iterations and is compared with nIterMax to bound the loop.
            N = 0
            Do
                ' Each iteration first sets member types and spring stiffnesses from StatoA into
                ' TelG, so the stiffness built next matches the current hinge pattern.
                N = N + 1
                ' ... cambio il tipo delle aste che hanno formato la cerniera:
                DefinisciAsta_PO(TelG.Aste, StatoA, TipoAsta_ini, KrMol_ini, TelG.TipoAsta, TelG.NT, TelG.KrMol)
                '... ricalcolcolo la matrice di rigidezza del sistema
                ErCod = 0
                ' The stiffness matrix is rebuilt from TelG after its TipoAsta, NT and KrMol were
                ' changed.
                CalcoloGen_1_MatRig(TelG, "", ErCod)
                ' A nonzero ErCod from the stiffness build sets ER and returns at once, as a solve
                ' error does, before any write-back to PO.
                If ErCod Then ER = True : Exit Sub
                ' Every result array of RisF is reset to a single element before the solve, so
                ' nothing from the previous iteration is left in it.
                ReDim RisF.R(0)
                ReDim RisF.SpAs(0)
                ReDim RisF.SpRe(0)
                ReDim RisF.ForPia(0)
                ReDim RisF.TagPia(0)
                ReDim RisF.AzSquil(0, 3)
                ReDim RisF.AzVel(0, 3)
                ReDim RisF.AzVfix(0, 3)
                ReDim RisF.vx(0)
                ReDim RisF.vy(0)
                ReDim RisF.rot(0)
                ReDim RisF.M1(0)
                ReDim RisF.M2(0)
                ReDim RisF.V1(0)
                ReDim RisF.V2(0)
                ReDim RisF.N1(0)
                ReDim RisF.N2(0)
                ReDim RisF.CarSoll(0)
                ReDim RisF.fi1(0)
                ReDim RisF.fi2(0)
                ReDim RisF.Delta(0)
                ' Solves the frame under the corrective loads CarF alone, so RisF is the increment
                ' caused by those loads.
                CalcoloGen_2_Risol(Definizioni.Info, TelG, CarF, RisF, FM, True, ErCod)
                If ErCod Then ER = True : Exit Sub
                ' Ris3 gets the same reset. It receives the trial total used only to test the
                ' hinge states.
                ReDim Ris3.R(0)
                ReDim Ris3.SpAs(0)
                ReDim Ris3.SpRe(0)
                ReDim Ris3.ForPia(0)
                ReDim Ris3.TagPia(0)
                ReDim Ris3.AzSquil(0, 3)
                ReDim Ris3.AzVel(0, 3)
                ReDim Ris3.AzVfix(0, 3)
                ReDim Ris3.vx(0)
                ReDim Ris3.vy(0)
                ReDim Ris3.rot(0)
                ReDim Ris3.M1(0)
                ReDim Ris3.M2(0)
                ReDim Ris3.V1(0)
                ReDim Ris3.V2(0)
                ReDim Ris3.N1(0)
                ReDim Ris3.N2(0)
                ReDim Ris3.CarSoll(0)
                ReDim Ris3.fi1(0)
                ReDim Ris3.fi2(0)
                ReDim Ris3.Delta(0)
                ' ... risultati nella configurazione del passo prima delle azioni correttive:
                RisultatiFinePassoPO(TelG.Nodi, TelG.Aste, TelG.Traversi, TelG.X, TelG.Y, TelG.Estr, PO.CarV.CarAsta, 1, PO.Ris(Passo), RisF, Ris3)
                ' Ris3 is the step's stored results plus RisF with factor 1, a trial sum that
                ' leaves PO.Ris(Passo) untouched. The corrective loads' direct end contribution is
                ' then removed before AggiornaStatoPO checks the moments against resistances.
                CorreggiMNAzioniCorr(TelG.Aste, TelG.X, TelG.Y, TelG.Estr, CarF.Fast, Ris3.M1, Ris3.M2, Ris3.N1, Ris3.N2)
                '... nuovi stati di cerniere eventualmente aperte e/o chiuse     
                ProCom.AggiornaStatoPO(TelG.Aste, Ris3.M1, Ris3.M2, TelG.Res1, TelG.Res2, StatoA, rig)
                ' Another iteration runs only when a state changed and fewer than nIterMax solves
                ' were made. The loop stops when rig is False or N reaches nIterMax; with nIterMax
                ' = 3 there are at most three solves.
                If rig And N < nIterMax Then
                    '... gestisco la seconda e le eventuali ulteriori iterazioni:
                    '- definisco le azioni correttive da applicare alla struttura originaria
                    ReDim CarF.F(TelG.Nodi, 3)
                    ReDim CarF.Fast(TelG.Aste, nMaxFasta, 4)
                    ReDim CarF.P(TelG.Aste, 2)
                    ReDim CarF.Mas(0)
                    ReDim CarF.SpoTrav(0)
                    CarF.Spettro = PO.Spettro
                    CarF.TipoAna = 1
                    CarF.QN = TelG.Nodi
                    CarF.QAf = TelG.Aste
                    ' The corrective loads are rebuilt from PO.Stato and PO.Ris(Passo), the same
                    ' sources used before the loop. What differs in the next iteration is StatoA,
                    ' which sets the member types. F, Fast and P were reset to zero just above.
                    DefinisciAzioniCorr(TelG.Aste, TelG.Estr, TelG.X, TelG.Y, PO.Stato, PO.Ris(Passo), TelG.Res1, TelG.Res2, CarF.F, CarF.Fast, ChkAzCorrett)
                End If
            Loop While Not (rig = False Or N = nIterMax)
            ' The step results are replaced by themselves plus the RisF of the last iteration.
            ' This is the only place where PO.Ris(Passo) is changed.
            RisultatiFinePassoPO(TelG.Nodi, TelG.Aste, TelG.Traversi, TelG.X, TelG.Y, TelG.Estr, PO.CarV.CarAsta, 1, PO.Ris(Passo), RisF, PO.Ris(Passo))
            ' The stored end moments and axial forces lose the corrective loads' direct share, as
            ' in the trial sum above.
            CorreggiMNAzioniCorr(TelG.Aste, TelG.X, TelG.Y, TelG.Estr, CarF.Fast, PO.Ris(Passo).M1, PO.Ris(Passo).M2, PO.Ris(Passo).N1, PO.Ris(Passo).N2)
            ' The step's top displacement is the horizontal displacement of NodoTop after the
            ' correction.
            PO.Dt(Passo) = PO.Ris(Passo).vx(NodoTop)
            ' The hinge, shear and axial stamps found during the iterations are copied back into
            ' the pushover state.
            For A = 1 To TelG.Aste
                PO.Stato.Cer1(A) = StatoA.Cer1(A) : PO.Stato.CrV1(A) = StatoA.CrV1(A) : PO.Stato.Snr1(A) = StatoA.Snr1(A)
                PO.Stato.Cer2(A) = StatoA.Cer2(A) : PO.Stato.CrV2(A) = StatoA.CrV2(A) : PO.Stato.Snr2(A) = StatoA.Snr2(A)
            Next A
            PO.Stato.Passo = Passo
        End If
    End Sub
    '============================================================================================
    Public Sub DefinisciCarpenteria(ByVal IZ As Short, ByVal JZ As Short, ByVal KZ As Short, ByVal X() As Double, ByVal NI() As Integer, ByVal SiglaN() As String, ByVal Estr(,) As Integer, ByRef SN() As Definizioni.SiglaNodo, ByRef SA() As Definizioni.SiglaAsta)
        '============================================================================================
        Dim I As Short, J As Short, KZT As Short, s As String, a As Short, L As Short, NZT As Short, k As Short
        ' ... tabella della carpenteria
        '     pag 385 manuale del 12.09.2013
        '****
        '     NI/KZ= vettore dei traversi orizzontali
        '*****
        For I = 1 To IZ : SN(I).Sigla = "" : SN(I).Livello = -1 : Next I
        ' Every node with a label gets level 0. Its label without the first character is given to
        ' all nodes at the same X, so one labelled node names a whole vertical line. Example: node
        ' 5 labelled "P3" at x = 4 gives Sigla "3" to every node with x = 4.
        For I = 1 To IZ
            If SiglaN(I) <> "" Then
                SN(I).Livello = 0
                ' The first character is dropped because InputNodiGen keeps only labels that start
                ' with "P".
                s = Right(SiglaN(I), Len(SiglaN(I)) - 1)
                For J = 1 To IZ
                    ' Nodes are matched by exact equality of X, so coordinates must be typed
                    ' identically to share a label.
                    If X(J) = X(I) Then SN(J).Sigla = s
                Next J
            End If
        Next I
        ' NI is walked as in CalcolaForzeTraversi. Each node of diaphragm L gets level L,
        ' overriding the 0 or -1 set above.
        J = 0
        For L = 1 To KZ
            Do : J = J + 1 : If NI(J) Then SN(NI(J)).Livello = L
            Loop While NI(J)
        Next L
        ' A member with both ends on the same positive level is a "T" and keeps both end labels
        ' and that level.
        For k = 1 To JZ
            If SN(Estr(k, 1)).Livello = SN(Estr(k, 2)).Livello And SN(Estr(k, 1)).Livello > 0 Then
                SA(k).Tipo = "T"
                SA(k).Sigla1 = SN(Estr(k, 1)).Sigla
                SA(k).Sigla2 = SN(Estr(k, 2)).Sigla
                SA(k).Livello = SN(Estr(k, 1)).Livello
            ElseIf SN(Estr(k, 1)).Sigla = SN(Estr(k, 2)).Sigla Then
                ' Otherwise, ends with equal labels give a "P" at the higher of the two end
                ' levels. Two unlabelled ends also compare equal here, since both labels are
                ' empty.
                SA(k).Tipo = "P"
                SA(k).Sigla1 = SN(Estr(k, 1)).Sigla
                SA(k).Livello = Math.Max(SN(Estr(k, 1)).Livello, SN(Estr(k, 2)).Livello)
            Else
                SA(k).Tipo = ""
            End If
        Next k
        '*****
        ' ... fine tabella della carpenteria per edifici
    End Sub
    '============================================================================================
    Public Sub DefinisciAzioniCorr(ByVal JZ As Short, ByVal Estr(,) As Integer, ByVal X() As Double, ByVal Y() As Double, ByVal Stato As Definizioni.StatoTelGen, ByVal Ris As Definizioni.RisultatiGen, ByVal Res1() As Definizioni.Resistenza, ByVal Res2() As Definizioni.Resistenza, ByRef F(,) As Double, ByRef Fast(,,) As Double, ByRef AzioniCorr As Boolean)
        '============================================================================================
        ' Definisce la distribuzione di forze da applicare ad una struttura in cui siano stati inseriti dei
        ' links dissipativi in modo che essa si trovi in equilibrio portandola nella configurazione prima delle azioni correttive
        '              vvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvv
        '============================================================================================
        Dim M1 As Double, M2 As Double, Total As Double, T1 As Double, T2 As Double, Dx As Double, Dy As Double
        Dim N1 As Double, N2 As Double, N As Double, A As Short, L As Double, d As Double, RAPPO As Double, BB As Double
        ' For each member end whose stamp is non-negative and whose action exceeds the resistance,
        ' opposite loads are added: one in Fast on the member and one in F on the end node.
        ' Solving with both applied gives the change the excess causes.
        AzioniCorr = False
        For A = 1 To JZ
            '... azioni correttive nelle aste
            '.. flessione al primo estremo:
            If Stato.Cer1(A) >= 0 Then
                ' Uses AzCorrett, so the result carries the sign of the excess and is 0 inside the
                ' resistance range.
                AzCorrett(Ris.M1(A), Res1(A).MRdP, Res1(A).MRdN, M1)
                If M1 Then
                    AzioniCorr = True
                    ' Row 1 of Fast holds the excess moment M1 at x0 = 0, and the end node
                    ' receives -M1 as a nodal moment.
                    Fast(A, 1, 3) = M1 : Fast(A, 1, 4) = 0 : F(Estr(A, 1), 3) = F(Estr(A, 1), 3) - M1
                    Fast(A, 0, 0) = 1   ' contatore degli estremi su cui ho applicato un carico
                End If
            End If
            '.. flessione al secondo estremo
            If Stato.Cer2(A) >= 0 Then
                ' End 2 follows the same rule with its own resistances.
                AzCorrett(Ris.M2(A), Res2(A).MRdP, Res2(A).MRdN, M2)
                If M2 Then
                    AzioniCorr = True
                    ' Row 2 of Fast holds -M2 at x0 = L, and the end-2 node receives +M2.
                    ' CorreggiMNAzioniCorr relies on this sign when it adds the row back to M2.
                    Fast(A, 2, 3) = -M2
                    Dx = X(Estr(A, 2)) - X(Estr(A, 1)) : Dy = Y(Estr(A, 2)) - Y(Estr(A, 1))
                    L = Math.Sqrt(Dy ^ 2 + Dx ^ 2)
                    ' L is the member length from the end node coordinates. Row 2 sits at the far
                    ' end, so its position equals that length.
                    Fast(A, 2, 4) = L
                    F(Estr(A, 2), 3) = F(Estr(A, 2), 3) + M2
                    Fast(A, 0, 0) = 2   ' contatore degli estremi su cui ho applicato un carico
                End If
            End If
            ' The axial excess uses the same sign rule as AzCorrett, but computed inline and
            ' without the relative tolerance.
            If Stato.Snr1(A) >= 0 Or Stato.Snr2(A) >= 0 Then
                '... sforzo normale
                N1 = 0
                ' An end whose axial stamp is negative contributes no excess, so N1 stays 0.
                If Stato.Snr1(A) >= 0 Then
                    If Ris.N1(A) > 0 And Ris.N1(A) > Res1(A).NuP Then
                        N1 = Ris.N1(A) - Res1(A).NuP
                    ElseIf Ris.N1(A) < 0 And Ris.N1(A) < -Res1(A).NuN Then
                        N1 = Ris.N1(A) + Res1(A).NuN
                    End If
                End If
                N2 = 0
                If Stato.Snr2(A) >= 0 Then
                    If Ris.N2(A) > 0 And Ris.N2(A) > Res2(A).NuP Then
                        N2 = Ris.N2(A) - Res2(A).NuP
                    ElseIf Ris.N2(A) < 0 And Ris.N2(A) < -Res2(A).NuN Then
                        N2 = Ris.N2(A) + Res2(A).NuN
                    End If
                End If
                ' A single axial value N is applied to the whole member. N starts as the end-1
                ' excess, and the end-2 excess replaces it when it is nonzero and N is zero or
                ' larger in magnitude. Example: N1 = 30 and N2 = 20 give N = 20.
                N = N1
                If N2 <> 0 And (N = 0 Or Math.Abs(N2) < Math.Abs(N)) Then N = N2
                ' The single value N is applied along the member axis. Row 1 gets +N times the
                ' direction at x0 = 0, row 2 gets -N at x0 = L, and the end nodes get the opposite
                ' forces. Rows 1 and 2 are shared with the moment corrections: columns 1–2 hold
                ' forces and column 3 the moment.
                If N Then
                    AzioniCorr = True
                    Dx = X(Estr(A, 2)) - X(Estr(A, 1)) : Dy = Y(Estr(A, 2)) - Y(Estr(A, 1))
                    L = Math.Sqrt(Dy ^ 2 + Dx ^ 2)
                    ' Example: Dx = 4, Dy = 0, N = 10 gives Fast(A,1,1) = 10 and Fast(A,2,1) =
                    ' -10. Node 1 then loses 10 in Fx and node 2 gains 10.
                    Fast(A, 1, 1) = N * Dx / L
                    Fast(A, 1, 2) = N * Dy / L
                    Fast(A, 1, 4) = 0
                    Fast(A, 2, 1) = -N * Dx / L
                    Fast(A, 2, 2) = -N * Dy / L
                    Fast(A, 2, 4) = L
                    ' The nodal forces are the negatives of the member rows, so each end's pair
                    ' adds no net load.
                    F(Estr(A, 1), 1) = F(Estr(A, 1), 1) - Fast(A, 1, 1)
                    F(Estr(A, 1), 2) = F(Estr(A, 1), 2) - Fast(A, 1, 2)
                    F(Estr(A, 2), 1) = F(Estr(A, 2), 1) - Fast(A, 2, 1)
                    F(Estr(A, 2), 2) = F(Estr(A, 2), 2) - Fast(A, 2, 2)
                    Fast(A, 0, 0) = 2   ' contatore degli estremi su cui ho applicato un carico
                End If
            End If
        Next A
    End Sub
    '============================================================================================
    Public Sub DefinisciAsta_PO(ByVal JZ As Short, ByVal Stato As Definizioni.StatoTelGen, ByVal TipoAsta_ini() As String, ByVal KrMol_ini(,) As Double, ByRef TipoAsta() As String, ByRef NT() As Integer, ByRef KrMol(,) As Double)
        '============================================================================================
        ' definisce il tipo delle aste in analisi pushover
        '              vvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvv
        '============================================================================================
        Dim A As Short
        ' Each member's type and end springs are recomputed from the initial data and the hinge
        ' stamps, so a hinge that is no longer flagged restores the original type.
        For A = 1 To JZ
            ' Hinges at both ends make the member "P", whatever its initial type.
            If Stato.Cer1(A) >= 0 And Stato.Cer2(A) >= 0 Then
                TipoAsta(A) = "P"
            ElseIf Stato.Cer1(A) >= 0 Then
                ' Types M and M2 become M with KrMol(A, 1) set to 0 (M2 alone reads no spring at
                ' end 1). Any other type becomes C1, the type OutputVbDt treats as already
                ' released at end 1.
                If TipoAsta_ini(A) = "M" Or TipoAsta_ini(A) = "M2" Then
                    TipoAsta(A) = "M" : KrMol(A, 1) = 0
                Else
                    TipoAsta(A) = "C1"
                End If
            ElseIf Stato.Cer2(A) >= 0 Then
                ' Mirror of the end-1 rule. Types M and M1 become M with the end-2 spring set to
                ' 0, and any other type becomes C2.
                If TipoAsta_ini(A) = "M" Or TipoAsta_ini(A) = "M1" Then
                    TipoAsta(A) = "M" : KrMol(A, 2) = 0
                Else
                    TipoAsta(A) = "C2"
                End If
            Else
                ' No hinge: the initial type and the initial spring stiffnesses at the sprung ends
                ' return, undoing any zeroing from an earlier step.
                TipoAsta(A) = TipoAsta_ini(A)
                If TipoAsta_ini(A) = "M" Or TipoAsta_ini(A) = "M1" Then KrMol(A, 1) = KrMol_ini(A, 1)
                If TipoAsta_ini(A) = "M" Or TipoAsta_ini(A) = "M2" Then KrMol(A, 2) = KrMol_ini(A, 2)
            End If
            ' An axial stamp at either end sets the member's section type index to 0.
            If Stato.Snr1(A) >= 0 Or Stato.Snr2(A) >= 0 Then NT(A) = 0
        Next A
    End Sub
    '============================================================================================
    Public Sub InputAsteGen(ByRef tInp As Definizioni.Testo, ByRef tEco As Definizioni.Testo, ByVal IZ As Integer, ByVal JZ As Integer, ByVal LZ As Integer, ByVal nDom As Integer, ByRef Estr(,) As Integer, ByRef NT() As Integer, ByRef TA() As String, ByRef Wnkl As Boolean, ByRef B() As Double, ByRef K() As Double, ByRef TraRig As Boolean, ByRef TrRig(,) As Double, ByRef MolRot As Boolean, ByRef KrMol(,) As Double, ByRef Dom(,) As Integer, ByRef ER As Integer)
        '============================================================================================
        Dim A As Short, J As Short, S As String, L As Short, Sa As String, Nt1 As Short
        ' The flags start False and are set True only by members that need the matching extra
        ' data. The output routines use them to add columns.
        Wnkl = False : TraRig = False : MolRot = False

        For A = 1 To JZ
            ' The first token decides the record layout. A known type code means type, end 1, end
            ' 2, section. Otherwise the token is end 1 and the type follows end 2. "R" is an alias
            ' for "TR" in both layouts.
            Sa = UCase(InpOut.PrelevaStringa(tInp, ER))
            If Sa = "R" Then Sa = "TR"
            S = "'--- asta " & A
            If (Sa = "T" Or Sa = "W" Or Sa = "C1" Or Sa = "C2" Or Sa = "P" Or Sa = "M1" Or Sa = "M2" Or Sa = "M" Or Sa = "TR" Or Sa = "WR") Then
                S = S & "   tipo asta """ & Sa & """  - estremi:  "
                TA(A) = Sa
                For L = 1 To 2 : Estr(A, L) = Val(InpOut.PrelevaStringa(tInp, ER)) : S = S & Str(Estr(A, L)) : Next
                NT(A) = Val(InpOut.PrelevaStringa(tInp, ER)) : S = S & "    tipo di sezione " & NT(A)
            Else
                ' A non-numeric first token gives 0 through Val, and the node range check below
                ' rejects it.
                Estr(A, 1) = Val(Sa)
                Estr(A, 2) = Val(InpOut.PrelevaStringa(tInp, ER))
                TA(A) = UCase(InpOut.PrelevaStringa(tInp, ER))
                NT(A) = Val(InpOut.PrelevaStringa(tInp, ER))
                If TA(A) = "R" Then TA(A) = "TR"
                S = S & "    estremi:  " & Str(Estr(A, 1)) & Str(Estr(A, 2)) & "  - tipo asta """ & TA(A) & """"
                S = S & "    tipo di sezione " & NT(A)
            End If
            Call Tel2016.EcoDati(tEco, S, ER)
            ' The type is checked after the echo line is written, so the echo shows the bad code
            ' before the run stops.
            If TA(A) <> "T" And TA(A) <> "W" And TA(A) <> "C1" And TA(A) <> "C2" And TA(A) <> "P" And TA(A) <> "M1" And TA(A) <> "M2" And TA(A) <> "M" And TA(A) <> "TR" And TA(A) <> "WR" Then
                MsgBox("Esecuzione interrotta: Il codice che identifica il tipo di asta per l'asta " & Str(A) & " non è ammissibile", MsgBoxStyle.Exclamation, "Errore durante la lettura dei dati")
                ER = 1 : Exit Sub
            End If
            If Estr(A, 1) < 1 Or Estr(A, 1) > IZ Or Estr(A, 2) < 1 Or Estr(A, 2) > IZ Then
                MsgBox("Esecuzione interrotta: Numero di nodo inaccettabile per l'asta " & Str(A), MsgBoxStyle.Exclamation, "Errore durante la lettura dei dati")
                ER = 1 : Exit Sub
            End If
            ' Section type 0 is accepted, and any value up to LZ.
            Nt1 = NT(A)
            If (Nt1 < 0 Or Nt1 > LZ) Then
                MsgBox("Esecuzione interrotta: Tipo di sezione inaccettabile per la trave " & Str(A), MsgBoxStyle.Exclamation, "Errore durante la lettura dei dati")
                ER = 1 : Exit Sub
            End If
            ' Extra tokens follow in a fixed order: B and K for W-prefixed types (W, WR), then two
            ' rigid lengths for R-suffixed types (TR, WR), then the spring stiffnesses, then the
            ' domains. Example: WR reads B, K, then two lengths.
            If Left(TA(A), 1) = "W" Then
                Wnkl = True
                B(A) = Val(InpOut.PrelevaStringa(tInp, ER)) : K(A) = Val(InpOut.PrelevaStringa(tInp, ER))
                Tel2016.EcoDati(tEco, "'---    asta su suolo alla Winkler    B = " & B(A) & "   K = " & K(A), ER)
            End If
            ' TR and WR read the rigid lengths of the start and end parts of the member, echoed as
            ' sl and tl.
            If Right(TA(A), 1) = "R" Then
                TraRig = True
                TrRig(A, 1) = Val(InpOut.PrelevaStringa(tInp, ER)) : TrRig(A, 2) = Val(InpOut.PrelevaStringa(tInp, ER))
                Tel2016.EcoDati(tEco, "'---    asta con tratti rigidi       sl = " & TrRig(A, 1) & "  tl = " & TrRig(A, 2), ER)
            End If
            ' M reads both springs, end 1 before end 2. M1 and M2 read only their own.
            If TA(A) = "M1" Or TA(A) = "M" Then
                MolRot = True
                KrMol(A, 1) = Val(InpOut.PrelevaStringa(tInp, ER))
                Tel2016.EcoDati(tEco, "'---    asta con molla rotazionale al primo estremo       kr = " & KrMol(A, 1), ER)
            End If
            If TA(A) = "M2" Or TA(A) = "M" Then
                MolRot = True
                KrMol(A, 2) = Val(InpOut.PrelevaStringa(tInp, ER))
                Tel2016.EcoDati(tEco, "'---    asta con molla rotazionale al secondo estremo       kr = " & KrMol(A, 2), ER)
            End If
            ' Domain numbers are read only when domains exist. Each must lie in 0..nDom; otherwise
            ' both are set to 0.
            If nDom > 0 Then
                Dom(A, 1) = Val(InpOut.PrelevaStringa(tInp, ER))
                Tel2016.EcoDati(tEco, "'---    dominio di resistenza per il primo estremo dell'asta: " & Dom(A, 1), ER)
                If Dom(A, 1) < 0 Or Dom(A, 1) > nDom Then
                    MsgBox("Esecuzione interrotta: dominio inaccettabile per l'estremo dell'asta " & Str(A), MsgBoxStyle.Exclamation, "Errore durante la lettura dei dati")
                    ER = 1 : Exit Sub
                End If
                Dom(A, 2) = Val(InpOut.PrelevaStringa(tInp, ER))
                Tel2016.EcoDati(tEco, "'---    dominio di resistenza per il secondo estremo dell'asta: " & Dom(A, 2), ER)
                If Dom(A, 2) < 0 Or Dom(A, 2) > nDom Then
                    MsgBox("Esecuzione interrotta: dominio inaccettabile per l'estremo dell'asta " & Str(A), MsgBoxStyle.Exclamation, "Errore durante la lettura dei dati")
                    ER = 1 : Exit Sub
                End If
            Else
                Dom(A, 1) = 0 : Dom(A, 2) = 0
            End If
        Next A
    End Sub
    '============================================================================================
    Public Sub InputCarGen(ByRef tInp As Definizioni.Testo, ByRef tEco As Definizioni.Testo, ByVal TipoAna As Short, ByVal IZ As Integer, ByVal JZ As Integer, ByVal KZ As Integer, ByVal SistInt As Boolean, ByVal TA() As String, ByRef QN As Integer, ByRef QA As Integer, ByRef QAf As Integer, ByRef F(,) As Double, ByRef CarAsta() As Definizioni.CarAstaGen, ByRef Fast(,,) As Double, ByRef P(,) As Double, ByRef nMod As Integer, ByRef Mas() As Double, ByRef Spettro As Definizioni.DatiSpettro, ByRef SpoTrav() As Double, ByRef ER As Integer)
        '============================================================================================
        Dim I As Integer, J As Integer, N As Integer, A As Integer, X As Double, Y As Double, Fxa As Double, Xa As Double
        Dim Px As Double, Py As Double, Pxa As Double, Pya As Double, s As String, FastAz(nMaxFasta) As Double, OrdFor(nMaxFasta, 4) As Double
        Dim NF As Integer, Ordini() As Integer, Nc As Integer, k As Integer
        Dim Fya As Double, Ma As Double
        Dim TestoV() As String
        ' TipoAna selects the block: 1 static loads, 2 modal data, 3 imposed diaphragm
        ' displacements, 4 nothing.
        Select Case TipoAna
            Case 1
                '... Analisi pushover
                QN = Val(InpOut.PrelevaStringa(tInp, ER))
                Call Tel2016.EcoDati(tEco, "'--- carichi concentrati su " & QN & " nodi", ER)
                QAf = Val(InpOut.PrelevaStringa(tInp, ER))
                Call Tel2016.EcoDati(tEco, "'--- " & QAf & " carichi concentrati su aste", ER)
                QA = Val(InpOut.PrelevaStringa(tInp, ER))
                Call Tel2016.EcoDati(tEco, "'--- carichi distribuiti su " & QA & " aste", ER)
                ' All load arrays are zeroed first, so members and nodes with no record carry no
                ' load.
                Matrix.AzzeraMat(F) : Matrix.AzzeraMat3(Fast) : Matrix.AzzeraMat(P)
                For A = 1 To JZ
                    CarAsta(A).Px = 0 : CarAsta(A).Py = 0 : CarAsta(A).nCarConc = 0
                    Matrix.AzzeraVet(CarAsta(A).x0)
                    Matrix.AzzeraVet(CarAsta(A).Fx)
                    Matrix.AzzeraVet(CarAsta(A).Fy)
                    Matrix.AzzeraVet(CarAsta(A).Mz)
                Next A
                ' Each record is node, Fx, Fy, M. A node given twice keeps only its last record.
                If QN Then
                    Call Tel2016.EcoDati(tEco, "'--- " & QN & " carichi nodali", ER)
                    For J = 1 To QN
                        I = Val(InpOut.PrelevaStringa(tInp, ER))
                        If I < 1 Or I > IZ Then
                            MsgBox("Esecuzione interrotta: Carico inaccettabile perchè applicato al nodo " & Str(I), MsgBoxStyle.Exclamation, "Errore durante la lettura dei dati")
                            ER = 1 : Exit Sub
                        End If
                        X = Val(InpOut.PrelevaStringa(tInp, ER)) : Y = Val(InpOut.PrelevaStringa(tInp, ER))
                        Ma = Val(InpOut.PrelevaStringa(tInp, ER))      ' momento
                        ' ER is tested after all three values are read. A short record stops the
                        ' run without setting ER here, because PrelevaStringa has already set it.
                        If ER Then MsgBox("Esecuzione interrotta: valori mancanti", MsgBoxStyle.Exclamation, "Errore durante la lettura dei dati") : Exit Sub
                        F(I, 1) = X : F(I, 2) = Y : F(I, 3) = Ma
                        Call Tel2016.EcoDati(tEco, "'---    nodo " & I & "   Fx = " & X & "   Fy = " & Y & "   M = " & Ma, ER)
                    Next J
                End If
                If QAf Then
                    Call Tel2016.EcoDati(tEco, "'--- " & QAf & " carichi concentrati sulle aste", ER)
                    For J = 1 To QAf
                        A = Val(InpOut.PrelevaStringa(tInp, ER))
                        If A < 1 Or A > JZ Then
                            MsgBox("Esecuzione interrotta: Carico inaccettabile perché applicato all'asta " & Str(A), MsgBoxStyle.Exclamation, "Errore durante la lettura dei dati")
                            ER = 1 : Exit Sub
                        End If
                        ' Only member types T, C1, C2 and P accept concentrated loads.
                        If TA(A) <> "T" And TA(A) <> "C1" And TA(A) <> "C2" And TA(A) <> "P" Then
                            MsgBox("Esecuzione interrotta: Carico inaccettabile perché applicato a un'asta di tipo " & TA(A), MsgBoxStyle.Exclamation, "Errore durante la lettura dei dati")
                            ER = 1 : Exit Sub
                        End If
                        Fxa = Val(InpOut.PrelevaStringa(tInp, ER)) : Fya = Val(InpOut.PrelevaStringa(tInp, ER)) : Ma = Val(InpOut.PrelevaStringa(tInp, ER))
                        Xa = Val(InpOut.PrelevaStringa(tInp, ER))
                        If ER Then MsgBox("Esecuzione interrotta: valori mancanti", MsgBoxStyle.Exclamation, "Errore durante la lettura dei dati") : Exit Sub
                        ' Fast(A,0,0) counts the loads on member A. Loads past nMaxFasta are
                        ' echoed as ignored and not stored.
                        N = Fast(A, 0, 0)
                        If N < nMaxFasta Then
                            N = N + 1 : Fast(A, 0, 0) = N
                            Fast(A, N, 1) = Fxa : Fast(A, N, 2) = Fya : Fast(A, N, 3) = Ma : Fast(A, N, 4) = Xa
                            Call Tel2016.EcoDati(tEco, "'---    asta " & A & "   Fx = " & Fxa & "   Fy = " & Fya & "   M = " & Ma & "   X0 = " & Xa, ER)
                        Else
                            Call Tel2016.EcoDati(tEco, "'---    asta " & A & "ATTENZIONE: carico concentrato non considerato (ammessi max " & nMaxFasta & " carichi)", ER)
                        End If
                    Next J
                    For A = 1 To JZ
                        ' With more than one load, the rows are sorted in the order TrovaOrdine
                        ' returns for their x0 values. They are copied through OrdFor so no row is
                        ' overwritten before it is read.
                        If (Fast(A, 0, 0) > 1) Then
                            NF = Fast(A, 0, 0)
                            ReDim Ordini(NF)
                            For J = 1 To NF
                                FastAz(J) = Fast(A, J, 4)
                            Next J
                            Call Tel2016.TrovaOrdine(FastAz, Ordini)
                            For J = 1 To NF
                                OrdFor(J, 1) = Fast(A, Ordini(J), 1)
                                OrdFor(J, 2) = Fast(A, Ordini(J), 2)
                                OrdFor(J, 3) = Fast(A, Ordini(J), 3)
                                OrdFor(J, 4) = Fast(A, Ordini(J), 4)
                            Next J
                            For J = 1 To NF
                                Fast(A, J, 1) = OrdFor(J, 1)
                                Fast(A, J, 2) = OrdFor(J, 2)
                                Fast(A, J, 3) = OrdFor(J, 3)
                                Fast(A, J, 4) = OrdFor(J, 4)
                            Next J
                        End If
                        ' CarAsta arrays are resized to the member's load count and filled from
                        ' Fast. A member with no load gets empty arrays with only index 0.
                        CarAsta(A).nCarConc = Fast(A, 0, 0)
                        ReDim CarAsta(A).Fx(CarAsta(A).nCarConc)
                        ReDim CarAsta(A).Fy(CarAsta(A).nCarConc)
                        ReDim CarAsta(A).Mz(CarAsta(A).nCarConc)
                        ReDim CarAsta(A).x0(CarAsta(A).nCarConc)
                        If CarAsta(A).nCarConc > 0 Then
                            For J = 1 To CarAsta(A).nCarConc
                                CarAsta(A).Fx(J) = Fast(A, J, 1)
                                CarAsta(A).Fy(J) = Fast(A, J, 2)
                                CarAsta(A).Mz(J) = Fast(A, J, 3)
                                CarAsta(A).x0(J) = Fast(A, J, 4)
                            Next J
                        End If
                    Next A
                End If
                ' Each record is member, px, py. A member given twice keeps its last values, and
                ' the echo notes the replacement.
                If QA Then
                    Call Tel2016.EcoDati(tEco, "'--- " & QA & " carichi distribuiti sulle aste", ER)
                    For J = 1 To QA
                        A = Val(InpOut.PrelevaStringa(tInp, ER))
                        If A < 1 Or A > JZ Then
                            MsgBox("Esecuzione interrotta: Carico inaccettabile perché applicato all'asta " & Str(A), MsgBoxStyle.Exclamation, "Errore durante la lettura dei dati")
                            ER = 1 : Exit Sub
                        End If
                        Px = Val(InpOut.PrelevaStringa(tInp, ER)) : Py = Val(InpOut.PrelevaStringa(tInp, ER))
                        If ER Then MsgBox("Esecuzione interrotta: valori mancanti", MsgBoxStyle.Exclamation, "Errore durante la lettura dei dati") : Exit Sub
                        If P(A, 1) <> 0 Or P(A, 2) <> 0 Then Call Tel2016.EcoDati(tEco, "'---    asta " & A & "   i valori che seguono sostituiscono i precedenti", ER)
                        P(A, 1) = Px : P(A, 2) = Py
                        Call Tel2016.EcoDati(tEco, "'---    asta " & A & "   px = " & Px & "   py = " & Py, ER)
                    Next J
                    For A = 1 To JZ
                        CarAsta(A).Px = P(A, 1) : CarAsta(A).Py = P(A, 2)
                    Next A
                End If
            Case 2
                ' ... dati analisi modale
                Call Tel2016.EcoDati(tEco, "'--- dati per analisi modale:", ER)
                nMod = Val(InpOut.PrelevaStringa(tInp, ER))
                Call Tel2016.EcoDati(tEco, "'---    richiesti " & nMod & " modi", ER)
                ' A mode count below 1 sets ER = 1 but reading goes on. The masses and spectrum
                ' that follow stop reading only when ER = -1.
                If nMod < 1 Then
                    MsgBox("Esecuzione interrotta: analisi modale richiesta con " & Str(nMod) & " modi  (non accettabile)", MsgBoxStyle.Exclamation, "Errore durante la lettura dei dati") : ER = 1
                End If
                ' One mass per diaphragm is read, in the same bottom-to-top order as the
                ' diaphragms.
                Call InputMasseGen(tInp, tEco, KZ, Mas, ER)
                If ER = -1 Then Exit Sub
                Call MoAna.InputSpettro(tInp, tEco, False, Spettro, ER)
                If ER = -1 Then Exit Sub
            ' One imposed displacement per diaphragm is read.
            Case 3
                ' ... Spostamenti imposti ai traversi
                Call InputSpoTrav(tInp, tEco, KZ, SpoTrav, ER)
                If ER = -1 Then Exit Sub
            Case 4
                ' ... Altro
        End Select
    End Sub
    '============================================================================================
    Public Sub InputCarGen51(ByRef tInp As Definizioni.Testo, ByRef tEco As Definizioni.Testo, MoAn As Boolean, ByVal IZ As Integer, ByVal JZ As Integer, ByVal KZ As Integer, ByVal SistInt As Boolean, ByRef QN As Integer, ByRef QA As Integer, ByRef F(,) As Double, ByRef P(,) As Double, ByRef Mas() As Double, ByRef Spettro As Definizioni.DatiSpettro, ByRef ER As Integer)
        '============================================================================================
        Dim I As Integer, J As Integer, X As Double, Y As Double, Fxa As Double, Xa As Double
        Dim Px As Double, Py As Double, Pxa As Double, Pya As Double, s As String
        Dim Ma As Double, A As Integer
        ' Both counts are read together, before the check that rejects modal analysis combined
        ' with loads.
        QN = Val(InpOut.PrelevaStringa(tInp, ER)) : QA = Val(InpOut.PrelevaStringa(tInp, ER))
        Call Tel2016.EcoDati(tEco, "'--- carichi concentrati su " & QN & " nodi", ER)
        Call Tel2016.EcoDati(tEco, "'--- carichi concentrati su " & QA & " aste", ER)
        ' Modal analysis with any nodal or distributed load sets ER = 1, and nothing more is read.
        If MoAn And (QN + QA > 0) Then
            MsgBox("Esecuzione interrotta: non è prevista analisi modale contemporaneamente a carichi in nodi o aste", MsgBoxStyle.Exclamation, "Errore durante l'esecuzione del calcolo") : ER = 1
        Else
            Matrix.AzzeraMat(F) : Matrix.AzzeraMat(P)
            If QN Then
                Call Tel2016.EcoDati(tEco, "'--- " & QN & " carichi nodali", ER)
                For J = 1 To QN
                    I = Val(InpOut.PrelevaStringa(tInp, ER))
                    X = Val(InpOut.PrelevaStringa(tInp, ER))
                    Y = Val(InpOut.PrelevaStringa(tInp, ER))
                    Ma = Val(InpOut.PrelevaStringa(tInp, ER))
                    ' All four values are read before the node is checked, so the echo of the
                    ' tokens stays aligned even when the record is rejected.
                    If I < 1 Or I > IZ Then
                        MsgBox("Esecuzione interrotta: Carico inaccettabile perchè applicato al nodo " & Str(I), _
                                MsgBoxStyle.Exclamation, "Errore durante l'esecuzione del calcolo") : ER = 1 : Exit Sub
                    End If
                    F(I, 1) = X : F(I, 2) = Y : F(I, 3) = Ma
                    Call Tel2016.EcoDati(tEco, "'---    nodo " & I & "   Fx = " & X & "   Fy = " & Y & "   M = " & Ma, ER)
                Next J
            End If
            If QA Then
                Call Tel2016.EcoDati(tEco, "'--- " & QA & " carichi distribuiti sulle aste", ER)
                For J = 1 To QA
                    A = Val(InpOut.PrelevaStringa(tInp, ER))
                    Px = Val(InpOut.PrelevaStringa(tInp, ER)) : Py = Val(InpOut.PrelevaStringa(tInp, ER))
                    If A < 1 Or A > JZ Then
                        MsgBox("Esecuzione interrotta: Carico inaccettabile perché applicato all'asta " & Str(A), MsgBoxStyle.Exclamation, "Errore durante l'esecuzione del calcolo") : ER = 1 : Exit Sub
                    End If
                    P(A, 1) = Px : P(A, 2) = Py
                    Call Tel2016.EcoDati(tEco, "'---    asta " & A & "   px = " & Px & "   py = " & Py, ER)
                Next J
            End If
            ' Modal data (masses, then spectrum) follow the loads only when modal analysis was
            ' requested.
            If MoAn Then
                Call Tel2016.EcoDati(tEco, "'--- dati per analisi modale:", ER)
                Call InputMasseGen(tInp, tEco, KZ, Mas, ER)
                If ER = -1 Then Exit Sub
                Call MoAna.InputSpettro(tInp, tEco, False, Spettro, ER) : If ER = -1 Then Exit Sub
            End If
        End If
    End Sub
    '============================================================================================
    Public Sub InputForPO(ByRef tInp As Definizioni.Testo, ByRef tEco As Definizioni.Testo, ByVal TipoTel As String, ByVal IZ As Integer, ByVal KZ As Integer, ByVal NodTrav() As Integer, ByRef CarF As Definizioni.CarGen, ByRef ER As Integer)
        '============================================================================================
        Dim I As Short, J As Integer, N As Short, A As Integer, X As Double, Y As Double, Fxa As Double, Xa As Double, Px As Double
        Dim Py As Double, Pxa As Double, Pya As Double, s As String
        ' Only column 1 (Fx) is set here. F is sized for IZ nodes and zeroed, so nodes not named
        ' keep no force.
        ReDim CarF.F(IZ, 3)
        Matrix.AzzeraMat(CarF.F)
        ' Frame type "R" reads one force per diaphragm, from the top diaphragm down. Each force is
        ' applied at NodTrav(J), the first node listed for that diaphragm. Example: KZ = 3 gives
        ' the first token to diaphragm 3.
        If TipoTel = "R" Then
            '... forze nei traversi orizzontali
            Call Tel2016.EcoDati(tEco, "'--- forze orizzontali nei traversi:", ER)
            For J = KZ To 1 Step -1
                X = Val(InpOut.PrelevaStringa(tInp, ER))
                Call Tel2016.EcoDati(tEco, "traverso " & J & "   F = " & X, ER)
                CarF.F(NodTrav(J), 1) = X
            Next J
        Else
            ' ... forze nei nodi
            With CarF
                .QN = Val(InpOut.PrelevaStringa(tInp, ER))
                Call Tel2016.EcoDati(tEco, "'--- forze orizzontali su " & CarF.QN & " nodi", ER)
            End With
            ' At least one loaded node is required in this layout.
            If CarF.QN <= 0 Then
                MsgBox("Esecuzione interrotta: il numero di forze deve essere maggiore di zero", MsgBoxStyle.Exclamation, "Errore durante la lettura dei dati") : ER = 1 : Exit Sub
            End If
            Call Tel2016.EcoDati(tEco, "'--- " & CarF.QN & " carichi nodali", ER)
            ' Each record is node and Fx only. A node given twice keeps its last value.
            For N = 1 To CarF.QN
                I = Val(InpOut.PrelevaStringa(tInp, ER))
                If I < 1 Or I > IZ Then
                    MsgBox("Esecuzione interrotta: Carico inaccettabile perchè applicato al nodo " & Str(I), MsgBoxStyle.Exclamation, "Errore durante la lettura dei dati") : ER = 1 : Exit Sub
                End If
                CarF.F(I, 1) = Val(InpOut.PrelevaStringa(tInp, ER))
                If ER Then MsgBox("Esecuzione interrotta: valori mancanti", MsgBoxStyle.Exclamation, "Errore durante la lettura dei dati") : Exit Sub
                Call Tel2016.EcoDati(tEco, "'---    nodo " & I & "   Fx = " & CarF.F(I, 1), ER)
            Next N
        End If
    End Sub
    '============================================================================================
    Public Sub InputIndGen(ByRef tInp As Definizioni.Testo, ByRef tEco As Definizioni.Testo, ByRef IZ As Integer, ByRef JZ As Integer, ByRef KZ As Integer, ByRef ER As Integer)
        '--------------------------------------------------------------------------------------------
        ' dati per l'identificazione del telaio e del tipo di analisi
        ' definizione delle grandezze geometriche
        '              vvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvv
        '============================================================================================
        IZ = Val(InpOut.PrelevaStringa(tInp, ER)) : JZ = Val(InpOut.PrelevaStringa(tInp, ER))
        ' KZ may be 0, meaning no diaphragms, and is not range-checked.
        KZ = Val(InpOut.PrelevaStringa(tInp, ER))
        Call Tel2016.EcoDati(tEco, "'--- numero di nodi: " & IZ, ER)
        Call Tel2016.EcoDati(tEco, "'--- numero di aste: " & JZ, ER)
        Call Tel2016.EcoDati(tEco, "'--- numero di traversi orizzontali inestensibili: " & KZ, ER)
        ' ER = 1 is set but the routine returns normally, so the caller must check ER.
        If IZ <= 0 Or JZ <= 0 Then
            MsgBox("Esecuzione interrotta: numero di nodi o aste non ammissibile", MsgBoxStyle.Exclamation, "Errore nel file dati") : ER = 1
        End If
    End Sub
    '============================================================================================
    Public Sub InputMasseGen(ByRef tInp As Definizioni.Testo, ByRef tEco As Definizioni.Testo, ByVal KZ As Integer, ByRef Mas() As Double, ByRef ER As Integer)
        '============================================================================================
        Dim J As Integer
        ' Mas has KZ + 1 slots and index 0 is unused. Masses are read from diaphragm 1 upward.
        ReDim Mas(KZ)
        For J = 1 To KZ : Mas(J) = Val(InpOut.PrelevaStringa(tInp, ER))
            Call Tel2016.EcoDati(tEco, "'--- traverso " & J & "   m = " & Mas(J), ER)
        Next J
    End Sub
    '============================================================================================
    Public Sub InputNodiGen(ByRef tInp As Definizioni.Testo, ByRef tEco As Definizioni.Testo, ByVal IZ As Integer, ByRef X() As Double, ByRef Y() As Double, ByRef V() As String, ByRef VCed As Boolean, ByRef KV(,) As Double, ByRef SiglaN() As String, ByRef Carp As Boolean, ByRef ER As Integer)
        '============================================================================================
        Dim I As Integer, J As Integer, s As String
        VCed = False
        ' Each node record is x, y, constraint code, one stiffness per "C" in the code, then an
        ' optional label.
        For I = 1 To IZ
            X(I) = Val(InpOut.PrelevaStringa(tInp, ER))
            Y(I) = Val(InpOut.PrelevaStringa(tInp, ER))
            V(I) = UCase(InpOut.PrelevaStringa(tInp, ER))
            Call Tel2016.EcoDati(tEco, "'--- nodo " & I & "   x = " & X(I) & "   y = " & Y(I) & "   vincolo " & V(I), ER)
            ' Each of the first three characters of the code covers one component (x, y,
            ' rotation). "1" and "0" read no stiffness, and "C" reads one. A code shorter than
            ' three characters leaves an empty character and stops with an error. Example: "1C0"
            ' reads one stiffness, for y.
            For J = 1 To 3
                '... rigidezza molle
                s = Mid(V(I), J, 1)
                ' OutputRisGen lists "1" components as external constraint reactions and "C"
                ' components as elastic support reactions.
                If s = "1" Or s = "0" Then
                    KV(I, J) = 0
                ElseIf s = "C" Then
                    VCed = True
                    KV(I, J) = Val(InpOut.PrelevaStringa(tInp, ER))
                    Call Tel2016.EcoDati(tEco, "'---       costante elastica " & J & " = " & KV(I, J), ER)
                Else
                    MsgBox("Esecuzione interrotta: Elemento " & Str(J) & " del codice vincolo nodo " & Str(I) & _
                    " non ammissibile ", MsgBoxStyle.Exclamation, "Errore durante la lettura dei dati")
                    ER = 1 : Exit Sub
                End If
            Next J
            ' The label token is optional. When it does not start with "P", it is cleared and the
            ' stream steps back one token, so it is read again as the next node's x.
            SiglaN(I) = UCase(InpOut.PrelevaStringa(tInp, ER))
            ' Carp is only ever set True here, never reset, so one labelled node enables the whole
            ' carpentry table.
            If Left(SiglaN(I), 1) = "P" Then Carp = True Else SiglaN(I) = "" : Call InpOut.DecrementaRiga(tInp, 1, ER)
        Next I
    End Sub
    '============================================================================================
    Public Sub InputSpoTrav(ByRef tInp As Definizioni.Testo, ByRef tEco As Definizioni.Testo, ByVal KZ As Integer, ByRef SpoTrav() As Double, ByRef ER As Integer)
        '============================================================================================
        Dim J As Integer
        ' SpoTrav has KZ + 1 slots with index 0 unused, filled from diaphragm 1 upward.
        ReDim SpoTrav(KZ)
        For J = 1 To KZ : SpoTrav(J) = Val(InpOut.PrelevaStringa(tInp, ER))
            Call Tel2016.EcoDati(tEco, "'--- traverso " & J & "   spostamento imposto = " & SpoTrav(J), ER)
        Next J
    End Sub
    '============================================================================================
    Public Sub InputTipoAnalisi51Gen(ByRef tInp As Definizioni.Testo, ByRef tEco As Definizioni.Testo, ByRef TipoAna As Short, ByRef PushOv As Boolean, ByRef MoAn As Boolean, ByRef nMod As Integer, ByRef ER As Integer)
        '============================================================================================
        Dim Sa As String, L As Integer
        ' A first token starting with "M" requests modal analysis with the mode count after "=".
        ' Example: "MODI=3" gives nMod = 3. Any other token is pushed back and the analysis is
        ' static.
        Sa = UCase(InpOut.PrelevaStringa(tInp, ER))
        If Left(Sa, 1) <> "M" Then
            TipoAna = 1
            PushOv = False : MoAn = False
            Call InpOut.DecrementaRiga(tInp, 1, ER)
        Else
            TipoAna = 2
            PushOv = False : MoAn = True
            Call Tel2016.EcoDati(tEco, "'--- richiesta di analisi modale: """ & Sa & """", ER)
            ' With no "=" the position is 0, the whole token goes to Val, and the leading letter
            ' makes the count 0, which is rejected below.
            L = InStr(Sa, "=")
            nMod = Val(Right(Sa, Len(Sa) - L))
            Call Tel2016.EcoDati(tEco, "'---    richiesti " & nMod & " modi", ER)
            If nMod < 1 Then
                MsgBox("Esecuzione interrotta: analisi modale richiesta con " & Str(nMod) & " modi  (non accettabile)", MsgBoxStyle.Exclamation, "Errore durante la lettura dei dati") : ER = 1
            End If
        End If
    End Sub
    '============================================================================================
    Public Sub InputTraversiGen(ByRef tInp As Definizioni.Testo, ByRef tEco As Definizioni.Testo, ByVal KZ As Integer, ByVal IZ As Integer, ByRef NI() As Integer, ByRef NodTrav() As Integer, ByRef ER As Integer)
        '============================================================================================
        Dim AA As String, I As Integer, J As Integer, N As Integer, F As Boolean
        ' Each diaphragm is a list of node numbers ended by 0, stored back to back in NI, and its
        ' first node goes to NodTrav(J). Example: tokens 3 4 0 7 0 give NI = 3,4,0,7,0 and NodTrav
        ' = 3,7.
        If KZ Then
            I = 0
            For J = 1 To KZ
                AA = "'--- traverso orizzontale inestensibile " & J & " :  " : F = True
                Do : I = I + 1
                    ' A node above IZ sets ER = 1, but reading continues to the end of the list.
                    ' The routine leaves only after the echo of that diaphragm.
                    NI(I) = Val(InpOut.PrelevaStringa(tInp, ER)) : If NI(I) > IZ Then MsgBox("Esecuzione interrotta: numero di nodo non accettabile", MsgBoxStyle.Exclamation, "Errore durante la lettura dei dati") : ER = 1
                    If NI(I) Then
                        AA = AA & Str(NI(I))
                        ' F is True only for the first token of a list, so only that token can set
                        ' NodTrav.
                        If F Then NodTrav(J) = NI(I)
                    End If
                    F = False
                Loop While NI(I)
                Call Tel2016.EcoDati(tEco, AA, ER)
                If ER Then Exit Sub
            Next J
        End If
    End Sub
    '============================================================================================
    Public Sub OutputAsteGen(ByRef Txt As Definizioni.Testo, ByRef SistInt As Boolean, ByRef DefTag As Boolean, ByRef Wnkl As Boolean, ByRef TraRig As Boolean, ByRef MolRot As Boolean, ByRef JZ As Integer, ByRef NT() As Integer, ByRef TA() As String, ByRef Estr(,) As Integer, ByRef FS() As String, ByRef ZB() As Double, ByRef ZH() As Double, ByRef ZA() As Double, ByRef ZAT() As Double, ByRef ZI() As Double, ByRef Zsigla() As String, ByRef Zmat() As Integer, ByRef B() As Double, ByRef K() As Double, ByRef TrRig(,) As Double, ByRef KrMol(,) As Double, ByVal Carp As Boolean, ByVal SA() As Definizioni.SiglaAsta, ByVal nDom As Integer, ByVal Dom(,) As Integer)
        '============================================================================================
        Dim SS As String, J As Integer, L As Integer, ZZd As Double, R As Short, F As String, Ac As Short
        Dim I As Integer, As1 As Integer
        ' Every optional column is added to both header lines and to each row under the same
        ' flags, so they stay aligned.
        Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "")
        Call InpOut.AggiungiRiga(Txt, "DATI RELATIVI ALLE TRAVI") : Call InpOut.AggiungiRiga(Txt, "")
        SS = "                              b     h     area "
        If DefTag Then SS = SS & "   A/Chi "
        SS = SS & "   inerzia "
        If Wnkl Then SS = SS & "   B      K  "
        If TraRig Then SS = SS & "  tr. rig (m)"
        If MolRot Then SS = SS & " K molle(kNm)"
        SS = SS & "   materiale"
        If nDom > 0 Then SS = SS & "  resistenza  "
        If Carp Then SS = SS & "   rif.carpent."
        Call InpOut.AggiungiRiga(Txt, SS)
        SS = "asta  tipo  estremi  forma    m     m      m2  "
        If DefTag Then SS = SS & "     m2  "
        SS = SS & "      m4   "
        If Wnkl Then
            If SistInt Then SS = SS & "   m    N/cm3" Else SS = SS & "   m    kg/cm3"
        End If
        If TraRig Then SS = SS & "  sin.   des."
        If MolRot Then SS = SS & "  sin.   des."
        If nDom > 0 Then SS = SS & "             estr.1  estr.2"
        Call InpOut.AggiungiRiga(Txt, SS)
        Call InpOut.AggiungiRiga(Txt, "")
        For J = 1 To JZ
            I = NT(J) : F = "###     "
            SS = Funzioni.NumFormat(F, J) & TA(J) & " "
            ' Types of any length other than two get one pad space, so the end-node columns line
            ' up.
            If Len(TA(J)) <> 2 Then SS = SS & " "
            For L = 1 To 2
                F = " ###" : SS = SS & Funzioni.NumFormat(F, Estr(J, L))
            Next L
            SS = SS & "    " & FS(I) & "  "
            SS = SS & ProCom.OutputBhSigla(FS(I), ZB(I), ZH(I), Zsigla(I))
            F = " ###.####" : SS = SS & Funzioni.NumFormat(F, ZA(I))
            ' Winkler members show dashes in the shear-area column instead of a value.
            If DefTag Then
                If Left(TA(J), 1) = "W" Then
                    SS = SS & "    ---- "
                Else
                    F = " ###.####" : SS = SS & Funzioni.NumFormat(F, ZAT(I))
                End If
            End If
            F = " ###.######" : SS = SS & Funzioni.NumFormat(F, ZI(I))
            If Wnkl Then
                If Left(TA(J), 1) = "W" Then
                    If SistInt Then
                        F = " ##.##  " : SS = SS & Funzioni.NumFormat(F, B(J))
                        F = "###.#" : SS = SS & Funzioni.NumFormat(F, K(J))
                    Else
                        F = " ##.##  " : SS = SS & Funzioni.NumFormat(F, B(J))
                        F = "##.##" : SS = SS & Funzioni.NumFormat(F, K(J))
                    End If
                Else
                    SS = SS & "  ----   ----"
                End If
            End If
            If TraRig Then
                If Right(TA(J), 1) = "R" Then
                    F = " ##.##  " : SS = SS & Funzioni.NumFormat(F, TrRig(J, 1))
                    F = "##.##" : SS = SS & Funzioni.NumFormat(F, TrRig(J, 2))
                Else
                    SS = SS & "  ----   ----"
                End If
            End If
            ' Each spring column shows its stiffness only for the types that read it in
            ' InputAsteGen, and dashes otherwise.
            If MolRot Then
                If TA(J) = "M1" Or TA(J) = "M" Then
                    F = " ##### " : SS = SS & Funzioni.NumFormat(F, KrMol(J, 1))
                Else
                    SS = SS & "  ---- "
                End If
                If TA(J) = "M2" Or TA(J) = "M" Then
                    F = " #####" : SS = SS & Funzioni.NumFormat(F, KrMol(J, 2))
                Else
                    SS = SS & "  ----"
                End If
            End If
            F = "      ##    " : SS = SS & Funzioni.NumFormat(F, Zmat(I))
            If nDom > 0 Then
                F = " ####  " : SS = SS & Funzioni.NumFormat(F, Dom(J, 1)) & Funzioni.NumFormat(F, Dom(J, 2))
            End If
            ' Only members typed T or P by DefinisciCarpenteria get a reference. Others leave the
            ' column blank.
            If Carp Then
                If SA(J).Tipo = "T" Then
                    SS = SS & "   T " & Left(SA(J).Sigla1 & "   ", 3) & "-" & Left(SA(J).Sigla2 & "   ", 3) & SA(J).Livello
                ElseIf SA(J).Tipo = "P" Then
                    SS = SS & "   P " & Left(SA(J).Sigla1 & "       ", 7) & SA(J).Livello
                End If
            End If
            Call InpOut.AggiungiRiga(Txt, SS)
        Next J
    End Sub
    '============================================================================================
    Public Sub OutputCarGen(ByRef Txt As Definizioni.Testo, ByRef SistInt As Boolean, ByRef IZ As Integer, ByRef JZ As Integer, ByRef QN As Integer, ByRef QAf As Integer, ByRef QA As Integer, ByRef F(,) As Double, ByRef Fast(,,) As Double, ByRef P(,) As Double)
        '============================================================================================
        Dim U As String, J As Integer, N As Integer, I As Integer, M As Integer, I1 As Integer, I2 As Integer, T(,) As Double
        Dim A As Integer, Fmt As String, S(4) As String
        ' The unit system chooses the number format and, below, the unit labels in the headers.
        If SistInt Then U = "    ######.##" Else U = "    #####.###"
        If QN Then
            Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "CARICHI NODALI") : Call InpOut.AggiungiRiga(Txt, "")
            If SistInt Then
                Call InpOut.AggiungiRiga(Txt, "nodo        Fx (kN)      Fy (kN)      M (kNm)")
                Call InpOut.AggiungiRiga(Txt, "")
            Else
                Call InpOut.AggiungiRiga(Txt, "nodo        Fx (t)       Fy (t)       M (tm)")
                Call InpOut.AggiungiRiga(Txt, "")
            End If
            For J = 1 To IZ
                If F(J, 1) <> 0 Or F(J, 2) <> 0 Or F(J, 3) <> 0 Then
                    Fmt = "###  " : Call InpOut.AggiungiRiga(Txt, Funzioni.NumFormat(Fmt, J) & Funzioni.NumFormat(U, F(J, 1)) & Funzioni.NumFormat(U, F(J, 2)) & Funzioni.NumFormat(U, F(J, 3)))
                End If
            Next J
        End If
        If QAf Then
            Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "CARICHI CONCENTRATI SULLE ASTE") : Call InpOut.AggiungiRiga(Txt, "")
            If SistInt Then
                Call InpOut.AggiungiRiga(Txt, "asta        Fx (kN)      Fy (kN)      M (kNm)      x0 (m)")
                Call InpOut.AggiungiRiga(Txt, "")
            Else
                Call InpOut.AggiungiRiga(Txt, "asta        Fx (t)       Fy (t)       M (tm)       x0 (m)")
                Call InpOut.AggiungiRiga(Txt, "")
            End If
            For A = 1 To JZ
                ' The load count is stored as a Double in Fast, so it is rounded to the nearest
                ' integer before use.
                M = Int(Fast(A, 0, 0) + 0.5)
                If M Then
                    For J = 1 To M
                        Fmt = "###  " : S(0) = Funzioni.NumFormat(Fmt, A)
                        S(1) = Funzioni.NumFormat(U, Fast(A, J, 1))     'Fx
                        S(2) = Funzioni.NumFormat(U, Fast(A, J, 2))     'Fy
                        S(3) = Funzioni.NumFormat(U, Fast(A, J, 3))     'M
                        S(4) = Funzioni.NumFormat(U, Fast(A, J, 4))     'x0
                        Call InpOut.AggiungiRiga(Txt, S(0) & S(1) & S(2) & S(3) & S(4))
                    Next J
                End If
            Next A
        End If
        If QA Then
            Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "CARICHI DISTRIBUITI SULLE ASTE") : Call InpOut.AggiungiRiga(Txt, "")
            If SistInt Then
                Call InpOut.AggiungiRiga(Txt, "asta       px (kN/m)    py (kN/m)") : Call InpOut.AggiungiRiga(Txt, "")
            Else
                Call InpOut.AggiungiRiga(Txt, "asta       px (t/m)     py (t/m)") : Call InpOut.AggiungiRiga(Txt, "")
            End If
            For J = 1 To JZ
                If P(J, 1) <> 0 Or P(J, 2) <> 0 Then
                    Fmt = "###  " : Call InpOut.AggiungiRiga(Txt, Funzioni.NumFormat(Fmt, J) & Funzioni.NumFormat(U, P(J, 1)) & Funzioni.NumFormat(U, P(J, 2)))
                End If
            Next J
        End If
    End Sub
    '============================================================================================
    Public Sub OutputDatiPO(ByRef Txt As Definizioni.Testo, TipoPO As Short, ModPO As Short, PassoPO As Single, NodoTop As Integer, MetVal As Short, MetBil As Short)
        '============================================================================================
        Dim SS As String
        SS = ""
        Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "")
        ' TipoPO, ModPO, MetVal and MetBil each add one descriptive line or part of a line. The
        ' step size PassoPO is printed in mm or kN depending on ModPO.
        Select Case TipoPO
            Case 1 : SS = "Analisi pushover tipo 1 - carichi verticali + distribuzione di forze crescenti"
            Case 2 : SS = "Analisi pushover tipo 2 - carichi verticali + analisi adattiva modale - MAP"
            Case 3 : SS = "Analisi pushover tipo 3 - carichi verticali + analisi adattiva modale - DAP(GL)"
            Case 4 : SS = "Analisi pushover tipo 4 - carichi verticali + analisi adattiva modale - D-DAP"
        End Select
        Call InpOut.AggiungiRiga(Txt, SS)
        Select Case ModPO
            Case 0 : SS = "Modalità di analisi pushover 0 - individuazione delle singole cerniere"
            Case 1 : SS = "Modalità di analisi pushover 1 - spostamento in testa incrementato con passo " & Str(PassoPO) & " mm"
            Case 2 : SS = "Modalità di analisi pushover 2 - individuazione delle singole cerniere e output con spostamento in testa incrementato con passo " & Str(PassoPO) & " mm"
            Case 3 : SS = "Modalità di analisi pushover 3 - taglio alla base incrementato con passo " & Str(PassoPO) & " kN"
        End Select
        Call InpOut.AggiungiRiga(Txt, SS)
        SS = "Nodo di riferimento per gli spostamenti in testa: " & Str(NodoTop)
        Call InpOut.AggiungiRiga(Txt, SS)
        SS = "Metodo per la valutazione dell'accelerazione: "
        ' MetVal is matched against the constants CS, N2 and N1.
        Select Case MetVal
            Case CS : SS = SS & "metodo di Freeman"
            Case N2 : SS = SS & "metodo N2 (Fajfar)"
            Case N1 : SS = SS & "metodo N1 (Bosco, Mirevex, Marino)"
        End Select
        Select Case MetBil
            Case 1 : SS = SS & "- bilinearizzazione secondo Eurocodice 8"
            Case 2 : SS = SS & "- bilinearizzazione secondo Circolare italiana"
            Case 3 : SS = SS & "- bilinearizzazione secondo articolo Fajfar"
        End Select
        Call InpOut.AggiungiRiga(Txt, SS)
    End Sub
    '============================================================================================
    Public Sub OutputForPOgen(ByRef Txt As Definizioni.Testo, ByVal IZ As Short, ByVal F(,) As Double)
        '============================================================================================
        Dim SistInt = True, U As String, N As Short, J As Short
        ' SistInt is fixed True here, so the kN format and header are the ones used.
        If SistInt Then U = "    ######.##" Else U = "    #####.###"
        Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "DISTRIBUZIONE DI FORZE ORIZZONTALI") : Call InpOut.AggiungiRiga(Txt, "")
        If SistInt Then
            Call InpOut.AggiungiRiga(Txt, "nodo        Fx (kN)")
            Call InpOut.AggiungiRiga(Txt, "")
        Else
            Call InpOut.AggiungiRiga(Txt, "nodo        Fx (t)")
            Call InpOut.AggiungiRiga(Txt, "")
        End If
        ' Only nodes with a nonzero horizontal force are listed.
        For J = 1 To IZ
            If F(J, 1) <> 0 Then
                Call InpOut.AggiungiRiga(Txt, Funzioni.NumFormat("###  ", J) & Funzioni.NumFormat(U, F(J, 1)))
            End If
        Next J
    End Sub
    '============================================================================================
    Public Sub OutputIpotesiGen(ByRef Txt As Definizioni.Testo, ByVal DefTag As Boolean, ByVal Wnkl As Integer)
        '============================================================================================
        Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "Il calcolo e' stato eseguito :")
        Call InpOut.AggiungiRiga(Txt, "- tenendo conto della deformazione estensionale delle aste")
        If DefTag Then
            Call InpOut.AggiungiRiga(Txt, "- tenendo conto della deformazione a taglio delle aste")
            ' Wnkl is an Integer here, and any nonzero value adds the Winkler line.
            If Wnkl Then Call InpOut.AggiungiRiga(Txt, "- trascurando la deformazione a taglio delle aste su suolo alla Winkler")
        Else
            Call InpOut.AggiungiRiga(Txt, "- trascurando la deformazione a taglio delle aste")
        End If
    End Sub
    '============================================================================================
    Public Sub OutputMasseGen(ByRef Txt As Definizioni.Testo, ByRef KZ As Integer, ByRef Mas() As Double)
        '============================================================================================
        Dim J As Integer
        Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "MASSE DI PIANO   ") : Call InpOut.AggiungiRiga(Txt, "")
        Call InpOut.AggiungiRiga(Txt, "  traverso    massa (t)")
        Call InpOut.AggiungiRiga(Txt, "")
        ' Diaphragms are printed from the top one down, the order in which InputForPO reads
        ' forces.
        For J = KZ To 1 Step -1
            Call InpOut.AggiungiRiga(Txt, Funzioni.NumFormat("     ##    ", J) & Funzioni.NumFormat("######.###", Mas(J)))
        Next J
    End Sub
    '============================================================================================
    Public Sub OutputNodiGen(ByRef Txt As Definizioni.Testo, ByVal IZ As Integer, ByVal X() As Double, ByVal Y() As Double, ByVal V() As String, ByVal VCed As Boolean, ByVal KV(,) As Double, ByVal Ntr As Integer, ByVal N(,) As Integer, ByVal Carp As Boolean, ByVal SN() As Definizioni.SiglaNodo)
        '============================================================================================
        Dim J As Integer, I As Integer, SS As String, F As String, R As Short
        Call InpOut.AggiungiRiga(Txt, "COORDINATE E VINCOLI DEI NODI") : Call InpOut.AggiungiRiga(Txt, "")
        SS = "nodo      x (m)       y (m)     vincolo"
        ' The diaphragm column appears only when diaphragms exist. With Carp set, the carpentry
        ' level and label are printed in its place.
        If Ntr > 0 Then SS = SS & "  traverso  "
        If VCed Then SS = SS & "      rigidezza del vincolo         "
        Call InpOut.AggiungiRiga(Txt, SS)
        Call InpOut.AggiungiRiga(Txt, "")
        For I = 1 To IZ
            F = "###    " : SS = Funzioni.NumFormat(F, I)
            F = "#####.##    " : SS = SS & Funzioni.NumFormat(F, X(I))
            F = "#####.##       " : SS = SS & Funzioni.NumFormat(F, Y(I))
            SS = SS & V(I) & "  "
            ' Level -1 means the node got no level and prints blanks. The label is shown with a
            ' "p" prefix, cut or padded to 8 characters.
            If Carp Then
                If SN(I).Livello >= 0 Then
                    F = "####" : SS = SS & Funzioni.NumFormat(F, SN(I).Livello)
                Else
                    SS = SS & "    "
                End If
                If SN(I).Sigla <> "" Then
                    SS = SS & Left("  p " & SN(I).Sigla & "    ", 8)
                Else
                    SS = SS & "      "
                End If
            ElseIf Ntr > 0 Then
                ' A node whose horizontal unknown N(I,1) lies in 1..Ntr prints that number in the
                ' diaphragm column.
                If N(I, 1) > 0 And N(I, 1) <= Ntr Then
                    F = "    ####    " : SS = SS & Funzioni.NumFormat(F, N(I, 1))
                Else
                    SS = SS & "            "
                End If
            End If
            If VCed Then
                For J = 1 To 3
                    ' Only nonzero spring stiffnesses print, in scientific format, and the others
                    ' show a dash.
                    If KV(I, J) Then
                        F = " ##.####^^^^" : SS = SS & Funzioni.NumFormat(F, KV(I, J))
                    Else
                        SS = SS & "       -    "
                    End If
                Next J
            End If
            Call InpOut.AggiungiRiga(Txt, SS)
        Next I
    End Sub
    '============================================================================================
    Public Sub OutputRisGen(ByRef Txt As Definizioni.Testo, ByVal SistInt As Boolean, ByVal IZ As Integer, ByVal JZ As Integer, ByVal KZ As Integer, ByVal Carp As Boolean, ByVal SA() As Definizioni.SiglaAsta, ByVal nDom As Integer, _
                        ByVal NL As Integer, ByVal V() As String, ByVal KV(,) As Double, ByVal NI() As Integer, ByRef PI() As Integer, ByVal N(,) As Integer, ByVal R() As Double, ByVal vx() As Double, ByVal vy() As Double, ByVal rot() As Double, _
                        ByVal M1() As Double, ByVal M2() As Double, ByVal V1() As Double, ByVal V2() As Double, ByVal N1() As Double, _
                        ByVal N2() As Double, ByVal M1chk() As Single, _
                        ByVal M2chk() As Single, _
                        ByVal V1chk() As Single, ByVal V2chk() As Single, ByVal N1chk() As Single, ByVal N2chk() As Single, ByVal AzSquil(,) As Double, ByVal AzVel(,) As Double, ByVal AzVfix(,) As Double, ByVal InvMod As Boolean)
        '============================================================================================
        Dim U As String, I As Integer, FF() As Double, AzVin(,) As Double, IZ2 As Short
        Dim J As Integer, d As Double, KK As Double, NN As Integer, L As Integer, F As String
        Dim R5 As Double, RV As Double, NP As Short, SS As String
        Dim i1 As Integer, i2 As Integer, i3 As Integer, PS As Double
        Dim ngd As Integer, Azioni As Boolean
        ' Ratio columns are printed only when resistance domains were given.
        If nDom = 0 Then Azioni = False Else Azioni = True
        ReDim FF(3)
        If SistInt Then U = " #######.##" Else U = " ######.###"
        Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "SPOSTAMENTI E ROTAZIONI DEI NODI") : Call InpOut.AggiungiRiga(Txt, "")
        Call InpOut.AggiungiRiga(Txt, "nodo         vx (mm)     vy (mm)   rotaz.x1000")
        Call InpOut.AggiungiRiga(Txt, "")
        For I = 1 To IZ
            F = "###       " : SS = Funzioni.NumFormat(F, I)
            F = "#####.###   " : SS = SS & Funzioni.NumFormat(F, vx(I))
            F = "#####.###   " : SS = SS & Funzioni.NumFormat(F, vy(I))
            F = "#####.###" : SS = SS & Funzioni.NumFormat(F, rot(I))
            Call InpOut.AggiungiRiga(Txt, SS)
        Next I
        Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "")
        If Azioni Then
            Call InpOut.AggiungiRiga(Txt, "CARATTERISTICHE DI SOLLECITAZIONE E RAPPORTI SOLLECITAZIONE/RESISTENZA NELLE ASTE")
        Else
            Call InpOut.AggiungiRiga(Txt, "CARATTERISTICHE DI SOLLECITAZIONE NELLE ASTE")
        End If
        Call InpOut.AggiungiRiga(Txt, "")
        If SistInt Then
            If Azioni Then
                SS = "asta      M1 (kNm) rappM     M2 (kNm) rappM      V1 (kN) rappV      V2 (kN) rappV      N1 (kN) rappN      N2 (kN) rappN"
            Else
                SS = "asta      M1 (kNm)   M2 (kNm)    V1 (kN)    V2 (kN)    N1 (kN)    N2 (kN)"
            End If
        Else
            If Azioni Then
                SS = "asta      M1 (tm)            M2 (tm)             V1 (t)             V2 (t)             N1 (t)             N2 (t)"
            Else
                SS = "asta      M1 (tm)    M2 (tm)     V1 (t)     V2 (t)     N1 (t)     N2 (t)"
            End If
        End If
        If Carp Then
            SS = SS & "  rif.carpent."
        End If
        Call InpOut.AggiungiRiga(Txt, SS)
        Call InpOut.AggiungiRiga(Txt, "")
        For I = 1 To JZ
            F = "###   " : SS = Funzioni.NumFormat(F, I)       '... Asta I-esima
            If Azioni Then
                SS = SS & Funzioni.NumFormat(U, M1(I))
                ' A ratio of -1 comes from Verifica_SezGen when that check is off, and prints as
                ' dashes.
                If M1chk(I) <> -1 Then
                    F = " ##.### " : SS = SS & Funzioni.NumFormat(F, M1chk(I))
                Else
                    SS = SS & "   ---  "
                End If
                SS = SS & Funzioni.NumFormat(U, M2(I))
                If M2chk(I) <> -1 Then
                    F = " ##.### " : SS = SS & Funzioni.NumFormat(F, M2chk(I))
                Else
                    SS = SS & "   ---  "
                End If
                SS = SS & Funzioni.NumFormat(U, V1(I))
                If V1chk(I) <> -1 Then
                    F = " ##.### " : SS = SS & Funzioni.NumFormat(F, V1chk(I))
                Else
                    SS = SS & "   ---  "
                End If
                SS = SS & Funzioni.NumFormat(U, V2(I))
                If V2chk(I) <> -1 Then
                    F = " ##.### " : SS = SS & Funzioni.NumFormat(F, V2chk(I))
                Else
                    SS = SS & "   ---  "
                End If
                SS = SS & Funzioni.NumFormat(U, N1(I))
                If N1chk(I) <> -1 Then
                    F = " ##.### " : SS = SS & Funzioni.NumFormat(F, N1chk(I))
                Else
                    SS = SS & "   ---  "
                End If
                SS = SS & Funzioni.NumFormat(U, N2(I))
                If N2chk(I) <> -1 Then
                    F = " ##.### " : SS = SS & Funzioni.NumFormat(F, N2chk(I))
                Else
                    SS = SS & "   ---  "
                End If
            Else
                SS = SS & Funzioni.NumFormat(U, M1(I))
                SS = SS & Funzioni.NumFormat(U, M2(I))
                SS = SS & Funzioni.NumFormat(U, V1(I))
                SS = SS & Funzioni.NumFormat(U, V2(I))
                SS = SS & Funzioni.NumFormat(U, N1(I))
                SS = SS & Funzioni.NumFormat(U, N2(I))
            End If
            If Carp Then
                If SA(I).Tipo = "T" Then
                    SS = SS & "   T " & Left(SA(I).Sigla1 & "   ", 3) & "-" & Left(SA(I).Sigla2 & "   ", 3) & SA(I).Livello
                ElseIf SA(I).Tipo = "P" Then
                    SS = SS & "   P " & Left(SA(I).Sigla1 & "       ", 7) & SA(I).Livello
                End If
            End If
            Call InpOut.AggiungiRiga(Txt, SS)
        Next I

        ' ... stampa delle azioni sui vincoli
        NN = 0
        ' Elastic supports: FF marks the "C" components of the code. Each reaction is the
        ' displacement unknown R(N(I,J)) times the spring stiffness. NN makes the header print
        ' once, before the first such node.
        For I = 1 To IZ
            NP = 0 : J = 1
            Do
                If Mid(V(I), J, 1) = "C" Then FF(J) = 1 Else FF(J) = 0
                NP = NP + FF(J) : J = J + 1
            Loop While J <= 3
            If NP Then
                If NN = 0 Then
                    Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "AZIONI SUI VINCOLI ELASTICI") : Call InpOut.AggiungiRiga(Txt, "")
                    Call InpOut.AggiungiRiga(Txt, "nodo        Fx (kN)      Fy (kN)      M (kNm)")
                    Call InpOut.AggiungiRiga(Txt, "") : NN = 1
                End If
                F = "###  " : SS = Funzioni.NumFormat(F, I)
                For J = 1 To 3
                    If FF(J) = 0 Then SS = SS & "         ----" Else SS = SS & Funzioni.NumFormat("  " & U, R(N(I, J)) * KV(I, J))
                Next J
                Call InpOut.AggiungiRiga(Txt, SS)
            End If
        Next I
        If SistInt Then U = " #######.##" Else U = " ######.###"
        NN = 0
        ' External constraints: the "1" components print their reactions from AzVfix.
        For I = 1 To IZ
            NP = 0 : J = 1
            Do
                If Mid(V(I), J, 1) = "1" Then FF(J) = 1 Else FF(J) = 0
                NP = NP + FF(J) : J = J + 1
            Loop While J <= 3
            If NP Then
                If NN = 0 Then
                    Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "AZIONI SUI VINCOLI ESTERNI") : Call InpOut.AggiungiRiga(Txt, "")
                    If SistInt Then
                        Call InpOut.AggiungiRiga(Txt, "nodo        Fx (kN)      Fy (kN)      M (kNm)")
                        Call InpOut.AggiungiRiga(Txt, "")
                    Else
                        Call InpOut.AggiungiRiga(Txt, "nodo        Fx (t)       Fy (t)       M (tm)")
                        Call InpOut.AggiungiRiga(Txt, "")
                    End If
                    NN = 1
                End If
                F = "###  " : SS = Funzioni.NumFormat(F, I)
                For J = 1 To 3
                    If FF(J) = 0 Then SS = SS & "         ----" Else SS = SS & Funzioni.NumFormat("  " & U, AzVfix(I, J))
                Next J
                Call InpOut.AggiungiRiga(Txt, SS)
            End If
        Next I
        ' A node appears in the unbalance table when one of its unknown numbers exceeds NL and its
        ' unbalance there is above 0.01. Components at or below 0.01 print dashes.
        NN = 0
        For I = 1 To IZ
            R5 = 0
            For J = 1 To 3
                If N(I, J) > NL And Math.Abs(AzSquil(I, J)) > 0.01 Then R5 = 1
            Next J
            If R5 Then
                If NN = 0 Then
                    Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "SQUILIBRIO NEI NODI") : Call InpOut.AggiungiRiga(Txt, "")
                    If SistInt Then
                        Call InpOut.AggiungiRiga(Txt, "nodo        Fx (kN)      Fy (kN)      M (kNm)")
                        Call InpOut.AggiungiRiga(Txt, "")
                    Else
                        Call InpOut.AggiungiRiga(Txt, "nodo        Fx (t)       Fy (t)       M (tm)")
                        Call InpOut.AggiungiRiga(Txt, "")
                    End If
                    NN = 1
                End If
                F = "###  " : SS = Funzioni.NumFormat(F, I)
                For J = 1 To 3
                    If Math.Abs(AzSquil(I, J)) <= 0.01 Then SS = SS & "         ----" Else SS = SS & Funzioni.NumFormat("  " & U, AzSquil(I, J))
                Next J
                Call InpOut.AggiungiRiga(Txt, SS)
            End If
        Next I

        If KZ > 0 Then
            '... azioni sui vincoli mutui:
            Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "AZIONI SUI VINCOLI MUTUI (TRAVERSI ORIZZONTALI)") : Call InpOut.AggiungiRiga(Txt, "")
            '... definisco il numero massimo di nodi su un traverso:
            Dim I0 As Integer, I01 As Integer, I02 As Integer, NN2 As Short
            ' Finds the largest number of nodes on one diaphragm by walking NI. i2 ends at the
            ' count of nonzero entries before each 0. Example: 3,4,0 gives 2.
            NN2 = 0 : i1 = 0
            For J = 1 To KZ
                i2 = -1
                Do : i1 = i1 + 1 : i2 = i2 + 1 : Loop While NI(i1)
                If i2 > NN2 Then NN2 = i2
            Next J
            SS = "traverso"
            ' The header shows at most four node/force pairs, matching the wrap to a new line
            ' after four nodes below.
            For i2 = 1 To Math.Min(NN2, 4)
                If SistInt Then
                    SS = SS & "   nodo   Fx (kN)"
                Else
                    SS = SS & "   nodo   Fx (t) "
                End If
            Next i2
            Call InpOut.AggiungiRiga(Txt, SS)
            Call InpOut.AggiungiRiga(Txt, "")
            '... ora posso fare la stampa:
            For J = 1 To KZ
                ' PI(J) is the unknown number of diaphragm J. Nodes whose horizontal unknown
                ' equals it are listed with their unbalance in x.
                If PI(J) > 0 Then
                    PS = 0 : NN = 0
                    For I = 1 To IZ
                        If N(I, 1) = PI(J) Then
                            If NN = 0 Then F = "  ###      " : SS = Funzioni.NumFormat(F, J)
                            NN = NN + 1
                            ' On the fifth node the row is written out and a fresh indented row
                            ' starts, holding that node as its first entry.
                            If NN = 5 Then
                                Call InpOut.AggiungiRiga(Txt, SS)
                                SS = "           "
                                NN = 1
                            End If
                            ' PS sums the diaphragm's x unbalances. The sum is printed when it
                            ' exceeds 0.01 and InvMod is False.
                            PS = PS + AzSquil(I, 1)
                            F = "###" : SS = SS & Funzioni.NumFormat(F, I)
                            F = U + "   " : SS = SS & Funzioni.NumFormat(F, AzSquil(I, 1))
                        End If
                    Next I
                    Call InpOut.AggiungiRiga(Txt, SS)
                    If Math.Abs(PS) > 0.01 And Not (InvMod) Then
                        If SistInt Then
                            Call InpOut.AggiungiRiga(Txt, Funzioni.NumFormat("           squilibrio =######.## kN", PS))
                        Else
                            Call InpOut.AggiungiRiga(Txt, Funzioni.NumFormat("           squilibrio =#####.### t", PS))
                        End If
                    End If
                End If
            Next J
        End If
    End Sub
    '============================================================================================
    Public Sub OutputSpoTrav(ByRef Txt As Definizioni.Testo, ByRef KZ As Integer, ByRef SpoTrav() As Double)
        '============================================================================================
        Dim I As Integer
        Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "SPOSTAMENTI IMPOSTI AI TRAVERSI") : Call InpOut.AggiungiRiga(Txt, "")
        Call InpOut.AggiungiRiga(Txt, "  traverso    spostamento (mm)")
        Call InpOut.AggiungiRiga(Txt, "")
        ' Imposed displacements are listed from the top diaphragm down.
        For I = KZ To 1 Step -1
            Call InpOut.AggiungiRiga(Txt, Funzioni.NumFormat("     ##    ", I) & Funzioni.NumFormat("######.###", SpoTrav(I)))
        Next I
    End Sub
    '============================================================================================
    Public Sub OutputVbDt(ByRef Txt As Definizioni.Testo, ByVal nPassi As Short, ByVal Vb() As Double, ByVal Dt() As Double, ByVal ag() As Double, ByVal Stato As Definizioni.StatoTelGen, ByVal TipoAsta() As String)
        '============================================================================================
        Dim SS As String, K As Short, J As Short, N As Short, F As String
        ''    Tabella riassuntiva di
        ''    Vb : Taglio totale alla base
        ''    ag: accelerazione totale alla base (come percentuale dell'accelerazione di gravita`)
        ''    Dt: spostamento del nodo in testa
        ''    e storia delle cerniere
        '------------------------------------------------------------------------------
        N = UBound(Stato.Cer1)
        Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "COPPIE - TAGLIO ALLA BASE - SPOSTAMENTO IN TESTA") : Call InpOut.AggiungiRiga(Txt, "")
        Call InpOut.AggiungiRiga(Txt, "passo      ag/g          Vb (kN)       Dt (mm)      sequenza eventi")
        ' One row per step from 0 to nPassi: ag, Vb, Dt, then every event whose stamp equals that
        ' step number.
        For K = 0 To nPassi
            SS = Funzioni.NumFormat("####", K) & Funzioni.NumFormat("      ###.####", ag(K)) & Funzioni.NumFormat("    #######.##", Vb(K)) & Funzioni.NumFormat("   #######.###    ", Dt(K))
            For J = 1 To N
                ' Bending hinges are not listed for P members, or for C1 at end 1 and C2 at end 2.
                ' Shear and axial events are always listed.
                If TipoAsta(J) <> "P" And TipoAsta(J) <> "C1" And Stato.Cer1(J) = K Then SS = SS & Funzioni.NumFormat("  cer ####-1", J)
                If Stato.CrV1(J) = K Then SS = SS & Funzioni.NumFormat("  crV ####-1", J)
                If Stato.Snr1(J) = K Then SS = SS & Funzioni.NumFormat("  snr ####-1", J)
                If TipoAsta(J) <> "P" And TipoAsta(J) <> "C2" And Stato.Cer2(J) = K Then SS = SS & Funzioni.NumFormat("  cer ####-2", J)
                If Stato.CrV2(J) = K Then SS = SS & Funzioni.NumFormat("  crV ####-2", J)
                If Stato.Snr2(J) = K Then SS = SS & Funzioni.NumFormat("  snr ####-2", J)
            Next J
            Call InpOut.AggiungiRiga(Txt, SS)
        Next K
    End Sub
    '============================================================================================
    Public Sub RigidezzaTraslazionale(ByVal IZ As Integer, ByVal JZ As Integer, ByVal X() As Double, ByVal Y() As Double, ByVal vx() As Double, ByVal vy() As Double, ByVal Estr(,) As Integer, ByVal CarSoll() As Definizioni.CarSollGen, ByRef RigTrasl() As Single)
        '============================================================================================
        ' Rigidezza traslazionale di ciascuna asta sezionata in posizioni alterne
        '============================================================================================
        Dim T As Single, phi As Double, l As Double, m As Double, Z As Double, dx As Double, dy As Double
        Dim J As Integer
        ReDim RigTrasl(JZ)
        For J = 1 To JZ
            ' Only members whose shear at the start of the first segment equals the shear at the
            ' end of the last one, within 1e-6, get a stiffness. Others get 0.
            If Math.Abs(CarSoll(J).V1(0) - CarSoll(J).V2(CarSoll(J).nTratti)) > 0.000001 Then
                RigTrasl(J) = 0
            Else
                dx = X(Estr(J, 2)) - X(Estr(J, 1)) : dy = Y(Estr(J, 2)) - Y(Estr(J, 1))
                phi = Math.Atan2(dy, dx)
                Z = vx(Estr(J, 2)) - vx(Estr(J, 1)) : m = vy(Estr(J, 2)) - vy(Estr(J, 1))
                ' l is the relative displacement of the ends normal to the member axis, with phi
                ' the member angle from the x axis.
                l = m * Math.Cos(phi) - Z * Math.Sin(phi)
                If Math.Abs(l) < 0.000001 Then
                    RigTrasl(J) = 0
                Else
                    ' The stiffness is the end shear over that displacement. Example: V2 = -50 and
                    ' l = 2 give 25. A displacement below 1e-6 gives 0.
                    RigTrasl(J) = -CarSoll(J).V2(CarSoll(J).nTratti) / l
                End If
            End If
        Next J
    End Sub
    '============================================================================================
    Public Sub RisultatiFinePassoPO(ByVal IZ As Short, ByVal JZ As Short, ByVal KZ As Short, ByVal X() As Double, ByVal Y() As Double, ByVal Estr(,) As Integer, ByVal CarAsta() As Definizioni.CarAstaGen, ByVal MoltF As Double, ByVal Ris1 As Definizioni.RisultatiGen, ByVal RisF As Definizioni.RisultatiGen, ByRef Ris2 As Definizioni.RisultatiGen)
        '============================================================================================
        ' Risultati relativi allo step considerato
        ' Ris1 : risultati + contributo fino allo step
        ' RisF : risultati relativi al passo solamente
        ' Ris2 : risultati + contributo fino allo step
        '============================================================================================
        Dim R As Single, A As Double, L As Double, N_pt As Short, A0 As Double, B As Double, A2 As Double, B2 As Double, A1 As Double, B1 As Double, dd As Integer
        Dim I As Short, J As Short, nTratti As Short, i1 As Short, i2 As Short, j1 As Short, D As Short
        ' The reaction count comes from RisF, and Ris2.R is sized to match.
        N_pt = UBound(RisF.R)
        ' Ris2 gets new arrays sized by node, member and diaphragm counts before any value is
        ' written.
        ReDim Ris2.vx(IZ), Ris2.vy(IZ), Ris2.rot(IZ)
        ReDim Ris2.M1(JZ), Ris2.M2(JZ), Ris2.V1(JZ), Ris2.V2(JZ), Ris2.N1(JZ), Ris2.N2(JZ), Ris2.CarSoll(JZ), Ris2.fi1(JZ), Ris2.fi2(JZ), Ris2.Delta(JZ)
        ReDim Ris2.ForPia(KZ), Ris2.TagPia(KZ), Ris2.SpAs(KZ), Ris2.SpRe(KZ)
        ReDim Ris2.AzSquil(IZ, 3)
        ReDim Ris2.R(N_pt)
        ' Every quantity is Ris1 plus MoltF times RisF. Example: M1 = 80, RisF.M1 = 10, MoltF =
        ' 1.5 gives 95.
        For I = 1 To IZ
            Ris2.vx(I) = Ris1.vx(I) + RisF.vx(I) * MoltF
            Ris2.vy(I) = Ris1.vy(I) + RisF.vy(I) * MoltF
            Ris2.rot(I) = Ris1.rot(I) + RisF.rot(I) * MoltF
            For J = 1 To 3
                Ris2.AzSquil(I, J) = Ris1.AzSquil(I, J) + RisF.AzSquil(I, J) * MoltF
            Next J
        Next I      ' Spostamenti nodali
        For J = 1 To JZ
            Ris2.M1(J) = Ris1.M1(J) + RisF.M1(J) * MoltF
            Ris2.M2(J) = Ris1.M2(J) + RisF.M2(J) * MoltF
            Ris2.V1(J) = Ris1.V1(J) + RisF.V1(J) * MoltF
            Ris2.V2(J) = Ris1.V2(J) + RisF.V2(J) * MoltF
            Ris2.N1(J) = Ris1.N1(J) + RisF.N1(J) * MoltF
            Ris2.N2(J) = Ris1.N2(J) + RisF.N2(J) * MoltF
            Ris2.fi1(J) = Ris1.fi1(J) + RisF.fi1(J) * MoltF
            Ris2.fi2(J) = Ris1.fi2(J) + RisF.fi2(J) * MoltF
            ' The segment count comes from Ris1. The ends of the segment arrays take the member
            ' totals just computed.
            nTratti = Ris1.CarSoll(J).nTratti
            ReDim Ris2.CarSoll(J).M1(nTratti), Ris2.CarSoll(J).M2(nTratti), Ris2.CarSoll(J).V1(nTratti), Ris2.CarSoll(J).V2(nTratti), Ris2.CarSoll(J).N1(nTratti), Ris2.CarSoll(J).N2(nTratti), Ris2.CarSoll(J).x0(nTratti)
            Ris2.CarSoll(J).qn = Ris1.CarSoll(J).qn : Ris2.CarSoll(J).qv = Ris1.CarSoll(J).qv
            For I = 0 To nTratti : Ris2.CarSoll(J).x0 = Ris1.CarSoll(J).x0 : Next I
            Ris2.CarSoll(J).M1(0) = Ris2.M1(J)
            Ris2.CarSoll(J).M2(nTratti) = Ris2.M2(J)
            Ris2.CarSoll(J).V1(0) = Ris2.V1(J)
            Ris2.CarSoll(J).V2(nTratti) = Ris2.V2(J)
            Ris2.CarSoll(J).N1(0) = Ris2.N1(J)
            Ris2.CarSoll(J).N2(nTratti) = Ris2.N2(J)
            ' Inner sections add RisF values interpolated linearly between RisF's end values, with
            ' x0 as the fraction along the member: x0 = 0 gives the end-1 value and x0 = 1 the
            ' end-2 value. Example: x0 = 0.25 with RisF.M1 = 10, RisF.M2 = 30 adds 15.
            If nTratti > 0 Then
                A = RisF.M2(J) - RisF.M1(J)
                L = RisF.V2(J) - RisF.V1(J)
                B = RisF.N2(J) - RisF.N1(J)
                For I = 0 To nTratti - 1
                    Ris2.CarSoll(J).M2(I) = Ris1.CarSoll(J).M2(I) + (RisF.M1(J) + A * Ris2.CarSoll(J).x0(I)) * MoltF
                    Ris2.CarSoll(J).V2(I) = Ris1.CarSoll(J).V2(I) + (RisF.V1(J) + L * Ris2.CarSoll(J).x0(I)) * MoltF
                    Ris2.CarSoll(J).N2(I) = Ris1.CarSoll(J).N2(I) + (RisF.N1(J) + B * Ris2.CarSoll(J).x0(I)) * MoltF
                    Ris2.CarSoll(J).M1(I + 1) = Ris1.CarSoll(J).M1(I + 1) + (RisF.M1(J) + A * Ris2.CarSoll(J).x0(I)) * MoltF
                    Ris2.CarSoll(J).V1(I + 1) = Ris1.CarSoll(J).V1(I + 1) + (RisF.V1(J) + L * Ris2.CarSoll(J).x0(I)) * MoltF
                    Ris2.CarSoll(J).N1(I + 1) = Ris1.CarSoll(J).N1(I + 1) + (RisF.N1(J) + B * Ris2.CarSoll(J).x0(I)) * MoltF
                Next I
            End If
        Next J
        ' Azioni in corrispondenza delle cerniere orizzontali
        For D = 1 To KZ
            ' The diaphragm quantities follow the same Ris1 + MoltF·RisF rule.
            Ris2.ForPia(D) = Ris1.ForPia(D) + RisF.ForPia(D) * MoltF
            Ris2.TagPia(D) = Ris1.TagPia(D) + RisF.TagPia(D) * MoltF
            Ris2.SpAs(D) = Ris1.SpAs(D) + RisF.SpAs(D) * MoltF
            Ris2.SpRe(D) = Ris1.SpRe(D) + RisF.SpRe(D) * MoltF
        Next D
        ' Reactions are summed from index 1 up to the count taken from RisF.
        For J = 1 To N_pt : Ris2.R(J) = Ris1.R(J) + RisF.R(J) * MoltF : Next
    End Sub
    '============================================================================================
    Public Sub RotazioneEstremi(ByVal Aste As Short, ByVal Estr(,) As Integer, ByVal X() As Double, ByVal Y() As Double, ByVal NT() As Integer, ByVal ZA() As Double, ByVal ZI() As Double, ByVal Easta() As Double, ByVal vx() As Double, ByVal vy() As Double, ByVal M1() As Double, ByVal M2() As Double, ByVal N2() As Double, ByVal P(,) As Double, ByVal Fast(,,) As Double, ByRef fi1() As Double, ByRef fi2() As Double, ByRef Delta() As Double)
        '============================================================================================
        ' Routine per la Definizione delle rotazioni agli estremi per ogni asta
        '============================================================================================
        Dim q(3, 2) As Double, F As Short, AG As Short, I As Short, Xin As Single, Yin As Single, d As Single, sn As Single, cn As Single
        Dim Xfi As Single, Yfi As Single, Oz1 As Single, Oz2 As Single, S As Short, L As Single
        For I = 1 To Aste
            ' Coordinates are narrowed to Single here, so angles and rotations carry single
            ' precision.
            Xin = X(Estr(I, 1)) : Yin = Y(Estr(I, 1)) : Xfi = X(Estr(I, 2)) : Yfi = Y(Estr(I, 2))
            ' sn and cn are the sine and cosine of the member direction. Coincident end nodes make
            ' L zero.
            L = Math.Sqrt((Xfi - Xin) ^ 2 + (Yfi - Yin) ^ 2) : sn = (Yfi - Yin) / L : cn = (Xfi - Xin) / L
            S = NT(I)
            ' Rotations at the ends and the elongation from the end moments and axial force come
            ' from q's first column: rows 1–2 give fi1 and fi2, row 3 gives Delta.
            Asta.sfMN(M1(I), M2(I), N2(I), L, Easta(I), ZA(S), ZI(S), q)
            fi1(I) = q(1, 1) : fi2(I) = q(2, 1) : Delta(I) = q(3, 1)
            ' The uniform load px, py is rotated from global into member components before its
            ' contribution is added.
            Asta.sfQunif(P(I, 2) * cn - P(I, 1) * sn, P(I, 2) * sn + P(I, 1) * cn, L, Easta(I), ZA(S), ZI(S), q)
            fi1(I) = fi1(I) + q(1, 1) : fi2(I) = fi2(I) + q(2, 1) : Delta(I) = Delta(I) + q(3, 1)
            AG = Fast(I, 0, 0)
            ' Each stored point load is rotated the same way and added with its moment and
            ' position x0.
            For F = 1 To AG
                Asta.sfFM(Fast(I, F, 2) * sn + Fast(I, F, 1) * cn, Fast(I, F, 2) * cn - Fast(I, F, 1) * sn, Fast(I, F, 3), Fast(I, F, 4), L, Easta(I), ZA(S), ZI(S), q)
                fi1(I) = fi1(I) + q(1, 1) : fi2(I) = fi2(I) + q(2, 1) : Delta(I) = Delta(I) + q(3, 1)
            Next F
            ' This is the chord rotation: relative displacement normal to the axis divided by the
            ' length. vx and vy are in mm and L is in m, so d is already the rotation ×1000.
            ' Example: 6 mm over 3 m gives d = 2.
            d = ((vy(Estr(I, 2)) - vy(Estr(I, 1))) * cn - (vx(Estr(I, 2)) - vx(Estr(I, 1))) * sn) / L
            ' The member's own contributions are scaled by 1000 and the chord rotation is added to
            ' both ends. Delta is only scaled.
            fi1(I) = fi1(I) * 1000 + d : fi2(I) = fi2(I) * 1000 + d : Delta(I) = Delta(I) * 1000
        Next I
    End Sub
    '============================================================================================
    Public Sub SommaModiGen(ByRef Oper As Integer, ByRef JZ As Integer, ByRef NZ As Integer, ByRef R() As Double, ByRef M1() As Double, ByRef M2() As Double, ByRef T1() As Double, ByRef T2() As Double, ByRef N1() As Double, ByRef N2() As Double)
        Dim K As Integer, J As Integer, jj As Integer
        ' Static arrays keep the running sums between calls, so the mode-by-mode calls must all
        ' pass the same JZ and NZ.
        Static RR() As Double, M11() As Double, M22() As Double, T11() As Double, T22() As Double, N11() As Double, N22() As Double
        ' Call order matters. Oper = 0 resets the sums and adds the first mode, Oper = 1 adds each
        ' further mode, and Oper = 2 takes the square roots.
        If Oper = 0 Then
            ReDim RR(NZ), M11(JZ), M22(JZ), T11(JZ), T22(JZ), N11(JZ), N22(JZ)
        End If
        ' Squares are summed, so the sign of each mode's value is lost.
        If Oper <= 1 Then
            'Oper = 0 Or Oper = 1 : somma i quadrati:
            For K = 1 To NZ : RR(K) = RR(K) + R(K) ^ 2 : Next K
            For J = 1 To JZ
                M11(J) = M11(J) + M1(J) ^ 2 : M22(J) = M22(J) + M2(J) ^ 2
                T11(J) = T11(J) + T1(J) ^ 2 : T22(J) = T22(J) + T2(J) ^ 2
                N11(J) = N11(J) + N1(J) ^ 2 : N22(J) = N22(J) + N2(J) ^ 2
            Next J
        Else
            'Oper = 2 : estrae le radici:
            For K = 1 To NZ : RR(K) = Math.Sqrt(RR(K)) : R(K) = RR(K) : Next K
            ' The roots are copied back into the argument arrays. Example: a member moment of 3 in
            ' one mode and 4 in another gives 5, always non-negative.
            For J = 1 To JZ
                M11(J) = Math.Sqrt(M11(J)) : M22(J) = Math.Sqrt(M22(J))
                T11(J) = Math.Sqrt(T11(J)) : T22(J) = Math.Sqrt(T22(J))
                N11(J) = Math.Sqrt(N11(J)) : N22(J) = Math.Sqrt(N22(J))
                M1(J) = M11(J) : M2(J) = M22(J) : T1(J) = T11(J) : T2(J) = T22(J) : N1(J) = N11(J) : N2(J) = N22(J)
            Next J
        End If
    End Sub
    '============================================================================================
    Public Sub SpostamentiNodiGen(ByVal IZ As Integer, ByVal N(,) As Integer, ByVal R() As Double, ByRef vx() As Double, ByRef vy() As Double, ByRef rot() As Double)
        '============================================================================================
        ' estraggo dal vettore delle 3*IZ incognite il vettore degli spostamenti nodali vxI, vyI, insieme al vettore degli angoli rotI
        '============================================================================================
        Dim X(3) As Double, I As Short, J As Short
        ' Each node gets x and y displacements and a rotation, scaled by 1000 from the unknown
        ' vector. This matches the mm and rotation×1000 columns in OutputRisGen.
        For I = 1 To IZ
            For J = 1 To 3
                ' An unknown number of 0 marks a component with no unknown, which gets 0.
                If N(I, J) = 0 Then X(J) = 0 Else X(J) = R(N(I, J)) * 1000
            Next J
            vx(I) = X(1) : vy(I) = X(2) : rot(I) = X(3)
        Next I
    End Sub
    '============================================================================================
    Public Sub Verifica_AsteGen(ByVal JZ As Integer, ByVal Res1() As Definizioni.Resistenza, ByVal Res2() As Definizioni.Resistenza, ByRef Ris As Definizioni.RisultatiGen, ByRef NoCheck As Boolean, ByRef Commento As String)
        '============================================================================================
        Dim J As Integer, K As Integer
        For J = 1 To JZ
            ' K keeps NoCheck before the call. Verifica_SezGen only ever sets NoCheck True, so a
            ' difference marks the first end that fails. Commento names that end, and nothing more
            ' is recorded once a failure has been seen.
            K = NoCheck
            Call Verifica_SezGen(Ris.M1(J), Ris.V1(J), Ris.N1(J), Res1(J), Ris.M1chk(J), Ris.V1chk(J), Ris.N1chk(J), NoCheck)
            ' When NoCheck is already True on entry, no later end can change it, so Commento is
            ' not set.
            If NoCheck <> K Then Commento = " asta " & J & " estremo 1"
            K = NoCheck
            Call Verifica_SezGen(Ris.M2(J), Ris.V2(J), Ris.N2(J), Res2(J), Ris.M2chk(J), Ris.V2chk(J), Ris.N2chk(J), NoCheck)
            If NoCheck <> K Then Commento = " asta " & J & " estremo 2"
        Next J
    End Sub
    '************************************************************************************
    Public Sub Verifica_SezGen(ByVal M1 As Double, ByVal V1 As Double, ByVal N1 As Double, ByVal Res As Definizioni.Resistenza, ByRef M1chk As Single, ByRef V1chk As Single, ByRef N1chk As Single, ByRef NoCheck As Boolean)
        ' --------------------------------------------------------------------------------------------
        Dim M1MaxS As Single, M1MaxI As Single, k As Short, X As Single, Y As Single, NN As Integer
        Dim i1 As Short, i2 As Short, Xi As Single
        ' Each ratio is worked out on its own. -1 means the check is off, 0 means a zero action,
        ' and 9999 means a zero resistance or N outside the table. Otherwise the ratio is action
        ' over resistance.
        If Not (Res.ChkM) Then
            M1chk = -1
        ElseIf Res.MdaN = 0 Then
            If M1 = 0 Then
                M1chk = 0
            ElseIf M1 > 0 Then
                If Res.MRdP = 0 Then M1chk = 9999 Else M1chk = M1 / Res.MRdP
            Else
                If Res.MRdN = 0 Then M1chk = 9999 Else M1chk = -M1 / Res.MRdN
            End If
        ElseIf Res.MdaN = 1 Then
            ' MdaN = 1 looks up the moment resistance from a table. DatiMN(0,0) is the point
            ' count, row 0 holds rising axial values and row 1 the matching moments.
            NN = Res.DatiMN(0, 0)
            ' An axial force outside the first and last table values gives 9999.
            If N1 < (Res.DatiMN(0, 1)) Or N1 > (Res.DatiMN(0, NN)) Then
                M1chk = 9999
            ElseIf M1 = 0 Then
                M1chk = 0
            Else
                ' The first table value at or above N1 fixes the interval. The resistance is
                ' interpolated linearly inside it. Example: N = -100, 0, 200 with M = 50, 80, 60
                ' and N1 = 100 gives 70.
                For k = 2 To Res.DatiMN(0, 0)
                    If N1 <= (Res.DatiMN(0, k)) Then
                        i1 = k - 1 : i2 = k : Xi = N1 - (Res.DatiMN(0, i1))
                        X = Xi * ((Res.DatiMN(1, i2)) - (Res.DatiMN(1, i1))) / ((Res.DatiMN(0, i2)) - (Res.DatiMN(0, i1)))
                        ' The moment ratio uses the absolute moment, so the table holds one
                        ' resistance for both signs.
                        If (Res.DatiMN(1, i1)) + X = 0 Then M1chk = 9999 Else M1chk = Math.Abs(M1) / ((Res.DatiMN(1, i1)) + X)
                        Exit For
                    End If
                Next k
            End If
        End If
        ' The shear ratio uses the absolute shear against a single resistance VRd.
        If Not (Res.ChkV) Then
            V1chk = -1
        ElseIf V1 = 0 Then
            V1chk = 0
        ElseIf Res.VRd = 0 Then
            V1chk = 9999
        Else
            V1chk = Math.Abs(V1) / Res.VRd
        End If
        If Not (Res.ChkN) Then
            N1chk = -1
        ElseIf N1 = 0 Then
            N1chk = 0
        ElseIf N1 > 0 Then
            If Res.NRdP = 0 Then N1chk = 9999 Else N1chk = N1 / Res.NRdP
        Else
            If Res.NRdN = 0 Then N1chk = 9999 Else N1chk = -N1 / Res.NRdN
        End If
        ' NoCheck is only set True and never cleared, so it stays True over all later ends once
        ' any ratio exceeds 1.
        If M1chk > 1 Or V1chk > 1 Or N1chk > 1 Then NoCheck = True
    End Sub

End Module
