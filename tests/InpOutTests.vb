''' <summary>
''' Checks the reader and the formatters. Loading splits a data file into items and drops blanks and
''' comments, and a cursor hands the items out, steps back and reports the end. Numeric templates
''' round and pad values.
''' </summary>
Public Class InpOutTests
    <Fact>
    Public Sub ValoriVirgoletteCommentiERitorno()
        Carica("""TELGEN 5.5"" ' programma" & vbCrLf & vbCrLf & "  ""Portale 'uno'""" & vbTab & "M=6  -1.5 ' nota" & vbCrLf & "' solo commento" & vbCrLf & """""")
        ' An apostrophe inside quotes is text, while one outside starts a comment; the empty
        ' quoted pair still counts as an item, which makes five.
        Assert.Equal(5, TxtInp.NumRighe)
        Assert.Equal({"TELGEN 5.5", "Portale 'uno'", "M=6", "-1.5", ""}, TxtInp.a.Skip(1).ToArray())
        Dim ER As Integer = 0
        Assert.Equal("TELGEN 5.5", InpOut.PrelevaStringa(TxtInp, ER))
        Assert.Equal("Portale 'uno'", InpOut.PrelevaStringa(TxtInp, ER))
        InpOut.DecrementaRiga(TxtInp, 2, ER)
        Assert.Equal("TELGEN 5.5", InpOut.PrelevaStringa(TxtInp, ER))
        ' After the re-read the cursor is on the second item, so four remain: asking for 4
        ' succeeds and asking for 5 fails.
        Assert.True(InpOut.AncoraDati(TxtInp, 4)) : Assert.False(InpOut.AncoraDati(TxtInp, 5))
        Assert.Equal(0, ER)
    End Sub

    <Fact>
    Public Sub FineDatiDaER()
        Carica("1 2")
        Dim ER As Integer = 0
        InpOut.PrelevaStringa(TxtInp, ER) : InpOut.PrelevaStringa(TxtInp, ER)
        Assert.Equal(0, ER)
        ' Past the last item the reader returns an empty string and sets ER to -1.
        Assert.Equal("", InpOut.PrelevaStringa(TxtInp, ER))
        Assert.Equal(-1, ER)
        ' a data file that runs out stops the reader with an error
        Dim Fine As Boolean = False
        Carica("""TELGEN 5.5"" ""titolo"" 2 1")
        LeggiDatiGen(Fine)
        Assert.True(Fine)
    End Sub

    <Theory>
    <InlineData("  ######.###", 12.3456, "      12.346")>
    <InlineData("  ######.###", -0.0004, "       0.000")>
    <InlineData("  ######.###", -123456.7, "  -123456.700")>
    <InlineData("         ###          M1", 7, "           7          M1")>
    <InlineData("  snr ####-2", 17, "  snr   17-2")>
    <InlineData("smorzamento  = ###.## %", 5, "smorzamento  =   5.00 %")>
    <InlineData("###", -2.5, " -3")>
    <InlineData("#.####  ", 0.0123, "0.0123  ")>
    <InlineData(" ##.####^^^^", -0.00123, " -1.2300E-03")>
    <InlineData("  ##.###^^^^", 1.0E+100, "   1.000E+100")>
    Public Sub NumFormatModelli(ByVal Fmt As String, ByVal X As Double, ByVal Atteso As String)
        Assert.Equal(Atteso, Funzioni.NumFormat(Fmt, X))
    End Sub

    <Fact>
    Public Sub FormatPlusSaltaIVuoti()
        ' Empty strings and Nothing produce no field, and 100.125, which is exact in binary,
        ' prints as 100.13.
        Assert.Equal("        1.50       -2.25      100.13", InpOut.FormatPlus("  #######.##", 1.5, -2.25, "", 100.125, Nothing, "", "", ""))
    End Sub

    <Fact>
    Public Sub TrovaOrdineCrescenteStabile()
        Dim Ordini(3) As Integer
        ' Only positions 1 to UBound(Ordini) are ranked, so -9 is ignored; the equal 2.0 values
        ' keep positions 1 then 3.
        Tel2016.TrovaOrdine({0, 2.0, 0.5, 2.0, -9}, Ordini)
        Assert.Equal({0, 2, 1, 3}, Ordini)
    End Sub
End Class
