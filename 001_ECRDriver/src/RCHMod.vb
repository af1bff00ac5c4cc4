Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Windows.Forms

Module RCHMod

    ''' <summary>
    ''' Sequence digit appended to every frame by InviaStringaRCH and InviaDisplay. It is
    ''' incremented before each send, retries included, and wraps from 9 back to 0, so the first
    ''' frame after loading carries 1.
    ''' </summary>
    Private Counter As Short
    ''' <summary>
    ''' Set by ScontrinoRCH and StampaSuECRRCH once their status check passes. While it is True,
    ''' InviaStringaRCH can report 100 for Tipo 3. The first acknowledged command that reaches
    ''' InviaStringaRCH's normal end also waits an extra 300 for Tipo 1 or 2, and then clears the
    ''' flag.
    ''' </summary>
    Private PrimaRiga As Boolean
    Public RCHNoProg As Short = 0
    Public RCHSenzaControllo As Short = 0
    ''' <summary>
    ''' One serial port shared by every function; each open first copies the port settings from
    ''' Registratore onto it.
    ''' </summary>
    Private Comm As SerialPort = New SerialPort
    ''' <summary>
    ''' Socket for Ethernet printers. It is replaced by a new Socket on every connection attempt and
    ''' closed by the function that opened it.
    ''' </summary>
    Private LanECR As Socket
    ''' <summary>
    ''' Becomes True only when a socket connection succeeds, and is cleared when a function closes
    ''' the link or starts a new connection. The public functions copy it into wasOpen to decide
    ''' whether they own the link and must close it.
    ''' </summary>
    Private Connected As Boolean
    ''' <summary>
    ''' Invoice number read by VerificaStato when it is called with SoloTotali and the status shows
    ''' 00. It is taken from characters 9 to 13 of the reply.
    ''' </summary>
    Private LastFatturaRCH As Integer
    ''' <summary>
    ''' Settings passed to the most recent public call. InviaStringaRCH and InviaDisplay read the
    ''' connection type from it, so every public function that talks to the printer assigns it
    ''' before sending anything.
    ''' </summary>
    Private Registratore As ECRStructure

    ''' <summary>
    ''' Sends the caller's command text as the payload of a single frame with Tipo 0 and reports how
    ''' the printer answered, reusing a link that is already open.
    ''' </summary>
    Public Function ComandoLiberoRCH(ByRef Registratoreset As ECRStructure, ByVal ComandoLibero As String) As ErroriECRStru

        Registratore = Registratoreset

        ' From here on errors are skipped, so a failing Open or connect does not stop the
        ' function; the outcome is judged from the connection checks and the command's reply
        ' below.
        On Error Resume Next

        Dim wasOpen As Boolean
        Dim Stringa As String
        Dim Risposta As Short

        If Registratore.Connessione = ConnectionType.Seriale Then
            'COMPORTO SERIALE
            wasOpen = Comm.IsOpen
            ' wasOpen records whether the link was already up. Fine closes it only when this call
            ' opened it, so an outer operation keeps its port.
            If wasOpen = False Then
                With Comm
                    .PortName = Registratore.PortaSeriale
                    .WriteTimeout = 3000
                    .BaudRate = Registratore.BaudaRate
                    .Parity = Registratore.Parity
                    .DataBits = Registratore.DataBits
                    .Handshake = Registratore.HadShaking
                    .StopBits = Registratore.StopBits
                    .Open()
                End With
            End If
        Else
            'COMPORTO ETHERNET
            wasOpen = Connected
            If Connected = False Then
                ' An empty IP address is reported as ECRNONinRete without any connection attempt.
                If Registratore.IPAddress <> "" Then
                    Connected = False
                    LanECR = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    ' Each connection uses a new socket; the 1000 receive timeout applies to
                    ' blocking reads on it.
                    LanECR.ReceiveTimeout = 1000

                    Dim LastSendTime As Long
                    LastSendTime = TimeGet()
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Inizio collegamento")
                    ' The completion callback RitornoSocket has no body, so success is found by
                    ' polling LanECR.Connected in the loop below. The loop runs while the
                    ' deadline, LastSendTime plus 4000 taken modulo 86400000, is still above
                    ' TimeGet, and DoEvents keeps the message loop running meanwhile.
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    'ATTENDO CHE SIA STABILITA LA CONNESSIONE
                    Do While (LastSendTime + 4000) Mod 86400000 > TimeGet
                        Application.DoEvents()
                        If LanECR.Connected Then
                            'RIESCO A COLLEGARMI
                            Connected = True
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Collegamento effettuato")
                            Exit Do
                        End If
                    Loop

                    ' When the deadline passes without a connection, ECRNONinRete is set and Fine
                    ' closes the unconnected socket.
                    If Connected = False Then
                        'SCADUTO IL TEMPO PER CONNETTERMI
                        ComandoLiberoRCH.Esito = ECRErrors.ECRNONinRete
                        GoTo Fine
                    End If
                Else
                    ComandoLiberoRCH.Esito = ECRErrors.ECRNONinRete
                    GoTo Fine
                End If
            End If
        End If

        Stringa = ComandoLibero
        ' With Tipo 0, InviaStringaRCH adds no pauses, and its code 100 never appears because that
        ' code needs Tipo 3.
        Risposta = InviaStringaRCH(Stringa, 0)

        ' 22 becomes ECR_ErroreFunzioneNonAbilitata; any code other than -1 becomes StampanteInErrore.
        If Risposta = 22 Then
            ComandoLiberoRCH.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
        ElseIf Risposta <> -1 Then
            ComandoLiberoRCH.Esito = ECRErrors.StampanteInErrore
        Else
            ComandoLiberoRCH.Esito = ECRErrors.EsitoOK
        End If

Fine:
        ' Only a link opened by this call is closed. Connected is cleared with it so the next
        ' function opens a new one.
        If wasOpen = False Then
            If Registratore.Connessione = ConnectionType.Seriale Then
                Comm.Close()
            Else
                LanECR.Disconnect(True)
                LanECR.Close()
            End If
            Connected = False
        End If

Tronca:
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Prints a receipt from ContoStampa. It opens a new link, checks through VerificaStato that
    ''' the document is closed, and optionally reads the RT serial number and counters. It then
    ''' sends the drawer, appendix, lottery and return commands when needed, one command per bill
    ''' line, a payment line, and the appendix and barcode. The link is always closed at Tronca, and
    ''' Matricola, Chiusura and nDocumento are cleared unless Esito ends as EsitoOK.
    ''' </summary>
    Public Function ScontrinoRCH(ByRef Registratoreset As ECRStructure, ByVal Tipo As Short, ByRef ContoStampa() As ContoStru, ByVal QtaEsplicita As Boolean, _
                                ByVal ApriCassetto As Boolean, ByVal TipoCassa As Short, ByVal Appendice As String, ByVal ClienteCorrenteDoc As ClienteStru, _
                                ByVal Barcode As String, ByVal LotteryCode As String) As ErroriECRStru

        Registratore = Registratoreset

        Dim Stringa As String
        Dim Reparto As Short
        Dim Risposta As Integer
        Dim Tentativi As Short
        Dim Sconto As Boolean
        ' This local Counter hides the module field, so the line loop never changes the frame
        ' sequence digit used by InviaStringaRCH.
        Dim Counter As Short
        Dim CounterConnessione As Short
        Dim LastSendTime As Long

        Dim UltimaRiga As Integer

        Tentativi = 0
        CounterConnessione = 0
        ' UltimaRiga is the last index of the array; the loop below can stop earlier at an empty
        ' entry.
        UltimaRiga = UBound(ContoStampa)

        LastSendTime = Environment.TickCount

        ' Errors are skipped while the link is being set up; the port open below is checked
        ' through Err.Number instead.
        On Error Resume Next

        Tentativi = 0
        '*************************************************
        '** CONNET AL'ECR PRIMA DI STAMPARE SE ETHERNET **
Connetti:
        ' Connetti is the retry point after a failed status check. CounterConnessione is reset so
        ' every retry gets the full set of connection attempts.
        CounterConnessione = 0

        If Registratore.Connessione = ConnectionType.Seriale Then
            'COMPORTO SERIALE
            With Comm
                ' An open port is closed first, so every receipt opens it again with the current
                ' settings from Registratore.
                If .IsOpen Then
                    .Close()
                End If
                Err.Clear()
                .PortName = Registratore.PortaSeriale
                .WriteTimeout = 3000
                .BaudRate = Registratore.BaudaRate
                .Parity = Registratore.Parity
                .DataBits = Registratore.DataBits
                .Handshake = Registratore.HadShaking
                .StopBits = Registratore.StopBits
                ' Err is cleared right before Open so the Select below sees only the error raised
                ' by Open.
                Err.Clear()
                .Open()
            End With
            ' Err 5 is reported as PortaNONValida and 57 as PortaGiaAperta. Any other open error returns
            ' StampanteInErrore.
            Select Case Err.Number
                Case 0
                Case 5
                    ScontrinoRCH.Esito = ECRErrors.PortaNONValida

                    GoTo Tronca
                Case 57
                    ScontrinoRCH.Esito = ECRErrors.PortaGiaAperta

                    GoTo Tronca
                Case Else
                    ScontrinoRCH.Esito = ECRErrors.StampanteInErrore

                    GoTo Tronca
            End Select
            ' From here on a runtime error fails the receipt at Errore, which still closes the link.
            On Error GoTo Errore
        Else
            ' Each pass is one ping or one connection attempt; the loop is left only through the
            ' GoTo jumps.
            While True

Connetti1:
                ' An empty IP address opens no socket here and jumps straight to Connesso.
                If Registratore.IPAddress <> "" Then
                    ' The printer is pinged with a 500 limit before every connection attempt,
                    ' retries included, since each retry returns to Connetti1.
                    If MyPing(Registratore.IPAddress, 500) Then
                        Connected = False
                        LanECR = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                        LanECR.ReceiveTimeout = 1000

                        LastSendTime = TimeGet()
                        ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Inizio collegamento")
                        ' The connection wait follows the same deadline rule as in
                        ' ComandoLiberoRCH: up to 4000 after LastSendTime, polled with DoEvents.
                        LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                        'ATTENDO CHE SIA STABILITA LA CONNESSIONE
                        Do While (LastSendTime + 4000&) Mod 86400000 > TimeGet
                            Application.DoEvents()
                            If LanECR.Connected Then
                                'RIESCO A COLLEGARMI
                                Connected = True
                                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Collegamento Effettuato")
                                Exit Do
                            End If
                        Loop

                        'SE CONNECTED RISULTA TRUE CE L'HO FATTA
                        If Connected = False Then
                            'QUANDO RITORNO QUI LA CONNESSIONE NON E' RIUSCITA
                            If CounterConnessione < 4 Then
                                ' A failed connection is retried up to four more times, 2 s apart
                                ' with a beep, five attempts in all. After that ECRNONinRete
                                ' is returned.
                                LanECR.Disconnect(True)
                                LanECR.Close()
                                Aspetta(2000)

                                CounterConnessione += 1
                                Beep()
                                GoTo Connetti1
                            Else
                                ScontrinoRCH.Esito = ECRErrors.ECRNONinRete

                                GoTo Tronca
                            End If

                        End If
                        ' Once connected, a runtime error jumps to Errore, which still reaches
                        ' Tronca and closes the socket.
                        On Error GoTo Errore
                        GoTo Connesso1
                    Else
                        ' A failed ping waits 1 s and pings again, up to five pings, before
                        ' ECRNONinRete.
                        If CounterConnessione < 4 Then
                            ' CounterConnessione counts failed pings and failed connections
                            ' together. For example, two failed pings bring it to 2, and then
                            ' three connection attempts remain, provided their pings succeed,
                            ' before ECRNONinRete is returned at 4.
                            Aspetta(1000)
                            CounterConnessione += 1
                        Else
                            GoTo NonRaggiungibile
                        End If

                    End If

                Else
                    GoTo Connesso
                End If
            End While

NonRaggiungibile:
            ScontrinoRCH.Esito = ECRErrors.ECRNONinRete

            GoTo Tronca

Connesso:

            Application.DoEvents()

        End If

Connesso1:

        ' "=K" is sent first. A 22 here means the printer is in the state InviaStringaRCH maps to
        ' 22, and the receipt is refused with ECR_ErroreFunzioneNonAbilitata.
        Risposta = InviaStringaRCH("=K", Tipo)
        If Risposta = 22 Then
            'SONO DI FISCALE
            ScontrinoRCH.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata

            GoTo Tronca
        ElseIf Risposta <> -1 Then
            ScontrinoRCH.Esito = ECRErrors.StampanteInErrore

            GoTo Tronca
        End If

        'SONO DI NON FISCALE
        'CHIUDO IL DOCUMENTO
        ' Only -1, a closed document, lets printing start. It sets PrimaRiga so the first line
        ' gets the longer pause.
        Risposta = VerificaStato(Tipo, False, False)
        If Risposta = -1 Then
            PrimaRiga = True
        ElseIf Risposta = 1 Then
            ' VerificaStato returns 1 for status 0103 and 2 for 0104; either way the receipt is
            ' refused before anything is printed.
            ScontrinoRCH.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
            GoTo Tronca
        ElseIf Risposta = 2 Then
            'SONO AL TOTALE
            ScontrinoRCH.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata

            GoTo Tronca
        Else
            If Registratore.Connessione = ConnectionType.Ethernet Then
                ' On Ethernet a status other than -1, 1 or 2 drops the socket and starts again
                ' from Connetti, at most two more times, 2 s apart.
                If Tentativi < 2 Then
                    ' Errors are skipped again until the new link is up, as on the first attempt.
                    On Error Resume Next
                    Connected = False
                    LanECR.Disconnect(True)
                    LanECR.Close()
                    Aspetta(2000)
                    Tentativi += 1
                    GoTo Connetti
                Else
                    ScontrinoRCH.Esito = ECRErrors.StampanteInErrore

                    GoTo Tronca
                End If
            Else
                ' On a serial link any other status fails at once, without the reconnect retries
                ' used for Ethernet.
                ScontrinoRCH.Esito = ECRErrors.StampanteInErrore

                GoTo Tronca
            End If
        End If


        '************************************************************************
        '** RESO PER RT **

        'LEGGI RAGIONE SOCIALE DALL'ELETTRONICA
        If Registratore.RT = 1 Then
            ' The RT readings use inquiry sends, whose replies come back as text, and each number
            ' read is increased by one before it is stored.
            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " -  Inizio controllo RT")
            Dim RispostaRT As String

            RispostaRT = ""
            Stringa = "<</?m"
            ' Chr(3) is stripped so the end-of-frame character does not end up in the parsed text.
            RispostaRT = Replace(InviaStringaRCH(Stringa, Tipo, True), Chr(3), "")
            If RispostaRT <> "" Then
                If InStr(RispostaRT, "Nm ") > 0 Then
                    ' The serial number is the 11 characters after "Nm " with spaces removed; for
                    ' example "AB 12345678" becomes "AB12345678".
                    ScontrinoRCH.Matricola = Replace(Mid(RispostaRT, InStr(RispostaRT, "Nm ") + 3, 11), " ", "")
                End If
            End If

            Stringa = "<</?7"
            RispostaRT = Replace(InviaStringaRCH(Stringa, Tipo, True), Chr(3), "")
            If RispostaRT <> "" Then
                If InStr(RispostaRT, "N7") > 0 Then
                    RispostaRT = Mid(RispostaRT, InStr(RispostaRT, "N7") + 2)
                    ' The number is the text after "N7" without its last three characters, plus
                    ' one; for example "0045xyz" gives 45 + 1 = 46.
                    ScontrinoRCH.Chiusura = Val(Mid(RispostaRT, 1, Len(RispostaRT) - 3)) + 1
                End If
            End If

            ' This loop has no attempt limit. It repeats every 500 ms until the reply contains
            ' "RE", comes back empty or is an error code.
            Do
                Stringa = "<</?s"
                RispostaRT = Replace(InviaStringaRCH(Stringa, Tipo, True), Chr(3), "")
                If RispostaRT <> "" AndAlso Not IsNumeric(RispostaRT) Then
                    If InStr(RispostaRT, "RE") > 0 Then
                        ' The document number is the four characters after "RE", plus one; for
                        ' example "RE0041" gives 42.
                        ScontrinoRCH.nDocumento = Val(Mid(RispostaRT, InStr(RispostaRT, "RE") + 2, 4)) + 1
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
                Aspetta(500)
            Loop
            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " -  Fine controllo RT")
        End If

        ' On a serial link, or with the socket connected above, ApriCassettoRCH finds the link
        ' already up. It reuses it, skips its own status check and leaves it open for the rest of
        ' the receipt.
        If ApriCassetto Then
            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " -  ApreCassetto RCH")
            ApriCassettoRCH(Registratore)
        End If

        ' These header commands use Tipo 3, which adds no pauses, and their replies are not
        ' checked.
        If Appendice <> "" OrElse Barcode <> "" Then
            If TipoCassa = 8 Then
                Stringa = ">C129/$1"
                Risposta = InviaStringaRCH(Stringa, 3)
            ElseIf TipoCassa = 19 Or TipoCassa = 20 Then
                Stringa = ">C933/$1"
                Risposta = InviaStringaRCH(Stringa, 3)
            Else
                'PER EPSON
                Stringa = "=C4"
                ' Every TipoCassa other than 8, 19 and 20 gets this five-command sequence.
                Risposta = InviaStringaRCH(Stringa, 3)
                Stringa = "=C128"
                Risposta = InviaStringaRCH(Stringa, 3)
                Stringa = "=R1"
                Risposta = InviaStringaRCH(Stringa, 3)
                Stringa = "=C"
                Risposta = InviaStringaRCH(Stringa, 3)
                Stringa = "=C1"
                Risposta = InviaStringaRCH(Stringa, 3)
            End If
        Else
            ' Without an appendix or barcode, only TipoCassa 8, 19 and 20 get a command, the "$0"
            ' form of the one used above; other models get nothing.
            If TipoCassa = 19 Or TipoCassa = 20 Then
                Stringa = ">C933/$0"
                Risposta = InviaStringaRCH(Stringa, 3)
            ElseIf TipoCassa = 8 Then
                Stringa = ">C129/$0"
                Risposta = InviaStringaRCH(Stringa, 3)
            End If
        End If

        'SCRIVO LA LOTTERIA CODE (SOLO EPSON)
        If LotteryCode <> "" Then
            ' For example, LotteryCode "ABC12345" is sent as ="/?L/$1/(ABC12345), where Chr(34) is
            ' the double quote.
            Stringa = "=" + Chr(34) + "/?L/$1/(" + LotteryCode + ")"
            Risposta = InviaStringaRCH(Stringa, 3)
        End If

        ' When ResoRT is set, "=K" and the return command go out before the lines. The return
        ' command carries ResoRT_Data as ddMMyy, ResoRT_Chiusura after "/[" and ResoRT_nScontrino
        ' after "/]", and neither reply is checked.
        If ResoRT Then
            '_________________________
            '_____CASO DI RESO_______

            'STAMPO RESO
            Stringa = "=K"
            Risposta = InviaStringaRCH(Stringa, Tipo)
            Stringa = "=r" + "/&" + Format(ResoRT_Data, "ddMMyy") + "/[" + CStr(ResoRT_Chiusura) + "/]" + CStr(ResoRT_nScontrino)
            Risposta = InviaStringaRCH(Stringa, Tipo)
        End If
        '***********************************************************************

        Sconto = False
        ' TitoloReso becomes True once a type -2 line has been handled, and this stops the default
        ' payment line after the loop.
        Dim TitoloReso As Boolean = False
        Stringa = ""
        Dim DescrToPrint As String = ""

        ' Description width on the receipt; it is set again for every line.
        Dim LenDescrizione As Short = 35

        For Counter = 0 To UltimaRiga
            ' The first missing entry or entry with Tipo 0 ends the loop, so any lines after it
            ' are not printed.
            If IsNothing(ContoStampa(Counter)) Then Exit For
            If ContoStampa(Counter).Tipo = 0# Then
                Exit For
            End If


            ' The description is uppercased, and the word TOTALE is written with a zero in place
            ' of the O, before PulisciStr cleans it.
            DescrToPrint = Trim(Replace(UCase(ContoStampa(Counter).Descrizione), "TOTALE", "T0TALE"))
            LenDescrizione = 35

            DescrToPrint = PulisciStr(DescrToPrint)

            Reparto = ContoStampa(Counter).RepartoCassa
            ' A department below 1 is sent as department 1.
            If Reparto < 1 Then
                Reparto = 1
            End If

            Select Case ContoStampa(Counter).Tipo

                Case 1          'VOCE NORMALE
                    Sconto = False
                    Stringa = ""
                    ' With NoIva 3 the item is sent once, here: the description is padded to 35
                    ' characters and has no VAT prefix. The send below is for the other codes.
                    If ContoStampa(Counter).NoIva = 3 Then
                        'CASO DI IVA INCLUSA
                        If QtaEsplicita = False Then
                            If ContoStampa(Counter).Quantita = 1 Then
                                ' Here the description is padded with spaces and cut to exactly 35
                                ' characters; for example "PANE" becomes "PANE" followed by 31
                                ' spaces inside the parentheses.
                                Stringa = Stringa + "(" + Left(DescrToPrint + Space(LenDescrizione), LenDescrizione) + ")"
                            Else
                                Stringa = Stringa + "(" + Left(CStr(ContoStampa(Counter).Quantita) + " X " + DescrToPrint + Space(LenDescrizione), LenDescrizione) + ")"
                            End If

                            ' Amounts go out in cents without a separator; Importo 2.5 on
                            ' department 1 gives "=R1/$250/(...)".
                            Stringa = "=R" + CStr(Reparto) + "/$" + Trim(Format(ContoStampa(Counter).Importo * 100, "0")) + "/" + Stringa
                        Else
                            Stringa = Stringa + "(" + Left(DescrToPrint + Space(LenDescrizione), LenDescrizione) + ")"
                            Stringa = "=R" + CStr(Reparto) + "/$" + Trim(Format(ContoStampa(Counter).Prezzo * 100, "0")) + "/*" + CStr(ContoStampa(Counter).Quantita) + "/" + Stringa
                        End If

                        ' Every comma in the command becomes a dot, both in a quantity written
                        ' with a comma, such as "1,5", and in the description.
                        Stringa = Replace(Stringa, ",", ".")

                        Risposta = InviaStringaRCH(Stringa, Tipo)

                        ' A 100 reply sends "=K" and "=o", then the same line once more. A second
                        ' failure ends with StampanteInErrore, and that includes another 100.
                        If Risposta = 22 Then
                            'SONO DI FISCALE
                            ScontrinoRCH.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata

                            GoTo Tronca
                        ElseIf Risposta = 100 Then
                            'FUORI SCRIVO CON LO STESSO VALORI MA CON AVANZAMENTO
                            InviaStringaRCH("=K", Tipo)
                            InviaStringaRCH("=o", Tipo)

                            Risposta = InviaStringaRCH(Stringa, Tipo)

                            If Risposta = 22 Then
                                'SONO DI FISCALE
                                ScontrinoRCH.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata

                                GoTo Tronca
                            ElseIf Risposta <> -1 Then
                                'SONO DI NON FISCALE
                                ScontrinoRCH.Esito = ECRErrors.StampanteInErrore

                                GoTo Tronca
                            End If
                        ElseIf Risposta <> -1 Then
                            ScontrinoRCH.Esito = ECRErrors.StampanteInErrore
                            GoTo Tronca
                        End If
                        Exit Select
                    End If

                    Stringa = ""

                    ' Any NoIva above 0 adds a prefix before the description. With quantity 1 and
                    ' no QtaEsplicita, NoIva 2 on department 3 with Importo 5 gives
                    ' "=R3/$500/&2/(DESC)".
                    If ContoStampa(Counter).NoIva > 0 Then
                        Stringa = "&" + CStr(ContoStampa(Counter).NoIva) + "/"
                    End If

                    If QtaEsplicita = False Then
                        If ContoStampa(Counter).Quantita = 1 Then
                            ' Unlike the NoIva 3 case, the description here is only cut to 35
                            ' characters, not padded.
                            Stringa = Stringa + "(" + Left(DescrToPrint, LenDescrizione) + ")"
                        Else
                            Stringa = Stringa + "(" + Left(CStr(ContoStampa(Counter).Quantita) + " X " + DescrToPrint, LenDescrizione) + ")"

                        End If
                        Stringa = "=R" + CStr(Reparto) + "/$" + Trim(Format(ContoStampa(Counter).Importo * 100, "0")) + "/" + Stringa
                    Else
                        Stringa = Stringa + "(" + Left(DescrToPrint, LenDescrizione) + ")"
                        Stringa = "=R" + CStr(Reparto) + "/$" + Trim(Format(ContoStampa(Counter).Prezzo * 100, "0")) + "/*" + CStr(ContoStampa(Counter).Quantita) + "/" + Stringa
                    End If

                    Stringa = Replace(Stringa, ",", ".")

                    Risposta = InviaStringaRCH(Stringa, Tipo)
                    If Risposta = 22 Then
                        'SONO DI FISCALE
                        ScontrinoRCH.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata

                        GoTo Tronca
                    ElseIf Risposta = 100 Then
                        ' A 100 reply gets the same recovery as in the NoIva 3 case: "=K", "=o",
                        ' then the same line again, with a second failure ending the receipt.
                        InviaStringaRCH("=K", Tipo)
                        InviaStringaRCH("=o", Tipo)
                        Risposta = InviaStringaRCH(Stringa, Tipo)

                        If Risposta = 22 Then
                            'SONO DI FISCALE
                            ScontrinoRCH.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata

                            GoTo Tronca
                        ElseIf Risposta <> -1 Then
                            'SONO DI NON FISCALE
                            ScontrinoRCH.Esito = ECRErrors.StampanteInErrore

                            GoTo Tronca
                        End If
                    ElseIf Risposta <> -1 Then
                        'SONO DI NON FISCALE
                        ScontrinoRCH.Esito = ECRErrors.StampanteInErrore

                        GoTo Tronca
                    End If
                Case 2          'REPARTO
                    Sconto = False
                    ' A department heading is a plain text line. Only replies 22 and 100 are
                    ' handled here; any other reply does not stop the receipt.
                    Stringa = "=" + Chr(34) + "/" + "(" + DescrToPrint + ")"

                    Risposta = InviaStringaRCH(Stringa, Tipo)

                    If Risposta = 22 Then
                        'SONO DI FISCALE
                        ScontrinoRCH.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata

                        GoTo Tronca
                    ElseIf Risposta = 100 Then
                        InviaStringaRCH("=K", Tipo)
                        InviaStringaRCH("=o", Tipo)
                        Risposta = InviaStringaRCH(Stringa, Tipo)

                        If Risposta = 22 Then
                            'SONO DI FISCALE
                            ScontrinoRCH.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata

                            GoTo Tronca
                        ElseIf Risposta <> -1 Then
                            'SONO DI NON FISCALE
                            ScontrinoRCH.Esito = ECRErrors.StampanteInErrore

                            GoTo Tronca
                        End If
                    End If
                Case 3
                    ' A type 3 line prints nothing; it only marks the following adjustments.
                    Sconto = True
                Case 4     'SE CI STAI SCONTO ALTRIMENTI MAGGIORAZIONE


                    If Sconto Then
                        Stringa = "=S"
                        Risposta = InviaStringaRCH(Stringa, Tipo)
                        If Risposta = 22 Then
                            'SONO DI FISCALE
                            ScontrinoRCH.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata

                            GoTo Tronca
                        ElseIf Risposta <> -1 Then
                            ScontrinoRCH.Esito = ECRErrors.StampanteInErrore

                            GoTo Tronca
                        End If
                    End If

                    Stringa = "=V-/*" + Trim(Format(Math.Abs(ContoStampa(Counter).Importo) * 100, "0")) + "/" + "(ABBUONO)"

                    Risposta = InviaStringaRCH(Stringa, Tipo)
                    If Risposta = 22 Then
                        'SONO DI FISCALE
                        ScontrinoRCH.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata

                        GoTo Tronca
                    ElseIf Risposta <> -1 Then
                        'SONO DI NON FISCALE
                        ScontrinoRCH.Esito = ECRErrors.StampanteInErrore

                        GoTo Tronca
                    End If

                Case 5
                    If Sconto Then
                        Stringa = "=S"
                        Risposta = InviaStringaRCH(Stringa, Tipo)
                        If Risposta = 22 Then
                            'SONO DI FISCALE
                            ScontrinoRCH.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata

                            GoTo Tronca
                        ElseIf Risposta <> -1 Then
                            ScontrinoRCH.Esito = ECRErrors.StampanteInErrore

                            GoTo Tronca
                        End If
                    End If
                    Stringa = "=V-/*" + Trim(Format(Math.Abs(ContoStampa(Counter).Importo) * 100, "0")) + "/" + "(SCONTO)"

                    Risposta = InviaStringaRCH(Stringa, Tipo)
                    If Risposta = 22 Then
                        'SONO DI FISCALE
                        ScontrinoRCH.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata

                        GoTo Tronca
                    ElseIf Risposta <> -1 Then
                        'SONO DI NON FISCALE
                        ScontrinoRCH.Esito = ECRErrors.StampanteInErrore

                        GoTo Tronca
                    End If

                Case 6
                    If Sconto Then
                        Stringa = "=S"
                        Risposta = InviaStringaRCH(Stringa, Tipo)
                        If Risposta = 22 Then
                            'SONO DI FISCALE
                            ScontrinoRCH.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata

                            GoTo Tronca
                        ElseIf Risposta <> -1 Then
                            ScontrinoRCH.Esito = ECRErrors.StampanteInErrore

                            GoTo Tronca
                        End If
                    End If
                    ' Type 6 sends "=V+" with the same absolute amount, so a negative Importo
                    ' still goes out with the "+" sign.
                    Stringa = "=V+/*" + Trim(Format(Math.Abs(ContoStampa(Counter).Importo) * 100, "0")) + "/" + "(MAGGIORAZIONE)"

                    Risposta = InviaStringaRCH(Stringa, Tipo)
                    If Risposta = 22 Then
                        'SONO DI FISCALE
                        ScontrinoRCH.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata

                        GoTo Tronca
                    ElseIf Risposta <> -1 Then
                        'SONO DI NON FISCALE
                        ScontrinoRCH.Esito = ECRErrors.StampanteInErrore

                        GoTo Tronca
                    End If
                ' Types 7, 9 and -3, like any type without a case, send nothing.
                Case 7
                Case 9
                Case -1
                    Sconto = False
                    'SE DESCRIZIONE MAGGIORE DI 35 LA STAMPO SU PIU RIGHE
                    DescrToPrint = UCase(DescrToPrint)
                    ' These four lines use the raw Descrizione, not the cleaned DescrToPrint, and
                    ' an empty description prints nothing.
                    If ContoStampa(Counter).Descrizione <> "" Then

                        ' The first of the four lines is blank.
                        Stringa = "=" + Chr(34) + "/" + "( )"

                        Risposta = InviaStringaRCH(Stringa, Tipo)
                        If Risposta = 22 Then
                            'SONO DI FISCALE
                            ScontrinoRCH.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata

                            GoTo Tronca
                        ElseIf Risposta <> -1 Then
                            ScontrinoRCH.Esito = ECRErrors.StampanteInErrore

                            GoTo Tronca
                        End If

                        ' The box is the length of Descrizione plus 4 characters wide. For "ABC"
                        ' the second line is "** CF/P", the third "* ABC *" and the last
                        ' "*******".
                        Stringa = "=" + Chr(34) + "/(" + Left(("** CF/PIVA " + New String("*"c, 48)), ContoStampa(Counter).Descrizione.Length + 4) + ")"

                        Risposta = InviaStringaRCH(Stringa, Tipo)
                        If Risposta = 22 Then
                            'SONO DI FISCALE
                            ScontrinoRCH.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata

                            GoTo Tronca
                        ElseIf Risposta <> -1 Then
                            ScontrinoRCH.Esito = ECRErrors.StampanteInErrore

                            GoTo Tronca
                        End If
                        Stringa = "=" + Chr(34) + "/" + "(* " + ContoStampa(Counter).Descrizione + " *)"

                        Risposta = InviaStringaRCH(Stringa, Tipo)
                        If Risposta = 22 Then
                            'SONO DI FISCALE
                            ScontrinoRCH.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata

                            GoTo Tronca
                        ElseIf Risposta <> -1 Then
                            ScontrinoRCH.Esito = ECRErrors.StampanteInErrore

                            GoTo Tronca
                        End If
                        Stringa = "=" + Chr(34) + "/" + "(" + New String("*"c, ContoStampa(Counter).Descrizione.Length + 4) + ")"

                        Risposta = InviaStringaRCH(Stringa, Tipo)
                        If Risposta = 22 Then
                            'SONO DI FISCALE
                            ScontrinoRCH.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata

                            GoTo Tronca
                        ElseIf Risposta <> -1 Then
                            ScontrinoRCH.Esito = ECRErrors.StampanteInErrore

                            GoTo Tronca
                        End If

                    End If
                Case -2
                    If ResoRT Then
                        TitoloReso = True
                        ' On a return, only the fixed cash payment is sent, whatever the line
                        ' holds, and its reply is not checked.
                        Stringa = "=T1/(CONTANTI)"
                        Risposta = InviaStringaRCH(Stringa, Tipo)

                    Else
                        Sconto = False
                        TitoloReso = True
                        'SE DESCRIZIONE MAGGIORE DI 35 LA STAMPO SU PIU RIGHE
                        Dim DescrPos As String = UCase(ContoStampa(Counter).Descrizione)
                        Dim ReparCassa As Short
                        ' The payment command uses RepartoCassa as the number after "=T", again
                        ' raised to 1 when it is below 1, and the description uppercased.
                        ReparCassa = ContoStampa(Counter).RepartoCassa
                        If ReparCassa < 1 Then ReparCassa = 1

                        If DescrPos = "" Then DescrPos = "CONTANTI"
                        ' The amount is sent only above 0.005. With an empty description, Importo
                        ' 20 on payment 1 gives "=T1/$2000/(CONTANTI)", while 0 gives
                        ' "=T1/(CONTANTI)".
                        If ContoStampa(Counter).Importo > 0.005 Then
                            Stringa = "=T" + CStr(ReparCassa) + "/$" + Format(ContoStampa(Counter).Importo * 100, "0") + "/(" + DescrPos + ")"
                        Else
                            Stringa = "=T" + CStr(ReparCassa) + "/(" + DescrPos + ")"
                        End If
                        Risposta = InviaStringaRCH(Stringa, Tipo)
                        If Risposta = 22 Then
                            'SONO DI FISCALE
                            ScontrinoRCH.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata

                            GoTo Tronca
                        ElseIf Risposta <> -1 Then
                            ScontrinoRCH.Esito = ECRErrors.StampanteInErrore

                            GoTo Tronca
                        End If
                    End If
                Case -3
            End Select
        Next

        ' A receipt without any type -2 line still gets a cash payment line.
        If Not TitoloReso Then
            'AGGIUNGO RIGA
            Stringa = "=T1/(CONTANTI)"
            Risposta = InviaStringaRCH(Stringa, Tipo)
            If Risposta = 22 Then
                'SONO DI FISCALE
                ScontrinoRCH.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata

                GoTo Tronca
            ElseIf Risposta <> -1 Then
                ScontrinoRCH.Esito = ECRErrors.StampanteInErrore

                GoTo Tronca
            End If
        End If


        'SCRIVO GLI APPENDICI
        If (Appendice <> "" OrElse Barcode <> "") Then


            If Appendice <> "" Then
                Dim ArrayRighe As String()
                ' Lines are split on CR LF only; a lone LF stays inside its line.
                ArrayRighe = Split(Appendice, vbCrLf)

                For Each Riga As String In ArrayRighe
                    ' Each appendix line goes out as it is, without the uppercasing or cleaning
                    ' applied to item descriptions.
                    Stringa = "=" + Chr(34) + "/(" + Riga + ")"
                    Risposta = InviaStringaRCH(Stringa, Tipo)

                    If Risposta = 22 Then
                        'SONO DI FISCALE
                        'PASSO PER IL BUFFER
                        ScontrinoRCH.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata

                        GoTo Tronca
                    ElseIf Risposta <> -1 Then
                        ScontrinoRCH.Esito = ECRErrors.StampanteInErrore

                        GoTo Tronca
                    End If
                Next
            End If

            Stringa = ""
            'PER IL BARCODE
            If Barcode <> "" Then
                'CONTROLLO SE E' UN EAN8 O EAN13
                'DEFAULT LO METTO A NON CENTRATO
                If IsNumeric(Barcode) AndAlso Len(Barcode) = 8 Then
                    ' Eight digits use $3, thirteen digits use $2, and anything else, letters
                    ' included, uses $11; "12345678" gives ="/$3/(12345678).
                    Stringa = "=" + Chr(34) + "/$3/(" + Barcode + ")"
                ElseIf IsNumeric(Barcode) AndAlso Len(Barcode) = 13 Then
                    Stringa = "=" + Chr(34) + "/$2/(" + Barcode + ")"
                Else
                    Stringa = "=" + Chr(34) + "/$11/(" + Barcode + ")"
                End If


                If Stringa <> "" Then
                    Risposta = InviaStringaRCH(Stringa, Tipo)
                    If Risposta = 22 Then
                        'SONO DI FISCALE
                        'PASSO PER IL BUFFER
                        ScontrinoRCH.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata

                        GoTo Tronca
                    ElseIf Risposta <> -1 Then
                        ScontrinoRCH.Esito = ECRErrors.StampanteInErrore

                        GoTo Tronca
                    End If
                End If
            End If
            ' These closing commands use Tipo 3, and their replies are ignored.
            Stringa = "=c"
            Risposta = InviaStringaRCH(Stringa, 3)

            ' The model-specific commands mirror those sent before the lines, with "$0" or "=R0"
            ' in place of "$1" or "=R1".
            If TipoCassa = 8 Then
                Stringa = ">C129/$0"
                Risposta = InviaStringaRCH(Stringa, 3)
            ElseIf TipoCassa = 19 Or TipoCassa = 20 Then
                Stringa = ">C933/$0"
                Risposta = InviaStringaRCH(Stringa, 3)
            ElseIf TipoCassa = 20 Then
                'SOLO PER EPSON
            Else
                'PER EPSON
                Stringa = "=C4"
                Risposta = InviaStringaRCH(Stringa, 3)
                Stringa = "=C128"
                Risposta = InviaStringaRCH(Stringa, 3)
                Stringa = "=R0"
                Risposta = InviaStringaRCH(Stringa, 3)
                Stringa = "=C"
                Risposta = InviaStringaRCH(Stringa, 3)
                Stringa = "=C1"
                Risposta = InviaStringaRCH(Stringa, 3)
            End If
        End If
        ' The normal end also goes through Tronca; Errore is reached only through On Error GoTo.
        GoTo Tronca

Errore:
        ' A runtime error after connecting, such as a failed send, fails the receipt.
        ScontrinoRCH.Esito = ECRErrors.StampanteInErrore
        ' Resume Tronca ends the error handling, so the cleanup below runs with a cleared error
        ' state.
        Resume Tronca

Tronca:

        On Error Resume Next

        If Registratore.Connessione = ConnectionType.Seriale Then
            Comm.Close()
        Else
            LanECR.Disconnect(True)
            LanECR.Close()
        End If
        On Error GoTo 0

        ' Connected is cleared after serial receipts too, so the next function does not treat an
        ' old socket as open.
        Connected = False

        ' An Esito still at 0 means no step set an error, so it is reported as EsitoOK.
        If ScontrinoRCH.Esito = ECRErrors.NONEseguito Then
            ScontrinoRCH.Esito = ECRErrors.EsitoOK
            ScontrinoRCH.Dati = ""
        End If
        ' On any failure the counters read earlier are cleared, so the caller never receives them
        ' together with a failed Esito.
        If ScontrinoRCH.Esito <> ECRErrors.EsitoOK Then
            ScontrinoRCH.Matricola = ""
            ScontrinoRCH.Chiusura = ""
            ScontrinoRCH.nDocumento = ""
        End If

        ' Every receipt writes its outcome and the RT values to the log.
        ScriviLOG(CStr(Now) + vbCrLf +
            "Esito: " + GetEnumDescription(Of ECRErrors)(ScontrinoRCH.Esito) + vbCrLf +
            "Matricola: " + ScontrinoRCH.Matricola + vbCrLf +
            "Chiusura: " + ScontrinoRCH.Chiusura + vbCrLf +
            "Scontrino: " + ScontrinoRCH.nDocumento + vbCrLf + vbCrLf)

    End Function

    ''' <summary>
    ''' Sends "=K", then "=C2", "=C453/$1" and "=C1". Esito becomes EsitoOK only when all four
    ''' replies are -1. The first other reply ends the sequence with Esito unset, and the later
    ''' commands, "=C1" included, are not sent.
    ''' </summary>
    Public Function RistampaUltimoScontrinoRCH(ByRef RegistratoreSet As ECRStructure, ByVal Tipo As Short) As ErroriECRStru

        Registratore = RegistratoreSet

        On Error Resume Next

        Dim wasOpen As Boolean
        Dim Risposta As Short
        Dim Stringa As String

        If Registratore.Connessione = ConnectionType.Seriale Then
            'COMPORTO SERIALE
            wasOpen = Comm.IsOpen
            If wasOpen = False Then
                With Comm
                    .PortName = Registratore.PortaSeriale
                    .WriteTimeout = 3000
                    .BaudRate = Registratore.BaudaRate
                    .Parity = Registratore.Parity
                    .DataBits = Registratore.DataBits
                    .Handshake = Registratore.HadShaking
                    .StopBits = Registratore.StopBits
                    .Open()
                End With
            End If
        Else
            'COMPORTO ETHERNET
            wasOpen = Connected
            If wasOpen = False Then
                If Registratore.IPAddress <> "" Then
                    Connected = False
                    LanECR = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    LanECR.ReceiveTimeout = 1000

                    Dim LastSendTime As Long
                    LastSendTime = TimeGet()

                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Inizio collegamento")
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    'ATTENDO CHE SIA STABILITA LA CONNESSIONE
                    Do While (LastSendTime + 4000) Mod 86400000 > TimeGet
                        Application.DoEvents()
                        If LanECR.Connected Then
                            'RIESCO A COLLEGARMI
                            Connected = True
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Collegamento effettuato")
                            Exit Do
                        End If
                    Loop

                    If Connected = False Then
                        'SCADUTO IL TEMPO PER CONNETTERMI
                        RistampaUltimoScontrinoRCH.Esito = ECRErrors.ECRNONinRete
                        GoTo Fine
                    End If
                Else
                    RistampaUltimoScontrinoRCH.Esito = ECRErrors.ECRNONinRete
                    GoTo Fine
                End If
            End If
        End If

        ' A refused "=K" skips the whole block and goes to Fine with Esito unset.
        Stringa = "=K"
        Risposta = InviaStringaRCH(Stringa, Tipo)

        If Risposta = -1 Then
            Stringa = "=C2"
            Risposta = InviaStringaRCH(Stringa, Tipo)
            If Risposta <> -1 Then
                'A QUESTO PUNTO QUALCOSA E' ANDATO MALE
                GoTo Fine
            End If

            Stringa = "=C453/$1"
            Risposta = InviaStringaRCH(Stringa, Tipo)
            If Risposta <> -1 Then
                'A QUESTO PUNTO QUALCOSA E' ANDATO MALE
                GoTo Fine
            End If

            Stringa = "=C1"
            Risposta = InviaStringaRCH(Stringa, Tipo)
            If Risposta <> -1 Then
                'A QUESTO PUNTO QUALCOSA E' ANDATO MALE
                GoTo Fine
            End If

            RistampaUltimoScontrinoRCH.Esito = ECRErrors.EsitoOK
        End If

Fine:
        If wasOpen = False Then
            If Registratore.Connessione = ConnectionType.Seriale Then
                Comm.Close()
            Else
                LanECR.Disconnect(True)
                LanECR.Close()
            End If
            Connected = False
        End If
Tronca:
        On Error GoTo 0

    End Function

    ''' <summary>
    ''' Prints the range DataDal to DataAl. It sends "=K" with its reply ignored and then "=C3",
    ''' asks for the range, waits on VerificaStato and ends with "=C1". Among the commands, only a
    ''' refused "=C3" skips the rest.
    ''' </summary>
    Public Function StampaMemoriaFiscaleRCH(ByRef RegistratoreSet As ECRStructure, ByVal Tipo As Short, ByVal DataDal As Date, ByVal DataAl As Date) As ErroriECRStru

        Registratore = RegistratoreSet

        On Error Resume Next

        Dim wasOpen As Boolean
        Dim Risposta As Short
        Dim Stringa As String

        If Registratore.Connessione = ConnectionType.Seriale Then
            'COMPORTO SERIALE
            wasOpen = Comm.IsOpen
            If wasOpen = False Then
                With Comm
                    .PortName = Registratore.PortaSeriale
                    .WriteTimeout = 3000
                    .BaudRate = Registratore.BaudaRate
                    .Parity = Registratore.Parity
                    .DataBits = Registratore.DataBits
                    .Handshake = Registratore.HadShaking
                    .StopBits = Registratore.StopBits
                    .Open()
                End With
            End If
        Else
            'COMPORTO ETHERNET
            wasOpen = Connected
            If wasOpen = False Then
                If Registratore.IPAddress <> "" Then
                    Connected = False
                    LanECR = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    LanECR.ReceiveTimeout = 1000

                    Dim LastSendTime As Long
                    LastSendTime = TimeGet()

                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Inizio collegamento")
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    'ATTENDO CHE SIA STABILITA LA CONNESSIONE
                    Do While (LastSendTime + 4000) Mod 86400000 > TimeGet
                        Application.DoEvents()
                        If LanECR.Connected Then
                            'RIESCO A COLLEGARMI
                            Connected = True
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Collegamento effettuato")
                            Exit Do
                        End If
                    Loop

                    If Connected = False Then
                        'SCADUTO IL TEMPO PER CONNETTERMI
                        StampaMemoriaFiscaleRCH.Esito = ECRErrors.ECRNONinRete
                        GoTo Fine
                    End If
                Else
                    StampaMemoriaFiscaleRCH.Esito = ECRErrors.ECRNONinRete
                    GoTo Fine
                End If
            End If
        End If

        ' The reply to "=K" is overwritten at once; only the "=C3" reply is tested.
        Stringa = "=K"
        Risposta = InviaStringaRCH(Stringa, Tipo)
        Stringa = "=C3"
        Risposta = InviaStringaRCH(Stringa, Tipo)

        If Risposta <> -1 Then
            GoTo Fine
        End If

        ' Both dates go out as ddMMyy, after "/&" and "/[" respectively.
        Stringa = "=C401/&" + Format(DataDal, "ddMMyy") + "/[" + Format(DataAl, "ddMMyy")
        Risposta = InviaStringaRCH(Stringa, Tipo)
        ' EsitoOK only when the printer accepts the range; the status check and "=C1" follow anyway.
        If Risposta = -1 Then StampaMemoriaFiscaleRCH.Esito = ECRErrors.EsitoOK
        'ASPETTO CHE SIA TERMINATA LA STAMPA
        Risposta = VerificaStato(Tipo)

        Stringa = "=C1"
        Risposta = InviaStringaRCH(Stringa, Tipo)

Fine:
        If wasOpen = False Then
            If Registratore.Connessione = ConnectionType.Seriale Then
                Comm.Close()
            Else
                LanECR.Disconnect(True)
                LanECR.Close()
            End If
            Connected = False
        End If
Tronca:
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Works like StampaMemoriaFiscaleRCH, with "=C451/$1" for the range.
    ''' </summary>
    Public Function StampaGiornaleDiFondoRCH(ByRef RegistratoreSet As ECRStructure, ByVal Tipo As Short, ByVal DataDal As Date, ByVal DataAl As Date) As ErroriECRStru

        Registratore = RegistratoreSet

        On Error Resume Next

        Dim wasOpen As Boolean
        Dim Risposta As Short
        Dim Stringa As String

        If Registratore.Connessione = ConnectionType.Seriale Then
            'COMPORTO SERIALE
            wasOpen = Comm.IsOpen
            If wasOpen = False Then
                With Comm
                    .PortName = Registratore.PortaSeriale
                    .WriteTimeout = 3000
                    .BaudRate = Registratore.BaudaRate
                    .Parity = Registratore.Parity
                    .DataBits = Registratore.DataBits
                    .Handshake = Registratore.HadShaking
                    .StopBits = Registratore.StopBits
                    .Open()
                End With
            End If
        Else
            'COMPORTO ETHERNET
            wasOpen = Connected
            If wasOpen = False Then
                If Registratore.IPAddress <> "" Then
                    Connected = False
                    LanECR = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    LanECR.ReceiveTimeout = 1000

                    Dim LastSendTime As Long
                    LastSendTime = TimeGet()
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Inizio collegamento")
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    'ATTENDO CHE SIA STABILITA LA CONNESSIONE
                    Do While (LastSendTime + 4000) Mod 86400000 > TimeGet
                        Application.DoEvents()
                        If LanECR.Connected Then
                            'RIESCO A COLLEGARMI
                            Connected = True
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Collegamento effettuato")
                            Exit Do
                        End If
                    Loop

                    If Connected = False Then
                        'SCADUTO IL TEMPO PER CONNETTERMI
                        StampaGiornaleDiFondoRCH.Esito = ECRErrors.ECRNONinRete
                        GoTo Fine
                    End If
                Else
                    StampaGiornaleDiFondoRCH.Esito = ECRErrors.ECRNONinRete
                    GoTo Fine
                End If
            End If
        End If

        Stringa = "=K"
        Risposta = InviaStringaRCH(Stringa, Tipo)
        ' Tipo 7 sends "=C4" where every other Tipo sends "=C3"; only this reply can stop the
        ' print.
        If Tipo = 7 Then
            Stringa = "=C4"
        Else
            Stringa = "=C3"
        End If
        Risposta = InviaStringaRCH(Stringa, Tipo)

        If Risposta <> -1 Then
            GoTo Fine
        End If

        Stringa = "=C451/$1/&" + Format(DataDal, "ddMMyy") + "/[" + Format(DataAl, "ddMMyy")
        Risposta = InviaStringaRCH(Stringa, Tipo)
        ' EsitoOK only when the printer accepts the range; the status check and "=C1" follow anyway.
        If Risposta = -1 Then StampaGiornaleDiFondoRCH.Esito = ECRErrors.EsitoOK
        'ASPETTO CHE SIA TERMINATA LA STAMPA
        Risposta = VerificaStato(Tipo)

        Stringa = "=C1"
        Risposta = InviaStringaRCH(Stringa, Tipo)

Fine:
        If wasOpen = False Then
            If Registratore.Connessione = ConnectionType.Seriale Then
                Comm.Close()
            Else
                LanECR.Disconnect(True)
                LanECR.Close()
            End If
            Connected = False
        End If
Tronca:
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Reads the printer clock. Unlike the other functions, it opens the link without checking
    ''' whether it is already open, waits only 1000 for the socket and writes no connection log. It
    ''' closes the link at Fine in every case.
    ''' </summary>
    Public Function LeggiDataCassaRCH(ByRef RegistratoreSet As ECRStructure, ByVal Tipo As Short) As ErroriECRStru

        Registratore = RegistratoreSet

        On Error Resume Next

        Dim Data As String

        If Registratore.Connessione = ConnectionType.Seriale Then
            'COMPORTO SERIALE
            With Comm
                .PortName = Registratore.PortaSeriale
                .WriteTimeout = 3000
                .BaudRate = Registratore.BaudaRate
                .Parity = Registratore.Parity
                .DataBits = Registratore.DataBits
                .Handshake = Registratore.HadShaking
                .StopBits = Registratore.StopBits
                .Open()
            End With
        Else
            'COMPORTO ETHERNET
            If Registratore.IPAddress <> "" Then
                Connected = False
                LanECR = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                LanECR.ReceiveTimeout = 1000

                Dim LastSendTime As Long
                LastSendTime = TimeGet()

                LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                'ATTENDO CHE SIA STABILITA LA CONNESSIONE
                Do While (LastSendTime + 1000) Mod 86400000 > TimeGet
                    Application.DoEvents()
                    If LanECR.Connected Then
                        'RIESCO A COLLEGARMI
                        Connected = True
                        Exit Do
                    End If
                Loop

                If Connected = False Then
                    'SCADUTO IL TEMPO PER CONNETTERMI
                    LeggiDataCassaRCH.Esito = ECRErrors.ECRNONinRete
                    GoTo Fine
                End If
            Else
                LeggiDataCassaRCH.Esito = ECRErrors.ECRNONinRete
                GoTo Fine
            End If
        End If

        ' An inquiry send returns the echo text, or an empty string when the printer does not
        ' answer.
        Data = InviaStringaRCH("<</?d", Tipo, True)

        ' The date is the 19 characters after the first "d" in the reply. With no "d", InStr gives
        ' 0 and the first 19 characters of the whole reply are taken.
        Data = Mid(Mid(Data, InStr(Data, "d") + 1), 1, 19)

        LeggiDataCassaRCH.Dati = Data
        ' IsDate reads the text with the current culture. Text it cannot read is reported as
        ' StampanteInErrore, with Dati cleared.
        If IsDate(LeggiDataCassaRCH.Dati) Then
            LeggiDataCassaRCH.Esito = ECRErrors.EsitoOK
        Else
            LeggiDataCassaRCH.Esito = ECRErrors.StampanteInErrore
            LeggiDataCassaRCH.Dati = ""
        End If
Fine:
        If Registratore.Connessione = ConnectionType.Seriale Then
            Comm.Close()
        Else
            LanECR.Disconnect(True)
            LanECR.Close()
        End If
        Connected = False

Tronca:
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Sends "=C2", "=C10" and "=C1", stopping with Esito unset at the first reply that is not -1;
    ''' only the last reply is mapped to an Esito. InviaStringaRCH gives "=C10" a 13000 reply window
    ''' and an extra pause after its ACK.
    ''' </summary>
    Public Function LetturaFiscaleRCH(ByRef RegistratoreSet As ECRStructure, ByVal Tipo As Short) As ErroriECRStru
        Registratore = RegistratoreSet

        On Error Resume Next

        Dim wasOpen As Boolean
        Dim Risposta As Short
        Dim Stringa As String

        If Registratore.Connessione = ConnectionType.Seriale Then
            'COMPORTO SERIALE
            wasOpen = Comm.IsOpen
            If wasOpen = False Then
                With Comm
                    .PortName = Registratore.PortaSeriale
                    .WriteTimeout = 3000
                    .BaudRate = Registratore.BaudaRate
                    .Parity = Registratore.Parity
                    .DataBits = Registratore.DataBits
                    .Handshake = Registratore.HadShaking
                    .StopBits = Registratore.StopBits
                    .Open()
                End With
            End If
        Else
            'COMPORTO ETHERNET
            wasOpen = Connected
            If wasOpen = False Then
                If Registratore.IPAddress <> "" Then
                    Connected = False
                    LanECR = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    LanECR.ReceiveTimeout = 1000

                    Dim LastSendTime As Long
                    LastSendTime = TimeGet()
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Inizio collegamento")
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    'ATTENDO CHE SIA STABILITA LA CONNESSIONE
                    Do While (LastSendTime + 4000) Mod 86400000 > TimeGet
                        Application.DoEvents()
                        If LanECR.Connected Then
                            'RIESCO A COLLEGARMI
                            Connected = True
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Collegamento effettuato")
                            Exit Do
                        End If
                    Loop

                    If Connected = False Then
                        'SCADUTO IL TEMPO PER CONNETTERMI
                        LetturaFiscaleRCH.Esito = ECRErrors.ECRNONinRete
                        GoTo Fine
                    End If
                Else
                    LetturaFiscaleRCH.Esito = ECRErrors.ECRNONinRete
                    GoTo Fine
                End If
            End If
        End If

        Stringa = "=C2"
        Risposta = InviaStringaRCH(Stringa, Tipo)

        If Risposta <> -1 Then
            GoTo Fine
        End If

        Stringa = "=C10"
        Risposta = InviaStringaRCH(Stringa, Tipo)

        If Risposta <> -1 Then
            GoTo Fine
        End If

        Stringa = "=C1"
        Risposta = InviaStringaRCH(Stringa, Tipo)

        If Risposta = 22 Then
            LetturaFiscaleRCH.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
        ElseIf Risposta <> -1 Then
            LetturaFiscaleRCH.Esito = ECRErrors.StampanteInErrore
        Else
            LetturaFiscaleRCH.Esito = ECRErrors.EsitoOK
        End If

Fine:
        If wasOpen = False Then
            If Registratore.Connessione = ConnectionType.Seriale Then
                Comm.Close()
            Else
                LanECR.Disconnect(True)
                LanECR.Close()
            End If
            Connected = False
        End If
Tronca:
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Same sequence as LetturaFiscaleRCH, but starting with "=C3" instead of "=C2".
    ''' </summary>
    Public Function ChiusuraFiscaleRCH(ByRef Registratoreset As ECRStructure, ByVal Tipo As Short) As ErroriECRStru

        Registratore = Registratoreset

        On Error Resume Next

        Dim wasOpen As Boolean
        Dim Stringa As String
        Dim Risposta As Short

        If Registratore.Connessione = ConnectionType.Seriale Then
            'COMPORTO SERIALE
            wasOpen = Comm.IsOpen
            If wasOpen = False Then
                With Comm
                    .PortName = Registratore.PortaSeriale
                    .WriteTimeout = 3000
                    .BaudRate = Registratore.BaudaRate
                    .Parity = Registratore.Parity
                    .DataBits = Registratore.DataBits
                    .Handshake = Registratore.HadShaking
                    .StopBits = Registratore.StopBits
                    .Open()
                End With
            End If
        Else
            'COMPORTO ETHERNET
            wasOpen = Connected
            If Connected = False Then
                If Registratore.IPAddress <> "" Then
                    Connected = False

                    LanECR = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    LanECR.ReceiveTimeout = 1000

                    Dim LastSendTime As Long
                    LastSendTime = TimeGet()
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Inizio collegamento")
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    'ATTENDO CHE SIA STABILITA LA CONNESSIONE
                    Do While (LastSendTime + 4000) Mod 86400000 > TimeGet
                        Application.DoEvents()
                        If LanECR.Connected Then
                            'RIESCO A COLLEGARMI
                            Connected = True
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Collegamento effettuato")
                            Exit Do
                        End If
                    Loop

                    If Connected = False Then
                        'SCADUTO IL TEMPO PER CONNETTERMI
                        ChiusuraFiscaleRCH.Esito = ECRErrors.ECRNONinRete
                        GoTo Fine
                    End If
                Else
                    ChiusuraFiscaleRCH.Esito = ECRErrors.ECRNONinRete
                    GoTo Fine
                End If
            End If
        End If

        Stringa = "=C3"
        Risposta = InviaStringaRCH(Stringa, Tipo)

        If Risposta <> -1 Then
            GoTo Fine
        End If

        Stringa = "=C10"
        Risposta = InviaStringaRCH(Stringa, Tipo)

        If Risposta <> -1 Then
            GoTo Fine
        End If

        Stringa = "=C1"
        Risposta = InviaStringaRCH(Stringa, Tipo)

        If Risposta = 22 Then
            ChiusuraFiscaleRCH.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
        ElseIf Risposta <> -1 Then
            ChiusuraFiscaleRCH.Esito = ECRErrors.StampanteInErrore
        Else
            ChiusuraFiscaleRCH.Esito = ECRErrors.EsitoOK
        End If

Fine:
        If wasOpen = False Then
            If Registratore.Connessione = ConnectionType.Seriale Then
                Comm.Close()
            Else
                LanECR.Disconnect(True)
                LanECR.Close()
            End If
            Connected = False
        End If
Tronca:
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Sends "=C86" with Tipo 0 and reports EsitoOK without checking the reply.
    ''' </summary>
    Public Function ApriCassettoRCH(ByRef RegistratoreSet As ECRStructure) As ErroriECRStru

        ' Tipo 0 makes InviaStringaRCH add no pauses after its commands.
        Dim Tipo As Short = 0

        Registratore = RegistratoreSet

        On Error Resume Next

        Dim wasOPen As Boolean

        If Registratore.Connessione = ConnectionType.Seriale Then
            'COMPORTO SERIALE
            wasOPen = Comm.IsOpen
            If wasOPen = False Then
                With Comm
                    .PortName = Registratore.PortaSeriale
                    .WriteTimeout = 3000
                    .BaudRate = Registratore.BaudaRate
                    .Parity = Registratore.Parity
                    .DataBits = Registratore.DataBits
                    .Handshake = Registratore.HadShaking
                    .StopBits = Registratore.StopBits
                    .Open()
                End With
            End If
        Else
            'COMPORTO ETHERNET
            wasOPen = Connected
            If wasOPen = False Then
                If Registratore.IPAddress <> "" Then
                    Connected = False
                    LanECR = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    LanECR.ReceiveTimeout = 1000

                    Dim LastSendTime As Long
                    LastSendTime = TimeGet()
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Inizio collegamento")
                    ' The connection wait here is 2000, half the 4000 used by most functions.
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    'ATTENDO CHE SIA STABILITA LA CONNESSIONE
                    Do While (LastSendTime + 2000) Mod 86400000 > TimeGet
                        Application.DoEvents()
                        If LanECR.Connected Then
                            'RIESCO A COLLEGARMI
                            Connected = True
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Collegamento effettuato")
                            Exit Do
                        End If
                    Loop

                    If Connected = False Then
                        'SCADUTO IL TEMPO PER CONNETTERMI
                        ApriCassettoRCH.Esito = ECRErrors.ECRNONinRete
                        GoTo Fine
                    End If
                Else
                    ApriCassettoRCH.Esito = ECRErrors.ECRNONinRete
                    GoTo Fine
                End If
            End If
        End If


        ' The status check runs only when this call opened the link. When called from ScontrinoRCH
        ' mid-receipt, it sends "=C86" straight away.
        If wasOPen = False Then
            VerificaStato(Tipo)
        End If

        InviaStringaRCH("=C86", Tipo)


        ApriCassettoRCH.Esito = ECRErrors.EsitoOK

Fine:
        If wasOPen = False Then
            If Registratore.Connessione = ConnectionType.Seriale Then
                Comm.Close()
            Else
                LanECR.Disconnect(True)
                LanECR.Close()
            End If
            Connected = False
        End If
Tronca:
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Writes two text lines to the display through InviaDisplay, which does not wait for a reply.
    ''' Esito is therefore EsitoOK unless the Ethernet connection fails.
    ''' </summary>
    Public Function ScriviDisplayRCH(ByRef Registratoreset As ECRStructure, ByVal Riga1 As String, ByVal Riga2 As String) As ErroriECRStru
        Registratore = Registratoreset
        ' Tipo is fixed at 0, so both lines are sent, as "=D1" and "=D2".
        Dim Tipo As Short = 0

        On Error Resume Next

        Dim wasOPen As Boolean

        If Registratore.Connessione = ConnectionType.Seriale Then
            'COMPORTO SERIALE
            wasOPen = Comm.IsOpen
            If wasOPen = False Then
                With Comm
                    .PortName = Registratore.PortaSeriale
                    .WriteTimeout = 3000
                    .BaudRate = Registratore.BaudaRate
                    .Parity = Registratore.Parity
                    .DataBits = Registratore.DataBits
                    .Handshake = Registratore.HadShaking
                    .StopBits = Registratore.StopBits
                    .Open()
                End With
            End If
        Else
            'COMPORTO ETHERNET
            wasOPen = Connected
            If wasOPen = False Then
                If Registratore.IPAddress <> "" Then
                    Connected = False
                    LanECR = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    LanECR.ReceiveTimeout = 1000

                    Dim LastSendTime As Long
                    LastSendTime = TimeGet()
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Inizio collegamento")
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    'ATTENDO CHE SIA STABILITA LA CONNESSIONE
                    Do While (LastSendTime + 2000) Mod 86400000 > TimeGet
                        Application.DoEvents()
                        If LanECR.Connected Then
                            'RIESCO A COLLEGARMI
                            Connected = True
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Collegamento effettuato")
                            Exit Do
                        End If
                    Loop

                    If Connected = False Then
                        'SCADUTO IL TEMPO PER CONNETTERMI
                        ScriviDisplayRCH.Esito = ECRErrors.ECRNONinRete
                        GoTo Fine
                    End If
                Else
                    ScriviDisplayRCH.Esito = ECRErrors.ECRNONinRete
                    GoTo Fine
                End If
            End If
        End If

        ' Only the exact spelling "Totale" is replaced; other casings, such as "TOTALE", pass
        ' unchanged.
        Riga1 = Replace(Riga1, "Totale", "T0TALE")
        Riga2 = Replace(Riga2, "Totale", "T0TALE")
        'RCH NON SUPPORTA LE RIGHE LUNGHE QUINDI GESTIRLE LI GIA
        If Tipo = 0 Then
            InviaDisplay(Tipo, "=D1/(" + Riga1 + ")")
            InviaDisplay(Tipo, "=D2/(" + Riga2 + ")")
        Else
            InviaDisplay(Tipo, "=D1/(" + Riga2 + ")")
        End If

        ScriviDisplayRCH.Esito = ECRErrors.EsitoOK

Fine:
        If wasOPen = False Then
            If Registratore.Connessione = ConnectionType.Seriale Then
                Comm.Close()
            Else
                LanECR.Disconnect(True)
                LanECR.Close()
            End If
            Connected = False
        End If
Tronca:
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Builds the same frame as InviaStringaRCH but sends it without reading any reply. It waits a
    ''' fixed time and always returns -1.
    ''' </summary>
    Private Function InviaDisplay(ByVal Tipo As Integer, ByVal Stringa As String) As Integer

        Dim Checksum As String
        Dim ContatoreRiga As Integer

        If Tipo = 1 Then
            Stringa = Replace(Replace(Stringa, vbLf, " "), vbCr, " ")
            ContatoreRiga = InStrRev(Stringa, " ")
            Stringa = Left(Stringa, ContatoreRiga - 4) + Mid(Stringa, ContatoreRiga + 1, 255)

            'L'ultima riga non va mandata, non viene stampata e viene aggiunta di default dalla libreria
            Counter += 1
        End If
        ' It shares Counter with InviaStringaRCH, so display frames and command frames draw their
        ' sequence digits from one series.
        Counter += 1
        If Counter > 9 Then
            Counter = 0
        End If
        ' For "=D1/(CIAO)", when Counter has just become 2, the frame is STX "01010N=D1/(CIAO)2",
        ' then the checksum and ETX.
        Stringa = Chr(2) + "01" + Format(Len(Stringa), "000") + "N" + Stringa + CStr(Counter)

        Checksum = CreaCHKSum(Stringa)

        Stringa = Stringa + Checksum + Chr(3)

        If Registratore.Connessione = ConnectionType.Seriale Then
            Comm.Write(Stringa)
        Else
            LanECR.Send(System.Text.Encoding.Default.GetBytes(Stringa))
        End If

        ' Bytes the printer sends back are left unread; InviaStringaRCH reads and drops them
        ' before its next send.
        Aspetta(50)

        'CONTROLLO ECO STRINGA
        Select Case Tipo
            Case 0, 3
                Aspetta(20)
            Case 1, 2
                Aspetta(60)
        End Select

        Return -1

    End Function

    ''' <summary>
    ''' Sends one command and waits for the reply. The frame is STX, "01", a three-digit length,
    ''' "N", the payload, a sequence digit, a two-digit checksum and ETX. The result is -1 when the
    ''' command went through with nothing to report, or the echo text when Inquiry is True; 0, or an
    ''' empty echo for an inquiry, when neither ACK nor NAK arrives. When the printer answers ACK
    ''' with "E" as the seventh character of the echo, the result is one of the status codes 49, 22,
    ''' 100 or 0. Callers compare this String result with numbers.
    ''' </summary>
    Private Function InviaStringaRCH(ByVal Stringa As String, ByVal Tipo As Integer, Optional ByVal Inquiry As Boolean = False) As String

        Dim Checksum As String
        Dim Start As Integer
        Dim EchoComando As String

        Dim ComRisposta As String = ""
        Dim Tempo As Long

        Dim TempByte As Byte()
        ' A one-byte buffer, so each Receive takes a single byte and appends it as
        ' Encoding.Default text.
        ReDim TempByte(0)

        ' Tentativi counts the sends of this command. It starts at -1 so that the first send makes
        ' it 0.
        Dim Tentativi As Integer = -1

        EchoComando = ""

        ' Anything waiting from earlier, such as answers to display frames, is read and then
        ' dropped below, so it cannot be taken for this command's reply.
        If Registratore.Connessione = ConnectionType.Seriale Then
            If Comm.BytesToRead > 0 Then
                ComRisposta = Comm.ReadExisting()
            End If
        Else
            Try
                Do While LanECR.Available > 0
                    LanECR.Receive(TempByte)
                    ComRisposta = ComRisposta & System.Text.Encoding.Default.GetString(TempByte)
                Loop
            Catch
            End Try
        End If

        ComRisposta = ""

        Dim EchoCheck As String
        ' EchoCheck keeps the bare payload, because Stringa is rebuilt as a full frame on every
        ' retry.
        EchoCheck = Stringa
        ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Comando: " + Stringa)

        '_____________
        While True
            Tentativi += 1
            ' Each send, retries included, takes the next sequence digit.
            Counter += 1
            If Counter > 9 Then
                Counter = 0
            End If
            ' For "=K" with Counter 1, the frame before the checksum is STX "01002N=K1". The XOR
            ' of those ten characters is 38 hex, so the bytes sent are STX "01002N=K138" ETX.
            Stringa = Chr(2) + "01" + Format(Len(EchoCheck), "000") + "N" + EchoCheck + CStr(Counter)

            Checksum = CreaCHKSum(Stringa)

            Stringa = Stringa + Checksum + Chr(3)

            If Registratore.Connessione = ConnectionType.Seriale Then
                Comm.Write(Stringa)
            Else
                LanECR.Send(System.Text.Encoding.Default.GetBytes(Stringa))
            End If

            ' After a 20 pause, whatever has arrived is read once, and the loop below keeps
            ' reading.
            Aspetta(20)
            ComRisposta = ""

            If Registratore.Connessione = ConnectionType.Seriale Then
                If Comm.BytesToRead > 0 Then
                    ComRisposta = ComRisposta + Comm.ReadExisting()
                End If
            Else
                Try
                    If LanECR.Available > 0 Then
                        LanECR.Receive(TempByte)
                        ComRisposta = ComRisposta & System.Text.Encoding.Default.GetString(TempByte)
                    End If
                Catch
                End Try
            End If

            Tempo = TimeGet()
            Dim TempoAttesaFatt As Long
            ' "=C10" gets 10000 extra, a 13000 window, and after its ACK it also waits a third of
            ' that extra time, about 3333, before answering.
            TempoAttesaFatt = IIf(EchoCheck = "=C10", 10000, 0)

            ' Elapsed time is computed modulo 86400000, so a TimeGet that wraps still counts
            ' forward: Tempo 86399000 and TimeGet 500 give 1500. Reading stops early once an ETX
            ' has arrived.
            Do While (TimeGet() - Tempo + 86400000) Mod 86400000 < 3000 + TempoAttesaFatt
                If Registratore.Connessione = ConnectionType.Seriale Then
                    If Comm.BytesToRead > 0 Then
                        ComRisposta = ComRisposta + Comm.ReadExisting()
                    End If
                Else
                    Try
                        If LanECR.Available > 0 Then
                            LanECR.Receive(TempByte)
                            ComRisposta = ComRisposta & System.Text.Encoding.Default.GetString(TempByte)
                        End If
                    Catch
                    End Try
                End If

                If InStr(ComRisposta, Chr(3)) > 0 Then
                    Exit Do
                End If

                Application.DoEvents()

            Loop

            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " -  : (S) " + ComRisposta)

            ' The echo is up to 255 characters after the last STX; with no STX, Start is 0 and the
            ' echo starts at the first character of the reply.
            Start = InStrRev(ComRisposta, Chr(2))

            EchoComando = Mid(ComRisposta, Start + 1, 255)

            If EchoComando <> "" Then
                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Echo comando: " + "(" + EchoCheck + ") " + EchoComando)
            End If

            Application.DoEvents()

            ' An ACK anywhere in the reply takes this branch, even if a NAK is also present.
            If InStr(ComRisposta, Chr(6)) > 0 Then
                'WAIT X SPEED ECR RCH PER TC P1200 RCH
                Aspetta(TempoAttesaFatt / 3)
                'ECR PRONTO PER CHIUDERE L'OPERAZIONE
                If Registratore.Connessione = ConnectionType.Seriale Then
                    ' The ACK is answered with an ACK before the status is read.
                    Comm.Write(Chr(6))
                Else
                    LanECR.Send(System.Text.Encoding.Default.GetBytes(Chr(6)))
                End If

                'COMUNICO LO STATO
                If Mid(EchoComando, 6 + 1, 1) = "E" Then
                    'CONTROLLO SE IL TIPO E' UNA STAMPA SCONTRINO (RCH MANDA IL CONTROLLO NON FISCALE PER DEFAULT)
                    Dim StatoRCH As String = Mid(ComRisposta, 10 + 1, 4)

                    ' The four status characters are characters 11 to 14 of the whole reply, not
                    ' of the echo. 0103 gives 49 with any Tipo, 0104 gives 22 unless Tipo is 1,
                    ' and 0020 gives 100 only with Tipo 3 while PrimaRiga is set; any other status
                    ' gives 0.
                    If StatoRCH = "0103" Then
                        InviaStringaRCH = 49
                    ElseIf StatoRCH = "0104" And Not Tipo = 1 Then
                        'IL METODO DI CHIUSURA STA ASPETTANDO L USCITA DAL TOTALE
                        InviaStringaRCH = 22
                    ElseIf StatoRCH = "0020" And Tipo = 3 And PrimaRiga Then
                        'PER IL GIORNALE RADDOPPIO PUO SUCCEDERE RALLENTASI ED E' PER QUESTO CHE RIDO IL COMANDO SI BLOCCA
                        InviaStringaRCH = 100
                    Else
                        InviaStringaRCH = 0
                    End If

                    ' A status code goes straight to Fine, so the PrimaRiga and per-command pauses
                    ' below are skipped.
                    ComRisposta = ""
                    GoTo Fine
                ElseIf EchoCheck = "<</?s" OrElse EchoCheck = "<</?F/*2" Then
                    'CASO DI LETTURA STATO E IDENTIFICAZIONE ECR
                    InviaStringaRCH = EchoComando
                    ComRisposta = ""
                    GoTo Fine
                End If
            ElseIf InStr(ComRisposta, Chr(21)) > 0 Then
                'NAK CASO DI RISPOSTA NEGATIVE DAL PC 
                ComRisposta = ""
                ' The NAK is acknowledged, and the loop sends the payload again with the next
                ' sequence digit.
                If Registratore.Connessione = ConnectionType.Seriale Then
                    Comm.Write(Chr(6))
                Else
                    LanECR.Send(System.Text.Encoding.Default.GetBytes(Chr(6)))
                End If
                'CONTROLLO SE E' UNA RIPETIZIONE
                If Tentativi < 3 Then
                    ' Tentativi reaches 3 on the fourth send, so after four NAKs the function stops
                    ' and returns 0.
                    Continue While
                Else
                    InviaStringaRCH = 0
                    GoTo Fine
                End If
            Else
                ' Neither ACK nor NAK before the deadline, as from a printer that is off: the
                ' command failed, 0, or an empty echo for an inquiry.
                InviaStringaRCH = IIf(Inquiry, "", 0)
                GoTo Fine
            End If
            ' An ACK without an error ends the loop here and is reported below as -1, or as the
            ' echo for an inquiry.
            Exit While
        End While

        'QUI LE STAMPE RIESCONO A ESSERE VELOCI
        If PrimaRiga Then
            ' The first command that reaches this point after PrimaRiga was set waits 300 more for
            ' Tipo 1 and 2; the flag is then cleared for every Tipo.
            Select Case Tipo
                Case 0, 3
                Case 1, 2
                    Aspetta(300)
            End Select
            PrimaRiga = False
        End If

        ' Tipo 1 and 2 wait 60 after every acknowledged command that ends here; Tipo 0 and 3 do
        ' not wait.
        Select Case Tipo
            Case 0, 3
            Case 1, 2
                Aspetta(60)
        End Select

        If Inquiry = True Then
            InviaStringaRCH = EchoComando
        Else
            InviaStringaRCH = -1
        End If

Fine:


    End Function

    ''' <summary>
    ''' Returns the XOR of every character of the frame, STX included, as two uppercase hex digits,
    ''' padded on the left so that a sum of 9 gives "09".
    ''' </summary>
    Private Function CreaCHKSum(ByVal Stringa As String) As String

        Dim Somma As Long
        Dim x As Integer

        Somma = Asc(Mid(Stringa, 1, 1)) Xor Asc(Mid(Stringa, 2, 1))
        For x = 3 To Len(Stringa)
            Somma = Somma Xor Asc(Mid(Stringa, x, 1))
        Next

        CreaCHKSum = Right("00" + Hex(Somma), 2)

    End Function

    ''' <summary>
    ''' Reads the printer status and sends the commands that bring it back to a closed document. It
    ''' returns -1 when the document is closed, 2 for state 0104 and 1 for 0103, and 0 when a
    ''' cleanup command is refused or the state is not one of these. With PerChiusuraScontrino it
    ''' returns the raw status text, and with SoloTotali it returns -1 after its own handling.
    ''' </summary>
    Private Function VerificaStato(ByVal Tipo As Integer, Optional ByVal PerChiusuraScontrino As Boolean = False, Optional ByVal SoloTotali As Boolean = False) As String

        Dim Stato As String
        Dim infoClienteRCH As String
        ' Tipo 1 uses VerificaStatoOnda, and with SoloTotali it returns 0 without asking the
        ' printer.
        If Tipo = 1 Then
            If SoloTotali Then
                VerificaStato = 0
            Else
                VerificaStato = VerificaStatoOnda()
            End If
        Else
            ' InviaStringaRCH returns the echo for "<</?s" even without Inquiry, so Stato holds
            ' the status text or a numeric code.
            Stato = InviaStringaRCH("<</?s", Tipo)
            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Verifica stato 0:" + Stato)

            'VERIFICA SOLO PER CHIUSURA DEL TOTALE
            If SoloTotali Then
                Dim StatoClienteRCH As String
                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Verifica stato solo totali")
                ' Characters 12 and 13 of the status decide: "00" reads the invoice number, and
                ' anything else sends "=K" and "=T1".
                StatoClienteRCH = Mid(Stato, 13 - 1, 2)
                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Verifica stato solo totali:" + StatoClienteRCH)

                If StatoClienteRCH = "00" Then
                    'SE SONO IN UNA VERA STAMPA RECUPERO IL NUMERO DELLA FATTURA STAMPATO
                    Stato = InviaStringaRCH("<</?F/*2", Tipo)
                    ' LastFatturaRCH is the number in characters 9 to 13 of the reply.
                    LastFatturaRCH = Val(Mid(Stato, 9, 5))
                Else
                    'MALE CHIUDO LA CHIUSURA DEL TOTALE
                    InviaStringaRCH("=K", Tipo)
                    InviaStringaRCH("=T1", Tipo)

                End If

                VerificaStato = -1
                GoTo Fine
            End If

            ' Characters 8 to 11 hold the state. "0000" goes on to the checks below, while 0104,
            ' 0103 and unknown values return at once.
            infoClienteRCH = Mid(Stato, 8, 4)
            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Verifica stato 1:" + infoClienteRCH)

            Select Case infoClienteRCH
                Case -1
                    'PERCOMPATIBILITA CON LE EPSON PER IL RITORNO DEL LO STATO DELLA FATTURA ELETTRONICA
                    VerificaStato = 0
                Case "0000"
                    'DOCUMENTO CHIUSO
                    VerificaStato = -1
                Case "0104"
                    'AL TOTALE NON SI PUO USARE CONTROLLO OCCUPAZIONE DGFE
                    VerificaStato = 2
                    GoTo Fine
                Case "0103"
                    'AL TOTALE E IN PA PU SI PUO USARE CONTROLLO OCCUPAZIONE DGFE
                    'VERIFICA
                    VerificaStato = 1

                    GoTo Fine
                Case Else
                    'NON SEI NE AL TOTALE E NEPPURE IN PAGAMENTO
                    VerificaStato = 0
                    GoTo Fine
            End Select

            'VERIFICO SE SONO IN FASE DI REGISTRAZIONE O DI PAGAMENTO

            'RCH lo controllo solo al rientro nella fase di chiusura area

            If PerChiusuraScontrino Then
                ' With PerChiusuraScontrino, the raw status text is returned instead of a code.
                VerificaStato = Stato
                GoTo Fine
            End If

            Dim OperaRCH As String

            ' Characters 12 and 13 choose the cleanup command, and its reply decides the result.
            OperaRCH = Mid(Stato, 12, 2)
            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Verifica stato 2:" + OperaRCH)

            Select Case OperaRCH
                Case "00"
                    VerificaStato = -1
                ' If "=c" is refused, "=k" is tried; the result is -1 when either of them is
                ' accepted.
                Case "01", "03"

                    'GESTISCO LO STATO DI VENDITA
                    If InviaStringaRCH("=c", Tipo) <> -1 Then
                        If InviaStringaRCH("=k", Tipo) <> -1 Then
                            VerificaStato = 0
                        Else
                            VerificaStato = -1
                        End If
                    Else
                        VerificaStato = -1
                    End If

                ' For 07, Tipo 3 sends "=o" and any other Tipo sends "=c"; acceptance gives -1 and
                ' refusal 0.
                Case "07"
                    If Tipo = 3 Then
                        If InviaStringaRCH("=o", Tipo) <> -1 Then
                            VerificaStato = 0
                        Else
                            VerificaStato = -1
                        End If
                    Else
                        If InviaStringaRCH("=c", Tipo) <> -1 Then
                            VerificaStato = 0
                        Else
                            VerificaStato = -1
                        End If
                    End If

                ' Codes 02, 04 and 10 send "=T1"; acceptance gives -1 and refusal 0.
                Case "02", "04", "10"
                    If InviaStringaRCH("=T1", Tipo) <> -1 Then
                        VerificaStato = 0
                    Else
                        VerificaStato = -1
                    End If
                ' Any other code gives 0 before the check of character 14.
                Case Else
                    VerificaStato = 0
            End Select


            ' Character 14 should be "R"; otherwise "=C1" is sent and its reply overrides the
            ' result. For example, 0000 then 00 then R gives -1 with no command sent.
            OperaRCH = Mid(Stato, 15 - 1, 1)

            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Verifica stato 3:" + OperaRCH)

            If OperaRCH <> "R" Then
                If InviaStringaRCH("=C1", Tipo) <> -1 Then
                    VerificaStato = 0
                Else
                    VerificaStato = -1
                End If
            End If
        End If

Fine:
    End Function

    ''' <summary>
    ''' Tipo 1 version of VerificaStato. After 0000, characters 12 and 13 must be 00, or 01 with
    ''' "=k" accepted, to keep the result -1, and any other code gives 0. A character 14 other than
    ''' "R" then sends "=C1", and a refusal also gives 0. State 0104 returns 2, and other states
    ''' return 0 at once.
    ''' </summary>
    Private Function VerificaStatoOnda() As Integer

        Dim Stato As String
        Dim OperaOnda As String

        Stato = InviaStringaRCH("<</?s", 1)

        'VERIFICO SE SONO IN FASE DI REGISTRAZIONE O DI PAGAMENTO

        'RCH lo controllo solo al rientro nella fase di chiusura area
        OperaOnda = Mid(Stato, 7 + 1, 4)
        Select Case OperaOnda
            Case -1
                VerificaStatoOnda = 0
            Case "0000"
                'DOCUMENTO CHIUSO
                VerificaStatoOnda = -1
            Case "0104"
                'AL TOTALE NON SI PUO USARE CONTROLLO OCCUPAZIONE DGFE
                VerificaStatoOnda = 2
                Exit Function
            Case Else
                'NON SEI NE AL TOTALE E NEPPURE IN PAGAMENTO
                VerificaStatoOnda = 0
                Exit Function
        End Select

        OperaOnda = Mid(Stato, 12, 2)

        Select Case OperaOnda
            Case "00"
                VerificaStatoOnda = -1
            Case "01"
                If InviaStringaRCH("=k", 1) <> -1 Then
                    VerificaStatoOnda = 0
                End If
            Case Else
                VerificaStatoOnda = 0
        End Select

        OperaOnda = Mid(Stato, 13 + 1, 1)

        If OperaOnda <> "R" Then
            If InviaStringaRCH("=C1", 1) <> -1 Then
                VerificaStatoOnda = 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Prints the text StringaNF as a non-fiscal document or, with Fattura, as an invoice. It opens
    ''' a new link and runs "=K" and the status check, sends the optional invoice commands, then one
    ''' line per CR-separated text line cut to Colonne, an optional barcode and a closing command.
    ''' Every failure jumps to Tronca, which always closes the link, and Tronca2 turns an unreported
    ''' nonzero Risposta into StampanteInErrore.
    ''' </summary>
    Public Function StampaSuECRRCH(ByRef Registratoreset As ECRStructure, ByVal StringaNF As String, ByVal Tipo As Short, ByVal Colonne As Short, ByVal Fattura As Boolean, _
                                    ByVal NumeroFattura As Long, ByVal TipoFattura As Integer, ByVal ImportoDocumento As Double, ByVal ScriviProgressivo As Boolean, _
                                    ByVal Barcode As String) As ErroriECRStru

        Registratore = Registratoreset

        Dim Stringa As String
        Dim StringArray As String()
        Dim N As Integer
        Dim CounterConnessione As Short = 0
        Dim Risposta As Short


        Dim X As Integer


        Dim LastSendTime As Long

        On Error Resume Next

        If Registratore.Connessione = ConnectionType.Seriale Then
            'COMPORTO SERIALE
            With Comm
                ' As in ScontrinoRCH, an open port is closed and reopened with the current
                ' settings.
                If .IsOpen Then
                    .Close()
                End If
                Err.Clear()
                .PortName = Registratore.PortaSeriale
                .WriteTimeout = 3000
                .BaudRate = Registratore.BaudaRate
                .Parity = Registratore.Parity
                .DataBits = Registratore.DataBits
                .Handshake = Registratore.HadShaking
                .StopBits = Registratore.StopBits
                Err.Clear()
                .Open()
            End With
            ' Err.Number is kept in Risposta. At Tronca2 the Esito set here is kept.
            Risposta = Err.Number
            Select Case Risposta
                Case 0
                Case 5
                    StampaSuECRRCH.Esito = ECRErrors.PortaNONValida

                    GoTo Tronca2
                Case 57
                    StampaSuECRRCH.Esito = ECRErrors.PortaGiaAperta

                    GoTo Tronca2
                Case Else
                    StampaSuECRRCH.Esito = ECRErrors.StampanteInErrore

                    GoTo Tronca2
            End Select
        Else
            While True
Connetti2:
                ' There is no ping here. Up to five connection attempts are made, 2 s apart, and
                ' an empty IP address reports ECRNONinRete.
                If Registratore.IPAddress <> "" Then
                    Connected = False
                    LanECR = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    LanECR.ReceiveTimeout = 1000

                    LastSendTime = TimeGet()
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    'ATTENDO CHE SIA STABILITA LA CONNESSIONE
                    Do While (LastSendTime + 4000) Mod 86400000 > TimeGet
                        Application.DoEvents()
                        If LanECR.Connected Then
                            'RIESCO A COLLEGARMI
                            Connected = True
                            Exit Do
                        End If
                    Loop

                    If Connected = False Then
                        If CounterConnessione < 4 Then

                            LanECR.Disconnect(True)
                            LanECR.Close()
                            Aspetta(2000)
                            CounterConnessione += 1
                            GoTo Connetti2
                        Else
                            GoTo NonRaggiungibile2
                        End If
                    Else
                        GoTo Connesso2
                    End If
                Else
                    GoTo NonRaggiungibile2
                End If
            End While
        End If

        ' The serial path jumps here straight after opening and so keeps On Error Resume Next.
        ' Only the Ethernet path passes Connesso2, which sends runtime errors to Errore.
        GoTo StampaDoc
Connesso2:
        ' From here on a runtime error fails the print at Errore, which still closes the link.
        On Error GoTo Errore

        GoTo StampaDoc
NonRaggiungibile2:
        StampaSuECRRCH.Esito = ECRErrors.ECRNONinRete

        GoTo Tronca
StampaDoc:
        Stringa = "=K"
        ' PrintECR returns 0 on success and 1010 or 1099 otherwise. Any nonzero value leaves
        ' through Tronca, where Tronca2 reports it as StampanteInErrore.
        Risposta = PrintECR(Stringa, Tipo, X)
        If Risposta Then
            GoTo Tronca
        End If
        ' Only -1 from VerificaStato lets printing start; 1 and 2 give
        ' ECR_ErroreFunzioneNonAbilitata and anything else StampanteInErrore.
        Risposta = VerificaStato(Tipo)

        Select Case Risposta
            Case -1
                PrimaRiga = True
            Case 1
                'ERRORE
                StampaSuECRRCH.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata

                GoTo Tronca

            Case 2
                'SONO AL TOTALE
                StampaSuECRRCH.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata

                GoTo Tronca

            Case Else
                'ERRORE
                StampaSuECRRCH.Esito = ECRErrors.StampanteInErrore

                GoTo Tronca
        End Select
        'STAMPO NON FISCALE DESTINATO AL DOCUMENTO DI TRASPORTO
        'QUA LAVORO SULLA STRINGA INVIATA

        Dim Testo As String

        ' LF is dropped and the text is split on CR, so "A" CR LF "B" becomes the two lines A and
        ' B.
        Testo = Replace(StringaNF, vbLf, "")

        ' An empty or blank text prints nothing and closes the link.
        If Trim(Replace(Testo, vbCr, "")) = "" Then
            Risposta = 0
            GoTo Tronca
        End If
        StringArray = Split(Testo, vbCr)

        Dim UltimaRiga As Integer
        ' UltimaRiga also sets the length of the final wait at Tronca2.
        UltimaRiga = UBound(StringArray)


        'FACCIO EVENTUALMENTE UNA FATTURA
        Stringa = ">C933/$0"
        ' The reply is ignored and Risposta is reset, so it cannot count as a failure at Tronca2.
        Risposta = InviaStringaRCH(Stringa, 3)
        Risposta = 0

        ' Without Fattura, the first command is "=o". With it, the invoice number is set below and
        ' the first command becomes the amount line.
        If Fattura = False Then
            Stringa = "=o"
        Else
            If Tipo = 20 Then
                'PER EPSON AVANZO CARTA ALL'INIZIO DEL DOCUMENTO PER ALLINEAMENTO
                If ScriviProgressivo Then
                    ' The number sent is one less than NumeroFattura, so NumeroFattura 15 gives
                    ' ">C130/[14". Replies map as in PrintECR: 22 gives 1010 and anything other
                    ' than -1 gives 1099.
                    Stringa = ">C130/[" + CStr(NumeroFattura - 1)

                    Risposta = InviaStringaRCH(Stringa, 3)

                    If Risposta = 22 Then
                        Risposta = 1010

                        GoTo Tronca
                    ElseIf Risposta <> -1 Then
                        Risposta = 1099

                        GoTo Tronca
                    Else
                        Risposta = 0
                    End If


                End If
            Else
                Stringa = ">>/?F/*2/$" + CStr(NumeroFattura - 1)

                Risposta = PrintECR(Stringa, Tipo, X)
            End If

            ' A nonzero Risposta from the number command stops the print before the amount line.
            If Risposta Then
                GoTo Tronca
            End If

            If TipoFattura = TipoFatturaRT.D00 Then
                Stringa = "=F/*5/$" + Format((ImportoDocumento) * 100, "0") + "/&0/]0"
            Else
                Stringa = "=F/*5/$" + Format((ImportoDocumento) * 100, "0") + "/&0/]1"
            End If
        End If

        If Colonne > 48 Then
            'LA CARTA E' LARGA 48 QUINDI SE HO UNA COLONNA MAGGIORE LA TRONCO
            Colonne = 48
        End If

        'LA PRIMA STRINGA DEVE PARTIRE SEMPRE DAL MARGINE ALTRIMENTI SI ACCAVALLA
        Risposta = PrintECR(Stringa, Tipo, X)

        If Risposta Then
            GoTo Tronca
        End If

        For N = 0 To UltimaRiga

            ' TOTALE is replaced by "TOT.  ", also six characters, so the line keeps its length.
            Testo = Replace(UCase(PulisciStr(StringArray(N))), "TOTALE", "TOT.  ")

            ' Each line is cut to Colonne characters, at most 48 after the cap above.
            Stringa = "=" & Chr(34) & "/(" & Left(Testo, Colonne) & ")"

            Risposta = PrintECR(Stringa, Tipo, X)

            ' A refused line stops the document at once, and the lines after it are not sent.
            If Risposta Then
                GoTo Tronca
            End If

        Next

        ' Only 8- or 13-character barcodes are printed, with $3 and $2; other lengths leave
        ' Risposta at 0 and print nothing.
        If Barcode <> "" Then
            Risposta = 0
            If Len(Barcode) = 8 Then
                Stringa = "=" + Chr(34) + "/$3/(" + Barcode + ")"
                Risposta = PrintECR(Stringa, Tipo, X)
            ElseIf Len(Barcode) = 13 Then
                Stringa = "=" + Chr(34) + "/$2/(" + Barcode + ")"
                Risposta = PrintECR(Stringa, Tipo, X)
            End If

            If Risposta Then
                GoTo Tronca
            End If
        End If


        ' Tipo 3 closes with "=o", and every other Tipo with "=c".
        If Tipo = 3 Then
            Stringa = "=o"
        Else
            Stringa = "=c"
        End If
        Risposta = PrintECR(Stringa, Tipo, X)
        If Risposta Then
            GoTo Tronca
        End If

        StampaSuECRRCH.Esito = ECRErrors.EsitoOK
        GoTo Tronca

Errore:
        ' A runtime error after connecting, such as a failed send, fails the print.
        StampaSuECRRCH.Esito = ECRErrors.StampanteInErrore
        Resume Tronca

Tronca:
        ' Errors while closing the link are ignored.
        On Error Resume Next
        If Registratore.Connessione = ConnectionType.Seriale Then
            Comm.Close()
        Else
            LanECR.Disconnect(True)
            LanECR.Close()
        End If
        Connected = False
        On Error GoTo 0
Tronca2:
        ' A nonzero Risposta with no Esito set yet, such as the PrintECR codes 1010 and 1099,
        ' becomes StampanteInErrore.
        If Risposta AndAlso StampaSuECRRCH.Esito = ECRErrors.NONEseguito Then
            StampaSuECRRCH.Esito = ECRErrors.StampanteInErrore
        End If
        StringaNF = ""
        ' The final wait grows with the text: 25 lines give UltimaRiga 24 and a wait of 480. Paths
        ' that leave before the split keep UltimaRiga at 0.
        Aspetta(UltimaRiga * 20)
    End Function

    ''' <summary>
    ''' Maps an InviaStringaRCH reply to 0 for -1, 1010 for 22 and 1099 for any other value, and
    ''' counts the call in Contatore.
    ''' </summary>
    Private Function PrintECR(ByVal Stringa As String, ByVal Tipo As Short, ByRef Contatore As Short) As Short
        Dim Risposta As Short
        Dim Out As Short

        Out = -1
        Contatore += 1
        Risposta = InviaStringaRCH(Stringa, Tipo)

        If Risposta = 22 Then
            Out = 1010
        ElseIf Risposta <> -1 Then
            Out = 1099
        ElseIf Risposta = -1 Then
            Out = 0
        End If
        PrintECR = Out
    End Function

    ''' <summary>
    ''' Completion callback for BeginConnect. It has no body; the callers learn of the connection by
    ''' polling LanECR.Connected.
    ''' </summary>
    Public Sub RitornoSocket(ByVal asyncresult As IAsyncResult)
    End Sub

    Public Function GetStatoRT_RCH(ByRef RegistratoreSet As ECRStructure) As StatoRTStru

        Registratore = RegistratoreSet

        On Error Resume Next

        Dim wasOpen As Boolean
        Dim Stringa As String
        Dim RispostaRT As String


        If Registratore.Connessione = ConnectionType.Seriale Then
            'COMPORTO SERIALE
            wasOpen = Comm.IsOpen
            If wasOpen = False Then
                With Comm
                    .PortName = Registratore.PortaSeriale
                    .WriteTimeout = 3000
                    .BaudRate = Registratore.BaudaRate
                    .Parity = Registratore.Parity
                    .DataBits = Registratore.DataBits
                    .Handshake = Registratore.HadShaking
                    .StopBits = Registratore.StopBits
                    .Open()
                End With
            End If
        Else
            'COMPORTO ETHERNET
            wasOpen = Connected
            If Connected = False Then
                If Registratore.IPAddress <> "" Then
                    Connected = False
                    LanECR = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    LanECR.ReceiveTimeout = 1000

                    Dim LastSendTime As Long
                    LastSendTime = TimeGet()
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Inizio collegamento")
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    'ATTENDO CHE SIA STABILITA LA CONNESSIONE
                    Do While (LastSendTime + 4000) Mod 86400000 > TimeGet
                        Application.DoEvents()
                        If LanECR.Connected Then
                            'RIESCO A COLLEGARMI
                            Connected = True
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Collegamento effettuato")
                            Exit Do
                        End If
                    Loop

                    If Connected = False Then
                        'SCADUTO IL TEMPO PER CONNETTERMI
                        GetStatoRT_RCH.Esito = ECRErrors.ECRNONinRete
                        GoTo Fine
                    End If
                Else
                    GetStatoRT_RCH.Esito = ECRErrors.ECRNONinRete
                    GoTo Fine
                End If
            End If
        End If

        Stringa = "<</?m"
        ' With Tipo 0 and Inquiry True, the reply text comes back, or an empty string when the
        ' printer is silent.
        RispostaRT = InviaStringaRCH(Stringa, 0, True)
        If RispostaRT = "" Then
        Else
            If InStr(RispostaRT, "Nm ") > 0 Then
                ' The serial number is parsed as in ScontrinoRCH: the 11 characters after "Nm ",
                ' with spaces removed.
                GetStatoRT_RCH.Matricola = Replace(Mid(RispostaRT, InStr(RispostaRT, "Nm ") + 3, 11), " ", "")
            End If
            ' OccupazioneDGFE is set to -1 whenever the serial-number query answers; it is not
            ' read from the printer here.
            GetStatoRT_RCH.OccupazioneDGFE = -1

            'CONTROLLO STATO DGFE
            Dim stato As String

            Stringa = "<</?i/*5"

            RispostaRT = InviaStringaRCH(Stringa, 0, True)
            stato = ""
            If RispostaRT <> "" Then
                stato = RispostaRT
            End If
            GetStatoRT_RCH.FilesPendenti = 0
            If Len(stato) > 7 Then
                ' The state is the eight characters from position 7 of the reply. "i1" gives
                ' IDStato 6, and "i0" gives IDStato 4 and FilesPendenti from characters 4 and 5 of
                ' that slice, so "i0 12..." gives 12. Any other prefix leaves IDStato unchanged.
                stato = Mid(stato, 7, 8)
                'INVIO (i1 NON INVIATO/CONNESSIONE NON ANCORA AVVIATA)
                'INVIO (i0 ANCORA DEI FILES DA INVIARE)
                If Left(stato, 2) = "i1" Then
                    GetStatoRT_RCH.IDStato = 6
                ElseIf Left(stato, 2) = "i0" Then
                    GetStatoRT_RCH.FilesPendenti = Val(Trim(Mid(stato, 4, 2)))
                    GetStatoRT_RCH.IDStato = 4
                End If
            End If

            ' Esito depends on the second reply only; the first one has already been checked
            ' above.
            If RispostaRT <> "" Then
                GetStatoRT_RCH.Esito = ECRErrors.EsitoOK
            End If

        End If


Fine:
        If wasOpen = False Then
            If Registratore.Connessione = ConnectionType.Seriale Then
                Comm.Close()
            Else
                LanECR.Disconnect(True)
                LanECR.Close()
            End If
            Connected = False
        End If
Tronca:
        On Error GoTo 0

    End Function

    ''' <summary>
    ''' Voids an earlier document. It reads the printer's serial number and sends the void command
    ''' only when it equals MatricolaAnnullo, then sends "=C1"; Esito becomes EsitoOK only when both
    ''' commands return -1.
    ''' </summary>
    Public Function Annullo_RCH(ByRef Registratoreset As ECRStructure, ByVal MatricolaAnnullo As String, ByVal DataAnnullo As Date, ByVal Chiusura As Integer, ByVal nScontrino As Integer) As ErroriECRStru

        Registratore = Registratoreset
        ' Esito starts at NONEseguito, so every exit that records nothing else reports it.
        Annullo_RCH.Esito = ECRErrors.NONEseguito

        On Error Resume Next

        Dim wasOPen As Boolean
        Dim Stringa As String
        Dim Risposta As Short
        Dim RispostaRT As String
        Dim MatricolaCliente As String

        If Registratore.Connessione = ConnectionType.Seriale Then
            'COMPORTO SERIALE
            wasOPen = Comm.IsOpen
            If wasOPen = False Then
                With Comm
                    .PortName = Registratore.PortaSeriale
                    .WriteTimeout = 3000
                    .BaudRate = Registratore.BaudaRate
                    .Parity = Registratore.Parity
                    .DataBits = Registratore.DataBits
                    .Handshake = Registratore.HadShaking
                    .StopBits = Registratore.StopBits
                    .Open()
                End With
            End If
        Else
            'COMPORTO ETHERNET
            wasOPen = Connected
            If wasOPen = False Then
                If Registratore.IPAddress <> "" Then
                    Connected = False
                    LanECR = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    LanECR.ReceiveTimeout = 1000

                    Dim LastSendTime As Long
                    LastSendTime = TimeGet()
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Inizio collegamento")
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    'ATTENDO CHE SIA STABILITA LA CONNESSIONE
                    Do While (LastSendTime + 4000) Mod 86400000 > TimeGet
                        Application.DoEvents()
                        If LanECR.Connected Then
                            'RIESCO A COLLEGARMI
                            Connected = True
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") + " - Colelgamento effettuato")
                            Exit Do
                        End If
                    Loop

                    If Connected = False Then
                        'SCADUTO IL TEMPO PER CONNETTERMI
                        Annullo_RCH.Esito = ECRErrors.ECRNONinRete
                        GoTo Fine
                    End If
                Else
                    Annullo_RCH.Esito = ECRErrors.ECRNONinRete
                    GoTo Fine
                End If
            End If
        End If

        MatricolaCliente = ""

        Stringa = "<</?m"
        RispostaRT = Replace(InviaStringaRCH(Stringa, 0, True), Chr(3), "")
        If RispostaRT <> "" Then
            If InStr(RispostaRT, "Nm ") > 0 Then
                MatricolaCliente = Replace(Mid(RispostaRT, InStr(RispostaRT, "Nm ") + 3, 11), " ", "")
            End If

        End If

        ' A serial number that differs from MatricolaAnnullo sends nothing and leaves Esito at
        ' NONEseguito.
        If MatricolaCliente = MatricolaAnnullo Then

            ' For Chiusura 45 and nScontrino 12, the command is "=k/&" followed by the date as
            ' ddMMyy, then "/[45/]12".
            Stringa = "=" + "k/" + "&" + Format(DataAnnullo, "ddMMyy") + "/[" + CStr(Chiusura) + "/]" + CStr(nScontrino)
            Risposta = InviaStringaRCH(Stringa, 0)
            ' A refused void leaves Esito at 0 and skips "=C1".
            If Risposta <> -1 Then
                GoTo Fine
            End If
            Stringa = "=C1"
            Risposta = InviaStringaRCH(Stringa, 0)
            If Risposta = -1 Then
                Annullo_RCH.Esito = ECRErrors.EsitoOK
            End If
        End If

Fine:
        If wasOPen = False Then
            If Registratore.Connessione = ConnectionType.Seriale Then
                Comm.Close()
            Else
                LanECR.Disconnect(True)
                LanECR.Close()
            End If
            Connected = False
        End If
Tronca:
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' TipoFattura value that makes StampaSuECRRCH end the amount command with "]0"; any other
    ''' value gives "]1".
    ''' </summary>
    Enum TipoFatturaRT
        D00 = 0
    End Enum
End Module
