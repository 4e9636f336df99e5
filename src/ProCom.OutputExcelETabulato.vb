' Builds fixed-width text tables for a frame calculation report: column and beam end forces per
' load condition, a heading block, material and elastic moduli, storey stiffness, horizontal
' displacements and the section table. Every routine works on the Testo passed ByRef, handing each
' finished row to AggiungiRiga in the order it is built, and keeps nothing between calls. The
' OutputExcel_ routines share one layout: a header with one "CondCar n" column per load condition,
' then rows of label columns followed by one value per condition. The order in which the routines
' are called is left to the caller.
Partial Module ProCom

    ''' <summary>
    ''' Writes the pillar force table. For each pillar and each floor from PSZ down to 1 it writes
    ''' ten rows: Mx, My, Vx, Vy and N at the top end ("sup"), then the same five at the bottom end
    ''' ("inf"). Each row holds one value per load condition, read from TabPil(ic). With nPilSpa = 2
    ''' and PSZ = 3 the output is one header row plus 2 × 3 × 10 = 60 rows.
    ''' </summary>
    Public Sub OutputExcel_TabPil(ByRef Txt As Definizioni.Testo, ByVal nCar As Integer, ByVal nPilSpa As Integer, ByVal PSZ As Integer, ByRef NumerPil() As Integer, ByRef SeqPil() As Integer, ByRef TabPil() As Definizioni.CarSollPil)

        ' These are the header label columns. One "CondCar ##" column per load condition, from 1
        ' to nCar, is appended next.
        Dim Riga As String = "      Telaio    Pilastro                  Ordine            "
        Dim ic, Piano, ip, Pil As Integer

        For ic = 1 To nCar
            Riga &= InpOut.FormatPlus("  CondCar ##", CStr(ic), "", "", "", "", "", "", "")
        Next ic
        Call AggiungiRiga(Txt, Riga)

        ' SeqPil is followed as a chain: starting from index 0, each step replaces Pil with
        ' SeqPil(Pil), so SeqPil(0) is the first pillar and nPilSpa steps are taken. The printed
        ' number comes from NumerPil(Pil), not Pil itself.
        Pil = 0
        For ip = 1 To nPilSpa
            Pil = SeqPil(Pil)
            ' Floors are written top-down, matching the beam routines.
            For Piano = PSZ To 1 Step -1
                Riga = InpOut.FormatPlus("      TelSpa      ######", CStr(NumerPil(Pil)), "", "", "", "", "", "", "") & InpOut.FormatPlus("                    ####", CStr(Piano), "", "", "", "", "", "", "") & "      Mx-sup"
                For ic = 1 To nCar
                    Riga &= InpOut.FormatPlus("  ######.###", CStr(TabPil(ic).MTx(Pil, Piano)), "", "", "", "", "", "", "")
                Next ic
                Call AggiungiRiga(Txt, Riga)

                Riga = InpOut.FormatPlus("      TelSpa      ######", CStr(NumerPil(Pil)), "", "", "", "", "", "", "") & InpOut.FormatPlus("                    ####", CStr(Piano), "", "", "", "", "", "", "") & "      My-sup"
                For ic = 1 To nCar
                    Riga &= InpOut.FormatPlus("  ######.###", CStr(TabPil(ic).MTy(Pil, Piano)), "", "", "", "", "", "", "")
                Next ic
                Call AggiungiRiga(Txt, Riga)

                Riga = InpOut.FormatPlus("      TelSpa      ######", CStr(NumerPil(Pil)), "", "", "", "", "", "", "") & InpOut.FormatPlus("                    ####", CStr(Piano), "", "", "", "", "", "", "") & "      Vx-sup"
                For ic = 1 To nCar
                    Riga &= InpOut.FormatPlus("  ######.###", CStr(TabPil(ic).VTx(Pil, Piano)), "", "", "", "", "", "", "")
                Next ic
                Call AggiungiRiga(Txt, Riga)

                Riga = InpOut.FormatPlus("      TelSpa      ######", CStr(NumerPil(Pil)), "", "", "", "", "", "", "") & InpOut.FormatPlus("                    ####", CStr(Piano), "", "", "", "", "", "", "") & "      Vy-sup"
                For ic = 1 To nCar
                    Riga &= InpOut.FormatPlus("  ######.###", CStr(TabPil(ic).VTy(Pil, Piano)), "", "", "", "", "", "", "")
                Next ic
                Call AggiungiRiga(Txt, Riga)

                ' The trailing space in "N-sup " pads the tag to the six characters of "Mx-sup",
                ' keeping the value columns aligned.
                Riga = InpOut.FormatPlus("      TelSpa      ######", CStr(NumerPil(Pil)), "", "", "", "", "", "", "") & InpOut.FormatPlus("                    ####", CStr(Piano), "", "", "", "", "", "", "") & "      N-sup "
                For ic = 1 To nCar
                    Riga &= InpOut.FormatPlus("  ######.###", CStr(TabPil(ic).NT(Pil, Piano)), "", "", "", "", "", "", "")
                Next ic
                Call AggiungiRiga(Txt, Riga)

                ' From here the same five quantities are written for the bottom end of the pillar
                ' at this floor.
                Riga = InpOut.FormatPlus("      TelSpa      ######", CStr(NumerPil(Pil)), "", "", "", "", "", "", "") & InpOut.FormatPlus("                    ####", CStr(Piano), "", "", "", "", "", "", "") & "      Mx-inf"
                For ic = 1 To nCar
                    Riga &= InpOut.FormatPlus("  ######.###", CStr(TabPil(ic).MPx(Pil, Piano)), "", "", "", "", "", "", "")
                Next ic
                Call AggiungiRiga(Txt, Riga)

                Riga = InpOut.FormatPlus("      TelSpa      ######", CStr(NumerPil(Pil)), "", "", "", "", "", "", "") & InpOut.FormatPlus("                    ####", CStr(Piano), "", "", "", "", "", "", "") & "      My-inf"
                For ic = 1 To nCar
                    Riga &= InpOut.FormatPlus("  ######.###", CStr(TabPil(ic).MPy(Pil, Piano)), "", "", "", "", "", "", "")
                Next ic
                Call AggiungiRiga(Txt, Riga)

                Riga = InpOut.FormatPlus("      TelSpa      ######", CStr(NumerPil(Pil)), "", "", "", "", "", "", "") & InpOut.FormatPlus("                    ####", CStr(Piano), "", "", "", "", "", "", "") & "      Vx-inf"
                For ic = 1 To nCar
                    Riga &= InpOut.FormatPlus("  ######.###", CStr(TabPil(ic).VPx(Pil, Piano)), "", "", "", "", "", "", "")
                Next ic
                Call AggiungiRiga(Txt, Riga)

                Riga = InpOut.FormatPlus("      TelSpa      ######", CStr(NumerPil(Pil)), "", "", "", "", "", "", "") & InpOut.FormatPlus("                    ####", CStr(Piano), "", "", "", "", "", "", "") & "      Vy-inf"
                For ic = 1 To nCar
                    Riga &= InpOut.FormatPlus("  ######.###", CStr(TabPil(ic).VPy(Pil, Piano)), "", "", "", "", "", "", "")
                Next ic
                Call AggiungiRiga(Txt, Riga)

                Riga = InpOut.FormatPlus("      TelSpa      ######", CStr(NumerPil(Pil)), "", "", "", "", "", "", "") & InpOut.FormatPlus("                    ####", CStr(Piano), "", "", "", "", "", "", "") & "      N-inf "
                For ic = 1 To nCar
                    Riga &= InpOut.FormatPlus("  ######.###", CStr(TabPil(ic).NP(Pil, Piano)), "", "", "", "", "", "", "")
                Next ic
                Call AggiungiRiga(Txt, Riga)
            Next Piano
        Next ip

    End Sub

    ''' <summary>
    ''' Writes the beam end table for frame TelR. A span runs between consecutive entries of
    ''' TelR.NP, and floors go from the top down. Each span and floor gives four rows (left moment,
    ''' right moment, left shear, right shear), with one value per load condition from TelR.Ris(ic).
    ''' Spans whose section TelR.NB is judged null by ProRet.SezioneNulla produce no rows.
    ''' </summary>
    Public Sub OutputExcel_Travi(ByRef Txt As Definizioni.Testo, ByVal Intest As Boolean, ByVal Tel As Short, ByVal TelR As Definizioni.TelaioRet, ByVal SezCorr As Definizioni.Sezioni)

        Dim Riga, RigaMS, RigaMD, RigaVS, RigaVD As String
        Dim ic, Sez, NodoS, NodoD, NumCar, Piano, NumPiani, Campata As Short
        Dim NumPil As Short = CShort(TelR.Pilastri)
        NumPiani = CShort(TelR.Piani)
        NumCar = TelR.nCar

        ' Only the header depends on Intest; the data rows are written either way.
        If Intest Then
            ' Both branches give 12 characters, the width of the "         ###" frame column used
            ' in the data rows. Tel = 0 leaves that column blank.
            If Tel = 0 Then
                Riga = "            "
            Else
                Riga = "      Telaio"
            End If
            Riga &= "      Estr.1      Estr.2       Piano            "
            For ic = 1 To NumCar
                Riga = Riga & Funzioni.NumFormat("  CondCar ##", ic)
            Next ic
            Call AggiungiRiga(Txt, Riga)
        End If

        ' NumPil columns bound NumPil − 1 spans. For example, NumPil = 4 gives spans 1 to 3, and
        ' span 3 runs from node NP(3) to NP(4).
        For Campata = 1 To NumPil - 1
            NodoS = CShort(TelR.NP(Campata))
            NodoD = CShort(TelR.NP(Campata + 1))
            For Piano = NumPiani To 1 Step -1
                Sez = CShort(TelR.NB(Campata, Piano))
                ' Null sections are tested against the section table's areas and inertias. Skipped
                ' spans leave no placeholder rows.
                If Not ProRet.SezioneNulla(Sez, SezCorr.A, SezCorr.I) Then
                    If Tel = 0 Then
                        Riga = "            "
                    Else
                        Riga = Funzioni.NumFormat("         ###", Tel)
                    End If
                    ' The floor mask also carries the row tag, so Piano and the label come from
                    ' one NumFormat call.
                    RigaMS = Riga & Funzioni.NumFormat("         ###", NodoS) & Funzioni.NumFormat("         ###", NodoD) & Funzioni.NumFormat("         ###        Msin", Piano)
                    RigaMD = Riga & Funzioni.NumFormat("         ###", NodoS) & Funzioni.NumFormat("         ###", NodoD) & Funzioni.NumFormat("         ###        Mdes", Piano)
                    RigaVS = Riga & Funzioni.NumFormat("         ###", NodoS) & Funzioni.NumFormat("         ###", NodoD) & Funzioni.NumFormat("         ###        Vsin", Piano)
                    RigaVD = Riga & Funzioni.NumFormat("         ###", NodoS) & Funzioni.NumFormat("         ###", NodoD) & Funzioni.NumFormat("         ###        Vdes", Piano)
                    ' The four rows are built side by side so one pass over the load conditions
                    ' fills all of them. They are always emitted in the order Msin, Mdes, Vsin,
                    ' Vdes.
                    For ic = 1 To NumCar
                        RigaMS = RigaMS & Funzioni.NumFormat("  ######.###", TelR.Ris(ic).MS(Campata, Piano))
                        RigaMD = RigaMD & Funzioni.NumFormat("  ######.###", TelR.Ris(ic).MD(Campata, Piano))
                        RigaVS = RigaVS & Funzioni.NumFormat("  ######.###", TelR.Ris(ic).VS(Campata, Piano))
                        RigaVD = RigaVD & Funzioni.NumFormat("  ######.###", TelR.Ris(ic).VD(Campata, Piano))
                    Next ic
                    Call AggiungiRiga(Txt, RigaMS)
                    Call AggiungiRiga(Txt, RigaMD)
                    Call AggiungiRiga(Txt, RigaVS)
                    Call AggiungiRiga(Txt, RigaVD)
                End If
            Next Piano
        Next Campata

    End Sub

    ''' <summary>
    ''' Writes a table in the same layout as OutputExcel_Travi, but with one segment per index from
    ''' 0 to NumPil of TelR.NF instead of one span per floor. Segment 0 has no left node and segment
    ''' NumPil has no right node; both print 0 in place of the missing node. With NumPil = 3 there
    ''' are four segments: 0–NP(1), NP(1)–NP(2), NP(2)–NP(3) and NP(3)–0.
    ''' </summary>
    Public Sub OutputExcel_TraviFon(ByRef Txt As Definizioni.Testo, ByVal Intest As Boolean, ByVal Tel As Short, ByVal TelR As Definizioni.TelaioRet, ByVal SezCorr As Definizioni.Sezioni)

        Dim Riga, RigaMS, RigaMD, RigaVS, RigaVD As String
        Dim ic, Sez, NodoS, NodoD, NumCar, Campata As Short
        Dim NumPil As Short = CShort(TelR.Pilastri)
        NumCar = TelR.nCar

        If Intest Then
            If Tel = 0 Then
                Riga = "            "
            Else
                Riga = "      Telaio"
            End If
            Riga &= "      Estr.1      Estr.2       Piano            "
            For ic = 1 To NumCar
                Riga = Riga & Funzioni.NumFormat("  CondCar ##", ic)
            Next ic
            Call AggiungiRiga(Txt, Riga)
        End If

        ' Unlike the spans in OutputExcel_Travi, this range includes both 0 and NumPil, so it
        ' walks NumPil + 1 segments.
        For Campata = 0 To NumPil
            If Campata = 0 Then
                NodoS = 0
            Else
                NodoS = CShort(TelR.NP(Campata))
            End If
            If Campata = NumPil Then
                NodoD = 0
            Else
                NodoD = CShort(TelR.NP(Campata + 1))
            End If
            ' Segments are skipped by the same null-section test used for the floor beams.
            Sez = CShort(TelR.NF(Campata))
            If Not ProRet.SezioneNulla(Sez, SezCorr.A, SezCorr.I) Then
                If Tel = 0 Then
                    Riga = "            "
                Else
                    Riga = Funzioni.NumFormat("         ###", Tel)
                End If
                ' The floor column is a literal 0 because these segments carry no floor index.
                ' Values come from MFS, MFD, VFS and VFD.
                RigaMS = Riga & Funzioni.NumFormat("         ###", NodoS) & Funzioni.NumFormat("         ###", NodoD) & Funzioni.NumFormat("         ###        Msin", 0)
                RigaMD = Riga & Funzioni.NumFormat("         ###", NodoS) & Funzioni.NumFormat("         ###", NodoD) & Funzioni.NumFormat("         ###        Mdes", 0)
                RigaVS = Riga & Funzioni.NumFormat("         ###", NodoS) & Funzioni.NumFormat("         ###", NodoD) & Funzioni.NumFormat("         ###        Vsin", 0)
                RigaVD = Riga & Funzioni.NumFormat("         ###", NodoS) & Funzioni.NumFormat("         ###", NodoD) & Funzioni.NumFormat("         ###        Vdes", 0)
                For ic = 1 To NumCar
                    RigaMS = RigaMS & Funzioni.NumFormat("  ######.###", TelR.Ris(ic).MFS(Campata))
                    RigaMD = RigaMD & Funzioni.NumFormat("  ######.###", TelR.Ris(ic).MFD(Campata))
                    RigaVS = RigaVS & Funzioni.NumFormat("  ######.###", TelR.Ris(ic).VFS(Campata))
                    RigaVD = RigaVD & Funzioni.NumFormat("  ######.###", TelR.Ris(ic).VFD(Campata))
                Next ic
                Call AggiungiRiga(Txt, RigaMS)
                Call AggiungiRiga(Txt, RigaMD)
                Call AggiungiRiga(Txt, RigaVS)
                Call AggiungiRiga(Txt, RigaVD)
            End If
        Next Campata

    End Sub

    ''' <summary>
    ''' Writes the report heading: the program name with the current date and time, the data file
    ''' name, and the Intest text with two blank lines before it and three after. DateString is
    ''' month-first ("MM-dd-yyyy"), so Mid(…,4,2), Mid(…,1,2) and Right(…,4) reorder it as
    ''' day/month/year. Left(TimeString, 5) keeps hours and minutes.
    ''' </summary>
    Public Sub OutputIntestaz(ByRef Txt As Definizioni.Testo, ByVal NomeProg As String, ByVal FI As String, ByVal Intest As String)

        Dim Riga As String = "Programma: " & NomeProg
        Riga = Riga & "         data: " & Mid(DateString, 4, 2) & "/" & Mid(DateString, 1, 2)
        Riga = Riga & "/" & Right(DateString, 4) & "     ora: " & Left(TimeString, 5)
        Call AggiungiRiga(Txt, Riga)
        Call AggiungiRiga(Txt, "File dati: " & FI)
        Call AggiungiRiga(Txt, "")
        Call AggiungiRiga(Txt, "")
        Call AggiungiRiga(Txt, Intest)
        Call AggiungiRiga(Txt, "")
        Call AggiungiRiga(Txt, "")
        Call AggiungiRiga(Txt, "")

    End Sub

    ''' <summary>
    ''' Writes the material table: a header whose units follow SistInt, then one row per material
    ''' from 1 to MatZ. E and G are scaled for display and Poisson's ratio is printed as stored.
    ''' With SistInt the moduli are divided by 1000, otherwise by 10; for example, Emat(i) =
    ''' 30000000 prints as 30000 in SI and 3000000 otherwise. With MatZ = 0 only the blank lines and
    ''' header are written.
    ''' </summary>
    Public Sub OutputMateriali(ByRef Txt As Definizioni.Testo, ByVal SistInt As Boolean, ByVal MatZ As Integer, ByRef Emat() As Double, ByRef Gmat() As Double, ByRef NiMat() As Double)

        Dim i As Short
        Dim E0 As Double, G0 As Double
        Dim Riga, FN6, FN13, FN8 As String

        Call AggiungiRiga(Txt, "")
        Call AggiungiRiga(Txt, "")
        Call AggiungiRiga(Txt, "")
        If SistInt Then
            Call AggiungiRiga(Txt, "Materiale" & "      Modulo E [N/mm2]    Modulo G [N/mm2]    Coeff. di Poisson ni")
        Else
            Call AggiungiRiga(Txt, "Materiale" & "      Modulo E [kg/cm2]   Modulo G [kg/cm2]   Coeff. di Poisson ni")
        End If
        ' The mask widths keep the number columns under the header labels.
        FN6 = "   ##          "
        FN8 = "   ########         "
        FN13 = "      ######.##     "

        For i = 1 To MatZ
            '
            ' Materiali
            '
            If SistInt Then
                E0 = Emat(i) / 1000.0
                G0 = Gmat(i) / 1000.0
            Else
                E0 = Emat(i) / 10.0
                G0 = Gmat(i) / 10.0
            End If
            Riga = Funzioni.NumFormat(FN6, i) +
                Funzioni.NumFormat(FN8, E0) +
                Funzioni.NumFormat(FN8, G0) +
                Funzioni.NumFormat(FN13, NiMat(i))
            Call AggiungiRiga(Txt, Riga)
        Next i

    End Sub

    ''' <summary>
    ''' Writes E, and G only when DefTag is set, using the same divisors as OutputMateriali (1000
    ''' with SistInt, 10 otherwise) and the matching unit label. CStr prints the value unformatted,
    ''' so digits and decimal separator follow the current culture rather than a fixed mask.
    ''' </summary>
    Public Sub OutputModElast(ByRef Txt As Definizioni.Testo, ByVal SistInt As Boolean, ByVal DefTag As Boolean, ByVal E As Double, ByVal G As Double)

        Dim E0, G0 As Double

        If SistInt Then
            E0 = E / 1000.0
            G0 = G / 1000.0
        Else
            E0 = E / 10.0
            G0 = G / 10.0
        End If
        Call AggiungiRiga(Txt, "")
        Call AggiungiRiga(Txt, "")
        Call AggiungiRiga(Txt, "")
        If SistInt Then
            Call AggiungiRiga(Txt, "Modulo di elasticita' normale =     " & CStr(E0) & " N/mm2")
        Else
            Call AggiungiRiga(Txt, "Modulo di elasticita' normale =     " & CStr(E0) & " kg/cm2")
        End If
        If DefTag Then
            If SistInt Then
                Call AggiungiRiga(Txt, "Modulo di elasticita' tangenziale = " & CStr(G0) & " N/mm2")
            Else
                Call AggiungiRiga(Txt, "Modulo di elasticita' tangenziale = " & CStr(G0) & " kg/cm2")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Prints storey stiffness for NG storeys from the force at each level, Forza(j), and the
    ''' displacement R(j). The displacement is scaled by 1000 for the mm column and drift is the
    ''' difference from the level below. Stiffness is shear divided by drift. Arrays are 1-based and
    ''' NG must be at least 1. For example, NG = 2, Forza = 10, 20 and R = 0.001, 0.003 give shears
    ''' 30, 20, drifts 1, 2 and stiffness 30, 10.
    ''' </summary>
    Public Sub OutputRigidezze(ByRef Txt As Definizioni.Testo, ByVal NG As Integer, ByVal Forza() As Double, ByVal R() As Double)

        Dim Riga As String
        Dim j As Integer
        Dim Rig() As Double
        Dim Taglio(NG) As Double
        Dim SpoAss(NG) As Double
        Dim SpoRel(NG) As Double
        ReDim Rig(NG)

        For j = 1 To NG
            SpoAss(j) = R(j) * 1000.0
        Next j
        ' Shear accumulates from the top storey down, so each level includes every force above it.
        Taglio(NG) = Forza(NG)
        For j = NG - 1 To 1 Step -1
            Taglio(j) = Forza(j) + Taglio(j + 1)
        Next j
        ' The first storey has no level below, so its drift equals its absolute displacement.
        SpoRel(1) = SpoAss(1)
        For j = 2 To NG
            SpoRel(j) = SpoAss(j) - SpoAss(j - 1)
        Next j
        For j = 1 To NG
            ' A drift within 1e-10 would divide by almost zero, so 1e9 is stored in place of a
            ' computed stiffness.
            If Math.Abs(SpoRel(j)) > 0.0000000001 Then
                Rig(j) = Taglio(j) / SpoRel(j)
            Else
                Rig(j) = 1000000000.0
            End If
        Next j

        Call AggiungiRiga(Txt, "")
        Call AggiungiRiga(Txt, "Rigidezza del telaio a ciascun piano")
        Call AggiungiRiga(Txt, "")
        Call AggiungiRiga(Txt, "inter     forza      taglio    spo.ass.    spo.rel.     rigidezza")
        Call AggiungiRiga(Txt, "piano      (kN)       (kN)       (mm)        (mm)        (kN/mm)")
        ' Rows go from the top storey to the bottom, like the other tables.
        For j = NG To 1 Step -1
            Riga = Funzioni.NumFormat("###    ", j)
            Riga = Riga & Funzioni.NumFormat("#####.##    ", Forza(j))
            Riga = Riga & Funzioni.NumFormat("#####.##   ", Taglio(j))
            Riga = Riga & Funzioni.NumFormat("####.####   ", SpoAss(j))
            Riga = Riga & Funzioni.NumFormat("####.####", SpoRel(j))
            ' Values of 1e6 or more, including the 1e9 set for zero drift, print as "+++++++". A
            ' negative drift gives a negative stiffness, which is printed.
            If Rig(j) < 1000000.0 Then
                Call AggiungiRiga(Txt, Riga & Funzioni.NumFormat("   ######.####", Rig(j)))
            Else
                Call AggiungiRiga(Txt, Riga & "       +++++++")
            End If
        Next j

    End Sub

    ''' <summary>
    ''' Lists the horizontal displacement of each level from KZ down to 1, scaled by 1000 for mm.
    ''' With OutRel a second column shows SpRe as given, since it is not computed here; otherwise
    ''' only SpAs is shown. Arrays are 1-based.
    ''' </summary>
    Public Sub OutputSpoOriz(ByRef Txt As Definizioni.Testo, ByVal OutRel As Boolean, ByVal KZ As Integer, ByRef SpAs() As Double, ByRef SpRe() As Double)

        Dim Riga As String
        Dim j As Integer

        Call AggiungiRiga(Txt, "")
        Call AggiungiRiga(Txt, "")
        Call AggiungiRiga(Txt, "SPOSTAMENTO ORIZZONTALE DEI TRAVERSI")
        Call AggiungiRiga(Txt, "")
        If OutRel Then
            Call AggiungiRiga(Txt, " traverso      spostamento      spostamento")
            Call AggiungiRiga(Txt, "              assoluto (mm)    relativo (mm)")
            Call AggiungiRiga(Txt, "")
            For j = KZ To 1 Step -1
                Riga = Funzioni.NumFormat("   ##          ", j)
                Riga = Riga & Funzioni.NumFormat("####.###         ", SpAs(j) * 1000.0)
                Call AggiungiRiga(Txt, Riga & Funzioni.NumFormat("####.###", SpRe(j) * 1000.0))
            Next j
        Else
            Call AggiungiRiga(Txt, " traverso      spostamento")
            Call AggiungiRiga(Txt, "                   (mm)")
            Call AggiungiRiga(Txt, "")
            For j = KZ To 1 Step -1
                Riga = Funzioni.NumFormat("   ##          ", j)
                Call AggiungiRiga(Txt, Riga & Funzioni.NumFormat("####.###         ", SpAs(j) * 1000.0))
            Next j
        End If

    End Sub

    ''' <summary>
    ''' Writes the section table: index, shape code FS, dimensions, area, an optional ZAT column
    ''' when DefTag is set, inertia and material number. Every argument is ByRef, but none is
    ''' modified. The number of decimals is chosen once for the whole table from the largest
    ''' inertia.
    ''' </summary>
    Public Sub OutputTabSez(ByRef Txt As Definizioni.Testo, ByRef DefTag As Boolean, ByRef LZ As Integer, ByRef FS() As String, ByRef ZB() As Double, ByRef ZH() As Double, ByRef ZA() As Double, ByRef ZAT() As Double, ByRef ZI() As Double, ByRef Zsigla() As String, ByRef Zmat() As Integer)

        Dim Riga, FmtA, FmtI As String
        Dim l As Integer
        Dim Imax As Double = 0

        ' Imax starts at 0, so with LZ = 0 or no positive inertia the small-value masks are
        ' chosen.
        For l = 1 To LZ
            If ZI(l) > Imax Then Imax = ZI(l)
        Next l
        ' Above 0.0005, three digits before the point are enough. Otherwise more decimals keep
        ' small inertias visible; for example, Imax = 0.0003 uses " ##.########" with eight
        ' decimals.
        If Imax > 0.0005 Then
            FmtA = " ###.####"
            FmtI = " ###.######"
        Else
            FmtA = " ##.#####"
            FmtI = " ##.########"
        End If

        Call AggiungiRiga(Txt, "")
        Call AggiungiRiga(Txt, "")
        Call AggiungiRiga(Txt, "")
        Call AggiungiRiga(Txt, "TABELLA DEI TIPI DI SEZIONE")
        Call AggiungiRiga(Txt, "")
        ' The header adds the A/Chi column only under DefTag, matching the optional ZAT value in
        ' each row.
        Riga = "                   b     h     area "
        If DefTag Then Riga &= "   A/Chi "
        Call AggiungiRiga(Txt, Riga & "   inerzia materiale")
        Riga = "sezione  forma     m     m      m2  "
        If DefTag Then Riga &= "     m2  "
        Call AggiungiRiga(Txt, Riga & "      m4   ")
        Call AggiungiRiga(Txt, "")

        For l = 1 To LZ
            Riga = Funzioni.NumFormat(" ###   ", l)
            Riga = Riga & "    " & FS(l) & "   "
            ' OutputBhSigla is given the shape, b, h and Zsigla, and its text fills the b and h
            ' columns.
            Riga &= OutputBhSigla(FS(l), ZB(l), ZH(l), Zsigla(l))
            Riga &= Funzioni.NumFormat(FmtA, ZA(l))
            If DefTag Then Riga &= Funzioni.NumFormat(FmtA, ZAT(l))
            Riga &= Funzioni.NumFormat(FmtI, ZI(l))
            Call AggiungiRiga(Txt, Riga & Funzioni.NumFormat("      ##    ", Zmat(l)))
        Next l

    End Sub

End Module
