Imports System.Net.Sockets

''' <summary>
''' Plain stand-in for an Epson FP fiscal printer (RT) on the network, as EpsonMod (ECRType.EpsonFP,
''' Connessione Ethernet) drives it; it replaces the register, not its firmware. It reads the
''' frames STX, two-digit counter, "E", command, checksum, ETX; a frame whose checksum (sum of the
''' characters after STX, mod 100) is wrong gets no answer. Each command is answered in the layout
''' the driver cuts its fields from: status (1074), RT state (1138), serial (3217), next document
''' (1070), last closure (2052), DGFE (1077), date (4201) and the refund/void lookup (9205); any
''' other command gets its first six characters back. It keeps the serial, the last closure, the
''' document counter and the receipts printed since it started: a receipt is closed by the
''' payment that covers its total and takes the next number, a closure (3001) advances the closure
''' and restarts the numbering, a void (92052) of a known receipt is a document too. The journal
''' (Comandi) holds the command texts received. Test hooks: Rifiuta/CodiceErrore, the status
''' digits, StatoRT, FilesPendenti, OccupazioneDGFE and the clock DataOra.
''' Command line: Stubs.exe Epson [port].
''' </summary>
Public Class Epson
    Inherits DispositivoTcp

    ''' <summary>Serial as the driver assembles it: maker (2), kind (1), model (2), number (6).</summary>
    Public Property Matricola As String = "99MEY123456"
    Public Property UltimaChiusura As Integer = 41
    Public Property ProssimoDocumento As Integer = 12
    ''' <summary>Status digit 1: 0 ready, 2 paper out, 3 cover open.</summary>
    Public Property StatoStampante As String = "0"
    ''' <summary>Status digit 2: 0 ready, 1 DGFE nearly full, 2 to 5 DGFE unusable.</summary>
    Public Property StatoDGFE As String = "0"
    Public Property StatoRT As String = "02"
    Public Property FilesPendenti As Integer
    Public Property OccupazioneDGFE As Integer = 10
    ''' <summary>Commands starting with this text are refused with ERR and CodiceErrore.</summary>
    Public Property Rifiuta As String = ""
    Public Property CodiceErrore As String = "03"
    ''' <summary>Receipts by serial, ddMMyyyy, number, closure: V sale, R refund, A voided.</summary>
    Public ReadOnly Scontrini As New Dictionary(Of String, String)

    Private Aperto, Reso, NonFiscale As Boolean
    Private Totale, Pagato As Long

    Public Sub New(Porta As Integer)
        MyBase.New(Porta)
    End Sub

    Public Shared Function Avvia(args As String()) As Object
        Return New Epson(If(args.Length > 0, CInt(args(0)), 0))
    End Function

    Protected Overrides Sub Servi(Flusso As NetworkStream)
        ServiFrame(Flusso, Encoding.Default, AddressOf Leggi)
    End Sub

    ''' <summary>Checks one frame body (counter, "E", command, checksum) and builds the reply frame.</summary>
    Private Function Leggi(Testo As String) As Byte()
        If Len(Testo) < 6 OrElse Somma100(Left(Testo, Len(Testo) - 2)) <> Right(Testo, 2) Then
            Registra("CHECKSUM? " & Testo)
            Return Nothing
        End If
        Dim Comando As String = Mid(Testo, 4, Len(Testo) - 5)
        Registra(Comando)
        Dim Corpo As String
        SyncLock Scontrini
            Corpo = Left(Testo, 3) & Rispondi(Comando)
        End SyncLock
        Return Encoding.Default.GetBytes(Chr(2) & Corpo & Somma100(Corpo) & Chr(3))
    End Function

    Private Function Rispondi(Comando As String) As String
        If Rifiuta <> "" AndAlso Comando.StartsWith(Rifiuta) Then Return "ERR00" & CodiceErrore
        Select Case Left(Comando, 4)
            Case "1074"
                Return "107401" & New String("0"c, 10) & StatoStampante & StatoDGFE & "0" & If(Aperto, "1", If(NonFiscale, "2", "0")) & "0"
            Case "1138"
                Return "113801" & Mid(Matricola, 3, 1) & StatoRT & "000" & Format(FilesPendenti, "0000")
            Case "3217"
                Return "321701" & Mid(Matricola, 6, 6) & Mid(Matricola, 4, 2) & Left(Matricola, 2)
            Case "1070"
                Return "107001" & Format(ProssimoDocumento, "0000")
            Case "2052"
                Return "205201" & New String("0"c, 12) & Format(UltimaChiusura, "0000")
            Case "1077"
                Return "107701" & "0" & Format(OccupazioneDGFE, "00")
            Case "4201"
                Return "4201" & Format(DataOra, "ddMMyyHHmm")
            Case "9205"
                Return "9205" & Riferimento(Comando)
            Case "1080", "1081"
                ' Description, quantity in thousandths (7), amount in cents (9), department, "1".
                Dim Coda As String = Right(Comando, 19)
                Aperto = True
                Totale += Math.Round(Val(Left(Coda, 7)) * Val(Mid(Coda, 8, 9)) / 1000)
            Case "1090"
                Aperto = True
            Case "1083"
                ' Kind 0/1 lowers the total (discount), 5/6 raises it (surcharge).
                Totale += If(Mid(Comando, 41, 1) >= "5", 1, -1) * Val(Mid(Comando, 32, 9))
            Case "1084"
                Dim Importo As Long = Val(Mid(Comando, 32, 9))
                Pagato += Importo
                If Aperto AndAlso (Importo = 0 OrElse Pagato >= Totale) Then ChiudiScontrino()
            Case "1063"
                NonFiscale = True
            Case "1065"
                NonFiscale = False
            Case "3001"
                UltimaChiusura += 1
                ProssimoDocumento = 1
        End Select
        If Comando = "10780130001" Then Aperto = True
        Return Left(Comando, 6)
    End Function

    Private Function Chiave(Numero As Integer) As String
        Return Matricola & Format(DataOra, "ddMMyyyy") & Format(Numero, "0000") & Format(UltimaChiusura + 1, "0000")
    End Function

    Private Sub ChiudiScontrino()
        Scontrini(Chiave(ProssimoDocumento)) = If(Reso, "R", "V")
        ProssimoDocumento += 1
        Aperto = False
        Reso = False
        Totale = 0
        Pagato = 0
    End Sub

    ''' <summary>
    ''' 92051 (refund) and 92052 (void) name a receipt by serial, ddMMyyyy, number and closure:
    ''' "0" when it is a sale printed here and not voided, "2" otherwise.
    ''' </summary>
    Private Function Riferimento(Comando As String) As String
        Dim Trovato As String = Nothing
        If Not Scontrini.TryGetValue(Mid(Comando, 6), Trovato) OrElse Trovato <> "V" Then Return "2"
        If Mid(Comando, 5, 1) = "2" Then
            Scontrini(Mid(Comando, 6)) = "A"
            ProssimoDocumento += 1
        Else
            Reso = True
        End If
        Return "0"
    End Function
End Class
