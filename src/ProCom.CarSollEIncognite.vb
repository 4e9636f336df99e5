' Turns the results of a plane frame solve into per-member internal forces, and sets up the
' unknown numbering that the solve relies on. Incognite gives each node degree of freedom a number
' in N, with one number shared by each constraint group, and returns the counts Ntr, Nlat and NZ
' and the half-bandwidth SB. FormaMat uses N to scatter an element matrix into KTT, KTA and KAA.
' CarSoll_Old reads the per-unknown values R through the same N to get member end forces and
' update nodal sums F. CarSoll_OldToNew then spreads those end forces along each member between
' its concentrated loads.
Imports System.Math
Imports System.String
Partial Module ProCom
    ''' <summary>
    ''' Splits each member into NT+1 segments, where NT is its number of concentrated loads. Segment
    ''' i runs from the previous load, or node 1, to x0(i), and the positions in CarAsta(j).x0 are
    ''' read as distances from the first end node.
    ''' </summary>
    Public Sub CarSoll_OldToNew(ByVal JZ As Integer, _
                                ByVal X() As Double, _
                                ByVal Y() As Double, _
                                ByVal Estr(,) As Integer, _
                                ByVal CarAsta() As CarAstaGen, _
                                ByRef N1() As Double, _
                                ByRef V1() As Double, _
                                ByRef M1() As Double, _
                                ByRef N2() As Double, _
                                ByRef V2() As Double, _
                                ByRef M2() As Double, _
                                ByRef CarSoll() As CarSollGen)
        Dim Alfa As Double, j As Integer, i As Short
        Dim X1 As Double, X2 As Double, Y1 As Double, Y2 As Double
        Dim V1i As Double
        Dim qv As Double, qn As Double, Xi As Double, dXi As Double
        Dim NT As Short
        ' ReDim drops any earlier CarSoll content, and index 0 stays unused because members run
        ' from 1 to JZ.
        ReDim CarSoll(JZ)
        For j = 1 To JZ
            NT = CarAsta(j).nCarConc
            CarSoll(j).nTratti = NT
            ReDim CarSoll(j).M1(NT), CarSoll(j).M2(NT), CarSoll(j).V1(NT), CarSoll(j).V2(NT), CarSoll(j).N1(NT), CarSoll(j).N2(NT), CarSoll(j).x0(NT)
            ' Only the start of segment 0 and the end of segment NT come from the solved end
            ' forces. Every other value is filled by the loop below, which never writes the end of
            ' segment NT.
            CarSoll(j).M1(0) = M1(j)
            CarSoll(j).M2(NT) = M2(j)
            CarSoll(j).V1(0) = V1(j)
            CarSoll(j).V2(NT) = V2(j)
            CarSoll(j).N1(0) = N1(j)
            CarSoll(j).N2(NT) = N2(j)
            X1 = X(Estr(j, 1))
            X2 = X(Estr(j, 2))
            Y1 = Y(Estr(j, 1))
            Y2 = Y(Estr(j, 2))
            ' x0(NT) is the member length, so the last segment always ends at node 2.
            CarSoll(j).x0(NT) = Sqrt((X2 - X1) ^ 2 + (Y2 - Y1) ^ 2)
            ' Alfa is the axis angle from node 1 to node 2. qv and qn turn the global load Px, Py
            ' into transverse and axial parts: at Alfa=0, qv=Py and qn=-Px; at Alfa=pi/2, qv=-Px
            ' and qn=-Py.
            Alfa = Atan2(Y2 - Y1, X2 - X1)
            CarSoll(j).qv = -CarAsta(j).Px * Sin(Alfa) + CarAsta(j).Py * Cos(Alfa)
            CarSoll(j).qn = -(CarAsta(j).Px * Cos(Alfa) + CarAsta(j).Py * Sin(Alfa))
            ' With no concentrated loads, segment 0 holds only the end-1 start values and the
            ' end-2 end values.
            If NT > 0 Then
                V1i = CarSoll(j).V1(0)
                Xi = 0
                qv = CarSoll(j).qv
                qn = CarSoll(j).qn
                For i = 0 To NT - 1
                    CarSoll(j).x0(i) = CarAsta(j).x0(i + 1)
                    dXi = CarSoll(j).x0(i) - Xi
                    ' Under the uniform load, shear and axial force change linearly and moment
                    ' changes quadratically. For example, V1=10, qv=3 and dXi=2 give V2=16 and
                    ' M2=M1+20+6=M1+26.
                    CarSoll(j).V2(i) = CarSoll(j).V1(i) + qv * dXi
                    CarSoll(j).M2(i) = CarSoll(j).M1(i) + V1i * dXi + qv * dXi ^ 2 / 2
                    CarSoll(j).N2(i) = CarSoll(j).N1(i) + qn * dXi
                    ' At load i+1 the next segment starts with a jump by the point force, rotated
                    ' the same way as qv and qn, and by the couple Mz.
                    CarSoll(j).V1(i + 1) = CarSoll(j).V2(i) - CarAsta(j).Fx(i + 1) * Sin(Alfa) + CarAsta(j).Fy(i + 1) * Cos(Alfa)
                    CarSoll(j).M1(i + 1) = CarSoll(j).M2(i) - CarAsta(j).Mz(i + 1)
                    CarSoll(j).N1(i + 1) = CarSoll(j).N2(i) - (CarAsta(j).Fx(i + 1) * Cos(Alfa) + CarAsta(j).Fy(i + 1) * Sin(Alfa))
                    ' Xi and V1i carry the load position and the new start shear into the next
                    ' segment, since dXi and the moment formula need them.
                    Xi = CarSoll(j).x0(i)
                    V1i = CarSoll(j).V1(i + 1)
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' For each member, collects its six end values from R, converts them through matrices built by
    ''' MatAstaGlobale, and adds load terms. It then writes the end forces N1..M2 and subtracts the
    ''' member's share from the nodal sums F.
    ''' </summary>
    Public Sub CarSoll_Old(ByVal DefTag As Boolean, _
                          ByVal TraRig As Integer, _
                          ByVal IZ As Integer, _
                          ByVal V() As String, _
                          ByVal KV(,) As Double, _
                          ByVal JZ As Integer, _
                          ByRef X() As Double, _
                          ByRef Y() As Double, _
                          ByRef ZA() As Double, _
                          ByRef ZAT() As Double, _
                          ByRef ZI() As Double, _
                          ByRef Easta() As Double, _
                          ByRef Gasta() As Double, _
                          ByRef TA() As String, _
                          ByRef Estr(,) As Integer, _
                          ByRef NT() As Integer, _
                          ByRef K() As Double, _
                          ByRef B() As Double, _
                          ByRef TrRig(,) As Double, _
                          ByRef KrMol(,) As Double, _
                          ByRef N(,) As Integer, _
                          ByRef P(,) As Double, _
                          ByRef Fast(,,) As Double, _
                          ByRef F(,) As Double, _
                          ByRef R() As Double, _
                          ByRef N1() As Double, _
                          ByRef V1() As Double, _
                          ByRef M1() As Double, _
                          ByRef N2() As Double, _
                          ByRef V2() As Double, _
                          ByRef M2() As Double)
        Dim i As Integer, j As Integer, kk As Integer, nn As Integer, EsM(,) As Double, w As Integer
        Dim q As Integer, D As Double, SnAl As Double, CsAl As Double, Esito As Integer
        Dim rr As Integer, TrRigSin As Double, TrRigDes As Double, EsMR(,) As Double
        Dim a As Integer
        Dim EsMrot(6, 6) As Double
        Dim PUL(6, 1) As Double, PUG(6, 1) As Double, Pl(6, 1) As Double
        Dim PWL(6, 1) As Double
        ' Indices 0 of these 0..6 arrays are unused, because every loop runs over 1..6.
        ReDim EsM(6, 6), EsMR(6, 6)
        For nn = 1 To JZ
            a = NT(nn)
            ' a selects the section data ZA, ZAT and ZI. When a is zero the member gets zero end
            ' forces and adds nothing to F.
            If a = 0 Then
                N1(nn) = 0
                V1(nn) = 0
                M1(nn) = 0
                N2(nn) = 0
                V2(nn) = 0
                M2(nn) = 0
            Else

                '--PARAMETRI DELL'ASTA GLOBALE
                If TraRig <> 0 Then
                    TrRigSin = TrRig(nn, 1)
                    TrRigDes = TrRig(nn, 2)
                End If
                i = Estr(nn, 1)
                j = Estr(nn, 2)
                ' K is scaled by 1000 here and in AzIncLocale, and both calls must use the same
                ' scale. TrRigSin and TrRigDes stay 0 when TraRig is 0.
                Call MatAstaGlobale(TA(nn), DefTag, X(i), X(j), Y(i), Y(j), ZA(a), ZAT(a), ZI(a), K(nn) * 1000, B(nn), TrRigSin, TrRigDes, KrMol(nn, 1), KrMol(nn, 2), Easta(nn), Gasta(nn), D, SnAl, CsAl, EsM, EsMR)
                ' Entries 1..3 come from node i and 4..6 from node j. A zero number in N means a
                ' constrained degree of freedom, so its value is taken as 0.
                For rr = 1 To 6
                    If rr <= 3 Then
                        kk = N(i, rr)
                    Else
                        kk = N(j, rr - 3)
                    End If
                    If kk = 0 Then
                        PUG(rr, 1) = 0
                    Else
                        PUG(rr, 1) = R(kk)
                    End If
                Next
                ' PUL = EsMR*PUG, then Pl = transpose(EsM)*PUL, and these product orders must not
                ' be swapped.
                Call ProdottoMat(EsMR, PUG, PUL, Esito)
                Call TrasponeMat(EsM, EsMrot, Esito)
                Call ProdottoMat(EsMrot, PUL, Pl, Esito)
                ' Load terms are added only when the member carries them, so an unloaded member
                ' keeps the pure elastic result in Pl.
                If P(nn, 1) <> 0 Or P(nn, 2) <> 0 Then
                    '----COMP. DELLE CAUSE ANELASTICHE FORZANTI figure piane
                    Call AzIncLocale(P(nn, 1), P(nn, 2), TA(nn), B(nn), K(nn) * 1000, TrRigSin, TrRigDes, KrMol(nn, 1), KrMol(nn, 2), Easta(nn) * ZI(a), D, SnAl, CsAl, EsM, EsMrot, EsMR, PWL)
                    Call SommaMat(PWL, Pl, Pl, Esito)
                End If
                If Fast(nn, 0, 0) > 0 Then
                    ' The count is stored as a Double, so adding 0.5 before Int rounds to the
                    ' nearest integer, e.g. 2.9999 becomes 3. Entries 1..w each hold four load
                    ' parameters.
                    w = Int(Fast(nn, 0, 0) + 0.5)    'n°ro azioni forzanti
                    For q = 1 To w
                        Call AzIncLocaleF(Fast(nn, q, 1), Fast(nn, q, 2), Fast(nn, q, 3), Fast(nn, q, 4), TA(nn), D, SnAl, CsAl, EsM, EsMrot, EsMR, PWL)
                        Call SommaMat(PWL, Pl, Pl, Esito)
                    Next
                End If
                ' EsM maps Pl back to the node frame. F accumulates over all members that share a
                ' node, so the caller has to start it from the intended values.
                Call ProdottoMat(EsM, Pl, PUL, Esito)
                '--COMPONENTI RISPOSTA totali nodi i-j
                For rr = 1 To 3
                    F(i, rr) = F(i, rr) - PUL(rr, 1)
                    F(j, rr) = F(j, rr) - PUL(rr + 3, 1)
                Next
                '--SOLL.LOCALE - AZ. INT.- MAT. ELASTICA
                N1(nn) = -Pl(1, 1)
                V1(nn) = Pl(2, 1)
                M1(nn) = -Pl(3, 1)
                N2(nn) = Pl(4, 1)
                V2(nn) = -Pl(5, 1)
                M2(nn) = Pl(6, 1)
            End If
        Next nn
        ' Each degree of freedom marked "C" in V(i) also loses its spring term, R of its unknown
        ' times KV.
        For i = 1 To IZ
            For rr = 1 To 3
                If Mid(V(i), rr, 1) = "C" Then F(i, rr) = F(i, rr) - R(N(i, rr)) * KV(i, rr)
            Next
        Next
    End Sub
    ''' <summary>
    ''' Sets each member's x0 to a single entry holding the member length, and ReDim discards any
    ''' earlier segment positions. CarSoll must already hold entries up to JZ, and no other field is
    ''' touched.
    ''' </summary>
    Public Sub CarSoll_X0(ByVal JZ As Integer, _
                                ByVal X() As Double, _
                                ByVal Y() As Double, _
                                ByVal Estr(,) As Integer, _
                                ByRef CarSoll() As CarSollGen)
        Dim j As Integer, i As Short
        Dim X1 As Double, X2 As Double, Y1 As Double, Y2 As Double
        For j = 1 To JZ
            i = 0
            ReDim CarSoll(j).x0(i)
            X1 = X(Estr(j, 1))
            X2 = X(Estr(j, 2))
            Y1 = Y(Estr(j, 1))
            Y2 = Y(Estr(j, 2))
            CarSoll(j).x0(i) = Sqrt((X2 - X1) ^ 2 + (Y2 - Y1) ^ 2)
        Next
    End Sub
    Public Sub FormaMat(ByVal NumNodi As Integer, ByRef NumEstr() As Integer, ByRef N(,) As Integer, ByRef Kg(,) As Double, ByVal NL As Integer, ByVal SB As Integer, _
                        ByRef KTT(,) As Double, ByRef KTA(,) As Double, ByRef KAA(,) As Double)
        'CALCOLO DI KTT(NL,rmax + 1), KTA(NL, 0 -> cmax) E KAA(r <= c)
        Dim Rr As Integer, Ra() As Integer, Ar As Integer, Aa As Integer, Cc As Integer

        '--FORMAZIONE PRELIMINARE DI UN VETTORE CONTENENTE UNA RICOSTRUZIONE DEL VETTORE SPOSTAMENTI GLOBALI
        ReDim Ra(3 * NumNodi)
        ' Ra lists the unknown numbers of the element's nodes in order. For example, NumEstr=(5,8)
        ' gives Ra(1..3)=N(5,1..3) and Ra(4..6)=N(8,1..3).
        For Rr = 1 To NumNodi
            For Cc = 1 To 3
                Ra(Rr * 3 - 3 + Cc) = N(NumEstr(Rr), Cc)
            Next
        Next
        '--CALCOLO DELLE 6 SOTTOMATRICI;
        For Rr = 1 To 3 * NumNodi
            Ar = Ra(Rr)
            ' Rows and columns whose unknown number is 0 are skipped, so their Kg entries never
            ' reach the global matrices.
            If Ar <> 0 Then
                '--GENERAZIONE INDIRIZZI APPARTENENTI ALLA MATRICE TOTALE
                For Cc = 1 To 3 * NumNodi
                    Aa = Ra(Cc)
                    If Aa <> 0 Then Inserimento(Ar, Aa, Kg(Rr, Cc), NL, SB, KTT, KTA, KAA)
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Numbers the node degrees of freedom into N, where 0 means fixed. NI is a flat list with one
    ''' zero-terminated run of node indices per group R=1..KZ. Groups with PI(R)&lt;&gt;0 are
    ''' numbered first, then foundation nodes, then groups with PI(R)=0, then every remaining free
    ''' degree of freedom.
    ''' </summary>
    Public Sub Incognite(ByVal IZ As Integer, _
                     ByVal JZ As Integer, _
                     ByVal KZ As Integer, _
                     ByVal TA() As String, _
                     ByVal Estr(,) As Integer, _
                     ByVal V() As String, _
                     ByVal NI() As Integer, _
                     ByVal PI() As Integer, _
                     ByVal NodFond As Integer, _
                     ByRef F_nodo() As Integer, _
                     ByRef N(,) As Integer, _
                     ByVal F_spo() As Integer, _
                     ByRef Ntr As Integer, _
                     ByRef Nlat As Integer, _
                     ByRef NZ As Integer, _
                     ByRef SB As Integer)
        Dim i As Integer, e As Short

        Dim R As Integer, c As Integer, Inc As Short, IncT As Short
        '--INIZIALIZZAZIONE MATR. INCOGN. A -1
        For i = 1 To IZ
            For c = 1 To 3
                N(i, c) = -1
            Next
        Next
        '--GRADI LIBERTA' VINCOLATI E ETICHETTATURA NODI VINCOLO
        Inc = 0
        If KZ <> 0 Then
            i = 1
            For R = 1 To KZ
                ' All nodes of the group share one number on degree of freedom 1. If any node has
                ' "1" as the first character of V, the whole group gets 0; for example, nodes 4
                ' and 7 with Inc=0 both get 1.
                If PI(R) <> 0 Then     'ASTA QUALUNQUE
                    '-ETICHETTATURA n INCOGNITE PLURINODALI DI VINCOLO - 1a SCANSIONE IN AVANTI DETERMINA LA FINE DELLA SERIE DI NODI VINCOLARI DELL'ASTA
                    IncT = Inc + 1
                    e = i
                    Do While NI(e) <> 0
                        If Mid(V(NI(e)), 1, 1) = "1" Then IncT = 0
                        e = e + 1
                    Loop
                    e = i
                    Do While NI(e) <> 0
                        N(NI(e), 1) = IncT
                        e = e + 1
                    Loop
                    '--INCREMENTA EVENTUALE CONTATORE n INCOGNITE PLURINOD.  (FACOLTATIVO) ^
                    If IncT <> 0 Then Inc = Inc + 1
                    '--AGGIORNAMENTO n-ro N.V.
                    i = e + 1
                Else    'ASTA DI LUNGHEZZA NULLA
                    '-AGGANCIO A COPPIE DI NODI CON SPOSTAMENTI VINCOLATI DELLE ASTE DI LUNGHEZZA NULLA
                    e = i
                    Do While NI(e) <> 0
                        e = e + 1
                    Loop
                    i = e + 1
                End If
            Next
        End If
        ' The shared numbers from the first pass take 1..Ntr.
        Ntr = Inc
        '--GADI LIBERTà NODI VINCOLO FONDAZIONE perché cedevoli
        If NodFond > 0 Then
            For R = 1 To NodFond
                e = F_nodo(R)
                ' Foundation nodes get their own number on degree of freedom 2 unless its
                ' character is "1". F_spo is an array, so these element writes reach the caller
                ' despite ByVal.
                If Mid(V(e), 2, 1) = "1" Then
                    N(e, 2) = 0
                Else
                    Inc = Inc + 1
                    N(e, 2) = Inc
                End If
                F_spo(R) = N(e, 2)
            Next
        End If
        '--VALORE MASSIMO n ED 1a SCANSIONE PER INCOGNITE NODALI DEFORMATE DEL VETTORE SPOST. GLOB.
        Nlat = Inc
        '--SECONDA SCANSIONE PER INCOGNITE VINCOLARI E RIPETIZIONI
        If KZ <> 0 Then
            i = 1
            For R = 1 To KZ
                ' PI=0 groups get the same shared-number treatment, with numbers after Nlat.
                If PI(R) = 0 Then    'ASTA DI LUNGHEZZA NULLA
                    '-AGGANCIO A COPPIE DI NODI CON SPOSTAMENTI VINCOLATI DELLE ASTE DI LUNGHEZZA NULLA
                    IncT = Inc + 1
                    e = i
                    Do While NI(e) <> 0
                        If Mid(V(NI(e)), 1, 1) = "1" Then IncT = 0
                        e = e + 1
                    Loop
                    e = i
                    Do While NI(e) <> 0
                        N(NI(e), 1) = IncT
                        e = e + 1
                    Loop
                    '--INCREMENTA EVENTUALE CONTATORE n INCOGNITE PLURINOD.  (FACOLTATIVO) ^
                    If IncT <> 0 Then Inc = Inc + 1
                    '--AGGIORNAMENTO n-ro N.V.
                    i = e + 1
                Else
                    e = i
                    Do While NI(e) <> 0
                        e = e + 1
                    Loop
                    i = e + 1
                End If
            Next
        End If
        ' Earlier passes fill their slots first and so take the lowest numbers. Each remaining -1
        ' becomes 0 when the matching character of V is "1", and otherwise takes the next number.
        For i = 1 To IZ
            For c = 1 To 3
                If N(i, c) = -1 Then
                    If Mid(V(i), c, 1) = "1" Then N(i, c) = 0 Else Inc = Inc + 1 : N(i, c) = Inc
                End If
            Next
        Next
        NZ = Inc
        '--SEMIBANDA PER MATRICI  INCOGNITE   (VEDERE MIO ASA1)
        SB = 0
        For R = 1 To JZ
            Dim IncMin As Integer, IncMax As Integer, q As Integer, Nrot As Short, t As Short
            ' IncMin starts at NZ and can only fall, and IncMax starts at Nlat and can only rise.
            ' So IncMin ends as the smallest and IncMax as the largest unknown above Nlat at the
            ' member's two end nodes. Unknowns up to Nlat play no part in the bandwidth.
            IncMin = NZ : IncMax = Nlat : Nrot = 2
            ' Nrot=2 covers both end nodes Estr(R,1) and Estr(R,2), over all three degrees of
            ' freedom.
            For c = 1 To 3
                For q = 1 To Nrot
                    t = N(Estr(R, q), c)
                    If t > Nlat Then
                        If IncMin > t Then IncMin = t
                        If IncMax < t Then IncMax = t
                    End If
                Next
            Next
            ' A member whose numbers are all at or below Nlat keeps IncMin=NZ and IncMax=Nlat, so
            ' this test fails. With Nlat=5 and end unknowns 12..14 and 20..22, the spread is 10.
            If IncMax > IncMin And SB < IncMax - IncMin Then SB = IncMax - IncMin
        Next R
        ' SB ends as the largest spread plus one, so that example gives 11, and it is 1 when no
        ' member has numbers above Nlat.
        SB = SB + 1
    End Sub
End Module
