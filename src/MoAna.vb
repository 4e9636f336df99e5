''' <summary>
''' Computes vibration modes and spectral ordinates for seismic analysis. AnalisiModale and
''' AnalisiModale3D build a mass matrix and an influence vector R and pass them to ModiPropri, which
''' solves the generalized eigenproblem by Cholesky reduction and Jacobi rotations. ModiPropri then
''' derives periods, participation factors, modal masses and force patterns M fi. InputSpettro reads
''' a DatiSpettro from a Testo in a fixed order, Risposta evaluates that spectrum at a given period,
''' and CoeffInvMod gives the correlation coefficients between modes. The Output routines append
''' report lines to a Testo through AggiungiRiga.
''' </summary>
Module MoAna
    '============================================================================================
    ' analisi modale e spettro di risposta: K fi = omega^2 M fi sulle incognite dei traversi (2D)
    ' o degli impalcati (3D); fi normalizzati con fi' M fi = 1, modi in ordine di periodo
    ' decrescente (modo 1 = fondamentale); lo spettro e' Se/g, adimensionale
    '============================================================================================
    Public Sub AnalisiModale(ByVal Klat(,) As Double, ByVal VetMa() As Double, ByVal MasTot As Double,
                             ByVal NumTrav As Integer, ByVal NMod As Integer, ByVal MostraEr As Boolean,
                             ByRef EigVal() As Double, ByRef EigVet(,) As Double, ByRef T() As Double,
                             ByRef Part() As Double, ByRef MasMod() As Double, ByRef Forze(,) As Double,
                             ByRef VetMod() As Double, ByRef ErCod As Integer)
        '============================================================================================
        ' masse di piano VetMa(1..NumTrav); MasMod in frazione della massa totale; Klat non cambia.
        ' ErCod: 21 numero di modi, 22 massa nulla o negativa, 23 autovalore nullo o negativo,
        ' 24 Jacobi non converge
        Dim I As Integer, M(NumTrav, NumTrav) As Double, R(NumTrav) As Double
        ' ErCod is cleared here because ModiPropri only sets error codes and never resets them.
        ErCod = 0
        If NMod < 1 Or NMod > NumTrav Then
            ErCod = 21
        Else
            ' M is diagonal with the floor masses and R is all ones, so Part is the sum of each
            ' floor mass times the mode shape.
            For I = 1 To NumTrav : M(I, I) = VetMa(I) : R(I) = 1 : Next I
            ModiPropri(Klat, M, R, MasTot, NumTrav, NMod, EigVal, EigVet, T, Part, MasMod, Forze, ErCod)
        End If
        ' Both error routes exit before VetMod is filled, so VetMod keeps its old contents; with
        ' MostraEr False, only ErCod reports the error.
        If ErCod > 0 Then
            If MostraEr Then
                If ErCod = 21 Then
                    MsgBox("ERRORE 21 in AnalisiModale - numero di modi richiesto (" & NMod & ") non compreso tra 1 e il numero di traversi (" & NumTrav & ")")
                Else
                    MsgBox("ERRORE " & ErCod & " in AnalisiModale - " & TestoErrore(ErCod))
                End If
            End If
            Exit Sub
        End If
        For I = 1 To NMod : VetMod(I) = MasMod(I) : Next I
    End Sub
    '============================================================================================
    Public Sub AnalisiModale3D(ByVal Klat(,) As Double, ByVal MM(,) As Double, ByVal MassaTot As Double,
                               ByVal PSZ As Integer, ByVal nMod As Integer, ByVal AngSisma As Double,
                               ByRef EigVal() As Double, ByRef EigVet(,) As Double, ByRef T() As Double,
                               ByRef Part() As Double, ByRef MasMod() As Double, ByRef Forze(,) As Double,
                               ByRef RapMod() As Double, ByRef ER As Boolean)
        '============================================================================================
        ' incognite: x degli impalcati 1..PSZ, poi y, poi rotazione, riferite all'origine; il sisma
        ' agisce con angolo AngSisma (gradi) sull'asse x; MasMod in percentuale
        Dim I As Integer, N As Integer = 3 * PSZ, R(N) As Double, ErCod As Integer = 0
        ' Errors here always show a message box and set ER to True; ER is never set back to False.
        If nMod < 1 Or nMod > N Then
            MsgBox("ERRORE 21 in AnalisiModale3D - numero di modi richiesto (" & nMod & ") non compreso tra 1 e " & N)
            ER = True : Exit Sub
        End If
        For I = 1 To PSZ
            ' R projects the ground motion direction onto the x and y unknowns, and the rotation
            ' entries stay 0 from the Dim. Example: AngSisma = 0 gives R = 1 on x and 0 on y; 90
            ' gives 1 on y and a cosine of rounding size on x.
            R(I) = Math.Cos(AngSisma * Math.PI / 180) : R(I + PSZ) = Math.Sin(AngSisma * Math.PI / 180)
        Next I
        ModiPropri(Klat, MM, R, MassaTot, N, nMod, EigVal, EigVet, T, Part, MasMod, Forze, ErCod)
        If ErCod > 0 Then
            MsgBox("ERRORE " & ErCod & " in AnalisiModale3D - " & TestoErrore(ErCod))
            ER = True : Exit Sub
        End If
        For I = 1 To nMod
            ' ModiPropri returns fractions of MassaTot. MasMod becomes a percentage and RapMod
            ' keeps the fraction: 0.62 gives MasMod = 62 and RapMod = 0.62.
            MasMod(I) = MasMod(I) * 100 : RapMod(I) = MasMod(I) / 100
        Next I
    End Sub
    '============================================================================================
    Private Function TestoErrore(ByVal ErCod As Integer) As String
        '============================================================================================
        Select Case ErCod
            Case 22 : Return "massa di piano nulla o negativa (matrice delle masse non definita positiva)"
            Case 23 : Return "autovalore nullo o negativo (lo schema è labile)"
            ' Codes other than 22 and 23 fall here, which covers 24. Code 21 never reaches this
            ' function, because both callers report it with their own text.
            Case Else : Return "il metodo di Jacobi non converge"
        End Select
    End Function
    '============================================================================================
    Private Sub ModiPropri(ByVal K(,) As Double, ByVal M(,) As Double, ByVal R() As Double, ByVal MasTot As Double,
                           ByVal N As Integer, ByVal NMod As Integer, ByRef EigVal() As Double, ByRef EigVet(,) As Double,
                           ByRef T() As Double, ByRef Part() As Double, ByRef MasMod() As Double, ByRef Forze(,) As Double,
                           ByRef ErCod As Integer)
        '============================================================================================
        ' M = L Lt (Cholesky), A = L^-1 K L^-t (K simmetrizzata), rotazioni di Jacobi su A, autovalori
        ' in ordine crescente, fi = L^-t psi; poi per i primi NMod modi: T, Part = fi' M R (segno
        ' reso positivo), MasMod = Part^2/MasTot (frazione), Forze = M fi. K e M non cambiano
        Dim L(N, N) As Double, B(N, N) As Double, A(N, N) As Double, V(N, N) As Double
        Dim I As Integer, J As Integer, P As Integer, Q As Integer, Sw As Integer
        Dim S As Double, Th As Double, Tn As Double, C As Double, Sn As Double, X As Double, Y As Double
        Dim Fuori As Double, Diag As Double
        ' Cholesky by columns, reading only the lower triangle of M: L(J,J) comes from the
        ' diagonal minus the squares already in row J, and the entries below it follow.
        For J = 1 To N
            S = M(J, J)
            For P = 1 To J - 1 : S -= L(J, P) ^ 2 : Next P
            ' Not (S > 0) also catches NaN. A zero, negative or undefined mass, or any M that is
            ' not positive definite, stops here with 22 before any division by L(J,J).
            If Not (S > 0) Then ErCod = 22 : Exit Sub
            L(J, J) = Math.Sqrt(S)
            For I = J + 1 To N
                S = M(I, J)
                For P = 1 To J - 1 : S -= L(I, P) * L(J, P) : Next P
                L(I, J) = S / L(J, J)
            Next I
        Next J
        ' B = L^-1 K, A = L^-1 Bt
        For J = 1 To N
            For I = 1 To N
                ' Averaging K(I,J) and K(J,I) makes K symmetric as it is read, so A comes out
                ' symmetric even for a slightly unsymmetric input. Each column of B is found by
                ' forward substitution with L.
                S = (K(I, J) + K(J, I)) / 2
                For P = 1 To I - 1 : S -= L(I, P) * B(P, J) : Next P
                B(I, J) = S / L(I, I)
            Next I
        Next J
        For J = 1 To N
            For I = 1 To N
                ' Since Bt equals K L^-t, A is symmetric and has the eigenvalues omega^2 of the
                ' original problem.
                S = B(J, I)
                For P = 1 To I - 1 : S -= L(I, P) * A(P, J) : Next P
                A(I, J) = S / L(I, I)
            Next I
        Next J
        ' Jacobi ciclico: ogni rotazione annulla A(P,Q); V accumula le rotazioni
        For I = 1 To N : V(I, I) = 1 : Next I
        ' V starts as the identity, so its columns end as the orthonormal eigenvectors psi of A.
        ' There are at most 50 sweeps over all pairs P < Q, and each sweep tests convergence
        ' first.
        For Sw = 1 To 50
            Fuori = 0 : Diag = 0
            For P = 1 To N
                Diag += A(P, P) ^ 2
                For Q = P + 1 To N : Fuori += A(P, Q) ^ 2 : Next Q
            Next P
            ' The matrix counts as converged when the squared upper off-diagonal terms sum to at
            ' most 1E-28 of the squared diagonal terms, that is, a norm ratio near 1E-14.
            If Fuori <= 1.0E-28 * Diag Then Exit For
            For P = 1 To N - 1
                For Q = P + 1 To N
                    If A(P, Q) <> 0 Then
                        ' Tn is the tangent of the angle that zeroes A(P,Q). It is taken as the
                        ' smaller root, so |Tn| <= 1 and the rotation stays within 45 degrees;
                        ' equal diagonal terms (Th = 0) give exactly 45 degrees.
                        Th = (A(Q, Q) - A(P, P)) / (2 * A(P, Q))
                        If Th = 0 Then Tn = 1 Else Tn = Math.Sign(Th) / (Math.Abs(Th) + Math.Sqrt(Th * Th + 1))
                        C = 1 / Math.Sqrt(Tn * Tn + 1) : Sn = Tn * C
                        ' The column update is applied to V as well, so V accumulates every
                        ' rotation; the row update below completes the similarity transform.
                        For I = 1 To N
                            X = A(I, P) : Y = A(I, Q)
                            A(I, P) = C * X - Sn * Y : A(I, Q) = Sn * X + C * Y
                            X = V(I, P) : Y = V(I, Q)
                            V(I, P) = C * X - Sn * Y : V(I, Q) = Sn * X + C * Y
                        Next I
                        For I = 1 To N
                            X = A(P, I) : Y = A(Q, I)
                            A(P, I) = C * X - Sn * Y : A(Q, I) = Sn * X + C * Y
                        Next I
                        A(P, Q) = 0 : A(Q, P) = 0
                    End If
                Next Q
            Next P
        Next Sw
        ' A For loop that runs to completion leaves its counter one past the limit, so Sw = 51
        ' means 50 sweeps without convergence; Exit For leaves Sw at 50 or less.
        If Sw > 50 Then ErCod = 24 : Exit Sub
        ' ordinamento crescente degli autovalori (colonne di V con loro)
        For I = 1 To N - 1
            ' Selection sort in ascending order that moves the V columns along with the diagonal,
            ' so mode 1 has the smallest omega^2 and the longest period.
            P = I
            For J = I + 1 To N
                If A(J, J) < A(P, P) Then P = J
            Next J
            If P <> I Then
                X = A(I, I) : A(I, I) = A(P, P) : A(P, P) = X
                For J = 1 To N : X = V(J, I) : V(J, I) = V(J, P) : V(J, P) = X : Next J
            End If
        Next I
        ' The smallest eigenvalue must exceed 1E-12 times the magnitude of the largest. Example:
        ' 1E-10 against 400 gives 1E-10 <= 4E-10, so the code is 23.
        If A(1, 1) <= 0.000000000001 * Math.Abs(A(N, N)) Then ErCod = 23 : Exit Sub
        ' fi = L^-t psi
        For J = 1 To N
            ' Back substitution with the transpose of L, from the last unknown upward. Because psi
            ' is orthonormal, each fi satisfies fi' M fi = 1. Shapes are found for all N modes,
            ' but the other quantities only for the first NMod.
            EigVal(J) = A(J, J)
            For I = N To 1 Step -1
                S = V(I, J)
                For P = I + 1 To N : S -= L(P, I) * EigVet(P, J) : Next P
                EigVet(I, J) = S / L(I, I)
            Next I
        Next J
        For J = 1 To NMod
            ' Example with one unknown, M = 2 and K = 8: L = sqrt(2), A = 4, omega = 2 and T = pi,
            ' about 3.142 s. Then fi = 1/sqrt(2), Forze = sqrt(2), Part = sqrt(2) with R = 1, and
            ' MasMod = 2/MasTot.
            T(J) = 2 * Math.PI / Math.Sqrt(EigVal(J))
            S = 0
            For I = 1 To N
                Forze(I, J) = 0
                For P = 1 To N : Forze(I, J) += M(I, P) * EigVet(P, J) : Next P
                S += Forze(I, J) * R(I)
            Next I
            ' A mode shape has no fixed sign, so it is flipped to make the participation positive,
            ' and the forces flip with it. A mode with Part = 0 keeps the sign it came out with.
            If S < 0 Then
                S = -S
                For I = 1 To N : EigVet(I, J) = -EigVet(I, J) : Forze(I, J) = -Forze(I, J) : Next I
            End If
            Part(J) = S
            ' Over all N modes the squared Part values sum to R' M R, so the fractions total 1
            ' only when MasTot equals that quantity.
            MasMod(J) = S * S / MasTot
        Next J
    End Sub
    '============================================================================================
    Public Sub CoeffInvMod(ByVal nMod As Integer, ByVal Omega() As Double, ByVal zita As Double,
                           ByRef Rgrec(,) As Double)
        '============================================================================================
        ' coefficienti di correlazione CQC (smorzamento zita uguale per tutti i modi), r = wj/wi:
        ' rho = 8 zita^2 r^1.5 / ((1 + r) ((1 - r)^2 + 4 zita^2 r)); rho = 1 sulla diagonale
        Dim I As Integer, J As Integer, R As Double
        ' The formula gives the same value for r and 1/r, so Rgrec is symmetric, and it equals 1
        ' at r = 1. Example with zita = 0.05 and r = 1: 8 x 0.0025 / (2 x 0.01) = 1.
        For I = 1 To nMod
            For J = 1 To nMod
                If I = J Then
                    Rgrec(I, J) = 1
                ElseIf Omega(I) > 0 And Omega(J) > 0 And zita > 0 Then
                    R = Omega(J) / Omega(I)
                    Rgrec(I, J) = 8 * zita ^ 2 * R ^ 1.5 / ((1 + R) * ((1 - R) ^ 2 + 4 * zita ^ 2 * R))
                Else
                    ' Non-positive pulsations or a zita that is not positive give 0, which avoids
                    ' a negative base under the power 1.5.
                    Rgrec(I, J) = 0
                End If
            Next J
        Next I
    End Sub
    '============================================================================================
    Public Function Risposta(ByVal T As Double, ByVal Spettro As DatiSpettro) As Double
        '============================================================================================
        ' ordinata spettrale Se/g al periodo T. Tipo 1: interpolazione lineare nella tabella, costante
        ' fuori di essa. Tipi 2 e 3: forma parametrica con i rami TB, TC, TD (eta sostituito da 1/q
        ' se q > 1, da EtaAP oltre 0.8 Tiso) e, per lo spettro elastico N.T.C., il ramo oltre TE
        ' dallo spettro degli spostamenti; infine il minimo Rmin x ag/g
        Dim J As Integer, A As Double, Eta As Double, Se As Double, SD As Double
        ' Negative or NaN periods are evaluated as T = 0.
        If Not (T > 0) Then T = 0
        With Spettro
            If .TipoSpettro = 1 Then
                ' Outside the table the end ordinates are held, with no extrapolation;
                ' InputSpettro requires at least two points with increasing periods.
                If T <= .Tsp(1) Then Return .Asp(1)
                For J = 2 To .nCop
                    If T <= .Tsp(J) Then Return Funzioni.ValInterpol(T, .Tsp(J - 1), .Tsp(J), .Asp(J - 1), .Asp(J))
                Next J
                Return .Asp(.nCop)
            ElseIf .TipoSpettro = 2 Or .TipoSpettro = 3 Then
                A = .Alfa * .I
                If .q > 1 Then Eta = 1 / .q Else Eta = .Eta
                ' From 0.8 Tiso onward, EtaAP replaces Eta whatever the value of q.
                If .Tiso > 0 And T >= 0.8 * .Tiso Then Eta = .EtaAP
                ' Example with A = 0.25, S = 1, Eta = 1, Beta = 2.5, TB = 0.15, TC = 0.5, TD = 2
                ' and K1 = 1: T = 0.1 gives 0.25 x (1 + 0.1/0.15 x 1.5) = 0.5, T = 0.3 gives
                ' 0.625, and T = 1 gives 0.3125. With TB = 0 this branch is never taken.
                If T < .TB Then
                    Se = A * .S * (1 + T / .TB * (Eta * .Beta - 1))
                ElseIf T < .TC Then
                    Se = A * .S * Eta * .Beta
                ' With TD = 0 the 1/T^K1 branch holds at every longer period.
                ElseIf .TD = 0 Or T < .TD Then
                    Se = A * .S * Eta * .Beta * (.TC / T) ^ .K1
                Else
                    Se = A * .S * Eta * .Beta * (.TC / .TD) ^ .K1 * (.TD / T) ^ .K2
                End If
                ' This branch is used only by elastic spectra with TE and TF set, which
                ' InputSpettro prepares for type 3; Se is then the displacement SD times (2
                ' pi/T)^2.
                If .TE > 0 And .TF > .TE And .q <= 1 And T > .TE Then
                    ' spostamento spettrale SDe/g, che oltre TF resta dg/g = 0.025 ag/g S TC TD
                    SD = 0.025 * A * .S * .TC * .TD * (.Beta * Eta + (1 - .Beta * Eta) * (Math.Min(T, .TF) - .TE) / (.TF - .TE))
                    Se = SD * (2 * Math.PI / T) ^ 2
                End If
                ' Rmin multiplies A, which already includes I; Rmin = 0 turns the floor off.
                Return Math.Max(Se, .Rmin * A)
            End If
        End With
        Return 0
    End Function
    '============================================================================================
    Public Sub InputSpettro(ByRef tInp As Testo, ByRef tEco As Testo, ByVal PushOv As Boolean,
                            ByRef Spettro As DatiSpettro, ByRef ER As Boolean)
        '============================================================================================
        ' TipoSpettro, poi: 1) nCop e nCop coppie periodo, Se/g; 2) ag/g, S, beta, TB, TC, TD, K1,
        ' K2, smorzamento (%), e se non e' un pushover I, q, Rmin; 3) ag/g, Fo, TC*, sottosuolo,
        ' categoria topografica, posizione sul pendio (%), smorzamento (%), Tiso, smorzamento
        ' dell'isolamento (%), e se non e' un pushover q. Il pushover usa lo spettro elastico
        ' (I = 1, q = 1, Rmin = 0). ER diventa True su errore e non e' mai azzerato
        Dim ErL As Integer = 0, J As Integer, Msg As String = "", AMax As Double, SS As Double, CC As Double, ST As Double
        Spettro = New DatiSpettro
        With Spettro
            ' Once the data run out, ErL stays -1 and every later value reads as Val of an empty
            ' string, which is 0. Reading still goes on to the end, each echo line carries the
            ' flag, and the routine returns ER = True without a message box of its own.
            .TipoSpettro = Val(PrelevaStringa(tInp, ErL))
            Select Case .TipoSpettro
                Case 1
                    EcoDati(tEco, "'--- spettro di risposta di tipo 1 - assegnato per punti", ErL <> 0)
                    .nCop = Val(PrelevaStringa(tInp, ErL))
                    EcoDati(tEco, "'---    " & .nCop & " coppie periodo (s), Se/g", ErL <> 0)
                    If .nCop < 2 Then
                        Msg = "lo spettro per punti richiede almeno 2 coppie"
                    Else
                        ReDim .Tsp(.nCop), .Asp(.nCop)
                        For J = 1 To .nCop
                            ' Example for TC below: ordinates 0.2, 0.5, 0.5 and 0.3 at periods 0,
                            ' 0.2, 0.6 and 1 give TC = 0.6, because the comparison also accepts
                            ' ties.
                            .Tsp(J) = Val(PrelevaStringa(tInp, ErL)) : .Asp(J) = Val(PrelevaStringa(tInp, ErL))
                            EcoDati(tEco, "'---    T = " & .Tsp(J) & "   Se/g = " & .Asp(J), ErL <> 0)
                            If .Asp(J) <= 0 Or .Tsp(J) < 0 Or (J > 1 AndAlso .Tsp(J) <= .Tsp(J - 1)) Then
                                Msg = "nello spettro per punti i periodi devono crescere da 0 in su e le ordinate essere maggiori di 0"
                            End If
                            ' TC: periodo dell'ultima ordinata massima (fine del tratto costante)
                            If .Asp(J) >= AMax Then AMax = .Asp(J) : .TC = .Tsp(J)
                        Next J
                    End If
                Case 2
                    EcoDati(tEco, "'--- spettro di risposta di tipo 2 - forma parametrica", ErL <> 0)
                    .Alfa = Val(PrelevaStringa(tInp, ErL)) : .S = Val(PrelevaStringa(tInp, ErL)) : .Beta = Val(PrelevaStringa(tInp, ErL))
                    EcoDati(tEco, "'---    ag/g = " & .Alfa & "   S = " & .S & "   beta = " & .Beta, ErL <> 0)
                    .TB = Val(PrelevaStringa(tInp, ErL)) : .TC = Val(PrelevaStringa(tInp, ErL)) : .TD = Val(PrelevaStringa(tInp, ErL))
                    .K1 = Val(PrelevaStringa(tInp, ErL)) : .K2 = Val(PrelevaStringa(tInp, ErL))
                    EcoDati(tEco, "'---    TB = " & .TB & "   TC = " & .TC & "   TD = " & .TD & "   K1 = " & .K1 & "   K2 = " & .K2, ErL <> 0)
                    .Smorz = Val(PrelevaStringa(tInp, ErL))
                    EcoDati(tEco, "'---    smorzamento = " & .Smorz & " %", ErL <> 0)
                    If PushOv Then
                        ' In a pushover I, q and Rmin are not read, so type 2 data are three
                        ' values shorter.
                        .I = 1 : .q = 1 : .Rmin = 0
                        EcoDati(tEco, "'---    pushover: spettro elastico (q = 1)", ErL <> 0)
                    Else
                        .I = Val(PrelevaStringa(tInp, ErL)) : .q = Val(PrelevaStringa(tInp, ErL)) : .Rmin = Val(PrelevaStringa(tInp, ErL))
                        EcoDati(tEco, "'---    I = " & .I & "   q = " & .q & "   ordinata minima = " & .Rmin & " x ag/g", ErL <> 0)
                    End If
                    ' Validation runs after all the reads, so a bad value does not shift the
                    ' values read after it. Each block sets at most one message, and a later block
                    ' can overwrite it.
                    If .Alfa <= 0 Or .S <= 0 Or .Beta <= 0 Or .I <= 0 Then
                        Msg = "ag/g, S, beta e I devono essere maggiori di 0"
                    ElseIf .TB < 0 Or .TC <= 0 Or .TC < .TB Or (.TD <> 0 And .TD < .TC) Then
                        Msg = "periodi dello spettro non ammissibili (0 <= TB <= TC <= TD, TC > 0, TD = 0 se manca)"
                    ElseIf .K1 < 0 Or .K2 < 0 Or .Smorz < 0 Or .q < 1 Or .Rmin < 0 Then
                        Msg = "K1, K2, smorzamento e ordinata minima non possono essere negativi, q non minore di 1"
                    End If
                    ' Eta comes from the damping in percent, with a floor of 0.55: 5 % gives 1,
                    ' and 10 % gives sqrt(10/15), about 0.816.
                    .Eta = Math.Max(Math.Sqrt(10 / (5 + .Smorz)), 0.55)
                Case 3
                    EcoDati(tEco, "'--- spettro di risposta di tipo 3 - N.T.C.", ErL <> 0)
                    .Alfa = Val(PrelevaStringa(tInp, ErL)) : .Fo = Val(PrelevaStringa(tInp, ErL)) : .TC_star = Val(PrelevaStringa(tInp, ErL))
                    EcoDati(tEco, "'---    ag/g = " & .Alfa & "   Fo = " & .Fo & "   TC* = " & .TC_star, ErL <> 0)
                    .Suolo = UCase(PrelevaStringa(tInp, ErL)) : .CatTop = UCase(PrelevaStringa(tInp, ErL)) : .PercPend = Val(PrelevaStringa(tInp, ErL))
                    EcoDati(tEco, "'---    sottosuolo " & .Suolo & "   categoria topografica " & .CatTop & "   posizione sul pendio " & .PercPend & " %", ErL <> 0)
                    .Smorz = Val(PrelevaStringa(tInp, ErL)) : .Tiso = Val(PrelevaStringa(tInp, ErL)) : .SmorzAP = Val(PrelevaStringa(tInp, ErL))
                    EcoDati(tEco, "'---    smorzamento = " & .Smorz & " %   Tiso = " & .Tiso & "   smorzamento isolamento = " & .SmorzAP & " %", ErL <> 0)
                    .I = 1
                    If PushOv Then
                        .q = 1
                        EcoDati(tEco, "'---    pushover: spettro elastico (q = 1)", ErL <> 0)
                    Else
                        .q = Val(PrelevaStringa(tInp, ErL))
                        EcoDati(tEco, "'---    q = " & .q, ErL <> 0)
                    End If
                    ' tabelle N.T.C.: SS e CC dal sottosuolo, ST dalla categoria topografica
                    SS = 1 : CC = 1 : .TE = 6
                    Select Case .Suolo
                        Case "A" : .TE = 4.5
                        ' Example with Fo = 2.5 and ag/g = 0.2: 1.4 - 0.4 x 2.5 x 0.2 = 1.2, which
                        ' lies within the bounds, so SS = 1.2.
                        Case "B" : SS = Math.Min(Math.Max(1.4 - 0.4 * .Fo * .Alfa, 1), 1.2) : CC = 1.1 * .TC_star ^ -0.2 : .TE = 5
                        Case "C" : SS = Math.Min(Math.Max(1.7 - 0.6 * .Fo * .Alfa, 1), 1.5) : CC = 1.05 * .TC_star ^ -0.33
                        Case "D" : SS = Math.Min(Math.Max(2.4 - 1.5 * .Fo * .Alfa, 0.9), 1.8) : CC = 1.25 * .TC_star ^ -0.5
                        Case "E" : SS = Math.Min(Math.Max(2 - 1.1 * .Fo * .Alfa, 1), 1.6) : CC = 1.15 * .TC_star ^ -0.4
                        ' An unknown category leaves SS = 1, CC = 1 and TE = 6, so the derived
                        ' fields are still filled, but Msg fails the input unless a later check
                        ' replaces the message.
                        Case Else : Msg = "categoria di sottosuolo non ammissibile (A, B, C, D o E)"
                    End Select
                    Select Case .CatTop
                        Case "T1" : ST = 1
                        Case "T2", "T3" : ST = 1.2
                        Case "T4" : ST = 1.4
                        Case Else : Msg = "categoria topografica non ammissibile (T1, T2, T3 o T4)"
                    End Select
                    If .Alfa <= 0 Or .Fo <= 0 Or .TC_star <= 0 Then
                        Msg = "ag/g, Fo e TC* devono essere maggiori di 0"
                    ElseIf .PercPend < 0 Or .PercPend > 100 Or .Smorz < 0 Or .Tiso < 0 Or .SmorzAP < 0 Or .q < 1 Then
                        Msg = "posizione sul pendio fuori da 0-100 %, smorzamenti o Tiso negativi, o q minore di 1"
                    End If
                    ' ST decresce linearmente dalla cresta (100 %) alla base (0 %) del pendio
                    .S = SS * (1 + (ST - 1) * .PercPend / 100)
                    ' Example for S just computed: ST = 1.2 at 50 % gives S = SS x 1.1, and at 0 %
                    ' S = SS.
                    .Beta = .Fo : .K1 = 1 : .K2 = 2
                    ' Example: ag/g = 0.2 gives TD = 4 x 0.2 + 1.6 = 2.4 s.
                    .TC = CC * .TC_star : .TB = .TC / 3 : .TD = 4 * .Alfa + 1.6 : .TF = 10
                    .Eta = Math.Max(Math.Sqrt(10 / (5 + .Smorz)), 0.55)
                    .EtaAP = Math.Max(Math.Sqrt(10 / (5 + .SmorzAP)), 0.55)
                    ' The 0.2 floor applies only to spectra reduced by q.
                    If .q > 1 Then .Rmin = 0.2
                Case Else
                    EcoDati(tEco, "'--- spettro di risposta di tipo " & .TipoSpettro, True)
                    Msg = "tipo di spettro non ammissibile (indicare 1, 2 o 3)"
            End Select
        End With
        ' Running out of data ends the routine before any message box; otherwise a single message
        ' shows the last Msg set.
        If ErL <> 0 Then ER = True : Exit Sub
        If Msg <> "" Then
            MsgBox("Esecuzione interrotta: " & Msg, MsgBoxStyle.Exclamation, "Errore nel file dati")
            ER = True
        End If
    End Sub
    '============================================================================================
    Public Sub OutputSpettro(ByRef Txt As Testo, ByVal Spettro As DatiSpettro)
        '============================================================================================
        Dim J As Integer
        ' Type 1 prints its points and returns; types 2 and 3 print their own header lines and
        ' then share the parameter lines below.
        AggiungiRiga(Txt, "") : AggiungiRiga(Txt, "") : AggiungiRiga(Txt, "SPETTRO DI RISPOSTA") : AggiungiRiga(Txt, "")
        With Spettro
            Select Case .TipoSpettro
                Case 1
                    AggiungiRiga(Txt, "spettro assegnato per punti (" & .nCop & " coppie)") : AggiungiRiga(Txt, "")
                    AggiungiRiga(Txt, "   periodo (s)      Se/g") : AggiungiRiga(Txt, "")
                    For J = 1 To .nCop
                        AggiungiRiga(Txt, NumFormat("   ###.###      ", .Tsp(J)) & NumFormat("##.####", .Asp(J)))
                    Next J
                    Exit Sub
                Case 2
                    AggiungiRiga(Txt, "spettro parametrico (forma D.M. 16.1.1996 / Eurocodice 8)")
                    AggiungiRiga(Txt, NumFormat("accelerazione al suolo        ag/g = ##.####", .Alfa))
                    AggiungiRiga(Txt, NumFormat("coefficiente di importanza       I = ##.###", .I))
                    AggiungiRiga(Txt, NumFormat("coefficiente di suolo            S = ##.###", .S))
                    AggiungiRiga(Txt, NumFormat("amplificazione spettrale      beta = ##.###", .Beta))
                Case 3
                    AggiungiRiga(Txt, "spettro di risposta secondo N.T.C.")
                    AggiungiRiga(Txt, NumFormat("accelerazione su suolo rigido ag/g = ##.####", .Alfa))
                    AggiungiRiga(Txt, NumFormat("Fo = ##.###", .Fo) & NumFormat("   TC* = ##.### s", .TC_star))
                    AggiungiRiga(Txt, "categoria di sottosuolo " & .Suolo)
                    AggiungiRiga(Txt, "categoria topografica " & .CatTop & NumFormat(" - posizione sul pendio ###.# %", .PercPend))
                    AggiungiRiga(Txt, NumFormat("S = SS x ST = ##.###", .S))
                Case Else
                    AggiungiRiga(Txt, "spettro non definito")
                    Exit Sub
            End Select
            AggiungiRiga(Txt, NumFormat("TB = ##.### s", .TB) & NumFormat("   TC = ##.### s", .TC) & NumFormat("   TD = ##.### s", .TD))
            AggiungiRiga(Txt, NumFormat("esponenti K1 = ##.###", .K1) & NumFormat("   K2 = ##.###", .K2))
            AggiungiRiga(Txt, NumFormat("smorzamento = ###.## %", .Smorz) & NumFormat("   eta = ##.###", .Eta))
            If .Tiso > 0 Then
                AggiungiRiga(Txt, NumFormat("periodo di isolamento Tiso = ##.### s", .Tiso) & NumFormat("   smorzamento = ###.## %", .SmorzAP) & NumFormat("   eta = ##.###", .EtaAP))
            End If
            If .q <= 1 Then
                AggiungiRiga(Txt, NumFormat("fattore di struttura q = ##.##", .q) & " (spettro elastico)")
                ' The TE, TF line appears only for elastic spectra that have TE set.
                If .TE > 0 Then AggiungiRiga(Txt, NumFormat("spostamenti: TE = ##.### s", .TE) & NumFormat("   TF = ##.### s", .TF))
            Else
                AggiungiRiga(Txt, NumFormat("fattore di struttura q = ##.##", .q))
            End If
            If .Rmin > 0 Then AggiungiRiga(Txt, NumFormat("ordinata minima = ##.### x ag/g", .Rmin))
        End With
    End Sub
    '============================================================================================
    Public Sub OutputModi(ByRef Txt As Testo, ByVal SistInt As Boolean, ByVal NumT As Integer, ByVal M As Integer,
                          ByVal EigVal() As Double, ByVal EigVet(,) As Double, ByVal T() As Double,
                          ByVal Beta() As Double, ByVal Part() As Double, ByVal MasMod() As Double,
                          ByVal FX(,) As Double)
        '============================================================================================
        ' dati del modo M; MasMod e' una frazione; i traversi dall'alto
        Dim J As Integer
        ' MasMod is a fraction here and is scaled to a percentage for OutputModo, while
        ' OutputModi3D passes it unchanged because AnalisiModale3D stores percentages.
        OutputModo(Txt, M, EigVal, T, Beta, Part, MasMod(M) * 100)
        AggiungiRiga(Txt, "")
        AggiungiRiga(Txt, " traverso    forma modale    forza " & If(SistInt, "(kN)", "(t)")) : AggiungiRiga(Txt, "")
        ' Floors are printed from the top down, each with its shape component and force FX; the
        ' unit label and the number format follow SistInt.
        For J = NumT To 1 Step -1
            AggiungiRiga(Txt, NumFormat("    ##    ", J) & NumFormat("   ###.######", EigVet(J, M)) & NumFormat(If(SistInt, "      #######.##", "      ######.###"), FX(J, M)))
        Next J
    End Sub
    '============================================================================================
    Public Sub OutputModi3D(ByRef Txt As Testo, ByVal SistInt As Boolean, ByVal PSZ As Integer, ByRef NuMod As Integer,
                            ByVal EigVal() As Double, ByVal EigVet(,) As Double, ByVal T() As Double,
                            ByVal Beta() As Double, ByVal Part() As Double, ByVal MasMod() As Double,
                            ByVal Vuoto1 As Double, ByVal Vuoto2 As Double, ByVal Vuoto3 As Double)
        '============================================================================================
        ' dati del modo NuMod (non cambia); MasMod e' gia' in percentuale; forze e spostamenti li
        ' stampa il chiamante
        Dim K As Integer
        OutputModo(Txt, NuMod, EigVal, T, Beta, Part, MasMod(NuMod))
        AggiungiRiga(Txt, "") : AggiungiRiga(Txt, "FORMA MODALE")
        AggiungiRiga(Txt, "Impalcato        ux           uy           rot") : AggiungiRiga(Txt, "")
        ' The three components of floor K sit at K, K + PSZ and K + 2 PSZ, which is the x, y,
        ' rotation order of the unknowns in AnalisiModale3D.
        For K = PSZ To 1 Step -1
            AggiungiRiga(Txt, NumFormat("   ###   ", K) & NumFormat("  ##.####^^^^", EigVet(K, NuMod)) & NumFormat("  ##.####^^^^", EigVet(K + PSZ, NuMod)) & NumFormat("  ##.####^^^^", EigVet(K + 2 * PSZ, NuMod)))
        Next K
    End Sub
    '============================================================================================
    Private Sub OutputModo(ByRef Txt As Testo, ByVal M As Integer, ByVal EigVal() As Double, ByVal T() As Double,
                           ByVal Beta() As Double, ByVal Part() As Double, ByVal MasPerc As Double)
        '============================================================================================
        AggiungiRiga(Txt, "") : AggiungiRiga(Txt, "") : AggiungiRiga(Txt, "ANALISI MODALE - modo n. " & M) : AggiungiRiga(Txt, "")
        AggiungiRiga(Txt, NumFormat("periodo T = ###.#### s", T(M)))
        ' omega is recomputed as the square root of the eigenvalue.
        AggiungiRiga(Txt, NumFormat("pulsazione omega = ####.### rad/s", Math.Sqrt(EigVal(M))))
        AggiungiRiga(Txt, NumFormat("ordinata spettrale Se/g = ##.####", Beta(M)))
        AggiungiRiga(Txt, NumFormat("coefficiente di partecipazione = ####.####", Part(M)))
        AggiungiRiga(Txt, NumFormat("massa modale = ###.## % della massa totale", MasPerc))
    End Sub
End Module
