''' <summary>
''' Every job of ECRType.Olivetti_ELA through the ECRDriver class, against the stand-in of the ELA
''' driver program (stubs/Olivetti.vb) in a temporary DriverPath.
''' </summary>
Public Class OlivettiTests
    Implements IDisposable

    ''' <summary>
    ''' Documento and GetStatoCassa compare the reported Matricola with this serial.
    ''' </summary>
    Private Const Serie As String = "99OLI000001"
    Private ReadOnly Cartella As String = CartellaTemp()
    Private ReadOnly Cassa As New Stubs.Olivetti(Cartella)
    ''' <summary>
    ''' Refund and void references carry the sale date in this ddMMyyyy form.
    ''' </summary>
    Private ReadOnly Oggi As String = Today.ToString("ddMMyyyy")

    Public Sub Dispose() Implements IDisposable.Dispose
        Cassa.Dispose()
    End Sub

    ''' <summary>
    ''' With RT = 0 the receipts below end at "1323" with no "5300;2" read after it.
    ''' </summary>
    Private Function Driver(Optional RT As Integer = 1) As ECRDriver.ECRDriver
        Return AvviaDriver(New ECRStructure With {.Tipo = ECRType.Olivetti_ELA, .RT = RT, .DriverPath = Cartella})
    End Function

    ''' <summary>
    ''' Quantity is fixed at 1, so Prezzo equals Importo, and the journal shows it with a comma: 8
    ''' goes as "8,00".
    ''' </summary>
    Private Shared Function Riga(Tipo As Double, Descrizione As String, Importo As Double, Optional Reparto As Integer = 1, Optional IdIVA As Double = 0, Optional NoIva As Integer = 0) As ContoStru
        Return New ContoStru With {.Tipo = Tipo, .Descrizione = Descrizione, .Quantita = 1, .Prezzo = Importo, .Importo = Importo, .RepartoCassa = Reparto, .IdIVA = IdIVA, .NoIva = NoIva}
    End Function

    ''' <summary>One pizza on VAT code 2, paid in cash: five commands with RT = 1.</summary>
    Private Shared Function Conto() As ContoStru()
        Return {Riga(1, "Pizza", 8, IdIVA:=2), Riga(-2, "Contanti", 8)}
    End Function
    ''' <summary>
    ''' One Conto receipt with RT = 1 leaves these entries: "1322;2", the item, the payment, "1323"
    ''' and "5300;2". Tests that print a sale first skip them.
    ''' </summary>
    Private Const Scontrino As Integer = 5

    ''' <summary>The journal from the given command on.</summary>
    Private Sub Giornale(Da As Integer, ParamArray Attesi As String())
        ' Compares the whole rest of the journal in order, so an extra or missing command fails
        ' the test.
        Assert.Equal(Attesi, Cassa.Comandi().Skip(Da).ToArray())
    End Sub

    Private Shared Sub Documento(Risultato As ErroriECRStru, Chiusura As String, nDocumento As String)
        ' -1 is success; refusals give 0.
        Assert.Equal(-1, Risultato.Esito)
        Assert.Equal(Serie, Risultato.Matricola)
        Assert.Equal(Chiusura, Risultato.Chiusura)
        Assert.Equal(nDocumento, Risultato.nDocumento)
    End Sub

    <Fact>
    Public Sub StampaScontrinoRestituisceMatricolaChiusuraEDocumento()
        Documento(Driver().StampaScontrino(Conto(), LotteryCode:="ABCD1234"), "1", "1")
        ' The lottery code goes after the payment as "1032;;0;ABCD1234" and before "1323".
        Giornale(0, "1322;2", "1325;8,00;Pizza;2;;0", "1329;8,00;1", "1032;;0;ABCD1234", "1323", "5300;2")
    End Sub

    <Fact>
    Public Sub StampaScontrinoStringaSenzaRTChiudeConIlPagamentoPredefinito()
        Assert.Equal(-1, Driver(0).StampaScontrinoStringa("1:Caffe:1:1.10:1.10:3:22;").Esito)
        ' With no payment row the receipt closes with "5329;;1".
        Giornale(0, "1322;2", "1325;1,10;Caffe;1;;0", "5329;;1", "1323")
        Assert.Equal(1, Cassa.Documento)
    End Sub

    <Fact>
    Public Sub ResoScontrinoVerificaPoiStampaIlReso()
        Dim Cassiere = Driver()
        Cassiere.StampaScontrino(Conto())
        ' Closure 1 and document 1 name the sale just printed; the refund becomes document 2 of
        ' the same closure.
        Documento(Cassiere.ResoScontrino(Conto(), Serie, Today, 1, 1), "1", "2")
        ' The reference joins closure and document as four digits each: closure 1 and document 1
        ' give 00010001, and the void of closure 2, document 1 at the end gives 00020001.
        Dim Riferimento As String = ";00010001;" & Oggi & ";;1;;Merce resa, prego;8"
        ' The check "5369;4" goes first, and the refund only opens with "1322;2;2" after two
        ' "5369;1"; its payment goes as "1329;;" with no amount or department.
        Giornale(Scontrino, "5369;4" & Riferimento, "5369;1" & Riferimento, "5369;1" & Riferimento, "1322;2;2", "1325;8,00;Pizza;2;;0", "1329;;", "1323", "5300;2")
    End Sub

    <Fact>
    Public Sub AnnullaScontrinoVerificaPoiAnnulla()
        Dim Cassiere = Driver()
        Cassiere.StampaScontrino(Conto())
        Dim Annullo = Cassiere.AnnullaScontrino(Serie, Today, 1, 1)
        Assert.Equal(-1, Annullo.Esito)
        Assert.Equal("1", Annullo.Chiusura)
        Assert.Equal("2", Annullo.nDocumento)
        ' The void reference orders its fields unlike the refund's, and the void sends only the
        ' check and the two confirms, no rows.
        Dim Riferimento As String = ";1;;00010001;" & Oggi & ";;Scontrino annullato;8"
        Giornale(Scontrino, "5368;4" & Riferimento, "5368;1" & Riferimento)
    End Sub

    <Fact>
    Public Sub LaDescrizioneDellArticoloEPulita()
        Assert.Equal(-1, Driver(0).StampaScontrino({Riga(1, "Menu totale; bis" & vbCrLf & "vino", 9)}).Esito)
        ' The ";" and each of CR and LF become a space, and "totale" becomes "T0TALE" with a zero.
        Giornale(0, "1322;2", "1325;9,00;Menu T0TALE  bis  vino;1;;0", "5329;;1", "1323")
    End Sub

    <Fact>
    Public Sub StampaNONFiscaleApreStampaEChiude()
        Assert.Equal(-1, Driver().StampaNONFiscale("Conto tavolo 4" & vbCrLf & "Totale 12,00", "40", "").Esito)
        ' The print opens with "1320;1;", sends each text line upper-cased as "112;...;0;1;1" and
        ' closes with "1321". "Totale" becomes "TOT." padded to the same six characters.
        Giornale(0, "1320;1;", "112;CONTO TAVOLO 4;0;1;1", "112;TOT.   12,00;0;1;1", "1321")
    End Sub

    <Fact>
    Public Sub StampaComandoLiberoInviaIlTesto()
        Assert.Equal(-1, Driver().StampaComandoLibero("4003;1;Prova").Esito)
        Giornale(0, "4003;1;Prova")
    End Sub

    <Fact>
    Public Sub LetturaFiscaleEApriCassetto()
        Dim Cassiere = Driver()
        Assert.Equal(-1, Cassiere.LetturaFiscale(1).Esito)
        Assert.Equal(-1, Cassiere.ApriCassetto().Esito)
        ' LetturaFiscale(1) sends "1070;10" and ApriCassetto sends "912;1", one command each.
        Giornale(0, "1070;10", "912;1")
    End Sub

    <Fact>
    Public Sub ChiusuraFiscaleAvanzaLaChiusuraERiparteDaUno()
        Dim Cassiere = Driver()
        Cassiere.StampaScontrino(Conto())
        Assert.Equal(-1, Cassiere.ChiusuraFiscale().Esito)
        ' The closure sends "1080;10" then "1081"; the next receipt reports closure 2 and starts
        ' again at document 1.
        Giornale(Scontrino, "1080;10", "1081")
        Documento(Cassiere.StampaScontrino(Conto()), "2", "1")
    End Sub

    <Fact>
    Public Sub GetStatoCassaDaStatoEMatricola()
        Dim Stato = Driver().GetStatoCassa()
        Assert.Equal(-1, Stato.Esito)
        Assert.Equal(4, Stato.IDStato)
        Assert.Equal("IN SERVIZIO", Stato.Stato)
        Assert.Equal(Serie, Stato.Matricola)
        Assert.Equal(-1, Stato.OccupazioneDGFE)
        Assert.Equal(-1, Stato.FilesPendenti)
        ' Refusing "5300;1" gives IDStato 0, so the state comes from that read. DGFE use and
        ' pending files stay -1.
        Giornale(0, "5300;1", "5300;2")
    End Sub

    <Fact>
    Public Sub MemoriaGiornaleDataEDisplayRispondonoDieciSenzaInviare()
        Dim Cassiere = Driver()
        Assert.Equal(10, Cassiere.StampaMemoriaFiscale(Today, Today).Esito)
        Assert.Equal(10, Cassiere.StampaGiornaleDiFondo(Today, Today).Esito)
        Assert.Equal(10, Cassiere.LeggiDataOraCassa().Esito)
        Assert.Equal(10, Cassiere.ScriviDisplay("Buongiorno", "").Esito)
        ' These four jobs answer 10 and send no command on this type.
        Assert.Empty(Cassa.Comandi())
    End Sub

    <Fact>
    Public Sub OgniTipoDiRigaEPagamentoPerRepartoCassa()
        Dim Righe = {Riga(1, "Vino", 12, IdIVA:=3, NoIva:=1), Riga(1, "Buono", 5, NoIva:=2), Riga(1, "Omaggio", 2, IdIVA:=-1, NoIva:=3),
                     Riga(2, "Arrivederci", 0), Riga(3, "", 0), Riga(4, "Abbuono", -1), Riga(5, "Sconto", -0.5), Riga(6, "Servizio", 1.5),
                     Riga(-1, "RSSMRA80A01H501U", 0), Riga(-2, "Carta", 10, Reparto:=3), Riga(-2, "Contanti", 0, Reparto:=0),
                     Riga(0, "", 0), Riga(1, "Dopo la fine", 1)}
        Assert.Equal(-1, Driver(0).StampaScontrino(Righe).Esito)
        ' A NoIva 1 item adds "1327" after its "1325", NoIva 2 sends only "1327", and IdIVA -1
        ' goes as code 1. Type 3 sends nothing, and each adjustment goes unsigned after "1332;2".
        ' A department-0 payment goes to 1 and at zero has no amount, and the type 0 row ends the
        ' bill.
        Giornale(0, "1322;2", "1325;12,00;Vino;3;;0", "1327;12,00;3;", "1327;5,00;2;", "1325;2,00;Omaggio;1;;0", "1327;2,00;1;",
                 "112;ARRIVEDERCI;0;1;1", "1332;2", "1327;1,00;", "1332;2", "1327;0,50;", "1332;2", "1328;1,50;",
                 "112;pIVA/CF;0;1;1", "112;RSSMRA80A01H501U;0;1;1", "1329;10,00;3", "1329;;1", "1323")
    End Sub

    <Fact>
    Public Sub UnComandoRifiutatoDaEsitoZero()
        Dim Cassiere = Driver()
        ' A refused opening stops the receipt: Esito 0, no serial, no document counted and no
        ' "5300;2" read.
        Cassa.Rifiuta = "1322"
        Dim Rifiutato = Cassiere.StampaScontrino(Conto())
        Assert.Equal(0, Rifiutato.Esito)
        Assert.True(String.IsNullOrEmpty(Rifiutato.Matricola))
        Assert.Equal(0, Cassa.Documento)
        Assert.DoesNotContain("5300;2", Cassa.Comandi())
        Cassa.Rifiuta = "5300;1"
        Dim Stato = Cassiere.GetStatoCassa()
        Assert.Equal(0, Stato.Esito)
        Assert.Equal(0, Stato.IDStato)
    End Sub

    <Fact>
    Public Sub UnoStatoCheBloccaLoScontrino()
        Dim Cassiere = Driver()
        ' State 2 is reported as read, and the receipt then fails with Esito 0 and no document.
        Cassa.Stato = 2
        Assert.Equal(2, Cassiere.GetStatoCassa().IDStato)
        Assert.Equal(0, Cassiere.StampaScontrino(Conto()).Esito)
        Assert.Equal(0, Cassa.Documento)
    End Sub

    <Fact>
    Public Sub RiferimentiDiResoEAnnulloSconosciutiFermanoLaVerifica()
        Dim Cassiere = Driver()
        Assert.Equal(0, Cassiere.ResoScontrino(Conto(), Serie, Today, 1, 1).Esito)
        Assert.Equal(0, Cassiere.AnnullaScontrino(Serie, Today, 2, 1).Esito)
        Giornale(0, "5369;4;00010001;" & Oggi & ";;1;;Merce resa, prego;8", "5368;4;1;;00020001;" & Oggi & ";;Scontrino annullato;8")
    End Sub
End Class
