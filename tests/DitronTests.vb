Imports Stubs

''' <summary>
''' Every ECRDriver job on a Ditron register (WinEcrComMod), against the stand-in of its WinECRCom
''' driver program in a temporary exchange folder.
''' </summary>
Public Class DitronTests
    Implements IDisposable

    Private Const Serie As String = "72DTR000123"
    ''' <summary>
    ''' Each instance, one per test, gets its own temporary folder.
    ''' </summary>
    Private ReadOnly Cartella As String = CartellaTemp()
    Private ReadOnly Cassa As Ditron
    Private ReadOnly Registratore As ECRStructure
    Private ReadOnly Driver As ECRDriver.ECRDriver
    ''' <summary>
    ''' Today as ddMMyy, the form used in INP NUM and DOCANNULLO lines.
    ''' </summary>
    Private ReadOnly Oggi As String = Format(Date.Today, "ddMMyy")

    Public Sub New()
        Cassa = New Ditron(Path.Combine(Cartella, "scambio"), Serie)
        Registratore = New ECRStructure With {.Tipo = ECRType.Ditron_WinECRCom, .RT = 1, .TicketsPath = Cassa.Cartella, .DriverPath = Cartella}
        Driver = AvviaDriver(Registratore)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Cassa.Dispose()
    End Sub

    ''' <summary>
    ''' Unlike the Custom KR helper, Prezzo is the whole amount whatever the quantity, and Tipo is a
    ''' Double.
    ''' </summary>
    Private Shared Function Riga(Tipo As Double, Descrizione As String, Importo As Double, Optional Reparto As Integer = 1, Optional NoIva As Integer = 0, Optional Quantita As Double = 1) As ContoStru
        Return New ContoStru With {.Tipo = Tipo, .Descrizione = Descrizione, .Quantita = Quantita, .Prezzo = Importo, .Importo = Importo, .RepartoCassa = Reparto, .NoIva = NoIva}
    End Function

    Private Shared Function Caffe() As ContoStru()
        Return {Riga(1, "Caffe", 1.2), Riga(-2, "Contanti", 1.2)}
    End Function

    Private Function Info(Codice As Integer, Nome As String) As String
        ' Builds the INFO line that names a return file under Temp in the exchange folder.
        Return "INFO CODICE=" & Codice & ", FILE='" & Cassa.Cartella & "\Temp\" & Nome & "'"
    End Function

    ''' <summary>The query an RT receipt sends first, and repeats at the top of the receipt file.</summary>
    Private Function Interroga() As String()
        Return {"RESPRN", "CLEAR", "Chiave Reg", Info(1, "RetDitron.TXT"), Info(10, "RetDitron2.TXT"), "Chiave Reg"}
    End Function

    ''' <summary>The last commands the stand-in received, as many as Attesi.</summary>
    Private Sub FineGiornale(ParamArray Attesi As String())
        Dim Giornale = Cassa.Comandi()
        ' Compares only the tail of the log, as long as Attesi, so earlier commands do not matter.
        Assert.Equal(Attesi, Giornale.Skip(Giornale.Count - Attesi.Length).ToArray())
    End Sub

    Private Sub Documento(Esito As ErroriECRStru, Chiusura As String, Numero As String)
        Assert.Equal(-1, Esito.Esito)
        Assert.Equal({Serie, Chiusura, Numero}, {Esito.Matricola, Esito.Chiusura, Esito.nDocumento})
    End Sub

    <Fact>
    Public Sub StampaScontrinoRestituisceMatricolaChiusuraEDocumento()
        Documento(Driver.StampaScontrino(Caffe()), "0001", "0001")
        ' The query goes out once alone and again at the head of the receipt file. Then come the
        ' sale, uppercased at two decimals, and the close with payment type 1.
        Assert.Equal(Interroga().Concat(Interroga()).Concat({"vend rep=1, pre=1.20, des='CAFFE'", "chius T=1, imp=1.20"}), Cassa.Comandi())
        Documento(Driver.StampaScontrino(Caffe()), "0001", "0002")
    End Sub

    <Fact>
    Public Sub StampaScontrinoStringaSuCassaNonRT()
        Registratore.RT = 0
        ' The string's sixth field gives rep=2 on the sale and T=3 on the payment; the price sent
        ' is the row amount, 1.00.
        Dim Esito = Driver.StampaScontrinoStringa("1:Acqua:2:0.50:1.00:2:10;-2:Carta:0:0:1.00:3:0;")
        Assert.Equal(-1, Esito.Esito)
        Assert.Equal("", Esito.Matricola & Esito.Chiusura & Esito.nDocumento)
        Assert.Equal({"vend rep=2, pre=1.00, des='ACQUA'", "chius T=3, imp=1.00"}, Cassa.Comandi())
        Assert.Equal(1, Cassa.Documento)
    End Sub

    <Fact>
    Public Sub TipiDiRigaELotteria()
        Dim Conto = {Riga(1, "Pane", 2.5, Reparto:=2), Riga(1, "Vino", 10, Reparto:=0, NoIva:=2), Riga(1, "Dolce", 3, NoIva:=1),
            Riga(1, "Cena", 20, NoIva:=3), Riga(2, "Grazie", 0), Riga(3, "Subtotale", 35.5), Riga(4, "Sconto", -1.5),
            Riga(5, "Maggiorazione", 1), Riga(6, "Trasporto", 5, Reparto:=3, Quantita:=10), Riga(-1, "RSSMRA80A01H501U", 0),
            Riga(-1, "Nota di dodici", 0), Riga(1, "Acqua", 1), Riga(4, "Sconto", -0.5), Riga(-2, "Contanti", 40)}
        Documento(Driver.StampaScontrino(Conto, LotteryCode:="ABCD1234"), "0001", "0001")
        ' The lottery code goes first as two INP lines. Reparto 0 falls back to rep=1. NoIva 1 and
        ' 3 add an OMAGGIO or BUONO MONOUSO line at the same price, and NoIva 2 marks STOACC.
        ' Discounts are sent as positive values. Type 6 becomes a sale prefixed with its quantity
        ' as a percentage. The 16-character code goes out as INP TERM=61 and term 49, while the
        ' 14-character note sends nothing.
        FineGiornale("Chiave Reg", "INP TERM=167", "INP ALFA='ABCD1234', TERM=145",
            "vend rep=2, pre=2.50, des='PANE'", "vend rep=1, pre=10.00, des='VINO',STOACC",
            "vend rep=1, pre=3.00, des='DOLCE'", "vend rep=1, pre=3.00, des='OMAGGIO',OMAGGIO",
            "vend rep=1, pre=20.00, des='CENA'", "vend rep=1, pre=20.00, des='BUONO MONOUSO',BUOMON",
            "prmsg riga='GRAZIE'", "subt", "sconto val=1.50", "subt", "sconto val=1.00", "subt", "vend rep=3, pre=5.00, des='10% TRASPORTO'",
            "INP TERM=61", "INP alfa='RSSMRA80A01H501U',term = 49", "vend rep=1, pre=1.00, des='ACQUA'", "sconto val=0.50", "chius T=1, imp=40.00")
    End Sub

    <Fact>
    Public Sub LApostrofoNonChiudeIlCampoTraApici()
        Documento(Driver.StampaScontrino({Riga(1, "Caffe d'orzo", 1.2), Riga(2, "All'anno prossimo", 0), Riga(-2, "Contanti", 1.2)}), "0001", "0001")
        ' Apostrophes become spaces, so they cannot end the quoted field early.
        FineGiornale("vend rep=1, pre=1.20, des='CAFFE D ORZO'", "prmsg riga='ALL ANNO PROSSIMO'", "chius T=1, imp=1.20")
    End Sub

    <Fact>
    Public Sub PagamentiPerRepartoCassaConAllegati()
        Dim Conto = {Riga(1, "Pane", 6), Riga(-2, "Carta", 5, Reparto:=2), Riga(-2, "Contanti", 0, Reparto:=0)}
        Documento(Driver.StampaScontrino(Conto, "Grazie" & vbCrLf & "a presto", "abc123"), "0001", "0001")
        ' A payment with amount 0 closes with just its type. Footer lines keep their case, while
        ' the barcode is uppercased; this alphanumeric code and the all-digit one below give
        ' different barcode lines.
        FineGiornale("vend rep=1, pre=6.00, des='PANE'", "alleg on", "chius T=2, imp=5.00", "chius T=1", "alleg riga='Grazie'", "alleg riga='a presto'",
            "alleg riga ='ABC123', barcode=158, Scala=1 ,OPZIONE_1=2", "alleg fine")
        ' Without a payment row the receipt closes with payment type 1.
        Documento(Driver.StampaScontrino({Riga(1, "Pane", 6)}, "", "80012345"), "0001", "0002")
        FineGiornale("vend rep=1, pre=6.00, des='PANE'", "alleg on", "chius T=1", "alleg riga ='80012345', barcode=1", "alleg fine")
    End Sub

    <Fact>
    Public Sub ResoScontrinoRiferisceLoScontrinoEmesso()
        Driver.StampaScontrino(Caffe())
        Documento(Driver.ResoScontrino(Caffe(), Serie, Now, 1, 1), "0001", "0002")
        ' The refund names the serial, then the closure and document as 00010001, then the date,
        ' and it gets the next document, 0002.
        FineGiornale("Chiave Reg", "INP TERM=180", "INP TERM=145", "INP ALFA='" & Serie & "', TERM=145", "INP ALFA='00010001', TERM=145",
            "INP NUM=" & Oggi & ", TERM=145", "CLEAR", "vend rep=1, pre=1.20, des='CAFFE'", "chius ")
    End Sub

    <Fact>
    Public Sub AnnullaScontrinoVerificaLaMatricolaEAnnulla()
        Driver.StampaScontrino(Caffe())
        Assert.Equal(-1, Driver.AnnullaScontrino(Serie, Date.Today, 1, 1).Esito)
        FineGiornale(Info(1, "RetDitron.TXT"), "Chiave Reg", "DOCANNULLO NUMSCO=0001, ZNUMBER=0001, DATASCO=" & Oggi & ", MATR='" & Serie & "', AUTOMATICO")
        Assert.Equal(2, Cassa.Documento)
    End Sub

    <Fact>
    Public Sub AnnullaScontrinoManualeInviaLeRighe()
        Driver.StampaScontrino(Caffe())
        Assert.Equal(-1, Driver.AnnullaScontrinoManuale(Serie, Date.Today, 1, 1, Caffe()).Esito)
        ' The manual void opens with INP TERM=188, where the refund uses 180, and then sends the
        ' rows.
        FineGiornale("CLEAR", "CHIAVE REG", "INP TERM=188", "INP TERM=145", "INP ALFA='" & Serie & "', TERM=145", "INP ALFA='00010001', TERM=145",
            "INP NUM=" & Oggi & ", TERM=145", "CLEAR", "vend rep=1, pre=1.20, des='CAFFE'", "CHIUS")
        Assert.Equal(2, Cassa.Documento)
    End Sub

    <Fact>
    Public Sub AnnullaScontrinoManualeStringa()
        Driver.StampaScontrino(Caffe())
        Assert.Equal(-1, Driver.AnnullaScontrinoManualeStringa(Serie, Date.Today, 1, 1, "1:Caffe:1:1.20:1.20:1:10;-2:Contanti:0:0:1.20:1:0").Esito)
        FineGiornale("INP NUM=" & Oggi & ", TERM=145", "CLEAR", "vend rep=1, pre=1.20, des='CAFFE'", "CHIUS")
    End Sub

    <Fact>
    Public Sub StampaNONFiscaleConTotaleEBarcode()
        Assert.Equal(-1, Driver.StampaNONFiscale("Conto tavolo 4" & vbCrLf & "Totale" & Space(40) & "12.50", "40", "123").Esito)
        ' The "Totale" line is printed as "TOT." with its spacing shortened. The three-digit
        ' barcode goes out with barcode=1.
        Assert.Equal({"nofis apri", "nofis riga='CONTO TAVOLO 4'", "nofis riga='TOT." & Space(31) & " 12.50'", "nofis riga='123', barcode=1", "nofis chiudi"}, Cassa.Comandi())
        ' Blank text sends nothing.
        Assert.Equal(0, Driver.StampaNONFiscale(vbCrLf & "  ", "40", "").Esito)
        ' Blank text answers 0 and sends nothing. Non-fiscal text does not move the document
        ' counter.
        Assert.Equal(5, Cassa.Comandi().Count)
        Assert.Equal(0, Cassa.Documento)
    End Sub

    <Fact>
    Public Sub StampaComandoLibero()
        Assert.Equal(-1, Driver.StampaComandoLibero("report num=1").Esito)
        Assert.Equal({"report num=1"}, Cassa.Comandi())
    End Sub

    <Fact>
    Public Sub LetturaFiscale()
        Assert.Equal(-1, Driver.LetturaFiscale(1).Esito)
        Assert.Equal({"Chiave Lett", "report num=4", "Chiave Reg"}, Cassa.Comandi())
    End Sub

    <Fact>
    Public Sub ChiusuraFiscaleAvanzaLaChiusura()
        Driver.StampaScontrino(Caffe())
        Assert.Equal(-1, Driver.ChiusuraFiscale(1).Esito)
        ' A closure turns the key to Azz and Z, then back to Reg. The next receipt starts closure
        ' 0002 at document 0001.
        FineGiornale("Chiave Azz", "azzgio tipo=3", "CHIAVE Z", "INP NUM = 99, TERM = 145", "Chiave Reg")
        Documento(Driver.StampaScontrino(Caffe()), "0002", "0001")
    End Sub

    <Fact>
    Public Sub ApriCassetto()
        Assert.Equal(-1, Driver.ApriCassetto().Esito)
        Assert.Equal({"Chiave Reg", "inp term=37"}, Cassa.Comandi())
    End Sub

    <Fact>
    Public Sub GetStatoCassa()
        Cassa.Pendenti = 2
        Driver.StampaScontrino(Caffe())
        Dim Stato = Driver.GetStatoCassa()
        Assert.Equal(-1, Stato.Esito)
        Assert.Equal({Serie, "0001", "0002", "IN SERVIZIO"}, {Stato.Matricola, Stato.UltimaChiusura, Stato.UltimoDocumento, Stato.Stato})
        Assert.Equal({4, 2, -1}, {Stato.IDStato, Stato.FilesPendenti, Stato.OccupazioneDGFE})
        ' Two pending files are reported as 2, and the memory occupation as -1.
        FineGiornale(Info(19, "RetDitron.TXT"), "Chiave Reg", "INFO CODICE=20,  FILE='" & Cassa.Cartella & "\Temp\RetDitron.TXT'", "Chiave Reg")
    End Sub

    <Fact>
    Public Sub StampeDaMemoriaDataEDisplayNonDisponibili()
        ' These four jobs answer 10 and send nothing.
        Assert.Equal({10, 10, 10, 10}, {Driver.StampaMemoriaFiscale(Date.Today, Date.Today).Esito, Driver.StampaGiornaleDiFondo(Date.Today, Date.Today).Esito,
            Driver.LeggiDataOraCassa().Esito, Driver.ScriviDisplay("Ciao", "").Esito})
        Assert.Empty(Cassa.Comandi())
    End Sub

    <Fact>
    Public Sub RiferimentiDiResoEAnnulloNonValidi()
        Driver.StampaScontrino(Caffe())
        ' The register refuses a refund of a document it never issued, or issued on another day.
        Dim Reso = Driver.ResoScontrino(Caffe(), Serie, Date.Today, 1, 5)
        ' A refund of a document never issued, or of one from another day, answers 5 with an empty
        ' triple.
        Assert.Equal(5, Reso.Esito)
        Assert.Equal("", Reso.Matricola & Reso.Chiusura & Reso.nDocumento)
        Assert.Equal(5, Driver.ResoScontrino(Caffe(), Serie, Date.Today.AddDays(-1), 1, 1).Esito)
        ' A void on another serial is stopped by the driver before DOCANNULLO; one of an unknown
        ' document by the register.
        Assert.Equal(0, Driver.AnnullaScontrino("99XYZ000001", Date.Today, 1, 1).Esito)
        Assert.DoesNotContain(Cassa.Comandi(), Function(c) c.StartsWith("DOCANNULLO"))
        ' Neither refused void issues a document: the counter stays at the one receipt.
        Assert.Equal(0, Driver.AnnullaScontrino(Serie, Date.Today, 1, 7).Esito)
        Assert.Equal(0, Driver.AnnullaScontrinoManuale(Serie, Date.Today, 2, 1, Caffe()).Esito)
        Assert.Equal(1, Cassa.Documento)
    End Sub

    <Fact>
    Public Sub ComandoRifiutatoDalRegistratore()
        Cassa.Rifiuta = "chius"
        Dim Esito = Driver.StampaScontrino(Caffe())
        Assert.Equal(5, Esito.Esito)
        Assert.Equal("", Esito.Matricola & Esito.Chiusura & Esito.nDocumento)
        ' The refused close leaves no document counted, so the next receipt is still 0001.
        Assert.Equal(0, Cassa.Documento)
        Documento(Driver.StampaScontrino(Caffe()), "0001", "0001")
    End Sub

    <Fact>
    Public Sub StatoCheChiedeLaChiusuraBloccaLoScontrino()
        ' Status 6 still answers -1 from GetStatoCassa, but receipts answer 5 until a closure has
        ' run.
        Cassa.Stato = 6
        Dim Stato = Driver.GetStatoCassa()
        Assert.Equal({6, -1}, {Stato.IDStato, Stato.Esito})
        Assert.Equal("Effettuare Chiusura", Stato.Stato)
        Assert.Equal(5, Driver.StampaScontrino(Caffe()).Esito)
        Assert.Equal(-1, Driver.ChiusuraFiscale().Esito)
        Documento(Driver.StampaScontrino(Caffe()), "0002", "0001")
    End Sub

    <Fact>
    Public Sub CartellaMancanteONessunaRisposta()
        ' The counter cannot be written: nothing is sent and the job fails.
        Registratore.DriverPath = Path.Combine(Cartella, "manca")
        Assert.Equal(5, Driver.ApriCassetto().Esito)
        Assert.Empty(Cassa.Comandi())
        ' The driver program does not answer: the status query gives up after its short wait.
        Registratore.DriverPath = Cartella
        Cassa.Dispose()
        Assert.Equal(5, Driver.GetStatoCassa().Esito)
    End Sub
End Class
