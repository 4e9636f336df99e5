' Builds fixed-width text tables of analysis results and appends them row by row to Testo buffers
' through AggiungiRiga. Each routine can first write a header row, then writes one or more
' labelled rows per element, with one 12-character cell per load case or per pushover step. When
' Tel is 0 the leading frame column is blank; otherwise the rows carry the frame number Tel.
' Pillars, levels and beams are written from the highest index down, while nodes run upward. The
' pushover variants take an array of buffers and fill Txt(ip) for each analysis ip.
Partial Module ProCom

    ''' <summary>
    ''' Writes four rows for each pillar and floor: Msup, Minf, V and N, read from MT, MP, VR and SN
    ''' of every load case. With Intest false no header is written, so the rows are simply appended
    ''' after whatever Txt already holds.
    ''' </summary>
    Sub OutputExcel_Pilastri(ByRef Txt As Testo, ByVal Intest As Boolean, ByVal Tel As Short, ByVal TelR As TelaioRet, ByVal SezCorr As Sezioni)

        Dim NumPil As Short = TelR.Pilastri
        Dim Piani As Short = TelR.Piani
        Dim NCond As Short = TelR.nCar
        Dim A As Short
        Dim B, C, D, E, F As String
        Dim Pilast, Piano, NPil, NSez As Short

        If Intest Then
            ' The frame cell is 12 characters either way, so header and data columns line up
            ' whether or not a frame number is printed.
            If Tel = 0 Then E = "            " Else E = "      Telaio"
            E &= "    Pilastro                   Piano            "
            For A = 1 To NCond : E &= NumFormat("  CondCar ##", A) : Next
            AggiungiRiga(Txt, E)
        End If
        For Pilast = 1 To NumPil
            ' NP turns the position Pilast into the pillar number that is printed, and NR gives
            ' the section used at that pillar and floor.
            NPil = TelR.NP(Pilast)
            ' Floors run from Piani down to 1, so each pillar's top floor comes first.
            For Piano = Piani To 1 Step -1
                NSez = TelR.NR(Pilast, Piano)
                ' A pillar segment whose section SezioneNulla flags for SezCorr.A and SezCorr.I
                ' writes no rows at all, not even blank ones.
                If Not SezioneNulla(NSez, SezCorr.A, SezCorr.I) Then
                    If Tel = 0 Then E = "            " Else E = NumFormat("         ###", Tel)
                    ' The four rows share the frame and pillar prefix, and the row label sits
                    ' inside the floor format. For example, NP(Pilast) = 7 and Piano = 3 give rows
                    ' for pillar 7, floor 3, labelled Msup, Minf, V and N.
                    B = E & NumFormat("         ###", NPil) & NumFormat("                     ###        Msup", Piano)
                    C = E & NumFormat("         ###", NPil) & NumFormat("                     ###        Minf", Piano)
                    D = E & NumFormat("         ###", NPil) & NumFormat("                     ###           V", Piano)
                    F = E & NumFormat("         ###", NPil) & NumFormat("                     ###           N", Piano)
                    ' Cells follow load cases 1 to NCond, the same order as the CondCar header
                    ' columns.
                    For A = 1 To NCond
                        B &= NumFormat("  ######.###", TelR.Ris(A).MT(Pilast, Piano))
                        C &= NumFormat("  ######.###", TelR.Ris(A).MP(Pilast, Piano))
                        D &= NumFormat("  ######.###", TelR.Ris(A).VR(Pilast, Piano))
                        F &= NumFormat("  ######.###", TelR.Ris(A).SN(Pilast, Piano))
                    Next
                    AggiungiRiga(Txt, B)
                    AggiungiRiga(Txt, C)
                    AggiungiRiga(Txt, D)
                    AggiungiRiga(Txt, F)
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Writes one Rigid row per pillar and floor with the RigTrasl value of each load case,
    ''' skipping segments in the same way as OutputExcel_Pilastri.
    ''' </summary>
    Sub OutputExcel_Rigidezze(ByRef Txt As Testo, ByVal Intest As Boolean, ByVal Tel As Short, ByVal TelR As TelaioRet, ByVal SezCorr As Sezioni)

        Dim NumPil As Short = TelR.Pilastri
        Dim Piani As Short = TelR.Piani
        Dim NCond As Short = TelR.nCar
        Dim A As Short
        Dim B, C As String
        Dim Pilast, Piano, NPil, NSez As Short

        If Intest Then
            If Tel = 0 Then C = "            " Else C = "      Telaio"
            C &= "    Pilastro                   Piano            "
            For A = 1 To NCond : C &= NumFormat("  CondCar ##", A) : Next
            AggiungiRiga(Txt, C)
        End If
        For Pilast = 1 To NumPil
            NPil = TelR.NP(Pilast)
            For Piano = Piani To 1 Step -1
                NSez = TelR.NR(Pilast, Piano)
                If Not SezioneNulla(NSez, SezCorr.A, SezCorr.I) Then
                    If Tel = 0 Then C = "            " Else C = NumFormat("         ###", Tel)
                    B = C & NumFormat("         ###", NPil) & NumFormat("                     ###       Rigid", Piano)
                    For A = 1 To NCond
                        ' A zero stiffness prints as a blank cell of the same width, so in the
                        ' output a zero cannot be told apart from an absent value.
                        If TelR.Ris(A).RigTrasl(Pilast, Piano) <> 0 Then
                            B &= NumFormat("  ######.###", TelR.Ris(A).RigTrasl(Pilast, Piano))
                        Else
                            B &= "            "
                        End If
                    Next
                    AggiungiRiga(Txt, B)
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Writes the displacement table for the Spa frame: three rows (Vx, Vy, Rot) per level for
    ''' non-modal cases, then for each mode a period row, a modal-mass row and three rows per level
    ''' of modal values.
    ''' </summary>
    Sub OutputExcel_SpoImp(ByRef Txt As Testo, ByVal TelS As TelaioSpa)

        Dim ModMax As Short = 0
        Dim CondMaxMod As Short = 0
        Dim CondPrinc0, CondPrinc90 As Short
        Dim ModPrinc0 As Short = 0
        Dim ModPrinc90 As Short = 0
        Dim Modo, Cond, NumPiani, ND, Piano As Short
        Dim A0, B0, C0, D0 As String

        NumPiani = TelS.PSZ
        ' The number of load cases is read from TelG, not from TelS.
        ND = TelG.nCar
        ' This first pass must run before any row is built, because it sets MoAn on the modal
        ' cases (TipoAna = 2) and finds ModMax, CondMaxMod and the principal modes that the later
        ' loops rely on.
        For Cond = 1 To ND
            If TelS.Car(Cond).TipoAna = 2 Then
                TelS.Car(Cond).MoAn = True
                ' CondMaxMod is the case with the most modes. Its periods fill the T column for
                ' every mode Modo up to ModMax, so they can be read for each such Modo.
                If TelS.Car(Cond).nMod > ModMax Then
                    ModMax = TelS.Car(Cond).nMod
                    CondMaxMod = Cond
                End If
                ' The principal modes come from the cases at 0 and 90 degrees. If several cases
                ' share an angle, the last one wins. If none exists, ModPrinc stays 0 and no
                ' "princ" mark is printed, because Modo starts at 1.
                If TelS.Car(Cond).AngSisma = 0 Then
                    CondPrinc0 = Cond
                    ModPrinc0 = TelS.FMod(CondPrinc0).ModPrinc
                End If
                If TelS.Car(Cond).AngSisma = 90 Then
                    CondPrinc90 = Cond
                    ModPrinc90 = TelS.FMod(CondPrinc90).ModPrinc
                End If
            End If
        Next
        A0 = "      Telaio"
        ' Without any modal case the Modo and T header is replaced by spaces of the same width, so
        ' the CondCar columns stay in place.
        If ModMax = 0 Then
            A0 &= "                        "
        Else
            A0 &= "        Modo           T"
        End If
        A0 &= "       Piano            "
        For Cond = 1 To ND
            A0 &= NumFormat("  CondCar ##", Cond)
        Next
        AggiungiRiga(Txt, A0)
        ' Levels run from NumPiani down to 1, so the top level is written first.
        For Piano = NumPiani To 1 Step -1
            A0 = "         Spa"
            B0 = A0 & NumFormat("                                 ###          Vx", Piano)
            C0 = A0 & NumFormat("                                 ###          Vy", Piano)
            D0 = A0 & NumFormat("                                 ###         Rot", Piano)
            For Cond = 1 To ND
                ' Modal cases get blank cells in the per-level rows; their values are written in
                ' the mode blocks below.
                If TelS.Car(Cond).MoAn Then
                    B0 &= "            "
                    C0 &= "            "
                    D0 &= "            "
                Else
                    ' Rs holds three blocks of NumPiani entries each: Vx, then Vy, then Rot. For
                    ' example, with NumPiani = 4 and Piano = 2, the indices are 2, 6 and 10. Values
                    ' are scaled by 1000.
                    B0 &= NumFormat("  ######.###", TelS.Ris(Cond).Rs(Piano) * 1000)
                    C0 &= NumFormat("  ######.###", TelS.Ris(Cond).Rs(Piano + NumPiani) * 1000)
                    D0 &= NumFormat("  ######.###", TelS.Ris(Cond).Rs(Piano + 2 * NumPiani) * 1000)
                End If
            Next
            AggiungiRiga(Txt, B0)
            AggiungiRiga(Txt, C0)
            AggiungiRiga(Txt, D0)
        Next
        ' Each mode adds two rows plus three per level. For example, ModMax = 3 and NumPiani = 4
        ' give 3 × (2 + 12) = 42 mode rows after the 12 per-level rows and the header.
        For Modo = 1 To ModMax
            A0 = NumFormat("         Spa         ###", Modo)
            B0 = A0 & "                               T [s]"
            C0 = A0 & "                            Mmod [%]"
            For Cond = 1 To ND
                ' Cases with fewer than Modo modes, and non-modal cases, get a blank 12-character
                ' cell. This keeps the columns aligned.
                If TelS.Car(Cond).MoAn And TelS.Car(Cond).nMod >= Modo Then
                    ' Periods use four decimals, while modal mass percentages use three.
                    B0 &= NumFormat("  #####.####", TelS.FMod(Cond).T(Modo))
                    C0 &= NumFormat("  ######.###", TelS.FMod(Cond).MasMod(Modo))
                Else
                    B0 &= "            "
                    C0 &= "            "
                End If
            Next
            AggiungiRiga(Txt, B0)
            AggiungiRiga(Txt, C0)
            For Piano = NumPiani To 1 Step -1
                ' Only the first row of each mode (Piano = NumPiani) carries the period and the
                ' principal-direction marks. The other levels are padded to the same width.
                If Piano = NumPiani Then
                    B0 = A0 & NumFormat("     ###.###", TelS.FMod(CondMaxMod).T(Modo))
                    ' If ModPrinc0 and ModPrinc90 are equal, that mode's first row carries both
                    ' the princ x and princ y marks.
                    If Modo = ModPrinc0 Then C0 = A0 & "     princ x" Else C0 = A0 & "            "
                    If Modo = ModPrinc90 Then D0 = A0 & "     princ y" Else D0 = A0 & "            "
                Else
                    B0 = A0 & "            "
                    C0 = A0 & "            "
                    D0 = A0 & "            "
                End If
                B0 &= NumFormat("         ###          Vx", Piano)
                C0 &= NumFormat("         ###          Vy", Piano)
                D0 &= NumFormat("         ###         Rot", Piano)
                For Cond = 1 To ND
                    If TelS.Car(Cond).MoAn And TelS.Car(Cond).nMod >= Modo Then
                        ' Modal values come from Rs(row, Modo), with the same three-block row
                        ' layout as the static case, and are also scaled by 1000, but they use a
                        ' different number pattern from the static rows.
                        B0 &= NumFormat("  ##.###^^^^", TelS.FMod(Cond).Rs(Piano, Modo) * 1000)
                        C0 &= NumFormat("  ##.###^^^^", TelS.FMod(Cond).Rs(Piano + NumPiani, Modo) * 1000)
                        D0 &= NumFormat("  ##.###^^^^", TelS.FMod(Cond).Rs(Piano + 2 * NumPiani, Modo) * 1000)
                    Else
                        B0 &= "            "
                        C0 &= "            "
                        D0 &= "            "
                    End If
                Next
                AggiungiRiga(Txt, B0)
                AggiungiRiga(Txt, C0)
                AggiungiRiga(Txt, D0)
            Next
        Next

    End Sub

    ''' <summary>
    ''' Writes vx, vy and rot rows for each node, in ascending node order, with one cell per load
    ''' case and no scaling.
    ''' </summary>
    Sub OutputExcel_SpoNod(ByRef Txt As Testo, ByVal Intest As Boolean, ByVal Tel As Short, ByVal TelG As TelaioGen)

        Dim NNodi, Nodo, ND, Cond As Short
        Dim RigaVy, B0, RigaVx, RigaRot As String

        NNodi = TelG.Nodi
        ND = TelG.nCar
        If Intest Then
            If Tel = 0 Then B0 = "            " Else B0 = "      Telaio"
            B0 &= "                                Nodo            "
            For Cond = 1 To ND
                B0 &= NumFormat("  CondCar ##", Cond)
            Next
            AggiungiRiga(Txt, B0)
        End If
        For Nodo = 1 To NNodi
            If Tel = 0 Then B0 = "            " Else B0 = NumFormat("         ###", Tel)
            RigaVx = B0 & NumFormat("                                 ###          vx", Nodo)
            RigaVy = B0 & NumFormat("                                 ###          vy", Nodo)
            RigaRot = B0 & NumFormat("                                 ###         rot", Nodo)
            For Cond = 1 To ND
                RigaVx &= NumFormat("  ######.###", TelG.Ris(Cond).vx(Nodo))
                RigaVy &= NumFormat("  ######.###", TelG.Ris(Cond).vy(Nodo))
                RigaRot &= NumFormat("  ######.###", TelG.Ris(Cond).rot(Nodo))
            Next
            AggiungiRiga(Txt, RigaVx)
            AggiungiRiga(Txt, RigaVy)
            AggiungiRiga(Txt, RigaRot)
        Next

    End Sub

    ''' <summary>
    ''' Each pushover analysis ip writes to its own Txt(ip), so Txt needs entries 1 to nPO. When
    ''' Intest is set, every file gets its own header.
    ''' </summary>
    Sub OutputExcel_SpoNodPO(ByRef Txt() As Testo, ByVal Intest As Boolean, ByVal Tel As Short, ByVal TelG As TelaioGen)

        Dim NNodi, Nodo, ND, ip, Passo, NumPass As Short
        Dim RigaVy, B0, RigaVx, RigaRot As String

        NNodi = TelG.Nodi
        ND = TelG.nPO
        For ip = 1 To ND
            ' NumPass is set by the LimitiVet call on this analysis's Dt, so each pushover file
            ' can have a different number of step columns.
            LimitiVet(TelG.PO(ip).Dt, NumPass)
            If Intest Then
                If Tel = 0 Then B0 = "            " Else B0 = "      Telaio"
                B0 &= "                                Nodo            "
                ' Steps start at 0, so there are NumPass + 1 step columns, and the header and the
                ' data loops use the same bounds.
                For Passo = 0 To NumPass
                    B0 &= NumFormat("   Passo ###", Passo)
                Next
                AggiungiRiga(Txt(ip), B0)
            End If
            For Nodo = 1 To NNodi
                If Tel = 0 Then B0 = "            " Else B0 = NumFormat("         ###", Tel)
                RigaVx = B0 & NumFormat("                                 ###          vx", Nodo)
                RigaVy = B0 & NumFormat("                                 ###          vy", Nodo)
                RigaRot = B0 & NumFormat("                                 ###         rot", Nodo)
                For Passo = 0 To NumPass
                    ' Pushover node displacements use four decimals, unlike the three used by the
                    ' load-case tables.
                    RigaVx &= NumFormat("  #####.####", TelG.PO(ip).Ris(Passo).vx(Nodo))
                    RigaVy &= NumFormat("  #####.####", TelG.PO(ip).Ris(Passo).vy(Nodo))
                    RigaRot &= NumFormat("  #####.####", TelG.PO(ip).Ris(Passo).rot(Nodo))
                Next
                AggiungiRiga(Txt(ip), RigaVx)
                AggiungiRiga(Txt(ip), RigaVy)
                AggiungiRiga(Txt(ip), RigaRot)
            Next
        Next

    End Sub

    ''' <summary>
    ''' Writes one row per beam with the SpAs value of each load case scaled by 1000; the row label
    ''' after the beam number is left blank.
    ''' </summary>
    Sub OutputExcel_SpoTrav(ByRef Txt As Testo, ByVal Intest As Boolean, ByVal Tel As Short, ByVal TelG As TelaioGen)

        Dim NTr, Trav, ND, Cond As Short
        Dim A0, B0 As String

        NTr = TelG.Ntr
        ND = TelG.nCar
        If Intest Then
            If Tel = 0 Then B0 = "            " Else B0 = "      Telaio"
            B0 &= "                            Traverso            "
            For Cond = 1 To ND
                B0 &= NumFormat("  CondCar ##", Cond)
            Next
            AggiungiRiga(Txt, B0)
        End If
        ' Beams run from Ntr down to 1, so the highest-numbered beam is written first.
        For Trav = NTr To 1 Step -1
            If Tel = 0 Then B0 = "            " Else B0 = NumFormat("         ###", Tel)
            A0 = B0 & NumFormat("                                 ###            ", Trav)
            For Cond = 1 To ND
                A0 &= NumFormat("  ######.###", TelG.Ris(Cond).SpAs(Trav) * 1000)
            Next
            AggiungiRiga(Txt, A0)
        Next

    End Sub

    ''' <summary>
    ''' For each pushover analysis ip, writes four rows per beam into Txt(ip): SpAs, SpRe, Fpia and
    ''' Vpia, with one cell per step from 0 to NumPass.
    ''' </summary>
    Sub OutputExcel_SpoTravPO(ByRef Txt() As Testo, ByVal Intest As Boolean, ByVal Tel As Short, ByVal TelG As TelaioGen)

        Dim NTr, ND, Trav, ip, Passo, NumPass As Short
        Dim RigaSpAs, B0, RigaSpRe, RigaFPia, RigaVPia As String

        NTr = TelG.Ntr
        ND = TelG.nPO
        For ip = 1 To ND
            ' As in OutputExcel_SpoNodPO, the step count comes from this analysis's Dt and can
            ' differ between files.
            LimitiVet(TelG.PO(ip).Dt, NumPass)
            If Intest Then
                If Tel = 0 Then B0 = "            " Else B0 = "      Telaio"
                B0 &= "                            Traverso            "
                For Passo = 0 To NumPass
                    B0 &= NumFormat("   Passo ###", Passo)
                Next
                AggiungiRiga(Txt(ip), B0)
            End If
            For Trav = NTr To 1 Step -1
                If Tel = 0 Then B0 = "            " Else B0 = NumFormat("         ###", Tel)
                RigaSpAs = B0 & NumFormat("                                 ###        SpAs", Trav)
                RigaSpRe = B0 & NumFormat("                                 ###        SpRe", Trav)
                RigaFPia = B0 & NumFormat("                                 ###        Fpia", Trav)
                RigaVPia = B0 & NumFormat("                                 ###        Vpia", Trav)
                For Passo = 0 To NumPass
                    ' Only SpAs and SpRe are scaled by 1000; ForPia and TagPia are printed as
                    ' stored.
                    RigaSpAs &= NumFormat("  ######.###", TelG.PO(ip).Ris(Passo).SpAs(Trav) * 1000)
                    RigaSpRe &= NumFormat("  ######.###", TelG.PO(ip).Ris(Passo).SpRe(Trav) * 1000)
                    RigaFPia &= NumFormat("  ######.###", TelG.PO(ip).Ris(Passo).ForPia(Trav))
                    RigaVPia &= NumFormat("  ######.###", TelG.PO(ip).Ris(Passo).TagPia(Trav))
                Next
                AggiungiRiga(Txt(ip), RigaSpAs)
                AggiungiRiga(Txt(ip), RigaSpRe)
                AggiungiRiga(Txt(ip), RigaFPia)
                AggiungiRiga(Txt(ip), RigaVPia)
            Next
        Next

    End Sub

End Module
