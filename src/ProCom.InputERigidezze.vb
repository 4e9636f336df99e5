' Reads a structural data file one field at a time through PrelevaStringa, echoes each accepted
' value to the echo text with EcoDati, and steps back one line with DecrementaRiga whenever an
' optional field turns out to be absent. Any invalid value shows a message box, sets ER to 1 and
' returns early, leaving the caller to stop. The counts MatZ and LZ found by InputIndMatSez are
' the loop bounds of InputMateriali and InputSezioni, and the SistInt flag from InputSistMisura
' picks the scale factor both elastic readers apply. The same code also assembles the global
' stiffness matrix from member matrices into partitioned storage, and intersects a load line with
' an M-N resistance polygon.
Imports Tel2020.Definizioni

Partial Module ProCom

    ''' <summary>
    ''' Reads the counts of materials, section types and optional resistance domains, in that order,
    ''' each as its own field.
    ''' </summary>
    Public Sub InputIndMatSez(ByRef tInp As Testo, ByRef tEco As Testo,
                              Vers$, ByRef MatZ%, ByRef LZ%, ByRef nDom%, ByRef ER%)
        ' Files older than 4.1 have no material count, so MatZ = 0 for them, which later makes
        ' every section take material 1. For example, "4.0" gives MatZ = 0 and the first field
        ' read is the section count.
        If Val(Vers) >= 4.1 Then
            MatZ = Val(PrelevaStringa(tInp, ER))
            EcoDati(tEco, "'--- " & "numero di tipi di materiali: " & MatZ, ER <> 0)
            If MatZ <= 0 Then
                MsgBox("Esecuzione interrotta: numero di materiali non ammissibile",
                       MsgBoxStyle.Exclamation, "Errore nel file dati")
                ER = 1
                Exit Sub
            End If
        Else
            MatZ = 0
        End If
        LZ = Val(PrelevaStringa(tInp, ER))
        EcoDati(tEco, "'--- " & "numero di tipi di sezione: " & LZ, ER <> 0)
        If LZ <= 0 Then
            MsgBox("Esecuzione interrotta: numero di tipi di sezione non ammissibile",
                   MsgBoxStyle.Exclamation, "Errore nel file dati")
            ER = 1
            Exit Sub
        End If
        '--- Eventuale lettura di un dominio resistente (Rar)
        Dim StrTmp = PrelevaStringa(tInp, ER)
        ' The domain block is optional and is marked by the keyword NRES. Any other field is
        ' pushed back so the next reader gets it unchanged.
        If UCase(StrTmp) = "NRES" Then
            '--- Numero dei domini
            nDom = Val(PrelevaStringa(tInp, ER))
            EcoDati(tEco, "'--- " & "numero di domini di resistenza: " & nDom, ER <> 0)
            If nDom <= 0 Then
                MsgBox("Esecuzione interrotta: numero di domini di resistenza non ammissibile",
                       MsgBoxStyle.Exclamation, "Errore nel file dati")
                ER = 1
                Exit Sub
            End If
        Else
            nDom = 0
            ' With nDom = 0 no domain data follows, and the line just read belongs to the next
            ' section of the file.
            DecrementaRiga(tInp, 1, ER)
        End If
    End Sub

    ''' <summary>
    ''' The program-name line is optional. The header is always the field read after it, or the
    ''' first field if the name line is missing.
    ''' </summary>
    Public Sub InputIntestaz(ByRef tInp As Testo, ByRef tEco As Testo,
                             Prog$, Vers$, ByRef Intest$, ByRef ER%)
        Dim StrTmp$ = UCase(PrelevaStringa(tInp, ER))
        '--- Verifica del nome del programma
        If InStr(StrTmp, "TELGEN") > 0 Or
           InStr(StrTmp, "TELRET") > 0 Or
           InStr(StrTmp, "TELSPA") > 0 Then
            ' The echo writes the caller's Prog and Vers, not the text found in the file.
            EcoDati(tEco, "'--- " & "programma: """ & Prog & " " & Vers & """", ER <> 0)
        Else
            '--- Lettura in anticipo della riga
            DecrementaRiga(tInp, 1, ER)
        End If
        '--- Lettura del campo intestazione generale
        Intest = PrelevaStringa(tInp, ER)
        EcoDati(tEco, "'--- " & "intestazione: """ & Intest & """", ER <> 0)
    End Sub

    Public Sub InputIntestCar(ByRef tInp As Testo, ByRef tEco As Testo,
                              ByRef IntestCar$, Vers$, ByRef ER%)
        ' Only versions from 5.1 on may carry a load header. Older files give an empty header and
        ' consume no line.
        If Val(Vers) < 5.1 Then
            IntestCar = ""
            Exit Sub
        ElseIf Vers = "5.1" Then
            ' In version 5.1 the header is optional. This is a string comparison, so "5.10" skips
            ' this branch and goes to the Else branch, where the header is mandatory.
            IntestCar = PrelevaStringa(TxtInp, ER)
            ' A field starting with "M=" or a number means the header is absent, so that field is
            ' pushed back for the next reader. For example, "12" and "0" are both pushed back,
            ' while "-3" has Val < 0, is not "0", and so is kept as the header.
            If UCase(Left(IntestCar, 2)) = "M=" Then
                IntestCar = ""
                DecrementaRiga(tInp, 1, ER)
            ElseIf (Val(IntestCar) > 0 Or (Val(IntestCar) = 0 And IntestCar = "0")) Then
                IntestCar = ""
                DecrementaRiga(tInp, 1, ER)
            Else
                EcoDati(tEco, "'--- " & "intestazione carico: " & IntestCar, ER <> 0)
            End If
        Else
            IntestCar = PrelevaStringa(TxtInp, ER)
            EcoDati(tEco, "'--- " & "intestazione carico: " & IntestCar, ER <> 0)
        End If
    End Sub

    ''' <summary>
    ''' Fills Emat, Gmat and NiMat at indices 1 to MatZ, so the arrays must be sized to at least
    ''' MatZ. With MatZ = 0 nothing is read.
    ''' </summary>
    Public Sub InputMateriali(ByRef tInp As Testo, ByRef tEco As Testo, SistInt As Boolean,
                              MatZ%, ByRef Emat#(), ByRef Gmat#(), ByRef NiMat#(), ByRef ER%)

        Dim Emod#, Gmod#, Niu#
        For IM As Short = 1 To MatZ
            '--- modulo elastico
            Emod = Val(PrelevaStringa(tInp, ER))
            '--- modulo di Poisson
            Niu = Val(PrelevaStringa(tInp, ER))
            EcoDati(tEco, "'--- " & "modulo elastico E = " & Emod, ER <> 0)
            EcoDati(tEco, "'--- " & "modulo di Poisson = " & Niu, ER <> 0)
            ' This is the isotropic relation G = E / (2(1 + nu)). For example, E = 30000 and nu =
            ' 0.2 give G = 12500.
            Gmod = 0.5 / (1 + Niu) * Emod
            ' The input moduli are multiplied by 1000 in the international system and by 10
            ' otherwise. With the example above, SI gives Emat = 3e7 and Gmat = 1.25e7.
            If SistInt Then '--- sistema internazionale
                Emat(IM) = Emod * 1000
                Gmat(IM) = Gmod * 1000
            Else
                Emat(IM) = Emod * 10
                Gmat(IM) = Gmod * 10
            End If
            NiMat(IM) = Niu
        Next IM
    End Sub

    ''' <summary>
    ''' Reads one elastic modulus with no Poisson ratio. EL and GL keep the values as read, while E
    ''' and G get the same unit scaling as InputMateriali.
    ''' </summary>
    Public Sub InputModElast(ByRef tInp As Testo, ByRef tEco As Testo, SistInt As Boolean,
                             ByRef EL#, ByRef GL#, ByRef E#, ByRef G#, ByRef ER%)

        EL = Val(PrelevaStringa(tInp, ER))
        EcoDati(tEco, "'--- " & "modulo elastico E = " & EL, ER <> 0)
        ' The shear modulus is a fixed fraction of E, not one derived from a ratio in the file.
        GL = 0.45 * EL
        If SistInt Then '--- sistema internazionale
            E = EL * 1000
            G = GL * 1000
        Else
            E = EL * 10
            G = GL * 10
        End If
    End Sub

    ''' <summary>
    ''' For each section type 1 to LZ, reads a shape code followed by that shape's fields, and then
    ''' a material index when MatZ &gt; 0. An error exit leaves the earlier section types already
    ''' filled.
    ''' </summary>
    Public Sub InputSezioni(ByRef tInp As Testo, ByRef tEco As Testo,
                            MatZ%, LZ%, ByRef FS$(), ByRef ZB#(), ByRef ZH#(), ByRef ZA#(),
                            ByRef ZI#(), ByRef ZAT#(), ByRef Zsigla$(), ByRef Zmat%(), ByRef ER%)
        For IL As Short = 1 To LZ
            FS(IL) = UCase(PrelevaStringa(tInp, ER))
            EcoDati(tEco, "'--- tipo di sezione " & IL & ":", ER <> 0)
            EcoDati(tEco, "'---    forma della sezione """ & FS(IL) & """", ER <> 0)
            If FS(IL) = "R" Then
                '--- sezione rettangolare
                ZB(IL) = Val(PrelevaStringa(tInp, ER))
                ZH(IL) = Val(PrelevaStringa(tInp, ER))
                ' --- Proprieta della sezione
                ZA(IL) = ZB(IL) * ZH(IL)
                ' For a rectangle, I = B·H³/12 about the axis parallel to B. ZAT is the shear area
                ' A/1.2, the value MatAstaGlobale later turns into A/At = 1.2.
                ZI(IL) = ZB(IL) * ZH(IL) ^ 3 / 12
                ZAT(IL) = ZA(IL) / 1.2
                ' The label is B and H rounded to hundredths, so B = 0.3 and H = 0.5 give "30x50".
                Zsigla(IL) = Trim(Str(Int(ZB(IL) * 100 + 0.5))) + "x" + Trim(
                    Str(Int(ZH(IL) * 100 + 0.5)))
                EcoDati(tEco, "'---    sezione rettangolare     " &
                        "B = " & ZB(IL) & " m" & "    " & "H = " & ZH(IL) & " m", ER <> 0)
            ElseIf FS(IL) = "G" Then
                '--- sezione generica
                ZA(IL) = Val(PrelevaStringa(tInp, ER))
                ZAT(IL) = Val(PrelevaStringa(tInp, ER))
                ' Generic sections give the area first, then the shear area, then the inertia.
                ' This is a different order from the arrays in the echo line below.
                ZI(IL) = Val(PrelevaStringa(tInp, ER))
                EcoDati(tEco, "'---    sezione generica     A = " & ZA(IL) & " m2" &
                        "    " & "A/Chi = " & ZAT(IL) &
                        " m2" & "    " & "I = " & ZI(IL) & " m4", ER <> 0)
                ' A label field exists only in files that declare materials; otherwise the label
                ' stays empty.
                If MatZ > 0 Then
                    Zsigla(IL) = PrelevaStringa(tInp, ER)
                    EcoDati(tEco, "'---    sezione generica     sigla = """ & Zsigla(IL) & """", ER <> 0)
                Else
                    Zsigla(IL) = ""
                End If
            Else
                MsgBox("Esecuzione interrotta: Il codice che identifica la forma della " &
                       "sezione " & Str(IL) & " non è ammissibile",
                       MsgBoxStyle.Exclamation, "Errore nel file dati")
                ER = 1
                Exit Sub
            End If
            If MatZ > 0 Then
                '--- Materiale costituente la sezione
                Zmat(IL) = Val(PrelevaStringa(tInp, ER))
                AggiungiRiga(TxtEco, "'---    materiale = " & Zmat(IL))
                ' The index is checked only against MatZ before the run stops.
                If Zmat(IL) > MatZ Then
                    MsgBox("Esecuzione interrotta: Il materiale della sezione " & Str(IL) & " (" & Str(Zmat(IL)) &
                           ") non è ammissibile",
                           MsgBoxStyle.Exclamation, "Errore nel file dati")
                    ER = 1
                    Exit Sub
                End If
            Else
                ' Without a material table every section uses material 1, which keeps Zmat a valid
                ' index for the caller.
                Zmat(IL) = 1
            End If
        Next IL
    End Sub

    ''' <summary>
    ''' The unit-system keyword is optional. When the field is numeric it is pushed back, and
    ''' SistInt keeps whatever value the caller passed in.
    ''' </summary>
    Public Sub InputSistMisura(ByRef tInp As Testo, ByRef tEco As Testo,
                                 ByRef SistInt As Boolean, ByRef ER%)
        Dim StrTmp = UCase(PrelevaStringa(tInp, ER))
        ' Val is 0 for a keyword such as "SISINT" but non-zero for data such as "1.5", which is
        ' pushed back. A literal "0" reaches the Select, matches no keyword, and raises the error.
        If Val(StrTmp) = 0 Then
            Select Case StrTmp
                Case "SISINT", "SISTINT"
                    EcoDati(tEco, "'--- " & "si utilizza il sistema di misura internazionale", ER <> 0)
                    SistInt = True
                Case "SISTEC"
                    EcoDati(tEco, "'--- " & "si utilizzano il sistema di misura tecnico", ER <> 0)
                    SistInt = False
                Case Else
                    MsgBox("Esecuzione interrotta: non è stato specificato correttamente " &
                           "il sistema di misura da adottare nel calcoli",
                           MsgBoxStyle.Exclamation, "Errore durante l'esecuzione del calcolo")
                    ER = 1
            End Select
        Else
            DecrementaRiga(tInp, 1, ER)
        End If
    End Sub

    ''' <summary>
    ''' Maps the two-letter analysis code to TipoAna, 1 to 4 for FO, MO, SP and CO. PushOv and MoAn
    ''' are reset first, so only the code just read sets them.
    ''' </summary>
    Public Sub InputTipoAnalisi(ByRef tInp As Testo, ByRef tEco As Testo,
                                ByRef TipoAna As Short, ByRef PushOv As Boolean,
                                ByRef MoAn As Boolean, ByRef nMod%, Vers$, ByRef ER%)
        Dim StrTmp = UCase(PrelevaStringa(tInp, ER))
        PushOv = False
        MoAn = False
        If StrTmp = "FO" Then
            TipoAna = 1
            EcoDati(tEco, "'--- " & "FO - " & "richiesta di analisi con forze concentrate o carichi distribuiti", ER <> 0)
        ElseIf StrTmp = "MO" Then
            TipoAna = 2
            MoAn = True
            EcoDati(tEco, "'--- " & "MO - " & "richiesta di analisi modale con spettro di risposta", ER <> 0)
        ElseIf StrTmp = "SP" Then
            TipoAna = 3
            EcoDati(tEco, "'--- " & "SP - " & "richiesta di analisi con spostamenti dei traversi imposti", ER <> 0)
        ElseIf StrTmp = "CO" Then
            TipoAna = 4
            EcoDati(tEco, "'--- " & "CO - " & "richiesta di combinazione di condizioni di carico", ER <> 0)
        ElseIf StrTmp = "PO" Then
            ' Pushover sets only PushOv and leaves TipoAna with the value the caller passed in.
            PushOv = True
            EcoDati(tEco, "'--- " & "PO - " & "richiesta di analisi pushover", ER <> 0)
        Else
            MsgBox("Esecuzione interrotta: tipo di analisi richiesta (" & StrTmp &
                   ") non accettabile, indicare una tra FO,MO,SP,CO,PO",
                   MsgBoxStyle.Exclamation, "Errore durante la lettura dei dati")
            ER = 1
        End If
    End Sub

    ''' <summary>
    ''' Adds V into the entry (P, Q) of the global stiffness matrix, which is split into three
    ''' stores. Because entries add up, the matrices must be cleared before an assembly pass.
    ''' </summary>
    Public Sub Inserimento(P%, Q%, V#, NL%, SB%, ByRef KTT#(,), ByRef KTA#(,), ByRef KAA#(,))
        ' Only the upper triangle is stored, so lower-triangle terms are dropped. Since P ≤ Q, the
        ' case P > NL with Q ≤ NL cannot occur.
        If P > Q Then Exit Sub
        ' The first NL unknowns form the full block KTT. KTA couples them to the rest, and its
        ' columns are shifted by NL: with NL = 10, P = 3 and Q = 12 go to KTA(3, 2).
        If P <= NL And Q <= NL Then
            '--- compone la matrice di rigidezza (KTT)

            KTT(P, Q) += V
        ElseIf P <= NL And Q > NL Then
            '--- compone la matrice di accoppiamento (KTA)

            KTA(P, Q - NL) += V
        ElseIf P > NL And Q > NL Then
            '--- compone la parte satura (KAA)

            If Q - P < SB Then
                ' KAA is kept in band form with the diagonal in column 1. With NL = 10, SB = 3, P
                ' = 12 and Q = 13, the term lands in KAA(2, 2). Terms with Q − P ≥ SB fall outside
                ' the band and are not stored.
                KAA(P - NL, Q - P + 1) += V
            End If
        End If
    End Sub


    ''' <summary>
    ''' Intersects the load line through (N0, M0) with direction (DN, DM) and the polygon
    ''' M(0..nPun), N(0..nPun), so both arrays need nPun + 1 points. Crossings below N0 keep the
    ''' largest N in Ninf, the others keep the smallest N in Nsup. Example: N0 = M0 = 0, DN = DM =
    ''' 1 and a side from (N 0, M 4) to (N 4, M 0) cross at N = 2, M = 2, giving MoltMax = 2.
    ''' </summary>
    Public Sub IntersecaDominioMN(nPun%, M!(), N!(), M0!, N0!, DM!, DN!,
                                  ByRef MoltMin!, ByRef MoltMax!, ByRef RhoM#)
        ' All geometry here is single precision, while RhoM is double.
        Dim Nsup!, Ninf!, PenSeg!, PenCar!, Minf!, Msup!, Mcar!, VVV!
        '--- Verifica del dominio resistente
        Nsup = 1000000000
        Ninf = -1000000000
        '--- Ricerca delle coordinate (M,N) dell'intersezione
        '--- del dominio resistente con la retta di carico
        If DN = 0 Then
            ' A vertical direction is given the slope 1e9 so that it can still be compared with
            ' side slopes. Sides with equal N get the same value below.
            PenCar = 1000000000
        Else
            PenCar = DM / DN
        End If
        For I As Short = 0 To nPun - 1
            If N(I + 1) = N(I) Then
                PenSeg = 1000000000
            Else
                PenSeg = (M(I + 1) - M(I)) / (N(I + 1) - N(I))
            End If
            ' Parallel lines have no single crossing. Only when their intercepts M − slope·N also
            ' match do the lines overlap, and then both endpoints of the side count as crossings.
            If PenSeg = PenCar Then
                If M0 - PenCar * N0 = M(I) - PenSeg * N(I) Then
                    '--- Retta di carico e segmento del dominio coincidenti
                    If N(I) < N0 Then
                        Ninf = Math.Max(Ninf, N(I))
                        Minf = M(I)
                    Else
                        Nsup = Math.Min(Nsup, N(I))
                        Msup = M(I)
                    End If
                    If N(I + 1) < N0 Then
                        Ninf = Math.Max(Ninf, N(I + 1))
                        Minf = M(I + 1)
                    Else
                        Nsup = Math.Min(Nsup, N(I + 1))
                        Msup = M(I + 1)
                    End If
                End If
            Else
                '--- Retta di carico e segmento del dominio non coincidenti
                VVV = (PenCar * N0 - PenSeg * N(I) - M0 + M(I)) / (PenCar - PenSeg)
                ' VVV is the N where M = PenCar(N − N0) + M0 meets the side's line. It counts only
                ' inside the side's N range, and Mcar is then read off the load line.
                If VVV >= Math.Min(N(I), N(I + 1)) And VVV <= Math.Max(N(I), N(I + 1)) Then
                    Mcar = PenCar * (VVV - N0) + M0
                    If VVV < N0 Then
                        Ninf = Math.Max(Ninf, VVV)
                        Minf = Mcar
                    Else
                        Nsup = Math.Min(Nsup, VVV)
                        Msup = Mcar
                    End If
                End If
            End If
        Next I
        '--- Verifica in quale intersezione sollecitazione critica e minima
        If DN <> 0 Then
            ' A multiplier is the t for which N0 + t·DN reaches the crossing. In the summary
            ' example, Nsup = 2 gives MoltMax = 2, and with no lower crossing MoltMin = −1e9.
            MoltMin = (Ninf - N0) / DN
            MoltMax = (Nsup - N0) / DN
        ElseIf DM <> 0 Then
            ' With DN = 0 the multipliers are taken along M instead, using the M values stored
            ' with the chosen crossings.
            MoltMin = (Minf - M0) / DM
            MoltMax = (Msup - M0) / DM
        Else
            MoltMin = -1000000000
            MoltMax = 1000000000
        End If
        ' RhoM is the reciprocal of the larger multiplier, so the example gives 0.5. A zero
        ' multiplier is replaced by 999999999 to avoid dividing by zero.
        VVV = Math.Max(MoltMin, MoltMax)
        If VVV = 0 Then
            RhoM = 999999999
        Else
            RhoM = 1 / VVV
        End If
    End Sub

    ''' <summary>
    ''' Builds one member's global stiffness matrix in Kg, choosing the routine from the member-type
    ''' code. Every branch also returns the length, sine, cosine and the matrix in Ld. A code that
    ''' matches no Case leaves all outputs unchanged.
    ''' </summary>
    Public Sub MatAstaGlobale(TA$, DefTag As Boolean, X1#, X2#, Y1#, Y2#, A#, At#, Iner#, Ki#, B#,
                              TrRigSin#, TrRigDes#, Kr1#, Kr2#, E#, G#, ByRef Lun#, ByRef SnAl#,
                              ByRef CsAl#, ByRef Ld#(,), ByRef Kg#(,))
        Dim It#, TipCer%, rigSin#, rigDes#
        Select Case TA
            Case "T"
                If DefTag Then
                    Geometria(X1, X2, Y1, Y2, Lun, SnAl, CsAl, Ld)
                    ' With shear deformation on, the routine receives the ratio of area to shear
                    ' area. For a rectangle this is 1.2, because ZAT = A/1.2.
                    It = A / At
                    KgIncTag(E, G, It, A, Iner, Lun, Ld, Kg)
                Else
                    AstaInc(X1, X2, Y1, Y2, E, A, Iner, Lun, SnAl, CsAl, Ld, Kg)
                End If
            Case "W"
                Geometria(X1, X2, Y1, Y2, Lun, SnAl, CsAl, Ld)
                KgWnk(Ki, B, E, A, Iner, Lun, Ld, Kg)
            Case "C1", "C2", "P"
                ' Both families map their first variant to 1, the second to 2, and the plain code
                ' (P or M) to 3. The M family also passes the end spring values Kr1 and Kr2.
                If TA = "C1" Then
                    TipCer = 1
                ElseIf TA = "C2" Then
                    TipCer = 2
                Else
                    TipCer = 3
                End If
                Geometria(X1, X2, Y1, Y2, Lun, SnAl, CsAl, Ld)
                If DefTag Then
                    It = A / At
                    KgCerTag(TipCer, E, G, It, A, Iner, Lun, Ld, Kg)
                Else
                    KgCer(TipCer, E, A, Iner, Lun, Ld, Kg)
                End If
            Case "M1", "M2", "M"
                If TA = "M1" Then
                    TipCer = 1
                ElseIf TA = "M2" Then
                    TipCer = 2
                Else
                    TipCer = 3
                End If
                Geometria(X1, X2, Y1, Y2, Lun, SnAl, CsAl, Ld)
                KgMol(TipCer, E, A, Iner, Lun, Kr1, Kr2, Ld, Kg)
            Case "TR"
                Geometria(X1, X2, Y1, Y2, Lun, SnAl, CsAl, Ld)
                ' The rigid end lengths are passed as fractions of the member length. For example,
                ' TrRigSin = 0.3 with Lun = 3 gives rigSin = 0.1. This relies on Lun from
                ' Geometria being non-zero.
                rigSin = TrRigSin / Lun : rigDes = TrRigDes / Lun
                If DefTag Then
                    It = A / At
                    KgRigTag(E, G, It, A, Iner, Lun, rigSin, rigDes, Ld, Kg)
                Else
                    KgRig(E, A, Iner, Lun, rigSin, rigDes, Ld, Kg)
                End If
            Case "WR"
                Geometria(X1, X2, Y1, Y2, Lun, SnAl, CsAl, Ld)
                rigSin = TrRigSin / Lun : rigDes = TrRigDes / Lun
                KgWnkRig(Ki, B, E, A, Iner, Lun, rigSin, rigDes, Ld, Kg)
        End Select
    End Sub

    Public Sub MatRigStruttura(DefTag As Boolean, VCed As Boolean, IZ%, JZ%,
                               ByRef Estr%(,), ByRef TipoAsta$(), ByRef NT%(), ByRef TrRig#(,),
                               ByRef KrMol#(,), ByRef X#(), ByRef Y#(), ByRef KV#(,), ByRef ZA#(),
                               ByRef ZAT#(), ByRef ZI#(), ByRef K#(), ByRef B#(),
                               ByRef Easta#(), ByRef Gasta#(), ByRef N%(,), ByRef NL%, ByRef SB%,
                               ByRef KTT#(,), ByRef KTA#(,), ByRef KAA#(,))
        ' Kg and Ld are allocated once with bounds 0 to 6, and each member's call overwrites them
        ' before they are assembled.
        Dim Lun#, SnAl#, CsAl#, Kg#(,), Ld#(,)
        Dim I%, J%, IT%, KE%(1)
        ReDim Kg(6, 6)
        ReDim Ld(6, 6)

        For NA As Int32 = 1 To JZ
            '--- creazione della matrice di rigidezza dell'i-esima asta (Kg(i))
            '--- nella terna globale
            IT = NT(NA)
            ' Members whose section type is 0 add nothing to the matrices. For the others, the
            ' end-node coordinates and section properties are looked up through Estr and NT, and K
            ' is scaled by 1000 before being passed on.
            If IT <> 0 Then
                I = Estr(NA, 1)
                J = Estr(NA, 2)
                MatAstaGlobale(TipoAsta(NA), DefTag, X(I), X(J), Y(I), Y(J), ZA(IT), ZAT(IT),
                                ZI(IT), K(NA) * 1000, B(NA), TrRig(NA, 1), TrRig(NA, 2),
                                KrMol(NA, 1), KrMol(NA, 2), Easta(NA), Gasta(NA),
                                Lun, SnAl, CsAl, Ld, Kg)
                ' KE is rebuilt with the member's two end nodes at indices 1 and 2, so FormaMat
                ' receives the node count 2 with this list.
                ReDim KE(2)
                For NU As Int32 = 1 To 2
                    KE(NU) = Estr(NA, NU)
                Next NU
                FormaMat(2, KE, N, Kg, NL, SB, KTT, KTA, KAA)
            End If
        Next NA
        ' The yielding-support terms are added only after every member has been assembled, into
        ' the same three stores.
        If VCed Then
            '--- assemblaggio della matrice centrale per i vincoli cedevoli (KVP(,))
            VincoliCed(IZ, N, KV, NL, SB, KTT, KTA, KAA)
        End If
    End Sub


End Module
