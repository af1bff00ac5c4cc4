''' <summary>
''' The jobs XonXoffMod serves (Generic XON/XOFF, Custom SR, 3i Fast/Easy, DTR GO), called through
''' ECRDriver against the XON/XOFF stand-in. The register starts at last closure 41 and document 6,
''' so its next receipt is 0042-0007.
''' </summary>
Public Class XonXoffTests
    Implements IDisposable

    Private Cassa As Stubs.XonXoff
    Public Shared ReadOnly Modelli As Object()() = {New Object() {ECRType.Generic_XonXoff}, New Object() {ECRType.CustomSR}, New Object() {ECRType.TreiFast_Easy}, New Object() {ECRType.DTR_GO}}
    Private ReadOnly Oggi As String = Format(Today, "ddMMyyyy")

    Private Function Avvia(Tipo As ECRType) As ECRDriver.ECRDriver
        Cassa = New Stubs.XonXoff(Tipo.ToString()) With {.Chiusura = 41, .Documento = 6}
        Return AvviaDriver(New ECRStructure With {.Tipo = Tipo, .RT = 1, .Connessione = ConnectionType.Ethernet, .IPAddress = "127.0.0.1", .SocketPort = Cassa.Porta, .TicketsPath = CartellaTemp(), .Options = ""})
    End Function

    ''' <summary>The commands the register received, quotes shown as ', once it has read what the driver left.</summary>
    Private Function Giornale(Optional Dal As Integer = 0) As String
        Threading.Thread.Sleep(100)
        Return String.Join(" ", Cassa.Comandi().Skip(Dal)).Replace("""", "'")
    End Function

    ''' <summary>An item description as sent: quoted and padded to 20.</summary>
    Private Shared Function D(Testo As String) As String
        Return "'" & Testo.PadRight(20) & "'"
    End Function

    ''' <summary>A receipt's commands on each model: the status queries around the rows.</summary>
    Private Shared Function Scontrino(Tipo As ECRType, Primo As String, Resto As String) As String
        Select Case Tipo
            Case ECRType.TreiFast_Easy : Return "88F K " & Primo & " " & Resto & " 88F 89F"
            Case ECRType.DTR_GO : Return "2X K " & Primo & " 2X " & Resto & " 2X 89F"
            Case Else : Return "K " & Primo & " " & Resto & " 89F"
        End Select
    End Function

    Private Shared Function Riga(Tipo As Double, Descrizione As String, Importo As Double, Optional RepartoCassa As Integer = 1, Optional Quantita As Double = 1, Optional NoIva As Integer = 0) As ContoStru
        Return New ContoStru With {.Tipo = Tipo, .Descrizione = Descrizione, .Quantita = Quantita, .Prezzo = Importo / Quantita, .Importo = Importo, .RepartoCassa = RepartoCassa, .NoIva = NoIva}
    End Function

    Private Shared Function Vendita() As ContoStru()
        Return {Riga(1, "Pane", 2.5), Riga(-2, "Contanti", 2.5)}
    End Function

    ''' <summary>The identifiers a receipt returns: DTR GO reads them from 2X, 3i from 88F and 89F, the others return none.</summary>
    Private Shared Sub Identificativi(Tipo As ECRType, Ret As ErroriECRStru, Documento As Integer)
        Dim Attesi As String() = {"", "", ""}
        If Tipo = ECRType.DTR_GO Then Attesi = {"99MEY012345", "42", Format(Documento, "0000")}
        If Tipo = ECRType.TreiFast_Easy Then Attesi = {"99MEY012345", "0042", Format(Documento, "000000")}
        Assert.Equal(Attesi, {Ret.Matricola & "", Ret.Chiusura & "", Ret.nDocumento & ""})
    End Sub

    <Theory>
    <MemberData(NameOf(Modelli))>
    Public Sub StampaScontrino(Tipo As ECRType)
        Dim Conto As ContoStru() = {Riga(1, "Pane", 2.5), Riga(1, "Caffe", 2.2, 2, 2, 2), Riga(1, "Acqua", 1, 3, 1, 1), Riga(2, "Commento", 0), Riga(-2, "Contanti", 5.7)}
        Dim Ret = Avvia(Tipo).StampaScontrino(Conto, "Grazie" & vbCrLf & "Arrivederci", "1234567890128", "ABCDEFGH")
        Assert.Equal(-1, Ret.Esito)
        Identificativi(Tipo, Ret, 7)
        Assert.Equal(7, Cassa.Documento)
        Dim Primo = D("PANE") & "250H1R"
        Dim Resto = D("CAFFE") & "2*110H2R 14M " & D("ACQUA") & "100H3R 13M ' COMMENTO'@"
        Select Case Tipo
            Case ECRType.CustomSR : Resto &= " ' Grazie'40F ' Arrivederci'40F 570H1T"
            Case ECRType.TreiFast_Easy
                Primo = "'ABCDEFGH'@38F " & Primo
                Resto &= " 40F 570H1T 41F ' Grazie'@ ' Arrivederci'@ '1234567890128'2B 42F"
            Case ECRType.DTR_GO
                Primo = "'ABCDEFGH'L " & Primo
                Resto &= " ' Grazie'@42F ' Arrivederci'@42F '1234567890128'1Z 570H1T"
            Case Else : Resto &= " 570H1T"
        End Select
        Assert.Equal(Scontrino(Tipo, Primo, Resto), Giornale())
    End Sub

    ''' <summary>Row types: a discount on the item, a subtotal with discount and surcharge, the tax
    ''' code row, and two payments sent with their RepartoCassa; the second one closes the receipt.</summary>
    <Theory>
    <MemberData(NameOf(Modelli))>
    Public Sub StampaScontrinoStringa(Tipo As ECRType)
        Dim Ret = Avvia(Tipo).StampaScontrinoStringa("1:Pane:1:2.50:2.50:1:10;4:Sconto:1:0.30:-0.30:1:0;3:Subtotale:0:0:0:0:0;5:Sconto:1:0.20:-0.20:1:0;6:Maggiorazione:1:0.10:0.10:1:0;7:Nulla:0:0:0:0:0;-1:RSSMRA80A01H501U:0:0:0:0:0;-2:Contanti:1:1.00:1.00:1:0;-2:Carta:1:1.10:1.10:3:0;")
        Assert.Equal(-1, Ret.Esito)
        Identificativi(Tipo, Ret, 7)
        Dim Primo = If(Tipo = ECRType.DTR_GO, "''L ", "") & D("PANE") & "250H1R"
        Assert.Equal(Scontrino(Tipo, Primo, "30H3M =20H4M =10H8M '** COD FISCALE **'@ 'RSSMRA80A01H501U'@ '*****************'@ 100H1T 110H3T"), Giornale())
    End Sub

    ''' <summary>A refund of the receipt just printed: DTR GO names it in 104M, the 3i checks it with 50F and opens it with 51F.</summary>
    <Theory>
    <MemberData(NameOf(Modelli))>
    Public Sub ResoScontrino(Tipo As ECRType)
        Dim Driver = Avvia(Tipo)
        Assert.Equal(-1, Driver.StampaScontrino(Vendita()).Esito)
        Dim Prima = Cassa.Comandi().Count
        Dim Ret = Driver.ResoScontrino(Vendita(), "99MEY012345", Today, 42, 7)
        Assert.Equal(-1, Ret.Esito)
        Identificativi(Tipo, Ret, 8)
        Assert.Equal(8, Cassa.Documento)
        Dim Primo = D("PANE") & "250H1R"
        If Tipo = ECRType.TreiFast_Easy Then Primo = "'0042-0007'50F '0042-0007'51F " & Primo
        If Tipo = ECRType.DTR_GO Then Primo = "'0042-0007-" & Oggi & "-99MEY012345'104M ''L " & Primo
        Assert.Equal(Scontrino(Tipo, Primo, "1T"), Giornale(Prima))
    End Sub

    ''' <summary>A void of the receipt just printed; the same void again is refused, as is one with another serial number.</summary>
    <Theory>
    <InlineData(ECRType.TreiFast_Easy, "K 88F '0042-0007'50F '0042-0007'52F")>
    <InlineData(ECRType.DTR_GO, "2X '0042-0007-{0}'105M 2X")>
    Public Sub AnnullaScontrino(Tipo As ECRType, Attesi As String)
        Dim Driver = Avvia(Tipo)
        Dim Vendita = Driver.StampaScontrino(XonXoffTests.Vendita())
        Dim Prima = Cassa.Comandi().Count
        Dim Ret = Driver.AnnullaScontrino("99MEY012345", Today, CInt(Val(Vendita.Chiusura)), CInt(Val(Vendita.nDocumento)))
        Assert.Equal(-1, Ret.Esito)
        Assert.Equal(String.Format(Attesi, Oggi), Giornale(Prima))
        If Tipo = ECRType.TreiFast_Easy Then Assert.Equal({"99MEY012345", "42", "7"}, {Ret.Matricola, Ret.Chiusura, Ret.nDocumento})
        Assert.Equal(8, Cassa.Documento)
        Assert.Equal(0, Driver.AnnullaScontrino("99MEY012345", Today, 42, 7).Esito)
        If Tipo = ECRType.DTR_GO Then
            Prima = Cassa.Comandi().Count
            Assert.Equal(0, Driver.AnnullaScontrino("99MEY000000", Today, 42, 8).Esito)
            Assert.Equal("2X", Giornale(Prima))
        End If
        Assert.Equal(8, Cassa.Documento)
    End Sub

    <Theory>
    <InlineData(ECRType.Generic_XonXoff, "j 'RIGA UNO'@ 'RIGA DUE'@ J")>
    <InlineData(ECRType.CustomSR, "j 'RIGA UNO'@ 'RIGA DUE'@ '1234567890128'1Z J")>
    <InlineData(ECRType.TreiFast_Easy, "j 'RIGA UNO'@ 'RIGA DUE'@ '1234567890128'2B J")>
    <InlineData(ECRType.DTR_GO, "2X j 'RIGA UNO'@ 'RIGA DUE'@ '1234567890128'1Z J")>
    Public Sub StampaNONFiscale(Tipo As ECRType, Attesi As String)
        Assert.Equal(-1, Avvia(Tipo).StampaNONFiscale("Riga uno" & vbCrLf & "Riga due", "32", "1234567890128").Esito)
        Assert.Equal(Attesi, Giornale())
        Assert.Equal(6, Cassa.Documento)
    End Sub

    ''' <summary>The command goes out as given; the 3i and the DTR GO return what their status replies hold.</summary>
    <Theory>
    <InlineData(ECRType.Generic_XonXoff, "x1F", "x 1F", "", "", "")>
    <InlineData(ECRType.TreiFast_Easy, "88F", "88F", "99MEY012345", "0042", "0006")>
    <InlineData(ECRType.TreiFast_Easy, "x1F", "x 1F", "", "", "")>
    <InlineData(ECRType.TreiFast_Easy, """0042-0001""50F", "'0042-0001'50F", "", "", "")>
    <InlineData(ECRType.DTR_GO, "2X", "2X", "99MEY012345", "42", "0006")>
    Public Sub StampaComandoLibero(Tipo As ECRType, Comando As String, Attesi As String, Matricola As String, Chiusura As String, Documento As String)
        Dim Ret = Avvia(Tipo).StampaComandoLibero(Comando)
        Assert.Equal(-1, Ret.Esito)
        Assert.Equal({Matricola, Chiusura, Documento}, {Ret.Matricola & "", Ret.Chiusura & "", Ret.nDocumento & ""})
        Assert.Equal(Attesi, Giornale())
    End Sub

    ''' <summary>LetturaFiscale leaves closure and counter as they are; ChiusuraFiscale then advances the closure and restarts the counter.</summary>
    <Theory>
    <InlineData(ECRType.Generic_XonXoff, "x 1F c", "1F")>
    <InlineData(ECRType.CustomSR, "1f", "1F")>
    <InlineData(ECRType.TreiFast_Easy, "x 1F c", "z 1F")>
    Public Sub LetturaEChiusuraFiscale(Tipo As ECRType, Lettura As String, Chiusura As String)
        Dim Driver = Avvia(Tipo)
        Assert.Equal(-1, Driver.LetturaFiscale().Esito)
        Assert.Equal(Lettura, Giornale())
        Assert.Equal({41, 6}, {Cassa.Chiusura, Cassa.Documento})
        Assert.Equal(-1, Driver.ChiusuraFiscale().Esito)
        Assert.Equal(Lettura & " " & Chiusura, Giornale())
        Assert.Equal({42, 0}, {Cassa.Chiusura, Cassa.Documento})
    End Sub

    ''' <summary>StampaMemoriaFiscale then StampaGiornaleDiFondo from 1 to 30 June 2024.</summary>
    <Theory>
    <InlineData(ECRType.CustomSR, "'010624300624'2w '010624300624'5w")>
    <InlineData(ECRType.TreiFast_Easy, "'240601240630'16F '240601240630'14F")>
    <InlineData(ECRType.DTR_GO, "'010624300624'2w '010624300624'5w")>
    Public Sub StampaMemoriaFiscaleEGiornaleDiFondo(Tipo As ECRType, Attesi As String)
        Dim Driver = Avvia(Tipo)
        Assert.Equal(-1, Driver.StampaMemoriaFiscale(#6/1/2024#, #6/30/2024#).Esito)
        Assert.Equal(-1, Driver.StampaGiornaleDiFondo(#6/1/2024#, #6/30/2024#).Esito)
        Assert.Equal(Attesi, Giornale())
    End Sub

    ''' <summary>A serial port that does not exist: the jobs that open it themselves report it (PortaNONValida) instead of success.</summary>
    <Theory>
    <InlineData(ECRType.CustomSR)>
    <InlineData(ECRType.TreiFast_Easy)>
    <InlineData(ECRType.DTR_GO)>
    Public Sub UnaPortaSerialeCheNonCe(Tipo As ECRType)
        Dim Driver = AvviaDriver(New ECRStructure With {.Tipo = Tipo, .RT = 1, .Connessione = ConnectionType.Seriale, .PortaSeriale = Path.Combine(CartellaTemp(), "ttyS9"),
                                                        .BaudaRate = 9600, .DataBits = 8, .StopBits = IO.Ports.StopBits.One, .TicketsPath = CartellaTemp(), .Options = ""})
        Dim Esiti = {Driver.StampaMemoriaFiscale(Today, Today).Esito, Driver.StampaGiornaleDiFondo(Today, Today).Esito, Driver.LetturaFiscale().Esito, Driver.ChiusuraFiscale().Esito, Driver.ApriCassetto().Esito}
        Assert.All(Esiti, Sub(Esito) Assert.Equal(CInt(ECRErrors.PortaNONValida), Esito))
    End Sub

    ''' <summary>The DTR GO reprint (8w), which no ECRDriver job reaches, reports success.</summary>
    <Fact>
    Public Sub LaRistampaDTRGORiesce()
        Avvia(ECRType.DTR_GO)
        Dim Registratore As New ECRStructure With {.Tipo = ECRType.DTR_GO, .Connessione = ConnectionType.Ethernet, .IPAddress = "127.0.0.1", .SocketPort = Cassa.Porta}
        Dim Ristampa = GetType(ECRDriver.ECRDriver).Assembly.GetType("ECRDriver.XonXoffMod").GetMethod("RistampaUltimoScontrinoSarema")
        Assert.Equal(-1, CType(Ristampa.Invoke(Nothing, New Object() {Registratore, 3S, 0S, 0S}), ErroriECRStru).Esito)
        Assert.Equal("8w", Giornale())
    End Sub

    <Theory>
    <InlineData(ECRType.CustomSR, 20)>
    <InlineData(ECRType.TreiFast_Easy, 16)>
    Public Sub ScriviDisplay(Tipo As ECRType, Colonne As Integer)
        Assert.Equal(-1, Avvia(Tipo).ScriviDisplay("Totale", "2,50").Esito)
        Assert.Equal("'" & "T0TALE".PadRight(Colonne) & "'1% '" & "2,50".PadRight(Colonne) & "'2%", Giornale())
    End Sub

    <Fact>
    Public Sub ApriCassetto()
        Assert.Equal(-1, Avvia(ECRType.Generic_XonXoff).ApriCassetto().Esito)
        Assert.Equal("K a", Giornale())
    End Sub

    ''' <summary>The register's DGFE at 96% (the DTR GO has only a 95% flag), 3 files to send and
    ''' the paper at its end (IDStato 21, ECRStatoFineCorsa).</summary>
    <Theory>
    <InlineData(ECRType.TreiFast_Easy, "88F 89F", "0042", "000006", 96)>
    <InlineData(ECRType.DTR_GO, "2X 1? 2?", Nothing, Nothing, 95)>
    Public Sub GetStatoCassa(Tipo As ECRType, Attesi As String, UltimaChiusura As String, UltimoDocumento As String, DGFE As Integer)
        Dim Driver = Avvia(Tipo)
        Cassa.OccupazioneDGFE = 96
        Cassa.FilesPendenti = 3
        Cassa.FineCarta = True
        Dim Stato = Driver.GetStatoCassa()
        Assert.Equal(-1, Stato.Esito)
        Assert.Equal("99MEY012345", Stato.Matricola)
        Assert.Equal({UltimaChiusura, UltimoDocumento}, {Stato.UltimaChiusura, Stato.UltimoDocumento})
        Assert.Equal({3, DGFE, 21}, {Stato.FilesPendenti, Stato.OccupazioneDGFE, Stato.IDStato})
        Assert.Equal("FUORI SERVIZIO", Stato.Stato)
        Assert.Equal(Attesi, Giornale())
    End Sub

    ''' <summary>The DTR GO status read before K stops the receipt: 052 is a pending document, any
    ''' other code or the error flag a printer error; a 3i that answers 88F with NAK is not reached.</summary>
    <Theory>
    <InlineData(ECRType.DTR_GO, "052", False, "2X", ECRErrors.DTRGODocPendente)>
    <InlineData(ECRType.DTR_GO, "007", False, "2X", ECRErrors.StampanteInErrore)>
    <InlineData(ECRType.DTR_GO, "000", True, "2X", ECRErrors.StampanteInErrore)>
    <InlineData(ECRType.TreiFast_Easy, "000", False, "88F", ECRErrors.ECRNONinRete)>
    Public Sub UnoStatoCheBloccaLoScontrino(Tipo As ECRType, StatoDTR As String, ErroreDTR As Boolean, Attesi As String, Esito As ECRErrors)
        Dim Driver = Avvia(Tipo)
        Cassa.StatoDTR = StatoDTR
        Cassa.ErroreDTR = ErroreDTR
        If Tipo = ECRType.TreiFast_Easy Then Cassa.Rifiuta = "88F"
        Dim Ret = Driver.StampaScontrino(Vendita())
        Assert.Equal({CInt(Esito), 6}, {Ret.Esito, Cassa.Documento})
        Assert.Equal({"", "", ""}, {Ret.Matricola, Ret.Chiusura, Ret.nDocumento})
        Assert.Equal(Attesi, Giornale())
    End Sub

    ''' <summary>A receipt left open on the DTR GO: the next one asks ? and cancels it with k; one
    ''' already in payment cannot be cancelled and stops the next receipt.</summary>
    <Theory>
    <InlineData("""PANE""250H1R", ECRErrors.EsitoOK, "2X ? k ", 7)>
    <InlineData("""PANE""250H1R100H1T", ECRErrors.StampanteInErrore, "2X ?", 6)>
    Public Sub UnDocumentoLasciatoApertoSulDTRGO(Aperto As String, Esito As ECRErrors, Attesi As String, Documento As Integer)
        Dim Driver = Avvia(ECRType.DTR_GO)
        Driver.StampaComandoLibero(Aperto)
        Dim Prima = Cassa.Comandi().Count
        Assert.Equal(CInt(Esito), Driver.StampaScontrino(Vendita()).Esito)
        Assert.StartsWith(Attesi, Giornale(Prima) & " ")
        Assert.Equal(Documento, Cassa.Documento)
    End Sub

    ''' <summary>A 3i that refuses 88F (lone NAK) is reported not reached, its status waiting (ECRStatoInAttesa).</summary>
    <Fact>
    Public Sub UnoStatoRifiutatoDalla3i()
        Dim Driver = Avvia(ECRType.TreiFast_Easy)
        Cassa.Rifiuta = "88F"
        Dim Stato = Driver.GetStatoCassa()
        Assert.Equal({CInt(ECRErrors.ECRNONinRete), 20}, {Stato.Esito, Stato.IDStato})
        Assert.Equal("88F", Giornale())
    End Sub

    ''' <summary>The 3i checks the refund reference with 50F: an unknown document stops the refund before any row.</summary>
    <Fact>
    Public Sub UnResoDiUnDocumentoSconosciutoSiFerma()
        Dim Ret = Avvia(ECRType.TreiFast_Easy).ResoScontrino(Vendita(), "99MEY012345", Today, 42, 3)
        Assert.Equal(0, Ret.Esito)
        Assert.Equal("88F K '0042-0003'50F", Giornale())
        Assert.Equal(6, Cassa.Documento)
    End Sub

    ''' <summary>The DTR GO checks the refund reference in 104M: a document never issued is refused
    ''' and the rows that follow print nothing. (XonXoffMod drops the 104M reply, so its result
    ''' does not show the refusal.)</summary>
    <Fact>
    Public Sub UnResoDTRGODiUnDocumentoMaiEmessoERifiutato()
        Avvia(ECRType.DTR_GO).ResoScontrino(Vendita(), "99MEY012345", Today, 42, 77)
        Assert.Equal("2X K '0042-0077-" & Oggi & "-99MEY012345'104M ''L " & D("PANE") & "250H1R 2X 1T 2X 89F", Giornale())
        Assert.Equal(6, Cassa.Documento)
    End Sub

    ''' <summary>The jobs ECRDriver answers itself for these models, without reaching the register.</summary>
    <Fact>
    Public Sub LeRisposteDiECRDriverRestano()
        Dim Driver = Avvia(ECRType.Generic_XonXoff)
        Assert.Equal({10, 10, 10, 0, 0, 10}, {Driver.GetStatoCassa().Esito, Driver.AnnullaScontrino("X", Today, 1, 1).Esito, Driver.StampaGiornaleDiFondo(Today, Today).Esito,
                                            Driver.StampaMemoriaFiscale(Today, Today).Esito, Driver.ScriviDisplay("A", "B").Esito, Driver.LeggiDataOraCassa().Esito})
        Assert.Empty(Cassa.Comandi())
        Cassa.Dispose()
        Driver = Avvia(ECRType.DTR_GO)
        Assert.Equal({1, 1}, {Driver.ScriviDisplay("A", "B").Esito, Driver.LeggiDataOraCassa().Esito})
        Assert.Empty(Cassa.Comandi())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Cassa IsNot Nothing Then Cassa.Dispose()
    End Sub
End Class
