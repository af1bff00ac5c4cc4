' Drives a fiscal cash register over a serial port or a TCP socket using framed text commands. It
' prints receipts, non-fiscal text, display messages and reports, and runs status and void
' queries. The public functions that take an ECRStructure copy it into the module field
' Registratore, open a link, send one or more commands through InviaEpson, turn the reply codes
' into an ECRErrors value and close the link they opened in a labelled cleanup block. InviaEpson
' frames each command with a rolling counter and a checksum from CreaCHKSum, then waits for an
' ETX-terminated reply. Link state, the last reply text and the parsed options live in shared
' module fields, so one call must finish before another starts.
Imports System.Net.Sockets
Imports System.IO.Ports

Module EpsonMod
    ''' <summary>
    ''' The two 20-character display lines that VerificaStato builds before it sends them through
    ''' InviaDisplay.
    ''' </summary>
    Private StringaDisplay1, StringaDisplay2 As String
    ''' <summary>
    ''' Two-digit frame counter shared by InviaEpson and InviaDisplay. Each frame adds one, and
    ''' going past 99 resets it to 0, so consecutive frames carry ...98, 99, 00, 01.
    ''' </summary>
    Private Counter As Integer
    ''' <summary>
    ''' Set by ScontrinoEpsonFP once the status check passes. The next InviaEpson call that ends on
    ''' its success path waits an extra 100 ms and then clears it, so only the first command after
    ''' the check is slowed.
    ''' </summary>
    Private PrimaRiga As Boolean
    ''' <summary>
    ''' Filled by InviaEpson from replies to commands whose first four digits are 1051. It is the
    ''' nine digits that start six places after "1051", divided by 100, so "000001250" gives 12.5.
    ''' </summary>
    Private SubTotal As Double
    ''' <summary>
    ''' Raw text of the last reply. InviaEpson empties it at the start of every call, and callers
    ''' then search it for the echoed command code to cut out fields, so it must be read before the
    ''' next send.
    ''' </summary>
    Private StringaEco As String
    ''' <summary>
    ''' The single socket used for LAN registers. Each connect attempt replaces it, and InviaEpson
    ''' and InviaDisplay send on whatever it currently holds.
    ''' </summary>
    Private LanECR As Socket
    ''' <summary>
    ''' True while a LAN link opened by one of these functions is up. The functions that track
    ''' GiaAperto read it to reuse an open link and to leave that link open for the code that opened
    ''' it.
    ''' </summary>
    Private Connected As Boolean
    ''' <summary>
    ''' Set by VerificaStato when the second status digit is 1. ScontrinoEpsonFP then prints a
    ''' warning block after the receipt and clears it.
    ''' </summary>
    Private GDFE As Boolean
    ''' <summary>
    ''' Copy of the configuration passed to the last function that took an ECRStructure. InviaEpson
    ''' reads Options and Connessione from it, so it is assigned at the start of those functions
    ''' before anything is sent.
    ''' </summary>
    Private Registratore As ECRStructure
    ''' <summary>
    ''' One serial port object reused across calls. Most functions either close it first or check
    ''' IsOpen, because opening a port that is already open raises an error.
    ''' </summary>
    Private Comm As SerialPort = New SerialPort()

    ''' <summary>
    ''' Option fields filled from the semicolon-separated Options string, by position: fast print,
    ''' drawer, buffered printing, description width, per-item pause and reply timeout. Because they
    ''' are module fields, a slot left blank in a later Options string keeps the value set by an
    ''' earlier call.
    ''' </summary>
    Private OpzioniStampaVeloce As Integer = 0
    Private OpzioniStampabufferizzata As Integer = 0
    ''' <summary>
    ''' Milliseconds InviaEpson waits for a reply, added to the per-command extra wait. Option
    ''' parsing never sets it below 2000.
    ''' </summary>
    Private TimeoutScontrino As Integer = 2000
    ''' <summary>
    ''' Zero means the built-in widths, 32 for item lines and 38 for department lines. Any other
    ''' value becomes the width, raised to 18 if it is smaller.
    ''' </summary>
    Private LunghezzaDescrizione As Integer = 0
    ''' <summary>
    ''' Pause in milliseconds before each item row of a receipt. Zero turns the pause off.
    ''' </summary>
    Private AttesaScontrino As Integer = 0
    Private opzioniCassetto As Integer = 0

    ''' <summary>
    ''' Sends one command string supplied by the caller and returns the raw reply in Dati. Esito is
    ''' EsitoOK when InviaEpson returns -1 and NONEseguito otherwise. A port that will not open, or
    ''' a host that cannot be reached, jumps to the cleanup with the matching error and leaves Dati
    ''' unset.
    ''' </summary>
    Public Function ComandoLiberoEpson(ByRef Registratoreset As ECRStructure, ByVal ComandoLibero As String) As ErroriECRStru
        ' ***************************************************************************
        '
        ' Nome Funzione : ComandoLiberoEpson
        '
        ' Invio comando libero senza la gestione degli echo
        '
        ' Valori di ritorno : Codice di errore
        '                   > 0 : Errore
        '                   = 0 : Tutto OK
        '
        '
        '****************************************************************************
        ComandoLiberoEpson = New ErroriECRStru
        ' This must come first, because InviaEpson reads the link type and the Options string from
        ' this field.
        Registratore = Registratoreset

        ' Emptied here. InviaEpson copies each reply that reaches its normal path into it.
        StringaResult = ""

        Dim TimeOutQuery As Long
        Dim res As Integer

        ' Gestione degli Errori *
        On Error Resume Next

        '
        ' Apro la Porta Seriale
        '
        If Registratore.Connessione = ConnectionType.Seriale Then
            With Comm
                If .IsOpen Then
                    .Close()
                End If
                ' Gestione dell'errore nel caso la porta risulti occupata
                Err.Clear()
                ' The port was closed above, so the name and line settings can be changed. A
                ' SerialPort raises an error if its name is changed while it is open.
                .PortName = Registratore.PortaSeriale
                .WriteTimeout = 3000
                .BaudRate = Registratore.BaudaRate
                .Parity = Registratore.Parity
                .DataBits = Registratore.DataBits
                .Handshake = Registratore.HadShaking
                .StopBits = Registratore.StopBits

                ' Err is cleared again so that an error raised by one of the property setters
                ' above is not taken for an Open failure. Only the Err.Number left by Open is
                ' tested below.
                Err.Clear()
                .Open()
                res = Err.Number
                If res <> 0 Then
                    ' Err.Number 5, PortOccupata, becomes PortaGiaAperta. Every other number, 57
                    ' included, becomes PortaNONValida.
                    Select Case res
                        Case ErrorCode.PortOccupata
                            ComandoLiberoEpson.Esito = ECRErrors.PortaGiaAperta
                        Case ErrorCode.PortaInesistente
                            ComandoLiberoEpson.Esito = ECRErrors.PortaNONValida
                        Case Else
                            ComandoLiberoEpson.Esito = ECRErrors.PortaNONValida
                    End Select
                    GoTo ComandoLiberoEpson_Error
                End If
                On Error GoTo 0
            End With
        Else
            ' Up to five attempts, each starting with a ping of 500. A failed ping waits 1000. A
            ' failed connect closes the socket and waits 2000. The fifth failure ends with
            ' ECRNONinRete.
            Dim counterConnessione As Short = 0
            Do
                If Registratore.IPAddress <> "" Then
                    If MyPing(Registratore.IPAddress, 500) = True Then
                        Connected = False
                        ' A new socket is created for each attempt. The previous one was
                        ' disconnected and closed below before the retry.
                        LanECR = New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                        LanECR.ReceiveTimeout = 1000
                        TimeOutQuery = TimeGet()
                        ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Inizio collegamento " & Registratore.IPAddress & ":" & Registratore.SocketPort)
                        LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                        ' Polls for up to 4000 ms after BeginConnect, calling DoEvents on each
                        ' pass. The deadline is reduced modulo 86400000, the number of
                        ' milliseconds in a day.
                        Do While (TimeOutQuery + 4000) Mod 86400000 > TimeGet()
                            Application.DoEvents()
                            If LanECR.Connected Then
                                Connected = True
                                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Collegamento effettuato " & Registratore.IPAddress & ":" & Registratore.SocketPort)
                                Exit Do
                            End If
                        Loop
                        If Connected = False Then
                            If counterConnessione < 4 Then
                                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile ritenta connessione")
                                LanECR.Disconnect(True)
                                LanECR.Close()
                                Aspetta(2000)
                                counterConnessione += 1
                                Continue Do
                            Else
                                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile exit connessione")
                                res = ErrorCode.ServerNonTrovato
                                ComandoLiberoEpson.Esito = ECRErrors.ECRNONinRete
                                GoTo ComandoLiberoEpson_Error
                            End If
                        End If
                        ' Gestione degli Errori *
                        On Error GoTo 0
                        ' A successful connect jumps to connect and then to connectionOK2, which
                        ' passes over the failure block after the loop.
                        GoTo connect
                    Else
                        If counterConnessione < 4 Then
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile ritenta connessione")
                            Aspetta(1000)
                            counterConnessione += 1
                        Else
                            Exit Do
                        End If
                    End If

                Else
                    ' An empty IPAddress skips connecting altogether. The command is then sent on
                    ' whatever socket LanECR already holds.
                    GoTo connectionOK
                End If
            Loop
            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile exit connessione")
            res = ErrorCode.ServerNonTrovato
            ComandoLiberoEpson.Esito = ECRErrors.ECRNONinRete
            GoTo ComandoLiberoEpson_Error
connect:
            GoTo connectionOK2

connectionOK:

            Application.DoEvents()

connectionOK2:
        End If

        ' The command is passed as given. InviaEpson adds the counter, the "E" marker, the
        ' checksum and the framing bytes.
        res = InviaEpson(ComandoLibero, False)


        ' Only -1 counts as success; 22, 0 and 99 all give NONEseguito. The raw reply is returned
        ' in both cases so the caller can inspect it.
        If res = -1 Then
            ComandoLiberoEpson.Esito = ECRErrors.EsitoOK
            ComandoLiberoEpson.Dati = StringaEco
        Else
            ComandoLiberoEpson.Esito = ECRErrors.NONEseguito
            ComandoLiberoEpson.Dati = StringaEco
        End If

' The success path and the jumps above all end here, so the link is released before returning.
ComandoLiberoEpson_Error:
        ' Disabilito la gestione degli errori
        On Error Resume Next
        '
        ' Chiudo la Porta di comunicazione
        '
        If Registratore.Connessione = ConnectionType.Seriale Then
            Comm.Close()
        Else
            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Disconnect stampante")
            ' Disconnect is called even after a connect that never completed. On Error Resume Next
            ' above absorbs any error it raises.
            LanECR.Disconnect(True)
            LanECR.Close()
        End If
        Connected = False
        ' Disabilito la gestione degli errori
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Prints a complete fiscal receipt from the ContoStampa rows. It connects and checks printer
    ''' status. On RT registers it then reads the serial, document and closure numbers. It may open
    ''' the drawer and write a refund header, sends one or more commands per row, and finishes with
    ''' the payment. Esito is EsitoOK only if every checked command succeeds. Otherwise Matricola,
    ''' Chiusura and nDocumento are cleared before returning.
    ''' </summary>
    Public Function ScontrinoEpsonFP(ByRef Registratoreset As ECRStructure, ByVal Tipo As Short, ByRef ContoStampa() As ContoStru, ByVal QtaEsplicita As Boolean, ByVal ApriCassetto As Boolean, ByVal TipoCassa As Short, ByVal Appendice As String, ByVal ClienteCorrenteDoc As ClienteStru, ByVal Barcode As String, ByVal LotteryCode As String) As ErroriECRStru
        ' ***************************************************************************
        '
        ' Nome Funzione : ScontrinoEpsonFP
        '
        ' Stampa su Registratore Epson FP
        '
        ' Parametri di ingresso :
        '       ContoStampa         Matrice contenente le informazioni per la stampa
        '
        ' Valori di ritorno : Codice di errore
        '                   > 0 : Errore
        '                   = 0 : Tutto OK
        '
        '
        '****************************************************************************
        Dim ProgressivoPagamento As Short
        ScontrinoEpsonFP = New ErroriECRStru
        Registratore = Registratoreset

        Dim StringaParlante, StringaCassa As String
        Dim RepartoDefault As Short
        Dim TopRecord As Integer
        Dim i As Short
        Dim TimeOutQuery As Long
        Dim res As Integer

        ' Upper bound of the row array. The loop below can also stop earlier, at a Nothing row or
        ' a row whose Tipo is 0.
        TopRecord = UBound(ContoStampa)

        ' Gestione degli Errori *
        On Error Resume Next

        '
        '
        ' Leggo le opzioni specificate nell'ellisse
        ' relativamente alla stampa atraverso stringa
        ' bufferizzata oppure no nel driver, il tempo di attesa
        ' a fine scontrino
        '
        ' Same positional parsing as in InviaEpson, done here so LunghezzaDescrizione and
        ' AttesaScontrino are current before the rows are built.
        If Registratore.Options <> "" Then
            ' Example: the Options string "1;0;2;24;100;3000" gives fast print 1, drawer 0,
            ' buffered mode 2, description width 24, item pause 100 ms and reply timeout 3000 ms.
            ' A value of "1200" in the last slot would be raised to 2000.
            Dim arr As String() = Registratore.Options.Split(New Char() {";"})

            If arr(0) <> "" Then
                Select Case arr(0)
                    Case "0"
                        OpzioniStampaVeloce = 0
                    Case "1"
                        OpzioniStampaVeloce = 1
                End Select
            End If
            If arr.Length > 1 Then
                If arr(1) <> "" Then
                    Select Case arr(1)
                        Case "0"
                            opzioniCassetto = 0
                        Case "1"
                            opzioniCassetto = 1
                    End Select
                End If
            End If
            If arr.Length > 2 Then
                If arr(2) <> "" Then
                    Select Case arr(2)
                        Case "0"
                            OpzioniStampabufferizzata = 0
                        Case "1"
                            OpzioniStampabufferizzata = 1
                        Case "2"
                            OpzioniStampabufferizzata = 2
                        Case Else

                    End Select
                End If
            End If
            If arr.Length > 3 Then
                If arr(3) <> "" Then
                    Select Case arr(3)
                        Case "0"
                            LunghezzaDescrizione = 0
                        Case Else
                            ' A non-numeric entry makes Int32.Parse throw. Under On Error Resume
                            ' Next the assignment is skipped and the value from an earlier call
                            ' stays.
                            LunghezzaDescrizione = Int32.Parse(arr(3))
                    End Select
                End If
            End If
            If arr.Length > 4 Then
                If arr(4) <> "" Then
                    Select Case arr(4)
                        Case "0"
                            AttesaScontrino = 0
                        Case Else
                            AttesaScontrino = Int32.Parse(arr(4))
                    End Select
                End If
            End If
            If arr.Length > 5 Then
                If arr(5) <> "" Then
                    Select Case arr(5)
                        Case "0"
                            TimeoutScontrino = 2000
                        Case Else
                            ' Values below 2000 become 2000, so this slot can only make the reply
                            ' wait longer.
                            If Int32.Parse(arr(5)) < 2000 Then
                                TimeoutScontrino = 2000
                            Else
                                TimeoutScontrino = Int32.Parse(arr(5))
                            End If
                    End Select
                End If
            End If
        End If

        If OpzioniStampabufferizzata = 1 Then
        ElseIf OpzioniStampabufferizzata = 2 Then
        End If
        If OpzioniStampaVeloce = 1 Then
        Else

        End If


        If opzioniCassetto = 0 Then
        End If
        '
        ' Apro la Porta Seriale
        '
        If Registratore.Connessione = ConnectionType.Seriale Then
            With Comm
                If .IsOpen Then
                    .Close()
                End If
                ' Gestione dell'errore nel caso la porta risulti occupata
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
                res = Err.Number
                If res <> 0 Then
                    Select Case res
                        Case ErrorCode.PortOccupata
                            ScontrinoEpsonFP.Esito = ECRErrors.PortaGiaAperta
                        Case ErrorCode.PortaInesistente
                            ScontrinoEpsonFP.Esito = ECRErrors.PortaNONValida
                        Case Else
                            ScontrinoEpsonFP.Esito = ECRErrors.PortaNONValida
                    End Select
                    GoTo ScontrinoEpsonFP_Error
                End If
                ' Once the port is open, the error mode changes from Resume Next to the Errore
                ' handler. A failing send then ends the receipt at the cleanup instead of letting
                ' the later rows go out.
                On Error GoTo Errore
            End With
        Else
            ' The same ping and five-attempt connect loop as in ComandoLiberoEpson. When it gives
            ' up it ends at ScontrinoEpsonFP_Error with ECRNONinRete.
            Dim counterConnessione As Short = 0
            Do
                If Registratore.IPAddress <> "" Then
                    If MyPing(Registratore.IPAddress, 500) = True Then
                        Connected = False
                        LanECR = New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                        LanECR.ReceiveTimeout = 1000
                        TimeOutQuery = TimeGet()
                        ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Inizio collegamento " & Registratore.IPAddress & ":" & Registratore.SocketPort)
                        LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                        Do While (TimeOutQuery + 4000) Mod 86400000 > TimeGet()
                            Application.DoEvents()
                            If LanECR.Connected Then
                                Connected = True
                                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Collegamento effettuato " & Registratore.IPAddress & ":" & Registratore.SocketPort)
                                Exit Do
                            End If
                        Loop
                        If Connected = False Then
                            If counterConnessione < 4 Then
                                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile ritenta connessione")
                                LanECR.Disconnect(True)
                                LanECR.Close()
                                Aspetta(2000)
                                counterConnessione += 1
                                Continue Do
                            Else
                                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile exit connessione")
                                res = ErrorCode.ServerNonTrovato
                                ScontrinoEpsonFP.Esito = ECRErrors.ECRNONinRete
                                GoTo ScontrinoEpsonFP_Error
                            End If
                        End If
                        ' Gestione degli Errori *
                        On Error GoTo Errore
                        GoTo connect
                    Else
                        If counterConnessione < 4 Then
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile ritenta connessione")
                            Aspetta(1000)
                            counterConnessione += 1
                        Else
                            Exit Do
                        End If
                    End If

                Else
                    ' An empty IPAddress skips the connect and goes on to the status check using
                    ' the socket LanECR already holds.
                    GoTo connectionOK
                End If
            Loop
            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile exit connessione")
            res = ErrorCode.ServerNonTrovato
            ScontrinoEpsonFP.Esito = ECRErrors.ECRNONinRete
            GoTo ScontrinoEpsonFP_Error
connect:
            GoTo connectionOK2
connectionOK:
            Application.DoEvents()
connectionOK2:
        End If

        ' VerificaStato returns -1 when printing may go ahead. A no-answer result of 99 and a
        ' blocking result of 0 both reach Case Else and give StampanteInErrore.
        res = VerificaStato()
        Select Case res
            Case VerificaEpson.StampanteOK
                ' Makes the next successful InviaEpson exchange wait an extra 100 ms.
                PrimaRiga = True
            Case VerificaEpson.CoperchioAperto
                ScontrinoEpsonFP.Esito = ECRErrors.StampanteAperta
                GoTo ScontrinoEpsonFP_Error
            Case VerificaEpson.MancaCarta
                ScontrinoEpsonFP.Esito = ECRErrors.MancaCarta
                GoTo ScontrinoEpsonFP_Error
            Case Else
                ScontrinoEpsonFP.Esito = ECRErrors.StampanteInErrore
                GoTo ScontrinoEpsonFP_Error
        End Select

        ' Sent before any receipt data, and its result is not checked.
        StringaCassa = "4014290"
        res = InviaEpson(StringaCassa, False)


        ' An RT register needs three identifiers read before the receipt. For each query, 22
        ' becomes ECR_ErroreFunzioneNonAbilitata and any other failure becomes StampanteOccupata.
        If Registratore.RT = 1 Then
            Dim statoLocale As String = ""
            StringaCassa = "113801"
            res = InviaEpson(StringaCassa, False)
            If res = 22 Then
                ScontrinoEpsonFP.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
                GoTo ScontrinoEpsonFP_Error
            ElseIf res <> -1 Then
                ScontrinoEpsonFP.Esito = ECRErrors.StampanteOccupata
                GoTo ScontrinoEpsonFP_Error
            End If
            ' Keeps only the text after the "113801" echo, so position 1 is the first field of the
            ' answer.
            StringaEco = Mid(StringaEco, InStr(StringaEco, "113801") + 6)
            statoLocale = Mid(StringaEco, 1, 1) '0 locale, 1 centrale
            StringaCassa = "321701"
            res = InviaEpson(StringaCassa, False)
            If res = 22 Then
                If _Log Then
                    ScriviLOG(Now & " - Errore 22")
                End If
                ScontrinoEpsonFP.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
                GoTo ScontrinoEpsonFP_Error
            ElseIf res <> -1 Then
                If _Log Then
                    ScriviLOG(Now & " - Errore " & res)
                End If
                ScontrinoEpsonFP.Esito = ECRErrors.StampanteOccupata
                GoTo ScontrinoEpsonFP_Error
            End If
            ' Takes the ten characters that follow the "321701" echo.
            Dim risp2 As String = Mid(StringaEco, InStr(StringaEco, "321701") + 6, 10)

            '1. se statoLocale = "0" allora la matricola è quella fiscale altrimenti ultimo carattere mette il carattere per la matricola 

            If statoLocale <> "" Then 'la matricola va presa quella con la E dopo
                ' Reorders those ten characters. With risp2 "ABCDEFGHIJ" and statoLocale "0", the
                ' result is "IJ0GHABCDEF": the last two characters, the state character,
                ' characters 7 and 8, then characters 1 to 6.
                ScontrinoEpsonFP.Matricola = MyRight(risp2, 2) & statoLocale & Mid(risp2, 7, 2) & Mid(risp2, 1, 6)
            Else 'statoLocale = "" la matricola è quella centrale
                ' Reached only when nothing followed the "113801" echo, so statoLocale is empty.
                ' The state letter is then chosen from a two-letter marker inside risp2. If no
                ' marker matches, the letter stays empty.
                Dim statoCentrale As String = ""
                If InStr(risp2, "EA") > 0 Then
                    statoCentrale = "S"
                ElseIf InStr(risp2, "EB") > 0 Or InStr(risp2, "EC") > 0 Then
                    statoCentrale = "I"
                ElseIf InStr(risp2, "EX") > 0 Or InStr(risp2, "EY") > 0 Then
                    statoCentrale = "M"
                End If
                ScontrinoEpsonFP.Matricola = MyRight(risp2, 2) & statoCentrale & Mid(risp2, 7, 2) & Mid(risp2, 1, 6)
            End If

            StringaCassa = "107001"
            res = InviaEpson(StringaCassa, False)
            If res = 22 Then
                ScontrinoEpsonFP.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
                GoTo ScontrinoEpsonFP_Error
            ElseIf res <> -1 Then
                ScontrinoEpsonFP.Esito = ECRErrors.StampanteOccupata
                GoTo ScontrinoEpsonFP_Error
            End If
            ' Val of the four characters after the echo, so "0042" gives 42.
            ScontrinoEpsonFP.nDocumento = Val(Mid(StringaEco, InStr(StringaEco, "107001") + 6, 4))


            StringaCassa = "205201"
            res = InviaEpson(StringaCassa, False)
            If res = 22 Then
                ScontrinoEpsonFP.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
                GoTo ScontrinoEpsonFP_Error
            ElseIf res <> -1 Then
                ScontrinoEpsonFP.Esito = ECRErrors.StampanteOccupata
                GoTo ScontrinoEpsonFP_Error
            End If
            ' Searches for "2052" rather than the full echo and reads four characters 18 places
            ' past it. The value returned is that number plus one, so "0153" gives 154.
            ScontrinoEpsonFP.Chiusura = Val(Mid(StringaEco, InStr(StringaEco, "2052") + 18, 4)) + 1

        End If
        '
        ' Poichè il comando di apertura cassetto non funziona correttamente (!!!),
        ' provvedo all'apertura con l'inserimento di un sottoconto con ST = "-----"
        '
        If ApriCassetto Then
            ' ApriCassettoEpsonFP finds the link already open (GiaAperto), so it sends on it and
            ' leaves it open for the rest of the receipt.
            ApriCassettoEpsonFP(Registratore)
        End If
        ' ResoRT and the ResoRT_ values come from shared state, not from the parameters. When
        ' ResoRT is set, the receipt opens with a refund reference, and item and payment rows use
        ' the refund layouts below.
        If ResoRT Then
            ' Field order: serial, date as ddMMyyyy, receipt number padded to four digits, then
            ' closure padded to four digits.
            StringaCassa = "92051" + ResoRT_Matricola + Format(ResoRT_Data, "ddMMyyyy") & _
                MyRight("0000" & ResoRT_nScontrino, 4) & _
                MyRight("0000" & ResoRT_Chiusura, 4)
            res = InviaEpson(StringaCassa, False)
            ' For a command starting 9205, InviaEpson returns -1 only when the status character is
            ' 0, 1, 5 or 6. Any other character jumps to the cleanup.
            If res <> -1 Then GoTo ScontrinoEpsonFP_Error

            StringaCassa = "10780110101      DOCUMENTO DI RESO"
            Application.DoEvents()
            res = InviaEpson(StringaCassa, False)
            If res <> -1 Then GoTo ScontrinoEpsonFP_Error

            StringaCassa = "10780140101REFUND " & MyRight("0000" & ResoRT_Chiusura, 4) & " " & MyRight("0000" & ResoRT_nScontrino, 4) & " " & Format(ResoRT_Data, "ddMMyyyy") & " " & ResoRT_Matricola
            res = InviaEpson(StringaCassa, False)
            ' The result of the REFUND text line is not checked. Esito is set to EsitoOK here, and
            ' any later failure overwrites it.
            ScontrinoEpsonFP.Esito = ECRErrors.EsitoOK
        End If

        ' Apro lo scontrino
        StringaCassa = "10780130001"
        ' Its result is not checked. The row commands that follow do check theirs.
        res = InviaEpson(StringaCassa, False)


        Dim W_Desc As String = ""
        ' Default width of item descriptions. Each row recomputes it from LunghezzaDescrizione.
        Dim W_LenDesc As Short = 32
        ' Becomes True at the first ContoEsplicito row. It stops the appendix and lottery code
        ' from going out twice and skips the zero cash payment after the loop.
        Dim ChiusuraEsplicita As Boolean = False
        ' True from a PrimoSconto row until the next item, department, payment or explicit-payment
        ' row. While it is True, discounts and surcharges apply to the subtotal instead of a
        ' department.
        Dim PrimoScontoMaggIt As Boolean = False
        For i = 0 To TopRecord
            If IsNothing(ContoStampa(i)) Then Exit For

            If ContoStampa(i).Tipo = 0 Then Exit For

            ' Replace starts at position 1 and changes every "TOTALE", turning it into "T0TALE"
            ' with a digit zero, so "SUBTOTALE" becomes "SUBT0TALE".
            W_Desc = Trim(Replace(UCase(ContoStampa(i).Descrizione), "TOTALE", "T0TALE", 1))
            W_Desc = PulisciStr(W_Desc)
            If LunghezzaDescrizione <> 0 Then
                W_LenDesc = LunghezzaDescrizione
                ' Example: a width option of 10 gives 18, 24 gives 24, and 0 gives 32.
                If W_LenDesc < 18 Then W_LenDesc = 18
            Else
                W_LenDesc = 32
            End If

            RepartoDefault = ContoStampa(i).RepartoCassa
            ' Department numbers below 1 are sent as 1.
            If RepartoDefault < 1 Then RepartoDefault = 1
            Select Case ContoStampa(i).Tipo

                Case TipoDett.Item
                    ' The pause runs before each item line is built, so a receipt with five items
                    ' and an option of 100 spends at least 500 ms in these waits.
                    If AttesaScontrino > 0 Then
                        Console.WriteLine("START " & Format(Now, "dd/MM/yyyy HH:mm:ss.fff"))
                        Aspetta(AttesaScontrino)
                        Console.WriteLine("STOP " & Format(Now, "dd/MM/yyyy HH:mm:ss.fff"))
                    End If
                    ' Refund item layout: "108101", the description padded or cut to W_LenDesc,
                    ' quantity times 1000 in seven digits, price in cents in nine digits, a
                    ' two-digit department and "1". Quantity 2, price 1.5 and department 3 give
                    ' "0002000", "000000150", "03" and "1".
                    If ResoRT Then
                        StringaParlante = Left(W_Desc & Space(W_LenDesc), W_LenDesc)
                        StringaCassa = UCase(StringaParlante)

                        StringaCassa = StringaCassa & Right("0000000" & Format(ContoStampa(i).Quantita * 1000, "0"), 7)
                        ' The price is first rounded to two decimals as text, then multiplied by
                        ' 100 and formatted with no decimals, which gives whole cents.
                        StringaCassa = StringaCassa & Right("000000000" & Format(Format(ContoStampa(i).Prezzo, "0.00") * 100, "0"), 9)
                        StringaCassa = StringaCassa & Right("00" & Format(RepartoDefault, "0"), 2) & "1"

                        StringaCassa = "108101" & StringaCassa
                        res = InviaEpson(StringaCassa, False)
                        If res = 22 Then
                            ScontrinoEpsonFP.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
                            GoTo ScontrinoEpsonFP_Error
                        ElseIf res <> -1 Then
                            ScontrinoEpsonFP.Esito = ECRErrors.StampanteInErrore
                            GoTo ScontrinoEpsonFP_Error
                        End If
                    Else


                        PrimoScontoMaggIt = False
                        ' Without an explicit quantity, the line always sends quantity 1
                        ' ("0001000") and the row total Importo, and shows any other quantity in
                        ' the text. Quantity 3, Importo 4.5 and description PANE give "3 X PANE"
                        ' padded, "0001000" and "000000450".
                        If Not QtaEsplicita Then
                            If ContoStampa(i).Quantita = 1 Then
                                StringaParlante = Left(W_Desc & Space(W_LenDesc), W_LenDesc)
                            Else
                                StringaParlante = Left(CStr(ContoStampa(i).Quantita) & " X " & W_Desc & Space(W_LenDesc), W_LenDesc)
                            End If
                            StringaCassa = UCase(StringaParlante) & "0001000"
                            StringaCassa = StringaCassa & Right("000000000" & Format(ContoStampa(i).Importo * 100, "0"), 9)

                        Else

                            ' With an explicit quantity, the register receives quantity times 1000
                            ' and the unit price, the same layout as the refund item.
                            StringaParlante = Left(W_Desc & Space(W_LenDesc), W_LenDesc)
                            StringaCassa = UCase(StringaParlante)

                            StringaCassa = StringaCassa & Right("0000000" & Format(ContoStampa(i).Quantita * 1000, "0"), 7)
                            StringaCassa = StringaCassa & Right("000000000" & Format(Format(ContoStampa(i).Prezzo, "0.00") * 100, "0"), 9)


                        End If
                        StringaCassa = StringaCassa & Right("00" & Format(RepartoDefault, "0"), 2)


                        ' The "108001" prefix and the trailing "1" wrap the fields built above.
                        StringaCassa = "108001" & StringaCassa & "1"
                        ' A row with NoIva 2 skips the sale line completely. Only the "109001"
                        ' line below is sent for it.
                        If ContoStampa(i).NoIva <> 2 Then
                            res = InviaEpson(StringaCassa, False)
                            If res = 22 Then
                                ScontrinoEpsonFP.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
                                GoTo ScontrinoEpsonFP_Error
                            ElseIf res <> -1 Then
                                ScontrinoEpsonFP.Esito = ECRErrors.StampanteInErrore
                                GoTo ScontrinoEpsonFP_Error
                            End If
                        End If

                        ' NoIva chooses what follows the sale line. 3 sends a "109001" line with
                        ' the price twice and code "02". 2 sends one with the price once and "00".
                        ' 1 sends one with the price once and "01". Any other value sends nothing
                        ' more.
                        If ContoStampa(i).NoIva = 3 Then  ' esente assoggettabile
                            StringaCassa = "109001" & Left(W_Desc & Space(W_LenDesc), W_LenDesc)
                            StringaCassa = StringaCassa & Right("000000000" & Format(Format(ContoStampa(i).Prezzo, "0.00") * 100, "0"), 9)
                            StringaCassa = StringaCassa & Right("000000000" & Format(Format(ContoStampa(i).Prezzo, "0.00") * 100, "0"), 9)
                            StringaCassa = StringaCassa & "02"
                            StringaCassa = StringaCassa & Right("00" & Format(RepartoDefault, "0"), 2)
                            StringaCassa = StringaCassa & "1"
                            res = InviaEpson(StringaCassa, False)
                            If res = 22 Then
                                ScontrinoEpsonFP.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
                                GoTo ScontrinoEpsonFP_Error
                            ElseIf res <> -1 Then
                                ScontrinoEpsonFP.Esito = ECRErrors.StampanteInErrore
                                GoTo ScontrinoEpsonFP_Error
                            End If
                        Else
                            If ContoStampa(i).NoIva = 2 Then  ' SOLO ESENTE
                                StringaCassa = "109001" & Left(W_Desc & Space(W_LenDesc), W_LenDesc)
                                StringaCassa = StringaCassa & Right("000000000" & Format(Format(ContoStampa(i).Prezzo, "0.00") * 100, "0"), 9)
                                StringaCassa = StringaCassa & "00"
                                StringaCassa = StringaCassa & Right("00" & Format(RepartoDefault, "0"), 2)
                                StringaCassa = StringaCassa & "1"
                                res = InviaEpson(StringaCassa, False)
                                If res = 22 Then
                                    ScontrinoEpsonFP.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
                                    GoTo ScontrinoEpsonFP_Error
                                ElseIf res <> -1 Then
                                    ScontrinoEpsonFP.Esito = ECRErrors.StampanteInErrore
                                    GoTo ScontrinoEpsonFP_Error
                                End If
                            End If
                            If ContoStampa(i).NoIva = 1 Then  'solo imponibile
                                StringaCassa = "109001" & Left(W_Desc & Space(W_LenDesc), W_LenDesc)
                                StringaCassa = StringaCassa & Right("000000000" & Format(Format(ContoStampa(i).Prezzo, "0.00") * 100, "0"), 9)
                                StringaCassa = StringaCassa & "01"
                                StringaCassa = StringaCassa & Right("00" & Format(RepartoDefault, "0"), 2)
                                StringaCassa = StringaCassa & "1"
                                res = InviaEpson(StringaCassa, False)
                                If res = 22 Then
                                    ScontrinoEpsonFP.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
                                    GoTo ScontrinoEpsonFP_Error
                                ElseIf res <> -1 Then
                                    ScontrinoEpsonFP.Esito = ECRErrors.StampanteInErrore
                                    GoTo ScontrinoEpsonFP_Error
                                End If
                            End If


                        End If

                    End If

                Case TipoDett.Reparto

                    PrimoScontoMaggIt = False
                    ' A department heading is "106601" followed by the description cut, but not
                    ' padded, to 38 characters by default, or to the width option with a minimum
                    ' of 18.
                    If LunghezzaDescrizione <> 0 Then
                        W_LenDesc = LunghezzaDescrizione
                        If W_LenDesc < 18 Then W_LenDesc = 18
                    Else
                        W_LenDesc = 38
                    End If
                    StringaCassa = Left(W_Desc, W_LenDesc)
                    StringaCassa = "106601" & StringaCassa
                    res = InviaEpson(StringaCassa, False)
                    If res = 22 Then
                        ScontrinoEpsonFP.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
                        GoTo ScontrinoEpsonFP_Error
                    ElseIf res <> -1 Then
                        ScontrinoEpsonFP.Esito = ECRErrors.StampanteInErrore
                        GoTo ScontrinoEpsonFP_Error
                    End If

                Case TipoDett.PrimoSconto

                    ' Sends nothing itself. It only switches the following discount or surcharge
                    ' rows to the subtotal form.
                    PrimoScontoMaggIt = True

                Case TipoDett.Sconto

                    ' Layout: "108301", a 25-character label, the amount in cents as nine digits,
                    ' then a tail. The subtotal form ends "1001". The department form ends "0",
                    ' the two-digit department and "1", so Importo 2 on department 4 gives
                    ' "000000200", "0", "04", "1".
                    If PrimoScontoMaggIt Then
                        StringaCassa = "108301" & Left("ABBUONI" & Space(25), 25) & Right("000000000" & Format(ContoStampa(i).Importo * 100, "0"), 9) & "1001"
                    Else
                        If RepartoDefault < 1 Then RepartoDefault = 1
                        StringaCassa = "108301" & Left("ABBUONO" & Space(25), 25) & Right("000000000" & Format(ContoStampa(i).Importo * 100, "0"), 9) & "0" & _
                        Right("00" & RepartoDefault, 2) & "1"
                    End If
                    res = InviaEpson(StringaCassa, False)
                    If res = 22 Then
                        ScontrinoEpsonFP.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
                        GoTo ScontrinoEpsonFP_Error
                    ElseIf res <> -1 Then
                        ScontrinoEpsonFP.Esito = ECRErrors.StampanteInErrore
                        GoTo ScontrinoEpsonFP_Error
                    End If

                Case TipoDett.SecondoSconto

                    ' Same two layouts as Sconto, with the labels SCONTI and SCONTO.
                    If PrimoScontoMaggIt Then
                        StringaCassa = "108301" & Left("SCONTI" & Space(25), 25) & Right("000000000" & Format(ContoStampa(i).Importo * 100, "0"), 9) & "1001"
                    Else
                        If RepartoDefault < 1 Then RepartoDefault = 1
                        StringaCassa = "108301" & Left("SCONTO" & Space(25), 25) & Right("000000000" & Format(ContoStampa(i).Importo * 100, "0"), 9) & "0" & _
                        Right("00" & RepartoDefault, 2) & "1"
                    End If
                    res = InviaEpson(StringaCassa, False)
                    If res = 22 Then
                        ScontrinoEpsonFP.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
                        GoTo ScontrinoEpsonFP_Error
                    ElseIf res <> -1 Then
                        ScontrinoEpsonFP.Esito = ECRErrors.StampanteInErrore
                        GoTo ScontrinoEpsonFP_Error
                    End If

                Case TipoDett.Maggiorazione
                    ' Surcharges end with "6001" in the subtotal form and put "5" before the
                    ' department in the department form. Discounts use "1001" and "0" in those
                    ' places.
                    If PrimoScontoMaggIt Then
                        StringaCassa = "108301" & Left("MAGGIORAZIONI" & Space(25), 25) & Right("000000000" & Format(ContoStampa(i).Importo * 100, "0"), 9) & "6001"
                    Else
                        If RepartoDefault < 1 Then RepartoDefault = 1
                        StringaCassa = "108301" & Left("MAGGIORAZIONE" & Space(25), 25) & Right("000000000" & Format(ContoStampa(i).Importo * 100, "0"), 9) & "5" & _
                        Right("00" & RepartoDefault, 2) & "1"
                    End If
                    res = InviaEpson(StringaCassa, False)
                    If res = 22 Then
                        ScontrinoEpsonFP.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
                        GoTo ScontrinoEpsonFP_Error
                    ElseIf res <> -1 Then
                        ScontrinoEpsonFP.Esito = ECRErrors.StampanteInErrore
                        GoTo ScontrinoEpsonFP_Error
                    End If

                ' Comment, barcode, fixed open payment and customer rows send nothing here.
                Case TipoDett.Commento1, TipoDett.Commento2  ' Commento
                    ' Vedo se è un BARCODE
                Case TipoDett.AcquisizioneBarcode

                Case TipoDett.Pagamento
                    PrimoScontoMaggIt = False
                    W_Desc = UCase(W_Desc)
                    ' Only a description of exactly 11 characters (sent after "106001") or exactly
                    ' 16 characters (sent after "106101") goes to the register, unchanged. Any
                    ' other length, or an empty one, sends nothing.
                    If ContoStampa(i).Descrizione <> "" Then
                        If Len(ContoStampa(i).Descrizione) = 11 Then
                            StringaCassa = ContoStampa(i).Descrizione
                            StringaCassa = "106001" & StringaCassa
                            res = InviaEpson(StringaCassa, False)
                            If res = 22 Then
                                ScontrinoEpsonFP.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
                                GoTo ScontrinoEpsonFP_Error
                            ElseIf res <> -1 Then
                                ScontrinoEpsonFP.Esito = ECRErrors.StampanteInErrore
                                GoTo ScontrinoEpsonFP_Error
                            End If
                        ElseIf Len(ContoStampa(i).Descrizione) = 16 Then
                            StringaCassa = ContoStampa(i).Descrizione
                            StringaCassa = "106101" & StringaCassa
                            res = InviaEpson(StringaCassa, False)
                            If res = 22 Then
                                ScontrinoEpsonFP.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
                                GoTo ScontrinoEpsonFP_Error
                            ElseIf res <> -1 Then
                                ScontrinoEpsonFP.Esito = ECRErrors.StampanteInErrore
                                GoTo ScontrinoEpsonFP_Error
                            End If
                        End If
                    End If

                Case TipoDett.ContoEsplicito

                    ' A refund payment always uses the cash tail "0001", and CONTANTI when the
                    ' description is empty, whatever the row's RepartoCassa holds.
                    If ResoRT Then
                        ChiusuraEsplicita = True
                        Dim W_DescPagamento As String = UCase(ContoStampa(i).Descrizione)
                        Dim WRepartoPag As Short = ContoStampa(i).RepartoCassa
                        If W_DescPagamento = "" Then
                            W_DescPagamento = "CONTANTI"
                        End If
                        StringaCassa = Left(W_DescPagamento & Space(25), 25)
                        StringaCassa = StringaCassa & Right("000000000" & Format(ContoStampa(i).Importo * 100, "0"), 9)
                        StringaCassa = "108401" & StringaCassa & "0001"
                        res = InviaEpson(StringaCassa, False)
                        If res = 22 Then
                            ScontrinoEpsonFP.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
                            GoTo ScontrinoEpsonFP_Error
                        ElseIf res <> -1 Then
                            ScontrinoEpsonFP.Esito = ECRErrors.StampanteInErrore
                            GoTo ScontrinoEpsonFP_Error
                        End If
                    Else
                        PrimoScontoMaggIt = False
                        ' The appendix, barcode and lottery code go out only before the first
                        ' explicit payment. A second payment row skips them and just adds another
                        ' payment line.
                        If ChiusuraEsplicita = False Then

                            If Appendice <> "" Or Barcode <> "" Then
                                res = StampaAppendiceEpsonFP(Appendice, Barcode)
                                If res = 22 Then
                                    ScontrinoEpsonFP.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
                                    GoTo ScontrinoEpsonFP_Error
                                ElseIf res <> -1 Then
                                    ScontrinoEpsonFP.Esito = ECRErrors.StampanteInErrore
                                    GoTo ScontrinoEpsonFP_Error
                                End If
                            End If

                            '
                            ' Verifico se esiste una lotteria da stampare pe ril RT
                            '
                            If Registratore.RT = 1 Then
                                ' The lottery code is followed by 12 spaces. Clearing LotteryCode
                                ' afterwards stops the block after the loop from sending it again.
                                If Len(LotteryCode) > 0 Then
                                    StringaCassa = LotteryCode
                                    StringaCassa = "113501" & StringaCassa & Space(12)
                                    res = InviaEpson(StringaCassa, False)
                                    If res = 22 Then
                                        ScontrinoEpsonFP.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
                                        GoTo ScontrinoEpsonFP_Error
                                    ElseIf res <> -1 Then
                                        ScontrinoEpsonFP.Esito = ECRErrors.StampanteInErrore
                                        GoTo ScontrinoEpsonFP_Error
                                    End If
                                    LotteryCode = ""
                                End If
                            End If
                        End If
                        '
                        ' Chiusura Fiscale
                        '

                        ChiusuraEsplicita = True
                        Dim W_DescPagamento As String = UCase(ContoStampa(i).Descrizione)
                        Dim WRepartoPag As Short = ContoStampa(i).RepartoCassa
                        ' Description and amount are built once. Each case below adds the "108401"
                        ' prefix and a four-digit tail chosen by RepartoCassa, with "0001" for any
                        ' type not listed.
                        StringaCassa = Left(W_DescPagamento & Space(25), 25)
                        StringaCassa = StringaCassa & Right("000000000" & Format(ContoStampa(i).Importo * 100, "0"), 9)
                        Select Case WRepartoPag
                            Case Global.ECRDriver.TipoCassa.CartaCredito
                                StringaCassa = "108401" & StringaCassa & "2011"
                                If W_DescPagamento = "" Then
                                    W_DescPagamento = "PAGAMENTO ELETTRONICO"
                                End If

                            Case Global.ECRDriver.TipoCassa.Assegni
                                StringaCassa = "108401" & StringaCassa & "2001"
                                If W_DescPagamento = "" Then
                                    W_DescPagamento = "NON RISCOSSO"
                                End If
                            ' Defaults are set only for card, cheque and cash. The voucher,
                            ' meal-ticket and special types keep a blank description when none was
                            ' given.
                            Case Global.ECRDriver.TipoCassa.VoucherToSeller
                                StringaCassa = "108401" & StringaCassa & "5021"
                            Case Global.ECRDriver.TipoCassa.BuoniPastoToSeller
                                StringaCassa = "108401" & StringaCassa & "5031"
                            Case Global.ECRDriver.TipoCassa.TicketMaxFast
                                ' This type replaces the description with " TICKET BP" whatever
                                ' the row's own text is.
                                StringaCassa = Left(" TICKET BP" & Space(25), 25)
                                StringaCassa = StringaCassa & Right("000000000" & Format(ContoStampa(i).Importo * 100, "0"), 9)
                                StringaCassa = "108401" & StringaCassa & "4011"

                            Case Global.ECRDriver.TipoCassa.SpecialPaymentItaly
                                StringaCassa = "108401" & StringaCassa & "6011"

                            Case Else
                                StringaCassa = "108401" & StringaCassa & "0001"
                                If W_DescPagamento = "" Then
                                    W_DescPagamento = "CONTANTI"
                                End If
                        End Select
                        ' A blank description takes the default set above.
                        If Trim(Mid(StringaCassa, 7, 25)) = "" Then Mid(StringaCassa, 7, 25) = Left(W_DescPagamento & Space(25), 25)


                        ' Each ContoEsplicito row sends its own payment line, so several rows give
                        ' a split payment in row order.
                        res = InviaEpson(StringaCassa, False)
                        If res = 22 Then
                            ScontrinoEpsonFP.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
                            GoTo ScontrinoEpsonFP_Error
                        ElseIf res <> -1 Then
                            ScontrinoEpsonFP.Esito = ECRErrors.StampanteInErrore
                            GoTo ScontrinoEpsonFP_Error
                        End If


                    End If

                Case TipoDett.PagamentoApertoFisso
                Case TipoDett.Cliente
            End Select

        Next


        ' With no explicit payment row, the receipt is closed here. The lottery code goes first,
        ' then the appendix and barcode (the reverse of the order inside the loop), then a cash
        ' payment of zero.
        If ChiusuraEsplicita = False Then

            If Registratore.RT = 1 Then
                If Len(LotteryCode) > 0 Then
                    StringaCassa = LotteryCode
                    StringaCassa = "113501" & StringaCassa & Space(12)
                    res = InviaEpson(StringaCassa, False)
                    If res = 22 Then
                        ScontrinoEpsonFP.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
                        GoTo ScontrinoEpsonFP_Error
                    ElseIf res <> -1 Then
                        ScontrinoEpsonFP.Esito = ECRErrors.StampanteInErrore
                        GoTo ScontrinoEpsonFP_Error
                    End If
                    LotteryCode = ""
                End If
            End If

            If Appendice <> "" Or Barcode <> "" Then
                res = StampaAppendiceEpsonFP(Appendice, Barcode)
                If res = 22 Then
                    ScontrinoEpsonFP.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
                    GoTo ScontrinoEpsonFP_Error
                ElseIf res <> -1 Then
                    ScontrinoEpsonFP.Esito = ECRErrors.StampanteInErrore
                    GoTo ScontrinoEpsonFP_Error
                End If
            End If


            ' A zero amount: Right("000000000" & "0", 9) gives "000000000".
            StringaCassa = Left("CONTANTI" & Space(25), 25)
            StringaCassa = StringaCassa & Right("000000000" & Format(0, "0"), 9)
            StringaCassa = "108401" & StringaCassa & "0001"

            res = InviaEpson(StringaCassa, False)
            If res = 22 Then
                ScontrinoEpsonFP.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
                GoTo ScontrinoEpsonFP_Error
            ElseIf res <> -1 Then
                ScontrinoEpsonFP.Esito = ECRErrors.StampanteInErrore
                GoTo ScontrinoEpsonFP_Error
            End If

        End If

        ' Esito is set to EsitoOK before the GDFE block, so a failure in that block returns with
        ' EsitoOK and the identifiers kept.
        Aspetta(5)
        ScontrinoEpsonFP.Esito = ECRErrors.EsitoOK
        ' GDFE was set by the status check at the start of this receipt. The warning is a separate
        ' non-fiscal print, opened by "106301" and closed by "106501", with each line made of
        ' "1064011" and 40 characters.
        If GDFE Then
            StringaCassa = "106301"
            ' PrintECR returns 0 on success and 1010 or 1099 otherwise. ProgressivoPagamento is
            ' only incremented by it.
            res = PrintECR(StringaCassa, ProgressivoPagamento)
            If res <> 0 Then GoTo ScontrinoEpsonFP_Error


            Dim Avviso As String = "--- ATTENZIONE ---"
            StringaCassa = "1064011" & Left(Left(Avviso, 40) & Space(40), 40)
            res = PrintECR(StringaCassa, ProgressivoPagamento)
            If res <> 0 Then GoTo ScontrinoEpsonFP_Error


            StringaCassa = "1064011" & Space(40)
            res = PrintECR(StringaCassa, ProgressivoPagamento)
            If res <> 0 Then GoTo ScontrinoEpsonFP_Error


            StringaCassa = "1064011" & Space(40)
            res = PrintECR(StringaCassa, ProgressivoPagamento)
            If res <> 0 Then GoTo ScontrinoEpsonFP_Error


            Avviso = "GIORNALE ELETTRONICO"
            StringaCassa = "1064011" & Left(Left(Avviso, 40) & Space(40), 40)
            res = PrintECR(StringaCassa, ProgressivoPagamento)
            If res <> 0 Then GoTo ScontrinoEpsonFP_Error


            StringaCassa = "1064011" & Space(40)
            res = PrintECR(StringaCassa, ProgressivoPagamento)
            If res <> 0 Then GoTo ScontrinoEpsonFP_Error


            Avviso = "IN ESAURIMENTO"
            StringaCassa = "1064011" & Left(Left(Avviso, 40) & Space(40), 40)
            res = PrintECR(StringaCassa, ProgressivoPagamento)
            If res <> 0 Then GoTo ScontrinoEpsonFP_Error


            StringaCassa = "1064011" & Space(40)
            res = PrintECR(StringaCassa, ProgressivoPagamento)
            If res <> 0 Then GoTo ScontrinoEpsonFP_Error

            StringaCassa = "1064011" & Space(40)
            res = PrintECR(StringaCassa, ProgressivoPagamento)
            If res <> 0 Then GoTo ScontrinoEpsonFP_Error

            Avviso = "Chiamare ASSISTENZA"
            StringaCassa = "1064011" & Left(Left(Avviso, 40) & Space(40), 40)
            res = PrintECR(StringaCassa, ProgressivoPagamento)
            If res <> 0 Then GoTo ScontrinoEpsonFP_Error

            StringaCassa = "106501"
            res = PrintECR(StringaCassa, ProgressivoPagamento)
            If res <> 0 Then GoTo ScontrinoEpsonFP_Error

            ' Cleared so the warning prints once for each status check that set it.
            GDFE = False
        End If
        ' The success path also goes through the cleanup below, so the link is closed on every
        ' normal exit.
        GoTo ScontrinoEpsonFP_Error

Errore:
        ' A runtime error after connecting, such as a failed send, ends the handler and closes
        ' the link below.
        Resume ScontrinoEpsonFP_Error

ScontrinoEpsonFP_Error:
        ' Disabilito la gestione degli errori
        On Error Resume Next
        '
        ' Chiudo la Porta di comunicazione
        '
        If Registratore.Connessione = ConnectionType.Seriale Then
            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Disconnect stampante")
            Comm.Close()
        Else
            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Disconnect stampante")
            LanECR.Disconnect(True)
            LanECR.Close()
        End If
        Connected = False
        ' Disabilito la gestione degli errori
        On Error GoTo 0

        ' Identifiers read from an RT register are returned only together with EsitoOK.
        If ScontrinoEpsonFP.Esito <> ECRErrors.EsitoOK Then
            ScontrinoEpsonFP.Matricola = ""
            ScontrinoEpsonFP.Chiusura = ""
            ScontrinoEpsonFP.nDocumento = ""
        End If
        ' One log entry per receipt, with the outcome described and the three identifiers as
        ' returned.
        ScriviLOG(Now & vbCrLf & "Esito: " & GetEnumDescription(Of ECRErrors)(ScontrinoEpsonFP.Esito) & vbCrLf & "Matricola: " & ScontrinoEpsonFP.Matricola & vbCrLf & "Chiusura: " & ScontrinoEpsonFP.Chiusura & vbCrLf & "Scontrino: " & ScontrinoEpsonFP.nDocumento & vbCrLf & vbCrLf)

    End Function

    ''' <summary>
    ''' Prints an optional barcode and then each appendix line. It returns -1 when everything went
    ''' out, the PrintECR code 1010 or 1099 when the barcode failed, or the InviaEpson result of the
    ''' first appendix line that failed. ScontrinoEpsonFP's test for 22 never matches 1010 or 1099,
    ''' so a barcode failure is reported there as StampanteInErrore.
    ''' </summary>
    Public Function StampaAppendiceEpsonFP(ByVal Appendice As String, ByVal Barcode As String) As Short

        Dim stampa As String

        Dim progressivo As Short = 1
        'stampo il barcode

        If Barcode <> "" Then
            ' Numeric codes of 7 or 8 digits use "1071013" and those of 12 or 13 digits use
            ' "1071012"; anything else uses the "1075..." prefix. All go through PrintECR, which
            ' reports success as 0.
            If IsNumeric(Barcode) AndAlso (Len(Barcode) = 8 OrElse Len(Barcode) = 7) Then
                stampa = "1071013" & Barcode
                StampaAppendiceEpsonFP = PrintECR(stampa, progressivo)
            ElseIf IsNumeric(Barcode) AndAlso (Len(Barcode) = 13 OrElse Len(Barcode) = 12) Then
                stampa = "1071012" & Barcode
                StampaAppendiceEpsonFP = PrintECR(stampa, progressivo)
            Else
                stampa = "1075019011008000091" & Barcode
                StampaAppendiceEpsonFP = PrintECR(stampa, progressivo)
            End If
            If StampaAppendiceEpsonFP <> 0 Then Exit Function
        End If

        ' Line numbering for the appendix starts again at 1, whatever the barcode call did to the
        ' counter.
        progressivo = 1
        'stampo appendice
        If Appendice <> "" Then
            ' Lines are split on CRLF only, so a bare LF or CR stays inside a line and counts
            ' toward its 40 characters.
            Dim ar As String() = Split(Appendice, vbCrLf)
            For Each r As String In ar
                ' Each line is "1078013", a two-digit line number starting at 1, "01", and the
                ' text padded or cut to 40. A third line "GRAZIE" gives "10780130301GRAZIE"
                ' followed by 34 spaces.
                stampa = "1078013" & Format(progressivo, "00") & "01" & Left(r & Space(40), 40)
                progressivo = progressivo + 1
                StampaAppendiceEpsonFP = InviaEpson(stampa, False)
                ' Any result other than -1, 22 included, ends the loop, and that result is
                ' returned as is.
                If StampaAppendiceEpsonFP = 22 Then
                    Exit Function
                ElseIf StampaAppendiceEpsonFP <> -1 Then
                    Exit Function
                End If
            Next
        End If

        Return -1

    End Function

    ''' <summary>
    ''' Prints free text as a non-fiscal document, or as an invoice when Fattura is set. The text is
    ''' split into lines of at most 40 columns, placed between an opening and a closing command,
    ''' with an optional barcode before the close.
    ''' </summary>
    Public Function StampaSuECREpsonFP(ByRef Registratoreset As ECRStructure, ByVal StringaNF As String, ByVal Tipo As Short, ByVal Colonne As Short, ByVal Fattura As Boolean, ByVal NumeroFattura As Long, ByVal TipoFattura As Integer, ByVal ImportoDocumento As Double, ByVal ScriviProgressivo As Boolean, ByVal Barcode As String) As ErroriECRStru
        ' ***************************************************************************
        '
        ' Nome Funzione : StampaSuECREpsonFP
        '
        ' Stampa stringa non fiscale al registratore
        '
        ' Parametri di ingresso :
        '       StringaNF   :Stringa da stampare
        '       tipo        : tipo di stampa(in caso di piu di 40 colonne)
        '       colonne     : numero massimo di colonne del registratore
        '       Fattura     : stampa di fatture
        '       ImportoDocumento : totale del documento (per le fatture)
        '       NumeroFattura : numero della fattura da stampare
        '       ScriviProgressivo : stampa il progressivo su scontrini
        '
        ' Valori di ritorno : Codice di errore
        '                   > 0 : Errore
        '                   = 0 : Tutto OK
        '
        '
        '****************************************************************************
        Registratore = Registratoreset
        StampaSuECREpsonFP = New ErroriECRStru

        Dim StringaCassa As String
        Dim RichiestaFatt() As String
        Dim TopRecord As Integer
        Dim i As Integer
        Dim Progressivo As Integer
        Dim res As Short = 0

        ' Gestione degli Errori *
        On Error Resume Next

        '
        ' Apro la Porta Seriale
        '
        If Registratore.Connessione = ConnectionType.Seriale Then
            With Comm
                If .IsOpen Then
                    .Close()
                End If
                ' Gestione dell'errore nel caso la porta risulti occupata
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
                res = Err.Number
                If res <> 0 Then
                    ' Unlike the receipt function, an unlisted port error becomes
                    ' StampanteInErrore here.
                    Select Case res
                        Case ErrorCode.PortOccupata
                            StampaSuECREpsonFP.Esito = ECRErrors.PortaGiaAperta
                        Case ErrorCode.PortaInesistente
                            StampaSuECREpsonFP.Esito = ECRErrors.PortaNONValida
                        Case Else
                            StampaSuECREpsonFP.Esito = ECRErrors.StampanteInErrore
                    End Select
                    ' Jumps past the close, because the port never opened.
                    GoTo ConnectionError
                End If
            End With
        Else
            ' Up to five connect attempts, 2000 apart, with no ping. An empty address ends with
            ' ECRNONinRete.
            Dim counterConnessione As Short = 0
            Do
                If Registratore.IPAddress <> "" Then
                    Connected = False
                    LanECR = New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    LanECR.ReceiveTimeout = 1000
                    Dim TimeOutQuery As Long = TimeGet()
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Inizio collegamento " & Registratore.IPAddress & ":" & Registratore.SocketPort)
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    Do While (TimeOutQuery + 4000) Mod 86400000 > TimeGet()
                        Application.DoEvents()
                        If LanECR.Connected Then
                            Connected = True
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Collegamento effettuato " & Registratore.IPAddress & ":" & Registratore.SocketPort)
                            Exit Do
                        End If
                    Loop
                    If Connected = False Then
                        If counterConnessione < 4 Then
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile ritenta connessione")
                            LanECR.Disconnect(True)
                            LanECR.Close()
                            Aspetta(2000)
                            counterConnessione += 1
                        Else
                            Exit Do
                        End If
                    Else
                        GoTo connectionOK
                    End If
                Else
                    GoTo connect
                End If
            Loop
            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile exit connessione")
            StampaSuECREpsonFP.Esito = ECRErrors.ECRNONinRete
            GoTo StampaSuECREpsonFP_Error
connect:

            StampaSuECREpsonFP.Esito = ECRErrors.ECRNONinRete
            GoTo StampaSuECREpsonFP_Error
connectionOK:
            ' Only the LAN branch reaches this line. Over serial, On Error Resume Next stays in
            ' force for the sends below.
            On Error GoTo 0
        End If

        ' Same status handling as the receipt: only -1 lets printing go on.
        res = VerificaStato()
        Select Case res
            Case VerificaEpson.StampanteOK

            Case VerificaEpson.CoperchioAperto
                StampaSuECREpsonFP.Esito = ECRErrors.StampanteAperta
                GoTo StampaSuECREpsonFP_Error
            Case VerificaEpson.MancaCarta
                StampaSuECREpsonFP.Esito = ECRErrors.MancaCarta
                GoTo StampaSuECREpsonFP_Error
            Case Else
                StampaSuECREpsonFP.Esito = ECRErrors.StampanteInErrore
                GoTo StampaSuECREpsonFP_Error
        End Select
        '
        '
        ' Pulisco la stringa degli eventuali simboli speciali
        '
        Dim StrToPrint As String = Replace(StringaNF, Chr(10), "")
        ' LF is removed and the text is split on CR, so both CRLF and a bare CR end a line. Text
        ' made only of blanks sends nothing and closes the link.
        If Trim(Replace(StrToPrint, Chr(13), "")) = "" Then
            res = 0
            GoTo StampaSuECREpsonFP_Error
        End If
        '
        ' Carico la stringa nell'array
        ' separandola in base ai Line Feed
        '
        RichiestaFatt = Split(StrToPrint, Chr(13))
        '
        TopRecord = UBound(RichiestaFatt)

        If Fattura Then
            ' The invoice header carries the document total in cents: 123.45 gives "000012345",
            ' followed by "0000".
            StringaCassa = "109501" & Format(ImportoDocumento * 100, "000000000") & "0000"
        Else
            StringaCassa = "106301"
        End If
        res = PrintECR(StringaCassa, Progressivo)

        If res <> 0 Then GoTo StampaSuECREpsonFP_Error

        '
        ' Scorro l'array  e invio le singole stringhe al registratore passandola
        ' ad una nuova funzione che effettua il word wrap sulla stringa di input
        ' controllando la lunghezza per la stampa su display.
        ' Tronco sulla soglia del displa il testo in modo da visualizzare
        ' l'ultima porzione possibile (Comportamento apparentemente strano notato
        ' su Ingenico Iwl 252)
        ' Eliminate le funzionalità per effettuare cifre economiche
        '
        Progressivo = 0

        ' Lines are never wider than 40 columns, whatever the caller passes.
        If Colonne > 40 Then Colonne = 40

        For i = 0 To TopRecord
            ' Replacing "TOTALE" with "TOT.  " keeps the line length the same.
            StrToPrint = Replace(PulisciStr(RichiestaFatt(i)), "TOTALE", "TOT.  ", 1)

            ' With Colonne 32, the line "CIAO" is sent as "1064011CIAO" plus 28 spaces, and longer
            ' text is cut at 32 characters.
            StringaCassa = "1064011" & Left(Left(StrToPrint, Colonne) & Space(Colonne), Colonne)
            res = PrintECR(StringaCassa, Progressivo)
            '

            If res <> 0 Then GoTo StampaSuECREpsonFP_Error
        Next
        '
        ' Stampo l'appendice se è stato richiesto
        '
        If Barcode <> "" Then
            ' Only lengths 7, 8, 12 and 13 print a barcode. Other lengths send nothing and leave
            ' res at the 0 from the last printed line. There is no numeric check here, unlike in
            ' StampaAppendiceEpsonFP.
            If Len(Barcode) = 8 OrElse Len(Barcode) = 7 Then
                StringaCassa = "1071013" & Barcode
                res = PrintECR(StringaCassa, Progressivo)
            ElseIf Len(Barcode) = 13 OrElse Len(Barcode) = 12 Then
                StringaCassa = "1071012" & Barcode
                res = PrintECR(StringaCassa, Progressivo)
            End If
            If res <> 0 Then GoTo StampaSuECREpsonFP_Error

        End If
        '
        ' Questo comando fa uscire la carta per Agenzie Delle Entrate
        '
        If Fattura Then
            ' Invoices close with two commands, "1096010000" and then "1097010000". Other
            ' documents close with "106501".
            StringaCassa = "1096010000"
            res = PrintECR(StringaCassa, Progressivo)
            If res <> 0 Then GoTo StampaSuECREpsonFP_Error
            StringaCassa = "1097010000"
        Else
            StringaCassa = "106501"
        End If
        res = PrintECR(StringaCassa, Progressivo)
        If res <> 0 Then GoTo StampaSuECREpsonFP_Error


        StampaSuECREpsonFP.Esito = ECRErrors.EsitoOK

StampaSuECREpsonFP_Error:
        ' Disabilito la gestione degli errori
        On Error Resume Next
        '
        ' Chiudo la Porta di comunicazione
        '
        If Registratore.Connessione = ConnectionType.Seriale Then
            Comm.Close()
        Else
            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Disconnect stampante")
            LanECR.Disconnect(True)
            LanECR.Close()
        End If
        Connected = False
        ' Disabilito la gestione degli errori
        On Error GoTo 0
ConnectionError:
        ' res holds whatever was stored in it last (port error, status result or
        ' print result). Any nonzero value forces StampanteInErrore.
        If res <> 0 Then
            StampaSuECREpsonFP.Esito = ECRErrors.StampanteInErrore
        End If
        StringaNF = ""
        ' Pauses 20 ms for each line after the first, so ten lines give TopRecord 9 and 180 ms.
        ' Paths that jump out before the split pause for 0 ms.
        Aspetta(TopRecord * 20)

        ScriviLOG(Now & vbCrLf & "Esito: " & GetEnumDescription(Of ECRErrors)(StampaSuECREpsonFP.Esito) & vbCrLf & vbCrLf)

    End Function


    ''' <summary>
    ''' Writes two 20-character lines to the register's display. It reuses a link that is already
    ''' open and closes only a link it opened itself. The LAN connect wait here is 2000 ms.
    ''' </summary>
    Public Function ScriviDisplayEpsonFP(ByRef Registratoreset As ECRStructure, ByVal Riga1 As String, ByVal Riga2 As String) As ErroriECRStru
        ' ***************************************************************************
        '
        ' Nome Funzione : ScriviDisplayEpsonFP
        '
        ' Stampa stringa sul display del registratore
        '
        ' Parametri di ingresso :
        '       RigaX   : Stringa da stampare da scrivere nelle prime due righe
        '                 se è presente il messaggio di scrittura sul registratore
        '                 in colonna 35 linea 4
        '
        ' Valori di ritorno : Codice di errore
        '                   > 0 : Errore
        '                   = 0 : Tutto OK
        '
        '
        '****************************************************************************
        Registratore = Registratoreset
        ' Gestione degli Errori *
        On Error Resume Next
        Dim GiaAperto As Boolean
        '
        ' Apro la Porta Seriale
        '
        If Registratore.Connessione = ConnectionType.Seriale Then
            ' GiaAperto records whether the port was open on entry. Only a port this call opens is
            ' configured here and closed at the end.
            GiaAperto = Comm.IsOpen
            If Not GiaAperto Then
                With Comm
                    .PortName = Registratore.PortaSeriale
                    .WriteTimeout = 3000
                    .BaudRate = Registratore.BaudaRate
                    .Parity = Registratore.Parity
                    .DataBits = Registratore.DataBits
                    .Handshake = Registratore.HadShaking
                    .StopBits = Registratore.StopBits


                    Err.Clear()
                    .Open()
                    If Err.Number <> 0 Then
                        ScriviDisplayEpsonFP.Esito = ECRErrors.PortaNONValida
                        GoTo ScriviDisplayEpsonFP_Error
                    End If
                End With
            End If
        Else
            ' For LAN, the Connected flag is taken to mean that an outer call holds an open
            ' socket.
            GiaAperto = Connected
            If Not GiaAperto Then
                If Registratore.IPAddress <> "" Then
                    Connected = False
                    LanECR = New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    LanECR.ReceiveTimeout = 1000
                    Dim TimeOutQuery As Long = TimeGet()
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Inizio collegamento " & Registratore.IPAddress & ":" & Registratore.SocketPort)
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    Do While (TimeOutQuery + 2000) Mod 86400000 > TimeGet()
                        Application.DoEvents()
                        If LanECR.Connected Then
                            Connected = True
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Collegamento effettuato " & Registratore.IPAddress & ":" & Registratore.SocketPort)
                            Exit Do
                        End If
                    Loop
                    If Connected = False Then
                        ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile exit connessione")
                        ScriviDisplayEpsonFP.Esito = ECRErrors.ECRNONinRete
                        GoTo ScriviDisplayEpsonFP_Error
                    End If
                Else
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile exit connessione")
                    ScriviDisplayEpsonFP.Esito = ECRErrors.ECRNONinRete
                    GoTo ScriviDisplayEpsonFP_Error
                End If

            End If
        End If


        ' Each line is padded or cut to 20 characters, so the command is "1062012", 40 characters
        ' of text, and "01".
        Riga1 = Left(Riga1 & Space(20), 20)
        Riga2 = Left(Riga2 & Space(20), 20)
        ' InviaDisplay reads and acknowledges the reply but returns no result, so Esito is EsitoOK
        ' once a link exists.
        InviaDisplay("1062012" & Riga1 & Riga2 & "01")

        ScriviDisplayEpsonFP.Esito = ECRErrors.EsitoOK

ScriviDisplayEpsonFP_Error:
        ' Chiudo la Porta di comunicazione se richiesto
        '
        If Not GiaAperto Then
            If Registratore.Connessione = ConnectionType.Seriale Then
                Comm.Close()
            Else
                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Disconnect stampante")
                LanECR.Disconnect(True)
                LanECR.Close()
            End If
            Connected = False
        End If

        ' Disabilito la gestione degli errori
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Sends "200101" once. 22 gives ECR_ErroreFunzioneNonAbilitata and other failures give
    ''' StampanteInErrore. An open connection is reused and left open.
    ''' </summary>
    Public Function LetturaFiscaleEpsonFP(ByRef Registratoreset As ECRStructure, ByVal Tipo As Short) As ErroriECRStru
        ' ***************************************************************************
        '
        ' Nome Funzione : LetturaFiscaleEpsonFP
        '
        '
        ' Valori di ritorno : Codice di errore
        '                   > 0 : Errore
        '                   = 0 : Tutto OK
        '
        '
        '****************************************************************************
        Registratore = Registratoreset
        ' Gestione degli Errori *
        On Error Resume Next
        Dim GiaAperto As Boolean
        '
        ' Apro la Porta Seriale
        '
        If Registratore.Connessione = ConnectionType.Seriale Then
            GiaAperto = Comm.IsOpen
            If Not GiaAperto Then
                With Comm
                    .PortName = Registratore.PortaSeriale
                    .WriteTimeout = 3000
                    .BaudRate = Registratore.BaudaRate
                    .Parity = Registratore.Parity
                    .DataBits = Registratore.DataBits
                    .Handshake = Registratore.HadShaking
                    .StopBits = Registratore.StopBits


                    ' The result of Open is not tested. Under On Error Resume Next, a failed Open
                    ' leaves the port closed and the send below fails.
                    .Open()
                End With

            End If
        Else
            GiaAperto = Connected
            If Not GiaAperto Then
                If Registratore.IPAddress <> "" Then
                    Connected = False
                    LanECR = New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    LanECR.ReceiveTimeout = 1000
                    Dim TimeOutQuery As Long = TimeGet()
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Inizio collegamento " & Registratore.IPAddress & ":" & Registratore.SocketPort)
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    ' The LAN connect waits up to 4000 ms here.
                    Do While (TimeOutQuery + 4000) Mod 86400000 > TimeGet()
                        Application.DoEvents()
                        If LanECR.Connected Then
                            Connected = True
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Collegamento effettuato " & Registratore.IPAddress & ":" & Registratore.SocketPort)
                            Exit Do
                        End If
                    Loop
                    If Connected = False Then
                        ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile exit connessione")
                        LetturaFiscaleEpsonFP.Esito = ECRErrors.ECRNONinRete
                        GoTo LetturaFiscaleEpsonFP_Error
                    End If
                Else
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile exit connessione")
                    LetturaFiscaleEpsonFP.Esito = ECRErrors.ECRNONinRete
                    GoTo LetturaFiscaleEpsonFP_Error
                End If

            End If
        End If

        Dim StringaCassa As String
        Dim res As Short

        StringaCassa = "200101"
        ' If InviaEpson raises an error, On Error Resume Next skips the assignment and res keeps
        ' its starting value 0, which becomes StampanteInErrore below.
        res = InviaEpson(StringaCassa, False)

        If res = 22 Then
            LetturaFiscaleEpsonFP.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
        ElseIf res <> -1 Then
            LetturaFiscaleEpsonFP.Esito = ECRErrors.StampanteInErrore
        Else
            LetturaFiscaleEpsonFP.Esito = ECRErrors.EsitoOK
        End If

LetturaFiscaleEpsonFP_Error:
        ' Chiudo la Porta di comunicazione se richiesto
        '
        If Not GiaAperto Then
            If Registratore.Connessione = ConnectionType.Seriale Then
                Comm.Close()
            Else
                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Disconnect stampante")
                LanECR.Disconnect(True)
                LanECR.Close()
            End If
            Connected = False
        End If


        ' Disabilito la gestione degli errori
        On Error GoTo 0

        ScriviLOG(Now & vbCrLf & "Esito: " & GetEnumDescription(Of ECRErrors)(LetturaFiscaleEpsonFP.Esito) & vbCrLf & vbCrLf)

    End Function

    ''' <summary>
    ''' Runs a fiscal closure with "300101", first sending "200101" when TipoChiusura is 1, and
    ''' waits 2000 ms after each command. The link is reused, or opened and then closed, the same
    ''' way as in the other functions that track GiaAperto.
    ''' </summary>
    Public Function ChiusuraFiscaleEpsonFP(ByRef Registratoreset As ECRStructure, Optional ByVal TipoChiusura As Short = 0) As ErroriECRStru
        ' ***************************************************************************
        '
        ' Nome Funzione : ChiusuraFiscaleEpsonFP
        '
        '
        ' Valori di ritorno : Codice di errore
        '                   > 0 : Errore
        '                   = 0 : Tutto OK
        '
        '
        '****************************************************************************
        Registratore = Registratoreset
        ' Gestione degli Errori *
        On Error Resume Next
        Dim GiaAperto As Boolean
        '
        ' Apro la Porta Seriale
        '
        If Registratore.Connessione = ConnectionType.Seriale Then
            GiaAperto = Comm.IsOpen
            If Not GiaAperto Then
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
            GiaAperto = Connected
            If Not GiaAperto Then
                If Registratore.IPAddress <> "" Then
                    Connected = False
                    LanECR = New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    LanECR.ReceiveTimeout = 1000
                    Dim TimeOutQuery As Long = TimeGet()
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Inizio collegamento " & Registratore.IPAddress & ":" & Registratore.SocketPort)
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    Do While (TimeOutQuery + 4000) Mod 86400000 > TimeGet()
                        Application.DoEvents()
                        If LanECR.Connected Then
                            Connected = True
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Collegamento effettuato " & Registratore.IPAddress & ":" & Registratore.SocketPort)
                            Exit Do
                        End If
                    Loop
                    If Connected = False Then
                        ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile exit connessione")
                        ChiusuraFiscaleEpsonFP.Esito = ECRErrors.ECRNONinRete
                        GoTo ChiusuraFiscaleEpsonFP_Error
                    End If
                Else
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile exit connessione")
                    ChiusuraFiscaleEpsonFP.Esito = ECRErrors.ECRNONinRete
                    GoTo ChiusuraFiscaleEpsonFP_Error
                End If
            End If
        End If

        Dim StringaCassa As String
        Dim res As Short

        If TipoChiusura = 1 Then
            StringaCassa = "200101"
            res = InviaEpson(StringaCassa, False)
            ' The 2000 ms pause runs before the result is checked and is added to the wait
            ' InviaEpson already did.
            Aspetta(2000)
            If res = 22 Then
                ChiusuraFiscaleEpsonFP.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
            ElseIf res <> -1 Then
                ChiusuraFiscaleEpsonFP.Esito = ECRErrors.StampanteInErrore
            End If
        End If


        StringaCassa = "300101"
        ' Command code 3001 gets InviaEpson's longest extra wait, 10000 ms. With the default 2000
        ' ms timeout, it waits up to 12000 ms for the reply and then about 3333 ms more after the
        ' reply arrives.
        res = InviaEpson(StringaCassa, False)
        Aspetta(2000)
        ' Every branch of this If sets Esito, so it replaces any error recorded for "200101"
        ' above.
        If res = 22 Then
            ChiusuraFiscaleEpsonFP.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
        ElseIf res <> -1 Then
            ChiusuraFiscaleEpsonFP.Esito = ECRErrors.StampanteInErrore
        Else
            ChiusuraFiscaleEpsonFP.Esito = ECRErrors.EsitoOK
        End If

ChiusuraFiscaleEpsonFP_Error:
        ' Chiudo la Porta di comunicazione se richiesto
        '
        If Not GiaAperto Then
            If Registratore.Connessione = ConnectionType.Seriale Then
                Comm.Close()
            Else
                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Disconnect stampante")
                LanECR.Disconnect(True)
                LanECR.Close()
            End If
            Connected = False
        End If
        ' Disabilito la gestione degli errori
        On Error GoTo 0

        ScriviLOG(Now & vbCrLf & "Esito: " & GetEnumDescription(Of ECRErrors)(ChiusuraFiscaleEpsonFP.Esito) & vbCrLf & vbCrLf)

    End Function

    ''' <summary>
    ''' Sends "105001" without checking the result, so Esito is EsitoOK whenever a connection
    ''' exists. Reusing an open connection is what lets ScontrinoEpsonFP call it in the middle of a
    ''' receipt.
    ''' </summary>
    Public Function ApriCassettoEpsonFP(ByRef RegistratoreSet As ECRStructure) As ErroriECRStru
        ' ***************************************************************************
        '
        ' Nome Funzione : ApriCassettoEpsonFP
        '
        '
        ' Valori di ritorno : Codice di errore
        '                   > 0 : Errore
        '                   = 0 : Tutto OK
        '
        '
        '****************************************************************************
        ApriCassettoEpsonFP = New ErroriECRStru
        Registratore = RegistratoreSet

        ' Gestione degli Errori *
        On Error Resume Next
        Dim GiaAperto As Boolean
        '
        ' Apro la Porta Seriale
        '
        If Registratore.Connessione = ConnectionType.Seriale Then
            GiaAperto = Comm.IsOpen
            If Not GiaAperto Then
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
            GiaAperto = Connected
            If Not GiaAperto Then
                If Registratore.IPAddress <> "" Then
                    Connected = False
                    LanECR = New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    LanECR.ReceiveTimeout = 1000
                    Dim TimeOutQuery As Long = TimeGet()
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Inizio collegamento " & Registratore.IPAddress & ":" & Registratore.SocketPort)
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    ' The LAN connect here waits at most 2000 ms, half the wait used by most of
                    ' the other functions.
                    Do While (TimeOutQuery + 2000) Mod 86400000 > TimeGet()
                        Application.DoEvents()
                        If LanECR.Connected Then
                            Connected = True
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Collegamento effettuato " & Registratore.IPAddress & ":" & Registratore.SocketPort)
                            Exit Do
                        End If
                    Loop
                    If Connected = False Then
                        ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile exit connessione")
                        ApriCassettoEpsonFP.Esito = ECRErrors.ECRNONinRete
                        GoTo ApriCassettoEpsonFP_Error
                    End If
                Else
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile exit connessione")
                    ApriCassettoEpsonFP.Esito = ECRErrors.ECRNONinRete
                    GoTo ApriCassettoEpsonFP_Error
                End If

            End If
        End If

        ' Command code 1050 matches no case in InviaEpson, so only TimeoutScontrino limits the
        ' reply wait.
        InviaEpson("105001", False)


        ApriCassettoEpsonFP.Esito = ECRErrors.EsitoOK

ApriCassettoEpsonFP_Error:
        ' Chiudo la Porta di comunicazione se richiesto
        '
        If Not GiaAperto Then
            If Registratore.Connessione = ConnectionType.Seriale Then
                Comm.Close()
            Else
                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Disconnect stampante")
                LanECR.Disconnect(True)
                LanECR.Close()
            End If
            Connected = False
        End If
        ' Disabilito la gestione degli errori
        On Error GoTo 0

    End Function

    ''' <summary>
    ''' Reprints the last receipt with the single command "104701". 22 becomes
    ''' ECR_ErroreFunzioneNonAbilitata and other failures become StampanteInErrore.
    ''' </summary>
    Public Function RistampaUltimoScontrinoEpsonFP(ByRef RegistratoreSet As ECRStructure, ByVal Tipo As Short) As ErroriECRStru
        ' ***************************************************************************
        '
        ' Nome Funzione : RistampaUltimoScontrinoEpsonFP
        '
        '
        ' Valori di ritorno : Codice di errore
        '                   > 0 : Errore
        '                   = 0 : Tutto OK
        '
        '
        '****************************************************************************

        RistampaUltimoScontrinoEpsonFP = New ErroriECRStru
        Registratore = RegistratoreSet

        ' Gestione degli Errori *
        On Error Resume Next
        Dim GiaAperto As Boolean
        '
        ' Apro la Porta Seriale
        '
        If Registratore.Connessione = ConnectionType.Seriale Then
            GiaAperto = Comm.IsOpen
            If Not GiaAperto Then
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
            GiaAperto = Connected
            If Not GiaAperto Then
                If Registratore.IPAddress <> "" Then
                    Connected = False
                    LanECR = New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    LanECR.ReceiveTimeout = 1000
                    Dim TimeOutQuery As Long = TimeGet()
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Inizio collegamento " & Registratore.IPAddress & ":" & Registratore.SocketPort)
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    Do While (TimeOutQuery + 4000) Mod 86400000 > TimeGet()
                        Application.DoEvents()
                        If LanECR.Connected Then
                            Connected = True
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Collegamento effettuato " & Registratore.IPAddress & ":" & Registratore.SocketPort)
                            Exit Do
                        End If
                    Loop
                    If Connected = False Then
                        ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile exit connessione")
                        RistampaUltimoScontrinoEpsonFP.Esito = ECRErrors.ECRNONinRete
                        GoTo RistampaUltimoScontrinoEpsonFP_Error
                    End If
                Else
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile exit connessione")
                    RistampaUltimoScontrinoEpsonFP.Esito = ECRErrors.ECRNONinRete
                    GoTo RistampaUltimoScontrinoEpsonFP_Error
                End If

            End If
        End If

        Dim StringaCassa As String
        Dim res As Short

        StringaCassa = "104701"
        ' Command code 1047 gets no extra wait in InviaEpson.
        res = InviaEpson(StringaCassa, False)

        If res = 22 Then
            RistampaUltimoScontrinoEpsonFP.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
        ElseIf res <> -1 Then
            RistampaUltimoScontrinoEpsonFP.Esito = ECRErrors.StampanteInErrore
        Else
            RistampaUltimoScontrinoEpsonFP.Esito = ECRErrors.EsitoOK
        End If

RistampaUltimoScontrinoEpsonFP_Error:
        ' Chiudo la Porta di comunicazione se richiesto
        '
        If Not GiaAperto Then
            If Registratore.Connessione = ConnectionType.Seriale Then
                Comm.Close()
            Else
                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Disconnect stampante")
                LanECR.Disconnect(True)
                LanECR.Close()
            End If
            Connected = False
        End If
        ' Disabilito la gestione degli errori
        On Error GoTo 0

    End Function

    ''' <summary>
    ''' Prints the fiscal memory report for a date range with one "301301" command. The link is
    ''' handled as in the other functions that track GiaAperto.
    ''' </summary>
    Public Function StampaMemoriaFiscaleEpsonFP(ByRef RegistratoreSet As ECRStructure, ByVal Tipo As Short, ByVal DataDal As Date, ByVal DataAl As Date) As ErroriECRStru
        ' ***************************************************************************
        '
        ' Nome Funzione : StampaMemoriaFiscaleEpsonFP
        '
        ' Stampa report Memoria Fiscale
        '
        ' Parametri di ingresso:
        ' Tipo      : Tipo di stampa(Sintetica/Analitica)
        ' DataDal   : data confronto iniziale
        ' DataAl    : data confronto finale
        '
        ' Valori di ritorno : Codice di errore
        '                   > 0 : Errore
        '                   = 0 : Tutto OK
        '
        '
        '****************************************************************************

        StampaMemoriaFiscaleEpsonFP = New ErroriECRStru
        Registratore = RegistratoreSet

        ' Gestione degli Errori *
        On Error Resume Next
        Dim GiaAperto As Boolean
        '
        ' Apro la Porta Seriale
        '
        If Registratore.Connessione = ConnectionType.Seriale Then
            GiaAperto = Comm.IsOpen
            If Not GiaAperto Then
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
            GiaAperto = Connected
            If Not GiaAperto Then
                If Registratore.IPAddress <> "" Then
                    Connected = False
                    LanECR = New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    LanECR.ReceiveTimeout = 1000
                    Dim TimeOutQuery As Long = TimeGet()
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Inizio collegamento " & Registratore.IPAddress & ":" & Registratore.SocketPort)
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    Do While (TimeOutQuery + 4000) Mod 86400000 > TimeGet()
                        Application.DoEvents()
                        If LanECR.Connected Then
                            Connected = True
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Collegamento effettuato " & Registratore.IPAddress & ":" & Registratore.SocketPort)
                            Exit Do
                        End If
                    Loop
                    If Connected = False Then
                        ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile exit connessione")
                        StampaMemoriaFiscaleEpsonFP.Esito = ECRErrors.ECRNONinRete
                        GoTo StampaMemoriaFiscaleEpsonFP_Error
                    End If
                Else
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile exit connessione")
                    StampaMemoriaFiscaleEpsonFP.Esito = ECRErrors.ECRNONinRete
                    GoTo StampaMemoriaFiscaleEpsonFP_Error
                End If

            End If
        End If

        Dim StringaCassa As String
        Dim res As Short

        ' Both dates follow "301301" directly, each as six digits: day, month and two-digit year.
        StringaCassa = "301301" & Format(DataDal, "ddMMyy") & Format(DataAl, "ddMMyy")

        res = InviaEpson(StringaCassa, False)

        If res = 22 Then
            StampaMemoriaFiscaleEpsonFP.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
        ElseIf res <> -1 Then
            StampaMemoriaFiscaleEpsonFP.Esito = ECRErrors.StampanteInErrore
        Else
            StampaMemoriaFiscaleEpsonFP.Esito = ECRErrors.EsitoOK
        End If

StampaMemoriaFiscaleEpsonFP_Error:
        ' Chiudo la Porta di comunicazione se richiesto
        '
        If Not GiaAperto Then
            If Registratore.Connessione = ConnectionType.Seriale Then
                Comm.Close()
            Else
                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Disconnect stampante")
                LanECR.Disconnect(True)
                LanECR.Close()
            End If
            Connected = False
        End If
        ' Disabilito la gestione degli errori
        On Error GoTo 0

    End Function

    ''' <summary>
    ''' Prints the journal for a date range with one "309901" command and logs the outcome. The link
    ''' is handled as in the other functions that track GiaAperto.
    ''' </summary>
    Public Function StampaGiornaleDiFondoEpsonFP(ByRef RegistratoreSet As ECRStructure, ByVal Tipo As Short, ByVal DataDal As Date, ByVal DataAl As Date) As ErroriECRStru
        ' ***************************************************************************
        '
        ' Nome Funzione : StampaGiornaleDiFondoEpsonFP
        '
        '
        ' Valori di ritorno : Codice di errore
        '                   > 0 : Errore
        '                   = 0 : Tutto OK
        '
        '
        '****************************************************************************
        StampaGiornaleDiFondoEpsonFP = New ErroriECRStru
        Registratore = RegistratoreSet

        ' Gestione degli Errori *
        On Error Resume Next
        Dim GiaAperto As Boolean
        '
        ' Apro la Porta Seriale
        '
        If Registratore.Connessione = ConnectionType.Seriale Then
            GiaAperto = Comm.IsOpen
            If Not GiaAperto Then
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
            GiaAperto = Connected
            If Not GiaAperto Then
                If Registratore.IPAddress <> "" Then
                    Connected = False
                    LanECR = New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    LanECR.ReceiveTimeout = 1000
                    Dim TimeOutQuery As Long = TimeGet()
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Inizio collegamento " & Registratore.IPAddress & ":" & Registratore.SocketPort)
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    Do While (TimeOutQuery + 4000) Mod 86400000 > TimeGet()
                        Application.DoEvents()
                        If LanECR.Connected Then
                            Connected = True
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Collegamento effettuato " & Registratore.IPAddress & ":" & Registratore.SocketPort)
                            Exit Do
                        End If
                    Loop
                    If Connected = False Then
                        ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile exit connessione")
                        StampaGiornaleDiFondoEpsonFP.Esito = ECRErrors.ECRNONinRete
                        GoTo StampaGiornaleDiFondoEpsonFP_Error
                    End If
                Else
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile exit connessione")
                    StampaGiornaleDiFondoEpsonFP.Esito = ECRErrors.ECRNONinRete
                    GoTo StampaGiornaleDiFondoEpsonFP_Error
                End If

            End If
        End If

        Dim StringaCassa As String
        Dim res As Short

        ' Same date layout as the fiscal memory report, after the prefix "309901".
        StringaCassa = "309901" & Format(DataDal, "ddMMyy") & Format(DataAl, "ddMMyy")

        res = InviaEpson(StringaCassa, False)

        If res = 22 Then
            StampaGiornaleDiFondoEpsonFP.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
        ElseIf res <> -1 Then
            StampaGiornaleDiFondoEpsonFP.Esito = ECRErrors.StampanteInErrore
        Else
            StampaGiornaleDiFondoEpsonFP.Esito = ECRErrors.EsitoOK
        End If

StampaGiornaleDiFondoEpsonFP_Error:
        ' Chiudo la Porta di comunicazione se richiesto
        '
        If Not GiaAperto Then
            If Registratore.Connessione = ConnectionType.Seriale Then
                Comm.Close()
            Else
                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Disconnect stampante")
                LanECR.Disconnect(True)
                LanECR.Close()
            End If
            Connected = False
        End If
        ' Disabilito la gestione degli errori
        On Error GoTo 0

        ScriviLOG(Now & vbCrLf & "Esito: " & GetEnumDescription(Of ECRErrors)(StampaGiornaleDiFondoEpsonFP.Esito) & vbCrLf & vbCrLf)

    End Function

    ''' <summary>
    ''' Reads the register clock with "4201" and returns it in Dati as text in "dd/MM/yyyy HH:mm"
    ''' form. It does not look for a link that is already open, and its cleanup closes the link
    ''' without a GiaAperto check.
    ''' </summary>
    Public Function LeggiDataCassaEpsonFP(ByRef RegistratoreSet As ECRStructure, ByVal Tipo As Short) As ErroriECRStru
        ' ***************************************************************************
        '
        ' Nome Funzione : LeggiDataCassaEpsonFP
        '
        '
        ' Valori di ritorno : Codice di errore
        '                   > 0 : Errore
        '                   = 0 : Tutto OK
        '
        '
        '****************************************************************************
        Registratore = RegistratoreSet
        LeggiDataCassaEpsonFP = New ErroriECRStru
        ' Gestione degli Errori *
        On Error Resume Next
        '
        ' Apro la Porta Seriale
        '
        If Registratore.Connessione = ConnectionType.Seriale Then
            ' The port is configured and opened without being closed first. If it is already open,
            ' the setters and Open fail silently under On Error Resume Next and the port keeps its
            ' earlier settings.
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
            If Registratore.IPAddress <> "" Then
                Connected = False
                LanECR = New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                LanECR.ReceiveTimeout = 1000
                Dim TimeOutQuery As Long = TimeGet()
                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Inizio collegamento " & Registratore.IPAddress & ":" & Registratore.SocketPort)
                LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                ' The LAN connect wait here is only 1000 ms.
                Do While (TimeOutQuery + 1000) Mod 86400000 > TimeGet()
                    Application.DoEvents()
                    If LanECR.Connected Then
                        Connected = True
                        ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Collegamento effettuato " & Registratore.IPAddress & ":" & Registratore.SocketPort)
                        Exit Do
                    End If
                Loop
                If Connected = False Then
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile exit connessione")
                    LeggiDataCassaEpsonFP.Esito = ECRErrors.ECRNONinRete
                    GoTo LeggiDataCassaEpsonFP_Error
                End If
            Else
                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile exit connessione")
                LeggiDataCassaEpsonFP.Esito = ECRErrors.ECRNONinRete
                GoTo LeggiDataCassaEpsonFP_Error
            End If

        End If

        Dim StringaCassa As String
        Dim res As Short

        StringaCassa = "4201"
        res = InviaEpson(StringaCassa, False)


        ' If the echo is missing, StringaEco stays as the whole reply and is used only if it
        ' happens to be exactly ten characters long.
        If InStr(StringaEco, "4201") > 0 Then
            StringaEco = Mid(StringaEco, InStr(StringaEco, "4201") + 4, 10)
        End If


        If Len(StringaEco) = 10 Then
            ' Ten characters DDMMYYhhmm become "DD/MM/", then 2000 plus YY, then " hh:mm". A
            ' result that is not a valid date leaves Dati empty with StampanteInErrore. Any other
            ' length leaves Esito as it was when created.
            LeggiDataCassaEpsonFP.Dati = Mid(StringaEco, 1, 2) & "/" & Mid(StringaEco, 3, 2) & "/" & 2000 + Val(Mid(StringaEco, 5, 2)) & " " & Mid(StringaEco, 7, 2) & ":" & Mid(StringaEco, 9, 2)
            If IsDate(LeggiDataCassaEpsonFP.Dati) Then
                LeggiDataCassaEpsonFP.Esito = ECRErrors.EsitoOK
            Else
                LeggiDataCassaEpsonFP.Dati = ""
                LeggiDataCassaEpsonFP.Esito = ECRErrors.StampanteInErrore
            End If
        End If

LeggiDataCassaEpsonFP_Error:
        ' Chiudo la Porta di comunicazione se richiesto
        '
        If Registratore.Connessione = ConnectionType.Seriale Then
            Comm.Close()
        Else
            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Disconnect stampante")
            LanECR.Disconnect(True)
            LanECR.Close()
        End If
        Connected = False
        ' Disabilito la gestione degli errori
        On Error GoTo 0

    End Function

    ''' <summary>
    ''' Frames one command, sends it, waits for a reply ending in ETX and returns the result as
    ''' text. It returns -1 for a good exchange, 22 for error code 03, 0 for unlisted error codes,
    ''' 99 after four sends with no reply, and special values for "107401" and code 9205. It parses
    ''' the Options string again on every call.
    ''' </summary>
    Private Function InviaEpson(ByVal Stringa As String, ByVal Eco As Boolean) As String
        ' ***************************************************************************
        '
        ' Nome Funzione : InviaEpson
        '
        ' Invia al Registratore la stringa comando
        '
        ' Parametri di ingresso :
        '       Stringa             Stringa da inviare opportunamente conpletata
        '                           ESCLUSO IL CHECKSUM
        '       Eco                 True : Attende l'eco ed il messaggio di elaborazione in corso
        '
        ' Valori di ritorno : Codice di errore
        '                   > 0 : Errore
        '                   = 0 : Tutto OK
        '
        '
        '****************************************************************************
        Static Data As String
        Dim CHKSum As String
        Dim Ritorno As Integer
        Dim Tempo, TempoAttesaMax As Long
        Dim CodiceComando As Integer
        Dim StringaControllo As String
        '
        ' Invio il comando al registratore e attendo risposta
        '
        Dim ArrayByte(0) As Byte

        ' Same positional parsing as in ScontrinoEpsonFP. This function has no error handler, so a
        ' non-numeric slot raises the error to the caller.
        If Registratore.Options <> "" Then

            Dim arr As String() = Registratore.Options.Split(New Char() {";"})

            If arr(0) <> "" Then
                Select Case arr(0)
                    Case "0"
                        OpzioniStampaVeloce = 0
                    Case "1"
                        OpzioniStampaVeloce = 1
                End Select
            End If
            If arr.Length > 1 Then
                If arr(1) <> "" Then
                    Select Case arr(1)
                        Case "0"
                            opzioniCassetto = 0
                        Case "1"
                            opzioniCassetto = 1
                    End Select
                End If
            End If
            If arr.Length > 2 Then
                If arr(2) <> "" Then
                    Select Case arr(2)
                        Case "0"
                            OpzioniStampabufferizzata = 0
                        Case "1"
                            OpzioniStampabufferizzata = 1
                        Case "2"
                            OpzioniStampabufferizzata = 2
                        Case Else

                    End Select
                End If
            End If
            If arr.Length > 3 Then
                If arr(3) <> "" Then
                    Select Case arr(3)
                        Case "0"
                            LunghezzaDescrizione = 0
                        Case Else
                            LunghezzaDescrizione = Int32.Parse(arr(3))
                    End Select
                End If
            End If
            If arr.Length > 4 Then
                If arr(4) <> "" Then
                    Select Case arr(4)
                        Case "0"
                            AttesaScontrino = 0
                        Case Else
                            AttesaScontrino = Int32.Parse(arr(4))
                    End Select
                End If
            End If
            If arr.Length > 5 Then
                If arr(5) <> "" Then
                    Select Case arr(5)
                        Case "0"
                            TimeoutScontrino = 2000
                        Case Else
                            If Int32.Parse(arr(5)) < 2000 Then
                                TimeoutScontrino = 2000
                            Else
                                TimeoutScontrino = Int32.Parse(arr(5))
                            End If
                    End Select
                End If
            End If
        End If

        ' Starts at -1 and goes up at the top of each pass, so the passes are numbered 0 to 3.
        Ritorno = -1
        StringaEco = ""


        Dim StringaLetta As String

        StringaLetta = Stringa

        ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Comando: " + Stringa)


        ' The first four characters choose the extra wait. "300101" gives 3001 and 10000 ms,
        ' "106501" gives 1065 and 3000 ms, "102801" gives 1028 and 5000 ms, and "105001" matches
        ' no case and gets 0.
        CodiceComando = Val(Left(StringaLetta, 4))
        Select Case CodiceComando

            Case 3001
                TempoAttesaMax = 10000

            Case 2001 'pagamenti
                TempoAttesaMax = 5000

            Case 1028 'apertura cassetto
                TempoAttesaMax = 5000

            Case 1065 'chiusura scontrino
                TempoAttesaMax = 3000

            Case Else
                TempoAttesaMax = 0

        End Select


        Do
            Ritorno = Ritorno + 1
            ' Preparo la stringa da inviare
            '
            ' XX=Contatore dei pacchetti
            '
            '
            '
            ' Questa soluzione può provocare il blocco della stampante in quanto non prevede
            ' l'incremento del contatore dei comandi della stampante

            Counter = Counter + 1
            If Counter > 99 Then Counter = 0
            ' Counter 7 gives "07". Counter 99 becomes 100, which resets to 0 and gives "00".
            StringaControllo = Right("00" & CStr(Counter), 2)
            ' Frame layout: STX, two-digit counter, "E", the command, a two-digit checksum, ETX.
            Stringa = Chr(STX) & StringaControllo & "E" & StringaLetta
            '
            ' Completo la stringa con il CHKSum
            '
            CHKSum = CreaCHKSum(Stringa)

            Stringa = Stringa & CHKSum & Chr(ETX)

            '
            ' Invio al registratore
            '
            If Registratore.Connessione = ConnectionType.Seriale Then
                Comm.Write(Stringa)
            Else
                ' The text goes out as bytes in the system default encoding, and replies are
                ' decoded the same way.
                LanECR.Send(System.Text.Encoding.Default.GetBytes(Stringa))
            End If

            Aspetta(50)
            '
            ' Imposto il tempo massimo oltre il quale esce senza attendere ulteriori risposte
            '
            Tempo = TimeGet()


            If TimeoutScontrino <= 1500 Then
                TimeoutScontrino = 1500
            End If
            '
            ' Attendo la risposta della stampante
            '
            Do While (Tempo + TimeoutScontrino + TempoAttesaMax) Mod 86400000 > TimeGet()
                '
                ' Controllo la presenza di caratteri sulla seriale.
                '
                If Registratore.Connessione = ConnectionType.Seriale Then
                    ' Serial reads take every pending character at once. The LAN branch below
                    ' takes one byte per pass into the one-element ArrayByte. The loop stops at
                    ' the first ETX, or at a deadline of TimeoutScontrino plus the extra wait.
                    If Comm.BytesToRead > 0 Then
                        Data += Comm.ReadExisting
                    End If
                Else
                    ' Socket errors during the read are swallowed, so the loop just runs on to its
                    ' deadline.
                    Try
                        If LanECR.Available > 0 Then
                            LanECR.Receive(ArrayByte)
                            Data += System.Text.Encoding.Default.GetString(ArrayByte)
                        End If
                    Catch
                    End Try


                End If

                If InStr(Data, ChrW(3)) > 0 Then
                    Exit Do
                End If

            Loop
            '
            ' Controllo se ho ricevuto l'eco e trio-preposto chr(129)
            '
            StringaEco = Data
            If StringaEco <> "" Then ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Echo Comando: (" & CodiceComando & ") " & StringaEco)
            Application.DoEvents()
            ' A reply containing ETX is processed. Without one, the command is sent again, up to
            ' four sends in total, after which 99 is returned.
            If InStr(Data, ChrW(3)) > 0 Then
                ' Waits a third of the extra time after the reply: 10000 gives 3333 ms, 3000 gives
                ' 1000 ms, and 0 gives none.
                Aspetta(CInt(TempoAttesaMax / 3))
                If Registratore.Connessione = ConnectionType.Seriale Then
                    ' Serial replies are acknowledged with ACK (6). Nothing is sent back on a LAN
                    ' link.
                    Comm.Write(ChrW(6))
                Else

                End If
                If InStr(Data, "ERR") > 0 Then
                    ' Takes the two characters that start five places after the start of "ERR".
                    StringaControllo = Mid(Data, InStr(Data, "ERR") + 5, 2)
                    Select Case StringaControllo
                        Case "03"
                            InviaEpson = 22
                            Data = ""
                            Exit Function
                        ' For these codes Data is cleared and execution falls through to the
                        ' checks below, so the call ends with -1, like a clean reply.
                        Case "02", "04", "05", "06", "28" '04 - Invalid command parameter e 05 - Function already processed
                            '28 - Refund addition not permitted
                            '
                            ' Ripredispongo il comando
                            '
                            Data = ""
                        Case Else
                            InviaEpson = 0
                            Data = ""
                            Exit Function
                    End Select
                End If

                ' For the exact command "107401", returns the five characters that start 20 places
                ' after the reply's STX. VerificaStato splits them into digits.
                If StringaLetta = "107401" Then
                    Dim InizioEcoComando As Short = InStr(Data, ChrW(2))
                    InviaEpson = Mid(Data, InizioEcoComando + 20, 5)
                    Data = ""
                    Exit Function
                End If
                ' Returns -1 when the character eight places after STX is 0, 1, 5 or 6, and
                ' returns that character otherwise.
                If CodiceComando = 9205 Then
                    Dim InizioEcoComando As Short = InStr(StringaEco, ChrW(2))
                    StringaControllo = Mid(StringaEco, InizioEcoComando + 8, 1)

                    Select Case StringaControllo
                        Case 0, 1, 5, 6
                            InviaEpson = -1

                        Case Else
                            InviaEpson = StringaControllo

                    End Select
                    Data = ""
                    Exit Function
                End If

                If CodiceComando = 1051 Then
                    SubTotal = 0.0

                    SubTotal = Val(Mid(Data, InStr(Data, "1051") + 6, 9)) / 100
                End If

                ' StringaResult receives the raw reply of each exchange that reaches this point.
                StringaResult = StringaEco

                Data = ""
            Else
                ' Example: when nothing arrives, passes 0, 1 and 2 each send again, and pass 3
                ' returns 99.
                Data = ""
                If Ritorno <> 3 Then
                    Continue Do
                Else
                    InviaEpson = 99
                    Exit Function
                End If
            End If
            Exit Do
        Loop

        ' The extra 100 ms applies only on this success path, after a status check in
        ' ScontrinoEpsonFP set the flag.
        If PrimaRiga Then
            Aspetta(100)
            PrimaRiga = False
        End If

        Aspetta(1)
        InviaEpson = -1

    End Function

    ''' <summary>
    ''' Adds the character codes of every character from position 2 on, skipping STX, and keeps the
    ''' last two decimal digits. For STX followed by "01E4201", the codes 48, 49, 69, 52, 50, 48, 49
    ''' add up to 365, which gives "65".
    ''' </summary>
    Private Function CreaCHKSum(ByVal Stringa As String) As String
        ' ***************************************************************************
        '
        ' Nome Funzione : CreaCHKSum
        '
        ' Crea il CHKSum generale per il comando
        '
        ' Parametri di ingresso :
        '       Stringa             Stringa da controllare
        '
        ' Valori di ritorno : Codice di errore
        '                   > 0 : Errore
        '                   = 0 : Tutto OK
        '
        '
        '****************************************************************************
        Dim lunghezza, TotaleChr As Integer
        Dim W_CheckSum As Long
        lunghezza = Len(Stringa)
        For TotaleChr = 2 To lunghezza
            W_CheckSum = W_CheckSum + Asc(Mid(Stringa, TotaleChr, 1))
        Next TotaleChr
        W_CheckSum = W_CheckSum Mod 100
        ' Values below 10 get a leading zero, so 7 becomes "07".
        CreaCHKSum = Right("00" & CStr(W_CheckSum), 2)

    End Function

    ''' <summary>
    ''' Sends one framed display command the same way as InviaEpson, but with no retries and no
    ''' result. It waits at most 1000 ms for an ETX, then sends ACK on either link type and logs the
    ''' reply. If nothing arrives, it returns without a message.
    ''' </summary>
    Private Sub InviaDisplay(ByVal Stringa As String)
        ' ***************************************************************************
        '
        ' Nome Funzione : InviaDisplay
        '
        ' Invia al Registratore la stringa comando diretta al DISPLAY
        '
        ' Parametri di ingresso :
        '       Stringa             Stringa da inviare opportunamente conpletata
        '                           ESCLUSO IL CHECKSUM
        '
        ' Valori di ritorno : Codice di errore
        '                   > 0 : Errore
        '                   = 0 : Tutto OK
        '
        '
        '****************************************************************************
        Dim CHKSum As String
        Dim Tempo As Long
        Dim ContatoreComando As String
        Dim comando As String
        Dim ArrayByte(0) As Byte

        comando = Stringa
        '
        ' Preparo la stringa da inviare
        '
        Counter = Counter + 1
        If Counter > 99 Then Counter = 0
        ContatoreComando = Right("00" & CStr(Counter), 2)
        comando = Chr(STX) & ContatoreComando & "E" & comando
        '
        ' Completo la stringa con il CHKSum
        '
        CHKSum = CreaCHKSum(comando)

        comando = comando & CHKSum & Chr(ETX)
        '
        ' Se richiesto stampo la stringa comando
        ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Comando: " + comando)
        '
        ' Invio al registratore
        '
        If Registratore.Connessione = ConnectionType.Seriale Then
            Comm.Write(comando)
        Else
            LanECR.Send(System.Text.Encoding.Default.GetBytes(comando))
        End If

        Aspetta(50)
        '
        ' Imposto il tempo massimo oltre il quale esce senza attendere ulteriori risposte
        '
        Dim i As String = ""
        Tempo = TimeGet()
        '
        ' Attendo la risposta della stampante
        '
        Do While (Tempo + 1000) Mod 86400000 > TimeGet()
            If Registratore.Connessione = ConnectionType.Seriale Then
                If Comm.BytesToRead > 0 Then
                    i += Comm.ReadExisting

                End If
            Else
                Try
                    If LanECR.Available > 0 Then
                        LanECR.Receive(ArrayByte)
                        i += System.Text.Encoding.Default.GetString(ArrayByte)
                    End If
                Catch
                End Try

            End If
            If InStr(i, ChrW(3)) > 0 Then
                If Registratore.Connessione = ConnectionType.Seriale Then
                    Comm.Write(ChrW(6))
                Else
                    LanECR.Send(System.Text.Encoding.Default.GetBytes(ChrW(6)))

                End If
                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Echo Comando: (" & comando & ") " & i)

                i = ""
                Exit Sub
            End If
        Loop
    End Sub


    '****************************************************************************
    '
    Private Function VerificaStato() As Integer
        '****************************************************************************

        Dim Risposta As String
        Dim Errore, Mancanza, Generico As Byte

        ' Returns -1 when the printer can print, 99 when it does not answer,
        ' VerificaEpson.CoperchioAperto for an open cover and 0 for the other blocking states. GDFE
        ' is cleared first, so only this check can set it for the coming receipt.
        VerificaStato = VerificaEpson.StampanteOK
        GDFE = False
        ' Sent before the status query. Its result is checked only for the no-reply value.
        Risposta = InviaEpson("108801", False)
        Aspetta(50)
        ' InviaEpson returns text, so the no-reply result is compared as "99".
        If Risposta = "99" Then
            VerificaStato = 99
            Exit Function
        Else
            Risposta = InviaEpson("107401", False)
            '
            '
            '1 numero= E
            '
            If Risposta = "99" Then
                VerificaStato = 99
                Exit Function
            End If
            ' Val of single characters. For an answer "01030", Errore is 0, Generico 1 and
            ' Mancanza 3.
            Errore = Val(Left(Risposta, 1))
            Generico = Val(Mid(Risposta, 2, 1))
            Mancanza = Val(Mid(Risposta, 4, 1))
            Select Case Errore
                Case 0
                    VerificaStato = VerificaEpson.StampanteOK
                Case 2 'N = Manca carta
                    '
                    ' Pulisco il display da vecchi messaggi
                    '
                    StringaDisplay1 = Left("MANCA CARTA" & Space(20), 20)
                    StringaDisplay2 = Space(20)
                    InviaDisplay("1062012" & StringaDisplay1 & StringaDisplay2 & "01")
                Case 3 'O = Coperchio aperto
                    '
                    ' Pulisco il display da vecchi messaggi
                    '
                    StringaDisplay1 = Left("COPERCHIO APERTO" & Space(20), 20)
                    StringaDisplay2 = Space(20)
                    InviaDisplay("1062012" & StringaDisplay1 & StringaDisplay2 & "01")
                    VerificaStato = VerificaEpson.CoperchioAperto
                    GoTo VerificaStato_error
            End Select

            Select Case Generico
                Case 0 'Normale
                    VerificaStato = VerificaEpson.StampanteOK
                Case 1
                    VerificaStato = VerificaEpson.StampanteOK '
                    ' Printing may go on, but GDFE makes the receipt add its warning block at the
                    ' end.
                    GDFE = True
                Case 2 'GDFE da formattare
                    '
                    ' Pulisco il display da vecchi messaggi
                    '
                    StringaDisplay2 = Left("GDFE da formattare" & Space(20), 20)
                    StringaDisplay1 = Space(20)
                    InviaDisplay("1062012" & StringaDisplay1 & StringaDisplay2 & "01")
                    ' Each of these states shows its message and sets 0. The Mancanza check below
                    ' can still change the result.
                    VerificaStato = 0
                Case 3 'GDFE precedente
                    '
                    ' Pulisco il display da vecchi messaggi
                    '
                    StringaDisplay2 = Left("GDFE precedente" & Space(20), 20)
                    StringaDisplay1 = Space(20)
                    InviaDisplay("1062012" & StringaDisplay1 & StringaDisplay2 & "01")
                    VerificaStato = 0
                Case 4 'Matricola Fiscale errata
                    '
                    ' Pulisco il display da vecchi messaggi
                    '
                    StringaDisplay2 = Left("Matricola Fiscale errata" & Space(20), 20)
                    StringaDisplay1 = Space(20)
                    InviaDisplay("1062012" & StringaDisplay1 & StringaDisplay2 & "01")
                    VerificaStato = 0
                Case 5 'GDFE esaurito
                    '
                    ' Pulisco il display da vecchi messaggi
                    '
                    StringaDisplay2 = Left("GDFE esaurito" & Space(20), 20)
                    StringaDisplay1 = Space(20)
                    InviaDisplay("1062012" & StringaDisplay1 & StringaDisplay2 & "01")
                    VerificaStato = 0

            End Select

            ' Runs last, so Mancanza 1 sets StampanteOK even when Generico set 0 above.
            Select Case Mancanza
                Case 1 'Scontrino non terminato
                    VerificaStato = VerificaEpson.StampanteOK

                Case 0, 3, 5 'Stampa normale, Stazione N.F, Stazione Scon e N.F.
                    '
                    ' Verifico se è uno scontrino RT non terminato
                    '
                    If InviaEpson("102801", False) <> -1 Then VerificaStato = 0
                    Aspetta(5)
                Case 2
                    ' Same rule with a different check command: only its failure changes the
                    ' result, to 0.
                    If InviaEpson("106501", False) <> -1 Then VerificaStato = 0
            End Select
        End If
VerificaStato_error:
    End Function

    ''' <summary>
    ''' Wraps InviaEpson with a 0-for-success convention: 22 becomes 1010, -1 becomes 0, and
    ''' anything else becomes 1099.
    ''' </summary>
    Private Function PrintECR(ByVal Stringa As String, ByRef progressivo As Short) As Short
        ' ***************************************************************************
        '
        ' Nome Funzione : PrintECR
        '
        ' Invia al Registratore la stringa comando
        '
        ' Parametri di ingresso :
        '       Stringa             Stringa da inviare opportunamente conpletata
        '                           ESCLUSO IL CHECKSUM
        '
        ' Valori di ritorno : Codice di errore
        '                   > 0 : Errore
        '                   = 0 : Tutto OK
        '
        '
        '****************************************************************************
        PrintECR = -1
        ' The counter is only advanced. It is not placed into the command.
        progressivo += 1
        Dim Ritorno As Short
        Ritorno = CShort(InviaEpson(Stringa, False))
        If Ritorno = 22 Then
            PrintECR = 1010
        ElseIf Ritorno <> -1 Then
            PrintECR = 1099
        ElseIf Ritorno = -1 Then
            PrintECR = 0
        End If


    End Function
    ''' <summary>
    ''' Empty BeginConnect callback. The connect code detects completion by polling
    ''' LanECR.Connected.
    ''' </summary>
    Public Sub RitornoSocket(ByVal asyncresult As IAsyncResult)

    End Sub

    '***************************************************
    '
    ' Ritorna Lo stato della stampante fiscale RT
    '
    '**************************************************
    Public Function GetStatoRT_EpsonFP(ByRef RegistratoreSet As ECRStructure) As StatoRTStru
        ' Fills a StatoRTStru from three queries: "113801" for state and pending files, "321701"
        ' for the serial, and "107701" for journal occupancy. A failed first query jumps to the
        ' cleanup without setting Esito.
        Registratore = RegistratoreSet
        GetStatoRT_EpsonFP = New StatoRTStru

        ' Gestione degli Errori *
        On Error Resume Next
        Dim GiaAperto As Boolean
        '
        ' Apro la Porta Seriale
        '
        If Registratore.Connessione = ConnectionType.Seriale Then
            GiaAperto = Comm.IsOpen
            If Not GiaAperto Then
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
            GiaAperto = Connected
            If Not GiaAperto Then
                If Registratore.IPAddress <> "" Then
                    Connected = False
                    LanECR = New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    LanECR.ReceiveTimeout = 1000
                    Dim TimeOutQuery As Long = TimeGet()
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Inizio collegamento " & Registratore.IPAddress & ":" & Registratore.SocketPort)
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    Do While (TimeOutQuery + 4000) Mod 86400000 > TimeGet()
                        Application.DoEvents()
                        If LanECR.Connected Then
                            Connected = True
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Collegamento effettuato " & Registratore.IPAddress & ":" & Registratore.SocketPort)
                            Exit Do
                        End If
                    Loop
                    If Connected = False Then
                        ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile exit connessione")
                        GetStatoRT_EpsonFP.Esito = ECRErrors.ECRNONinRete
                        GoTo GetStatoRT_EpsonFP_Error
                    End If
                Else
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile exit connessione")
                    GetStatoRT_EpsonFP.Esito = ECRErrors.ECRNONinRete
                    GoTo GetStatoRT_EpsonFP_Error
                End If

            End If
        End If

        Dim StringaCassa As String

        Dim res As Short
        Dim StatoLocale As String = ""
        StringaCassa = "113801"
        res = InviaEpson(StringaCassa, False)

        If res <> -1 Then
            GoTo GetStatoRT_EpsonFP_Error
        End If
        ' Keeps only the text after the "113801" echo, so the positions below count from the first
        ' field of the answer.
        StringaEco = Mid(StringaEco, InStr(StringaEco, "113801") + 6)
        StatoLocale = Mid(StringaEco, 1, 1) '0 locale, 1 centrale
        Dim Valore As String = Mid(StringaEco, 2, 2) 'stato 0 = aperto, 1 = aggiornamento chiusura in corso, 2 o più = chiusura in corso 
        '
        If Val(Valore) = 2 Then
            GetStatoRT_EpsonFP.IDStato = 4 ' chiusura giornaliera in corso
        Else
            GetStatoRT_EpsonFP.IDStato = 0 ' stato normale
        End If
        Valore = Mid(StringaEco, 6, 1) ' Files pendenti
        Valore = Mid(StringaEco, 7, 4) ' Files pendenti
        ' Val of characters 7 to 10, so "0012" gives 12.
        GetStatoRT_EpsonFP.FilesPendenti = CInt((Val(Valore)))
        ' Character 7 is also the first digit of the count read above. When it is "1", the count
        ' is discarded and IDStato becomes 6.
        If Mid(StringaEco, 7, 1) = "1" Then  'Memoria fiscale piena
            GetStatoRT_EpsonFP.IDStato = 6
            GetStatoRT_EpsonFP.FilesPendenti = 0
        End If


        '
        StringaCassa = "321701"
        res = InviaEpson(StringaCassa, False)
        If res = 22 Then
            GetStatoRT_EpsonFP.Esito = ECRErrors.ECR_ErroreFunzioneNonAbilitata
            GoTo GetStatoRT_EpsonFP_Error
        ElseIf res <> -1 Then
            GetStatoRT_EpsonFP.Esito = ECRErrors.StampanteOccupata
            GoTo GetStatoRT_EpsonFP_Error
        End If
        Dim risp2 As String = Mid(StringaEco, InStr(StringaEco, "321701") + 6, 10)

        '1. se statoLocale = "0" allora la matricola è quella fiscale altrimenti ultimo carattere mette il carattere per la matricola 

        If StatoLocale <> "" Then 'la matricola va presa quella con la E dopo
            GetStatoRT_EpsonFP.Matricola = MyRight(risp2, 2) & StatoLocale & Mid(risp2, 7, 2) & Mid(risp2, 1, 6)
        Else 'statoLocale = "" la matricola è quella centrale
            GetStatoRT_EpsonFP.Matricola = MyRight(risp2, 2) & IIf(InStr(risp2, "EA") = 0, "M", "I") & Mid(risp2, 7, 2) & Mid(risp2, 1, 6)
        End If
        ' Stays -1 when "107701" fails.
        GetStatoRT_EpsonFP.OccupazioneDGFE = -1
        '
        StringaCassa = "107701"
        res = InviaEpson(StringaCassa, False)
        If res = -1 Then
            ' Takes two characters that start seven places after "1077", skipping the four echoed
            ' digits and three more.
            GetStatoRT_EpsonFP.OccupazioneDGFE = CInt(Val(Mid(StringaEco, InStr(StringaEco, "1077") + 4 + 3, 2)))
        End If
        '
        GetStatoRT_EpsonFP.Esito = ECRErrors.EsitoOK
GetStatoRT_EpsonFP_Error:
        ' Chiudo la Porta di comunicazione Se richiesto
        '
        If Not GiaAperto Then
            If Registratore.Connessione = ConnectionType.Seriale Then
                Comm.Close()
            Else
                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Disconnect stampante")
                LanECR.Disconnect(True)
                LanECR.Close()
            End If
            Connected = False
        End If
        ' Disabilito la gestione degli errori
        On Error GoTo 0
    End Function


    '*************************************************************
    '
    '   Effettua sull'RT Una operazione di annullo.
    '
    '*************************************************************
    Public Function Annullo_EpsonFP(ByRef Registratoreset As ECRStructure, ByVal MatricolaAnnullo As String, ByVal DataAnnullo As Date, ByVal Chiusura As Integer, ByVal nScontrino As Integer) As ErroriECRStru
        ' Voids an earlier RT document with "92052" followed by its serial, date, receipt number
        ' and closure. When the reply character is "0", it then prints a text line naming the
        ' voided document.
        Annullo_EpsonFP = New ErroriECRStru
        ' Starts as NONEseguito, so any jump to the cleanup before a result is known returns that
        ' value.
        Annullo_EpsonFP.Esito = ECRErrors.NONEseguito
        '
        ' ********** APERTURA DEL COLLEGAMENTO
        Registratore = Registratoreset
        ' Gestione degli Errori *
        On Error Resume Next
        Dim GiaAperto As Boolean
        '
        ' Apro la Porta Seriale
        '
        If Registratore.Connessione = ConnectionType.Seriale Then
            GiaAperto = Comm.IsOpen
            If Not GiaAperto Then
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
            GiaAperto = Connected
            If Not GiaAperto Then
                If Registratore.IPAddress <> "" Then
                    Connected = False
                    LanECR = New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    LanECR.ReceiveTimeout = 1000
                    Dim TimeOutQuery As Long = TimeGet()
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Inizio collegamento " & Registratore.IPAddress & ":" & Registratore.SocketPort)
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    Do While (TimeOutQuery + 4000) Mod 86400000 > TimeGet()
                        Application.DoEvents()
                        If LanECR.Connected Then
                            Connected = True
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Collegamento effettuato " & Registratore.IPAddress & ":" & Registratore.SocketPort)
                            Exit Do
                        End If
                    Loop
                    If Connected = False Then
                        ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile exit connessione")
                        Annullo_EpsonFP.Esito = ECRErrors.ECRNONinRete
                        GoTo Annullo_EpsonFP_Error
                    End If
                Else
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Stampante non raggiungibile exit connessione")
                    Annullo_EpsonFP.Esito = ECRErrors.ECRNONinRete
                    GoTo Annullo_EpsonFP_Error
                End If

            End If
        End If
        '
        ' ********** INVIO DEI DATI DELL'ARTICOLO
        Dim StringaCassa As String

        Dim res As Short
        ' Same field order as the refund reference: serial, date as ddMMyyyy, four-digit receipt
        ' number, four-digit closure.
        StringaCassa = "92052" & _
            MatricolaAnnullo & _
            Format(DataAnnullo, "ddMMyyyy") & _
            MyRight("0000" & nScontrino, 4) & _
            MyRight("0000" & Chiusura, 4)
        res = InviaEpson(StringaCassa, False)
        If res <> -1 Then
            GoTo Annullo_EpsonFP_Error
        End If
        ' The single character after the first "9205" in the reply. Only "0" leads to the text
        ' line.
        Dim stat As String = Mid(StringaEco, InStr(StringaEco, "9205") + 4, 1)
        If stat = "0" Then 'annullo ok 
            ' Prints "ANNULLAMENTO N." with closure and receipt number and the date as dd-MM-yyyy,
            ' after the prefix "10780140111". If this fails, Esito stays NONEseguito.
            StringaCassa = "10780140111ANNULLAMENTO N." & MyRight("0000" & Chiusura, 4) & "-" & _
            MyRight("0000" & nScontrino, 4) & " del " & Format(DataAnnullo, "dd-MM-yyyy")
            Application.DoEvents()
            res = InviaEpson(StringaCassa, False)
            If res <> -1 Then
                GoTo Annullo_EpsonFP_Error
            End If
            Annullo_EpsonFP.Esito = ECRErrors.EsitoOK
        ElseIf stat = "1" Then 'head aperto
            Annullo_EpsonFP.Esito = ECRErrors.NONEseguito
        Else
            Annullo_EpsonFP.Esito = ECRErrors.NONEseguito
        End If

Annullo_EpsonFP_Error:
        '
        ' ********** CHIUSURA DEL COLLEGAMENTO
        ' Chiudo la Porta di comunicazione Se richiesto
        '
        If Not GiaAperto Then
            If Registratore.Connessione = ConnectionType.Seriale Then
                Comm.Close()
            Else
                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Disconnect stampante")
                LanECR.Disconnect(True)
                LanECR.Close()
            End If
            Connected = False
        End If
        ' Disabilito la gestione degli errori
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Frame delimiters. The reply scan looks for ChrW(3) directly.
    ''' </summary>
    Friend Const STX As Integer = 2
    Friend Const ETX As Integer = 3
    ''' <summary>
    ''' Err.Number after SerialPort.Open, as the sibling modules test it.
    ''' </summary>
    Enum ErrorCode
        PortOccupata = 5
        PortaInesistente = 57
        ''' <summary>
        ''' Stored in res when the LAN connect gives up. It is not an Err.Number from the port.
        ''' </summary>
        ServerNonTrovato = 8
    End Enum
    ''' <summary>
    ''' Results of VerificaStato.
    ''' </summary>
    Enum VerificaEpson
        StampanteOK = -1
        MancaCarta = 2
        CoperchioAperto = 3
    End Enum
    ''' <summary>
    ''' ContoStru.Tipo row codes, the same as the other modules and H2000RT's CONTODETTTYPE.
    ''' </summary>
    Enum TipoDett
        Item = 1
        Reparto = 2
        PrimoSconto = 3
        Sconto = 4
        SecondoSconto = 5
        Maggiorazione = 6
        ''' <summary>
        ''' Negative codes mark payment rows: -1 carries a raw 11- or 16-character payment command,
        ''' and -2 carries an amount sent with "108401".
        ''' </summary>
        Pagamento = -1
        ContoEsplicito = -2
        Commento1 = 20
        Commento2 = 21
        AcquisizioneBarcode = 22
        PagamentoApertoFisso = 23
        Cliente = 24
    End Enum
End Module
''' <summary>
''' Payment kinds in ContoStru.RepartoCassa for Epson (1, cash, falls to Case Else).
''' </summary>
Public Enum TipoCassa
    ''' <summary>
    ''' Values 2 to 7 choose the "108401" tails in ScontrinoEpsonFP. Any other value is sent with
    ''' the cash tail "0001".
    ''' </summary>
    Assegni = 2
    CartaCredito = 3
    VoucherToSeller = 4
    BuoniPastoToSeller = 5
    TicketMaxFast = 6
    SpecialPaymentItaly = 7
End Enum
