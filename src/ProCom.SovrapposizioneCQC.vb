' Combines the per-mode results in RMod into one envelope result by applying, for every quantity,
' the quadratic form sum over m and h of Rgrec(m, h) * value(m) * value(h) and taking its square
' root. The function walks five groups of indexed quantities in turn (IZ, JZ, NG, NZ and NL
' entries), then handles the scalar Vb. Each group follows the same steps: sum, snap tiny
' negatives to zero for some fields, take the square root, then restore the sign taken from the
' mode at index ModPrinc. The function reads RMod and Rgrec without changing them and builds a
' fresh RisultatiGen.
Partial Module ProCom
    ''' <summary>
    ''' RMod must be valid for indexes 1 to nMod and for ModPrinc, and Rgrec for (1..nMod, 1..nMod);
    ''' each RMod entry must hold arrays at least as long as the sizes passed here. Worked example
    ''' with two modes, values 3 and -4, Rgrec = [[1, 0.5], [0.5, 1]]: 9 + 0.5*3*(-4) + 0.5*(-4)*3 +
    ''' 16 = 13, sqrt = 3.606, and with ModPrinc = 2 the result is -3.606. With Rgrec as the
    ''' identity the same inputs give sqrt(25) = 5.
    ''' </summary>
    Function SovrapposizioneCQC(RMod() As RisultatiGen, IZ As Integer, JZ As Integer, NL As Integer, NG As Integer, NZ As Integer, nMod As Integer, ModPrinc As Integer, Rgrec(,) As Double) As RisultatiGen
        ' Every array of R is allocated here by ReDim without Preserve, so each starts out filled
        ' with default values before the sums run.
        Dim R As RisultatiGen
        ' Arrays are sized to their upper bound, so index 0 exists, but the loops below start at 1
        ' except for the per-segment arrays inside CarSoll.
        ReDim R.vx(IZ)
        ReDim R.vy(IZ)
        ReDim R.rot(IZ)
        ReDim R.AzVel(IZ, 3)
        ReDim R.AzVfix(IZ, 3)
        ReDim R.AzSquil(IZ, 3)
        ReDim R.ForPia(NG)
        ReDim R.TagPia(NG)
        ReDim R.M1(JZ)
        ReDim R.M2(JZ)
        ReDim R.V1(JZ)
        ReDim R.V2(JZ)
        ReDim R.N1(JZ)
        ReDim R.N2(JZ)
        ReDim R.CarSoll(JZ)
        ReDim R.RigTrasl(JZ)
        ReDim R.fi1(JZ)
        ReDim R.fi2(JZ)
        ReDim R.Delta(JZ)
        ' The array named R inside the result R is sized by NZ and filled in its own loop further
        ' down.
        ReDim R.R(NZ)
        ReDim R.SpAs(NL)
        ReDim R.SpRe(NL)
        ' The counters are 16-bit, so a count above 32767 in IZ, JZ, NG, NZ, NL or nMod would
        ' overflow the loop variable.
        Dim nT As Int16, i As Int16, j As Int16, k As Short, h As Short, m As Int16, n As Int16
        ' First group: three scalar values per index, plus three components for each of AzVel,
        ' AzVfix and AzSquil.
        For i = 1 To IZ
            R.vx(i) = 0
            R.vy(i) = 0
            R.rot(i) = 0
            R.AzVel(i, 1) = 0
            R.AzVel(i, 2) = 0
            R.AzVel(i, 3) = 0
            R.AzVfix(i, 1) = 0
            R.AzVfix(i, 2) = 0
            R.AzVfix(i, 3) = 0
            R.AzSquil(i, 1) = 0
            R.AzSquil(i, 2) = 0
            R.AzSquil(i, 3) = 0
            ' The double loop visits every ordered pair (m, h), including m = h and both (m, h)
            ' and (h, m). A symmetric Rgrec therefore counts each cross term twice.
            For m = 1 To nMod
                For h = 1 To nMod
                    R.vx(i) = R.vx(i) + Rgrec(m, h) * RMod(m).vx(i) * RMod(h).vx(i)
                    R.vy(i) = R.vy(i) + Rgrec(m, h) * RMod(m).vy(i) * RMod(h).vy(i)
                    R.rot(i) = R.rot(i) + Rgrec(m, h) * RMod(m).rot(i) * RMod(h).rot(i)
                    R.AzVel(i, 1) = R.AzVel(i, 1) + Rgrec(m, h) * RMod(m).AzVel(i, 1) * RMod(h).AzVel(i, 1)
                    R.AzVel(i, 2) = R.AzVel(i, 2) + Rgrec(m, h) * RMod(m).AzVel(i, 2) * RMod(h).AzVel(i, 2)
                    R.AzVel(i, 3) = R.AzVel(i, 3) + Rgrec(m, h) * RMod(m).AzVel(i, 3) * RMod(h).AzVel(i, 3)
                    R.AzVfix(i, 1) = R.AzVfix(i, 1) + Rgrec(m, h) * RMod(m).AzVfix(i, 1) * RMod(h).AzVfix(i, 1)
                    R.AzVfix(i, 2) = R.AzVfix(i, 2) + Rgrec(m, h) * RMod(m).AzVfix(i, 2) * RMod(h).AzVfix(i, 2)
                    R.AzVfix(i, 3) = R.AzVfix(i, 3) + Rgrec(m, h) * RMod(m).AzVfix(i, 3) * RMod(h).AzVfix(i, 3)
                    R.AzSquil(i, 1) = R.AzSquil(i, 1) + Rgrec(m, h) * RMod(m).AzSquil(i, 1) * RMod(h).AzSquil(i, 1)
                    R.AzSquil(i, 2) = R.AzSquil(i, 2) + Rgrec(m, h) * RMod(m).AzSquil(i, 2) * RMod(h).AzSquil(i, 2)
                    R.AzSquil(i, 3) = R.AzSquil(i, 3) + Rgrec(m, h) * RMod(m).AzSquil(i, 3) * RMod(h).AzSquil(i, 3)
                Next h
            Next m
            ' Sums that come out slightly below zero from rounding, down to -1e-11, are set to 0
            ' so that Math.Sqrt gets a valid argument. Only vx, vy and rot get this step in this
            ' group. Math.Sqrt returns NaN for any negative input that reaches it.
            If R.vx(i) < 0 And R.vx(i) > -0.00000000001 Then
                R.vx(i) = 0
            End If
            If R.vy(i) < 0 And R.vy(i) > -0.00000000001 Then
                R.vy(i) = 0
            End If
            If R.rot(i) < 0 And R.rot(i) > -0.00000000001 Then
                R.rot(i) = 0
            End If
            ' The square root of the quadratic form is always non-negative, so the sign is lost at
            ' this point and has to be restored below.
            R.vx(i) = Math.Sqrt(R.vx(i))
            R.vy(i) = Math.Sqrt(R.vy(i))
            R.rot(i) = Math.Sqrt(R.rot(i))
            R.AzVel(i, 1) = Math.Sqrt(R.AzVel(i, 1))
            R.AzVel(i, 2) = Math.Sqrt(R.AzVel(i, 2))
            R.AzVel(i, 3) = Math.Sqrt(R.AzVel(i, 3))
            R.AzVfix(i, 1) = Math.Sqrt(R.AzVfix(i, 1))
            R.AzVfix(i, 2) = Math.Sqrt(R.AzVfix(i, 2))
            R.AzVfix(i, 3) = Math.Sqrt(R.AzVfix(i, 3))
            R.AzSquil(i, 1) = Math.Sqrt(R.AzSquil(i, 1))
            R.AzSquil(i, 2) = Math.Sqrt(R.AzSquil(i, 2))
            R.AzSquil(i, 3) = Math.Sqrt(R.AzSquil(i, 3))
            ' Each combined value takes the sign of the same quantity in mode ModPrinc. When that
            ' mode's value is exactly zero, Math.Sign returns 0 and the result keeps its
            ' non-negative magnitude instead of being zeroed.
            If Math.Sign(RMod(ModPrinc).vx(i)) <> 0 Then
                R.vx(i) = R.vx(i) * Math.Sign(RMod(ModPrinc).vx(i))
            End If
            If Math.Sign(RMod(ModPrinc).vy(i)) <> 0 Then
                R.vy(i) = R.vy(i) * Math.Sign(RMod(ModPrinc).vy(i))
            End If
            If Math.Sign(RMod(ModPrinc).rot(i)) <> 0 Then
                R.rot(i) = R.rot(i) * Math.Sign(RMod(ModPrinc).rot(i))
            End If
            If Math.Sign(RMod(ModPrinc).AzVel(i, 1)) <> 0 Then
                R.AzVel(i, 1) = R.AzVel(i, 1) * Math.Sign(RMod(ModPrinc).AzVel(i, 1))
            End If
            If Math.Sign(RMod(ModPrinc).AzVel(i, 2)) <> 0 Then
                R.AzVel(i, 2) = R.AzVel(i, 2) * Math.Sign(RMod(ModPrinc).AzVel(i, 2))
            End If
            If Math.Sign(RMod(ModPrinc).AzVel(i, 3)) <> 0 Then
                R.AzVel(i, 3) = R.AzVel(i, 3) * Math.Sign(RMod(ModPrinc).AzVel(i, 3))
            End If
            If Math.Sign(RMod(ModPrinc).AzVfix(i, 1)) <> 0 Then
                R.AzVfix(i, 1) = R.AzVfix(i, 1) * Math.Sign(RMod(ModPrinc).AzVfix(i, 1))
            End If
            If Math.Sign(RMod(ModPrinc).AzVfix(i, 2)) <> 0 Then
                R.AzVfix(i, 2) = R.AzVfix(i, 2) * Math.Sign(RMod(ModPrinc).AzVfix(i, 2))
            End If
            If Math.Sign(RMod(ModPrinc).AzVfix(i, 3)) <> 0 Then
                R.AzVfix(i, 3) = R.AzVfix(i, 3) * Math.Sign(RMod(ModPrinc).AzVfix(i, 3))
            End If
            If Math.Sign(RMod(ModPrinc).AzSquil(i, 1)) <> 0 Then
                R.AzSquil(i, 1) = R.AzSquil(i, 1) * Math.Sign(RMod(ModPrinc).AzSquil(i, 1))
            End If
            If Math.Sign(RMod(ModPrinc).AzSquil(i, 2)) <> 0 Then
                R.AzSquil(i, 2) = R.AzSquil(i, 2) * Math.Sign(RMod(ModPrinc).AzSquil(i, 2))
            End If
            If Math.Sign(RMod(ModPrinc).AzSquil(i, 3)) <> 0 Then
                R.AzSquil(i, 3) = R.AzSquil(i, 3) * Math.Sign(RMod(ModPrinc).AzSquil(i, 3))
            End If
        Next i
        ' Second group: nine values per index, plus six per-segment arrays inside each CarSoll
        ' entry.
        For j = 1 To JZ
            ' The segment count is read from R's own CarSoll entry. It sets the upper bound of the
            ' per-segment arrays, which are then indexed 0 to nT.
            nT = R.CarSoll(j).nTratti
            ' ReDim gives fresh zeroed arrays, so the segment sums below start from zero without
            ' an explicit reset.
            ReDim R.CarSoll(j).M1(nT)
            ReDim R.CarSoll(j).M2(nT)
            ReDim R.CarSoll(j).V1(nT)
            ReDim R.CarSoll(j).V2(nT)
            ReDim R.CarSoll(j).N1(nT)
            ReDim R.CarSoll(j).N2(nT)
            R.M1(j) = 0
            R.M2(j) = 0
            R.V1(j) = 0
            R.V2(j) = 0
            R.N1(j) = 0
            R.N2(j) = 0
            R.fi1(j) = 0
            R.fi2(j) = 0
            R.Delta(j) = 0
            For m = 1 To nMod
                For h = 1 To nMod
                    R.M1(j) = R.M1(j) + Rgrec(m, h) * RMod(m).M1(j) * RMod(h).M1(j)
                    R.M2(j) = R.M2(j) + Rgrec(m, h) * RMod(m).M2(j) * RMod(h).M2(j)
                    R.V1(j) = R.V1(j) + Rgrec(m, h) * RMod(m).V1(j) * RMod(h).V1(j)
                    R.V2(j) = R.V2(j) + Rgrec(m, h) * RMod(m).V2(j) * RMod(h).V2(j)
                    R.N1(j) = R.N1(j) + Rgrec(m, h) * RMod(m).N1(j) * RMod(h).N1(j)
                    R.N2(j) = R.N2(j) + Rgrec(m, h) * RMod(m).N2(j) * RMod(h).N2(j)
                    R.fi1(j) = R.fi1(j) + Rgrec(m, h) * RMod(m).fi1(j) * RMod(h).fi1(j)
                    R.fi2(j) = R.fi2(j) + Rgrec(m, h) * RMod(m).fi2(j) * RMod(h).fi2(j)
                    R.Delta(j) = R.Delta(j) + Rgrec(m, h) * RMod(m).Delta(j) * RMod(h).Delta(j)
                    ' The segment arrays are accumulated inside the same mode-pair loop, so each
                    ' RMod entry's CarSoll(j) arrays must reach at least index nT.
                    For n = 0 To nT
                        R.CarSoll(j).M1(n) = R.CarSoll(j).M1(n) + Rgrec(m, h) * RMod(m).CarSoll(j).M1(n) * RMod(h).CarSoll(j).M1(n)
                        R.CarSoll(j).M2(n) = R.CarSoll(j).M2(n) + Rgrec(m, h) * RMod(m).CarSoll(j).M2(n) * RMod(h).CarSoll(j).M2(n)
                        R.CarSoll(j).V1(n) = R.CarSoll(j).V1(n) + Rgrec(m, h) * RMod(m).CarSoll(j).V1(n) * RMod(h).CarSoll(j).V1(n)
                        R.CarSoll(j).V2(n) = R.CarSoll(j).V2(n) + Rgrec(m, h) * RMod(m).CarSoll(j).V2(n) * RMod(h).CarSoll(j).V2(n)
                        R.CarSoll(j).N1(n) = R.CarSoll(j).N1(n) + Rgrec(m, h) * RMod(m).CarSoll(j).N1(n) * RMod(h).CarSoll(j).N1(n)
                        R.CarSoll(j).N2(n) = R.CarSoll(j).N2(n) + Rgrec(m, h) * RMod(m).CarSoll(j).N2(n) * RMod(h).CarSoll(j).N2(n)
                    Next n
                Next h
            Next m
            ' The near-zero snap is applied to M1, M2, V1, V2, N1 and N2 only. fi1, fi2, Delta and
            ' the segment values go straight to Math.Sqrt.
            If R.M1(j) < 0 And R.M1(j) > -0.00000000001 Then
                R.M1(j) = 0
            End If
            If R.M2(j) < 0 And R.M2(j) > -0.00000000001 Then
                R.M2(j) = 0
            End If
            If R.V1(j) < 0 And R.V1(j) > -0.00000000001 Then
                R.V1(j) = 0
            End If
            If R.V2(j) < 0 And R.V2(j) > -0.00000000001 Then
                R.V2(j) = 0
            End If
            If R.N1(j) < 0 And R.N1(j) > -0.00000000001 Then
                R.N1(j) = 0
            End If
            If R.N2(j) < 0 And R.N2(j) > -0.00000000001 Then
                R.N2(j) = 0
            End If
            R.M1(j) = Math.Sqrt(R.M1(j))
            R.M2(j) = Math.Sqrt(R.M2(j))
            R.V1(j) = Math.Sqrt(R.V1(j))
            R.V2(j) = Math.Sqrt(R.V2(j))
            R.N1(j) = Math.Sqrt(R.N1(j))
            R.N2(j) = Math.Sqrt(R.N2(j))
            ' fi1, fi2 and Delta get no sign step below, so they come out as non-negative
            ' magnitudes.
            R.fi1(j) = Math.Sqrt(R.fi1(j))
            R.fi2(j) = Math.Sqrt(R.fi2(j))
            R.Delta(j) = Math.Sqrt(R.Delta(j))
            For n = 0 To nT
                R.CarSoll(j).M1(n) = Math.Sqrt(R.CarSoll(j).M1(n))
                R.CarSoll(j).M2(n) = Math.Sqrt(R.CarSoll(j).M2(n))
                R.CarSoll(j).V1(n) = Math.Sqrt(R.CarSoll(j).V1(n))
                R.CarSoll(j).V2(n) = Math.Sqrt(R.CarSoll(j).V2(n))
                R.CarSoll(j).N1(n) = Math.Sqrt(R.CarSoll(j).N1(n))
                R.CarSoll(j).N2(n) = Math.Sqrt(R.CarSoll(j).N2(n))
            Next n
            If Math.Sign(RMod(ModPrinc).M1(j)) <> 0 Then
                R.M1(j) = R.M1(j) * Math.Sign(RMod(ModPrinc).M1(j))
            End If
            If Math.Sign(RMod(ModPrinc).M2(j)) <> 0 Then
                R.M2(j) = R.M2(j) * Math.Sign(RMod(ModPrinc).M2(j))
            End If
            If Math.Sign(RMod(ModPrinc).V1(j)) <> 0 Then
                R.V1(j) = R.V1(j) * Math.Sign(RMod(ModPrinc).V1(j))
            End If
            If Math.Sign(RMod(ModPrinc).V2(j)) <> 0 Then
                R.V2(j) = R.V2(j) * Math.Sign(RMod(ModPrinc).V2(j))
            End If
            If Math.Sign(RMod(ModPrinc).N1(j)) <> 0 Then
                R.N1(j) = R.N1(j) * Math.Sign(RMod(ModPrinc).N1(j))
            End If
            If Math.Sign(RMod(ModPrinc).N2(j)) <> 0 Then
                R.N2(j) = R.N2(j) * Math.Sign(RMod(ModPrinc).N2(j))
            End If
            ' Each segment value takes its sign from the matching segment of mode ModPrinc, using
            ' the same zero rule as the scalar values.
            For n = 0 To nT
                If Math.Sign(RMod(ModPrinc).CarSoll(j).M1(n)) <> 0 Then
                    R.CarSoll(j).M1(n) = R.CarSoll(j).M1(n) * Math.Sign(RMod(ModPrinc).CarSoll(j).M1(n))
                End If
                If Math.Sign(RMod(ModPrinc).CarSoll(j).M2(n)) <> 0 Then
                    R.CarSoll(j).M2(n) = R.CarSoll(j).M2(n) * Math.Sign(RMod(ModPrinc).CarSoll(j).M2(n))
                End If
                If Math.Sign(RMod(ModPrinc).CarSoll(j).V1(n)) <> 0 Then
                    R.CarSoll(j).V1(n) = R.CarSoll(j).V1(n) * Math.Sign(RMod(ModPrinc).CarSoll(j).V1(n))
                End If
                If Math.Sign(RMod(ModPrinc).CarSoll(j).V2(n)) <> 0 Then
                    R.CarSoll(j).V2(n) = R.CarSoll(j).V2(n) * Math.Sign(RMod(ModPrinc).CarSoll(j).V2(n))
                End If
                If Math.Sign(RMod(ModPrinc).CarSoll(j).N1(n)) <> 0 Then
                    R.CarSoll(j).N1(n) = R.CarSoll(j).N1(n) * Math.Sign(RMod(ModPrinc).CarSoll(j).N1(n))
                End If
                If Math.Sign(RMod(ModPrinc).CarSoll(j).N2(n)) <> 0 Then
                    R.CarSoll(j).N2(n) = R.CarSoll(j).N2(n) * Math.Sign(RMod(ModPrinc).CarSoll(j).N2(n))
                End If
            Next n
            ' RigTrasl is not combined across modes; it is set to 0 for every index.
            R.RigTrasl(j) = 0
        Next j
        ' Third group: ForPia and TagPia per index k up to NG. These values are square-rooted
        ' without the near-zero snap.
        For k = 1 To NG
            R.ForPia(k) = 0
            R.TagPia(k) = 0
            For m = 1 To nMod
                For h = 1 To nMod
                    R.ForPia(k) = R.ForPia(k) + Rgrec(m, h) * RMod(m).ForPia(k) * RMod(h).ForPia(k)
                    R.TagPia(k) = R.TagPia(k) + Rgrec(m, h) * RMod(m).TagPia(k) * RMod(h).TagPia(k)
                Next h
            Next m
            R.ForPia(k) = Math.Sqrt(R.ForPia(k))
            R.TagPia(k) = Math.Sqrt(R.TagPia(k))
            If Math.Sign(RMod(ModPrinc).ForPia(k)) <> 0 Then
                R.ForPia(k) = R.ForPia(k) * Math.Sign(RMod(ModPrinc).ForPia(k))
            End If
            If Math.Sign(RMod(ModPrinc).TagPia(k)) <> 0 Then
                R.TagPia(k) = R.TagPia(k) * Math.Sign(RMod(ModPrinc).TagPia(k))
            End If
        Next k
        ' Fourth group: the R array, indexed up to NZ, follows the full sequence of sum, snap,
        ' root and sign.
        For k = 1 To NZ
            R.R(k) = 0
            For m = 1 To nMod
                For h = 1 To nMod
                    R.R(k) = R.R(k) + Rgrec(m, h) * RMod(m).R(k) * RMod(h).R(k)
                Next h
            Next m
            ' This uses the same -1e-11 tolerance as the other snapped fields.
            If R.R(k) < 0 And R.R(k) > -0.00000000001 Then
                R.R(k) = 0
            End If
            R.R(k) = Math.Sqrt(R.R(k))
            If Math.Sign(RMod(ModPrinc).R(k)) <> 0 Then
                R.R(k) = R.R(k) * Math.Sign(RMod(ModPrinc).R(k))
            End If
        Next k
        ' Fifth group: SpAs and SpRe, indexed up to NL, also follow the full sequence with snap
        ' and sign.
        For k = 1 To NL
            R.SpAs(k) = 0
            R.SpRe(k) = 0
            For m = 1 To nMod
                For h = 1 To nMod
                    R.SpAs(k) = R.SpAs(k) + Rgrec(m, h) * RMod(m).SpAs(k) * RMod(h).SpAs(k)
                    R.SpRe(k) = R.SpRe(k) + Rgrec(m, h) * RMod(m).SpRe(k) * RMod(h).SpRe(k)
                Next h
            Next m
            If R.SpAs(k) < 0 And R.SpAs(k) > -0.00000000001 Then
                R.SpAs(k) = 0
            End If
            If R.SpRe(k) < 0 And R.SpRe(k) > -0.00000000001 Then
                R.SpRe(k) = 0
            End If
            R.SpAs(k) = Math.Sqrt(R.SpAs(k))
            R.SpRe(k) = Math.Sqrt(R.SpRe(k))
            If Math.Sign(RMod(ModPrinc).SpAs(k)) <> 0 Then
                R.SpAs(k) = R.SpAs(k) * Math.Sign(RMod(ModPrinc).SpAs(k))
            End If
            If Math.Sign(RMod(ModPrinc).SpRe(k)) <> 0 Then
                R.SpRe(k) = R.SpRe(k) * Math.Sign(RMod(ModPrinc).SpRe(k))
            End If
        Next k

        ' Vb is a single value, combined once over all mode pairs with the same rule as the
        ' arrays, without the snap step.
        R.Vb = 0
        For m = 1 To nMod
            For h = 1 To nMod
                R.Vb = R.Vb + Rgrec(m, h) * RMod(m).Vb * RMod(h).Vb
            Next h
        Next m
        R.Vb = Math.Sqrt(R.Vb)
        If Math.Sign(RMod(ModPrinc).Vb) <> 0 Then
            R.Vb = R.Vb * Math.Sign(RMod(ModPrinc).Vb)
        End If
        ' The result is built entirely in R and returned by assigning to the function name.
        SovrapposizioneCQC = R
    End Function

End Module
