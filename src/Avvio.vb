''' <summary>
''' Avvio del programma: mono Tel2020.exe file_dati [opzioni]. Legge il file, esegue il programma
''' che il file nomina (TELGEN, TELRET, TELSPA) e scrive accanto al file dati il tabulato .out,
''' l'eco dei dati .eco e le tabelle (.ast, .pil, ..., .astpo1, ...). Codice di uscita: 0 eseguito,
''' 1 comando o file non validi, 2 errore nei dati, 3 errore nel calcolo, 4 eccezione.
''' </summary>
Module Avvio

    Function Main(ByVal Args As String()) As Integer
        Dim Base As String, Opz As String, Prog As String = "", Vers As String = "", S As String
        Dim ER As Boolean = False, Codice As Integer = 0, Motivo As String = ""
        ' OrElse skips File.Exists when there is no first argument, and a missing data file ends
        ' the run before any option is looked at.
        If Args.Length = 0 OrElse Not IO.File.Exists(Args(0)) Then
            Console.Error.WriteLine("uso: Tel2020.exe file_dati [-deftag] [-defest] [-norotimp] [-calcrig] [-cqc] [-outmod=x] [-prog=TELGEN|TELRET|TELSPA] [-vers=v]")
            Return 1
        End If
        Info.FI = Args(0)
        ' Base is the data file path without its extension, and every output is Base plus a new
        ' extension beside it, e.g. telaio.dat gives telaio.out and telaio.eco.
        Base = Funzioni.NomeSenzaEstens(Info.FI)
        Info.FO = Base & ".out"
        For Each Opz In Args.Skip(1)
            ' Options are compared in lower case, so the values after -prog= and -vers= are
            ' lowered too; -prog= is raised back by UCase.
            S = LCase(Opz)
            If S = "-deftag" Then
                Info.DefTag = True
            ElseIf S = "-defest" Then
                Info.DefEst = True
            ElseIf S = "-norotimp" Then
                Info.NoRotImp = True
            ElseIf S = "-calcrig" Then
                Info.CalcRig = True
            ElseIf S = "-cqc" Then
                Info.SovrCQC = True
            ElseIf S.StartsWith("-outmod=") Then
                ' Mid is 1-based, so position 9 is the first character after the eight-character
                ' "-outmod="; Val gives 0 when no number follows.
                Info.OutMod = Val(Mid(S, 9))
            ElseIf S.StartsWith("-prog=") Then
                ' Position 7 is the first character after the six characters of "-prog=" or
                ' "-vers=".
                Prog = UCase(Mid(S, 7))
            ElseIf S.StartsWith("-vers=") Then
                Vers = Mid(S, 7)
            Else
                Console.Error.WriteLine("opzione sconosciuta: " & Opz) : Return 1
            End If
        Next
        InpOut.ResetTesto(TxtInp) : InpOut.ResetTesto(TxtEco) : InpOut.ResetTesto(TxtOut)
        InpOut.LeggiDati(Info.FI, TxtInp.a, TxtInp.NumRighe)
        ' il primo valore nomina programma e versione, es. "TELGEN 5.5"; InputIntestaz lo rilegge
        S = If(TxtInp.NumRighe > 0, UCase(TxtInp.a(1)), "")
        ' A name in the first input line wins over -prog=, and TELGEN is tried first. The version
        ' is the text after the six-letter name with spaces, dashes, underscores, V and tabs
        ' trimmed from both ends: "TELGEN V5.5" gives "5.5".
        For Each P As String In {"TELGEN", "TELRET", "TELSPA"}
            If InStr(S, P) > 0 Then
                Prog = P : Vers = Mid(S, InStr(S, P) + 6).Trim(" "c, "-"c, "_"c, "V"c, ControlChars.Tab)
                Exit For
            End If
        Next
        If Prog <> "TELGEN" And Prog <> "TELRET" And Prog <> "TELSPA" Then
            Console.Error.WriteLine("il file dati non nomina il programma (TELGEN, TELRET, TELSPA): usare -prog=")
            Return 1
        End If
        Info.Prog = Prog
        ' A name found in the file replaces Vers even when no version follows it, so -vers= counts
        ' only when the file names no program; with no version at all, 5.5 is used.
        Info.Vers = If(Vers = "", "5.5", Vers)
        Try
            ' Each branch reads, computes and prints in that order, and Exit Select after a
            ' failing step skips the later ones with Codice already set.
            Select Case Info.Prog
                Case "TELGEN"
                    LeggiDatiGen(ER) : If ER Then Codice = 2 : Motivo = "errore nei dati" : Exit Select
                    EseguiCalcoloGen(TelG, ER) : If ER Then Codice = 3 : Motivo = "errore nel calcolo" : Exit Select
                    StampaGen(TxtOut, TelG)
                Case "TELRET"
                    LeggiDatiRet(ER) : If ER Then Codice = 2 : Motivo = "errore nei dati" : Exit Select
                    ' TELRET is computed by the general routine on TelG, and ConvRisultatiRet then
                    ' fills TelR for printing.
                    EseguiCalcoloGen(TelG, ER) : If ER Then Codice = 3 : Motivo = "errore nel calcolo" : Exit Select
                    ConvRisultatiRet(TelG, TelR)
                    StampaRet(TxtOut, TelG, TelR)
                Case "TELSPA"
                    LeggiDatiSpa(ER) : If ER Then Codice = 2 : Motivo = "errore nei dati" : Exit Select
                    EseguiCalcoloSpa(TelS, ER) : If ER Then Codice = 3 : Motivo = "errore nel calcolo" : Exit Select
                    StampaSpa(TxtOut, TelS)
            End Select
            If Codice = 0 Then Tabelle()
        Catch Ex As Exception
            ' An exception in any step, tables included, becomes code 4 with its type and message,
            ' and the files below are still written.
            Codice = 4 : Motivo = Ex.GetType().Name & ": " & Ex.Message
        End Try
        ' The listing and the echo are written on every outcome, so a failed run still leaves
        ' them; tables are written only when they have rows.
        ScriviTesto(TxtOut, Info.FO)
        ScriviTesto(TxtEco, Base & ".eco")
        ScriviTabella(TxtAST, Base & ".ast") : ScriviTabella(TxtPIL, Base & ".pil") : ScriviTabella(TxtRIG, Base & ".rig")
        ScriviTabella(TxtSPI, Base & ".spi") : ScriviTabella(TxtSPN, Base & ".spn") : ScriviTabella(TxtSPO, Base & ".spo")
        ScriviTabella(TxtTAB, Base & ".tab") : ScriviTabella(TxtTRA, Base & ".tra")
        ' TxtAstPO is Nothing unless TabellePO sized it, which makes the bound 0. Element 0 is
        ' skipped, so the files are numbered from 1.
        For I As Integer = 1 To If(TxtAstPO Is Nothing, 0, UBound(TxtAstPO))
            ScriviTabella(TxtAstPO(I), Base & ".astpo" & I)
            ScriviTabella(TxtSpnPO(I), Base & ".spnpo" & I)
            ScriviTabella(TxtSpoPO(I), Base & ".spopo" & I)
        Next
        If Codice <> 0 Then Console.Error.WriteLine(Info.Prog & ": " & Motivo & " (vedere " & Base & ".eco)")
        Return Codice
    End Function

    '============================================================================================
    Private Sub Tabelle()
        '============================================================================================
        ' riempie le tabelle adatte al programma eseguito
        Dim Z As Integer
        ' TELRET tables come from TelR, except beam displacements, which come from TelG. TELSPA
        ' appends one block per frame Z to shared tables, and the flag is True only for the first
        ' block written into each table.
        Select Case Info.Prog
            Case "TELGEN"
                OutputExcel_Aste(TxtAST, True, 0, TelG, SezCorr)
                OutputExcel_SpoNod(TxtSPN, True, 0, TelG)
                If TelG.Ntr > 0 Then OutputExcel_SpoTrav(TxtSPO, True, 0, TelG)
                TabellePO(True)
            Case "TELRET"
                OutputExcel_Pilastri(TxtPIL, True, 0, TelR, SezCorr)
                OutputExcel_Travi(TxtTRA, True, 0, TelR, SezCorr)
                ' Foundation beams go into the same TRA text after the beams, with the flag False.
                If TelR.Wnkl Then OutputExcel_TraviFon(TxtTRA, False, 0, TelR, SezCorr)
                OutputExcel_Rigidezze(TxtRIG, True, 0, TelR, SezCorr)
                OutputExcel_SpoTrav(TxtSPO, True, 0, TelG)
                TabellePO(False)
            Case "TELSPA"
                For Z = 1 To TelS.TZ
                    ' "G" frames take members and nodes from TelS.TelG(Z); any other type uses
                    ' TelS.TelR(Z).
                    If TelS.TipoTel(Z) = "G" Then
                        OutputExcel_Aste(TxtAST, TxtAST.NumRighe = 0, Z, TelS.TelG(Z), SezCorr)
                        OutputExcel_SpoNod(TxtSPN, TxtSPN.NumRighe = 0, Z, TelS.TelG(Z))
                    Else
                        OutputExcel_Pilastri(TxtPIL, TxtPIL.NumRighe = 0, Z, TelS.TelR(Z), SezCorr)
                        OutputExcel_Travi(TxtTRA, TxtTRA.NumRighe = 0, Z, TelS.TelR(Z), SezCorr)
                        If TelS.TelR(Z).Wnkl Then OutputExcel_TraviFon(TxtTRA, False, Z, TelS.TelR(Z), SezCorr)
                        OutputExcel_Rigidezze(TxtRIG, TxtRIG.NumRighe = 0, Z, TelS.TelR(Z), SezCorr)
                    End If
                    ' Beam displacements are written for every frame from TelS.TelG(Z), whatever
                    ' its type.
                    OutputExcel_SpoTrav(TxtSPO, TxtSPO.NumRighe = 0, Z, TelS.TelG(Z))
                Next Z
                TelG.nCar = TelS.nCar
                OutputExcel_SpoImp(TxtSPI, TelS)
                OutputExcel_TabPil(TxtTAB, TelS.nCar, TelS.nPilSpa, TelS.PSZ, TelS.NumerPil, TelS.SeqPil, TelS.TabPil)
        End Select
    End Sub
    '============================================================================================
    Private Sub TabellePO(ByVal NodiEAste As Boolean)
        '============================================================================================
        If TelG.nPO = 0 Then Exit Sub
        ' Each array is sized 0..nPO here, and Main writes elements 1..nPO.
        ReDim TxtAstPO(TelG.nPO), TxtSpnPO(TelG.nPO), TxtSpoPO(TelG.nPO)
        ' Only TELGEN asks for the member and node tables per group; TELRET passes False.
        If NodiEAste Then
            OutputExcel_AstePO(TxtAstPO, True, 0, TelG, SezCorr)
            OutputExcel_SpoNodPO(TxtSpnPO, True, 0, TelG)
        End If
        OutputExcel_SpoTravPO(TxtSpoPO, True, 0, TelG)
    End Sub
    '============================================================================================
    Private Sub ScriviTabella(ByVal T As Testo, ByVal NomeFile As String)
        '============================================================================================
        ' una tabella solo se prodotta
        If T.NumRighe > 0 Then ScriviTesto(T, NomeFile)
    End Sub
    '============================================================================================
    Private Sub ScriviTesto(ByVal T As Testo, ByVal NomeFile As String)
        '============================================================================================
        ' le righe 1..NumRighe
        Dim Righe(T.NumRighe - 1) As String
        For I As Integer = 1 To T.NumRighe : Righe(I - 1) = T.a(I) : Next
        IO.File.WriteAllLines(NomeFile, Righe)
    End Sub
End Module
