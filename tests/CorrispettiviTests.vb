Imports System.Xml.Linq
Imports H2000RT

Public Class CorrispettiviTests
    ''' <summary>
    ''' Builds one input row: the date goes in as an OLE Automation serial through ToOADate, and a
    ''' row given no rate is taxed at 22 with zero tax, type 0 and an empty Natura.
    ''' </summary>
    Private Shared Function Riga(Numero As String, Data As Date, Imponibile As Double, Optional Aliquota As Double = 22, Optional Imposta As Double = 0, Optional TipoRiga As Integer = 0, Optional Natura As String = "") As ElencoCorrispettiviStru
        Return New ElencoCorrispettiviStru With {.Numero = Numero, .Data = Data.ToOADate, .ImponibileImporto = Imponibile, .Aliquota = Aliquota, .Imposta = Imposta, .TipoRiga = TipoRiga, .Natura = Natura}
    End Function

    ''' <summary>
    ''' Every file is made for the same VAT number and a lowercase fiscal code, so the uppercase
    ''' checks below show the code is normalised; TransformXML is passed for both of the last two
    ''' arguments.
    ''' </summary>
    Private Shared Function Crea(Cartella As String, Elenco() As ElencoCorrispettiviStru, Optional ProgressivoInvio As String = "00001", Optional ProgressivoFile As String = "", Optional TransformXML As Boolean = False) As ResultCorrispettiviStru
        Return New Corrispettivi().CreaFileCorrispettivi(Cartella, Elenco, "01234567890", "rssmra80a01h501u", ProgressivoInvio, ProgressivoFile, TransformXML, TransformXML)
    End Function

    ''' <summary>
    ''' Returns the DatiFatturaBodyDTE elements of a written file in document order, so Body(0) is
    ''' the first body written.
    ''' </summary>
    Private Shared Function Corpi(NomeFile As String) As List(Of XElement)
        Return XDocument.Load(NomeFile).Root.Descendants("DatiFatturaBodyDTE").ToList()
    End Function

    <Fact>
    Public Sub CreaIlFileConUnCorpoPerScontrinoEDaLaVistaHtml()
        Dim Cartella = CartellaTemp()
        Dim Giorno As New Date(2026, 12, 15)
        ' The two rows numbered 1 on the same day share one body as two DatiRiepilogo, and the
        ' zero-rate row numbered 2 opens a second one. The Nothing entry is passed over without
        ' failing the run.
        Dim Res = Crea(Cartella, {Riga("1", Giorno, 100, 22, 22), Riga("1", Giorno, 50, 10, 5), Riga("2", Giorno, 30, 0, 0, 0, " N4 "), Nothing}, TransformXML:=True)

        Assert.True(Res.Esito, Res.Messaggio)
        ' With an empty ProgressivoFile, the name is IT, the VAT number, _DF_ and
        ' ProgressivoInvio.
        Assert.Equal(Path.Combine(Cartella, "IT01234567890_DF_00001.xml"), Res.NomeFile.Replace("\", "/"))
        Dim Radice = XDocument.Load(Res.NomeFile).Root
        Assert.Equal("DAT20", Radice.Attribute("versione").Value)
        Assert.Equal("RSSMRA80A01H501U", Radice.Descendants("CodiceFiscale").Single().Value)
        Dim Body = Corpi(Res.NomeFile)
        Assert.Equal(2, Body.Count)
        Assert.Equal({"2026-12-15", "1"}, {Body(0).Descendants("Data").Single().Value, Body(0).Descendants("Numero").Single().Value})
        Assert.Equal({"100.00", "50.00"}, Body(0).Elements("DatiRiepilogo").Select(Function(r) r.Element("ImponibileImporto").Value))
        Assert.Equal("5.00", Body(0).Elements("DatiRiepilogo")(1).Element("DatiIVA").Element("Imposta").Value)
        ' The padded " N4 " comes out trimmed.
        Assert.Equal("N4", Body(1).Descendants("Natura").Single().Value)

        ' With TransformXML on, an HTML view with the same base name is written in an HTML
        ' subfolder.
        Dim Html = File.ReadAllText(Path.Combine(Cartella, "HTML", "IT01234567890_DF_00001.html"))
        For Each Dato In {"01234567890", "RSSMRA80A01H501U", "2026-12-15", "n. 2", "100.00", "50.00", "N4"}
            Assert.Contains(Dato, Html)
        Next
    End Sub

    <Fact>
    Public Sub SaltaLeRigheVecchieOMinuscoleEApreUnCorpoAOgniCambioDiDataONumero()
        Dim Cartella = CartellaTemp()
        Dim Giorno As New Date(2026, 3, 1)
        ' The row dated years earlier and the 0.004 row, which is 0.00 at two decimals, are
        ' dropped. Each of the other four opens a body, the last one too: it repeats the third
        ' row's day and number, but it changes them from the row just before.
        Dim Res = Crea(Cartella, {Riga("1", New Date(2018, 12, 31), 10), Riga("1", Giorno, 0.004), Riga("1", Giorno, 10), Riga("1", Giorno.AddDays(1), 20), Riga("2", Giorno.AddDays(1), 30), Riga("1", Giorno, 40)})
        Dim Body = Corpi(Res.NomeFile)
        Assert.Equal({"10.00", "20.00", "30.00", "40.00"}, Body.Select(Function(b) b.Descendants("ImponibileImporto").Single().Value))
    End Sub

    <Fact>
    Public Sub LaVentilazioneEsceSempreN7AliquotaZero()
        ' Row type 1 comes out as rate 0, tax 0 and N7, whatever it came with: here 22, 2.25 and
        ' N2.
        Dim Res = Crea(CartellaTemp(), {Riga("7", New Date(2026, 5, 5), 12.5, 22, 2.25, 1, "N2")})
        Dim Riep = Corpi(Res.NomeFile).Single().Element("DatiRiepilogo")
        Assert.Equal({"0.00", "0.00", "N7"}, {Riep.Element("DatiIVA").Element("Aliquota").Value, Riep.Element("DatiIVA").Element("Imposta").Value, Riep.Element("Natura").Value})
    End Sub

    <Fact>
    Public Sub RifiutaAliquotaZeroSenzaNaturaOConN7EIProgressiviTroppoLunghi()
        Dim Giorno As New Date(2026, 5, 5)
        ' A zero-rate row whose Natura is only blanks counts as having none.
        Assert.Equal("Natura NON Indicata", Crea(CartellaTemp(), {Riga("1", Giorno, 10, 0, 0, 0, " ")}).Messaggio)
        Assert.Equal("Natura N7 non ammessa", Crea(CartellaTemp(), {Riga("1", Giorno, 10, 0, 0, 0, "N7")}).Messaggio)
        Assert.Equal("Nessun Dato Valido", Crea(CartellaTemp(), {Riga("1", Giorno, 0.001)}).Messaggio)
        ' With ProgressivoFile empty, ProgressivoInvio names the file and may have at most 5
        ' characters; ProgressivoFile has the same limit.
        Assert.Equal("Progressivo Invio NON Valido, Max 5 Caratteri: 0-9;A-Z", Crea(CartellaTemp(), {Riga("1", Giorno, 10)}, "123456").Messaggio)
        Assert.Equal("Progressivo File NON Valido, Max 5 Caratteri: 0-9;A-Z", Crea(CartellaTemp(), {Riga("1", Giorno, 10)}, "1", "123456").Messaggio)
        ' Once ProgressivoFile is given, ProgressivoInvio may have up to 10 characters: 11 is
        ' refused. The 10 below are written whole, and the file name takes ProgressivoFile.
        Assert.Equal("Progressivo Invio NON Valido, Max 10 Caratteri: 0-9;A-Z", Crea(CartellaTemp(), {Riga("1", Giorno, 10)}, "12345678901", "1").Messaggio)
        Dim Res = Crea(CartellaTemp(), {Riga("1", Giorno, 10)}, "1234567890", "A1")
        Assert.True(Res.Esito)
        Assert.EndsWith("IT01234567890_DF_A1.xml", Res.NomeFile)
        Assert.Equal("1234567890", XDocument.Load(Res.NomeFile).Root.Descendants("ProgressivoInvio").Single().Value)
    End Sub

    <Fact>
    Public Sub ClsRTCorrRispondeOKConIlFileEKOConIlMessaggio()
        Dim Cartella = CartellaTemp()
        Dim Corr As New clsRTCorr()
        Corr.Init(Cartella, "01234567890", "", "00007", Cartella)
        ' An unparseable date makes bAddCorr return False and leaves a line in LogRT.txt, which is
        ' written in the folder passed last to Init.
        Assert.False(Corr.bAddCorr(1, 0, "non una data", 10, 2.2, 22, ""))
        Assert.True(Corr.bAddCorr(1, 0, "2026-12-15", 10, 2.2, 22, ""))
        Assert.True(Corr.bAddCorr(2, 1, "2026-12-15", 5, 0, 0, ""))
        ' The answer is the outcome and the file name joined by a pipe, and the same answer is
        ' logged.
        Dim Risposta = Corr.sCreaFileCorrispettivi(False, False).Split("|"c)
        Assert.Equal("OK", Risposta(0))
        Assert.Equal(2, Corpi(Risposta(1)).Count)
        Dim Log = File.ReadAllText(Path.Combine(Cartella, "LogRT.txt"))
        Assert.Contains("formato data errato", Log)
        Assert.Contains("CREAZIONE FILECORR : OK|", Log)

        Dim Vuoto As New clsRTCorr()
        Vuoto.Init(Cartella, "01234567890", "", "00008", Cartella, "", False)
        Assert.Equal("KO|Nessun Dato Valido", Vuoto.sCreaFileCorrispettivi(False, False))
    End Sub
End Class
