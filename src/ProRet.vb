Module ProRet
    Public Function SezioneNulla(ByVal Sez As Integer, ByVal A() As Double, ByVal I() As Double) As Boolean
        Throw New NotImplementedException("issue 7")
    End Function
    Public Sub InputIndRet1(ByRef tInp As Testo, ByRef tEco As Testo, ByRef Pilastri As Integer, ByRef Piani As Integer, ByRef ER As Integer)
        Throw New NotImplementedException("issue 7")
    End Sub
    Public Sub InputIndRet2(ByRef tInp As Testo, ByRef tEco As Testo, ByVal Vers As String, ByRef DefEst As Boolean, ByRef Wnkl As Boolean, ByRef TraRig As Short, ByRef ER As Integer)
        Throw New NotImplementedException("issue 7")
    End Sub
    Public Sub InputNumRitti(ByRef tInp As Testo, ByRef tEco As Testo, ByVal nPilas As Integer, ByRef NP() As Integer, ByRef ER As Integer)
        Throw New NotImplementedException("issue 7")
    End Sub
    Public Sub InputAltezze(ByRef tInp As Testo, ByRef tEco As Testo, ByVal nPianit As Integer, ByVal nPilas As Integer, ByRef AltVar As Boolean, ByRef HI() As Double, ByRef H(,) As Double, ByRef ER As Integer)
        Throw New NotImplementedException("issue 7")
    End Sub
    Public Sub InputLuci(ByRef tInp As Testo, ByRef tEco As Testo, ByVal Wnkl As Boolean, ByVal nPilas As Integer, ByRef DL() As Double, ByRef ER As Integer)
        Throw New NotImplementedException("issue 7")
    End Sub
    Public Sub InputAsteRet(ByRef tInp As Testo, ByRef tEco As Testo, ByVal Wnkl As Boolean, ByVal TraRig As Short, ByVal nPianit As Integer, ByVal nPilas As Integer, ByVal NumSez As Integer, ByVal nDom As Integer,
                            ByVal NP() As Integer, ByRef NB(,) As Integer, ByRef NR(,) As Integer, ByRef DomB(,,) As Integer, ByRef DomR(,,) As Integer,
                            ByRef NF() As Integer, ByRef BF() As Double, ByRef KF() As Double,
                            ByRef TrRigTra(,,) As Double, ByRef TrRigPil(,,) As Double, ByRef TrRigFon(,) As Double, ByRef ER As Integer)
        Throw New NotImplementedException("issue 7")
    End Sub
    Public Sub ContrRitti(ByVal nPianit As Integer, ByVal nPilas As Integer, ByVal NP() As Integer, ByVal NB(,) As Integer, ByVal NR(,) As Integer, ByVal A() As Double, ByVal I() As Double, ByRef ER As Integer)
        Throw New NotImplementedException("issue 7")
    End Sub
    Public Sub InputCarRet(ByRef tInp As Testo, ByRef tEco As Testo, ByVal Vers As String, ByVal TipoAna As Short, ByVal Wnkl As Boolean,
                           ByVal nPianit As Integer, ByVal nPilas As Integer, ByVal NTrav As Integer,
                           ByVal NP() As Integer, ByVal V() As String, ByVal NB(,) As Integer, ByVal NF() As Integer, ByVal A() As Double, ByVal I() As Double,
                           ByRef IVert As Integer, ByRef IMom As Integer, ByRef INod As Integer, ByRef IOriz As Integer,
                           ByRef Q(,) As Double, ByRef QF() As Double, ByRef MN(,) As Double, ByRef MNF() As Double,
                           ByRef FYN(,) As Double, ByRef FYF() As Double, ByRef FX() As Double,
                           ByRef nMod As Integer, ByRef Mas() As Double, ByRef MassaTot As Double, ByRef Spettro As DatiSpettro, ByRef ER As Integer)
        Throw New NotImplementedException("issue 7")
    End Sub
    Public Sub InputMasseRet(ByRef tInp As Testo, ByRef tEco As Testo, ByVal KZ As Integer, ByRef Mas() As Double, ByRef ER As Integer)
        Throw New NotImplementedException("issue 7")
    End Sub
    Public Sub ConverteGeomRet(ByVal nPianit As Integer, ByVal nPilas As Integer, ByVal Wnkl As Boolean, ByVal TraRig As Short, ByVal DefEst As Boolean,
                               ByVal DL() As Double, ByVal H(,) As Double, ByVal NB(,) As Integer, ByVal NR(,) As Integer,
                               ByVal NF() As Integer, ByVal BF() As Double, ByVal KF() As Double,
                               ByVal TrRigTra(,,) As Double, ByVal TrRigPil(,,) As Double, ByVal TrRigFon(,) As Double,
                               ByVal DomB(,,) As Integer, ByVal DomR(,,) As Integer, ByVal nDom As Integer, ByVal A() As Double, ByVal I() As Double,
                               ByRef Nodi As Short, ByRef Aste As Short, ByRef Traversi As Short,
                               ByRef X() As Double, ByRef Y() As Double, ByRef V() As String, ByRef NI() As Integer, ByRef NodTrav() As Integer,
                               ByRef TipoAsta() As String, ByRef Estr(,) As Integer, ByRef NT() As Integer, ByRef B() As Double, ByRef K() As Double,
                               ByRef TrRig(,) As Double, ByRef Dom(,) As Integer)
        Throw New NotImplementedException("issue 7")
    End Sub
    Public Sub ConverteCarRet(ByVal nPilas As Integer, ByVal nPianit As Integer, ByVal Wnkl As Boolean, ByVal NB(,) As Integer, ByVal NF() As Integer, ByVal A() As Double, ByVal I() As Double,
                              ByVal IVert As Integer, ByVal IMom As Integer, ByVal INod As Integer, ByVal IOriz As Integer,
                              ByVal Q(,) As Double, ByVal QF() As Double, ByVal MN(,) As Double, ByVal MNF() As Double,
                              ByVal FYN(,) As Double, ByVal FYF() As Double, ByVal FX() As Double, ByVal NTrav As Integer,
                              ByVal V() As String, ByVal NI() As Integer,
                              ByRef QN As Integer, ByRef QA As Integer, ByRef P(,) As Double, ByRef F(,) As Double, ByRef TipoAna As Short, ByRef CarAsta() As CarAstaGen)
        Throw New NotImplementedException("issue 7")
    End Sub
    Public Sub ConverteRisRet(ByVal nDom As Integer, ByVal nPil As Integer, ByVal nPian As Integer, ByVal N As Integer, ByVal Wnkl As Boolean, ByVal DefEst As Boolean,
                              ByVal NB(,) As Integer, ByVal NR(,) As Integer, ByVal NF() As Integer, ByVal A() As Double, ByVal I() As Double,
                              ByVal NTrav As Integer, ByVal NI() As Integer, ByVal PI() As Integer, ByVal NG(,) As Integer,
                              ByVal R As RisultatiGen, ByRef RR As RisultatiRet)
        Throw New NotImplementedException("issue 7")
    End Sub
    Public Sub OutputPiani(ByRef Txt As Testo, ByVal AltVar As Boolean, ByVal Piani As Integer, ByVal Pilastri As Integer, ByVal NP() As Integer, ByVal HI() As Double, ByVal H(,) As Double)
        Throw New NotImplementedException("issue 7")
    End Sub
    Public Sub OutputAsteRet(ByRef Txt As Testo, ByVal SistInt As Boolean, ByVal Piani As Integer, ByVal Pilastri As Integer, ByVal Wnkl As Boolean, ByVal TraRig As Short,
                             ByVal NP() As Integer, ByVal DL() As Double, ByVal NB(,) As Integer, ByVal NR(,) As Integer, ByVal NF() As Integer, ByVal BF() As Double, ByVal KF() As Double,
                             ByVal TrRigTra(,,) As Double, ByVal TrRigPil(,,) As Double, ByVal TrRigFon(,) As Double,
                             ByVal FS() As String, ByVal ZB() As Double, ByVal ZH() As Double, ByVal ZI() As Double, ByVal Zmat() As Integer,
                             ByVal nDom As Integer, ByVal DomB(,,) As Integer, ByVal DomR(,,) As Integer)
        Throw New NotImplementedException("issue 7")
    End Sub
    Public Sub OutputCarRet(ByRef Txt As Testo, ByVal SistInt As Boolean, ByVal Wnkl As Boolean,
                            ByVal IVert As Integer, ByVal IMom As Integer, ByVal INod As Integer, ByVal IOriz As Integer,
                            ByVal PZ As Integer, ByVal RZ As Integer, ByVal KZ As Integer,
                            ByVal NP() As Integer, ByVal V() As String, ByVal NB(,) As Integer, ByVal NF() As Integer, ByVal ZA() As Double, ByVal ZI() As Double,
                            ByVal Q(,) As Double, ByVal QF() As Double, ByVal MN(,) As Double, ByVal MNF() As Double,
                            ByVal FYN(,) As Double, ByVal FYF() As Double, ByVal FX() As Double)
        Throw New NotImplementedException("issue 7")
    End Sub
    Public Sub OutputMasseRet(ByRef Txt As Testo, ByVal KZ As Integer, ByVal Mas() As Double)
        Throw New NotImplementedException("issue 7")
    End Sub
    Public Sub OutputRisRet(ByRef Txt As Testo, ByVal SistInt As Boolean, ByVal Tel As Integer, ByVal nPil As Integer, ByVal nPian As Integer, ByVal nDom As Integer, ByVal Wnkl As Boolean,
                            ByVal NP() As Integer, ByVal NB(,) As Integer, ByVal NR(,) As Integer, ByVal NF() As Integer, ByVal ZA() As Double, ByVal ZI() As Double,
                            ByVal vy(,) As Double, ByVal rot(,) As Double,
                            ByVal MS(,) As Double, ByVal MD(,) As Double, ByVal VS(,) As Double, ByVal VD(,) As Double,
                            ByVal MP(,) As Double, ByVal MT(,) As Double, ByVal VR(,) As Double, ByVal SN(,) As Double,
                            ByVal MFS() As Double, ByVal MFD() As Double, ByVal VFS() As Double, ByVal VFD() As Double,
                            ByVal MSchk(,) As Single, ByVal MDchk(,) As Single, ByVal VSchk(,) As Single, ByVal VDchk(,) As Single,
                            ByVal MPchk(,) As Single, ByVal MTchk(,) As Single, ByVal VRchk(,) As Single, ByVal SNchk(,) As Single,
                            ByVal N As Integer, ByVal NTrav As Integer, ByVal Nlat As Integer, ByVal V() As String, ByVal NG(,) As Integer)
        Throw New NotImplementedException("issue 7")
    End Sub
    Public Sub OutputSquilRet(ByRef Txt As Testo, ByVal SistInt As Boolean, ByVal Wnkl As Boolean, ByVal nPil As Integer, ByVal nPian As Integer, ByVal NP() As Integer,
                              ByVal SqF(,,) As Double, ByVal SqTrav() As Double,
                              ByVal N As Integer, ByVal NTrav As Integer, ByVal Nlat As Integer, ByVal V() As String, ByVal NG(,) As Integer)
        Throw New NotImplementedException("issue 7")
    End Sub
    Public Sub OutputIpotesiRet(ByRef Txt As Testo, ByVal DefEst As Boolean, ByVal DefTag As Boolean, ByVal Wnkl As Boolean)
        Throw New NotImplementedException("issue 7")
    End Sub
    Public Sub OutputForPOret(ByRef Txt As Testo, ByVal Info As InformazioniPerEsecuzione, ByVal KZ As Integer, ByVal FX() As Double)
        Throw New NotImplementedException("issue 7")
    End Sub
End Module
