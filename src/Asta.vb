Module Asta
    Public Sub Geometria(ByVal X1 As Double, ByVal X2 As Double, ByVal Y1 As Double, ByVal Y2 As Double,
                         ByRef Lun As Double, ByRef SnAl As Double, ByRef CsAl As Double, ByRef Ld(,) As Double)
        Throw New NotImplementedException("issue 4")
    End Sub
    Public Sub AstaInc(ByVal X1 As Double, ByVal X2 As Double, ByVal Y1 As Double, ByVal Y2 As Double,
                       ByVal E As Double, ByVal A As Double, ByVal Iner As Double,
                       ByRef Lun As Double, ByRef SnAl As Double, ByRef CsAl As Double,
                       ByRef Ld(,) As Double, ByRef Kg(,) As Double)
        Throw New NotImplementedException("issue 4")
    End Sub
    Public Sub KgIncTag(ByVal E As Double, ByVal G As Double, ByVal It As Double, ByVal A As Double,
                        ByVal Iner As Double, ByVal Lun As Double, ByRef Ld(,) As Double, ByRef Kg(,) As Double)
        Throw New NotImplementedException("issue 4")
    End Sub
    Public Sub KgCer(ByVal TipCer As Integer, ByVal E As Double, ByVal A As Double, ByVal Iner As Double,
                     ByVal Lun As Double, ByRef Ld(,) As Double, ByRef Kg(,) As Double)
        Throw New NotImplementedException("issue 4")
    End Sub
    Public Sub KgCerTag(ByVal TipCer As Integer, ByVal E As Double, ByVal G As Double, ByVal It As Double,
                        ByVal A As Double, ByVal Iner As Double, ByVal Lun As Double,
                        ByRef Ld(,) As Double, ByRef Kg(,) As Double)
        Throw New NotImplementedException("issue 4")
    End Sub
    Public Sub KgMol(ByVal TipCer As Integer, ByVal E As Double, ByVal A As Double, ByVal Iner As Double,
                     ByVal Lun As Double, ByVal Kr1 As Double, ByVal Kr2 As Double,
                     ByRef Ld(,) As Double, ByRef Kg(,) As Double)
        Throw New NotImplementedException("issue 4")
    End Sub
    Public Sub KgRig(ByVal E As Double, ByVal A As Double, ByVal Iner As Double, ByVal Lun As Double,
                     ByVal rigSin As Double, ByVal rigDes As Double, ByRef Ld(,) As Double, ByRef Kg(,) As Double)
        Throw New NotImplementedException("issue 4")
    End Sub
    Public Sub KgRigTag(ByVal E As Double, ByVal G As Double, ByVal It As Double, ByVal A As Double,
                        ByVal Iner As Double, ByVal Lun As Double, ByVal rigSin As Double, ByVal rigDes As Double,
                        ByRef Ld(,) As Double, ByRef Kg(,) As Double)
        Throw New NotImplementedException("issue 4")
    End Sub
    Public Sub KgWnk(ByVal Ki As Double, ByVal B As Double, ByVal E As Double, ByVal A As Double,
                     ByVal Iner As Double, ByVal Lun As Double, ByRef Ld(,) As Double, ByRef Kg(,) As Double)
        Throw New NotImplementedException("issue 4")
    End Sub
    Public Sub KgWnkRig(ByVal Ki As Double, ByVal B As Double, ByVal E As Double, ByVal A As Double,
                        ByVal Iner As Double, ByVal Lun As Double, ByVal rigSin As Double, ByVal rigDes As Double,
                        ByRef Ld(,) As Double, ByRef Kg(,) As Double)
        Throw New NotImplementedException("issue 4")
    End Sub
    Public Sub SlIncQunif(ByVal FY As Double, ByVal FX As Double, ByVal Lun As Double, ByRef S(,) As Double)
        Throw New NotImplementedException("issue 4")
    End Sub
    Public Sub SlCerQunif(ByVal TipCer As Integer, ByVal FY As Double, ByVal FX As Double, ByVal Lun As Double,
                          ByRef S(,) As Double)
        Throw New NotImplementedException("issue 4")
    End Sub
    Public Sub SlMolQunif(ByVal TipCer As Integer, ByVal FY As Double, ByVal FX As Double, ByVal Lun As Double,
                          ByVal Kr1 As Double, ByVal Kr2 As Double, ByVal EI As Double, ByRef S(,) As Double)
        Throw New NotImplementedException("issue 4")
    End Sub
    Public Sub SlRigQunif(ByVal FY As Double, ByVal FX As Double, ByVal Lun As Double,
                          ByVal m As Double, ByVal n As Double, ByRef S(,) As Double)
        Throw New NotImplementedException("issue 4")
    End Sub
    Public Sub SlWnkQunif(ByVal FY As Double, ByVal FX As Double, ByVal Lun As Double, ByVal Ki As Double,
                          ByVal B As Double, ByRef Kloc(,) As Double, ByRef S(,) As Double)
        Throw New NotImplementedException("issue 4")
    End Sub
    Public Sub SlIncFM(ByVal FX As Double, ByVal FY As Double, ByVal MZ As Double, ByVal X0 As Double,
                       ByVal Lun As Double, ByRef S(,) As Double)
        Throw New NotImplementedException("issue 4")
    End Sub
    Public Sub SlCerFM(ByVal TipCer As Integer, ByVal FX As Double, ByVal FY As Double, ByVal MZ As Double,
                       ByVal X0 As Double, ByVal Lun As Double, ByRef S(,) As Double)
        Throw New NotImplementedException("issue 4")
    End Sub
    Public Sub sfMN(ByVal M1 As Double, ByVal M2 As Double, ByVal N2 As Double, ByVal Lun As Double,
                    ByVal E As Double, ByVal A As Double, ByVal Iner As Double, ByRef q(,) As Double)
        Throw New NotImplementedException("issue 4")
    End Sub
    Public Sub sfQunif(ByVal Qt As Double, ByVal Qa As Double, ByVal Lun As Double,
                       ByVal E As Double, ByVal A As Double, ByVal Iner As Double, ByRef q(,) As Double)
        Throw New NotImplementedException("issue 4")
    End Sub
    Public Sub sfFM(ByVal Fa As Double, ByVal Ft As Double, ByVal MZ As Double, ByVal X0 As Double,
                    ByVal Lun As Double, ByVal E As Double, ByVal A As Double, ByVal Iner As Double,
                    ByRef q(,) As Double)
        Throw New NotImplementedException("issue 4")
    End Sub
End Module
