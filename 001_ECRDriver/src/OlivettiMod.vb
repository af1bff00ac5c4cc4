''' <summary>
''' Drives a fiscal printer by exchanging files: each public function copies the passed ECRStructure
''' into the module-level Registratore, builds semicolon-separated command lines ending in CRLF, and
''' passes them to InviaElaExecute. InviaElaExecute writes the text as a numbered file under
''' DriverPath\EE_IN and waits up to 30 seconds for a reply file of the same name under EE_OUT. It
''' turns that reply into an ErroriECRStru holding the outcome and either the parsed closure and
''' document numbers or the raw reply text. InviaElaExecute and GetMatricola_Olivetti read
''' Registratore instead of taking it as a parameter, so one of the other public functions must
''' assign it before they run. All calls share that field and the Conta.dat slot counter.
''' </summary>
Module OlivettiMod
    ''' <summary>
    ''' Supplies DriverPath to InviaElaExecute and RT to ScontrinoOlivetti; reassigned by every
    ''' public function except GetMatricola_Olivetti and InviaElaExecute, so it holds the settings
    ''' of the latest such caller.
    ''' </summary>
    Dim Registratore As ECRStructure

    ''' <summary>
    ''' Sends the caller's text unchanged plus CRLF in test mode, so the reply text is not parsed
    ''' for numbers; only Esito is copied into the result, and the reply text in Esito.Dati is
    ''' dropped.
    ''' </summary>
    Public Function ComandoLiberoOlivetti(ByRef Registratoreset As ECRStructure, ByVal ComandoLibero As String) As ErroriECRStru
        Registratore = Registratoreset

        Dim ris As ErroriECRStru
        ris = Nothing
        ris.Esito = ECRErrors.EsitoOK

        Dim Esito As ErroriECRStru = InviaElaExecute(ComandoLibero & vbCrLf, True)
        If Esito.Esito = ECRErrors.EsitoOK Then
        End If
        ris.Esito = Esito.Esito


        Return ris
    End Function

    ''' <summary>
    ''' Builds the whole receipt as one batch of lines and sends it in a single exchange; only the
    ''' return-mode pre-commands are sent on their own beforehand.
    ''' </summary>
    Public Function ScontrinoOlivetti(ByRef Registratoreset As ECRStructure, ByRef ContoStampa() As ContoStru, QtaEsplicita As Boolean, ApriCassetto As Boolean, Appendice As String, ClienteCorrenteDoc As ClienteStru, Barcode As String, LotteryCode As String) As ErroriECRStru
        Dim ris As ErroriECRStru
        ris = Nothing
        Dim Stringa As String = ""

        Registratore = Registratoreset

        ' In return mode the original closure and receipt numbers are each zero-padded to four
        ' digits and joined, e.g. closure 12 and receipt 7 give "00120007". The mode-4 line is
        ' sent alone first, and the mode-1 line follows only if it succeeded; any failure returns
        ' before the receipt is sent.
        If ResoRT Then
            Dim mStr As String

            mStr = "5369;4;" & MyRight("0000" & Val(ResoRT_Chiusura), 4) & MyRight("0000" & Val(ResoRT_nScontrino), 4) & ";" & Format(ResoRT_Data, "ddMMyyyy") & ";;1;;Merce resa, prego;8" & vbCrLf
            ris = InviaElaExecute(mStr)
            If ris.Esito = ECRErrors.EsitoOK Then
                mStr = "5369;1;" & MyRight("0000" & Val(ResoRT_Chiusura), 4) & MyRight("0000" & Val(ResoRT_nScontrino), 4) & ";" & Format(ResoRT_Data, "ddMMyyyy") & ";;1;;Merce resa, prego;8" & vbCrLf
                ris = InviaElaExecute(mStr)
                If ris.Esito <> ECRErrors.EsitoOK Then Return ris
                ' The accepted mode-1 line is also placed at the head of the batch, so it reaches
                ' the printer again together with the receipt body.
                Stringa = Stringa & mStr
            Else
                Return ris
            End If
            Stringa = Stringa & "1322;2;2" & vbCrLf
        Else
            Stringa = Stringa & "1322;2" & vbCrLf
        End If

        ' The drawer command travels inside the same batch, ahead of the item lines.
        If ApriCassetto Then Stringa = Stringa & "912;1" & vbCrLf

        'Ora stampo il conto
        Dim cont As Integer
        cont = UBound(ContoStampa)
        Dim ChShow As Boolean = False
        Dim PrimaTotaleScontato As Boolean = False
        Dim DescCliente As String = ""


        ' Rows are read from index 0 until the first Nothing entry or the first row with Tipo 0;
        ' later rows are ignored.
        For i As Integer = 0 To cont
            If IsNothing(ContoStampa(i)) OrElse ContoStampa(i).Tipo = 0 Then Exit For
            ' "TOTALE" in any letter case becomes "T0TALE" with a zero, so no item text carries
            ' that exact word.
            DescCliente = Trim(Replace(ContoStampa(i).Descrizione, "TOTALE", "T0TALE", Compare:=CompareMethod.Text))
            ' Semicolons and line breaks would split the command fields and lines.
            DescCliente = PulisciStr(Replace(Replace(Replace(DescCliente, ";", " "), vbCr, " "), vbLf, " "))

            Dim Rep As Short = CShort(ContoStampa(i).RepartoCassa)
            If Rep < 1 Then Rep = 1

            ' PrimaTotaleScontato is set only by Tipo 3 and cleared by Tipo 1, 2, -1, -3 and
            ' non-return -2 rows; while it is set, every Tipo 4, 5 or 6 row is preceded by
            ' "1332;2".
            Select Case ContoStampa(i).Tipo

                Case 1
                    PrimaTotaleScontato = False
                    Dim Iva As Integer
                    Iva = CInt(ContoStampa(i).IdIVA)
                    ' A missing or non-positive VAT id falls back to 1.
                    If Iva <= 0 Then Iva = 1
                    ' Rows with NoIva 2 emit no 1325 line, only the 1327 line below with third
                    ' field 2.
                    If ContoStampa(i).NoIva <> 2 Then
                        If QtaEsplicita Then
                            ' Amounts are formatted "0.00" and any dot is turned into a comma,
                            ' e.g. 12.5 becomes "12,50". With explicit quantity, Importo 10 and
                            ' Quantita 4 give "4 X 2,5", because the unit price is not formatted
                            ' to two decimals.
                            Stringa = Stringa & "1325;" & Replace(Format(ContoStampa(i).Importo, "0.00"), ".", ",") & ";" & DescCliente & ";" & CStr(Iva) & ";" & Replace(ContoStampa(i).Quantita & " X " & ContoStampa(i).Importo / ContoStampa(i).Quantita, ".", ",") & ";0" & vbCrLf
                        Else
                            Stringa = Stringa & "1325;" & Replace(Format(ContoStampa(i).Importo, "0.00"), ".", ",") & ";" & DescCliente & ";" & CStr(Iva) & ";;0" & vbCrLf
                        End If
                    End If
                    ' NoIva 3, 1 and 2 map to third field 1, 3 and 2 of a 1327 line carrying the
                    ' absolute amount; any other NoIva adds no such line.
                    If ContoStampa(i).NoIva = 3 Then
                        Stringa = Stringa & "1327;" & Replace(Format(Math.Abs(ContoStampa(i).Importo), "0.00"), ".", ",") & ";1;" & vbCrLf
                    ElseIf ContoStampa(i).NoIva = 1 Then
                        Stringa = Stringa & "1327;" & Replace(Format(Math.Abs(ContoStampa(i).Importo), "0.00"), ".", ",") & ";3;" & vbCrLf
                    ElseIf ContoStampa(i).NoIva = 2 Then
                        Stringa = Stringa & "1327;" & Replace(Format(Math.Abs(ContoStampa(i).Importo), "0.00"), ".", ",") & ";2;" & vbCrLf
                    End If

                Case 2
                    PrimaTotaleScontato = False
                    ' Free-text rows are uppercased and sent as a 112 line.
                    Stringa = Stringa & "112;" & UCase(DescCliente) & ";0;1;1" & vbCrLf
                Case 3 'sconto percentuale
                    PrimaTotaleScontato = True
                Case 4 'sconto
                    If PrimaTotaleScontato Then
                        Stringa = Stringa & "1332;2" & vbCrLf
                    End If
                    Stringa = Stringa & "1327;" & Replace(Format(Math.Abs(ContoStampa(i).Importo), "0.00"), ".", ",") & ";" & vbCrLf

                Case 5 'sconto %
                    If PrimaTotaleScontato Then
                        Stringa = Stringa & "1332;2" & vbCrLf
                    Else
                    End If
                    Stringa = Stringa & "1327;" & Replace(Format(Math.Abs(ContoStampa(i).Importo), "0.00"), ".", ",") & ";" & vbCrLf
                Case 6
                    If PrimaTotaleScontato Then
                        Stringa = Stringa & "1332;2" & vbCrLf
                    Else
                    End If
                    ' Tipo 6 differs from Tipo 4 and 5 only in using 1328 instead of 1327.
                    Stringa = Stringa & "1328;" & Replace(Format(Math.Abs(ContoStampa(i).Importo), "0.00"), ".", ",") & ";" & vbCrLf
                ' Tipo 7, Tipo 9 and any Tipo not listed emit nothing.
                Case 7 'totale parziale
                Case 9 'Numerovenduto
                Case -1 'Piva CF
                    DescCliente = UCase(DescCliente)
                    PrimaTotaleScontato = False
                    ' A fixed label line is printed first, then the uppercased value on its own
                    ' 112 line.
                    Stringa = Stringa & "112;pIVA/CF;0;1;1" & vbCrLf
                    Stringa = Stringa & "112;" & DescCliente & ";0;1;1" & vbCrLf
                Case -2 'Nome cliente


                    ' In return mode the 1329 line carries no amount and no department. ChShow
                    ' records that a 1329 line was emitted, so the fallback after the loop is
                    ' skipped.
                    If ResoRT Then
                        Stringa = Stringa & "1329;;" & vbCrLf
                        ChShow = True
                    Else
                        PrimaTotaleScontato = False
                        If Not ChShow Then
                        End If
                        ChShow = True
                        Dim Rep2 As Short = CShort(ContoStampa(i).RepartoCassa)
                        If Rep2 < 1 Then Rep2 = 1

                        ' The amount is sent only when above 0.005, and the department is at least
                        ' 1: Importo 20 with RepartoCassa 0 gives "1329;20,00;1", while Importo 0
                        ' gives "1329;;1".
                        Stringa = Stringa & "1329;" & IIf(ContoStampa(i).Importo > 0.005, Replace(Format(ContoStampa(i).Importo, "0.00"), ".", ","), "") & ";" & Rep2 & vbCrLf

                    End If
                Case -3 'Indirizzo cliente, annullato
                    PrimaTotaleScontato = False
                Case Else

            End Select
        Next i

        PrimaTotaleScontato = False
        ' Without any -2 row the batch gets "5329;;1" in place of a 1329 line.
        If Not ChShow Then Stringa = Stringa & "5329;;1" & vbCrLf

        ' The lottery line is added only for a non-empty code, just before the closing line.
        If LotteryCode <> "" Then
            Stringa = Stringa & "1032;;0;" & LotteryCode & vbCrLf
        End If
        Stringa = Stringa & "1323" & vbCrLf
        Dim esito As ErroriECRStru
        ' Sent without test mode, so the reply's "Numero Scontrino" is parsed into Chiusura and
        ' nDocumento.
        esito = InviaElaExecute(Stringa)

        ris.Esito = esito.Esito

        ' Closure and document numbers are copied, and the serial is fetched through a second
        ' exchange, only for RT 1 with a successful send; otherwise those fields keep their
        ' defaults.
        If Registratore.RT = 1 AndAlso ris.Esito = ECRErrors.EsitoOK Then
            ris.Chiusura = esito.Chiusura
            ris.nDocumento = esito.nDocumento
            ris.Matricola = GetMatricola_Olivetti()
        End If

        ' The log entry is written whatever the outcome, with empty or zero fields when nothing
        ' was copied.
        ScriviLOG(Now & vbCrLf & "Esito: " & GetEnumDescription(Of ECRErrors)(CType(ris.Esito, ECRErrors)) & vbCrLf & "Matricola: " & ris.Matricola & vbCrLf & "Chiusura: " & ris.Chiusura & vbCrLf & "Scontrino: " & ris.nDocumento & vbCrLf & vbCrLf)

        Return ris
    End Function

    ''' <summary>
    ''' Uses the same two-step pattern as a return: the mode-4 line is sent first, and only on
    ''' success the mode-1 line. If the first step fails, the result stays NONEseguito; otherwise it
    ''' is entirely the second exchange's result.
    ''' </summary>
    Public Function Annullo_Olivetti(ByRef Registratoreset As ECRStructure, ByVal DataAnnullo As Date, ByVal Chiusura As Integer, ByVal nScontrino As Integer) As ErroriECRStru
        Dim ris As ErroriECRStru
        ris = Nothing
        ris.Esito = ECRErrors.NONEseguito

        Registratore = Registratoreset

        ' Closure 5 and receipt 123 give "00050123", followed by the date as ddMMyyyy.
        Dim Stringa As String = "5368;4;1;;" & MyRight("0000" & Val(Chiusura), 4) & MyRight("0000" & Val(nScontrino), 4) & ";" & Format(DataAnnullo, "ddMMyyyy") & ";;Scontrino annullato;8" & vbCrLf

        If InviaElaExecute(Stringa).Esito = ECRErrors.EsitoOK Then
            Stringa = "5368;1;1;;" & MyRight("0000" & Val(Chiusura), 4) & MyRight("0000" & Val(nScontrino), 4) & ";" & Format(DataAnnullo, "ddMMyyyy") & ";;Scontrino annullato;8" & vbCrLf
            ris = InviaElaExecute(Stringa)
        End If

        Return ris
    End Function

    ''' <summary>
    ''' Prints free text as a non-fiscal document: an opening line, one 112 line per input line
    ''' wrapped to 20 columns, and a closing line, all sent in one exchange.
    ''' </summary>
    Public Function StampaSuECROlivetti(ByRef Registratoreset As ECRStructure, StringaNF As String) As ErroriECRStru

        Dim ris As ErroriECRStru
        ris = Nothing
        Registratore = Registratoreset
        Dim Stringa As String

        '*****************FATTURA *******************
        Dim NonFiscale As String
        NonFiscale = UCase(Replace(StringaNF, vbLf, ""))

        ' Text made only of CR, LF and spaces counts as success without any exchange.
        If Trim(Replace(NonFiscale, vbCr, "")) = "" Then
            ris.Esito = ECRErrors.EsitoOK
        Else
            '*******************************************
            '*********** Apro NON FISCALE **************
            '*******************************************
            Stringa = "1320;1;" & vbCrLf
            '**********************************************

            '*******************************
            '**** Stampo le informazioni ***
            '*******************************
            Dim dimDesc As Integer = 20
            Dim Dati() As String
            Dim Cont As Integer, Pos As Integer
            Dim otempStr As String, StrC1 As String, StrC2 As String
            NonFiscale = Replace(StringaNF, vbLf, "")
            Funzioni.PulisciStrECR(NonFiscale)

            If Trim(Replace(NonFiscale, vbCr, "")) = "" Then
                Return ris
            Else
                ' Input lines are split on CR alone; LF was already removed.
                Dati = Split(NonFiscale, vbCr)
                For Cont = 0 To UBound(Dati)
                    ' Each line has semicolons turned into spaces, is cleaned and uppercased, and
                    ' has trailing spaces trimmed. "TOTALE" becomes "TOT.  ", which has the same
                    ' six characters, so the line width is unchanged.
                    NonFiscale = RTrim(Replace(UCase(Funzioni.PulisciStrECR(Replace(Dati(Cont), ";", " "))), "TOTALE", "TOT.  "))
                    otempStr = NonFiscale
                    ' Lines over 20 characters are split at the last space; StrC2 keeps that
                    ' space. "IMPORTO DOVUTO EURO 125,00" (26) gives StrC1 "IMPORTO DOVUTO EURO"
                    ' (19) and StrC2 " 125,00" (7).
                    If Len(NonFiscale) > dimDesc Then
                        Pos = InStrRev(NonFiscale, " ")
                        ' With no space, Pos 21 makes a hard cut: the first 20 characters and then
                        ' the rest.
                        If Pos = 0 Then Pos = dimDesc + 1
                        StrC1 = RTrim(Left(NonFiscale, Pos - 1))
                        StrC2 = Mid(NonFiscale, Pos)
                        ' The parts fit only when trimming StrC1 freed room. "NOTE" followed by 12
                        ' spaces and "FINE1" (21 characters) gives "NOTE" (4) and " FINE1" (6),
                        ' padded to exactly 20.
                        If Len(StrC1) + Len(StrC2) <= dimDesc Then
                            otempStr = StrC1 & Space(dimDesc - Len(StrC1) - Len(StrC2)) & StrC2
                        Else
                            ' Otherwise StrC1 goes out as its own line, which may itself exceed
                            ' 20, and StrC2 is right-aligned in 20 columns; Right keeps only its
                            ' last 20 characters if it is longer.
                            otempStr = StrC1
                            Stringa = Stringa & "112;" & otempStr & ";0;1;1" & vbCrLf
                            otempStr = Right(Space(dimDesc) & StrC2, dimDesc)
                        End If
                    End If
                    Stringa = Stringa & "112;" & otempStr & ";0;1;1" & vbCrLf
                Next Cont
                '*******************************
                '*******************************
            End If
            '**********************************************

            '*******************************************
            '*********** Chiudo NON FISCALE ************
            '*******************************************
            Stringa = Stringa & "1321" & vbCrLf
            '**********************************************

            ris.Esito = InviaElaExecute(Stringa).Esito
        End If

        Return ris
    End Function


    ''' <summary>
    ''' TipoLettura is not used; the same read command is always sent.
    ''' </summary>
    Public Function LetturaFiscaleOlivetti(ByRef RegistratoreSet As ECRStructure, ByVal TipoLettura As Short) As ErroriECRStru

        Dim ris As ErroriECRStru
        ris = Nothing
        Registratore = RegistratoreSet

        'Leggi F: carattere F   X: carattere X   Z: carattere Z; oppure: 1070;10
        Dim Stringa As String = ""


        Stringa = "1070;10" & vbCrLf

        Dim Esito As ErroriECRStru = InviaElaExecute(Stringa)
        ris.Esito = Esito.Esito

        Return ris

    End Function
    Public Function ChiusuraFiscaleOlivetti(ByRef RegistratoreSet As ECRStructure) As ErroriECRStru

        Dim ris As ErroriECRStru
        ris = Nothing
        Registratore = RegistratoreSet
        Dim Stringa As String


        ' Both commands go in one request file and are handled in one exchange, so only one
        ' outcome comes back.
        Stringa = "1080;10" & vbCrLf & "1081" & vbCrLf
        Dim Esito As ErroriECRStru = InviaElaExecute(Stringa)
        ris.Esito = Esito.Esito

        Return ris
    End Function

    Public Function ApriCassettoOlivetti(ByRef RegistratoreSet As ECRStructure) As ErroriECRStru
        Dim ris As ErroriECRStru
        ris = Nothing
        Registratore = RegistratoreSet
        Dim Stringa As String


        ' Same drawer command that ScontrinoOlivetti can add to a receipt, sent here on its own.
        Stringa = "912;1" & vbCrLf
        Dim Esito As ErroriECRStru = InviaElaExecute(Stringa)
        ris.Esito = Esito.Esito

        Return ris
    End Function

    Public Function GetStatoRT_Olivetti(ByRef Registratoreset As ECRStructure) As StatoRTStru
        Registratore = Registratoreset
        Dim ris As StatoRTStru
        ris = Nothing

        ' Test mode keeps the raw reply text, which is then searched for the first line containing
        ' "R = 5300".
        Dim Esito As ErroriECRStru = InviaElaExecute("5300;1" & vbCrLf, True)
        ris.Esito = Esito.Esito
        If Esito.Esito = ECRErrors.EsitoOK Then
            '*** Stato ***
            Dim Righe() As String, Dati() As String, Riga As String
            Righe = Split(Esito.Dati, vbCrLf)
            For Each Riga In Righe
                If InStr(Riga, "R = 5300") > 0 Then
                    Dati = Split(Riga, ";")
                    ' The fourth ';' field is mapped to IDStato: 0→5, 1→0, 2→2, 3→3, 4→4, 5→5,
                    ' 16→0, 255→0. Any other value leaves IDStato at its default.
                    Select Case Val(Dati(3))
                        Case 0 'Stato iniziale (senza scontrino aperto)
                            ris.IDStato = 5 'Stato che non ha senso per Olivetti
                        Case 1 'Fiscale (aperto)
                            ris.IDStato = 0 'Parlante fiscale aperto
                        Case 2 'Non fiscale (aperto)
                            ris.IDStato = 2 'Non fiscale aperto
                        Case 3 'Fiscale (in emissione)
                            ris.IDStato = 3 'StatoRTenim - Scontrino in fase di emissione
                        Case 4 'Merce in vendita o pagamento (emissione)
                            ris.IDStato = 4 'StatoRTfineemis - Pagamento scontrino (attende importo)
                        Case 5 'Totale in corso (emissione)
                            ris.IDStato = 5 'Stato che non ha senso per Olivetti
                        Case 16 'RT in attesa di connessione per trasmettere
                            ris.IDStato = 0 'Stato che non ha senso per Olivetti
                        Case 255 'Stato sconosciuto
                            ris.IDStato = 0 'Stato che non ha senso per Olivetti
                    End Select
                    Exit For
                End If
            Next
        End If

        ' The serial query does not change ris.Esito; if it fails, Matricola stays empty.
        Esito = InviaElaExecute("5300;2" & vbCrLf, True)
        If Esito.Esito = ECRErrors.EsitoOK Then
            '*** Stato ***
            Dim Righe() As String, Dati() As String, Riga As String
            Righe = Split(Esito.Dati, vbCrLf)
            For Each Riga In Righe
                If InStr(Riga, "R = 5300") > 0 Then
                    Dati = Split(Riga, ";")
                    ris.Matricola = Trim(Dati(3))
                    Exit For
                End If
            Next
        End If

        ' Both fields are set to -1 unconditionally; no reply is read for them.
        ris.OccupazioneDGFE = -1
        ris.FilesPendenti = -1

        Return ris
    End Function

    ''' <summary>
    ''' Uses whatever Registratore was last assigned. Returns "" when the query fails or no "R =
    ''' 5300" line is found; otherwise returns the trimmed fourth field.
    ''' </summary>
    Public Function GetMatricola_Olivetti() As String
        Dim Matricola As String = ""
        Dim Esito As ErroriECRStru = InviaElaExecute("5300;2" & vbCrLf, True)
        If Esito.Esito = ECRErrors.EsitoOK Then
            '*** Stato ***
            Dim Righe() As String, Dati() As String, riga As String
            Righe = Split(Esito.Dati, vbCrLf)
            For Each riga In Righe
                If InStr(riga, "R = 5300") > 0 Then
                    Dati = Split(riga, ";")
                    Matricola = Trim(Dati(3))
                    Exit For
                End If
            Next
        End If
        Return Matricola
    End Function


    ''' <summary>
    ''' The result stays NONEseguito if DriverPath does not exist, EE_IN cannot be made, or no reply
    ''' appears within 30 seconds. Test mode returns the raw reply in Dati instead of parsing
    ''' receipt numbers.
    ''' </summary>
    Public Function InviaElaExecute(Stringa As String, Optional Test As Boolean = False) As ErroriECRStru
        Dim ris As ErroriECRStru
        ris = Nothing
        ris.Esito = ECRErrors.NONEseguito


        If IO.Directory.Exists(Registratore.DriverPath) Then

            '***** Elimino /aggiungo directory ******''
            Try
                ' Errors here are swallowed; the next check decides whether to continue. Only
                ' EE_IN is created; EE_OUT is only read from.
                IO.Directory.CreateDirectory(Registratore.DriverPath & "\EE_IN")
            Catch ex As Exception

            End Try
            If IO.Directory.Exists(Registratore.DriverPath & "\EE_IN") Then
                '**** Pulizia Cartelle *********

                '***** Codice per prelevare i file ************
                Dim cont As Integer = 0
                ' Conta.dat holds the last slot used, and slots cycle through 1 to 99. A stored 7
                ' yields Scontrino08.txt, a stored 99 wraps to Scontrino01.txt, and unreadable
                ' content counts as 0 and yields 1.
                If IO.File.Exists(Registratore.DriverPath & "\Conta.dat") Then cont = Val(IO.File.ReadAllText(Registratore.DriverPath & "\Conta.dat"))
                cont += 1
                If cont > 99 OrElse cont < 0 Then cont = 1
                Dim PathIN As String = Registratore.DriverPath & "\EE_IN\Scontrino" & MyRight("00" & cont, 2) & ".txt"
                Dim Pathout As String = Registratore.DriverPath & "\EE_OUT\Scontrino" & MyRight("00" & cont, 2) & ".txt"
                '********************************************''
                If IO.File.Exists(PathIN) Then
                    Try
                        ' Stale request and reply files from an earlier use of this slot are
                        ' removed, so an old reply cannot be taken for the new one.
                        IO.File.Delete(PathIN)
                    Catch ex As Exception
                    End Try
                End If
                If IO.File.Exists(Pathout) Then
                    Try
                        IO.File.Delete(Pathout)
                    Catch ex As Exception
                    End Try
                End If
                'inserisco un ritardo
                Aspetta(100)
                '***********************************************

                'Copio il contenuto dello scontrino
                IO.File.WriteAllText(PathIN, Stringa)
                Aspetta(100)
                ' The counter is saved only after the request file was written; a failed write
                ' throws out of the function and leaves the counter unchanged.
                IO.File.WriteAllText(Registratore.DriverPath & "\Conta.dat", cont)

                '***********************************************
                '***********************************************

                'Inizio a controllare se esiste il file che voglio stia sul disco
                Dim TempoDiRitardo As Long = Environment.TickCount
                'Controllo se esiste il file di risposta per almeno 30 secondi
                While TempoDiRitardo + 30000 > Environment.TickCount
                    'Aspetto qualche istante prima di effettuare il controllo
                    Aspetta(100)
                    Try
                        ' Polls about every 100 ms. Exceptions, such as a reply file still being
                        ' written, are swallowed and the check is retried until 30 seconds have
                        ' passed.
                        If IO.File.Exists(Pathout) Then
                            'Sono sicuro che esiste il file, ma potrebbe essere ancora in fase di scrittura
                            'mi attendo quindi qualche istante per consentire la finalizzazione dello stesso
                            Aspetta(100)
                            'Uso un controllo veloce per capire se il file contiene l'esito OK e nel caso faccio una ricerca attenta
                            Dim Risp As String = IO.File.ReadAllText(Pathout)
                            ' Any reply file ends the wait; only the substring "ESITO : OK" gives
                            ' EsitoOK, and any other content gives NONEseguito.
                            If InStr(Risp, "ESITO : OK") > 0 Then
                                ris.Esito = ECRErrors.EsitoOK
                                If Not Test Then
                                    If InStr(Risp, "Numero Scontrino :") > 0 Then
                                        ' The value starts 19 characters after the marker's first
                                        ' letter, one past its colon, and runs to the next CRLF.
                                        ' "Numero Scontrino : 0012-0034" gives Chiusura 12 and
                                        ' nDocumento 34.
                                        Dim T As String = Mid(Risp, InStr(Risp, "Numero Scontrino :") + 19)
                                        T = Mid(T, 1, InStr(T, vbCrLf) - 1)
                                        Dim Dati() As String
                                        Dati = Split(T, "-")
                                        ris.Chiusura = Val(Dati(0))
                                        ris.nDocumento = Val(Dati(1))
                                    End If
                                Else
                                    ris.Dati = Risp
                                End If
                            Else
                                ris.Esito = ECRErrors.NONEseguito
                            End If
                            Exit While
                        End If
                    Catch

                    End Try

                End While

                'Ora cancello il file
                If IO.File.Exists(PathIN) Then
                    ' Only the request file is deleted here; the reply stays until this slot is
                    ' used again.
                    Try
                        IO.File.Delete(PathIN)
                    Catch ex As Exception
                    End Try
                End If

            End If

        End If
        Return ris
    End Function

End Module
