' Reads pushover-analysis input from a sequential text source: first the resistance domains, each
' laid out by its type, then the global pushover control parameters. Every value is taken in turn
' from tInp with PrelevaStringa, converted with Val and echoed to tEco through EcoDati. Tokens are
' consumed strictly in order, so the data file must list values in exactly the order these
' routines read them. Results go back to the caller only through ByRef parameters. A failed check
' shows a message box, sets ER to 1 and returns at once, so any later values stay unread and keep
' their previous contents.
Imports System.Math
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.IO
Imports Tel2020.InpOut
Imports Tel2020.Utility

Partial Module ProCom

#Region " Procedura per l'input dei dati del pushover da file "


    ''' <summary>
    ''' Fills DatiR(1..nDom) with one resistance domain each, choosing the layout of Dati from the
    ''' type token read first. The first failed check ends the whole routine, not just the current
    ''' domain.
    ''' </summary>
    Sub InputDatiDomini(ByRef tInp As Definizioni.Testo,
                        ByRef tEco As Definizioni.Testo,
                        ByVal Vers As String,
                        ByVal nDom As Integer,
                        ByRef DatiR() As Definizioni.DatiResistenza,
                        ByRef ER As Integer)

        'lettura dei dati relativi al pushover per i singoli nodi

        'Dichiarazione delle variabili
        Dim iDom, iC3, nC3 As Int16

        ' With no domains, DatiR is left untouched and ER is not changed.
        If nDom = 0 Then
            'non ci sono domini da definire
            Exit Sub
        End If

        ' Domains are numbered from 1, so DatiR(0) is never written and the caller must size DatiR
        ' with an upper bound of at least nDom.
        For iDom = 1 To nDom

            ' UCase makes the type token case-insensitive, so "mnv1" selects the same branch as
            ' "MNV1".
            DatiR(iDom).TipoDom = UCase(PrelevaStringa(tInp, ER))
            ' The third argument passes the current error state from the reads to EcoDati as a
            ' flag.
            Call EcoDati(tEco, "'--- dominio: " & iDom & "    tipo di dominio: " & DatiR(iDom).TipoDom, ER <> 0)

            Select Case DatiR(iDom).TipoDom

                Case "MV" 'dominio M-N con massima compressione costante
                    ' MV layout uses indices 0 to 4: Dati(0) is MRd-, Dati(1) is MRd+, Dati(2) is
                    ' VRd, and Dati(3) and Dati(4) are the negative and positive chord rotations.
                    ReDim DatiR(iDom).Dati(4)
                    DatiR(iDom).Dati(0) = Val(PrelevaStringa(tInp, ER))
                    Call EcoDati(tEco, "--- MRd- = " & DatiR(iDom).Dati(0), ER <> 0)
                    ' Zero is accepted and only negative resistances are rejected; the checks on
                    ' MRd+ and VRd below follow the same rule.
                    If DatiR(iDom).Dati(0) < 0 Then
                        MsgBox("Esecuzione interrotta: i valori resistenti non possono essere negativi", MsgBoxStyle.Exclamation, "Errore nel file dati")
                        ER = 1 : Exit Sub
                    End If
                    DatiR(iDom).Dati(1) = Val(PrelevaStringa(tInp, ER))
                    Call EcoDati(tEco, "--- MRd+ = " & DatiR(iDom).Dati(1), ER <> 0)
                    If DatiR(iDom).Dati(1) < 0 Then
                        MsgBox("Esecuzione interrotta: i valori resistenti non possono essere negativi", MsgBoxStyle.Exclamation, "Errore nel file dati")
                        ER = 1 : Exit Sub
                    End If
                    DatiR(iDom).Dati(2) = Val(PrelevaStringa(tInp, ER))
                    Call EcoDati(tEco, "--- VRd = " & DatiR(iDom).Dati(2), ER <> 0)
                    If DatiR(iDom).Dati(2) < 0 Then
                        MsgBox("Esecuzione interrotta: i valori resistenti non possono essere negativi", MsgBoxStyle.Exclamation, "Errore nel file dati")
                        ER = 1 : Exit Sub
                    End If
                    ' Val takes the leading number of the version string, so "5.4" gives 5.4 and
                    ' skips the rotation reads, while "5.5" or "6" reads them from the file.
                    If Val(Vers) >= 5.5 Then
                        DatiR(iDom).Dati(3) = Val(PrelevaStringa(tInp, ER))
                        Call EcoDati(tEco, "--- rot corda U- = " & DatiR(iDom).Dati(3), ER <> 0)
                        ' Chord rotations must be strictly positive, which is stricter than the
                        ' check on resistances, where zero passes.
                        If DatiR(iDom).Dati(3) <= 0 Then
                            MsgBox("Esecuzione interrotta: i valori di rotazione alla corda devono essere maggiori di 0", MsgBoxStyle.Exclamation, "Errore nel file dati")
                            ER = 1 : Exit Sub
                        End If
                        DatiR(iDom).Dati(4) = Val(PrelevaStringa(tInp, ER))
                        Call EcoDati(tEco, "--- rot corda U+ = " & DatiR(iDom).Dati(4), ER <> 0)
                        If DatiR(iDom).Dati(4) <= 0 Then
                            MsgBox("Esecuzione interrotta: i valori di rotazione alla corda devono essere maggiori di 0", MsgBoxStyle.Exclamation, "Errore nel file dati")
                            ER = 1 : Exit Sub
                        End If
                    Else
                        ' For older input formats no rotations are read, and both are set to 1.0
                        ' so Dati keeps the same five-slot layout whatever the version.
                        DatiR(iDom).Dati(3) = 1.0# : DatiR(iDom).Dati(4) = 1.0#
                    End If

                Case "MNV1" 'dominio M-N con V proporzionale a M/L

                    ' The count is converted from Val's Double into the Int16 variable used for
                    ' the loop and the array size.
                    nC3 = Val(PrelevaStringa(tInp, ER))
                    Call EcoDati(tEco, "--- numero di coppie MN = " & nC3, ER <> 0)
                    ' Two pairs is the smallest count accepted; one or zero pairs, or a negative
                    ' count, stop the input.
                    If nC3 < 2 Then
                        MsgBox("Esecuzione interrotta: il numero di coppie deve essere maggiore di 2", MsgBoxStyle.Exclamation, "Errore nel file dati")
                        ER = 1 : Exit Sub
                    End If
                    ' Layout is Dati(0) = pair count, then one triple per pair (N, MRd, rotation),
                    ' then VRd last. For example, nC3 = 3 gives indices 0 to 10, triples at 1-3,
                    ' 4-6 and 7-9, and VRd at 10.
                    ReDim DatiR(iDom).Dati(3 * nC3 + 1)
                    DatiR(iDom).Dati(0) = nC3

                    For iC3 = 1 To nC3
                        DatiR(iDom).Dati(3 * iC3 - 2) = Val(PrelevaStringa(tInp, ER))
                        Call EcoDati(tEco, "--- N = " & DatiR(iDom).Dati(3 * iC3 - 2), ER <> 0)
                        ' Dati(3*iC3-5) is the N of the previous triple, so the N values must not
                        ' increase from one pair to the next. For example, 100, 0, -500 is
                        ' accepted, but 0 followed by 50 stops the input. Equal values pass.
                        If iC3 > 1 AndAlso DatiR(iDom).Dati(3 * iC3 - 2) > DatiR(iDom).Dati(3 * iC3 - 5) Then
                            MsgBox("Esecuzione interrotta: gli sforzi normali devono essere ordinati (da trazione + a compressione -)", MsgBoxStyle.Exclamation, "Errore nel file dati")
                            ER = 1 : Exit Sub
                        End If
                        DatiR(iDom).Dati(3 * iC3 - 1) = Val(PrelevaStringa(tInp, ER))
                        Call EcoDati(tEco, "--- MRd = " & DatiR(iDom).Dati(3 * iC3 - 1), ER <> 0)
                        If DatiR(iDom).Dati(3 * iC3 - 1) < 0 Then
                            MsgBox("Esecuzione interrotta: i valori resistenti del momento non possono essere negativi", MsgBoxStyle.Exclamation, "Errore nel file dati")
                            ER = 1 : Exit Sub
                        End If
                        ' The rotation of each pair sits in the third slot of its triple,
                        ' Dati(3*iC3).
                        DatiR(iDom).Dati(3 * iC3) = Val(PrelevaStringa(tInp, ER))
                        Call EcoDati(tEco, "--- rot corda U = " & DatiR(iDom).Dati(3 * iC3), ER <> 0)
                        If DatiR(iDom).Dati(3 * iC3) <= 0 Then
                            MsgBox("Esecuzione interrotta: i valori di rotazione alla corda devono essere maggiori di 0", MsgBoxStyle.Exclamation, "Errore nel file dati")
                            ER = 1 : Exit Sub
                        End If
                    Next iC3
                    ' A single shear resistance follows all the pairs and goes in the slot after
                    ' the last triple.
                    DatiR(iDom).Dati(3 * nC3 + 1) = Val(PrelevaStringa(tInp, ER))
                    Call EcoDati(tEco, "--- VRd = " & DatiR(iDom).Dati(3 * nC3 + 1), ER <> 0)
                    If DatiR(iDom).Dati(3 * nC3 + 1) < 0 Then
                        MsgBox("Esecuzione interrotta: il valore resistente del taglio non può essere negativo", MsgBoxStyle.Exclamation, "Errore nel file dati")
                        ER = 1 : Exit Sub
                    End If

                Case "N1" 'dominio solo N

                    ' N1 layout: Dati(0) is the tensile resistance and Dati(1) the compressive
                    ' one, both stored as non-negative magnitudes.
                    ReDim DatiR(iDom).Dati(1)
                    DatiR(iDom).Dati(0) = Val(PrelevaStringa(tInp, ER))
                    Call EcoDati(tEco, "--- NRd+(traz) = " & DatiR(iDom).Dati(0), ER <> 0)
                    DatiR(iDom).Dati(1) = Val(PrelevaStringa(tInp, ER))
                    Call EcoDati(tEco, "--- NRd-(compr) = " & DatiR(iDom).Dati(1), ER <> 0)
                    ' Both values are read and echoed before the check, so the echo shows the pair
                    ' even when one of them is rejected.
                    If DatiR(iDom).Dati(0) < 0 Or DatiR(iDom).Dati(1) < 0 Then
                        MsgBox("Esecuzione interrotta: i valori resistenti non possono essere negativi", MsgBoxStyle.Exclamation, "Errore nel file dati")
                        ER = 1 : Exit Sub
                    End If

                Case "N2" 'dominio N-Nu solo assiale

                    ' N2 layout: tensile resistance, tensile Nu, compressive resistance,
                    ' compressive Nu, in indices 0 to 3.
                    ReDim DatiR(iDom).Dati(3)
                    DatiR(iDom).Dati(0) = Val(PrelevaStringa(tInp, ER))
                    Call EcoDati(tEco, "--- NRd+(traz) = " & DatiR(iDom).Dati(0), ER <> 0)
                    DatiR(iDom).Dati(1) = Val(PrelevaStringa(tInp, ER))
                    Call EcoDati(tEco, "--- Nu+(traz) = " & DatiR(iDom).Dati(1), ER <> 0)
                    DatiR(iDom).Dati(2) = Val(PrelevaStringa(tInp, ER))
                    Call EcoDati(tEco, "--- NRd-(compr) = " & DatiR(iDom).Dati(2), ER <> 0)
                    DatiR(iDom).Dati(3) = Val(PrelevaStringa(tInp, ER))
                    Call EcoDati(tEco, "--- Nu-(compr) = " & DatiR(iDom).Dati(3), ER <> 0)
                    If DatiR(iDom).Dati(0) < 0 Or DatiR(iDom).Dati(1) < 0 Or DatiR(iDom).Dati(2) < 0 Or DatiR(iDom).Dati(3) < 0 Then
                        MsgBox("Esecuzione interrotta: i valori resistenti non possono essere negativi", MsgBoxStyle.Exclamation, "Errore nel file dati")
                        ER = 1 : Exit Sub
                    End If

                ' An unrecognised type token stops the input, and its value has already been
                ' echoed above.
                Case Else
                    MsgBox("Esecuzione interrotta: tipo di dominio non previsto", MsgBoxStyle.Exclamation, "Errore nel file dati")
                    ER = 1 : Exit Sub
            End Select

        Next iDom

    End Sub 'InputDatiDomini

    ''' <summary>
    ''' Reads the global pushover parameters in a fixed order and validates each one. Which values
    ''' are read depends on TipoPO, and parameters not read for a given type keep whatever value the
    ''' caller passed in.
    ''' </summary>
    Sub InputDatiPO(ByRef tInp As Definizioni.Testo,
                    ByRef tEco As Definizioni.Testo,
                    ByVal nNodi As Integer,
                    ByRef TipoPO As Int16,
                    ByRef MetVal As Int16,
                    ByRef MetBil As Int16,
                    ByRef MetSpo As Int16,
                    ByRef SegnoPO As Int16,
                    ByRef nModiPO As Int16,
                    ByRef ModPO As Int16,
                    ByRef PassoPO As Single,
                    ByRef PassoVbPO As Single,
                    ByRef NodoRif As Integer,
                    ByRef SpoMax As Single,
                    ByRef ER As Integer)

        ' TipoPO may be a single digit or a two-digit code whose tens digit is the analysis type
        ' and whose units digit is the displacement method.
        TipoPO = Val(PrelevaStringa(tInp, ER))
        Call EcoDati(tEco, "'--- tipo di analisi pushover: " & TipoPO, ER <> 0)

        ' Plain types 3 and 4 fix MetSpo to 1. For types 1 and 2, MetSpo is not assigned in this
        ' routine.
        If TipoPO = 3 Or TipoPO = 4 Then
            'in questo caso il vettore degli spostamenti è definito come proporzionale al vettore delle forze
            MetSpo = 1
        ElseIf TipoPO > 10 AndAlso (Int(TipoPO / 10) = 3 Or Int(TipoPO / 10) = 4) Then
            'in questo modo si possono definire le analisi pushover con spostamenti DERIVANTI DALL'ANALISI DINAMICA LINEARE
            '11, 12, 21, 22, 31, 32, 41, 42
            'in cui la prima cifra indica le analisi derivanti dall'analisi dinamica lineare
            'e la seconda le varie analisi statiche PO
            '   1 = PO con spostamenti derivanti e forze costanti alla Bernoulli
            '   2 = ---- con forze rimodulate in ogni fase
            '   3 = PO con spostamenti derivanti e forze corrispondenti agli spostameni derivanti (analisi iterativa alla Fajfar o altro)
            '   4 = ---- con forze costanti alla Bernuilli
            'in questo caso si definisce la metodologia (andamento delle forze) utilizzata dal programma
            'per valutare il vettore degli spostamenti, con il quale gli spostamenti ricavati dal'analisi
            'dinamica vengono COMPATIBILIZZATI così da imporre una corretta redistribuzione delle forze attraverso
            'una delle metodologie 3 o 4 (metodo Fajfar default) o 13 o 23 oppure 14 o 24 [da visualizzare il Datx nero]
            MetSpo = TipoPO - Int(TipoPO / 10) * 10
            ' For example, 32 gives MetSpo = 32 - 3*10 = 2 and TipoPO = 3. Only codes with tens
            ' digit 3 or 4 are split, so a code such as 21 stays 21 and is rejected by the check
            ' below.
            TipoPO = Int(TipoPO / 10)
        End If
        ' This failure has no Exit Sub, because the Else branch holds every later read, so nothing
        ' else is consumed after an invalid type.
        If TipoPO <> 1 And TipoPO <> 2 And TipoPO <> 3 And TipoPO <> 4 Then
            MsgBox("Esecuzione interrotta: tipo di analisi pushover non ammissibile", MsgBoxStyle.Exclamation, "Errore nel file dati")
            ER = 1
        Else

            'lettura dei dati relativi al pushover per i singoli nodi
            If TipoPO = 3 Or TipoPO = 4 Then
                'in questo caso il vettore degli spostamenti è definito come proporzionale al vettore delle forze
                Call EcoDati(tEco, "'--- metodo per la definizione del vettore spostamenti: " & MetSpo, ER <> 0)
                ' The method check applies to both the implicit MetSpo = 1 and the one split from
                ' a two-digit code.
                If MetSpo <> 1 And MetSpo <> 2 Then
                    MsgBox("Esecuzione interrotta: metodo per la definizione del vettore spostamenti non ammissibile", MsgBoxStyle.Exclamation, "Errore nel file dati")
                    ER = 1 : Exit Sub
                End If
            End If

            ' The acceleration and bilinearisation methods are read only for type 1; for the other
            ' types MetVal and MetBil are left unchanged.
            If TipoPO = 1 Then
                'la definizione del grado del taglio al piano
                'nel caso di analisi pushover SAP viene effettuata
                'direttamente con i dati che seguono
                'MetVal=2, MetBil=2, CDMAX=2.0, CDMIN=0.5, CF=0.75, Patpl=0.005...
                '...,PRAFFR=2.5, SPOEPS= 1000., ESP(1=dir x)=1., ESP(2=dir y)=0.
                MetVal = Val(PrelevaStringa(tInp, ER))
                Call EcoDati(tEco, "'--- metodo per la valutazione delle accelerazioni: " & MetVal, ER <> 0)

                ' A two-digit value packs both methods. For example, 23 gives MetBil = 3 and
                ' MetVal = 2, while a single digit such as 2 keeps MetVal = 2 and sets MetBil to
                ' 1.
                If MetVal > 10 Then
                    'la seconda cifra indica il metodo di bilinearizzazione
                    MetBil = MetVal - Int(MetVal / 10) * 10
                    MetVal = Int(MetVal / 10)
                Else
                    MetBil = 1
                End If
                ' After the split both methods must lie in 1 to 3, so a code like 14 passes the
                ' MetVal check and then fails on MetBil = 4.
                If MetVal <= 0 Or MetVal > 3 Then
                    MsgBox("Esecuzione interrotta: il metodo per la valutazione delle accelerazioni deve essere 1, 2 o 3", MsgBoxStyle.Exclamation, "Errore nel file dati")
                    ER = 1 : Exit Sub
                End If
                If MetBil <= 0 Or MetBil > 3 Then
                    MsgBox("Esecuzione interrotta: il metodo per la bilinearizzazione deve essere 1, 2 o 3", MsgBoxStyle.Exclamation, "Errore nel file dati")
                    ER = 1 : Exit Sub
                End If

            End If

            ' The sign and the number of modes are read only for types 2, 3 and 4, the same types
            ' for which the acceleration method is not read.
            If TipoPO = 2 Or TipoPO = 3 Or TipoPO = 4 Then
                'il segno e il numero di modi con cui viene eseguita l'analisi statica sono
                'definiti solo se non si adotta un procedimento di calcolo tipo SAP
                SegnoPO = Val(PrelevaStringa(tInp, ER))
                Call EcoDati(tEco, "'--- segno da assegnare ai risultati dell'analisi modale: " & SegnoPO, ER <> 0)
                ' The sign is coded as 1 for positive and 2 for negative; any other value stops
                ' the input.
                If SegnoPO = 1 Then
                    Call EcoDati(tEco, "'---    segno positivo ", ER <> 0)
                ElseIf SegnoPO = 2 Then
                    Call EcoDati(tEco, "'---    segno negativo ", ER <> 0)
                Else
                    MsgBox("Esecuzione interrotta: per definire il segno da assegnare ai risultati dell'analisi modale si deve indicare 1 o 2", MsgBoxStyle.Exclamation, "Errore nel file dati")
                    ER = 1 : Exit Sub
                End If

                nModiPO = Val(PrelevaStringa(tInp, ER))
                Call EcoDati(tEco, "'--- numero di modi dell'analisi modale da considerare: " & nModiPO, ER <> 0)
                ' Zero modes is replaced by one mode and echoed, and only negative counts are
                ' rejected; no upper limit is checked here.
                If nModiPO = 0 Then
                    nModiPO = 1
                    Call EcoDati(tEco, "'---    si assume numero di modi = 1", ER <> 0)
                ElseIf nModiPO < 0 Then
                    MsgBox("Esecuzione interrotta: il numero di modi da considerare non può essere negativo", MsgBoxStyle.Exclamation, "Errore nel file dati")
                    ER = 1 : Exit Sub
                End If

            End If

            ' Only modes 0 and 2 pass this check, so any other value stops the input before the
            ' step is read.
            ModPO = Val(PrelevaStringa(tInp, ER))
            Call EcoDati(tEco, "'--- modalità operativa per l’analisi pushover: " & ModPO, ER <> 0)
            If ModPO = 0 Then
                Call EcoDati(tEco, "'---    individuazione esatta delle singole cerniere", ER <> 0)
            ElseIf ModPO = 2 Then
                Call EcoDati(tEco, "'---    individuazione esatta delle singole cerniere e output con passo costante, come spostamento in testa", ER <> 0)
            Else
                MsgBox("Esecuzione interrotta: modalità operativa per l’analisi pushover non ammissibile", MsgBoxStyle.Exclamation, "Errore nel file dati")
                ER = 1 : Exit Sub
            End If

            ' The displacement step must be strictly positive.
            PassoPO = Val(PrelevaStringa(tInp, ER))
            Call EcoDati(tEco, "'--- passo per l’analisi pushover in termini di Dt: " & PassoPO, ER <> 0)
            If PassoPO <= 0 Then
                MsgBox("Esecuzione interrotta: il passo per l’analisi pushover deve essere maggiore di zero", MsgBoxStyle.Exclamation, "Errore nel file dati")
                ER = 1 : Exit Sub
            End If
            ' In mode 0 the echo records that this step applies only when the displacement between
            ' two hinge formations exceeds it.
            If ModPO = 0 Then
                Call EcoDati(tEco, "'    questo passo viene usato solo se lo spostamento tra la formazione di due cerniere è maggiore del valore indicato come passo", ER <> 0)
            End If

            If ModPO = 3 Then
                PassoVbPO = Val(PrelevaStringa(tInp, ER))
                Call EcoDati(tEco, "'--- passo per l’analisi pushover in termini di Vb: " & PassoVbPO, ER <> 0)
                If PassoVbPO <= 0 Then
                    MsgBox("Esecuzione interrotta: il passo Vb per l’analisi pushover deve essere maggiore di zero", MsgBoxStyle.Exclamation, "Errore nel file dati")
                    ER = 1 : Exit Sub
                End If
            Else
                ' When no Vb step is read from the input, PassoVbPO gets a large fixed value
                ' instead.
                PassoVbPO = 999999
            End If

            ' The reference node number comes from the same token stream, and its range is checked
            ' against nNodi below.
            NodoRif = Val(PrelevaStringa(tInp, ER))
            Call EcoDati(tEco, "'--- nodo/traverso di riferimento per la valutazione degli spostamenti: " & NodoRif, ER <> 0)
            If Int(NodoRif) <> NodoRif Then
                NodoRif = Int(NodoRif)
                Call EcoDati(tEco, "'---    ATTENZIONE: il numero fornito non è intero; si considera: " & NodoRif, ER <> 0)
            End If
            ' Zero is kept as zero and means the node with the largest Y is chosen automatically;
            ' it is only echoed here.
            If NodoRif = 0 Then
                'viene automaticamente individuato, come nodo con Y massima
                Call EcoDati(tEco, "'---    individuato automaticamente, come nodo/traverso con ymax", ER <> 0)
            ElseIf NodoRif < 0 Or NodoRif > nNodi Then
                MsgBox("Esecuzione interrotta: numero di nodo/traverso non esistente", MsgBoxStyle.Exclamation, "Errore nel file dati")
                ER = 1 : Exit Sub
            End If

            SpoMax = Val(PrelevaStringa(tInp, ER))
            Call EcoDati(tEco, "'--- spostamento massimo del nodo/traverso di riferimento: " & SpoMax, ER <> 0)
            ' A zero maximum displacement is replaced by MaxSpoLab, so the caller never receives
            ' an unlimited zero value.
            If SpoMax = 0 Then
                Call EcoDati(tEco, "'---    nessun limite per lo spostamento (in realtà, si assume un limite pari a " & CStr(MaxSpoLab) & " mm)", ER <> 0)
                SpoMax = MaxSpoLab
            ElseIf SpoMax < 0 Then
                ' A negative limit is turned into its absolute value, so SpoMax leaves this
                ' routine positive, for example -120 becomes 120.
                SpoMax = -SpoMax
                Call EcoDati(tEco, "'---    lo spostamento limite è considerato in valore assoluto", ER <> 0)
            End If
        End If
    End Sub

#End Region

End Module
