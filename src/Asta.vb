' Member routines: geometry, stiffness in global axes, fixed-end forces in member axes and the
' flexibility of the simply supported member. The six end values are x, y and rotation at end 1,
' then at end 2. Member axes: x from end 1 to end 2, y turned +90 degrees, rotations
' counter-clockwise. Every routine overwrites all entries of its outputs.
Module Asta
    '============================================================================================
    Public Sub Geometria(ByVal X1 As Double, ByVal X2 As Double, ByVal Y1 As Double, ByVal Y2 As Double,
                         ByRef Lun As Double, ByRef SnAl As Double, ByRef CsAl As Double, ByRef Ld(,) As Double)
        '============================================================================================
        ' Length, sine and cosine of the member and Ld, which carries member-axis components into
        ' global ones (Fglob = Ld * Floc).
        '============================================================================================
        Dim I%, J%
        Lun = Math.Sqrt((X2 - X1) ^ 2 + (Y2 - Y1) ^ 2)
        SnAl = (Y2 - Y1) / Lun
        CsAl = (X2 - X1) / Lun
        For I = 1 To 6 : For J = 1 To 6 : Ld(I, J) = 0.0# : Next J : Next I
        For I = 0 To 3 Step 3
            Ld(I + 1, I + 1) = CsAl : Ld(I + 1, I + 2) = -SnAl
            Ld(I + 2, I + 1) = SnAl : Ld(I + 2, I + 2) = CsAl
            Ld(I + 3, I + 3) = 1.0#
        Next I
    End Sub
    '============================================================================================
    Public Sub AstaInc(ByVal X1 As Double, ByVal X2 As Double, ByVal Y1 As Double, ByVal Y2 As Double,
                       ByVal E As Double, ByVal A As Double, ByVal Iner As Double,
                       ByRef Lun As Double, ByRef SnAl As Double, ByRef CsAl As Double,
                       ByRef Ld(,) As Double, ByRef Kg(,) As Double)
        '============================================================================================
        ' Member fixed at both ends (T), without shear deformation.
        '============================================================================================
        Geometria(X1, X2, Y1, Y2, Lun, SnAl, CsAl, Ld)
        KgRig(E, A, Iner, Lun, 0.0#, 0.0#, Ld, Kg)
    End Sub
    '============================================================================================
    Public Sub KgIncTag(ByVal E As Double, ByVal G As Double, ByVal It As Double, ByVal A As Double,
                        ByVal Iner As Double, ByVal Lun As Double, ByRef Ld(,) As Double, ByRef Kg(,) As Double)
        '============================================================================================
        ' Member fixed at both ends (T), with shear deformation.
        '============================================================================================
        KgRigTag(E, G, It, A, Iner, Lun, 0.0#, 0.0#, Ld, Kg)
    End Sub
    '============================================================================================
    Public Sub KgCer(ByVal TipCer As Integer, ByVal E As Double, ByVal A As Double, ByVal Iner As Double,
                     ByVal Lun As Double, ByRef Ld(,) As Double, ByRef Kg(,) As Double)
        '============================================================================================
        ' Hinge at end 1 (TipCer 1), at end 2 (2) or at both (3): the other end keeps 3EI/L, P
        ' keeps only EA/L (KgCerTag without shear deformation).
        '============================================================================================
        KgCerTag(TipCer, E, 1.0#, 0.0#, A, Iner, Lun, Ld, Kg)
    End Sub
    '============================================================================================
    Public Sub KgCerTag(ByVal TipCer As Integer, ByVal E As Double, ByVal G As Double, ByVal It As Double,
                        ByVal A As Double, ByVal Iner As Double, ByVal Lun As Double,
                        ByRef Ld(,) As Double, ByRef Kg(,) As Double)
        '============================================================================================
        ' As KgCer with shear deformation: the end left fixed takes 12EI/(L(4+fi)).
        '============================================================================================
        Dim Kl(6, 6) As Double, r#, fi#
        fi = 12 * E * Iner * It / (G * A * Lun ^ 2)
        r = 12 * E * Iner / (Lun * (4 + fi))
        Select Case TipCer
            Case 1 : Locale(E * A / Lun, 0.0#, 0.0#, r, Lun, Kl)
            Case 2 : Locale(E * A / Lun, r, 0.0#, 0.0#, Lun, Kl)
            Case Else : Locale(E * A / Lun, 0.0#, 0.0#, 0.0#, Lun, Kl)
        End Select
        Globale(Kl, 0.0#, 0.0#, Ld, Kg)
    End Sub
    '============================================================================================
    Public Sub KgMol(ByVal TipCer As Integer, ByVal E As Double, ByVal A As Double, ByVal Iner As Double,
                     ByVal Lun As Double, ByVal Kr1 As Double, ByVal Kr2 As Double,
                     ByRef Ld(,) As Double, ByRef Kg(,) As Double)
        '============================================================================================
        ' Rotational springs Kr1 (M1, M) and Kr2 (M2, M) between the nodes and the member ends.
        ' c = Kr*L/(Kr*L+3EI) is 0 for a hinge and 1 for a fixed end; an end without a spring
        ' is fixed.
        '============================================================================================
        Dim Kl(6, 6) As Double, EI#, c1#, c2#, d#
        EI = E * Iner
        c1 = 1.0# : c2 = 1.0#
        If TipCer <> 2 Then c1 = Kr1 * Lun / (Kr1 * Lun + 3 * EI)
        If TipCer <> 1 Then c2 = Kr2 * Lun / (Kr2 * Lun + 3 * EI)
        d = Lun * (4 - c1 * c2)
        Locale(E * A / Lun, 12 * EI * c1 / d, 6 * EI * c1 * c2 / d, 12 * EI * c2 / d, Lun, Kl)
        Globale(Kl, 0.0#, 0.0#, Ld, Kg)
    End Sub
    '============================================================================================
    Public Sub KgRig(ByVal E As Double, ByVal A As Double, ByVal Iner As Double, ByVal Lun As Double,
                     ByVal rigSin As Double, ByVal rigDes As Double, ByRef Ld(,) As Double, ByRef Kg(,) As Double)
        '============================================================================================
        ' Rigid end lengths rigSin*Lun at end 1 and rigDes*Lun at end 2; the flexible part between
        ' them is fixed to both.
        '============================================================================================
        Dim Kl(6, 6) As Double, Rs#, Rd#, Lf#, ei#
        Rs = rigSin * Lun : Rd = rigDes * Lun : Lf = Lun - Rs - Rd
        ei = E * Iner / Lf
        Locale(E * A / Lf, 4 * ei, 2 * ei, 4 * ei, Lf, Kl)
        Globale(Kl, Rs, Rd, Ld, Kg)
    End Sub
    '============================================================================================
    Public Sub KgRigTag(ByVal E As Double, ByVal G As Double, ByVal It As Double, ByVal A As Double,
                        ByVal Iner As Double, ByVal Lun As Double, ByVal rigSin As Double, ByVal rigDes As Double,
                        ByRef Ld(,) As Double, ByRef Kg(,) As Double)
        '============================================================================================
        ' As KgRig with shear deformation: fi = 12 E I It / (G A Lf^2), the shear area being A/It.
        '============================================================================================
        Dim Kl(6, 6) As Double, Rs#, Rd#, Lf#, ei#, fi#
        Rs = rigSin * Lun : Rd = rigDes * Lun : Lf = Lun - Rs - Rd
        fi = 12 * E * Iner * It / (G * A * Lf ^ 2)
        ei = E * Iner / (Lf * (1 + fi))
        Locale(E * A / Lf, (4 + fi) * ei, (2 - fi) * ei, (4 + fi) * ei, Lf, Kl)
        Globale(Kl, Rs, Rd, Ld, Kg)
    End Sub
    '============================================================================================
    Public Sub KgWnk(ByVal Ki As Double, ByVal B As Double, ByVal E As Double, ByVal A As Double,
                     ByVal Iner As Double, ByVal Lun As Double, ByRef Ld(,) As Double, ByRef Kg(,) As Double)
        '============================================================================================
        ' Beam on Winkler soil (W): Ki*B is the soil reaction per metre of beam and of settlement.
        '============================================================================================
        KgWnkRig(Ki, B, E, A, Iner, Lun, 0.0#, 0.0#, Ld, Kg)
    End Sub
    '============================================================================================
    Public Sub KgWnkRig(ByVal Ki As Double, ByVal B As Double, ByVal E As Double, ByVal A As Double,
                        ByVal Iner As Double, ByVal Lun As Double, ByVal rigSin As Double, ByVal rigDes As Double,
                        ByRef Ld(,) As Double, ByRef Kg(,) As Double)
        '============================================================================================
        ' Beam on Winkler soil with rigid ends (WR); the soil also lies under the rigid ends.
        ' Without soil (Ki*B = 0) the member is an ordinary one.
        '============================================================================================
        Dim Kl(6, 6) As Double, Rs#, Rd#, Lf#, EI#, kB#, la#, Sh#, Ch#, sn#, cs#, D#
        kB = Ki * B
        If kB <= 0 Then KgRig(E, A, Iner, Lun, rigSin, rigDes, Ld, Kg) : Exit Sub
        Rs = rigSin * Lun : Rd = rigDes * Lun : Lf = Lun - Rs - Rd
        EI = E * Iner
        la = (kB / (4 * EI)) ^ 0.25
        Sh = Math.Sinh(la * Lf) : Ch = Math.Cosh(la * Lf) : sn = Math.Sin(la * Lf) : cs = Math.Cos(la * Lf)
        D = Sh ^ 2 - sn ^ 2
        Kl(1, 1) = E * A / Lf : Kl(1, 4) = -Kl(1, 1) : Kl(4, 4) = Kl(1, 1)
        Kl(2, 2) = 4 * EI * la ^ 3 * (Sh * Ch + sn * cs) / D : Kl(5, 5) = Kl(2, 2)
        Kl(2, 3) = 2 * EI * la ^ 2 * (Sh ^ 2 + sn ^ 2) / D : Kl(5, 6) = -Kl(2, 3)
        Kl(2, 5) = -4 * EI * la ^ 3 * (Sh * cs + sn * Ch) / D
        Kl(2, 6) = 4 * EI * la ^ 2 * Sh * sn / D : Kl(3, 5) = -Kl(2, 6)
        Kl(3, 3) = 2 * EI * la * (Sh * Ch - sn * cs) / D : Kl(6, 6) = Kl(3, 3)
        Kl(3, 6) = 2 * EI * la * (sn * Ch - Sh * cs) / D
        ' Soil under the rigid ends, written on the ends of the flexible part.
        Kl(2, 2) += kB * Rs : Kl(2, 3) -= kB * Rs ^ 2 / 2 : Kl(3, 3) += kB * Rs ^ 3 / 3
        Kl(5, 5) += kB * Rd : Kl(5, 6) += kB * Rd ^ 2 / 2 : Kl(6, 6) += kB * Rd ^ 3 / 3
        Globale(Kl, Rs, Rd, Ld, Kg)
    End Sub
    '============================================================================================
    Public Sub SlIncQunif(ByVal FY As Double, ByVal FX As Double, ByVal Lun As Double, ByRef S(,) As Double)
        '============================================================================================
        ' Fixed-end forces on the member fixed at both ends under the uniform load FY (across)
        ' and FX (along), in member axes.
        '============================================================================================
        S(1, 1) = -FX * Lun / 2 : S(4, 1) = S(1, 1)
        S(2, 1) = -FY * Lun / 2 : S(5, 1) = S(2, 1)
        S(3, 1) = -FY * Lun ^ 2 / 12 : S(6, 1) = -S(3, 1)
    End Sub
    '============================================================================================
    Public Sub SlCerQunif(ByVal TipCer As Integer, ByVal FY As Double, ByVal FX As Double, ByVal Lun As Double,
                          ByRef S(,) As Double)
        '============================================================================================
        ' As SlIncQunif with the hinge(s) of TipCer (1, 2, 3 as KgCer).
        '============================================================================================
        SlIncQunif(FY, FX, Lun, S)
        Rilascio(TipCer, Lun, S)
    End Sub
    '============================================================================================
    Public Sub SlMolQunif(ByVal TipCer As Integer, ByVal FY As Double, ByVal FX As Double, ByVal Lun As Double,
                          ByVal Kr1 As Double, ByVal Kr2 As Double, ByVal EI As Double, ByRef S(,) As Double)
        '============================================================================================
        ' As SlIncQunif with the rotational springs of KgMol (fixity factors c1, c2).
        '============================================================================================
        Dim c1#, c2#, m1#, m2#
        c1 = 1.0# : c2 = 1.0#
        If TipCer <> 2 Then c1 = Kr1 * Lun / (Kr1 * Lun + 3 * EI)
        If TipCer <> 1 Then c2 = Kr2 * Lun / (Kr2 * Lun + 3 * EI)
        m1 = -FY * Lun ^ 2 / 4 * c1 * (2 - c2) / (4 - c1 * c2)
        m2 = FY * Lun ^ 2 / 4 * c2 * (2 - c1) / (4 - c1 * c2)
        S(1, 1) = -FX * Lun / 2 : S(4, 1) = S(1, 1)
        S(3, 1) = m1 : S(6, 1) = m2
        S(2, 1) = (m1 + m2) / Lun - FY * Lun / 2
        S(5, 1) = -FY * Lun / 2 - (m1 + m2) / Lun
    End Sub
    '============================================================================================
    Public Sub SlRigQunif(ByVal FY As Double, ByVal FX As Double, ByVal Lun As Double,
                          ByVal m As Double, ByVal n As Double, ByRef S(,) As Double)
        '============================================================================================
        ' Rigid ends m*Lun and n*Lun, load on the whole length: the flexible part is fixed at both
        ' ends and the rigid arms carry its end forces and their own load to the nodes.
        '============================================================================================
        Dim Rs#, Rd#, Lf#
        Rs = m * Lun : Rd = n * Lun : Lf = Lun - Rs - Rd
        S(1, 1) = -FX * (Rs + Lf / 2)
        S(2, 1) = -FY * (Rs + Lf / 2)
        S(3, 1) = -FY * (Rs ^ 2 / 2 + Rs * Lf / 2 + Lf ^ 2 / 12)
        S(4, 1) = -FX * (Rd + Lf / 2)
        S(5, 1) = -FY * (Rd + Lf / 2)
        S(6, 1) = FY * (Rd ^ 2 / 2 + Rd * Lf / 2 + Lf ^ 2 / 12)
    End Sub
    '============================================================================================
    Public Sub SlWnkQunif(ByVal FY As Double, ByVal FX As Double, ByVal Lun As Double, ByVal Ki As Double,
                          ByVal B As Double, ByRef Kloc(,) As Double, ByRef S(,) As Double)
        '============================================================================================
        ' Member on Winkler soil with its local matrix Kloc. Under FY the free beam settles by
        ' vp = FY/(Ki*B) with no internal forces; the fixed-end forces bring both ends back by -vp.
        '============================================================================================
        Dim I%, vp#
        If Ki * B <= 0 Then SlIncQunif(FY, FX, Lun, S) : Exit Sub
        vp = FY / (Ki * B)
        For I = 2 To 6
            S(I, 1) = -(Kloc(I, 2) + Kloc(I, 5)) * vp
        Next I
        S(1, 1) = -FX * Lun / 2 : S(4, 1) = S(1, 1)
    End Sub
    '============================================================================================
    Public Sub SlIncFM(ByVal FX As Double, ByVal FY As Double, ByVal MZ As Double, ByVal X0 As Double,
                       ByVal Lun As Double, ByRef S(,) As Double)
        '============================================================================================
        ' Fixed-end forces of the member fixed at both ends under a force FX (along), FY (across)
        ' and a counter-clockwise moment MZ at X0 m from end 1.
        '============================================================================================
        Dim a#, b#, L#
        a = X0 : b = Lun - X0 : L = Lun
        S(1, 1) = -FX * b / L
        S(4, 1) = -FX * a / L
        S(2, 1) = -FY * b ^ 2 * (3 * a + b) / L ^ 3 + 6 * MZ * a * b / L ^ 3
        S(5, 1) = -FY * a ^ 2 * (a + 3 * b) / L ^ 3 - 6 * MZ * a * b / L ^ 3
        S(3, 1) = -FY * a * b ^ 2 / L ^ 2 + MZ * b * (2 * a - b) / L ^ 2
        S(6, 1) = FY * a ^ 2 * b / L ^ 2 + MZ * a * (2 * b - a) / L ^ 2
    End Sub
    '============================================================================================
    Public Sub SlCerFM(ByVal TipCer As Integer, ByVal FX As Double, ByVal FY As Double, ByVal MZ As Double,
                       ByVal X0 As Double, ByVal Lun As Double, ByRef S(,) As Double)
        '============================================================================================
        ' As SlIncFM with the hinge(s) of TipCer (1, 2, 3 as KgCer).
        '============================================================================================
        SlIncFM(FX, FY, MZ, X0, Lun, S)
        Rilascio(TipCer, Lun, S)
    End Sub
    '============================================================================================
    Public Sub sfMN(ByVal M1 As Double, ByVal M2 As Double, ByVal N2 As Double, ByVal Lun As Double,
                    ByVal E As Double, ByVal A As Double, ByVal Iner As Double, ByRef q(,) As Double)
        '============================================================================================
        ' Simply supported member: end rotations from the chord (q(1,1), q(2,1)) under the end
        ' moments M1, M2 (sagging positive) and elongation q(3,1) under the tension N2. A member
        ' without section gives 0.
        '============================================================================================
        q(1, 1) = 0.0# : q(2, 1) = 0.0# : q(3, 1) = 0.0#
        If E * Iner * Lun <> 0 Then
            q(1, 1) = -(2 * M1 + M2) * Lun / (6 * E * Iner)
            q(2, 1) = (M1 + 2 * M2) * Lun / (6 * E * Iner)
        End If
        If E * A <> 0 Then q(3, 1) = N2 * Lun / (E * A)
    End Sub
    '============================================================================================
    Public Sub sfQunif(ByVal Qt As Double, ByVal Qa As Double, ByVal Lun As Double,
                       ByVal E As Double, ByVal A As Double, ByVal Iner As Double, ByRef q(,) As Double)
        '============================================================================================
        ' As sfMN for the uniform load Qt (across) and Qa (along).
        '============================================================================================
        q(1, 1) = 0.0# : q(2, 1) = 0.0# : q(3, 1) = 0.0#
        If E * Iner * Lun <> 0 Then
            q(1, 1) = Qt * Lun ^ 3 / (24 * E * Iner)
            q(2, 1) = -q(1, 1)
        End If
        If E * A <> 0 Then q(3, 1) = Qa * Lun ^ 2 / (2 * E * A)
    End Sub
    '============================================================================================
    Public Sub sfFM(ByVal Fa As Double, ByVal Ft As Double, ByVal MZ As Double, ByVal X0 As Double,
                    ByVal Lun As Double, ByVal E As Double, ByVal A As Double, ByVal Iner As Double,
                    ByRef q(,) As Double)
        '============================================================================================
        ' As sfMN for a force Fa (along), Ft (across) and a counter-clockwise moment MZ at X0 m
        ' from end 1.
        '============================================================================================
        Dim Da#, Db#, L#
        Da = X0 : Db = Lun - X0 : L = Lun
        q(1, 1) = 0.0# : q(2, 1) = 0.0# : q(3, 1) = 0.0#
        If E * Iner * L <> 0 Then
            q(1, 1) = (Ft * Da * Db * (L + Db) - MZ * (L ^ 2 - 3 * Db ^ 2)) / (6 * E * Iner * L)
            q(2, 1) = (-Ft * Da * Db * (L + Da) + MZ * (3 * Da ^ 2 - L ^ 2)) / (6 * E * Iner * L)
        End If
        If E * A <> 0 Then q(3, 1) = Fa * Da / (E * A)
    End Sub
    '============================================================================================
    Private Sub Locale(ByVal ea As Double, ByVal r11 As Double, ByVal r12 As Double, ByVal r22 As Double,
                       ByVal L As Double, ByRef Kl(,) As Double)
        '============================================================================================
        ' Upper triangle of the member matrix (length L, axial ea) from the stiffness of the end
        ' rotations measured from the chord, Kr = [r11 r12; r12 r22].
        '============================================================================================
        Kl(1, 1) = ea : Kl(1, 4) = -ea : Kl(4, 4) = ea
        Kl(2, 2) = (r11 + 2 * r12 + r22) / L ^ 2 : Kl(2, 5) = -Kl(2, 2) : Kl(5, 5) = Kl(2, 2)
        Kl(2, 3) = (r11 + r12) / L : Kl(3, 5) = -Kl(2, 3)
        Kl(2, 6) = (r12 + r22) / L : Kl(5, 6) = -Kl(2, 6)
        Kl(3, 3) = r11 : Kl(3, 6) = r12 : Kl(6, 6) = r22
    End Sub
    '============================================================================================
    Private Sub Globale(ByRef Kl(,) As Double, ByVal Rs As Double, ByVal Rd As Double,
                        ByRef Ld(,) As Double, ByRef Kg(,) As Double)
        '============================================================================================
        ' From the upper triangle Kl of the flexible part to Kg = Ld * H' * Kl * H * Ld' in global
        ' axes, where H carries the rigid arms Rs (end 1) and Rd (end 2): at the ends of the flexible
        ' part v = v1 + Rs*rot1 and v = v2 - Rd*rot2.
        '============================================================================================
        Dim I%, J%, K%
        Dim T(6, 6) As Double
        For I = 2 To 6 : For J = 1 To I - 1 : Kl(I, J) = Kl(J, I) : Next J : Next I
        For I = 1 To 6 : Kl(I, 3) += Rs * Kl(I, 2) : Kl(I, 6) -= Rd * Kl(I, 5) : Next I
        For J = 1 To 6 : Kl(3, J) += Rs * Kl(2, J) : Kl(6, J) -= Rd * Kl(5, J) : Next J
        For I = 1 To 6
            For J = 1 To 6
                For K = 1 To 6 : T(I, J) += Ld(I, K) * Kl(K, J) : Next K
            Next J
        Next I
        For I = 1 To 6
            For J = 1 To 6
                Kg(I, J) = 0.0#
                For K = 1 To 6 : Kg(I, J) += T(I, K) * Ld(J, K) : Next K
            Next J
        Next I
    End Sub
    '============================================================================================
    Private Sub Rilascio(ByVal TipCer As Integer, ByVal Lun As Double, ByRef S(,) As Double)
        '============================================================================================
        ' Frees the hinged end(s) of the fixed-end forces S: a moment removed at one end passes
        ' half to the other end if that end is fixed, and the shears keep the equilibrium.
        '============================================================================================
        Dim d3#, d6#
        Select Case TipCer
            Case 1 : d3 = -S(3, 1) : d6 = -0.5 * S(3, 1)
            Case 2 : d6 = -S(6, 1) : d3 = -0.5 * S(6, 1)
            Case Else : d3 = -S(3, 1) : d6 = -S(6, 1)
        End Select
        S(3, 1) += d3 : S(6, 1) += d6
        S(2, 1) += (d3 + d6) / Lun : S(5, 1) -= (d3 + d6) / Lun
    End Sub
End Module
