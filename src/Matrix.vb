''' <summary>
''' Dense Double matrix and vector routines. The linear algebra routines work on indices from 1 and
''' ignore row and column 0, while clearing, scaling by a constant and copying also cover index 0.
''' Results go into arrays the caller has already sized, except in DuplicaMat, which allocates its
''' own. Each routine sets ErCod to 0 when it completes; InversaMat alone can return 2, for a
''' singular matrix.
''' </summary>
Module Matrix
    '============================================================================================
    Public Sub AzzeraVet(ByRef V() As Double)
        '============================================================================================
        ' azzera tutto il vettore, indice 0 compreso
        Array.Clear(V, 0, V.Length)
    End Sub
    '============================================================================================
    Public Sub AzzeraMat(ByRef A(,) As Double)
        '============================================================================================
        Array.Clear(A, 0, A.Length)
    End Sub
    '============================================================================================
    Public Sub AzzeraMat3(ByRef A(,,) As Double)
        '============================================================================================
        Array.Clear(A, 0, A.Length)
    End Sub
    '============================================================================================
    Public Sub ProdottoMat(ByVal A(,) As Double, ByVal B(,) As Double, ByRef C(,) As Double, ByRef ErCod As Integer)
        '============================================================================================
        ' C = A·B; C può essere A o B, quindi si passa per una matrice temporanea
        Dim I, J, K As Integer
        ' T starts at zero from the Dim, and C is written only after the whole product is done, so
        ' the result stays right when C is the same array as A or B.
        Dim T(UBound(A, 1), UBound(B, 2)) As Double
        For I = 1 To UBound(A, 1)
            For J = 1 To UBound(B, 2)
                For K = 1 To UBound(A, 2)
                    T(I, J) += A(I, K) * B(K, J)
                Next K
            Next J
        Next I
        For I = 1 To UBound(A, 1)
            ' Only the 1-based block of C is written; row and column 0 and any extra entries keep
            ' their old values.
            For J = 1 To UBound(B, 2) : C(I, J) = T(I, J) : Next J
        Next I
        ErCod = 0
    End Sub
    '============================================================================================
    Public Sub TrasponeMat(ByVal A(,) As Double, ByRef B(,) As Double, ByRef ErCod As Integer)
        '============================================================================================
        Dim I, J As Integer
        For I = 1 To UBound(A, 1)
            ' B must already be sized at least UBound(A,2) by UBound(A,1), since the indices are
            ' swapped.
            For J = 1 To UBound(A, 2) : B(J, I) = A(I, J) : Next J
        Next I
        ErCod = 0
    End Sub
    '============================================================================================
    Public Sub SommaMat(ByVal A(,) As Double, ByVal B(,) As Double, ByRef C(,) As Double, ByRef ErCod As Integer)
        '============================================================================================
        Dim I, J As Integer
        For I = 1 To UBound(A, 1)
            For J = 1 To UBound(A, 2) : C(I, J) = A(I, J) + B(I, J) : Next J
        Next I
        ErCod = 0
    End Sub
    '============================================================================================
    Public Sub ProdottoMatVet(ByVal A(,) As Double, ByVal X() As Double, ByRef Y() As Double, ByRef ErCod As Integer)
        '============================================================================================
        ' Y = A·X con la matrice piena; Y è già dimensionato
        Dim I, J As Integer
        For I = 1 To UBound(A, 1)
            ' Y(I) is reset first, so stale contents of Y do not add into the result.
            Y(I) = 0.0#
            For J = 1 To UBound(A, 2) : Y(I) += A(I, J) * X(J) : Next J
        Next I
        ErCod = 0
    End Sub
    '============================================================================================
    Public Sub ProdottoCostVet(ByVal C As Double, ByVal V() As Double, ByRef W() As Double, ByRef ErCod As Integer)
        '============================================================================================
        Dim I As Integer
        For I = 0 To UBound(V) : W(I) = C * V(I) : Next I
        ErCod = 0
    End Sub
    '============================================================================================
    Public Sub ProdottoCostMat(ByVal C As Double, ByVal A(,) As Double, ByRef B(,) As Double, ByRef ErCod As Integer)
        '============================================================================================
        Dim I, J As Integer
        For I = 0 To UBound(A, 1)
            For J = 0 To UBound(A, 2) : B(I, J) = C * A(I, J) : Next J
        Next I
        ErCod = 0
    End Sub
    '============================================================================================
    Public Sub DuplicaMat(ByVal A(,) As Double, ByRef B(,) As Double, ByRef ErCod As Integer)
        '============================================================================================
        ' B diventa una copia indipendente di A, elemento per elemento
        Dim I, J As Integer
        ' ReDim gives B a new array, so later changes to A do not reach B, and B's earlier size
        ' does not matter.
        ReDim B(UBound(A, 1), UBound(A, 2))
        For I = 0 To UBound(A, 1)
            For J = 0 To UBound(A, 2) : B(I, J) = A(I, J) : Next J
        Next I
        ErCod = 0
    End Sub
    '============================================================================================
    Public Sub InversaMat(ByRef A(,) As Double, ByRef ErCod As Integer)
        '============================================================================================
        ' inversa sul posto (Gauss-Jordan con pivot parziale, matrice anche non simmetrica);
        ' ErCod = 2 se la matrice è singolare
        Dim N As Integer = UBound(A, 1)
        ' W is a working copy that is reduced to the identity. A is reset to the identity and
        ' undergoes the same row operations, so it ends as the inverse.
        Dim W(N, N) As Double
        Dim I, J, K, P As Integer
        Dim D, Tmp, Toll As Double
        For I = 1 To N
            For J = 1 To N
                W(I, J) = A(I, J)
                Toll = Math.Max(Toll, Math.Abs(A(I, J)))
                A(I, J) = If(I = J, 1.0#, 0.0#)
            Next J
        Next I
        ' The tolerance is relative, 1E-12 times the largest absolute input entry, so scaling the
        ' whole matrix does not change the result of the test; an all-zero matrix gets Toll = 0
        ' and fails at the first pivot.
        Toll *= 0.000000000001
        For K = 1 To N
            P = K
            For I = K + 1 To N
                ' Partial pivoting: the pivot is the entry of largest magnitude in column K, taken
                ' from row K down.
                If Math.Abs(W(I, K)) > Math.Abs(W(P, K)) Then P = I
            Next I
            ' On this exit A holds partial results, not the input matrix.
            If Math.Abs(W(P, K)) <= Toll Then ErCod = 2 : Exit Sub
            For J = 1 To N
                ' Rows K and P are swapped in both W and A so the two stay in step. Example: for
                ' rows (0, 2) and (3, 0), K = 1 picks P = 2 and the rows swap. Dividing the rows
                ' by 3 and then by 2 leaves A with rows (0, 1/3) and (1/2, 0), which is the
                ' inverse.
                Tmp = W(K, J) : W(K, J) = W(P, J) : W(P, J) = Tmp
                Tmp = A(K, J) : A(K, J) = A(P, J) : A(P, J) = Tmp
            Next J
            D = W(K, K)
            For J = 1 To N
                W(K, J) /= D : A(K, J) /= D
            Next J
            For I = 1 To N
                ' Column K is cleared in every other row, above the pivot as well as below, so W
                ' holds the identity after the last K.
                If I <> K And W(I, K) <> 0.0# Then
                    D = W(I, K)
                    For J = 1 To N
                        W(I, J) -= D * W(K, J) : A(I, J) -= D * A(K, J)
                    Next J
                End If
            Next I
        Next K
        ErCod = 0
    End Sub
End Module
