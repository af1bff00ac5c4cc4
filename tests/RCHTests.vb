Imports System.Globalization
Imports System.Threading
Imports Stubs

''' <summary>
''' The ECRDriver jobs on an RCH Print! F (RCHMod) over TCP, against the stand-in stubs/RCH.vb on
''' 127.0.0.1: one test per job, then the rules and error paths they rest on.
''' </summary>
Public Class RCHTests
    Implements IDisposable

    Private ReadOnly Cassa As New RCH(0)
    Private ReadOnly Driver As ECRDriver.ECRDriver
    Private ReadOnly Oggi As String = Format(Today, "ddMMyy")
    ' What every receipt sends before its rows: escape, status, serial, last closure, counter, appendix off.
    Private Shared ReadOnly Apertura As String() = {"=K", "<</?s", "<</?m", "<</?7", "<</?s", ">C933/$0"}

    Public Sub New()
        Driver = AvviaDriver(New ECRStructure With {.Tipo = ECRType.RCHPrintF, .Connessione = ConnectionType.Ethernet, .IPAddress = "127.0.0.1", .SocketPort = Cassa.Porta, .RT = 1, .TicketsPath = CartellaTemp()})
        Cassa.UltimaChiusura = 41
        Cassa.UltimoDocumento = 16
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Cassa.Dispose()
    End Sub

    Private Shared Function Riga(Tipo As Double, Descrizione As String, Optional Importo As Double = 0, Optional Quantita As Double = 1, Optional Reparto As Integer = 1, Optional NoIva As Integer = 0) As ContoStru
        Return New ContoStru With {.Tipo = Tipo, .Descrizione = Descrizione, .Quantita = Quantita, .Prezzo = Importo / Quantita, .Importo = Importo, .RepartoCassa = Reparto, .NoIva = NoIva}
    End Function

    Private Function Caffe() As ErroriECRStru
        Return Driver.StampaScontrino({Riga(1, "Caffe", 1.1)})
    End Function

    ''' <summary>The commands the stand-in received after the first Da.</summary>
    Private Function Dopo(Da As Integer) As String()
        Return Cassa.Comandi().Skip(Da).ToArray()
    End Function

    Private Shared Function Ricevuta(ParamArray Righe As String()) As String()
        Return Apertura.Concat(Righe).ToArray()
    End Function

    Private Shared Sub Documento(Esito As ErroriECRStru, Matricola As String, Chiusura As String, nDocumento As String)
        Assert.Equal(-1, Esito.Esito)
        Assert.Equal({Matricola, Chiusura, nDocumento}, {Esito.Matricola, Esito.Chiusura, Esito.nDocumento})
    End Sub

    Private Shared Sub Rifiutato(Esito As ErroriECRStru, Codice As Integer)
        Assert.Equal(Codice, Esito.Esito)
        Assert.Equal({"", "", ""}, {Esito.Matricola, Esito.Chiusura, Esito.nDocumento})
    End Sub

    <Fact>
    Public Sub RCHStampaScontrinoConAppendiceBarcodeELotteria()
        Dim Esito = Driver.StampaScontrino({Riga(1, "Caffe", 1.1)}, "Grazie" & vbCrLf & "Arrivederci", "12345678", "ABCD1234")
        Documento(Esito, "99RCH000001", "42", "17")
        Assert.Equal({"=K", "<</?s", "<</?m", "<</?7", "<</?s", ">C933/$1", "=""/?L/$1/(ABCD1234)", "=R1/$110/(CAFFE)", "=T1/(CONTANTI)",
                      "=""/(Grazie)", "=""/(Arrivederci)", "=""/$3/(12345678)", "=c", ">C933/$0"}, Dopo(0))
        Assert.Equal(17, Cassa.UltimoDocumento)
    End Sub

    <Fact>
    Public Sub RCHStampaScontrinoStringa()
        Documento(Driver.StampaScontrinoStringa("1:Caffe:2:1.10:2.20:1:22;1:Acqua:1:1:1:2:10;"), "99RCH000001", "42", "17")
        Assert.Equal(Ricevuta("=R1/$220/(2 X CAFFE)", "=R2/$100/(ACQUA)", "=T1/(CONTANTI)"), Dopo(0))
    End Sub

    <Fact>
    Public Sub RCHResoScontrinoRiferisceLaVenditaEPagaInContanti()
        Dim Vendita = Caffe()
        Dim N = Cassa.Comandi().Count
        Dim Reso = Driver.ResoScontrino({Riga(1, "Caffe", 1.1), Riga(-2, "Carta", 1.1, Reparto:=3)}, Vendita.Matricola, Today, CInt(Vendita.Chiusura), CInt(Vendita.nDocumento))
        Documento(Reso, "99RCH000001", "42", "18")
        Assert.Equal(Ricevuta("=K", "=r/&" & Oggi & "/[42/]17", "=R1/$110/(CAFFE)", "=T1/(CONTANTI)"), Dopo(N))
        Assert.Equal(18, Cassa.UltimoDocumento)
    End Sub

    ''' <summary>The receipt is dated by the register's clock, here 5 March 2026, and the void names that day.</summary>
    <Fact>
    Public Sub RCHAnnullaScontrino()
        Cassa.DataOra = #3/5/2026 10:00:00#
        Dim Vendita = Caffe()
        Dim N = Cassa.Comandi().Count
        Assert.Equal(-1, Driver.AnnullaScontrino(Vendita.Matricola, #3/5/2026#, CInt(Vendita.Chiusura), CInt(Vendita.nDocumento)).Esito)
        Assert.Equal({"<</?m", "=k/&050326/[42/]17", "=C1"}, Dopo(N))
        Assert.Equal(18, Cassa.UltimoDocumento)
    End Sub

    <Fact>
    Public Sub RCHStampaNONFiscaleTestoEBarcode()
        Dim Testo As String = "Prenotazione 12" & vbCrLf & "Totale 10,00" & vbCrLf & "Una riga molto lunga oltre le colonne"
        Assert.Equal(-1, Driver.StampaNONFiscale(Testo, "20", "1234567890123").Esito)
        Assert.Equal({"=K", "<</?s", ">C933/$0", "=o", "=""/(PRENOTAZIONE 12)", "=""/(TOT.   10,00)", "=""/(UNA RIGA MOLTO LUNGA)", "=""/$2/(1234567890123)", "=c"}, Dopo(0))
    End Sub

    <Fact>
    Public Sub RCHStampaNONFiscaleVuotaChiudeIlCollegamento()
        Assert.Equal(0, Driver.StampaNONFiscale(vbCrLf & " ", "40", "").Esito)
        Assert.Equal({"=K", "<</?s"}, Dopo(0))
        Attendi(Function() Cassa.Collegamenti = 0)
        Assert.Equal(0, Cassa.Collegamenti)
    End Sub

    <Fact>
    Public Sub RCHStampaComandoLibero()
        Assert.Equal(-1, Driver.StampaComandoLibero("=""/(TESTO LIBERO)").Esito)
        Assert.Equal({"=""/(TESTO LIBERO)"}, Dopo(0))
    End Sub

    <Theory>
    <InlineData(False, "=C2", 41, 16)>
    <InlineData(True, "=C3", 42, 0)>
    Public Sub RCHLetturaEChiusuraFiscale(Chiusura As Boolean, Modo As String, Z As Integer, Documenti As Integer)
        ' The reading leaves closure and counter; the closure advances one and restarts the other.
        Assert.Equal(-1, If(Chiusura, Driver.ChiusuraFiscale(), Driver.LetturaFiscale()).Esito)
        Assert.Equal({Modo, "=C10", "=C1"}, Dopo(0))
        Assert.Equal({Z, Documenti}, {Cassa.UltimaChiusura, Cassa.UltimoDocumento})
        Documento(Caffe(), "99RCH000001", CStr(Z + 1), CStr(Documenti + 1))
    End Sub

    <Theory>
    <InlineData(False, "=C401/&010324/[310324")>
    <InlineData(True, "=C451/$1/&010324/[310324")>
    Public Sub RCHStampaMemoriaFiscaleEGiornaleDiFondo(Giornale As Boolean, Stampa As String)
        Assert.Equal(-1, If(Giornale, Driver.StampaGiornaleDiFondo(#3/1/2024#, #3/31/2024#), Driver.StampaMemoriaFiscale(#3/1/2024#, #3/31/2024#)).Esito)
        ' Still in mode Z after "=C3", the status check sends "=C1" before the job does.
        Assert.Equal({"=K", "=C3", Stampa, "<</?s", "=C1", "=C1"}, Dopo(0))
    End Sub

    <Fact>
    Public Sub RCHLeggiDataOraCassa()
        Dim Cultura = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("it-IT")
        Try
            Cassa.DataOra = #3/5/2026 14:30:00#
            Dim Esito = Driver.LeggiDataOraCassa()
            Assert.Equal(-1, Esito.Esito)
            Assert.InRange(DateTime.ParseExact(Esito.Dati, "dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture), #3/5/2026 14:30:00#, #3/5/2026 14:31:00#)
            Assert.Equal({"<</?d"}, Dopo(0))
        Finally
            Thread.CurrentThread.CurrentCulture = Cultura
        End Try
    End Sub

    <Fact>
    Public Sub RCHScriviDisplay()
        Assert.Equal(-1, Driver.ScriviDisplay("Totale", "5,00 EUR").Esito)
        ' The driver reads no reply to display frames; give the stand-in a moment to read the second.
        For i = 1 To 50
            If Cassa.Comandi().Count >= 2 Then Exit For
            Thread.Sleep(20)
        Next
        Assert.Equal({"=D1/(T0TALE)", "=D2/(5,00 EUR)"}, Dopo(0))
    End Sub

    <Fact>
    Public Sub RCHApriCassetto()
        Assert.Equal(-1, Driver.ApriCassetto().Esito)
        Assert.Equal({"<</?s", "=C86"}, Dopo(0))
    End Sub

    <Fact>
    Public Sub RCHGetStatoCassa()
        Cassa.FilePendenti = 3
        Dim Stato = Driver.GetStatoCassa()
        Assert.Equal(-1, Stato.Esito)
        Assert.Equal({"99RCH000001", "IN SERVIZIO"}, {Stato.Matricola, Stato.Stato})
        Assert.Equal({4, 3}, {Stato.IDStato, Stato.FilesPendenti})
        Assert.Equal({"<</?m", "<</?i/*5"}, Dopo(0))
    End Sub

    <Fact>
    Public Sub RCHTipiDiRiga()
        Dim Conto = {Riga(1, "Pane", 3, 2, NoIva:=2), Riga(2, "Tavolo 4"), Riga(1, "Totale menu degustazione con vini abbinati", 10, Reparto:=0),
                     Riga(4, "", 0.5), Riga(3, ""), Riga(5, "", 1), Riga(6, "", 0.2), Riga(7, "x", 1), Riga(9, "x", 1), Riga(-3, "x", 1),
                     Riga(-1, "RSSMRA80A01H501U"), Riga(0, ""), Riga(1, "Dopo la riga zero", 1)}
        Documento(Driver.StampaScontrino(Conto), "99RCH000001", "42", "17")
        ' Item with quantity and VAT code; text; department below 1 as 1, TOTALE as T0TALE, cut to 35;
        ' a discount before the subtotal row has no "=S"; after it each adjustment has one; the CF/PIVA box.
        Assert.Equal(Ricevuta("=R1/$300/&2/(2 X PANE)", "=""/(TAVOLO 4)", "=R1/$1000/(T0TALE MENU DEGUSTAZIONE CON VINI A)",
                              "=V-/*50/(ABBUONO)", "=S", "=V-/*100/(SCONTO)", "=S", "=V+/*20/(MAGGIORAZIONE)",
                              "=""/( )", "=""/(** CF/PIVA *********)", "=""/(* RSSMRA80A01H501U *)", "=""/(********************)", "=T1/(CONTANTI)"), Dopo(0))
    End Sub

    <Fact>
    Public Sub RCHPagamentiPerRepartoCassa()
        Dim Conto = {Riga(1, "Cena", 10), Riga(-2, "Carta", 6, Reparto:=3), Riga(-2, "", 0, Reparto:=0)}
        Documento(Driver.StampaScontrino(Conto), "99RCH000001", "42", "17")
        Assert.Equal(Ricevuta("=R1/$1000/(CENA)", "=T3/$600/(CARTA)", "=T1/(CONTANTI)"), Dopo(0))
        Assert.Equal(17, Cassa.UltimoDocumento)
    End Sub

    <Fact>
    Public Sub RCHUnComandoRifiutato()
        ' 0104 on an item is the printer's 22; the RT numbers are cleared and the receipt stops.
        Cassa.Rifiuta("=R", "0104")
        Rifiutato(Caffe(), 1010)
        Assert.DoesNotContain("=T1/(CONTANTI)", Dopo(0))
        ' Any other refusal is a printer error; the sale stays open on the register...
        Cassa.Rifiuta("=T", "0001")
        Rifiutato(Caffe(), 2)
        ' ...and the next receipt voids it: "=c" is refused on a sale, "=k" clears it.
        Dim N = Cassa.Comandi().Count
        Documento(Caffe(), "99RCH000001", "42", "17")
        Assert.Equal({"=K", "<</?s", "=c", "=k", "<</?m"}, Dopo(N).Take(5).ToArray())
        Cassa.Rifiuta("=""", "0104")
        Assert.Equal(1010, Driver.StampaComandoLibero("=""/(TESTO)").Esito)
    End Sub

    <Fact>
    Public Sub RCHUnoStatoCheBloccaIlDocumento()
        For Each Stato In {"0104", "0103"}
            Cassa.StatoDocumento = Stato
            Dim N = Cassa.Comandi().Count
            Rifiutato(Caffe(), 1010)
            Assert.Equal({"=K", "<</?s"}, Dopo(N))
        Next
        Assert.Equal(1010, Driver.StampaNONFiscale("Testo", "40", "").Esito)
        Assert.Equal(16, Cassa.UltimoDocumento)
    End Sub

    <Fact>
    Public Sub RCHUnaLetturaStatoRifiutataRiprovaSuUnNuovoCollegamento()
        ' The receipt drops the link and starts again; the non-fiscal print stops.
        Cassa.Rifiuta("<</?s")
        Documento(Caffe(), "99RCH000001", "42", "17")
        Assert.Equal({"=K", "<</?s", "=K", "<</?s", "<</?m"}, Dopo(0).Take(5).ToArray())
        Cassa.Rifiuta("<</?s")
        Dim N = Cassa.Comandi().Count
        Assert.Equal(2, Driver.StampaNONFiscale("Testo", "40", "").Esito)
        Assert.Equal({"=K", "<</?s"}, Dopo(N))
    End Sub

    <Fact>
    Public Sub RCHRiferimentiDellAnnullo()
        Dim Vendita = Caffe()
        Dim N = Cassa.Comandi().Count
        ' Another register's serial: nothing is voided.
        Assert.Equal(0, Driver.AnnullaScontrino("99RCH000002", Today, 42, 17).Esito)
        Assert.Equal({"<</?m"}, Dopo(N))
        ' A document the register never issued is refused.
        Assert.Equal(0, Driver.AnnullaScontrino(Vendita.Matricola, Today, 42, 18).Esito)
        Assert.Equal({"<</?m", "<</?m", "=k/&" & Oggi & "/[42/]18"}, Dopo(N))
        Assert.Equal(17, Cassa.UltimoDocumento)
    End Sub

    <Fact>
    Public Sub RCHVoceConIva3UnaVolta()
        Documento(Driver.StampaScontrino({Riga(1, "Pane", 3, NoIva:=3)}), "99RCH000001", "42", "17")
        Assert.Equal(Ricevuta("=R1/$300/(" & Left("PANE" & Space(35), 35) & ")", "=T1/(CONTANTI)"), Dopo(0))
    End Sub

    <Fact>
    Public Sub RCHUnaStampanteMutaNonStampa()
        ' No answer to the payment: the receipt was not closed and is not reported as printed.
        Cassa.Tace("=T")
        Rifiutato(Caffe(), 2)
        Assert.Equal(16, Cassa.UltimoDocumento)
    End Sub

    <Fact>
    Public Sub RCHLetturaDelNumeroRifiutataNonBlocca()
        ' After the first status read, the printer refuses every one; the read for the document
        ' number gives up and the receipt goes on.
        Cassa.Rifiuta("<</?s", Dopo:=1, Volte:=100)
        Dim Esito As ErroriECRStru
        Dim Filo As New Thread(Sub() Esito = Caffe()) With {.IsBackground = True}
        Filo.Start()
        Assert.True(Filo.Join(10000), "The receipt did not end.")
        Assert.Equal(-1, Esito.Esito)
        Assert.Equal(17, Cassa.UltimoDocumento)
    End Sub

    <Fact>
    Public Sub RCHUnCollegamentoCadutoChiudeLoScontrino()
        ' The printer drops the link after the item: the payment cannot be sent, the receipt fails
        ' and its link is closed, so the next job opens its own.
        Cassa.Stacca("=R")
        Rifiutato(Caffe(), 2)
        Assert.Equal(-1, Driver.StampaComandoLibero("=""/(TESTO)").Esito)
    End Sub
End Class
