''' <summary>
''' Holds the program-wide constants, the data structures for frame models, loads, pushover runs,
''' modal shapes, spectra and results, and the shared module-level variables that all other code
''' reads and writes. The structures nest into one tree: TelaioSpa holds arrays of TelaioRet and
''' TelaioGen, and each of those holds its own arrays of loads, results, modal shapes and Pushover
''' records, with DatiSpettro embedded in every load and pushover type. Structures are value types,
''' but their array fields are references. Assigning one structure to another, such as TelCorr from
''' TelG, copies the array references, so both copies then share the same array contents. Every
''' array field starts as Nothing and must be ReDim'd before it is indexed.
''' </summary>
Module Definizioni

   Public Const NomeProgramma As String = "Tel2020"
   Public Const VersioneProgramma As String = "5.5.e"
   Public Const DataVersione As String = "07.21"

    ''' <summary>
    ''' Default scale constants: 0.2 is a Double, while 100 is an Integer, so it converts exactly to
    ''' any Single or Double scale field.
    ''' </summary>
    Public Const DefScalaP As Double = 0.2
    Public Const DefScalaLs As Integer = 100

    ''' <summary>
    ''' nMaxFasta is the most concentrated loads a member takes (the rows of Fast); CS, N2 and N1
    ''' are the methods for the acceleration (MetVal): capacity spectrum (Freeman), N2 and N1.
    ''' </summary>
    Public Const nMaxFasta As Integer = 3
    ''' <summary>
    ''' The method codes start at 1, so a freshly declared Pushover, whose MetVal is 0, matches none
    ''' of CS, N2 or N1 until a method is set.
    ''' </summary>
    Public Const CS As Integer = 1
    Public Const N2 As Integer = 2
    Public Const N1 As Integer = 3

    ''' <summary>
    ''' Integer limits: MaxSpoLab is 100 times PassoSpoMax.
    ''' </summary>
    Public Const PassoSpoMax As Integer = 100

    Public Const MaxSpoLab As Integer = 10000

    ''' <summary>
    ''' Run-time settings gathered in one structure, whose single shared instance is Info. Until
    ''' code sets them, its Booleans are False, its numbers 0, its strings Nothing and PosForm is
    ''' the empty Point.
    ''' </summary>
    Public Structure InformazioniPerEsecuzione
       Public Oper As Short
       Public FI As String
       Public FO As String
       Public DefEst As Boolean
       Public DefTag As Boolean
       Public NoRotImp As Boolean
       Public SistInt As Boolean
       Public CalcRig As Boolean
       Public SovrCQC As Boolean
       Public OutMod As Single
       Public EseguiEChiudi As Boolean
       Public Prog As String
       Public Vers As String
       Public PosForm As Point
       Public FileDati As Boolean
       Public ScalaPx As Single
       Public ScalaPy As Single
    End Structure
    Public Info As InformazioniPerEsecuzione

    ''' <summary>
    ''' A text buffer: a() holds the strings and the two Integer counters go with it. Since a()
    ''' starts as Nothing, any code that indexes it with RigaCorr or NumRighe needs a ReDim first.
    ''' </summary>
    Public Structure Testo
        Public NumRighe As Integer
        Public RigaCorr As Integer
        Public a() As String
    End Structure
    Public TxtInp, TxtEco, TxtOut, TxtInfo As Testo
    Public TxtAST, TxtPIL, TxtRIG, TxtSPI, TxtSPN, TxtSPO, TxtTAB, TxtTRA As Testo
    ''' <summary>
    ''' Arrays of Testo rather than single buffers; each element carries its own a() array, which
    ''' must be sized separately.
    ''' </summary>
    Public TxtAstPO(), TxtSpnPO(), TxtSpoPO() As Testo

    ''' <summary>
    ''' E, G and Ni are parallel arrays, where one index picks the values of one entry, and NumMat
    ''' is stored apart from them. The count has to be kept in step with the array lengths whenever
    ''' they are resized.
    ''' </summary>
    Public Structure Materiali
        Public NumMat As Short
        Public E() As Double
        Public G() As Double
        Public Ni() As Double
    End Structure
    Public MatCorr As Materiali

    ''' <summary>
    ''' Parallel arrays, one index per section, with the count NumSez kept as a separate Short field
    ''' that must match their length.
    ''' </summary>
    Public Structure Sezioni
        Public NumSez As Short
        Public FS() As String
        Public B() As Double
        Public H() As Double
        Public A() As Double
        Public AT() As Double
        Public I() As Double
        Public Sigla() As String
        Public Mat() As Integer
    End Structure
    Public SezCorr As Sezioni

    ''' <summary>
    ''' Label record with two label strings, a type string and a Short level; SiglaNodo below is the
    ''' same with a single label.
    ''' </summary>
    Public Structure SiglaAsta
        Public Tipo As String
        Public Sigla1 As String
        Public Sigla2 As String
        Public Livello As Short
    End Structure

    Public Structure SiglaNodo
        Public Sigla As String
        Public Livello As Short
    End Structure

    ''' <summary>
    ''' The general frame model, with two shared instances: TelG and TelCorr. Node data (X, Y,
    ''' SiglaN, SN) and member data (TipoAsta, SA, Easta, Gasta, B, K, Res1, Res2) are parallel
    ''' arrays sized from Nodi and Aste. The 2-D arrays (KV, N, Estr, Dom, TrRig, KrMol, KTT, KTA,
    ''' KAA, Klat) are rectangular, so each ReDim fixes both bounds. Res1 and Res2 form a pair, like
    ''' the 1/2 fields in RisultatiGen and StatoTelGen.
    ''' </summary>
    Public Structure TelaioGen
        Public Intest As String
        Public Nodi As Short
        Public Aste As Short
        Public Traversi As Short
        Public NodFond As Short
        Public VCed As Boolean
        Public Wnkl As Boolean
        Public TraRig As Boolean
        Public MolRot As Boolean
        Public Carp As Boolean
        Public X() As Double
        Public Y() As Double
        Public V() As String
        Public KV(,) As Double
        Public SiglaN() As String
        Public SN() As SiglaNodo
        Public NI() As Integer
        Public NodTrav() As Integer
        Public N(,) As Integer
        Public Ntr As Integer
        Public Nlat As Integer
        Public NZ As Integer
        Public SB As Integer
        Public PI() As Integer
        Public F_nodo() As Integer
        Public F_pil() As Integer
        Public F_spo() As Integer
        Public CorTrImp() As Integer
        Public CorNoGra() As Integer
        Public TipoAsta() As String
        Public Estr(,) As Integer
        Public NT() As Integer
        Public Dom(,) As Integer
        Public SA() As SiglaAsta
        Public Easta() As Double
        Public Gasta() As Double
        Public B() As Double
        Public K() As Double
        Public TrRig(,) As Double
        Public KrMol(,) As Double
        Public Res1() As Resistenza
        Public Res2() As Resistenza
        ''' <summary>
        ''' Each count field (nPO, nCar) sits next to its arrays (IntestPO and PO, IntestCar and
        ''' Car). Nothing ties the count to the array length, so code that resizes one must update
        ''' the other.
        ''' </summary>
        Public nPO As Short
        Public IntestPO() As String
        Public PO() As Pushover
        Public nCar As Short
        Public IntestCar() As String
        Public Car() As CarGen
        Public Ris() As RisultatiGen
        Public FMod() As FormaModale
        Public KTT(,) As Double
        Public KTA(,) As Double
        Public KAA(,) As Double
        Public Klat(,) As Double
    End Structure
    Public TelG As TelaioGen
    Public TelCorr As TelaioGen

    ''' <summary>
    ''' Capacity record for one member end or check. Most values come in N/P pairs (MRdN/MRdP,
    ''' RotCorUN/RotCorUP, NRdN/NRdP, NuN/NuP), the three Chk flags are independent, and DatiMN is a
    ''' 2-D table.
    ''' </summary>
    Public Structure Resistenza
        Public ChkM As Boolean
        Public ChkN As Boolean
        Public ChkV As Boolean
        Public MRdN As Double
        Public MRdP As Double
        Public RotCorUN As Double
        Public RotCorUP As Double
        Public NRdN As Double
        Public NuN As Double
        Public NRdP As Double
        Public NuP As Double
        Public VRd As Double
        Public MdaN As Short
        Public DatiMN(,) As Double
        Public RotCorU() As Double
    End Structure

    ''' <summary>
    ''' One pushover run. The load carries both a CarGen and a CarRet form (CarV/CarVret,
    ''' CarF/CarFret), because the same structure is used by TelaioGen.PO and TelaioRet.PO. MetVal
    ''' takes the codes CS, N2 or N1. MoltF, Vb, Dt, ag, Vy, Dy, Mu and Mas are separate arrays,
    ''' each sized on its own.
    ''' </summary>
    Public Structure Pushover
        Public TipoPO As Short
        Public MetVal As Short
        Public MetBil As Short
        Public MetSpo As Short
        Public SegnoPO As Short
        Public nModiPO As Short
        Public ModPO As Short
        Public PassoPO As Single
        Public PassoVbPO As Single
        Public NodoRif As Integer
        Public NodoTop As Integer
        Public SpoMax As Single
        Public nPassoLab As Integer
        Public CarV As CarGen
        Public CarVret As CarRet
        Public CarF As CarGen
        Public CarFret As CarRet
        Public Stato As StatoTelGen
        Public Ris() As RisultatiGen
        Public MoltF() As Double
        Public Vb() As Double
        Public Dt() As Double
        Public ag() As Double
        Public Vy() As Double
        Public Dy() As Double
        Public Mu() As Double
        Public Mas() As Double
        Public Spettro As DatiSpettro
    End Structure

    ''' <summary>
    ''' Internal action data along a member: nTratti counts the entries of the parallel arrays M1 to
    ''' N2 and x0, while qv and qn are single values for the whole record.
    ''' </summary>
    Public Structure CarSollGen
        Public nTratti As Short
        Public M1() As Double
        Public M2() As Double
        Public V1() As Double
        Public V2() As Double
        Public N1() As Double
        Public N2() As Double
        Public x0() As Double
        Public qv As Double
        Public qn As Double
    End Structure

    ''' <summary>
    ''' General-frame load case. Fast is three-dimensional, and by the summary above its rows are
    ''' bounded by nMaxFasta. F and P are 2-D, CarAsta holds one CarAstaGen per member, and Spettro
    ''' embeds a whole DatiSpettro by value.
    ''' </summary>
    Public Structure CarGen
        Public TipoAna As Short
        Public MoAn As Boolean
        Public QN As Integer
        Public QA As Integer
        Public QAf As Integer
        Public F(,) As Double
        Public Fast(,,) As Double
        Public P(,) As Double
        Public CarAsta() As CarAstaGen
        Public nMod As Integer
        Public Mas() As Double
        Public Spettro As DatiSpettro
        Public SpoTrav() As Double
    End Structure

    ''' <summary>
    ''' Per-member loads: Px and Py are single values, while x0, Fx, Fy and Mz are parallel arrays
    ''' of nCarConc entries.
    ''' </summary>
    Public Structure CarAstaGen
        Public Px As Double
        Public Py As Double
        Public nCarConc As Short
        Public x0() As Double
        Public Fx() As Double
        Public Fy() As Double
        Public Mz() As Double
    End Structure

    ''' <summary>
    ''' Step state for a pushover, held in Pushover.Stato. The arrays come in pairs with suffixes 1
    ''' and 2, in line with the other 1/2 pairs, and Passo is a Short.
    ''' </summary>
    Public Structure StatoTelGen
        Public Passo As Short
        Public Cer1() As Short
        Public CrV1() As Short
        Public Snr1() As Short
        Public CrN1() As Short
        Public Cer2() As Short
        Public CrV2() As Short
        Public Snr2() As Short
        Public CrN2() As Short
    End Structure

    ''' <summary>
    ''' Load case for the spatial model (TelaioSpa.Car): Xm, Ym, Fsx, Fsy and Msz are parallel
    ''' arrays, and MassaTot is a single total alongside the Mas and Mro arrays.
    ''' </summary>
    Public Structure CarSpa
        Public TipoAna As Short
        Public MoAn As Boolean
        Public ICS As Short
        Public ICT As Short
        Public Xm() As Double
        Public Ym() As Double
        Public Fsx() As Double
        Public Fsy() As Double
        Public Msz() As Double
        Public nMod As Integer
        Public AngSisma As Double
        Public Mas() As Double
        Public Mro() As Double
        Public MassaTot As Double
        Public Spettro As DatiSpettro
    End Structure

    ''' <summary>
    ''' Two Integer mapping records, each tying an Etichetta to other Integer positions; none of the
    ''' structures in this module embeds them.
    ''' </summary>
    Public Structure CorrispondenzaTelaio
        Public Etichetta As Integer
        Public Nodo As Integer
        Public NumAbb As Integer
        Public NumRot As Integer
    End Structure

    Public Structure CorrispondenzaSpaziale
        Public Etichetta As Integer
        Public riga1 As Integer
        Public riga2 As Integer
        Public riga3 As Integer
        Public ContaRotazioni As Integer
    End Structure

    ''' <summary>
    ''' DominiResistenza keeps nDom next to DatiR, whose elements pair a type string with their own
    ''' Dati array; the single shared instance is DomRes.
    ''' </summary>
    Public Structure DatiResistenza
        Public TipoDom As String
        Public Dati() As Double
    End Structure

    Public Structure DominiResistenza
        Public nDom As Integer
        Public DatiR() As DatiResistenza
    End Structure
    Public DomRes As DominiResistenza

    ''' <summary>
    ''' Point list: X and Y are parallel arrays of nPun entries (a Short); the single shared
    ''' instance is Diag.
    ''' </summary>
    Public Structure Diagramma
        Public nPun As Short
        Public X() As Double
        Public Y() As Double
    End Structure
    Public Diag As Diagramma

    ''' <summary>
    ''' FormaModale and FormaModaleRet below have the same fields, except that the per-mode results
    ''' are RisultatiGen here and RisultatiRet there. A copy between them must therefore go field by
    ''' field and convert those results.
    ''' </summary>
    Public Structure FormaModale
        Public ModPrinc As Short
        Public EigVal() As Double
        Public EigVet(,) As Double
        Public T() As Double
        Public Omega() As Double
        Public Beta() As Double
        Public Part() As Double
        Public MasMod() As Double
        Public Forze(,) As Double
        Public FX(,) As Double
        Public RMod() As RisultatiGen
        Public zita As Double
        Public Rgrec(,) As Double
    End Structure

    Public Structure FormaModaleRet
        Public ModPrinc As Short
        Public EigVal() As Double
        Public EigVet(,) As Double
        Public T() As Double
        Public Omega() As Double
        Public Beta() As Double
        Public Part() As Double
        Public MasMod() As Double
        Public Forze(,) As Double
        Public FX(,) As Double
        Public Rmod() As RisultatiRet
        Public zita As Double
        Public Rgrec(,) As Double
    End Structure
    ''' <summary>
    ''' Spatial counterpart of the modal shapes: Fsx, Fsy and Msz take the place of FX, and Rs takes
    ''' the place of the per-mode result records.
    ''' </summary>
    Public Structure FormaModaleSpa
        Public ModPrinc As Short
        Public EigVal() As Double
        Public EigVet(,) As Double
        Public T() As Double
        Public Omega() As Double
        Public Beta() As Double
        Public Part() As Double
        Public MasMod() As Double
        Public Forze(,) As Double
        Public Fsx(,) As Double
        Public Fsy(,) As Double
        Public Msz(,) As Double
        Public Rs(,) As Double 'risultante delle forze statiche equivalenti al modo
        Public zita As Double
        Public Rgrec(,) As Double 'risposta corretta statica dell'edificio
    End Structure

    ''' <summary>
    ''' The regular frame model, sized by Pilastri and Piani. DomB and DomR use the As Integer(,,)
    ''' form, which declares the same kind of 3-D array as DomB(,,) As Integer. It keeps its own
    ''' nPO/PO and nCar/Car lists, with CarRet loads and RisultatiRet results.
    ''' </summary>
    Public Structure TelaioRet
        Public Intest As String
        Public Pilastri As Integer
        Public Piani As Integer
        Public TraRig As Short
        Public Wnkl As Boolean
        Public AltVar As Boolean
        Public DL() As Double
        Public H(,) As Double
        Public HI() As Double
        Public NP() As Integer
        Public NB(,) As Integer
        Public NR(,) As Integer
        Public NF() As Integer
        Public DomB As Integer(,,)
        Public DomR As Integer(,,)
        Public BF() As Double
        Public KF() As Double
        Public TrRigFon(,) As Double
        Public TrRigPil(,,) As Double
        Public TrRigTra(,,) As Double

        Public nPO As Short
        Public IntestPO() As String
        Public PO() As Pushover
        Public nCar As Short
        Public IntestCar() As String
        Public Car() As CarRet
        Public Ris() As RisultatiRet
        Public FMod() As FormaModaleRet
    End Structure
    Public TelR As TelaioRet

    ''' <summary>
    ''' Load case for the regular frame. Q, MN and FYN are 2-D, QF, MNF and FYF are 1-D, and
    ''' MassaTot is kept apart from Mas.
    ''' </summary>
    Public Structure CarRet
        Public TipoAna As Short
        Public MoAn As Boolean
        Public IMom As Integer
        Public INod As Integer
        Public IOriz As Integer
        Public IVert As Integer
        Public Q(,) As Double
        Public QF() As Double
        Public MN(,) As Double
        Public MNF() As Double
        Public FYN(,) As Double
        Public FYF() As Double
        Public FX() As Double
        Public nMod As Integer
        Public Mas() As Double
        Public MassaTot As Double
        Public Spettro As DatiSpettro
    End Structure

    ''' <summary>
    ''' The spatial model, with shared instance TelS. TipoTel, X0, Y0 and Alfa are parallel arrays
    ''' over its frames, and each frame's data lives in TelR or TelG. Because those are arrays of
    ''' structures, a nested field such as TelS.TelG(i).PO(j) is changed in place when written
    ''' through the index.
    ''' </summary>
    Public Structure TelaioSpa
        Public Intest As String
        Public TZ As Integer
        Public PSZ As Integer
        Public PilZ As Integer
        Public ExistRet As Boolean
        Public TipoTel() As String
        Public X0() As Double
        Public Y0() As Double
        Public Alfa() As Double
        Public PilGr() As Integer
        Public TelR() As TelaioRet
        Public TelG() As TelaioGen
        Public nPilSpa As Integer
        Public NumerPil() As Integer
        Public SeqPil() As Integer
        Public nCar As Short
        Public IntestCar() As String
        Public Car() As CarSpa
        Public Ris() As RisultatiSpa
        Public TabPil() As CarSollPil
        Public FMod() As FormaModaleSpa
        Public Kss(,) As Double
        Public Ksp(,) As Double
        Public Kpp(,) As Double
        Public Klat(,) As Double
    End Structure
    Public TelS As TelaioSpa

    ''' <summary>
    ''' Per-column action tables: each 2-D array comes in P/T pairs, split by x and y for moments
    ''' and shears, plus NP and NT for axial values.
    ''' </summary>
    Public Structure CarSollPil
        Public MPx(,) As Double
        Public MTx(,) As Double
        Public MPy(,) As Double
        Public MTy(,) As Double
        Public VPx(,) As Double
        Public VTx(,) As Double
        Public VPy(,) As Double
        Public VTy(,) As Double
        Public NP(,) As Double
        Public NT(,) As Double
    End Structure

    ''' <summary>
    ''' Each Auto flag pairs with the value after it (AutoLs with Ls, AutoM with M, and so on
    ''' through AutoDef with Def); the single shared instance is Scala.
    ''' </summary>
    Public Structure ParametriScala
        Public AutoLs As Boolean
        Public AutoM As Boolean
        Public AutoV As Boolean
        Public AutoN As Boolean
        Public AutoDef As Boolean
        Public Ls As Single
        Public M As Single
        Public V As Single
        Public N As Single
        Public Def As Single
    End Structure
    Public Scala As ParametriScala

    ''' <summary>
    ''' Results of the general frame: Vb is one value, and the rest are 1-D or 2-D arrays. The check
    ''' arrays (M1chk to N2chk) are Single, while the values they pair with (M1 to N2) are Double.
    ''' </summary>
    Public Structure RisultatiGen
        Public R() As Double
        Public Vb As Double
        Public SpAs() As Double
        Public SpRe() As Double
        Public ForPia() As Double
        Public TagPia() As Double
        Public AzSquil(,) As Double
        Public AzVel(,) As Double
        Public AzVfix(,) As Double
        Public vx() As Double
        Public vy() As Double
        Public rot() As Double
        Public M1() As Double
        Public M2() As Double
        Public V1() As Double
        Public V2() As Double
        Public N1() As Double
        Public N2() As Double
        Public M1chk() As Single
        Public M2chk() As Single
        Public V1chk() As Single
        Public V2chk() As Single
        Public N1chk() As Single
        Public N2chk() As Single
        Public CarSoll() As CarSollGen
        Public RigTrasl() As Single
        Public fi1() As Double
        Public fi2() As Double
        Public Delta() As Double
    End Structure

    ''' <summary>
    ''' Results of the regular frame: most arrays are 2-D rather than 1-D as in RisultatiGen, and
    ''' the chk arrays are again Single beside Double values.
    ''' </summary>
    Public Structure RisultatiRet
        Public SpAs() As Double
        Public SpRe() As Double
        Public SqF(,,) As Double
        Public SqTrav() As Double
        Public vy(,) As Double
        Public rot(,) As Double
        Public MD(,) As Double
        Public MS(,) As Double
        Public VD(,) As Double
        Public VS(,) As Double
        Public MP(,) As Double
        Public MT(,) As Double
        Public VR(,) As Double
        Public SN(,) As Double
        Public RigTrasl(,) As Single
        Public MFD() As Double
        Public MFS() As Double
        Public VFD() As Double
        Public VFS() As Double
        Public MDchk(,) As Single
        Public MSchk(,) As Single
        Public VDchk(,) As Single
        Public VSchk(,) As Single
        Public MPchk(,) As Single
        Public MTchk(,) As Single
        Public VRchk(,) As Single
        Public SNchk(,) As Single
    End Structure
    ''' <summary>
    ''' Shared RisultatiGen instance, separate from the Ris arrays inside each frame.
    ''' </summary>
    Public RisCorr As RisultatiGen

    Public Structure RisultatiSpa
        Public Rs() As Double 'Soll_Eff
    End Structure

    ''' <summary>
    ''' Spectrum parameters, embedded by value in CarGen, CarRet, CarSpa and Pushover, so each of
    ''' them has its own copy of the scalars. The arrays are shared only when one structure is
    ''' assigned from another. Tsp and Asp are parallel arrays of abscissas and ordinates.
    ''' </summary>
    Public Structure DatiSpettro
        Public TipoSpettro As Short
        Public Alfa As Double
        Public Suolo As String                                   'N.T.C.
        Public CatTop As String                                  'N.T.C.
        Public PercPend As Single                                'N.T.C.
        Public CoeffS As Short                                   'N.T.C.
        Public Beta As Double
        Public I As Double
        Public q As Double
        Public Smorz As Double
        Public SmorzAP As Double
        Public Eta As Double
        Public EtaAP As Double
        Public S As Double
        Public Fo As Double
        Public TC_star As Double
        Public TB As Double                                      'TB <- TB x CC (N.T.C.)
        Public TC As Double                                      'TC <- TC x CC (N.T.C.)
        Public TD As Double                                      'TD <- TD x a/g (N.T.C.)
        Public TE As Double
        Public TF As Double
        Public Tiso As Double
        Public K1 As Double
        Public K2 As Double
        Public Rmin As Double
        Public nCop As Short
        Public Tsp() As Double    'ASCISSE
        Public Asp() As Double    'ORDINATE
    End Structure


    Public TmpProg As String
    ''' <summary>
    ''' PixW and PixH are declared together, so both are Integer.
    ''' </summary>
    Public PixW, PixH As Integer

    'per gestire l'operatività delle varie paginette
    Public SceltaVis As Short = 0
    ''' <summary>
    ''' CurrPO and CurrPasso start at 0, the lower bound of every .NET array, and VisualizzaPO
    ''' starts as False.
    ''' </summary>
    Public CurrPO As Integer = 0
    Public CurrPasso As Integer = 0
    Public VisualizzaPO As Boolean
End Module
