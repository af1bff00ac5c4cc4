Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Threading
Imports H2000RT

''' <summary>
''' clsRtPrinter as the host program calls it: bInitPrinter on a temporary working, database, log and
''' semaphore folder, then TestHelper.Attiva behind the licence check, then the job.
''' </summary>
Public MustInherit Class RtPrinterBanco
    Implements IDisposable

    Protected ReadOnly Cartella As String = CartellaTemp()
    Protected ReadOnly Rt As New clsRtPrinter
    Protected Cassa As IDisposable
    Protected ReadOnly Oggi As String = Now.ToString("dd/MM/yyyy")

    Public Sub Dispose() Implements IDisposable.Dispose
        If Cassa IsNot Nothing Then Cassa.Dispose()
    End Sub

    ''' <summary>bInitPrinter with the given type and link, every folder in Cartella; then the driver is switched on unless Attivo is False.</summary>
    Protected Sub Avvia(Tipo As Integer, Optional Porta As String = "", Optional DriverPath As String = "", Optional Ignora As Boolean = False, Optional Attivo As Boolean = True)
        If DriverPath = "" Then DriverPath = Cartella
        Assert.True(Rt.bInitPrinter("127.0.0.1", Porta, Tipo, Cartella, Cartella, DriverPath, DriverPath, sSemaphorePath:=Cartella, bIgnoreAddZero:=Ignora, bUsePing:=False))
        If Attivo Then Attiva()
    End Sub

    ''' <summary>One pizza on department 2 at 22%, paid in cash (department 0: the type's cash department).</summary>
    Protected Sub Conto(Optional Importo As Double = 8)
        Assert.True(Rt.bAddContoDett(1, "Pizza", 1, Importo, 2, dblAliq:=22))
        Assert.True(Rt.bAddContoDett(-2, "Contanti", 1, Importo, 0))
    End Sub

    ''' <summary>The reservations in RTUSE.xml: every job gives its own back.</summary>
    Protected Function Prenotazioni() As Integer
        Return XDocument.Load(Path.Combine(Cartella, "RTUSE.xml"))...<RTPrinter>.Count()
    End Function

    Protected Function Registro() As String
        Return File.ReadAllText(Path.Combine(Cartella, "LogRT.txt"))
    End Function

    ''' <summary>The last record of the daily XML log.</summary>
    Protected Function UltimoXml() As XElement
        Dim Testo As String = File.ReadAllText(Path.Combine(Cartella, "XmlRT", String.Format("EcrDriver_H2000_{0:yyyyMMdd}.log", Now)))
        Return XElement.Parse(Testo.Substring(Testo.LastIndexOf("<Operazione")))
    End Function

    ''' <summary>Runs under the host's Italian culture: the courtesy bill's amounts and rates follow it.</summary>
    Protected Shared Function InItaliano(Of T)(Lavoro As Func(Of T)) As T
        Dim Cultura = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("it-IT")
        Try
            Return Lavoro()
        Finally
            Thread.CurrentThread.CurrentCulture = Cultura
        End Try
    End Function

    ''' <summary>The lines of the last courtesy bill, from the XML log, with the runs of spaces as one.</summary>
    Protected Function ContoDiCortesia() As String()
        Return UltimoXml().Element("StampaNONFiscale").Element("Stringa").Value.Split(Chr(10)).Select(Function(r) Regex.Replace(r.Trim(), " +", " ")).ToArray()
    End Function

    ''' <summary>Runs a job on its own thread: a modal box that stays open fails the test instead of hanging it.</summary>
    Protected Shared Function Entro(Lavoro As Func(Of String), Optional Secondi As Integer = 30) As String
        Dim Risultato As String = Nothing
        Dim Filo As New Thread(Sub() Risultato = Lavoro()) With {.IsBackground = True}
        Filo.Start()
        Assert.True(Filo.Join(Secondi * 1000), "The job did not end: a modal box is open.")
        Return Risultato
    End Function
End Class

''' <summary>
''' The register jobs every model answers alike, against its stand-in: the receipt's reply carries
''' the stand-in's document, closure and serial; the closure advances the closure and restarts the
''' counter; the state.
''' </summary>
Public MustInherit Class RtPrinterRegistratore
    Inherits RtPrinterBanco

    Private Dati As Func(Of Object())
    Private Stato As Integer

    ''' <summary>
    ''' bInitPrinter with the type on its stand-in. Dati gives the document, closure and serial the
    ''' stand-in holds at the time; Stato is the IDStato the driver reads from it in service.
    ''' </summary>
    Protected Sub Modello(Registratore As IDisposable, Tipo As Integer, Dati As Func(Of Object()), Optional Porta As String = "", Optional DriverPath As String = "", Optional Stato As Integer = 4)
        Cassa = Registratore
        Me.Dati = Dati
        Me.Stato = Stato
        Avvia(Tipo, Porta, DriverPath)
    End Sub

    ''' <summary>The commands the stand-in received, from the given one on.</summary>
    Protected Function Giornale(Optional Da As Integer = 0) As String()
        Return CType(Cassa, Stubs.Dispositivo).Comandi().Skip(Da).ToArray()
    End Function

    ''' <summary>"document|closure|date|serial" as the stand-in holds them now.</summary>
    Protected Function Documento() As String
        Dim D As Object() = Dati()
        Return D(0) & "|" & D(1) & "|" & Oggi & "|" & D(2)
    End Function

    <Fact>
    Public Sub RtPrinterScontrinoEChiusuraFiscale()
        Conto()
        Dim Risposta As String = Rt.sStampaScontrino("", True, "")
        Dim Prima As String = Documento()
        Assert.Equal("OK|" & Prima, Risposta)
        Assert.True(Rt.bChiusuraFiscale())
        Conto()
        Risposta = Rt.sStampaScontrino("", True, "")
        Assert.Equal("OK|" & Documento(), Risposta)
        ' The closure changed and the counter started again.
        Assert.Equal(1, Val(Documento()))
        Assert.NotEqual(Prima.Split("|"c)(1), Documento().Split("|"c)(1))
        Assert.Equal(0, Prenotazioni())
    End Sub

    <Fact>
    Public Sub RtPrinterStatoCassa()
        Assert.Equal("OK|" & Stato & "|" & Dati()(2), Rt.sStatoCassa())
        Assert.Equal(Stato = 4, Rt.bCassaInServizio())
        Assert.Equal(Stato, Rt.iStatoCassa())
    End Sub
End Class

''' <summary>Every job on Olivetti ELA (type 12) against stubs/Olivetti.vb.</summary>
Public Class RtPrinterOlivettiTests
    Inherits RtPrinterRegistratore

    Private ReadOnly Ela As Stubs.Olivetti

    Public Sub New()
        Ela = New Stubs.Olivetti(Path.Combine(Cartella, "ela"))
        Modello(Ela, 12, Function() {Ela.Documento, Ela.Chiusura, Ela.Matricola}, DriverPath:=Ela.Cartella)
    End Sub

    <Fact>
    Public Sub RtPrinterScontrinoFiscale()
        Conto()
        Assert.Equal("OK|1|1|" & Oggi & "|99OLI000001", Rt.sStampaScontrino("", True, "", LotteryCode:="abcd1234"))
        ' Cash is department 1.
        Assert.Contains("1329;8,00;1", Giornale())
        ' The rows went with the print.
        Assert.Equal("KO|80|Non ci sono addebiti!", Rt.sStampaScontrino("", True, ""))
    End Sub

    <Fact>
    Public Sub RtPrinterOgniTipoDiRiga()
        ' Quantity times price unless a line total is given; the descriptions lose accents and signs.
        Rt.bAddContoDett(1, "Vino", 2, 6, 3, iNoIva:=1)
        Rt.bAddContoDett(1, "Menù", 3, 2, 1, totImp:=5)
        Rt.bAddContoDett(2, "Caffè & latte", 0, 0, 0)
        For Each Tipo In {3, 4, 5, 6, 7, 9}
            Rt.bAddContoDett(Tipo, "Riga " & Tipo, 1, Tipo / 2, 1)
        Next
        Rt.bAddContoDett(-1, "RSSMRA80A01H501U", 0, 0, 0)
        Rt.bAddContoDett(-2, "Carta", 1, 17, 0, bPagEle:=True)
        Rt.bAddContoDett(-3, "Resto", 1, 0, 0)
        Assert.Equal("OK|1|1|" & Oggi & "|99OLI000001", Rt.sStampaScontrino("", True, ""))
        Assert.Equal({"1322;2", "1325;12,00;Vino;3;;0", "1327;12,00;3;", "1325;5,00;Menu;1;;0", "112;CAFFE LATTE;0;1;1",
                      "1332;2", "1327;2,00;", "1332;2", "1327;2,50;", "1332;2", "1328;3,00;",
                      "112;pIVA/CF;0;1;1", "112;RSSMRA80A01H501U;0;1;1", "1329;17,00;4", "1323", "5300;2"}, Giornale())
    End Sub

    <Fact>
    Public Sub RtPrinterContoDiCortesiaTotaliIvaEPagamenti()
        Rt.bAddContoDett(1, "Pizza", 2, 6.1, 2, dblAliq:=22)
        Rt.bAddContoDett(2, "Tavolo 4", 0, 0, 0)
        Rt.bAddContoDett(1, "Vino", 1, 11, 3, dblAliq:=10)
        Rt.bAddContoDett(4, "Abbuono", 1, 2.44, 2, dblAliq:=22)
        Rt.bAddContoDett(-2, "Contanti", 1, 10, 0)
        Rt.bAddContoDett(-2, "Carta", 1, 15, 0, bPagEle:=True)
        Assert.Equal("OK||||", InItaliano(Function() Rt.sStampaScontrino("", False, "")))
        ' Width 32: at 22% 12,20 - 2,44 = 9,76 holds 1,76 of VAT, at 10% 11,00 holds 1,00.
        Assert.All(UltimoXml()...<Stringa>.Value.Split(Chr(10)), Sub(r) Assert.True(r = "" OrElse r.Length = 32))
        Assert.Equal({"DESCRIZIONE IVA Prezzo(E)", "Pizza 22,00% 12,20", "Tavolo 4", "Vino 10,00% 11,00", "Abbuono 22,00% 2,44", "",
                      "TOTALE COMPLESSIVO 20,76", "di cui IVA 2,76", "", "Pagamento Contante 10,00", "Pagamento Elettron 15,00",
                      "Non Riscosso 0,00", "Resto -4,24", "Importo Pagato 25,00", "", "DETTAGLIO FORME di PAGAMENTO", "Contanti 10,00", "Carta 15,00"},
                     ContoDiCortesia())
        ' The register gets the same rows, one print line each.
        Dim Stampa = Giornale()
        Assert.Equal({"1320;1;", "1321"}, {Stampa.First(), Stampa.Last()})
        Assert.Contains("112;TOT.   COMPLESSIVO;0;1;1", Stampa)
        Assert.Equal(0, Ela.Documento)
    End Sub

    <Fact>
    Public Sub RtPrinterSoloRigheLibere()
        Rt.bAddContoDett(1, "Pizza", 1, 8, 2)
        Rt.bAddContoDett(2, "Prenotazione 12", 0, 0, 0)
        Rt.bAddContoDett(2, "Arrivederci", 0, 0, 0)
        Assert.Equal("OK||||", Rt.sStampaScontrino("", False, "", bCustomRows:=True))
        Assert.Equal({"1320;1;", "112;PRENOTAZIONE 12;0;1;1", "112;ARRIVEDERCI;0;1;1", "1321"}, Giornale())
    End Sub

    <Fact>
    Public Sub RtPrinterResoScontrino()
        Conto()
        Rt.sStampaScontrino("", True, "")
        Conto()
        Assert.Equal("OK|2|1|" & Oggi & "|99OLI000001", Rt.sResoScontrino("1", "1", Format(Today, "yyyy-MM-dd"), "99OLI000001"))
        ' The refunded rows went with the refund: nothing is left for the next receipt.
        Assert.Equal("KO|80|Non ci sono addebiti!", Rt.sStampaScontrino("", True, ""))
        Assert.Equal("KO|80|Inserire dettaglio addebiti da annullare!", Rt.sResoScontrino("1", "1", Format(Today, "yyyy-MM-dd"), "99OLI000001"))
    End Sub

    <Fact>
    Public Sub RtPrinterAnnullaScontrino()
        Conto()
        Rt.sStampaScontrino("", True, "")
        ' Olivetti's void reply has no serial, so the reply is the generic OK.
        Assert.Equal("OK||||", Rt.sAnnullaScontrino("1", "1", Format(Today, "yyyy-MM-dd"), "99OLI000001", False))
        Assert.Equal(2, Ela.Documento)
        ' A void that asks for the rows gets none.
        Assert.Equal("KO|80|Inserire dettaglio addebiti da annullare!", Rt.sAnnullaScontrino("1", "1", Format(Today, "yyyy-MM-dd"), "99OLI000001", True))
    End Sub

    <Fact>
    Public Sub RtPrinterLetturaCassettoDisplayDataVersione()
        Assert.True(Rt.bLetturaFiscale())
        Assert.True(Rt.bApriCassetto())
        ' Olivetti has no display and no date reading: the driver answers 10 without sending.
        Assert.False(Rt.bScriviDisplay("Buongiorno", ""))
        Assert.Equal("KO|10|", Rt.sDataCassa())
        Assert.Equal(2, Giornale().Length)
    End Sub

    <Fact>
    Public Sub RtPrinterStatoCheBloccaERifiuto()
        Ela.Stato = 2
        Assert.Equal("OK|2|99OLI000001", Rt.sStatoCassa())
        Assert.False(Rt.bCassaInServizio())
        Conto()
        Assert.Equal("KO|0|", Rt.sStampaScontrino("", True, ""))
        Ela.Stato = 4
        Ela.Rifiuta = "912"
        Assert.False(Rt.bApriCassetto())
        Ela.Rifiuta = "5300;1"
        Assert.Equal("KO|0|99OLI000001", Rt.sStatoCassa())
        Assert.Equal(0, Ela.Documento)
    End Sub

    <Fact>
    Public Sub RtPrinterRigaAZero()
        ' With bIgnoreAddZero a charge row at zero is dropped: no charge is left.
        Avvia(12, DriverPath:=Ela.Cartella, Ignora:=True)
        Assert.True(Rt.bAddContoDett(1, "Omaggio", 1, 0, 1))
        Assert.Equal("KO|80|Non ci sono addebiti!", Rt.sStampaScontrino("", True, ""))
        Assert.True(Rt.bAddContoDett(1, "Omaggio", 1, 0, 1))
        Assert.Equal("KO|81|Nessun documento commerciale stampato!", Rt.sStampaScontrino("", True, "", bGestisciContoZero:=True))
        Assert.Contains("RIGA ZERO SCARTATA", Registro())
        Assert.Empty(Giornale())
        ' Without it the row is a charge and is printed.
        Avvia(12, DriverPath:=Ela.Cartella)
        Rt.bAddContoDett(1, "Omaggio", 1, 0, 1)
        Assert.Equal("OK|1|1|" & Oggi & "|99OLI000001", Rt.sStampaScontrino("", True, ""))
        Assert.Contains("1325;0,00;Omaggio;1;;0", Giornale())
    End Sub

    <Fact>
    Public Sub RtPrinterSenzaLicenzaMenoNovecentonovantanove()
        Avvia(12, DriverPath:=Ela.Cartella, Attivo:=False)
        Conto()
        Assert.Equal("KO|-999|", Rt.sStampaScontrino("", True, ""))
        Assert.False(Rt.bChiusuraFiscale())
        Assert.Equal("KO|0|", Rt.sStatoCassa())
        Assert.Empty(Giornale())
    End Sub

    <Fact>
    Public Sub RtPrinterLogTestoEXml()
        Conto()
        Dim Risposta = Rt.sStampaScontrino("BC1", True, "Grazie")
        Dim Righe = Registro()
        Assert.Contains("INIZIALIZZAZIONE - RTTYPE: 12 - RTECRTYPE: 9 - RTECRCONNECTIONTYPE: 2", Righe)
        Assert.Contains("SCONTRINO - BARCODE: BC1 - APPENDICE: Grazie - CODICE LOTTERIA: - RES - " & Risposta, Righe)
        Dim Xml = UltimoXml()
        Assert.Equal({"Olivetti_ELA", "File", "0;1;0;0;0;2000"}, {Xml.@Modello, Xml.@Connessione, Xml.@Opzioni})
        Assert.Equal({"Pizza", "Contanti"}, Xml...<Line>.Select(Function(l) l.<Descrizione>.Value))
        Assert.Equal({"-1", "99OLI000001", "1", "1"}, {Xml...<Esito>.Value, Xml...<Matricola>.Value, Xml...<Chiusura>.Value, Xml...<nDocumento>.Value})
    End Sub

    <Fact>
    Public Sub RtPrinterStampanteTenutaDaUnAltro()
        Dim Altro As New clsLockRtPrinter(Path.Combine(Cartella, "RTUSE.xml"), Path.Combine(Cartella, "RTUSE.lck"), "altro", "127.0.0.1", "", 12)
        Assert.True(Altro.LockRtPrinter(True, False))
        Dim Mio As New clsLockRtPrinter(Path.Combine(Cartella, "RTUSE.xml"), Path.Combine(Cartella, "RTUSE.lck"), Cartella, "127.0.0.1", "", 12)
        Assert.False(Mio.LockRtPrinter(True, False))
        ' The job waits on frmWait until the other holder lets go, then runs.
        Dim Libera As New Thread(Sub()
                                     Thread.Sleep(700)
                                     Altro.LockRtPrinter(False, False)
                                 End Sub)
        Libera.Start()
        Dim Inizio = Now
        Assert.Equal("OK|4|99OLI000001", Entro(AddressOf Rt.sStatoCassa))
        Assert.InRange((Now - Inizio).TotalMilliseconds, 600, 20000)
        ' An entry left behind is cleared by bUnlockRTUse.
        Assert.True(Altro.LockRtPrinter(True, False))
        Assert.True(Rt.bUnlockRTUse())
        Assert.Equal("OK|4|99OLI000001", Entro(AddressOf Rt.sStatoCassa, 5))
        Assert.Equal(0, Prenotazioni())
    End Sub
End Class

''' <summary>The rules the jobs rest on that need no register.</summary>
Public Class RtPrinterTests
    Inherits RtPrinterBanco

    Private Function Registratore() As ECRStructure
        Return GetType(ECRDriver.ECRDriver).GetField("_Registratore", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
    End Function

    <Theory>
    <InlineData(0, ECRType.Ditron_WinECRCom, ConnectionType.File)>
    <InlineData(1, ECRType.RCHPrintF, ConnectionType.Ethernet)>
    <InlineData(8, ECRType.RCHPrintF, ConnectionType.Seriale)>
    <InlineData(2, ECRType.EpsonFP, ConnectionType.Ethernet)>
    <InlineData(7, ECRType.EpsonFP, ConnectionType.Seriale)>
    <InlineData(3, ECRType.CustomKR, ConnectionType.Ethernet)>
    <InlineData(5, ECRType.CustomKR, ConnectionType.Seriale)>
    <InlineData(6, ECRType.AxonFP, ConnectionType.File)>
    <InlineData(9, ECRType.AxonFP, ConnectionType.Ethernet)>
    <InlineData(10, ECRType.AxonFP, ConnectionType.EthernetUDP)>
    <InlineData(12, ECRType.Olivetti_ELA, ConnectionType.File)>
    <InlineData(13, ECRType.DTR_GO, ConnectionType.Ethernet)>
    Public Sub RtPrinterTipoModelloECollegamento(Tipo As Integer, Modello As ECRType, Collegamento As ConnectionType)
        Dim Biglietto As String = Path.Combine(Cartella, "ticket.ecr")
        File.WriteAllText(Biglietto, "")
        Dim Db As String = Path.Combine(Cartella, "db")
        Assert.True(Rt.bInitPrinter("10.1.2.3", "9100", Tipo, Cartella, Db, "C:\ELA", Biglietto, sSerialPort:="COM3", iBaudRate:=19200, sSemaphorePath:=Cartella, bUsePing:=False))
        Dim R = Registratore()
        Assert.Equal({Modello, Collegamento}, {R.Tipo, R.Connessione})
        Assert.Equal(1, R.RT)
        ' Only the link of the type is filled in; Axon over files takes the ticket file's folder.
        Dim Campi = {Rt.GetPrinterIp & ":" & Rt.GetPrinterPort, R.PortaSeriale & ":" & R.BaudaRate, R.DriverPath & "|" & R.TicketsPath}
        Select Case Collegamento
            Case ConnectionType.Ethernet, ConnectionType.EthernetUDP
                Assert.Equal({"10.1.2.3:9100", ":0", "|"}, Campi)
            Case ConnectionType.Seriale
                Assert.Equal({":0", "COM3:19200", "|"}, Campi)
            Case Else
                Assert.Equal({":0", ":0", "C:\ELA|" & If(Tipo = 6, Cartella, Biglietto)}, Campi)
        End Select
        ' Axon answers asynchronously: wait and timeout are raised to 2000 and 10000 ms.
        Assert.Equal(If(Tipo = 6 OrElse Tipo = 9 OrElse Tipo = 10, "0;1;0;0;2000;10000", "0;1;0;0;0;2000"), R.Options)
    End Sub

    <Fact>
    Public Sub RtPrinterStringaOpzioni()
        Assert.True(Rt.bInitPrinter("127.0.0.1", "9100", 2, Cartella, Cartella, "", "", sSemaphorePath:=Cartella, bUsePing:=False,
                                    bPrintLeg:=True, bApriCassetto:=False, iBuffer:=2, iLenDesc:=30, iWaitFCms:=150, iTOutms:=1500))
        Assert.Equal("1;0;2;30;150;2000", Registratore().Options)
        ' A buffer mode other than 0-2 is 0, a length outside 18-44 is 0; Axon keeps what is above its floor.
        Assert.True(Rt.bInitPrinter("127.0.0.1", "9100", 9, Cartella, Cartella, "", "", sSemaphorePath:=Cartella, bUsePing:=False,
                                    iBuffer:=5, iLenDesc:=45, iWaitFCms:=2500, iTOutms:=12000))
        Assert.Equal("0;1;0;0;2500;12000", Registratore().Options)
    End Sub

    ''' <summary>The departments the payment rows got, from the log of the rows.</summary>
    Private Function RepartiPagamento() As String()
        Return Regex.Matches(Registro(), "RIGA - Tipo: -2 .* Reparto: (-?\d+)").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    ''' <summary>
    ''' A bill of 20 paid 1 in cash, 2 electronic, 3 unpaid and 4 both, all with department 0; then
    ''' the payment lines of its courtesy bill, refused without the licence and logged all the same.
    ''' </summary>
    Private Function Pagamenti() As String()
        Rt.bAddContoDett(1, "Cena", 1, 20, 1)
        Rt.bAddContoDett(-2, "Contanti", 1, 1, 0)
        Rt.bAddContoDett(-2, "Carta", 1, 2, 0, bPagEle:=True)
        Rt.bAddContoDett(-2, "Conto", 1, 3, 0, NonRiscosso:=True)
        Rt.bAddContoDett(-2, "Conto", 1, 4, 0, NonRiscosso:=True, bPagEle:=True)
        Assert.Equal("KO|-999|", InItaliano(Function() Rt.sStampaScontrino("", False, "")))
        ' The label width goes with the type's print width.
        Return ContoDiCortesia().Skip(6).Take(3).Select(Function(r) r.Replace("Elettronico", "Elettron")).ToArray()
    End Function

    Private Shared ReadOnly Etichette As String() = {"Pagamento Contante 1,00", "Pagamento Elettron 2,00", "Non Riscosso 7,00"}

    <Theory>
    <InlineData(0, 5, 2)>
    <InlineData(8, 4, 2)>
    <InlineData(7, 3, 2)>
    <InlineData(12, 4, 5)>
    Public Sub RtPrinterRepartiDiPagamentoPerTipo(Tipo As Integer, Elettronico As Integer, NonRiscosso As Integer)
        Avvia(Tipo, Attivo:=False)
        ' A department given stays.
        Rt.bAddContoDett(-2, "Buono", 1, 5, 7)
        ' Unpaid wins over electronic; the courtesy bill labels each department back.
        Assert.Equal(Etichette, Pagamenti())
        Assert.Equal({"7", "1", CStr(Elettronico), CStr(NonRiscosso), CStr(NonRiscosso)}, RepartiPagamento())
    End Sub

    <Fact>
    Public Sub RtPrinterRepartiDiPagamentoForzati()
        Avvia(2, Attivo:=False)
        Assert.True(Rt.bInitPag(True, 11, 12, 13))
        Assert.Equal(Etichette, Pagamenti())
        Assert.Equal({"11", "12", "13", "13"}, RepartiPagamento())
    End Sub

    <Fact>
    Public Sub RtPrinterTotaleContoEPagato()
        Avvia(2, Attivo:=False)
        Rt.bAddContoDett(1, "Pizza", 2, 5, 1)
        Rt.bAddContoDett(1, "Menu", 3, 2, 1, totImp:=7.5)
        Rt.bAddContoDett(5, "Sconto", 1, 2, 1)
        Rt.bAddContoDett(4, "Abbuono", 1, 1, 1)
        Rt.bAddContoDett(6, "Servizio", 1, 3, 1)
        Rt.bAddContoDett(2, "Testo", 1, 9, 1)
        Rt.bAddContoDett(-2, "Contanti", 1, 5, 0)
        Rt.bAddContoDett(-2, "Carta", 1, 6, 0, bPagEle:=True)
        Rt.bAddContoDett(-2, "Conto", 1, 4, 0, NonRiscosso:=True)
        Rt.bAddContoDett(-2, "Misto", 1, 2, 0, NonRiscosso:=True, bPagEle:=True)
        ' 10 + 7,50 - 2 - 1; the surcharge and the text do not count.
        Assert.Equal(14.5D, Rt.GetTotConto())
        Assert.Equal({17D, 5D, 8D, 6D}, {Rt.GetTotPagato(), Rt.GetTotPagato(clsRtPrinter.PAGTYPE.PAGTYPECONTANTE),
                                       Rt.GetTotPagato(clsRtPrinter.PAGTYPE.PAGTYPEELETT), Rt.GetTotPagato(clsRtPrinter.PAGTYPE.PAGTYPEENONRISC)})
    End Sub

    <Fact>
    Public Sub RtPrinterNessunAddebitoSuAxon()
        ' The Axon types answer 81 to a bill without charges, the others 80.
        Avvia(9, Attivo:=False)
        Rt.bAddContoDett(2, "Solo testo", 0, 0, 0)
        Assert.Equal("KO|81|Nessun documento commerciale stampato!", Rt.sStampaScontrino("", True, ""))
    End Sub

    <Fact>
    Public Sub RtPrinterDescrizioniErroriETipi()
        Assert.Equal({"NONAttivo", "", "NONEseguito", "Nessun_Addebito", "Nessuna_Riga", "StampanteOccupata", "DescrizioneNonPervenuta"},
                     {-999, -1, 0, 80, 81, 1099, 42}.Select(Function(e) Rt.sGetErrDesc(e)))
        Assert.Equal(14, Rt.lGetPrinterTipeCount())
        ' GP_DATI and the serial variants are not offered.
        Assert.Equal({"DITRON|0", "RCH|1", "", "", "AXON UDP|10", "OLIVETTI|12", "DTR GO|13", ""},
                     {0, 1, 4, 5, 10, 12, 13, 14}.Select(Function(i) Rt.sFindPrinter(i)))
    End Sub

    <Theory>
    <InlineData(4)>
    <InlineData(12)>
    Public Sub RtPrinterSenzaCartellaDelLog(Tipo As Integer)
        ' Without a log folder the log goes to the working folder.
        Assert.Equal("True", Entro(Function() CStr(Rt.bInitPrinter("127.0.0.1", "", Tipo, Cartella, Cartella, Cartella, Cartella, sLogPath:=Nothing, sSemaphorePath:=Cartella, bUsePing:=False)), 10))
        Assert.Contains("INIZIALIZZAZIONE - RTTYPE: " & Tipo, Registro())
    End Sub

    <Fact>
    Public Sub RtPrinterInizializzazioneFallitaPrimaDellaConfigurazione()
        ' The log folder cannot be made where a file is: the job shows the error and answers False.
        File.WriteAllText(Path.Combine(Cartella, "log"), "")
        Dim Esito As Boolean = True, Errore As Exception = Nothing
        Dim Filo As New Thread(Sub()
                                   Try
                                       Esito = Rt.bInitPrinter("127.0.0.1", "", 12, Cartella, Cartella, Cartella, Cartella, sLogPath:=Path.Combine(Cartella, "log", "rt"), sSemaphorePath:=Cartella, bUsePing:=False)
                                   Catch ex As Exception
                                       Errore = ex
                                   End Try
                               End Sub) With {.IsBackground = True}
        Filo.Start()
        Attendi(Function() Windows.Forms.Application.OpenForms.Count > 0)
        For Each Finestra As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList()
            Finestra.Invoke(Sub() Finestra.Close())
        Next
        Assert.True(Filo.Join(10000), "The job did not end: a modal box is open.")
        Assert.Null(Errore)
        Assert.False(Esito)
    End Sub

    <Fact>
    Public Sub RtPrinterLogXmlConUnVecchioFileNonCancellabile()
        Avvia(2, Attivo:=False)
        ' An old daily log that cannot be deleted (immutable here; on Windows, held open by another
        ' program): both entries are written all the same.
        Dim Vecchio As String = Path.Combine(Cartella, "XmlRT", "EcrDriver_H2000_20000101.log")
        Directory.CreateDirectory(Path.GetDirectoryName(Vecchio))
        File.WriteAllText(Vecchio, "")
        File.SetLastWriteTime(Vecchio, Now.AddDays(-30))
        Diagnostics.Process.Start("chattr", "+i " & Vecchio).WaitForExit()
        Try
            For Each Piatto In {"Pranzo", "Cena"}
                Rt.bAddContoDett(1, Piatto, 1, 20, 1)
                Rt.sStampaScontrino("", False, "")
            Next
        Finally
            Diagnostics.Process.Start("chattr", "-i " & Vecchio).WaitForExit()
        End Try
        Assert.Equal(2, Regex.Matches(File.ReadAllText(Path.Combine(Cartella, "XmlRT", String.Format("EcrDriver_H2000_{0:yyyyMMdd}.log", Now))), "<Operazione").Count)
    End Sub

    <Fact>
    Public Sub RtPrinterPingRT()
        Dim Ascolto As New TcpListener(IPAddress.Loopback, 0)
        Ascolto.Start()
        Dim Porta As String = CType(Ascolto.LocalEndpoint, IPEndPoint).Port
        Avvia(1, Porta:=Porta)
        Assert.True(Rt.bPingRT())
        Ascolto.Stop()
        Assert.False(Rt.bPingRT())
    End Sub
End Class

''' <summary>The jobs on RCH Print! F over TCP (type 1) against stubs/RCH.vb.</summary>
Public Class RtPrinterRCHTests
    Inherits RtPrinterRegistratore

    Private ReadOnly Rch As New Stubs.RCH(0) With {.UltimaChiusura = 41, .UltimoDocumento = 16}

    Public Sub New()
        Modello(Rch, 1, Function() {Rch.UltimoDocumento, Rch.UltimaChiusura + 1, Rch.Matricola}, Porta:=Rch.Porta)
    End Sub

    <Fact>
    Public Sub RtPrinterRCHScontrinoResoEAnnullo()
        Conto()
        Assert.Equal("OK|17|42|" & Oggi & "|99RCH000001", Rt.sStampaScontrino("", True, ""))
        Assert.Equal({"=K", "<</?s", "<</?m", "<</?7", "<</?s", ">C933/$0", "=R2/$800/(PIZZA)", "=T1/$800/(CONTANTI)"}, Giornale())
        Dim Data As String = Format(Today, "yyyy-MM-dd"), Riferimento As String = "/&" & Format(Today, "ddMMyy") & "/[42/]17"
        Conto()
        Assert.Equal("OK|18|42|" & Oggi & "|99RCH000001", Rt.sResoScontrino("17", "42", Data, "99RCH000001"))
        Assert.Contains("=r" & Riferimento, Giornale(8))
        ' The void's reply carries no document data: the generic OK.
        Assert.Equal("OK||||", Rt.sAnnullaScontrino("17", "42", Data, "99RCH000001", False))
        Assert.Contains("=k" & Riferimento, Giornale(8))
        Assert.Equal(19, Rch.UltimoDocumento)
    End Sub

    <Fact>
    Public Sub RtPrinterRCHDisplayDataLetturaECassetto()
        Assert.True(Rt.bScriviDisplay("Totale", "8,00"))
        Assert.Matches("^OK\|\d\d/\d\d/\d{4} \d\d:\d\d:\d\d$", InItaliano(AddressOf Rt.sDataCassa))
        Assert.True(Rt.bLetturaFiscale())
        Assert.True(Rt.bApriCassetto())
        ' The display frames get no reply and may come in after the next job's.
        Assert.Equal({"=D1/(T0TALE)", "=D2/(8,00)"}, Giornale().Where(Function(c) c.StartsWith("=D")))
        Assert.Equal({"<</?d", "=C2", "=C10", "=C1", "<</?s", "=C86"}, Giornale().Where(Function(c) Not c.StartsWith("=D")))
        Assert.Equal({41, 16}, {Rch.UltimaChiusura, Rch.UltimoDocumento})
    End Sub

    <Fact>
    Public Sub RtPrinterRCHRigaRifiutata()
        Rch.Rifiuta("=R", "0104")
        Conto()
        Assert.Equal("KO|1010|", Rt.sStampaScontrino("", True, ""))
        Assert.Equal(16, Rch.UltimoDocumento)
    End Sub
End Class

''' <summary>Epson FP over TCP (type 2) against stubs/Epson.vb.</summary>
Public Class RtPrinterEpsonTests
    Inherits RtPrinterRegistratore

    Public Sub New()
        Dim Epson As New Stubs.Epson(0)
        Modello(Epson, 2, Function() {Epson.ProssimoDocumento - 1, Epson.UltimaChiusura + 1, Epson.Matricola}, Porta:=Epson.Porta)
    End Sub
End Class

''' <summary>Custom KR over TCP (type 3) against stubs/CustomKR.vb.</summary>
Public Class RtPrinterCustomKRTests
    Inherits RtPrinterRegistratore

    Private ReadOnly Kr As New Stubs.CustomKR() With {.UltimaChiusura = 123, .UltimoDocumento = 45}

    Public Sub New()
        Modello(Kr, 3, Function() {Kr.UltimoDocumento, Kr.UltimaChiusura + 1, Kr.Matricola}, Porta:=Kr.Porta)
    End Sub

    <Fact>
    Public Sub RtPrinterCustomKRDataEDisplay()
        Kr.DataOra = #3/5/2026 14:30:00#
        Assert.Equal("OK|05/03/2026 14:30", Rt.sDataCassa())
        Assert.True(Rt.bScriviDisplay("Totale", "8,00"))
    End Sub
End Class

''' <summary>DTR GO over TCP (type 13) against stubs/XonXoff.vb.</summary>
Public Class RtPrinterDTRGOTests
    Inherits RtPrinterRegistratore

    Public Sub New()
        Dim Go As New Stubs.XonXoff("DTR_GO") With {.Chiusura = 41, .Documento = 6}
        ' XonXoffMod reads the DTR GO's serial but no state: IDStato stays 0.
        Modello(Go, 13, Function() {Format(Go.Documento, "0000"), Go.Chiusura + 1, Go.Matricola}, Porta:=Go.Porta, Stato:=0)
    End Sub
End Class

''' <summary>Ditron through WinECRCom (type 0) against stubs/Ditron.vb.</summary>
Public Class RtPrinterDitronTests
    Inherits RtPrinterRegistratore

    Private ReadOnly Ditron As Stubs.Ditron

    Public Sub New()
        Ditron = New Stubs.Ditron(Path.Combine(Cartella, "scambio"))
        Modello(Ditron, 0, Function() {Format(Ditron.Documento, "0000"), Format(Ditron.Chiusura, "0000"), Ditron.Matricola}, DriverPath:=Ditron.Cartella)
    End Sub

    <Fact>
    Public Sub RtPrinterDitronNonNativaAnnullaConLeRighe()
        Avvia(11, DriverPath:=Ditron.Cartella)
        Conto()
        Rt.sStampaScontrino("", True, "")
        ' Type 11 voids by hand: without pending rows nothing is sent.
        Assert.Equal("KO|80|Inserire dettaglio addebiti da annullare!", Rt.sAnnullaScontrino("1", "1", Format(Today, "yyyy-MM-dd"), Ditron.Matricola, False))
        Conto()
        ' The reply of the manual void carries no document data: the generic OK.
        Assert.Equal("OK||||", Rt.sAnnullaScontrino("1", "1", Format(Today, "yyyy-MM-dd"), Ditron.Matricola, False))
        Assert.Equal({"INP ALFA='72DTR000123', TERM=145", "INP ALFA='00010001', TERM=145", "INP NUM=" & Format(Today, "ddMMyy") & ", TERM=145",
                      "CLEAR", "vend rep=2, pre=8.00, des='PIZZA'", "CHIUS"}, Giornale().Reverse().Take(6).Reverse())
        Assert.Equal(2, Ditron.Documento)
        ' The rows went with the void.
        Assert.Equal("KO|80|Non ci sono addebiti!", Rt.sStampaScontrino("", True, ""))
    End Sub
End Class

''' <summary>Axon FP over TCP (type 9) against stubs/Axon.vb.</summary>
Public Class RtPrinterAxonTests
    Inherits RtPrinterRegistratore

    Private ReadOnly Axon As New Stubs.Axon()

    Public Sub New()
        Modello(Axon, 9, Function() {Axon.Documento, Axon.Chiusura, Axon.Matricola}, Porta:=Axon.Porta)
    End Sub

    <Fact>
    Public Sub RtPrinterAxonSuUdpESuFile()
        Avvia(10, Porta:=Axon.Porta)
        Conto()
        Assert.Equal("OK|1|1|" & Oggi & "|" & Axon.Matricola, Rt.sStampaScontrino("", True, ""))
        Using Programma As New Stubs.Axon(0, Path.Combine(Cartella, "axon"), Path.Combine(Cartella, "axon"))
            Programma.Documento = 6
            Avvia(6, DriverPath:=Path.Combine(Cartella, "axon"))
            Conto()
            Assert.Equal("OK|7|1|" & Oggi & "|" & Programma.Matricola, Rt.sStampaScontrino("", True, ""))
            Assert.Equal("3/S/PIZZA//1/8.00/2/22.0/" & vbCrLf & "5/1/8.00////", Programma.Comandi().Last())
        End Using
    End Sub
End Class
