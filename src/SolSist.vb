Module SolSist
    Public Sub TriangK2(ByRef KTT(,) As Double, ByRef KTA(,) As Double, ByRef KAA(,) As Double,
                        ByVal SB As Integer, ByVal Modo As Integer, ByRef ErCod As Integer)
        Throw New NotImplementedException("issue 3")
    End Sub
    Public Sub RisolveK2(ByVal KTT(,) As Double, ByVal KTA(,) As Double, ByVal KAA(,) As Double,
                         ByVal SB As Integer, ByVal Modo As Integer, ByRef R() As Double,
                         ByVal Flag As Boolean, ByRef ErCod As Integer)
        Throw New NotImplementedException("issue 3")
    End Sub
    Public Sub Triang(ByRef A(,) As Double, ByRef Numer() As Integer, ByRef ErCod As Integer)
        Throw New NotImplementedException("issue 3")
    End Sub
    Public Sub Risolve(ByVal A(,) As Double, ByRef B() As Double, ByVal Numer() As Integer, ByRef ErCod As Integer)
        Throw New NotImplementedException("issue 3")
    End Sub
End Module
