' Talks to cash registers of the DTR_GO and TreiFast_Easy kinds by writing short text commands to
' a serial port or a TCP socket and polling for their replies. Each device function stores its
' ECRStructure argument in the module field Registratore, opens Comm or LanECR, sends commands
' through WriteSarema, reads through ControllaSarema, and closes the link at its Fine label.
' ComandoLiberoXonXoff, ScontrinoXonXoff and StampaSuECRXonXoff open a fresh link on every call.
' Most other functions reuse a link that is already open, which is how ScontrinoXonXoff can call
' ApriCassettoXonXoff in the middle of a receipt. Replies are gathered over repeated reads until a
' marker substring appears or a deadline passes, and values are then cut out at fixed offsets or
' by splitting. Options parsed by ScontrinoXonXoff stay in module fields and change later calls,
' above all how long ControllaSarema waits.
Imports System
Imports System.Text
Imports System.IO.Ports
Imports System.IO
Imports System.Windows.Forms
Imports System.Net.Sockets

''' <summary>
''' All connection and option state lives in module fields shared by every function, so calls must
''' not overlap. Each device function reconfigures or replaces Comm and LanECR, and
''' Application.DoEvents in the connect loops lets other UI handlers run while a call is still in
''' progress.
''' </summary>
Module XonXoffMod


   ''' <summary>
   ''' Current TCP socket. Each connect attempt assigns a new Socket here, and WriteSarema and
   ''' ControllaSarema use whatever instance is current, so it must belong to the link that the
   ''' running function opened.
   ''' </summary>
   Private LanECR As Socket
   ''' <summary>
   ''' True from a successful connect poll until the cleanup of the function that made it. Most
   ''' functions that reuse links treat True as an open link, send on LanECR as it stands, and leave
   ''' it open at the end.
   ''' </summary>
   Private Connected As Boolean
   ''' <summary>
   ''' Second Options field, set to 0 or 1 by ScontrinoXonXoff. The value survives between calls
   ''' until another Options string changes it.
   ''' </summary>
   Private opzioniCassetto As Integer = 0
   ''' <summary>
   ''' First Options field, 0 or 1, kept across calls like the other option fields.
   ''' </summary>
   Private OpzioniStampaVeloce As Integer = 0
   ''' <summary>
   ''' Set at the start of every device function from its argument. WriteSarema and ControllaSarema
   ''' read its Connessione to choose serial or socket I/O, so it must be set before either is
   ''' called. StampaAppendiceXonXoff reads its Tipo.
   ''' </summary>
   Private Registratore As ECRStructure
   ''' <summary>
   ''' Sixth Options field. It starts at 2000, and the parser does not set it below 2000.
   ''' </summary>
   Private TimeoutScontrino As Integer = 2000
   ''' <summary>
   ''' Third Options field, accepting 0, 1 or 2.
   ''' </summary>
   Private OpzioniStampabufferizzata As Integer = 0
   ''' <summary>
   ''' Fourth Options field. Zero means no override; any other value is clamped when the receipt
   ''' description length is worked out, and the length comes out as 20 either way.
   ''' </summary>
   Private LunghezzaDescrizione As Integer = 0
   ''' <summary>
   ''' Fifth Options field. When above zero it is the pause, passed to Aspetta, that ControllaSarema
   ''' makes on every call for a TreiFast_Easy register. StampaAppendiceXonXoff zeroes it for the
   ''' length of the appendix.
   ''' </summary>
   Private AttesaScontrino As Integer = 0

   ''' <summary>
   ''' Single serial port shared by all functions. Its settings are applied only while it is closed,
   ''' so a function that finds it already open sends with whatever settings the opener used.
   ''' </summary>
   Private Comm As New SerialPort

   ''' <summary>
   ''' Sends one caller-supplied command over a freshly opened link and closes the link at Fine. For
   ''' a handful of commands it recognises, it polls for the reply and copies identifiers from it
   ''' into the result. DTR_GO parses the reply to 2X. TreiFast_Easy parses 88F and 89F and treats a
   ''' missing reply as ECRNONinRete. Any other register type only receives the command.
   ''' </summary>
   Public Function ComandoLiberoXonXoff(ByRef Registratoreset As ECRStructure, _
                                ByVal ComandoLibero As String) As ErroriECRStru
      Debug.Print(ComandoLibero)
      Dim Ret As New ErroriECRStru
      Dim RispostaScontrino As String
      Dim Tentativi As Short = 0


      ' Must come before any I/O, because WriteSarema and ControllaSarema pick the serial or
      ' socket path from this field.
      Registratore = Registratoreset

      Dim CodiceErrore As Integer


      ' With errors skipped, the outcome of Open is read from Err.Number instead of being caught
      ' as an exception.
      On Error Resume Next
      Tentativi = 0

      If Registratore.Connessione = ConnectionType.Seriale Then

         With Comm
            ' A port left open by an earlier call is always closed and reopened with the current
            ' settings, and Fine always closes it again. This function never reuses a caller's
            ' open port.
            If .IsOpen Then .Close()

            Err.Clear()
            .PortName = Registratore.PortaSeriale
            .WriteTimeout = 3000
            .BaudRate = Registratore.BaudaRate
            .Parity = Registratore.Parity
            .DataBits = Registratore.DataBits
            .Handshake = Registratore.HadShaking
            .StopBits = Registratore.StopBits
            ' Cleared again so that an error raised while assigning a property, for example an
            ' unsupported BaudRate, is not mistaken for an Open failure. Only the error from Open
            ' itself reaches CodiceErrore.
            Err.Clear()
            .Open()
            CodiceErrore = Err.Number
            If CodiceErrore <> 0 Then
               Select Case CodiceErrore
                  Case 5
                     Ret.Esito = ECRErrors.PortaGiaAperta
                  Case 57
                     Ret.Esito = ECRErrors.PortaNONValida
                  Case Else
                     Ret.Esito = ECRErrors.StampanteInErrore
               End Select
               ' A failed Open jumps straight to cleanup. Err.Number 5 and 57 get their own
               ' results, and every other code becomes StampanteInErrore.
               GoTo Fine
            End If
            ' From here on runtime errors are no longer skipped. An exception in the command
            ' section leaves the function without passing through Fine.
            On Error GoTo 0
         End With
      Else
         ' Tentativi counts ping failures and connect failures together. After four retries the
         ' fifth failure ends the attempt. The worst case is five 4000 ms connect waits plus four
         ' 2000 ms pauses, about 28 s plus ping time.
         While (True)
            If Registratore.IPAddress <> "" Then
               ' The ping gates every connect attempt. A host that does not answer is retried
               ' after a one-second pause without creating a socket, and a failed ping counts
               ' toward the same Tentativi limit as a failed connect.
               If MyPing(Registratore.IPAddress, 500) = True Then

                  Connected = False

                  ' A new socket is built for each attempt because a Socket that has been closed
                  ' cannot connect again.
                  LanECR = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

                  LanECR.ReceiveTimeout = 1000

                  Dim InizioCollegamento As Long = TimeGet()

                  ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Inizio collegamento")
                  ' The connect runs in the background. The shown RitornoSocket callback is empty,
                  ' so completion is detected only by polling LanECR.Connected in the loop below.
                  LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)

                  ' The deadline is reduced modulo 86,400,000. A start of 1,000 waits until
                  ' TimeGet passes 5,000, while a start of 86,398,000 gives a target of 2,000.
                  While (InizioCollegamento + 4000) Mod 86400000 > TimeGet
                     ' Keeps the window message loop running during the busy wait of up to 4000
                     ' ms.
                     Application.DoEvents()
                     If LanECR.Connected Then
                        Connected = True
                        ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Collegamento effettuato")
                        Exit While
                     End If
                  End While


                  If Connected = False Then
                     If Tentativi < 4 Then
                        ' Disconnect on a socket that never connected can raise an error. On Error
                        ' Resume Next is still in force on this path, so Close still runs before
                        ' the pause.
                        LanECR.Disconnect(True)
                        LanECR.Close()
                        Aspetta(2000)
                        Tentativi += 1
                        Continue While
                     Else
                        CodiceErrore = 5
                        Ret.Esito = ECRErrors.ECRNONinRete
                        GoTo Fine
                     End If
                  End If

                  ' Error trapping is switched off only after a connect succeeds. The jump then
                  ' skips the failure labels and reaches the command section.
                  On Error GoTo 0
                  GoTo Collegato
               Else
                  If Tentativi < 4 Then
                     Aspetta(1000)
                     Tentativi += 1
                  Else
                     Exit While
                  End If
               End If
            Else
               ' An empty IPAddress skips connecting and ends the call with ECRNONinRete.
               GoTo SenzaIndirizzo
            End If
         End While
         ' Reached only when the loop exits on the fifth failed ping.
         CodiceErrore = 57
         Ret.Esito = ECRErrors.ECRNONinRete
         GoTo Fine
SenzaIndirizzo:
         Application.DoEvents()
         Ret.Esito = ECRErrors.ECRNONinRete
         GoTo Fine
Collegato:
      End If

      ' DTR_GO replies are parsed only for the exact command 2X. Commands containing 1T or one of
      ' the listed H codes are waited for and logged. Any other command is written without
      ' anything being read back.
      If Registratore.Tipo = ECRType.DTR_GO Then

         Dim TempoInizio As Long

         TempoInizio = TimeGet()
         RispostaScontrino = ""


         TempoInizio = TimeGet()
         WriteSarema(ComandoLibero)
         ' The text from this read is discarded. Because the read comes after the write, the first
         ' part of the reply can be consumed here, and only later text reaches RispostaScontrino.
         ControllaSarema(0, True)
         Select Case ComandoLibero
            Case "2X"
               ' Reads accumulate until both 9H and 2X are present or 2000 ms pass. The markers
               ' may arrive in separate reads, which is why the text is appended rather than
               ' replaced.
               While (TempoInizio + 2000) Mod 86400000 > TimeGet
                  RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
                  If InStr(RispostaScontrino, "9H") > 0 And InStr(RispostaScontrino, "2X") > 0 Then
                     Exit While
                  End If
               End While

               ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & RispostaScontrino)

               ' Fields are cut at fixed distances from the first 9H. If 9H starts at position 10,
               ' Matricola is characters 12 to 22 and nDocumento is 48 to 51. Chiusura is the
               ' value of 53 to 56 plus one, so 0041 there yields 42.
               If InStr(RispostaScontrino, "9H") > 0 And InStr(RispostaScontrino, "2X") > 0 Then
                  Ret.Matricola = Mid(RispostaScontrino, InStr(RispostaScontrino, "9H") + 2, 11)
                  Ret.nDocumento = Mid(RispostaScontrino, InStr(RispostaScontrino, "9H") + 38, 4)
                  Ret.Chiusura = Val(Mid(RispostaScontrino, InStr(RispostaScontrino, "9H") + 43, 4)) + 1
               End If

            Case Else
               ' These are substring tests: any command containing 1T waits up to 800 ms for 1F,
               ' and the reply is only logged.
               If InStr(ComandoLibero, "1T") > 0 Then
                  RispostaScontrino = ""
                  TempoInizio = TimeGet()
                  While (TempoInizio + 800) Mod 86400000 > TimeGet
                     RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
                     If InStr(RispostaScontrino, "1F") > 0 Then
                        Exit While
                     End If
                  End While
                  ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & RispostaScontrino)
               ElseIf InStr(ComandoLibero, "H1R") > 0 Or _
                 InStr(ComandoLibero, "H2R") > 0 Or _
                 InStr(ComandoLibero, "H3R") > 0 Or _
                 InStr(ComandoLibero, "H4R") > 0 Or _
                 InStr(ComandoLibero, "H5R") > 0 Or _
                 InStr(ComandoLibero, "H6R") > 0 Or _
                 InStr(ComandoLibero, "H7T") > 0 Or _
                 InStr(ComandoLibero, "H8R") > 0 Or _
                 InStr(ComandoLibero, "H9R") > 0 Or _
                 InStr(ComandoLibero, "H10R") > 0 Then
                  ' Commands containing H1R to H10R or H7T are waited for in the same way, up to
                  ' 800 ms for 1F, and the reply is only logged. Neither this branch nor the 1T
                  ' branch changes Esito.
                  RispostaScontrino = ""
                  TempoInizio = TimeGet()
                  While (TempoInizio + 800) Mod 86400000 > TimeGet
                     RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
                     If InStr(RispostaScontrino, "1F") > 0 Then
                        Exit While
                     End If
                  End While
                  ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & RispostaScontrino)
               End If
         End Select

      ElseIf Registratore.Tipo = ECRType.TreiFast_Easy Then
         ' On TreiFast_Easy, pending input is read and dropped before the write, so the loops
         ' below see only this command's reply. With AttesaScontrino above zero, this read also
         ' waits that long.
         ControllaSarema(0, True)
         RispostaScontrino = ""
         Dim Tempo As Long = TimeGet()
         WriteSarema(ComandoLibero)
         Select Case ComandoLibero
            ' These four commands wait up to 800 ms for 1F. The text is only logged, but an empty
            ' reply still becomes ECRNONinRete after the Select.
            Case "x1F", "1F", "z2F", "z1F"
               RispostaScontrino = ""
               Tempo = TimeGet()
               While (Tempo + 800) Mod 86400000 > TimeGet
                  RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
                  If InStr(RispostaScontrino, "1F") > 0 Then
                     Exit While
                  End If
               End While
               ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & RispostaScontrino)

            ' The loop ends once 3C and at least one of PF, IS, SA or AM are present in the
            ' accumulated text.
            Case "88F"
               Tempo = TimeGet()
               While (Tempo + 2000) Mod 86400000 > TimeGet
                  RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
                  If InStr(RispostaScontrino, "3C") > 0 Then
                     If InStr(RispostaScontrino, "PF") > 0 OrElse InStr(RispostaScontrino, "IS") > 0 OrElse InStr(RispostaScontrino, "SA") > 0 OrElse InStr(RispostaScontrino, "AM") > 0 Then Exit While
                  End If
               End While
               ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & RispostaScontrino)
               If InStr(RispostaScontrino, "3C") > 0 Then
                  If InStr(RispostaScontrino, "PF") > 0 OrElse InStr(RispostaScontrino, "IS") > 0 OrElse InStr(RispostaScontrino, "SA") > 0 OrElse InStr(RispostaScontrino, "AM") > 0 Then
                     Dim RisposteRitornoS As String()
                     ' Chr(6) bytes are removed and the text is split on #. Field 0 is Matricola,
                     ' field 3 nDocumento and field 4 Chiusura, so AB1#x#y#000012#0034 gives AB1,
                     ' 000012 and 0034. A reply with fewer than five fields makes the indexing
                     ' raise an error.
                     RisposteRitornoS = RispostaScontrino.Replace(Chr(6), "").Split("#")
                     Ret.Matricola = RisposteRitornoS(0)
                     Ret.nDocumento = RisposteRitornoS(3)
                     Ret.Chiusura = RisposteRitornoS(4)
                  End If
               End If
            Case "89F"
               Tempo = TimeGet()
               While (Tempo + 2000) Mod 86400000 > TimeGet
                  RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
                  ' Unlike 88F, IS is not accepted as a marker for 89F, either here or in the
                  ' parse below.
                  If InStr(RispostaScontrino, "3C") > 0 AndAlso (InStr(RispostaScontrino, "PF") > 0 OrElse InStr(RispostaScontrino, "SA") > 0 OrElse InStr(RispostaScontrino, "AM") > 0) Then
                     Exit While
                  End If
               End While

               ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & RispostaScontrino)
               If InStr(RispostaScontrino, "3C") > 0 AndAlso (InStr(RispostaScontrino, "PF") > 0 OrElse InStr(RispostaScontrino, "SA") > 0 OrElse InStr(RispostaScontrino, "AM") > 0) Then
                  Dim RisposteRitornoS As String()
                  RisposteRitornoS = RispostaScontrino.Replace(Chr(6), "").Split("")
                  ' Characters 4 to 9 of the fourth field give nDocumento, and its second
                  ' character decides FaseScontrino. AC1001234 yields 001234 and phase 0; any
                  ' letter other than C at position 2 gives phase 1.
                  Ret.nDocumento = Mid(RisposteRitornoS(3), 4, 6)
                  If Mid(RisposteRitornoS(3), 2, 1) = "C" Then
                     Ret.FaseScontrino = 0
                  Else
                     Ret.FaseScontrino = 1
                  End If
               End If
               ' EsitoOK set here is still replaced by ECRNONinRete below when nothing was read.
               Ret.Esito = ECRErrors.EsitoOK

            Case Else

               ' The branches are tested in order, so a command containing both 50F and 1T is
               ' handled as 50F. 50F and 51F wait up to 2000 ms for @@, while @38F stops at the
               ' first Chr(6).
               If InStr(ComandoLibero, "50F") > 0 Then
                  RispostaScontrino = ""
                  Tempo = TimeGet()
                  While (Tempo + 2000) Mod 86400000 > TimeGet
                     RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
                     If InStr(RispostaScontrino, "@@") > 0 Then
                        Exit While
                     End If
                  End While
                  ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & RispostaScontrino)
               ElseIf InStr(ComandoLibero, "51F") > 0 Then
                  RispostaScontrino = ""
                  Tempo = TimeGet()
                  While (Tempo + 2000) Mod 86400000 > TimeGet
                     RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
                     If InStr(RispostaScontrino, "@@") > 0 Then
                        Exit While
                     End If
                  End While
                  ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & RispostaScontrino)
               ElseIf InStr(ComandoLibero, "@38F") > 0 Then
                  RispostaScontrino = ""
                  Tempo = TimeGet()
                  While (Tempo + 2000) Mod 86400000 > TimeGet
                     RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
                     If InStr(RispostaScontrino, Chr(6)) > 0 Then
                        Exit While
                     End If
                  End While
                  ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & RispostaScontrino)
               ElseIf InStr(ComandoLibero, "1T") > 0 Then
                  RispostaScontrino = ""
                  Tempo = TimeGet()
                  While (Tempo + 800) Mod 86400000 > TimeGet
                     RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
                     If InStr(RispostaScontrino, "1F") > 0 Then
                        Exit While
                     End If
                  End While
                  ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & RispostaScontrino)
               ElseIf InStr(ComandoLibero, "H1R") > 0 Or _
           InStr(ComandoLibero, "H2R") > 0 Or _
           InStr(ComandoLibero, "H3R") > 0 Or _
           InStr(ComandoLibero, "H4R") > 0 Or _
           InStr(ComandoLibero, "H5R") > 0 Or _
           InStr(ComandoLibero, "H6R") > 0 Or _
           InStr(ComandoLibero, "H7T") > 0 Or _
           InStr(ComandoLibero, "H8R") > 0 Or _
           InStr(ComandoLibero, "H9R") > 0 Or _
           InStr(ComandoLibero, "H10R") > 0 Then
                  RispostaScontrino = ""
                  Tempo = TimeGet()
                  While (Tempo + 800) Mod 86400000 > TimeGet
                     RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
                     If InStr(RispostaScontrino, "1F") > 0 Then
                        Exit While
                     End If
                  End While

                  ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & RispostaScontrino)
               End If
         End Select
         ' An empty reply, or one made of Chr(21) alone, ends as ECRNONinRete. A command that
         ' matches none of the branches above is never read back, so RispostaScontrino is still
         ' empty and also ends up here.
         If RispostaScontrino = "" Then
            Ret.Esito = ECRErrors.ECRNONinRete
            GoTo Fine
         ElseIf RispostaScontrino = Chr(21) Then
            Ret.Esito = ECRErrors.ECRNONinRete
            GoTo Fine
         End If

      Else
         ' Register types other than DTR_GO and TreiFast_Easy receive the command with nothing
         ' read back, and the call reports EsitoOK.
         WriteSarema(ComandoLibero)
      End If

      Ret.Esito = ECRErrors.EsitoOK

Fine:
      ' Cleanup runs with errors skipped, so closing a port that never opened, or a socket
      ' variable that was never assigned, does not raise.
      On Error Resume Next
      If Registratore.Connessione = ConnectionType.Seriale Then
         Comm.Close()
      Else
         LanECR.Disconnect(True)
         LanECR.Close()
      End If
      ' Reset so that the reuse-aware functions do not take the closed socket for an open link.
      Connected = False

      On Error GoTo 0
      Return Ret
   End Function

   ''' <summary>
   ''' Prints a complete receipt from the ContoStampa rows over a fresh link. It applies Options,
   ''' checks the register state, opens the receipt with K, and turns each row into a command
   ''' according to its Tipo. It then adds the appendix and the closing command, and finally reads
   ''' back register identifiers. Tipo 1 or 2 chooses the appendix layout, and Tipo 3 adds a pause
   ''' after payments. Any result other than EsitoOK clears Matricola, Chiusura and nDocumento
   ''' before returning.
   ''' </summary>
   Public Function ScontrinoXonXoff(ByRef Registratoreset As ECRStructure, _
                                ByVal Tipo As Short, _
                                ByRef ContoStampa() As ContoStru, _
                                ByVal QtaEsplicita As Boolean, _
                                ByVal ApriCassetto As Boolean, _
                                ByVal TipoCassa As Short, _
                                ByVal Appendice As String, _
                                ByVal ClienteCorrenteDoc As ClienteStru, _
                                ByVal Barcode As String, _
                                Optional ByVal Lunghezza As Short = 20, _
                               Optional ByVal LotteryCode As String = "") As ErroriECRStru
      Debug.Print(LotteryCode)
      Dim Ret As New ErroriECRStru
      Dim RispostaScontrino As String
      Dim Tentativi As Short = 0


      Registratore = Registratoreset

      ' The upper bound is fixed before the loop. An empty array has UBound -1 and runs no rows,
      ' and a row that is Nothing or has Tipo 0 ends the loop early.
      Dim UltimaRiga As Integer = UBound(ContoStampa)
      Dim CRep As Short
      Dim Iteratore As Short
      Dim Reparto As Short
      Dim CodiceErrore As Integer

      On Error Resume Next
      Tentativi = 0

      ' This is the same open sequence as in ComandoLiberoXonXoff. A port left open is closed and
      ' reopened with this register's settings, and trapping ends only after Open succeeds.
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
            CodiceErrore = Err.Number
            If CodiceErrore <> 0 Then
               Select Case CodiceErrore
                  Case 5
                     Ret.Esito = ECRErrors.PortaGiaAperta
                  Case 57
                     Ret.Esito = ECRErrors.PortaNONValida
                  Case Else
                     Ret.Esito = ECRErrors.StampanteInErrore
               End Select
               GoTo Fine
            End If
            On Error GoTo 0
         End With
      Else

         ' This is the same ping-and-connect loop as in ComandoLiberoXonXoff, with one counter
         ' shared by both kinds of failure.
         While (True)
            If Registratore.IPAddress <> "" Then
               If MyPing(Registratore.IPAddress, 500) = True Then

                  Connected = False

                  LanECR = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

                  LanECR.ReceiveTimeout = 1000

                  Dim InizioCollegamento As Long = TimeGet()

                  ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Inizio collegamento")
                  LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)

                  While (InizioCollegamento + 4000) Mod 86400000 > TimeGet
                     Application.DoEvents()
                     If LanECR.Connected Then
                        Connected = True
                        ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Collegamento effettuato")
                        Exit While
                     End If
                  End While


                  If Connected = False Then
                     If Tentativi < 4 Then
                        LanECR.Disconnect(True)
                        LanECR.Close()
                        Aspetta(2000)
                        Tentativi += 1
                        Continue While
                     Else
                        CodiceErrore = 5
                        Ret.Esito = ECRErrors.ECRNONinRete
                        GoTo Fine
                     End If
                  End If

                  On Error GoTo 0
                  GoTo Collegato
               Else
                  If Tentativi < 4 Then
                     Aspetta(1000)
                     Tentativi += 1
                  Else
                     Exit While
                  End If
               End If
            Else
               GoTo SenzaIndirizzo
            End If
         End While
         CodiceErrore = 57
         Ret.Esito = ECRErrors.ECRNONinRete
         GoTo Fine

SenzaIndirizzo:
         Application.DoEvents()
         Ret.Esito = ECRErrors.ECRNONinRete
         GoTo Fine
Collegato:
      End If
      ' Options is split on semicolons. For 1;0;2;18;300;1500 the result is fast print 1, drawer
      ' 0, buffered print 2, description length 18 and AttesaScontrino 300. TimeoutScontrino
      ' becomes 2000, because 1500 is below the minimum.
      If Registratore.Options <> "" Then
         Dim CmdUP As String()
         CmdUP = Registratore.Options.Split(";")
         ' A position is applied only when it holds one of the listed values. Empty or unknown
         ' text leaves the module field as an earlier call left it, and an empty Options string
         ' skips all six positions.
         If CmdUP(0) <> "" Then
            Select Case CmdUP(0)
               Case "0"
                  OpzioniStampaVeloce = 0
               Case "1"
                  OpzioniStampaVeloce = 1
            End Select
         End If
         ' The Length checks let shorter strings through: 1;1 sets only the first two fields.
         If CmdUP.Length > 1 Then
            If CmdUP(1) <> "" Then
               Select Case CmdUP(1)
                  Case "0"
                     opzioniCassetto = 0
                  Case "1"
                     opzioniCassetto = 1
               End Select
            End If
         End If
         If CmdUP.Length > 2 Then
            If CmdUP(2) <> "" Then
               Select Case CmdUP(2)
                  Case "0"
                     OpzioniStampabufferizzata = 0
                  Case "1"
                     OpzioniStampabufferizzata = 1
                  Case "2"
                     OpzioniStampabufferizzata = 2
               End Select
            End If
         End If
         If CmdUP.Length > 3 Then
            If CmdUP(3) <> "" Then
               Select Case CmdUP(3)
                  Case "0"
                     LunghezzaDescrizione = 0
                  Case Else
                     ' Val reads non-numeric text as 0. Error trapping is off after the connect,
                     ' and an exception here would leave the port open.
                     LunghezzaDescrizione = CInt(Val(CmdUP(3)))
               End Select
            End If
         End If
         If CmdUP.Length > 4 Then
            If CmdUP(4) <> "" Then
               Select Case CmdUP(4)
                  Case "0"
                     AttesaScontrino = 0
                  Case Else
                     ' Non-numeric text becomes 0 through Val, which turns the ControllaSarema
                     ' pause off.
                     AttesaScontrino = CInt(Val(CmdUP(4)))
               End Select
            End If
         End If

         If CmdUP.Length > 5 Then
            If CmdUP(5) <> "" Then
               Select Case CmdUP(5)
                  Case "0"
                     TimeoutScontrino = 2000
                  Case Else
                     ' Values below 2000 are raised to 2000, so 1500 becomes 2000 while 3500 stays
                     ' 3500.
                     If Val(CmdUP(5)) < 2000 Then
                        TimeoutScontrino = 2000
                     Else
                        TimeoutScontrino = CInt(Val(CmdUP(5)))
                     End If
               End Select
            End If
         End If
      End If


      ' On DTR_GO, the state from 2X is checked before the receipt starts. If the marker pair does
      ' not arrive within 2000 ms, every check is skipped and the receipt goes ahead.
      If Registratore.Tipo = ECRType.DTR_GO Then

         'Predisposizione e annullo separato a DT_R_GO

         Dim TempoInizio As Long = TimeGet()

         ' Drops pending input so the loop below reads only the reply to 2X.
         ControllaSarema(0, True)

         RispostaScontrino = ""
         TempoInizio = TimeGet()
         WriteSarema("2X")
         While (TempoInizio + 2000) Mod 86400000 > TimeGet
            RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
            If InStr(RispostaScontrino, "9H") > 0 And InStr(RispostaScontrino, "2X") > 0 Then
               Exit While
            End If
         End While

         ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & RispostaScontrino)

         If InStr(RispostaScontrino, "9H") > 0 And InStr(RispostaScontrino, "2X") > 0 Then

            ' The character at offset 24 after 9H must be "0". Any other value ends the call with
            ' StampanteInErrore.
            If Mid(RispostaScontrino, InStr(RispostaScontrino, "9H") + 24, 1) <> "0" Then
               Ret.Esito = ECRErrors.StampanteInErrore
               GoTo Fine
            End If

            ' The three digits at offset 20 must be "000". The value "052" is the only one
            ' reported as DTRGODocPendente; every other value becomes StampanteInErrore.
            If Mid(RispostaScontrino, InStr(RispostaScontrino, "9H") + 20, 3) <> "000" Then
               If Mid(RispostaScontrino, InStr(RispostaScontrino, "9H") + 20, 3) = "052" Then
                  Ret.Esito = ECRErrors.DTRGODocPendente
               Else
                  Ret.Esito = ECRErrors.StampanteInErrore
               End If
               GoTo Fine
            End If

            ' A non-zero character at offset 14 after 9H triggers a ? query. If its reply has both
            ' brackets and the sixth space-separated part is not 2, k is sent. A value of 2 ends
            ' the call with StampanteInErrore.
            If Mid(RispostaScontrino, InStr(RispostaScontrino, "9H") + 14, 1) <> "0" Then

               ControllaSarema(0, True)

               RispostaScontrino = ""
               TempoInizio = TimeGet()
               WriteSarema("?")
               While (TempoInizio + 2000) Mod 86400000 > TimeGet
                  RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
                  If InStr(RispostaScontrino, "[") > 0 And InStr(RispostaScontrino, "]") > 0 Then
                     Exit While
                  End If
               End While
               ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & RispostaScontrino)

               If InStr(RispostaScontrino, "[") > 0 And InStr(RispostaScontrino, "]") > 0 Then

                  ' Parts are counted from zero, so stato(5) is the sixth one. A reply with fewer
                  ' than six parts makes the index raise an error.
                  Dim stato() As String = Split(RispostaScontrino, " ")

                  If Val(stato(5)) <> 2 Then
                     WriteSarema("k")
                     ControllaSarema(TipoCassa, False)
                  Else
                     Ret.Esito = ECRErrors.StampanteInErrore
                     GoTo Fine
                  End If
               End If
            End If


            ' If the ? query above ran, RispostaScontrino now holds its reply, and this offset is
            ' measured from a 9H in that text. A non-zero character here sends J.
            If Mid(RispostaScontrino, InStr(RispostaScontrino, "9H") + 16, 1) <> "0" Then

               WriteSarema("J")
               ControllaSarema(TipoCassa, False)

            End If

         End If

      ElseIf Registratore.Tipo = ECRType.TreiFast_Easy Then
         ' On TreiFast_Easy the 88F reply serves only as a liveness check. Nothing is parsed, and
         ' only an empty reply or Chr(21) alone stops the receipt with ECRNONinRete.
         ControllaSarema(0, True)

         RispostaScontrino = ""

         Dim Tempo As Long = TimeGet()
         WriteSarema("88F")
         While (Tempo + 2000) Mod 86400000 > TimeGet
            RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
            If InStr(RispostaScontrino, "3C") > 0 Then
               If InStr(RispostaScontrino, "PF") > 0 OrElse InStr(RispostaScontrino, "IS") > 0 OrElse InStr(RispostaScontrino, "SA") > 0 OrElse InStr(RispostaScontrino, "AM") > 0 Then Exit While
            End If
         End While

         ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & RispostaScontrino)
         If RispostaScontrino = "" Then
            Ret.Esito = ECRErrors.ECRNONinRete
            GoTo Fine
         ElseIf RispostaScontrino = Chr(21) Then
            Ret.Esito = ECRErrors.ECRNONinRete
            GoTo Fine
         End If

      End If

      'per l'apertura dello scontrino
      RispostaScontrino = ""

      ' K opens the receipt. With ApriCassetto set, ApriCassettoXonXoff runs next; it finds Comm
      ' open or Connected True, so it sends its command on this link and leaves the link open.
      WriteSarema("K")
      ControllaSarema(Tipo, False)
      If ApriCassetto Then ApriCassettoXonXoff(Registratore)

      ' Both branches leave Lunghezza at 20, whatever the argument or option: 18 becomes 20 by the
      ' first test and 30 becomes 20 by the second.
      If LunghezzaDescrizione <> 0 Then
         Lunghezza = LunghezzaDescrizione
         If Lunghezza <= 20 Then
            Lunghezza = 20
         End If
         If Lunghezza > 20 Then
            Lunghezza = 20
         End If
      Else
         Lunghezza = 20
      End If


      ' When ECRDriver.ResoRT is set, a reference to an earlier document, built from the ResoRT_
      ' fields, is sent before any row.
      If ECRDriver.ResoRT Then
         If Registratore.Tipo = ECRType.DTR_GO Then

            'Reso RT per DT_R_GO
            Dim Tempo As Long = TimeGet()

            ' The reference is quoted and hyphen-separated: a four-character closure, a
            ' four-character document number, the date as ddMMyyyy and the Matricola. 104M follows
            ' the quotes.
            WriteSarema(Chr(34) & _
                             MyRight("0000" & ECRDriver.ResoRT_Chiusura, 4) & "-" & _
                             MyRight("0000" & ECRDriver.ResoRT_nScontrino, 4) & "-" & _
                             Format(ECRDriver.ResoRT_Data, "ddMMyyyy") & "-" & _
                             ECRDriver.ResoRT_Matricola & _
                             Chr(34) & _
                             "104M")

            ' Whatever this read returns is not stored, so RispostaScontrino keeps the value it
            ' had before the write.
            ControllaSarema(0, True)

            If InStr(RispostaScontrino, "9H") > 0 And InStr(RispostaScontrino, "2X") > 0 Then
               Return Ret
            End If

         ElseIf Registratore.Tipo = ECRType.TreiFast_Easy Then


            ControllaSarema(0, True)

            RispostaScontrino = ""

            Dim Tempo As Long = TimeGet()
            ' TreiFast_Easy sends the quoted closure and number pair with 50F and waits up to 2000
            ' ms for @@.
            WriteSarema(Chr(34) & _
                        MyRight("0000" & ECRDriver.ResoRT_Chiusura, 4) & "-" & _
                        MyRight("0000" & ECRDriver.ResoRT_nScontrino, 4) & _
                        Chr(34) & "50F")
            While (Tempo + 2000) Mod 86400000 > TimeGet
               RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
               If InStr(RispostaScontrino, "@@") > 0 Then
                  Exit While
               End If
            End While

            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & RispostaScontrino)

            If RispostaScontrino <> "" Then
               ' Only the first character left after removing Chr(6) is tested. A 0 continues with
               ' 51F and a wait for 3F. Anything else jumps to cleanup before EsitoOK is set, so
               ' the result fields are cleared there.
               Select Case RispostaScontrino.Replace(Chr(6), "").Substring(0, 1)

                  Case "0"
                     ControllaSarema(0, True)
                     RispostaScontrino = ""
                     Tempo = TimeGet()
                     WriteSarema(Chr(34) & _
                                    MyRight("0000" & ECRDriver.ResoRT_Chiusura, 4) & "-" & _
                                    MyRight("0000" & ECRDriver.ResoRT_nScontrino, 4) & _
                                    Chr(34) & "51F")
                     While (Tempo + 2000) Mod 86400000 > TimeGet
                        RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
                        If InStr(RispostaScontrino, "3F") > 0 Then
                           Exit While
                        End If
                     End While

                     ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & RispostaScontrino)
                  Case Else
                     GoTo Fine
               End Select
            End If
         End If
      End If

      Dim AppendiceStampata As Boolean = False
      Dim FineSconto As Boolean = False
      Dim DescrizionePulita As String = ""

      CRep = Lunghezza

      For Iteratore = 0 To UltimaRiga
         ' Before the second row only, DTR_GO registers with RT set to 1 are asked for their state
         ' again. A code other than 000 at offset 20 ends the call with no further commands: 052
         ' as DTRGODocPendente and any other code as StampanteInErrore.
         If Iteratore = 1 AndAlso Registratore.RT = 1 Then
            If Registratore.Tipo = ECRType.DTR_GO Then
               RispostaScontrino = ""
               Dim Tempo As Long = TimeGet()
               WriteSarema("2X")
               While (Tempo + 2000) Mod 86400000 > TimeGet
                  RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
                  If InStr(RispostaScontrino, "9H") > 0 And InStr(RispostaScontrino, "2X") > 0 Then
                     Exit While
                  End If
               End While
               ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & RispostaScontrino)
               If InStr(RispostaScontrino, "9H") > 0 And InStr(RispostaScontrino, "2X") > 0 Then
                  If Mid(RispostaScontrino, InStr(RispostaScontrino, "9H") + 20, 3) <> "000" Then
                     If Mid(RispostaScontrino, InStr(RispostaScontrino, "9H") + 20, 3) = "052" Then
                        Ret.Esito = ECRErrors.DTRGODocPendente
                     Else
                        Ret.Esito = ECRErrors.StampanteInErrore
                     End If
                     GoTo Fine
                  End If
               End If
            End If
         End If
         ' A row that is Nothing or has Tipo 0 marks the end of the meaningful rows.
         If IsNothing(ContoStampa(Iteratore)) OrElse ContoStampa(Iteratore).Tipo = 0 Then Exit For
         ' The text is uppercased first, so every spelling of totale becomes T0TALE, with a zero,
         ' before trimming and PulisciStr.
         DescrizionePulita = Trim(Replace(UCase(ContoStampa(Iteratore).Descrizione), "TOTALE", "T0TALE"))
         CRep = Lunghezza

         DescrizionePulita = PulisciStr(DescrizionePulita)

         Reparto = ContoStampa(Iteratore).RepartoCassa
         ' A RepartoCassa of zero or less is sent as 1 for sale rows. Payment rows use
         ' RepartoCassa as given.
         If Reparto < 1 Then Reparto = 1


         Select Case ContoStampa(Iteratore).Tipo
            Case 1
               FineSconto = False

               '*******************************
               '* Code Lottery per treifasy   *
               '*******************************
               If Iteratore = 0 And Registratore.Tipo = ECRType.TreiFast_Easy Then
                  ' The lottery code is sent only before the first row, and only when that row has
                  ' Tipo 1. TreiFast_Easy sends it only when it is non-empty and then waits up to
                  ' 2000 ms for Chr(6). The DTR_GO branch below sends L even with an empty code.
                  If LotteryCode <> "" Then
                     WriteSarema(Chr(34) & LotteryCode & Chr(34) & "@38F")
                     Dim TempoScriviCode As Long = TimeGet()
                     While (TempoScriviCode + 2000) Mod 86400000 > TimeGet
                        RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
                        If InStr(RispostaScontrino, Chr(6)) > 0 Then
                           Exit While
                        End If
                     End While
                     ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & RispostaScontrino)
                  End If
               ElseIf Iteratore = 0 And Registratore.Tipo = ECRType.DTR_GO Then
                  WriteSarema(Chr(34) & LotteryCode & Chr(34) & "L")
                  ControllaSarema(Tipo, False)
               End If


               ' Quantity 1 sends a description cut or padded to CRep characters, then Importo
               ' times 100, H, the department and R, so 2.5 in department 3 gives 250H3R. Other
               ' quantities send quantity*unit price, so 2 at 1.25 gives 2*125H3R.
               If ContoStampa(Iteratore).Quantita = 1 Then
                  RispostaScontrino = Chr(34) & Left(PulisciSarema(DescrizionePulita) & Space(CRep), CRep) & Chr(34)
                  RispostaScontrino = RispostaScontrino & Trim(Format(ContoStampa(Iteratore).Importo * 100, "0")) & "H" & Reparto & "R"
               Else
                  RispostaScontrino = Chr(34) & Left(PulisciSarema(DescrizionePulita) & Space(CRep), CRep) & Chr(34)
                  ' Converting Quantita to text follows the current culture, so a comma decimal
                  ' separator is turned into a dot: 1,5 is sent as 1.5.
                  RispostaScontrino = RispostaScontrino & Replace(Trim(ContoStampa(Iteratore).Quantita), ",", ".") & _
                                                        "*" & Trim(Format(ContoStampa(Iteratore).Prezzo * 100, "0")) & "H" & Reparto & "R"
               End If

               ' NoIva decides what follows the sale text. A value of 2 suppresses the plain write
               ' and sends the sale text with 14M appended as one command. Values 1 and 3 send the
               ' sale and then a separate 13M, and other values send only the sale.
               If ContoStampa(Iteratore).NoIva <> 2 Then
                  WriteSarema(RispostaScontrino)
                  ControllaSarema(Tipo, True)
               End If

               If ContoStampa(Iteratore).NoIva = 3 Then
                  RispostaScontrino = "13M"
                  WriteSarema(RispostaScontrino)
                  ControllaSarema(Tipo, False)
               ElseIf ContoStampa(Iteratore).NoIva = 2 Then
                  RispostaScontrino = RispostaScontrino & "14M"
                  WriteSarema(RispostaScontrino)
                  ControllaSarema(Tipo, False)
               ElseIf ContoStampa(Iteratore).NoIva = 1 Then
                  RispostaScontrino = "13M"
                  WriteSarema(RispostaScontrino)
                  ControllaSarema(Tipo, False)
               End If

            Case 2
               FineSconto = False
               ' A comment line is sent as a leading space plus at most CRep characters of the
               ' cleaned description, followed by @. PulisciSarema is not applied here.
               RispostaScontrino = Chr(34) & " " & Left(DescrizionePulita, CRep) & Chr(34) & "@"


               WriteSarema(RispostaScontrino)
               ControllaSarema(Tipo, False)

            Case 3
               ' Marks that the following adjustments apply to the subtotal. Later Tipo 4, 5 and 6
               ' rows get an = prefix and use H4M or H8M instead of H3M or H7M. The mark is
               ' cleared by a Tipo 1, 2 or -1 row, or by a -2 row outside ResoRT.
               FineSconto = True

            Case 4

               If FineSconto = True Then
                  ' The sign of Importo is ignored: -1.5 gives 150H3M, or =150H4M after a Tipo 3
                  ' row. Tipo 4 and Tipo 5 produce the same commands.
                  RispostaScontrino = "=" & Format(Math.Abs(ContoStampa(Iteratore).Importo) * 100, "0") & "H4M"
               Else
                  RispostaScontrino = Format(Math.Abs(ContoStampa(Iteratore).Importo) * 100, "0") & "H3M"
               End If

               WriteSarema(RispostaScontrino)
               ControllaSarema(Tipo, False)

            Case 5

               If FineSconto = True Then
                  RispostaScontrino = "=" & Format(Math.Abs(ContoStampa(Iteratore).Importo) * 100, "0") & "H4M"
               Else
                  RispostaScontrino = Format(Math.Abs(ContoStampa(Iteratore).Importo) * 100, "0") & "H3M"
               End If

               WriteSarema(RispostaScontrino)
               ControllaSarema(Tipo, False)

            Case 6

               ' The same rule applies with the 7M and 8M suffixes: 2 gives 200H7M, or =200H8M
               ' after a Tipo 3 row.
               If FineSconto = True Then
                  RispostaScontrino = "=" & Format(Math.Abs(ContoStampa(Iteratore).Importo) * 100, "0") & "H8M"
               Else
                  RispostaScontrino = Format(Math.Abs(ContoStampa(Iteratore).Importo) * 100, "0") & "H7M"
               End If

               WriteSarema(RispostaScontrino)
               ControllaSarema(Tipo, False)

            Case 7

            Case 9

            Case -1
               FineSconto = False

               DescrizionePulita = UCase(DescrizionePulita)

               ' A Descrizione of exactly 16 characters is printed under the COD FISCALE banner
               ' without indent. Any other length gets the PARTITA IVA banner with a three-space
               ' indent. Both print the raw Descrizione, not the cleaned text.
               If Len(ContoStampa(Iteratore).Descrizione) <> 16 Then

                  RispostaScontrino = Chr(34) & "** PARTITA IVA **" & Chr(34) & "@"
                  WriteSarema(RispostaScontrino)
                  ControllaSarema(Tipo, False)
                  RispostaScontrino = Chr(34) & "   " & ContoStampa(Iteratore).Descrizione & Chr(34) & "@"
                  WriteSarema(RispostaScontrino)
                  ControllaSarema(Tipo, False)
                  RispostaScontrino = Chr(34) & "*****************" & Chr(34) & "@"
                  WriteSarema(RispostaScontrino)
                  ControllaSarema(Tipo, False)

               ElseIf Len(ContoStampa(Iteratore).Descrizione) = 16 Then

                  RispostaScontrino = Chr(34) & "** COD FISCALE **" & Chr(34) & "@"
                  WriteSarema(RispostaScontrino)
                  ControllaSarema(Tipo, False)
                  RispostaScontrino = Chr(34) & ContoStampa(Iteratore).Descrizione & Chr(34) & "@"
                  WriteSarema(RispostaScontrino)
                  ControllaSarema(Tipo, False)
                  RispostaScontrino = Chr(34) & "*****************" & Chr(34) & "@"
                  WriteSarema(RispostaScontrino)
                  ControllaSarema(Tipo, False)

               End If

            Case -2
               ' Under ResoRT, a -2 row sends only 1T, ignoring its amount and department. It also
               ' marks the appendix as done, so neither an appendix nor a second 1T follows the
               ' loop.
               If ECRDriver.ResoRT = True Then
                  WriteSarema("1T")
                  AppendiceStampata = True
                  RispostaScontrino = ""
                  Dim Tempo As Long = TimeGet()
                  While (Tempo + 800) Mod 86400000 > TimeGet
                     RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
                     If InStr(RispostaScontrino, "1F") > 0 Then
                        Exit While
                     End If
                  End While
                  ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & RispostaScontrino)
               Else
                  FineSconto = False

                  '*************************MODIFICA PER APPENDICE*******************************
                  'Fa obbligo all'ultimo elemento di tutto lo scontrino di avere nuovo num di riga
                  If Not AppendiceStampata Then
                     ' The appendix is handled only before the first -2 row. With Tipo 1 it is
                     ' printed here; with Tipo 2 only 40F is sent here, and the appendix itself
                     ' follows the loop.
                     If Tipo = 1 Then
                        StampaAppendiceXonXoff(Appendice, Barcode, Tipo)
                     ElseIf Tipo = 2 Then
                        ' AndAlso binds tighter than OrElse, so the test is a non-empty Appendice,
                        ' or a barcode of exactly 13 characters. A 12-character barcode with an
                        ' empty Appendice does not qualify.
                        If Appendice <> "" OrElse Barcode <> "" AndAlso Len(Barcode) = 13 Then
                           WriteSarema("40F")
                           ControllaSarema(Tipo, False)
                        End If
                     End If
                  End If
                  '************************FINE MODIFICA*****************************************


                  AppendiceStampata = True

                  ' Amounts above 0.005 are sent in hundredths before H, so 12.30 in RepartoCassa
                  ' 1 gives 1230H1T. Smaller amounts send the bare RepartoCassa and T, so 0.004
                  ' gives 1T.
                  If ContoStampa(Iteratore).Importo > 0.005 Then
                     WriteSarema(Format(ContoStampa(Iteratore).Importo * 100, "0") & "H" & _
                                 ContoStampa(Iteratore).RepartoCassa & "T")
                  Else
                     WriteSarema(ContoStampa(Iteratore).RepartoCassa & "T")
                  End If

                  RispostaScontrino = ""

                  Dim Tempo As Long = TimeGet()
                  While (Tempo + 800) Mod 86400000 > TimeGet
                     RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
                     If InStr(RispostaScontrino, "1F") > 0 Then
                        Exit While
                     End If
                  End While
                  ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & RispostaScontrino)

                  ' Tipo 3 adds a 300 ms pause after each payment row.
                  If Tipo = 3 Then
                     Aspetta(300)
                  End If

               End If
            Case -3
         End Select

      Next

      ' When no -2 row was processed, the appendix is handled here and the receipt is closed with
      ' 1T. The call then waits up to 1000 ms for 1F.
      If AppendiceStampata = False Then
         If Tipo = 1 Then
            StampaAppendiceXonXoff(Appendice, Barcode, Tipo)
         ElseIf Tipo = 2 Then
            If Appendice <> "" OrElse Barcode <> "" AndAlso Len(Barcode) = 13 Then
               WriteSarema("40F")
               ControllaSarema(Tipo, False)
            End If
         End If
         WriteSarema("1T")
         ControllaSarema(Tipo, False)

         Dim Tempo As Long = TimeGet()
         While (Tempo + 1000) Mod 86400000 > TimeGet
            RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
            If InStr(RispostaScontrino, "1F") > 0 Then
               Exit While
            End If
         End While
         ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & RispostaScontrino)

      End If

      ' For Tipo 2 the appendix is printed after the receipt has been closed, whether the close
      ' came from a -2 row or from the block above.
      If Tipo = 2 Then
         If Appendice <> "" OrElse Barcode <> "" AndAlso Len(Barcode) = 13 Then
            StampaAppendiceXonXoff(Appendice, Barcode, Tipo)
         End If
      End If


      ' RT registers are queried again so the result carries the identifiers of the receipt just
      ' printed.
      If Registratore.RT = 1 Then
         If Registratore.Tipo = ECRType.DTR_GO Then

            ControllaSarema(0, True)
            RispostaScontrino = ""
            Dim Tempo As Long = TimeGet()
            WriteSarema("2X")
            While (Tempo + 2000) Mod 86400000 > TimeGet
               RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
               If InStr(RispostaScontrino, "9H") > 0 And InStr(RispostaScontrino, "2X") > 0 Then
                  Exit While
               End If
            End While
            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & RispostaScontrino)
            If InStr(RispostaScontrino, "9H") > 0 And InStr(RispostaScontrino, "2X") > 0 Then
               ' These are the same offsets as in ComandoLiberoXonXoff, with the closure taken as
               ' the read value plus one.
               Ret.Matricola = Mid(RispostaScontrino, InStr(RispostaScontrino, "9H") + 2, 11)
               Ret.nDocumento = Mid(RispostaScontrino, InStr(RispostaScontrino, "9H") + 38, 4)
               Ret.Chiusura = Val(Mid(RispostaScontrino, InStr(RispostaScontrino, "9H") + 43, 4)) + 1
            End If

         ElseIf Registratore.RT = 1 AndAlso Registratore.Tipo = ECRType.TreiFast_Easy Then

            ' TreiFast_Easy fills only Matricola and Chiusura here, from #-fields 0 and 4.
            ' nDocumento comes from the 89F reply that follows.
            RispostaScontrino = ""

            Dim Tempo As Long = TimeGet()
            ControllaSarema(0, True)
            WriteSarema("88F")
            While (Tempo + 2000) Mod 86400000 > TimeGet
               RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
               If InStr(RispostaScontrino, "3C") > 0 Then
                  If InStr(RispostaScontrino, "PF") > 0 OrElse _
                     InStr(RispostaScontrino, "IS") > 0 OrElse _
                     InStr(RispostaScontrino, "SA") > 0 OrElse _
                     InStr(RispostaScontrino, "AM") > 0 Then
                     Exit While
                  End If
               End If
            End While

            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & RispostaScontrino)

            If InStr(RispostaScontrino, "3C") > 0 Then
               If InStr(RispostaScontrino, "PF") > 0 OrElse _
                  InStr(RispostaScontrino, "IS") > 0 OrElse _
                  InStr(RispostaScontrino, "SA") > 0 OrElse _
                  InStr(RispostaScontrino, "AM") > 0 Then
                  Dim RisposteRitornoS As String()
                  RisposteRitornoS = RispostaScontrino.Replace(Chr(6), "").Split("#")
                  Ret.Matricola = RisposteRitornoS(0)
                  Ret.Chiusura = RisposteRitornoS(4)
               End If
            End If
         End If
      End If

      ' 89F is sent for every register type. nDocumento and FaseScontrino are set only when the
      ' reply carries 3C and one of the markers.
      RispostaScontrino = ""
      Dim Tempo1 As Long = TimeGet()
      WriteSarema("89F")
      While (Tempo1 + 2000) Mod 86400000 > TimeGet
         RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
         If InStr(RispostaScontrino, "3C") > 0 AndAlso (InStr(RispostaScontrino, "PF") > 0 OrElse InStr(RispostaScontrino, "SA") > 0 OrElse InStr(RispostaScontrino, "AM") > 0) Then
            Exit While
         End If
      End While

      ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & RispostaScontrino)
      If InStr(RispostaScontrino, "3C") > 0 Then
         If InStr(RispostaScontrino, "PF") > 0 OrElse InStr(RispostaScontrino, "IS") > 0 OrElse InStr(RispostaScontrino, "SA") > 0 OrElse InStr(RispostaScontrino, "AM") > 0 Then
            Dim RisposteRitornoS As String()
            RisposteRitornoS = RispostaScontrino.Replace(Chr(6), "").Split("")
            ' Characters 4 to 9 of the fourth field overwrite any nDocumento read from 2X.
            Ret.nDocumento = Mid(RisposteRitornoS(3), 4, 6)
            If Mid(RisposteRitornoS(3), 2, 1) = "C" Then
               Ret.FaseScontrino = 0
            Else
               Ret.FaseScontrino = 1
            End If
         End If
      End If

      Ret.Esito = ECRErrors.EsitoOK

Fine:
      On Error Resume Next
      If Registratore.Connessione = ConnectionType.Seriale Then
         Comm.Close()
      Else
         LanECR.Disconnect(True)
         LanECR.Close()
      End If
      Connected = False

      On Error GoTo 0
      ' On any failure the identifiers are cleared, so a failed result carries no values from a
      ' partly processed receipt.
      If Ret.Esito <> ECRErrors.EsitoOK Then
         Ret.Matricola = ""
         Ret.Chiusura = ""
         Ret.nDocumento = ""
      End If

      ' Every call is summarised in the log after cleanup, failures included.
      ScriviLOG(Now & vbCrLf & _
                "Esito: " & GetEnumDescription(CType(Ret.Esito, ECRErrors)) & vbCrLf & _
                "Matricola: " & Ret.Matricola & vbCrLf & _
                "Chiusura: " & Ret.Chiusura & vbCrLf & _
                "Scontrino: " & Ret.nDocumento & vbCrLf & _
                vbCrLf)
      Return Ret
   End Function

   ''' <summary>
   ''' Prints the appendix lines and any barcode on a link that the caller has already opened. It
   ''' opens and closes nothing itself, so it must run inside a device function after Registratore
   ''' is set.
   ''' </summary>
   Public Sub StampaAppendiceXonXoff(ByVal Appendice As String, _
                                     ByVal Barcode As String, _
                            ByVal Tipo As Short)
      'questo serve xchè c'è una bug nella funzione che attende il ritorno dal registratore
      Dim TempoAttesaSave As Integer = AttesaScontrino
      ' Zeroing the pause lets each appendix line pass through ControllaSarema without the
      ' TreiFast_Easy delay. The saved value is put back at the end.
      AttesaScontrino = 0

      ' AndAlso binds tighter than OrElse, so lines are printed when Appendice is not empty, or
      ' when a barcode is given with Tipo 2.
      If Appendice <> "" OrElse Barcode <> "" AndAlso Tipo = 2 Then
         Dim Righe As String()
         Dim CodiciAppendice As String
         ' Lines are split only on CR LF pairs, so a lone LF stays inside its line.
         Righe = Split(Appendice, vbCrLf)
         Dim i As Short = 0
         If Tipo = 1 Then

            '###############   ESCO DA SCONTRINO E STAMPO APPENDICE   ######################

            If Registratore.Tipo = ECRType.DTR_GO Then

               For Each Riga As String In Righe
                  CodiciAppendice = Chr(34) & " " & Riga & Chr(34) & "@42F"
                  WriteSarema(CodiciAppendice)
                  ControllaSarema(Tipo, False)
                  i += 1
                  ' Tipo 1 prints at most 20 lines; Tipo 2 and Tipo 3 have no limit.
                  If i = 20 Then Exit For
               Next

            Else

               For Each Riga As String In Righe
                  CodiciAppendice = Chr(34) & " " & Riga & Chr(34) & "40F"

                  WriteSarema(CodiciAppendice)
                  ControllaSarema(Tipo, False)
                  i += 1
                  If i = 20 Then Exit For
               Next

            End If


         ElseIf Tipo = 2 Then

            If Registratore.Tipo = ECRType.DTR_GO Then
               For Each Riga As String In Righe
                  CodiciAppendice = Chr(34) & " " & Riga & Chr(34) & "@42F"
                  WriteSarema(CodiciAppendice)
                  ControllaSarema(Tipo, False)
                  i += 1
               Next
            Else

               ' On registers other than DTR_GO, Tipo 2 wraps the lines and the barcode between
               ' 41F and 42F.
               WriteSarema("41F")
               ControllaSarema(Tipo, False)
               For Each Riga As String In Righe
                  CodiciAppendice = Chr(34) & " " & Riga & Chr(34) & "@"
                  WriteSarema(CodiciAppendice)
                  ControllaSarema(Tipo, False)
                  i += 1
               Next

               ' A numeric barcode of 12 or 13 characters goes out as 2B. Every other value,
               ' including an 8-digit one, goes out as 3B.
               If IsNumeric(Barcode) And (Len(Barcode) = 13 OrElse Len(Barcode) = 12) Then

                  WriteSarema(Chr(34) & Barcode & Chr(34) & "2B")
                  ControllaSarema(Tipo, False)

               Else

                  WriteSarema(Chr(34) & Barcode & Chr(34) & "3B")
                  ControllaSarema(Tipo, False)

               End If

               WriteSarema("42F")

               ControllaSarema(Tipo, False)

            End If
         ElseIf Tipo = 3 Then
            ' Tipo 3 frames the lines with @41F before and after, and each line ends in 41@.
            WriteSarema("@41F")

            ControllaSarema(Tipo, False)
            For Each Riga As String In Righe
               CodiciAppendice = Chr(34) & " " & Riga & Chr(34) & "41@"
               WriteSarema(CodiciAppendice)
               ControllaSarema(Tipo, False)
               i += 1
            Next

            WriteSarema("@41F")

         End If
      End If

      ' On DTR_GO a barcode is printed for any Tipo, even when the appendix test above failed.
      ' Seven or eight characters go out as 2Z and 12 or 13 as 1Z; other lengths are not printed.
      If Registratore.Tipo = ECRType.DTR_GO Then
         If Barcode <> "" Then
            If Len(Barcode) = 8 OrElse Len(Barcode) = 7 Then
               WriteSarema(Chr(34) & Barcode & Chr(34) & "2Z")
               ControllaSarema(Tipo, False)
            ElseIf Len(Barcode) = 13 OrElse Len(Barcode) = 12 Then
               WriteSarema(Chr(34) & Barcode & Chr(34) & "1Z")
               ControllaSarema(Tipo, False)
            End If
         End If
      End If

      AttesaScontrino = TempoAttesaSave
   End Sub

   ''' <summary>
   ''' Prints free text as a non-fiscal document over a fresh link. On DTR_GO it first checks and
   ''' clears the register state. It then sends j, one command per line, an optional barcode, and J.
   ''' </summary>
   Public Function StampaSuECRXonXoff(ByRef Registratoreset As ECRStructure, _
                                 ByVal StringaNF As String, _
                                 ByVal Tipo As Short, _
                                 ByVal Colonne As Short, _
                                 ByVal Fattura As Boolean, _
                                 ByVal NumeroFattura As Long, _
                                 ByVal TipoFattura As Integer, _
                                 ByVal ImportoDocumento As Double, _
                                 ByVal ScriviProgressivo As Boolean, _
                                 ByVal Barcode As String) As ErroriECRStru

      Dim SupSTR As Integer
      Dim NumeroErrore As Short

      Dim RispostaScontrino As String

      Registratore = Registratoreset

      Dim Ret As New ErroriECRStru
      Dim StringheStampa() As String
      Dim Intestazione As String
      Dim ArrivoRiga As String

      Dim Tentativi As Short = 0


      ' More than 48 columns falls back to 32, so 60 becomes 32, while 48 or fewer is kept.
      If Colonne > 48 Then Colonne = 32
      ' Line feeds are dropped and the text is uppercased; carriage returns later split it into
      ' lines.
      Intestazione = UCase(Replace(StringaNF, Chr(10), ""))

      ' Text that is empty apart from CR and LF ends the call before any port is touched, and the
      ' function returns its default value.
      If Trim(Replace(Intestazione, Chr(13), "")) = "" Then
         Exit Function
      End If

      On Error Resume Next

      ' On the serial path error trapping stays on for the whole print, so a failing write is
      ' skipped. The socket path turns trapping off after connecting.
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
            NumeroErrore = Err.Number
            If NumeroErrore <> 0 Then
               Select Case NumeroErrore
                  Case 5
                     Ret.Esito = ECRErrors.PortaGiaAperta
                  Case 57
                     Ret.Esito = ECRErrors.PortaNONValida
                  Case Else
                     ' Here every code other than 5 becomes PortaNONValida, unlike EsitoApertura,
                     ' which maps it to StampanteInErrore.
                     Ret.Esito = ECRErrors.PortaNONValida
               End Select
               ' A failed Open skips past the closing code, since nothing was opened.
               GoTo FineSeriale
            End If
         End With
      Else

         ' No ping and no retry counter on ping here. After five failed connects, or with an empty
         ' IPAddress, the call ends with ECRNONinRete.
         While (True)
            If Registratore.IPAddress <> "" Then
               Connected = False

               LanECR = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

               LanECR.ReceiveTimeout = 1000
               Dim InizioCollegamento As Long = TimeGet()
               ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Inizio collegamento")
               LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)

               While (InizioCollegamento + 4000) Mod 86400000 > TimeGet
                  Application.DoEvents()
                  If LanECR.Connected Then
                     Connected = True
                     ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Collegamento effettuato")
                     Exit While
                  End If
               End While

               If Connected = False Then
                  If Tentativi < 4 Then
                     LanECR.Disconnect(True)
                     LanECR.Close()
                     Aspetta(2000)
                     Tentativi += 1
                     Continue While
                  Else
                     Exit While
                  End If
               End If
               On Error GoTo 0
               GoTo Collegato
            Else
               GoTo SenzaIndirizzo
            End If
         End While
         Ret.Esito = ECRErrors.ECRNONinRete
         GoTo Fine

SenzaIndirizzo:
         Ret.Esito = ECRErrors.ECRNONinRete
         GoTo Fine
Collegato:
      End If


      If Registratore.Tipo = ECRType.DTR_GO Then

         ControllaSarema(0, True)
         Dim Tempo As Long
         RispostaScontrino = ""
         Tempo = TimeGet()
         WriteSarema("2X")
         While (Tempo + 2000) Mod 86400000 > TimeGet
            RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
            If InStr(RispostaScontrino, "9H") > 0 And InStr(RispostaScontrino, "2X") > 0 Then
               Exit While
            End If
         End While

         If InStr(RispostaScontrino, "9H") > 0 And InStr(RispostaScontrino, "2X") > 0 Then

            If Mid(RispostaScontrino, InStr(RispostaScontrino, "9H") + 24, 1) <> "0" Then
               Ret.Esito = ECRErrors.StampanteInErrore
               GoTo Fine
            End If

            ' Unlike ScontrinoXonXoff, a non-zero code here is always StampanteInErrore; 052 is
            ' not told apart.
            If Mid(RispostaScontrino, InStr(RispostaScontrino, "9H") + 20, 3) <> "000" Then
               Ret.Esito = ECRErrors.StampanteInErrore
               GoTo Fine
            End If

            ' As in ScontrinoXonXoff, a non-zero character at offset 14 leads to the ? query, and
            ' to k unless the sixth part is 2.
            If Mid(RispostaScontrino, InStr(RispostaScontrino, "9H") + 14, 1) <> "0" Then
               ControllaSarema(0, True)
               RispostaScontrino = ""
               Tempo = TimeGet()
               WriteSarema("?")
               While (Tempo + 2000) Mod 86400000 > TimeGet
                  RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
                  If InStr(RispostaScontrino, "[") > 0 And InStr(RispostaScontrino, "]") > 0 Then
                     Exit While
                  End If
               End While
               ' The split runs without checking for the brackets first. A reply with fewer than
               ' six space-separated parts makes stato(5) raise an error.
               Dim stato() As String = Split(RispostaScontrino, " ")
               If Val(stato(5)) <> 2 Then
                  WriteSarema("k")
                  ControllaSarema(Tipo, False)
               Else
                  Ret.Esito = ECRErrors.StampanteInErrore
                  GoTo Fine
               End If
            End If


            If Mid(RispostaScontrino, InStr(RispostaScontrino, "9H") + 16, 1) <> "0" Then
               WriteSarema("J")
               ControllaSarema(Tipo, False)
            End If

         End If
      End If

      ' Splitting on CR keeps a trailing empty element, so AB followed by CR prints AB and then an
      ' empty line.
      StringheStampa = Split(Intestazione, Chr(13))

      WriteSarema("j")
      ControllaSarema(Tipo, False)

      For Each ArrivoRiga In StringheStampa
         ' Each line is limited to Colonne characters by MyLeft and sent quoted, followed by @.
         WriteSarema(Chr(34) & FunzioniMod.MyLeft(ArrivoRiga, Colonne) & Chr(34) & "@")
         ControllaSarema(Tipo, False)
      Next

      ' STAMPA DEL CODICE A BARRE

      If Barcode <> "" Then
         ' On DTR_GO a non-numeric barcode longer than 13 characters goes out as 4Z, 7 or 8
         ' characters as 2Z, and 12 or 13 as 1Z. A numeric barcode longer than 13 goes out as 2B.
         If Registratore.Tipo = ECRType.DTR_GO Then

            If Len(Barcode) > 13 AndAlso Not IsNumeric(Barcode) Then
               WriteSarema(Chr(34) & Barcode & Chr(34) & "4Z")
               ControllaSarema(Tipo, False)
            ElseIf Len(Barcode) = 8 OrElse Len(Barcode) = 7 Then
               WriteSarema(Chr(34) & Barcode & Chr(34) & "2Z")
               ControllaSarema(Tipo, False)
            ElseIf Len(Barcode) = 13 OrElse Len(Barcode) = 12 Then
               WriteSarema(Chr(34) & Barcode & Chr(34) & "1Z")
               ControllaSarema(Tipo, False)
            ElseIf Len(Barcode) > 13 Then
               WriteSarema(Chr(34) & Barcode & Chr(34) & "2B")
               ControllaSarema(Tipo, False)
            End If

         Else
            ' On other registers, Tipo 0 follows the 2Z and 1Z length rules. Any other Tipo prints
            ' only a barcode of exactly 13 characters, as 2B.
            If Tipo = 0 Then
               If Len(Barcode) = 8 OrElse Len(Barcode) = 7 Then
                  WriteSarema(Chr(34) & Barcode & Chr(34) & "2Z")
                  ControllaSarema(Tipo, False)
               ElseIf Len(Barcode) = 13 OrElse Len(Barcode) = 12 Then
                  WriteSarema(Chr(34) & Barcode & Chr(34) & "1Z")
                  ControllaSarema(Tipo, False)
               End If
            Else
               If Len(Barcode) = 13 Then
                  WriteSarema(Chr(34) & Barcode & Chr(34) & "2B")
                  ControllaSarema(Tipo, False)
               End If
            End If

         End If
      End If

      ' J closes the document that j opened.
      WriteSarema("J")
      ControllaSarema(Tipo, False)

      Ret.Esito = ECRErrors.EsitoOK

Fine:
      On Error Resume Next
      If Registratore.Connessione = ConnectionType.Seriale Then
         Comm.Close()
      Else
         LanECR.Disconnect(True)
         LanECR.Close()
      End If
      Connected = False
      On Error GoTo 0

FineSeriale:
      StringaNF = ""
      Aspetta(SupSTR * 20)

      Return Ret
   End Function

   ''' <summary>
   ''' Requests a printout for a date range in one command. Unlike the receipt functions, it reuses
   ''' a link that is already open. It tries a socket connect once, with a 4000 ms wait and no ping,
   ''' and closes the link at the end only if it opened it.
   ''' </summary>
   Public Function StampaMemoriaFiscaleXonXoff(ByRef RegistratoreSet As ECRStructure, ByVal Tipo As Short, _
                                 ByVal DataDal As Date, ByVal DataAl As Date) As ErroriECRStru
      Dim Ret As New ErroriECRStru
      Dim CodiciStampa As String
      Dim PortaAperta As Boolean


      Registratore = RegistratoreSet

      On Error Resume Next

      If Registratore.Connessione = ConnectionType.Seriale Then
         ' PortaAperta records whether the link was open on entry, and it decides whether cleanup
         ' closes the link.
         PortaAperta = Comm.IsOpen

         If PortaAperta = False Then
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
                  Ret.Esito = EsitoApertura(Err.Number)
                  GoTo Fine
               End If
            End With
         End If
      Else
         ' On the socket path, Connected stands for an open link.
         PortaAperta = Connected

         If PortaAperta = False Then
            If Registratore.IPAddress <> "" Then
               Connected = False

               LanECR = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

               LanECR.ReceiveTimeout = 1000
               Dim InizioCollegamento As Long = TimeGet()
               LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)

               While (InizioCollegamento + 4000) Mod 86400000 > TimeGet
                  Application.DoEvents()
                  If LanECR.Connected Then
                     Connected = True
                     Exit While
                  End If
               End While

               If Connected = False Then
                  Ret.Esito = ECRErrors.ECRNONinRete
                  GoTo Fine
               End If
            Else
               Ret.Esito = ECRErrors.ECRNONinRete
               GoTo Fine
            End If
         End If
      End If

      If Tipo = 1 Then
         ' Tipo 1 packs both dates year first, as yyMMdd, and appends 16F. Any other Tipo packs
         ' them day first, as ddMMyy, and appends 2w.
         CodiciStampa = Chr(34) & Format(DataDal, "yyMMdd") & Format(DataAl, "yyMMdd") & Chr(34) & "16F"
      Else
         CodiciStampa = Chr(34) & Format(DataDal, "ddMMyy") & Format(DataAl, "ddMMyy") & Chr(34) & "2w"
      End If

      WriteSarema(CodiciStampa)
      ControllaSarema(Tipo, False)

      Ret.Esito = ECRErrors.EsitoOK

Fine:
      ' A link found open on entry is left open for its owner.
      If PortaAperta = False Then
         If Registratore.Connessione = ConnectionType.Seriale Then
            Comm.Close()
         Else
            LanECR.Disconnect(True)
            LanECR.Close()
         End If
         Connected = False
      End If

      On Error GoTo 0
      Return Ret
   End Function

   ''' <summary>
   ''' Uses the same connection handling as StampaMemoriaFiscaleXonXoff, sending 14F for Tipo 1 and
   ''' 5w otherwise.
   ''' </summary>
   Public Function StampaGiornaleDiFondoXonXoff(ByRef RegistratoreSet As ECRStructure, ByVal Tipo As Short, _
                                 ByVal DataDal As Date, ByVal DataAl As Date) As ErroriECRStru
      Dim Ret As New ErroriECRStru
      Dim CodiciStampa As String
      Dim PortaAperta As Boolean

      Registratore = RegistratoreSet


      On Error Resume Next

      If Registratore.Connessione = ConnectionType.Seriale Then
         PortaAperta = Comm.IsOpen

         If PortaAperta = False Then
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
                  Ret.Esito = EsitoApertura(Err.Number)
                  GoTo Fine
               End If
            End With
         End If
      Else
         PortaAperta = Connected

         If PortaAperta = False Then
            If Registratore.IPAddress <> "" Then
               Connected = False

               LanECR = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

               LanECR.ReceiveTimeout = 1000
               Dim InizioCollegamento As Long = TimeGet()
               LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)

               While (InizioCollegamento + 4000) Mod 86400000 > TimeGet
                  Application.DoEvents()
                  If LanECR.Connected Then
                     Connected = True
                     Exit While
                  End If
               End While

               If Connected = False Then
                  Ret.Esito = ECRErrors.ECRNONinRete
                  GoTo Fine
               End If
            Else
               Ret.Esito = ECRErrors.ECRNONinRete
               GoTo Fine
            End If
         End If
      End If

      If Tipo = 1 Then
         CodiciStampa = Chr(34) & Format(DataDal, "yyMMdd") & Format(DataAl, "yyMMdd") & Chr(34) & "14F"
      Else
         CodiciStampa = Chr(34) & Format(DataDal, "ddMMyy") & Format(DataAl, "ddMMyy") & Chr(34) & "5w"
      End If

      WriteSarema(CodiciStampa)
      ControllaSarema(Tipo, False)

      Ret.Esito = ECRErrors.EsitoOK

Fine:
      If PortaAperta = False Then
         If Registratore.Connessione = ConnectionType.Seriale Then
            Comm.Close()
         Else
            LanECR.Disconnect(True)
            LanECR.Close()
         End If
         Connected = False
      End If

      On Error GoTo 0
      Return Ret
   End Function

   ''' <summary>
   ''' Sends the closing command chosen by Tipo over an existing or newly opened link, waiting up to
   ''' 2000 ms for a socket connect. Tipo 0 sends z1F on TreiFast_Easy and 1F elsewhere. Tipo 1
   ''' sends z2F, and any other Tipo sends z1F followed by c.
   ''' </summary>
   Public Function ChiusuraFiscaleXonXoff(ByRef Registratoreset As ECRStructure, ByVal Tipo As Short) As ErroriECRStru
      Dim Ret As New ErroriECRStru
      Dim PortaAperta As Boolean
      Dim PF As String

      Registratore = Registratoreset

      On Error Resume Next

      If Registratore.Connessione = ConnectionType.Seriale Then
         With Comm
            PortaAperta = Comm.IsOpen

            If PortaAperta = False Then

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
                  Ret.Esito = EsitoApertura(Err.Number)
                  GoTo Fine
               End If
            End If
         End With
      Else
         PortaAperta = Connected

         If PortaAperta = False Then
            If Registratore.IPAddress <> "" Then
               Connected = False

               LanECR = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

               LanECR.ReceiveTimeout = 1000
               Dim InizioCollegamento As Long = TimeGet()
               ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Inizio collegamento")
               LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)

               While (InizioCollegamento + 2000) Mod 86400000 > TimeGet
                  Application.DoEvents()
                  If LanECR.Connected Then
                     Connected = True
                     ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Collegamento effettuato")
                     Exit While
                  End If
               End While

               If Connected = False Then
                  Ret.Esito = ECRErrors.ECRNONinRete
                  GoTo Fine
               End If
            Else
               Ret.Esito = ECRErrors.ECRNONinRete
               GoTo Fine
            End If
         End If
      End If

      Select Case Tipo
         Case 0
            If Registratore.Tipo = ECRType.TreiFast_Easy Then
               WriteSarema("z1F")
            Else
               WriteSarema("1F")
            End If
            ControllaSarema(Tipo, False)
            ' Only TreiFast_Easy replies are read, for up to 800 ms until 1F appears. They are
            ' logged and do not affect Esito.
            If Registratore.Tipo = ECRType.TreiFast_Easy Then
               PF = ""
               Dim tempo As Long = TimeGet()

               While (tempo + 800) Mod 86400000 > TimeGet
                  PF = PF & ControllaSarema(0, True)
                  If InStr(PF, "1F") > 0 Then
                     Exit While
                  End If
               End While
               ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & PF)
            End If


         Case 1
            WriteSarema("z2F")
            ControllaSarema(Tipo, False)
            If Registratore.Tipo = ECRType.TreiFast_Easy Then
               PF = ""
               Dim tempo As Long = TimeGet()
               While (tempo + 800) Mod 86400000 > TimeGet
                  PF = PF & ControllaSarema(0, True)
                  ' After z2F the wait ends on 2F instead of 1F.
                  If InStr(PF, "2F") > 0 Then
                     Exit While
                  End If
               End While
               ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & PF)
            End If

         Case Else
            WriteSarema("z1F")
            ControllaSarema(Tipo, False)
            If Registratore.Tipo = ECRType.TreiFast_Easy Then
               PF = ""
               Dim tempo As Long = TimeGet()
               While (tempo + 800) Mod 86400000 > TimeGet
                  PF = PF & ControllaSarema(0, True)
                  If InStr(PF, "1F") > 0 Then
                     Exit While
                  End If
               End While
               ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & PF)
            End If
            ' c follows the closing command only for Tipo values other than 0 and 1.
            WriteSarema("c")
            ControllaSarema(Tipo, False)
      End Select

      Ret.Esito = ECRErrors.EsitoOK

Fine:
      If PortaAperta = False Then
         If Registratore.Connessione = ConnectionType.Seriale Then
            Comm.Close()
         Else
            LanECR.Disconnect(True)
            LanECR.Close()
         End If
         Connected = False
      End If

      On Error GoTo 0
      Return Ret
   End Function

   ''' <summary>
   ''' Works like ChiusuraFiscaleXonXoff but sends the reading commands. Tipo 0 sends 1f in
   ''' lowercase; any other Tipo sends x1F and then c. TreiFast_Easy replies are read and logged
   ''' only.
   ''' </summary>
   Public Function LetturaFiscaleXonXoff(ByRef Registratoreset As ECRStructure, ByVal Tipo As Short) As ErroriECRStru
      Dim Ret As New ErroriECRStru
      Dim PortaAperta As Boolean
      Dim PF As String

      Registratore = Registratoreset

      On Error Resume Next

      If Registratore.Connessione = ConnectionType.Seriale Then
         PortaAperta = Comm.IsOpen

         If PortaAperta = False Then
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
                  Ret.Esito = EsitoApertura(Err.Number)
                  GoTo Fine
               End If
            End With
         End If
      Else
         PortaAperta = Connected
         If PortaAperta = False Then
            If Registratore.IPAddress <> "" Then
               Connected = False

               LanECR = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

               LanECR.ReceiveTimeout = 1000
               Dim InizioCollegamento As Long = TimeGet()
               ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Inizio collegamento")
               LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)

               While (InizioCollegamento + 2000) Mod 86400000 > TimeGet
                  Application.DoEvents()
                  If LanECR.Connected Then
                     Connected = True
                     ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Collegamento Effettuato")
                     Exit While
                  End If
               End While

               If Connected = False Then
                  Ret.Esito = ECRErrors.ECRNONinRete
                  GoTo Fine
               End If
            Else
               Ret.Esito = ECRErrors.ECRNONinRete
               GoTo Fine
            End If
         End If
      End If

      Select Case Tipo
         Case 0
            WriteSarema("1f")

            ControllaSarema(Tipo, False)
            If Registratore.Tipo = ECRType.TreiFast_Easy Then
               PF = ""
               Dim tempo As Long = TimeGet()
               While (tempo + 800) Mod 86400000 > TimeGet
                  PF = PF & ControllaSarema(0, True)
                  If InStr(PF, "1F") > 0 Then
                     Exit While
                  End If
               End While
               ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & PF)
            End If

         Case Else
            WriteSarema("x1F")
            ControllaSarema(Tipo, False)
            If Registratore.Tipo = ECRType.TreiFast_Easy Then
               PF = ""
               Dim tempo As Long = TimeGet()
               While (tempo + 800) Mod 86400000 > TimeGet
                  PF = PF & ControllaSarema(0, True)
                  If InStr(PF, "1F") > 0 Then
                     Exit While
                  End If
               End While
               ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & PF)
            End If

            WriteSarema("c")
            ControllaSarema(Tipo, False)
      End Select

      Ret.Esito = ECRErrors.EsitoOK

Fine:
      If PortaAperta = False Then
         If Registratore.Connessione = ConnectionType.Seriale Then
            Comm.Close()
         Else
            LanECR.Disconnect(True)
            LanECR.Close()
         End If
         Connected = False
      End If

      On Error GoTo 0
      Return Ret
   End Function

   ''' <summary>
   ''' Sends its command only when Tipo is 2. Every other Tipo sends nothing but still reports
   ''' EsitoOK.
   ''' </summary>
   Public Function RistampaUltimoScontrinoXonXoff(ByRef Registratoreset As ECRStructure, ByVal Tipo As Short) As ErroriECRStru
      Dim Ret As New ErroriECRStru
      Dim PortaAperta As Boolean

      Registratore = Registratoreset

      On Error Resume Next

      If Registratore.Connessione = ConnectionType.Seriale Then
         PortaAperta = Comm.IsOpen

         If PortaAperta = False Then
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
                  Ret.Esito = EsitoApertura(Err.Number)
                  GoTo Fine
               End If
            End With
         End If
      Else
         PortaAperta = Connected

         If PortaAperta = False Then
            If Registratore.IPAddress <> "" Then
               Connected = False

               LanECR = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

               LanECR.ReceiveTimeout = 1000
               Dim InizioCollegamento As Long = TimeGet()

               LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)

               While (InizioCollegamento + 2000) Mod 86400000 > TimeGet
                  Application.DoEvents()
                  If LanECR.Connected Then
                     Connected = True
                     Exit While
                  End If
               End While

               If Connected = False Then
                  Ret.Esito = ECRErrors.ECRNONinRete
                  GoTo Fine
               End If
            Else
               Ret.Esito = ECRErrors.ECRNONinRete
               GoTo Fine
            End If
         End If
      End If

      ' K, the quoted parameter and 202FK go out as one write, and no reply is read.
      If Tipo = 2 Then WriteSarema("K" & Chr(34) & "090170" & Chr(34) & "202FK")

      Ret.Esito = ECRErrors.EsitoOK

Fine:
      If PortaAperta = False Then
         If Registratore.Connessione = ConnectionType.Seriale Then
            Comm.Close()
         Else
            LanECR.Disconnect(True)
            LanECR.Close()
         End If
         Connected = False
      End If

      On Error GoTo 0
      Return Ret
   End Function

   ''' <summary>
   ''' Cancels a document on TreiFast_Easy. It reads the register's Matricola with 88F, then sends
   ''' the closure and number pair with 50F. If the first reply character is 0, it sends 52F;
   ''' otherwise the result stays NONEseguito.
   ''' </summary>
   Public Function AnnulloRT_Treifasy(ByRef Registratoreset As ECRStructure, _
                            ByVal MatricolaAnnullo As String, _
                            ByVal ChiusuraAnnullo As String, _
                                      ByVal ScontrinoAnnullo As String) As ErroriECRStru


      Dim Ret As New ErroriECRStru
      Dim PortaAperta As Boolean

      Registratore = Registratoreset

      ' The default result, kept when no step below succeeds.
      Ret.Esito = ECRErrors.NONEseguito
      Dim Tempo As Long = TimeGet()

      On Error Resume Next

      If Registratore.Connessione = ConnectionType.Seriale Then
         PortaAperta = Comm.IsOpen

         If PortaAperta = False Then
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
                  Ret.Esito = EsitoApertura(Err.Number)
                  GoTo Fine
               End If
            End With
         End If
      Else
         PortaAperta = Connected

         If PortaAperta = False Then
            If Registratore.IPAddress <> "" Then
               Connected = False

               LanECR = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

               LanECR.ReceiveTimeout = 1000
               Dim InizioCollegamento As Long = TimeGet()

               LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)

               While (InizioCollegamento + 2000) Mod 86400000 > TimeGet
                  Application.DoEvents()
                  If LanECR.Connected Then
                     Connected = True
                     Exit While
                  End If
               End While

               If Connected = False Then
                  Ret.Esito = ECRErrors.ECRNONinRete
                  GoTo Fine
               End If

            Else
               Ret.Esito = ECRErrors.ECRNONinRete
               GoTo Fine
            End If
         End If
      End If

      Dim RisultatoStampa As String
      ControllaSarema(0, True)

      RisultatoStampa = ""
      Tempo = TimeGet()

      ' K is written without a read of its own; the drain just before 88F consumes whatever it
      ' returned.
      WriteSarema("K")
      RisultatoStampa = ""
      Tempo = TimeGet()
      ControllaSarema(0, True)
      WriteSarema("88F")
      While (Tempo + 2000) Mod 86400000 > TimeGet
         RisultatoStampa = RisultatoStampa & ControllaSarema(0, True)
         If InStr(RisultatoStampa, "3C") > 0 Then
            If InStr(RisultatoStampa, "PF") > 0 OrElse InStr(RisultatoStampa, "IS") > 0 OrElse InStr(RisultatoStampa, "SA") > 0 OrElse InStr(RisultatoStampa, "AM") > 0 Then
               Exit While
            End If
         End If
      End While
      If InStr(RisultatoStampa, "3C") > 0 AndAlso (InStr(RisultatoStampa, "PF") > 0 OrElse InStr(RisultatoStampa, "IS") > 0 OrElse InStr(RisultatoStampa, "SA") > 0 OrElse InStr(RisultatoStampa, "AM") > 0) Then
         Dim RisposteRitornoS As String()
         RisposteRitornoS = RisultatoStampa.Replace(Chr(6), "").Split("#")
         Ret.Matricola = RisposteRitornoS(0)
         Ret.Chiusura = RisposteRitornoS(4)
      End If
      ' A missing Matricola means that 88F produced nothing usable, so nothing is cancelled.
      If Ret.Matricola <> "" Then
         ControllaSarema(0, True)
         RisultatoStampa = ""
         Tempo = TimeGet()
         WriteSarema(Chr(34) & _
                        MyRight("0000" & ChiusuraAnnullo, 4) & "-" & _
                        MyRight("0000" & ScontrinoAnnullo, 4) & _
                        Chr(34) & "50F")
         While (Tempo + 2000) Mod 86400000 > TimeGet
            RisultatoStampa = RisultatoStampa & ControllaSarema(0, True)
            If InStr(RisultatoStampa, "@@") > 0 Then
               Exit While
            End If
         End While
         If RisultatoStampa <> "" Then
            ' Only the first character left after removing Chr(6) is tested. A 0 proceeds to 52F,
            ' and anything else returns NONEseguito.
            Select Case RisultatoStampa.Replace(Chr(6), "").Substring(0, 1)

               Case "0"
                  ControllaSarema(0, True)
                  RisultatoStampa = ""
                  Tempo = TimeGet()
                  WriteSarema(Chr(34) & _
                                 MyRight("0000" & ChiusuraAnnullo, 4) & "-" & _
                                 MyRight("0000" & ScontrinoAnnullo, 4) & _
                                 Chr(34) & "52F")
                  While (Tempo + 2000) Mod 86400000 > TimeGet
                     RisultatoStampa = RisultatoStampa & ControllaSarema(0, True)
                     If InStr(RisultatoStampa, "3F") > 0 Then
                        Exit While
                     End If
                  End While
                  ' Any reply to 52F, whatever its text, copies the requested closure and number
                  ' into the result. EsitoOK is set even when that reply is empty.
                  If RisultatoStampa <> "" Then
                     Ret.Chiusura = ChiusuraAnnullo
                     Ret.nDocumento = ScontrinoAnnullo
                  End If
                  Ret.Esito = ECRErrors.EsitoOK
               Case Else
                  Ret.Esito = ECRErrors.NONEseguito
            End Select
         Else
            Ret.Esito = ECRErrors.NONEseguito
         End If
      Else
         Ret.Esito = ECRErrors.NONEseguito
      End If

Fine:
      ' Comm.Close is called here for both connection types, while the socket is closed only when
      ' Connected is True.
      If PortaAperta = False Then
         Comm.Close()
         If Connected = True Then
            LanECR.Disconnect(True)
            LanECR.Close()
            Connected = False
         End If
      End If
      On Error GoTo 0
      Return Ret
   End Function

   ''' <summary>
   ''' Cancels a document on DTR_GO by sending 105M with the closure, number and date. It does so
   ''' only when MatricolaAnnullo equals the Matricola in the 2X reply. Success is judged by reading
   ''' 2X again and comparing the document counters.
   ''' </summary>
   Public Function AnnulloRT_DTRGO(ByRef Registratoreset As ECRStructure, _
                            ByVal MatricolaAnnullo As String, _
                            ByVal ChiusuraAnnullo As String, _
                                   ByVal ScontrinoAnnullo As String, _
                                   ByVal DataAnnullo As Date) As ErroriECRStru


      Dim Ret As New ErroriECRStru
      Dim PortaAperta As Boolean

      Registratore = Registratoreset

      Ret.Esito = ECRErrors.NONEseguito
      Dim Tempo As Long = TimeGet()
      On Error Resume Next

      If Registratore.Connessione = ConnectionType.Seriale Then
         PortaAperta = Comm.IsOpen
         If PortaAperta = False Then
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
                  Ret.Esito = EsitoApertura(Err.Number)
                  GoTo Fine
               End If
            End With
         End If
      Else
         PortaAperta = Connected

         If PortaAperta = False Then
            If Registratore.IPAddress <> "" Then
               Connected = False

               LanECR = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

               LanECR.ReceiveTimeout = 1000
               Dim InizioCollegamento As Long = TimeGet()

               LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)

               While (InizioCollegamento + 2000) Mod 86400000 > TimeGet
                  Application.DoEvents()
                  If LanECR.Connected Then
                     Connected = True
                     Exit While
                  End If
               End While

               If Connected = False Then
                  Ret.Esito = ECRErrors.ECRNONinRete
                  GoTo Fine
               End If
            Else
               Ret.Esito = ECRErrors.ECRNONinRete
               GoTo Fine
            End If
         End If
      End If

      Dim RisultatoStampa As String
      Dim Registrato As Integer = 0
      ControllaSarema(0, True)
      RisultatoStampa = ""
      Tempo = TimeGet()
      WriteSarema("2X")

      While (Tempo + 2000) Mod 86400000 > TimeGet
         RisultatoStampa = RisultatoStampa & ControllaSarema(0, True)
         If InStr(RisultatoStampa, "9H") > 0 And InStr(RisultatoStampa, "2X") > 0 Then
            Exit While
         End If
      End While

      If InStr(RisultatoStampa, "9H") > 0 And InStr(RisultatoStampa, "2X") > 0 Then

         ' The comparison is exact on the 11 characters after 9H, so any difference, including
         ' padding, leaves NONEseguito.
         If MatricolaAnnullo = Mid(RisultatoStampa, InStr(RisultatoStampa, "9H") + 2, 11) Then
            ' The four characters at offset 38 are converted to an integer, so 0041 becomes 41.
            Registrato = Mid(RisultatoStampa, InStr(RisultatoStampa, "9H") + 38, 4)

            Tempo = TimeGet()
            WriteSarema(Chr(34) & _
                             MyRight("0000" & ChiusuraAnnullo, 4) & "-" & _
                             MyRight("0000" & ScontrinoAnnullo, 4) & "-" & Format(DataAnnullo, "ddMMyyyy") & _
                             Chr(34) & "105M")

            ' The reply to 105M is read and dropped here, before 2X is sent again.
            ControllaSarema(0, True)
            RisultatoStampa = ""
            Tempo = TimeGet()
            WriteSarema("2X")
            While (Tempo + 2000) Mod 86400000 > TimeGet
               RisultatoStampa = RisultatoStampa & ControllaSarema(0, True)
               If InStr(RisultatoStampa, "9H") > 0 And InStr(RisultatoStampa, "2X") > 0 Then
                  Exit While
               End If
            End While

            If InStr(RisultatoStampa, "9H") > 0 And InStr(RisultatoStampa, "2X") > 0 Then
               ' The cancel counts as done only if the counter has grown. 41 before and 0042 after
               ' gives EsitoOK, while an unchanged 0041 leaves NONEseguito.
               If Registrato < Val(Mid(RisultatoStampa, InStr(RisultatoStampa, "9H") + 38, 4)) Then
                  Ret.Esito = ECRErrors.EsitoOK
               End If
            End If
         End If
      End If

Fine:
      If PortaAperta = False Then
         Comm.Close()
         If Connected = True Then
            LanECR.Disconnect(True)
            LanECR.Close()
            Connected = False
         End If
      End If
      On Error GoTo 0
      Return Ret
   End Function

   ''' <summary>
   ''' Reports the state of a TreiFast_Easy register from two queries. 88F supplies Matricola,
   ''' pending files and last closure. 89F supplies the last document, the DGFE occupation and a
   ''' state letter.
   ''' </summary>
   Public Function GetStatoRT_Treifasy(ByRef Registratoreset As ECRStructure) As StatoRTStru

      Registratore = Registratoreset
      Dim Ret As New StatoRTStru
      On Error Resume Next
      Dim PortaAperta As Boolean

      Dim Tempo As Long = TimeGet()

      If Registratore.Connessione = ConnectionType.Seriale Then
         PortaAperta = Comm.IsOpen
         If PortaAperta = False Then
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
                  Ret.Esito = EsitoApertura(Err.Number)
                  GoTo Fine
               End If
            End With
         End If
      Else
         PortaAperta = Connected

         If PortaAperta = False Then
            If Registratore.IPAddress <> "" Then
               Connected = False

               LanECR = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

               LanECR.ReceiveTimeout = 1000

               Tempo = TimeGet()
               ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Inizio collegamento")
               LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)

               While (Tempo + 2000) Mod 86400000 > TimeGet
                  Application.DoEvents()
                  If LanECR.Connected Then
                     Connected = True
                     ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Collegamento effettuato")
                     Exit While
                  End If
               End While

               If Connected = False Then
                  Ret.Esito = ECRErrors.ECRNONinRete
                  GoTo Fine
               End If
            Else
               Ret.Esito = ECRErrors.ECRNONinRete
               GoTo Fine
            End If
         End If
      End If

      ControllaSarema(0, True)
      Dim RispostaScontrino As String
      RispostaScontrino = ""
      Tempo = TimeGet()
      WriteSarema("88F")

      'Prima si effettua il test di buon funzionamento del collegamento com/Rt
      'Leggendo la matricola
      While (Tempo + 2000) Mod 86400000 > TimeGet
         RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
         If InStr(RispostaScontrino, "3C") > 0 Then
            If InStr(RispostaScontrino, "PF") > 0 OrElse InStr(RispostaScontrino, "IS") > 0 OrElse InStr(RispostaScontrino, "SA") > 0 OrElse InStr(RispostaScontrino, "AM") > 0 Then Exit While
         End If
      End While

      ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & RispostaScontrino)

      ' No reply, or Chr(21) alone, is reported as ECRNONinRete with IDStato set to
      ' ECRStatoInAttesa.
      If RispostaScontrino = "" Then
         Ret.IDStato = ECRStati.ECRStatoInAttesa
         Ret.Esito = ECRErrors.ECRNONinRete
         GoTo Fine
      ElseIf RispostaScontrino = Chr(21) Then
         Ret.IDStato = ECRStati.ECRStatoInAttesa
         Ret.Esito = ECRErrors.ECRNONinRete
         GoTo Fine
      End If

      If InStr(RispostaScontrino, "3C") > 0 Then
         If InStr(RispostaScontrino, "PF") > 0 OrElse InStr(RispostaScontrino, "IS") > 0 OrElse InStr(RispostaScontrino, "SA") > 0 OrElse InStr(RispostaScontrino, "AM") > 0 Then
            Dim RisposteRitornoS As String()
            RisposteRitornoS = RispostaScontrino.Replace(Chr(6), "").Split("#")
            Ret.Matricola = RisposteRitornoS(0)
            ' These are fields 0, 4 and 5 of the #-split 88F reply. A missing field raises an
            ' error that On Error Resume Next skips, leaving that member unset.
            Ret.FilesPendenti = RisposteRitornoS(5)
            Ret.UltimaChiusura = RisposteRitornoS(4)
         End If
      End If

      RispostaScontrino = ""
      Tempo = TimeGet()
      WriteSarema("89F")

      While (Tempo + 2000) Mod 86400000 > TimeGet
         RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
         If InStr(RispostaScontrino, "3C") > 0 AndAlso (InStr(RispostaScontrino, "PF") > 0 OrElse InStr(RispostaScontrino, "SA") > 0 OrElse InStr(RispostaScontrino, "AM") > 0) Then
            Exit While
         End If
      End While

      ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " <- Risposta Comando:" & RispostaScontrino)

      If InStr(RispostaScontrino, "3C") > 0 Then
         If InStr(RispostaScontrino, "PF") > 0 OrElse InStr(RispostaScontrino, "IS") > 0 OrElse InStr(RispostaScontrino, "SA") > 0 OrElse InStr(RispostaScontrino, "AM") > 0 Then
            Dim RisposteRitornoS As String()
            RisposteRitornoS = RispostaScontrino.Replace(Chr(6), "").Split("")
            ' In the fourth field, characters 4 to 9 give UltimoDocumento and characters 16 to 18
            ' give OccupazioneDGFE. For AC1001234xxxxxx057 they are 001234 and 057.
            Ret.UltimoDocumento = Mid(RisposteRitornoS(3), 4, 6)

            Ret.OccupazioneDGFE = Mid(RisposteRitornoS(3), 16, 3)

            ' The first character of the sixth field sets IDStato: O gives ECRStatoFineCorsa, and
            ' E and T both give ECRStatoPagamentoMisto. Any other letter leaves IDStato unchanged.
            Select Case Mid(RisposteRitornoS(5), 1, 1)

               Case "O"
                  Ret.IDStato = ECRStati.ECRStatoFineCorsa
               Case "E"
                  Ret.IDStato = ECRStati.ECRStatoPagamentoMisto
               Case "T"
                  Ret.IDStato = ECRStati.ECRStatoPagamentoMisto

            End Select


         End If
      End If

      ' EsitoOK is set even when neither reply could be parsed, as long as 88F returned something
      ' other than Chr(21).
      Ret.Esito = ECRErrors.EsitoOK
Fine:
      If PortaAperta = False Then
         If Registratore.Connessione = ConnectionType.Seriale Then
            Comm.Close()
         Else
            LanECR.Disconnect(True)
            LanECR.Close()
         End If
         Connected = False
      End If
      On Error GoTo 0
      Return Ret
   End Function

   ''' <summary>
   ''' Reports the state of a DTR_GO register from three queries. 2X gives the Matricola, 1? how
   ''' full the DGFE is, and 2? the status flags and pending files. Esito becomes EsitoOK only when
   ''' the Matricola was read.
   ''' </summary>
   Public Function GetStatoRT_DTRGO(ByRef Registratoreset As ECRStructure) As StatoRTStru

      Registratore = Registratoreset
      Dim Ret As New StatoRTStru
      Ret.Esito = ECRErrors.NONEseguito

      Dim PortaAperta As Boolean
      Dim Tempo As Long = TimeGet()
      On Error Resume Next


      If Registratore.Connessione = ConnectionType.Seriale Then
         PortaAperta = Comm.IsOpen
         If PortaAperta = False Then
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
                  Ret.Esito = EsitoApertura(Err.Number)
                  GoTo Fine
               End If
            End With
         End If
      Else
         PortaAperta = Connected
         If PortaAperta = False Then
            If Registratore.IPAddress <> "" Then
               Connected = False

               LanECR = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

               LanECR.ReceiveTimeout = 1000

               Tempo = TimeGet()
               ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Inizio collegamento")
               LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)

               While (Tempo + 2000) Mod 86400000 > TimeGet
                  Application.DoEvents()
                  If LanECR.Connected Then
                     Connected = True
                     ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Collegamento effettuato")
                     Exit While
                  End If
               End While

               If Connected = False Then
                  Ret.Esito = ECRErrors.ECRNONinRete
                  GoTo Fine
               End If
            Else
               Ret.Esito = ECRErrors.ECRNONinRete
               GoTo Fine
            End If
         End If
      End If

      ' FilesPendenti stays -1 when the 2? reply lacks its brackets, which marks the count as not
      ' read.
      Ret.FilesPendenti = -1
      ControllaSarema(0, True)
      Dim RispostaScontrino As String
      RispostaScontrino = ""
      Tempo = TimeGet()
      WriteSarema("2X")

      'Prima si effettua il test di buon funzionamento del collegamento com/Rt
      'Leggendo la matricola
      While (Tempo + 2000) Mod 86400000 > TimeGet
         RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
         If InStr(RispostaScontrino, "9H") > 0 And InStr(RispostaScontrino, "2X") > 0 Then
            Exit While
         End If
      End While


      If InStr(RispostaScontrino, "9H") > 0 And InStr(RispostaScontrino, "2X") > 0 Then
         Ret.Matricola = Mid(RispostaScontrino, InStr(RispostaScontrino, "9H") + 2, 11)

      End If

      ControllaSarema(0, True)

      RispostaScontrino = ""
      Tempo = TimeGet()
      WriteSarema("1?")

      While (Tempo + 2000) Mod 86400000 > TimeGet
         RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
         If InStr(RispostaScontrino, "]") > 0 Then
            Exit While
         End If
      End While

      If InStr(RispostaScontrino, "[") > 0 AndAlso InStr(RispostaScontrino, "]") > 0 Then
         ' The first two flag characters after [ map to 95 and 100. When both are 1, the second
         ' test runs later, so 100 wins.
         If Mid(RispostaScontrino, InStr(RispostaScontrino, "[") + 1, 1) = 1 Then
            Ret.OccupazioneDGFE = 95
         End If

         If Mid(RispostaScontrino, InStr(RispostaScontrino, "[") + 2, 1) = 1 Then
            Ret.OccupazioneDGFE = 100
         End If
      End If

      '*******************************************************
      '* interrogo lo stato della stampante "ricca"          *
      '*******************************************************
      ControllaSarema(0, True)

      RispostaScontrino = ""
      Tempo = TimeGet()
      WriteSarema("2?")

      While (Tempo + 2000) Mod 86400000 > TimeGet
         RispostaScontrino = RispostaScontrino & ControllaSarema(0, True)
         If InStr(RispostaScontrino, "]") > 0 Then
            Exit While
         End If
      End While

      If InStr(RispostaScontrino, "[") > 0 AndAlso InStr(RispostaScontrino, "]") > 0 Then
         ' The flags are tested in order, and each later match overwrites IDStato, so a 1 at
         ' offset 8 wins over all the others. With offsets 5 and 7 both at 1, the result is
         ' ECRStatoInAttesa.
         If Mid(RispostaScontrino, InStr(RispostaScontrino, "[") + 1, 1) = 1 AndAlso Mid(RispostaScontrino, InStr(RispostaScontrino, "[") + 2, 1) = 1 Then
            Ret.IDStato = ECRStati.ECRStatoRequest
         End If
         If Mid(RispostaScontrino, InStr(RispostaScontrino, "[") + 3, 1) = 1 Then
            Ret.IDStato = ECRStati.ECRStatoContanti
         End If
         If Mid(RispostaScontrino, InStr(RispostaScontrino, "[") + 4, 1) = 1 Then
            Ret.IDStato = ECRStati.ECRStatoFineCorsa
         End If
         If Mid(RispostaScontrino, InStr(RispostaScontrino, "[") + 5, 1) = 1 Then
            Ret.IDStato = ECRStati.ECRStatoErrore
         End If
         If Mid(RispostaScontrino, InStr(RispostaScontrino, "[") + 7, 1) = 1 Then
            Ret.IDStato = ECRStati.ECRStatoInAttesa
         End If
         If Mid(RispostaScontrino, InStr(RispostaScontrino, "[") + 8, 1) = 1 Then
            Ret.IDStato = ECRStati.ECRStatoErroreComunicazione
         End If
         ' The single character at offset 9 after [ is taken as the pending-file count.
         Ret.FilesPendenti = Mid(RispostaScontrino, InStr(RispostaScontrino, "[") + 9, 1)
      End If

      ' Flags and occupation are returned even when Esito stays NONEseguito, as long as their
      ' replies arrived.
      If Ret.Matricola <> "" Then
         Ret.Esito = ECRErrors.EsitoOK
      End If

Fine:
      If PortaAperta = False Then
         Comm.Close()
         If Connected = True Then
            LanECR.Disconnect(True)
            LanECR.Close()
            Connected = False
         End If
      End If
      On Error GoTo 0
      Return Ret
   End Function

   ''' <summary>
   ''' Shows two lines on the display. Each line is fitted to Caratteri characters, then sent
   ''' quoted, with 1% after the first line and 2% after the second.
   ''' </summary>
   Public Function ScriviDisplayXonXoff(ByRef Registratoreset As ECRStructure, _
                                ByVal Riga1 As String, _
                                ByVal Riga2 As String, _
                                ByVal Tipo As Short, _
                                Optional ByVal Caratteri As Short = 20) As ErroriECRStru

      Dim Ret As New ErroriECRStru
      Dim StringaRitorno As String
      Dim SpaceRigaBack As Integer
      Dim PortaAperta As Boolean
      Dim CodiciStamp As String

      Registratore = Registratoreset

      On Error Resume Next

      If Registratore.Connessione = ConnectionType.Seriale Then
         PortaAperta = Comm.IsOpen

         If PortaAperta = False Then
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
                  Ret.Esito = EsitoApertura(Err.Number)
                  GoTo Fine
               End If
            End With
         End If
      Else
         PortaAperta = Connected

         If PortaAperta = False Then
            If Registratore.IPAddress <> "" Then
               Connected = False

               LanECR = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

               LanECR.ReceiveTimeout = 1000
               Dim InizioCollegamento As Long = TimeGet()

               ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Inizio collegamento")
               LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)

               While (InizioCollegamento + 2000) Mod 86400000 > TimeGet
                  Application.DoEvents()
                  If LanECR.Connected Then
                     Connected = True
                     ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Collegamento effettuato")
                     Exit While
                  End If
               End While

               If Connected = False Then
                  Ret.Esito = ECRErrors.ECRNONinRete
                  GoTo Fine
               End If
            Else
               Ret.Esito = ECRErrors.ECRNONinRete
               GoTo Fine
            End If
         End If
      End If

      ' Replace is case-sensitive here, so only the exact spelling Totale becomes T0TALE; TOTALE
      ' and totale are sent unchanged.
      Riga1 = Replace(Riga1, "Totale", "T0TALE")
      Riga2 = Replace(Riga2, "Totale", "T0TALE")

      StringaRitorno = ""

      ' A line longer than Caratteri keeps its last word and shortens the text before it. For
      ' CAFFE ESPRESSO DOPPIO (21 characters) with 20, the last space is at 15 and the tail is the
      ' 7 characters from there. MyLeft then takes 20 - (21 - 15) - 1 = 13 characters in front of
      ' the tail, giving 20 in all.
      If Len(Riga1) > Caratteri Then
         SpaceRigaBack = InStrRev(Riga1, " ")

         ' A long line with no space is padded and cut to Caratteri instead.
         If SpaceRigaBack = 0 Then
            Riga1 = MyLeft(Riga1 & Space(Caratteri), Caratteri)
         Else
            StringaRitorno = Mid(Riga1, SpaceRigaBack)
            Riga1 = MyLeft(Riga1, Caratteri - (Len(Riga1) - SpaceRigaBack) - 1) & StringaRitorno
         End If
      Else
         ' Shorter lines are padded with spaces before being cut to Caratteri.
         Riga1 = MyLeft(Riga1 & Space(Caratteri), Caratteri)
      End If

      If Len(Riga2) > Caratteri Then
         SpaceRigaBack = InStrRev(Riga2, " ")

         If SpaceRigaBack = 0 Then
            Riga2 = MyLeft(Riga2 & Space(Caratteri), Caratteri)
         Else
            StringaRitorno = Mid(Riga2, SpaceRigaBack)
            Riga2 = MyLeft(Riga2, Caratteri - (Len(Riga2) - SpaceRigaBack) - 1) & StringaRitorno
         End If
      Else
         Riga2 = MyLeft(Riga2 & Space(Caratteri), Caratteri)
      End If

      CodiciStamp = Chr(34) & Riga1 & Chr(34) & "1%"
      WriteSarema(CodiciStamp)
      ControllaSarema(Tipo, False)

      CodiciStamp = Chr(34) & Riga2 & Chr(34) & "2%"
      WriteSarema(CodiciStamp)
      ControllaSarema(Tipo, False)
      Ret.Esito = ECRErrors.EsitoOK


Fine:
      If PortaAperta = False Then
         If Registratore.Connessione = ConnectionType.Seriale Then
            Comm.Close()
         Else
            LanECR.Disconnect(True)
            LanECR.Close()
         End If
         Connected = False
      End If

      On Error GoTo 0
      Return Ret
   End Function


   ''' <summary>
   ''' Sends Ka over an existing or newly opened link. Inside ScontrinoXonXoff the link is already
   ''' open, so this call neither connects nor closes.
   ''' </summary>
   Public Function ApriCassettoXonXoff(ByRef RegistratoreSet As ECRStructure) As ErroriECRStru
      Dim Ret As New ErroriECRStru
      Dim Tipo As Short = 0
      Dim PortaAperta As Boolean

      Registratore = RegistratoreSet

      On Error Resume Next

      If Registratore.Connessione = ConnectionType.Seriale Then
         PortaAperta = Comm.IsOpen

         If PortaAperta = False Then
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
                  Ret.Esito = EsitoApertura(Err.Number)
                  GoTo Fine
               End If
            End With
         End If
      Else
         PortaAperta = Connected

         If PortaAperta = False Then
            If Registratore.IPAddress <> "" Then
               Connected = False

               LanECR = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

               LanECR.ReceiveTimeout = 1000
               Dim InizioCollegamento As Long = TimeGet()

               LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)

               While (InizioCollegamento + 2000) Mod 86400000 > TimeGet
                  Application.DoEvents()
                  If LanECR.Connected Then
                     Connected = True
                     Exit While
                  End If
               End While

               If Connected = False Then
                  Ret.Esito = ECRErrors.ECRNONinRete
                  GoTo Fine
               End If
            Else
               Ret.Esito = ECRErrors.ECRNONinRete
               GoTo Fine
            End If
         End If
      End If
      WriteSarema("Ka")
      ControllaSarema(Tipo, False)
      Ret.Esito = ECRErrors.EsitoOK

Fine:
      If PortaAperta = False Then
         If Registratore.Connessione = ConnectionType.Seriale Then
            Comm.Close()
         Else
            LanECR.Disconnect(True)
            LanECR.Close()
         End If
         Connected = False
      End If

      On Error GoTo 0
      Return Ret
   End Function

   ''' <summary>
   ''' Sends a date-range command whose suffix is the caller's TipoST. Without a ping, it tries a
   ''' socket connect up to five times, each with a 2000 ms wait and a 2000 ms pause between
   ''' attempts.
   ''' </summary>
   Public Function StampeDaMemoriaDGFESarema(ByRef RegistratoreSet As ECRStructure, ByVal DataDal As Date, ByVal DataAl As Date, ByVal TipoST As String) As ErroriECRStru
      Dim Ret As New ErroriECRStru

      On Error Resume Next
      Dim Tentativi As Short = 0
      Dim PortaAperta As Boolean
      Registratore = RegistratoreSet

      On Error Resume Next

      If Registratore.Connessione = ConnectionType.Seriale Then
         PortaAperta = Comm.IsOpen

         If PortaAperta = False Then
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
                  Ret.Esito = EsitoApertura(Err.Number)
                  GoTo Fine
               End If
            End With
         End If
      Else
         PortaAperta = Connected
         If PortaAperta = False Then
            While (True)
               If Registratore.IPAddress <> "" Then
                  Connected = False

                  LanECR = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

                  LanECR.ReceiveTimeout = 1000
                  Dim InizioCollegamento As Long = TimeGet()
                  LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)

                  While (InizioCollegamento + 2000) Mod 86400000 > TimeGet
                     Application.DoEvents()
                     If LanECR.Connected Then
                        Connected = True
                        Exit While
                     End If
                  End While

                  If Connected = False Then
                     If Tentativi < 4 Then
                        LanECR.Disconnect(True)
                        LanECR.Close()
                        Aspetta(2000)
                        Tentativi += 1
                        Continue While
                     Else
                        Exit While
                     End If
                  End If
                  GoTo Collegato
               Else
                  GoTo SenzaIndirizzo
               End If
            End While
            Ret.Esito = ECRErrors.ECRNONinRete
            GoTo Fine
SenzaIndirizzo:
            Ret.Esito = ECRErrors.ECRNONinRete
            GoTo Fine
Collegato:
         End If
      End If

      WriteSarema(Chr(34) & Format(DataDal, "ddMMyy") & Format(DataAl, "ddMMyy") & Chr(34) & TipoST)
      ControllaSarema(35, False)
      Ret.Esito = ECRErrors.EsitoOK

      ' Comm is closed after a successful send even if it was open on entry. A connected socket is
      ' closed at Fine in every case.
      Comm.Close()

Fine:
      If Connected = True Then
         LanECR.Disconnect(True)
         LanECR.Close()
         Connected = False
      End If
      On Error GoTo 0
      Return Ret
   End Function

   ''' <summary>
   ''' Uses the same connection handling as StampeDaMemoriaDGFESarema. Only Tipo 3 sends a command
   ''' (8w); other values send nothing and still report EsitoOK.
   ''' </summary>
   Public Function RistampaUltimoScontrinoSarema(ByRef RegistratoreSet As ECRStructure, ByVal Tipo As Short, ByVal Sala As Short, ByVal DaRadio As Short) As ErroriECRStru
      Dim Ret As New ErroriECRStru

      Dim Tentativi As Short = 0
      Dim PortaAperta As Boolean
      Registratore = RegistratoreSet

      On Error Resume Next

      If Registratore.Connessione = ConnectionType.Seriale Then


         PortaAperta = Comm.IsOpen

         If PortaAperta = False Then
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
                  Ret.Esito = EsitoApertura(Err.Number)
                  GoTo Fine
               End If
            End With
         End If
      Else
         PortaAperta = Connected
         If PortaAperta = False Then
            While (True)
               If Registratore.IPAddress <> "" Then
                  Connected = False

                  LanECR = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

                  LanECR.ReceiveTimeout = 1000
                  Dim InizioCollegamento As Long = TimeGet()

                  LanECR.BeginConnect(Registratore.IPAddress, Registratore.SocketPort, AddressOf RitornoSocket, Nothing)

                  While (InizioCollegamento + 2000) Mod 86400000 > TimeGet
                     Application.DoEvents()
                     If LanECR.Connected Then
                        Connected = True
                        Exit While
                     End If
                  End While

                  If Connected = False Then
                     If Tentativi < 4 Then
                        LanECR.Disconnect(True)
                        LanECR.Close()
                        Aspetta(2000)
                        Tentativi += 1
                        Continue While
                     Else
                        Exit While
                     End If
                  End If
                  GoTo Collegato
               Else
                  GoTo SenzaIndirizzo
               End If
            End While
            Ret.Esito = ECRErrors.ECRNONinRete
            GoTo Fine
SenzaIndirizzo:
            Ret.Esito = ECRErrors.ECRNONinRete
            GoTo Fine
Collegato:
         End If
      End If

      Select Case Tipo
         Case 3
            WriteSarema("8w")


            ControllaSarema(Tipo, False)
      End Select
      Ret.Esito = ECRErrors.EsitoOK

      Comm.Close()

Fine:
      If Connected = True Then
         LanECR.Disconnect(True)
         LanECR.Close()
         Connected = False
      End If
      On Error GoTo 0
      Return Ret
   End Function

   ''' <summary>
   ''' The result of a serial Open that failed, as ScontrinoXonXoff gives it: Err 5 (port busy or
   ''' denied) PortaGiaAperta, Err 57 (no such port) PortaNONValida, any other StampanteInErrore.
   ''' </summary>
   Private Function EsitoApertura(ByVal Numero As Integer) As Integer
      Select Case Numero
         Case 5
            Return ECRErrors.PortaGiaAperta
         Case 57
            Return ECRErrors.PortaNONValida
         Case Else
            Return ECRErrors.StampanteInErrore
      End Select
   End Function

   ''' <summary>
   ''' Every outgoing command is logged with a millisecond timestamp and echoed to the console
   ''' before it is sent.
   ''' </summary>
   Public Sub WriteSarema(ByVal Dato As String)
      ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " -> Comando: " & Dato)
      Console.WriteLine(" -> Comando: " & Dato)
      If Registratore.Connessione = ConnectionType.Seriale Then
         ' Serial text is encoded with the port's Encoding, ASCII unless it is set elsewhere,
         ' while the socket path uses Encoding.Default. Characters outside ASCII can therefore go
         ' out differently on the two links.
         Comm.Write(Dato)
      Else
         LanECR.Send(System.Text.Encoding.Default.GetBytes(Dato))
      End If

   End Sub
   ''' <summary>
   ''' Pauses first, then, when Log is True, returns whatever text has arrived; with Log False it
   ''' only pauses and returns an empty string. The register type comes from
   ''' ECRDriver._Registratore, while the connection comes from the module field Registratore.
   ''' </summary>
   Public Function ControllaSarema(ByVal Tipo As Short, Optional ByVal Log As Boolean = False) As String
      ControllaSarema = ""
      If ECRDriver._Registratore.Tipo = ECRType.TreiFast_Easy Then
         ' TreiFast_Easy pauses for AttesaScontrino only when it is above zero. Other types pause
         ' 80 ms, plus 120 ms more when reading, 200 ms in all.
         If AttesaScontrino > 0 Then
            Console.WriteLine("START " & Format(Now, "dd/MM/yyyy HH:mm:ss.fff"))

            'questo serve per gestire stampe risultate bufferizzate con treifasy altro

            Aspetta(AttesaScontrino)
            Console.WriteLine("STOP " & Format(Now, "dd/MM/yyyy HH:mm:ss.fff"))
         End If
      Else
         Aspetta(80)
      End If
      If Log Then
         If ECRDriver._Registratore.Tipo = ECRType.TreiFast_Easy Then
         Else
            Aspetta(120)
         End If

         If Registratore.Connessione = ConnectionType.Ethernet Then
            Dim Byteletto() As Byte
            ReDim Byteletto(0)
            ' Bytes are read one at a time while any are available, so reading stops as soon as
            ' the buffer is briefly empty. Callers therefore keep appending until their marker
            ' appears.
            While LanECR.Available > 0
               LanECR.Receive(Byteletto)
               ControllaSarema = ControllaSarema & System.Text.Encoding.Default.GetString(Byteletto)
               Console.WriteLine(" <- Risposta: " & ControllaSarema)
            End While
         Else
            ' ReadExisting returns the buffered text without blocking, or an empty string when
            ' nothing has arrived.
            ControllaSarema = Comm.ReadExisting()
         End If

      End If
   End Function
   ''' <summary>
   ''' Completion callback for BeginConnect. It is empty, and the connect loops poll
   ''' LanECR.Connected instead.
   ''' </summary>
   Public Sub RitornoSocket(ByVal asyncresult As IAsyncResult)
   End Sub
   ''' <summary>
   ''' Replaces backslashes with slashes. Among the code shown, it is applied only to sale-row
   ''' descriptions.
   ''' </summary>
   Public Function PulisciSarema(ByVal Stringa As String) As String
      Return Replace(Stringa, "\", "/")
   End Function

   ''' <summary>
   ''' Device conditions reported in StatoRTStru.IDStato by 3i Fast/Easy and DTR GO.
   ''' </summary>
   Enum ECRStati
      ECRStatoInAttesa = 20
      ECRStatoFineCorsa = 21
      ECRStatoPagamentoMisto = 22
      ECRStatoRequest = 23
      ECRStatoContanti = 24
      ECRStatoErrore = 25
      ECRStatoErroreComunicazione = 26
   End Enum
End Module
