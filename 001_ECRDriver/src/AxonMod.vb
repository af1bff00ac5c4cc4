Module AxonMod
    Private Registratore As ECRStructure
    Public Declare Function ShellExecute Lib "shell32.dll" _
Alias "ShellExecuteA" (ByVal hWnd As Integer, _
ByVal lpOperation As String, _
ByVal lpFile As String, ByVal lpParameters As String, _
ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
    Private OpzioniStampaVeloce As Integer = 0
    Private OpzioniStampabufferizzata As Integer = 0
    Private TimeoutScontrino As Integer = 2000
    Private LunghezzaDescrizione As Integer = 0
    Private AttesaScontrino As Integer = 0
    Private opzioniCassetto As Integer = 0

#Region "AxonFP"


    Private Lnf As Int16 = 40




    ''' <summary>
    ''' Comando libero da vb
    ''' </summary>
    ''' <param name="Registratoreset">La porta COM su cui risiede la stampante</param>
    ''' <param name="ComandoLibero">Il comando da inviare alla stampante</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ComandoLiberoAxonFP(ByRef Registratoreset As ECRStructure, ByVal ComandoLibero As String) As ErroriECRStru
        Dim ErroriECR_ As New ErroriECRStru
        Registratore = Registratoreset

        Dim Totale1 As String = ""
        Totale1 = ComandoLibero & vbCrLf

        ' Any result other than success is reported as a port error, whatever the actual code was.
        Dim Esito As Integer = InviaAxon(Totale1)

        If Esito = ECRErrors.EsitoOK Then
            ErroriECR_.Esito = ECRErrors.EsitoOK
        Else
            ErroriECR_.Esito = ECRErrors.PortaNONValida
        End If

        Return ErroriECR_
    End Function

    ''' <summary>
    ''' Comando per la stampa scontrino su AXON
    ''' </summary>
    ''' <param name="Registratoreset">La porta COM su cui risiede la stampante</param>
    ''' <param name="ContoStampa">Array di strutture con la descrizione degli articoli</param>
    ''' <param name="QtaEsplicita">Flag per determinare se la quantità deve essere evidenziata sullo scontrino o meno</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ScontrinoAxonFP(ByRef Registratoreset As ECRStructure, ByRef ContoStampa() As ContoStru, ByVal QtaEsplicita As Boolean, ByVal ApriCassetto As Boolean, ByVal Appendice As String, ByVal ClienteCorrenteDoc As ClienteStru, ByVal Barcode As String, ByVal LotteryCode As String) As ErroriECRStru
        Dim ErroriECR_ As New ErroriECRStru
        Registratore = Registratoreset

        Dim Totale1 As String = ""
        Dim TotaleInteri As Integer
        Dim Rep As Int16
        Dim DopoSubtotale As Boolean
        Dim ABuono As Boolean

        ' Options are ';'-separated positions: 0 fast print, 1 drawer, 2 buffered print, 3
        ' description length, 4 wait between polls, 5 timeout. For example "1;0;2;30;200;5000". An
        ' empty or unlisted value keeps the previous setting, because these fields are
        ' module-level and persist across calls. A non-numeric value in positions 3 to 5 makes
        ' Int32.Parse throw.
        If Registratore.Options <> "" Then
            Dim Appo() As String = Registratore.Options.Split(";")
            If Appo(0) <> "" Then
                Select Case Appo(0)
                    Case "0"
                        OpzioniStampaVeloce = 0
                    Case "1"
                        OpzioniStampaVeloce = 1
                End Select
            End If
            If Appo.Length > 1 Then
                If Appo(1) <> "" Then
                    Select Case Appo(1)
                        Case "0"
                            opzioniCassetto = 0
                        Case "1"
                            opzioniCassetto = 1
                    End Select
                End If
            End If
            If Appo.Length > 2 Then
                If Appo(2) <> "" Then
                    Select Case Appo(2)
                        Case "0"
                            OpzioniStampabufferizzata = 0
                        Case "1"
                            OpzioniStampabufferizzata = 1
                        Case "2"
                            OpzioniStampabufferizzata = 2
                    End Select
                End If
            End If
            If Appo.Length > 3 Then
                If Appo(3) <> "" Then
                    Select Case Appo(3)
                        Case "0"
                            LunghezzaDescrizione = 0
                        Case Else
                            LunghezzaDescrizione = Int32.Parse(Appo(3))
                    End Select
                End If
            End If
            If Appo.Length > 4 Then
                If Appo(4) <> "" Then
                    Select Case Appo(4)
                        Case "0"
                            AttesaScontrino = 0
                        Case Else
                            AttesaScontrino = Int32.Parse(Appo(4))
                    End Select
                End If
            End If
            If Appo.Length > 5 Then
                If Appo(5) <> "" Then
                    Select Case Appo(5)
                        Case "0"
                            TimeoutScontrino = 2000
                        Case Else
                            ' The timeout never drops below 2000. For example "1500" gives 2000,
                            ' while "5000" is kept as it is.
                            If Int32.Parse(Appo(5)) < 2000 Then
                                TimeoutScontrino = 2000
                            Else
                                TimeoutScontrino = Int32.Parse(Appo(5))
                            End If
                    End Select
                End If
            End If
        End If

        If ApriCassetto Then
            ' Both drawers are opened before any receipt line is sent.
            Totale1 = Totale1 & "q/1" & vbCrLf ''apertura cassetto Ingresso primo cassetto
            Totale1 = Totale1 & "q/2" & vbCrLf ''apertura cassetto Ingresso secondo cassetto
        End If
        TotaleInteri = UBound(ContoStampa)
        DopoSubtotale = False
        ABuono = False

        Dim Riga1 As String = ""

        If Registratore.RT = 1 Then

            If Registratore.Connessione = ConnectionType.File Then

                Dim SecondiCiclo As Int64

                SecondiCiclo = 15
                ' The old info file is removed before asking for a new one, so the loop below
                ' cannot read stale data.
                If IO.File.Exists(TmpDir & "\AxonInfo.txt") Then
                    IO.File.Delete(TmpDir & "\AxonInfo.txt")
                End If

                InviaAxon("READINFO:S;" & TmpDir & "\AxonInfo.txt;" & vbCrLf)

                Aspetta(AttesaScontrino)

                ' Polls up to 15 times, waiting AttesaScontrino before each retry, or a second
                ' when it is 0, as the status read does. If the file never appears, Matricola
                ' stays empty.
                While 1 = 1
                    If IO.File.Exists(TmpDir & "\AxonInfo.txt") = True Then
                        Dim Buf As String = ""
                        Dim MyFile As IO.StreamReader
                        MyFile = IO.File.OpenText(TmpDir & "\AxonInfo.txt")
                        Do While MyFile.Peek <> -1
                            Buf = MyFile.ReadLine()
                            If Buf <> "" Then
                                If InStr(Buf, "MATRICOLA = ") > 0 Then
                                    ErroriECR_.Matricola = Replace(Buf, "MATRICOLA = ", "")
                                ElseIf InStr(Buf, "PROSSIMO AZZERAMENTO = ") > 0 Then
                                    ErroriECR_.Chiusura = Val(Replace(Buf, "PROSSIMO AZZERAMENTO = ", ""))
                                ElseIf InStr(Buf, "ULTIMO SCONTRINO FISCALE = ") > 0 Then
                                    ErroriECR_.nDocumento = Val(Replace(Buf, "ULTIMO SCONTRINO FISCALE = ", ""))
                                End If
                            End If
                        Loop
                        MyFile.Close()
                        Exit While
                    End If
                    Aspetta(If(AttesaScontrino > 0, AttesaScontrino, 1000))
                    SecondiCiclo = SecondiCiclo - 1
                    If SecondiCiclo = 0 Then
                        Exit While
                    End If

                End While

                ' The file reports the last fiscal receipt, so the receipt about to print is one
                ' higher. For example, 41 becomes 42. With no serial number read, the whole result
                ' is reset so no partial data is returned.
                If ErroriECR_.Matricola <> "" Then
                    ErroriECR_.nDocumento = ErroriECR_.nDocumento + 1
                Else
                    ErroriECR_ = New ErroriECRStru
                End If
            Else
                Try
                    GetDatiScontrinoAxon_DLL(ErroriECR_, Registratore)
                Catch ex As Exception

                End Try
            End If
        End If

        If Registratore.RT = 1 Then
            If Len(LotteryCode) > 0 Then
                Totale1 = Totale1 & "I/" & LotteryCode & "/0/" & vbCrLf
            End If
        End If

        If ResoRT Then
            Totale1 = Totale1 & "-/" & Format(ResoRT_Data, "ddMMyyyy") & "/" & Val(ResoRT_Chiusura) & "/" & Val(ResoRT_nScontrino) & "/" & ResoRT_Matricola & vbCrLf
        End If

        ' A first pass looks for a Tipo -1 line. Only the first one counts. Its description is
        ' sent as a code only when, after trimming, it is 11 or 16 characters long. The main loop
        ' skips these lines. Both passes stop at the first Nothing or Tipo 0 entry.
        For i As Integer = 0 To TotaleInteri
            If IsNothing(ContoStampa(i)) Then
                Exit For
            End If
            If ContoStampa(i).Tipo = 0 Then Exit For
            If ContoStampa(i).Tipo = -1 Then
                Riga1 = Trim(UCase(ContoStampa(i).Descrizione))
                If Len(Riga1) = 11 Or Len(Riga1) = 16 Then
                    Totale1 = Totale1 & "I/" & Riga1 & "/0/0" & vbCrLf
                End If
                Exit For
            End If
        Next

        For i As Integer = 0 To TotaleInteri
            If IsNothing(ContoStampa(i)) Then
                Exit For
            End If
            If ContoStampa(i).Tipo = 0 Then Exit For
            ' The zero in T0TALE keeps the literal word TOTALE out of item descriptions.
            Riga1 = Trim(Replace(UCase(ContoStampa(i).Descrizione), "TOTALE", "T0TALE"))
            Dim descrVoce As Int16 = 30
            ' A slash would end the field early, so it becomes "_" as in the non-fiscal lines.
            Riga1 = Replace(PulisciStr(Riga1), "/", "_")
            Rep = ContoStampa(i).RepartoCassa
            ' A department below 1 is sent as department 1.
            If Rep < 1 Then Rep = 1
            Select Case ContoStampa(i).Tipo
                Case 1 'Articolo
                    DopoSubtotale = False
                    Dim natura As String = "S"
                    ' The nature is B when NoIva is 2, N on a return, and S otherwise.
                    If ContoStampa(i).NoIva = 2 Then
                        natura = "B"
                    Else
                        If ResoRT Then
                            natura = "N"
                        End If
                    End If
                    Totale1 = Totale1 & "3/" & natura & "/" & Left(UCase(Riga1), descrVoce) & "//"
                    If QtaEsplicita Then
                        Dim txtQta As String
                        ' Format follows the current culture, so the decimal comma is replaced
                        ' with the dot the command expects.
                        txtQta = Replace(Format(ContoStampa(i).Quantita, "0.000"), ",", ".")
                        Totale1 = Totale1 & txtQta & "/"
                        ' The unit price is Importo / Quantita. For example, 10.00 over 4 gives
                        ' "4.000/2.50".
                        Totale1 = Totale1 & Replace(Format(ContoStampa(i).Importo / ContoStampa(i).Quantita, "0.00"), ",", ".")
                    Else
                        Totale1 = Totale1 & "1/" & Replace(Format(ContoStampa(i).Importo, "0.00"), ",", ".")
                    End If
                    Totale1 = Totale1 & "/" & Rep & "/" & Replace(Format(ContoStampa(i).Aliquota, "0.0"), ",", ".") & "/" & vbCrLf
                    ' When NoIva is 1 or 3, a second item line with nature G or M and the same
                    ' amounts follows the first one.
                    If ContoStampa(i).NoIva = 1 Then
                        natura = "G"
                    Else
                        If ContoStampa(i).NoIva = 3 Then
                            natura = "M"
                        End If
                    End If
                    If natura = "G" Or natura = "M" Then
                        Totale1 = Totale1 & "3/" & natura & "/" & Left(UCase(Riga1), descrVoce) & "//"
                        If QtaEsplicita Then
                            Dim txtQta As String
                            txtQta = Replace(Format(ContoStampa(i).Quantita, "0.000"), ",", ".")
                            Totale1 = Totale1 & txtQta & "/"
                            Totale1 = Totale1 & Replace(Format(ContoStampa(i).Importo / ContoStampa(i).Quantita, "0.00"), ",", ".")
                        Else
                            Totale1 = Totale1 & "1/" & Replace(Format(ContoStampa(i).Importo, "0.00"), ",", ".")
                        End If
                        Totale1 = Totale1 & "/" & Rep & "/" & Replace(Format(ContoStampa(i).Aliquota, "0.0"), ",", ".") & "/" & vbCrLf
                    End If
                Case 2 'Commento
                    DopoSubtotale = False
                    ' Comment lines are indented by four spaces and then cut to Lnf characters.
                    Totale1 = Totale1 & "7/1/1/" & Left(Space(4) & UCase(Riga1), Lnf) & "/" & vbCrLf
                Case 3 'Subtotale
                    ' After a subtotal, each discount is preceded by "U/" and sent with subtotal
                    ' flag 1. Items, comments and fidelity lines clear this state, but discounts
                    ' do not, so consecutive discounts all apply to the subtotal.
                    DopoSubtotale = True
                Case 4 'Sconto/Maggiorazione a Imorto
                    If DopoSubtotale = True Then
                        Totale1 = Totale1 & "U/" & vbCrLf
                        Totale1 = Totale1 & "4/" & Replace(Format(System.Math.Abs(ContoStampa(i).Importo), "0.00"), ",", ".") & "/" & "Abbuono" & "//0/1/1/" & vbCrLf
                    Else
                        Totale1 = Totale1 & "4/" & Replace(Format(System.Math.Abs(ContoStampa(i).Importo), "0.00"), ",", ".") & "/" & "Abbuono" & "//0/0/1/" & vbCrLf
                    End If
                Case 5 'Sconto a importo
                    If DopoSubtotale = True Then
                        Totale1 = Totale1 & "U/" & vbCrLf
                        Totale1 = Totale1 & "4/" & Replace(Format(System.Math.Abs(ContoStampa(i).Importo), "0.00"), ",", ".") & "/" & "Sconto" & "//0/1/1/" & vbCrLf
                    Else
                        Totale1 = Totale1 & "4/" & Replace(Format(System.Math.Abs(ContoStampa(i).Importo), "0.00"), ",", ".") & "/" & "Sconto" & "//0/0/1/" & vbCrLf
                    End If
                Case 6 'Sconto a percentuale
                    If DopoSubtotale = True Then
                        Totale1 = Totale1 & "U/" & vbCrLf
                        ' For percentage discounts, Quantita holds the percentage and Importo the
                        ' amount. The amount is always sent as a positive value.
                        Totale1 = Totale1 & "4/" & Replace(Format(System.Math.Abs(ContoStampa(i).Importo), "0.00"), ",", ".") & "/" & ContoStampa(i).Quantita & "% " & Riga1 & "//1/1/1/" & vbCrLf
                    Else
                        Totale1 = Totale1 & "4/" & Replace(Format(System.Math.Abs(ContoStampa(i).Importo), "0.00"), ",", ".") & "/" & ContoStampa(i).Quantita & "% " & Riga1 & "//1/0/1/" & vbCrLf
                    End If
                Case 7 'oggetto non fiscale
                    Continue For
                Case 9 'oggetto non fiscale
                    Continue For
                Case -1
                    Continue For
                Case -2 'codice fidelity
                    DopoSubtotale = False
                    ' The barcode is sent at most once per receipt, and only when it is longer
                    ' than 13 characters. ABuono is set even when the barcode is not sent.
                    If ABuono = False Then
                        If Len(Barcode) > 13 Then
                            Totale1 = Totale1 & "[/24/0/0/99/110/" & Barcode & "/ " & vbCrLf
                        End If
                        ABuono = True
                    End If
                    Dim vDes As String = UCase(ContoStampa(i).Descrizione)
                    Dim vRep As Int16 = ContoStampa(i).RepartoCassa
                    If vRep < 1 Then vRep = 1
                    ' On a return the payment line carries no amount.
                    If ResoRT Then
                        Totale1 = Totale1 & "5/1/0////" & vbCrLf
                    Else
                        ' Amounts of 0.005 or less are sent as an explicit 0.00.
                        If ContoStampa(i).Importo > 0.005 Then
                            Totale1 = Totale1 & "5/" & vRep & "/" & Replace(Format(ContoStampa(i).Importo, "0.00"), ",", ".") & "////" & vbCrLf
                        Else
                            Totale1 = Totale1 & "5/" & vRep & "/0.00////" & vbCrLf
                        End If
                    End If
                Case -3 'fine stampa
                    DopoSubtotale = False
            End Select

        Next

        DopoSubtotale = False
        ' On failure the serial number, closure and document number are cleared, so callers never
        ' pair an error with receipt data.
        ErroriECR_.Esito = InviaAxon(Totale1, True)

        If ErroriECR_.Esito <> ECRErrors.EsitoOK Then
            ErroriECR_.Matricola = ""
            ErroriECR_.Chiusura = ""
            ErroriECR_.nDocumento = ""
        End If

        ScriviLOG(Now & vbCrLf & "Esito: " & GetEnumDescription(CType(ErroriECR_.Esito, ECRErrors)) & vbCrLf & "Matricola: " & ErroriECR_.Matricola & vbCrLf & "Chiusura: " & ErroriECR_.Chiusura & vbCrLf & "Scontrino: " & ErroriECR_.nDocumento & vbCrLf & vbCrLf)
        Return ErroriECR_

    End Function


    ''' <summary>
    ''' Comando per la stampa di una stringa non fiscale
    ''' </summary>
    ''' <param name="Registratoreset">La porta COM su cui risiede la stampante</param>
    ''' <param name="StringaNF">Stringa da stampare</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function StampaSuECRAxonFP(ByRef Registratoreset As ECRStructure, ByVal StringaNF As String, ByVal Barcode As String) As ErroriECRStru
        Dim ErroriECR_ As New ErroriECRStru
        Registratore = Registratoreset

        Dim Totale1 As String = ""
        Dim TxT As String
        TxT = Replace(StringaNF, vbLf, "")
        Dim Righe() As String

        Dim i As Integer
        Dim Riga1 As String = ""

        Dim Larghezza As Int16 = 40
        ' Text that is empty after removing line breaks reports success without sending anything.
        If Trim(Replace(TxT, vbCr, "")) = "" Then
            ErroriECR_.Esito = ECRErrors.EsitoOK
        Else
            Righe = Split(TxT, vbCr)
            For i = 0 To UBound(Righe)
                ' "TOT.  " has the same six characters as TOTALE, so column alignment is kept.
                TxT = RTrim(Replace(UCase(Funzioni.PulisciStrECR(Righe(i))), "TOTALE", "TOT.  "))


                ' Lines longer than 40 characters split at the last space, or at column 40 if
                ' there is none. The tail keeps its leading space.
                If Len(TxT) > Larghezza Then
                    Dim RigaFissa1 As String
                    Dim RigaFissa2 As String

                    Dim Pos As Int32 = InStrRev(TxT, " ")
                    If Pos = 0 Then
                        Pos = Larghezza + 1
                    End If
                    RigaFissa1 = RTrim(Left(TxT, Pos - 1))
                    RigaFissa2 = Mid(TxT, Pos)
                    If RigaFissa2 = "---" Then RigaFissa2 = ""

                    ' If both parts fit, they share one line padded between them. Otherwise the
                    ' head prints alone and the tail is right-aligned on the next line.
                    If Len(RigaFissa1) + Len(RigaFissa2) <= Larghezza Then
                        TxT = RigaFissa1 & Space(Larghezza - Len(RigaFissa1) - Len(RigaFissa2)) & RigaFissa2
                    Else
                        Totale1 = Totale1 & "7/1/1/" & RigaFissa1 & "/" & vbCrLf
                        TxT = Right(Space(Larghezza) & RigaFissa2, Larghezza)
                    End If
                End If
                Totale1 = Totale1 & "7/1/1/" & TxT & "/" & vbCrLf

            Next
            Totale1 = Totale1 & "m/" & vbCrLf
            ErroriECR_.Esito = InviaAxon(Totale1, True)
        End If


        Return ErroriECR_

    End Function

    ''' <summary>
    ''' Comando per effettuare la lettura fiscale del registratore di cassa
    ''' </summary>
    ''' <param name="RegistratoreSet">La porta COM su cui risiede la stampante</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LetturaFiscaleAxonFP(ByRef RegistratoreSet As ECRStructure) As ErroriECRStru
        Dim ErroriECR_ As New ErroriECRStru
        Registratore = RegistratoreSet

        Dim Totale1 As String = ""

        'x1---
        Totale1 = "x/1///" & vbCrLf

        ErroriECR_.Esito = InviaAxon(Totale1)

        Return ErroriECR_
    End Function

    ''' <summary>
    ''' Comando per effettuare la chiusura fiscale del registratore di cassa
    ''' </summary>
    ''' <param name="RegistratoreSet">La porta COM su cui risiede la stampante</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ChiusuraFiscaleAxonFP(ByRef RegistratoreSet As ECRStructure) As ErroriECRStru
        Dim ErroriECR_ As New ErroriECRStru
        Registratore = RegistratoreSet

        Dim Totale1 As String = ""

        'x7---
        Totale1 = "x/7///" & vbCrLf

        ErroriECR_.Esito = InviaAxon(Totale1)

        Return ErroriECR_
    End Function

    ''' <summary>
    ''' Comando per aprire il cassetto sinistro del registratore di cassa
    ''' </summary>
    ''' <param name="RegistratoreSet">La porta COM su cui risiede la stampante</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ApriCassettoAxonFP(ByRef RegistratoreSet As ECRStructure) As ErroriECRStru
        Dim ErroriECR_ As New ErroriECRStru
        Registratore = RegistratoreSet

        Dim Totale1 As String = ""


        Totale1 = Totale1 & "q/1" & vbCrLf ''apertura cassetto Ingresso primo cassetto
        Totale1 = Totale1 & "q/2" & vbCrLf ''apertura cassetto Ingresso secondo cassetto

        ErroriECR_.Esito = InviaAxon(Totale1)

        Return ErroriECR_
    End Function

    Public Function InviaAxon(ByVal Stringa As String, Optional ByVal AspettaRisposta As Boolean = False) As Int16

        InviaAxon = ECRErrors.NONEseguito

        ' For Ethernet connections the library is tried first. If it throws, execution falls
        ' through to the file exchange below rather than returning an error.
        If Registratore.Connessione = ConnectionType.Ethernet Or Registratore.Connessione = ConnectionType.EthernetUDP Then
            Try
                InviaAxon = InviaAxon_DLL(Stringa, AspettaRisposta, Registratore)
                Exit Function
            Catch ex As Exception

            End Try
        End If

        ' Any exception in the file exchange is swallowed. The result is then whatever was last
        ' assigned, starting from 0.
        Try

            Dim NumScontrino As Integer = 0
            'scrivere su file di testo lo scontrino
            If Registratore.DriverPath <> "" Then
                ' TicketsPath is read once from the ServerDir= line of axonFPiD.ini and kept on
                ' the module copy of the structure. Reading stops at the first empty line, so a
                ' ServerDir entry after a blank line is not found.
                If Registratore.TicketsPath = "" Then
                    If IO.File.Exists(Registratore.DriverPath & "\axonFPiD.ini") Then
                        Dim Buf As String
                        Dim fileB As IO.StreamReader
                        fileB = IO.File.OpenText(Registratore.DriverPath & "\axonFPiD.ini")
                        Buf = fileB.ReadLine()
                        'cerco ServerDir=
                        Do While Buf <> ""
                            If InStr(Buf, "ServerDir=") > 0 Then
                                Registratore.TicketsPath = Mid(Buf, InStr(Buf, "=") + 1)
                                Exit Do
                            End If
                            Buf = fileB.ReadLine()
                        Loop
                        fileB.Close()
                        If Not IO.Directory.Exists(Registratore.TicketsPath) Then
                            Try
                                IO.Directory.CreateDirectory(Registratore.TicketsPath)
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                End If
                If Registratore.TicketsPath <> "" Then
                    ' The ticket counter cycles through 1 to 99 and is stored in nsc.dat. A
                    ' missing file or a stored 99 both give 1 next, so each send writes
                    ' scontrino01.txt to scontrino99.txt in turn and old slots get reused.
                    If IO.File.Exists(Registratore.DriverPath & "\nsc.dat") Then
                        Dim Buf As String
                        Dim fileA As IO.StreamReader
                        fileA = IO.File.OpenText(Registratore.DriverPath & "\nsc.dat")
                        Buf = fileA.ReadLine()
                        fileA.Close()
                        NumScontrino = Val(Buf) + 1
                    End If
                    If NumScontrino >= 100 Or NumScontrino = 0 Then
                        NumScontrino = 1
                    End If
                    Dim file As IO.StreamWriter = IO.File.CreateText(Registratore.DriverPath & "\nsc.dat")
                    file.WriteLine(NumScontrino)
                    file.Close()

                    Dim FileScontrino As String = Registratore.TicketsPath & "\scontrino" & Format(NumScontrino, "00") & ".txt"
                    Dim FileScontrinoResponse As String = Registratore.DriverPath & "\Cartella_LOG\Response_Scontrino" & Format(NumScontrino, "00") & ".xml"

                    ' The old ticket and response files for this slot are deleted first, so a
                    ' response left over from an earlier cycle is never read as the answer to this
                    ' ticket.
                    Try
                        IO.File.Delete(FileScontrino)
                    Catch ex As Exception

                    End Try


                    Try
                        IO.File.Delete(FileScontrinoResponse)
                    Catch ex As Exception

                    End Try

                    file = IO.File.CreateText(FileScontrino)
                    file.Write(Stringa)
                    file.Close()
                    ' In wait mode, success requires a response file containing <ESITO>OK</ESITO>.
                    ' A read that fails while the file is still being written is retried after
                    ' another wait. The deadline is TimeoutScontrino, in the units TimeGet
                    ' returns.
                    If AspettaRisposta Then
                        Dim InizioLoad As Long
                        InizioLoad = TimeGet()
                        Do While 1 = 1
                            If IO.File.Exists(FileScontrinoResponse) Then
                                Aspetta(AttesaScontrino)
                                Try
                                    Dim appo As String = IO.File.ReadAllText(FileScontrinoResponse)
                                    If InStr(appo, "<ESITO>OK</ESITO>") > 0 Then
                                        InviaAxon = ECRErrors.EsitoOK
                                    End If
                                    '' non gestisce gli errori...(se server spento)
                                    Exit Do
                                Catch ex As Exception
                                    Aspetta(AttesaScontrino)
                                End Try
                            Else
                                Aspetta(AttesaScontrino)
                            End If
                            If InizioLoad + TimeoutScontrino < TimeGet() Then
                                InviaAxon = ECRErrors.TimeOut_Risposta
                                Exit Do
                            End If
                        Loop

                        Try
                            IO.File.Delete(FileScontrino)
                        Catch ex As Exception

                        End Try
                    Else
                        ' Without waiting, success only means the ticket file was written. It does
                        ' not mean the device printed it.
                        InviaAxon = ECRErrors.EsitoOK
                    End If
                Else
                    InviaAxon = ECRErrors.PortaNONValida
                End If
            Else
                InviaAxon = ECRErrors.PortaNONValida
            End If

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Stampa giornale di fondo da stringa
    ''' </summary>
    ''' <param name="RegistratoreSet">La porta COM su cui risiede la stampante</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function StampaGiornaleDiFondoAxonFP(ByRef RegistratoreSet As ECRStructure, ByVal DataDal As Date, ByVal DataAl As Date) As ErroriECRStru
        Dim ErroriECR_ As New ErroriECRStru
        Registratore = RegistratoreSet

        Dim Totale1 As String = ""

        ' Both dates are sent as ddMMyyyy.
        Totale1 = "REPRINT:SCONTRINI:DATA" & Format(DataDal, "ddMMyyyy") & ":DATA" & Format(DataAl, "ddMMyyyy") & ":" & vbCrLf

        ErroriECR_.Esito = InviaAxon(Totale1)

        Return ErroriECR_

    End Function

    ''' <summary>
    ''' Comando per scrivere due righe sul display
    ''' </summary>
    ''' <param name="Registratoreset">La porta COM su cui risiede la stampante</param>
    ''' <param name="Riga1">Stringa da scrivere in prima riga</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ScriviDisplayAxonFP(ByRef Registratoreset As ECRStructure, ByVal Riga1 As String, ByVal Riga2 As String) As ErroriECRStru
        Dim ErroriECR_ As New ErroriECRStru

        Registratore = Registratoreset

        Dim Totale1 As String = ""
        Dim n As Integer
        ' The four characters before the last space and the space itself are dropped and one space
        ' is put back. For example "ABCDEFGHIJ 1,00" becomes "ABCDEF 1,00". With no space,
        ' characters 16 to 20 are dropped.
        n = InStrRev(Riga1, " ")
        If n = 0 Then n = 20
        Dim rig As String
        rig = Left(Riga1, Math.Max(n - 5, 0)) & " " & Mid(Riga1, n + 1, 255)
        Totale1 = "7/0/1/" & rig & "/" & vbCrLf
        n = InStrRev(Riga2, " ")
        If n = 0 Then n = 20
        rig = Left(Riga2, Math.Max(n - 5, 0)) & " " & Mid(Riga2, n + 1, 255)
        Totale1 = Totale1 & "7/0/2/" & rig & "/"

        ErroriECR_.Esito = InviaAxon(Totale1)

        Return ErroriECR_

    End Function
    Public Function GetStatoRT_AxonFP(ByRef RegistratoreSet As ECRStructure) As StatoRTStru
        Registratore = RegistratoreSet
        Dim ErroriECR_ As New StatoRTStru
        If Registratore.Connessione = ConnectionType.File Then
            If IO.File.Exists(TmpDir & "\AxonInfo.txt") Then
                IO.File.Delete(TmpDir & "\AxonInfo.txt")
            End If

            Dim Totale1 As String = ""


            ' This uses READINFO:C, where the receipt path uses READINFO:S.
            Totale1 = "READINFO:C;" & TmpDir & "\AxonInfo.txt;" & vbCrLf

            InviaAxon(Totale1)

            ' After a 500 wait, the loop polls 15 times at 1000 intervals for the info file.
            Aspetta(500)

            Dim SecondiCiclo As Int64
            SecondiCiclo = 15
            While 1 = 1
                If IO.File.Exists(TmpDir & "\AxonInfo.txt") Then
                    Dim Buf As String = ""
                    Dim MyFile As IO.StreamReader
                    MyFile = IO.File.OpenText(TmpDir & "\AxonInfo.txt")
                    Do While MyFile.Peek <> -1
                        Buf = MyFile.ReadLine()
                        If Buf <> "" Then
                            If InStr(Buf, "MATRICOLA = ") > 0 Then
                                ErroriECR_.Matricola = Replace(Buf, "MATRICOLA = ", "")
                            ElseIf InStr(Buf, "STATO = ") > 0 Then
                                ErroriECR_.Stato = Replace(Buf, "STATO = ", "")

                                ' Any state other than the two known strings maps to
                                ' Sconosciuto.
                                Select Case ErroriECR_.Stato
                                    Case "IN SERVIZIO"
                                        ErroriECR_.IDStato = StatiRegistratore.InServizio
                                    Case "DISMESSA"
                                        ErroriECR_.IDStato = StatiRegistratore.Dismessa
                                    Case Else
                                        ErroriECR_.IDStato = StatiRegistratore.Sconosciuto

                                End Select


                            ElseIf InStr(Buf, "FILE XML PENDENTI = ") > 0 Then
                                ' CInt throws if the pending-files count is not numeric.
                                ErroriECR_.FilesPendenti = CInt(Replace(Buf, "FILE XML PENDENTI = ", ""))
                            ElseIf InStr(Buf, "OCCUPAZIONE DFGE = ") > 0 Then
                                ErroriECR_.OccupazioneDGFE = Val(Replace(Replace(Buf, "OCCUPAZIONE DFGE = ", ""), "%", ""))
                            ElseIf InStr(Buf, "PROSSIMO AZZERAMENTO = ") > 0 Then

                            ElseIf InStr(Buf, "ULTIMO SCONTRINO FISCALE = ") > 0 Then

                            End If
                        End If
                    Loop
                    MyFile.Close()
                    Exit While
                End If
                Aspetta(1000)
                SecondiCiclo = SecondiCiclo - 1
                If SecondiCiclo = 0 Then
                    Exit While
                End If

            End While
            If ErroriECR_.Matricola <> "" Then ErroriECR_.Esito = ECRErrors.EsitoOK

        Else
            ' An exception from the library returns an empty status structure.
            Try
                ErroriECR_ = GetStatoRT_AxonFP_DLL(Registratore)

            Catch ex As Exception

            End Try
        End If


        Return ErroriECR_
    End Function

    ''' <summary>
    ''' Comando per annullare un documento precedentemente stampato
    ''' </summary>
    ''' <param name="Registratoreset">La porta COM su cui risiede la stampante</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Annullo_AxonFP(ByRef Registratoreset As ECRStructure, ByVal MatricolaAnnullo As String, ByVal DataAnnullo As Date, ByVal Chiusura As Integer, ByVal nScontrino As Integer) As ErroriECRStru
        Dim ErroriECR_ As New ErroriECRStru
        ' The error preset is overwritten by the result of the send.
        ErroriECR_.Esito = ECRErrors.PortaNONValida
        Registratore = Registratoreset

        Dim Totale1 As String = ""

        ' The void command identifies the receipt by date as ddMMyyyy, closure number and receipt
        ' number.
        Totale1 = "+/1/" & Format(DataAnnullo, "ddMMyyyy") & "/" & Val(Chiusura) & "/" & Val(nScontrino) & "/" & vbCrLf

        ErroriECR_.Esito = InviaAxon(Totale1)

        Return ErroriECR_
    End Function
#End Region

    ''' <summary>
    ''' Sends the command text, the same as a ticket file, to IPAddress:SocketPort: over TCP the
    ''' send side is shut after the text and the reply runs to the end of the connection; over UDP
    ''' it is one datagram each way. Without AspettaRisposta it returns "" once sent; with it, the
    ''' reply, or Nothing when none comes within TimeoutScontrino. A failed connection throws.
    ''' </summary>
    Private Function ScambioAxon(ByVal Reg As ECRStructure, ByVal Stringa As String, ByVal AspettaRisposta As Boolean) As String
        Dim Dati() As Byte = Text.Encoding.UTF8.GetBytes(Stringa)
        If Reg.Connessione = ConnectionType.EthernetUDP Then
            Using Udp As New Net.Sockets.UdpClient(Reg.IPAddress, Reg.SocketPort)
                Udp.Send(Dati, Dati.Length)
                If Not AspettaRisposta Then Return ""
                Udp.Client.ReceiveTimeout = TimeoutScontrino
                Dim Mittente As Net.IPEndPoint = Nothing
                Try
                    Return Text.Encoding.UTF8.GetString(Udp.Receive(Mittente))
                Catch ex As Net.Sockets.SocketException
                    Return Nothing
                End Try
            End Using
        End If
        Using Tcp As New Net.Sockets.TcpClient(Reg.IPAddress, Reg.SocketPort)
            Dim Flusso As Net.Sockets.NetworkStream = Tcp.GetStream()
            Flusso.Write(Dati, 0, Dati.Length)
            Tcp.Client.Shutdown(Net.Sockets.SocketShutdown.Send)
            If Not AspettaRisposta Then Return ""
            Flusso.ReadTimeout = TimeoutScontrino
            Try
                Return New IO.StreamReader(Flusso, Text.Encoding.UTF8).ReadToEnd()
            Catch ex As IO.IOException
                Return Nothing
            End Try
        End Using
    End Function

    ''' <summary>
    ''' The value of a "KEY = value" line of an info reply, or "" when the line is missing.
    ''' </summary>
    Private Function InfoAxon(ByVal Risposta As String, ByVal Chiave As String) As String
        For Each Riga As String In Split(Replace(Risposta & "", vbCr, ""), vbLf)
            If Riga.StartsWith(Chiave & " = ") Then Return Mid(Riga, Len(Chiave) + 4)
        Next
        Return ""
    End Function

    ''' <summary>
    ''' InviaAxon over the network, with the results of the file exchange: success once sent when
    ''' no reply is awaited, otherwise success for a reply with ESITO OK, 0 for any other reply and
    ''' a time-out for none. A connection that cannot be opened gives ECRNONinRete.
    ''' </summary>
    Friend Function InviaAxon_DLL(ByVal Stringa As String, ByVal AspettaRisposta As Boolean, ByVal Reg As ECRStructure) As Int16
        Dim Risposta As String
        Try
            Risposta = ScambioAxon(Reg, Stringa, AspettaRisposta)
        Catch ex As Net.Sockets.SocketException
            Return ECRErrors.ECRNONinRete
        End Try
        If Not AspettaRisposta Then Return ECRErrors.EsitoOK
        If Risposta Is Nothing Then Return ECRErrors.TimeOut_Risposta
        If InStr(Risposta, "<ESITO>OK</ESITO>") > 0 Then Return ECRErrors.EsitoOK
        Return ECRErrors.NONEseguito
    End Function

    ''' <summary>
    ''' The serial, closure and next document for the receipt about to print, read with READINFO:S
    ''' as the file exchange reads them; all three stay "" when no serial number comes back.
    ''' </summary>
    Friend Sub GetDatiScontrinoAxon_DLL(ByRef ErroriECR_ As ErroriECRStru, ByVal Reg As ECRStructure)
        Dim Risposta As String = ScambioAxon(Reg, "READINFO:S;" & TmpDir & "\AxonInfo.txt;" & vbCrLf, True)
        If InfoAxon(Risposta, "MATRICOLA") = "" Then Exit Sub
        ErroriECR_.Matricola = InfoAxon(Risposta, "MATRICOLA")
        ErroriECR_.Chiusura = Val(InfoAxon(Risposta, "PROSSIMO AZZERAMENTO"))
        ErroriECR_.nDocumento = Val(InfoAxon(Risposta, "ULTIMO SCONTRINO FISCALE")) + 1
    End Sub

    ''' <summary>
    ''' The RT status read with READINFO:C, as the file exchange reads it; success when a serial
    ''' number comes back.
    ''' </summary>
    Friend Function GetStatoRT_AxonFP_DLL(ByVal Reg As ECRStructure) As StatoRTStru
        Dim Stato As New StatoRTStru
        Dim Risposta As String = ScambioAxon(Reg, "READINFO:C;" & TmpDir & "\AxonInfo.txt;" & vbCrLf, True)
        Stato.Matricola = InfoAxon(Risposta, "MATRICOLA")
        Stato.Stato = InfoAxon(Risposta, "STATO")
        Stato.IDStato = If(Stato.Stato = "IN SERVIZIO", StatiRegistratore.InServizio, If(Stato.Stato = "DISMESSA", StatiRegistratore.Dismessa, StatiRegistratore.Sconosciuto))
        Stato.FilesPendenti = Val(InfoAxon(Risposta, "FILE XML PENDENTI"))
        Stato.OccupazioneDGFE = Val(Replace(InfoAxon(Risposta, "OCCUPAZIONE DFGE"), "%", ""))
        If Stato.Matricola <> "" Then Stato.Esito = ECRErrors.EsitoOK
        Return Stato
    End Function
    ''' <summary>
    ''' RT states read from the info file, as GetDescrizioneStatoRT names them.
    ''' </summary>
    Enum StatiRegistratore
        Sconosciuto = 0
        InServizio = 4
        Dismessa = 5
    End Enum
End Module
