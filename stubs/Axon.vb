Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Stand-in for the Axon FP register (ECRType.AxonFP) and the vendor's driver program in front of
''' it. It replaces the program that takes the tickets scontrinoNN.txt from TicketsPath and answers
''' in DriverPath\Cartella_LOG\Response_ScontrinoNN.xml, and the register that AxonMod reaches at
''' 127.0.0.1:Porta with the same command text, over TCP (the reply runs to the end of the
''' connection) or UDP (one datagram each way, on the same port number). It is not a rebuilt
''' register: it checks that every line starts with a command it knows, answers &lt;ESITO&gt;OK or
''' KO, answers READINFO with "KEY = value" lines from its state (into the file the command names,
''' or ahead of the ESITO in a network reply), and keeps serial, closure and document counter: a
''' receipt, refund or void advances the counter, a closure (x/7) advances the closure number and
''' restarts the counter. It keeps the receipts issued and not voided, by date (DataOra), closure,
''' number and serial: a refund or a void must name one of them, and a void takes it off. Tickets
''' are carried out in the order the driver wrote them. The journal keeps each command text received.
''' Command line: Stubs.exe Axon [porta [DriverPath TicketsPath]].
''' </summary>
Public Class Axon
    Inherits DispositivoFile
    Implements IDisposable

    Public Matricola As String = "99AXN012345"
    ''' <summary>The Z period now open (PROSSIMO AZZERAMENTO), from 1.</summary>
    Public Chiusura As Integer = 1
    ''' <summary>Fiscal documents since the last closure (ULTIMO SCONTRINO FISCALE).</summary>
    Public Documento As Integer = 0
    ''' <summary>Any state but IN SERVIZIO refuses receipts, refunds and voids.</summary>
    Public Stato As String = "IN SERVIZIO"
    Public FilePendenti As Integer = 0
    Public Occupazione As Integer = 1
    ''' <summary>Test hook: every command but READINFO is refused.</summary>
    Public Rifiuta As Boolean
    ''' <summary>Test hook: commands are journaled and never answered.</summary>
    Public Muto As Boolean
    ''' <summary>Test hook: the milliseconds the driver program takes to carry out each ticket.</summary>
    Public Ritardo As Integer

    Private Shared ReadOnly Noti() As String = {"q/", "I/", "-/", "3/", "7/", "U/", "4/", "[/", "5/", "+/", "x/", "m/", "REPRINT:", "READINFO:"}
    Private ReadOnly CartellaDriver, CartellaTickets As String
    Private ReadOnly Rete As AxonTcp
    Private ReadOnly Udp As UdpClient
    Private ReadOnly Fermo As New ManualResetEvent(False)
    Private ReadOnly Blocco As New Object
    ''' <summary>The receipts issued and not voided, as ddMMyyyy/closure/number/serial.</summary>
    Private ReadOnly Emessi As New HashSet(Of String)

    ''' <summary>Serves 127.0.0.1:Porta (0 takes a free one) and, when given, the exchange folders.</summary>
    Public Sub New(Optional Porta As Integer = 0, Optional DriverPath As String = "", Optional TicketsPath As String = "")
        CartellaDriver = DriverPath
        CartellaTickets = TicketsPath
        If DriverPath <> "" Then Directory.CreateDirectory(Path.Combine(DriverPath, "Cartella_LOG"))
        If TicketsPath <> "" Then Directory.CreateDirectory(TicketsPath)
        Rete = New AxonTcp(Me, Porta)
        Udp = New UdpClient(New IPEndPoint(IPAddress.Loopback, Rete.Porta))
        Dim Ricevi As New Thread(AddressOf AscoltaUdp) With {.IsBackground = True}
        Ricevi.Start()
        Avvia()
    End Sub

    Public Shared Overloads Function Avvia(args As String()) As Object
        Dim Porta As Integer = If(args.Length > 0, CInt(args(0)), 0)
        If args.Length > 2 Then Return New Axon(Porta, args(1), args(2))
        Return New Axon(Porta)
    End Function

    Public ReadOnly Property Porta As Integer
        Get
            Return Rete.Porta
        End Get
    End Property

    ''' <summary>Carries out one command text and journals it: the ESITO line, or Nothing when mute.</summary>
    Private Function Esegui(Testo As String) As String
        ' Journaled once carried out, so a test that sees the command also sees its effect.
        Try
            Return Carica(Testo)
        Finally
            Registra(Testo.TrimEnd(ControlChars.Cr, ControlChars.Lf))
        End Try
    End Function

    Private Function Carica(Testo As String) As String
        If Muto Then Return Nothing
        Dim Righe() As String = Testo.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim Annullo As Boolean = Righe.Any(Function(r) r.StartsWith("+/"))
        Dim Fiscale As Boolean = Annullo OrElse Righe.Any(Function(r) r.StartsWith("3/"))
        Dim Richiamato As String = Righe.Select(AddressOf Richiamo).FirstOrDefault(Function(r) r IsNot Nothing)
        SyncLock Blocco
            If Lettura(Testo) Is Nothing AndAlso (Rifiuta OrElse (Fiscale AndAlso Stato <> "IN SERVIZIO") OrElse Righe.Any(Function(r) Not Noti.Any(Function(c) r.StartsWith(c))) OrElse
                (Richiamato IsNot Nothing AndAlso Not Emessi.Contains(Richiamato))) Then
                Return "<ESITO>KO</ESITO>"
            End If
            If Fiscale Then Documento += 1
            If Fiscale AndAlso Richiamato Is Nothing Then Emessi.Add(Format(DataOra, "ddMMyyyy") & "/" & Chiusura & "/" & Documento & "/" & Matricola)
            If Annullo Then Emessi.Remove(Richiamato)
            If Righe.Any(Function(r) r.StartsWith("x/7/")) Then
                Chiusura += 1
                Documento = 0
            End If
        End SyncLock
        Return "<ESITO>OK</ESITO>"
    End Function

    ''' <summary>
    ''' The receipt a refund (-/ddMMyyyy/closure/number/serial) or a void (+/1/ddMMyyyy/closure/number/,
    ''' of this register) names, as ddMMyyyy/closure/number/serial; Nothing for any other line.
    ''' </summary>
    Private Function Richiamo(Riga As String) As String
        If Riga.StartsWith("-/") Then Return Riga.Substring(2)
        If Riga.StartsWith("+/") Then Return Mid(Riga, 5) & Matricola
        Return Nothing
    End Function

    ''' <summary>The file a READINFO command names, or Nothing for any other command.</summary>
    Private Shared Function Lettura(Testo As String) As String
        If Not Testo.StartsWith("READINFO:") Then Return Nothing
        Return Testo.Split(";"c)(1)
    End Function

    ''' <summary>The info lines READINFO asks for, from the state.</summary>
    Private Function Informazioni() As String
        SyncLock Blocco
            Return "MATRICOLA = " & Matricola & vbCrLf & "STATO = " & Stato & vbCrLf & "FILE XML PENDENTI = " & FilePendenti & vbCrLf &
                "OCCUPAZIONE DFGE = " & Occupazione & "%" & vbCrLf & "PROSSIMO AZZERAMENTO = " & Chiusura & vbCrLf &
                "ULTIMO SCONTRINO FISCALE = " & Documento & vbCrLf
        End SyncLock
    End Function

    ''' <summary>The whole reply of a network exchange: info lines for READINFO, then the ESITO.</summary>
    Private Function Rispondi(Testo As String) As String
        Dim Esito As String = Esegui(Testo)
        If Esito Is Nothing OrElse Lettura(Testo) Is Nothing Then Return Esito
        Return Informazioni() & Esito
    End Function

    ''' <summary>
    ''' Answers the tickets in the order the driver wrote them (write time, then name), each once its size
    ''' has stayed the same since the last look; a ticket waits for the one written before it.
    ''' </summary>
    Protected Overrides Sub Controlla()
        If CartellaTickets = "" Then Exit Sub
        For Each Ticket As String In Directory.GetFiles(CartellaTickets, "scontrino??.txt").OrderBy(Function(t) File.GetLastWriteTimeUtc(t)).ThenBy(Function(t) t)
            If Not Pronto(Ticket) Then Exit For
            Dim Testo As String = File.ReadAllText(Ticket)
            File.Delete(Ticket)
            Thread.Sleep(Ritardo)
            Dim Esito As String = Esegui(Testo)
            If Esito Is Nothing Then Continue For
            If Lettura(Testo) IsNot Nothing Then Scrivi(Lettura(Testo), Informazioni())
            Scrivi(Path.Combine(CartellaDriver, "Cartella_LOG", "Response_Scontrino" & Path.GetFileName(Ticket).Substring(9, 2) & ".xml"), Esito)
        Next
    End Sub

    Private Sub AscoltaUdp()
        Do
            Dim Mittente As IPEndPoint = Nothing
            Dim Risposta As String
            Try
                Risposta = Rispondi(Encoding.UTF8.GetString(Udp.Receive(Mittente)))
                If Risposta IsNot Nothing Then Udp.Send(Encoding.UTF8.GetBytes(Risposta), Encoding.UTF8.GetByteCount(Risposta), Mittente)
            Catch ex As Exception
                If Fermo.WaitOne(0) Then Exit Sub
            End Try
        Loop
    End Sub

    Public Overrides Function ToString() As String
        Return "127.0.0.1:" & Porta & " (TCP e UDP)" & If(CartellaTickets = "", "", ", ticket in " & CartellaTickets & ", risposte in " & CartellaDriver)
    End Function

    Public Shadows Sub Dispose() Implements IDisposable.Dispose
        Fermo.Set()
        Rete.Dispose()
        Udp.Close()
        MyBase.Dispose()
    End Sub

    ''' <summary>The TCP side: reads a command to the end of the stream and writes the reply back.</summary>
    Private Class AxonTcp
        Inherits DispositivoTcp

        Private ReadOnly Cassa As Axon

        Public Sub New(Cassa As Axon, Porta As Integer)
            MyBase.New(Porta)
            Me.Cassa = Cassa
        End Sub

        Protected Overrides Sub Servi(Flusso As NetworkStream)
            Dim Risposta As String = Cassa.Rispondi(New StreamReader(Flusso, Encoding.UTF8).ReadToEnd())
            If Risposta Is Nothing Then
                Cassa.Fermo.WaitOne()
                Exit Sub
            End If
            Dim Dati() As Byte = Encoding.UTF8.GetBytes(Risposta)
            Flusso.Write(Dati, 0, Dati.Length)
        End Sub
    End Class
End Class
