''' <summary>
''' Holds line-based text buffers of type Testo and reads them in sequence: PrelevaStringa advances
''' RigaCorr and returns the next slot of a, DecrementaRiga moves it back, AncoraDati looks ahead,
''' and AggiungiRiga and ResetTesto build or empty a buffer. End of data is reported by setting ER
''' to -1 rather than by an exception, so callers test ER after each read. FormatPlus and LeggiDati
''' are standalone helpers: one formats several numbers in a row, the other splits a data file into
''' a one-based string array.
''' </summary>
Module InpOut
    '============================================================================================
    ' testi a righe: TxtInp contiene un valore per riga, a(1..NumRighe), a(0) non usato;
    ' RigaCorr conta le righe gia' lette
    '============================================================================================
    Public Function PrelevaStringa(ByRef t As Testo, ByRef ER As Integer) As String
        '============================================================================================
        ' restituisce il valore successivo; a fine dati ER = -1 e ""
        If t.RigaCorr >= t.NumRighe Then ER = -1 : Return ""
        ' The cursor moves before the read, so starting from RigaCorr = 0 the first call returns
        ' a(1); at the end RigaCorr stays equal to NumRighe.
        t.RigaCorr = t.RigaCorr + 1
        Return t.a(t.RigaCorr)
    End Function
    '============================================================================================
    Public Sub DecrementaRiga(ByRef t As Testo, ByVal n As Integer, ByRef ER As Integer)
        '============================================================================================
        ' le prossime n letture restituiscono di nuovo gli ultimi n valori
        If n > t.RigaCorr Then t.RigaCorr = 0 : ER = -1 : Exit Sub
        ' Example: RigaCorr = 5 and n = 2 give 3, so the next read returns a(4) again; going back
        ' past the start resets the cursor to 0 and sets ER = -1.
        t.RigaCorr = t.RigaCorr - n
    End Sub
    '============================================================================================
    Public Function AncoraDati(ByVal t As Testo, ByVal n As Integer) As Boolean
        '============================================================================================
        Return t.RigaCorr + n <= t.NumRighe
    End Function
    '============================================================================================
    Public Sub AggiungiRiga(ByRef t As Testo, ByVal Riga As String)
        '============================================================================================
        t.NumRighe = t.NumRighe + 1
        ' Preserve keeps the earlier slots, and after each append the upper bound equals NumRighe.
        ReDim Preserve t.a(t.NumRighe)
        t.a(t.NumRighe) = Riga
    End Sub
    '============================================================================================
    Public Sub ResetTesto(ByRef t As Testo)
        '============================================================================================
        t.NumRighe = 0 : t.RigaCorr = 0
        ' Only slot 0 is left, so the next AggiungiRiga writes at index 1.
        ReDim t.a(0)
    End Sub
    '============================================================================================
    Public Function FormatPlus(ByVal Fmt As String, ByVal V1 As Object, ByVal V2 As Object, ByVal V3 As Object,
                               ByVal V4 As Object, ByVal V5 As Object, ByVal V6 As Object, ByVal V7 As Object,
                               ByVal V8 As Object) As String
        '============================================================================================
        ' il modello Fmt ripetuto per ogni valore non vuoto
        Dim S As String = ""
        For Each V As Object In New Object() {V1, V2, V3, V4, V5, V6, V7, V8}
            ' Nothing and empty values are skipped rather than printed as zero; any other value
            ' goes through CDbl, which throws for non-numeric text.
            If V IsNot Nothing AndAlso CStr(V) <> "" Then S = S & Funzioni.NumFormat(Fmt, CDbl(V))
        Next
        Return S
    End Function
    '============================================================================================
    Public Sub LeggiDati(ByVal NomeFile As String, ByRef V() As String, ByRef N As Integer)
        '============================================================================================
        ' legge un file dati: un valore per elemento di V(1..N); i valori sono separati da spazi o
        ' tabulazioni, una stringa tra virgolette e' un solo valore, l'apice apre un commento
        Dim Riga As String, C As Char, I As Integer, Voce As String, InVal As Boolean
        ' V and N are reset, so only this file's values are returned. Values from all lines are
        ' appended in one sequence, and V(0) is not used.
        N = 0 : ReDim V(0)
        For Each Riga In IO.File.ReadAllLines(NomeFile)
            Voce = "" : InVal = False : I = 0
            Do While I < Riga.Length
                C = Riga(I)
                If C = """"c Then
                    Dim Fine As Integer = Riga.IndexOf(""""c, I + 1)
                    If Fine < 0 Then Fine = Riga.Length
                    Voce = Voce & Riga.Substring(I + 1, Fine - I - 1) : InVal = True : I = Fine
                ElseIf C = "'"c Then
                    Exit Do
                ElseIf C = " "c Or C = ControlChars.Tab Then
                    If InVal Then N = N + 1 : ReDim Preserve V(N) : V(N) = Voce
                    Voce = "" : InVal = False
                Else
                    Voce = Voce & C : InVal = True
                End If
                I = I + 1
            Loop
            ' A value still open at the end of the line is stored, since a line need not end with
            ' a separator.
            If InVal Then N = N + 1 : ReDim Preserve V(N) : V(N) = Voce
        Next
    End Sub
End Module
