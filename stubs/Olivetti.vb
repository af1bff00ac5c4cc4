''' <summary>
''' Plain stand-in for Olivetti's ELA driver program and the register behind it (ECRType.Olivetti_ELA,
''' OlivettiMod); it replaces the vendor program, it does not rebuild it. It watches
''' DriverPath\EE_IN for the requests ScontrinoNN.txt, journals every command line, and writes the
''' reply DriverPath\EE_OUT\ScontrinoNN.txt (same name): "ESITO : OK", or "ESITO : KO" when it
''' refuses; "Numero Scontrino : cccc-nnnn" for a document; "R = 5300;x;;value" for the queries
''' 5300;1 (state) and 5300;2 (serial). It keeps the serial, the closure number (from 1) and the
''' documents of that closure: a receipt (1323) or a void (5368;1) advances the counter, a closure
''' (1081) advances the closure number and restarts the counter. A refund or void (5369, 5368) must
''' name a document it issued and a ddMMyyyy date. Start: Stubs.exe Olivetti DRIVERPATH [SERIAL]
''' </summary>
Public Class Olivetti
    Inherits DispositivoFile

    Private Const MatricolaIniziale As String = "99OLI000001"
    Public ReadOnly Cartella As String
    Public ReadOnly Matricola As String
    ''' <summary>The closure in progress and the documents issued in it.</summary>
    Public Property Chiusura As Integer = 1
    Public Property Documento As Integer
    ''' <summary>
    ''' The state answered to 5300;1. The driver reads 4 (goods on sale) as IN SERVIZIO; in a state
    ''' other than 0 (idle) and 4 the register refuses to open a receipt (1322).
    ''' </summary>
    Public Property Stato As Integer = 4
    ''' <summary>Test hook: the next request with a line starting with this text is refused.</summary>
    Public Property Rifiuta As String = ""

    Public Sub New(DriverPath As String, Optional Matricola As String = MatricolaIniziale)
        Cartella = DriverPath
        Me.Matricola = Matricola
        Directory.CreateDirectory(Path.Combine(Cartella, "EE_IN"))
        Directory.CreateDirectory(Path.Combine(Cartella, "EE_OUT"))
        MyBase.Avvia()
    End Sub

    Public Shared Function Avvia(args As String()) As Object
        Return New Olivetti(args(0), If(args.Length > 1, args(1), MatricolaIniziale))
    End Function

    Public Overrides Function ToString() As String
        Return "Olivetti ELA su " & Cartella & ", matricola " & Matricola
    End Function

    Protected Overrides Sub Controlla()
        For Each Richiesta In Directory.GetFiles(Path.Combine(Cartella, "EE_IN"), "Scontrino??.txt")
            If Not Pronto(Richiesta) Then Continue For
            Dim Testo As String = File.ReadAllText(Richiesta)
            File.Delete(Richiesta)
            Scrivi(Path.Combine(Cartella, "EE_OUT", Path.GetFileName(Richiesta)), Rispondi(Testo.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)))
        Next
    End Sub

    Private Function Rispondi(Righe As String()) As String
        For Each Riga In Righe
            Registra(Riga)
        Next
        Dim Errore As String = ""
        If Rifiuta <> "" AndAlso Righe.Any(Function(r) r.StartsWith(Rifiuta)) Then
            Errore = "comando rifiutato"
            Rifiuta = ""
        ElseIf Stato <> 0 AndAlso Stato <> 4 AndAlso Righe.Any(Function(r) r.StartsWith("1322;")) Then
            Errore = "stato " & Stato
        ElseIf Not Righe.All(AddressOf RiferimentoValido) Then
            Errore = "documento non trovato"
        End If
        If Errore <> "" Then Return "ESITO : KO" & vbCrLf & "ERRORE : " & Errore & vbCrLf

        Dim Risposta As String = "ESITO : OK" & vbCrLf
        For Each Riga In Righe
            If Riga = "5300;1" Then Risposta &= "R = 5300;1;;" & Stato & vbCrLf
            If Riga = "5300;2" Then Risposta &= "R = 5300;2;;" & Matricola & vbCrLf
            If Riga = "1081" Then
                Chiusura += 1
                Documento = 0
            End If
            If Riga = "1323" OrElse Riga.StartsWith("5368;1;") Then
                Documento += 1
                Risposta &= "Numero Scontrino : " & Chiusura.ToString("0000") & "-" & Documento.ToString("0000") & vbCrLf
            End If
        Next
        Return Risposta
    End Function

    ''' <summary>
    ''' A refund (5369;m;ccccnnnn;date) or a void (5368;m;1;;ccccnnnn;date) names a closure and a
    ''' document this register issued; any other line passes.
    ''' </summary>
    Private Function RiferimentoValido(Riga As String) As Boolean
        Dim Campi As String() = Riga.Split(";"c)
        Dim Posto As Integer = If(Campi(0) = "5369", 2, If(Campi(0) = "5368", 4, 0))
        If Posto = 0 Then Return True
        If Campi.Length <= Posto + 1 OrElse Campi(Posto).Length <> 8 Then Return False
        Dim Data As Date
        If Not Date.TryParseExact(Campi(Posto + 1), "ddMMyyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, Data) Then Return False
        Dim Z As Integer = Val(Campi(Posto).Substring(0, 4)), N As Integer = Val(Campi(Posto).Substring(4))
        Return N >= 1 AndAlso Z >= 1 AndAlso (Z < Chiusura OrElse (Z = Chiusura AndAlso N <= Documento))
    End Function
End Class
