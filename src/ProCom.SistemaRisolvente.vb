Partial Module ProCom


    Public Sub TermNoto(ByVal TraRig As Integer, ByVal IZ As Integer, ByVal JZ As Integer, ByRef X() As Double, ByRef Y() As Double,
                        ByRef ZA() As Double, ByRef ZI() As Double, ByVal Easta() As Double, ByRef TA() As String,
                        ByRef Estr(,) As Integer, ByRef NT() As Integer, ByRef K() As Double, ByRef B() As Double,
                        ByRef TrRig(,) As Double, ByRef KrMol(,) As Double, ByRef N(,) As Integer, ByRef P(,) As Double,
                        ByRef F(,) As Double, ByRef Fast(,,) As Double, ByRef R() As Double)

        'Calcolo Vettore dei Termini Noti
        Dim q(6, 6), qT(6, 6), K0(6, 6) As Double
        Dim FT0(6, 1), F0(6, 1) As Double
        Dim J, I1, I2, I3, UU, UU1, ErMat As Integer
        Dim L, SnAl, CsAl, TrRigSin, TrRigDes As Double
        'inizializzazioni e azzeramenti
        Matrix.AzzeraVet(R)

        'carichi nodali
        For I1 = 1 To IZ
            For UU = 1 To 3
                I2 = N(I1, UU)
                If I2 <> 0 Then
                    R(I2) += F(I1, UU)
                End If
            Next
        Next


        'CALCOLO DEL VETTORE DEI TERMINI NOTI DOVUTI A CARICHI RIPARTITI CON TRAPEZIO O PARABOLA
        ' N.B-> questi carichi vanno successivamente trasformati in forze equivalenti ai nodi, e sommati
        'agli altri carichi
        For UU = 1 To JZ
            ' Members of type Q8, members with both P values zero and members with no section (NT
            ' <= 0) contribute nothing here.
            If TA(UU) <> "Q8" And (P(UU, 1) <> 0.0# Or P(UU, 2) <> 0.0#) And NT(UU) > 0 Then
                'carichi con trapezio o parabola:finito+distribuito o parab nulla-> calcola vettore applicato corrispondente
                'in coordinate locali
                I1 = Estr(UU, 1)
                I2 = Estr(UU, 2)
                ' Calcolo L, SnAl (seno della inclinazione), CsAl (coseno della inclinazione) dell'asta e la matrice q
                Asta.Geometria(X(I1), X(I2), Y(I1), Y(I2), L, SnAl, CsAl, q)
                '---------------------
                'I RIGIDI NON COMPAIONO-> NEL VETTORE RIDOTTO DEI TERMINI NOTI NON SERVE LA SOTTOSTRUTTURAZIONE
                '-----------------
                'compongo q in modo da formare una matrice di raccordo tra coordinate locali e globali
                If Left(TA(UU), 1) = "W" Then
                    'aste inflesse
                    If TA(UU) = "W" Then
                        Asta.KgWnk(K(UU) * 1000.0#, B(UU), Easta(UU), ZA(NT(UU)), ZI(NT(UU)), L, q, K0)
                    ElseIf TA(UU) = "WR" Then
                        ' Rigid end lengths are passed as fractions of the member length, e.g.
                        ' TrRig = 0.3 with L = 3 gives Tr = 0.1.
                        Dim Tr As Double = TrRig(UU, 1) / L
                        Dim Br As Double = TrRig(UU, 2) / L
                        Asta.KgWnkRig(K(UU) * 1000.0#, B(UU), Easta(UU), ZA(NT(UU)), ZI(NT(UU)), L, Tr, Br, q, K0)
                        '---------------------
                        'I RIGIDI NON COMPAIONO-> NEL VETTORE RIDOTTO DEI TERMINI NOTI NON SERVE LA SOTTOSTRUTTURAZIONE
                        '-----------------
                    End If
                    Matrix.TrasponeMat(q, qT, ErMat)
                End If

                ' With TraRig zero these keep their initial value of zero, so no rigid end lengths
                ' reach AzIncLocale.
                If TraRig <> 0 Then
                    TrRigSin = TrRig(UU, 1)
                    TrRigDes = TrRig(UU, 2)
                End If
                'FT0= forze di incastro perfetto
                AzIncLocale(P(UU, 1), P(UU, 2), TA(UU), B(UU), K(UU) * 1000.0#, TrRigSin, TrRigDes,
                            KrMol(UU, 1), KrMol(UU, 2), Easta(UU) * ZI(NT(UU)), L, SnAl, CsAl, q, qT, K0, FT0)
                ' q turns the local fixed-end forces FT0 into global components before they are
                ' added to the global vector R.
                Matrix.ProdottoMat(q, FT0, F0, ErMat)
                'Adatto le forze aggiuntive PRODOTTO al vettore ridotto dei termini noti R in GLOBALE
                For J = 1 To 6
                    ' Rows 1 to 3 of F0 belong to the start node Estr(UU,1) and rows 4 to 6 to the
                    ' end node Estr(UU,2), in the same order as N(node,1..3).
                    If J <= 3 Then
                        I3 = N(I1, J) 'controllo nodo iniziale
                    Else
                        I3 = N(I2, J - 3) 'controllo nodo terminale
                    End If
                    ' Fixed-end forces act on the clamped member, so the equivalent nodal loads
                    ' are their negatives and are subtracted from R. A zero equation number marks
                    ' a restrained degree of freedom, which takes no load.
                    If I3 <> 0 Then R(I3) -= F0(J, 1)
                Next
            End If

            'carichi Fast
            If (TA(UU) = "T" Or TA(UU) = "C1" Or TA(UU) = "C2" Or TA(UU) = "P") And Fast(UU, 0, 0) > 0.0# And NT(UU) > 0 Then
                'carichi con trapezio + parabola
                I1 = Estr(UU, 1)
                I2 = Estr(UU, 2)
                Asta.Geometria(X(I1), X(I2), Y(I1), Y(I2), L, SnAl, CsAl, q)
                ' Fast(UU,0,0) holds the number of extra loads on the member, and rows 1 to that
                ' number hold four parameters each.
                For UU1 = 1 To Fast(UU, 0, 0)
                    AzIncLocaleF(Fast(UU, UU1, 1), Fast(UU, UU1, 2), Fast(UU, UU1, 3), Fast(UU, UU1, 4),
                                 TA(UU), L, SnAl, CsAl, q, qT, K0, FT0)
                    Matrix.ProdottoMat(q, FT0, F0, ErMat)
                    'Adatta le forze aggiuntive
                    For J = 1 To 6
                        If J <= 3 Then
                            I3 = N(I1, J)
                        Else
                            I3 = N(I2, J - 3)
                        End If
                        If I3 <> 0 Then R(I3) -= F0(J, 1)
                    Next

                Next UU1
            End If
        Next

        'END procedure TermNoto
    End Sub

    Public Sub Triangolarizza(ByVal NL As Integer, ByVal SB As Integer, ByRef KTT(,) As Double, ByRef KTA(,) As Double,
                              ByRef KAA(,) As Double, ByRef Klat(,) As Double, ByRef ErCod As Integer)
        ' semisoluzione in sottostruttura
        ' sono sovrascritte le variabili K, contenendo al posto della matrice di rigidezza la sua
        ' traingolarizzazione
        Dim J As Integer

        ' The first stage runs before Klat is filled; the second stage overwrites KTT, so the NL
        ' block must be copied first.
        SolSist.TriangK2(KTT, KTA, KAA, SB, 1, ErCod)
        If ErCod <> 0 Then Exit Sub
        If NL > 0 Then
            'inizializzo per evitare errori in esecuzione
            Klat(1, 1) = KTT(1, 1)
            '-----------------
            For J = 2 To NL
                ' Klat is built symmetric from the upper triangle of the leading NL by NL block of
                ' KTT.
                Klat(J, J) = KTT(J, J)
                For I As Integer = 1 To J - 1
                    Klat(I, J) = KTT(I, J)
                    Klat(J, I) = KTT(I, J)
                Next 'Next I
            Next 'Next J
            SolSist.TriangK2(KTT, KTA, KAA, SB, 2, ErCod)
            If ErCod <> 0 Then Exit Sub
        End If
    End Sub

    Public Function TrovaEAggiorna(ByRef NP2() As Definizioni.CorrispondenzaTelaio, ByRef I As Integer, ByRef M As Integer, ByRef Ki As Integer) As Boolean
        'trova il nodo I nel vettore di correlazione: se lo trova, ne aggiorna il dato con M (Ki = 2->numabb, Ki= 3 -> numrot)
        TrovaEAggiorna = False
        Dim j As Integer
        ' Index 0 is never searched. If the node is absent the function returns False and NP2 is
        ' left unchanged.
        For j = 1 To UBound(NP2)
            If NP2(j).Nodo = I Then
                TrovaEAggiorna = True
                Exit For 'nodo esistente-> esci
            End If
        Next
        If TrovaEAggiorna Then
            ' Any Ki other than 2 or 3 finds the node but changes nothing.
            If Ki = 2 Then NP2(j).NumAbb = M Else If Ki = 3 Then NP2(j).NumRot = M
        End If

    End Function

    Public Sub Verifica_SezPO(ByVal M1 As Double, ByVal V1 As Double, ByVal N1 As Double, ByVal Res As Definizioni.Resistenza, ByVal Cer As Boolean, ByRef LimM As Boolean, ByRef LimV As Boolean, ByRef LimN As Boolean)

        ' interazione M-N-V e verifica delle sezioni
        ' M1, V1, N1: componenti di sollecitazione
        ' Res: dati di resistenza della sezione (dominio M-N in Res.DatiMN)
        ' Cer (e Res.ChkM) = True -> esegue la verifica a flessione della sezione
        ' Risultati:
        ' LimM limite momento, LimV limite di taglio, LimN limite di sforzo normale
        ' (true= crisi, false=verifica soddisfatta)

        Dim DN!, DM!
        Dim I1 As Integer
        Dim I2 As Short

        If Cer = False Or Res.ChkM = False Then
            LimM = False
        Else

            If Res.MdaN = 0 Then
                If M1 < -Res.MRdN Or M1 > Res.MRdP Then LimM = True Else LimM = False
            ElseIf Res.MdaN = 1 Then
                ' Row 0 of DatiMN holds the axial values of the M-N domain, with the point count
                ' in (0,0), and row 1 holds the matching resisting moments.
                I1 = Res.DatiMN(0, 0)
                ' sforzo normale fuori dal campo di interpolazione
                If N1 < Res.DatiMN(0, 1) Or N1 > Res.DatiMN(0, I1) Then
                    LimM = True
                Else

                    ' interpolazione lineare del momento resistente
                    LimM = False
                    For I2 = 2 To Res.DatiMN(0, 0)
                        ' An N1 equal to a tabulated value closes the segment that ends there,
                        ' so the last tabulated value is checked too.
                        If N1 <= Res.DatiMN(0, I2) Then
                            DN = N1 - Res.DatiMN(0, I2 - 1)
                            ' Example: points (N 0, M 100) and (N 50, M 150) with N1 = 20 give DM
                            ' = 50*20/50 = 20, so the limit is 120.
                            DM = (Res.DatiMN(1, I2) - Res.DatiMN(1, I2 - 1)) * DN / (Res.DatiMN(0, I2) - Res.DatiMN(0, I2 - 1))
                            ' The absolute value applies the same resisting moment to both signs
                            ' of M1.
                            If Math.Abs(M1) > Res.DatiMN(1, I2 - 1) + DM Then LimM = True
                            Exit For
                        End If
                    Next I2
                End If 'If  ... oltre campo interpolaz
            End If
        End If     'If verifica flex Cer ....

        ' verifica a taglio
        If Res.ChkV = False Then
            LimV = False
        ElseIf Math.Abs(V1) > Res.VRd Then
            LimV = True
        Else : LimV = False
        End If 'end verifica taglio

        ' verifica di trazione/compress.
        If Res.ChkN = False Then
            LimN = False
        ElseIf N1 < -Res.NRdN Or N1 > Res.NRdP Then
            LimN = True
        Else
            LimN = False
        End If


    End Sub

     Public Sub VincoliCed(ByVal IZ As Integer, ByRef N(,) As Integer, ByRef KV(,) As Double,
                          ByVal NG As Integer, ByVal SB As Integer, ByRef KTT(,) As Double,
                          ByRef KTA(,) As Double, ByRef KAA(,) As Double)
        ' vincoli cedevoli: somma la rigidezza delle molle ai gradi di libertà vincolati

        ' IZ: numero dei nodi
        ' N: mat 1..IZ,1..3 -> numerazione dei gradi di libertà dei nodi
        ' KV: mat 1..IZ,1..3 -> rigidezza della molla del vincolo
        ' NG, SB: dati passati a Inserimento
        ' KTT,KTA,KAA: matrici di rigidezza


        Dim i, j, k As Integer

        For k = 1 To IZ Step 1
            For j = 1 To 3 Step 1
                ' Spring stiffness goes only on the diagonal of free degrees of freedom.
                ' Restrained ones (number 0) are skipped.
                If N(k, j) <> 0 Then
                    i = N(k, j)
                    Inserimento(i, i, KV(k, j), NG, SB, KTT, KTA, KAA)
                End If
            Next 'For j
        Next 'For k
    End Sub

End Module
