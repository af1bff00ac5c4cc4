''' <summary>
''' Printer type 4 (Custom through GP_DATI): clsRtPrinter as the host calls it, against the
''' CustomRT.exe stand-in (stubs/CustomRT) copied into a temporary folder that is also the working
''' folder, where CustomRT.exe writes Stato.log. CustomRT.ini goes through libinifile.so
''' (stubs/kernel32), mapped by H2000RT.dll.config.
''' </summary>
Public Class GpDatiTests
    Implements IDisposable

    Private Const Matricola As String = "99CRT000001"
    Private ReadOnly Cartella As String = CartellaTemp()
    Private ReadOnly CartellaPrima As String = Directory.GetCurrentDirectory()
    Private ReadOnly Stampante As New H2000RT.clsRtPrinter
    Private ReadOnly Oggi As String = Date.Today.ToString("dd/MM/yyyy")
    Private ReadOnly Data As String = Date.Today.ToString("yyyy-MM-dd")
    Private ReadOnly Riferimento As String = Date.Today.ToString("ddMMyy")

    Public Sub New()
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CustomRT.exe"), Path.Combine(Cartella, "CustomRT.exe"))
        Directory.SetCurrentDirectory(Cartella)
        Assert.True(Stampante.bInitPrinter("127.0.0.1", "9100", 4, Cartella, Cartella, "", "", Path.Combine(Cartella, "CustomRT.exe"), bLog:=False, sSemaphorePath:=Cartella))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.SetCurrentDirectory(CartellaPrima)
    End Sub

    ''' <summary>The stand-in's journal: one "command|answer[|totale=cents]" line per job.</summary>
    Private Function Giornale() As String()
        Return File.ReadAllLines(Path.Combine(Cartella, "LOGGPDATI", "CustomRT.log"))
    End Function

    Private Function Conto() As String()
        Return File.ReadAllLines(Path.Combine(Cartella, "CustomRT.txt"))
    End Function

    ''' <summary>One CustomRT.txt record as sFormatLine writes it.</summary>
    Private Shared Function Riga(Codice As String, Descrizione As String, Centesimi As Integer, Quantita As Integer, Reparto As Integer) As String
        Return Codice & Descrizione.PadRight(30) & Centesimi.ToString.PadLeft(8) & Quantita.ToString("000000") & "000" & Reparto.ToString("000") & "  "
    End Function

    ''' <summary>Test hooks of the stand-in, e.g. "InServizio=0" or "Errore=Carta esaurita".</summary>
    Private Sub StatoCassa(Voci As String)
        File.WriteAllText(Path.Combine(Cartella, "CustomRT.stato"), Voci)
    End Sub

    Private Function Scontrino() As String
        Assert.True(Stampante.bAddContoDett(1, "Caffe", 2, 1.1, 1))
        Assert.True(Stampante.bAddContoDett(-2, "Contanti", 1, 2.2, 0))
        Return Stampante.sStampaScontrino("", True, "")
    End Function

    <Fact>
    Public Sub GpDatiScontrinoScriveContoEIniELeggeNumeroEMatricola()
        Assert.True(Stampante.bAddContoDett(1, "Pizza margherita", 2, 6.5, 1))
        Assert.True(Stampante.bAddContoDett(2, "Tavolo 4", 1, 0, 0))
        Assert.True(Stampante.bAddContoDett(5, "Sconto", 1, 1.5, 1))
        Assert.True(Stampante.bAddContoDett(-2, "Contanti", 1, 11.5, 0))

        Assert.Equal("OK|1|1|" & Oggi & "|" & Matricola, Stampante.sStampaScontrino("", True, ""))
        Assert.Equal({Riga("1", "Pizza margherita", 650, 2, 1), Riga("2", "Tavolo 4", 0, 1, 0), Riga("5", "Sconto", 150, 1, 1), Riga("-2", "Contanti", 1150, 1, 1)}, Conto())
        Assert.Equal("[CFGCONNECTION]|Type=T|[CFGTCPIP]|IpAddress=127.0.0.1|Port=9100|[CFGDATI]|DIRDATI=" & Cartella &
                     "|[CFGTIMER]|TimerApertura=5000|TimerRitrasmetti=10000|TimerChiusura=30000|TimerRisposta=18000" &
                     "|[CFGDEVICE]|RistampaTuttoFineCarta=NO|AbilitaVisore=NO|AllScreen=SI|CashDrawer=0" &
                     "|[CFGLOG]|AbilitaLog=1|PathLog=" & Cartella & "\LOGGPDATI|maxDayLog=30" &
                     "|[CFGFATTURA]|StampaIntestazione=NO|StampaCopiaFattura=SI|[CFGCHECK]|AbilitaCheck=SI" &
                     "|[CFGSEMAFORO]|NomeFile=" & Cartella & "\SEMAFORORTGPDATI.TXT|TimerChiusura=1000",
                     String.Join("|", File.ReadAllLines(Path.Combine(Cartella, "CustomRT.ini"))))
        Assert.Equal({"STAMPA|00" & "0001" & "0001" & Date.Today.ToString("yyyyMMdd") & Matricola & "|totale=1150"}, Giornale())

        ' The rows are gone after the print; the next receipt takes the next number.
        Assert.Equal("OK|2|1|" & Oggi & "|" & Matricola, Scontrino())
        Assert.Equal({Riga("1", "Caffe", 110, 2, 1), Riga("-2", "Contanti", 220, 1, 1)}, Conto())
    End Sub

    <Fact>
    Public Sub GpDatiScontrinoConLoSpazioNelPercorsoDelProgramma()
        Dim Programma As String = Path.Combine(Cartella, "Custom RT", "CustomRT.exe")
        Directory.CreateDirectory(Path.GetDirectoryName(Programma))
        File.Copy(Path.Combine(Cartella, "CustomRT.exe"), Programma)
        ' Beside the folder, a program named as the path up to the space: the print runs the one given.
        File.Copy(Path.Combine(Cartella, "CustomRT.exe"), Path.Combine(Cartella, "Custom"))
        Assert.True(Stampante.bInitPrinter("127.0.0.1", "9100", 4, Cartella, Cartella, "", "", Programma, bLog:=False, sSemaphorePath:=Cartella))
        Assert.Equal("OK|1|1|" & Oggi & "|" & Matricola, Scontrino())
    End Sub

    <Fact>
    Public Sub GpDatiCassettoApreConMenoS()
        Assert.True(Stampante.bApriCassetto())
        Assert.Equal({"-S|00"}, Giornale())
        Assert.Contains("DIRDATI=" & Cartella, File.ReadAllLines(Path.Combine(Cartella, "CustomRT.ini")))
    End Sub

    <Fact>
    Public Sub GpDatiChiusuraRiparteLaNumerazione()
        Scontrino()
        Assert.True(Stampante.bChiusuraFiscale())
        Assert.Equal("-K|000001", Giornale().Last)
        Assert.Equal("OK|1|2|" & Oggi & "|" & Matricola, Scontrino())
    End Sub

    <Fact>
    Public Sub GpDatiLetturaConMenoL()
        Scontrino()
        Assert.True(Stampante.bLetturaFiscale())
        Assert.Equal("-L|0000010001", Giornale().Last)
    End Sub

    <Fact>
    Public Sub GpDatiCassaInServizioLeggeIlSettimoCampoDelloStato()
        Assert.True(Stampante.bCassaInServizio())
        Assert.Equal("-TC|000" & Matricola & Oggi & "0001" & "000000" & "0000", Giornale().Last)

        ' Out of service: the seventh field is 0, and the register refuses the receipt.
        StatoCassa("InServizio=0")
        Assert.False(Stampante.bCassaInServizio())
        Assert.Equal("-TC|000" & Matricola & Oggi & "0000" & "000000" & "0000", Giornale().Last)
        Assert.Equal("KO|Cassa fuori servizio", Scontrino())
        Assert.False(Stampante.bChiusuraFiscale())
    End Sub

    <Fact>
    Public Sub GpDatiAnnulloPassaRiferimentoEMatricola()
        Scontrino()
        Assert.Equal("OK|2|1|" & Oggi & "|" & Matricola, Stampante.sAnnullaScontrino("1", "1", Data, Matricola, False))
        Assert.StartsWith("-N:0001" & "0001" & Riferimento & "*11" & Matricola & "|00", Giornale().Last)
        ' Without AddContoDett the bill file is the one the print left.
        Assert.Equal({Riga("1", "Caffe", 110, 2, 1), Riga("-2", "Contanti", 220, 1, 1)}, Conto())
        ' A voided receipt is neither voided again nor refunded.
        Assert.Equal("KO|Documento annullato 00010001" & Riferimento & "*11" & Matricola, Stampante.sAnnullaScontrino("1", "1", Data, Matricola, False))
        Assert.Equal("KO|Documento annullato 00010001" & Riferimento, Stampante.sResoScontrino("1", "1", Data, Matricola))
    End Sub

    <Fact>
    Public Sub GpDatiResoPassaRiferimentoSenzaMatricolaEIRighe()
        Scontrino()
        Assert.True(Stampante.bAddContoDett(1, "Caffe", 1, 1.1, 1))
        Assert.Equal("OK|2|1|" & Oggi & "|" & Matricola, Stampante.sResoScontrino("1", "1", Data, Matricola, True))
        Assert.Equal("-O:0001" & "0001" & Riferimento & "|00" & "0001" & "0002" & Date.Today.ToString("yyyyMMdd") & Matricola & "|totale=110", Giornale().Last)
        Assert.Equal({Riga("1", "Caffe", 110, 1, 1)}, Conto())
        ' The refund took the rows: the next receipt sends only its own.
        Scontrino()
        Assert.Equal({Riga("1", "Caffe", 110, 2, 1), Riga("-2", "Contanti", 220, 1, 1)}, Conto())
    End Sub

    <Fact>
    Public Sub GpDatiAnnulloConRigheLeScriveSenzaFinestra()
        Scontrino()
        Assert.True(Stampante.bAddContoDett(1, "Caffe", 2, 1.1, 1))
        Assert.StartsWith("OK|2|1|", Stampante.sAnnullaScontrino("1", "1", Data, Matricola, True))
        Assert.Equal({Riga("1", "Caffe", 110, 2, 1)}, Conto())
        ' The void took the rows: the next receipt sends only its own.
        Assert.StartsWith("OK|3|1|", Scontrino())
        Assert.Equal({Riga("1", "Caffe", 110, 2, 1), Riga("-2", "Contanti", 220, 1, 1)}, Conto())
    End Sub

    <Fact>
    Public Sub GpDatiRiferimentiCheLaCassaRifiuta()
        Scontrino()
        Assert.True(Stampante.bChiusuraFiscale())
        ' Receipts never issued (no. 2 of the closed day, no. 1 under another date), another serial, and an empty serial ("*0").
        Assert.Equal("KO|Documento inesistente 00010002" & Riferimento & "*11" & Matricola, Stampante.sAnnullaScontrino("2", "1", Data, Matricola, False))
        Assert.Equal("KO|Documento inesistente 00010001150120", Stampante.sResoScontrino("1", "1", "2020-01-15", Matricola))
        Assert.Equal("KO|Matricola diversa 99CRT000002", Stampante.sAnnullaScontrino("1", "1", Data, "99CRT000002", False))
        Assert.Equal("KO|Matricola diversa ", Stampante.sAnnullaScontrino("1", "1", Data, "", False))
        Assert.Equal("KO|Documento inesistente 00020001" & Riferimento, Stampante.sResoScontrino("1", "2", Data, Matricola))
        ' A closure of "-1" passes H2000RT's check but gives "-0001": the reference does not parse.
        Assert.Equal("KO|Riferimento non valido -00010001" & Riferimento, Stampante.sResoScontrino("1", "-1", Data, Matricola))
    End Sub

    <Fact>
    Public Sub GpDatiRisposteDiErrore()
        ' Layout B: the text after the code, without the line end.
        StatoCassa("Errore=Carta esaurita")
        Assert.Equal("KO|Carta esaurita", Scontrino())
        ' Layout A: only "00" counts.
        StatoCassa("Errore=Cassetto bloccato")
        Assert.False(Stampante.bApriCassetto())
        ' Layout G: an error is not in service.
        StatoCassa("Errore=Stampante spenta")
        Assert.False(Stampante.bCassaInServizio())
        ' A bill with no sale.
        Assert.True(Stampante.bAddContoDett(2, "Solo testo", 1, 0, 0))
        Assert.Equal("KO|Nessuna vendita nel conto", Stampante.sStampaScontrino("", True, ""))
        Assert.Equal({"STAMPA|09Carta esaurita", "-S|09Cassetto bloccato", "-TC|09Stampante spenta", "STAMPA|04Nessuna vendita nel conto"}, Giornale())
    End Sub

    <Fact>
    Public Sub GpDatiTipiDiRigaEPagamentiPerReparto()
        Assert.True(Stampante.bAddContoDett(1, "Camera", 1, 80, 3))
        Assert.True(Stampante.bAddContoDett(3, "Subtotale", 1, 0, 0))
        Assert.True(Stampante.bAddContoDett(4, "Abbuono", 1, 2, 3))
        Assert.True(Stampante.bAddContoDett(6, "Maggiorazione", 1, 5, 3))
        Assert.True(Stampante.bAddContoDett(0, "Nessun tipo", 1, 9, 3))
        Assert.True(Stampante.bAddContoDett(8, "Tipo ignoto", 1, 9, 3))
        Assert.True(Stampante.bAddContoDett(-2, "Carta", 1, 50, 0, bPagEle:=True))
        Assert.True(Stampante.bAddContoDett(-2, "Non riscosso", 1, 20, 0, NonRiscosso:=True))
        Assert.True(Stampante.bAddContoDett(-2, "Contanti", 1, 13, 0))
        Assert.True(Stampante.bAddContoDett(-2, "Assegno", 1, 10, 4))

        Assert.StartsWith("OK|1|1|", Stampante.sStampaScontrino("", True, ""))
        Assert.Equal({Riga("1", "Camera", 8000, 1, 3), Riga("3", "Subtotale", 0, 1, 0), Riga("4", "Abbuono", 200, 1, 3), Riga("6", "Maggiorazione", 500, 1, 3),
                      Riga("-2", "Carta", 5000, 1, 3), Riga("-2", "Non riscosso", 2000, 1, 2), Riga("-2", "Contanti", 1300, 1, 1), Riga("-2", "Assegno", 1000, 1, 4)}, Conto())
        Assert.EndsWith("|totale=8300", Giornale().Last)
    End Sub
End Class
