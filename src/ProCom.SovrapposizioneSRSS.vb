' Combines per-mode analysis results into one result by square root of the sum of squares, returns
' a relative displacement between consecutive entries of an array, and writes the heading block of
' a load case into a text output. SovrapposizioneSRSS reads every mode in RMod and builds a new
' result without changing the inputs. For each entry, the squared values of all modes are summed,
' the root is taken, and the sign of the principal mode is applied. The three routines share no
' state.
Imports System.Math

Partial Module ProCom

    ''' <summary>
    ''' RMod must hold modes at indices 1 to nMod, and ModPrinc must be one of those indices. Every
    ''' per-node, per-member, per-floor, per-item and per-line array in each mode must reach at
    ''' least IZ, JZ, NG, NZ and NL. Every entry is combined the same way. For example, mode values
    ''' 3 and -4 with principal value -4 give -Sqrt(9 + 16) = -5.
    ''' </summary>
    Function SovrapposizioneSRSS(RMod() As Definizioni.RisultatiGen, IZ As Integer, JZ As Integer,
                                 NL As Integer, NG As Integer, NZ As Integer, nMod As Integer,
                                 ModPrinc As Integer) As Definizioni.RisultatiGen
        'SovrapposizioneSRSS HA COME INPUT RMod, UN VETTORE DI RISULTATI, RELATIVO AI DIVERSI MODI
        'ED COME OUTPUT UN RISULTATO CHE CONTIENE LA SOVRAPPOSIZIONE DEI RISULTATI RELATIVI AI VARI MODI
        'SovrapposizioneSRSS VIENE ESEGUITA CON IL CRITERIO DELLA RADICE QUADRATA DELLA SOMMA DEI QUADRATI,MA
        'CONSERVANDO I SEGNI DEI RISULTATI RELATIVI AL MODO PRINCIPALE, SONO EVIDENTEMENTE INCLUSE LE ZONE RIGIDE

        'Inizializzazione
        Dim Ris As New Definizioni.RisultatiGen
        ' Each array is sized up to its count and read from index 1, so index 0 stays zero, except
        ' for the per-segment arrays below. ReDim fills every new Double element with 0.
        ReDim Ris.vx(IZ), Ris.vy(IZ), Ris.rot(IZ), Ris.AzVel(IZ, 3), Ris.AzVfix(IZ, 3), Ris.AzSquil(IZ, 3), Ris.ForPia(NG)
        ReDim Ris.TagPia(NG), Ris.M1(JZ), Ris.M2(JZ), Ris.V1(JZ), Ris.V2(JZ), Ris.N1(JZ), Ris.N2(JZ), Ris.CarSoll(JZ)
        ReDim Ris.RigTrasl(JZ), Ris.fi1(JZ), Ris.fi2(JZ), Ris.Delta(JZ), Ris.R(NZ), Ris.SpAs(NL), Ris.SpRe(NL)

        ' In VB.NET this declares all four counters as Short, so IZ, JZ, NG, NZ, NL, nMod and the
        ' segment count must fit in a Short, or the loops overflow.
        Dim i, j, k, l As Short

        For i = 1 To IZ
            Ris.vx(i) = 0.0
            Ris.vy(i) = 0.0
            Ris.rot(i) = 0.0

            Ris.AzVel(i, 1) = 0.0
            Ris.AzVel(i, 2) = 0.0
            Ris.AzVel(i, 3) = 0.0

            Ris.AzVfix(i, 1) = 0.0
            Ris.AzVfix(i, 2) = 0.0
            Ris.AzVfix(i, 3) = 0.0

            Ris.AzSquil(i, 1) = 0.0
            Ris.AzSquil(i, 2) = 0.0
            Ris.AzSquil(i, 3) = 0.0

            ' Squares of the same entry are added across every mode. The sum is never negative, so
            ' the Sqrt that follows always gets a real argument.
            For l = 1 To nMod
                Ris.vx(i) = Ris.vx(i) + (RMod(l).vx(i)) ^ 2
                Ris.vy(i) = Ris.vy(i) + (RMod(l).vy(i)) ^ 2
                Ris.rot(i) = Ris.rot(i) + (RMod(l).rot(i)) ^ 2
                Ris.AzVel(i, 1) = Ris.AzVel(i, 1) + (RMod(l).AzVel(i, 1)) ^ 2
                Ris.AzVel(i, 2) = Ris.AzVel(i, 2) + (RMod(l).AzVel(i, 2)) ^ 2
                Ris.AzVel(i, 3) = Ris.AzVel(i, 3) + (RMod(l).AzVel(i, 3)) ^ 2
                Ris.AzVfix(i, 1) = Ris.AzVfix(i, 1) + (RMod(l).AzVfix(i, 1)) ^ 2
                Ris.AzVfix(i, 2) = Ris.AzVfix(i, 2) + (RMod(l).AzVfix(i, 2)) ^ 2
                Ris.AzVfix(i, 3) = Ris.AzVfix(i, 3) + (RMod(l).AzVfix(i, 3)) ^ 2
                Ris.AzSquil(i, 1) = Ris.AzSquil(i, 1) + (RMod(l).AzSquil(i, 1)) ^ 2
                Ris.AzSquil(i, 2) = Ris.AzSquil(i, 2) + (RMod(l).AzSquil(i, 2)) ^ 2
                Ris.AzSquil(i, 3) = Ris.AzSquil(i, 3) + (RMod(l).AzSquil(i, 3)) ^ 2
            Next l

            ' The root of the sum of squares is taken only after all modes have been added. Taking
            ' it inside the loop would give a different value.
            Ris.vx(i) = Math.Sqrt(Ris.vx(i))
            Ris.vy(i) = Math.Sqrt(Ris.vy(i))
            Ris.rot(i) = Math.Sqrt(Ris.rot(i))

            Ris.AzVel(i, 1) = Math.Sqrt(Ris.AzVel(i, 1))
            Ris.AzVel(i, 2) = Math.Sqrt(Ris.AzVel(i, 2))
            Ris.AzVel(i, 3) = Math.Sqrt(Ris.AzVel(i, 3))

            Ris.AzVfix(i, 1) = Math.Sqrt(Ris.AzVfix(i, 1))
            Ris.AzVfix(i, 2) = Math.Sqrt(Ris.AzVfix(i, 2))
            Ris.AzVfix(i, 3) = Math.Sqrt(Ris.AzVfix(i, 3))

            Ris.AzSquil(i, 1) = Math.Sqrt(Ris.AzSquil(i, 1))
            Ris.AzSquil(i, 2) = Math.Sqrt(Ris.AzSquil(i, 2))
            Ris.AzSquil(i, 3) = Math.Sqrt(Ris.AzSquil(i, 3))

            ' Sign returns -1, 0 or 1, and a nonzero Integer counts as True. So a negative
            ' principal value flips the magnitude, a positive one leaves it as is, and a principal
            ' value of exactly 0 leaves the combined value positive.
            If Sign(RMod(ModPrinc).vx(i)) Then Ris.vx(i) = Ris.vx(i) * Sign(RMod(ModPrinc).vx(i))
            If Sign(RMod(ModPrinc).vy(i)) Then Ris.vy(i) = Ris.vy(i) * Sign(RMod(ModPrinc).vy(i))
            If Sign(RMod(ModPrinc).rot(i)) Then Ris.rot(i) = Ris.rot(i) * Sign(RMod(ModPrinc).rot(i))

            If Sign(RMod(ModPrinc).AzVel(i, 1)) Then Ris.AzVel(i, 1) = Ris.AzVel(i, 1) * Sign(RMod(ModPrinc).AzVel(i, 1))
            If Sign(RMod(ModPrinc).AzVel(i, 2)) Then Ris.AzVel(i, 2) = Ris.AzVel(i, 2) * Sign(RMod(ModPrinc).AzVel(i, 2))
            If Sign(RMod(ModPrinc).AzVel(i, 3)) Then Ris.AzVel(i, 3) = Ris.AzVel(i, 3) * Sign(RMod(ModPrinc).AzVel(i, 3))

            If Sign(RMod(ModPrinc).AzVfix(i, 1)) Then Ris.AzVfix(i, 1) = Ris.AzVfix(i, 1) * Sign(RMod(ModPrinc).AzVfix(i, 1))
            If Sign(RMod(ModPrinc).AzVfix(i, 2)) Then Ris.AzVfix(i, 2) = Ris.AzVfix(i, 2) * Sign(RMod(ModPrinc).AzVfix(i, 2))
            If Sign(RMod(ModPrinc).AzVfix(i, 3)) Then Ris.AzVfix(i, 3) = Ris.AzVfix(i, 3) * Sign(RMod(ModPrinc).AzVfix(i, 3))

            If Sign(RMod(ModPrinc).AzSquil(i, 1)) Then Ris.AzSquil(i, 1) = Ris.AzSquil(i, 1) * Sign(RMod(ModPrinc).AzSquil(i, 1))
            If Sign(RMod(ModPrinc).AzSquil(i, 2)) Then Ris.AzSquil(i, 2) = Ris.AzSquil(i, 2) * Sign(RMod(ModPrinc).AzSquil(i, 2))
            If Sign(RMod(ModPrinc).AzSquil(i, 3)) Then Ris.AzSquil(i, 3) = Ris.AzSquil(i, 3) * Sign(RMod(ModPrinc).AzSquil(i, 3))
        Next i

        ' Member loop. The end-moment, end-shear, end-axial, fi, Delta and per-segment values all
        ' follow the same square, sum, root and sign steps.
        For j = 1 To JZ

            ' n is the last segment index for this member in the result being built. The same n
            ' bounds the summing, root and sign loops below, so all three cover the same segments.
            Dim n As Short = Ris.CarSoll(j).nTratti

            ' The per-segment arrays are new and zero-filled here, so the accumulation inside the
            ' mode loop starts from 0 without an explicit reset. Each mode's arrays must reach
            ' index n.
            ReDim Ris.CarSoll(j).M1(n), Ris.CarSoll(j).M2(n), Ris.CarSoll(j).V1(n), Ris.CarSoll(j).V2(n),
                                                  Ris.CarSoll(j).N1(n), Ris.CarSoll(j).N2(n)

            Ris.M1(j) = 0.0
            Ris.M2(j) = 0.0
            Ris.V1(j) = 0.0
            Ris.V2(j) = 0.0
            Ris.N1(j) = 0.0
            Ris.N2(j) = 0.0
            Ris.fi1(j) = 0.0
            Ris.fi2(j) = 0.0
            Ris.Delta(j) = 0.0

            For l = 1 To nMod

                Ris.M1(j) = Ris.M1(j) + (RMod(l).M1(j)) ^ 2
                Ris.M2(j) = Ris.M2(j) + (RMod(l).M2(j)) ^ 2
                Ris.V1(j) = Ris.V1(j) + (RMod(l).V1(j)) ^ 2
                Ris.V2(j) = Ris.V2(j) + (RMod(l).V2(j)) ^ 2
                Ris.N1(j) = Ris.N1(j) + (RMod(l).N1(j)) ^ 2
                Ris.N2(j) = Ris.N2(j) + (RMod(l).N2(j)) ^ 2
                Ris.fi1(j) = Ris.fi1(j) + (RMod(l).fi1(j)) ^ 2
                Ris.fi2(j) = Ris.fi2(j) + (RMod(l).fi2(j)) ^ 2
                Ris.Delta(j) = Ris.Delta(j) + (RMod(l).Delta(j)) ^ 2

                ' Segment indices start at 0, unlike the other arrays in this function, so the
                ' point at index 0 is combined too.
                For i = 0 To n
                    Ris.CarSoll(j).M1(i) = Ris.CarSoll(j).M1(i) + (RMod(l).CarSoll(j).M1(i)) ^ 2
                    Ris.CarSoll(j).M2(i) = Ris.CarSoll(j).M2(i) + (RMod(l).CarSoll(j).M2(i)) ^ 2
                    Ris.CarSoll(j).V1(i) = Ris.CarSoll(j).V1(i) + (RMod(l).CarSoll(j).V1(i)) ^ 2
                    Ris.CarSoll(j).V2(i) = Ris.CarSoll(j).V2(i) + (RMod(l).CarSoll(j).V2(i)) ^ 2
                    Ris.CarSoll(j).N1(i) = Ris.CarSoll(j).N1(i) + (RMod(l).CarSoll(j).N1(i)) ^ 2
                    Ris.CarSoll(j).N2(i) = Ris.CarSoll(j).N2(i) + (RMod(l).CarSoll(j).N2(i)) ^ 2
                Next i

            Next l

            Ris.M1(j) = Math.Sqrt(Ris.M1(j))
            Ris.M2(j) = Math.Sqrt(Ris.M2(j))
            Ris.V1(j) = Math.Sqrt(Ris.V1(j))
            Ris.V2(j) = Math.Sqrt(Ris.V2(j))
            Ris.N1(j) = Math.Sqrt(Ris.N1(j))
            Ris.N2(j) = Math.Sqrt(Ris.N2(j))
            Ris.fi1(j) = Math.Sqrt(Ris.fi1(j))
            Ris.fi2(j) = Math.Sqrt(Ris.fi2(j))
            Ris.Delta(j) = Math.Sqrt(Ris.Delta(j))

            For i = 0 To n
                Ris.CarSoll(j).M1(i) = Math.Sqrt(Ris.CarSoll(j).M1(i))
                Ris.CarSoll(j).M2(i) = Math.Sqrt(Ris.CarSoll(j).M2(i))
                Ris.CarSoll(j).V1(i) = Math.Sqrt(Ris.CarSoll(j).V1(i))
                Ris.CarSoll(j).V2(i) = Math.Sqrt(Ris.CarSoll(j).V2(i))
                Ris.CarSoll(j).N1(i) = Math.Sqrt(Ris.CarSoll(j).N1(i))
                Ris.CarSoll(j).N2(i) = Math.Sqrt(Ris.CarSoll(j).N2(i))
            Next i

            If Sign(RMod(ModPrinc).M1(j)) Then Ris.M1(j) = Ris.M1(j) * Sign(RMod(ModPrinc).M1(j))
            If Sign(RMod(ModPrinc).M2(j)) Then Ris.M2(j) = Ris.M2(j) * Sign(RMod(ModPrinc).M2(j))
            If Sign(RMod(ModPrinc).V1(j)) Then Ris.V1(j) = Ris.V1(j) * Sign(RMod(ModPrinc).V1(j))
            If Sign(RMod(ModPrinc).V2(j)) Then Ris.V2(j) = Ris.V2(j) * Sign(RMod(ModPrinc).V2(j))
            If Sign(RMod(ModPrinc).N1(j)) Then Ris.N1(j) = Ris.N1(j) * Sign(RMod(ModPrinc).N1(j))
            If Sign(RMod(ModPrinc).N2(j)) Then Ris.N2(j) = Ris.N2(j) * Sign(RMod(ModPrinc).N2(j))

            If Sign(RMod(ModPrinc).fi1(j)) Then Ris.fi1(j) = Ris.fi1(j) * Sign(RMod(ModPrinc).fi1(j))
            If Sign(RMod(ModPrinc).fi2(j)) Then Ris.fi2(j) = Ris.fi2(j) * Sign(RMod(ModPrinc).fi2(j))
            If Sign(RMod(ModPrinc).Delta(j)) Then Ris.Delta(j) = Ris.Delta(j) * Sign(RMod(ModPrinc).Delta(j))

            ' The per-segment values get the sign of the principal mode at the same segment index,
            ' with the same rule for zero as above.
            For i = 0 To n
                If Sign(RMod(ModPrinc).CarSoll(j).M1(i)) Then Ris.CarSoll(j).M1(i) = Ris.CarSoll(j).M1(i) * Sign(RMod(ModPrinc).CarSoll(j).M1(i))
                If Sign(RMod(ModPrinc).CarSoll(j).M2(i)) Then Ris.CarSoll(j).M2(i) = Ris.CarSoll(j).M2(i) * Sign(RMod(ModPrinc).CarSoll(j).M2(i))
                If Sign(RMod(ModPrinc).CarSoll(j).V1(i)) Then Ris.CarSoll(j).V1(i) = Ris.CarSoll(j).V1(i) * Sign(RMod(ModPrinc).CarSoll(j).V1(i))
                If Sign(RMod(ModPrinc).CarSoll(j).V2(i)) Then Ris.CarSoll(j).V2(i) = Ris.CarSoll(j).V2(i) * Sign(RMod(ModPrinc).CarSoll(j).V2(i))
                If Sign(RMod(ModPrinc).CarSoll(j).N1(i)) Then Ris.CarSoll(j).N1(i) = Ris.CarSoll(j).N1(i) * Sign(RMod(ModPrinc).CarSoll(j).N1(i))
                If Sign(RMod(ModPrinc).CarSoll(j).N2(i)) Then Ris.CarSoll(j).N2(i) = Ris.CarSoll(j).N2(i) * Sign(RMod(ModPrinc).CarSoll(j).N2(i))
            Next i

            ' RigTrasl is not combined across modes. Every member gets 0 in the result.
            Ris.RigTrasl(j) = 0.0

        Next j

        ' ForPia and TagPia are combined for each of the NG entries, using the same rule as the
        ' other arrays.
        For k = 1 To NG

            Ris.ForPia(k) = 0.0
            Ris.TagPia(k) = 0.0

            For l = 1 To nMod
                Ris.ForPia(k) = Ris.ForPia(k) + (RMod(l).ForPia(k)) ^ 2
                Ris.TagPia(k) = Ris.TagPia(k) + (RMod(l).TagPia(k)) ^ 2
            Next l

            Ris.ForPia(k) = Math.Sqrt(Ris.ForPia(k))
            Ris.TagPia(k) = Math.Sqrt(Ris.TagPia(k))

            If Sign(RMod(ModPrinc).ForPia(k)) Then Ris.ForPia(k) = Ris.ForPia(k) * Sign(RMod(ModPrinc).ForPia(k))
            If Sign(RMod(ModPrinc).TagPia(k)) Then Ris.TagPia(k) = Ris.TagPia(k) * Sign(RMod(ModPrinc).TagPia(k))
        Next k

        ' R is combined for each of the NZ entries.
        For k = 1 To NZ

            Ris.R(k) = 0.0

            For l = 1 To nMod
                Ris.R(k) = Ris.R(k) + (RMod(l).R(k)) ^ 2
            Next l

            Ris.R(k) = Math.Sqrt(Ris.R(k))

            If Sign(RMod(ModPrinc).R(k)) Then Ris.R(k) = Ris.R(k) * Sign(RMod(ModPrinc).R(k))
        Next k

        ' SpAs and SpRe are combined for each of the NL entries.
        For k = 1 To NL

            Ris.SpAs(k) = 0.0
            Ris.SpRe(k) = 0.0

            For l = 1 To nMod
                Ris.SpAs(k) = Ris.SpAs(k) + (RMod(l).SpAs(k)) ^ 2
                Ris.SpRe(k) = Ris.SpRe(k) + (RMod(l).SpRe(k)) ^ 2
            Next l

            Ris.SpAs(k) = Math.Sqrt(Ris.SpAs(k))
            Ris.SpRe(k) = Math.Sqrt(Ris.SpRe(k))

            If Sign(RMod(ModPrinc).SpAs(k)) Then Ris.SpAs(k) = Ris.SpAs(k) * Sign(RMod(ModPrinc).SpAs(k))
            If Sign(RMod(ModPrinc).SpRe(k)) Then Ris.SpRe(k) = Ris.SpRe(k) * Sign(RMod(ModPrinc).SpRe(k))
        Next k

        ' Vb is a single value, so it is combined once over all modes rather than per entry.
        Ris.Vb = 0.0

        For l = 1 To nMod
            Ris.Vb = Ris.Vb + (RMod(l).Vb) ^ 2
        Next l

        Ris.Vb = Math.Sqrt(Ris.Vb)

        If Sign(RMod(ModPrinc).Vb) Then Ris.Vb = Ris.Vb * Sign(RMod(ModPrinc).Vb)

        Return Ris

    End Function

    ''' <summary>
    ''' The result for K &gt; 1 is the difference between entry K and entry K - 1 of D. For K = 1 it
    ''' is D(1) itself, measured from zero. For example, D(1) = 2 and D(2) = 5 give 3 for K = 2 and
    ''' 2 for K = 1. D must be indexed from 1 and hold at least K entries.
    ''' </summary>
    Function SpostamentoRelativo(K As Integer, D() As Double) As Double

        'SpostamentoRelativo DA' LO SPOSTAMENTO RELATIVO FRA DUE NODI, TALE DA FARE COMPORTARE L'ELEMENTO DI COLLEGAMENTO
        'ESATTAMENTE COME UN'ASTA INEXTENSIONALE, OVVERO COME UNA BIELLA
        'IN PRATICA, PER LO SPOSTAMENTO RELATIVO SI ADOTTA IL VALORE PIU' PICCOLO DEI DUE PER I CARICHI VERTICALI E
        'IL VALORE MEDIO PER I CARICHI LATERALI,CON IL CRITERIO DI ORDINAMENTO SOTTOINDICATO...

        'ORDINAMENTO:
        'K=Numero ordinale del traverso piu' alto, per il caso di carico verticale
        'K=Numero ordinale incrente di una unita` quello piu' piccolo, nel caso di carichi orizzontali

        'PER I TRAVERSI VALE UN CRITERIO ANALOGO

        If K = 1 Then
            ' The first entry has no entry below it in D, so its own value is returned.
            SpostamentoRelativo = D(1)
        Else
            SpostamentoRelativo = D(K) - D(K - 1)
        End If

    End Function
    ''' <summary>
    ''' Appends lines to TxtOut, which is passed ByRef so the caller receives the updated text.
    ''' </summary>
    Sub StampaCarIntest(ByRef TxtOut As Definizioni.Testo, Intest As String, TipoAna As Short, Car As Short)

        ' Three blank lines set each load-case heading apart from the output above it.
        AggiungiRiga(TxtOut, "")
        AggiungiRiga(TxtOut, "")
        AggiungiRiga(TxtOut, "")

        ' The TipoAna values 1, 2, 3, 4 and 111 each select one heading line with the number Car.
        ' Any other value writes no heading, so only the blank lines and Intest are added.
        If TipoAna = 1 Then
            AggiungiRiga(TxtOut, "SCHEMA DI CARICO N." & Car & " - analisi lineare con azioni concentrate o distribuite")
        ElseIf TipoAna = 2 Then
            AggiungiRiga(TxtOut, "SCHEMA DI CARICO N. " & Car & " - analisi modale con spettro di risposta")
        ElseIf TipoAna = 3 Then
            AggiungiRiga(TxtOut, "SCHEMA DI CARICO N." & Car & " - analisi lineare con spostamenti orizzontali dei traversi imposti")
        ElseIf TipoAna = 4 Then
            AggiungiRiga(TxtOut, "SCHEMA DI CARICO N." & Car & " - combinazione di schemi di carico")
        ElseIf TipoAna = 111 Then
            AggiungiRiga(TxtOut, "ANALISI PUSHOVER N." & Car)
        End If

        ' In VB a Nothing string compares equal to "", so for either one the extra title is
        ' skipped along with its blank separator line.
        If Intest <> "" Then
            AggiungiRiga(TxtOut, "")
            AggiungiRiga(TxtOut, Intest)
        End If

    End Sub

End Module
