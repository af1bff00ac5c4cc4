' Drives an electronic cash register over a serial port or a TCP socket. Most public functions
' copy the caller's settings into Registratore, open the link, check VerificaStato, send framed
' commands through InviaCustom and close the link at their EndIt label; some close it only if they
' opened it. InviaCustom wraps each payload with a sequence number and checksum, waits for ETX or
' NAK, and keeps the raw reply in StringaEco. It returns -1 for an acknowledged reply, 22 for
' ERR16, 99 for silence and 0 otherwise. Callers parse StringaEco after a tag such as "1511" or
' "1004" and map results onto ErroriECR. All functions share one SerialPort, one socket, the
' Connected flag and the option fields, so one call must finish before the next starts.
Imports System.IO.Ports
Imports System.Threading.Thread
Module CustomKRMod
    ''' <summary>
    ''' Holds the raw reply text of the latest InviaCustom call, which resets it to empty on every
    ''' send. Callers find a command tag in it, such as "1511" or "1004", and read fixed offsets
    ''' after that tag, so they must read it before the next send overwrites it.
    ''' </summary>
    Dim StringaEco As String
    ''' <summary>
    ''' Set by InviaCustom after an acknowledged 3004 or 3005 command from the nine characters at
    ''' reply position 11, negated unless position 10 holds "-".
    ''' </summary>
    Dim Rimanenza As Integer
    ''' <summary>
    ''' Two-digit frame sequence number shared by InviaCustom and InviaDisplay. Each frame
    ''' increments it first and wraps 99 to 0, so the first frame of the process carries "01".
    ''' </summary>
    Dim Counter As Short
    ''' <summary>
    ''' These option fields are filled from Registratore.Options by ScontrinoCustomKR, and options 4
    ''' and 5 also by GetStatoRT_CustomKR. They are module-level, so a value set by one call stays
    ''' in force for later calls whose Options omit that position or leave it empty.
    ''' </summary>
    Dim opzioniCassetto As Integer = 0
    Dim OpzioniStampaVeloce As Integer = 0
    ''' <summary>
    ''' Base wait in milliseconds for a LAN reply in InviaCustom. Both the Options parsers and
    ''' InviaCustom raise any value below 2000 to 2000.
    ''' </summary>
    Dim TimeoutScontrino As Integer = 2000
    Dim OpzioniStampabufferizzata As Integer = 0
    ''' <summary>
    ''' A value of 0 keeps the receipt row width at 44. Any other value becomes the width, raised to
    ''' 18 if it is smaller.
    ''' </summary>
    Dim LunghezzaDescrizione As Integer = 0
    ''' <summary>
    ''' When above zero, this value is passed to Aspetta before each item row of a receipt.
    ''' </summary>
    Dim AttesaScontrino As Integer = 0
    ''' <summary>
    ''' TCP socket, created anew on each LAN connect attempt. InviaCustom, InviaDisplay and
    ''' SvuotaBufferCustom use whichever instance is current.
    ''' </summary>
    Dim LanECR As System.Net.Sockets.Socket
    ''' <summary>
    ''' Set by the connect loops once LanECR reports it is connected, and cleared at every EndIt
    ''' that closes the link. The report functions read it to decide whether a LAN link already
    ''' exists.
    ''' </summary>
    Dim Connected As Boolean
    ''' <summary>
    ''' Device settings copied from the caller's structure at the start of each device function.
    ''' InviaCustom and InviaDisplay read its Connessione to choose between serial and socket, so it
    ''' must be set before any send.
    ''' </summary>
    Dim Registratore As ECRStructure
#Const DEBUG = 1
    ''' <summary>
    ''' A single serial port reused by every function. Its settings are rewritten from Registratore
    ''' before each Open.
    ''' </summary>
    Dim Comm As New SerialPort

    '************************************
    '*** FUNZIONI DI COMUNICAZIONE      *
    '************************************

    Public Function ComandoLiberoCustomKR(ByRef Registratoreset As ECRStructure, ByVal ComandoLibero As String) As ErroriECRStru
        ' Sends one payload built by the caller, with no status check. Over serial it reopens
        ' Comm; over LAN it pings and connects with retries. It then makes a single InviaCustom
        ' call.
        Debug.Print(ComandoLibero)
        'ComandoLibero=è in formato 4 byte id + dati
        Dim RitornoDaFunzione As ErroriECRStru = New ErroriECRStru
        Registratore = Registratoreset
        Dim Tentativi As Short = 0
        Dim RitornoFunz As Integer
        ' Errors are trapped from here on, so a failed Open leaves Err.Number set for the Select
        ' below instead of raising. Once the port is open, On Error GoTo 0 turns trapping off
        ' again.
        On Error Resume Next
        Tentativi = 0

        If Registratore.Connessione = ConnectionType.Seriale Then
            With Comm
                ' The port is closed first because a SerialPort will not accept a new PortName
                ' while it is open.
                If .IsOpen Then .Close()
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
                ' Err.Number after Open picks the result: 5 gives NoPortaCom, 57 gives
                ' NoProtocollo and any other non-zero code gives NoPrinter_DriverNotInstalled. The
                ' caller receives all three as PortaNONValida.
                Select Case Err.Number
                    Case 5
                        RitornoDaFunzione.Esito = ErroriECR.NoPortaCom
                        GoTo EndIt
                    Case 57
                        RitornoDaFunzione.Esito = ErroriECR.NoProtocollo
                        GoTo EndIt
                    Case Is <> 0
                        RitornoDaFunzione.Esito = ErroriECR.NoPrinter_DriverNotInstalled
                        GoTo EndIt
                End Select
                On Error GoTo 0
            End With
        Else
            'Modalità LAN
Prova:
            ' An empty IPAddress skips connecting and falls straight through to the send, which
            ' goes out on whatever LanECR holds. If that Send throws, InviaCustom catches it and
            ' returns 0.
            If Not Registratore.IPAddress = "" Then
                ' MyPing failures use the same Tentativi budget as failed connects. After four
                ' retries, 1000 apart here and 2000 apart after a timed-out connect, the result is
                ' SocketNonConnessa.
                If MyPing(Registratore.IPAddress, 500) Then
                    Connected = False
                    ' Each attempt builds a new socket because a closed Socket cannot be
                    ' reconnected. The ReceiveTimeout of 1000 bounds each single-byte Receive in
                    ' InviaCustom's LAN loop.
                    LanECR = New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
                    LanECR.ReceiveTimeout = 1000
                    Dim startx As Long = TimeGet()
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - " & "Inizio collegamento")
                    ' BeginConnect returns at once. RitornoSocket does nothing, so only the
                    ' polling loop below detects that the connection is complete.
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    ' Polls for up to 4000 after startx and calls Application.DoEvents on each
                    ' pass so the UI keeps pumping messages. The deadline is reduced modulo
                    ' 86400000 before it is compared with TimeGet.
                    Do While (startx + 4000) Mod 86400000 > TimeGet()
                        Application.DoEvents()
                        If LanECR.Connected Then
                            Connected = True
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - " & "Collegamento effettuato")
                            Exit Do
                        End If
                    Loop
                    If Not Connected Then
                        If Tentativi < 4 Then
                            LanECR.Disconnect(True)
                            LanECR.Close()
                            Aspetta(2000)
                            Tentativi += 1
                            GoTo Prova
                        Else
                            RitornoFunz = 5
                            RitornoDaFunzione.Esito = ErroriECR.SocketNonConnessa
                            GoTo EndIt
                        End If
                    End If
                    On Error GoTo 0
                Else
                    If Tentativi < 4 Then
                        Aspetta(1000)
                        Tentativi += 1
                        GoTo Prova
                    Else
                        RitornoFunz = 57
                        RitornoDaFunzione.Esito = ErroriECR.SocketNonConnessa
                        GoTo EndIt
                    End If
                End If
            Else
                Application.DoEvents()
            End If
        End If

        StringaEco = ""
        RitornoFunz = InviaCustom(ComandoLibero)

        ' A result of 99 means nothing came back within the wait, yet it is reported as AllOK just
        ' like an acknowledged reply. An ERR reply, ERR16, a fourth NAK or a failed write all give
        ' AllOK_withoutAction.
        If RitornoFunz = -1 OrElse RitornoFunz = 99 Then
            RitornoDaFunzione.Esito = ErroriECR.AllOK
        Else
            RitornoDaFunzione.Esito = ErroriECR.AllOK_withoutAction
        End If
' Every exit ends here. The link is always closed and Connected is cleared, with errors suppressed
' so that closing a port or socket that never opened does not raise.
EndIt:
        'Chiudi COM
        On Error Resume Next
        If Registratore.Connessione = ConnectionType.Seriale Then
            Comm.Close()
        Else
            LanECR.Disconnect(True)
            LanECR.Close()
        End If
        Connected = False
        On Error GoTo 0

        Return RitornoDaFunzione
    End Function

    Public Function ScontrinoCustomKR(ByRef Registratoreset As ECRStructure, ByVal Tipo As Short, ByRef ContoStampa() As ContoStru, ByVal QtaEsplicita As Boolean, ByVal ApriCassetto As Boolean, ByVal TipoCassa As Short, ByVal Appendice As String, ByVal ClienteCorrenteDoc As ClienteStru, ByVal Barcode As String, ByVal LotteryCode As String) As ErroriECRStru
        'Apre cassetto,stampa, chiude
        Dim RitornoDaFunzione As New ErroriECRStru
        ' FaseScontrino records the last step reached, so a caller can tell where a receipt
        ' stopped. The values are: 0 connect, 1 status, 2 RT reads, 3 the 70081 send, 4 items, 8
        ' variants, 5 to 7 adjustments, 9 tax code, 100 plus RepartoCassa for payments (100 for
        ' the default cash line), 11 closing, 10 appendix and 12 final.
        RitornoDaFunzione.FaseScontrino = 0
        Registratore = Registratoreset
        ' UBound is taken before the loop. The loop also stops at the first row that is Nothing or
        ' has Tipo 0, so the array may be larger than the receipt.
        Dim indicefinale As Integer = UBound(ContoStampa)
        Dim Indice, iRepartoAppoggio As Short
        Dim linea As String
        Dim Descrizione As String
        Dim Esito As Integer
        Dim t0 As Int64
        Dim Tentativi As Short = 0
        ' t0 and the Debug.Print lines time each phase from Environment.TickCount; they feed debug
        ' output only.
        t0 = Environment.TickCount
        On Error Resume Next
        Dim comando As String
        Tentativi = 0
        If Registratore.Connessione = ConnectionType.Seriale Then
            With Comm
                If .IsOpen Then .Close()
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
                Select Case Err.Number
                    Case 5
                        RitornoDaFunzione.Esito = ErroriECR.NoPortaCom
                        GoTo EndIt
                    Case 57
                        RitornoDaFunzione.Esito = ErroriECR.NoProtocollo
                        GoTo EndIt
                    Case Is <> 0
                        RitornoDaFunzione.Esito = ErroriECR.NoPrinter_DriverNotInstalled
                        GoTo EndIt
                End Select
                On Error GoTo 0
            End With
        Else
Prova:
            If Not Registratore.IPAddress = "" Then
                If MyPing(Registratore.IPAddress, 500) Then
                    Connected = False
                    LanECR = New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
                    LanECR.ReceiveTimeout = 1000
                    Dim startx As Long = TimeGet()
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - " & "Inizio collegamento")
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    Do While (startx + 4000) Mod 86400000 > TimeGet()
                        Application.DoEvents()
                        If LanECR.Connected Then
                            Connected = True
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - " & "Collegamento effettuato")
                            Exit Do
                        End If
                    Loop
                    If Not Connected Then
                        If Tentativi < 4 Then
                            LanECR.Disconnect(True)
                            LanECR.Close()
                            Aspetta(2000)
                            Tentativi += 1
                            GoTo Prova
                        Else
                            Esito = 5
                            RitornoDaFunzione.Esito = ErroriECR.SocketNonConnessa
                            GoTo EndIt
                        End If
                    End If
                    On Error GoTo 0
                Else
                    If Tentativi < 4 Then
                        Aspetta(1000)
                        Tentativi += 1
                        GoTo Prova
                    Else
                        Esito = 57
                        RitornoDaFunzione.Esito = ErroriECR.SocketNonConnessa
                        GoTo EndIt
                    End If
                End If
            Else
                Application.DoEvents()
            End If
        End If

        Debug.Print(Environment.TickCount - t0 & " - " & "Connessione")
        t0 = Environment.TickCount


        Descrizione = ""
        RitornoDaFunzione.FaseScontrino = 1
        ' VerificaStato returns -1 when printing may start, 1 for a 1009 status of 10, 2 for 01 or
        ' 11, 99 when 1009 got no reply, and otherwise 0. This Select turns 1 into FiscaleAperto
        ' and 2 into NonInAttesa.
        Esito = VerificaStato()

        Select Case Esito
            Case -1
            Case 1
                RitornoDaFunzione.Esito = ErroriECR.FiscaleAperto
                GoTo EndIt
            Case 2
                RitornoDaFunzione.Esito = ErroriECR.NonInAttesa
                GoTo EndIt
            Case Else
                ' Status 0 over Ethernet reconnects from Prova, using the same Tentativi budget as
                ' the connect retries. Over serial, or once that budget is spent, the result is
                ' UnknownError. Errors are trapped again, as on the first connect.
                If Registratore.Connessione = ConnectionType.Ethernet And Esito = 0 Then
                    If Tentativi < 4 Then
                        On Error Resume Next
                        LanECR.Disconnect(True)
                        LanECR.Close()
                        Aspetta(1000)
                        Tentativi += 1
                        GoTo Prova
                    End If
                End If
                RitornoDaFunzione.Esito = ErroriECR.UnknownError
                GoTo EndIt
        End Select

        Debug.Print(Environment.TickCount - t0 & " - " & "Stato")
        t0 = Environment.TickCount

        ' With RT set to 1, the device serial number and counters are read before printing.
        ' Matricola is the eleven characters starting five places after the "1511" tag. Chiusura
        ' is Val of the four characters after "1104" plus one, so 0041 gives 42.
        If Registratore.RT = 1 Then
            RitornoDaFunzione.FaseScontrino = 2
            comando = "1511"
            StringaEco = ""
            Esito = InviaCustom(comando, True)
            If Esito = -1 Then
                ' If the tag is missing, InStr gives 0 and Mid starts at character 5 of the whole
                ' echo, so Matricola is still filled from whatever text is there.
                Descrizione = Mid(StringaEco, InStr(StringaEco, "1511") + 5)
                RitornoDaFunzione.Matricola = MyLeft(Descrizione, 11)
            Else
                RitornoDaFunzione.Esito = ErroriECR.ErroreDiComunicazione
                GoTo EndIt
            End If

            comando = "1104"
            StringaEco = ""
            Esito = InviaCustom(comando, True)
            If Esito = -1 Then
                Descrizione = Mid(StringaEco, InStr(StringaEco, "1104") + 4)
                RitornoDaFunzione.Chiusura = Val(MyLeft(Descrizione, 4)) + 1
            Else
                RitornoDaFunzione.Esito = ErroriECR.ErroreDiComunicazione
                GoTo EndIt
            End If
            ' Resends 1004 while the device acknowledges but the echo lacks the tag, with
            ' Aspetta(500) between tries and no limit on how many tries are made. A send that does
            ' not return -1 leaves through BreakIt, which reports ErroreDiComunicazione.
            Do
                comando = "1004"
                StringaEco = ""
                Esito = InviaCustom(comando, True)
                If Esito = -1 Then
                    If InStr(StringaEco, "1004") = 0 Then
                        Aspetta(500)
                    Else
                        Exit Do
                    End If
                Else
                    GoTo BreakIt
                End If
            Loop
            Descrizione = Mid(StringaEco, InStr(StringaEco, "1004") + 4)
            ' nDocumento, like Chiusura, is the value read plus one. EndIt blanks all three
            ' numbers unless the receipt ends AllOK.
            RitornoDaFunzione.nDocumento = Val(MyLeft(Descrizione, 4)) + 1
            GoTo BreakIt
        BreakIt:
            If Not Esito = -1 Then
                RitornoDaFunzione.Esito = ErroriECR.ErroreDiComunicazione
                GoTo EndIt
            End If
            Debug.Print(Environment.TickCount - t0 & " - " & "RT")
            t0 = Environment.TickCount
        End If

        ' Options is a semicolon-separated list read by position: 0 OpzioniStampaVeloce, 1
        ' opzioniCassetto, 2 OpzioniStampabufferizzata (0 to 2), 3 LunghezzaDescrizione, 4
        ' AttesaScontrino, 5 TimeoutScontrino. For example, "1;0;2;30;500;3000" sets them to 1, 0,
        ' 2, 30, 500 and 3000. Text other than the listed digits at positions 0 to 2 leaves the
        ' earlier value in place.
        Dim opzioni() As String
        If Not Registratore.Options = "" Then
            opzioni = Registratore.Options.Split(";"c)
            If Not opzioni(0) = "" Then
                Select Case opzioni(0)
                    Case "0"
                        OpzioniStampaVeloce = 0
                    Case "1"
                        OpzioniStampaVeloce = 1
                End Select
            End If

            If opzioni.Length > 1 Then
                If Not opzioni(1) = "" Then
                    Select Case opzioni(1)
                        Case "0"
                            opzioniCassetto = 0
                        Case "1"
                            opzioniCassetto = 1
                    End Select
                End If
            End If

            If opzioni.Length > 2 Then
                If Not opzioni(2) = "" Then
                    Select Case opzioni(2)
                        Case "0"
                            OpzioniStampabufferizzata = 0
                        Case "1"
                            OpzioniStampabufferizzata = 1
                        Case "2"
                            OpzioniStampabufferizzata = 2
                    End Select
                End If
            End If
            If opzioni.Length > 3 Then
                If Not opzioni(3) = "" Then
                    Select Case opzioni(3)
                        Case "0"
                            LunghezzaDescrizione = 0
                        Case Else
                            ' Integer.Parse throws on text that is not a whole number. After a
                            ' successful serial or LAN connect, trapping has been switched off
                            ' with On Error GoTo 0, so such an option raises to the caller without
                            ' passing through EndIt.
                            LunghezzaDescrizione = Integer.Parse(opzioni(3))
                    End Select
                End If
            End If

            If opzioni.Length > 4 Then
                If Not opzioni(4) = "" Then
                    Select Case opzioni(4)
                        Case "0"
                            AttesaScontrino = 0
                        Case Else
                            AttesaScontrino = Integer.Parse(opzioni(4))
                    End Select
                End If
            End If

            If opzioni.Length > 5 Then
                If Not opzioni(5) = "" Then
                    Select Case opzioni(5)
                        Case "0"
                            TimeoutScontrino = 2000
                        Case Else
                            ' A timeout below 2000 is raised to 2000, so "500" still waits 2000. A
                            ' value of 0 also resets it to 2000.
                            If Integer.Parse(opzioni(5)) < 2000 Then
                                TimeoutScontrino = 2000
                            Else
                                TimeoutScontrino = Integer.Parse(opzioni(5))
                            End If
                    End Select
                End If
            End If
        End If

        ' The results of these sends are not checked. A value of 0 sends neither command.
        If OpzioniStampabufferizzata = 1 Then
            InviaCustom("30161")
        ElseIf OpzioniStampabufferizzata = 2 Then
            InviaCustom("30160")
        End If
        ' With opzioniCassetto set to 0, the same 70081 command that ApriCassettoCustomKR sends
        ' goes out before any row, and its result is unchecked.
        If opzioniCassetto = 0 Then
            RitornoDaFunzione.FaseScontrino = 3
            InviaCustom("70081")
        End If

        ' When ResoRT is set, the receipt becomes a return against an earlier one. The serial
        ' number from 1511, with spaces removed, must equal ResoRT_Matricola. Then 7101R is sent
        ' with the closure and receipt numbers four wide, the date as ddMMyy, and a final flag of
        ' 9, then 0, then 1. Each step needs an echo without ERR, a result of -1 or 99 and, where
        ' checked, "1" right after the "7101" tag; any other outcome ends with
        ' AllOK_withoutAction.
        If ResoRT Then
            comando = "1511"
            Esito = InviaCustom(comando, True)
            Descrizione = ""
            Descrizione = Mid(StringaEco, InStr(StringaEco, "1511") + 5)
            If Esito = -1 Then
                Dim Matricola = Replace(MyLeft(Descrizione, 11), " ", "")
                ' Only a complete success falls through to the row loop, with Esito already set to
                ' AllOK. There, each payment row sends just "300410 " and sets HaTotali.
                If Matricola = ResoRT_Matricola Then
                    comando = "7101R" & MyRight("0000" & Val(ResoRT_Chiusura), 4) & MyRight("0000" & Val(ResoRT_nScontrino), 4) & Format(ResoRT_Data, "ddMMyy") & "9" '9=chiudisca cassa
                    Esito = InviaCustom(comando, True)
                    If Esito = -1 OrElse Esito = 99 Then
                        If InStr(StringaEco, "ERR") = 0 Then
                            If Mid(StringaEco, InStr(StringaEco, "7101") + 4, 1) = "1" Then
                                'fiscale chiuso
                                comando = "7101R" & MyRight("0000" & Val(ResoRT_Chiusura), 4) & MyRight("0000" & Val(ResoRT_nScontrino), 4) & Format(ResoRT_Data, "ddMMyy") & "0"
                                Esito = InviaCustom(comando, True)
                                If InStr(StringaEco, "ERR") = 0 Then
                                    If Esito = -1 OrElse Esito = 99 Then
                                        comando = "7101R" & MyRight("0000" & Val(ResoRT_Chiusura), 4) & MyRight("0000" & Val(ResoRT_nScontrino), 4) & Format(ResoRT_Data, "ddMMyy") & "1"
                                        StringaEco = ""
                                        Esito = InviaCustom(comando, True)
                                        If InStr(StringaEco, "ERR") = 0 Then
                                            If Esito = -1 OrElse Esito = 99 Then
                                                If Mid(StringaEco, InStr(StringaEco, "7101") + 4, 1) = "1" Then
                                                    'RITORNO A SCONTRINO
                                                    RitornoDaFunzione.Esito = ErroriECR.AllOK
                                                Else
                                                    'errore durante ritorno al normale esercizio
                                                    RitornoDaFunzione.Esito = ErroriECR.AllOK_withoutAction
                                                    GoTo EndIt
                                                End If
                                            Else
                                                'errore durante ritorno al normale esercizio
                                                RitornoDaFunzione.Esito = ErroriECR.AllOK_withoutAction
                                                GoTo EndIt
                                            End If
                                        Else
                                            'errore durante ritorno al normale esercizio
                                            RitornoDaFunzione.Esito = ErroriECR.AllOK_withoutAction
                                            GoTo EndIt
                                        End If
                                    Else
                                        RitornoDaFunzione.Esito = ErroriECR.AllOK_withoutAction
                                        GoTo EndIt
                                    End If
                                Else
                                    RitornoDaFunzione.Esito = ErroriECR.AllOK_withoutAction
                                    GoTo EndIt
                                End If
                            Else
                                RitornoDaFunzione.Esito = ErroriECR.AllOK_withoutAction
                                GoTo EndIt
                            End If
                        Else
                            RitornoDaFunzione.Esito = ErroriECR.AllOK_withoutAction
                            GoTo EndIt
                        End If
                    Else
                        RitornoDaFunzione.Esito = ErroriECR.AllOK_withoutAction
                        GoTo EndIt
                    End If
                Else
                    RitornoDaFunzione.Esito = ErroriECR.AllOK_withoutAction
                    GoTo EndIt
                End If
            Else
                RitornoDaFunzione.Esito = ErroriECR.AllOK_withoutAction
                GoTo EndIt
            End If
        End If

        ' DescrizioneRiga is the cleaned upper-case description of the current row, and
        ' LarghezzaCampo is its field width.
        Dim DescrizioneRiga As String = ""
        ' Width of the description field in item, quantity and variant commands. It is recomputed
        ' for every row from LunghezzaDescrizione.
        Dim LarghezzaCampo As Short = 44
        ' HaTotali becomes true at the first payment row. It stops the lottery code from being
        ' sent twice, and if it is still false after the loop, a zero cash payment is added.
        Dim HaTotali As Boolean = False
        ' Counts the lines sent, which sizes the final wait: Aspetta(20 * mmRighe) before 3013, so
        ' 12 lines give 240. A tax code adds 3 at once.
        Dim mmRighe As Short = 0
        ' Set by a Tipo 3 row. It makes the following Tipo 4 and 5 rows use the 3001322 form
        ' without a department. Item, variant, surcharge, tax-code and non-return payment rows
        ' clear it.
        Dim Variante As Boolean = False
        comando = ""
        Dim ImpPagato As Double = 0.0

        For Indice = 0 To indicefinale
            ' Rows are read in order up to the first entry that is Nothing or has Tipo 0. Later
            ' entries are ignored even if they are filled.
            If IsNothing(ContoStampa(Indice)) OrElse ContoStampa(Indice).Tipo = 0 Then Exit For
            ' Because the text is upper-cased first, any spelling of TOTALE is rewritten to
            ' T0TALE, with the digit zero, before PulisciStr runs.
            DescrizioneRiga = Trim(Replace(UCase(ContoStampa(Indice).Descrizione), "TOTALE", "T0TALE"))
            ' LunghezzaDescrizione is tested as a Boolean here. A value of 0 keeps the width at
            ' 44; any other value sets it with a floor of 18, so 12 gives 18 and 30 gives 30.
            If LunghezzaDescrizione Then
                LarghezzaCampo = LunghezzaDescrizione
                If Not LarghezzaCampo > 18 Then
                    LarghezzaCampo = 18
                End If
            Else
                LarghezzaCampo = 44
            End If
            DescrizioneRiga = PulisciStr(DescrizioneRiga)
            iRepartoAppoggio = ContoStampa(Indice).RepartoCassa
            ' Department numbers below 1 are sent as 1. Right("00" & n, 2) keeps only the last two
            ' digits, so 5 becomes "05" and 112 would become "12".
            If iRepartoAppoggio < 1 Then iRepartoAppoggio = 1
            Select Case ContoStampa(Indice).Tipo
                Case 1
                    If AttesaScontrino > 0 Then
                        System.Console.WriteLine("START " & Format(Now, "dd/MM/yyyy HH:mm:ss.fff"))
                        Aspetta(AttesaScontrino)
                        System.Console.WriteLine("STOP " & Format(Now, "dd/MM/yyyy HH:mm:ss.fff"))
                    End If
                    RitornoDaFunzione.FaseScontrino = 4
                    Variante = False
                    ' Without QtaEsplicita, the quantity goes into the description: a quantity of
                    ' 1 prints the description alone, and 3 prints "3 X " before it, padded or cut
                    ' to LarghezzaCampo. With QtaEsplicita, a separate 3002128 line carries "  qty
                    ' x price" (price to two decimals) before the item line.
                    If Not QtaEsplicita Then
                        If ContoStampa(Indice).Quantita = 1 Then
                            linea = Left(DescrizioneRiga & Space(LarghezzaCampo), LarghezzaCampo)
                        Else
                            linea = Left(ContoStampa(Indice).Quantita & " X " & DescrizioneRiga & Space(LarghezzaCampo), LarghezzaCampo)
                        End If
                    Else
                        comando = Left(Space(2) & ContoStampa(Indice).Quantita & " x " & Format(ContoStampa(Indice).Prezzo, "0.00") & Space(LarghezzaCampo), LarghezzaCampo)
                        linea = Left(DescrizioneRiga & Space(LarghezzaCampo), LarghezzaCampo)
                        comando = "3002128" & comando
                        Esito = InviaCustom(comando)
                        If Esito = 22 Then
                            RitornoDaFunzione.Esito = ErroriECR.TerminalNeedReadingX
                            GoTo EndIt
                        ElseIf Not Esito = -1 Then
                            RitornoDaFunzione.Esito = ErroriECR.UnknownError
                            GoTo EndIt
                        End If
                        Debug.Print(Environment.TickCount - t0 & " - " & "Qta")
                        t0 = Environment.TickCount
                    End If
                    ImpPagato = ContoStampa(Indice).Importo
                    Dim LarghezzaConfigurata As Short = LarghezzaCampo
                    ' Short descriptions use the 18-wide form: when the trimmed line fits in 18
                    ' characters, the width becomes 18 and the line is cut to that length.
                    ' LarghezzaConfigurata restores the configured width afterwards, so the next
                    ' row is unaffected.
                    If Trim(linea).Length <= 18 Then
                        LarghezzaCampo = 18
                        linea = Left(linea, 18)
                    End If
                    ' The layout is 31011, the two-digit department, the width, the padded text
                    ' and the amount in cents, zero-filled to nine digits. Department 3, text
                    ' ACQUA and Importo 1.5 give "3101103", "18", ACQUA padded to 18, and
                    ' "000000150".
                    comando = "31011" & Right("00" & iRepartoAppoggio, 2) & LarghezzaCampo & linea & Right(New String("0", 9) & Format(ImpPagato * 100, "0"), 9)
                    ' NoIva decides the extra lines. A value of 2 skips this item line and sends
                    ' only 3001F with the amount; 3 sends the item line and 3001F; 1 sends the
                    ' item line and 3001G; any other value sends the item line only. The 3001
                    ' amounts are eleven digits wide.
                    If Not ContoStampa(Indice).NoIva = 2 Then
                        mmRighe += 1
                        Esito = InviaCustom(comando)
                        ' A result of 22 (ERR16 from the device) becomes TerminalNeedReadingX. Any
                        ' result other than -1, including 99 for silence, becomes UnknownError.
                        ' Both end the receipt at EndIt, and the same mapping follows every row
                        ' send below.
                        If Esito = 22 Then
                            RitornoDaFunzione.Esito = ErroriECR.TerminalNeedReadingX
                            GoTo EndIt
                        ElseIf Not Esito = -1 Then
                            RitornoDaFunzione.Esito = ErroriECR.UnknownError
                            GoTo EndIt
                        End If
                    End If
                    LarghezzaCampo = LarghezzaConfigurata
                    If ContoStampa(Indice).NoIva = 3 Or ContoStampa(Indice).NoIva = 2 Then 'FUORI CAMPO
                        comando = "3001F" & Right(New String("0", 11) & Format(ImpPagato * 100, "0"), 11)
                        mmRighe += 1
                        Esito = InviaCustom(comando)

                        If Esito = 22 Then
                            RitornoDaFunzione.Esito = ErroriECR.TerminalNeedReadingX
                            GoTo EndIt
                        ElseIf Not Esito = -1 Then
                            RitornoDaFunzione.Esito = ErroriECR.UnknownError
                            GoTo EndIt
                        End If
                    ElseIf ContoStampa(Indice).NoIva = 1 Then 'ESENTE
                        comando = "3001G" & Right(New String("0", 11) & Format(ImpPagato * 100, "0"), 11)
                        mmRighe += 1
                        Esito = InviaCustom(comando)

                        If Esito = 22 Then
                            RitornoDaFunzione.Esito = ErroriECR.TerminalNeedReadingX
                            GoTo EndIt
                        ElseIf Not Esito = -1 Then
                            RitornoDaFunzione.Esito = ErroriECR.UnknownError
                            GoTo EndIt
                        End If
                    End If
                    Debug.Print(Environment.TickCount - t0 & " - " & "Riga")
                    t0 = Environment.TickCount
                Case 2 'Variante

                    RitornoDaFunzione.FaseScontrino = 8
                    Variante = False
                    mmRighe += 1
                    ' Variant text is indented two spaces within the row width and sent as "3002",
                    ' "1" and the width. With width 44 the prefix is 3002144.
                    comando = Left(Space(2) & DescrizioneRiga & Space(LarghezzaCampo), LarghezzaCampo)
                    comando = "3002" & "1" & LarghezzaCampo & comando
                    Esito = InviaCustom(comando)
                    If Esito = 22 Then
                        RitornoDaFunzione.Esito = ErroriECR.TerminalNeedReadingX
                        GoTo EndIt
                    ElseIf Not Esito = -1 Then
                        RitornoDaFunzione.Esito = ErroriECR.UnknownError
                        GoTo EndIt
                    End If
                    Debug.Print(Environment.TickCount - t0 & " - " & "variante")
                    t0 = Environment.TickCount
                Case 3 'MENÙ
                    ' A menu row sends nothing; it only flags the discount rows that follow.
                    Variante = True
                Case 4  'Abbuoni
                    RitornoDaFunzione.FaseScontrino = 5
                    mmRighe += 1
                    If Variante Then
                        ' The label is six spaces plus 16 characters, 22 in all, which matches the
                        ' 22 width written into the command. With Variante set, the 3001322 form
                        ' carries no department; otherwise 31013 plus the two-digit department is
                        ' used.
                        linea = Space(6) & Left("ABBUONI" & Space(16), 16)
                        comando = "3001" & "322" & linea & Right(New String("0", 9) & Format(ContoStampa(Indice).Importo * 100, "0"), 9)
                    Else
                        If iRepartoAppoggio < 1 Then iRepartoAppoggio = 1
                        linea = Space(6) & Left("ABBUONO" & Space(16), 16)
                        comando = "31013" & Right("00" & iRepartoAppoggio, 2) & "22" & linea & Right(New String("0", 9) & Format(ContoStampa(Indice).Importo * 100, "0"), 9)
                    End If
                    Esito = InviaCustom(comando)
                    If Esito = 22 Then
                        RitornoDaFunzione.Esito = ErroriECR.TerminalNeedReadingX
                        GoTo EndIt
                    ElseIf Not Esito = -1 Then
                        RitornoDaFunzione.Esito = ErroriECR.UnknownError
                        GoTo EndIt
                    End If
                    Debug.Print(Environment.TickCount - t0 & " - " & "abbuoni")
                    t0 = Environment.TickCount
                Case 5  'Sconti in %
                    RitornoDaFunzione.FaseScontrino = 6
                    mmRighe += 1
                    If Variante Then
                        ' Quantita holds the percentage here, so 10 prints "- 10%". Importo, in
                        ' cents, is the amount sent.
                        linea = Space(6) & Left("- " & ContoStampa(Indice).Quantita & "%" & Space(16), 16)
                        comando = "3001" & "322" & linea & Right(New String("0", 9) & Format(ContoStampa(Indice).Importo * 100, "0"), 9)
                    Else
                        If iRepartoAppoggio < 1 Then iRepartoAppoggio = 1
                        linea = Space(6) & Left("- " & ContoStampa(Indice).Quantita & "%" & Space(16), 16)
                        comando = "31013" & Right("00" & iRepartoAppoggio, 2) & "22" & linea & Right(New String("0", 9) & Format(ContoStampa(Indice).Importo * 100, "0"), 9)
                    End If
                    Esito = InviaCustom(comando)
                    If Esito = 22 Then
                        RitornoDaFunzione.Esito = ErroriECR.TerminalNeedReadingX
                        GoTo EndIt
                    ElseIf Not Esito = -1 Then
                        RitornoDaFunzione.Esito = ErroriECR.UnknownError
                        GoTo EndIt
                    End If
                    Debug.Print(Environment.TickCount - t0 & " - " & "sconti")
                    t0 = Environment.TickCount
                Case 6  'Maggiorazioni
                    Variante = False
                    RitornoDaFunzione.FaseScontrino = 7
                    mmRighe += 1
                    If Variante Then
                        linea = Space(6) & Left("+ " & ContoStampa(Indice).Quantita & "%" & Space(16), 16)
                        comando = "3001" & "222" & linea & Right(New String("0", 9) & Format(ContoStampa(Indice).Importo * 100, "0"), 9)
                    Else
                        If iRepartoAppoggio < 1 Then iRepartoAppoggio = 1
                        linea = Space(6) & Left("+ " & ContoStampa(Indice).Quantita & "%" & Space(16), 16)
                        ' Surcharges use the 31012 prefix with the department and a "+ n%" label
                        ' in the same 22-wide layout.
                        comando = "31012" & Right("00" & iRepartoAppoggio, 2) & "22" & linea & Right(New String("0", 9) & Format(ContoStampa(Indice).Importo * 100, "0"), 9)
                    End If
                    Esito = InviaCustom(comando)
                    If Esito = 22 Then
                        RitornoDaFunzione.Esito = ErroriECR.TerminalNeedReadingX
                        GoTo EndIt
                    ElseIf Not Esito = -1 Then
                        RitornoDaFunzione.Esito = ErroriECR.UnknownError
                        GoTo EndIt
                    End If
                    Debug.Print(Environment.TickCount - t0 & " - " & "maggiorazioni")
                    t0 = Environment.TickCount
                ' Tipo 7 and 9 rows are skipped without sending anything.
                Case 7, 9
                Case -1
                    RitornoDaFunzione.FaseScontrino = 9
                    Variante = False
                    DescrizioneRiga = UCase(DescrizioneRiga)
                    If Not DescrizioneRiga = "" Then
                        ' Only descriptions of exactly 11 or 16 characters are sent as a tax code;
                        ' other lengths are skipped silently. Three commands go out: 3002101,
                        ' 3002107CF/PIVA, and 3010F followed by the length and the code, such as
                        ' 3010F16 and sixteen characters. Here 22 gives ErroreRegistrazioneCliente
                        ' and any other failure gives ErroreDiComunicazione.
                        If Len(DescrizioneRiga) = 11 OrElse Len(DescrizioneRiga) = 16 Then
                            mmRighe += 3
                            comando = "3002101 "
                            Esito = InviaCustom(comando)
                            If Esito = 22 Then
                                RitornoDaFunzione.Esito = ErroriECR.ErroreRegistrazioneCliente
                                GoTo EndIt
                            ElseIf Not Esito = -1 Then
                                RitornoDaFunzione.Esito = ErroriECR.ErroreDiComunicazione
                                GoTo EndIt
                            End If

                            comando = "3002107CF/PIVA"
                            Esito = InviaCustom(comando)
                            If Esito = 22 Then
                                RitornoDaFunzione.Esito = ErroriECR.ErroreRegistrazioneCliente
                                GoTo EndIt
                            ElseIf Not Esito = -1 Then
                                RitornoDaFunzione.Esito = ErroriECR.ErroreDiComunicazione
                                GoTo EndIt
                            End If

                            comando = "3010F" & Len(DescrizioneRiga) & DescrizioneRiga
                            Esito = InviaCustom(comando)
                            If Esito = 22 Then
                                RitornoDaFunzione.Esito = ErroriECR.ErroreRegistrazioneCliente
                                GoTo EndIt
                            ElseIf Not Esito = -1 Then
                                RitornoDaFunzione.Esito = ErroriECR.ErroreDiComunicazione
                                GoTo EndIt
                            End If
                        End If
                    End If
                    Debug.Print(Environment.TickCount - t0 & " - " & "cf/piva")
                    t0 = Environment.TickCount
                Case -2
                    ' During a return, every payment row sends just "300410 " with no label or
                    ' amount, and its result is not checked.
                    If ResoRT Then
                        HaTotali = True
                        comando = "300410 "
                        Esito = InviaCustom(comando)
                    Else
                        RitornoDaFunzione.FaseScontrino = 100 + ContoStampa(Indice).RepartoCassa
                        Variante = False
                        mmRighe += 1
                        ' The lottery code goes out only before the first payment, and only when
                        ' RT is 1. Clearing it afterwards also stops the block after the loop from
                        ' sending it again.
                        If HaTotali = False Then
                            If Registratore.RT = 1 AndAlso Len(LotteryCode) > 0 Then
                                comando = "301908" & LotteryCode
                                Esito = InviaCustom(comando)
                                If Esito = 22 Then
                                    RitornoDaFunzione.Esito = ErroriECR.ErroreRegistrazioneCliente
                                    GoTo EndIt
                                ElseIf Not Esito = -1 Then
                                    RitornoDaFunzione.Esito = ErroriECR.ErroreDiComunicazione
                                    GoTo EndIt
                                End If
                            End If
                            LotteryCode = ""
                        End If
                        HaTotali = True
                        Dim linea3 As String = UCase(ContoStampa(Indice).Descrizione)
                        ' An empty payment description prints as CONTANTI. Labels are padded or
                        ' cut to nine characters.
                        If linea3 = "" Then linea3 = "CONTANTI"
                        linea3 = MyLeft(linea3 & Space(9), 9)
                        ' RepartoCassa picks the payment form: 2 gives 300510, 3 gives 300610, 5
                        ' gives 300705 with the two-digit Quantita and 00, 50 gives 3007500009, 51
                        ' and 53 give 300751 or 300753 with 0000, and anything else gives 300410.
                        ' Forms 5, 51 and 53 take only the nine-digit amount; the others put the
                        ' label first. RepartoCassa 1 with Importo 20 gives "300410 CONTANTI
                        ' 000002000".
                        Select Case ContoStampa(Indice).RepartoCassa
                            Case 2
                                comando = "300510 "
                            Case 5
                                comando = "300705"
                                comando &= Right("00" & ContoStampa(Indice).Quantita, 2)
                                comando &= "00"
                            Case 50
                                comando = "300750"
                                comando &= "00"
                                comando &= "09"

                            Case 3
                                comando = "300610 "
                            Case 51
                                comando = "300751"
                                comando &= "00"
                                comando &= "00"
                            Case 53
                                comando = "300753"
                                comando &= "00"
                                comando &= "00"
                            Case Else
                                comando = "300410 "
                        End Select

                        If ContoStampa(Indice).RepartoCassa = 51 Or ContoStampa(Indice).RepartoCassa = 53 Or ContoStampa(Indice).RepartoCassa = 5 Then
                            comando &= Right(Right(New String("0", 9) & Format(ContoStampa(Indice).Importo * 100, "0"), 9) & "", 9)
                        Else
                            comando &= linea3 & Right(Right(New String("0", 9) & Format(ContoStampa(Indice).Importo * 100, "0"), 9) & "", 9)
                        End If
                        Esito = InviaCustom(comando)
                        If Esito = 22 Then
                            RitornoDaFunzione.Esito = ErroriECR.TerminalNeedReadingX
                            GoTo EndIt
                        ElseIf Not Esito = -1 Then
                            RitornoDaFunzione.Esito = ErroriECR.UnknownError
                            GoTo EndIt
                        End If
                        Debug.Print(Environment.TickCount - t0 & " - " & "pagamento")
                        t0 = Environment.TickCount
                    End If

            End Select

        Next

        ' With no payment rows, the receipt still gets a cash line: any pending lottery code
        ' first, then "300410 CONTANTI " with nine zeros as the amount.
        If Not HaTotali Then
            If Registratore.RT = 1 AndAlso Len(LotteryCode) > 0 Then
                comando = "301908" & LotteryCode
                Esito = InviaCustom(comando)
                If Esito = 22 Then
                    RitornoDaFunzione.Esito = ErroriECR.ErroreRegistrazioneCliente
                    GoTo EndIt
                ElseIf Not Esito = -1 Then
                    RitornoDaFunzione.Esito = ErroriECR.ErroreDiComunicazione
                    GoTo EndIt
                End If
                LotteryCode = ""
            End If

            RitornoDaFunzione.FaseScontrino = 100
            mmRighe += 1
            comando = "300410 "
            Dim linea3 As String = "CONTANTI "
            comando = comando & linea3 & Right(New String("0", 9) & "" & "", 9)
            Esito = InviaCustom(comando)
            If Esito = 22 Then
                RitornoDaFunzione.Esito = ErroriECR.TerminalNeedReadingX
                GoTo EndIt
            ElseIf Not Esito = -1 Then
                RitornoDaFunzione.Esito = ErroriECR.UnknownError
                GoTo EndIt
            End If
            Debug.Print(Environment.TickCount - t0 & " - " & "pagamento")
            t0 = Environment.TickCount
        End If



        RitornoDaFunzione.FaseScontrino = 11
        Aspetta(20)
        ' 3011 is sent once. If it fails with anything other than 22, it is resent up to three
        ' more times; the loop stops at the first -1 or once ix reaches 3, and only then ends at
        ' EndIt with UnknownError. A 22 on the first try stops at once with TerminalNeedReadingX.
        comando = "3011"
        Esito = InviaCustom(comando)
        If Esito = 22 Then
            RitornoDaFunzione.Esito = ErroriECR.TerminalNeedReadingX
            GoTo EndIt
        ElseIf Not Esito = -1 Then
            RitornoDaFunzione.Esito = ErroriECR.UnknownError

            Dim ix As Integer = 0
            Do
                comando = "3011"
                Esito = InviaCustom(comando)
                If Esito = 22 Then
                    ix += 1
                    RitornoDaFunzione.Esito = ErroriECR.UnknownError
                ElseIf Not Esito = -1 Then
                    ix += 1
                    RitornoDaFunzione.Esito = ErroriECR.UnknownError
                Else
                    Exit Do
                End If
            Loop Until ix > 2

            If Not Esito = -1 Then GoTo EndIt

        End If

        Aspetta(20)
        Debug.Print(Environment.TickCount - t0 & " - " & "Chiusura SC")
        t0 = Environment.TickCount
        RitornoDaFunzione.FaseScontrino = 10 'Appendice
        ' Besides TerminalNeedReadingX, results -1 and 5 are both taken as success here.
        Esito = StampaAppendiceCustomKR(Appendice, Barcode)

        If Esito = ErroriECR.TerminalNeedReadingX Then
            RitornoDaFunzione.Esito = ErroriECR.TerminalNeedReadingX
            GoTo EndIt
        ElseIf Not (Esito = ErroriECR.AllOK OrElse Esito = 5) Then
            RitornoDaFunzione.Esito = ErroriECR.UnknownError
            GoTo EndIt
        End If
        Debug.Print(Environment.TickCount - t0 & " - " & "Appendice")
        t0 = Environment.TickCount
        RitornoDaFunzione.FaseScontrino = 12

        ' The final wait grows with the number of lines sent. The 3013 result is not checked, and
        ' the receipt is then reported AllOK.
        Aspetta(20 * mmRighe)
        comando = "3013"
        Esito = InviaCustom(comando)
        Debug.Print(Environment.TickCount - t0 & " - " & "3013")
        t0 = Environment.TickCount
        RitornoDaFunzione.Esito = ErroriECR.AllOK

EndIt:
        'Chiudi COM
        On Error Resume Next
        If Registratore.Connessione = ConnectionType.Seriale Then
            Comm.Close()
        Else
            LanECR.Disconnect(True)
            LanECR.Close()
        End If
        Connected = False
        On Error GoTo 0

        ' Matricola, Chiusura and nDocumento reach the caller only when the whole receipt ended
        ' AllOK.
        If Not RitornoDaFunzione.Esito = ErroriECR.AllOK Then
            RitornoDaFunzione.Matricola = ""
            RitornoDaFunzione.Chiusura = ""
            RitornoDaFunzione.nDocumento = ""
        End If

        ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & vbCrLf & "Esito: " & GetEnumDescription(Of ECRErrors)(CType(RitornoDaFunzione.Esito, ECRErrors)) & vbCrLf & "Matricola: " & RitornoDaFunzione.Matricola & vbCrLf & "Chiusura: " & RitornoDaFunzione.Chiusura & vbCrLf & "Scontrino: " & RitornoDaFunzione.nDocumento & vbCrLf & vbCrLf)
        Return RitornoDaFunzione
    End Function

    ''' <summary>
    ''' Prints the appendix on the link the caller already opened: each CRLF-separated line is
    ''' padded or cut to 32 and sent as 3012132 plus the line, followed by an optional barcode.
    ''' InviaCustom results of -1 and 5 count as success; 22 gives TerminalNeedReadingX and stops
    ''' the appendix, and anything else gives UnknownError. The Short result is an ErroriECR value.
    ''' </summary>
    Public Function StampaAppendiceCustomKR(ByVal Appendice As String, ByVal Barcode As String) As Short
        Dim Esito As Short = ErroriECR.AllOK
        Dim Comando, Linea As String
        Dim Ritorno As Short
        Dim RigheApp() As String
        If Not Appendice = "" Then
            RigheApp = Split(Appendice, vbCrLf)
            For Each Riga As String In RigheApp
                Linea = Left(Riga & Space(32), 32)
                Comando = "3012132" & Linea
                Ritorno = InviaCustom(Comando)
                If Ritorno = 22 Then
                    Esito = ErroriECR.TerminalNeedReadingX
                    GoTo EndIt
                ElseIf Not (Ritorno = -1 OrElse Ritorno = 5) Then
                    Esito = ErroriECR.UnknownError
                    GoTo EndIt
                End If
            Next
        End If

        Comando = ""
        ' Barcodes shorter than 8 characters are skipped. A numeric 8-character code uses the
        ' 3021220008 prefix, a numeric 13-character code uses 3021120013, and anything else uses
        ' 30216000 plus its length in two digits. This is the last step, so a barcode failure only
        ' sets Esito.
        If Len(Barcode) < 8 Then
            'se lunghezza barcode minore 8 allora non stampo nulla
        Else
            If IsNumeric(Barcode) AndAlso Len(Barcode) = 8 Then
                Comando = "3021220008" & Barcode
            ElseIf IsNumeric(Barcode) AndAlso Len(Barcode) = 13 Then
                Comando = "3021120013" & Barcode
            Else
                Comando = "30216000" & MyRight("00" & Len(Barcode), 2) & Barcode
            End If
            Ritorno = InviaCustom(Comando)

            If Ritorno = 22 Then
                Esito = ErroriECR.TerminalNeedReadingX
            ElseIf Not (Ritorno = -1 OrElse Ritorno = 5) Then
                Esito = ErroriECR.UnknownError
            End If
        End If
EndIt:
        Return Esito
    End Function


    ''' <summary>
    ''' Prints free text as a non-fiscal document, or as an invoice when Fattura is set. LF
    ''' characters are dropped and CR splits the lines. Text that is empty after that prints
    ''' nothing.
    ''' </summary>
    Public Function StampaSuECRCustomKR(ByRef Registratoreset As ECRStructure, ByVal StringaNF As String, ByVal Tipo As Short, ByVal Colonne As Short, ByVal Fattura As Boolean, ByVal NumeroFattura As Long, ByVal TipoFattura As Integer, ByVal ImportoDocumento As Double, ByVal ScriviProgressivo As Boolean, ByVal Barcode As String) As ErroriECRStru
        ' Over serial, an Open failure jumps to EndIt1, past the close, and any code other than 5
        ' and 57 is reported as UnknownError. Over LAN there is no ping: up to five connect
        ' attempts 2000 apart, then NoIP; an empty IPAddress gives NoIP at once.
        Registratore = Registratoreset
        Dim RitornoDaFunzione As New ErroriECRStru
        Dim RigaNF() As String, i, Iriga As Integer, Comando As String, ESito As Short
        Dim Tentativi As Short = 0
        On Error Resume Next
        If Registratore.Connessione = ConnectionType.Seriale Then
            With Comm
                If .IsOpen Then .Close()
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
                Select Case Err.Number
                    Case 5
                        RitornoDaFunzione.Esito = ErroriECR.NoPortaCom
                        GoTo EndIt1
                    Case 57
                        RitornoDaFunzione.Esito = ErroriECR.NoProtocollo
                        GoTo EndIt1
                    Case Is <> 0
                        RitornoDaFunzione.Esito = ErroriECR.UnknownError
                        GoTo EndIt1
                End Select
            End With
        Else
ProvaLan:
            If Not Registratore.IPAddress = "" Then
                Connected = False
                LanECR = New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
                LanECR.ReceiveTimeout = 1000
                Dim startx As Long = TimeGet()
                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - " & "Inizio collegamento")
                LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                Do While (startx + 4000) Mod 86400000 > TimeGet()
                    Application.DoEvents()
                    If LanECR.Connected Then
                        Connected = True
                        ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - " & "Collegamento effettuato")
                        Exit Do
                    End If
                Loop
                If Not Connected Then
                    If Tentativi < 4 Then
                        LanECR.Disconnect(True)
                        LanECR.Close()
                        Aspetta(2000)
                        Tentativi += 1
                        GoTo ProvaLan
                    Else
                        RitornoDaFunzione.Esito = ErroriECR.NoIP
                        GoTo EndIt
                    End If
                End If
                On Error GoTo 0
            Else
                RitornoDaFunzione.Esito = ErroriECR.NoIP
                GoTo EndIt
            End If
        End If
        ' Uses the same status mapping and Ethernet reconnect as ScontrinoCustomKR. Reconnects go
        ' back to ProvaLan and share Tentativi with the connect retries.
        ESito = VerificaStato()
        Select Case ESito
            Case -1
            Case 1
                RitornoDaFunzione.Esito = ErroriECR.FiscaleAperto
                GoTo EndIt
            Case 2
                RitornoDaFunzione.Esito = ErroriECR.NonInAttesa
                GoTo EndIt
            Case Else
                If Registratore.Connessione = ConnectionType.Ethernet And ESito = 0 Then
                    If Tentativi < 4 Then
                        On Error Resume Next
                        LanECR.Disconnect(True)
                        LanECR.Close()
                        Aspetta(1000)
                        Tentativi += 1
                        GoTo ProvaLan
                    End If
                End If
                RitornoDaFunzione.Esito = ErroriECR.UnknownError
                GoTo EndIt
        End Select
        Dim NoNewLine As String = Replace(StringaNF, vbLf, "")


        If Trim(Replace(NoNewLine, Chr(13), "")) = "" Then GoTo EndIt
        RigaNF = Split(NoNewLine, Chr(13))
        Dim UB As Integer = UBound(RigaNF)
        ' An invoice opens with 400121 and the document total in cents, nine digits, so 12.5 gives
        ' 400121000001250. A plain document opens with 40011. PrintECR returns 0 on success, so
        ' any non-zero value jumps to EndIt without reaching the AllOK assignment.
        If Fattura Then
            Comando = "400121" & Format(ImportoDocumento * 100, "000000000")
            ESito = PrintECR(Comando, i)
            If ESito Then GoTo EndIt
        Else
            Comando = "40011"
            ESito = PrintECR(Comando, i)
            If ESito Then GoTo EndIt
        End If

        ' Lines are cut to Colonne, which is capped at 32 (40 gives 32), and padded to 32.
        If Colonne > 32 Then Colonne = 32
        ' i is reset after the header so that it counts printed lines. PrintECR raises it, ByRef,
        ' on every call.
        i = 0
        For Iriga = 0 To UB
            ' TOTALE becomes "TOT.  ", which is the same length, so the line keeps its width. Each
            ' line is sent as 4003132 plus 32 characters.
            NoNewLine = Replace(UCase(PulisciStr(RigaNF(Iriga))), "TOTALE", "TOT.  ")
            Comando = "4003132" & Left(Left(NoNewLine, Colonne) & Space(32), 32)
            ESito = PrintECR(Comando, i)

            If ESito Then GoTo EndIt
            ' After 149 lines the document is split. An invoice sends 3013, then 4004 closes the
            ' current part and 40011 opens a new one, with 3013 again for an invoice, and the
            ' count restarts at 0. The new part opens with 40011 even for an invoice.
            If Not i < 149 Then
                If Fattura Then
                    Comando = "3013"
                    ESito = PrintECR(Comando, i)

                    If ESito Then GoTo EndIt
                End If
                Comando = "4004"
                ESito = PrintECR(Comando, i)

                If ESito Then GoTo EndIt
                Comando = "40011"
                ESito = PrintECR(Comando, i)

                If ESito Then GoTo EndIt
                If Fattura Then
                    Comando = "3013"
                    ESito = PrintECR(Comando, i)

                    If ESito Then GoTo EndIt
                End If
                i = 0
            End If
        Next
        ' UB is the index of the last line, so 10 lines give UB 9 and a wait of 270 before the
        ' total.
        Aspetta(30 * UB)
        If Fattura Then
            ' The invoice total line is 4003, F22, T0TALE FATTURA (digit zero) padded to 22, and
            ' the nine-digit amount in cents; 4006 follows it. A plain document ends with 4004
            ' instead.
            Comando = "4003" & "F22" & Left("T0TALE FATTURA" & Space(22), 22) & Format(ImportoDocumento * 100, "000000000")
            ESito = PrintECR(Comando, i)
            If ESito Then GoTo EndIt
            Comando = "4006"
            ESito = PrintECR(Comando, i)
            If ESito Then GoTo EndIt
        Else
            Comando = "4004"
            ''''' RESET PROGRESSIVO RIGHE SCONTRINO SOLO DOPO TOTALE , SENZA LO SVUOTAMENTO MEMORIA FATTURE
            ESito = PrintECR(Comando, i)
            If ESito Then GoTo EndIt
        End If

        ' More waits follow the closing command: 20 per line for invoices and 5 per line for every
        ' document. EndIt1 adds 20 per line again, so a 10-line invoice waits 180, 45 and 180.
        If Fattura Then Aspetta(UB * 20)
        Aspetta(UB * 5)
        RitornoDaFunzione.Esito = ErroriECR.AllOK
EndIt:
        'Chiudi COM
        On Error Resume Next
        If Registratore.Connessione = ConnectionType.Seriale Then
            Comm.Close()
        Else
            LanECR.Disconnect(True)
            LanECR.Close()
        End If
        Connected = False
        On Error GoTo 0

' EndIt1 also runs after a normal close. When it is reached straight from a failed Open, UB is
' still 0, so no wait happens.
EndIt1:
        StringaNF = ""
        Aspetta(UB * 20)
        Return RitornoDaFunzione
    End Function

    ''' <summary>
    ''' Prints the fiscal memory report for a date range as 5002 plus both dates in ddMMyy.
    ''' EsisteCollegamento records whether Comm was already open (serial) or Connected was set
    ''' (LAN); such a link is reused and left open, and only a link opened here is closed at EndIt.
    ''' LAN makes one connect attempt of up to 4000, with no ping and no retry.
    ''' </summary>
    Public Function StampaMemoriaFiscaleCustomKR(ByRef RegistratoreSet As ECRStructure, ByVal Tipo As Short, ByVal DataDal As Date, ByVal DataAl As Date) As ErroriECRStru
        Dim RitornoDaFunzione As New ErroriECRStru
        Registratore = RegistratoreSet
        On Error Resume Next
        Dim EsisteCollegamento As Boolean
        Dim Comando As String
        Dim Esito As Short
        If Registratore.Connessione = ConnectionType.Seriale Then
            EsisteCollegamento = Comm.IsOpen
            If Not EsisteCollegamento Then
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
            EsisteCollegamento = Connected
            If Not EsisteCollegamento Then
                If Not Registratore.IPAddress = "" Then
                    Connected = False
                    LanECR = New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
                    LanECR.ReceiveTimeout = 1000
                    Dim startx As Long = TimeGet()
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - " & "Inizio collegamento")
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    Do While (startx + 4000) Mod 86400000 > TimeGet()
                        Application.DoEvents()
                        If LanECR.Connected Then
                            Connected = True
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - " & "Collegamento effettuato")
                            Exit Do
                        End If
                    Loop
                    If Not Connected Then
                        RitornoDaFunzione.Esito = ErroriECR.NoIP
                        GoTo EndIt
                    End If
                Else
                    RitornoDaFunzione.Esito = ErroriECR.NoIP
                    GoTo EndIt
                End If
            End If
        End If

        Esito = VerificaStato()
        ' The report is sent only when VerificaStato gives -1; otherwise the result is
        ' UnknownError. If the send fails, VerificaStato is called again, and a -1 there still
        ' counts as AllOK.
        If Esito = -1 Then
            Comando = "5002" & Format(DataDal, "ddMMyy") & Format(DataAl, "ddMMyy")
            Esito = InviaCustom(Comando)
            If Esito <> -1 Then
                Esito = VerificaStato()
                If Esito = 22 Then
                    RitornoDaFunzione.Esito = ErroriECR.TerminalNeedReadingX
                ElseIf Not Esito = -1 Then
                    RitornoDaFunzione.Esito = ErroriECR.UnknownError
                Else
                    RitornoDaFunzione.Esito = ErroriECR.AllOK
                End If
            Else
                RitornoDaFunzione.Esito = ErroriECR.AllOK

            End If
        Else
            RitornoDaFunzione.Esito = ErroriECR.UnknownError
        End If

EndIt:
        If Not EsisteCollegamento Then
            If Registratore.Connessione = ConnectionType.Seriale Then
                Comm.Close()
            Else
                LanECR.Disconnect(True)
                LanECR.Close()
            End If
            Connected = False
        End If
        On Error GoTo 0
        Return RitornoDaFunzione
    End Function

    ''' <summary>
    ''' Same flow as StampaMemoriaFiscaleCustomKR, sending 8001 with both dates in ddMMyy and a
    ''' final 0.
    ''' </summary>
    Public Function StampaGiornaleDiFondoCustomKR(ByRef RegistratoreSet As ECRStructure, ByVal Tipo As Short, ByVal DataDal As Date, ByVal DataAl As Date) As ErroriECRStru
        Dim RitornoDaFunzione As New ErroriECRStru
        Registratore = RegistratoreSet
        On Error Resume Next
        Dim EsisteCollegamento As Boolean
        Dim Comando As String
        Dim Esito As Short
        If Registratore.Connessione = ConnectionType.Seriale Then
            EsisteCollegamento = Comm.IsOpen
            If Not EsisteCollegamento Then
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
            EsisteCollegamento = Connected
            If Not EsisteCollegamento Then
                If Not Registratore.IPAddress = "" Then
                    Connected = False
                    LanECR = New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
                    LanECR.ReceiveTimeout = 1000
                    Dim startx As Long = TimeGet()
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - " & "Inizio collegamento")
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    Do While (startx + 4000) Mod 86400000 > TimeGet()
                        Application.DoEvents()
                        If LanECR.Connected Then
                            Connected = True
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - " & "Collegamento effettuato")
                            Exit Do
                        End If
                    Loop
                    If Not Connected Then
                        RitornoDaFunzione.Esito = ErroriECR.NoIP
                        GoTo EndIt
                    End If
                Else
                    RitornoDaFunzione.Esito = ErroriECR.NoIP
                    GoTo EndIt
                End If
            End If
        End If

        Esito = VerificaStato()
        If Esito = -1 Then
            'MODIFICATO TIPO STAMPA COMPATIBILMENTE CON ALTRI PRODUTTORI
            Comando = "8001" & Format(DataDal, "ddMMyy") & Format(DataAl, "ddMMyy") & "0" 'STAMPA GIORNALE RIEPILOGATIVO
            Esito = InviaCustom(Comando)
            If Esito <> -1 Then
                Esito = VerificaStato()
                If Esito = 22 Then
                    RitornoDaFunzione.Esito = ErroriECR.TerminalNeedReadingX
                ElseIf Not Esito = -1 Then
                    RitornoDaFunzione.Esito = ErroriECR.UnknownError
                Else
                    RitornoDaFunzione.Esito = ErroriECR.AllOK
                End If
            Else
                RitornoDaFunzione.Esito = ErroriECR.AllOK
            End If
        Else
            RitornoDaFunzione.Esito = ErroriECR.UnknownError
        End If

EndIt:
        If Not EsisteCollegamento Then
            If Registratore.Connessione = ConnectionType.Seriale Then
                Comm.Close()
            Else
                LanECR.Disconnect(True)
                LanECR.Close()
            End If
            Connected = False
        End If
        On Error GoTo 0
        Return RitornoDaFunzione
    End Function

    ''' <summary>
    ''' Sends 2003, preceded for Tipo 1 by 2103 and Aspetta(1500); the outcome of 2003 alone sets
    ''' Esito. Commands starting with 2 get 10000 added to InviaCustom's reply wait, so each one may
    ''' wait 12000 or more. No status check is made first.
    ''' </summary>
    Public Function LetturaFiscaleCustomKR(ByRef RegistratoreSet As ECRStructure, ByVal Tipo As Short) As ErroriECRStru
        Dim RitornoDaFunzione As New ErroriECRStru
        Registratore = RegistratoreSet
        On Error Resume Next
        Dim EsisteCollegamento As Boolean
        Dim Comando As String
        Dim Esito As Short
        If Registratore.Connessione = ConnectionType.Seriale Then
            EsisteCollegamento = Comm.IsOpen
            If Not EsisteCollegamento Then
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
            EsisteCollegamento = Connected
            If Not EsisteCollegamento Then
                If Not Registratore.IPAddress = "" Then
                    Connected = False
                    LanECR = New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
                    LanECR.ReceiveTimeout = 1000
                    Dim startx As Long = TimeGet()
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - " & "Inizio collegamento")
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    Do While (startx + 4000) Mod 86400000 > TimeGet()
                        Application.DoEvents()
                        If LanECR.Connected Then
                            Connected = True
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - " & "Collegamento effettuato")
                            Exit Do
                        End If
                    Loop
                    If Not Connected Then
                        RitornoDaFunzione.Esito = ErroriECR.NoIP
                        GoTo EndIt
                    End If
                Else
                    RitornoDaFunzione.Esito = ErroriECR.NoIP
                    GoTo EndIt
                End If
            End If
        End If

        If Tipo = 1 Then
            Comando = "2103"
            Esito = InviaCustom(Comando)
            If Esito = 22 Then
                RitornoDaFunzione.Esito = ErroriECR.TerminalNeedReadingX
            ElseIf Not Esito = -1 Then
                RitornoDaFunzione.Esito = ErroriECR.UnknownError
            End If
            Aspetta(1500)
        End If
        Comando = "2003"
        Esito = InviaCustom(Comando)
        If Esito = 22 Then
            RitornoDaFunzione.Esito = ErroriECR.TerminalNeedReadingX
        ElseIf Not Esito = -1 Then
            RitornoDaFunzione.Esito = ErroriECR.UnknownError
        Else
            RitornoDaFunzione.Esito = ErroriECR.AllOK
        End If
EndIt:
        If Not EsisteCollegamento Then
            If Registratore.Connessione = ConnectionType.Seriale Then
                Comm.Close()
            Else
                LanECR.Disconnect(True)
                LanECR.Close()
            End If
            Connected = False
        End If
        On Error GoTo 0
        Return RitornoDaFunzione
    End Function

    ''' <summary>
    ''' Same as LetturaFiscaleCustomKR, with 2102 as the optional first command and 2002 as the one
    ''' that decides the result.
    ''' </summary>
    Public Function ChiusuraFiscaleCustomKR(ByRef RegistratoreSet As ECRStructure, ByVal Tipo As Short) As ErroriECRStru
        Registratore = RegistratoreSet
        Dim RitornoDaFunzione As New ErroriECRStru
        On Error Resume Next
        Dim EsisteCollegamento As Boolean
        Dim Comando As String
        Dim Esito As Short
        If Registratore.Connessione = ConnectionType.Seriale Then
            EsisteCollegamento = Comm.IsOpen
            If Not EsisteCollegamento Then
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
            EsisteCollegamento = Connected
            If Not EsisteCollegamento Then
                If Not Registratore.IPAddress = "" Then
                    Connected = False
                    LanECR = New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
                    LanECR.ReceiveTimeout = 1000
                    Dim startx As Long = TimeGet()
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - " & "Inizio collegamento")
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    Do While (startx + 4000) Mod 86400000 > TimeGet()
                        Application.DoEvents()
                        If LanECR.Connected Then
                            Connected = True
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - " & "Collegamento effettuato")
                            Exit Do
                        End If
                    Loop
                    If Not Connected Then
                        RitornoDaFunzione.Esito = ErroriECR.NoIP
                        GoTo EndIt
                    End If
                Else
                    RitornoDaFunzione.Esito = ErroriECR.NoIP
                    GoTo EndIt
                End If
            End If
        End If

        If Tipo = 1 Then
            Comando = "2102"
            Esito = InviaCustom(Comando)
            If Esito = 22 Then
                RitornoDaFunzione.Esito = ErroriECR.TerminalNeedReadingX
            ElseIf Not Esito = -1 Then
                RitornoDaFunzione.Esito = ErroriECR.UnknownError
            End If
            Aspetta(1500)
        End If
        Comando = "2002"
        Esito = InviaCustom(Comando)
        If Esito = 22 Then
            RitornoDaFunzione.Esito = ErroriECR.TerminalNeedReadingX
        ElseIf Not Esito = -1 Then
            RitornoDaFunzione.Esito = ErroriECR.UnknownError
        Else
            RitornoDaFunzione.Esito = ErroriECR.AllOK
        End If

EndIt:
        If Not EsisteCollegamento Then
            If Registratore.Connessione = ConnectionType.Seriale Then
                Comm.Close()
            Else
                LanECR.Disconnect(True)
                LanECR.Close()
            End If
            Connected = False
        End If
        On Error GoTo 0
        Return RitornoDaFunzione
    End Function

    ''' <summary>
    ''' Sends the single command 70081 and reports AllOK whatever InviaCustom returns, so only the
    ''' connect can fail. The LAN connect wait here is 2000 rather than 4000.
    ''' </summary>
    Public Function ApriCassettoCustomKR(ByRef RegistratoreSet As ECRStructure) As ErroriECRStru
        Dim RitornoDaFunzione As New ErroriECRStru
        Registratore = RegistratoreSet
        On Error Resume Next
        Dim EsisteCollegamento As Boolean
        If Registratore.Connessione = ConnectionType.Seriale Then
            EsisteCollegamento = Comm.IsOpen
            If Not EsisteCollegamento Then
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
            EsisteCollegamento = Connected
            If Not EsisteCollegamento Then
                If Not Registratore.IPAddress = "" Then
                    Connected = False
                    LanECR = New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
                    LanECR.ReceiveTimeout = 1000
                    Dim startx As Long = TimeGet()
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - " & "Inizio collegamento")
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    Do While (startx + 2000) Mod 86400000 > TimeGet()
                        Application.DoEvents()
                        If LanECR.Connected Then
                            Connected = True
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - " & "Collegamento effettuato")
                            Exit Do
                        End If
                    Loop
                    If Not Connected Then
                        RitornoDaFunzione.Esito = ErroriECR.NoIP
                        GoTo EndIt
                    End If
                Else
                    RitornoDaFunzione.Esito = ErroriECR.NoIP
                    GoTo EndIt
                End If
            End If
        End If


        InviaCustom("70081")


        RitornoDaFunzione.Esito = ErroriECR.AllOK
EndIt:
        If Not EsisteCollegamento Then
            If Registratore.Connessione = ConnectionType.Seriale Then
                Comm.Close()
            Else
                LanECR.Disconnect(True)
                LanECR.Close()
            End If
            Connected = False
        End If
        On Error GoTo 0
        Return RitornoDaFunzione
    End Function

    ''' <summary>
    ''' Opens the link every time, whether or not it was already open, then sends 4007 and reports
    ''' AllOK regardless of the reply. The LAN wait is only 1000, a failure gives SocketNonConnessa,
    ''' and EndIt always closes the link.
    ''' </summary>
    Public Function UltimoScontrinoCustomKR(ByRef RegistratoreSet As ECRStructure, ByVal Tipo As Short) As ErroriECRStru
        Registratore = RegistratoreSet
        Dim RitornoDaFunzione As New ErroriECRStru
        On Error Resume Next
        If Registratore.Connessione = ConnectionType.Seriale Then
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
            If Not Registratore.IPAddress = "" Then
                Connected = False
                LanECR = New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
                LanECR.ReceiveTimeout = 1000
                Dim startx As Long = TimeGet()
                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - " & "Inizio collegamento")
                LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                Do While (startx + 1000) Mod 86400000 > TimeGet()
                    Application.DoEvents()
                    If LanECR.Connected Then
                        Connected = True
                        ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - " & "Collegamento effettuato")
                        Exit Do
                    End If
                Loop
                If Not Connected Then
                    RitornoDaFunzione.Esito = ErroriECR.SocketNonConnessa
                    GoTo EndIt
                End If
            Else
                RitornoDaFunzione.Esito = ErroriECR.SocketNonConnessa
                GoTo EndIt
            End If
        End If
        StringaEco = ""
        InviaCustom("4007")
        RitornoDaFunzione.Esito = ErroriECR.AllOK

EndIt:
        'Chiudi COM
        If Registratore.Connessione = ConnectionType.Seriale Then
            Comm.Close()
        Else
            LanECR.Disconnect(True)
            LanECR.Close()
        End If
        Connected = False
        On Error GoTo 0

        Return RitornoDaFunzione
    End Function

    ''' <summary>
    ''' Reads the register clock with 1001, sent twice 100 apart; only the echo of the second send
    ''' is parsed. ACK characters are removed, and the ten characters after the tag are read as day,
    ''' month, two-digit year, hour and minute and rebuilt as dd/MM/yyyy HH:mm, with 2000 added to
    ''' the year. If ten characters are not found, Esito keeps its default and Dati is left unset.
    ''' </summary>
    Public Function LeggiDataCassaCustomKR(ByRef RegistratoreSet As ECRStructure, ByVal Tipo As Short) As ErroriECRStru
        Registratore = RegistratoreSet
        Dim RitornoDaFunzione As New ErroriECRStru
        On Error Resume Next
        Dim Descrizione As String
        If Registratore.Connessione = ConnectionType.Seriale Then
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
            If Not Registratore.IPAddress = "" Then
                Connected = False
                LanECR = New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
                LanECR.ReceiveTimeout = 1000
                Dim startx As Long = TimeGet()
                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - " & "Inizio collegamento")
                LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                Do While (startx + 1000) Mod 86400000 > TimeGet()
                    Application.DoEvents()
                    If LanECR.Connected Then
                        Connected = True
                        ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - " & "Collegamento effettuato")
                        Exit Do
                    End If
                Loop
                If Not Connected Then
                    RitornoDaFunzione.Esito = ErroriECR.NoIP
                    GoTo EndIt
                End If
            Else
                RitornoDaFunzione.Esito = ErroriECR.NoIP
                GoTo EndIt
            End If
        End If

        Descrizione = InviaCustom("1001", True)

        Aspetta(100)
        Descrizione = InviaCustom("1001", True)
        Descrizione = Replace(StringaEco, Chr(6), "")
        If InStr(Descrizione, "1001") > 0 Then
            Descrizione = Mid(Descrizione, InStr(Descrizione, "1001") + 4, 10)
        End If

        If Len(Descrizione) = 10 Then
            RitornoDaFunzione.Dati = Mid(Descrizione, 1, 2) & "/" & Mid(Descrizione, 3, 2) & "/" & 2000 + Val(Mid(Descrizione, 5, 2)) & " " & Mid(Descrizione, 7, 2) & ":" & Mid(Descrizione, 9, 2)
            ' The rebuilt text is kept only if IsDate accepts it; otherwise Dati is blanked and
            ' UnknownError is reported.
            If IsDate(RitornoDaFunzione.Dati) Then
                RitornoDaFunzione.Esito = ErroriECR.AllOK
            Else
                RitornoDaFunzione.Dati = ""
                RitornoDaFunzione.Esito = ErroriECR.UnknownError
            End If
        End If

EndIt:
        'Chiudi COM
        If Registratore.Connessione = ConnectionType.Seriale Then
            Comm.Close()
        Else
            LanECR.Disconnect(True)
            LanECR.Close()
        End If
        Connected = False
        On Error GoTo 0

        Return RitornoDaFunzione
    End Function

    '*** FUNZIONI INTERNE ***
    Private Function VerificaStato() As Integer
        ' Sends two probes. The two characters returned for 1009 decide 01 or 11 (2), 10 (1) and
        ' 99 (no reply) at once. A result of 00, or any other text, goes on to 1012, whose single
        ' digit decides the rest: 0 and 7 give -1; 1 to 4 send 3001800000000000, 3011 and 3013; 5
        ' and 6 send only 3013.
        Dim ritorno As String
        Dim StatoFisc As Integer = 0
        ' ritorno is a String, so numeric results arrive as text: 99 matches "99", while "-1", "0"
        ' and "22" match no case and fall through to 1012.
        ritorno = InviaCustom("1009")
        Select Case ritorno
            Case "00" 'Chiuso ok
                'il Cb ha creduto di indicare il chiuso con una comodissima 00 ma e' in conflitto con il tutto ok....
                'allora ho dovuto riscrivere le condizioni del caso e creare uno stato per uscire non avendo errori.....
                StatoFisc = -1
            Case "01" 'Fiscale aperto
                StatoFisc = 2
                Return StatoFisc
            Case "11" 'In corso
                StatoFisc = 2
                Return StatoFisc
            Case "10" ' In pausa....abbiamo esaurito la carta o ci sono errori sull'interfaccia..
                StatoFisc = 1
                Return StatoFisc
            Case "99" 'Errore di Comunicazione
                StatoFisc = 99
                Return StatoFisc
        End Select
        ritorno = InviaCustom("1012") 'Scontrino storno IVA
        ' Comparing the String with numeric cases converts it to a number, so "0" matches Case 0.
        Select Case ritorno
            Case 0, 7
                StatoFisc = -1
            ' After these sends StatoFisc keeps the 1009 result: -1 after "00" lets the caller go
            ' on, otherwise it stays 0 and over Ethernet the receipt and document functions
            ' reconnect and check again; over serial they report UnknownError.
            Case 1 To 4

                If InviaCustom("3001800000000000") <> -1 Then StatoFisc = 0
                Aspetta(5)
                If InviaCustom("3011") <> -1 Then StatoFisc = 0
                Aspetta(5)
                If InviaCustom("3013") <> -1 Then StatoFisc = 0
            Case 5, 6
                If InviaCustom("3013") <> -1 Then StatoFisc = 0
        End Select
        Return StatoFisc
    End Function

    ''' <summary>
    ''' Sends one display frame in the same STX, sequence, "0", payload, checksum, ETX format as
    ''' InviaCustom, but returns no result and never resends. Over serial it waits up to 2000 for
    ''' ETX or NAK and answers either with ACK. Over LAN it only sends and reads nothing back.
    ''' </summary>
    Private Sub InviaDisplay(ByVal Stringa As String)
        Counter += 1
        If Counter > 99 Then Counter = 0
        Dim CHKSum As String
        Dim myNow As Long
        Dim DueCifre As String = Right("00" & Counter, 2)
        Stringa = Chr(2) & DueCifre & "0" & Stringa
        CHKSum = CreaCHKSum(Stringa)
        Stringa = Stringa & CHKSum & Chr(3)
        If Registratore.Connessione = ConnectionType.Seriale Then
            Comm.Write(Stringa)
            Aspetta(20)
            Dim RispostaECR As String = ""
            If Comm.BytesToRead > 0 Then
                RispostaECR = RispostaECR & Comm.ReadExisting
            End If
            myNow = TimeGet()
            While (myNow + 2000) Mod 86400000 > TimeGet
                If Comm.BytesToRead > 0 Then
                    RispostaECR = RispostaECR & Comm.ReadExisting
                End If
                If InStr(RispostaECR, Chr(3)) > 0 Or InStr(RispostaECR, Chr(21)) > 0 Then
                    Comm.Write(Chr(6))
                    RispostaECR = ""
                    Exit While
                End If
                Application.DoEvents()
            End While
        Else
            LanECR.Send(System.Text.Encoding.Default.GetBytes(Stringa))
        End If
        Aspetta(20)
    End Sub

    ''' <summary>
    ''' Writes two display rows as 7007 plus 40 characters, each row padded or cut to 20.
    ''' EsisteCollegamento is never set here, so it stays False and EndIt closes the link in every
    ''' case. The LAN connect wait is 1000.
    ''' </summary>
    Public Function ScriviDisplayCustomKR(ByRef Registratoreset As ECRStructure, ByVal Riga1 As String, ByVal Riga2 As String) As ErroriECRStru
        Dim EsisteCollegamento As Boolean
        On Error Resume Next
        Registratore = Registratoreset
        Dim RitornoDaFunzione As New ErroriECRStru
        On Error Resume Next
        If Registratore.Connessione = ConnectionType.Seriale Then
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
            If Not Registratore.IPAddress = "" Then
                Connected = False
                LanECR = New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
                LanECR.ReceiveTimeout = 1000
                Dim startx As Long = TimeGet()
                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - " & "Inizio collegamento")
                LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                Do While (startx + 1000) Mod 86400000 > TimeGet()
                    Application.DoEvents()
                    If LanECR.Connected Then
                        Connected = True
                        ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - " & "Collegamento effettuato")
                        Exit Do
                    End If
                Loop
                If Not Connected Then
                    RitornoDaFunzione.Esito = ErroriECR.NoIP
                    GoTo EndIt
                End If
            Else
                RitornoDaFunzione.Esito = ErroriECR.NoIP
                GoTo EndIt
            End If
        End If

        Riga1 = Left(Riga1 & Space(20), 20)
        Riga2 = Left(Riga2 & Space(20), 20)

        InviaDisplay("7007" & Riga1 & Riga2)
        RitornoDaFunzione.Esito = ErroriECR.AllOK

EndIt:
        If Not EsisteCollegamento Then
            'Chiudi COM
            If Registratore.Connessione = ConnectionType.Seriale Then
                Comm.Close()
            Else
                LanECR.Disconnect(True)
                LanECR.Close()
            End If
            Connected = False
        End If
        On Error GoTo 0
        Return RitornoDaFunzione
    End Function

    ''' <summary>
    ''' Reads and logs every byte waiting on the socket, one byte per Receive, while Available is
    ''' above zero. Any exception, including LanECR being Nothing, is swallowed, and serial links
    ''' are not touched.
    ''' </summary>
    Public Sub SvuotaBufferCustom()
        Dim Buffer(0) As Byte
        Try
            If LanECR.Connected Then
                Dim Descrizione As String = ""

                While LanECR.Available > 0
                    LanECR.Receive(Buffer)
                    Descrizione &= System.Text.Encoding.Default.GetString(Buffer)
                    System.Console.WriteLine(" <- Risposta: " & Descrizione)
                End While

                If Not Descrizione = "" Then
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " Eliminato buffer prima di invio nuovo comando " & Descrizione)
                End If

            End If

        Catch ex As Exception

        End Try
        ReDim Buffer(0)
    End Sub

    ''' <summary>
    ''' Sends one payload and classifies the reply. The result is -1 for a reply with ACK and no
    ''' ERR, or a non-empty reply with neither ACK nor NAK. It is 99 when nothing arrived, 22 when
    ''' ERR is followed by 16, and 0 for other ERR codes, a failed write, a serial 7008, or a fourth
    ''' NAK. For 1009 and 1012 an acknowledged reply returns text from position 10 instead.
    ''' </summary>
    Private Function InviaCustom(ByVal Stringa As String, Optional Eco As Boolean = False) As Object
        Dim CHKSum, DueCifre As String
        Dim t0 As Long
        Dim MyTimeout As Long
        Dim StringaAppoggio As String
        Dim iX As Integer = -1
        StringaEco = ""
        Dim RispostaECR As String = ""
        StringaAppoggio = Stringa
        ' idComando, the first four characters, singles out 7008, 3004, 3005 and 3011. The 1009
        ' and 1012 checks compare the whole payload instead.
        Dim idComando As String = Left(Stringa, 4)
Re:
        iX += 1

        Counter += 1
        If Counter > 99 Then Counter = 0
        DueCifre = Right("00" & Counter, 2)
        ' The frame is STX, the two-digit Counter, "0", the payload, the checksum and ETX. With
        ' Counter 5 and payload 1009, the checksum covers "0501009": 48+53+48+49+48+48+57 = 351,
        ' which gives "51".
        Stringa = Chr(2) & DueCifre & "0" & StringaAppoggio
        CHKSum = CreaCHKSum(Stringa)
        Stringa = Stringa & CHKSum & Chr(3)
        ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - " & "Comando: " & Stringa)


        If Registratore.Connessione = ConnectionType.Seriale Then
            ' Pending input is read and discarded, so an earlier late reply cannot be taken as the
            ' answer to this frame.
            If Comm.BytesToRead > 0 Then RispostaECR = Comm.ReadExisting
            RispostaECR = ""

            Try
                Comm.Write(Stringa)
            Catch ex As Exception
                InviaCustom = 0
                Exit Function
            End Try


            Call Sleep(10)
            Aspetta(20)
            RispostaECR = ""
            ' Over serial, 7008 returns 0 straight after the write, without reading a reply. Over
            ' LAN it is read like any other command and only skips the wait after the ACK.
            If idComando = "7008" Then
                InviaCustom = 0
                Exit Function
            End If
            t0 = TimeGet()
            ' Commands starting with 2 get 10000 more, so the serial wait is 2000 or 12000. The
            ' loop polls BytesToRead until the reply holds ETX or NAK.
            MyTimeout = IIf(Left(StringaAppoggio, 1) = "2", 10000, 0)
            While (t0 + 2000 + MyTimeout) Mod 86400000 > TimeGet

                If Comm.BytesToRead > 0 Then RispostaECR = RispostaECR & Comm.ReadExisting
                If InStr(RispostaECR, Chr(3)) > 0 Or InStr(RispostaECR, Chr(21)) > 0 Then
                    Exit While
                End If
                Call Sleep(10)
                Aspetta(50)
            End While
            StringaEco = RispostaECR
            Application.DoEvents()
            If RispostaECR = "" Then
                InviaCustom = 99
                Exit Function
            ElseIf InStr(RispostaECR, Chr(6)) > 0 Then 'ACK
                ' After an ACK the code waits a third of the extra timeout (10000 / 3 for commands
                ' starting with 2, otherwise nothing), then acknowledges the reply with its own
                ' ACK.
                Aspetta(MyTimeout / 3)
                Try
                    Comm.Write(Chr(6))
                Catch
                End Try

                If InStr(RispostaECR, "ERR") > 0 Then
                    ' The two characters after ERR decide the result; only 16 maps to 22, which
                    ' callers report as TerminalNeedReadingX. The ACK has already been sent at
                    ' this point, so an error reply is still acknowledged.
                    DueCifre = Mid(RispostaECR, InStr(RispostaECR, "ERR") + 3, 2)
                    If DueCifre = "16" Then
                        InviaCustom = 22
                    Else
                        InviaCustom = 0
                    End If
                    RispostaECR = ""
                    Exit Function
                End If

                If StringaAppoggio = "1009" Then
                    ' The status probes return text, not a number: 1009 gives two characters from
                    ' position 10 and 1012 gives one. VerificaStato compares these.
                    InviaCustom = Mid(RispostaECR, 10, 2)
                    RispostaECR = ""
                    Exit Function
                End If
                If StringaAppoggio = "1012" Then
                    InviaCustom = Mid(RispostaECR, 10, 1)
                    RispostaECR = ""
                    Exit Function
                End If
                If idComando = "3011" Then Console.WriteLine(idComando)
                If idComando = "3005" Or idComando = "3004" Then
                    ' If position 10 is "-" and positions 11 to 19 read 000001250, Rimanenza is
                    ' 1250; any other character at position 10 gives -1250.
                    Rimanenza = Mid(RispostaECR, 11, 9)
                    If Mid(RispostaECR, 10, 1) <> "-" Then
                        Rimanenza = Rimanenza * -1
                    End If
                End If

                RispostaECR = ""
            ElseIf InStr(RispostaECR, Chr(21)) > 0 Then 'NAK
                RispostaECR = ""
                ' The NAK is acknowledged and the frame is rebuilt from Re, so it carries a new
                ' Counter value and a new checksum. Three resends are allowed before the result is
                ' 0.
                Comm.Write(Chr(6))
                If iX >= 3 Then
                    InviaCustom = 0
                    Exit Function
                End If
                GoTo Re
            End If
        Else
            Dim Buf0(0) As Byte
            RispostaECR = ""

            Try
                ' With OpzioniStampaVeloce at 0, an ACK is appended to every frame and none is
                ' sent after the reply. With 1, the bare frame is sent and the reply is
                ' acknowledged afterwards.
                If OpzioniStampaVeloce = 1 Then
                    LanECR.Send(System.Text.Encoding.Default.GetBytes(Stringa))
                Else
                    LanECR.Send(System.Text.Encoding.Default.GetBytes(Stringa & Chr(6)))
                End If
            Catch ex As Exception
                InviaCustom = 0
                Exit Function
            End Try


            RispostaECR = ""
            t0 = TimeGet()
            ' Over LAN the wait is TimeoutScontrino (at least 2000) plus 10000 for commands
            ' starting with 2 or 7. Each Receive reads one byte and blocks up to ReceiveTimeout; a
            ' timeout is swallowed, so polling continues until the deadline or an ETX or NAK
            ' arrives.
            MyTimeout = IIf(Left(StringaAppoggio, 1) = "2" OrElse Left(StringaAppoggio, 1) = "7", 10000, 0)
            If TimeoutScontrino <= 2000 Then TimeoutScontrino = 2000
            While (t0 + TimeoutScontrino + MyTimeout) Mod 86400000 > TimeGet
                Application.DoEvents()
                Try
                    LanECR.Receive(Buf0)
                    RispostaECR &= System.Text.Encoding.Default.GetString(Buf0)
                Catch
                End Try
                If InStr(RispostaECR, Chr(3)) > 0 Or InStr(RispostaECR, Chr(21)) > 0 Then
                    Exit While
                End If
            End While
            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <-: " & RispostaECR)
            StringaEco = RispostaECR
            Application.DoEvents()

            If RispostaECR = "" Then
                InviaCustom = 99
                Exit Function
            End If
            ' 7008 skips the post-ACK wait that commands starting with 7 would otherwise get.
            If idComando = "7008" Then MyTimeout = 0
            If InStr(RispostaECR, Chr(6)) > 0 Then 'ACK
                Aspetta(MyTimeout / 3)
                If OpzioniStampaVeloce = 1 Then
                    Try
                        LanECR.Send(System.Text.Encoding.Default.GetBytes(Chr(6)))
                    Catch
                    End Try
                End If


                If InStr(RispostaECR, "ERR") > 0 Then
                    DueCifre = Mid(RispostaECR, InStr(RispostaECR, "ERR") + 3, 2)
                    If DueCifre = "16" Then
                        InviaCustom = 22
                    Else
                        InviaCustom = 0
                    End If
                    RispostaECR = ""
                    Exit Function
                End If
                If StringaAppoggio = "1009" Then
                    InviaCustom = Mid(RispostaECR, 10, 2)
                    RispostaECR = ""
                    Exit Function
                End If
                If StringaAppoggio = "1012" Then
                    InviaCustom = Mid(RispostaECR, 10, 1)
                    RispostaECR = ""
                    Exit Function
                End If
                If idComando = "3005" Or idComando = "3004" Then
                    Rimanenza = Val(Mid(RispostaECR, 11, 9))
                    If Not Mid(RispostaECR, 10, 1) = "-" Then
                        Rimanenza = Rimanenza * -1
                    End If
                End If

                RispostaECR = ""
            ElseIf InStr(RispostaECR, Chr(21)) > 0 Then 'NAK 
                RispostaECR = ""
                ' The NAK is acknowledged whatever OpzioniStampaVeloce is, and the frame is resent
                ' with a new sequence number, with the same limit of three resends as over serial.
                LanECR.Send(System.Text.Encoding.Default.GetBytes(Chr(6)))
                If iX >= 3 Then
                    InviaCustom = 0
                    Exit Function
                End If
                GoTo Re
            End If
        End If

        'INVIO STANDARD 
        Aspetta(10)
        Aspetta(10)
        ' This is reached after an acknowledged reply without ERR, and also after a non-empty
        ' reply that holds neither ACK nor NAK.
        InviaCustom = -1


        If Not (StringaEco = "") Then
            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - " & "Echo Comando: (" & idComando & ") " & StringaEco)
        End If
    End Function


    ''' <summary>
    ''' Adds up the character codes of everything after the first character (the STX) and keeps the
    ''' last two decimal digits, zero-padded: a sum of 351 gives "51", and 307 gives "07".
    ''' </summary>
    Private Function CreaCHKSum(ByVal Stringa As String) As String
        Dim i As Integer
        Dim CHKSum As Int64
        For i = 2 To Len(Stringa)
            CHKSum += Asc(Mid(Stringa, i, 1))
        Next
        CHKSum = CHKSum Mod 100
        CreaCHKSum = Right("00" & CHKSum, 2)
    End Function

    ''' <summary>
    ''' Wraps InviaCustom for StampaSuECRCustomKR. r is incremented before the send, whether or not
    ''' it succeeds. The result is 0 for -1, ErroreRegistrazioneCliente for 22 and
    ''' ErroreDiComunicazione for anything else, so callers test it as a Boolean.
    ''' </summary>
    Private Function PrintECR(ByVal Stringa As String, ByRef r As Short) As Short
        Dim Esito As Short = ErroriECR.AllOK
        r += 1
        Dim Ritorno As Short = InviaCustom(Stringa)
        If Ritorno = 22 Then
            Esito = ErroriECR.ErroreRegistrazioneCliente
        ElseIf Not Ritorno = -1 Then
            Esito = ErroriECR.ErroreDiComunicazione
        ElseIf Ritorno = -1 Then
            Esito = 0
        End If

        PrintECR = Esito
    End Function

    ''' <summary>
    ''' Passed as the callback to every BeginConnect. It does nothing; the connect loops poll
    ''' LanECR.Connected instead.
    ''' </summary>
    Public Sub RitornoSocket(ByVal asyncresult As IAsyncResult)

    End Sub

    ''' <summary>
    ''' Collects the RT status in order: serial number and state flags from 1511, memory use from
    ''' 8008, pending files from 1510, last closure from 1104 and last document from 1004. A failed
    ''' step jumps to EndIt, keeping any fields already filled and leaving Esito at its default;
    ''' only a full run sets AllOK. Options 4 and 5 are refreshed first, and option 5 sets the LAN
    ''' reply timeout that InviaCustom uses.
    ''' </summary>
    Public Function GetStatoRT_CustomKR(ByRef RegistratoreSet As ECRStructure) As StatoRTStru
        Registratore = RegistratoreSet
        Dim ritorno As New StatoRTStru
        On Error Resume Next
        Dim EsisteCollegamento As Boolean
        If Registratore.Connessione = ConnectionType.Seriale Then
            EsisteCollegamento = Comm.IsOpen
            If Not EsisteCollegamento Then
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
            EsisteCollegamento = Connected
            If Not EsisteCollegamento Then
                If Not Registratore.IPAddress = "" Then
                    Connected = False
                    LanECR = New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
                    LanECR.ReceiveTimeout = 1000
                    Dim startx As Long = TimeGet()
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - " & "Inizio collegamento")
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    Do While (startx + 4000) Mod 86400000 > TimeGet()
                        Application.DoEvents()
                        If LanECR.Connected Then
                            Connected = True
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - " & "Collegamento effettuato")
                            Exit Do
                        End If
                    Loop
                    If Not Connected Then
                        ritorno.Esito = ErroriECR.NoIP
                        GoTo EndIt

                    End If
                Else
                    ritorno.Esito = ErroriECR.NoIP
                    GoTo EndIt
                End If
            End If
        End If

        If Not Registratore.Options = "" Then
            Dim opzioni() As String
            opzioni = Registratore.Options.Split(";"c)
            If opzioni.Length > 4 Then
                If Not opzioni(4) = "" Then
                    Select Case opzioni(4)
                        Case "0"
                            AttesaScontrino = 0
                        Case Else
                            AttesaScontrino = Integer.Parse(opzioni(4))
                    End Select
                End If
            End If

            If opzioni.Length > 5 Then
                If Not opzioni(5) = "" Then
                    Select Case opzioni(5)
                        Case "0"
                            TimeoutScontrino = 2000
                        Case Else
                            If Integer.Parse(opzioni(5)) < 2000 Then
                                TimeoutScontrino = 2000
                            Else
                                TimeoutScontrino = Integer.Parse(opzioni(5))
                            End If
                    End Select
                End If
            End If
        End If

        ' FilesPendenti starts at -1, the same value that a "0" from 1510 gives.
        ritorno.FilesPendenti = -1
        Dim comando As String
        'get matricola / id stato / ultima chiusura
        comando = "1511"
        Dim E As Integer

        E = InviaCustom(comando, True)
        Dim Descrizione As String
        Descrizione = Mid(StringaEco, InStr(StringaEco, "1511") + 5)
        If E = -1 Then
            ritorno.Matricola = Replace(MyLeft(Descrizione, 11), " ", "")
            ritorno.IDStato = 0
            ' Flag positions are counted from one character after the start of the 1511 tag. Each
            ' of positions 26 to 29 that holds "1" sets IDStato to 1 to 4, and the last one wins,
            ' so flags at 27 and 29 give 4.
            Descrizione = Mid(StringaEco, InStr(StringaEco, "1511") + 1)
            If Mid(Descrizione, 26, 1) = "1" Then ritorno.IDStato = 1
            If Mid(Descrizione, 27, 1) = "1" Then ritorno.IDStato = 2
            If Mid(Descrizione, 28, 1) = "1" Then ritorno.IDStato = 3
            If Mid(Descrizione, 29, 1) = "1" Then ritorno.IDStato = 4

            '''''DESCRIZIONE STATO FISCALE
            '1 fiscale aperto
            '2 fiscale chiuso senza carta
            '3 in attesa senza corr. alimentazione
            '4 da spegnere e riaccendere per collegamento
            'successivamente al PC(PRINTER BATTERY LOW)


            'occupazione dgfe 
            comando = "8008"
            E = InviaCustom(comando, True)
            If E = -1 Then
                ' OccupazioneDGFE is the four digits after the 8008 tag divided by ten and rounded
                ' by CInt, which rounds halves to even: 0455 gives 46 and 0445 gives 44.
                ritorno.OccupazioneDGFE = CInt(Val(MyLeft(Mid(StringaEco, InStr(StringaEco, "8008") + 4), 4)) / 10)

                comando = "1510"
                E = InviaCustom(comando, True)
                If E = -1 Then
                    Descrizione = Mid(StringaEco, InStr(StringaEco, "1510") + 4, 1)
                    ' The digit after the 1510 tag maps to FilesPendenti: 0 gives -1, 1 gives -2,
                    ' and any other character gives -3.
                    If Descrizione = "0" Then
                        ritorno.FilesPendenti = -1
                    Else
                        If Descrizione = "1" Then
                            ritorno.FilesPendenti = -2
                        Else
                            ritorno.FilesPendenti = -3
                        End If
                    End If
                Else
                    GoTo EndIt
                End If
            Else
                GoTo EndIt
            End If
        Else
            GoTo EndIt
        End If

        comando = "1104"
        StringaEco = ""
        E = InviaCustom(comando, True)
        If E = -1 Then
            Descrizione = Mid(StringaEco, InStr(StringaEco, "1104") + 4)
            ' Unlike ScontrinoCustomKR, UltimaChiusura and UltimoDocumento are the values as read,
            ' with nothing added.
            ritorno.UltimaChiusura = Val(MyLeft(Descrizione, 4))
        Else
            GoTo EndIt
        End If
        ' Same 1004 polling as in ScontrinoCustomKR: repeated every 500 while acknowledged replies
        ' lack the tag, with no limit on tries.
        Do
            comando = "1004"
            StringaEco = ""
            E = InviaCustom(comando, True)
            If E = -1 Then
                If InStr(StringaEco, "1004") = 0 Then
                    Aspetta(500)
                Else
                    Exit Do
                End If
            Else
                GoTo BreakIt
            End If
        Loop
        Descrizione = Mid(StringaEco, InStr(StringaEco, "1004") + 4)
        ritorno.UltimoDocumento = Val(MyLeft(Descrizione, 4))
        GoTo BreakIt
BreakIt:
        If Not E = -1 Then GoTo EndIt
        ritorno.Esito = ErroriECR.AllOK
EndIt:
        If Not EsisteCollegamento Then
            If Registratore.Connessione = ConnectionType.Seriale Then
                Comm.Close()
            Else
                LanECR.Disconnect(True)
                LanECR.Close()
            End If
            Connected = False
        End If
        On Error GoTo 0
        Return ritorno
    End Function

    ''' <summary>
    ''' Voids an earlier receipt identified by serial number, closure, receipt number and date. It
    ''' uses the same three-step 7101 sequence as a return in ScontrinoCustomKR, but in the A form,
    ''' with flags 9, then 0, then 1. Esito starts as AllOK_withoutAction and becomes AllOK only
    ''' when the 1511 serial matches MatricolaAnnullo, no step's echo holds ERR, each result is -1
    ''' or 99, and the first and last echoes carry "1" right after the 7101 tag.
    ''' </summary>
    Public Function Annullo_CustomKR(ByRef Registratoreset As ECRStructure, ByVal MatricolaAnnullo As String, ByVal DataAnnullo As Date, ByVal Chiusura As Integer, ByVal nScontrino As Integer) As ErroriECRStru
        Registratore = Registratoreset
        Dim RitornoDaFunzione As New ErroriECRStru
        RitornoDaFunzione.Esito = ErroriECR.AllOK_withoutAction
        On Error Resume Next
        Dim EsisteCollegamento As Boolean
        If Registratore.Connessione = ConnectionType.Seriale Then
            EsisteCollegamento = Comm.IsOpen
            If Not EsisteCollegamento Then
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
            EsisteCollegamento = Connected
            If Not EsisteCollegamento Then
                If Not Registratore.IPAddress = "" Then
                    Connected = False
                    LanECR = New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
                    LanECR.ReceiveTimeout = 1000
                    Dim startx As Long = TimeGet()
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - " & "Inizio collegamento")
                    LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)
                    Do While (startx + 4000) Mod 86400000 > TimeGet()
                        Application.DoEvents()
                        If LanECR.Connected Then
                            Connected = True
                            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - " & "Collegamento effettuato")
                            Exit Do
                        End If
                    Loop
                    If Not Connected Then
                        RitornoDaFunzione.Esito = ErroriECR.NoIP
                        GoTo EndIt
                    End If
                Else
                    RitornoDaFunzione.Esito = ErroriECR.NoIP
                    GoTo EndIt
                End If
            End If
        End If
        Dim comando As String
        comando = "1511"
        Dim E As Integer

        E = InviaCustom(comando, True)
        Dim Descrizione As String
        Descrizione = Mid(StringaEco, InStr(StringaEco, "1511") + 5)
        If E = -1 Then
            Dim Matricola As String

            Matricola = Replace(MyLeft(Descrizione, 11), " ", "")
            If Matricola = MatricolaAnnullo Then

                comando = "7101A" & MyRight("0000" & Val(Chiusura), 4) & MyRight("0000" & Val(nScontrino), 4) & Format(DataAnnullo, "ddMMyy") & "9" '9=chiudisca cassa
                E = InviaCustom(comando, True)
                If E = -1 OrElse E = 99 Then
                    If InStr(StringaEco, "ERR") = 0 Then
                        If Mid(StringaEco, InStr(StringaEco, "7101") + 4, 1) = "1" Then
                            'fiscale chiuso
                            comando = "7101A" & MyRight("0000" & Val(Chiusura), 4) & MyRight("0000" & Val(nScontrino), 4) & Format(DataAnnullo, "ddMMyy") & "0"
                            E = InviaCustom(comando, True)
                            If InStr(StringaEco, "ERR") = 0 Then
                                If E = -1 OrElse E = 99 Then
                                    comando = "7101A" & MyRight("0000" & Val(Chiusura), 4) & MyRight("0000" & Val(nScontrino), 4) & Format(DataAnnullo, "ddMMyy") & "1"
                                    StringaEco = ""
                                    E = InviaCustom(comando, True)
                                    If InStr(StringaEco, "ERR") = 0 Then
                                        If E = -1 OrElse E = 99 Then
                                            If Mid(StringaEco, InStr(StringaEco, "7101") + 4, 1) = "1" Then
                                                'RITORNO A SCONTRINO
                                                RitornoDaFunzione.Esito = ErroriECR.AllOK
                                            Else
                                                'errore durante ritorno al normale esercizio
                                                RitornoDaFunzione.Esito = ErroriECR.AllOK_withoutAction
                                                GoTo EndIt
                                            End If
                                        Else
                                            'errore durante ritorno al normale esercizio
                                            RitornoDaFunzione.Esito = ErroriECR.AllOK_withoutAction
                                            GoTo EndIt
                                        End If
                                    Else
                                        'errore durante ritorno al normale esercizio
                                        RitornoDaFunzione.Esito = ErroriECR.AllOK_withoutAction
                                        GoTo EndIt
                                    End If
                                Else
                                    RitornoDaFunzione.Esito = ErroriECR.AllOK_withoutAction
                                    GoTo EndIt
                                End If
                            Else
                                RitornoDaFunzione.Esito = ErroriECR.AllOK_withoutAction
                                GoTo EndIt
                            End If
                        Else
                            RitornoDaFunzione.Esito = ErroriECR.AllOK_withoutAction
                            GoTo EndIt
                        End If
                    Else
                        RitornoDaFunzione.Esito = ErroriECR.AllOK_withoutAction
                        GoTo EndIt
                    End If
                Else
                    RitornoDaFunzione.Esito = ErroriECR.AllOK_withoutAction
                    GoTo EndIt
                End If
            Else
                RitornoDaFunzione.Esito = ErroriECR.AllOK_withoutAction
                GoTo EndIt
            End If
        Else
            RitornoDaFunzione.Esito = ErroriECR.AllOK_withoutAction
            GoTo EndIt
        End If
EndIt:
        If Not EsisteCollegamento Then
            If Registratore.Connessione = ConnectionType.Seriale Then
                Comm.Close()
            Else
                LanECR.Disconnect(True)
                LanECR.Close()
            End If
            Connected = False
        End If
        On Error GoTo 0

        Return RitornoDaFunzione
    End Function

    ''' <summary>
    ''' Custom KR results; each is the ECRErrors code the caller receives in Esito.
    ''' </summary>
    Enum ErroriECR
        AllOK = ECRErrors.EsitoOK
        AllOK_withoutAction = ECRErrors.NONEseguito
        UnknownError = ECRErrors.MancaCarta
        TerminalNeedReadingX = ECRErrors.Effettuare_Chiusura
        ErroreDiComunicazione = ECRErrors.TimeOut_Risposta
        ErroreRegistrazioneCliente = ECRErrors.StampanteInErrore
        FiscaleAperto = ECRErrors.StampanteAperta
        NonInAttesa = ECRErrors.StampanteOccupata
        ''' <summary>
        ''' Several members share one ECRErrors value, so the caller cannot tell them apart. NoIP
        ''' and SocketNonConnessa both give ECRNONinRete, and NoPortaCom, NoProtocollo and
        ''' NoPrinter_DriverNotInstalled all give PortaNONValida.
        ''' </summary>
        NoIP = ECRErrors.ECRNONinRete
        SocketNonConnessa = ECRErrors.ECRNONinRete
        NoPortaCom = ECRErrors.PortaNONValida
        NoProtocollo = ECRErrors.PortaNONValida
        NoPrinter_DriverNotInstalled = ECRErrors.PortaNONValida
    End Enum
End Module
