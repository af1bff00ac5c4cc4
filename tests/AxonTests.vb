Imports Stubs

''' <summary>
''' Axon FP (ECRType 8) through ECRDriver against stubs/Axon.vb, over the exchange files, TCP and
''' UDP. Off the File connection DriverPath stays empty, so a fall-back to the files would fail.
''' </summary>
Public Class AxonTests
    Implements IDisposable

    Private Cassa As Axon
    Private Driver As ECRDriver.ECRDriver
    Private Shared ReadOnly Data As New Date(2024, 3, 5)
    ''' <summary>
    ''' Every Theory fed from here runs once for each of the exchange files, TCP and UDP.
    ''' </summary>
    Public Shared ReadOnly Connessioni As New TheoryData(Of ConnectionType) From {ConnectionType.File, ConnectionType.Ethernet, ConnectionType.EthernetUDP}

    ''' <summary>
    ''' Opzioni goes through unchanged as the driver's Options string; only
    ''' SenzaAttesaNelleOpzioniIDatiRTArrivanoLoStesso changes it, turning the fifth field from 100
    ''' to 0.
    ''' </summary>
    Private Sub Avvia(Connessione As ConnectionType, Optional RT As Integer = 1, Optional Opzioni As String = ";;;;100;2000")
        Dim Cartella As String = CartellaTemp()
        Dim DriverPath As String = Path.Combine(Cartella, "driver")
        Dim TicketsPath As String = Path.Combine(Cartella, "tickets")
        If Connessione = ConnectionType.File Then
            Cassa = New Axon(0, DriverPath, TicketsPath)
        Else
            Cassa = New Axon()
            DriverPath = ""
        End If
        Driver = AvviaDriver(New ECRStructure With {.Tipo = ECRType.AxonFP, .RT = RT, .Connessione = Connessione, .DriverPath = DriverPath, .TicketsPath = TicketsPath,
                                                    .IPAddress = "127.0.0.1", .SocketPort = Cassa.Porta, .Options = Opzioni})
    End Sub

    ''' <summary>The journal once it holds n commands: the sends that do not wait return before the stand-in reads them.</summary>
    Private Function Giornale(n As Integer) As List(Of String)
        ' After the three-second deadline the journal is returned as it stands, so a missing
        ' command fails the assertion instead of hanging the test.
        Dim Fine As Date = Now.AddSeconds(3)
        Do While Cassa.Comandi().Count < n AndAlso Now < Fine
            Threading.Thread.Sleep(20)
        Loop
        Return Cassa.Comandi()
    End Function

    ''' <summary>
    ''' Prezzo and Importo are both set to Importo, so the amount is never multiplied by Quantita;
    ''' Tipo 1 is a sale and -2 a payment in these tests.
    ''' </summary>
    Private Shared Function Riga(Tipo As Integer, Descrizione As String, Importo As Double, Optional Reparto As Integer = 1, Optional Aliquota As Double = 0, Optional NoIva As Integer = 0, Optional Quantita As Double = 1) As ContoStru
        Return New ContoStru With {.Tipo = Tipo, .Descrizione = Descrizione, .Quantita = Quantita, .Prezzo = Importo, .Importo = Importo, .RepartoCassa = Reparto, .Aliquota = Aliquota, .NoIva = NoIva}
    End Function

    ''' <summary>
    ''' Joins rows with CRLF, which is how one multi-row command appears as a single journal entry.
    ''' </summary>
    Private Shared Function Righe(ParamArray Testo() As String) As String
        Return String.Join(vbCrLf, Testo)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Cassa is still Nothing when a test fails before Avvia creates it.
        Cassa?.Dispose()
    End Sub

    <Theory, MemberData(NameOf(Connessioni))>
    Public Sub StampaScontrinoRendeMatricolaChiusuraEDocumento(Connessione As ConnectionType)
        Avvia(Connessione)
        Cassa.Chiusura = 7
        Cassa.Documento = 41
        ' LOTT1234 is the fourth argument and comes out as the I/ row that opens the receipt.
        Dim Esito = Driver.StampaScontrino({Riga(1, "Caffe", 1.1, 1, 10), Riga(-2, "Contanti", 1.1)}, "", "", "LOTT1234")
        ' With Chiusura 7 and Documento 41 set, the receipt is reported as closure 7, document 42.
        Assert.Equal({"-1", Cassa.Matricola, "7", "42"}, {CStr(Esito.Esito), Esito.Matricola, Esito.Chiusura, Esito.nDocumento})
        Assert.Equal(42, Cassa.Documento)
        Dim G = Giornale(2)
        Assert.StartsWith("READINFO:S;", G(0))
        ' Descriptions are upper-cased, amounts take two decimals and VAT one decimal: 1.1 at 10%
        ' becomes 1.10 and 10.0.
        Assert.Equal(Righe("I/LOTT1234/0/", "3/S/CAFFE//1/1.10/1/10.0/", "5/1/1.10////"), G(1))
    End Sub

    <Fact>
    Public Sub SenzaAttesaNelleOpzioniIDatiRTArrivanoLoStesso()
        Avvia(ConnectionType.File, Opzioni:=";;;;0;2000")
        Cassa.Ritardo = 500
        Dim Esito = Driver.StampaScontrino({Riga(1, "Caffe", 1.1), Riga(-2, "Contanti", 1.1)})
        Assert.Equal({"-1", Cassa.Matricola, "1", "1"}, {CStr(Esito.Esito), Esito.Matricola, Esito.Chiusura, Esito.nDocumento})
    End Sub

    <Fact>
    Public Sub LaBarraNellaDescrizioneNonSpezzaIlCampo()
        Avvia(ConnectionType.Ethernet, RT:=0)
        Assert.Equal(-1, Driver.StampaScontrino({Riga(1, "Acqua 1/2", 1), Riga(2, "Menu a/r", 0)}).Esito)
        ' A slash would split the field, so it becomes an underscore; the Tipo 2 row becomes a
        ' 7/1/1 text row indented by four spaces. With RT 0 no READINFO is sent, so the receipt is
        ' the only entry.
        Assert.Equal(Righe("3/S/ACQUA 1_2//1/1.00/1/0.0/", "7/1/1/    MENU A_R/"), Giornale(1).Single())
    End Sub

    <Theory, MemberData(NameOf(Connessioni))>
    Public Sub StampaScontrinoStringaSenzaRTNonChiedeIDati(Connessione As ConnectionType)
        Avvia(Connessione, RT:=0)
        ' Only "3/S/ACQUA//1/1.00/2/22.0/" comes out of "1:Acqua:2:0.50:1.00:2:22": quantity 1,
        ' amount 1.00, department 2, VAT 22. The payment's sixth field, 3, becomes the payment
        ' type in 5/3.
        Dim Esito = Driver.StampaScontrinoStringa("1:Acqua:2:0.50:1.00:2:22;-2:Carta:1:1.00:1.00:3:0;")
        Assert.Equal(-1, Esito.Esito)
        Assert.True(String.IsNullOrEmpty(Esito.Matricola))
        Assert.Equal({Righe("3/S/ACQUA//1/1.00/2/22.0/", "5/3/1.00////")}, Giornale(1))
        Assert.Equal(1, Cassa.Documento)
    End Sub

    <Theory, MemberData(NameOf(Connessioni))>
    Public Sub ResoScontrinoRichiamaIlDocumentoEPagaSenzaImporto(Connessione As ConnectionType)
        Avvia(Connessione)
        Cassa.DataOra = Data
        Cassa.Chiusura = 3
        Cassa.Documento = 16
        Dim Conto() As ContoStru = {Riga(1, "Pizza", 8, 1, 10), Riga(-2, "Carta", 8, 3)}
        ' Document 3/17 does not exist yet, so the refund is refused with 0.
        Assert.Equal(0, Driver.ResoScontrino(Conto, "99AXN012345", Data, 3, 17).Esito)
        Assert.Equal("17", Driver.StampaScontrino(Conto).nDocumento)
        Dim Esito = Driver.ResoScontrino(Conto, "99AXN012345", Data, 3, 17)
        Assert.Equal({"-1", Cassa.Matricola, "3", "18"}, {CStr(Esito.Esito), Esito.Matricola, Esito.Chiusura, Esito.nDocumento})
        ' The sixth entry is the second refund: date ddMMyyyy, closure, number and serial on the -
        ' row, sale rows marked N, and the payment with amount 0.
        Assert.Equal(Righe("-/05032024/3/17/99AXN012345", "3/N/PIZZA//1/8.00/1/10.0/", "5/1/0////"), Giornale(6)(5))
    End Sub

    <Theory, MemberData(NameOf(Connessioni))>
    Public Sub AnnullaScontrinoRichiamaDataChiusuraENumero(Connessione As ConnectionType)
        Avvia(Connessione)
        Cassa.DataOra = Data
        Cassa.Chiusura = 3
        Cassa.Documento = 16
        ' The driver does not wait for the answer to a void: a refused one shows in the next number.
        ' 3/17 is not issued yet, then it is, then it is voided already.
        Driver.AnnullaScontrino("99AXN012345", Data, 3, 17)
        Assert.Equal("17", Driver.StampaScontrino({Riga(1, "Caffe", 1.1), Riga(-2, "Contanti", 1.1)}).nDocumento)
        ' The void now names an issued document and is accepted; it takes number 18 itself.
        Assert.Equal(-1, Driver.AnnullaScontrino("99AXN012345", Data, 3, 17).Esito)
        ' The fourth entry is this second void.
        Assert.Equal("+/1/05032024/3/17/", Giornale(4)(3))
        Assert.Equal(18, Cassa.Documento)
        Driver.AnnullaScontrino("99AXN012345", Data, 3, 17)
        ' The third void names a document already voided and is refused. Had it been accepted, it
        ' would have taken 19 and this receipt 20.
        Assert.Equal("19", Driver.StampaScontrino({Riga(1, "Caffe", 1.1), Riga(-2, "Contanti", 1.1)}).nDocumento)
    End Sub

    <Theory, MemberData(NameOf(Connessioni))>
    Public Sub StampaNONFiscaleAspettaLEsito(Connessione As ConnectionType)
        Avvia(Connessione)
        Assert.Equal(-1, Driver.StampaNONFiscale("Conto tavolo 4" & vbCrLf & "Totale 5,00", "40", "").Esito)
        ' Text lines become 7/1/1 rows, "Totale 5,00" is rewritten as "TOT.   5,00", and m/ ends
        ' the document. The journal is read at once, with no Giornale wait, because the call
        ' returns only after the answer.
        Assert.Equal({Righe("7/1/1/CONTO TAVOLO 4/", "7/1/1/TOT.   5,00/", "m/")}, Cassa.Comandi())
        ' A non-fiscal document takes no fiscal number.
        Assert.Equal(0, Cassa.Documento)
    End Sub

    <Theory, MemberData(NameOf(Connessioni))>
    Public Sub StampaComandoLiberoInviaIlTesto(Connessione As ConnectionType)
        Avvia(Connessione)
        ' The free command reaches the register exactly as written.
        Assert.Equal(-1, Driver.StampaComandoLibero("7/1/1/PROVA/").Esito)
        Assert.Equal({"7/1/1/PROVA/"}, Giornale(1))
    End Sub

    <Theory, MemberData(NameOf(Connessioni))>
    Public Sub LetturaFiscaleInviaX1(Connessione As ConnectionType)
        Avvia(Connessione)
        Assert.Equal(-1, Driver.LetturaFiscale().Esito)
        Assert.Equal({"x/1///"}, Giornale(1))
        Assert.Equal(1, Cassa.Chiusura)
    End Sub

    <Theory, MemberData(NameOf(Connessioni))>
    Public Sub ChiusuraFiscaleApreIlPeriodoSeguente(Connessione As ConnectionType)
        Avvia(Connessione)
        Cassa.Documento = 9
        ' The receipt follows at once: the closure, sent without waiting, must be carried out first.
        Assert.Equal(-1, Driver.ChiusuraFiscale().Esito)
        Dim Esito = Driver.StampaScontrino({Riga(1, "Caffe", 1.1), Riga(-2, "Contanti", 1.1)})
        ' Closure 1 becomes 2 and the counter restarts: the receipt after Documento 9 is number 1.
        Assert.Equal({"2", "1"}, {Esito.Chiusura, Esito.nDocumento})
        ' The closure x/7 is the first entry, before the RT query and the receipt.
        Assert.Equal("x/7///", Giornale(3)(0))
    End Sub

    <Theory, MemberData(NameOf(Connessioni))>
    Public Sub StampaGiornaleDiFondoInviaLeDate(Connessione As ConnectionType)
        Avvia(Connessione)
        Assert.Equal(-1, Driver.StampaGiornaleDiFondo(New Date(2024, 3, 1), Data).Esito)
        ' Both dates go out as DATA followed by ddMMyyyy.
        Assert.Equal({"REPRINT:SCONTRINI:DATA01032024:DATA05032024:"}, Giornale(1))
    End Sub

    <Theory, MemberData(NameOf(Connessioni))>
    Public Sub ScriviDisplayScriveLeDueRighe(Connessione As ConnectionType)
        Avvia(Connessione)
        Assert.Equal(-1, Driver.ScriviDisplay("ABCDEFGHIJ 1,00", "TOT 1,00").Esito)
        ' Each display line is sent as its own 7/0 row with line number 1 or 2, using the text the
        ' driver derives from the input.
        Assert.Equal({Righe("7/0/1/ABCDEF 1,00/", "7/0/2/ 1,00/")}, Giornale(1))
    End Sub

    <Theory, MemberData(NameOf(Connessioni))>
    Public Sub ApriCassettoApreEntrambi(Connessione As ConnectionType)
        Avvia(Connessione)
        Assert.Equal(-1, Driver.ApriCassetto().Esito)
        ' Both drawers open in one entry, q/1 then q/2.
        Assert.Equal({Righe("q/1", "q/2")}, Giornale(1))
    End Sub

    <Theory, MemberData(NameOf(Connessioni))>
    Public Sub GetStatoCassaLeggeLoStato(Connessione As ConnectionType)
        Avvia(Connessione)
        Cassa.FilePendenti = 2
        Cassa.Occupazione = 37
        Dim Stato = Driver.GetStatoCassa()
        Assert.Equal({"-1", Cassa.Matricola, "4", "IN SERVIZIO", "2", "37"}, {CStr(Stato.Esito), Stato.Matricola, CStr(Stato.IDStato), Stato.Stato, CStr(Stato.FilesPendenti), CStr(Stato.OccupazioneDGFE)})
        Assert.StartsWith("READINFO:C;", Giornale(1).Single())
    End Sub

    <Fact>
    Public Sub LeRigheDelContoDiventanoComandi()
        Avvia(ConnectionType.Ethernet, RT:=0)
        Dim Conto() As ContoStru = {Riga(1, "Pizza", 8, 1, 10), Riga(1, "Dolce", 3, 2, 10, NoIva:=1), Riga(1, "Tassa", 1, 0, NoIva:=2), Riga(1, "Buono", 5, 3, 22, NoIva:=3),
            Riga(5, "Sconto", -0.5), Riga(2, "Grazie", 0), Riga(3, "Subtotale", 0), Riga(4, "Maggiorazione", 0.2), Riga(6, "Sconto", -1, Quantita:=10),
            Riga(-1, "rssmra80a01h501u", 0), Riga(-2, "Contanti", 10), Riga(-2, "Carta", 0, 4), Riga(-2, "Ticket", 4, 0)}
        ' "abcdefgh12345678" is the lottery code and ends up in the [ row.
        Assert.Equal(-1, Driver.StampaScontrino(Conto, "", "abcdefgh12345678").Esito)
        ' Worked mapping: NoIva 1 adds a G row after the S row, and NoIva 3 adds an M row. NoIva 2
        ' makes a B row at VAT 0. Tipo 5 gives a 4 row without sign, and Tipo 3 gives U/. Tipo 6,
        ' with quantity 10, becomes a subtotal plus "10% SCONTO". The Tipo -1 tax code becomes the
        ' I/ row, and a payment in department 0 goes out as type 1.
        Assert.Equal(Righe("I/RSSMRA80A01H501U/0/0", "3/S/PIZZA//1/8.00/1/10.0/", "3/S/DOLCE//1/3.00/2/10.0/", "3/G/DOLCE//1/3.00/2/10.0/",
            "3/B/TASSA//1/1.00/1/0.0/", "3/S/BUONO//1/5.00/3/22.0/", "3/M/BUONO//1/5.00/3/22.0/", "4/0.50/Sconto//0/0/1/", "7/1/1/    GRAZIE/",
            "U/", "4/0.20/Abbuono//0/1/1/", "U/", "4/1.00/10% SCONTO//1/1/1/", "[/24/0/0/99/110/ABCDEFGH12345678/ ", "5/1/10.00////", "5/4/0.00////", "5/1/4.00////"), Giornale(1).Single())
    End Sub

    <Theory, MemberData(NameOf(Connessioni))>
    Public Sub UnComandoRifiutatoNonRendeDati(Connessione As ConnectionType)
        Avvia(Connessione)
        Cassa.Rifiuta = True
        Dim Esito = Driver.StampaScontrino({Riga(1, "Caffe", 1.1), Riga(-2, "Contanti", 1.1)})
        Assert.Equal({"0", "", "", ""}, {CStr(Esito.Esito), Esito.Matricola, Esito.Chiusura, Esito.nDocumento})
        Assert.Equal(0, Driver.StampaNONFiscale("Prova", "40", "").Esito)
        ' The two refused calls leave three entries in the journal.
        Assert.Equal(3, Giornale(3).Count)
        Assert.Equal(0, Cassa.Documento)
    End Sub

    <Theory, InlineData(ConnectionType.File), InlineData(ConnectionType.Ethernet)>
    Public Sub UnaCassaDismessaRifiutaLoScontrino(Connessione As ConnectionType)
        Avvia(Connessione)
        ' A decommissioned register reports state 5 and accepts no receipt.
        Cassa.Stato = "DISMESSA"
        Dim Stato = Driver.GetStatoCassa()
        Assert.Equal({"5", "DISMESSA"}, {CStr(Stato.IDStato), Stato.Stato})
        Assert.Equal(0, Driver.StampaScontrino({Riga(1, "Caffe", 1.1), Riga(-2, "Contanti", 1.1)}).Esito)
        Assert.Equal(0, Cassa.Documento)
    End Sub

    <Theory, MemberData(NameOf(Connessioni))>
    Public Sub UnaCassaMutaDaTimeOut(Connessione As ConnectionType)
        Avvia(Connessione, RT:=0)
        Cassa.Muto = True
        Dim Esito = Driver.StampaScontrino({Riga(1, "Caffe", 1.1), Riga(-2, "Contanti", 1.1)})
        Assert.Equal(ECRErrors.TimeOut_Risposta, CType(Esito.Esito, ECRErrors))
        Assert.Single(Cassa.Comandi())
    End Sub

    <Fact>
    Public Sub UnaCassaSpentaNonERete()
        Avvia(ConnectionType.Ethernet)
        Cassa.Dispose()
        Assert.Equal(ECRErrors.ECRNONinRete, CType(Driver.StampaNONFiscale("Prova", "40", "").Esito, ECRErrors))
        Assert.Equal(0, Driver.GetStatoCassa().Esito)
    End Sub

    <Fact>
    Public Sub LaCartellaDeiTicketVieneDaAxonFPiDIni()
        Dim Cartella As String = CartellaTemp()
        Dim TicketsPath As String = Path.Combine(Cartella, "server")
        Cassa = New Axon(0, Cartella, TicketsPath)
        File.WriteAllText(Path.Combine(Cartella, "axonFPiD.ini"), "[Axon]" & vbCrLf & "ServerDir=" & TicketsPath & vbCrLf)
        Driver = AvviaDriver(New ECRStructure With {.Tipo = ECRType.AxonFP, .Connessione = ConnectionType.File, .DriverPath = Cartella, .TicketsPath = ""})
        Assert.Equal(-1, Driver.LetturaFiscale().Esito)
        Assert.Equal({"x/1///"}, Giornale(1))
    End Sub
End Class
