Module MoAna
    Public Sub AnalisiModale(ByVal Klat(,) As Double, ByVal VetMa() As Double, ByVal MasTot As Double,
                             ByVal NumTrav As Integer, ByVal NMod As Integer, ByVal MostraEr As Boolean,
                             ByRef EigVal() As Double, ByRef EigVet(,) As Double, ByRef T() As Double,
                             ByRef Part() As Double, ByRef MasMod() As Double, ByRef Forze(,) As Double,
                             ByRef VetMod() As Double, ByRef ErCod As Integer)
        Throw New NotImplementedException("issue 5")
    End Sub
    Public Sub AnalisiModale3D(ByVal Klat(,) As Double, ByVal MM(,) As Double, ByVal MassaTot As Double,
                               ByVal PSZ As Integer, ByVal nMod As Integer, ByVal AngSisma As Double,
                               ByRef EigVal() As Double, ByRef EigVet(,) As Double, ByRef T() As Double,
                               ByRef Part() As Double, ByRef MasMod() As Double, ByRef Forze(,) As Double,
                               ByRef RapMod() As Double, ByRef ER As Boolean)
        Throw New NotImplementedException("issue 5")
    End Sub
    Public Sub CoeffInvMod(ByVal nMod As Integer, ByVal Omega() As Double, ByVal zita As Double,
                           ByRef Rgrec(,) As Double)
        Throw New NotImplementedException("issue 5")
    End Sub
    Public Function Risposta(ByVal T As Double, ByVal Spettro As DatiSpettro) As Double
        Throw New NotImplementedException("issue 5")
    End Function
    Public Sub InputSpettro(ByRef tInp As Testo, ByRef tEco As Testo, ByVal PushOv As Boolean,
                            ByRef Spettro As DatiSpettro, ByRef ER As Boolean)
        Throw New NotImplementedException("issue 5")
    End Sub
    Public Sub OutputSpettro(ByRef Txt As Testo, ByVal Spettro As DatiSpettro)
        Throw New NotImplementedException("issue 5")
    End Sub
    Public Sub OutputModi(ByRef Txt As Testo, ByVal SistInt As Boolean, ByVal NumT As Integer, ByVal M As Integer,
                          ByVal EigVal() As Double, ByVal EigVet(,) As Double, ByVal T() As Double,
                          ByVal Beta() As Double, ByVal Part() As Double, ByVal MasMod() As Double,
                          ByVal FX(,) As Double)
        Throw New NotImplementedException("issue 5")
    End Sub
    Public Sub OutputModi3D(ByRef Txt As Testo, ByVal SistInt As Boolean, ByVal PSZ As Integer, ByRef NuMod As Integer,
                            ByVal EigVal() As Double, ByVal EigVet(,) As Double, ByVal T() As Double,
                            ByVal Beta() As Double, ByVal Part() As Double, ByVal MasMod() As Double,
                            ByVal Vuoto1 As Double, ByVal Vuoto2 As Double, ByVal Vuoto3 As Double)
        Throw New NotImplementedException("issue 5")
    End Sub
End Module
