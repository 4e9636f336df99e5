' Tracks the state of a nonlinear frame analysis step by step. It assigns each element end a
' resistance domain from input data, then marks the step at which an end first exceeds its moment
' limit or its demand-to-capacity ratio. It computes member end forces and nodal unbalanced forces
' from a displacement vector, adding fixed-end forces for distributed and point loads. It also
' turns a pushover curve of base shear against displacement into a ground acceleration per point,
' by bilinearising the curve and scaling a spectral demand. AssegnaDomini must fill Res1 and Res2
' before AggiornaStatoPO reads them, and Stato.Passo is the step number each new hinge records.
Option Strict Off
Option Explicit On
Imports System.Math

Partial Module ProCom

    ''' <summary>
    ''' Compares each element's end moments M1 and M2 with the positive and negative resistances of
    ''' its two ends. A negative Cer1 or Cer2 entry means no hinge yet, and the first crossing
    ''' stores the current Stato.Passo there, so a formed hinge is never tested again or moved to a
    ''' later step. NewCer reports whether any hinge formed in this call.
    ''' </summary>
    Public Sub AggiornaStatoPO(ByVal JZ As Short, ByVal M1() As Double, ByVal M2() As Double, ByVal Res1() As Resistenza, ByVal Res2() As Resistenza, ByRef Stato As StatoTelGen, ByRef NewCer As Boolean)

        NewCer = False
        For J As Short = 1 To JZ
            'controllo parzializzazione+++++++++++++++++++++
            If Stato.Cer1(J) < 0 And Res1(J).ChkM Then
                If Res1(J).MdaN <> 0 Then Stop
                ' MRdN is held as a positive magnitude, so the negative limit is its opposite:
                ' with MRdN = 50, a moment of -60 forms the hinge. An end whose limit
                ' AssegnaDominio_estr set to 999999999 practically never yields on that side.
                If M1(J) > Res1(J).MRdP Or M1(J) < -Res1(J).MRdN Then
                    Stato.Cer1(J) = Stato.Passo
                    NewCer = True
                End If
            End If
            If Stato.Cer2(J) < 0 And Res2(J).ChkM Then
                If Res2(J).MdaN <> 0 Then Stop
                If M2(J) > Res2(J).MRdP Or M2(J) < -Res2(J).MRdN Then
                    Stato.Cer2(J) = Stato.Passo
                    NewCer = True
                End If
            End If
        Next J

    End Sub

    ''' <summary>
    ''' Does the same bookkeeping driven by demand-to-capacity ratios, with column 1 for the first
    ''' end and column 2 for the second. Bending (Cer) and axial (Snr) crossings raise NewCer, while
    ''' shear crossings (CrV) are recorded without raising it.
    ''' </summary>
    Public Sub AggiornaStatoPO_F(ByVal JZ As Short, ByVal RhoM(,) As Double, ByVal RhoV(,) As Double, ByVal RhoN(,) As Double, ByVal MoltF As Double, ByRef Stato As StatoTelGen, ByRef NewCer As Boolean)

        Dim J As Short
        ' The limit is 1/MoltF reduced by one part in ten million, so a ratio that lands on the
        ' limit with rounding still counts: MoltF = 1 gives 0.9999999, and MoltF = 2 gives
        ' 0.49999995.
        Dim RhoADim As Double = (1 / MoltF) * 0.9999999

        NewCer = False
        For J = 1 To JZ
            'controllo parzializzazione+++++++++++++++++++++
            If Stato.Cer1(J) < 0 And RhoM(J, 1) >= RhoADim Then
                Stato.Cer1(J) = Stato.Passo
                NewCer = True
            End If
            If Stato.CrV1(J) < 0 And RhoV(J, 1) >= RhoADim Then
                Stato.CrV1(J) = Stato.Passo
            End If
            If Stato.Snr1(J) < 0 And RhoN(J, 1) >= RhoADim Then
                Stato.Snr1(J) = Stato.Passo
                NewCer = True
            End If
            If Stato.Cer2(J) < 0 And RhoM(J, 2) >= RhoADim Then
                Stato.Cer2(J) = Stato.Passo
                NewCer = True
            End If
            If Stato.CrV2(J) < 0 And RhoV(J, 2) >= RhoADim Then
                Stato.CrV2(J) = Stato.Passo
            End If
            If Stato.Snr2(J) < 0 And RhoN(J, 2) >= RhoADim Then
                Stato.Snr2(J) = Stato.Passo
                NewCer = True
            End If
        Next J

    End Sub

    ''' <summary>
    ''' Both arrays are reallocated with Aste+1 slots, slot 0 unused, so earlier contents are
    ''' discarded. Dom(i,1) and Dom(i,2) pick the domain for each end of element i, and 0 means no
    ''' domain.
    ''' </summary>
    Public Sub AssegnaDomini(ByVal Aste As Short, ByVal Dom(,) As Integer, ByVal DatiR() As DatiResistenza, ByRef Res1() As Resistenza, ByRef Res2() As Resistenza)

        ReDim Res1(Aste)
        ReDim Res2(Aste)


        For i As Short = 1 To Aste
            AssegnaDominio_estr(Dom(i, 1), DatiR, Res1(i))
            AssegnaDominio_estr(Dom(i, 2), DatiR, Res2(i))
        Next i

    End Sub

    Private Sub AssegnaDominio_estr(ByVal Dom As Integer, ByVal DatiR() As DatiResistenza, ByRef Res As Resistenza)

        Dim k As Short
        Dim NM As Short

        If Dom = 0 Then  'pura torsione
            Res.ChkM = False
            Res.ChkN = False
            Res.ChkV = False
            Res.MdaN = 0
        Else
            ' An unmatched TipoDom leaves Res as it was. Each case sets which of the moment, axial
            ' and shear checks apply. MdaN is 0 for fixed moment limits and 1 for the
            ' axial-dependent table.
            Select Case DatiR(Dom).TipoDom
                Case Is = "MV"
                    Res.MRdN = DatiR(Dom).Dati(0)
                    Res.MRdP = DatiR(Dom).Dati(1)
                    Res.VRd = DatiR(Dom).Dati(2)
                    Res.RotCorUN = DatiR(Dom).Dati(3)
                    Res.RotCorUP = DatiR(Dom).Dati(4)
                    Res.ChkM = True
                    Res.ChkN = False
                    Res.ChkV = True
                    Res.MdaN = 0
                    ' A zero limit means no bending capacity on that side. 999999999 is large
                    ' enough that AggiornaStatoPO's comparisons practically never trip there, and
                    ' when both limits are zero ChkM is off, so the moment test is skipped
                    ' entirely.
                    If Res.MRdN = 0.0# And Res.MRdP = 0.0# Then
                        'Cerniere permanenti
                        Res.ChkM = False
                        Res.MRdN = 999999999
                        Res.MRdP = 999999999
                    ElseIf Res.MRdN = 0.0# Then
                        'incastro al positivo
                        Res.MRdN = 999999999
                    ElseIf Res.MRdP = 0.0# Then
                        'incastro al negativo
                        Res.MRdP = 999999999
                    End If
                    If Res.VRd = 0.0# Then
                        'cerniere senza taglio
                        Res.ChkV = False
                        Res.VRd = 999999999
                    End If

                Case Is = "MNV1"
                    ' Dati layout is the point count, then one triplet per point, then VRd.
                    ' Example: NM = 2 reads the triplets from Dati(1..3) and Dati(4..6) and VRd
                    ' from Dati(7). DatiMN(0, 0) keeps the count. The file gives N from tension to
                    ' compression; the points are stored reversed, N ascending as the checks read them.
                    NM = DatiR(Dom).Dati(0)
                    ReDim Res.DatiMN(1, NM), Res.RotCorU(NM)
                    Res.DatiMN(0, 0) = NM
                    For k = 1 To NM
                        Res.DatiMN(0, NM + 1 - k) = DatiR(Dom).Dati(3 * k - 2)
                        Res.DatiMN(1, NM + 1 - k) = DatiR(Dom).Dati(3 * k - 1)
                        Res.RotCorU(NM + 1 - k) = DatiR(Dom).Dati(3 * k)
                    Next k

                    Res.VRd = DatiR(Dom).Dati(3 * NM + 1)
                    Res.ChkM = True
                    Res.ChkN = False
                    Res.ChkV = True
                    Res.MdaN = 1

                ' N1 gives one pair of axial limits used for both NRd and Nu, while N2 gives them
                ' separately as NRdP, NuP, NRdN and NuN. Neither case sets MdaN, which keeps its
                ' earlier value.
                Case Is = "N1"
                    Res.NRdP = DatiR(Dom).Dati(0)
                    Res.NRdN = DatiR(Dom).Dati(1)
                    Res.NuN = Res.NRdN
                    Res.NuP = Res.NRdP
                    Res.ChkM = False
                    Res.ChkN = True
                    Res.ChkV = False

                Case Is = "N2"
                    Res.NRdP = DatiR(Dom).Dati(0)
                    Res.NuP = DatiR(Dom).Dati(1)
                    Res.NRdN = DatiR(Dom).Dati(2)
                    Res.NuN = DatiR(Dom).Dati(3)
                    Res.ChkM = False
                    Res.ChkN = True
                    Res.ChkV = False
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Computes fixed-end forces of a member under a uniform load given in global components. The
    ''' load is rotated into member axes, FX along and FY across: PY = 10 with SnAl = 1 and CsAl = 0
    ''' gives FX = 10 and FY = 0. The routine matching type TA then fills S, and an unlisted TA
    ''' leaves S unchanged.
    ''' </summary>
    Public Sub AzIncLocale(ByVal PX As Double, ByVal PY As Double, ByVal TA As String, ByVal B As Double, ByVal Ki As Double, ByVal TrRigSin As Double, ByVal TrRigDes As Double, ByVal KrMol1 As Double, ByVal KrMol2 As Double, ByVal EI As Double, ByVal Lun As Double, ByVal SnAl As Double, ByVal CsAl As Double, ByRef Ld(,) As Double, ByRef LdT(,) As Double, ByRef Kg(,) As Double, ByRef S(,) As Double)

        Dim Esito As Integer
        Dim Temp6x6(6, 6) As Double
        Dim FX As Double, FY As Double
        Dim m As Double
        Dim n As Double
        Dim TipCer As Short

        FX = PX * CsAl + PY * SnAl
        FY = PY * CsAl - PX * SnAl
        Select Case TA
            Case Is = "T"
                Call SlIncQunif(FY, FX, Lun, S)
            Case Is = "W", "WR"
                ' For types W and WR, the product LdT·Kg·Ld is formed first and passed on with Ki
                ' and B. In CarSoll, Ld is the matrix S1, LdT its transpose and Kg the matrix SC.
                Call ProdottoMat(LdT, Kg, Temp6x6, Esito)
                Call ProdottoMat(Temp6x6, Ld, Temp6x6, Esito)
                Call SlWnkQunif(FY, FX, Lun, Ki, B, Temp6x6, S)
            Case Is = "C1"
                Call SlCerQunif(1, FY, FX, Lun, S)
            Case Is = "C2"
                Call SlCerQunif(2, FY, FX, Lun, S)
            Case Is = "P"
                Call SlCerQunif(3, FY, FX, Lun, S)
            ' M1, M2 and M map to 1, 2 and 3 the same way C1, C2 and P do above, with the two end
            ' spring stiffnesses and EI added.
            Case Is = "M1", "M2", "M"
                If TA = "M1" Then
                    TipCer = 1
                ElseIf TA = "M2" Then
                    TipCer = 2
                Else
                    TipCer = 3
                End If
                Call SlMolQunif(TipCer, FY, FX, Lun, KrMol1, KrMol2, EI, S)
            Case Is = "TR"
                ' The end offsets are passed as fractions of the length: TrRigSin = 0.5 on Lun = 5
                ' gives m = 0.1.
                m = TrRigSin / Lun
                n = TrRigDes / Lun
                Call SlRigQunif(FY, FX, Lun, m, n, S)
        End Select

    End Sub

    ''' <summary>
    ''' Applies the same rotation to one concentrated load FX, FY with moment MZ at X0 along the
    ''' member. Only types T, C1, C2 and P are handled, and other types leave S unchanged. Unlike
    ''' AzIncLocale, the axial component is passed before the transverse one.
    ''' </summary>
    Public Sub AzIncLocaleF(ByVal FX As Double, ByVal FY As Double, ByVal MZ As Double, ByVal X0 As Double, ByVal TA As String, ByVal Lun As Double, ByVal SnAl As Double, ByVal CsAl As Double, ByRef Ld(,) As Double, ByRef LdT(,) As Double, ByRef Kg(,) As Double, ByRef S(,) As Double)

        Dim FX2, FY2 As Double
        Dim Temp6x6(6, 6) As Double

        FX2 = FX * CsAl + FY * SnAl
        FY2 = FY * CsAl - FX * SnAl
        Select Case TA
            Case Is = "T"
                Call SlIncFM(FX2, FY2, MZ, X0, Lun, S)
            Case Is = "C1"
                Call SlCerFM(1, FX2, FY2, MZ, X0, Lun, S)
            Case Is = "C2"
                Call SlCerFM(2, FX2, FY2, MZ, X0, Lun, S)
            Case Is = "P"
                Call SlCerFM(3, FX2, FY2, MZ, X0, Lun, S)
        End Select

    End Sub
    ''' <summary>
    ''' Turns a pushover curve (base shear Vb against displacement Dt, with Dt(0) as the start) into
    ''' a ground acceleration Ag(J) for each point. It bilinearises the curve up to J and scales the
    ''' spectral demand to the displacement reached. Ag is not reallocated, so the caller must size
    ''' it, while Vy, Dy and Mu are reallocated here. An unmatched MetVal leaves Ag untouched.
    ''' </summary>
    Sub CalcoloAg(ByVal MetVal As Integer, ByVal MetBil As Integer, ByVal Traversi As Integer,
             ByVal Vb() As Double, ByVal Dt() As Double,
             ByVal Trif As Double, ByVal VbRif As Double, ByVal DtRif As Double,
             ByVal Spettro As DatiSpettro,
             ByVal F() As Double, ByVal mas As Double(), ByRef Ag() As Double,
             ByRef Vy() As Double, ByRef Dy() As Double, ByRef Mu() As Double)

        Dim JZ As Short 'numero passi meno 1
        Dim J As Short 'contatore
        Dim Keq As Double
        Dim Kel As Double
        Dim Vp As Double
        Dim Area As Double
        Dim Bta As Double
        Dim Eta As Double
        Dim Sa As Double
        Dim Tb As Double
        Dim AgLim As Double


        Call LimitiVet(Dt, JZ)

        ReDim Vy(JZ), Dy(JZ), Mu(JZ)

        ' Takes the initial stiffness from the first curve segment; only the N1 method uses it.
        Kel = Vb(1) / (Dt(1) - Dt(0))


        ' For a tabulated spectrum, Tb is the period of its highest ordinate, and because of >= it
        ' is the last one among equal maxima. Otherwise the spectrum's own TC is used.
        If Spettro.TipoSpettro = 1 Then
            Sa = Spettro.Asp(1)
            AgLim = 0.0#
            For J = 1 To Spettro.nCop
                If Spettro.Asp(J) >= AgLim Then
                    Tb = Spettro.Tsp(J)
                    AgLim = Spettro.Asp(J)
                End If
            Next J
        Else
            Sa = Spettro.Alfa
            Tb = Spettro.TC
        End If

        Select Case MetVal
            Case CS
                Const G As Double = 9.81
                Dim A1() As Double
                Dim Msd As Double
                Dim mTmp As Double
                Dim m1 As Double
                Dim m2 As Double
                Dim H As Double

                'calcolo altezza complessiva pier
                H = 0
                ReDim A1(Traversi)
                ' A1 is the force-to-mass ratio per level, H = ΣmA1/A1(top) and m2 =
                ' ΣmA1/ΣmA1²·A1(top). Example: masses 1 and 1 with forces 1 and 2 give A1 = 1 and
                ' 2, H = 1.5 and m2 = 1.2.
                For J = 1 To Traversi
                    A1(J) = F(J) / mas(J)
                    mTmp += mas(J) * A1(J)
                    m1 += mas(J) * A1(J) ^ 2
                Next J
                H = mTmp / A1(Traversi)

                'massa riferita a gradi libertà spostamento over Traversi
                m2 = mTmp / m1 * A1(Traversi)

                Area = 0.0#
                'ciclo sui punti della curva di pushover
                For J = 1 To JZ
                    ' Accumulates the trapezoidal area under the curve from point 0 to J, which
                    ' the bilinearisation keeps equal.
                    Area = Area + (Vb(J) + Vb(J - 1)) * (Dt(J) - Dt(J - 1)) / 2
                    CalcoloAg_Bilin(MetBil, J, Vb, Dt, Area, Vy(J), Dy(J), Keq)

                    'periodo vibrazioni libere
                    Vp = 2 * PI * Sqrt(H / Keq / 1000)
                    Mu(J) = (Dt(J) - Dt(0)) / Dy(J)
                    ' Mu = 1 gives Bta = 5.0778 and Eta ≈ 0.996, so the correction barely acts at
                    ' yield.
                    Bta = 1.064 * Mu(J) ^ 3 - 9.984 * Mu(J) ^ 2 + 31.41 * Mu(J) - 17.4122
                    Eta = Sqrt(10 / (5 + Bta))
                    ' Risposta's acceleration times Vp²/4π² gives a spectral displacement, which
                    ' is scaled by m2 and 1000·G. Ag is then Sa times the ratio of the reached
                    ' displacement to this demand.
                    Msd = MoAna.Risposta(Vp, Spettro) * Eta * Vp ^ 2 / 4 / PI ^ 2 * m2 * 1000 * G

                    Ag(J) = Sa * (Dt(J) - Dt(0)) / Msd
                Next J

            Case N2
                Dim A1() As Double
                ReDim A1(Traversi)
                Const G As Double = 9.81
                Dim Msd As Double
                Dim mTmp As Double
                Dim m1 As Double
                Dim m2 As Double
                Dim H As Double

                'calcolo altezza complessiva pier
                H = 0
                For J = 1 To Traversi
                    A1(J) = F(J) / mas(J)
                    mTmp += mas(J) * A1(J)
                    m1 += mas(J) * A1(J) ^ 2
                Next J
                H = mTmp / A1(Traversi)

                'massa riferita a gradi libertà spostamento over Traversi
                m2 = mTmp / m1 * A1(Traversi)

                Area = 0.0#
                'ciclo sui punti della curva di pushover
                For J = 1 To JZ
                    Area = Area + (Vb(J) + Vb(J - 1)) * (Dt(J) - Dt(J - 1)) / 2
                    CalcoloAg_Bilin(MetBil, J, Vb, Dt, Area, Vy(J), Dy(J), Keq)
                    ' A negative stiffness at the last point would put a negative value under the
                    ' square root below, so that point repeats the previous one instead. Array
                    ' elements are shared even when the array is passed ByVal, so the caller's Vb
                    ' and Dt change too.
                    If J = JZ And Keq < 0 Then
                        Ag(J) = Ag(J - 1)
                        Vb(J) = Vb(J - 1)
                        Dt(J) = Dt(J - 1)
                        Exit For
                    End If
                    'periodo vibrazioni libere
                    Vp = 2 * PI * Sqrt(H / Keq / 1000)

                    Msd = MoAna.Risposta(Vp, Spettro) * Vp ^ 2 / 4 / PI ^ 2 * m2 * 1000 * G
                    Ag(J) = Sa * (Dt(J) - Dt(0)) / Msd
                    ' Mu is filled only in this branch, so for Vp >= Tb it stays 0 from the ReDim.
                    ' Example: Mu = 2 and Vp = Tb/2 multiply Ag by 1.5/2 = 0.75.
                    If Vp < Tb Then
                        'zona ad accelerazione contante dove la relazione è Ag = Ag(Bil)*1/Mu(J)*(1+(Mu(J)-1)*Vp/Tb)
                        Mu(J) = (Dt(J) - Dt(0)) / Dy(J)
                        Ag(J) = Ag(J) * 1 / Mu(J) * (1 + (Mu(J) - 1) * Vp / Tb)
                    End If
                Next J

            Case N1
                Dim Sa1 As Double
                Dim Sc As Double

                ' Computes the spectral displacement at the reference period, against which each
                ' point's Sc is compared.
                Sa1 = MoAna.Risposta(Trif, Spettro) * ((Trif / 2 / PI) ^ 2)

                Area = 0.0#
                'ciclo sui punti della curva di pushover
                For J = 1 To JZ
                    Area = Area + (Vb(J) + Vb(J - 1)) * (Dt(J) - Dt(J - 1)) / 2
                    CalcoloAg_Bilin(MetBil, J, Vb, Dt, Area, Vy(J), Dy(J), Keq)
                    ' The period grows with the square root of the stiffness drop: Keq = Kel/4
                    ' gives Vp = 2·Trif.
                    Vp = Trif * Sqrt(Kel / Keq)
                    Sc = MoAna.Risposta(Vp, Spettro) * (Vp / 2 / PI) ^ 2
                    ' Scales Sa by the displacement reached over DtRif and by Sa1/Sc, so a longer
                    ' period with a larger Sc lowers Ag.
                    Ag(J) = Sa * (Dt(J) - Dt(0)) / DtRif * Sa1 / Sc
                    If Vp < Tb Then
                        'zona ad accelerazione contante dove la relazione è Ag = Ag(Bil)*1/Mu(J)*(1+(Mu(J)-1)*Vp/Tb)
                        Mu(J) = (Dt(J) - Dt(0)) / Dy(J)
                        Ag(J) = Ag(J) * 1 / Mu(J) * (1 + (Mu(J) - 1) * Vp / Spettro.TC)
                    End If

                Next J

        End Select

    End Sub

    ''' <summary>
    ''' Ag must already hold values on entry, because each one is divided in place. Mu is measured
    ''' from Dt(0), as the bilinear's Dy is.
    ''' </summary>
    Sub CalcoloAg_4(ByVal Vb() As Double, ByVal Dt() As Double, ByVal T1 As Double, ByRef Ag() As Double, ByRef Vy() As Double, ByRef Dy() As Double, ByRef Mu() As Double)

        Dim JZ As Short
        Dim J As Short
        Dim Area As Double
        Dim Keq As Double
        Dim SmorzEq As Double
        Dim Eta As Double

        ' JZ is taken from Dt through LimitiVet, and the bilinear fit always uses method 2.
        Call LimitiVet(Dt, JZ)
        ReDim Vy(JZ), Dy(JZ), Mu(JZ)

        Area = 0.0#
        For J = 1 To JZ
            Area = Area + (Vb(J) + Vb(J - 1)) * (Dt(J) - Dt(J - 1)) / 2
            CalcoloAg_Bilin(2, J, Vb, Dt, Area, Vy(J), Dy(J), Keq)
            Mu(J) = (Dt(J) - Dt(0)) / Dy(J)
            ' Example: Mu = 1 gives 5 and a factor of 1. With T1 = 0.5 and Mu = 2, min(32.5, 6.65)
            ' gives 8.32, so Eta = 0.775.
            SmorzEq = 5.0# + Min((65 * T1), 5.4 / T1 ^ 0.3) * (1 - 1 / Mu(J))
            ' Method 2 keeps Dy within the reached displacement, so for positive Dy Mu >= 1,
            ' SmorzEq >= 5 and Eta <= 1, and the division never lowers Ag.
            Eta = (5.0# / SmorzEq) ^ 0.5
            Ag(J) = Ag(J) / Eta
        Next J


    End Sub

    ''' <summary>
    ''' Bilinearises the curve up to point nPassi, with displacements measured from Dt(0), and
    ''' returns yield shear Vy, yield displacement Dy and stiffness Kbil. Area must be the area
    ''' under that same stretch of curve.
    ''' </summary>
    Sub CalcoloAg_Bilin(ByVal MetBil As Integer, ByVal nPassi As Short, ByVal Vb As Double(), ByVal Dt As Double(), ByVal Area As Double, ByRef Vy As Double, ByRef Dy As Double, ByRef Kbil As Double)
        Dim Frac As Single
        Dim AreaD As Double
        Dim J As Short
        Dim Coef As Double
        Dim AreaOld As Double

        ' A curve in the negative direction is bilinearised as its mirror image.
        If Vb(nPassi) < 0 Then
            ' Area needs no sign change, because negating both Vb and Dt leaves each trapezoid's
            ' product unchanged. Kbil is a ratio, so it keeps its sign.
            CalcoloAg_Bilin(MetBil, nPassi, Vb.Select(Function(V) -V).ToArray(), Dt.Select(Function(D) -D).ToArray(), Area, Vy, Dy, Kbil)
            Vy = -Vy : Dy = -Dy : Exit Sub
        End If

        Select Case MetBil
            Case 1
                ' Fits an elastic-perfectly-plastic curve at the last shear with equal area,
                ' Vy·(Du − Dy/2) = Area. Example: Du = 0.1, Vb = 100 and Area = 8 give Dy = 0.04
                ' and Kbil = 2500.
                Dy = 2 * (Dt(nPassi) - Dt(0) - Area / Vb(nPassi))
                Vy = Vb(nPassi)
                Kbil = Vy / Dy
            Case 2
                ' Takes the stiffness as the secant through the point where the curve first
                ' exceeds 60% of the last shear, interpolated within that segment. If Vb(nPassi)
                ' is not positive, no point qualifies and the outputs keep their incoming values.
                For J = 1 To nPassi
                    If Vb(J) > 0.6 * Vb(nPassi) Then
                        ' AreaD is the stiffness whose triangle up to Du holds the whole area
                        ' (½·K·Du² = Area). A smaller secant means the curve is fitted by that
                        ' triangle with no plastic branch.
                        AreaD = 2 * Area / (Dt(nPassi) - Dt(0)) ^ 2
                        'interpolo
                        Frac = (0.6 * Vb(nPassi) - Vb(J - 1)) / (Vb(J) - Vb(J - 1))
                        Dy = Dt(J - 1) + Frac * (Dt(J) - Dt(J - 1)) - Dt(0)

                        Kbil = 0.6 * Vb(nPassi) / Dy
                        If Kbil <= AreaD Then
                            Kbil = AreaD
                            Dy = Dt(nPassi) - Dt(0)
                            Vy = Dy * Kbil
                        Else

                            ' Otherwise Dy solves K·Dy·(Du − Dy/2) = Area. Example: Du = 0.1, Area
                            ' = 8 and a secant of 3000 give Coef ≈ 0.00467, Dy ≈ 0.0317 and Vy ≈
                            ' 95.1.
                            Coef = (Dt(nPassi) - Dt(0)) ^ 2 - 2 * Area / Kbil
                            ' Sets a tiny Coef to zero so rounding cannot push the square root's
                            ' argument below zero.
                            If Abs(Coef) < Abs(Dt(J) - Dt(J - 1)) / 10000 Then Coef = 0
                            Dy = Dt(nPassi) - Dt(0) - Sqrt(Coef)
                            Vy = Dy * Kbil

                        End If
                        Exit For
                    End If
                Next J
            Case 3
                AreaOld = 0
                ' For each point, the secant to it is stretched to 0.6 of the yield displacement
                ' and capped at Du, giving a candidate bilinear whose area is AreaD. The first
                ' point where AreaD passes Area is located by linear interpolation between
                ' candidates, and that curve point fixes the stiffness for the equal-area
                ' solution, as in method 2. If no point passes, the outputs hold the last
                ' candidate.
                For J = 1 To nPassi
                    Kbil = Vb(J) / (Dt(J) - Dt(0))
                    Dy = Min((Dt(J) - Dt(0)) / 0.6, Dt(nPassi) - Dt(0))
                    Vy = Kbil * Dy
                    AreaD = Vy * ((Dt(nPassi) - Dt(0)) - Dy / 2)
                    If AreaD > Area Then
                        'interpolo
                        Frac = (Area - AreaOld) / (AreaD - AreaOld)
                        Vy = Vb(J - 1) + Frac * (Vb(J) - Vb(J - 1))
                        Dy = Dt(J - 1) + Frac * (Dt(J) - Dt(J - 1)) - Dt(0)
                        Kbil = Vy / Dy
                        Dy = (Dt(nPassi) - Dt(0)) - Sqrt((Dt(nPassi) - Dt(0)) ^ 2 - 2 * Area / Kbil)
                        Vy = Dy * Kbil
                        Exit For
                    End If
                    AreaOld = AreaD
                Next J
        End Select

    End Sub
    ''' <summary>
    ''' Computes each member's end forces N, V and M from the displacement vector R, together with
    ''' the nodal unbalanced forces AzSquil. AzSquil starts as the applied nodal loads F and loses
    ''' each member's end forces. Spring forces go to AzVel, restrained components to AzVfix, and
    ''' MsquilMax becomes the largest absolute unbalanced moment. N1 to M2 are not reallocated, so
    ''' the caller must size them to JZ.
    ''' </summary>
    Public Sub CarSoll(DefTag As Boolean, TraRig As Integer, IZ As Integer _
                       , V() As String, KV(,) As Double, JZ As Integer _
                       , X() As Double, Y() As Double _
                       , ZA() As Double, ZAT() As Double, ZI() As Double _
                       , Easta() As Double, Gasta() As Double _
                       , TA() As String _
                       , Estr(,) As Integer, NT() As Integer _
                       , K() As Double, B() As Double, TrRig(,) As Double, KrMol(,) As Double, N(,) As Integer _
                       , CarAsta() As CarAstaGen, P(,) As Double, Fast(,,) As Double _
                       , F(,) As Double, R() As Double, ByRef AzSquil(,) As Double _
                       , ByRef AzVel(,) As Double, ByRef AzVfix(,) As Double _
                       , ByRef N1() As Double, ByRef V1() As Double, ByRef M1() As Double _
                       , ByRef N2() As Double, ByRef V2() As Double, ByRef M2() As Double _
                       , ByRef CarSoll() As CarSollGen, ByRef MsquilMax As Double)


        Dim T As Integer
        Dim Z As Integer
        Dim i As Integer
        Dim Ind As Integer
        Dim J As Integer
        Dim IF0 As Integer
        Dim IFJ As Integer
        Dim LJ As Integer
        Dim Esito As Integer
        Dim Lun As Double
        Dim SnAl As Double
        Dim CsAl As Double
        Dim S1(6, 6) As Double
        Dim S2(6, 6) As Double
        Dim SC(6, 6) As Double
        Dim Ssg(6, 1) As Double
        Dim Sf(6, 1) As Double
        Dim Du(6, 1) As Double
        Dim Us(6, 1) As Double
        Dim Rdi As Double
        Dim Rdj As Double

        'calcolo carichi (segni adottati per le azioni)
        ReDim AzSquil(IZ, 3), AzVel(IZ, 3), AzVfix(IZ, 3)

        For J = 1 To IZ
            AzSquil(J, 1) = F(J, 1)
            AzSquil(J, 2) = F(J, 2)
            AzSquil(J, 3) = F(J, 3)
        Next J

        For J = 1 To JZ
            LJ = NT(J)
            ' A member with no section gets zero forces and adds nothing to its nodes.
            If LJ = 0 Then
                N1(J) = 0.0#
                V1(J) = 0.0#
                M1(J) = 0.0#
                N2(J) = 0.0#
                V2(J) = 0.0#
                M2(J) = 0.0#
                GoTo 300
            End If


            ' When TraRig is 0, Rdi and Rdj are never assigned and stay 0 for every member.
            If TraRig <> 0 Then
                'centro rotazione molle
                Rdi = TrRig(J, 1)
                Rdj = TrRig(J, 2)
            End If

            i = Estr(J, 1)
            Ind = Estr(J, 2)

            Call MatAstaGlobale(TA(J), DefTag, X(i), X(Ind), Y(i), Y(Ind), ZA(LJ), ZAT(LJ), ZI(LJ), K(J) * 1000, B(J), Rdi, Rdj, KrMol(J, 1), KrMol(J, 2), Easta(J), Gasta(J), Lun, SnAl, CsAl, S1, SC)


            ' Gathers the member's six end displacements from R through the numbering N, three per
            ' node. Z = 0 marks a component with no equation and gives 0.
            For T = 1 To 6
                If T <= 3 Then

                    Z = N(i, T)
                Else

                    Z = N(Ind, T - 3)
                End If

                If Z = 0 Then
                    Us(T, 1) = 0.0#
                Else
                    Us(T, 1) = R(Z)
                End If
            Next T
            ' Computes Du = SC·Us, then Sf = S1ᵀ·Du, the vector to which the fixed-end forces Ssg
            ' are added below.
            ProdottoMat(SC, Us, Du, Esito)

            ' S2 must hold the transpose before AzIncLocale runs, because that routine takes it as
            ' LdT.
            TrasponeMat(S1, S2, Esito)

            ProdottoMat(S2, Du, Sf, Esito)

            If P(J, 1) <> 0.0# Or P(J, 2) <> 0.0# Then
                Call AzIncLocale(P(J, 1), P(J, 2), TA(J), B(J), K(J) * 1000, Rdi, Rdj, KrMol(J, 1), KrMol(J, 2), Easta(J) * ZI(LJ), Lun, SnAl, CsAl, S1, S2, SC, Ssg)

                SommaMat(Ssg, Sf, Sf, Esito)
            End If


            ' Fast(J,0,0) holds the number of point loads, rounded so that 1.9999999 reads as 2.
            ' Load IFJ keeps FX, FY, MZ and X0 in slots 1 to 4.
            If Fast(J, 0, 0) > 0.0# Then

                IF0 = Int(Fast(J, 0, 0) + 0.5)
                For IFJ = 1 To IF0
                    Call AzIncLocaleF(Fast(J, IFJ, 1), Fast(J, IFJ, 2), Fast(J, IFJ, 3), Fast(J, IFJ, 4), TA(J), Lun, SnAl, CsAl, S1, S2, SC, Ssg)
                    SommaMat(Ssg, Sf, Sf, Esito)
                Next IFJ
            End If

            ' Reuses Du as scratch: S1·Sf sends the end forces back to node components, which are
            ' then subtracted at both end nodes.
            ProdottoMat(S1, Sf, Du, Esito)

            For T = 1 To 3

                AzSquil(i, T) = AzSquil(i, T) - Du(T, 1)
                AzSquil(Ind, T) = AzSquil(Ind, T) - Du(T + 3, 1)

            Next T

            ' End 1 negates the axial force and moment, and end 2 negates the shear.
            N1(J) = -Sf(1, 1)
            V1(J) = Sf(2, 1)
            M1(J) = -Sf(3, 1)

            N2(J) = Sf(4, 1)
            V2(J) = -Sf(5, 1)
            M2(J) = Sf(6, 1)

300:
        Next J
        'packaging dell'azione
        Call CarSoll_OldToNew(JZ, X, Y, Estr, CarAsta, N1, V1, M1, N2, V2, M2, CarSoll)

        'Scrittura dei carichi dent negli elementi (forze vel incastrate forze vel)


        For J = 1 To IZ
            ' A 'C' in position T of V(J) marks a spring on that component. Its force,
            ' displacement times KV, is stored and removed from the unbalance; Mid is 1-based, so
            ' T runs from 1 to 3.
            For T = 1 To 3
                If Mid(V(J), T, 1) = "C" Then
                    AzVel(J, T) = R(N(J, T)) * KV(J, T)
                    AzSquil(J, T) = AzSquil(J, T) - AzVel(J, T)

                End If

            Next T
        Next J


        For J = 1 To IZ
            For T = 1 To 3
                ' A '1' marks a restrained component: its whole unbalance becomes the reaction
                ' AzVfix and is then cleared, so only free and spring components keep a value in
                ' AzSquil.
                If Mid(V(J), T, 1) = "1" Then
                    AzVfix(J, T) = AzSquil(J, T)
                    AzSquil(J, T) = 0.0#
                End If
            Next T

        Next J

        'calcolo della max forza nodale

        MsquilMax = 0
        ' Only component 3 of each node is checked.
        For J = 1 To IZ
            MsquilMax = Math.Max(MsquilMax, Math.Abs(AzSquil(J, 3)))
        Next J
    End Sub

End Module
