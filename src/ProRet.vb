''' <summary>
''' Reads a plane frame with rectangular meshes from the input text, echoing each value, and turns
''' it into the general frame model: node coordinates, constraint strings, members, and groups of
''' nodes tied by beams. It then maps the loads onto that model, brings the general results back to
''' beams, columns, nodes and floors, and prints both data and results. NodoRet and AstaRet carry
''' the numbering rule; the Fo+1 foundation numbering and the Nd+1 neighbour used in several
''' routines must stay in step with them. The input routines read tokens in a fixed order, report
''' problems through ErroreRet, which sets ER to 1, and stop at the first error they report.
''' ConverteGeomRet has to run before InputCarRet and ConverteCarRet. Load input checks the
''' constraint strings V, and load conversion and ConverteRisRet both walk the zero-terminated node
''' groups in NI that ConverteGeomRet builds.
''' </summary>
Module ProRet
    '============================================================================================
    ' telaio piano a maglie rettangolari (TELRET e telai "R" di TELSPA): lettura dei dati,
    ' conversione nel telaio generale, riconversione dei risultati e stampa.
    ' n ritti (pilastri), p piani; piani e dati per piano sempre dall'alto (p) verso il basso (1).
    ' Numerazione del telaio convertito (N = n(p+1)+2 nodi, (2n-1)p+n+1 aste):
    '   nodo di fondazione f = 0..n+1 -> f+1 (1 e n+2 estremi degli sbalzi, 2..n+1 piedi dei ritti)
    '   nodo (i,j) del piano j        -> n+2+(j-1)n+i
    '   trave di fondazione f = 0..n  -> f+1 (0 e n sbalzi)
    '   piano j, b0 = n+1+(j-1)(2n-1): pilastro (i,j) -> b0+i, trave (i,j) -> b0+n+i
    '============================================================================================
    Private Function NodoRet(ByVal nPilas As Integer, ByVal Ri As Integer, ByVal Pn As Integer) As Integer
        '============================================================================================
        ' nodo del ritto Ri al piano Pn; Pn = 0 e' la fondazione, con Ri = 0..nPilas+1
        If Pn = 0 Then Return Ri + 1
        Return nPilas + 2 + (Pn - 1) * nPilas + Ri
    End Function
    '============================================================================================
    Private Function AstaRet(ByVal nPilas As Integer, ByVal Ri As Integer, ByVal Pn As Integer, ByVal Trave As Boolean) As Integer
        '============================================================================================
        ' pilastro Ri del piano Pn (dal piano Pn-1 al piano Pn) o trave Ri del piano Pn (ritti Ri e Ri+1)
        Return nPilas + 1 + (Pn - 1) * (2 * nPilas - 1) + Ri + If(Trave, nPilas, 0)
    End Function
    '============================================================================================
    Private Sub ErroreRet(ByVal Msg As String, ByRef ER As Integer)
        '============================================================================================
        MsgBox("Esecuzione interrotta: " & Msg, MsgBoxStyle.Exclamation, "Errore durante la lettura dei dati")
        ' ER is set to 1 rather than counted up, and InputAsteRet and InputCarRet test ER = 1
        ' after each nested read so they can return at once; the message box blocks until the user
        ' closes it.
        ER = 1
    End Sub
    '============================================================================================
    Private Function EtichRet(ByVal Ri As Integer, ByVal nPilas As Integer, ByVal NP() As Integer, ByVal Campata As Boolean) As String
        '============================================================================================
        ' 11 caratteri: campata Ri (pilastri NP(Ri)-NP(Ri+1)) o pilastro NP(Ri); in fondazione
        ' Ri = 0 e' lo sbalzo sinistro, Ri = nPilas (campata) o nPilas+1 (nodo) lo sbalzo destro
        If Ri = 0 Then Return "sbalzo sin."
        ' The Ri = 0 test comes first, so index 0 is the left cantilever both for spans and for
        ' foundation nodes. The right end differs because spans run 0 to nPilas while foundation
        ' nodes run 0 to nPilas+1.
        If Ri = nPilas + If(Campata, 0, 1) Then Return "sbalzo des."
        ' A span label joins the numbers of its two columns with a dash. Left pads or cuts the
        ' right-hand number to 5 characters so that the label keeps the same width as a node label
        ' and the printed columns stay aligned.
        If Campata Then Return Funzioni.NumFormat("  ###", NP(Ri)) & "-" & Left(NP(Ri + 1) & "     ", 5)
        ' A node label shows only the user's column number NP(Ri), not the internal index Ri, in a
        ' field as wide as a span label.
        Return Funzioni.NumFormat("    ###    ", NP(Ri))
    End Function
    '============================================================================================
    Private Function PianoRet(ByVal Pn As Integer) As String
        '============================================================================================
        If Pn = 0 Then Return " fond. "
        ' The foundation label " fond. " has the same 7 characters as a formatted floor number.
        ' OutputSquilRet relies on this width when it indents continuation rows by 7 spaces.
        Return Funzioni.NumFormat("  ###  ", Pn)
    End Function
    '============================================================================================
    Public Function SezioneNulla(ByVal Sez As Integer, ByVal A() As Double, ByVal I() As Double) As Boolean
        '============================================================================================
        ' asta assente: sezione 0, o sezione con area e inerzia nulle (con sola inerzia nulla e'
        ' una biella)
        If Sez <= 0 Then Return True
        ' The Sez <= 0 test must come first, because A(0) and I(0) are never consulted and a
        ' negative index would throw. Sez must not exceed the bounds of A and I; InputAstaRet
        ' keeps it between 0 and NumSez.
        Return A(Sez) = 0 And I(Sez) = 0
    End Function
    '============================================================================================
    Public Sub InputIndRet1(ByRef tInp As Testo, ByRef tEco As Testo, ByRef Pilastri As Integer, ByRef Piani As Integer, ByRef ER As Integer)
        '============================================================================================
        Pilastri = Val(InpOut.PrelevaStringa(tInp, ER)) : Piani = Val(InpOut.PrelevaStringa(tInp, ER))
        ' Each value is echoed as a line starting with "'---" before it is validated, so the echo
        ' shows the rejected value too.
        Call Tel2016.EcoDati(tEco, "'--- numero di pilastri (ritti): " & Pilastri, ER)
        Call Tel2016.EcoDati(tEco, "'--- numero di piani: " & Piani, ER)
        ' almeno due ritti: senza travi non ci sono traversi
        If Pilastri < 2 Or Piani < 1 Then ErroreRet("numero di pilastri o di piani non ammissibile", ER)
    End Sub
    '============================================================================================
    Public Sub InputIndRet2(ByRef tInp As Testo, ByRef tEco As Testo, ByVal Vers As String, ByRef DefEst As Boolean, ByRef Wnkl As Boolean, ByRef TraRig As Short, ByRef ER As Integer)
        '============================================================================================
        ' travi di fondazione su suolo alla Winkler (1 = si), tratti rigidi (0 assenti, 1 travi e
        ' pilastri, 2 anche fondazione); la deformazione estensionale dei pilastri non e' un dato
        ' (opzione -defest): DefEst resta come l'ha posto l'avvio
        Dim IWnk As Integer
        ' The Winkler index comes first and the rigid-zone index second; the input file must
        ' follow this order.
        IWnk = Val(InpOut.PrelevaStringa(tInp, ER)) : TraRig = Val(InpOut.PrelevaStringa(tInp, ER))
        ' Only the value 1 switches on foundation beams on a Winkler soil; 0 turns them off, and
        ' any other value is rejected by the range check below.
        Wnkl = (IWnk = 1)
        Call Tel2016.EcoDati(tEco, "'--- deformazione estensionale dei pilastri: " & If(DefEst, "considerata", "trascurata"), ER)
        Call Tel2016.EcoDati(tEco, "'--- travi di fondazione su suolo alla Winkler: " & If(Wnkl, "si", "no"), ER)
        ' Choose maps TraRig 0, 1 and 2 to the texts 1 to 3. Outside that range it returns
        ' Nothing, which joins as an empty string, so the echo line is still written before the
        ' range check reports the error.
        Call Tel2016.EcoDati(tEco, "'--- tratti rigidi: " & Choose(TraRig + 1, "assenti", "travi e pilastri", "travi, pilastri e travi di fondazione"), ER)
        ' Both indices are checked together, so one message covers either bad value, and the sub
        ' returns normally with ER set.
        If IWnk < 0 Or IWnk > 1 Or TraRig < 0 Or TraRig > 2 Then
            ErroreRet("indici di suolo alla Winkler o tratti rigidi non ammissibili", ER)
        End If
    End Sub
    '============================================================================================
    Public Sub InputNumRitti(ByRef tInp As Testo, ByRef tEco As Testo, ByVal nPilas As Integer, ByRef NP() As Integer, ByRef ER As Integer)
        '============================================================================================
        ' numeri dei pilastri da sinistra a destra, positivi e distinti
        Dim Ri As Integer
        ' Column numbers are the user's labels; the internal column index Ri, from 1 on the left,
        ' is what the numbering functions use.
        For Ri = 1 To nPilas
            ' NP is filled left to right, so at step Ri only the positions up to Ri hold numbers
            ' of this frame.
            NP(Ri) = Val(InpOut.PrelevaStringa(tInp, ER))
            Call Tel2016.EcoDati(tEco, "'--- ritto " & Ri & ": pilastro n. " & NP(Ri), ER)
            ' A number below 1 or a position from Cerca below Ri raises the error, and the loop
            ' ends there, so later NP entries keep their earlier values.
            If NP(Ri) < 1 Or Utility.Cerca(NP(Ri), NP) < Ri Then
                ErroreRet("numero del pilastro " & NP(Ri) & " non ammissibile o ripetuto", ER) : Exit Sub
            End If
        Next Ri
    End Sub
    '============================================================================================
    Public Sub InputAltezze(ByRef tInp As Testo, ByRef tEco As Testo, ByVal nPianit As Integer, ByVal nPilas As Integer, ByRef AltVar As Boolean, ByRef HI() As Double, ByRef H(,) As Double, ByRef ER As Integer)
        '============================================================================================
        ' altezza di ogni piano, o dopo "VAR" altezza di ogni ritto in ogni piano; H e' sempre
        ' riempita
        Dim Ri As Integer, Pn As Integer
        ' UCase makes the keyword case-insensitive. When the first token is not VAR, the reader is
        ' stepped back by one with DecrementaRiga, because in the constant-height form that token
        ' is already the height of the top floor.
        AltVar = (UCase(InpOut.PrelevaStringa(tInp, ER)) = "VAR")
        If AltVar Then
            Call Tel2016.EcoDati(tEco, "'--- altezze variabili da ritto a ritto", ER)
        Else
            Call InpOut.DecrementaRiga(tInp, 1, ER)
        End If
        ' Heights are read from the top floor down to floor 1, matching the order of every
        ' per-floor block in the input.
        For Pn = nPianit To 1 Step -1
            If Not AltVar Then
                ' With constant heights a single value per floor is read and then copied to every
                ' column line on that floor.
                HI(Pn) = Val(InpOut.PrelevaStringa(tInp, ER))
                Call Tel2016.EcoDati(tEco, "'--- piano " & Pn & "   altezza = " & HI(Pn), ER)
            End If
            For Ri = 1 To nPilas
                If AltVar Then
                    H(Ri, Pn) = Val(InpOut.PrelevaStringa(tInp, ER))
                    Call Tel2016.EcoDati(tEco, "'--- piano " & Pn & "   ritto " & Ri & "   altezza = " & H(Ri, Pn), ER)
                Else
                    H(Ri, Pn) = HI(Pn)
                End If
                ' The test runs on H in both forms, so with constant heights a non-positive floor
                ' height is caught at Ri = 1 and the reading stops.
                If H(Ri, Pn) <= 0 Then ErroreRet("altezza non ammissibile al piano " & Pn, ER) : Exit Sub
            Next Ri
        Next Pn
    End Sub
    '============================================================================================
    Public Sub InputLuci(ByRef tInp As Testo, ByRef tEco As Testo, ByVal Wnkl As Boolean, ByVal nPilas As Integer, ByRef DL() As Double, ByRef ER As Integer)
        '============================================================================================
        ' luci delle campate da sinistra; su suolo alla Winkler prima e dopo gli sbalzi della trave
        ' di fondazione (0 = sbalzo assente)
        Dim Fo As Integer
        ' With a Winkler soil the loop also reads the two cantilevers. Example with nPilas = 3: it
        ' reads DL(0) to DL(3), four values, instead of DL(1) and DL(2).
        For Fo = If(Wnkl, 0, 1) To If(Wnkl, nPilas, nPilas - 1)
            DL(Fo) = Val(InpOut.PrelevaStringa(tInp, ER))
            ' A cantilever may be zero, which means no cantilever on that side, while a span
            ' between two columns must be strictly positive.
            If Fo = 0 Or Fo = nPilas Then
                Call Tel2016.EcoDati(tEco, "'--- sbalzo " & If(Fo = 0, "sinistro", "destro") & " della trave di fondazione = " & DL(Fo), ER)
                If DL(Fo) < 0 Then ErroreRet("sbalzo della trave di fondazione non ammissibile", ER) : Exit Sub
            Else
                Call Tel2016.EcoDati(tEco, "'--- luce campata " & Fo & " = " & DL(Fo), ER)
                ' Without a Winkler soil, Fo never reaches 0 or nPilas, so every value read is a
                ' span and must be positive.
                If DL(Fo) <= 0 Then ErroreRet("luce della campata " & Fo & " non ammissibile", ER) : Exit Sub
            End If
        Next Fo
    End Sub
    '============================================================================================
    Private Sub InputAstaRet(ByRef tInp As Testo, ByRef tEco As Testo, ByVal Descr As String, ByVal NumSez As Integer, ByVal Wnk As Boolean, ByVal Tr As Boolean, ByVal nDom As Integer,
                             ByRef Sez As Integer, ByRef BW As Double, ByRef KW As Double, ByRef Tr1 As Double, ByRef Tr2 As Double, ByRef D1 As Integer, ByRef D2 As Integer, ByRef ER As Integer)
        '============================================================================================
        ' un'asta: sezione (0 = assente), [B K], [tratti rigidi], [domini], nell'ordine di InputAsteGen
        Sez = Val(InpOut.PrelevaStringa(tInp, ER))
        ' The member is echoed with the raw section number before the range check, so a bad number
        ' still appears in the echo.
        Call Tel2016.EcoDati(tEco, "'--- " & Descr & "   tipo di sezione " & Sez, ER)
        ' Section 0 is accepted and marks an absent member; numbers above NumSez would index past
        ' the section tables.
        If Sez < 0 Or Sez > NumSez Then ErroreRet("tipo di sezione inaccettabile per " & Descr, ER) : Exit Sub
        If Wnk Then
            ' B and K are read only when the caller passes Wnk True, which happens only for
            ' foundation beams.
            BW = Val(InpOut.PrelevaStringa(tInp, ER)) : KW = Val(InpOut.PrelevaStringa(tInp, ER))
            Call Tel2016.EcoDati(tEco, "'---    asta su suolo alla Winkler    B = " & BW & "   K = " & KW, ER)
        End If
        If Tr Then
            ' The two rigid lengths are read in member order, first end then second end; zero is
            ' allowed, and a negative length stops the reading.
            Tr1 = Val(InpOut.PrelevaStringa(tInp, ER)) : Tr2 = Val(InpOut.PrelevaStringa(tInp, ER))
            Call Tel2016.EcoDati(tEco, "'---    asta con tratti rigidi       sl = " & Tr1 & "  tl = " & Tr2, ER)
            If Tr1 < 0 Or Tr2 < 0 Then ErroreRet("tratto rigido inaccettabile per " & Descr, ER) : Exit Sub
        End If
        ' Both domain indices are reset here so that callers, which always copy D1 and D2, store
        ' zeros when no domains are in use.
        D1 = 0 : D2 = 0
        If nDom > 0 Then
            D1 = Val(InpOut.PrelevaStringa(tInp, ER))
            Call Tel2016.EcoDati(tEco, "'---    dominio di resistenza per il primo estremo dell'asta: " & D1, ER)
            D2 = Val(InpOut.PrelevaStringa(tInp, ER))
            Call Tel2016.EcoDati(tEco, "'---    dominio di resistenza per il secondo estremo dell'asta: " & D2, ER)
            ' Domain 0 is accepted and means no domain on that end; this check is the last step,
            ' so no Exit Sub is needed.
            If D1 < 0 Or D1 > nDom Or D2 < 0 Or D2 > nDom Then ErroreRet("dominio inaccettabile per " & Descr, ER)
        End If
    End Sub
    '============================================================================================
    Public Sub InputAsteRet(ByRef tInp As Testo, ByRef tEco As Testo, ByVal Wnkl As Boolean, ByVal TraRig As Short, ByVal nPianit As Integer, ByVal nPilas As Integer, ByVal NumSez As Integer, ByVal nDom As Integer,
                            ByVal NP() As Integer, ByRef NB(,) As Integer, ByRef NR(,) As Integer, ByRef DomB(,,) As Integer, ByRef DomR(,,) As Integer,
                            ByRef NF() As Integer, ByRef BF() As Double, ByRef KF() As Double,
                            ByRef TrRigTra(,,) As Double, ByRef TrRigPil(,,) As Double, ByRef TrRigFon(,) As Double, ByRef ER As Integer)
        '============================================================================================
        ' per ogni piano dall'alto: travi da sinistra, poi pilastri da sinistra (tratti rigidi:
        ' 1 sinistro/piede, 2 destro/testa); poi su suolo alla Winkler le travi di fondazione,
        ' sbalzi compresi, con B e K
        Dim Ri As Integer, Pn As Integer, Fo As Integer, BW As Double, KW As Double, Tr1 As Double, Tr2 As Double, D1 As Integer, D2 As Integer
        ' Token order per floor, from the top: the nPilas-1 beams left to right, then the nPilas
        ' columns. Example with 3 columns, 2 floors, no rigid zones and no domains: ten section
        ' numbers in all.
        For Pn = nPianit To 1 Step -1
            For Ri = 1 To nPilas - 1
                ' Frame beams never get B and K, so BW and KW are ignored here; rigid zones are
                ' read for every member whenever TraRig is not 0.
                InputAstaRet(tInp, tEco, "piano " & Pn & "  trave " & Ri & " (pil. " & NP(Ri) & "-" & NP(Ri + 1) & ")", NumSez, False, TraRig <> 0, nDom, NB(Ri, Pn), BW, KW, Tr1, Tr2, D1, D2, ER)
                ' ER is tested after every member, so the first invalid member stops all further
                ' reading.
                If ER = 1 Then Exit Sub
                ' In a single-line If every statement after Then belongs to the condition, so both
                ' rigid lengths are stored only when rigid zones are in use.
                If TraRig <> 0 Then TrRigTra(Ri, Pn, 1) = Tr1 : TrRigTra(Ri, Pn, 2) = Tr2
                ' Domains are stored for every member, as zeros when nDom is 0, because
                ' InputAstaRet resets D1 and D2.
                DomB(Ri, Pn, 1) = D1 : DomB(Ri, Pn, 2) = D2
            Next Ri
            For Ri = 1 To nPilas
                InputAstaRet(tInp, tEco, "piano " & Pn & "  pilastro " & NP(Ri), NumSez, False, TraRig <> 0, nDom, NR(Ri, Pn), BW, KW, Tr1, Tr2, D1, D2, ER)
                If ER = 1 Then Exit Sub
                If TraRig <> 0 Then TrRigPil(Ri, Pn, 1) = Tr1 : TrRigPil(Ri, Pn, 2) = Tr2
                DomR(Ri, Pn, 1) = D1 : DomR(Ri, Pn, 2) = D2
            Next Ri
        Next Pn
        ' Foundation beams, cantilevers included, come after all the floors and exist in the input
        ' only for a Winkler soil.
        If Wnkl Then
            For Fo = 0 To nPilas
                ' nDom is passed as 0, so foundation beams never read domains, and rigid zones are
                ' read for them only when TraRig is 2. B and K go straight into BF and KF.
                InputAstaRet(tInp, tEco, "trave di fondazione " & Trim(EtichRet(Fo, nPilas, NP, True)), NumSez, True, TraRig = 2, 0, NF(Fo), BF(Fo), KF(Fo), Tr1, Tr2, D1, D2, ER)
                If ER = 1 Then Exit Sub
                ' As for the frame members, both rigid lengths are stored only under the
                ' condition.
                If TraRig = 2 Then TrRigFon(Fo, 1) = Tr1 : TrRigFon(Fo, 2) = Tr2
            Next Fo
        End If
    End Sub
    '============================================================================================
    Public Sub ContrRitti(ByVal nPianit As Integer, ByVal nPilas As Integer, ByVal NP() As Integer, ByVal NB(,) As Integer, ByVal NR(,) As Integer, ByVal A() As Double, ByVal I() As Double, ByRef ER As Integer)
        '============================================================================================
        ' con pilastri inestensibili ogni pilastro deve poggiare su pilastri fino alla fondazione
        Dim Ri As Integer, Pn As Integer
        ' Checking each consecutive pair from floor 2 upward is enough: if every present column
        ' has a present column just below it, the chain reaches floor 1, which stands on the
        ' foundation.
        For Ri = 1 To nPilas
            For Pn = 2 To nPianit
                ' Example: a column present on floor 3 over an absent one on floor 2 fails here
                ' for floor 3, and checking stops at that first failure.
                If Not SezioneNulla(NR(Ri, Pn), A, I) And SezioneNulla(NR(Ri, Pn - 1), A, I) Then
                    ErroreRet("il pilastro " & NP(Ri) & " al piano " & Pn & " non prosegue fino alla fondazione (pilastri inestensibili)", ER) : Exit Sub
                End If
            Next Pn
        Next Ri
    End Sub
    '============================================================================================
    Public Sub ConverteGeomRet(ByVal nPianit As Integer, ByVal nPilas As Integer, ByVal Wnkl As Boolean, ByVal TraRig As Short, ByVal DefEst As Boolean,
                               ByVal DL() As Double, ByVal H(,) As Double, ByVal NB(,) As Integer, ByVal NR(,) As Integer,
                               ByVal NF() As Integer, ByVal BF() As Double, ByVal KF() As Double,
                               ByVal TrRigTra(,,) As Double, ByVal TrRigPil(,,) As Double, ByVal TrRigFon(,) As Double,
                               ByVal DomB(,,) As Integer, ByVal DomR(,,) As Integer, ByVal nDom As Integer, ByVal A() As Double, ByVal I() As Double,
                               ByRef Nodi As Short, ByRef Aste As Short, ByRef Traversi As Short,
                               ByRef X() As Double, ByRef Y() As Double, ByRef V() As String, ByRef NI() As Integer, ByRef NodTrav() As Integer,
                               ByRef TipoAsta() As String, ByRef Estr(,) As Integer, ByRef NT() As Integer, ByRef B() As Double, ByRef K() As Double,
                               ByRef TrRig(,) As Double, ByRef Dom(,) As Integer)
        '============================================================================================
        ' telaio generale equivalente (numerazione in testa al modulo); ogni valore e' riscritto,
        ' perche' TELSPA ripete la conversione sugli stessi vettori
        Dim Ri As Integer, Pn As Integer, Fo As Integer, Na As Integer, Nd As Integer, Tv As Integer, Pos As Integer
        ' XR runs from 0 to nPilas and XR(1) stays 0, so the leftmost column line is at x = 0 and
        ' the others are reached by adding the spans. Esiste holds one flag per foundation member,
        ' 0 to nPilas.
        Dim XR(nPilas) As Double, Esiste(nPilas) As Boolean, Pil As Boolean
        ' Example with nPilas = 3 and 2 floors: 3 * 3 + 2 = 11 nodes, which is also the highest
        ' NodoRet value, column 3 on floor 2.
        Nodi = nPilas * (nPianit + 1) + 2
        ' Same example: 5 * 2 + 3 + 1 = 14 members, equal to AstaRet for the last beam on floor 2,
        ' 3 + 1 + 5 + 2 + 3.
        Aste = (2 * nPilas - 1) * nPianit + nPilas + 1
        ' ascisse dei ritti
        For Ri = 2 To nPilas : XR(Ri) = XR(Ri - 1) + DL(Ri - 1) : Next Ri
        '... travi di fondazione: con rigidezza solo su suolo alla Winkler, con sezione non nulla e
        ' luce non nulla; le altre restano fittizie (sezione 0) tra nodi bloccati
        For Fo = 0 To nPilas
            ' AndAlso means that without a Winkler soil no foundation beam is real. With one, a
            ' beam needs a non-null section and a positive length, so a zero cantilever stays
            ' fictitious.
            Esiste(Fo) = Wnkl AndAlso Not SezioneNulla(NF(Fo), A, I) AndAlso DL(Fo) > 0
            Na = Fo + 1
            ' Foundation member Fo runs from foundation node Fo+1 to Fo+2. Example: Fo = 0 is the
            ' left cantilever from node 1 to node 2, the foot of the first column.
            Estr(Na, 1) = Fo + 1 : Estr(Na, 2) = Fo + 2
            ' Fictitious foundation members still get a type string; only their section number 0
            ' keeps them without stiffness.
            TipoAsta(Na) = If(TraRig = 2, "WR", "W")
            ' Section 0 marks the member as fictitious for the general solver, even when the user
            ' gave a section for it.
            NT(Na) = If(Esiste(Fo), NF(Fo), 0)
            ' B and K are copied only on a Winkler soil, so a fixed-base frame passes zeros.
            B(Na) = If(Wnkl, BF(Fo), 0) : K(Na) = If(Wnkl, KF(Fo), 0)
            TrRig(Na, 1) = If(TraRig = 2, TrRigFon(Fo, 1), 0) : TrRig(Na, 2) = If(TraRig = 2, TrRigFon(Fo, 2), 0)
            ' Foundation beams never carry resistance domains, matching InputAsteRet, which reads
            ' none for them.
            Dom(Na, 1) = 0 : Dom(Na, 2) = 0
        Next Fo
        '... nodi di fondazione: piedi con spostamento orizzontale impedito, il resto affidato alla
        ' trave su suolo alla Winkler se c'e'; uno sbalzo assente ha l'estremo bloccato a 1 m
        For Ri = 0 To nPilas + 1
            If Ri = 0 Then
                ' The three characters follow the order x, y and rotation used for the columns of
                ' F. A missing cantilever leaves node 1 fully fixed at x = -1; an existing one
                ' leaves it free at x = -DL(0).
                X(1) = -If(Esiste(0), DL(0), 1) : V(1) = If(Esiste(0), "000", "111")
            ElseIf Ri = nPilas + 1 Then
                ' Same rule for the right end, measured from the last column line XR(nPilas).
                X(Ri + 1) = XR(nPilas) + If(Esiste(nPilas), DL(nPilas), 1) : V(Ri + 1) = If(Esiste(nPilas), "000", "111")
            Else
                ' A foot is fully fixed unless a real foundation beam touches it on either side.
                ' Example: without a Winkler soil Esiste is all False, so every foot is "111", a
                ' fixed base.
                X(Ri + 1) = XR(Ri) : V(Ri + 1) = If(Esiste(Ri - 1) Or Esiste(Ri), "100", "111")
            End If
            ' All foundation nodes lie at y = 0, so floor levels are the sums of column heights.
            Y(Ri + 1) = 0
        Next Ri
        '... piani dal basso: nodi, pilastri sotto il piano e travi del piano
        For Pn = 1 To nPianit
            For Ri = 1 To nPilas
                Nd = NodoRet(nPilas, Ri, Pn)
                ' Floors are built bottom-up, so the node below already has its Y. Example:
                ' heights 3 and 3.5 on one column line give levels 3 and 6.5.
                X(Nd) = XR(Ri) : Y(Nd) = Y(NodoRet(nPilas, Ri, Pn - 1)) + H(Ri, Pn)
                ' Pil records whether the column under this node exists; it is reused for the
                ' constraint test and for the column's section.
                Pil = Not SezioneNulla(NR(Ri, Pn), A, I)
                ' A node with no column below, none above (or on the top floor) and no beam on
                ' either side is fully fixed, so the solver gets no free unknowns at a node that
                ' nothing reaches.
                If Not Pil And (Pn = nPianit OrElse SezioneNulla(NR(Ri, Pn + 1), A, I)) And (Ri = 1 OrElse SezioneNulla(NB(Ri - 1, Pn), A, I)) And (Ri = nPilas OrElse SezioneNulla(NB(Ri, Pn), A, I)) Then
                    ' nodo isolato
                    V(Nd) = "111"
                ElseIf Pil And Not DefEst And Not Wnkl And Mid(V(NodoRet(nPilas, Ri, Pn - 1)), 2, 1) = "1" Then
                    ' pilastri inestensibili: spostamento verticale impedito lungo il ritto
                    V(Nd) = "010"
                Else
                    ' The "010" case above applies only without axial deformation and without a
                    ' Winkler soil. It chains upward, because each column needs its foot blocked
                    ' vertically; since fixed-base feet are "111", the blocking climbs every
                    ' column line until a column is absent.
                    V(Nd) = "000"
                End If
                ' The column of floor Pn is numbered from the floor index, and its end 1 is the
                ' node below, so its first-end results refer to the foot.
                Na = AstaRet(nPilas, Ri, Pn, False)
                Estr(Na, 1) = NodoRet(nPilas, Ri, Pn - 1) : Estr(Na, 2) = Nd
                ' Rigid zones are switched on for all frame members together, so a column with
                ' both lengths at zero still gets "TR".
                TipoAsta(Na) = If(TraRig <> 0, "TR", "T")
                ' An absent column stays in the member list with section 0, which keeps the
                ' numbering from AstaRet the same for every frame.
                NT(Na) = If(Pil, NR(Ri, Pn), 0)
                B(Na) = 0 : K(Na) = 0
                TrRig(Na, 1) = If(TraRig <> 0, TrRigPil(Ri, Pn, 1), 0) : TrRig(Na, 2) = If(TraRig <> 0, TrRigPil(Ri, Pn, 2), 0)
                ' Domain indices are passed only when domains exist, so stale values in DomR are
                ' never used otherwise.
                Dom(Na, 1) = If(nDom > 0, DomR(Ri, Pn, 1), 0) : Dom(Na, 2) = If(nDom > 0, DomR(Ri, Pn, 2), 0)
                ' The rightmost column line has no beam to its right; nodes Nd and Nd+1 are
                ' neighbours on the same floor in the NodoRet numbering.
                If Ri < nPilas Then
                    Na = AstaRet(nPilas, Ri, Pn, True)
                    Estr(Na, 1) = Nd : Estr(Na, 2) = Nd + 1
                    TipoAsta(Na) = If(TraRig <> 0, "TR", "T")
                    ' The beam section is set to 0 through SezioneNulla, so a section with zero
                    ' area and inertia is treated like an absent beam.
                    NT(Na) = If(SezioneNulla(NB(Ri, Pn), A, I), 0, NB(Ri, Pn))
                    B(Na) = 0 : K(Na) = 0
                    TrRig(Na, 1) = If(TraRig <> 0, TrRigTra(Ri, Pn, 1), 0) : TrRig(Na, 2) = If(TraRig <> 0, TrRigTra(Ri, Pn, 2), 0)
                    Dom(Na, 1) = If(nDom > 0, DomB(Ri, Pn, 1), 0) : Dom(Na, 2) = If(nDom > 0, DomB(Ri, Pn, 2), 0)
                End If
            Next Ri
        Next Pn
        '... traversi: per piano dal basso, ogni gruppo di almeno due nodi uniti da travi non nulle;
        ' in NI i nodi del gruppo seguiti da 0, in NodTrav il primo nodo a sinistra
        For Pos = 0 To UBound(NI) : NI(Pos) = 0 : Next Pos
        ' Pos is increased before each write, so NI(0) stays 0 and the first group starts at index
        ' 1, where ConverteCarRet and ConverteRisRet begin reading.
        Tv = 0 : Pos = 0
        ' Groups are numbered bottom-up, floor by floor, and from left to right inside a floor.
        For Pn = 1 To nPianit
            For Ri = 1 To nPilas - 1
                If Not SezioneNulla(NB(Ri, Pn), A, I) Then
                    Nd = NodoRet(nPilas, Ri, Pn)
                    ' A beam opens a new group when it is the first one or when the beam to its
                    ' left is null; its left node starts the group and becomes the group's
                    ' reference node in NodTrav.
                    If Ri = 1 OrElse SezioneNulla(NB(Ri - 1, Pn), A, I) Then
                        Tv = Tv + 1 : NodTrav(Tv) = Nd
                        Pos = Pos + 1 : NI(Pos) = Nd
                    End If
                    ' Every beam adds its right node, so a run of k beams lists k+1 nodes. Example
                    ' with 4 column lines on floor 1, beams 1 and 3 present: NI holds 7, 8, 0, 9,
                    ' 10, 0 and NodTrav 7 and 9.
                    Pos = Pos + 1 : NI(Pos) = Nd + 1
                    ' The run is closed with a 0 after the last beam of the floor or before a null
                    ' beam.
                    If Ri = nPilas - 1 OrElse SezioneNulla(NB(Ri + 1, Pn), A, I) Then Pos = Pos + 1 : NI(Pos) = 0
                End If
            Next Ri
        Next Pn
        ' A floor without any beam adds no group, so the number of groups can differ from the
        ' number of floors.
        Traversi = Tv
    End Sub
    '============================================================================================
    Private Sub InputNodaliRet(ByRef tInp As Testo, ByRef tEco As Testo, ByVal Nome As String, ByVal Wnkl As Boolean, ByVal nPianit As Integer, ByVal nPilas As Integer,
                               ByVal NP() As Integer, ByVal V() As String, ByRef VP(,) As Double, ByRef VF() As Double, ByRef ER As Integer)
        '============================================================================================
        ' un valore per nodo: piani dall'alto, pilastri da sinistra; su suolo alla Winkler anche i
        ' nodi di fondazione, estremi degli sbalzi compresi
        Dim Ri As Integer, Pn As Integer, X As Double, Nodo As String
        ' Floors come from the top; the foundation row, Pn = 0, is read last and only on a Winkler
        ' soil, with Ri running 0 to nPilas+1 to include the cantilever ends.
        For Pn = nPianit To If(Wnkl, 0, 1) Step -1
            For Ri = If(Pn = 0, 0, 1) To If(Pn = 0, nPilas + 1, nPilas)
                X = Val(InpOut.PrelevaStringa(tInp, ER))
                ' Foundation values go to the one-dimensional VF, indexed like the foundation
                ' nodes from 0.
                If Pn = 0 Then VF(Ri) = X Else VP(Ri, Pn) = X
                ' Cantilever ends get the EtichRet text, the other nodes the user's column number.
                Nodo = If(Pn = 0, "fondazione  ", "piano " & Pn & "  ") & If(Ri = 0 Or Ri > nPilas, Trim(EtichRet(Ri, nPilas, NP, False)), "pilastro " & NP(Ri))
                Call Tel2016.EcoDati(tEco, "'---    " & Nodo & "   " & Nome & " = " & X, ER)
                ' Zero is accepted on any node, but a non-zero value on a node fixed as "111"
                ' stops the reading. This covers isolated nodes, absent cantilever ends and fixed
                ' feet, where the load would have no effect.
                If X <> 0 And V(NodoRet(nPilas, Ri, Pn)) = "111" Then ErroreRet("carico applicato a un nodo inesistente (" & Nodo & ")", ER) : Exit Sub
            Next Ri
        Next Pn
    End Sub
    '============================================================================================
    Public Sub InputCarRet(ByRef tInp As Testo, ByRef tEco As Testo, ByVal Vers As String, ByVal TipoAna As Short, ByVal Wnkl As Boolean,
                           ByVal nPianit As Integer, ByVal nPilas As Integer, ByVal NTrav As Integer,
                           ByVal NP() As Integer, ByVal V() As String, ByVal NB(,) As Integer, ByVal NF() As Integer, ByVal A() As Double, ByVal I() As Double,
                           ByRef IVert As Integer, ByRef IMom As Integer, ByRef INod As Integer, ByRef IOriz As Integer,
                           ByRef Q(,) As Double, ByRef QF() As Double, ByRef MN(,) As Double, ByRef MNF() As Double,
                           ByRef FYN(,) As Double, ByRef FYF() As Double, ByRef FX() As Double,
                           ByRef nMod As Integer, ByRef Mas() As Double, ByRef MassaTot As Double, ByRef Spettro As DatiSpettro, ByRef ER As Integer)
        '============================================================================================
        ' carichi statici: indici IVert IMom INod IOriz (0/1), poi i valori richiesti (assi globali,
        ' forze verso l'alto e momenti antiorari positivi); analisi modale: numero di modi (fino
        ' alla 5.1 il quarto indice), masse dei traversi e spettro
        Dim Ri As Integer, Pn As Integer, Fo As Integer, Tv As Integer, S4 As String
        ' Only static analysis (1) and modal analysis (2) can be converted for this frame type.
        If TipoAna <> 1 And TipoAna <> 2 Then
            ErroreRet("tipo di analisi non previsto per telai a maglie rettangolari", ER) : Exit Sub
        End If
        ' Val turns the version text into a number. Past 5.1, modal input holds only the number of
        ' modes and no load indices, so the four indices are set to 0.
        If Val(Vers) > 5.1 And TipoAna = 2 Then
            nMod = Val(InpOut.PrelevaStringa(tInp, ER))
            IVert = 0 : IMom = 0 : INod = 0 : IOriz = 0
        Else
            IVert = Val(InpOut.PrelevaStringa(tInp, ER)) : IMom = Val(InpOut.PrelevaStringa(tInp, ER))
            ' The fourth token is kept as uppercase text because in modal input it may be "M=n";
            ' Val of such text gives 0.
            INod = Val(InpOut.PrelevaStringa(tInp, ER)) : S4 = UCase(InpOut.PrelevaStringa(tInp, ER)) : IOriz = Val(S4)
            Call Tel2016.EcoDati(tEco, "'--- carichi verticali distribuiti: " & IVert, ER)
            Call Tel2016.EcoDati(tEco, "'--- coppie nodali: " & IMom, ER)
            Call Tel2016.EcoDati(tEco, "'--- forze verticali nodali: " & INod, ER)
            Call Tel2016.EcoDati(tEco, "'--- forze orizzontali ai traversi: " & IOriz, ER)
            If TipoAna = 2 Then
                ' il quarto indice e' il numero dei modi, oppure "M=n" come in TELGEN 5.1
                nMod = If(Left(S4, 1) = "M", Val(Mid(S4, InStr(S4, "=") + 1)), IOriz) : IOriz = 0
                ' The fourth index gives the modes either after "=" (example: "M=3" gives 3) or as
                ' a plain number. IOriz is then reset so that no horizontal forces are read, and
                ' any other load index stops the run.
                If IVert + IMom + INod <> 0 Then
                    ErroreRet("non è prevista analisi modale contemporaneamente a carichi", ER) : Exit Sub
                End If
            End If
        End If
        ' The modal branch reads the masses and the spectrum and then leaves, so the index range
        ' check and the load values below apply only to static input.
        If TipoAna = 2 Then
            Call Tel2016.EcoDati(tEco, "'--- dati per analisi modale:", ER)
            Call Tel2016.EcoDati(tEco, "'---    richiesti " & nMod & " modi", ER)
            ' At least one mode is required; the masses and the spectrum are not read otherwise.
            If nMod < 1 Then ErroreRet("analisi modale richiesta con " & Str(nMod) & " modi  (non accettabile)", ER) : Exit Sub
            ' One mass is read per node group, NTrav, which is why ConverteGeomRet must have
            ' counted the groups first.
            InputMasseRet(tInp, tEco, NTrav, Mas, ER)
            MassaTot = 0
            ' MassaTot is restarted at 0 so that a repeated call does not add to the previous
            ' total.
            For Tv = 1 To NTrav : MassaTot = MassaTot + Mas(Tv) : Next Tv
            Call MoAna.InputSpettro(tInp, tEco, False, Spettro, ER)
            Exit Sub
        End If
        ' Each index has to be exactly 0 or 1 because it decides whether a whole block of values
        ' follows in the input.
        If IVert < 0 Or IVert > 1 Or IMom < 0 Or IMom > 1 Or INod < 0 Or INod > 1 Or IOriz < 0 Or IOriz > 1 Then
            ErroreRet("indici dei carichi non ammissibili (0 o 1)", ER) : Exit Sub
        End If
        ' Span loads come per floor from the top, one per span from the left, in the same order as
        ' the beams in InputAsteRet.
        If IVert = 1 Then
            For Pn = nPianit To 1 Step -1
                For Ri = 1 To nPilas - 1
                    Q(Ri, Pn) = Val(InpOut.PrelevaStringa(tInp, ER))
                    Call Tel2016.EcoDati(tEco, "'---    piano " & Pn & "  campata " & Ri & "   q = " & Q(Ri, Pn), ER)
                    ' A non-zero load on an absent beam is rejected; zero is accepted, so input
                    ' files can list every span.
                    If Q(Ri, Pn) <> 0 And SezioneNulla(NB(Ri, Pn), A, I) Then
                        ErroreRet("carico sulla trave inesistente del piano " & Pn & " campata " & Ri, ER) : Exit Sub
                    End If
                Next Ri
            Next Pn
            If Wnkl Then
                For Fo = 0 To nPilas
                    QF(Fo) = Val(InpOut.PrelevaStringa(tInp, ER))
                    Call Tel2016.EcoDati(tEco, "'---    trave di fondazione " & Trim(EtichRet(Fo, nPilas, NP, True)) & "   q = " & QF(Fo), ER)
                    ' A load on a foundation beam also fails when its outer end is fixed, that is,
                    ' for a cantilever that ConverteGeomRet left absent; nodes 1 and nPilas+2 are
                    ' the two cantilever ends.
                    If QF(Fo) <> 0 And (SezioneNulla(NF(Fo), A, I) Or (Fo = 0 And V(1) = "111") Or (Fo = nPilas And V(nPilas + 2) = "111")) Then
                        ErroreRet("carico sulla trave di fondazione inesistente " & Trim(EtichRet(Fo, nPilas, NP, True)), ER) : Exit Sub
                    End If
                Next Fo
            End If
        End If
        If IMom = 1 Then
            ' Moments and vertical forces share one reader and one node order; the Nome text only
            ' labels the echo lines.
            InputNodaliRet(tInp, tEco, "M", Wnkl, nPianit, nPilas, NP, V, MN, MNF, ER)
            If ER = 1 Then Exit Sub
        End If
        If INod = 1 Then
            InputNodaliRet(tInp, tEco, "Fy", Wnkl, nPianit, nPilas, NP, V, FYN, FYF, ER)
            If ER = 1 Then Exit Sub
        End If
        If IOriz = 1 Then
            ' Horizontal forces are read one per node group, from the highest group number down.
            ' Groups are numbered bottom-up, so the input lists them top-first.
            For Tv = NTrav To 1 Step -1
                FX(Tv) = Val(InpOut.PrelevaStringa(tInp, ER))
                Call Tel2016.EcoDati(tEco, "'---    traverso " & Tv & "   F = " & FX(Tv), ER)
            Next Tv
        End If
    End Sub
    '============================================================================================
    Public Sub InputMasseRet(ByRef tInp As Testo, ByRef tEco As Testo, ByVal KZ As Integer, ByRef Mas() As Double, ByRef ER As Integer)
        '============================================================================================
        ' masse dei traversi, dal traverso KZ (in alto) al traverso 1
        Dim Tv As Integer
        ' ReDim discards earlier masses; index 0 is not used.
        ReDim Mas(KZ)
        ' Masses are read from the top group down, the same order as the horizontal forces.
        For Tv = KZ To 1 Step -1
            Mas(Tv) = Val(InpOut.PrelevaStringa(tInp, ER))
            Call Tel2016.EcoDati(tEco, "'--- traverso " & Tv & "   m = " & Mas(Tv), ER)
        Next Tv
    End Sub
    '============================================================================================
    Public Sub ConverteCarRet(ByVal nPilas As Integer, ByVal nPianit As Integer, ByVal Wnkl As Boolean, ByVal NB(,) As Integer, ByVal NF() As Integer, ByVal A() As Double, ByVal I() As Double,
                              ByVal IVert As Integer, ByVal IMom As Integer, ByVal INod As Integer, ByVal IOriz As Integer,
                              ByVal Q(,) As Double, ByVal QF() As Double, ByVal MN(,) As Double, ByVal MNF() As Double,
                              ByVal FYN(,) As Double, ByVal FYF() As Double, ByVal FX() As Double, ByVal NTrav As Integer,
                              ByVal V() As String, ByVal NI() As Integer,
                              ByRef QN As Integer, ByRef QA As Integer, ByRef P(,) As Double, ByRef F(,) As Double, ByRef TipoAna As Short, ByRef CarAsta() As CarAstaGen)
        '============================================================================================
        ' carichi del telaio convertito (sempre statici): q sulle travi, coppie e forze verticali
        ' nei nodi, forza di ogni traverso nel suo primo nodo; InputCarRet ha gia' escluso i
        ' carichi sulle aste e sui nodi inesistenti
        Dim Ri As Integer, Pn As Integer, Fo As Integer, Na As Integer, Nd As Integer, Tv As Integer, Pos As Integer
        ' Both arrays are cleared because only some entries are written below and the conversion
        ' can run again on the same arrays.
        Array.Clear(F, 0, F.Length) : Array.Clear(P, 0, P.Length)
        If IVert = 1 Then
            For Pn = 1 To nPianit
                ' Span loads go in column 2 of P, the vertical component of the member load, at
                ' the member index of each beam.
                For Ri = 1 To nPilas - 1 : P(AstaRet(nPilas, Ri, Pn, True), 2) = Q(Ri, Pn) : Next Ri
            Next Pn
            If Wnkl Then
                ' Foundation member Fo is member Fo+1, as in ConverteGeomRet.
                For Fo = 0 To nPilas : P(Fo + 1, 2) = QF(Fo) : Next Fo
            End If
        End If
        ' CarAsta receives every member, with zeros for unloaded ones, so CarAsta must reach
        ' UBound(P, 1).
        For Na = 1 To UBound(P, 1)
            CarAsta(Na).Px = P(Na, 1) : CarAsta(Na).Py = P(Na, 2)
        Next Na
        ' Column 3 of F takes the moment and column 2 the vertical force; the foundation row is
        ' included only on a Winkler soil, as in InputNodaliRet.
        For Pn = If(Wnkl, 0, 1) To nPianit
            For Ri = If(Pn = 0, 0, 1) To If(Pn = 0, nPilas + 1, nPilas)
                Nd = NodoRet(nPilas, Ri, Pn)
                If IMom = 1 Then F(Nd, 3) = If(Pn = 0, MNF(Ri), MN(Ri, Pn))
                If INod = 1 Then F(Nd, 2) = If(Pn = 0, FYF(Ri), FYN(Ri, Pn))
            Next Ri
        Next Pn
        If IOriz = 1 Then
            ' Each group's force is put on the first node of its NI list, then Pos skips to the
            ' terminating 0 and one past it. Example with NI = 7, 8, 0, 9, 10, 0: group 1 loads
            ' node 7, group 2 node 9.
            Pos = 1
            For Tv = 1 To NTrav
                F(NI(Pos), 1) = FX(Tv)
                Do While NI(Pos) <> 0 : Pos = Pos + 1 : Loop
                Pos = Pos + 1
            Next Tv
        End If
        ' A non-zero count tells the solver to use the full F or P table; zero means that table
        ' carries no loads.
        If IMom + INod > 0 Or IOriz = 1 Then QN = UBound(F, 1) Else QN = 0
        If IVert > 0 Then QA = UBound(P, 1) Else QA = 0
        ' The caller's analysis type becomes 1, since the converted load set is always a static
        ' one.
        TipoAna = 1
    End Sub
    '============================================================================================
    Public Sub ConverteRisRet(ByVal nDom As Integer, ByVal nPil As Integer, ByVal nPian As Integer, ByVal N As Integer, ByVal Wnkl As Boolean, ByVal DefEst As Boolean,
                              ByVal NB(,) As Integer, ByVal NR(,) As Integer, ByVal NF() As Integer, ByVal A() As Double, ByVal I() As Double,
                              ByVal NTrav As Integer, ByVal NI() As Integer, ByVal PI() As Integer, ByVal NG(,) As Integer,
                              ByVal R As RisultatiGen, ByRef RR As RisultatiRet, Optional ByVal FM As FormaModaleRet = Nothing)
        '============================================================================================
        ' risultati del telaio convertito riportati a travi, pilastri, nodi e traversi; i rapporti
        ' sollecitazione/resistenza valgono -1 (non calcolati) senza domini; FM (i modi gia'
        ' convertiti) solo per l'inviluppo di un caso modale
        Dim Ri As Integer, Pn As Integer, Fo As Integer, Na As Integer, Nd As Integer, Tv As Integer, Pos As Integer, Kc As Integer, U As Integer
        Dim S As Double, Ris As Boolean, Chk As Boolean
        ' ReDim resets every RR table, so entries not written below stay 0. Beams use indices 1 to
        ' nPil-1 and columns 1 to nPil, each per floor 1 to nPian.
        ReDim RR.MS(nPil - 1, nPian), RR.MD(nPil - 1, nPian), RR.VS(nPil - 1, nPian), RR.VD(nPil - 1, nPian)
        ReDim RR.MSchk(nPil - 1, nPian), RR.MDchk(nPil - 1, nPian), RR.VSchk(nPil - 1, nPian), RR.VDchk(nPil - 1, nPian)
        ReDim RR.MP(nPil, nPian), RR.MT(nPil, nPian), RR.VR(nPil, nPian), RR.SN(nPil, nPian), RR.RigTrasl(nPil, nPian)
        ReDim RR.MPchk(nPil, nPian), RR.MTchk(nPil, nPian), RR.VRchk(nPil, nPian), RR.SNchk(nPil, nPian)
        ReDim RR.MFS(nPil), RR.MFD(nPil), RR.VFS(nPil), RR.VFD(nPil)
        ' Node tables span Ri 0 to nPil+1 and Pn 0 to nPian, so the foundation row and the
        ' cantilever ends fit in the same arrays.
        ReDim RR.vy(nPil + 1, nPian), RR.rot(nPil + 1, nPian), RR.SqF(nPil + 1, nPian, 3)
        ' SpAs(0) stays 0 and is read as the level below the first group when relative
        ' displacements are derived.
        ReDim RR.SqTrav(NTrav), RR.SpAs(NTrav), RR.SpRe(NTrav)
        ' un caso statico senza carichi non e' risolto
        Ris = R.M1 IsNot Nothing
        ' Ratios are copied only when results exist, domains are defined and the solver filled
        ' M1chk.
        Chk = Ris AndAlso nDom > 0 AndAlso R.M1chk IsNot Nothing
        '... pilastri (estremo 1 al piede) e travi (estremo 1 a sinistra)
        For Pn = 1 To nPian
            For Ri = 1 To nPil
                Na = AstaRet(nPil, Ri, Pn, False)
                If Chk Then
                    RR.MPchk(Ri, Pn) = R.M1chk(Na) : RR.MTchk(Ri, Pn) = R.M2chk(Na)
                    ' A column keeps one moment ratio per end, but its shear and axial ratios are
                    ' the larger of the two ends.
                    RR.VRchk(Ri, Pn) = Math.Max(R.V1chk(Na), R.V2chk(Na)) : RR.SNchk(Ri, Pn) = Math.Max(R.N1chk(Na), R.N2chk(Na))
                Else
                    ' -1 marks a ratio that was not computed; ValChkRet prints it as "---".
                    RR.MPchk(Ri, Pn) = -1 : RR.MTchk(Ri, Pn) = -1 : RR.VRchk(Ri, Pn) = -1 : RR.SNchk(Ri, Pn) = -1
                End If
                If Ris Then
                    ' Column end 1 is the foot, so M1 goes to MP and M2 to MT; shear and axial
                    ' force come from end 1 only.
                    RR.MP(Ri, Pn) = R.M1(Na) : RR.MT(Ri, Pn) = R.M2(Na) : RR.VR(Ri, Pn) = R.V1(Na) : RR.SN(Ri, Pn) = R.N1(Na)
                    ' The rigid translation is copied only when the solver produced that table.
                    If R.RigTrasl IsNot Nothing Then RR.RigTrasl(Ri, Pn) = R.RigTrasl(Na)
                End If
                If Ri < nPil Then
                    Na = AstaRet(nPil, Ri, Pn, True)
                    If Chk Then
                        RR.MSchk(Ri, Pn) = R.M1chk(Na) : RR.MDchk(Ri, Pn) = R.M2chk(Na) : RR.VSchk(Ri, Pn) = R.V1chk(Na) : RR.VDchk(Ri, Pn) = R.V2chk(Na)
                    Else
                        RR.MSchk(Ri, Pn) = -1 : RR.MDchk(Ri, Pn) = -1 : RR.VSchk(Ri, Pn) = -1 : RR.VDchk(Ri, Pn) = -1
                    End If
                    ' In this single-line If all four assignments depend on Ris, not just the
                    ' first.
                    If Ris Then RR.MS(Ri, Pn) = R.M1(Na) : RR.MD(Ri, Pn) = R.M2(Na) : RR.VS(Ri, Pn) = R.V1(Na) : RR.VD(Ri, Pn) = R.V2(Na)
                End If
            Next Ri
        Next Pn
        ' Without results only the ratio tables are filled; everything else stays at the zeros
        ' from ReDim.
        If Not Ris Then Exit Sub
        '... travi di fondazione
        If Wnkl Then
            For Fo = 0 To nPil
                ' Foundation beam Fo is member Fo+1; values are copied for all of them, fictitious
                ' ones included.
                RR.MFS(Fo) = R.M1(Fo + 1) : RR.MFD(Fo) = R.M2(Fo + 1) : RR.VFS(Fo) = R.V1(Fo + 1) : RR.VFD(Fo) = R.V2(Fo + 1)
            Next Fo
        End If
        '... nodi, compresa la fondazione (Pn = 0, Ri = 0..nPil+1)
        For Pn = 0 To nPian
            ' Every node is read, including fully fixed ones; the output routines skip those by
            ' their constraint string.
            For Ri = If(Pn = 0, 0, 1) To If(Pn = 0, nPil + 1, nPil)
                Nd = NodoRet(nPil, Ri, Pn)
                RR.vy(Ri, Pn) = R.vy(Nd) : RR.rot(Ri, Pn) = R.rot(Nd)
                ' The three components follow the F column order: horizontal, vertical, moment.
                For Kc = 1 To 3 : RR.SqF(Ri, Pn, Kc) = R.AzSquil(Nd, Kc) : Next Kc
            Next Ri
        Next Pn
        '... traversi: spostamento dall'incognita laterale del primo nodo (o dal suo spostamento se
        ' il traverso non ne ha una) e squilibrio orizzontale complessivo
        Pos = 1
        For Tv = 1 To NTrav
            ' U is the number of the horizontal unknown of the group's first node in the NG table
            ' supplied by the caller.
            Nd = NI(Pos) : U = NG(Nd, 1)
            ' The solver's lateral displacement is used only when U is a valid index of R.SpAs.
            If U >= 1 AndAlso R.SpAs IsNot Nothing AndAlso U <= UBound(R.SpAs) Then
                RR.SpAs(Tv) = R.SpAs(U) : RR.SpRe(Tv) = R.SpRe(U)
            Else
                ' Otherwise the node's own vx is divided by 1000, and the relative value subtracts
                ' the previous group. Because SpAs(0) is 0, group 1 gets equal absolute and
                ' relative values.
                RR.SpAs(Tv) = R.vx(Nd) / 1000 : RR.SpRe(Tv) = RR.SpAs(Tv) - RR.SpAs(Tv - 1)
            End If
            Do While NI(Pos) <> 0
                ' The group's out-of-balance is the sum of the horizontal components at all its
                ' nodes, and Pos advances through the list at the same time.
                RR.SqTrav(Tv) = RR.SqTrav(Tv) + R.AzSquil(NI(Pos), 1) : Pos = Pos + 1
            Loop
            ' This step passes the 0 terminator so that Pos points at the next group's first node.
            Pos = Pos + 1
        Next Tv
        '... pilastri inestensibili (testa con spostamento verticale impedito): lo sforzo normale,
        ' nullo nel modello, e' la somma dall'alto delle azioni sui vincoli verticali del ritto;
        ' nell'inviluppo e' la combinazione degli sforzi normali dei modi
        For Ri = 1 To nPil
            ' S is the running axial force of one column line, summed from the top floor down.
            S = 0
            For Pn = nPian To 1 Step -1
                Nd = NodoRet(nPil, Ri, Pn)
                ' Only nodes with no vertical unknown (NG(Nd, 2) = 0) add their vertical restraint
                ' reaction. Example with reactions 10, 12 and 15 from the top: the columns get 10,
                ' 22 and 37.
                If Not SezioneNulla(NR(Ri, Pn), A, I) And NG(Nd, 2) = 0 Then
                    ' S keeps accumulating in the modal case, while the stored value comes from
                    ' InviluppoSN whenever FM.Rmod is set.
                    S = S + R.AzVfix(Nd, 2) : RR.SN(Ri, Pn) = If(FM.Rmod Is Nothing, S, InviluppoSN(FM, Ri, Pn))
                Else
                    ' An absent column or a node with a vertical unknown breaks the chain, so the
                    ' sum restarts above it.
                    S = 0
                End If
            Next Pn
        Next Ri
    End Sub
    '============================================================================================
    Private Function InviluppoSN(ByVal FM As FormaModaleRet, ByVal Ri As Integer, ByVal Pn As Integer) As Double
        '============================================================================================
        ' sforzo normale del pilastro (Ri, Pn) combinato sui modi come le altre caratteristiche:
        ' SRSS, o CQC con i coefficienti Rgrec, col segno del modo principale
        Dim M As Integer, H As Integer, S As Double
        ' Both loops run over all modes. With CQC each pair is weighted by Rgrec(M, H); otherwise
        ' only the diagonal terms count, which is plain SRSS.
        For M = 1 To UBound(FM.Rmod)
            For H = 1 To UBound(FM.Rmod)
                If Info.SovrCQC Then
                    S = S + FM.Rgrec(M, H) * FM.Rmod(M).SN(Ri, Pn) * FM.Rmod(H).SN(Ri, Pn)
                ElseIf M = H Then
                    ' Example of the SRSS branch: modal values 3 and -4 give 25 here and 5 after
                    ' the square root.
                    S = S + FM.Rmod(M).SN(Ri, Pn) ^ 2
                End If
            Next H
        Next M
        ' CQC cross terms can make the sum negative, and Math.Sqrt of a negative number gives NaN,
        ' so it is clamped at 0 first.
        S = Math.Sqrt(Math.Max(S, 0))
        ' The principal mode gives the sign; a zero there leaves the positive magnitude.
        If Math.Sign(FM.Rmod(FM.ModPrinc).SN(Ri, Pn)) <> 0 Then S = S * Math.Sign(FM.Rmod(FM.ModPrinc).SN(Ri, Pn))
        Return S
    End Function
    '============================================================================================
    Public Sub OutputPiani(ByRef Txt As Testo, ByVal AltVar As Boolean, ByVal Piani As Integer, ByVal Pilastri As Integer, ByVal NP() As Integer, ByVal HI() As Double, ByVal H(,) As Double)
        '============================================================================================
        Dim Ri As Integer, Pn As Integer, SS As String, Quota As Double
        ' Three blank lines separate this table from the previous output.
        Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "")
        Call InpOut.AggiungiRiga(Txt, "DATI RELATIVI AI PIANI") : Call InpOut.AggiungiRiga(Txt, "")
        SS = "pilastri (da sinistra a destra): "
        For Ri = 1 To Pilastri : SS = SS & " " & NP(Ri) : Next Ri
        Call InpOut.AggiungiRiga(Txt, SS) : Call InpOut.AggiungiRiga(Txt, "")
        If Not AltVar Then
            Call InpOut.AggiungiRiga(Txt, "piano    altezza (m)    quota (m)") : Call InpOut.AggiungiRiga(Txt, "")
            ' Quota starts at the total height so that the top floor prints first with its full
            ' level. Example with HI = 3 and 3.5: 6.5 for floor 2, then 3 for floor 1.
            For Pn = 1 To Piani : Quota = Quota + HI(Pn) : Next Pn
            For Pn = Piani To 1 Step -1
                Call InpOut.AggiungiRiga(Txt, Funzioni.NumFormat("  ###     ", Pn) & Funzioni.NumFormat("  ####.##   ", HI(Pn)) & Funzioni.NumFormat("  ####.##", Quota))
                Quota = Quota - HI(Pn)
            Next Pn
        Else
            SS = "piano   "
            ' With variable heights there is one column per column line, headed by the user's
            ' number.
            For Ri = 1 To Pilastri : SS = SS & Funzioni.NumFormat("  pil.####", NP(Ri)) : Next Ri
            Call InpOut.AggiungiRiga(Txt, SS) : Call InpOut.AggiungiRiga(Txt, "")
            For Pn = Piani To 1 Step -1
                SS = Funzioni.NumFormat("  ###   ", Pn)
                For Ri = 1 To Pilastri : SS = SS & Funzioni.NumFormat("   ####.##", H(Ri, Pn)) : Next Ri
                Call InpOut.AggiungiRiga(Txt, SS)
            Next Pn
        End If
    End Sub
    '============================================================================================
    Private Function RigaAstaRet(ByVal Testa As String, ByVal Sez As Integer, ByVal FS() As String, ByVal ZB() As Double, ByVal ZH() As Double, ByVal ZI() As Double, ByVal Zmat() As Integer,
                                 ByVal Tr As Boolean, ByVal Tr1 As Double, ByVal Tr2 As Double, ByVal Dm As Boolean, ByVal D1 As Integer, ByVal D2 As Integer) As String
        '============================================================================================
        ' riga di un'asta: Testa, sezione, [tratti rigidi], materiale, [domini]
        Dim SS As String
        ' Sez indexes the section tables directly, so callers must pass a number of a defined
        ' section; the texts come from OutputBhSigla.
        SS = Testa & Funzioni.NumFormat("  ###", Sez) & "     " & FS(Sez) & " " & ProCom.OutputBhSigla(FS(Sez), ZB(Sez), ZH(Sez), "") & Funzioni.NumFormat(" ###.######", ZI(Sez))
        ' The two rigid lengths are appended only when the table header has their columns.
        If Tr Then SS = SS & Funzioni.NumFormat(" ##.##  ", Tr1) & Funzioni.NumFormat("##.##", Tr2)
        SS = SS & Funzioni.NumFormat("      ##    ", Zmat(Sez))
        ' Domain indices are appended last, matching the order of the header pieces in
        ' OutputAsteRet.
        If Dm Then SS = SS & Funzioni.NumFormat(" ####  ", D1) & Funzioni.NumFormat(" ####  ", D2)
        Return SS
    End Function
    '============================================================================================
    Public Sub OutputAsteRet(ByRef Txt As Testo, ByVal SistInt As Boolean, ByVal Piani As Integer, ByVal Pilastri As Integer, ByVal Wnkl As Boolean, ByVal TraRig As Short,
                             ByVal NP() As Integer, ByVal DL() As Double, ByVal NB(,) As Integer, ByVal NR(,) As Integer, ByVal NF() As Integer, ByVal BF() As Double, ByVal KF() As Double,
                             ByVal TrRigTra(,,) As Double, ByVal TrRigPil(,,) As Double, ByVal TrRigFon(,) As Double,
                             ByVal FS() As String, ByVal ZB() As Double, ByVal ZH() As Double, ByVal ZI() As Double, ByVal Zmat() As Integer,
                             ByVal nDom As Integer, ByVal DomB(,,) As Integer, ByVal DomR(,,) As Integer)
        '============================================================================================
        ' travi, pilastri e travi di fondazione, piani dall'alto; le aste assenti (sezione 0) e gli
        ' sbalzi di luce nulla non sono stampati
        Dim Ri As Integer, Pn As Integer, Fo As Integer, Tr As Boolean = TraRig <> 0, Dm As Boolean = nDom > 0
        Dim SS As String, ST As String, SD As String
        ' The optional header parts are built once and added to each table, so headings and rows
        ' always get the same optional columns.
        ST = If(Tr, " tr. rig. (m)", "") & "   materiale" & If(Dm, "  resistenza  ", "")
        SD = If(Tr, "  sin.   des.", "") & "            " & If(Dm, " estr.1 estr.2", "")
        Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "")
        Call InpOut.AggiungiRiga(Txt, "DATI RELATIVI ALLE TRAVI") : Call InpOut.AggiungiRiga(Txt, "")
        Call InpOut.AggiungiRiga(Txt, "piano  campata       luce  sez. forma    b     h     inerzia" & ST)
        Call InpOut.AggiungiRiga(Txt, "                        m                m     m          m4" & SD)
        Call InpOut.AggiungiRiga(Txt, "")
        For Pn = Piani To 1 Step -1
            For Ri = 1 To Pilastri - 1
                ' Beams are printed when the section number is positive, whatever its area and
                ' inertia.
                If NB(Ri, Pn) > 0 Then
                    SS = PianoRet(Pn) & EtichRet(Ri, Pilastri, NP, True) & Funzioni.NumFormat("  ##.##", DL(Ri))
                    ' Rigid lengths are passed only when in use, so RigaAstaRet never prints stale
                    ' values.
                    Call InpOut.AggiungiRiga(Txt, RigaAstaRet(SS, NB(Ri, Pn), FS, ZB, ZH, ZI, Zmat, Tr, If(Tr, TrRigTra(Ri, Pn, 1), 0), If(Tr, TrRigTra(Ri, Pn, 2), 0), Dm, DomB(Ri, Pn, 1), DomB(Ri, Pn, 2)))
                End If
            Next Ri
        Next Pn
        Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "")
        Call InpOut.AggiungiRiga(Txt, "DATI RELATIVI AI PILASTRI") : Call InpOut.AggiungiRiga(Txt, "")
        Call InpOut.AggiungiRiga(Txt, "piano  pilastro   sez. forma    b     h     inerzia" & ST)
        Call InpOut.AggiungiRiga(Txt, "                                m     m          m4" & If(Tr, "  inf.   sup.", "") & "            " & If(Dm, " estr.1 estr.2", ""))
        Call InpOut.AggiungiRiga(Txt, "")
        For Pn = Piani To 1 Step -1
            For Ri = 1 To Pilastri
                If NR(Ri, Pn) > 0 Then
                    SS = PianoRet(Pn) & EtichRet(Ri, Pilastri, NP, False)
                    ' Columns print their lengths from the foot (lower) to the head (upper),
                    ' matching the "inf." and "sup." header.
                    Call InpOut.AggiungiRiga(Txt, RigaAstaRet(SS, NR(Ri, Pn), FS, ZB, ZH, ZI, Zmat, Tr, TrRigPil(Ri, Pn, 1), TrRigPil(Ri, Pn, 2), Dm, DomR(Ri, Pn, 1), DomR(Ri, Pn, 2)))
                End If
            Next Ri
        Next Pn
        If Not Wnkl Then Exit Sub
        ' Foundation beams have rigid zones only when TraRig is 2, so Tr is recomputed before
        ' their table.
        Tr = TraRig = 2
        Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "")
        Call InpOut.AggiungiRiga(Txt, "DATI RELATIVI ALLE TRAVI DI FONDAZIONE") : Call InpOut.AggiungiRiga(Txt, "")
        Call InpOut.AggiungiRiga(Txt, "campata       luce     B      K    sez. forma    b     h     inerzia" & If(Tr, " tr. rig. (m)", "") & "   materiale")
        ' The unit of K follows the unit system, and its print format below changes with it.
        Call InpOut.AggiungiRiga(Txt, "                 m     m " & If(SistInt, " N/cm3", "kg/cm3") & "                 m     m          m4" & If(Tr, "  sin.   des.", ""))
        Call InpOut.AggiungiRiga(Txt, "")
        For Fo = 0 To Pilastri
            ' Zero-length cantilevers and beams with section 0 are left out.
            If NF(Fo) > 0 And DL(Fo) > 0 Then
                SS = EtichRet(Fo, Pilastri, NP, True) & Funzioni.NumFormat("  ##.##", DL(Fo)) & Funzioni.NumFormat(" ##.##  ", BF(Fo)) & Funzioni.NumFormat(If(SistInt, "###.#", "##.##"), KF(Fo))
                ' Foundation beams never print domains, matching the input, where they have none.
                Call InpOut.AggiungiRiga(Txt, RigaAstaRet(SS, NF(Fo), FS, ZB, ZH, ZI, Zmat, Tr, If(Tr, TrRigFon(Fo, 1), 0), If(Tr, TrRigFon(Fo, 2), 0), False, 0, 0))
            End If
        Next Fo
    End Sub
    '============================================================================================
    Public Sub OutputCarRet(ByRef Txt As Testo, ByVal SistInt As Boolean, ByVal Wnkl As Boolean,
                            ByVal IVert As Integer, ByVal IMom As Integer, ByVal INod As Integer, ByVal IOriz As Integer,
                            ByVal PZ As Integer, ByVal RZ As Integer, ByVal KZ As Integer,
                            ByVal NP() As Integer, ByVal V() As String, ByVal NB(,) As Integer, ByVal NF() As Integer, ByVal ZA() As Double, ByVal ZI() As Double,
                            ByVal Q(,) As Double, ByVal QF() As Double, ByVal MN(,) As Double, ByVal MNF() As Double,
                            ByVal FYN(,) As Double, ByVal FYF() As Double, ByVal FX() As Double)
        '============================================================================================
        ' carichi non nulli: PZ piani, RZ ritti, KZ traversi
        Dim U As String, Ri As Integer, Pn As Integer, Tv As Integer, X As Double, Fy As Double, M As Double
        ' Load values use one of two formats, chosen by the unit system.
        If SistInt Then U = "    ######.##" Else U = "    #####.###"
        If IVert = 1 Then
            Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "CARICHI VERTICALI DISTRIBUITI SULLE TRAVI") : Call InpOut.AggiungiRiga(Txt, "")
            Call InpOut.AggiungiRiga(Txt, "piano  campata         " & If(SistInt, "q (kN/m)", "  q (t/m)")) : Call InpOut.AggiungiRiga(Txt, "")
            ' The foundation row, Pn = 0, appears only on a Winkler soil and takes its loads from
            ' QF, with spans 0 to RZ including the cantilevers.
            For Pn = PZ To If(Wnkl, 0, 1) Step -1
                For Ri = If(Pn = 0, 0, 1) To If(Pn = 0, RZ, RZ - 1)
                    X = If(Pn = 0, QF(Ri), Q(Ri, Pn))
                    ' Only non-zero loads are listed, so the table can be empty apart from its
                    ' heading.
                    If X <> 0 Then Call InpOut.AggiungiRiga(Txt, PianoRet(Pn) & EtichRet(Ri, RZ, NP, True) & Funzioni.NumFormat(U, X))
                Next Ri
            Next Pn
        End If
        If IMom + INod > 0 Then
            Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "CARICHI NODALI") : Call InpOut.AggiungiRiga(Txt, "")
            Call InpOut.AggiungiRiga(Txt, "piano  pilastro     " & If(SistInt, "     Fy (kN)      M (kNm)", "      Fy (t)       M (tm)")) : Call InpOut.AggiungiRiga(Txt, "")
            For Pn = PZ To If(Wnkl, 0, 1) Step -1
                ' A node row is printed when either its force or its moment is non-zero; the one
                ' not in use reads 0.
                For Ri = If(Pn = 0, 0, 1) To If(Pn = 0, RZ + 1, RZ)
                    Fy = 0 : M = 0
                    If INod = 1 Then Fy = If(Pn = 0, FYF(Ri), FYN(Ri, Pn))
                    If IMom = 1 Then M = If(Pn = 0, MNF(Ri), MN(Ri, Pn))
                    If Fy <> 0 Or M <> 0 Then Call InpOut.AggiungiRiga(Txt, PianoRet(Pn) & EtichRet(Ri, RZ, NP, False) & Funzioni.NumFormat(U, Fy) & Funzioni.NumFormat(U, M))
                Next Ri
            Next Pn
        End If
        If IOriz = 1 Then
            Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "FORZE ORIZZONTALI AI TRAVERSI") : Call InpOut.AggiungiRiga(Txt, "")
            Call InpOut.AggiungiRiga(Txt, "  traverso " & If(SistInt, "     Fx (kN)", "      Fx (t)")) : Call InpOut.AggiungiRiga(Txt, "")
            ' Groups are listed from the highest number down, in the input order, skipping zero
            ' forces.
            For Tv = KZ To 1 Step -1
                If FX(Tv) <> 0 Then Call InpOut.AggiungiRiga(Txt, Funzioni.NumFormat("     ##    ", Tv) & Funzioni.NumFormat(U, FX(Tv)))
            Next Tv
        End If
    End Sub
    '============================================================================================
    Public Sub OutputMasseRet(ByRef Txt As Testo, ByVal KZ As Integer, ByVal Mas() As Double)
        '============================================================================================
        ' masse dei traversi, dall'alto, come per il telaio generale
        ProGen.OutputMasseGen(Txt, KZ, Mas)
    End Sub
    '============================================================================================
    Private Function ValChkRet(ByVal U As String, ByVal X As Double, ByVal Chk As Single, ByVal Azioni As Boolean) As String
        '============================================================================================
        ' valore e, con i domini, rapporto sollecitazione/resistenza ("---" se non calcolato)
        If Not Azioni Then Return Funzioni.NumFormat(U, X)
        ' -1 is the sentinel set by ConverteRisRet when no ratio was computed.
        If Chk = -1 Then Return Funzioni.NumFormat(U, X) & "   ---  "
        Return Funzioni.NumFormat(U, X) & Funzioni.NumFormat(" ##.### ", Chk)
    End Function
    '============================================================================================
    Private Function TitoliRet(ByVal Azioni As Boolean, ParamArray Nomi() As String) As String
        '============================================================================================
        ' intestazioni di colonna allineate ai valori di ValChkRet
        Dim SS As String = ""
        For Each Nome As String In Nomi
            ' Right pads each title to 11 characters, the width of the value format, and cuts
            ' longer ones. The "  rapp. " suffix has the same 8 characters as the ratio field of
            ' ValChkRet.
            SS = SS & Right(Space(11) & Nome, 11) & If(Azioni, "  rapp. ", "")
        Next
        Return SS
    End Function
    '============================================================================================
    Public Sub OutputRisRet(ByRef Txt As Testo, ByVal SistInt As Boolean, ByVal Tel As Integer, ByVal nPil As Integer, ByVal nPian As Integer, ByVal nDom As Integer, ByVal Wnkl As Boolean,
                            ByVal NP() As Integer, ByVal NB(,) As Integer, ByVal NR(,) As Integer, ByVal NF() As Integer, ByVal ZA() As Double, ByVal ZI() As Double,
                            ByVal vy(,) As Double, ByVal rot(,) As Double,
                            ByVal MS(,) As Double, ByVal MD(,) As Double, ByVal VS(,) As Double, ByVal VD(,) As Double,
                            ByVal MP(,) As Double, ByVal MT(,) As Double, ByVal VR(,) As Double, ByVal SN(,) As Double,
                            ByVal MFS() As Double, ByVal MFD() As Double, ByVal VFS() As Double, ByVal VFD() As Double,
                            ByVal MSchk(,) As Single, ByVal MDchk(,) As Single, ByVal VSchk(,) As Single, ByVal VDchk(,) As Single,
                            ByVal MPchk(,) As Single, ByVal MTchk(,) As Single, ByVal VRchk(,) As Single, ByVal SNchk(,) As Single,
                            ByVal N As Integer, ByVal NTrav As Integer, ByVal Nlat As Integer, ByVal V() As String, ByVal NG(,) As Integer)
        '============================================================================================
        ' spostamenti verticali e rotazioni dei nodi esistenti, caratteristiche di sollecitazione
        ' delle aste non nulle, piani dall'alto (gli spostamenti orizzontali sono quelli dei traversi)
        Dim U As String, UM As String, UF As String, Ri As Integer, Pn As Integer, Fo As Integer, Azioni As Boolean = nDom > 0
        Dim Tit As String = If(Azioni, " E RAPPORTI SOLLECITAZIONE/RESISTENZA", "")
        ' The value format has the 11 characters that TitoliRet gives each heading.
        If SistInt Then U = " #######.##" : UM = "(kNm)" : UF = "(kN)" Else U = " ######.###" : UM = "(tm)" : UF = "(t)"
        Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "SPOSTAMENTI VERTICALI E ROTAZIONI DEI NODI") : Call InpOut.AggiungiRiga(Txt, "")
        Call InpOut.AggiungiRiga(Txt, "piano  pilastro       vy (mm) rotaz.x1000") : Call InpOut.AggiungiRiga(Txt, "")
        ' Nodes are printed from the top floor down, with the foundation row only on a Winkler
        ' soil.
        For Pn = nPian To If(Wnkl, 0, 1) Step -1
            For Ri = If(Pn = 0, 0, 1) To If(Pn = 0, nPil + 1, nPil)
                ' Fully fixed nodes, isolated ones and absent cantilever ends are not printed.
                If V(NodoRet(nPil, Ri, Pn)) <> "111" Then
                    Call InpOut.AggiungiRiga(Txt, PianoRet(Pn) & EtichRet(Ri, nPil, NP, False) & Funzioni.NumFormat("   #####.###", vy(Ri, Pn)) & Funzioni.NumFormat("   #####.###", rot(Ri, Pn)))
                End If
            Next Ri
        Next Pn
        Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "")
        Call InpOut.AggiungiRiga(Txt, "CARATTERISTICHE DI SOLLECITAZIONE" & Tit & " NELLE TRAVI") : Call InpOut.AggiungiRiga(Txt, "")
        Call InpOut.AggiungiRiga(Txt, "piano  campata    " & TitoliRet(Azioni, "Msin " & UM, "Mdes " & UM, "Vsin " & UF, "Vdes " & UF)) : Call InpOut.AggiungiRiga(Txt, "")
        For Pn = nPian To 1 Step -1
            For Ri = 1 To nPil - 1
                ' Beams are printed by SezioneNulla, so a section with zero area and inertia is
                ' left out.
                If Not SezioneNulla(NB(Ri, Pn), ZA, ZI) Then
                    Call InpOut.AggiungiRiga(Txt, PianoRet(Pn) & EtichRet(Ri, nPil, NP, True) & ValChkRet(U, MS(Ri, Pn), MSchk(Ri, Pn), Azioni) & ValChkRet(U, MD(Ri, Pn), MDchk(Ri, Pn), Azioni) _
                                             & ValChkRet(U, VS(Ri, Pn), VSchk(Ri, Pn), Azioni) & ValChkRet(U, VD(Ri, Pn), VDchk(Ri, Pn), Azioni))
                End If
            Next Ri
        Next Pn
        Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "")
        Call InpOut.AggiungiRiga(Txt, "CARATTERISTICHE DI SOLLECITAZIONE" & Tit & " NEI PILASTRI") : Call InpOut.AggiungiRiga(Txt, "")
        Call InpOut.AggiungiRiga(Txt, "piano  pilastro   " & TitoliRet(Azioni, "Mtesta" & UM, "Mpiede" & UM, "V " & UF, "N " & UF)) : Call InpOut.AggiungiRiga(Txt, "")
        For Pn = nPian To 1 Step -1
            For Ri = 1 To nPil
                If Not SezioneNulla(NR(Ri, Pn), ZA, ZI) Then
                    ' The head moment is printed before the foot moment, matching the Mtesta and
                    ' Mpiede headings.
                    Call InpOut.AggiungiRiga(Txt, PianoRet(Pn) & EtichRet(Ri, nPil, NP, False) & ValChkRet(U, MT(Ri, Pn), MTchk(Ri, Pn), Azioni) & ValChkRet(U, MP(Ri, Pn), MPchk(Ri, Pn), Azioni) _
                                             & ValChkRet(U, VR(Ri, Pn), VRchk(Ri, Pn), Azioni) & ValChkRet(U, SN(Ri, Pn), SNchk(Ri, Pn), Azioni))
                End If
            Next Ri
        Next Pn
        If Not Wnkl Then Exit Sub
        Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "")
        Call InpOut.AggiungiRiga(Txt, "CARATTERISTICHE DI SOLLECITAZIONE NELLE TRAVI DI FONDAZIONE") : Call InpOut.AggiungiRiga(Txt, "")
        Call InpOut.AggiungiRiga(Txt, "       campata    " & TitoliRet(False, "Msin " & UM, "Mdes " & UM, "Vsin " & UF, "Vdes " & UF)) : Call InpOut.AggiungiRiga(Txt, "")
        For Fo = 0 To nPil
            ' gli sbalzi assenti hanno l'estremo bloccato
            If Not SezioneNulla(NF(Fo), ZA, ZI) And Not (Fo = 0 And V(1) = "111") And Not (Fo = nPil And V(nPil + 2) = "111") Then
                ' Foundation rows use the foundation label of PianoRet and carry no ratio columns.
                Call InpOut.AggiungiRiga(Txt, PianoRet(0) & EtichRet(Fo, nPil, NP, True) & Funzioni.NumFormat(U, MFS(Fo)) & Funzioni.NumFormat(U, MFD(Fo)) & Funzioni.NumFormat(U, VFS(Fo)) & Funzioni.NumFormat(U, VFD(Fo)))
            End If
        Next Fo
    End Sub
    '============================================================================================
    Public Sub OutputSquilRet(ByRef Txt As Testo, ByVal SistInt As Boolean, ByVal Wnkl As Boolean, ByVal nPil As Integer, ByVal nPian As Integer, ByVal NP() As Integer,
                              ByVal SqF(,,) As Double, ByVal SqTrav() As Double,
                              ByVal N As Integer, ByVal NTrav As Integer, ByVal Nlat As Integer, ByVal V() As String, ByVal NG(,) As Integer)
        '============================================================================================
        ' squilibrio dei nodi sulle incognite non laterali e azioni orizzontali dei nodi sui
        ' traversi (incognite laterali 1..Nlat), per piano
        Dim U As String, Ri As Integer, Pn As Integer, Kc As Integer, Tv As Integer, Nd As Integer, NN As Integer, SS As String, Squil As Boolean
        ' Both formats are 11 characters wide.
        If SistInt Then U = " #######.##" Else U = " ######.###"
        NN = 0
        For Pn = nPian To If(Wnkl, 0, 1) Step -1
            For Ri = If(Pn = 0, 0, 1) To If(Pn = 0, nPil + 1, nPil)
                Nd = NodoRet(nPil, Ri, Pn) : Squil = False
                For Kc = 1 To 3
                    ' A component counts only when its unknown lies above Nlat, that is, when it
                    ' is not one of the lateral unknowns, and when its size exceeds 0.01.
                    If NG(Nd, Kc) > Nlat And Math.Abs(SqF(Ri, Pn, Kc)) > 0.01 Then Squil = True
                Next Kc
                If Squil Then
                    ' The heading is written only before the first node listed, so a balanced
                    ' frame prints nothing here.
                    If NN = 0 Then
                        Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "SQUILIBRIO NEI NODI") : Call InpOut.AggiungiRiga(Txt, "")
                        Call InpOut.AggiungiRiga(Txt, "piano  pilastro   " & If(SistInt, "     Fx (kN)      Fy (kN)      M (kNm)", "      Fx (t)       Fy (t)       M (tm)")) : Call InpOut.AggiungiRiga(Txt, "")
                        NN = 1
                    End If
                    SS = PianoRet(Pn) & EtichRet(Ri, nPil, NP, False)
                    For Kc = 1 To 3
                        ' Components within 0.01 of zero print as dashes, so only real residuals
                        ' show numbers.
                        If Math.Abs(SqF(Ri, Pn, Kc)) <= 0.01 Then SS = SS & "         ----" Else SS = SS & Funzioni.NumFormat("  " & U, SqF(Ri, Pn, Kc))
                    Next Kc
                    Call InpOut.AggiungiRiga(Txt, SS)
                End If
            Next Ri
        Next Pn
        ' Without any node group there are no lateral unknowns to report.
        If NTrav = 0 Then Exit Sub
        Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "AZIONI SUI VINCOLI MUTUI (TRAVERSI ORIZZONTALI)") : Call InpOut.AggiungiRiga(Txt, "")
        SS = "piano  "
        ' The header has room for at most four column groups, the number of nodes printed per row
        ' below.
        For Kc = 1 To Math.Min(nPil, 4) : SS = SS & "  pilastro" & If(SistInt, "    Fx (kN)", "     Fx (t)") : Next Kc
        Call InpOut.AggiungiRiga(Txt, SS) : Call InpOut.AggiungiRiga(Txt, "")
        For Pn = nPian To 1 Step -1
            NN = 0
            For Ri = 1 To nPil
                Nd = NodoRet(nPil, Ri, Pn)
                ' Only nodes whose horizontal unknown is a lateral one, numbers 1 to Nlat, are
                ' listed.
                If NG(Nd, 1) >= 1 And NG(Nd, 1) <= Nlat Then
                    If NN = 0 Then SS = PianoRet(Pn)
                    ' On the fifth node the row is written and a new one starts with 7 spaces, the
                    ' width of PianoRet, so continuation rows stay aligned.
                    NN = NN + 1
                    ' quattro nodi per riga
                    If NN = 5 Then Call InpOut.AggiungiRiga(Txt, SS) : SS = "       " : NN = 1
                    SS = SS & Funzioni.NumFormat("    ####  ", NP(Ri)) & Funzioni.NumFormat(U, SqF(Ri, Pn, 1))
                End If
            Next Ri
            ' Any partial row left at the end of a floor is written here.
            If NN > 0 Then Call InpOut.AggiungiRiga(Txt, SS)
        Next Pn
        For Tv = NTrav To 1 Step -1
            ' Group out-of-balance values within 0.01 of zero are left out.
            If Math.Abs(SqTrav(Tv)) > 0.01 Then
                Call InpOut.AggiungiRiga(Txt, Funzioni.NumFormat("traverso ##   squilibrio =", Tv) & Funzioni.NumFormat(U & If(SistInt, " kN", " t"), SqTrav(Tv)))
            End If
        Next Tv
    End Sub
    '============================================================================================
    Public Sub OutputIpotesiRet(ByRef Txt As Testo, ByVal DefEst As Boolean, ByVal DefTag As Boolean, ByVal Wnkl As Boolean)
        '============================================================================================
        Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "Il calcolo e' stato eseguito :")
        ' i pilastri sono inestensibili solo su base fissa (vedi ConverteGeomRet)
        If Not DefEst And Not Wnkl Then
            Call InpOut.AggiungiRiga(Txt, "- trascurando la deformazione estensionale dei pilastri")
        Else
            Call InpOut.AggiungiRiga(Txt, "- tenendo conto della deformazione estensionale delle aste")
        End If
        If DefTag Then
            ' With a Winkler soil, a second line states that shear deformation is ignored for
            ' members resting on the soil.
            Call InpOut.AggiungiRiga(Txt, "- tenendo conto della deformazione a taglio delle aste")
            If Wnkl Then Call InpOut.AggiungiRiga(Txt, "- trascurando la deformazione a taglio delle aste su suolo alla Winkler")
        Else
            Call InpOut.AggiungiRiga(Txt, "- trascurando la deformazione a taglio delle aste")
        End If
    End Sub
    '============================================================================================
    Public Sub OutputForPOret(ByRef Txt As Testo, ByVal Info As InformazioniPerEsecuzione, ByVal KZ As Integer, ByVal FX() As Double)
        '============================================================================================
        ' forze orizzontali del pushover, una per traverso dall'alto
        Dim U As String, Tv As Integer
        ' The format follows the unit system chosen in Info.
        If Info.SistInt Then U = "    ######.##" Else U = "    #####.###"
        Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "") : Call InpOut.AggiungiRiga(Txt, "DISTRIBUZIONE DI FORZE ORIZZONTALI") : Call InpOut.AggiungiRiga(Txt, "")
        Call InpOut.AggiungiRiga(Txt, "  traverso " & If(Info.SistInt, "     Fx (kN)", "      Fx (t)")) : Call InpOut.AggiungiRiga(Txt, "")
        For Tv = KZ To 1 Step -1
            ' Every group is printed from the top down, zero forces included, unlike the load
            ' table of OutputCarRet.
            Call InpOut.AggiungiRiga(Txt, Funzioni.NumFormat("     ##    ", Tv) & Funzioni.NumFormat(U, FX(Tv)))
        Next Tv
    End Sub
End Module
