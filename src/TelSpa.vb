' Reads a spatial building model made of plane frames, solves it and writes the report.
' LeggiDatiSpa parses the input text into the shared TelS, MatCorr, SezCorr and DomRes structures,
' turns each rectangular-mesh frame (type "R") into the general form (type "G"), and opens one
' slot per load case. EseguiCalcoloSpa then condenses every frame onto its lateral unknowns and
' rotates those stiffnesses into three unknowns per floor (x, y, rotation), plus any
' foundation-grid nodes. It solves each case either statically or by modal spectrum analysis,
' sends the results back to each frame and sums them into a per-case column table that StampaSpa
' prints. The subs must run in that order, since each reads arrays sized and filled by the
' previous one, and failures are signalled through an ER flag on which callers return at once.
Option Strict Off
Option Explicit On

Module TelSpa

    ''' <summary>
    ''' Reads the input in a fixed sequence: header, global counts, frame positions, units,
    ''' materials, sections and resistance domains, then each frame's topology, then load cases
    ''' until AncoraDati reports no more data. The readers report errors through ER; on the first
    ''' error the sub returns, or leaves the load loop, with TelS only partly filled, so ER must be
    ''' checked before EseguiCalcoloSpa runs. The geometry is printed to TxtOut before any load case
    ''' is read, and each case is printed as soon as it is read.
    ''' </summary>
    Public Sub LeggiDatiSpa(ByRef ER As Boolean)

        ' j and l receive the moduli read by InputModElast when there is no material table; they
        ' become E and G of material 1.
        Dim j, k, l, m As Double
        ' T, ID and NN are reused. T first holds the section count, then each frame's bar count,
        ' and the modulus loop after the frame Select relies on that bar count.
        Dim T, S, i, ID, NZ, PZ, PSZ, IZ As Integer
        Dim Z, P, Z1 As Short
        Dim TZ, NumCar, NN, PilNodo As Integer
        Dim TelG As TelaioGen
        Dim TelR As TelaioRet
        Dim C1 As CarGen
        Dim C1r As CarRet
        Dim TipoAna As Short
        Dim SiglaTemp As String
        Dim MoAn, LetturaBloccata As Boolean
        Dim ContaModi As Integer

        ' Info.Vers, passed here, is what later calls compare against 5.1 and 5.5 to choose
        ' between the older and newer input layouts.
        Call InputIntestaz(TxtInp, TxtEco, Info.Prog, Info.Vers, TelS.Intest, ER)
        If ER = True Then Exit Sub

        ' lettura e controllo dei parametri che definiscono le proprietà globali
        ' dello schema spaziale

        ' dati principali dello schema spaziale
        Call InputIndSpa1(TxtInp, TxtEco, TelS.TZ, TelS.PSZ, ER)
        If ER = True Then Exit Sub
        ' A material count of zero means the input gives a single pair of elastic moduli instead
        ' of a material table; the S = 0 branches below handle that case.
        Call InputIndMatSez(TxtInp, TxtEco, Info.Vers, MatCorr.NumMat, SezCorr.NumSez, DomRes.nDom, ER)
        If ER = True Then Exit Sub
        ' PilZ, the foundation-grid node count, is read here or set to 0 for older inputs that
        ' omit it; PilZ > 0 switches on the grid handling in both reading and solving.
        Call InputIndSpa2(TxtInp, TxtEco, Info.Vers, TelS.PilZ, ER)
        If ER = True Then Exit Sub

        ' reinizializzazione dei vettori
        TZ = TelS.TZ : PSZ = TelS.PSZ : IZ = TelS.PilZ
        ' The arrays below are dimensioned with these counts, and the loops that fill them run
        ' from 1.
        T = SezCorr.NumSez : S = MatCorr.NumMat
        ReDim TelS.TipoTel(TZ)
        ReDim TelS.X0(TZ)
        ReDim TelS.Y0(TZ)
        ReDim TelS.Alfa(TZ)
        ReDim TelS.TelR(TZ)
        ReDim TelS.TelG(TZ)
        ReDim SezCorr.FS(T)
        ReDim SezCorr.B(T)
        ReDim SezCorr.H(T)
        ReDim SezCorr.A(T)
        ReDim SezCorr.I(T)
        ReDim SezCorr.AT(T)
        ReDim SezCorr.Sigla(T)
        ReDim SezCorr.Mat(T)
        ' With no material table one slot is still allocated, so the single set of moduli can be
        ' stored at index 1 and printed by StampaGeomSpa from E(1) and G(1).
        If S = 0 Then
            ReDim MatCorr.E(1), MatCorr.G(1), MatCorr.Ni(1)
        Else
            ReDim MatCorr.E(S), MatCorr.G(S), MatCorr.Ni(S)
        End If
        ' DatiR holds one entry per resistance domain; AssegnaDomini later reads it for the domain
        ' indices of every bar.
        ReDim DomRes.DatiR(DomRes.nDom)

        ' For each frame InputPosTelai stores the type letter, origin (X0, Y0) and angle in
        ' degrees, and sets ExistRet when any frame is of type "R"; any letter other than "G" or
        ' "R" stops the reading, so the Select below only meets those two.
        Call InputPosTelai(TxtInp, TxtEco, TZ, TelS.ExistRet, TelS.TipoTel, TelS.X0, TelS.Y0, TelS.Alfa, ER)
        If ER = True Then Exit Sub

        ' Info.SistInt decides the negligibility thresholds in CarSollTrascur, the printed units
        ' and the mass scaling of the modal calculation.
        Call InputSistMisura(TxtInp, TxtEco, Info.SistInt, ER)
        If ER = True Then Exit Sub
        If S = 0 Then
            Call InputModElast(TxtInp, TxtEco, Info.SistInt, k, m, j, l, ER)
            If ER = True Then Exit Sub
            ' Poisson's ratio is fixed at 0.1 in the single-material case; only E and G come from
            ' the input.
            MatCorr.E(1) = j : MatCorr.G(1) = l : MatCorr.Ni(1) = 1 / 10
        Else
            Call InputMateriali(TxtInp, TxtEco, Info.SistInt, MatCorr.NumMat, MatCorr.E, MatCorr.G, MatCorr.Ni, ER)
            If ER = True Then Exit Sub
        End If

        ' Sections refer to materials through SezCorr.Mat, which the bar loop after the frame
        ' Select uses to pick E and G for every bar.
        Call InputSezioni(TxtInp, TxtEco, MatCorr.NumMat, SezCorr.NumSez,
                          SezCorr.FS, SezCorr.B, SezCorr.H, SezCorr.A, SezCorr.I, SezCorr.AT, SezCorr.Sigla, SezCorr.Mat, ER)
        If ER = True Then Exit Sub

        Call InputDatiDomini(TxtInp, TxtEco, Info.Vers, DomRes.nDom, DomRes.DatiR, ER)
        If ER = True Then Exit Sub

        ' lettura e controllo della topologia dello schema spaziale

        ' inizializzazione dei puntatori ai pilastri del graticcio di travi di
        ' fondazione
        If IZ > 0 Then
            ' Every grid slot starts at -1, the marker InserisciNodiGraticcio searches for to find
            ' the first free slot; real column numbers replace the markers as frames are read.
            ReDim TelS.PilGr(IZ)
            For P = 1 To IZ : TelS.PilGr(P) = -1 : Next P
        End If

        ' The column table is a sorted singly linked list kept by AggiungiPil_inTab: NumerPil
        ' holds column numbers, SeqPil the index of the next entry, SeqPil(0) is the head and 0
        ' marks the end. Resetting it here gives an empty list with nPilSpa = 0.
        ReDim TelS.NumerPil(0) : ReDim TelS.SeqPil(0)
        TelS.nPilSpa = 0
        TelS.NumerPil(0) = 0 : TelS.SeqPil(0) = 0

        ' Each frame is read into the working variables TelG and TelR, and both are written back
        ' to TelS after the type-specific part, whatever the type; a "G" frame stores back the
        ' TelR it started with.
        For Z = 1 To TZ

            TelG = TelS.TelG(Z) : TelR = TelS.TelR(Z)

            Select Case TelS.TipoTel(Z)

                Case "G"

                    Call EcoDati(TxtEco, "'--- telaio n. " & CStr(Z) & " di tipo G -------------------------", ER)

                    ' lettura dei dati generali

                    Call InputIndGen(TxtInp, TxtEco, TelG.Nodi, TelG.Aste, TelG.Traversi, ER)
                    If ER = True Then Exit Sub
                    ' NN nodes, T bars and ID transoms of this general frame size all the arrays
                    ' below.
                    NN = TelG.Nodi : T = TelG.Aste : ID = TelG.Traversi

                    ' Foundation nodes are read only when the model has a foundation grid; without
                    ' one, no F_ arrays are sized here.
                    If TelS.PilZ > 0 Then
                        Call InputNumNodFond(TxtInp, TxtEco, TelG.NodFond, ER)
                        If ER = True Then Exit Sub
                        ReDim TelG.F_nodo(TelG.NodFond)
                        ReDim TelG.F_pil(TelG.NodFond) : ReDim TelG.F_spo(TelG.NodFond)
                    End If

                    ' lettura dei nodi distinti

                    ReDim TelG.X(NN), TelG.Y(NN), TelG.V(NN)
                    ' KV holds three values per node; SiglaN and SN hold one label per node.
                    ReDim TelG.KV(NN, 3), TelG.SiglaN(NN), TelG.SN(NN)

                    ' NI lists, for every transom, its node numbers followed by a 0 separator
                    ' (Squilibri_1 and Squilibri_2 walk it that way), so it needs one slot per
                    ' node plus one per transom.
                    ReDim TelG.NI(NN + ID)
                    ReDim TelG.NodTrav(ID)
                    ReDim TelG.TipoAsta(T), TelG.Estr(T, 2), TelG.NT(T), TelG.SA(T)
                    ReDim TelG.B(T), TelG.K(T), TelG.TrRig(T, 2), TelG.KrMol(T, 2), TelG.Dom(T, 2)
                    ' Easta and Gasta are filled after the Select from each bar's section
                    ' material.
                    ReDim TelG.Easta(T) : ReDim TelG.Gasta(T)

                    ' Carp starts False so that only InputNodiGen can switch on carpentry mode; it
                    ' is forced off again when the frame has no transoms.
                    TelG.Carp = False
                    Call InputNodiGen(TxtInp, TxtEco, TelG.Nodi, TelG.X, TelG.Y, TelG.V, TelG.VCed,
                                      TelG.KV, TelG.SiglaN, TelG.Carp, ER)
                    If ER = True Then Exit Sub
                    If ID = 0 Then TelG.Carp = False

                    ' lettura delle indicazioni topologiche

                    Call InputTraversiGen(TxtInp, TxtEco, ID, NN, TelG.NI, TelG.NodTrav, ER)
                    If ER = True Then Exit Sub

                    Call InputAsteGen(TxtInp, TxtEco, NN, T, SezCorr.NumSez, DomRes.nDom, TelG.Estr, TelG.NT,
                                      TelG.TipoAsta, TelG.Wnkl, TelG.B, TelG.K,
                                      TelG.TraRig, TelG.TrRig, TelG.MolRot, TelG.KrMol, TelG.Dom, ER)
                    If ER = True Then Exit Sub

                    ' AssegnaDomini turns each bar's domain numbers in Dom into the resistance
                    ' data Res1 and Res2 taken from DomRes.DatiR, so it has to run after
                    ' InputAsteGen has filled Dom.
                    Call AssegnaDomini(TelG.Aste, TelG.Dom, DomRes.DatiR, TelG.Res1, TelG.Res2)

                    ' In carpentry mode DefinisciCarpenteria labels nodes and bars (SN, SA);
                    ' afterwards every labelled node names a column, which is added to the shared
                    ' column table.
                    If TelG.Carp = True Then
                        Call DefinisciCarpenteria(TelG.Nodi, TelG.Aste, TelG.Traversi, TelG.X,
                                                  TelG.NI, TelG.SiglaN, TelG.Estr, TelG.SN, TelG.SA)
                        For i = 1 To NN
                            If TelG.SiglaN(i) <> "" Then
                                ' bisogna costruire nuovamente la tabella dei pilastri
                                PilNodo = Right(TelG.SiglaN(i), Len(TelG.SiglaN(i)) - 1)
                                ' AggiungiPil_inTab ignores numbers already in the table, so a
                                ' column shared by several frames is listed once.
                                Call AggiungiPil_inTab(PilNodo, TelS.nPilSpa, TelS.NumerPil, TelS.SeqPil)
                            End If
                        Next i
                    End If

                    ' lettura della corrispondenza tra traversi e impalcati per le
                    ' sottostrutture graticci di fondazione e traversi con impalcato
                    ' infinitamente rigido nel piano

                    ReDim TelG.PI(ID)
                    ' PI(t) gives the floor to which transom t is tied, in 0..PSZ; a 0 leaves the
                    ' transom out of the floor system, because CorrispondenzaPiaSpa skips it.
                    Call InputCorrispTravImp(TxtInp, TxtEco, ID, PSZ, TelG.PI, ER)
                    If ER = True Then Exit Sub

                    ' lettura dei nodi in fondazione
                    If TelS.PilZ >= 1 Then
                        ' Each foundation node comes with the column it supports;
                        ' InserisciNodiGraticcio later places those column numbers in the grid
                        ' table.
                        Call InputNodFond(TxtInp, TxtEco, TelG.NodFond, TelG.F_nodo, TelG.F_pil, ER)
                        If ER = True Then Exit Sub
                    End If

                Case "R"

                    Call EcoDati(TxtEco, "'--- telaio n. " & CStr(Z) & " di tipo R -------------------------", ER)

                    ' lettura dei dati introduttivi del telaio
                    Call InputIndRet1(TxtInp, TxtEco, TelR.Pilastri, TelR.Piani, ER)
                    If ER = True Then Exit Sub
                    ' NZ columns and PZ storeys fix the sizes of every rectangular-mesh array
                    ' below.
                    NZ = TelR.Pilastri : PZ = TelR.Piani

                    ' InputIndRet2 reads the Winkler-soil flag and the rigid-end option TraRig,
                    ' which is tested below both as nonzero and as 2 to decide which extra arrays
                    ' exist.
                    Call InputIndRet2(TxtInp, TxtEco, Info.Vers, Info.DefEst, TelR.Wnkl, TelR.TraRig, ER)
                    If ER = True Then Exit Sub

                    ' allocazione della memoria necessaria per la descrizione del telaio

                    ReDim TelR.NP(NZ) : ReDim TelR.HI(PZ) : ReDim TelR.H(NZ, PZ) : ReDim TelR.DL(NZ)
                    ReDim TelR.NB(NZ - 1, PZ) : ReDim TelR.NR(NZ, PZ)
                    ' The foundation arrays NF, BF and KF are sized only on Winkler soil;
                    ' otherwise the readers and converters receive them as they stand.
                    If TelR.Wnkl = True Then ReDim TelR.NF(NZ) : ReDim TelR.BF(NZ) : ReDim TelR.KF(NZ)
                    If TelR.TraRig <> 0 Then ReDim TelR.TrRigTra(NZ - 1, PZ, 2)
                    ReDim TelR.TrRigPil(NZ, PZ, 2)
                    If TelR.TraRig = 2 Then ReDim TelR.TrRigFon(NZ, 2)
                    ReDim TelR.DomB(NZ - 1, PZ, 2), TelR.DomR(NZ, PZ, 2)

                    ' dimensionamento vettori di destinazione
                    NN = NZ * (PZ + 1) + 2 : T = (2 * NZ - 1) * PZ + NZ + 1
                    ID = Int(NZ * PZ / 2)

                    ' These are the sizes of the general frame that ConverteGeomRet builds. With
                    ' NZ = 3 columns and PZ = 2 storeys, NN = 3 * 3 + 2 = 11 nodes, T = 5 * 2 + 3
                    ' + 1 = 14 bars and ID = Int(6 / 2) = 3 transoms.
                    TelG.Nodi = NN : TelG.Aste = T : TelG.Traversi = ID
                    ReDim TelG.X(NN), TelG.Y(NN), TelG.V(NN)
                    ReDim TelG.KV(NN, 3)
                    ReDim TelG.NI(NN + ID)
                    ReDim TelG.NodTrav(ID)
                    ReDim TelG.TipoAsta(T), TelG.Estr(T, 2), TelG.NT(T)
                    ReDim TelG.B(T), TelG.K(T), TelG.TrRig(T, 2), TelG.KrMol(T, 2), TelG.Dom(T, 2)
                    ReDim TelG.Easta(T), TelG.Gasta(T)
                    ' Converted frames are given no yielding supports.
                    TelG.VCed = False

                    ' dimensionamento della memoria necessaria per il calcolo delle
                    ' forze dovute alle rivoluzioni dei vincoli (inutile ma serve a non
                    ' dover modificare FormaMatSpa ogni volta che si può modificare
                    ' ProGen)
                    ReDim TelG.KV(1, 1)

                    ' *** lettura dei nodi ***

                    Call InputNumRitti(TxtInp, TxtEco, NZ, TelR.NP, ER)
                    If ER = True Then Exit Sub

                    ' in questa esecuzione si memorizzano nella tabella dei pilastri solo i
                    ' numeri d'ordine dei pilastri; in seguito, una volta determinata la topologia
                    ' dello schema spaziale, i puntatori verranno aggiornati

                    For Z1 = 1 To NZ
                        ' Columns already entered by earlier frames are skipped by
                        ' AggiungiPil_inTab, so each column number appears once in the shared
                        ' table.
                        Call AggiungiPil_inTab(TelR.NP(Z1), TelS.nPilSpa, TelS.NumerPil, TelS.SeqPil)
                    Next Z1

                    Call InputAltezze(TxtInp, TxtEco, PZ, NZ, TelR.AltVar, TelR.HI, TelR.H, ER)
                    If ER = True Then Exit Sub

                    ' lettura delle luci
                    Call InputLuci(TxtInp, TxtEco, TelR.Wnkl, NZ, TelR.DL, ER)
                    If ER = True Then Exit Sub

                    ' CInt(True) is -1 in Visual Basic, so InputAsteRet receives the Winkler flag
                    ' as -1 or 0.
                    Call InputAsteRet(TxtInp, TxtEco, CInt(TelR.Wnkl), TelR.TraRig, PZ, NZ, SezCorr.NumSez, DomRes.nDom,
                                      TelR.NP, TelR.NB, TelR.NR, TelR.DomB, TelR.DomR, TelR.NF, TelR.BF, TelR.KF, TelR.TrRigTra, TelR.TrRigPil, TelR.TrRigFon,
                                      ER)
                    If ER = True Then Exit Sub

                    ' The column connection check runs only when the axial deformation of the
                    ' columns is neglected (Info.DefEst False); EseguiCalcoloSpa runs the same
                    ' check again before the final conversion.
                    If Info.DefEst = False Then Call ContrRitti(PZ, NZ, TelR.NP, TelR.NB, TelR.NR, SezCorr.A,
                                                                SezCorr.I, ER)
                    If ER = True Then Exit Sub

                    ' conversione dello schema statico del telaio

                    Call ConverteGeomRet(PZ, NZ, TelR.Wnkl, TelR.TraRig, Info.DefEst,
                                         TelR.DL, TelR.H, TelR.NB, TelR.NR, TelR.NF, TelR.BF, TelR.KF,
                                         TelR.TrRigTra, TelR.TrRigPil, TelR.TrRigFon, TelR.DomB, TelR.DomR, DomRes.nDom,
                                         SezCorr.A, SezCorr.I, TelG.Nodi, TelG.Aste, TelG.Traversi, TelG.X, TelG.Y,
                                         TelG.V,
                                         TelG.NI, TelG.NodTrav, TelG.TipoAsta, TelG.Estr, TelG.NT, TelG.B, TelG.K, TelG.TrRig,
                                         TelG.Dom)
                    ' il telaio convertito ha tratti rigidi dove li ha il telaio a maglie rettangolari
                    TelG.TraRig = (TelR.TraRig <> 0)

                    ' attribuzione dei domini di resistenza alle aste del graticcio
                    Call AssegnaDomini(TelG.Aste, TelG.Dom, DomRes.DatiR, TelG.Res1, TelG.Res2)

                    ' dimensionamento del graticcio fondazionale
                    If IZ > 0 Then
                        ' The code takes node P + 1 of the converted frame as the foot of column
                        ' P. With NZ = 3 the foundation nodes are 2, 3 and 4, tied to the column
                        ' numbers NP(1), NP(2) and NP(3).
                        TelG.NodFond = NZ : ReDim TelG.F_nodo(TelG.NodFond)
                        ReDim TelG.F_pil(TelG.NodFond) : ReDim TelG.F_spo(TelG.NodFond)
                        For P = 1 To NZ
                            TelG.F_nodo(P) = P + 1 : TelG.F_pil(P) = TelR.NP(P)
                        Next P
                    End If

                    ' ID is reloaded from TelG.Traversi, which ConverteGeomRet received, so PI and
                    ' the transom-floor reading below use the transom count the converted frame
                    ' ends with.
                    ID = TelG.Traversi

                    ' lettura della corrispondenza tra traversi e impalcati per le
                    ' sottostrutture graticci di fondazione e traversi con impalcato
                    ' infinitamente rigido nel piano

                    ReDim TelG.PI(ID)
                    ' Each transom of the converted frame is tied to a floor, or to none with 0,
                    ' just as for a "G" frame.
                    Call InputCorrispTravImp(TxtInp, TxtEco, ID, PSZ, TelG.PI, ER)
                    If ER = True Then Exit Sub
            End Select

            ' inizializzazione del vettore delle rigidezze assiali delle aste
            For P = 1 To T
                ' Axial and shear moduli per bar come from the material of the bar's section: with
                ' NT(4) = 2 and SezCorr.Mat(2) = 1, bar 4 gets E(1) and G(1). T must still hold
                ' the current frame's bar count, set inside the Select.
                TelG.Easta(P) = MatCorr.E(SezCorr.Mat(TelG.NT(P)))
                TelG.Gasta(P) = MatCorr.G(SezCorr.Mat(TelG.NT(P)))
            Next P

            ' copiatura dei risultati ricevuti nella tabella principale TelS
            TelS.TelG(Z) = TelG : TelS.TelR(Z) = TelR

            ' inserimento dei nodi appartenenti al graticcio di fondazione in PilGr
            Call InserisciNodiGraticcio(TelG.NodFond, TelG.F_pil, IZ, TelS.PilGr, ER)
            ' The grid insertion sets ER when a frame names more distinct grid columns than PilZ
            ' allows, which stops the reading.
            If ER = True Then Exit Sub
        Next Z

        ' The output text is cleared and the geometry printed before the first load case, so a
        ' failure while reading loads still leaves the geometry in TxtOut.
        Call ResetTesto(TxtOut)
        Call StampaGeomSpa(TxtOut, Info, TelS, MatCorr, SezCorr, DomRes)

        ' lettura e controllo dei carichi agenti sui telai e sull'intero schema
        TelS.nCar = 0
        ' There is one load case per pass while AncoraDati finds input left; nCar counts the cases
        ' and NumCar is the index of the one being read.
        Do While AncoraDati(TxtInp, 1)
            TelS.nCar = TelS.nCar + 1 : NumCar = TelS.nCar
            Call EcoDati(TxtEco, "'--- Schema di carico n. " & CStr(NumCar) & " -------------------------", ER)

            ' ridimensionamento vettori
            ReDim Preserve TelS.IntestCar(NumCar), TelS.Car(NumCar), TelS.Ris(NumCar), TelS.FMod(NumCar), TelS.TabPil(NumCar)
            ' Each case's column table gets one row per column in the table, since nPilSpa is
            ' complete once all frames are read, and one column per floor. EseguiCalcoloSpa sums
            ' results into it at its end.
            ReDim TelS.TabPil(NumCar).MPx(TelS.nPilSpa, TelS.PSZ), TelS.TabPil(NumCar).MTx(TelS.nPilSpa, TelS.PSZ)
            ReDim TelS.TabPil(NumCar).MPy(TelS.nPilSpa, TelS.PSZ), TelS.TabPil(NumCar).MTy(TelS.nPilSpa, TelS.PSZ)
            ReDim TelS.TabPil(NumCar).VPx(TelS.nPilSpa, TelS.PSZ), TelS.TabPil(NumCar).VTx(TelS.nPilSpa, TelS.PSZ)
            ReDim TelS.TabPil(NumCar).VPy(TelS.nPilSpa, TelS.PSZ), TelS.TabPil(NumCar).VTy(TelS.nPilSpa, TelS.PSZ)
            ReDim TelS.TabPil(NumCar).NP(TelS.nPilSpa, TelS.PSZ), TelS.TabPil(NumCar).NT(TelS.nPilSpa, TelS.PSZ)

            ' predisposizione dei carichi sui singoli telai
            For Z = 1 To TZ
                ' Every frame, whatever its type, gets a new load slot; ReDim Preserve keeps the
                ' loads and results of earlier cases.
                TelG = TelS.TelG(Z) : TelR = TelS.TelR(Z)
                NN = TelG.Nodi : T = TelG.Aste : NZ = TelR.Pilastri : PZ = TelR.Piani
                TelG.nCar = NumCar
                ReDim Preserve TelG.Car(NumCar) : ReDim Preserve TelR.Car(NumCar)
                ReDim Preserve TelG.Ris(NumCar) : ReDim Preserve TelR.Ris(NumCar)
                ReDim Preserve TelG.FMod(NumCar) : ReDim Preserve TelR.FMod(NumCar)

                ' A blank general-frame load is built: nodal forces F with three components per
                ' node, P with two values per bar, and Fast with nMaxFasta entries of four values
                ' per bar. ReDim x(0) gives each bar's CarAsta arrays, and Mas, a single element
                ' at index 0.
                C1 = TelG.Car(NumCar)
                ReDim C1.F(NN, 3) : ReDim C1.P(T, 2)
                ReDim C1.Fast(T, nMaxFasta, 4)
                ReDim C1.CarAsta(T)
                For P = 1 To T
                    ReDim C1.CarAsta(P).x0(0) : ReDim C1.CarAsta(P).Fx(0) : ReDim C1.CarAsta(P).Fy(0)
                    ReDim C1.CarAsta(P).Mz(0)
                Next P
                ReDim C1.Mas(0)
                TelG.Car(NumCar) = C1

                ' Rectangular-mesh load arrays are sized only for "R" frames, with the foundation
                ' ones only on Winkler soil; other frames get index-0 arrays. The "R" arrays are
                ' sized again from the frame's own counts before its loads are read.
                C1r = TelR.Car(NumCar)
                If TelS.TipoTel(Z) = "R" Then
                    ReDim C1r.Q(NZ - 1, PZ), C1r.MN(NZ, PZ), C1r.FYN(NZ, PZ), C1r.FX(ID)
                    If TelR.Wnkl Then
                        ReDim C1r.QF(NZ), C1r.MNF(NZ + 1), C1r.FYF(NZ + 1)
                    Else
                        ReDim C1r.QF(0), C1r.MNF(0), C1r.FYF(0)
                    End If
                Else
                    ReDim C1r.Q(0, 0), C1r.MN(0, 0), C1r.FYN(0, 0), C1r.FX(0)
                    ReDim C1r.QF(0), C1r.MNF(0), C1r.FYF(0)
                End If
                ReDim C1r.Mas(0)
                TelR.Car(NumCar) = C1r

                TelS.TelG(Z) = TelG : TelS.TelR(Z) = TelR
            Next Z

            ' lettura e controllo dell'intestazione relativa al carico corrente
            TipoAna = 1 : LetturaBloccata = False
            Call InputIntestCar(TxtInp, TxtEco, TelS.IntestCar(NumCar), Info.Vers, ER)
            If ER = True Then Exit Do

            ' Older inputs have no analysis-type record, so the first value of the case is
            ' inspected. In a static case that value is ICS, which InputCarSpa accepts only as 0
            ' or 1, so a value above 1 can only be the mode count of a modal case. DecrementaRiga
            ' is then called on the input before InputCarSpa reads the case.
            If Val(Info.Vers) <= 5.1 Then
                SiglaTemp = Val(PrelevaStringa(TxtInp, ER))
                If Val(SiglaTemp) > 1 Then
                    MoAn = True
                Else
                    MoAn = False
                End If
                If MoAn = True Then
                    TipoAna = 2
                End If
                Call DecrementaRiga(TxtInp, 1, ER)
            Else
                ' Newer inputs state the analysis type explicitly; InputTipoAnalisi can also set
                ' LetturaBloccata, in which case this case's loads are neither read nor printed.
                Call InputTipoAnalisi(TxtInp, TxtEco, TipoAna, LetturaBloccata, MoAn, ContaModi, Info.Vers, ER)
                If ER = True Then Exit Do
            End If
            ' The stored type selects the branches in InputCarSpa, StampaCarSpaLin and StampaSpa;
            ' EseguiCalcoloSpa instead branches on ICS and ICT.
            TelS.Car(NumCar).TipoAna = TipoAna
            If LetturaBloccata = False Then

                ' lettura principale carichi sullo schema spaziale
                Call InputCarSpa(TxtInp, TxtEco, Info.Vers, PSZ, TipoAna,
                                 TelS.Car(NumCar).ICS, TelS.Car(NumCar).ICT,
                                 TelS.Car(NumCar).nMod, TelS.Car(NumCar).Xm, TelS.Car(NumCar).Ym,
                                 TelS.Car(NumCar).Fsx,
                                 TelS.Car(NumCar).Fsy, TelS.Car(NumCar).Msz, TelS.Car(NumCar).Mas,
                                 TelS.Car(NumCar).Mro,
                                 TelS.Car(NumCar).MassaTot, TelS.Car(NumCar).AngSisma, TelS.Car(NumCar).Spettro, ER)
                ' Exit Do leaves the load loop with ER True, so the cases read so far stay in TelS
                ' and the sub ends.
                If ER = True Then Exit Do

                ' aggiornamento indicatori contenuti in Car per ogni telaio

                For Z = 1 To TZ
                    ' Each frame's copy of the case receives the modal flag and mode count of the
                    ' spatial case; only "R" frames also update their TelR copy.
                    TelS.TelG(Z).Car(NumCar).MoAn = TelS.Car(NumCar).MoAn
                    TelS.TelG(Z).Car(NumCar).nMod = TelS.Car(NumCar).nMod
                    If TelS.TipoTel(Z) = "R" Then
                        TelS.TelR(Z).Car(NumCar).MoAn = TelS.Car(NumCar).MoAn
                        TelS.TelR(Z).Car(NumCar).nMod = TelS.Car(NumCar).nMod
                    End If
                Next Z

                ' lettura carichi sui singoli telai
                If TipoAna = 1 And TelS.Car(NumCar).ICT > 0 Then

                    ' Frame-level loads are read only for static cases with ICT > 0; modal cases
                    ' and cases with floor loads only skip this block.
                    For Z = 1 To TZ

                        TelG = TelS.TelG(Z) : TelR = TelS.TelR(Z)
                        C1 = TelG.Car(NumCar) : C1r = TelR.Car(NumCar)
                        NN = TelG.Nodi : T = TelG.Aste : ID = TelG.Traversi

                        Select Case TelS.TipoTel(Z)

                            Case "G"

                                ' Inputs up to version 5.1 use the older general-load layout,
                                ' without QAf, CarAsta, Fast and SpoTrav.
                                If Val(Info.Vers) <= 5.1 Then
                                    Call InputCarGen51(TxtInp, TxtEco, False, NN, T, ID, Info.SistInt,
                                                       C1.QN,
                                                       C1.QA,
                                                       C1.F, C1.P, C1.Mas,
                                                       TelS.Car(NumCar).Spettro, ER)
                                Else
                                    Call InputCarGen(TxtInp, TxtEco, 1, NN, T, ID, Info.SistInt, TelG.TipoAsta,
                                                     C1.QN, C1.QA, C1.QAf,
                                                     C1.F, C1.CarAsta, C1.Fast, C1.P, C1.nMod, C1.Mas,
                                                     TelS.Car(NumCar).Spettro, C1.SpoTrav, ER)
                                End If
                                ' Exit Do here also leaves the frame loop together with the load
                                ' loop.
                                If ER = True Then Exit Do

                            Case "R"

                                NZ = TelR.Pilastri : PZ = TelR.Piani : ID = TelG.Traversi
                                ' The rectangular load arrays are sized from this frame's NZ, PZ
                                ' and transom count, replacing the arrays set when the case slot
                                ' was opened.
                                ReDim C1r.Q(NZ - 1, PZ), C1r.MN(NZ, PZ), C1r.FYN(NZ, PZ), C1r.FX(ID)
                                If TelR.Wnkl = True Then
                                    ReDim C1r.QF(NZ), C1r.MNF(NZ + 1), C1r.FYF(NZ + 1)
                                End If

                                Call InputCarRet(TxtInp, TxtEco,
                                                 Info.Vers, TipoAna, TelR.Wnkl, PZ, NZ, ID,
                                                 TelR.NP, TelG.V, TelR.NB, TelR.NF, SezCorr.A, SezCorr.I,
                                                 C1r.IVert, C1r.IMom, C1r.INod, C1r.IOriz,
                                                 C1r.Q, C1r.QF, C1r.MN, C1r.MNF, C1r.FYN, C1r.FYF, C1r.FX, C1r.nMod,
                                                 C1r.Mas, C1r.MassaTot, TelS.Car(NumCar).Spettro, ER)
                                If ER = True Then Exit Do

                                ' The rectangular loads are translated into the general-frame
                                ' arrays of C1 (QN, QA, P, F, CarAsta), which are the ones the
                                ' solver reads; C1r keeps the original form for printing.
                                Call ConverteCarRet(NZ, PZ, TelR.Wnkl, TelR.NB, TelR.NF, SezCorr.A, SezCorr.I,
                                                    C1r.IVert, C1r.IMom, C1r.INod, C1r.IOriz,
                                                    C1r.Q, C1r.QF, C1r.MN, C1r.MNF, C1r.FYN, C1r.FYF, C1r.FX, ID,
                                                    TelG.V, TelG.NI, C1.QN, C1.QA, C1.P, C1.F, C1.TipoAna,
                                                    C1.CarAsta)
                                TelG.Car(NumCar).TipoAna = TelR.Car(NumCar).TipoAna

                        End Select

                        ' Both copies of the case and both frame structures are written back,
                        ' since the working variables were loaded from TelS at the start of the
                        ' iteration.
                        TelG.Car(NumCar) = C1
                        TelR.Car(NumCar) = C1r
                        TelS.TelG(Z) = TelG
                        TelS.TelR(Z) = TelR

                    Next Z

                End If

                ' visualizzazione intestazione e carichi sullo schema spaziale
                Call StampaCarIntest(TxtOut, TelS.IntestCar(NumCar), TelS.Car(NumCar).TipoAna, NumCar)
                ' The case is printed as soon as its loads have been read.
                Call StampaCarSpaLin(TxtOut, Info, SezCorr, NumCar, TelS, TelS.Car(NumCar))

            End If

        Loop

    End Sub

    ''' <summary>
    ''' Solves the model read by LeggiDatiSpa. Each frame is numbered, assembled and triangularised
    ''' so that its stiffness is condensed onto the lateral unknowns (KTT), and FormaMatSpa adds
    ''' that into the floor matrix Kss, with Ksp and Kpp for the foundation grid. After the floor
    ''' matrices are decomposed, a case is solved statically when it has floor or frame loads (ICS
    ''' or ICT equal to 1) and by modal spectrum analysis otherwise. Rectangular-frame results are
    ''' then converted back and the column table is accumulated. ER is set and the sub returns at
    ''' the first failure, leaving later cases unsolved.
    ''' </summary>
    Public Sub EseguiCalcoloSpa(ByRef TelS As TelaioSpa, ByRef ER As Boolean)

        ' Passed as the mode argument of RisolveK2 when each frame's load vector is reduced; the
        ' other RisolveK2 calls pass 0 or 2.
        Const matID = 1

        Dim T, TZ, S, C, P, VNT As Integer
        Dim N, ID, Ntr, Nlat, NL, SB, NZ, PZ As Integer
        Dim Z, IC, IP, i, L, K, Md As Short
        Dim TR, fc As Integer
        Dim ErCod As Integer = 0
        Dim TelG As TelaioGen
        Dim Numer(), PiPiano() As Integer
        Dim Neta(), Rp() As Double
        Dim TMp(,), TMp2(,) As Double
        Dim CarS As CarSpa
        Dim Ris As RisultatiSpa
        Dim RisG As RisultatiGen
        Dim C1 As CarGen
        Dim AlfaRad, CosAlfa, SenAlfa, Braccio As Double
        Dim j1, j2, j3 As Short
        Dim Fa, FaMod As Double
        Dim nMod As Integer
        Dim FModS As FormaModaleSpa
        Dim FModG As FormaModale
        Dim RapMod() As Double
        Dim MM(,) As Double
        Dim Massa, ForzaT, RapSpos As Double

        ' P is the number of grid nodes, S of floors, TZ of frames and C of load cases.
        P = TelS.PilZ : S = TelS.PSZ : TZ = TelS.TZ : C = TelS.nCar
        ' There are three unknowns per floor, stored in blocks: with S = 4 the x translations
        ' occupy 1..4, the y translations 5..8 and the rotations 9..12. Grid nodes, when present,
        ' follow from 3 * S + 1 in the load vector.
        VNT = 3 * S
        ' Klat receives a copy of Kss before the decomposition and becomes the stiffness handed to
        ' the modal analysis.
        ReDim TelS.Kss(VNT, VNT)
        ReDim TelS.Klat(VNT, VNT)

        ' formazione della matrice Kpp (per il graticcio di travi di fondazione)
        If P > 0 Then
            ' Ksp couples the floor unknowns with the P grid nodes, and Kpp joins the grid nodes
            ' among themselves.
            ReDim TelS.Ksp(VNT, P)
            ReDim TelS.Kpp(P, P)
        End If

        ' conversione definitiva dei telai e blocco dei nodi in fondazione
        For Z = 1 To TZ
            ' TelR is not declared in this sub; the shared variable of that name is loaded here
            ' from TelS for each "R" frame.
            If TelS.TipoTel(Z) = "R" Then
                TelR = TelS.TelR(Z) : TelG = TelS.TelG(Z)
                NZ = TelR.Pilastri : PZ = TelR.Piani

                ' controllo connessioni interne
                If Info.DefEst = False Then Call ContrRitti(PZ, NZ, TelR.NP, TelR.NB, TelR.NR, SezCorr.A, SezCorr.I, ER)
                If ER = True Then Exit Sub

                ' conversione definitiva delle caratteristiche geometriche del telaio (con i piedi sul
                ' graticcio i pilastri sono estensibili, come su suolo alla Winkler)

                Call ConverteGeomRet(PZ, NZ, TelR.Wnkl, TelR.TraRig, Info.DefEst Or P > 0,
                                     TelR.DL, TelR.H, TelR.NB, TelR.NR, TelR.NF, TelR.BF, TelR.KF,
                                     TelR.TrRigTra, TelR.TrRigPil, TelR.TrRigFon,
                                     TelR.DomB, TelR.DomR, DomRes.nDom,
                                     SezCorr.A, SezCorr.I, TelG.Nodi, TelG.Aste, TelG.Traversi, TelG.X, TelG.Y,
                                     TelG.V,
                                     TelG.NI, TelG.NodTrav, TelG.TipoAsta, TelG.Estr, TelG.NT, TelG.B, TelG.K, TelG.TrRig,
                                     TelG.Dom)

                ' attribuzione dei domini di resistenza alle aste del graticcio
                Call AssegnaDomini(TelG.Aste, TelG.Dom, DomRes.DatiR, TelG.Res1, TelG.Res2)

                ' On a grid, the feet of the converted frame (nodes 2..NZ+1) become its foundation
                ' nodes, each tied to its column number. Mid replaces the second character of each
                ' foot's constraint string V with "0", the same change made for the foundation
                ' nodes of "G" frames below.
                If P > 0 Then
                    ' aggiornamento del graticcio fondazionale dopo aver aggiunto i nodi di
                    ' piede
                    ReDim TelG.F_nodo(NZ), TelG.F_pil(NZ)
                    For IP = 1 To NZ
                        TelG.F_nodo(IP) = IP + 1 : TelG.F_pil(IP) = TelR.NP(IP)
                        Mid(TelG.V(IP + 1), 2, 1) = "0"
                    Next IP
                End If

                ' The converted frame replaces the one stored by LeggiDatiSpa.
                TelS.TelG(Z) = TelG
            ElseIf TelS.TipoTel(Z) = "G" And P > 0 And TelS.TelG(Z).NodFond > 0 Then
                ' blocco vincolare dei nodi in fondazione
                ' (i piedi dei pilastri del telaio piano e tutti i nodi del graticcio di fondazione)
                TelG = TelS.TelG(Z)
                ' Only "G" frames that have foundation nodes, in a model with a grid, reach this
                ' branch.
                For IP = 1 To TelG.NodFond
                    Mid(TelG.V(TelG.F_nodo(IP)), 2, 1) = "0"
                Next IP
            End If
        Next Z

        ' formazione della matrice globale Kss
        For Z = 1 To TZ
            ' Each frame is condensed and its lateral stiffness added to the floor matrices; TelG
            ' is written back after FormaMatSpa.
            TelG = TelS.TelG(Z) : N = TelG.Nodi : T = TelG.Aste : ID = TelG.Traversi

            ' allocazione della memoria necessaria per il calcolo matriciale

            ReDim TelG.N(N, 3)

            ' determinazione dell'ordinamento dei nodi
            Call Incognite(N, T, ID, TelG.TipoAsta, TelG.Estr, TelG.V, TelG.NI, TelG.PI, TelG.NodFond,
                           TelG.F_nodo,
                           TelG.N,
                           TelG.F_spo,
                           Ntr, Nlat, NL, SB)

            ' As used below, the first Nlat unknowns of the frame are lateral: the first Ntr of
            ' them are tied to floors through CorTrImp and the rest to grid nodes through
            ' CorNoGra. NL is the total number of unknowns and SB the band width of the remaining
            ' block KAA.
            TelG.Ntr = Ntr : TelG.Nlat = Nlat : TelG.NZ = NL : TelG.SB = SB

            ' allocazione delle sottomatrici del telaio

            If Nlat = 0 Then
                ' A frame with no lateral unknowns still gets index-0 lateral blocks, so the calls
                ' below receive arrays.
                ReDim TelG.KTT(0, 0)
                ReDim TelG.KTA(0, NL - Nlat)
            Else
                ReDim TelG.KTT(Nlat, Nlat), TelG.KTA(Nlat, NL - Nlat)
                ReDim TelG.Klat(Nlat, Nlat)
            End If
            ' KAA holds the NL - Nlat remaining unknowns in banded form with SB entries per row;
            ' KTA couples them with the lateral block KTT.
            ReDim TelG.KAA(NL - Nlat, SB)

            ' MatRigStruttura fills the three blocks from the frame's geometry, sections, moduli
            ' and constraint data; Info.DefTag is passed along with them.
            Call MatRigStruttura(Info.DefTag, TelG.VCed, N, T, TelG.Estr, TelG.TipoAsta, TelG.NT,
                                 TelG.TrRig, TelG.KrMol,
                                 TelG.X, TelG.Y, TelG.KV, SezCorr.A, SezCorr.AT, SezCorr.I,
                                 TelG.K, TelG.B, TelG.Easta, TelG.Gasta,
                                 TelG.N,
                                 Nlat, SB, TelG.KTT, TelG.KTA, TelG.KAA)

            ' triangolarizzazione
            Call TriangK2(TelG.KTT, TelG.KTA, TelG.KAA, SB, 1, ErCod)

            ' Codes 5 and 6 report a zero on the diagonal, which the message calls a mechanism.
            ' Any code above 1 ends the calculation; code 1 is let through.
            If ErCod = 5 Then
                MsgBox(
                    "ERRORE 5 in TriangK2 - valore 0 nella diagonale principale di KAA (lo schema è labile)",
                    MsgBoxStyle.OkOnly)
            End If
            If ErCod = 6 Then
                MsgBox(
                    "ERRORE 6 in TriangK2 - valore 0 nella diagonale principale di KTT (lo schema è labile)",
                    MsgBoxStyle.OkOnly)
            End If
            If ErCod > 1 Then ER = True : Exit Sub

            ' The entries above KTT's diagonal are copied below it, because FormaMatSpa reads
            ' KTT(Z, P) for every pair. With Nlat = 3 the copies are KTT(2,1) = KTT(1,2), KTT(3,1)
            ' = KTT(1,3) and KTT(3,2) = KTT(2,3).
            For TR = 2 To Nlat
                For fc = 1 To TR - 1
                    TelG.KTT(TR, fc) = TelG.KTT(fc, TR)
                Next fc
            Next TR

            ' CorTrImp maps each floor-tied transom to its floor, and CorNoGra maps each
            ' foundation node to its slot in PilGr. FormaMatSpa, Spostamenti and the load step all
            ' index through these two maps.
            Call CorrispondenzaPiaSpa(ID, TelG.NodFond, TelG.PI, TelG.F_pil, TelS.PilGr, TelG.CorTrImp,
                                      TelG.CorNoGra, ER)

            ' formazione della matrice di rigidezza
            Call FormaMatSpa(TelG, TelS, Z, Info.NoRotImp, TelG.KTT, TelS.Kss, TelS.Ksp, TelS.Kpp, ER)
            If ER = True Then Exit Sub
            TelS.TelG(Z) = TelG

        Next Z

        ' Numer is passed to Triang and later to Risolve, which together solve a model without a
        ' grid.
        ReDim Numer(VNT)

        ' decomposizione della matrice Kss
        If P = 0 Then
            ' Without a grid the floor matrix is decomposed on its own; Klat receives a copy of
            ' Kss before Triang works on Kss.
            Call DuplicaMat(TelS.Kss, TelS.Klat, ErCod)
            If ErCod > 1 Then
                ER = True
                Exit Sub
            End If
            Call Triang(TelS.Kss, Numer, ErCod)
            If ErCod > 1 Then
                ER = True
                Exit Sub
            End If
        Else
            ' La decomposizione della matrice [Kss -Ksp
            '                                   T
            '                                 -Ksp   Kpp] avviene nelle successive
            ' istruzioni. La seguente porzione di codice si limita a predisporre
            ' le matrici di destinazione
            ReDim TMp(P, P)
            ' Kpp is rewritten in the banded layout used for KAA: row L holds the diagonal in
            ' column 1 and the entries to its right after it. With P = 3, row 1 holds Kpp(1,1),
            ' Kpp(1,2) and Kpp(1,3), row 2 holds Kpp(2,2) and Kpp(2,3), and row 3 holds Kpp(3,3),
            ' so the band width passed to TriangK2 is P.
            For L = 1 To P
                For K = 1 To P - L + 1
                    TMp(L, K) = TelS.Kpp(L, L + K - 1)
                Next K
            Next L
            Call DuplicaMat(TMp, TelS.Kpp, ErCod)
            If ErCod > 1 Then
                ER = True
                Exit Sub
            End If
            ' preparazione della matrice relativa alla costruzione del blocco sinistro
            ReDim TMp2(VNT, P)
            ' TMp2 and TMp serve as scratch copies of Ksp and the banded Kpp, so the next
            ' triangularisation leaves Ksp and Kpp intact for the full decomposition that follows.
            Call DuplicaMat(TelS.Ksp, TMp2, ErCod)
            If ErCod > 1 Then
                ER = True
                Exit Sub
            End If

            Call DuplicaMat(TelS.Kss, TelS.Klat, ErCod)
            If ErCod > 1 Then
                ER = True
                Exit Sub
            End If

            ' This reduction uses flag 1, as the frame condensation does, so Klat ends as the
            ' floor stiffness with the grid unknowns condensed out. Once mirrored below its
            ' diagonal, this matrix is what AnalisiModale3D receives.
            Call TriangK2(TelS.Klat, TMp2, TMp, P, 1, ErCod)

            If ErCod = 5 Then
                MsgBox(
                    "ERRORE 5 in TriangK2 - valore 0 nella diagonale principale di KAA (lo schema è labile)",
                    MsgBoxStyle.OkOnly)
            End If
            If ErCod = 6 Then
                MsgBox(
                    "ERRORE 6 in TriangK2 - valore 0 nella diagonale principale di KTT (lo schema è labile)",
                    MsgBoxStyle.OkOnly)
            End If

            If ErCod > 1 Then
                ER = True
                Exit Sub
            End If

            ' The same mirroring as for KTT: each entry below the diagonal is taken from its
            ' mirror above.
            For L = 1 To VNT
                For K = 1 To VNT
                    If L > K Then TelS.Klat(L, K) = TelS.Klat(K, L)
                Next K
            Next L

            '             T
            ' decomposizione di [Kss  -Ksp]
            '                  -Ksp   Kpp]
            Call TriangK2(TelS.Kss, TelS.Ksp, TelS.Kpp, P, 0, ErCod)
            ' After the flag-0 decomposition, Kss, Ksp and Kpp together form the set that the
            ' static and modal steps pass to RisolveK2.
            If ErCod = 5 Then
                MsgBox(
                    "ERRORE 5 in TriangK2 - valore 0 nella diagonale principale di KAA (lo schema è labile)",
                    MsgBoxStyle.OkOnly)
            End If
            If ErCod = 6 Then
                MsgBox(
                    "ERRORE 6 in TriangK2 - valore 0 nella diagonale principale di KTT (lo schema è labile)",
                    MsgBoxStyle.OkOnly)
            End If

            If ErCod > 1 Then
                ER = True
                Exit Sub
            End If
        End If

        ' dimensionamento delle variabili necessarie a contenere i risultati
        ReDim TelS.Ris(C)
        ' Each case's floor vector holds the 3 * S floor unknowns followed by the P grid nodes.
        For IC = 1 To C : ReDim TelS.Ris(IC).Rs(VNT + P) : Next IC

        ' preparazione vettori risultati della struttura primaria
        ' e secondaria

        For Z = 1 To TZ
            ' Result arrays are allocated per frame and per case. ReDim without Preserve creates
            ' new arrays on every pass, so each case gets its own arrays even though RisG is
            ' reused.
            TelG = TelS.TelG(Z) : ReDim TelG.Ris(C)
            N = TelG.Nodi : T = TelG.Aste : Ntr = TelG.Ntr : NL = TelG.NZ
            For IC = 1 To C
                ReDim RisG.R(NL)
                ReDim RisG.SpAs(Ntr), RisG.SpRe(Ntr), RisG.ForPia(Ntr), RisG.TagPia(Ntr)
                ReDim RisG.AzSquil(T, 3), RisG.AzVel(T, 3), RisG.AzVfix(N, 3)
                ReDim RisG.vx(N), RisG.vy(N), RisG.rot(N)
                ReDim RisG.M1(T), RisG.M2(T), RisG.V1(T), RisG.V2(T), RisG.N1(T), RisG.N2(T)
                ReDim RisG.M1chk(T), RisG.M2chk(T), RisG.V1chk(T), RisG.V2chk(T), RisG.N1chk(T), RisG.N2chk(T)
                ReDim RisG.CarSoll(T)
                ReDim RisG.fi1(T), RisG.fi2(T), RisG.Delta(T)
                TelG.Ris(IC) = RisG
            Next IC

            TelS.TelG(Z) = TelG
        Next Z

        ' inizio ciclo sui carichi
        For IC = 1 To C
            ' resetting dei carichi sugli impalcati
            CarS = TelS.Car(IC)
            ' Ris is a working copy that is written back to TelS.Ris(IC) at the end of the case.
            Ris = TelS.Ris(IC)
            If CarS.ICS = 1 Then
                For i = 1 To S
                    ' Floor loads go straight into the x and y blocks, and the rotation entry gets
                    ' the moment about the origin, Msz + Fy * Xm - Fx * Ym. With Fx = 10, Fy = 0,
                    ' Xm = 0, Ym = 2 and Msz = 0 the entry is -20. With NoRotImp the rotation
                    ' entries are left as allocated.
                    Ris.Rs(i) = CarS.Fsx(i)
                    Ris.Rs(i + S) = CarS.Fsy(i)
                    If Info.NoRotImp = False Then Ris.Rs(i + 2 * S) = CarS.Msz(i) + CarS.Fsy(i) *
                                                                      CarS.Xm(i) - CarS.Fsx(i) *
                                                                      CarS.Ym(i)
                Next i
            Else
                ' Without floor loads the vector is cleared before the frame contributions are
                ' added.
                Call AzzeraVet(Ris.Rs)
            End If

            ' dimensionamento vettori risposta
            For Z = 1 To TZ
                TelG = TelS.TelG(Z)
                ' R of every frame is allocated afresh for the case, so frames without loads keep
                ' a zero vector.
                ReDim TelG.Ris(IC).R(TelG.NZ)
                TelS.TelG(Z) = TelG
            Next Z

            ' controllo presenza di carichi sui traversi
            If CarS.ICT = 1 Then
                For Z = 1 To TZ
                    TelG = TelS.TelG(Z)
                    C1 = TelG.Car(IC)
                    RisG = TelG.Ris(IC)
                    N = TelG.Nodi : T = TelG.Aste : ID = TelG.Traversi
                    Ntr = TelG.Ntr : Nlat = TelG.Nlat : NL = TelG.NZ : SB = TelG.SB
                    ReDim Neta(Nlat), Rp(NL - Nlat)
                    Call TermNoto(CInt(TelG.TraRig), N, T, TelG.X, TelG.Y, SezCorr.A,
                                  SezCorr.I, TelG.Easta,
                                  TelG.TipoAsta, TelG.Estr,
                                  TelG.NT, TelG.K, TelG.B, TelG.TrRig,
                                  TelG.KrMol,
                                  TelG.N, C1.P, C1.F, C1.Fast, RisG.R)
                    ' TermNoto builds the load vector in R, and RisolveK2 with matID reduces it.
                    ' The first Nlat entries are then used as the forces each lateral unknown
                    ' passes to the floors or the grid.
                    Call RisolveK2(TelG.KTT, TelG.KTA, TelG.KAA, SB, matID, RisG.R, True, ErCod)
                    If ErCod > 0 Then
                        ER = True
                        Exit Sub
                    End If
                    For i = 1 To Nlat
                        Neta(i) = RisG.R(i)
                    Next i
                    For i = Nlat + 1 To NL
                        Rp(i - Nlat) = RisG.R(i)
                    Next i
                    AlfaRad = TelS.Alfa(Z) * Math.PI / 180
                    CosAlfa = System.Math.Cos(AlfaRad) : SenAlfa = System.Math.Sin(AlfaRad)
                    ' Braccio is the lever arm of the frame line about the origin. A frame along x
                    ' (Alfa = 0) at Y0 = 5 has Braccio = -5, so a lateral force F gives a floor
                    ' moment of -5F, matching the -Fx * Ym term of the floor loads.
                    Braccio = TelS.X0(Z) * SenAlfa - TelS.Y0(Z) * CosAlfa

                    For i = 1 To Ntr
                        j1 = TelG.CorTrImp(i)
                        j2 = j1 + S : j3 = j1 + 2 * S
                        ' A lateral force is projected onto x and y by the frame angle and also
                        ' adds its moment: with Alfa = 90, X0 = 3 and Neta = 2, Fy grows by 2 and
                        ' the moment by 6.
                        Ris.Rs(j1) = Ris.Rs(j1) + Neta(i) * CosAlfa
                        Ris.Rs(j2) = Ris.Rs(j2) + Neta(i) * SenAlfa
                        If Info.NoRotImp = False Then
                            Ris.Rs(j3) = Ris.Rs(j3) + Neta(i) * Braccio
                        End If
                    Next i

                    ' Grid-node forces go after the 3 * S floor entries, at the slot that CorNoGra
                    ' gives for each foundation node.
                    If P > 0 Then
                        For i = Ntr + 1 To Nlat
                            j1 = TelG.CorNoGra(i - Ntr) + 3 * S
                            Ris.Rs(j1) = Ris.Rs(j1) + Neta(i)
                        Next i
                    End If
                    TelG.Ris(IC) = RisG
                    TelS.TelG(Z) = TelG
                Next Z
            End If

            ' il calcolo degli spostamenti viene eseguito solo se nella
            ' configurazione di carico sono presenti forze

            If CarS.ICS = 1 Or CarS.ICT = 1 Then
                ' A case with any loads is solved statically, and CarS.MoAn records that.
                CarS.MoAn = False
                ' risoluzione dello schema secondario
                If P > 0 Then
                    ' With a grid, the decomposed Kss/Ksp/Kpp set is solved with flag 0; otherwise
                    ' Risolve uses the Triang factors and Numer. Either way Ris.Rs then holds the
                    ' floor movements that OutputSpostSpa prints.
                    Call RisolveK2(TelS.Kss, TelS.Ksp, TelS.Kpp, P, 0, Ris.Rs, True, ErCod)
                Else
                    Call Risolve(TelS.Kss, Ris.Rs, Numer, ErCod)
                End If

                If ErCod > 0 Then
                    ER = True
                    Exit Sub
                End If

                ' spostamento dall'array Rs agli arrays relativi alle singole strutture
                For Z = 1 To TZ

                    ' The modal flags of both the general and the rectangular copy of the case are
                    ' cleared for the printing code.
                    TelG = TelS.TelG(Z) : C1 = TelG.Car(IC) : C1.MoAn = False
                    TelS.TelR(Z).Car(IC).MoAn = False
                    RisG = TelG.Ris(IC)

                    N = TelG.Nodi : T = TelG.Aste : ID = TelG.Traversi
                    Ntr = TelG.Ntr : Nlat = TelG.Nlat : NL = TelG.NZ : SB = TelG.SB
                    ReDim RisG.vx(N), RisG.vy(N), RisG.rot(N), RisG.SpAs(Ntr), RisG.SpRe(Ntr)
                    ReDim Neta(Nlat), Rp(NL - Nlat)
                    ' Neta and Rp are taken from R before Spostamenti overwrites it: Neta holds
                    ' the condensed frame loads and Rp the rest of the reduced load vector.
                    For i = 1 To Nlat : Neta(i) = RisG.R(i) : Next i
                    For i = Nlat + 1 To NL : Rp(i - Nlat) = RisG.R(i) : Next i

                    ' Squilibri_1 stores the applied forces minus the condensed lateral loads in
                    ' AzSquil. Squilibri_2 then adds back the forces caused by the lateral
                    ' movements, so it has to run after Spostamenti.
                    Call Squilibri_1(N, ID, Ntr, Nlat, TelG.NI, TelG.PI, TelG.F_nodo, Neta, C1.F, RisG.AzSquil)
                    ' Spostamenti turns the floor movements in Ris.Rs into this frame's lateral
                    ' displacements, leaves them in Neta and completes the rest of R.
                    Call Spostamenti(S, Ntr, Nlat, NL, SB, TelG.CorTrImp, TelG.CorNoGra, TelS.Alfa(Z), TelS.X0(Z),
                                     TelS.Y0(Z),
                                     TelG.KTT,
                                     TelG.KTA, TelG.KAA, Ris.Rs, Neta, Rp, RisG.R, RisG.SpAs, RisG.SpRe, ErCod)
                    If ErCod > 0 Then
                        ER = True
                        Exit Sub
                    End If
                    Call Squilibri_2(ID, Ntr, Nlat, TelG.NI, TelG.PI, TelG.F_nodo, Neta, TelG.KTT, RisG.AzSquil,
                                     RisG.ForPia, ErCod)
                    If ErCod > 0 Then
                        ER = True
                        Exit Sub
                    End If

                    ReDim RisG.M1(T), RisG.M2(T), RisG.V1(T), RisG.V2(T), RisG.N1(T), RisG.N2(T)
                    ReDim RisG.M1chk(T), RisG.M2chk(T), RisG.V1chk(T), RisG.V2chk(T), RisG.N1chk(T), RisG.N2chk(T)
                    ReDim RisG.fi1(T), RisG.fi2(T), RisG.Delta(T), RisG.RigTrasl(T)

                    ' CarSoll derives the end forces of every bar from the nodal unknowns in R and
                    ' the bar loads; SpostamentiNodiGen and RigidezzaTraslazionale then read the
                    ' same R and CarSoll output.
                    Call CarSoll(Info.DefTag, TelG.TraRig, N, TelG.V, TelG.KV, T, TelG.X, TelG.Y, SezCorr.A, SezCorr.AT,
                                 SezCorr.I,
                                 TelG.Easta, TelG.Gasta, TelG.TipoAsta, TelG.Estr, TelG.NT, TelG.K, TelG.B,
                                 TelG.TrRig, TelG.KrMol,
                                 TelG.N, C1.CarAsta, C1.P, C1.Fast, C1.F, RisG.R, RisG.AzSquil, RisG.AzVel, RisG.AzVfix,
                                 RisG.N1, RisG.V1, RisG.M1,
                                 RisG.N2, RisG.V2, RisG.M2, RisG.CarSoll, Fa)
                    Call SpostamentiNodiGen(N, TelG.N, RisG.R, RisG.vx, RisG.vy, RisG.rot)
                    Call RigidezzaTraslazionale(N, T, TelG.X, TelG.Y, RisG.vx, RisG.vy, TelG.Estr, RisG.CarSoll,
                                                RisG.RigTrasl)
                    TelG.Ris(IC) = RisG
                    TelS.TelG(Z) = TelG
                Next Z

            Else
                ' calcolo modale dello schema spaziale
                nMod = CarS.nMod : CarS.MoAn = True
                ' masse divise per 10 fuori dal sistema internazionale, come in TELGEN
                If Not Info.SistInt Then CarS.Mas = CarS.Mas.Select(Function(Ma) Ma / 10).ToArray() : CarS.MassaTot = CarS.MassaTot / 10
                ' Modal storage holds eigenpairs for all VNT floor unknowns, plus per-mode
                ' periods, spectrum values, participation factors, modal masses, floor forces and
                ' movements.
                ReDim FModS.EigVal(VNT), FModS.EigVet(VNT, VNT), FModS.T(nMod),
                      FModS.Beta(nMod),
                      FModS.Omega(nMod)
                ReDim FModS.Part(nMod)
                ReDim FModS.MasMod(nMod), FModS.Forze(VNT, nMod), FModS.Fsx(S, nMod),
                      FModS.Fsy(S, nMod),
                      FModS.Msz(S, nMod)
                ReDim FModS.Rs(VNT, nMod), FModS.Rgrec(nMod, nMod), RapMod(nMod)
                ReDim MM(VNT, VNT)

                For i = 1 To S
                    ' The mass matrix uses the same block layout as Kss.
                    j1 = i : j2 = i + S : j3 = i + 2 * S
                    MM(j1, j1) = CarS.Mas(i)
                    MM(j2, j2) = CarS.Mas(i)
                    ' The rotational mass is the polar inertia about the origin, m (rho^2 + Xm^2 +
                    ' Ym^2): m = 10, rho = 2, Xm = 3 and Ym = 4 give 10 * (4 + 9 + 16) = 290.
                    MM(j3, j3) = CarS.Mas(i) * (CarS.Mro(i) ^ 2 + CarS.Xm(i) ^ 2 + CarS.Ym(i) ^ 2)
                    If Info.NoRotImp = False Then
                        ' The coupling terms -m Ym and m Xm follow the floor moment about the
                        ' origin, Fy Xm - Fx Ym, used for static loads; with NoRotImp they stay at
                        ' zero.
                        MM(j1, j3) = -CarS.Mas(i) * CarS.Ym(i)
                        MM(j3, j1) = MM(j1, j3)
                        MM(j2, j3) = CarS.Mas(i) * CarS.Xm(i)
                        MM(j3, j2) = MM(j2, j3)
                    End If
                Next i

                ' AnalisiModale3D works on Klat, the floor stiffness that was not decomposed and,
                ' with a grid, has the grid condensed out. It returns eigenvalues, eigenvectors,
                ' periods, participation factors, modal masses and force shapes for nMod modes.
                Call AnalisiModale3D(TelS.Klat, MM, CarS.MassaTot, S, nMod, CarS.AngSisma,
                                     FModS.EigVal,
                                     FModS.EigVet,
                                     FModS.T, FModS.Part, FModS.MasMod, FModS.Forze,
                                     RapMod, ER)
                If ER = True Then Exit Sub
                For Md = 1 To nMod
                    ' Each eigenvalue is treated as a squared circular frequency; Omega feeds the
                    ' CQC coefficients and their printout.
                    FModS.Omega(Md) = System.Math.Sqrt(FModS.EigVal(Md))
                Next Md
                ' Massa tracks the largest modal mass; the strict > keeps the first mode among
                ' equals as the principal one.
                Massa = 0
                For Md = 1 To nMod
                    ' Each mode's force scale is the spectrum value times the participation times
                    ' 9.81, and its displacement scale is that force divided by the eigenvalue.
                    ' Beta = 0.2 and Part = 1.5 give ForzaT = 2.943; with an eigenvalue of 100,
                    ' RapSpos = 0.02943.
                    FModS.Beta(Md) = Risposta(FModS.T(Md), CarS.Spettro)
                    ForzaT = FModS.Beta(Md) * FModS.Part(Md) * 9.81
                    RapSpos = ForzaT / FModS.EigVal(Md)
                    For i = 1 To S
                        FModS.Fsx(i, Md) = ForzaT * FModS.Forze(i, Md)
                        FModS.Fsy(i, Md) = ForzaT * FModS.Forze(i + S, Md)
                        FModS.Msz(i, Md) = ForzaT * FModS.Forze(i + 2 * S, Md)
                        ' The rotation entry of the force shape is taken about the origin. Adding
                        ' Fsx Ym - Fsy Xm moves it to the mass centre, the reverse of the shift
                        ' applied to static floor loads.
                        FModS.Msz(i, Md) = FModS.Msz(i, Md) + FModS.Fsx(i, Md) * CarS.Ym(i) -
                                           FModS.Fsy(i, Md) * CarS.Xm(i)
                    Next i

                    ' The mode's floor movements are its eigenvector scaled by RapSpos.
                    For i = 1 To VNT
                        FModS.Rs(i, Md) = RapSpos * FModS.EigVet(i, Md)
                    Next i

                    If FModS.MasMod(Md) > Massa Then
                        FModS.ModPrinc = Md : Massa = FModS.MasMod(Md)
                    End If
                Next Md

                ' CQC uses a fixed damping ratio of 0.05; Rgrec is filled only in that case and is
                ' copied into every frame's modal record below.
                If Info.SovrCQC = True Then
                    FModS.zita = 0.05
                    Call CoeffInvMod(nMod, FModS.Omega, FModS.zita, FModS.Rgrec)
                End If
                TelS.FMod(IC) = FModS

                ' calcolo caratteristiche per ciascun telaio del singolo modo
                For Z = 1 To TZ
                    TelG = TelS.TelG(Z)
                    ' The per-frame modal record keeps only RMod, one full result per mode; its
                    ' other arrays are set to index 0.
                    ReDim FModG.RMod(nMod)
                    ReDim FModG.EigVal(0), FModG.EigVet(0, 0), FModG.T(0), FModG.Omega(0), FModG.Beta(0)
                    ReDim FModG.Part(0)
                    ReDim FModG.MasMod(0), FModG.Forze(0, 0), FModG.FX(0, 0), FModG.Rgrec(0, 0)
                    FModG.ModPrinc = TelS.FMod(IC).ModPrinc
                    ' coefficienti CQC dell'edificio: ConvRisultatiRet vi combina lo sforzo normale dei
                    ' pilastri inestensibili dei telai R
                    FModG.Rgrec = TelS.FMod(IC).Rgrec
                    C1 = TelG.Car(IC) : C1.MoAn = True : C1.nMod = nMod
                    TelS.TelR(Z).Car(IC).MoAn = True
                    RisG = TelG.Ris(IC)
                    N = TelG.Nodi : T = TelG.Aste : ID = TelG.Traversi
                    Ntr = TelG.Ntr : Nlat = TelG.Nlat : NL = TelG.NZ : SB = TelG.SB
                    ReDim Neta(Nlat), Rp(NL - Nlat)
                    For i = 1 To Nlat : Neta(i) = RisG.R(i) : Next i
                    For i = Nlat + 1 To NL : Rp(i - Nlat) = RisG.R(i) : Next i

                    ReDim TelG.FMod(IC).RMod(nMod)

                    For Md = 1 To nMod

                        ' ReDim gives this mode fresh result arrays, so the arrays stored for
                        ' earlier modes in RMod are not written again.
                        ReDim RisG.ForPia(Nlat), RisG.TagPia(Nlat), RisG.SpAs(Ntr), RisG.SpRe(Ntr), RisG.AzSquil(N, 3), RisG.R(NL)
                        ReDim RisG.M1(T), RisG.M2(T), RisG.V1(T), RisG.V2(T), RisG.N1(T), RisG.N2(T)
                        ReDim RisG.fi1(T), RisG.fi2(T), RisG.Delta(T), RisG.RigTrasl(T)
                        ReDim RisG.vx(N), RisG.vy(N), RisG.rot(N)
                        ' Spostamenti lascia in Neta gli spostamenti del modo: ogni modo riparte
                        ' dai carichi laterali del telaio
                        For i = 1 To Nlat : Neta(i) = TelG.Ris(IC).R(i) : Next i

                        ' The mode's floor movements become the known values that Spostamenti
                        ' projects onto the frame.
                        For i = 1 To 3 * S
                            Ris.Rs(i) = FModS.Rs(i, Md)
                        Next i
                        ' gdl vincolati
                        If P > 0 Then
                            For i = 3 * S + 1 To 3 * S + P
                                Ris.Rs(i) = 0
                            Next i
                        End If
                        If P > 0 Then
                            ' Flag 2 is the one Spostamenti uses when the first block of the
                            ' vector already holds movements; the grid entries, zeroed above, come
                            ' back filled for Spostamenti to read through CorNoGra.
                            Call RisolveK2(TelS.Kss, TelS.Ksp, TelS.Kpp, P, 2, Ris.Rs, True, ErCod)
                            If ErCod > 0 Then
                                ER = True
                                Exit Sub
                            End If
                        End If
                        Call Squilibri_1(N, ID, Ntr, Nlat, TelG.NI, TelG.PI, TelG.F_nodo, Neta, C1.F, RisG.AzSquil)
                        Call Spostamenti(S, Ntr, Nlat, NL, SB, TelG.CorTrImp, TelG.CorNoGra, TelS.Alfa(Z), TelS.X0(Z),
                                         TelS.Y0(Z),
                                         TelG.KTT,
                                         TelG.KTA, TelG.KAA, Ris.Rs, Neta, Rp, RisG.R, RisG.SpAs, RisG.SpRe, ErCod)
                        If ErCod > 0 Then
                            ER = True
                            Exit Sub
                        End If
                        Call Squilibri_2(ID, Ntr, Nlat, TelG.NI, TelG.PI, TelG.F_nodo, Neta, TelG.KTT, RisG.AzSquil,
                                         RisG.ForPia, ErCod)
                        If ErCod > 0 Then
                            ER = True
                            Exit Sub
                        End If

                        Call CarSoll(Info.DefTag, TelG.TraRig, N, TelG.V, TelG.KV, T, TelG.X, TelG.Y, SezCorr.A, SezCorr.AT,
                                     SezCorr.I,
                                     TelG.Easta, TelG.Gasta, TelG.TipoAsta, TelG.Estr, TelG.NT, TelG.K, TelG.B,
                                     TelG.TrRig,
                                     TelG.KrMol,
                                     TelG.N, C1.CarAsta, C1.P, C1.Fast, C1.F, RisG.R, RisG.AzSquil, RisG.AzVel, RisG.AzVfix,
                                     RisG.N1, RisG.V1, RisG.M1,
                                     RisG.N2, RisG.V2, RisG.M2, RisG.CarSoll, FaMod)
                        Call SpostamentiNodiGen(N, TelG.N, RisG.R, RisG.vx, RisG.vy, RisG.rot)
                        Call RigidezzaTraslazionale(N, T, TelG.X, TelG.Y, RisG.vx, RisG.vy, TelG.Estr, RisG.CarSoll,
                                                    RisG.RigTrasl)

                        ' Each mode's frame result is stored whole, because the combination below
                        ' reads all of them.
                        FModG.RMod(Md) = RisG
                    Next Md
                    TelG.FMod(IC) = FModG
                    ' The per-mode results are combined by SRSS or CQC into a single result stored
                    ' for the case; the principal mode and, for CQC, the correlation matrix are
                    ' passed in.
                    If Info.SovrCQC = False Then
                        RisG = SovrapposizioneSRSS(FModG.RMod, N, T, Ntr, Nlat, NL, nMod, FModS.ModPrinc)
                    Else
                        RisG = SovrapposizioneCQC(FModG.RMod, N, T, Ntr, Nlat, NL, nMod, FModS.ModPrinc,
                                                  FModS.Rgrec)
                    End If

                    ' calcolo dell'ulteriore parametro per la definizione della distribuzione
                    ' delle forze esterne
                    Call CarSoll_X0(T, TelG.X, TelG.Y, TelG.Estr, RisG.CarSoll)
                    TelG.Ris(IC) = RisG : TelS.TelG(Z) = TelG
                Next Z

            End If

            ' For static cases Ris.Rs holds the floor movements; for modal cases it holds what the
            ' last mode left in it.
            TelS.Ris(IC) = Ris

        Next IC

        ' trasformazione dei risultati dei telai a maglie rettangolari
        For Z = 1 To TZ
            ' Results of converted frames are mapped back to the rectangular-mesh layout that
            ' StampaRisultTelR and the column table read.
            If TelS.TipoTel(Z) = "R" Then
                TelS.TelR(Z).nCar = TelS.TelG(Z).nCar
                Call ConvRisultatiRet(TelS.TelG(Z), TelS.TelR(Z))
            End If
        Next Z

        ' costruzione della tabella dei pilastri
        For IC = 1 To C
            For Z = 1 To TZ
                If TelS.TipoTel(Z) = "R" Then
                    ' impalcato di ogni piano: quello del primo traverso del piano (i traversi del
                    ' telaio convertito sono numerati dal basso; un piano puo' averne piu' d'uno)
                    NZ = TelS.TelR(Z).Pilastri : ReDim PiPiano(TelS.TelR(Z).Piani)
                    ' Each storey takes its floor from a transom of that storey. The loop runs
                    ' from the last transom down, so the lowest-numbered transom of each storey
                    ' writes last. The storey index is (NodTrav(i) - NZ - 3) \ NZ + 1: with NZ =
                    ' 3, node 6 gives storey 1 and node 9 gives storey 2.
                    For i = TelS.TelG(Z).Traversi To 1 Step -1 : PiPiano((TelS.TelG(Z).NodTrav(i) - NZ - 3) \ NZ + 1) = TelS.TelG(Z).PI(i) : Next i
                    ' Each frame adds its column results to the case's column table, so the
                    ' contributions of all frames meeting at one column are summed.
                    AggiungiRisRet_inTab(TelS.Alfa(Z), TelS.TelR(Z).Piani, PiPiano,
                                         TelS.TelR(Z).Pilastri, TelS.TelR(Z).NP, TelS.nPilSpa,
                                         TelS.NumerPil,
                                         TelS.TelR(Z).Ris(IC), TelS.TabPil(IC))
                Else
                    AggiungiRisGen_inTab(TelS.Alfa(Z), TelS.TelG(Z).PI, TelS.TelG(Z).Aste, TelS.TelG(Z).SA,
                                         TelS.nPilSpa, TelS.NumerPil, TelS.TelG(Z).Ris(IC), TelS.TabPil(IC))
                End If
            Next Z
        Next IC

    End Sub

    ''' <summary>
    ''' Keeps NumerPil as a singly linked list in increasing order without moving entries: the new
    ''' number is stored at index nPilSpa and linked in by updating SeqPil. Inserting 5, 3 and 7
    ''' into an empty table gives NumerPil = (5, 3, 7) with SeqPil(0) = 2, SeqPil(2) = 1, SeqPil(1)
    ''' = 3 and SeqPil(3) = 0, so the list reads 3, 5, 7. Duplicates are rejected by the Cerca
    ''' lookup.
    ''' </summary>
    Public Sub AggiungiPil_inTab(ByVal NewPil As Integer, ByRef nPilSpa As Integer, ByRef NumerPil() As Integer,
                                 ByRef SeqPil() As Integer)

        ' inserisce un nuovo pilastro nella tabella precedentemente costruita
        Dim PilInTab As Integer
        ' A result of 0 from Cerca is taken as "not present"; any other value means the column is
        ' already listed.
        PilInTab = Cerca(NewPil, NumerPil)
        If PilInTab <> 0 Then Exit Sub

        ' ridimensionamento delle tabelle
        nPilSpa = nPilSpa + 1
        ReDim Preserve NumerPil(nPilSpa) : ReDim Preserve SeqPil(nPilSpa)
        NumerPil(nPilSpa) = NewPil

        ' The first entry becomes both the head and the end of the list.
        If nPilSpa = 1 Then
            SeqPil(0) = 1 : SeqPil(1) = 0

            ' tabella aggiornata
            Exit Sub
        End If

        ' scorrimento della lista ordinata fino alla posizione di inserimento
        PilInTab = 0

        ' The walk compares with the entry after PilInTab, so it stops at the last entry smaller
        ' than the new number; if it reaches the end, the new entry is appended there.
        Do While NewPil > NumerPil(SeqPil(PilInTab))
            ' scorrimento della lista
            If SeqPil(SeqPil(PilInTab)) = 0 Then
                SeqPil(SeqPil(PilInTab)) = nPilSpa : SeqPil(nPilSpa) = 0

                ' tabella aggiornata
                Exit Sub
            Else
                PilInTab = SeqPil(PilInTab)
            End If
        Loop
        ' inserimento del nuovo numero pilastro
        SeqPil(nPilSpa) = SeqPil(PilInTab)
        ' PilInTab now points to the new entry, which has taken over PilInTab's old successor.
        SeqPil(PilInTab) = nPilSpa

    End Sub

    ''' <summary>
    ''' Adds one general frame's column results for one case to the column table. Only bars of type
    ''' "P" count; each goes to its column's row and to the floor of its level. Bending and shear
    ''' are split by the frame angle: with Alfa = 0 (sine 0, cosine 1), moments go only to the y
    ''' components and shears only to the x ones. Index-1 values fill the foot entries and index-2
    ''' values the top entries, which StampaTabPil prints as "piede" and "testa".
    ''' </summary>
    Public Sub AggiungiRisGen_inTab(ByVal Alfa As Double, ByVal PI() As Integer, ByVal Aste As Integer,
                                    ByVal SA() As SiglaAsta, ByVal nPilSpa As Integer,
                                    ByVal NumerPil() As Integer,
                                    ByVal Ris As RisultatiGen, ByRef TabPil As CarSollPil)

        ' aggiunge i risultati di una struttura generale alla tabella dei pilastri

        Dim ct, st As Double
        Dim P1, IndPil As Integer
        Dim A, IndCol As Integer

        st = System.Math.Sin(Alfa * Math.PI / 180)
        ct = System.Math.Cos(Alfa * Math.PI / 180)

        ' inizio ciclo sulle aste
        For A = 1 To Aste
            If SA(A).Tipo <> "P" Then GoTo ProssimoPilGen
            ' individuazione del numero d'ordine del pilastro
            P1 = SA(A).Sigla1
            ' IndPil is the column's position in NumerPil, the same index StampaTabPil uses.
            IndPil = Cerca(P1, NumerPil)
            ' inizio porzione di codice che tiene conto della necessità di ottenere
            ' porzioni di forza per pilastro in corrispondenza delle forze applicate
            ' ad un traverso
            IndCol = PI(SA(A).Livello)
            TabPil.MPx(IndPil, IndCol) = TabPil.MPx(IndPil, IndCol) + Ris.M1(A) * st
            TabPil.MTx(IndPil, IndCol) = TabPil.MTx(IndPil, IndCol) + Ris.M2(A) * st

            TabPil.MPy(IndPil, IndCol) = TabPil.MPy(IndPil, IndCol) + Ris.M1(A) * ct
            TabPil.MTy(IndPil, IndCol) = TabPil.MTy(IndPil, IndCol) + Ris.M2(A) * ct

            TabPil.VPx(IndPil, IndCol) = TabPil.VPx(IndPil, IndCol) + Ris.V1(A) * ct
            TabPil.VTx(IndPil, IndCol) = TabPil.VTx(IndPil, IndCol) + Ris.V2(A) * ct

            TabPil.VPy(IndPil, IndCol) = TabPil.VPy(IndPil, IndCol) + Ris.V1(A) * st
            TabPil.VTy(IndPil, IndCol) = TabPil.VTy(IndPil, IndCol) + Ris.V2(A) * st

            TabPil.NP(IndPil, IndCol) = TabPil.NP(IndPil, IndCol) + Ris.N1(A)
            TabPil.NT(IndPil, IndCol) = TabPil.NT(IndPil, IndCol) + Ris.N2(A)
            ' fine porzione di codice
ProssimoPilGen:
        Next A

    End Sub

    ''' <summary>
    ''' Performs the same summing for a converted rectangular frame, per column and storey; PI here
    ''' is the storey-to-floor array built at the end of EseguiCalcoloSpa. The foot and top entries
    ''' both receive VR and SN, so shear and axial force are equal at both ends in this table.
    ''' </summary>
    Public Sub AggiungiRisRet_inTab(ByVal Alfa As Double, ByVal Piani As Integer, ByVal PI() As Integer,
                                    ByVal Pilastri As Integer, ByVal NP() As Integer, ByVal nPilSpa As Integer,
                                    ByVal NumerPil() As Integer, ByVal Ris As RisultatiRet,
                                    ByRef TabPil As CarSollPil)

        ' aggiunge i risultati di telaio piano a maglie rettangolari alla
        ' tabella dei pilastri
        Dim ct, st As Double
        Dim IndPil As Integer
        Dim IndCol, NumP As Integer

        st = System.Math.Sin(Alfa * Math.PI / 180)
        ct = System.Math.Cos(Alfa * Math.PI / 180)

        ' inizio ciclo sui pilastri
        For NumP = 1 To Pilastri

            ' localizzazione del pilastro nell'ordinamento topologico
            ' dello schema spaziale
            IndPil = Cerca(NP(NumP), NumerPil)
            ' Stop suspends execution when a column of the frame is missing from the table.
            If IndPil = 0 Then Stop
            ' trasferimento dei carichi sugli impalcati negli elementi
            For IndCol = 1 To Piani
                ' l'identificazione [NumP] del pilastro è fatta direttamente
                ' IndCol individua il piano

                TabPil.MPx(IndPil, PI(IndCol)) = TabPil.MPx(IndPil, PI(IndCol)) + Ris.MP(NumP, IndCol) * st
                TabPil.MTx(IndPil, PI(IndCol)) = TabPil.MTx(IndPil, PI(IndCol)) + Ris.MT(NumP, IndCol) * st

                TabPil.MPy(IndPil, PI(IndCol)) = TabPil.MPy(IndPil, PI(IndCol)) + Ris.MP(NumP, IndCol) * ct
                TabPil.MTy(IndPil, PI(IndCol)) = TabPil.MTy(IndPil, PI(IndCol)) + Ris.MT(NumP, IndCol) * ct

                TabPil.VPx(IndPil, PI(IndCol)) = TabPil.VPx(IndPil, PI(IndCol)) + Ris.VR(NumP, IndCol) * ct
                TabPil.VTx(IndPil, PI(IndCol)) = TabPil.VTx(IndPil, PI(IndCol)) + Ris.VR(NumP, IndCol) * ct

                TabPil.VPy(IndPil, PI(IndCol)) = TabPil.VPy(IndPil, PI(IndCol)) + Ris.VR(NumP, IndCol) * st
                TabPil.VTy(IndPil, PI(IndCol)) = TabPil.VTy(IndPil, PI(IndCol)) + Ris.VR(NumP, IndCol) * st

                TabPil.NP(IndPil, PI(IndCol)) = TabPil.NP(IndPil, PI(IndCol)) + Ris.SN(NumP, IndCol)
                TabPil.NT(IndPil, PI(IndCol)) = TabPil.NT(IndPil, PI(IndCol)) + Ris.SN(NumP, IndCol)
            Next IndCol
        Next NumP

    End Sub

    ''' <summary>
    ''' ValTrasc stays True only when every end force and moment of every bar is within D in
    ''' absolute value; the first value above D clears it and returns. D is 0.005 in SI units and
    ''' 0.05 otherwise, and with JZ = 0 the result is True.
    ''' </summary>
    Public Sub CarSollTrascur(ByRef SistInt As Boolean, ByRef JZ As Integer, ByRef N1() As Double,
                              ByRef T1() As Double, ByRef M1() As Double,
                              ByRef N2() As Double, ByRef T2() As Double, ByRef M2() As Double,
                              ByRef ValTrasc As Boolean)

        Dim D As Double
        Dim J As Integer
        If SistInt Then
            D = 0.005
        Else
            D = 0.05
        End If

        ValTrasc = True

        For J = 1 To JZ
            If Math.Abs(N1(J)) > D Then
                ValTrasc = False
                Exit Sub
            End If
            If Math.Abs(T1(J)) > D Then
                ValTrasc = False
                Exit Sub
            End If
            If Math.Abs(M1(J)) > D Then
                ValTrasc = False
                Exit Sub
            End If
            If Math.Abs(N2(J)) > D Then
                ValTrasc = False
                Exit Sub
            End If
            If Math.Abs(T2(J)) > D Then
                ValTrasc = False
                Exit Sub
            End If
            If Math.Abs(M2(J)) > D Then
                ValTrasc = False
                Exit Sub
            End If
        Next J

    End Sub

    ''' <summary>
    ''' Applies the same test to a rectangular-mesh frame, skipping members whose section
    ''' ProRet.SezioneNulla reports as null; foundation members, from index 0, are checked only when
    ''' Wnkl is nonzero.
    ''' </summary>
    Public Sub CarSollTrascurRett(ByRef SistInt As Boolean, ByRef RZ As Integer, ByRef PZ As Integer,
                                  ByRef Wnkl As Integer,
                                  ByRef NP() As Integer, ByRef NB(,) As Integer, ByRef NR(,) As Integer,
                                  ByRef NF() As Integer, ByRef ZA() As Double, ByRef ZI() As Double,
                                  ByRef MS(,) As Double, ByRef MD(,) As Double, ByRef TS(,) As Double,
                                  ByRef TD(,) As Double,
                                  ByRef MP(,) As Double, ByRef MT(,) As Double, ByRef TR(,) As Double,
                                  ByRef Sn(,) As Double,
                                  ByRef MFS() As Double, ByRef MFD() As Double, ByRef TFS() As Double,
                                  ByRef TFD() As Double,
                                  ByRef ValTrasc As Boolean)

        ' questa procedura verifica che le caratteristiche della sollecitazione
        ' relative ad aste di sezione non nulla siano entro una soglia di
        ' accettabilità che dipende dal sistema di misura

        Dim B, JJ, II As Integer
        Dim I1 As Integer
        Dim D As Double

        If SistInt = True Then
            D = 0.005
        Else
            D = 0.05
        End If

        ValTrasc = True

        '-------------
        ' aste verticali
        For II = 1 To RZ - 1
            For JJ = PZ To 1 Step -1
                B = NB(II, JJ)
                If ProRet.SezioneNulla(B, ZA, ZI) = False Then
                    If Math.Abs(MS(II, JJ)) > D Then
                        ValTrasc = False
                        Exit Sub
                    End If
                    If Math.Abs(MD(II, JJ)) > D Then
                        ValTrasc = False
                        Exit Sub
                    End If
                    If Math.Abs(TS(II, JJ)) > D Then
                        ValTrasc = False
                        Exit Sub
                    End If
                    If Math.Abs(TD(II, JJ)) > D Then
                        ValTrasc = False
                        Exit Sub
                    End If
                End If
            Next JJ
        Next II
        '-------------
        ' aste orizzontali
        For II = 1 To RZ
            For JJ = PZ To 1 Step -1
                B = NR(II, JJ)
                If ProRet.SezioneNulla(B, ZA, ZI) = False Then

                    If Math.Abs(MT(II, JJ)) > D Then
                        ValTrasc = False
                        Exit Sub
                    End If
                    If Math.Abs(MP(II, JJ)) > D Then
                        ValTrasc = False
                        Exit Sub
                    End If
                    If Math.Abs(TR(II, JJ)) > D Then
                        ValTrasc = False
                        Exit Sub
                    End If
                    If Math.Abs(Sn(II, JJ)) > D Then
                        ValTrasc = False
                        Exit Sub
                    End If
                End If
            Next JJ
        Next II
        '--------------
        ' aste di fondazione
        If Wnkl <> 0 Then
            For I1 = 0 To RZ
                B = NF(I1)
                If ProRet.SezioneNulla(B, ZA, ZI) = False Then

                    If Math.Abs(MFS(I1)) > D Then
                        ValTrasc = False
                        Exit Sub
                    End If
                    If Math.Abs(MFD(I1)) > D Then
                        ValTrasc = False
                        Exit Sub
                    End If

                    If Math.Abs(TFS(I1)) > D Then
                        ValTrasc = False
                        Exit Sub
                    End If
                    If Math.Abs(TFD(I1)) > D Then
                        ValTrasc = False
                        Exit Sub
                    End If
                End If
            Next I1
        End If

    End Sub

    ''' <summary>
    ''' CorTrImp lists the floor of each transom tied to a floor, in transom order and without gaps:
    ''' PI = (2, 0, 3) gives CorTrImp = (2, 3). CorNoGra(J) is the slot of foundation node J's
    ''' column in PilGr; a column missing there sets ER = 1 and ends the sub.
    ''' </summary>
    Public Sub CorrispondenzaPiaSpa(ByVal KZ As Integer, ByVal NodFond As Integer, ByVal PI() As Integer,
                                    ByVal F_pil() As Integer, ByVal PilGr() As Integer,
                                    ByRef CorTrImp() As Integer, ByRef CorNoGra() As Integer, ByRef ER As Integer)

        Dim Trav As Short
        Dim J As Short
        Dim NT_Temp As Short

        Trav = 0
        ' riempimento CorTrImp per ogni traverso appartenente a un impalcato
        ' indeformabile nel proprio piano
        For J = 1 To KZ
            If PI(J) > 0 Then
                Trav = Trav + 1
                ReDim Preserve CorTrImp(Trav)
                CorTrImp(Trav) = PI(J)
            End If
        Next J

        ReDim CorNoGra(NodFond)
        For J = 1 To NodFond
            NT_Temp = Cerca(F_pil(J), PilGr)
            If NT_Temp = 0 Then
                MsgBox(
                    "Esecuzione interrotta: Mancata corrispondenza tra nodi in fondazione del telaio e del graticcio",
                    MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Errore interno in FormaMatSpa")
                ER = 1
                Exit Sub
            End If
            CorNoGra(J) = NT_Temp
        Next J

    End Sub

    ''' <summary>
    ''' Adds one frame's condensed lateral stiffness KTT into the floor matrices. A lateral unknown
    ''' moves by ux cos + uy sin + rotation * Braccio (the relation Spostamenti uses), so each KTT
    ''' term k spreads as A = k cos^2, B = k sin cos, D = k sin^2, CC = k Braccio cos, E = k Braccio
    ''' sin and F = k Braccio^2. With Alfa = 90 and X0 = 3, only D = k, E = 3k and F = 9k are
    ''' nonzero. Grid unknowns map through CorNoGra into Ksp and Kpp.
    ''' </summary>
    Public Sub FormaMatSpa(ByVal TelG As TelaioGen, ByVal TelS As TelaioSpa, ByVal T As Short,
                           ByVal NoRotImp As Boolean,
                           ByVal KTT(,) As Double, ByRef Kss(,) As Double, ByRef Ksp(,) As Double,
                           ByRef Kpp(,) As Double, ByRef ER As Integer)

        Dim Ntr, Nlat, Z, Z1, Z2, Z3, P, P1, P2, P3, PSZ As Short
        Dim AlfaR, ct, st As Double
        Dim A, B, CC, D, E, F As Double
        Dim Braccio As Double

        Nlat = TelG.Nlat : Ntr = TelG.Ntr
        PSZ = TelS.PSZ

        ' inizio calcolo matrice impalcati per traverso rigido
        AlfaR = TelS.Alfa(T) * Math.PI / 180
        ct = System.Math.Cos(AlfaR) : st = System.Math.Sin(AlfaR)
        ' The lever arm is the same one used in the load step and in Spostamenti.
        Braccio = TelS.X0(T) * st - TelS.Y0(T) * ct

        ' inizio ciclo di calcolo elementi matrice impalcati per traverso rigido
        For Z = 1 To Ntr
            For P = 1 To Ntr

                ' These are the rows and columns of the pair: x at the floor index, y PSZ places
                ' later and rotation 2 * PSZ places later.
                Z1 = TelG.CorTrImp(Z) : Z2 = Z1 + PSZ : Z3 = Z1 + 2 * PSZ
                P1 = TelG.CorTrImp(P) : P2 = P1 + PSZ : P3 = P1 + 2 * PSZ
                A = KTT(Z, P) * ct ^ 2
                B = KTT(Z, P) * st * ct
                CC = KTT(Z, P) * Braccio * ct
                D = KTT(Z, P) * st ^ 2
                E = KTT(Z, P) * Braccio * st
                F = KTT(Z, P) * Braccio ^ 2
                Kss(Z1, P1) = Kss(Z1, P1) + A
                Kss(Z2, P2) = Kss(Z2, P2) + D
                Kss(Z3, P3) = Kss(Z3, P3) + F
                Kss(Z1, P2) = Kss(Z1, P2) + B
                Kss(Z2, P1) = Kss(Z2, P1) + B
                ' With NoRotImp set, the rotation is not coupled with x and y (a frame at an
                ' angle still couples x with y). The rotation diagonal still receives F.
                If NoRotImp = False Then
                    Kss(Z1, P3) = Kss(Z1, P3) + CC
                    Kss(Z3, P1) = Kss(Z3, P1) + CC
                    Kss(Z2, P3) = Kss(Z2, P3) + E
                    Kss(Z3, P2) = Kss(Z3, P2) + E
                End If
            Next P
        Next Z

        ' formazione della matrice Ksp relativa ai nodi del graticcio di fondazione

        If Nlat = Ntr Then Exit Sub

        ' Each floor-tied lateral unknown couples with each grid unknown through the same cos, sin
        ' and Braccio projection, one Ksp column per grid node.
        For Z = 1 To Ntr
            For P = Ntr + 1 To Nlat
                Z1 = TelG.CorTrImp(Z) : Z2 = Z1 + PSZ : Z3 = Z1 + 2 * PSZ
                P1 = TelG.CorNoGra(P - Ntr)
                A = KTT(Z, P) * ct
                D = KTT(Z, P) * st
                F = KTT(Z, P) * Braccio

                Ksp(Z1, P1) = Ksp(Z1, P1) + A
                Ksp(Z2, P1) = Ksp(Z2, P1) + D
                Ksp(Z3, P1) = Ksp(Z3, P1) + F
            Next P
        Next Z

        ' formazione della matrice Kpp
        For Z = Ntr + 1 To Nlat
            For P = Ntr + 1 To Nlat
                ' Grid-to-grid terms are added unchanged.
                Z1 = TelG.CorNoGra(Z - Ntr)
                P1 = TelG.CorNoGra(P - Ntr)
                A = KTT(Z, P)
                Kpp(Z1, P1) = Kpp(Z1, P1) + A
            Next P
        Next Z

    End Sub

    ''' <summary>
    ''' Reads the spatial part of one load case. Case 1 (static) reads ICS and ICT, each required to
    ''' be 0 or 1, and when ICS = 1 the point of application, forces and moment of every floor. Case
    ''' 2 (modal) sets ICT to 0 and reads the mode count (at least 1), a zero ICT for inputs before
    ''' 5.5, then the position, mass and rho of every floor, summing MassaTot, and finally the
    ''' earthquake direction and the spectrum. Other analysis types read nothing.
    ''' </summary>
    Public Sub InputCarSpa(ByRef tInp As Testo, ByRef tEco As Testo, ByVal Vers As String,
                           ByVal PSZ As Integer, ByVal TipoAna As Short, ByRef ICS As Integer,
                           ByRef ICT As Integer, ByRef nMod As Integer, ByRef Xm() As Double,
                           ByRef Ym() As Double, ByRef Fsx() As Double, ByRef Fsy() As Double, ByRef Msz() As Double,
                           ByRef Mas() As Double, ByRef Mro() As Double, ByRef MassaTot As Double,
                           ByRef AngSisma As Double, ByRef Spettro As DatiSpettro, ByRef ER As Integer)

        Dim j As Integer

        Select Case TipoAna

            Case 1

                ' lettura carichi distribuiti

                ICS = Val(PrelevaStringa(tInp, ER))
                Call EcoDati(tEco, "'--- indice di esistenza carichi sullo schema spaziale: " & ICS, ER)
                If (ICS <> 0 And ICS <> 1) Then
                    MsgBox("Esecuzione interrotta: per esistenza carichi sullo schema spaziale indicare 0 oppure 1",
                           MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Errore durante lettura carichi schema spaziale")
                    ER = 1
                    Exit Sub
                End If

                ICT = Val(PrelevaStringa(tInp, ER))
                Call EcoDati(tEco, "'--- indice di esistenza carichi sui singoli telai: " & ICT, ER)
                If (ICT <> 0 And ICT <> 1) Then
                    MsgBox("Esecuzione interrotta: per esistenza carichi sui singoli telai indicare 0 oppure 1",
                           MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Errore durante lettura carichi schema spaziale")
                    ER = 1
                    Exit Sub
                End If

                nMod = 0

                ' codice di blocco lettura carichi distribuiti
                If ICS = 1 Then
                    ReDim Xm(PSZ), Ym(PSZ), Fsx(PSZ), Fsy(PSZ), Msz(PSZ)

                    ' Floors are read from the top (PSZ) down, the same order used when printing.
                    For j = PSZ To 1 Step -1

                        Call EcoDati(tEco, "'--- impalcato " & j, ER)

                        Xm(j) = Val(PrelevaStringa(tInp, ER))
                        Ym(j) = Val(PrelevaStringa(tInp, ER))
                        Fsx(j) = Val(PrelevaStringa(tInp, ER))
                        Fsy(j) = Val(PrelevaStringa(tInp, ER))
                        Msz(j) = Val(PrelevaStringa(tInp, ER))

                        Call EcoDati(tEco,
                                     "'---   x0 = " & Xm(j) & "   y0 = " & Ym(j) & "   Fx = " & Fsx(j) & "   Fy = " &
                                     Fsy(j) & "   M = " & Msz(j), ER)

                    Next j
                End If

            Case 2
                ' lettura parametri per analisi modale
                ICT = 0

                nMod = Val(PrelevaStringa(tInp, ER))
                Call EcoDati(tEco, "'--- richiesta analisi modale, con uso di " & nMod & "modi", ER)
                If nMod < 1 Then
                    MsgBox(
                        "Esecuzione interrotta: il numero di modi deve essere maggiore di 0",
                        MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation,
                        "Errore durante lettura carichi schema spaziale")
                    ER = 1
                    Exit Sub
                End If

                If Val(Vers) < 5.5 Then

                    ICT = Val(PrelevaStringa(tInp, ER))
                    Call EcoDati(tEco, "'--- indice di esistenza carichi sui singoli telai: " & ICT, ER)
                    If (ICT <> 0) Then
                        MsgBox(
                            "Esecuzione interrotta: in presenza di analisi modale per esistenza carichi sui singoli telai indicare 0",
                            MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation,
                            "Errore durante lettura carichi schema spaziale")
                        ER = 1
                        Exit Sub
                    End If

                End If

                MassaTot = 0
                ReDim Xm(PSZ), Ym(PSZ), Mas(PSZ), Mro(PSZ)
                For j = PSZ To 1 Step -1

                    Xm(j) = Val(PrelevaStringa(tInp, ER))
                    Ym(j) = Val(PrelevaStringa(tInp, ER))
                    Mas(j) = Val(PrelevaStringa(tInp, ER))
                    Mro(j) = Val(PrelevaStringa(tInp, ER))
                    Call EcoDati(tEco, "'--- impalcato " & j, ER)
                    Call EcoDati(tEco,
                                 "'---   x0 = " & Xm(j) & "   y0 = " & Ym(j) & " Massa = " & Mas(j) & "   rho = " &
                                 Mro(j), ER)

                    ' A zero or negative mass or rho stops the reading; rho enters the rotational
                    ' mass as a square.
                    If Mas(j) <= 0 Or Mro(j) <= 0 Then
                        MsgBox("Esecuzione interrotta: Massa e rho devono essere maggiori di 0",
                               MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation,
                               "Errore durante lettura carichi schema spaziale")
                        ER = 1
                        Exit Sub
                    End If

                    MassaTot = MassaTot + Mas(j)

                Next j

                Dim k As String
                k = UCase(PrelevaStringa(tInp, ER))
                Call EcoDati(tEco, "'--- Direzione (o angolo) sisma = " & k, ER)
                ' "X" means 0 degrees, "Y" means 90, and anything else is read as an angle, so
                ' "30" gives 30.
                If (k = "X") Then
                    AngSisma = 0
                ElseIf (k = "Y") Then
                    AngSisma = 90
                Else
                    AngSisma = Val(k)
                End If

                Call InputSpettro(tInp, tEco, False, Spettro, ER)
                If ER = -1 Then Exit Sub

            Case 3

            Case 4
        End Select

    End Sub

    ''' <summary>
    ''' Reads one floor number per transom. Values outside 0..PSZ stop the reading with ER = 1, so 0
    ''' is the only value that leaves a transom untied.
    ''' </summary>
    Public Sub InputCorrispTravImp(ByRef tInp As Testo, ByRef tEco As Testo, ByVal KZ As Integer,
                                   ByVal PSZ As Integer, ByRef PI() As Integer, ByRef ER As Integer)

        Dim I As Short
        For I = 1 To KZ
            PI(I) = Val(PrelevaStringa(tInp, ER))

            Call EcoDati(tEco, "'--- traverso " & CStr(I) & " appartenente all'impalcato " & CStr(PI(I)), ER)

            ' controllo del numero d'ordine dell'impalcato
            If PI(I) < 0 Or PI(I) > PSZ Then
                MsgBox(
                    "Esecuzione interrotta: Il numero d'ordine " & Str(PI(I)) & "dell'impalcato corrispondente al traverso " &
                    Str(I) & " non è accettabile", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation,
                    "Errore durante il controllo dei dati")
                ER = 1
                Exit Sub
            End If
        Next I

    End Sub

    ''' <summary>
    ''' Reads NodFond pairs, each a node number followed by the column it supports.
    ''' </summary>
    Public Sub InputNodFond(ByRef tInp As Testo, ByRef tEco As Testo, ByVal NodFond As Integer, ByRef nodo() As Integer,
                            ByRef pil() As Integer, ByRef ER As Integer)

        Dim I As Integer
        For I = 1 To NodFond
            nodo(I) = Val(PrelevaStringa(tInp, ER))
            pil(I) = Val(PrelevaStringa(tInp, ER))

            Call EcoDati(tEco, "'--- il nodo " & Str(nodo(I)) & "è il piede del ritto N° " & Str(pil(I)), ER)
        Next I

    End Sub

    ''' <summary>
    ''' Only the count is read; the caller sizes the arrays afterwards.
    ''' </summary>
    Public Sub InputNumNodFond(ByRef tInp As Testo, ByRef tEco As Testo, ByRef NodFond As Integer, ByRef ER As Integer)

        NodFond = Val(PrelevaStringa(tInp, ER))
        Call EcoDati(tEco, "'--- nodi appartenenti al graticcio di fondazione: " & NodFond, ER)

    End Sub

    ''' <summary>
    ''' The frame count is read before the floor count.
    ''' </summary>
    Public Sub InputIndSpa1(ByRef tInp As Testo, ByRef tEco As Testo, ByRef TZ As Integer, ByRef PSZ As Integer,
                            ByRef ER As Integer)

        TZ = Val(PrelevaStringa(tInp, ER))
        PSZ = Val(PrelevaStringa(tInp, ER))

        Call EcoDati(tEco, "'--- numero di telai: " & TZ, ER)
        Call EcoDati(tEco, "'--- numero di impalcati: " & PSZ, ER)

    End Sub

    ''' <summary>
    ''' For inputs of version 3 or later the token is always the grid node count. For older ones, a
    ''' "G" or "R" token means the count is absent: PilZ becomes 0 and RigaCorr moves back by one so
    ''' the token is read again. Given the call order in LeggiDatiSpa, InputPosTelai then reads it
    ''' as the first frame type.
    ''' </summary>
    Public Sub InputIndSpa2(ByRef tInp As Testo, ByRef tEco As Testo, ByVal Vers As String, ByRef PilZ As Integer,
                            ByRef ER As Integer)

        Dim TS As String
        Dim IsPilGraf As Boolean

        TS = UCase(PrelevaStringa(tInp, ER))

        If Val(Vers) >= 3 Or (TS <> "G" And TS <> "R") Then
            IsPilGraf = True
        Else
            IsPilGraf = False
        End If

        If IsPilGraf = True Then
            PilZ = Val(TS)

            Call EcoDati(tEco, "'--- numero di nodi del graticcio di travi di fondazione " & PilZ, ER)

        Else
            PilZ = 0
            tInp.RigaCorr = tInp.RigaCorr - 1
        End If

    End Sub

    ''' <summary>
    ''' Reads, for each frame, the type letter (upper-cased), the origin, and a direction given as
    ''' "X" (0), "Y" (90) or an angle in degrees. The type is checked after the echo, so a rejected
    ''' frame still appears in the echo text.
    ''' </summary>
    Public Sub InputPosTelai(ByRef tInp As Testo, ByRef tEco As Testo, ByRef TZ As Integer, ByRef TelRet As Boolean,
                             ByRef TipoTel() As String, ByRef X0() As Double, ByRef Y0() As Double,
                             ByRef Alfa() As Double, ByRef ER As Integer)

        Dim I As Integer
        Dim K As String
        TelRet = False

        ' codice di blocco lettura posizione ed orientamento telai
        For I = 1 To TZ

            Call EcoDati(tEco, "'--- Telaio: " & I, ER)

            TipoTel(I) = UCase(PrelevaStringa(tInp, ER))
            X0(I) = Val(PrelevaStringa(tInp, ER))
            Y0(I) = Val(PrelevaStringa(tInp, ER))

            K = UCase(PrelevaStringa(tInp, ER))
            If (TipoTel(I) = "R") Then
                TelRet = True
            End If
            If K = "X" Then
                Alfa(I) = 0
            ElseIf K = "Y" Then
                Alfa(I) = 90
            Else
                Alfa(I) = Val(K)
            End If

            Call EcoDati(tEco,
                         "'---    Tipo: " & TipoTel(I) & "   x = " & X0(I) & "   y = " & Y0(I) &
                         "   Direzione (o angolo) = " & K, ER)

            If TipoTel(I) <> "G" And TipoTel(I) <> "R" Then
                MsgBox(
                    "Esecuzione interrotta: Il codice " & TipoTel(I) & " che identifica la tipologia del telaio " &
                    Str(I) &
                    " non è ammissibile", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation,
                    "Errore durante l'esecuzione del calcolo")
                ER = 1
                Exit Sub
            End If
        Next I

        ' fine codice blocco lettura posizione ed orientamento telai

    End Sub

    ''' <summary>
    ''' Puts into PilGr, whose PilZ slots use -1 to mark free ones, the columns of a frame's
    ''' foundation nodes that are not there yet. With PilZ = 4 and PilGr = (7, 9, -1, -1), F_pil =
    ''' (9, 12) leaves 9 alone and writes 12 into slot 3; a fifth distinct column would set ER = 1.
    ''' Without a grid nothing is done.
    ''' </summary>
    Public Sub InserisciNodiGraticcio(ByVal NodFond As Short, ByVal F_pil() As Integer, ByVal PilZ As Integer,
                                      ByRef PilGr() As Integer, ByRef ER As Integer)

        Dim I, J, UltimoPil As Short

        ' trasferimento dei nodi in fondazione dal telaio al graticcio

        ' se il graticcio di travi e' assente si salta tale operazione
        If PilZ = 0 Then Exit Sub

        J = Cerca(-1, PilGr)

        ' ciclo di inserimento nuovi nodi in PilGr
        If J = 0 Then UltimoPil = PilZ Else UltimoPil = J - 1
        ' UltimoPil is the last filled slot: PilZ when no -1 is left, otherwise the slot
        ' before the first -1.
        For I = 1 To NodFond
            ' J = posizione del nodo nella tabella d'appoggio
            J = Cerca(F_pil(I), PilGr)
            If J = 0 Then
                ' il nodo corrente non e' presente

                If UltimoPil < PilZ Then
                    UltimoPil = UltimoPil + 1
                    PilGr(UltimoPil) = F_pil(I)
                Else
                    MsgBox("Esecuzione interrotta: I pilastri appartenenti al graticcio sono più di quanto indicato",
                           MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Errore durante la lettura dati")
                    ER = 1
                    Exit Sub
                End If
            End If
        Next I

    End Sub

    ''' <summary>
    ''' Prints one row per floor, from the top down, with point of application, forces and moment;
    ''' the headings and format strings use kN in SI units and t otherwise.
    ''' </summary>
    Public Sub OutputForzeSpa(ByRef Txt As Testo, ByRef SistInt As Boolean, ByRef PSZ As Integer, ByRef Xm() As Double,
                              ByRef Ym() As Double, ByRef Fsx() As Double, ByRef Fsy() As Double, ByRef Msz() As Double)

        AggiungiRiga(Txt, "")
        AggiungiRiga(Txt, "")
        AggiungiRiga(Txt, "CARICHI AGENTI SULL'INSIEME SPAZIALE")
        AggiungiRiga(Txt, "")

        Dim Fis1, Fis2 As String
        Dim K As Integer

        Fis1 = "Impalcato   Xm (m)     Ym (m)     "

        If SistInt = True Then
            AggiungiRiga(Txt, Fis1 & "Fx (kN)    Fy (kN)    Mz (kNm)")
        Else
            AggiungiRiga(Txt, Fis1 & "Fx (t)     Fy (t)     Mz (tm)")
        End If

        AggiungiRiga(Txt, "")
        For K = PSZ To 1 Step -1
            Fis2 = "   ###     "
            Fis1 = NumFormat(Fis2, K) : Fis2 = "###.##     "
            Fis1 = Fis1 & NumFormat(Fis2, Xm(K)) : Fis2 = "###.##"
            Fis1 = Fis1 & NumFormat(Fis2, Ym(K))
            If SistInt = True Then
                Fis2 = "    #####.##   "
                Fis1 = Fis1 & NumFormat(Fis2, Fsx(K)) : Fis2 = "#####.##   "
                Fis1 = Fis1 & NumFormat(Fis2, Fsy(K))
                Fis2 = "######.##"
                AggiungiRiga(Txt, Fis1 & NumFormat(Fis2, Msz(K)))
            Else
                Fis2 = "   ####.###   "
                Fis1 = Fis1 & NumFormat(Fis2, Fsx(K)) : Fis2 = "####.##   "
                Fis1 = Fis1 & NumFormat(Fis2, Fsy(K))
                Fis2 = "#####.###"
                AggiungiRiga(Txt, Fis1 & NumFormat(Fis2, Msz(K)))
            End If
        Next K

    End Sub

    ''' <summary>
    ''' Appends the list of calculation assumptions. The axial-deformation sentence depends on both
    ''' TelRet and DefEst (callers pass DefEst Or a grid), and the settlement warning appears when
    ''' any frame has yielding supports or Winkler soil.
    ''' </summary>
    Public Sub OutputIpotesi(ByRef Txt As Testo, ByVal TelRet As Boolean, ByVal DefEst As Boolean, ByVal DefTag As Boolean,
                             ByVal TelVCed As Boolean, ByVal TelWnkl As Boolean, ByVal NoRotImp As Boolean)

        AggiungiRiga(Txt, "")
        AggiungiRiga(Txt, "")

        AggiungiRiga(Txt, "Il calcolo e' stato eseguito :")
        AggiungiRiga(Txt, "- trascurando l'interazione tra aste di telai distinti che incidono")
        AggiungiRiga(Txt, "  in uno stesso punto nodale")
        If (TelRet = True And DefEst = False) Then
            AggiungiRiga(Txt, "- trascurando la deformazione estensionale dei pilastri")
            AggiungiRiga(Txt, "  di telai a maglie rettangolari o trapezie")
        Else
            AggiungiRiga(Txt, "- tenendo conto della deformazione estensionale delle aste")
        End If
        If DefTag = True Then
            AggiungiRiga(Txt, "- tenendo conto della deformazione a taglio delle aste")
            If TelWnkl = True Then AggiungiRiga(Txt, "- trascurando la deformazione a taglio delle aste su suolo alla Winkler")
        Else
            AggiungiRiga(Txt, "- trascurando la deformazione a taglio delle aste")
        End If
        If NoRotImp = True Then
            AggiungiRiga(Txt, "- impedendo la rotazione degli impalcati")
        End If
        AggiungiRiga(Txt, "")
        AggiungiRiga(Txt, "Attenzione:")
        AggiungiRiga(Txt, "- l'effettivo sforzo normale in ciascun pilastro dello schema spaziale")
        AggiungiRiga(Txt, "  deve essere valutato  come somma  degli sforzi normali dei telai cui")
        AggiungiRiga(Txt, "  esso appartiene")

        If TelVCed = True Or TelWnkl = True Then
            AggiungiRiga(Txt, "- la correttezza dei risultati ottenuti  potrebbe essere inficiata  da")
            AggiungiRiga(Txt, "  cedimenti differenziali  dovuti alla presenza di  vincoli cedevoli o")
            AggiungiRiga(Txt, "  travi di fondazione")
        End If

        AggiungiRiga(Txt, "")
        AggiungiRiga(Txt, "")

    End Sub

    ''' <summary>
    ''' Prints each floor's mass position, mass and rho, from the top floor down.
    ''' </summary>
    Public Sub OutputMasseSpa(ByRef Txt As Testo, ByRef PSZ As Integer, ByRef Xm() As Double, ByRef Ym() As Double,
                              ByRef Mas() As Double, ByRef Mro() As Double)

        Dim K As Integer
        Dim Fis1, Fis2 As String

        AggiungiRiga(Txt, "")
        AggiungiRiga(Txt, "")

        AggiungiRiga(Txt, "MASSE DISPOSTE SUGLI IMPLACATI")

        AggiungiRiga(Txt, "")

        AggiungiRiga(Txt, "Impalcato   Xm (m)     Ym (m)      massa (t)     rho (m)")

        AggiungiRiga(Txt, "")
        For K = PSZ To 1 Step -1
            Fis2 = "   ###     "
            Fis1 = NumFormat(Fis2, K) : Fis2 = "###.##     "
            Fis1 = Fis1 & NumFormat(Fis2, Xm(K)) : Fis2 = "###.##"
            Fis1 = Fis1 & NumFormat(Fis2, Ym(K))
            Fis2 = "       ####.###      "
            Fis1 = Fis1 & NumFormat(Fis2, Mas(K))
            Fis2 = "###.##"
            AggiungiRiga(Txt, Fis1 & NumFormat(Fis2, Mro(K)))
        Next K

    End Sub

    ''' <summary>
    ''' Prints one row per frame with its type, origin and angle in degrees.
    ''' </summary>
    Public Sub OutputPosTelai(ByRef Txt As Testo, ByVal TZ As Integer, ByRef TipoTel() As String, ByRef X0() As Double,
                              ByRef Y0() As Double, ByRef Alfa() As Double)

        Dim Fis1, Fis2 As String
        Dim K As Integer

        AggiungiRiga(Txt, "DATI GEOMETRICI DELL'INSIEME SPAZIALE")
        AggiungiRiga(Txt, "")
        AggiungiRiga(Txt, "telaio   tipo    x (m)     y (m)   angolo (gradi)")
        AggiungiRiga(Txt, "")
        For K = 1 To TZ
            Fis2 = " ###       "
            Fis1 = NumFormat(Fis2, K) & TipoTel(K) : Fis2 = "   ###.##     "
            Fis1 = Fis1 & NumFormat(Fis2, X0(K)) : Fis2 = "###.##       "
            Fis1 = Fis1 & NumFormat(Fis2, Y0(K))
            Fis2 = "####.##"
            Fis1 = Fis1 & NumFormat(Fis2, Alfa(K))
            AggiungiRiga(Txt, Fis1)
        Next K

    End Sub

    ''' <summary>
    ''' When every transom is tied to a floor (Ntr = KZ), both absolute and relative displacements
    ''' are printed. Otherwise only tied transoms appear, with J counting down through SpAs because
    ''' SpAs is indexed in tied order: with KZ = 3, PI = (1, 0, 2) and Ntr = 2, transom 3 prints
    ''' SpAs(2), transom 2 is skipped and transom 1 prints SpAs(1). Values are multiplied by 1000
    ''' and shown as mm.
    ''' </summary>
    Public Sub OutputSpoOrizG(ByRef Txt As Testo, ByVal Ntr As Integer, ByVal KZ As Integer, ByVal PI() As Integer,
                              ByRef SpAs() As Double, ByRef SpRe() As Double)

        Dim Fis1, Fis2 As String
        Dim J, K As Integer

        AggiungiRiga(Txt, "")
        AggiungiRiga(Txt, "")
        AggiungiRiga(Txt, "SPOSTAMENTO ORIZZONTALE DEI TRAVERSI")
        AggiungiRiga(Txt, "")

        If Ntr = KZ Then
            AggiungiRiga(Txt, " traverso      spostamento      spostamento")
            AggiungiRiga(Txt, "              assoluto (mm)    relativo (mm)")
            AggiungiRiga(Txt, "")
            For K = KZ To 1 Step -1
                Fis2 = "   ##          "
                Fis1 = NumFormat(Fis2, K)
                Fis2 = "####.###         "
                Fis1 = Fis1 & NumFormat(Fis2, SpAs(K) * 1000)
                Fis2 = "####.###"
                AggiungiRiga(Txt, Fis1 & NumFormat(Fis2, SpRe(K) * 1000))
            Next K
        Else
            AggiungiRiga(Txt, " traverso      spostamento")
            AggiungiRiga(Txt, "                   (mm)")
            AggiungiRiga(Txt, "")
            J = Ntr
            For K = KZ To 1 Step -1
                If PI(K) > 0 Then
                    Fis2 = "   ##          "
                    Fis1 = NumFormat(Fis2, K)
                    Fis2 = "####.###         "
                    AggiungiRiga(Txt, Fis1 & NumFormat(Fis2, SpAs(J) * 1000))
                    J = J - 1
                End If
            Next K
        End If

    End Sub

    ''' <summary>
    ''' Prints x, y and rotation for each floor from the top down, reading the block layout of the
    ''' floor vector (K, K + PSZ, K + 2 PSZ) and scaling each value by 1000.
    ''' </summary>
    Public Sub OutputSpostSpa(ByRef Txt As Testo, ByRef PSZ As Integer, ByRef Rs() As Double)

        Dim Fis1, Fis2 As String
        Dim K As Integer

        AggiungiRiga(Txt, "")
        AggiungiRiga(Txt, "")
        AggiungiRiga(Txt, "COMPONENTI DI MOVIMENTO DEGLI IMPALCATI")
        AggiungiRiga(Txt, "")
        AggiungiRiga(Txt, "")
        AggiungiRiga(Txt, "Impalcato     Vx (mm)      Vy (mm)    rotaz.x1000")
        AggiungiRiga(Txt, "")
        For K = PSZ To 1 Step -1
            Fis2 = "   ##  "
            Fis1 = NumFormat(Fis2, K) : Fis2 = "     ####.###"
            Fis1 = Fis1 & NumFormat(Fis2, Rs(K) * 1000)

            Fis2 = "     ####.###"
            Fis1 = Fis1 & NumFormat(Fis2, Rs(K + PSZ) * 1000)

            Fis2 = "     ####.###"
            AggiungiRiga(Txt, Fis1 & NumFormat(Fis2, Rs(K + 2 * PSZ) * 1000))

        Next K

    End Sub

    ''' <summary>
    ''' Turns floor movements into one frame's lateral displacements and completes the frame
    ''' solution. Each floor-tied lateral unknown moves by ux cos + uy sin + rotation * Braccio, and
    ''' each grid unknown takes its entry after the 3 * PSZ floor entries. These go into R from
    ''' index 1, with Ra after them from Nlat + 1, and RisolveK2 with flag 2 fills the rest. Rt is
    ''' overwritten, so callers that pass Neta get the lateral displacements back in it.
    ''' </summary>
    Public Sub Spostamenti(ByVal PSZ As Integer, ByVal Ntr As Integer, ByVal Nlat As Integer, ByVal NZ As Integer,
                           ByVal SB As Integer, ByVal CorTrImp() As Integer,
                           ByVal CorNoGra() As Integer, ByVal Alfa As Double, ByVal X0 As Double, ByVal Y0 As Double,
                           ByVal KTT(,) As Double, ByVal KTA(,) As Double, ByVal KAA(,) As Double, ByVal Rs() As Double,
                           ByRef Rt() As Double, ByRef Ra() As Double, ByRef R() As Double,
                           ByRef SpAs() As Double, ByRef SpRe() As Double,
                           ByRef ErCod As Integer)

        Dim B, K, N1, N2, N3 As Short

        Dim AlfaR As Double = Alfa * Math.PI / 180
        Dim ct As Double = System.Math.Cos(AlfaR)
        Dim st As Double = System.Math.Sin(AlfaR)
        Dim Braccio As Double = X0 * st - Y0 * ct

        ' *** calcolo delle rotazioni nodali ***

        AzzeraVet(Rt)

        For K = 1 To Ntr
            N1 = CorTrImp(K) : N2 = N1 + PSZ : N3 = N2 + PSZ
            Rt(K) = Rs(N1) * ct + Rs(N2) * st + Rs(N3) * Braccio
        Next K

        For K = Ntr + 1 To Nlat
            B = CorNoGra(K - Ntr) + 3 * PSZ
            Rt(K) = Rs(B)
        Next K

        ' inserimento delle rotazioni nei vettori
        InserVet(Rt, R, 1, ErCod)

        InserVet(Ra, R, Nlat + 1, ErCod)

        Call RisolveK2(KTT, KTA, KAA, SB, 2, R, True, ErCod)

        For K = 1 To Ntr
            SpAs(K) = R(K)
            ' SpRe is the difference between the displacements of consecutive floor-tied transoms.
            SpRe(K) = R(K) - R(K - 1)
        Next K

    End Sub

    ''' <summary>
    ''' Fills SqF, sized afresh with three components per node. The first node of each floor-tied
    ''' transom gets its applied x force minus that transom's condensed lateral load, and each grid
    ''' node gets its second component minus its grid load. NI is walked as node lists ending in 0:
    ''' with NI = (4, 5, 0, 8, 9, 0), transom 1 starts at node 4 and transom 2 at node 8.
    ''' </summary>
    Public Sub Squilibri_1(ByVal IZ As Integer, ByVal KZ As Integer, ByVal NL As Integer, ByVal NG As Integer,
                           ByVal NI() As Integer,
                           ByVal PI() As Integer, ByVal F_nodo() As Integer, ByVal Rt() As Double,
                           ByRef F(,) As Double, ByRef SqF(,) As Double)

        Dim Ni_T, I, ID As Short
        Dim K As Short

        ReDim SqF(IZ, 3)

        ' *** calcolo dei residui dei nodi traslanti agenti sul traverso rigido ***

        Ni_T = 0

        ID = 0

        For K = 1 To KZ

            Ni_T = Ni_T + 1

            If PI(K) > 0 Then

                ID = ID + 1

                SqF(NI(Ni_T), 1) = F(NI(Ni_T), 1) - Rt(ID)

            End If

            ' The Do loop skips the remaining nodes of the transom and stops on its 0 separator.
            Do
                Ni_T = Ni_T + 1
            Loop While (NI(Ni_T) <> 0)

        Next K

        For I = NL + 1 To NG
            SqF(F_nodo(I - NL), 2) = F(F_nodo(I - NL), 2) - Rt(I)
        Next I

    End Sub

    ''' <summary>
    ''' Multiplies KTT by the lateral displacements to get the lateral forces Ri. It adds them to
    ''' the x force of each floor-tied transom's first node and to the second component of the grid
    ''' nodes, then sums the x forces of all nodes of each tied transom into Forza: node values of 3
    ''' (after the addition) and 1 give Forza = 4. ID starts at 0, as every Visual Basic local does.
    ''' </summary>
    Public Sub Squilibri_2(ByVal KZ As Integer, ByVal NL As Integer, ByVal NG As Integer, ByVal NI() As Integer,
                           ByVal PI() As Integer, ByVal F_nodo() As Integer, ByVal Rt() As Double,
                           ByVal KTT(,) As Double,
                           ByRef F(,) As Double, ByRef Forza() As Double, ByRef ErCod As Integer)

        Dim K, Ni_T, ID, I As Short

        Dim Ri(NG) As Double
        ReDim Forza(NG)

        Call ProdottoMatVet(KTT, Rt, Ri, ErCod)

        Ni_T = 0
        For K = 1 To KZ
            Ni_T = Ni_T + 1
            If PI(K) > 0 Then
                ID = ID + 1
                F(NI(Ni_T), 1) = F(NI(Ni_T), 1) + Ri(ID)
                Forza(ID) = F(NI(Ni_T), 1)
            End If

            Do
                Ni_T = Ni_T + 1
                If (PI(K) > 0 And NI(Ni_T) <> 0) Then Forza(ID) = Forza(ID) + F(NI(Ni_T), 1)
            Loop While (NI(Ni_T) <> 0)
        Next K

        For I = NL + 1 To NG
            F(F_nodo(I - NL), 2) = F(F_nodo(I - NL), 2) + Ri(I)
        Next I

    End Sub

    ''' <summary>
    ''' Prints one general frame's results for one case. TelWnkl and TelVced are only ever set to
    ''' True here, so the caller's flags end up True if any printed frame has Winkler bars or
    ''' yielding supports. Transom displacements always print; nodal and bar results print only when
    ''' some end value exceeds the negligibility threshold, and the storey stiffness table only with
    ''' Info.CalcRig.
    ''' </summary>
    Public Sub StampaRisultTelG(ByRef Txt As Testo, ByVal TipoTel As String, ByVal TelG As TelaioGen,
                                ByVal RG As RisultatiGen,
                                ByRef TelWnkl As Boolean, ByRef TelVced As Boolean, ByVal InvMod As Boolean)

        ' stampa dei risultati tipo G
        Dim N, T, ID As Short
        Dim ValTrasc As Boolean

        N = TelG.Nodi : T = TelG.Aste : ID = TelG.Traversi
        If TelG.Wnkl = True Then TelWnkl = True
        If TelG.VCed = True Then TelVced = True

        Call CarSollTrascur(Info.SistInt, T, RG.N1, RG.V1, RG.M1, RG.N2, RG.V2, RG.M2, ValTrasc)

        Call OutputSpoOrizG(Txt, TelG.Ntr, ID, TelG.PI, RG.SpAs, RG.SpRe)

        If ValTrasc = True Then

            ' i valori delle caratteristiche della sollecitazione
            ' sono trascurabili

            AggiungiRiga(Txt, "")
            AggiungiRiga(Txt,
                         "I valori delle caratteristiche della sollecitazione sono trascurabili")

        Else

            OutputRisGen(Txt, Info.SistInt, N, T,
                         ID, TelG.Carp, TelG.SA, DomRes.nDom, TelG.Nlat, TelG.V, TelG.KV, TelG.NI, TelG.PI, TelG.N,
                         RG.R, RG.vx, RG.vy, RG.rot,
                         RG.M1, RG.M2, RG.V1, RG.V2, RG.N1, RG.N2, RG.M1chk, RG.M2chk, RG.V1chk, RG.V2chk, RG.N1chk,
                         RG.N2chk,
                         RG.AzSquil, RG.AzVel, RG.AzVfix, InvMod)

            If Info.CalcRig = True Then
                OutputRigidezze(Txt, TelG.Nlat, RG.ForPia, RG.R)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Does the same for a rectangular-mesh frame, running the negligibility test on its own
    ''' members. CarForTraver is True only when there is one transom per storey (PZ = ID) and every
    ''' transom is tied to a floor; OutputSpoOriz receives it.
    ''' </summary>
    Public Sub StampaRisultTelR(ByRef Txt As Testo, ByVal TipoTel As String, ByVal TelG As TelaioGen,
                                ByVal RG As RisultatiGen, ByVal TelR As TelaioRet,
                                ByVal RR As RisultatiRet, ByRef TelWnkl As Boolean, ByRef TelVced As Boolean)

        ' stampa dei risultati del telaio a maglie rettangolari
        Dim N, T, NZ, PZ, ID, IT As Short
        Dim ValTrasc As Boolean, CarForTraver As Boolean

        N = TelG.Nodi : T = TelG.Aste : NZ = TelR.Pilastri : PZ = TelR.Piani
        ID = TelG.Traversi

        If TelR.Wnkl = True Then TelWnkl = True

        Call CarSollTrascurRett(Info.SistInt, NZ, PZ, TelR.Wnkl, TelR.NP, TelR.NB, TelR.NR,
                                TelR.NF, SezCorr.A, SezCorr.I, RR.MS, RR.MD,
                                RR.VS, RR.VD, RR.MP, RR.MT, RR.VR, RR.SN,
                                RR.MFS, RR.MFD, RR.VFS, RR.VFD, ValTrasc)

        If PZ = ID Then
            CarForTraver = True
        Else
            CarForTraver = False
        End If
        ' controllo che tutti i traversi siano caricati
        For IT = 1 To ID
            If TelG.PI(IT) = 0 Then CarForTraver = False
        Next IT

        Call OutputSpoOriz(Txt, CarForTraver, ID, RR.SpAs, RR.SpRe)

        If ValTrasc = True Then

            ' i valori delle caratteristiche della sollecitazione
            ' sono trascurabili

            AggiungiRiga(Txt, "")
            AggiungiRiga(Txt, "I valori delle caratteristiche della sollecitazione sono trascurabili")

        Else
            OutputRisRet(Txt, Info.SistInt, 0, NZ, PZ, DomRes.nDom, TelR.Wnkl, TelR.NP,
                         TelR.NB, TelR.NR, TelR.NF, SezCorr.A, SezCorr.I, RR.vy, RR.rot,
                         RR.MS, RR.MD, RR.VS, RR.VD, RR.MP, RR.MT, RR.VR,
                         RR.SN, RR.MFS, RR.MFD, RR.VFS, RR.VFD,
                         RR.MSchk, RR.MDchk, RR.VSchk, RR.VDchk, RR.MPchk, RR.MTchk, RR.VRchk, RR.SNchk, N, ID,
                         TelG.Nlat, TelG.V, TelG.N)

            Call OutputSquilRet(Txt, Info.SistInt, TelR.Wnkl, NZ, PZ, TelR.NP, RR.SqF, RR.SqTrav, N, ID,
                                TelG.Nlat, TelG.V, TelG.N)

            ' gestione delle rigidezze (determinate come effetto di un'unità di forza)
            If Info.CalcRig = True Then
                OutputRigidezze(Txt, TelG.Nlat, RG.ForPia, RG.R)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Prints one case's loads. For static cases these are the floor loads and, when ICT = 1, the
    ''' loads of each frame whose QN + QA is positive, in general or rectangular form; for modal
    ''' cases they are the floor masses, the earthquake angle and the spectrum.
    ''' </summary>
    Public Sub StampaCarSpaLin(ByRef TxtOut As Testo, ByVal Info As InformazioniPerEsecuzione,
                               ByVal SezCorr As Sezioni, ByVal Car As Short, ByVal TelS As TelaioSpa,
                               ByVal CarS As CarSpa)

        Dim J As Integer
        Dim C1 As CarGen
        Dim C1r As CarRet
        Dim TelG As TelaioGen
        Dim TelR As TelaioRet

        ' elaborazione dei carichi letti
        If CarS.TipoAna = 1 Then

            ' output dei carichi sull'insieme spaziale
            If CarS.ICS = 1 Then Call OutputForzeSpa(TxtOut, Info.SistInt, TelS.PSZ, CarS.Xm, CarS.Ym,
                                                     CarS.Fsx, CarS.Fsy, CarS.Msz)

            If CarS.ICT = 1 Then
                ' output dei carichi sugli schemi piani
                For J = 1 To TelS.TZ

                    TelG = TelS.TelG(J)
                    C1 = TelG.Car(Car)
                    ' A positive QN + QA is the test for a frame having loads to print.
                    If C1.QN + C1.QA > 0 Then
                        AggiungiRiga(TxtOut, "")
                        AggiungiRiga(TxtOut, "")
                        AggiungiRiga(TxtOut, "")
                        AggiungiRiga(TxtOut, "TELAIO N. " & J & " - schema di carico n. " & Car)

                        Select Case TelS.TipoTel(J)

                            Case "G"
                                AggiungiRiga(TxtOut, "")
                                AggiungiRiga(TxtOut, "")
                                OutputCarGen(
                                    TxtOut, Info.SistInt, TelG.Nodi, TelG.Aste, C1.QN, C1.QAf, C1.QA, C1.F,
                                    C1.Fast, C1.P)

                            Case "R"

                                TelR = TelS.TelR(J)
                                C1r = TelR.Car(Car)
                                OutputCarRet(TxtOut, Info.SistInt, TelR.Wnkl,
                                             C1r.IVert, C1r.IMom, C1r.INod, C1r.IOriz,
                                             TelR.Piani, TelR.Pilastri, TelG.Traversi,
                                             TelR.NP, TelG.V, TelR.NB, TelR.NF, SezCorr.A, SezCorr.I,
                                             C1r.Q, C1r.QF, C1r.MN, C1r.MNF, C1r.FYN, C1r.FYF, C1r.FX)

                        End Select

                    End If

                Next J

            End If

        ElseIf CarS.TipoAna = 2 Then
            AggiungiRiga(TxtOut, "")
            AggiungiRiga(TxtOut, "ANALISI MODALE")
            Call OutputMasseSpa(TxtOut, TelS.PSZ, CarS.Xm, CarS.Ym, CarS.Mas, CarS.Mro)
            AggiungiRiga(TxtOut, "")
            AggiungiRiga(TxtOut, "")
            AggiungiRiga(TxtOut, NumFormat("Angolo sisma =### gradi", CarS.AngSisma))

            Call OutputSpettro(TxtOut, CarS.Spettro)

        End If

    End Sub

    ''' <summary>
    ''' Prints the model description: header, frame positions, whether a grid exists, sections,
    ''' materials (the single pair of moduli when there is no table), domains when any exist, then
    ''' each frame's geometry and its transom-to-floor table.
    ''' </summary>
    Public Sub StampaGeomSpa(ByRef TxtOut As Testo, ByVal Info As InformazioniPerEsecuzione,
                             ByVal TelS As TelaioSpa, ByVal MatCorr As Materiali,
                             ByVal SezCorr As Sezioni, ByVal DomRes As DominiResistenza)
        Dim J, K As Integer
        Dim TelG As TelaioGen
        Dim TelR As TelaioRet

        Call OutputIntestaz(TxtOut, "TELSPA " & VersioneProgramma, Info.FI, TelS.Intest)

        Call OutputPosTelai(TxtOut, TelS.TZ, TelS.TipoTel, TelS.X0, TelS.Y0, TelS.Alfa)
        AggiungiRiga(TxtOut, "")

        If TelS.PilZ > 0 Then
            AggiungiRiga(TxtOut, "E' presente un graticcio di travi di fondazione che consta di" & TelS.PilZ & "nodi")
        Else
            AggiungiRiga(TxtOut, "Non è presente il graticcio di travi di fondazione")
        End If

        Call OutputTabSez(TxtOut, Info.DefTag, SezCorr.NumSez, SezCorr.FS, SezCorr.B, SezCorr.H, SezCorr.A,
                          SezCorr.AT, SezCorr.I, SezCorr.Sigla, SezCorr.Mat)

        If MatCorr.NumMat = 0 Then
            Call OutputModElast(TxtOut, Info.SistInt, Info.DefTag, MatCorr.E(1), MatCorr.G(1))
        Else
            Call OutputMateriali(TxtOut, Info.SistInt, MatCorr.NumMat, MatCorr.E, MatCorr.G, MatCorr.Ni)
        End If
        If DomRes.nDom > 0 Then
            Call OutputDomini(TxtOut, DomRes.nDom, DomRes.DatiR)
        End If

        ' stampa della geometria dei singoli telai
        For J = 1 To TelS.TZ
            AggiungiRiga(TxtOut, "")
            AggiungiRiga(TxtOut, "")
            AggiungiRiga(TxtOut, "")
            AggiungiRiga(TxtOut, "TELAIO N." & J)
            AggiungiRiga(TxtOut, "")
            TelG = TelS.TelG(J)
            Select Case TelS.TipoTel(J)
                Case "G"
                    OutputNodiGen(TxtOut, TelG.Nodi, TelG.X, TelG.Y, TelG.V, TelG.VCed, TelG.KV, TelG.Ntr, TelG.N, TelG.Carp, TelG.SN)
                    OutputAsteGen(TxtOut,
                                  Info.SistInt,
                                  Info.DefTag, TelG.Wnkl, TelG.TraRig, TelG.MolRot, TelG.Aste, TelG.NT, TelG.TipoAsta, TelG.Estr,
                                  SezCorr.FS, SezCorr.B, SezCorr.H, SezCorr.A, SezCorr.AT, SezCorr.I, SezCorr.Sigla,
                                  SezCorr.Mat,
                                  TelG.B, TelG.K, TelG.TrRig, TelG.KrMol, TelG.Carp, TelG.SA, DomRes.nDom, TelG.Dom)
                Case "R"
                    TelR = TelS.TelR(J)
                    Call OutputPiani(TxtOut, TelR.AltVar, TelR.Piani, TelR.Pilastri, TelR.NP, TelR.HI, TelR.H)
                    Call OutputAsteRet(TxtOut, Info.SistInt, TelR.Piani, TelR.Pilastri, TelR.Wnkl, TelR.TraRig, TelR.NP,
                                       TelR.DL, TelR.NB, TelR.NR, TelR.NF, TelR.BF, TelR.KF, TelR.TrRigTra,
                                       TelR.TrRigPil, TelR.TrRigFon, SezCorr.FS, SezCorr.B, SezCorr.H,
                                       SezCorr.I, SezCorr.Mat, DomRes.nDom,
                                       TelR.DomB, TelR.DomR)
            End Select

            ' stampa corrispondenza traverso impalcato
            AggiungiRiga(TxtOut, "")
            AggiungiRiga(TxtOut, "")
            AggiungiRiga(TxtOut, "")

            AggiungiRiga(TxtOut, "CORRISPONDENZA TRA TRAVERSI ED IMPALCATI")
            AggiungiRiga(TxtOut, "")

            AggiungiRiga(TxtOut, "traverso       impalcato")
            ' Transoms are listed from the top one down, each with the floor it is tied to, or 0.
            For K = TelG.Traversi To 1 Step -1
                AggiungiRiga(TxtOut, NumFormat("  ###            ", K) & NumFormat("###", TelG.PI(K)))
            Next K
        Next J

    End Sub

    ''' <summary>
    ''' Rebuilds the whole report after the calculation: first the geometry, then, per case, the
    ''' loads followed by either static or modal results. Static results are the floor movements,
    ''' each frame, the column table and the assumptions. Modal results are each mode's floor forces
    ''' and movements, the combination method, each frame per mode plus its envelope, the column
    ''' table and the assumptions. WnkTempMod and VCedTempMod are never reset between cases, so they
    ''' accumulate over all modal cases printed.
    ''' </summary>
    Public Sub StampaSpa(ByRef TxtOut As Testo, ByVal TelS As TelaioSpa)

        InpOut.ResetTesto(TxtOut)
        Dim C, J, M, I As Short
        Dim NuMod As Integer
        Dim PSZ As Integer
        Dim SovrRr As RisultatiGen
        Dim Ris As RisultatiRet
        Dim CarS As CarSpa
        Dim RisS As RisultatiSpa
        Dim FModS As FormaModaleSpa
        Dim WnkTempMod, VCedTempMod As Boolean
        Dim PrimaRigaVirtuale As Short
        Dim Vuoto1, Vuoto2, Vuoto3 As Double

        PSZ = TelS.PSZ
        Call StampaGeomSpa(TxtOut, Info, TelS, MatCorr, SezCorr, DomRes)

        For C = 1 To TelS.nCar

            ' richiamo routine di stampa dei carichi
            Call StampaCarIntest(TxtOut, TelS.IntestCar(C), TelS.Car(C).TipoAna, C)
            Call StampaCarSpaLin(TxtOut, Info, SezCorr, C, TelS, TelS.Car(C))

            CarS = TelS.Car(C)
            RisS = TelS.Ris(C)

            If CarS.TipoAna = 1 And (CarS.ICS = 1 Or CarS.ICT = 1) Then

                AggiungiRiga(TxtOut, "")
                AggiungiRiga(TxtOut, "")
                AggiungiRiga(TxtOut, "RISULTATI")

                Call OutputSpostSpa(TxtOut, TelS.PSZ, RisS.Rs)

                Dim WnkTemp As Boolean
                Dim VCedTemp As Boolean
                WnkTemp = False : VCedTemp = False
                For J = 1 To TelS.TZ
                    TelG = TelS.TelG(J) : TelR = TelS.TelR(J)
                    SovrRr = TelG.Ris(C)
                    AggiungiRiga(TxtOut, "")
                    AggiungiRiga(TxtOut, "")
                    AggiungiRiga(TxtOut, "")
                    AggiungiRiga(TxtOut, "TELAIO N. " & J)
                    If TelS.TipoTel(J) = "G" Then

                        StampaRisultTelG(TxtOut, TelS.TipoTel(J), TelG, SovrRr, WnkTemp, VCedTemp, False)

                    ElseIf TelS.TipoTel(J) = "R" Then

                        Ris = TelR.Ris(C)
                        StampaRisultTelR(TxtOut, TelS.TipoTel(J), TelG, SovrRr, TelR, Ris, WnkTemp, VCedTemp)

                    End If
                Next J
                ' output delle tabelle dei pilastri
                Call StampaTabPil(TxtOut, Info.SistInt, TelS.nPilSpa, TelS.PSZ, TelS.NumerPil, TelS.SeqPil, TelS.TabPil(C))
                Call OutputIpotesi(TxtOut, TelS.ExistRet, Info.DefEst Or TelS.PilZ > 0, Info.DefTag, VCedTemp, WnkTemp,
                                   Info.NoRotImp)
            ElseIf CarS.TipoAna = 2 Then

                FModS = TelS.FMod(C)

                ' These arrays hold one mode's floor forces and movements, the movements in the
                ' same three-block layout as the floor vector.
                Dim Forz_X(PSZ), Forz_Y(PSZ), MomZ(PSZ), Movim(3 * PSZ) As Double

                For M = 1 To CarS.nMod

                    NuMod = M
                    OutputModi3D(TxtOut, Info.SistInt, PSZ, NuMod, FModS.EigVal, FModS.EigVet, FModS.T, FModS.Beta,
                                 FModS.Part, FModS.MasMod,
                                 Vuoto1, Vuoto2, Vuoto3)
                    ' M is reassigned from NuMod after the call, so any change OutputModi3D makes
                    ' to NuMod moves the loop counter.
                    M = NuMod
                    AggiungiRiga(TxtOut, "")

                    For I = 1 To PSZ
                        Forz_X(I) = FModS.Fsx(I, M) : Forz_Y(I) = FModS.Fsy(I, M)
                        MomZ(I) = FModS.Msz(I, M)
                        Movim(I) = FModS.Rs(I, M)
                        Movim(I + PSZ) = FModS.Rs(I + PSZ, M)
                        Movim(I + 2 * PSZ) = FModS.Rs(I + 2 * PSZ, M)
                    Next I

                    Call OutputForzeSpa(TxtOut, Info.SistInt, PSZ, CarS.Xm, CarS.Ym, Forz_X, Forz_Y, MomZ)
                    Call OutputSpostSpa(TxtOut, PSZ, Movim)

                Next M

                AggiungiRiga(TxtOut, "")

                ' inizio porzione codice coefficienti CQC
                If Info.SovrCQC = False Then
                    AggiungiRiga(TxtOut, "Sovrapposizione modale effettuata col metodo SRSS")
                Else
                    Call OutputCoeffCQC(TxtOut, CarS.nMod, FModS.Omega, FModS.zita, FModS.Rgrec)
                End If
                ' fine porzione codice coefficienti CQC

                ' inizio output sollecitazioni sui singoli telai
                For J = 1 To TelS.TZ
                    TelG = TelS.TelG(J) : TelR = TelS.TelR(J)

                    For M = 1 To CarS.nMod

                        SovrRr = TelG.FMod(C).RMod(M)
                        AggiungiRiga(TxtOut, "")
                        AggiungiRiga(TxtOut, "")
                        AggiungiRiga(TxtOut, "")
                        AggiungiRiga(TxtOut, "TELAIO N. " & J & " - modo n." & M)

                        ' Modes whose modal mass is below Info.OutMod * 100 are still used in the
                        ' combination but are not printed.
                        If TelS.FMod(C).MasMod(M) < Info.OutMod * 100 Then
                            AggiungiRiga(TxtOut, "")
                            AggiungiRiga(TxtOut,
                                         "Spostamenti e caratteristiche di sollecitazione presi in considerazione ma non stampati")
                        Else

                            If TelS.TipoTel(J) = "G" Then
                                StampaRisultTelG(TxtOut, TelS.TipoTel(J), TelG, SovrRr, WnkTempMod, VCedTempMod,
                                                 False)
                            ElseIf TelS.TipoTel(J) = "R" Then
                                Ris = TelR.FMod(C).Rmod(M)
                                StampaRisultTelR(TxtOut, TelS.TipoTel(J), TelG, SovrRr, TelR, Ris, WnkTempMod, VCedTempMod)
                            End If
                        End If

                    Next M
                    SovrRr = TelG.Ris(C)
                    Ris = TelR.Ris(C)

                    AggiungiRiga(TxtOut, "")
                    AggiungiRiga(TxtOut, "")
                    AggiungiRiga(TxtOut, "")
                    AggiungiRiga(TxtOut, "TELAIO N. " & J & " - inviluppo dei modi")

                    If TelS.TipoTel(J) = "G" Then
                        ' Inizio marks where the envelope's lines start, so the search below looks
                        ' only at the lines it added.
                        Dim Inizio As Integer = TxtOut.NumRighe
                        StampaRisultTelG(TxtOut, TelS.TipoTel(J), TelG, SovrRr, WnkTempMod, VCedTempMod, True)
                        ' rimozione delle azioni sui vincoli mutui dall'inviluppo
                        Dim i2 As Short
                        Dim fTrovato As Boolean = False
                        ' The heading is searched only among the lines of this envelope. The block
                        ' runs from the two blank lines before it to the storey stiffness table
                        ' (-calcrig), which is kept, or to the end.
                        For i2 = TxtOut.NumRighe To Inizio + 1 Step -1
                            ' 24 is the length of the heading "AZIONI SUI VINCOLI MUTUI".
                            If Left(TxtOut.a(i2), 24) = "AZIONI SUI VINCOLI MUTUI" Then
                                fTrovato = True
                                PrimaRigaVirtuale = i2
                                Exit For
                            End If
                        Next
                        If fTrovato = True Then
                            ' Fine is the index of the stiffness heading at or after the removed
                            ' heading. The tail is copied from one line before it to the end of
                            ' the array, or is empty when that heading is absent.
                            Dim Fine As Integer = Array.IndexOf(TxtOut.a, "Rigidezza del telaio a ciascun piano", PrimaRigaVirtuale)
                            Dim Resto As String() = If(Fine > 0, TxtOut.a.Skip(Fine - 1).ToArray(), {})
                            TxtOut.NumRighe = PrimaRigaVirtuale - 3 ' due righe vuote
                            ReDim Preserve TxtOut.a(TxtOut.NumRighe)
                            For Each Riga As String In Resto : AggiungiRiga(TxtOut, Riga) : Next
                        End If
                    ElseIf TelS.TipoTel(J) = "R" Then
                        StampaRisultTelR(TxtOut, TelS.TipoTel(J), TelG, SovrRr, TelR, Ris, WnkTempMod, VCedTempMod)
                    End If

                Next J

                ' output delle tabelle dei pilastri
                Call StampaTabPil(TxtOut, Info.SistInt, TelS.nPilSpa, TelS.PSZ, TelS.NumerPil, TelS.SeqPil, TelS.TabPil(C))
                Call OutputIpotesi(TxtOut, TelS.ExistRet, Info.DefEst Or TelS.PilZ > 0, Info.DefTag, VCedTempMod, WnkTempMod,
                                   Info.NoRotImp)

            End If

        Next C
    End Sub

    ''' <summary>
    ''' Prints one case's column table by walking the linked list from SeqPil(0), so columns appear
    ''' in increasing number. For each column, every floor from the top down gives a "testa" row
    ''' (MT, VT, NT) and a "piede" row (MP, VP, NP), in kNm and kN for SI units or tm and t
    ''' otherwise.
    ''' </summary>
    Public Sub StampaTabPil(ByRef Txt As Testo, ByVal SistInt As Boolean, ByVal nPilSpa As Integer,
                            ByVal PSZ As Integer, ByRef NumerPil() As Integer, ByRef SeqPil() As Integer,
                            ByRef TabPil As CarSollPil)

        ' esegue la stampa della tabella riassuntiva dei risultati a livello di pilastro
        Dim I, J, JJ As Integer
        Dim Val1 As String
        Dim Fis2, UdM1, UdM2 As String

        If SistInt Then
            Fis2 = "  #######.##"
            UdM1 = "(kNm)" : UdM2 = "(kN) "
        Else
            Fis2 = "  ######.###"
            UdM1 = "(tm) " : UdM2 = "(t)  "
        End If

        AggiungiRiga(Txt, "")
        AggiungiRiga(Txt, "")
        AggiungiRiga(Txt, "")
        AggiungiRiga(Txt, "TABELLA DEI PILASTRI DEL TELAIO SPAZIALE")
        AggiungiRiga(Txt, "")
        Val1 = " pilastro    ordine              Mx " & UdM1 & "    My " & UdM1 & "     " &
               "Vx " & UdM2 & "    Vy " & UdM2 & "     N " & UdM2
        AggiungiRiga(Txt, Val1)
        AggiungiRiga(Txt, "")

        JJ = 0
        For I = 1 To nPilSpa
            ' JJ follows the list: with the 3, 5, 7 example of AggiungiPil_inTab it takes the
            ' indices 2, 1 and 3.
            JJ = SeqPil(JJ)
            For J = PSZ To 1 Step -1
                Val1 = FormatPlus(" #####    ", NumerPil(JJ), "", "", "", "", "", "", "") &
                       FormatPlus("   ####   ", J, "", "", "", "", "", "", "") & "  testa  "
                Val1 = Val1 &
                       FormatPlus(Fis2, TabPil.MTx(JJ, J), TabPil.MTy(JJ, J), TabPil.VTx(JJ, J),
                                  TabPil.VTy(JJ, J), TabPil.NT(JJ, J),
                                  "", "", "")
                AggiungiRiga(Txt, Val1)
                Val1 = FormatPlus(" #####    ", NumerPil(JJ), "", "", "", "", "", "", "") &
                       "            piede  "
                Val1 = Val1 &
                       FormatPlus(Fis2, TabPil.MPx(JJ, J), TabPil.MPy(JJ, J), TabPil.VPx(JJ, J),
                                  TabPil.VPy(JJ, J), TabPil.NP(JJ, J),
                                  "", "", "")
                AggiungiRiga(Txt, Val1)

            Next J
            AggiungiRiga(Txt, "")
        Next I

    End Sub

End Module
