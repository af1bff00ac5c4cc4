''' <summary>
''' Checks the driver in two cases that skip normal service, a key that Inizializza refuses and a
''' register type with no handler, judging each only by the Esito codes its jobs return.
''' </summary>
Public Class LicenzaTests
    <Fact>
    Public Sub UnaChiaveRifiutataLasciaIlDriverSpento()
        Dim Registratore As New ECRStructure With {.Tipo = ECRType.EpsonFP, .Connessione = ConnectionType.Ethernet, .IPAddress = "127.0.0.1", .SocketPort = 1, .Key = "chiave-sbagliata", .TicketsPath = CartellaTemp()}
        Dim Driver As New ECRDriver.ECRDriver()
        Driver.Inizializza(Registratore)
        Dim Conto() As ContoStru = {New ContoStru With {.Tipo = 1, .Descrizione = "Caffe", .Quantita = 1, .Prezzo = 1.1, .Importo = 1.1, .RepartoCassa = 1}}
        ' Sale, closure and status all return the same -999.
        Assert.Equal(-999, Driver.StampaScontrino(Conto).Esito)
        Assert.Equal(-999, Driver.ChiusuraFiscale().Esito)
        Assert.Equal(-999, Driver.GetStatoCassa().Esito)
    End Sub

    <Fact>
    Public Sub UnModelloSenzaGestoreRispondeUnoDietroAlControllo()
        Dim Driver = AvviaDriver(New ECRStructure With {.Tipo = ECRType.Nessuno, .TicketsPath = CartellaTemp()})
        ' ECRType.Nessuno answers 1 for a closure.
        Assert.Equal(1, Driver.ChiusuraFiscale().Esito)
    End Sub
End Class
