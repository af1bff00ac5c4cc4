''' <summary>
''' Every ECRDriver job on an Epson FP register (ECRType.EpsonFP over TCP), against the stand-in
''' stubs/Epson.vb on 127.0.0.1. A new stand-in per test: serial 99MEY123456, last closure 41, next
''' document 12.
''' </summary>
Public Class EpsonTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets a new Cassa, because xUnit builds the class anew for every test, and Dispose
    ''' releases it. Command logs and document counters therefore start clean in each test.
    ''' </summary>
    Private ReadOnly Cassa As New Stubs.Epson(0)
    Private ReadOnly Driver As ECRDriver.ECRDriver
    ''' <summary>
    ''' This is the serial number every receipt result and every Riferimento key is expected to
    ''' carry.
    ''' </summary>
    Private Const Matricola As String = "99MEY123456"
    ''' <summary>What every receipt sends before its rows: status check, RT reads, opening.</summary>
    Private Shared ReadOnly Apertura As String() = {"108801", "107401", "102801", "4014290", "113801", "321701", "107001", "205201", "10780130001"}

    Public Sub New()
        ' The driver talks to Cassa over TCP on the loopback address, through the port Cassa
        ' reports, with RT set to 1 and a fresh temporary folder as TicketsPath.
        Driver = AvviaDriver(New ECRStructure With {.Tipo = ECRType.EpsonFP, .Connessione = ConnectionType.Ethernet, .IPAddress = "127.0.0.1", .SocketPort = Cassa.Porta, .RT = 1, .TicketsPath = CartellaTemp()})
        Driver.Log = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Cassa.Dispose()
    End Sub

    ''' <summary>
    ''' Builds a bill row from its total, because Prezzo is Importo divided by Quantita. The amount
    ''' comes before department and quantity, so Riga(1, "Acqua", 3, 2, 2) is department 2, quantity
    ''' 2, unit price 1.5, amount 3.
    ''' </summary>
    Private Shared Function Riga(Tipo As Integer, Descrizione As String, Importo As Double, Optional Reparto As Integer = 1, Optional Quantita As Double = 1, Optional NoIva As Integer = 0) As ContoStru
        Return New ContoStru With {.Tipo = Tipo, .Descrizione = Descrizione, .Quantita = Quantita, .Prezzo = Importo / Quantita, .Importo = Importo, .RepartoCassa = Reparto, .NoIva = NoIva}
    End Function

    Private Function Vendi(ParamArray Conto As ContoStru()) As ErroriECRStru
        Return Driver.StampaScontrino(Conto)
    End Function

    ''' <summary>
    ''' Pads with spaces and then cuts to the width, so Testo("Caffe", 32) is "Caffe" plus 27
    ''' spaces, and a longer value loses its tail.
    ''' </summary>
    Private Shared Function Testo(Valore As String, Larghezza As Integer) As String
        Return Left(Valore & Space(Larghezza), Larghezza)
    End Function

    ''' <summary>
    ''' Expected sale command with the description in 32 columns, nine-digit cents and a two-digit
    ''' department. Voce("CAFFE", 110) ends in "000000110", "01", "1".
    ''' </summary>
    Private Shared Function Voce(Descrizione As String, Centesimi As Integer, Optional Reparto As Integer = 1) As String
        Return "108001" & Testo(Descrizione, 32) & "0001000" & Format(Centesimi, "000000000") & Format(Reparto, "00") & "1"
    End Function

    ''' <summary>
    ''' Expected payment command with a 25-column description, nine-digit cents and the suffix the
    ''' payment's department selects (see IlRepartoCassaSceglieIlPagamento).
    ''' </summary>
    Private Shared Function Pagamento(Descrizione As String, Centesimi As Integer, Suffisso As String) As String
        Return "108401" & Testo(Descrizione, 25) & Format(Centesimi, "000000000") & Suffisso
    End Function

    ''' <summary>
    ''' Key of Cassa.Scontrini and of the lookup sent before a refund or void: serial, day as
    ''' ddMMyyyy, then document and closure. Each number is zero-padded and cut to its last four
    ''' characters, so "12" becomes "0012".
    ''' </summary>
    Private Function Riferimento(Giorno As Date, Numero As String, Chiusura As String) As String
        Return Matricola & Format(Giorno, "ddMMyyyy") & Right("000" & Numero, 4) & Right("000" & Chiusura, 4)
    End Function

    ''' <summary>The job succeeded and the register got exactly these commands.</summary>
    Private Sub Eseguito(Esito As ErroriECRStru, ParamArray Comandi As String())
        Assert.Equal(-1, Esito.Esito)
        ' Cassa is new in every test, so this compares every command the test sent, not just the
        ' last job's.
        Assert.Equal(Comandi, Cassa.Comandi())
    End Sub

    ' --- One test per job ---

    <Fact>
    Public Sub StampaScontrinoLeggeIDatiRTEStampaLeRighe()
        ' The 4.10 payment row (Tipo -2) covers 1.10 plus 3.00 exactly.
        Dim Esito = Vendi(Riga(1, "Caffe", 1.1), Riga(1, "Acqua", 3, 2, 2), Riga(-2, "Contanti", 4.1))
        Assert.Equal(-1, Esito.Esito)
        ' Document 12 is Cassa's starting number, and closure 42 follows the last closure, 41.
        Assert.Equal({Matricola, "12", "42"}, {Esito.Matricola, Esito.nDocumento, Esito.Chiusura})
        ' Descriptions come out uppercase, and a quantity above 1 moves into the text as "2 X
        ' ACQUA" with the row total, 300 cents, rather than the unit price.
        Assert.Equal(Apertura.Concat({Voce("CAFFE", 110), Voce("2 X ACQUA", 300, 2), Pagamento("CONTANTI", 410, "0001")}), Cassa.Comandi())
        Assert.Equal(13, Cassa.ProssimoDocumento)
        ' A completed sale is recorded as "V" under its own reference.
        Assert.Equal("V", Cassa.Scontrini(Riferimento(Cassa.DataOra, "12", "42")))
    End Sub

    <Fact>
    Public Sub StampaScontrinoStringaConAppendiceEBarcode()
        ' Rows in the string are split on ";" and fields on ":". The next two arguments are the
        ' appendix and the barcode.
        Dim Esito = Driver.StampaScontrinoStringa("1:Caffe:1:1.10:1.10:1:22;-2:Bancomat:1:1.10:1.10:3:0", "Grazie", "8012345678901")
        Assert.Equal(-1, Esito.Esito)
        Assert.Equal({Matricola, "12", "42"}, {Esito.Matricola, Esito.nDocumento, Esito.Chiusura})
        ' The numeric barcode and the appendix come after the sale and before the payment, and the
        ' Bancomat row gets the suffix a department 3 payment gets.
        Assert.Equal(Apertura.Concat({Voce("CAFFE", 110), "10710128012345678901", "10780130101" & Testo("Grazie", 40), Pagamento("BANCOMAT", 110, "2011")}), Cassa.Comandi())
    End Sub

    <Fact>
    Public Sub ResoScontrinoRichiamaLoScontrinoEStampaIlReso()
        Dim Vendita = Vendi(Riga(1, "Caffe", 1.1), Riga(-2, "Contanti", 1.1))
        Dim Giorno = Cassa.DataOra.Date
        ' Counting the commands first lets the check below look only at what the refund sent.
        Dim Prima = Cassa.Comandi().Count
        Dim Esito = Driver.ResoScontrino({Riga(1, "Caffe", 1.1), Riga(-2, "Contanti", 1.1)}, Vendita.Matricola, Giorno, CInt(Vendita.Chiusura), CInt(Vendita.nDocumento))
        Assert.Equal(-1, Esito.Esito)
        Assert.Equal({Matricola, "13", "42"}, {Esito.Matricola, Esito.nDocumento, Esito.Chiusura})
        ' The refund repeats only the first eight opening commands. It then sends the lookup on
        ' the sale's reference, two header lines quoting closure 0042, document 0012, date and
        ' serial, and the row as a "108101" command instead of a sale.
        Assert.Equal(Apertura.Take(8).Concat({"92051" & Riferimento(Giorno, "12", "42"), "10780110101      DOCUMENTO DI RESO",
                     "10780140101REFUND 0042 0012 " & Format(Giorno, "ddMMyyyy") & " " & Matricola, "10780130001",
                     "108101" & Testo("CAFFE", 32) & "0001000" & "000000110" & "011", Pagamento("CONTANTI", 110, "0001")}), Cassa.Comandi().Skip(Prima))
        ' The refund is a new document, 13, in the same closure, and is marked "R" under its own
        ' number.
        Assert.Equal("R", Cassa.Scontrini(Riferimento(Giorno, "13", "42")))
    End Sub

    <Fact>
    Public Sub AnnullaScontrinoAnnullaLoScontrinoIndicato()
        Dim Vendita = Vendi(Riga(1, "Caffe", 1.1))
        Dim Giorno = Cassa.DataOra.Date
        Dim Prima = Cassa.Comandi().Count
        Assert.Equal(-1, Driver.AnnullaScontrino(Vendita.Matricola, Giorno, CInt(Vendita.Chiusura), CInt(Vendita.nDocumento)).Esito)
        ' A void sends no opening commands, only the lookup on the sold receipt and one line
        ' quoting 0042-0012 with the date as dd-MM-yyyy.
        Assert.Equal({"92052" & Riferimento(Giorno, "12", "42"), "10780140111ANNULLAMENTO N.0042-0012 del " & Format(Giorno, "dd-MM-yyyy")}, Cassa.Comandi().Skip(Prima))
        ' A void marks the original document 12 as "A" and issues no new number.
        Assert.Equal("A", Cassa.Scontrini(Riferimento(Giorno, "12", "42")))
    End Sub

    <Fact>
    Public Sub StampaNONFiscaleStampaTestoEBarcode()
        Dim Esito = Driver.StampaNONFiscale("Prima riga" & vbCrLf & "Seconda", "40", "8012345678901")
        ' Each CrLf-separated line becomes its own 40-column command. The barcode comes after the
        ' text and before the closing command.
        Eseguito(Esito, "108801", "107401", "102801", "106301", "1064011" & Testo("Prima riga", 40), "1064011" & Testo("Seconda", 40), "10710128012345678901", "106501")
    End Sub

    <Fact>
    Public Sub StampaNONFiscaleVuotaChiudeIlCollegamento()
        ' Text holding only a line break and a space counts as empty. The job answers 0 after the
        ' first three commands and opens no document.
        Assert.Equal(0, Driver.StampaNONFiscale(vbCrLf & " ", "40", "").Esito)
        Assert.Equal({"108801", "107401", "102801"}, Cassa.Comandi())
        ' Waiting for Cassa to see no open connection lets the next check confirm that the driver
        ' dropped the link after giving up.
        Attendi(Function() Cassa.Collegamenti = 0)
        Assert.Equal(0, Cassa.Collegamenti)
    End Sub

    <Fact>
    Public Sub StampaComandoLiberoRestituisceLaRisposta()
        Dim Esito = Driver.StampaComandoLibero("107001")
        Eseguito(Esito, "107001")
        ' Dati carries Cassa's raw answer to the free command.
        Assert.Contains("1070010012", Esito.Dati)
    End Sub

    <Fact>
    Public Sub LetturaFiscale()
        Eseguito(Driver.LetturaFiscale(), "200101")
    End Sub

    <Fact>
    Public Sub ChiusuraFiscaleConESenzaLetturaAvanzaLaChiusura()
        ' Across both calls the log reads: one reading, then two closures.
        Assert.Equal(-1, Driver.ChiusuraFiscale(1).Esito)
        Eseguito(Driver.ChiusuraFiscale(), "200101", "300101", "300101")
        Dim Esito = Vendi(Riga(1, "Caffe", 1.1))
        ' Two closures move closure 41 on to 43, so the next sale is document 1 of closure 44.
        Assert.Equal({"44", "1"}, {Esito.Chiusura, Esito.nDocumento})
    End Sub

    <Fact>
    Public Sub StampaMemoriaFiscale()
        ' Both dates go into one command as ddMMyy, start first: #1/2/2025# is 2 January, giving
        ' 020125, and the end gives 310125.
        Eseguito(Driver.StampaMemoriaFiscale(#1/2/2025#, #1/31/2025#), "301301020125310125")
    End Sub

    <Fact>
    Public Sub StampaGiornaleDiFondo()
        Eseguito(Driver.StampaGiornaleDiFondo(#1/2/2025#, #1/31/2025#), "309901020125310125")
    End Sub

    <Fact>
    Public Sub LeggiDataOraCassaLeggeLOrologioDellaCassa()
        Cassa.DataOra = #3/5/2025 10:30:00 AM#
        Dim Esito = Driver.LeggiDataOraCassa()
        Eseguito(Esito, "4201")
        ' Cassa's clock for 5 March 10:30 comes back in Dati as dd/MM/yyyy HH:mm.
        Assert.Equal("05/03/2025 10:30", Esito.Dati)
    End Sub

    <Fact>
    Public Sub ScriviDisplay()
        ' Both display lines are padded to 20 columns inside one command.
        Eseguito(Driver.ScriviDisplay("Benvenuti", "Totale 4,10"), "1062012" & Testo("Benvenuti", 20) & Testo("Totale 4,10", 20) & "01")
    End Sub

    <Fact>
    Public Sub ApriCassetto()
        Eseguito(Driver.ApriCassetto(), "105001")
    End Sub

    <Fact>
    Public Sub GetStatoCassaLeggeStatoMatricolaEGiornale()
        Cassa.FilesPendenti = 3
        Cassa.OccupazioneDGFE = 37
        Dim Stato = Driver.GetStatoCassa()
        Assert.Equal(-1, Stato.Esito)
        Assert.Equal(Matricola, Stato.Matricola)
        ' Pending files and DGFE occupancy are Cassa's settings read back, and IDStato 4 pairs
        ' with the text "IN SERVIZIO".
        Assert.Equal({4, 3, 37}, {Stato.IDStato, Stato.FilesPendenti, Stato.OccupazioneDGFE})
        Assert.Equal("IN SERVIZIO", Stato.Stato)
        ' Reading the status uses its own three commands and none of the receipt's first three.
        Assert.Equal({"113801", "321701", "107701"}, Cassa.Comandi())
    End Sub

    ' --- The rules the jobs rest on ---

    <Fact>
    Public Sub UnComandoRifiutatoDallaCassaFermaIlLavoro()
        ' Cassa refuses commands with this prefix. The Riga(4, ...) row below produces one, so the
        ' receipt stops there.
        Cassa.Rifiuta = "1083"
        Dim Esito = Vendi(Riga(1, "Caffe", 1.1), Riga(4, "", 0.1), Riga(-2, "Contanti", 1))
        Assert.Equal(CInt(ECRErrors.ECR_ErroreFunzioneNonAbilitata), Esito.Esito)
        Assert.Equal({"", "", ""}, {Esito.Matricola, Esito.nDocumento, Esito.Chiusura})
        ' After the refused row, serial, document and closure stay empty and no payment command
        ' goes out.
        Assert.DoesNotContain(Cassa.Comandi(), Function(c) c.StartsWith("1084"))
        Cassa.Rifiuta = "2001"
        Cassa.CodiceErrore = "01"
        ' A refusal with error code 01 maps to StampanteInErrore.
        Assert.Equal(CInt(ECRErrors.StampanteInErrore), Driver.LetturaFiscale().Esito)
        ' Code 05 (already done) counts as done.
        Cassa.CodiceErrore = "05"
        Assert.Equal(-1, Driver.LetturaFiscale().Esito)
    End Sub

    <Fact>
    Public Sub LoStatoDellaStampanteFermaOAvvisaLoScontrino()
        Cassa.StatoStampante = "3"
        ' Printer status 3 maps to StampanteAperta. A cover-open message also goes to the
        ' display's first line, with the second left blank.
        Assert.Equal(CInt(ECRErrors.StampanteAperta), Vendi(Riga(1, "Caffe", 1.1)).Esito)
        Assert.Contains("1062012" & Testo("COPERCHIO APERTO", 20) & Space(20) & "01", Cassa.Comandi())
        Cassa.StatoStampante = "0"
        Cassa.StatoDGFE = "5"
        Assert.Equal(CInt(ECRErrors.StampanteInErrore), Vendi(Riga(1, "Caffe", 1.1)).Esito)
        ' DGFE status 5 stops the receipt before any sale row is sent.
        Assert.DoesNotContain(Cassa.Comandi(), Function(c) c.StartsWith("1080"))
        ' DGFE nearly full: the receipt prints, then the warning document.
        Cassa.StatoDGFE = "1"
        Dim Esito = Vendi(Riga(1, "Caffe", 1.1))
        Assert.Equal(-1, Esito.Esito)
        Assert.Equal("12", Esito.nDocumento)
        ' With no payment row the receipt closes on a zero cash payment, and everything after that
        ' payment is the warning document.
        Dim Avviso = Cassa.Comandi().SkipWhile(Function(c) c <> Pagamento("CONTANTI", 0, "0001")).Skip(1).ToList()
        Assert.Equal(11, Avviso.Count)
        ' The warning runs to 11 commands: opening, heading line, further text lines, closing.
        Assert.Equal({"106301", "1064011" & Testo("--- ATTENZIONE ---", 40), "106501"}, {Avviso(0), Avviso(1), Avviso(10)})
    End Sub

    <Fact>
    Public Sub OgniTipoDiRigaHaIlSuoComando()
        Dim Esito = Vendi(Riga(2, "Bevande", 0), Riga(1, "Totale menu", 10, 2), Riga(1, "Libro", 5, 3, NoIva:=1),
                          Riga(1, "Bollo", 2, 4, NoIva:=2), Riga(1, "Servizio", 1, 4, NoIva:=3), Riga(4, "", 1, 2),
                          Riga(6, "", 0.5, 2), Riga(3, "", 0), Riga(5, "", 0.5), Riga(-1, "RSSMRA80A01H501U", 0),
                          Riga(-1, "01234567890", 0), Riga(-2, "Contanti", 17))
        Assert.Equal(-1, Esito.Esito)
        ' Type 2 prints its text, and "Totale" comes out with a zero. NoIva 1 adds a "109001"
        ' command after the sale, NoIva 2 replaces the sale with it, and NoIva 3 adds it with the
        ' amount twice. Types 4, 6 and 5 give ABBUONO, MAGGIORAZIONE and SCONTI, type 3 at zero
        ' sends nothing, and 16-character and 11-digit Tipo -1 texts use different commands.
        Assert.Equal(Apertura.Concat({"106601BEVANDE", Voce("T0TALE MENU", 1000, 2),
                     Voce("LIBRO", 500, 3), "109001" & Testo("LIBRO", 32) & "000000500" & "01" & "03" & "1",
                     "109001" & Testo("BOLLO", 32) & "000000200" & "00" & "04" & "1",
                     Voce("SERVIZIO", 100, 4), "109001" & Testo("SERVIZIO", 32) & "000000100" & "000000100" & "02" & "04" & "1",
                     "108301" & Testo("ABBUONO", 25) & "000000100" & "0021", "108301" & Testo("MAGGIORAZIONE", 25) & "000000050" & "5021",
                     "108301" & Testo("SCONTI", 25) & "000000050" & "1001", "106101RSSMRA80A01H501U", "10600101234567890",
                     Pagamento("CONTANTI", 1700, "0001")}), Cassa.Comandi())
        ' 17.00 equals 18.00 of sales, less the 1.00 allowance, plus 0.50 surcharge, less 0.50
        ' discount, so the payment closes the receipt.
        Assert.Equal(13, Cassa.ProssimoDocumento)
    End Sub

    <Fact>
    Public Sub IlRepartoCassaSceglieIlPagamento()
        ' The payment row's RepartoCassa picks the suffix: 3 gives 2011, 2 gives 2001, 4 gives
        ' 5021, 5 gives 5031, 6 gives 4011 with its own description, 7 gives 6011 and 1 gives
        ' 0001.
        Dim Esito = Vendi(Riga(1, "Menu", 28), Riga(-2, "Carta", 1, 3), Riga(-2, "Assegno", 1, 2), Riga(-2, "Voucher", 1, 4),
                          Riga(-2, "Buono", 1, 5), Riga(-2, "Ticket", 1, 6), Riga(-2, "Speciale", 1, 7), Riga(-2, "Contanti", 22, 1))
        Assert.Equal(-1, Esito.Esito)
        ' Skipping Apertura.Length + 1 drops the opening and the single sale row. 6.00 plus 22.00
        ' covers the 28.00 sale.
        Assert.Equal({Pagamento("CARTA", 100, "2011"), Pagamento("ASSEGNO", 100, "2001"), Pagamento("VOUCHER", 100, "5021"),
                     Pagamento("BUONO", 100, "5031"), Pagamento(" TICKET BP", 100, "4011"), Pagamento("SPECIALE", 100, "6011"),
                     Pagamento("CONTANTI", 2200, "0001")}, Cassa.Comandi().Skip(Apertura.Length + 1))
        ' Only the payment that covers the total closes the receipt.
        Assert.Equal(13, Cassa.ProssimoDocumento)
        ' Without a payment row the receipt closes with cash for the rest.
        Esito = Vendi(Riga(1, "Menu", 28))
        Assert.Equal("13", Esito.nDocumento)
        Assert.Equal(Pagamento("CONTANTI", 0, "0001"), Cassa.Comandi().Last())
        ' The second receipt, with no payment row, becomes document 13, ends on zero cash and
        ' moves the counter to 14.
        Assert.Equal(14, Cassa.ProssimoDocumento)
    End Sub

    <Fact>
    Public Sub AppendiceBarcodeELotteriaPrecedonoIlPagamento()
        Dim Esito = Driver.StampaScontrino({Riga(1, "Caffe", 1.1), Riga(-2, "Contanti", 1.1)}, "Grazie" & vbCrLf & "Arrivederci", "ABC-123", "LOTT1234")
        Assert.Equal(-1, Esito.Esito)
        ' The appendix lines get consecutive numbers, the alphanumeric barcode uses another
        ' command than the numeric one, and the lottery code is padded to 20 characters before the
        ' payment.
        Assert.Equal(Apertura.Concat({Voce("CAFFE", 110), "1075019011008000091ABC-123", "10780130101" & Testo("Grazie", 40),
                     "10780130201" & Testo("Arrivederci", 40), "113501LOTT1234" & Space(12), Pagamento("CONTANTI", 110, "0001")}), Cassa.Comandi())
        ' A refused barcode stops the receipt: no appendix, no payment.
        Cassa.Rifiuta = "1075"
        Cassa.CodiceErrore = "01"
        Assert.Equal(CInt(ECRErrors.StampanteInErrore), Driver.StampaScontrino({Riga(1, "Caffe", 1.1), Riga(-2, "Contanti", 1.1)}, "Grazie", "ABC-123").Esito)
        Assert.Equal("1075019011008000091ABC-123", Cassa.Comandi().Last())
    End Sub

    <Fact>
    Public Sub ResoEAnnulloVoglionoUnoScontrinoVenduto()
        Dim Vendita = Vendi(Riga(1, "Caffe", 1.1))
        Dim Giorno = Cassa.DataOra.Date
        ' Document 99 was never issued, so the refund answers 0 and sends no refund row.
        Assert.Equal(0, Driver.ResoScontrino({Riga(1, "Caffe", 1.1)}, Matricola, Giorno, 42, 99).Esito)
        Assert.DoesNotContain(Cassa.Comandi(), Function(c) c.StartsWith("1081"))
        Assert.Equal(-1, Driver.AnnullaScontrino(Matricola, Giorno, 42, 12).Esito)
        ' Voiding document 12 a second time answers 0, and so does refunding it afterwards.
        Assert.Equal(0, Driver.AnnullaScontrino(Matricola, Giorno, 42, 12).Esito)
        Assert.Equal(0, Driver.ResoScontrino({Riga(1, "Caffe", 1.1)}, Matricola, Giorno, 42, 12).Esito)
        ' Only one void line ever reached Cassa.
        Assert.Equal({"10780140111ANNULLAMENTO N.0042-0012 del " & Format(Giorno, "dd-MM-yyyy")}, Cassa.Comandi().Where(Function(c) c.StartsWith("1078014")))
    End Sub
End Class
