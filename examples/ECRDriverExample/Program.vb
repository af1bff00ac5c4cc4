''' <summary>
''' The host's part, and no more: ECRDriverExample MODEL LINK TARGET [KEY]
''' MODEL is an ECRType name (EpsonFP, RCHPrintF, CustomKR, ...), LINK Ethernet, EthernetUDP or File,
''' TARGET the stand-in's 127.0.0.1 port, or for File the folder with the driver's Driver and
''' Tickets folders. KEY is the caller's own licence key: without one the driver accepts, every
''' driver call answers -999.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("uso: ECRDriverExample MODELLO Ethernet|EthernetUDP|File PORTA|CARTELLA [CHIAVE]")
            Return 2
        End If
        Dim Registratore As New ECRStructure With {
            .Tipo = [Enum].Parse(GetType(ECRType), args(0), True),
            .Connessione = [Enum].Parse(GetType(ConnectionType), args(1), True),
            .RT = 1,
            .Key = If(args.Length > 3, args(3), "")}
        If Registratore.Connessione = ConnectionType.File Then
            Registratore.DriverPath = Path.Combine(args(2), "Driver")
            Registratore.TicketsPath = Path.Combine(args(2), "Tickets")
        Else
            Registratore.IPAddress = "127.0.0.1"
            Registratore.SocketPort = CInt(args(2))
            Registratore.TicketsPath = Path.Combine(Path.GetTempPath(), "ECRDriverExample")
        End If

        Dim Driver As New ECRDriver.ECRDriver()
        Driver.UsaPing = False
        Driver.Log = False
        Driver.Inizializza(Registratore)

        Dim Scontrino = Driver.StampaScontrinoStringa("1:CAFFE:2:1.10:2.20:1:22;1:ACQUA:1:1.50:1.50:1:10;-2:CONTANTI:1:3.70:3.70:1:0")
        Console.WriteLine("StampaScontrinoStringa: Esito {0} Matricola {1} Chiusura {2} Documento {3}", Scontrino.Esito, Scontrino.Matricola, Scontrino.Chiusura, Scontrino.nDocumento)
        Dim Stato = Driver.GetStatoCassa()
        Console.WriteLine("GetStatoCassa: Esito {0} Matricola {1} Stato {2}", Stato.Esito, Stato.Matricola, Stato.Stato)

        Dim Oggi As Double = Date.Today.ToOADate
        Dim Righe() As ElencoCorrispettiviStru = {
            New ElencoCorrispettiviStru With {.Numero = "1", .Data = Oggi, .ImponibileImporto = 1.8, .Imposta = 0.4, .Aliquota = 22},
            New ElencoCorrispettiviStru With {.Numero = "1", .Data = Oggi, .ImponibileImporto = 1.36, .Imposta = 0.14, .Aliquota = 10}}
        Dim Cartella As String = Path.Combine(Path.GetTempPath(), "Corrispettivi")
        Dim Corr = New Corrispettivi().CreaFileCorrispettivi(Cartella, Righe, "01234567890", "", "00001", "", True)
        Console.WriteLine("CreaFileCorrispettivi: Esito {0} File {1} {2}", Corr.Esito, Corr.NomeFile, Corr.Messaggio)
        Return 0
    End Function
End Module
