Imports Stubs

''' <summary>
''' The jobs that have a serial path, over a serial port: ECRDriver with ConnectionType.Seriale on
''' each module that has one, and clsRtPrinter with a serial type, against the register stand-ins
''' behind stubs/seriale (a pty bridged by socat to the stand-in on TCP).
''' </summary>
Public Class SerialeTests
    Implements IDisposable

    Private Linea As Seriale

    Public Sub Dispose() Implements IDisposable.Dispose
        Linea.Dispose()
    End Sub

    Private Function Avvia(Registratore As DispositivoTcp, Tipo As ECRType, Optional Opzioni As String = Nothing) As ECRDriver.ECRDriver
        Linea = New Seriale(Registratore)
        Return AvviaDriver(New ECRStructure With {.Tipo = Tipo, .RT = 1, .Connessione = ConnectionType.Seriale, .PortaSeriale = Linea.Porta, .BaudaRate = 9600,
                                                  .DataBits = 8, .StopBits = IO.Ports.StopBits.One, .TicketsPath = CartellaTemp(), .Options = Opzioni})
    End Function

    ''' <summary>
    ''' A receipt with two sales and a payment, answered with the serial, closure and document the
    ''' stand-in holds after it (Dati); then the state, in service and with the serial, returned.
    ''' </summary>
    Private Shared Function ScontrinoEStato(Driver As ECRDriver.ECRDriver, Dati As Func(Of String())) As StatoRTStru
        Dim Conto As ContoStru() = {
            New ContoStru With {.Tipo = 1, .Descrizione = "Caffe", .Quantita = 2, .Prezzo = 1.1, .Importo = 2.2, .RepartoCassa = 1},
            New ContoStru With {.Tipo = 1, .Descrizione = "Acqua", .Quantita = 1, .Prezzo = 1.5, .Importo = 1.5, .RepartoCassa = 2},
            New ContoStru With {.Tipo = -2, .Descrizione = "Contanti", .Quantita = 1, .Prezzo = 3.7, .Importo = 3.7}}
        Dim Esito = Driver.StampaScontrino(Conto)
        Assert.Equal(-1, Esito.Esito)
        Assert.Equal(Dati(), {Esito.Matricola, Esito.Chiusura, Esito.nDocumento})
        Dim Stato = Driver.GetStatoCassa()
        Assert.Equal(-1, Stato.Esito)
        Assert.Equal(Dati()(0), Stato.Matricola)
        Return Stato
    End Function

    <Fact>
    Public Sub EpsonSuSeriale()
        Dim Epson As New Epson(0)
        Assert.Equal(4, ScontrinoEStato(Avvia(Epson, ECRType.EpsonFP), Function() {Epson.Matricola, CStr(Epson.UltimaChiusura + 1), CStr(Epson.ProssimoDocumento - 1)}).IDStato)
        Assert.Equal(13, Epson.ProssimoDocumento)
    End Sub

    <Fact>
    Public Sub RCHSuSeriale()
        Dim Rch As New RCH(0) With {.UltimaChiusura = 41, .UltimoDocumento = 16}
        Assert.Equal(4, ScontrinoEStato(Avvia(Rch, ECRType.RCHPrintF), Function() {Rch.Matricola, CStr(Rch.UltimaChiusura + 1), CStr(Rch.UltimoDocumento)}).IDStato)
        Assert.Equal(17, Rch.UltimoDocumento)
    End Sub

    <Fact>
    Public Sub CustomKRSuSeriale()
        Dim Kr As New CustomKR() With {.UltimaChiusura = 123, .UltimoDocumento = 45}
        Dim Stato = ScontrinoEStato(Avvia(Kr, ECRType.CustomKR, "0;0;0;0;0;0"), Function() {Kr.Matricola, CStr(Kr.UltimaChiusura + 1), CStr(Kr.UltimoDocumento)})
        Assert.Equal({"123", "46"}, {Stato.UltimaChiusura, Stato.UltimoDocumento})
    End Sub

    <Fact>
    Public Sub TreiSuSeriale()
        Dim Trei As New XonXoff("TreiFast_Easy") With {.Chiusura = 41, .Documento = 6}
        Dim Stato = ScontrinoEStato(Avvia(Trei, ECRType.TreiFast_Easy, ""), Function() {Trei.Matricola, Format(Trei.Chiusura + 1, "0000"), Format(Trei.Documento, "000000")})
        Assert.Equal({"0042", "000007"}, {Stato.UltimaChiusura, Stato.UltimoDocumento})
    End Sub
End Class

''' <summary>clsRtPrinter with type 7 (Epson FP on a serial port): bInitPrinter's port settings reach the port.</summary>
Public Class RtPrinterSerialeTests
    Inherits RtPrinterBanco

    <Fact>
    Public Sub RtPrinterEpsonSuSeriale()
        Dim Epson As New Epson(0)
        Dim Linea As New Seriale(Epson)
        Cassa = Linea
        Assert.True(Rt.bInitPrinter("", "", 7, Cartella, Cartella, Cartella, Cartella, sSerialPort:=Linea.Porta, iBaudRate:=19200, iStopBits:=2,
                                    iHandShaking:=2, sSemaphorePath:=Cartella, bUsePing:=False))
        Attiva()
        Conto()
        Assert.Equal("OK|12|42|" & Oggi & "|" & Epson.Matricola, Rt.sStampaScontrino("", True, ""))
        Assert.Equal("OK|4|" & Epson.Matricola, Rt.sStatoCassa())
        ' A pty keeps speed, stop bits and handshake; it has no parity or data bits but 8.
        Dim Impostazioni As String = Linea.Impostazioni()
        Assert.All({"speed 19200 baud", " cstopb ", " crtscts"}, Sub(Voce) Assert.Contains(Voce, Impostazioni))
    End Sub
End Class
