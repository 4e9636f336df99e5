Imports System.Globalization

Module Funzioni
    '============================================================================================
    Public Function NumFormat(ByVal Fmt As String, ByVal X As Double) As String
        '============================================================================================
        ' il campo numerico del modello (il primo "#" con i "#" e "." che seguono, e "^^^^" per il
        ' formato esponenziale) riceve X allineato a destra; il resto del modello resta com'e'.
        ' Un numero piu' lungo del campo lo allarga.
        Dim Ini As Integer, Fin As Integer, Pun As Integer, D As Integer, S As String
        Ini = Fmt.IndexOf("#"c)
        If Ini < 0 Then Return Fmt
        Fin = Ini
        ' Fin stops at the first character that is neither # nor ., so "###.##" gives a
        ' six-character field.
        Do While Fin < Fmt.Length AndAlso (Fmt(Fin) = "#"c Or Fmt(Fin) = "."c) : Fin = Fin + 1 : Loop
        Pun = Fmt.IndexOf("."c, Ini, Fin - Ini)
        ' D counts the digits after the point: "###.##" gives 2, "####" gives 0.
        D = If(Pun < 0, 0, Fin - Pun - 1)
        If Fmt.Substring(Fin).StartsWith("^^^^") Then
            ' H counts the # before the point, and one of them goes to the sign. For example,
            ' "##.##^^^^" writes 1500 as " 1.50E+03", filling the nine-character field.
            Dim H As Integer = If(Pun < 0, Fin, Pun) - Ini
            Fin = Fin + 4
            S = If(X < 0, "-", " ") & Math.Abs(X).ToString(New String("0"c, Math.Max(H - 1, 1)) & "." & New String("0"c, D) & "E+00", CultureInfo.InvariantCulture)
        Else
            ' Halves are rounded away from zero on the magnitude, e.g. -0.25 with D = 1 becomes
            ' 0.3, then -0.3.
            Dim R As Double = Math.Round(Math.Abs(X), D, MidpointRounding.AwayFromZero)
            S = R.ToString("F" & D, CultureInfo.InvariantCulture)
            ' The sign is added only when the rounded value is not zero, so -0.004 with D = 2
            ' prints 0.00 and not -0.00.
            If X < 0 And R <> 0 Then S = "-" & S
        End If
        ' Example: "L = ###.## m" with X = 3.14159 gives "L =   3.14 m".
        Return Fmt.Substring(0, Ini) & S.PadLeft(Fin - Ini) & Fmt.Substring(Fin)
    End Function
    '============================================================================================
    Public Function ValInterpol(ByVal X As Double, ByVal X1 As Double, ByVal X2 As Double,
                                ByVal Y1 As Double, ByVal Y2 As Double) As Double
        '============================================================================================
        Return Y1 + (X - X1) * (Y2 - Y1) / (X2 - X1)
    End Function
    '============================================================================================
    Public Function NomeSenzaEstens(ByVal NomeFile As String) As String
        '============================================================================================
        Return IO.Path.ChangeExtension(NomeFile, Nothing)
    End Function
End Module
