' Computes a load multiplier for bars by checking both ends of each bar against their resistance.
' At each end, the increment of moment, shear and axial force is divided by the margin still left
' before the resistance is reached. The largest of these ratios sets the multiplier. MoltF_AstePO
' runs over the bars, MoltF_SezPO gives the three ratios for one end, and MoltF_AstePO_ChkMax
' keeps the running maximum and the code of the action that governs. The other routines build
' fixed-width text rows with AggiungiRiga: section labels, CQC coefficients, resistance domains,
' and internal-force tables per load condition or per step of each TelG.PO entry.
Option Strict Off
Option Explicit On

Partial Module ProCom

#Region "Programmi di comodo"
#Region "Metodo del massimo rapporto sollecitazioni per aste a plasticità concentrata"

    ''' <summary>
    ''' RisPr holds the forces already reached and RisF the increments per unit of load parameter,
    ''' both indexed by bar. The result MoltF is the reciprocal of the largest ratio over all bars
    ''' and both ends. TipoR gives the governing action: 1 for moment, 2 for shear, and 3 or 4 for
    ''' axial force.
    ''' </summary>
    Public Sub MoltF_AstePO(ByVal JZ As Int16, _
                            ByVal Res1() As Resistenza, ByVal Res2() As Resistenza, _
                            ByVal RisPr As RisultatiGen, ByVal RisF As RisultatiGen, _
                            ByVal Stato As StatoTelGen, ByRef MoltF As Double, _
                            ByRef TipoR As Int16, ByRef RhoM(,) As Double, _
                            ByRef RhoV(,) As Double, ByRef RhoN(,) As Double)

        ' Rows 1..JZ are bars and columns 1 and 2 are the two ends, so row 0 and column 0 stay
        ' unused. ReDim zeroes every element, and that zero is the ratio left in place when a
        ' check does not write one.
        ReDim RhoM(JZ, 2), RhoV(JZ, 2), RhoN(JZ, 2)

        Dim Cer, CrV, Snr As Boolean
        Dim Ji As Int16
        Dim Rapp, RhoMax As Double

        ' Starting at 0 means only positive ratios can govern; if none is positive, TipoR stays 0.
        RhoMax = 0 : TipoR = 0

        For Ji = 1 To JZ

            'Si fanno diverse verifiche per ogni sezione
            'Verifica all'estremo 1
            Cer = If(Stato.Cer1(Ji) < 0, False, True)
            CrV = If(Stato.CrV1(Ji) < 0, False, True)
            Snr = If(Stato.Snr1(Ji) < 0, False, True)
            ' A non-negative value in the Stato arrays makes the matching flag True, and
            ' MoltF_SezPO then sets that action's ratio to 0 at this end, so the action drops out.
            Call MoltF_SezPO(RisPr.M1(Ji), RisPr.V1(Ji), RisPr.N1(Ji), RisF.M1(Ji), _
                             RisF.V1(Ji), RisF.N1(Ji), Res1(Ji), Cer, CrV, Snr, _
                             RhoM(Ji, 1), RhoV(Ji, 1), RhoN(Ji, 1))

            ' NuN/NRdN only decides between TipoR 3 and 4 when axial force governs. For example,
            ' NuN=80 and NRdN=100 give 0.8, below 1, so TipoR 4; a zero NRdN gives 1 and so TipoR
            ' 3.
            Rapp = If(Res1(Ji).NRdN <> 0, Res1(Ji).NuN / Res1(Ji).NRdN, 1)
            Call MoltF_AstePO_ChkMax(RhoM(Ji, 1), RhoV(Ji, 1), RhoN(Ji, 1), Rapp, RhoMax, TipoR)

            Cer = If(Stato.Cer2(Ji) < 0, False, True)
            CrV = If(Stato.CrV2(Ji) < 0, False, True)
            Snr = If(Stato.Snr2(Ji) < 0, False, True)
            Call MoltF_SezPO(RisPr.M2(Ji), RisPr.V2(Ji), RisPr.N2(Ji), RisF.M2(Ji), _
                             RisF.V2(Ji), RisF.N2(Ji), Res2(Ji), Cer, CrV, Snr, _
                             RhoM(Ji, 2), RhoV(Ji, 2), RhoN(Ji, 2))

            Rapp = If(Res2(Ji).NRdN <> 0, Res2(Ji).NuN / Res2(Ji).NRdN, 1)
            Call MoltF_AstePO_ChkMax(RhoM(Ji, 2), RhoV(Ji, 2), RhoN(Ji, 2), Rapp, RhoMax, TipoR)

        Next Ji

        ' Example: a largest ratio of 0.25 gives MoltF=4. If every ratio stayed 0, Double division
        ' gives +Infinity, not an exception.
        MoltF = 1 / RhoMax

    End Sub

    ''' <summary>
    ''' The comparisons are strict and made in the order moment, shear, axial, so on a tie the
    ''' earlier action, or the earlier end and bar, keeps TipoR. Example: with RhoMax=0.1 and ratios
    ''' 0.3, 0.3, 0.2, RhoMax becomes 0.3 and TipoR 1.
    ''' </summary>
    Private Sub MoltF_AstePO_ChkMax(ByVal RhoM As Double, ByVal RhoV As Double, ByVal RhoN As Double, _
                                   ByVal RappN As Double, ByRef RhoMax As Double, ByRef TipoR As Int16)

        If RhoM > RhoMax Then RhoMax = RhoM : TipoR = 1
        If RhoV > RhoMax Then RhoMax = RhoV : TipoR = 2
        ' Everything after the first Then belongs to the outer If, so TipoR 3 or 4 is set only
        ' when RhoN has just become the maximum.
        If RhoN > RhoMax Then RhoMax = RhoN : If RappN < 1 Then TipoR = 4 Else TipoR = 3

    End Sub

    ''' <summary>
    ''' Each ratio is increment / (limit in the direction of the increment minus current value): the
    ''' share of the remaining margin used by one unit of load parameter. Example: M1=50, MRdP=150,
    ''' DM=10 give RhoM=10/100=0.1, so the parameter could grow tenfold before this moment limit.
    ''' </summary>
    Public Sub MoltF_SezPO(ByVal M1 As Double, ByVal V1 As Double, ByVal N1 As Double, _
                           ByVal DM As Double, ByVal DV As Double, ByVal DN As Double, _
                           ByVal Res As Resistenza, ByVal Cer As Boolean, ByVal CrV As Boolean, _
                           ByVal Snr As Boolean, ByRef RhoM As Double, ByRef RhoV As Double, _
                           ByRef RhoN As Double)

        'DM, DV, DN sono gli incrementi in parametro di carico dovuti alle azioni

        If Cer Or
           Not Res.ChkM Or
           DM = 0 Then
            RhoM = 0
        Else
            ' MdaN=0 uses fixed moment limits, -MRdN below and MRdP above. For other MdaN values
            ' than 0 and 1, RhoM keeps what was passed in, which from MoltF_AstePO is the 0 set by
            ' ReDim.
            If Res.MdaN = 0 Then
                If M1 > -Res.MRdN And M1 < Res.MRdP Then
                    ' Negative example: M1=-20, DM=-5, MRdN=100 give RM=-100 and
                    ' RhoM=-5/(-80)=0.0625, so the ratio stays positive whichever way the moment
                    ' grows.
                    Dim RM As Double = If(DM > 0, Res.MRdP, -Res.MRdN)
                    RhoM = DM / (RM - M1)
                Else
                    ' When the current moment is already on or outside the limits, the huge value
                    ' guarantees this end governs. The message box then shows and Stop breaks
                    ' execution.
                    RhoM = 999999999
                    MsgBox("Esecuzione interrotta da Sub MoltF_SezPO, flessione: controllare " _
                            & "resistenza per soli carichi verticali o contattare autore programma", _
                            MsgBoxStyle.Exclamation, "Sub MoltF_SezPO")
                    Stop
                End If
            ElseIf Res.MdaN = 1 Then
                ' MdaN=1 builds a closed M-N polygon from DatiMN: row 0 holds N, row 1 holds M,
                ' and DatiMN(0,0) is the number of points n. The polygon has 2n-1 entries. The
                ' points are mirrored with M negated, and the last entry repeats the first.
                ' Example: n=4 gives JLimit=6 and indices 0..6, where entries 0 and 6 are both the
                ' first point.
                Dim JLimit As Int32 = 2 * (Res.DatiMN(0, 0) - 1)
                Dim Mv(0 To JLimit) As Single
                Dim Nv(0 To JLimit) As Single
                Mv(0) = Res.DatiMN(1, 1)
                Nv(0) = Res.DatiMN(0, 1)
                Mv(JLimit) = Mv(0)
                Nv(JLimit) = Nv(0)
                Dim I As Int16

                For I = 1 To Res.DatiMN(0, 0) - 1
                    Mv(I) = Res.DatiMN(1, I + 1)
                    Nv(I) = Res.DatiMN(0, I + 1)
                    Mv(JLimit - I) = -Mv(I)
                    Nv(JLimit - I) = Nv(I)
                Next I

                Dim MoltMax, MoltMin As Single
                ' The polygon, the current point (M1,N1) and the increment direction (DM,DN) go to
                ' IntersecaDominioMN with RhoM as the last argument. The MoltMin and MoltMax it
                ' fills are not used here.
                Call IntersecaDominioMN(JLimit, Mv, Nv, M1, N1, DM, DN, MoltMin, MoltMax, RhoM)
            End If
        End If

        ' Shear uses one symmetric limit VRd, so the test on the absolute value covers both signs.
        If CrV Or
           Not Res.ChkV Or
           DV = 0 Then
            RhoV = 0
        Else
            If Math.Abs(V1) >= Res.VRd Then
                RhoV = 999999999
                MsgBox("Esecuzione interrotta da Sub MoltF_SezPO, taglio: contattare " _
                        & "autore programma", _
                        MsgBoxStyle.Exclamation, "Sub MoltF_SezPO")
                Stop
            Else
                ' Example: V1=-30, DV=-6, VRd=120 give RV=-120 and RhoV=-6/(-90), about 0.067.
                Dim RV As Double = If(DV > 0, Res.VRd, -Res.VRd)
                RhoV = DV / (RV - V1)
            End If
        End If

        ' NRdP is the positive axial limit and NRdN the size of the negative one. A current N1
        ' exactly equal to a limit passes this test.
        If Snr Or Not Res.ChkN Or DN = 0 Then
            RhoN = 0
        Else
            If N1 > Res.NRdP Or N1 < -Res.NRdN Then
                RhoN = 999999999
                MsgBox("Esecuzione interrotta da Sub MoltF_SezPO, sforzo normale: contattare " _
                        & "autore programma", _
                        MsgBoxStyle.Exclamation, "Sub MoltF_SezPO")
                Stop
            Else
                ' Example: N1=200, DN=40, NRdP=1000 give RhoN=40/800=0.05.
                Dim RN As Double = If(DN > 0, Res.NRdP, -Res.NRdN)
                RhoN = DN / (RN - N1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a 12-character section label. A section of type "R" gives its two dimensions instead.
    ''' Otherwise the label is centered when shorter and cut to its first 12 characters when longer,
    ''' and an empty label gives dashes.
    ''' </summary>
    Public Function OutputBhSigla(ByVal FS As String, ByVal ZB As Double, _
                                  ByVal ZH As Double, ByVal Zsigla As String) As String
        'produce string [ZB--ZH-----Sigla] delle sezioni

        If FS = "R" Then 'rettangolare, output dimensioni b e h
            Return NumFormat(" ##.## ", ZB) & NumFormat("##.##", ZH)
        End If

        Dim J1, J2 As Int16
        J1 = Len(Zsigla)
        If J1 = 0 Then Return "  ----  ----"

        If J1 < 12 Then
            ' Example: a 5-character label gives J2=Int(7/2)+1=4 leading spaces and 12-5-4=3
            ' trailing ones, 12 in all.
            J2 = CInt(Int((12 - J1) / 2) + 1)
            Return Space(J2) & Zsigla & Space(12 - J1 - J2)
        Else
            Return Left(Zsigla, 12)
        End If

    End Function

    Public Sub OutputCoeffCQC(ByRef Txt As Testo, ByVal nMod As Integer, _
                              ByVal Omega() As Double, ByVal zita As Double, _
                              ByVal Rgrec(,) As Double)

        'Scrittura nel file Log dei coefficienti della CQC

        'inserimento in log dati CQC
        AggiungiRiga(Txt, "Sovrapposizione modale effettuata col metodo CQC")
        AggiungiRiga(Txt, "")
        ' zita is a fraction, so 0.05 prints as 5.00 %.
        AggiungiRiga(Txt, NumFormat("smorzamento  = ###.## %", zita * 100))

        Dim Ja, J1, J2 As Int16
        Dim stringa As String
        stringa = "omega =       "
        For Ja = 1 To nMod
            stringa = stringa & NumFormat("####.##", Omega(Ja))
        Next Ja
        AggiungiRiga(Txt, stringa)

        ' Writes the nMod x nMod matrix Rgrec from index 1, one row per mode. Only the first row
        ' carries the label; the 14 spaces on later rows line them up under it.
        For J1 = 1 To nMod
            If J1 = 1 Then stringa = "coefficienti =" Else stringa = "              "
            For J2 = 1 To nMod
                stringa = stringa & NumFormat("###.###", Rgrec(J1, J2))
            Next J2
            AggiungiRiga(Txt, stringa)

        Next J1

    End Sub

    ''' <summary>
    ''' Writes one row per domain, starting from index 1. The row holds the domain number, then
    ''' TipoDom padded or cut to 6 characters, then columns filled according to TipoDom. A type not
    ''' listed below leaves only those two fields.
    ''' </summary>
    Public Sub OutputDomini(ByRef Txt As Testo, ByVal nDom As Integer, _
                            ByVal DatiR() As DatiResistenza)

        'Produce il file di testo in formato clipboard per i domini di resistenza

        Dim Ja, J3 As Int16
        Dim J1 As Int16
        Dim Stringa As String = ""

        AggiungiRiga(Txt, "")
        AggiungiRiga(Txt, "")
        AggiungiRiga(Txt, "DOMINI DI RESISTENZA E CAPACITA'")
        AggiungiRiga(Txt, "")
        AggiungiRiga(Txt, "dominio tipo    MRd-    MRd+     VRd  rCorU-  " _
                & "rCorU+    NRd+    Nu+     NRd-    Nu-     altri dati")
        AggiungiRiga(Txt, "               (kNm)   (kNm)    (kN)                    " _
                & "(kN)    (kN)    (kN)    (kN)")
        AggiungiRiga(Txt, "")
        For Ja = 1 To nDom
            Stringa = NumFormat("###     ", Ja) & Left(DatiR(Ja).TipoDom & "      ", 6)
            Select Case DatiR(Ja).TipoDom
                ' For MV, Dati(0..2) are MRd-, MRd+, VRd and Dati(3..4) the two rCorU values. A
                ' zero prints as inf, and all four axial columns are inf.
                Case "MV"
                    Stringa &= OutputDval_inf("####.#  ", DatiR(Ja).Dati(0)) & _
                               OutputDval_inf("####.#  ", DatiR(Ja).Dati(1)) & _
                               OutputDval_inf("####.#  ", DatiR(Ja).Dati(2))
                    Stringa &= OutputDval_inf("#.####  ", DatiR(Ja).Dati(3)) & _
                               OutputDval_inf("#.####  ", DatiR(Ja).Dati(4))
                    Stringa &= "   inf     inf     inf     inf  "
                Case "MNV1"
                    ' For MNV1, Dati(0) is the number J3 of triples that start at Dati(1). VRd
                    ' sits just after the last triple, at 3*J3+1. NRd+ is the first value of the
                    ' first triple and NRd- the first value of the last one. Example: J3=2 gives
                    ' triples at 1..3 and 4..6, VRd at 7, and NRd- at 4.
                    J3 = CInt(DatiR(Ja).Dati(0))
                    Stringa &= "   var     var  " & OutputDval_inf("####.#  ", DatiR(Ja).Dati(3 * J3 + 1)) & _
                               "   var     var  "
                    Stringa &= NumFormat("######  ", DatiR(Ja).Dati(1)) & _
                               "        " & _
                               NumFormat("######  ", DatiR(Ja).Dati(3 * J3 - 2)) & _
                               "        " & NumFormat("####  ", J3)
                    For J1 = 1 To J3
                        Stringa &= NumFormat("######  ", DatiR(Ja).Dati(3 * J1 - 2)) & _
                                   NumFormat("####.#  ", DatiR(Ja).Dati(3 * J1 - 1)) & _
                                   NumFormat("#.####  ", DatiR(Ja).Dati(3 * J1))
                    Next J1                     'ha 3*J3+2 valori nella parte variante
                Case "N1"                       'e 2 valori nella parte costante
                    Stringa &= "   inf     inf     inf                  "

                    ' For N1, Dati(0) and Dati(1) fill NRd+ and NRd-, while the Nu columns show
                    ' ===.
                    Stringa &= NumFormat("####.#  ", DatiR(Ja).Dati(0)) & _
                               "   ===  " & _
                               NumFormat("####.#  ", DatiR(Ja).Dati(1)) & _
                               "   ===  "

                Case "N2"
                    Stringa &= "   inf     inf     inf                  "

                    ' For N2, Dati(0..3) fill NRd+, Nu+, NRd- and Nu- in that order.
                    Stringa &= NumFormat("####.#  ", DatiR(Ja).Dati(0)) & _
                               NumFormat("####.#  ", DatiR(Ja).Dati(1))

                    Stringa &= NumFormat("####.#  ", DatiR(Ja).Dati(2)) & _
                               NumFormat("####.#  ", DatiR(Ja).Dati(3))

            End Select
            AggiungiRiga(Txt, Stringa)
        Next Ja

    End Sub

    ''' <summary>
    ''' A zero value stands for no limit and prints as inf. The string is 8 characters wide, the
    ''' same width as the "####.#  " fields beside it.
    ''' </summary>
    Private Function OutputDval_inf(ByVal F As String, ByVal V1 As Double) As String
        '--------------------------------------------------------------
        'appoggio per stampa valori o infinito
        '--------------------------------------------------------------
        Return If(V1 = 0, "   inf  ", NumFormat(F, V1))
    End Function

    ''' <summary>
    ''' For every bar whose section SezioneNulla does not report as null, writes six rows, M1, M2,
    ''' V1, V2, N1 and N2. Each row has one value per load condition 1..nCar. Tel=0 blanks the frame
    ''' column both in the header and in the rows.
    ''' </summary>
    Public Sub OutputExcel_Aste(ByRef Txt As Testo, ByVal Intest As Boolean, _
                                ByVal Tel As Int16, ByVal TelG As TelaioGen, _
                                ByVal SezCorr As Sezioni)

        Dim J1, J2, Jest1, Jest2, Jsez As Int16
        Dim stringa, stringaM1, stringaM2, stringaV1, stringaV2, stringaN1, stringaN2 As String

        'STAMPA TABELLA EXCEL FORZE INTERNE

        If Intest Then
            If Tel = 0 Then
                stringa = "            "
            Else
                stringa = "      Telaio"
            End If

            stringa = stringa & "        Asta      Estr.1      Estr.2            "
            For J2 = 1 To TelG.nCar
                stringa = stringa & NumFormat("  CondCar ##", J2)
            Next J2
            AggiungiRiga(Txt, stringa)
        End If

        For J1 = 1 To TelG.Aste
            Jest1 = TelG.Estr(J1, 1)
            Jest2 = TelG.Estr(J1, 2)
            Jsez = TelG.NT(J1)
            If Not SezioneNulla(Jsez, SezCorr.A, SezCorr.I) Then
                If Tel = 0 Then
                    stringa = "            "
                Else
                    stringa = NumFormat("         ###", Tel)
                End If

                ' The six row prefixes differ only in their final tag, which is placed after the
                ' second end node.
                stringaM1 = stringa & NumFormat("         ###", J1) & _
                            NumFormat("         ###", Jest1) & _
                            NumFormat("         ###          M1", Jest2)
                stringaM2 = stringa & NumFormat("         ###", J1) & _
                            NumFormat("         ###", Jest1) & _
                            NumFormat("         ###          M2", Jest2)
                stringaV1 = stringa & NumFormat("         ###", J1) & _
                            NumFormat("         ###", Jest1) & _
                            NumFormat("         ###          V1", Jest2)
                stringaV2 = stringa & NumFormat("         ###", J1) & _
                            NumFormat("         ###", Jest1) & _
                            NumFormat("         ###          V2", Jest2)
                stringaN1 = stringa & NumFormat("         ###", J1) & _
                            NumFormat("         ###", Jest1) & _
                            NumFormat("         ###          N1", Jest2)
                stringaN2 = stringa & NumFormat("         ###", J1) & _
                            NumFormat("         ###", Jest1) & _
                            NumFormat("         ###          N2", Jest2)

                For J2 = 1 To TelG.nCar
                    stringaM1 = stringaM1 & NumFormat("  ######.###", TelG.Ris(J2).M1(J1))
                    stringaM2 = stringaM2 & NumFormat("  ######.###", TelG.Ris(J2).M2(J1))
                    stringaV1 = stringaV1 & NumFormat("  ######.###", TelG.Ris(J2).V1(J1))
                    stringaV2 = stringaV2 & NumFormat("  ######.###", TelG.Ris(J2).V2(J1))
                    stringaN1 = stringaN1 & NumFormat("  ######.###", TelG.Ris(J2).N1(J1))
                    stringaN2 = stringaN2 & NumFormat("  ######.###", TelG.Ris(J2).N2(J1))
                Next J2

                AggiungiRiga(Txt, stringaM1)
                AggiungiRiga(Txt, stringaM2)
                AggiungiRiga(Txt, stringaV1)
                AggiungiRiga(Txt, stringaV2)
                AggiungiRiga(Txt, stringaN1)
                AggiungiRiga(Txt, stringaN2)

            End If
        Next J1

    End Sub

    ''' <summary>
    ''' Txt holds one Testo per TelG.PO entry, starting from index 1. Each one gets a table whose
    ''' columns are the steps 0..JcJZ of that entry. For every non-null bar, nine rows are written:
    ''' the six forces, the two end rotations and a dpl row.
    ''' </summary>
    Public Sub OutputExcel_AstePO(ByRef Txt As Testo(), ByVal Intest As Boolean,
                                  ByVal Tel As Int16, ByVal TelG As TelaioGen,
                                  ByVal SezCorr As Sezioni)

        Dim J1, J2, J3, Jest1, Jest2, Jsez, JcJZ As Int16

        'STAMPA TABELLA EXCEL FORZE INTERNE

        For J1 = 1 To TelG.nPO
            ' JcJZ, the last step printed, comes from PO(J1).Dt through LimitiVet, so each entry
            ' can have its own number of columns.
            LimitiVet(TelG.PO(J1).Dt, JcJZ)

            Dim stringa As String
            Dim stringaM1, stringaM2, stringaV1 As String
            Dim stringaV2, stringaN1, stringaN2 As String
            Dim stringaFI1, stringaFI2 As String
            Dim stringadPl As String

            If Intest Then
                If Tel = 0 Then
                    stringa = "            "
                Else
                    stringa = "      Telaio"
                End If

                stringa = stringa & "        Asta      Estr.1      Estr.2            "
                For J3 = 0 To JcJZ
                    stringa = stringa & NumFormat("   Passo ###", J3)
                Next J3
                AggiungiRiga(Txt(J1), stringa)
            End If

            For J2 = 1 To TelG.Aste
                Jest1 = TelG.Estr(J2, 1)
                Jest2 = TelG.Estr(J2, 2)
                Jsez = TelG.NT(J2)
                If Not SezioneNulla(Jsez, SezCorr.A, SezCorr.I) Then
                    If Tel = 0 Then
                        stringa = "            "
                    Else
                        stringa = NumFormat("         ###", Tel)
                    End If

                    stringaM1 = stringa & NumFormat("         ###", J2) & NumFormat("         ###", Jest1) & NumFormat("         ###          M1", Jest2)
                    stringaM2 = stringa & NumFormat("         ###", J2) & NumFormat("         ###", Jest1) & NumFormat("         ###          M2", Jest2)
                    stringaV1 = stringa & NumFormat("         ###", J2) & NumFormat("         ###", Jest1) & NumFormat("         ###          V1", Jest2)
                    stringaV2 = stringa & NumFormat("         ###", J2) & NumFormat("         ###", Jest1) & NumFormat("         ###          V2", Jest2)
                    stringaN1 = stringa & NumFormat("         ###", J2) & NumFormat("         ###", Jest1) & NumFormat("         ###          N1", Jest2)
                    stringaN2 = stringa & NumFormat("         ###", J2) & NumFormat("         ###", Jest1) & NumFormat("         ###          N2", Jest2)
                    stringaFI1 = stringa & NumFormat("         ###", J2) & NumFormat("         ###", Jest1) & NumFormat("         ###        fpl1", Jest2)
                    stringaFI2 = stringa & NumFormat("         ###", J2) & NumFormat("         ###", Jest1) & NumFormat("         ###        fpl2", Jest2)
                    stringadPl = stringa & NumFormat("         ###", J2) & NumFormat("         ###", Jest1) & NumFormat("         ###         dpl", Jest2)

                    For J3 = 0 To JcJZ
                        stringaM1 = stringaM1 & NumFormat("  ######.###", TelG.PO(J1).Ris(J3).M1(J2))
                        stringaM2 = stringaM2 & NumFormat("  ######.###", TelG.PO(J1).Ris(J3).M2(J2))
                        stringaV1 = stringaV1 & NumFormat("  ######.###", TelG.PO(J1).Ris(J3).V1(J2))
                        stringaV2 = stringaV2 & NumFormat("  ######.###", TelG.PO(J1).Ris(J3).V2(J2))
                        stringaN1 = stringaN1 & NumFormat("  ######.###", TelG.PO(J1).Ris(J3).N1(J2))
                        stringaN2 = stringaN2 & NumFormat("  ######.###", TelG.PO(J1).Ris(J3).N2(J2))
                        ' Each end value is the bar-end rotation minus the rotation of the node at
                        ' that end, read from the same step.
                        stringaFI1 = stringaFI1 & NumFormat("  #####.####", TelG.PO(J1).Ris(J3).fi1(J2) - TelG.PO(J1).Ris(J3).rot(TelG.Estr(J2, 1)))
                        stringaFI2 = stringaFI2 & NumFormat("  #####.####", TelG.PO(J1).Ris(J3).fi2(J2) - TelG.PO(J1).Ris(J3).rot(TelG.Estr(J2, 2)))
                        ' The dpl row holds only --- placeholders, one per step.
                        stringadPl = stringadPl & "         ---"
                    Next J3

                    AggiungiRiga(Txt(J1), stringaM1)
                    AggiungiRiga(Txt(J1), stringaM2)
                    AggiungiRiga(Txt(J1), stringaV1)
                    AggiungiRiga(Txt(J1), stringaV2)
                    AggiungiRiga(Txt(J1), stringaN1)
                    AggiungiRiga(Txt(J1), stringaN2)
                    AggiungiRiga(Txt(J1), stringaFI1)
                    AggiungiRiga(Txt(J1), stringaFI2)
                    AggiungiRiga(Txt(J1), stringadPl)

                End If
            Next J2
        Next J1

    End Sub
#End Region
#End Region
End Module
