Imports Stubs

''' <summary>
''' The jobs of ECRDriver on a Custom KR register (CustomKRMod), against the stand-in
''' stubs/CustomKR.vb on 127.0.0.1.
''' </summary>
Public Class CustomKRTests
    Friend Const Matricola As String = "KRT00012345"

    ''' <summary>A driver for the stand-in; Options resets every option CustomKRMod keeps between calls.</summary>
    Friend Shared Function Avvia(Cassa As CustomKR, Optional Opzioni As String = "0;0;0;0;0;0") As ECRDriver.ECRDriver
        Cassa.UltimaChiusura = 123
        Cassa.UltimoDocumento = 45
        Return AvviaDriver(New ECRStructure With {.Tipo = ECRType.CustomKR, .RT = 1, .Connessione = ConnectionType.Ethernet, .IPAddress = "127.0.0.1", .SocketPort = Cassa.Porta, .TicketsPath = CartellaTemp(), .Options = Opzioni})
    End Function

    Friend Shared Function Riga(Tipo As Integer, Descrizione As String, Importo As Double, Optional RepartoCassa As Integer = 1, Optional Quantita As Double = 1, Optional NoIva As Integer = 0) As ContoStru
        ' Prezzo is the amount divided by the quantity, so Riga(1, "Pane integrale", 5, 2, 2, 1)
        ' has price 2.5 and is printed as "2 X PANE INTEGRALE". On discount and surcharge rows the
        ' quantity is the percentage shown, e.g. 10 gives "- 10%".
        Return New ContoStru With {.Tipo = Tipo, .Descrizione = Descrizione, .Quantita = Quantita, .Prezzo = Importo / Quantita, .Importo = Importo, .RepartoCassa = RepartoCassa, .NoIva = NoIva}
    End Function

    ''' <summary>Text cut or padded to a field of n characters.</summary>
    Friend Shared Function Campo(Testo As String, n As Integer) As String
        ' Appends n spaces and keeps the first n characters: Campo("CAFFE", 18) is CAFFE and 13
        ' spaces, and longer text is cut.
        Return Left(Testo & Space(n), n)
    End Function

    <Fact>
    Public Sub StampaScontrinoStampaRigheScontiCfPagamentiAppendiceBarcodeELotteria()
        Using Cassa As New CustomKR()
            Dim Conto() As ContoStru = {
                Riga(1, "Caffe", 1.1), Riga(1, "Pane integrale", 5, 2, 2, 1), Riga(2, "senza glutine", 0),
                Riga(1, "Acqua", 1, 3, 1, 2), Riga(5, "", 0.5, 2, 10), Riga(6, "", 0.3, 1, 5), Riga(4, "", 0.2),
                Riga(-1, "12345678901", 0), Riga(-2, "Carta", 2.6, 3), Riga(-2, "", 5, 1)}
            ' The footer is split at each CrLf into its own line; the third argument is printed as
            ' a barcode and the fourth is sent as the lottery code.
            Dim Esito = Avvia(Cassa).StampaScontrino(Conto, "Grazie" & vbCrLf & "Arrivederci", "12345678", "ABCD1234")

            ' In these tests -1 is the success value of Esito.
            Assert.Equal(-1, Esito.Esito)
            Assert.Equal({Matricola, "124", "46"}, {Esito.Matricola, Esito.Chiusura, Esito.nDocumento})
            Assert.Equal(46, Cassa.UltimoDocumento)
            ' Descriptions are uppercased and amounts sent in cents, padded to 9 digits (1.10
            ' gives 000000110). NoIva 1 and 2 each add a 3001 line after their sale. Types 5, 6
            ' and 4 print "- 10%", "+ 5%" and ABBUONO lines. The 11-character code gives the
            ' CF/PIVA lines, and each payment's RepartoCassa picks CARTA or CONTANTI. Footer lines
            ' are 32 wide.
            Assert.Equal({"1009", "1012", "1511", "1104", "1004", "70081",
                          "310110118CAFFE             000000110", "3101102182 X PANE INTEGRALE000000500", "3001G00000000500",
                          "3002144" & Campo("  SENZA GLUTINE", 44), "3001F00000000100",
                          "310130222" & Space(6) & Campo("- 10%", 16) & "000000050", "310120122" & Space(6) & Campo("+ 5%", 16) & "000000030",
                          "310130122" & Space(6) & Campo("ABBUONO", 16) & "000000020",
                          "3002101 ", "3002107CF/PIVA", "3010F1112345678901",
                          "301908ABCD1234", "300610 CARTA    000000260", "300410 CONTANTI 000000500", "3011",
                          "3012132" & Campo("Grazie", 32), "3012132" & Campo("Arrivederci", 32), "302122000812345678", "3013"}, Cassa.Comandi())
        End Using
    End Sub

    <Fact>
    Public Sub StampaScontrinoStringaStampaLeRigheDellaStringa()
        Using Cassa As New CustomKR()
            ' Rows are split by semicolons and fields by colons: quantity 2 and amount 2.20 give
            ' "2 X CAFFE" at 000000220. Skip(6) passes over the six commands that open every
            ' receipt in the first test.
            Dim Esito = Avvia(Cassa).StampaScontrinoStringa("1:Caffe:2:1.10:2.20:1:22;-2::1:2.20:2.20:1:0;")

            Assert.Equal(-1, Esito.Esito)
            Assert.Equal({Matricola, "124", "46"}, {Esito.Matricola, Esito.Chiusura, Esito.nDocumento})
            Assert.Equal({"310110118" & Campo("2 X CAFFE", 18) & "000000220", "300410 CONTANTI 000000220", "3011", "3013"}, Cassa.Comandi().Skip(6))
        End Using
    End Sub

    ''' <summary>The refund of the receipt just printed (124/46).</summary>
    <Fact>
    Public Sub ResoScontrinoRichiamaIlDocumentoEStampaIlReso()
        Using Cassa As New CustomKR()
            Dim Conto() As ContoStru = {Riga(1, "Caffe", 1.1), Riga(-2, "", 1.1)}
            ' The reference is 7101R, the closure and document padded to four digits each (0124,
            ' 0046), and today as ddMMyy. The refund sends it three times, ending in 9, 0 and 1.
            Dim Riferimento As String = "7101R01240046" & Format(Today, "ddMMyy")
            Dim Driver = Avvia(Cassa)
            Assert.Equal(-1, Driver.StampaScontrino(Conto).Esito)
            ' Counting the commands first lets Skip isolate those of the refund.
            Dim Prima As Integer = Cassa.Comandi().Count
            Dim Esito = Driver.ResoScontrino(Conto, Matricola, Today, 124, 46)

            Assert.Equal(-1, Esito.Esito)
            Assert.Equal({Matricola, "124", "47"}, {Esito.Matricola, Esito.Chiusura, Esito.nDocumento})
            ' The refund's payment line carries no description and no amount, unlike a sale's.
            Assert.Equal({"1511", Riferimento & "9", Riferimento & "0", Riferimento & "1", "310110118" & Campo("CAFFE", 18) & "000000110", "300410 ", "3011", "3013"}, Cassa.Comandi().Skip(Prima + 6))
        End Using
    End Sub

    ''' <summary>The void of the receipt just printed (124/46) is a document too; the same void again is refused.</summary>
    <Fact>
    Public Sub AnnullaScontrinoAnnullaIlDocumentoIndicato()
        Using Cassa As New CustomKR()
            ' A void uses A where the refund uses R, with the same closure, document and date.
            Dim Riferimento As String = "7101A01240046" & Format(Today, "ddMMyy")
            Dim Driver = Avvia(Cassa)
            Assert.Equal(-1, Driver.StampaScontrino({Riga(1, "Caffe", 1.1), Riga(-2, "", 1.1)}).Esito)
            Dim Prima As Integer = Cassa.Comandi().Count
            Dim Esito = Driver.AnnullaScontrino(Matricola, Today, 124, 46)

            Assert.Equal(-1, Esito.Esito)
            Assert.Equal({"1511", Riferimento & "9", Riferimento & "0", Riferimento & "1"}, Cassa.Comandi().Skip(Prima))
            Assert.Equal(47, Cassa.UltimoDocumento)
            ' The repeated void stops after the reference ending in 9, answers 0 and issues no new
            ' document.
            Assert.Equal(0, Driver.AnnullaScontrino(Matricola, Today, 124, 46).Esito)
            Assert.Equal({"1511", Riferimento & "9"}, Cassa.Comandi().Skip(Prima + 4))
            Assert.Equal(47, Cassa.UltimoDocumento)
        End Using
    End Sub

    <Fact>
    Public Sub StampaNONFiscaleStampaUnaRigaPerRigaDelTesto()
        Using Cassa As New CustomKR()
            ' The second argument sets the text width, but lines are still padded to 32. "Totale"
            ' is printed as "TOT.".
            Dim Esito = Avvia(Cassa).StampaNONFiscale("Riga uno" & vbCrLf & "Totale 10", "40", "")

            Assert.Equal(-1, Esito.Esito)
            Assert.Equal({"1009", "1012", "40011", "4003132" & Campo("RIGA UNO", 32), "4003132" & Campo("TOT.   10", 32), "4004"}, Cassa.Comandi())
            Attendi(Function() Cassa.Collegamenti = 0)
            Assert.Equal(0, Cassa.Collegamenti)
        End Using
    End Sub

    <Fact>
    Public Sub StampaComandoLiberoInviaIlTestoTaleQuale()
        Using Cassa As New CustomKR()
            ' A free command goes out as given, without the status commands that open printing
            ' jobs.
            Assert.Equal(-1, Avvia(Cassa).StampaComandoLibero("70081").Esito)
            Assert.Equal({"70081"}, Cassa.Comandi())
        End Using
    End Sub

    <Fact>
    Public Sub LetturaFiscaleStampaLaLetturaXSempliceOPrecedutaDa2103()
        Using Cassa As New CustomKR()
            Dim Driver = Avvia(Cassa)
            Assert.Equal(-1, Driver.LetturaFiscale(0).Esito)
            Assert.Equal(-1, Driver.LetturaFiscale(1).Esito)
            ' LetturaFiscale(0) sends only 2003, and 1 sends 2103 first. Neither moves the
            ' counters.
            Assert.Equal({"2003", "2103", "2003"}, Cassa.Comandi())
            Assert.Equal({123, 45}, {Cassa.UltimaChiusura, Cassa.UltimoDocumento})
        End Using
    End Sub

    <Fact>
    Public Sub ChiusuraFiscaleAvanzaLaChiusuraEAzzeraIDocumenti()
        Using Cassa As New CustomKR()
            Dim Driver = Avvia(Cassa)
            Assert.Equal(-1, Driver.ChiusuraFiscale(0).Esito)
            Assert.Equal({124, 0}, {Cassa.UltimaChiusura, Cassa.UltimoDocumento})
            Assert.Equal(-1, Driver.ChiusuraFiscale(1).Esito)
            Assert.Equal({"2002", "2102", "2002"}, Cassa.Comandi())
            Assert.Equal(125, Cassa.UltimaChiusura)
        End Using
    End Sub

    <Fact>
    Public Sub StampaMemoriaFiscaleInviaIlPeriodo()
        Using Cassa As New CustomKR()
            Assert.Equal(-1, Avvia(Cassa).StampaMemoriaFiscale(#3/1/2026#, #3/31/2026#).Esito)
            ' The period goes out as two ddMMyy dates, 010326 and 310326.
            Assert.Equal({"1009", "1012", "5002010326310326"}, Cassa.Comandi())
        End Using
    End Sub

    <Fact>
    Public Sub StampaGiornaleDiFondoInviaIlPeriodo()
        Using Cassa As New CustomKR()
            Assert.Equal(-1, Avvia(Cassa).StampaGiornaleDiFondo(#3/1/2026#, #3/31/2026#).Esito)
            ' The same two dates as for the fiscal memory, followed by a trailing 0.
            Assert.Equal({"1009", "1012", "80010103263103260"}, Cassa.Comandi())
        End Using
    End Sub

    <Fact>
    Public Sub LeggiDataOraCassaRendeLOrologioDellaCassa()
        Using Cassa As New CustomKR()
            Cassa.DataOra = #3/5/2026 14:30:00#
            Dim Esito = Avvia(Cassa).LeggiDataOraCassa()

            Assert.Equal(-1, Esito.Esito)
            ' The register clock comes back as dd/MM/yyyy HH:mm, read through two 1001 commands.
            Assert.Equal("05/03/2026 14:30", Esito.Dati)
            Assert.Equal({"1001", "1001"}, Cassa.Comandi())
        End Using
    End Sub

    <Fact>
    Public Sub ScriviDisplayInviaLeDueRighe()
        Using Cassa As New CustomKR()
            Assert.Equal(-1, Avvia(Cassa).ScriviDisplay("Benvenuti", "Totale 12,50").Esito)
            Attendi(Function() Cassa.Comandi().Count > 0)
            Assert.Equal({"7007" & Campo("Benvenuti", 20) & Campo("Totale 12,50", 20)}, Cassa.Comandi())
        End Using
    End Sub

    <Fact>
    Public Sub ApriCassettoInviaIlComandoDelCassetto()
        Using Cassa As New CustomKR()
            Assert.Equal(-1, Avvia(Cassa).ApriCassetto().Esito)
            ' The drawer sends the same command as the free-command test.
            Assert.Equal({"70081"}, Cassa.Comandi())
        End Using
    End Sub

    <Fact>
    Public Sub GetStatoCassaRendeMatricolaStatoDgfeFileEContatori()
        Using Cassa As New CustomKR()
            Cassa.OccupazioneDGFE = 455
            Cassa.FilePendenti = True
            Dim Stato = Avvia(Cassa).GetStatoCassa()

            Assert.Equal(-1, Stato.Esito)
            Assert.Equal({Matricola, "IN SERVIZIO", "123", "45"}, {Stato.Matricola, Stato.Stato, Stato.UltimaChiusura, Stato.UltimoDocumento})
            Assert.Equal({4, 46, -2}, {Stato.IDStato, Stato.OccupazioneDGFE, Stato.FilesPendenti})
            Assert.Equal({"1511", "8008", "1510", "1104", "1004"}, Cassa.Comandi())
        End Using
    End Sub
End Class

''' <summary>The rules and error paths the Custom KR jobs rest on.</summary>
Public Class CustomKRRegoleTests
    <Fact>
    Public Sub UnComandoRifiutatoFermaIlLavoroConIlSuoEsito()
        Dim Conto() As ContoStru = {CustomKRTests.Riga(1, "Caffe", 1.1), CustomKRTests.Riga(-2, "", 1.1)}
        ' An ERR other than 16 on a row: UnknownError (3), nothing after the row.
        Using Cassa As New CustomKR()
            Cassa.Rifiuti("3101") = "05"
            Dim Esito = CustomKRTests.Avvia(Cassa).StampaScontrino(Conto)
            Assert.Equal(3, Esito.Esito)
            ' A failed receipt leaves serial, closure and document empty.
            Assert.Equal({"", "", ""}, {Esito.Matricola, Esito.Chiusura, Esito.nDocumento})
            Assert.StartsWith("3101", Cassa.Comandi().Last())
        End Using
        ' ERR16 (closure needed) on the close and on the appendix: Effettuare_Chiusura (11).
        For Each Rifiuto In {"3011", "3012"}
            Using Cassa As New CustomKR()
                Cassa.Rifiuti(Rifiuto) = "16"
                Assert.Equal(11, CustomKRTests.Avvia(Cassa).StampaScontrino(Conto, "Grazie").Esito)
                Assert.Equal(Rifiuto, Left(Cassa.Comandi().Last(), 4))
            End Using
        Next
        ' A free command refused: NONEseguito (0).
        Using Cassa As New CustomKR()
            Cassa.Rifiuti("7008") = "05"
            Assert.Equal(0, CustomKRTests.Avvia(Cassa).StampaComandoLibero("70081").Esito)
        End Using
    End Sub

    <Fact>
    Public Sub LoStatoDellaCassaBloccaLoScontrinoOLoChiudePrimaDiStampare()
        Dim Conto() As ContoStru = {CustomKRTests.Riga(1, "Caffe", 1.1), CustomKRTests.Riga(-2, "", 1.1)}
        Using Cassa As New CustomKR()
            Dim Driver = CustomKRTests.Avvia(Cassa)
            ' 1009 "10" (paused) gives StampanteAperta, "11" (busy) StampanteOccupata: only 1009 is sent.
            Cassa.Stato = "10"
            Assert.Equal(9, Driver.StampaScontrino(Conto).Esito)
            Cassa.Stato = "11"
            Assert.Equal(1099, Driver.StampaScontrino(Conto).Esito)
            Assert.Equal({"1009", "1009"}, Cassa.Comandi())
            ' A receipt left open (its 3011 refused) is closed first, then the new one is printed.
            Cassa.Stato = "00"
            Cassa.Rifiuti("3011") = "16"
            Assert.Equal(11, Driver.StampaScontrino(Conto).Esito)
            Assert.Equal(1, Cassa.Fase)
            Cassa.Rifiuti.Clear()
            Dim Prima As Integer = Cassa.Comandi().Count
            Dim Esito = Driver.StampaScontrino(Conto)
            Assert.Equal(-1, Esito.Esito)
            Assert.Equal({"124", "47"}, {Esito.Chiusura, Esito.nDocumento})
            ' The left-open receipt gets a 3001 line and its close before the new receipt starts,
            ' so it takes document 46 and the new one 47.
            Assert.Equal({"1009", "1012", "3001800000000000", "3011", "3013", "1511"}, Cassa.Comandi().Skip(Prima).Take(6))
        End Using
    End Sub

    <Fact>
    Public Sub LeRigheSeguonoIlLoroTipo()
        ' Width option 24, no drawer. A menu (3) turns the discounts into 3001 rows without
        ' department; 7 and 9 send nothing; a CF/PIVA that is not 11 or 16 long is dropped.
        Using Cassa As New CustomKR()
            Dim Conto() As ContoStru = {
                CustomKRTests.Riga(1, "Pizza margherita con bufala", 8, 4), CustomKRTests.Riga(3, "Menu", 0), CustomKRTests.Riga(5, "", 0.8, 4, 10),
                CustomKRTests.Riga(4, "", 0.2, 4), CustomKRTests.Riga(6, "", 0.5, 4, 5), CustomKRTests.Riga(7, "Nota", 0), CustomKRTests.Riga(9, "Nota", 0),
                CustomKRTests.Riga(-1, "1234", 0), CustomKRTests.Riga(-2, "", 7.5)}
            ' The first five commands are skipped: with no drawer there is no 70081 after them.
            Dim Esito = CustomKRTests.Avvia(Cassa, "0;1;0;24;0;0").StampaScontrino(Conto)

            Assert.Equal(-1, Esito.Esito)
            ' Descriptions are cut to 24. After the menu, the 10% discount and the ABBUONI line
            ' are sent as 3001 lines; the surcharge after them is still sent as a 3101 line.
            Assert.Equal({"310110424" & CustomKRTests.Campo("PIZZA MARGHERITA CON BUFALA", 24) & "000000800",
                          "3001322" & Space(6) & CustomKRTests.Campo("- 10%", 16) & "000000080", "3001322" & Space(6) & CustomKRTests.Campo("ABBUONI", 16) & "000000020",
                          "310120422" & Space(6) & CustomKRTests.Campo("+ 5%", 16) & "000000050", "300410 CONTANTI 000000750", "3011", "3013"}, Cassa.Comandi().Skip(5))
        End Using
    End Sub

    <Fact>
    Public Sub IPagamentiSeguonoIlRepartoCassa()
        Using Cassa As New CustomKR()
            Dim Conto() As ContoStru = {CustomKRTests.Riga(1, "Cena", 40),
                CustomKRTests.Riga(-2, "Contanti", 1, 1), CustomKRTests.Riga(-2, "Credito", 2, 2), CustomKRTests.Riga(-2, "Carta", 3, 3),
                CustomKRTests.Riga(-2, "Ticket", 16, 5, 2), CustomKRTests.Riga(-2, "Sconto", 4, 50), CustomKRTests.Riga(-2, "", 5, 51),
                CustomKRTests.Riga(-2, "", 6, 53), CustomKRTests.Riga(-2, "Altro", 3, 9)}
            Assert.Equal(-1, CustomKRTests.Avvia(Cassa).StampaScontrino(Conto).Esito)
            ' RepartoCassa 1, 2 and 3 give CONTANTI, CREDITO and CARTA; 5, 50, 51 and 53 give 3007
            ' lines, the 5 one carrying quantity 2 and 16.00. RepartoCassa 9 falls back to the
            ' 3004 line with its own description.
            Assert.Equal({"300410 CONTANTI 000000100", "300510 CREDITO  000000200", "300610 CARTA    000000300",
                          "3007050200000001600", "3007500009SCONTO   000000400", "3007510000000000500", "3007530000000000600",
                          "300410 ALTRO    000000300", "3011"}, Cassa.Comandi().Skip(7).Take(9))
        End Using
    End Sub

    <Fact>
    Public Sub IRiferimentiDiResoEAnnulloVengonoVerificati()
        Using Cassa As New CustomKR()
            Dim Driver = CustomKRTests.Avvia(Cassa)
            ' Another register's serial: nothing is voided or refunded, NONEseguito.
            Assert.Equal(0, Driver.AnnullaScontrino("KRT99999999", Today, 124, 45).Esito)
            Dim Reso = Driver.ResoScontrino({CustomKRTests.Riga(1, "Caffe", 1.1)}, "KRT99999999", Today, 124, 45)
            Assert.Equal(0, Reso.Esito)
            Assert.Equal("", Reso.nDocumento)
            ' The void with the other serial sends only 1511. The refund opens as a receipt, sends
            ' 1511 and stops before any row.
            Assert.Equal({"1511", "1009", "1012", "1511", "1104", "1004", "70081", "1511"}, Cassa.Comandi())
            ' A document this register never issued (45 of closure 124, within its counter): refused.
            Assert.Equal(0, Driver.AnnullaScontrino(CustomKRTests.Matricola, Today, 124, 45).Esito)
            ' The void sends only the reference ending in 9 before it is refused.
            Assert.Equal({"1511", "7101A01240045" & Format(Today, "ddMMyy") & "9"}, Cassa.Comandi().Skip(8))
            Assert.Equal(45, Cassa.UltimoDocumento)
        End Using
    End Sub

    <Fact>
    Public Sub IlTestoNonFiscaleVuotoChiudeIlCollegamentoEStrettoRiempieLaRiga()
        Using Cassa As New CustomKR()
            Dim Driver = CustomKRTests.Avvia(Cassa)
            Assert.Equal(0, Driver.StampaNONFiscale(vbCrLf, "40", "").Esito)
            Attendi(Function() Cassa.Collegamenti = 0)
            Assert.Equal(0, Cassa.Collegamenti)
            Assert.Equal(-1, Driver.StampaNONFiscale("Conto tavolo numero dodici", "24", "").Esito)
            ' Both calls send 1009 and 1012; the blank one stops there. At width 24 the text is
            ' cut to 24 characters and padded to 32.
            Assert.Equal({"1009", "1012", "1009", "1012", "40011", "4003132" & CustomKRTests.Campo("CONTO TAVOLO NUMERO DODI", 32), "4004"}, Cassa.Comandi())
        End Using
    End Sub
End Class
