Module Matrix
    Public Sub AzzeraVet(ByRef V() As Double)
        Throw New NotImplementedException("issue 3")
    End Sub
    Public Sub AzzeraMat(ByRef A(,) As Double)
        Throw New NotImplementedException("issue 3")
    End Sub
    Public Sub AzzeraMat3(ByRef A(,,) As Double)
        Throw New NotImplementedException("issue 3")
    End Sub
    Public Sub ProdottoMat(ByVal A(,) As Double, ByVal B(,) As Double, ByRef C(,) As Double, ByRef ErCod As Integer)
        Throw New NotImplementedException("issue 3")
    End Sub
    Public Sub TrasponeMat(ByVal A(,) As Double, ByRef B(,) As Double, ByRef ErCod As Integer)
        Throw New NotImplementedException("issue 3")
    End Sub
    Public Sub SommaMat(ByVal A(,) As Double, ByVal B(,) As Double, ByRef C(,) As Double, ByRef ErCod As Integer)
        Throw New NotImplementedException("issue 3")
    End Sub
    Public Sub ProdottoMatVet(ByVal A(,) As Double, ByVal X() As Double, ByRef Y() As Double, ByRef ErCod As Integer)
        Throw New NotImplementedException("issue 3")
    End Sub
    Public Sub ProdottoCostVet(ByVal C As Double, ByVal V() As Double, ByRef W() As Double, ByRef ErCod As Integer)
        Throw New NotImplementedException("issue 3")
    End Sub
    Public Sub ProdottoCostMat(ByVal C As Double, ByVal A(,) As Double, ByRef B(,) As Double, ByRef ErCod As Integer)
        Throw New NotImplementedException("issue 3")
    End Sub
    Public Sub DuplicaMat(ByVal A(,) As Double, ByRef B(,) As Double, ByRef ErCod As Integer)
        Throw New NotImplementedException("issue 3")
    End Sub
    Public Sub InversaMat(ByRef A(,) As Double, ByRef ErCod As Integer)
        Throw New NotImplementedException("issue 3")
    End Sub
End Module
