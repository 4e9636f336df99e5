' Helpers of the tests: a data text loaded as the start loads it, and a clean state before each run.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
Module Aiuto
    ''' Writes the text to a temporary file and loads it into TxtInp with the start's loader.
    Public Sub Carica(ByVal Dati As String, Optional ByVal Prog As String = "TELGEN", Optional ByVal Vers As String = "5.5")
        Dim F As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(F, Dati)
        InpOut.ResetTesto(TxtInp) : InpOut.ResetTesto(TxtEco) : InpOut.ResetTesto(TxtOut)
        TxtAST = Nothing : TxtPIL = Nothing : TxtRIG = Nothing : TxtSPI = Nothing
        TxtSPN = Nothing : TxtSPO = Nothing : TxtTAB = Nothing : TxtTRA = Nothing
        TxtAstPO = Nothing : TxtSpnPO = Nothing : TxtSpoPO = Nothing
        InpOut.LeggiDati(F, TxtInp.a, TxtInp.NumRighe)
        IO.File.Delete(F)
        Info = New InformazioniPerEsecuzione With {.Prog = Prog, .Vers = Vers, .FI = "prova.dat"}
        TelG = Nothing : TelR = Nothing : TelS = Nothing : TelCorr = Nothing
        MatCorr = Nothing : SezCorr = Nothing : DomRes = Nothing
    End Sub

    ''' True if some row of the text contains every one of the pieces.
    Public Function HaRiga(ByVal T As Testo, ParamArray Pezzi() As String) As Boolean
        For I As Integer = 1 To T.NumRighe
            If T.a(I) IsNot Nothing AndAlso Pezzi.All(Function(P) T.a(I).Contains(P)) Then Return True
        Next
        Return False
    End Function
End Module
