' Turns till operations (sales receipts, returns, non-fiscal prints, readings, closures, drawer
' opening, voids and status queries) into text command scripts for an external fiscal driver,
' exchanged only through files. Every public function first stores the passed ECRStructure in the
' module field Registratore and then calls InviaWinECRCom, which takes its folders from that
' field, so the assignment must come before any send. InviaWinECRCom writes the script as
' scontrinoNN.dat in TicketsPath, with NN rotating from 01 to 99 through a counter in nsc.dat, and
' then polls for the matching .err file: an empty file means success, while any content or a
' timeout means failure. Queries ask the driver, through INFO commands, to write its answers into
' RetDitron.TXT and RetDitron2.TXT under TmpDir, and each answer is then polled for up to one
' second.
Imports System.IO

Module WinEcrComMod
    ''' <summary>
    ''' Shared by all functions: each public entry point overwrites it, and InviaWinECRCom reads
    ''' TicketsPath and DriverPath from it, also adding a trailing backslash to the stored
    ''' DriverPath.
    ''' </summary>
    Private Registratore As ECRStructure
    ''' <summary>
    ''' Maximum number of characters of an article description placed in a vend command; longer
    ''' descriptions are cut, not wrapped.
    ''' </summary>
    Private lx As Short = 50 'Larghezza standard per la descrizione
    ''' <summary>
    ''' Line width used by StampaSuECRWinECRCom; longer non-fiscal lines are split or right-aligned
    ''' to fit this many characters.
    ''' </summary>
    Private Lnf As Short = 41

    Public Declare Function ShellExecute Lib "shell32.dll" _
    Alias "ShellExecuteA" _
    (ByVal hWnd As Integer, _
    ByVal lpOperation As String, _
    ByVal lpFile As String, _
    ByVal lpParameters As String, _
    ByVal lpDirectory As String, _
    ByVal nShowCmd As Integer) As Integer

    ''' <summary>
    ''' Sends the caller's text unchanged as a one-line script, adding only the CRLF terminator; any
    ''' result other than EsitoOK is reported as ECRinErrore.
    ''' </summary>
    Public Function ComandoLiberoWinECRCom(ByRef RegistratoreSet As ECRStructure, ByVal ComandoLibero As String) As ErroriECRStru
        Dim Errore As New ErroriECRStru
        Dim Stringa As String = ""

        'init dati fiscali
        Registratore = RegistratoreSet


        Stringa = ComandoLibero & vbCrLf
        Errore.Esito = InviaWinECRCom(Stringa)
        If Errore.Esito <> ECRErrors.EsitoOK Then
            Errore.Esito = ECRErrors.ECRinErrore
        Else
            Errore.Esito = ECRErrors.EsitoOK
        End If
        Return Errore
    End Function


    ''' <summary>
    ''' Builds a fiscal receipt script from ContoStampa and sends it. With SoloStringa the preamble
    ''' (serial query, return header, drawer) and the send are skipped, closure rows are dropped,
    ''' and only the row commands come back in Errore.Dati; AnnulloManuale_WinECRCom uses this to
    ''' embed the rows in a void. Errore.Esito is then left at its default value.
    ''' </summary>
    Public Function ScontrinoWinEcrCom(ByRef Registratoreset As ECRStructure, ByRef ContoStampa() As ContoStru, ByVal QtaEsplicita As Boolean, ByVal ApriCassetto As Boolean, ByVal Appendice As String, ByVal ClienteCorrenteDoc As ClienteStru, ByVal Barcode As String, Optional ByVal SoloStringa As Boolean = False, Optional LotteryCode As String = "") As ErroriECRStru
        Dim Errore As New ErroriECRStru
        Dim Stringa As String = ""


        'Init dati fiscali
        Registratore = Registratoreset

        Dim nr As Integer
        Dim Desc1 As String
        Dim Rep As Short, Esito As Short
        Dim ChiusuraAggiunta As Boolean
        Dim CkSubt As Boolean
        Dim desc As String
        Dim stsf As Long
        Dim StreamTmp2, StreamTmp As StreamReader

        'DEBUG !!
        ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Inizio scrittura file scontrino")
        ' The device preamble belongs only to a script that is actually sent, never to the
        ' SoloStringa fragment.
        If Not SoloStringa Then


            ' On an RT device the serial number and the last closure/document are read before the
            ' sale, so that the result can report which document this receipt should become. The
            ' old answer files are removed first, so that a file left by an earlier query is not
            ' read as the fresh answer.
            If Registratore.RT = 1 Then
                'RT per avere la Matricola---
                If File.Exists(TmpDir & "\RetDitron.TXT") Then
                    Try
                        File.Delete(TmpDir & "\RetDitron.TXT")
                    Catch
                    End Try
                End If
                If File.Exists(TmpDir & "\RetDitron2.TXT") Then
                    Try
                        File.Delete(TmpDir & "\RetDitron2.TXT")
                    Catch
                    End Try
                End If

                If File.Exists(TmpDir & "\RetDitron.TXT") Then File.Delete(TmpDir & "\RetDitron.TXT")
                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Eliminazione file RetDitron.TXT")
                If File.Exists(TmpDir & "\RetDitron2.TXT") Then File.Delete(TmpDir & "\RetDitron2.TXT")
                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Eliminazione file RetDitron2.TXT")
                Stringa &= "RESPRN" & vbCrLf
                Stringa &= "CLEAR" & vbCrLf
                Stringa &= "Chiave Reg" & vbCrLf
                Stringa &= "INFO CODICE=1, FILE='" & TmpDir & "\RetDitron.TXT'" & vbCrLf
                Stringa &= "INFO CODICE=10, FILE='" & TmpDir & "\RetDitron2.TXT'" & vbCrLf
                Stringa &= "Chiave Reg" & vbCrLf
                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Comando:" & Environment.NewLine & Stringa)
                ' PerTest shortens the wait for the .err reply from 40 to 2 seconds, which is
                ' enough for a short INFO script.
                Esito = InviaWinECRCom(Stringa, True)
                If Esito = ECRErrors.EsitoOK Then
                    stsf = Environment.TickCount
                    ' Polls for up to 1000 ms. Exceptions while the driver is still writing the
                    ' file are swallowed and the read is retried. If the file never appears,
                    ' Matricola stays empty.
                    While (stsf + 1000 > Environment.TickCount)
                        Try
                            If File.Exists(TmpDir & "\RetDitron.TXT") Then
                                StreamTmp = File.OpenText(TmpDir & "\RetDitron.TXT")
                                Desc1 = Trim(StreamTmp.ReadLine())
                                Errore.Matricola = Desc1
                                StreamTmp.Close()
                                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Echo Comando matricola: (" & TmpDir & "\RetDitron.TXT) " & Desc1)
                                Exit While
                            End If
                        Catch

                        End Try
                    End While

                    Desc1 = ""
                    stsf = Environment.TickCount
                    While (stsf + 1000 > Environment.TickCount)
                        Try
                            If File.Exists(TmpDir & "\RetDitron2.TXT") Then
                                StreamTmp2 = File.OpenText(TmpDir & "\RetDitron2.TXT")
                                Desc1 = Trim(StreamTmp2.ReadLine())
                                StreamTmp2.Close()
                                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Echo Comando UltimaChiusura -  UltimoDocumento: (" & TmpDir & "\RetDitron2.TXT) " & Desc1)
                                ' The answer line holds the closure number in characters 1 to 4
                                ' and the last document number in characters 5 to 8. The next
                                ' document is that number plus one, padded to four digits; for
                                ' example, "01230045" gives Chiusura "0123" and nDocumento "0046".
                                Errore.Chiusura = Mid(Desc1, 1, 4)
                                Errore.nDocumento = MyRight("0000" & CStr(Val(Mid(Desc1, 5, 4)) + 1), 4)
                                Exit While
                            End If
                        Catch

                        End Try
                    End While
                End If
            End If

            ' Return (reso) header, driven by the ResoRT_* values. It enters terminal 180, then
            ' supplies the original document's serial, its closure and document numbers as one
            ' eight-character field, and its date as ddMMyy.
            If ResoRT Then

                Dim Data As String = Format(ResoRT_Data, "ddMMyy")

                ' Padded to four digits, so that closure 12 and document 7 become the field
                ' "00120007".
                Dim Chiusura As String = Right("0000" & CStr(ResoRT_Chiusura), 4)
                Dim Documento As String = Right("0000" & CStr(ResoRT_nScontrino), 4)

                Stringa &= "INP TERM=180" & vbCrLf
                Stringa &= "INP TERM=145" & vbCrLf
                Stringa &= "INP ALFA='" & ResoRT_Matricola & "', TERM=145" & vbCrLf
                Stringa &= "INP ALFA='" & Chiusura & Documento & "', TERM=145" & vbCrLf
                Stringa &= "INP NUM=" & Data & ", TERM=145" & vbCrLf
                Stringa &= "CLEAR" & vbCrLf
            End If


            'Apre il cassetto standard
            If ApriCassetto Then
                ' Same key and terminal sequence as ApriCassettoWinECRCom, placed ahead of the
                ' sale in the same script.
                Stringa &= "Chiave Reg" & vbCrLf
                Stringa &= "inp term=37" & vbCrLf
            End If
        Else
            ' Starting empty keeps Dati limited to the row commands that the caller appends into
            ' its own script.
            Stringa = ""
        End If

        ' Lottery code input is added even in SoloStringa mode, whenever the device is RT and a
        ' code was given.
        If Registratore.RT = 1 And Len(LotteryCode) > 0 Then
            Stringa &= "INP TERM=167" & vbCrLf
            Stringa &= "INP ALFA='" & LotteryCode & "', TERM=145" & vbCrLf
        End If


        ' The array may be larger than the receipt: the loop stops at the first Nothing row or
        ' Tipo 0 row, so any rows after that marker are ignored.
        nr = UBound(ContoStampa, 1)
        ChiusuraAggiunta = False
        CkSubt = False
        desc = ""
        For Riga As Integer = 0 To nr
            If IsNothing(ContoStampa(Riga)) OrElse ContoStampa(Riga).Tipo = 0 Then Exit For
            desc = Trim(Replace(UCase(ContoStampa(Riga).Descrizione), "TOTALE", "T0TALE")) 'In caso di sconto globale segnato come TOTALE...
            desc = Replace(PulisciStr(desc), "'", " ") ' an apostrophe would end the quoted field, as in nofis rows

            'Carica reparto di cassa
            Rep = ContoStampa(Riga).RepartoCassa '--> Dato meS x poter testerARE dati ric.
            ' A department of 0 or less is sent as department 1. The same clamp is repeated for
            ' shipping and closure rows.
            If Rep < 1 Then Rep = 1

            'Identifica riga
            Select Case ContoStampa(Riga).Tipo
                Case 1 'Articolo
                    ' Any row other than a subtotal clears CkSubt, so a pending subtotal applies
                    ' only to a discount or shipping row that comes right after it.
                    CkSubt = False
                    Dim strTmp As String = ""
                    strTmp = "vend rep=" & Rep
                    If QtaEsplicita Then
                        ' With explicit quantity, the unit price is Importo divided by Quantita.
                        ' Commas become dots for locales that format decimals with a comma; for
                        ' example, Importo 7.50 and Quantita 3 give "pre=2.50, qty=3.000".
                        strTmp &= ", pre=" & Replace(Format(CDbl(ContoStampa(Riga).Importo / ContoStampa(Riga).Quantita), "0.00"), ",", ".")
                        If ContoStampa(Riga).Quantita <> 1 Then
                            Dim Q As String = Replace(Format(CDbl(ContoStampa(Riga).Quantita), "0.000"), ",", ".")
                            ' The quantity is cut to six characters: 12.5 stays "12.500", but
                            ' 1234.5 becomes "1234.5".
                            If Len(Q) > 6 Then Q = Left(Q, 6)
                            strTmp &= ", qty=" & Q
                        End If
                    Else
                        ' Without explicit quantity, the whole row amount is sent as a single
                        ' price with no qty field.
                        strTmp &= ", pre=" & Replace(Format(CDbl(ContoStampa(Riga).Importo), "0.00"), ",", ".")
                    End If
                    ' The description here is the raw Descrizione, uppercased and cut to lx
                    ' characters, not the cleaned desc; only an apostrophe becomes a space.
                    strTmp = strTmp & ", des='" & Left(Replace(UCase(ContoStampa(Riga).Descrizione), "'", " "), CInt(lx)) & "'"
                    ' NoIva 2 marks the article line with the STOACC flag.
                    If ContoStampa(Riga).NoIva = 2 Then
                        strTmp &= ",STOACC"
                    End If
                    Stringa &= strTmp & vbCrLf

                    ' NoIva 1 sends a second vend line, built from the first with the description
                    ' swapped for OMAGGIO and the OMAGGIO flag appended.
                    If ContoStampa(Riga).NoIva = 1 Then
                        strTmp = Replace(strTmp, Replace(UCase(ContoStampa(Riga).Descrizione), "'", " "), "OMAGGIO")
                        Stringa &= strTmp & ",OMAGGIO"
                        Stringa &= vbCrLf
                    End If

                    ' NoIva 3 follows the same pattern, using the text BUONO MONOUSO and the
                    ' BUOMON flag.
                    If ContoStampa(Riga).NoIva = 3 Then
                        strTmp = Replace(strTmp, Replace(UCase(ContoStampa(Riga).Descrizione), "'", " "), "BUONO MONOUSO")
                        Stringa &= strTmp & ",BUOMON"
                        Stringa &= vbCrLf
                    End If

                Case 2 'Messaggio promozionale
                    CkSubt = False
                    ' Promotional rows use the cleaned desc, so the TOTALE substitution and the
                    ' apostrophe removal apply here.
                    Stringa &= "prmsg riga='" & UCase(desc) & "'" & vbCrLf

                Case 3 'Eseguehora un SubTotale
                    ' A subtotal row emits nothing by itself; it only makes the next discount or
                    ' shipping row send "subt" first.
                    CkSubt = True

                Case 4 'Sconto percentuale
                    If CkSubt Then Stringa &= "subt" & vbCrLf
                    ' Percentage and amount discounts produce the same command, and the sign is
                    ' dropped: an Importo of -3.00 is sent as val=3.00.
                    Stringa &= "sconto val=" & Replace(Format(Math.Abs(ContoStampa(Riga).Importo), "0.00"), ",", ".") & vbCrLf

                Case 5 'Sconto a importo
                    If CkSubt Then Stringa &= "subt" & vbCrLf
                    Stringa &= "sconto val=" & Replace(Format(Math.Abs(ContoStampa(Riga).Importo), "0.00"), ",", ".") & vbCrLf

                Case 6 'Spese di trasporto...
                    If CkSubt Then Stringa &= "subt" & vbCrLf
                    Rep = ContoStampa(Riga).RepartoCassa
                    If Rep < 1 Then Rep = 1
                    ' Shipping is sold as an ordinary article line. Its description is the row's
                    ' Quantita followed by "% ", so Quantita 10 with desc "TRASPORTO" gives
                    ' des='10% TRASPORTO'.
                    Stringa &= "vend rep=" & Rep
                    Stringa &= ", pre=" & Replace(Format(CDbl(ContoStampa(Riga).Importo), "0.00"), ",", ".")
                    Stringa &= ", des='" & CStr(ContoStampa(Riga).Quantita) & "% " & desc & "'"
                    Stringa &= vbCrLf

                Case 7 'Sconto sull'articolo
                    ' Article discounts (Tipo 7) and coupons (Tipo 9) add nothing to the script.
                    Continue For

                Case 9 'Buoni/Coupons
                    Continue For

                Case -1 'Descrizione estesa dell'articolo
                    desc = UCase(desc)
                    CkSubt = False

                    ' An extended description is sent, through terminal 61 and an alpha input,
                    ' only when its cleaned length is exactly 11 or 16; any other length adds
                    ' nothing.
                    If Len(desc) = 11 Or Len(desc) = 16 Then
                        Stringa &= "INP TERM=61" & vbCrLf
                        Stringa &= "INP alfa='" & desc & "',term = 49" & vbCrLf
                    End If

                Case -2 'Chiusura
                    ' In return mode each closure row becomes a bare "chius" with no type or
                    ' amount. Otherwise closure rows are written only when the script is really
                    ' sent.
                    If Not ResoRT Then
                        If Not SoloStringa Then
                            CkSubt = False
                            If Not ChiusuraAggiunta Then
                                ' The attachment section is opened before the first closure only.
                                ' ChiusuraAggiunta then stops the end of the function from adding a second
                                ' closure.
                                If Appendice <> "" Or Barcode <> "" Then
                                    Stringa &= "alleg on" & vbCrLf
                                End If
                            End If
                            ChiusuraAggiunta = True

                            desc = UCase(ContoStampa(Riga).Descrizione)
                            Rep = ContoStampa(Riga).RepartoCassa
                            If Rep < 1 Then Rep = 1
                            ' The payment type T comes from the row's RepartoCassa. The amount is
                            ' added only above 0.005, so a zero or negative amount sends only the
                            ' type.
                            If ContoStampa(Riga).Importo > 0.005 Then
                                Stringa &= "chius T=" & Rep & ", imp=" & Replace(Format(ContoStampa(Riga).Importo, "0.00"), ",", ".") & vbCrLf
                            Else
                                Stringa &= "chius T=" & Rep & vbCrLf
                            End If
                        End If
                    Else
                        Stringa &= "chius " & vbCrLf
                        ChiusuraAggiunta = True

                    End If

                Case -3 'Apertura busta/cashdrawer
                    CkSubt = False
            End Select
        Next

        If SoloStringa Then
            ' Fragment mode ends here with no send; the caller receives the commands in Dati.
            Errore.Dati = Stringa
        Else
            CkSubt = False
            ' With no closure row in the array, a closure of type 1 is added, with the attachment
            ' section opened first when an attachment will follow.
            If Not ChiusuraAggiunta Then
                If Appendice <> "" Or Barcode <> "" Then
                    Stringa &= "alleg on" & vbCrLf
                End If
                Stringa &= "chius T=1" & vbCrLf
            End If

            If Appendice <> "" Or Barcode <> "" Then
                If Appendice <> "" Then
                    ' Each CRLF-separated line of Appendice becomes one attachment line, with
                    ' apostrophes replaced by spaces so that they cannot end the quoted field.
                    Dim arrApp() As String = Split(Appendice, vbCrLf)
                    For Each rig As String In arrApp
                        Stringa &= "alleg riga='" & Replace(rig, "'", " ") & "'" & vbCrLf
                    Next
                End If
                If Barcode <> "" Then
                    ' An all-digit barcode of 8 or 13 characters is sent with barcode=1; any other
                    ' value is sent with barcode=158 plus the scale and option settings.
                    If IsNumeric(Barcode) AndAlso (Len(Barcode) = 8 OrElse Len(Barcode) = 13) Then
                        Stringa &= "alleg riga ='" & Barcode & "', barcode=1" & vbCrLf
                    Else
                        Stringa &= "alleg riga ='" & Barcode & "', barcode=158, Scala=1 ,OPZIONE_1=2" & vbCrLf
                    End If

                End If
                Stringa &= "alleg fine" & vbCrLf
            End If
            ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Comando:" & Environment.NewLine & Stringa)
            'Eseguehora' il comando
            Errore.Esito = InviaWinECRCom(Stringa)
            ' On failure, the serial, closure and document number read in the preamble are
            ' cleared, so that the caller does not link them to a receipt that was not printed.
            If Errore.Esito <> ECRErrors.EsitoOK Then
                Errore.Matricola = ""
                Errore.Chiusura = ""
                Errore.nDocumento = ""
            End If
            ScriviLOG(Now & vbCrLf & "Esito: " & GetEnumDescription(CType(Errore.Esito, ECRErrors)) & vbCrLf & "Matricola: " & Errore.Matricola & vbCrLf & "Chiusura: " & Errore.Chiusura & vbCrLf & "Scontrino: " & Errore.nDocumento & vbCrLf & vbCrLf)
        End If

        Return Errore
    End Function


    ''' <summary>
    ''' Prints a non-fiscal document from CR/LF-separated text, one nofis riga per line between
    ''' "nofis apri" and "nofis chiudi". Text that is blank after removing line breaks returns
    ''' NONEseguito without sending anything.
    ''' </summary>
    Public Function StampaSuECRWinECRCom(ByRef Registratoreset As ECRStructure, ByVal StringaNF As String, ByVal Barcode As String) As ErroriECRStru
        Dim Errore As New ErroriECRStru
        Dim Stringa As String = ""
        Dim Appo As String
        Dim ArrayNF() As String
        Dim nR As Integer
        Dim r As Integer
        Dim strT As String = ""

        'Carica dati fiscali
        Registratore = Registratoreset

        Dim LMax As Integer = Lnf
        Dim pTot As Integer
        Dim strA, strB As String

        Appo = Replace(StringaNF, vbLf, "")
        If Trim(Replace(Appo, vbCr, "")) = "" Then
            Errore.Esito = ECRErrors.NONEseguito
            Return Errore
        End If

        ' LF characters are removed first, so CRLF, CR-only and LF-only input all split on CR.
        ' LF-only text therefore ends up as one long line.
        ArrayNF = Split(Appo, vbCr)
        nR = UBound(ArrayNF, 1)

        strT = "nofis apri" & vbCrLf
        For r = 0 To nR
            'pulisci rirghe
            Appo = RTrim(Replace(UCase(Funzioni.PulisciStrECR(ArrayNF(r))), "TOTALE", "TOT.  "))

            ' An over-long line is split at its last space. The tail keeps that leading space; for
            ' example, a 45-character line whose last space is at position 40 gives a 39-character
            ' head and a 6-character tail.
            If Len(Appo) > LMax Then
                pTot = InStrRev(Appo, " ") ' Ultimo spazio!!!
                ' With no space at all, the split falls just after column Lnf, so the first Lnf
                ' characters form the head and the rest becomes the tail.
                If pTot = 0 Then 'Non ci sono spazi. Tronca secco
                    pTot = LMax + 1
                End If
                strA = RTrim$(Left$(Appo, pTot - 1))
                strB = Mid(Appo, pTot)
                If strB = "---" Then strB = ""
                ' If the head shrank because of spaces before the split point, head and tail fit
                ' on one line, padded so that the tail ends at the last column.
                If Len(strA) + Len(strB) <= LMax Then
                    Appo = strA & Space(LMax - Len(strA) - Len(strB)) & strB
                Else
                    ' Otherwise the head is printed on its own line, and the tail goes on the next
                    ' line right-aligned to Lnf; any tail longer than Lnf keeps only its last Lnf
                    ' characters.
                    If strA = "" Then strA = " "
                    strT = strT & "nofis riga='" & strA & "'" & vbCrLf
                    Appo = Right(Space(LMax) & strB, LMax)
                End If
            End If
            ' Blank lines are sent as a single space, so the quoted field is never empty.
            If Appo = "" Then Appo = " "
            strT = strT & "nofis riga='" & Appo & "'" & vbCrLf
        Next r
        If Barcode <> "" Then
            ' The barcode is added as the last printed line, with barcode=1 and no format check.
            strT &= "nofis riga='" & Barcode & "', barcode=1" & vbCrLf
        End If
        strT = strT & "nofis chiudi" & vbCrLf


        Errore.Esito = InviaWinECRCom(strT)

        Return Errore
    End Function



    ''' <summary>
    ''' Switches to the reading key and runs report 4 for TipoLettura 1, report 3 for 2 and report 2
    ''' for any other value, then returns to the registration key.
    ''' </summary>
    Public Function LetturaFiscaleWinECRCom(ByRef RegistratoreSet As ECRStructure, ByVal TipoLettura As Short) As ErroriECRStru
        Dim Errore As New ErroriECRStru
        Dim Stringa As String = ""

        'Init dati fiscali
        Registratore = RegistratoreSet

        Stringa = "Chiave Lett" & vbCrLf
        Select Case TipoLettura
            Case 1 ' Lettura fiscale
                Stringa &= "report num=4" & vbCrLf
            Case 2 ' Azzeggio Fiscale
                Stringa &= "report num=3" & vbCrLf
            Case Else  'lettura non fiscale
                Stringa &= "report num=2" & vbCrLf
        End Select

        Stringa &= "Chiave Reg" & vbCrLf

        'Eseguehora' il comando
        Errore.Esito = InviaWinECRCom(Stringa)
        Return Errore
    End Function

    ''' <summary>
    ''' Switches to the closure key and runs azzgio type 3 for TipoChiusura 1, type 1 for 2 and type
    ''' 2 for any other value. RT devices also get the Z key and input 99 before the script returns
    ''' to the registration key.
    ''' </summary>
    Public Function ChiusuraFiscaleWinECRCom(ByRef RegistratoreSet As ECRStructure, ByVal TipoChiusura As Short) As ErroriECRStru
        Dim Errore As New ErroriECRStru
        Dim Stringa As String = ""

        'Init dati fiscali
        Registratore = RegistratoreSet

        Stringa = "Chiave Azz" & vbCrLf
        Select Case TipoChiusura
            Case 1 ' chiusura
                Stringa &= "azzgio tipo=3" & vbCrLf
            Case 2 ' Azzeggio Fiscale
                Stringa &= "azzgio tipo=1" & vbCrLf
            Case Else  'Z di stato
                Stringa &= "azzgio tipo=2" & vbCrLf
        End Select
        If Registratore.RT = 1 Then
            Stringa &= "CHIAVE Z" & vbCrLf
            Stringa &= "INP NUM = 99, TERM = 145" & vbCrLf
        End If
        Stringa &= "Chiave Reg" & vbCrLf

        'Eseguehora' il comando
        Errore.Esito = InviaWinECRCom(Stringa)


        Return Errore
    End Function


    ''' <summary>
    ''' Opens the drawer alone: registration key, then terminal 37.
    ''' </summary>
    Public Function ApriCassettoWinECRCom(ByRef RegistratoreSet As ECRStructure) As ErroriECRStru
        Dim Errore As New ErroriECRStru
        Dim Stringa As String = ""

        'Init dati fiscali
        Registratore = RegistratoreSet

        'Apre il cassetto standard
        Stringa &= "Chiave Reg" & vbCrLf
        Stringa &= "inp term=37" & vbCrLf

        'Eseguehora' il comando
        Errore.Esito = InviaWinECRCom(Stringa)


        Return Errore
    End Function


    ''' <summary>
    ''' Sends one script by file exchange and waits for the driver's reply; it returns only EsitoOK
    ''' or ECRinErrore. An empty Stringa sends nothing and returns EsitoOK.
    ''' </summary>
    Public Function InviaWinECRCom(ByVal Stringa As String, Optional ByVal PerTest As Boolean = False) As Short
        Dim Ritorno As Short = ECRErrors.EsitoOK  'Gestione errori

        Dim aExt As String
        aExt = ".dat"
        Dim DirSend As String = Registratore.TicketsPath
        If MyRight(DirSend, 1) <> "\" Then DirSend = DirSend & "\"
        If MyRight(Registratore.DriverPath, 1) <> "\" Then Registratore.DriverPath = Registratore.DriverPath & "\"
        Dim TmpReadStr As String = ""
        Dim numScontrino As Long
        Dim StreamTmp As StreamReader
        Dim StreamNr As StreamWriter
        Dim stsf As Long

        Try

            If Stringa <> "" Then
                'per prima cosa ottiene il n° di file scontrino x evitare che il registratore
                'inzi ad eseguire senza che io abbia ancora ultimato la scrittura del file
                '--
                'leggere il file nsc.dat
                'solo se non lo trova o non è nel range aggiorna/scrive nsc.dat
                '----------
                Dim fi As String
                'Path di scambio
                TmpReadStr = Registratore.DriverPath
                ' The ticket number is the value stored in nsc.dat plus one, and it wraps to 1
                ' when it leaves 1 to 99: a stored 99 gives 100, which becomes 1. A missing
                ' nsc.dat also starts at 1.
                numScontrino = 1
                If File.Exists(TmpReadStr & "nsc.dat") Then
                    StreamTmp = File.OpenText(TmpReadStr & "nsc.dat")
                    numScontrino = CLng(Val(StreamTmp.ReadLine()) + 1)
                    StreamTmp.Close()
                    If numScontrino < 1 Or numScontrino > 99 Then numScontrino = 1
                End If

                ' The counter is saved before the ticket is written, so the next call uses the
                ' next file name even if this send fails.
                StreamNr = File.CreateText(TmpReadStr & "nsc.dat")
                StreamNr.WriteLine(numScontrino)
                StreamNr.Close()

                'Cancella eventuale scontrino giò inviato con lo stesso nome... In questo caso non ho problemi da RT!!!
                Try
                    File.Delete(DirSend & "scontrino" & Format(numScontrino, "00") & aExt)
                Catch ex As Exception
                End Try

                'elimina i file *.err
                For Each fi In Directory.GetFiles(DirSend, "*.err")
                    ' All .err files are removed, so that a reply left from an earlier ticket is
                    ' not taken as the answer to this one.
                    Try
                        File.Delete(fi)
                    Catch
                    End Try
                Next


                'ci sono problemi ... Attendere la risposta del sistema tenuto conto della lunghezza dello scontrino!!!
                Dim dTime As Long = 40000 '(40 sec - Lo Scontrino è pronto dopo max 30/35 secondi)
                ' Normal receipts may wait up to 40000 for the reply, while PerTest queries give
                ' up after 2000; both are compared with TimeGet.
                If PerTest Then dTime = 2000
                ' The ticket file is created only after the counter and cleanup steps, and the
                ' whole script is written in one call.
                StreamNr = File.CreateText(DirSend & "scontrino" & Format(numScontrino, "00") & aExt)
                StreamNr.Write(Stringa)
                StreamNr.Close()

                Aspetta(100)
                stsf = TimeGet()
                While True
                    ' The reply name is spelled with a capital S, which still matches on Windows
                    ' because file names there are case-insensitive.
                    If File.Exists(DirSend & "Scontrino" & Format(numScontrino, "00") & ".err") Then
                        'Il Drive fiscale segnala una risposta.
                        Aspetta(100)
                        Dim l As Long = 0
                        Try
                            StreamTmp = File.OpenText(DirSend & "Scontrino" & Format(numScontrino, "00") & ".err")
                            l = StreamTmp.BaseStream.Length
                            StreamTmp.Close()
                            ' An empty .err file means the driver accepted the script; any content
                            ' is taken as an error. If the file cannot be opened yet, the read is
                            ' retried after 100 ms.
                            If l <> 0 Then
                                Ritorno = ECRErrors.ECRinErrore 'Errore di protocollo...
                            Else
                                Ritorno = ECRErrors.EsitoOK 'Tutto OK
                            End If
                            Exit While
                        Catch
                            Aspetta(100)
                        End Try

                    Else
                        Aspetta(100)
                    End If

                    'controlla errore di timeout
                    If stsf + dTime < TimeGet() Then
                        Ritorno = ECRErrors.ECRinErrore
                        Exit While
                    End If
                End While

            End If

        Catch
            Ritorno = ECRErrors.ECRinErrore 'Scambio file fallito (cartelle mancanti o non scrivibili)
        End Try

        InviaWinECRCom = Ritorno
    End Function


    ''' <summary>
    ''' Queries the RT device state in up to three steps. First come the serial number and last
    ''' closure/document; then, only if a serial arrived, the state code (INFO 19); then the pending
    ''' file count (INFO 20). The first failing step sets Esito, and an empty serial gives
    ''' ECRinErrore.
    ''' </summary>
    Public Function GetStatoRT_WinECRCom(ByRef Registratoreset As ECRStructure, Optional GiaConnesso As Boolean = False) As StatoRTStru

        Dim Ritorno As New StatoRTStru
        Dim TmpReadStr As String = ""
        Dim Stringa As String = ""
        Dim Esito As Short
        Dim Stsf As Long
        Dim StreamTmp As StreamReader

        Registratore = Registratoreset

        '---------------------------------------------------------
        Ritorno.Esito = ECRErrors.EsitoOK
        ' Old answer files are removed, so that only answers written for this query are read.
        If File.Exists(TmpDir & "\RetDitron.TXT") Then
            Try
                File.Delete(TmpDir & "\RetDitron.TXT")
            Catch
            End Try
        End If
        If File.Exists(TmpDir & "\RetDitron2.TXT") Then
            Try
                File.Delete(TmpDir & "\RetDitron2.TXT")
            Catch
            End Try
        End If
        '----------------------------------------------------------
        TmpReadStr = ""
        Stringa = ""
        If File.Exists(TmpDir & "\RetDitron.TXT") Then File.Delete(TmpDir & "\RetDitron.TXT")
        If File.Exists(TmpDir & "\RetDitron2.TXT") Then File.Delete(TmpDir & "\RetDitron2.TXT")
        Stringa &= "RESPRN" & vbCrLf
        Stringa &= "CLEAR" & vbCrLf
        Stringa &= "Chiave Reg" & vbCrLf
        Stringa &= "INFO CODICE=1, FILE='" & TmpDir & "\RetDitron.TXT'" & vbCrLf
        Stringa &= "INFO CODICE=10, FILE='" & TmpDir & "\RetDitron2.TXT'" & vbCrLf
        Stringa &= "Chiave Reg" & vbCrLf

        ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Comando:" & Environment.NewLine & Stringa)
        Esito = InviaWinECRCom(Stringa, True)


        If Esito = ECRErrors.EsitoOK Then
            Stsf = Environment.TickCount
            ' Waits up to one second for the serial number. If it never comes, Matricola stays
            ' empty and the deeper queries are skipped.
            While (Stsf + 1000 > Environment.TickCount)
                Try
                    If File.Exists(TmpDir & "\RetDitron.TXT") Then
                        StreamTmp = File.OpenText(TmpDir & "\RetDitron.TXT")
                        TmpReadStr = Trim(StreamTmp.ReadLine())
                        StreamTmp.Close()
                        Ritorno.Matricola = TmpReadStr
                        ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Echo Comando matricola: (" & TmpDir & "\RetDitron.TXT) " & TmpReadStr)
                        Exit While
                    End If
                Catch

                End Try
            End While

            TmpReadStr = ""
            Stsf = Environment.TickCount
            While (Stsf + 1000 > Environment.TickCount)
                Try
                    If File.Exists(TmpDir & "\RetDitron2.TXT") Then
                        StreamTmp = File.OpenText(TmpDir & "\RetDitron2.TXT")
                        TmpReadStr = Trim(StreamTmp.ReadLine())
                        StreamTmp.Close()
                        Ritorno.UltimaChiusura = Mid(TmpReadStr, 1, 4)
                        ' The first four characters give the last closure, and characters 5 to 8
                        ' plus one give the next document; "00070120" gives "0007" and "0121".
                        Ritorno.UltimoDocumento = MyRight("0000" & CStr(Val(Mid(TmpReadStr, 5, 4)) + 1), 4)
                        ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Echo Comando UltimaChiusura -  UltimoDocumento: (" & TmpDir & "\RetDitron2.TXT) " & TmpReadStr)
                        Exit While
                    End If
                Catch

                End Try
            End While

            'Dentro dovrò uscire con tutto il sistema caricato ! Quindi tento qualche cosa che dia una
            'risposta piu' lunga
            If Ritorno.Matricola <> "" Then '-- Il RT non era empty !!!! Entro nella funzione
                'ok, attiva il Ditron ed è pronto per essere usato ! 
                '-------  Controllo IDStato e FilesPendenti! (E' permessa la 137) ---------
                'elimina TMPDIR & "\RetDitron.TXT"
                If File.Exists(TmpDir & "\RetDitron.TXT") Then
                    Try
                        File.Delete(TmpDir & "\RetDitron.TXT")
                    Catch
                    End Try
                End If
                ' RetDitron.TXT is reused for the state answer, so it is deleted again first, to
                ' avoid reading the serial number as the state.
                Stringa = "INFO CODICE=19, FILE='" & TmpDir & "\RetDitron.TXT'" & vbCrLf
                Stringa &= "Chiave Reg" & vbCrLf

                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Comando:" & Environment.NewLine & Stringa)
                Esito = InviaWinECRCom(Stringa, True)

                If Esito = ECRErrors.EsitoOK Then
                    'Attende la risposta dal Ditron...
                    Stsf = Environment.TickCount
                    While (Stsf + 1000 > Environment.TickCount)
                        Try
                            If File.Exists(TmpDir & "\RetDitron.TXT") Then
                                StreamTmp = File.OpenText(TmpDir & "\RetDitron.TXT")
                                TmpReadStr = Trim(StreamTmp.ReadLine())
                                StreamTmp.Close()
                                ' Val reads the leading number of the answer, so a non-numeric
                                ' answer gives IDStato 0.
                                Ritorno.IDStato = CInt(Val(TmpReadStr))
                                ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Echo Comando IDStato: (" & TmpDir & "\RetDitron.TXT) " & TmpReadStr)
                                Exit While
                            End If
                        Catch

                        End Try
                    End While

                    TmpReadStr = ""
                    'leggo files pendenti!
                    If File.Exists(TmpDir & "\RetDitron.TXT") Then
                        Try
                            File.Delete(TmpDir & "\RetDitron.TXT")
                        Catch
                        End Try
                    End If
                    Stringa = "INFO CODICE=20,  FILE='" & TmpDir & "\RetDitron.TXT'" & vbCrLf
                    Stringa &= "Chiave Reg" & vbCrLf
                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Comando:" & Environment.NewLine & Stringa)
                    Esito = InviaWinECRCom(Stringa, True)

                    If Esito = ECRErrors.EsitoOK Then
                        'Attende la risposta dal Ditron...
                        Stsf = Environment.TickCount
                        ' Unlike the other waits, this loop leaves after its first pass whether or
                        ' not the file existed. Only a read exception leads to another try, within
                        ' the one-second limit.
                        While (Stsf + 1000 > Environment.TickCount)
                            Try
                                If File.Exists(TmpDir & "\RetDitron.TXT") Then
                                    StreamTmp = File.OpenText(TmpDir & "\RetDitron.TXT")
                                    TmpReadStr = Trim(StreamTmp.ReadLine())
                                    Ritorno.FilesPendenti = CInt(Val(TmpReadStr))
                                    StreamTmp.Close()
                                    ScriviLOG(Format(Now, "dd/MM/yyyy HH:mm:ss.fff") & " - Echo Comando FilesPendenti: (" & TmpDir & "\RetDitron.TXT) " & TmpReadStr)
                                End If
                            Catch
                                Continue While
                            End Try
                            Exit While 'Esco comunque senza insistere....
                        End While
                        ' Storage occupancy is not queried, so -1 is set to mark it as
                        ' unavailable.
                        Ritorno.OccupazioneDGFE = -1 'Non disponibile
                    Else
                        Ritorno.Esito = Esito
                    End If
                Else
                    Ritorno.Esito = Esito
                End If
            Else
                Ritorno.Esito = ECRErrors.ECRinErrore 'non ho ricevuto risposta
            End If
        Else
            Ritorno.Esito = Esito
        End If

        ScriviLOG(Now & vbCrLf & "Esito: " & GetEnumDescription(CType(Ritorno.Esito, ECRErrors)) & vbCrLf & "Matricola: " & Ritorno.Matricola & vbCrLf & "Chiusura: " & Ritorno.UltimaChiusura & vbCrLf & "Scontrino: " & Ritorno.UltimoDocumento & vbCrLf & vbCrLf)

        Return Ritorno
    End Function


    ''' <summary>
    ''' Automatic void of an earlier receipt. The device serial is read first, and the DOCANNULLO
    ''' command is sent only when that serial, with spaces removed, equals MatricolaAnnullo. A
    ''' mismatch or a missing answer leaves NONEseguito.
    ''' </summary>
    Public Function Annullo_WinECRCom(ByRef Registratoreset As ECRStructure, ByVal MatricolaAnnullo As String, ByVal DataAnnullo As DateTime, ByVal Chiusura As Integer, ByVal nScontrino As Integer) As ErroriECRStru
        Dim Ritorno As New ErroriECRStru
        Dim ComandoC As String
        Dim StreamTmp As StreamReader

        Ritorno.Esito = ECRErrors.NONEseguito
        Registratore = Registratoreset

        Dim Esito As Short, TmpReadStr As String
        ComandoC = ""
        If File.Exists(TmpDir & "\RetDitron.TXT") Then
            Try
                File.Delete(TmpDir & "\RetDitron.TXT")
            Catch
            End Try
        End If

        ComandoC = "INFO CODICE=1, FILE='" & TmpDir & "\RetDitron.TXT'" & vbCrLf
        ComandoC &= "Chiave Reg" & vbCrLf

        Esito = InviaWinECRCom(ComandoC, True)

        Dim stsf As Long
        TmpReadStr = ""
        If Esito = ECRErrors.EsitoOK Then
            'Attende la risposta dal Ditron...
            stsf = Environment.TickCount
            While (stsf + 1000 > Environment.TickCount)
                Try
                    If File.Exists(TmpDir & "\RetDitron.TXT") Then
                        StreamTmp = File.OpenText(TmpDir & "\RetDitron.TXT")
                        TmpReadStr = Replace(StreamTmp.ReadLine(), " ", "")
                        StreamTmp.Close()
                        Exit While
                    End If
                Catch

                End Try
            End While


            If TmpReadStr = MatricolaAnnullo Then
                ' Document and closure numbers are padded to four digits and the date is sent as
                ' ddMMyy; for example, nScontrino 7 and Chiusura 12 give NUMSCO=0007 and
                ' ZNUMBER=0012.
                ComandoC = "DOCANNULLO NUMSCO=" & MyRight("0000" & CStr(Val(nScontrino)), 4) & _
                ", ZNUMBER=" & MyRight("0000" & CStr(Chiusura), 4) & _
                    ", DATASCO=" & Format(DataAnnullo, "ddMMyy") & ", " &
                    "MATR='" & MatricolaAnnullo & "', " &
                    "AUTOMATICO" & vbCrLf

                Esito = InviaWinECRCom(ComandoC)

                If Esito = ECRErrors.EsitoOK Then
                    Ritorno.Esito = ECRErrors.EsitoOK
                End If

            End If
        End If
        Return Ritorno
    End Function


    ''' <summary>
    ''' Manual void: it enters terminal 188 with the same serial, closure+document and date fields
    ''' as the return header, then repeats the original rows and closes. It returns EsitoOK only
    ''' when the single send succeeds.
    ''' </summary>
    Public Function AnnulloManuale_WinECRCom(ByRef Registratoreset As ECRStructure, ByVal MatricolaAnnullo As String, ByVal DataAnnullo As DateTime, ByVal Chiusura As Integer, ByVal nScontrino As Integer, ByVal Conto() As ContoStru) As ErroriECRStru
        Dim Ritorno As New ErroriECRStru
        Dim ComandoC As String
        Dim Esito As Short

        Ritorno.Esito = ECRErrors.NONEseguito

        Registratore = Registratoreset

        ComandoC = "CLEAR" & vbCrLf
        ComandoC &= "CHIAVE REG" & vbCrLf
        ComandoC &= "INP TERM=188" & vbCrLf
        ComandoC &= "INP TERM=145" & vbCrLf
        ComandoC &= "INP ALFA='" & MatricolaAnnullo & "', TERM=145" & vbCrLf
        ComandoC &= "INP ALFA='" & MyRight("0000" & CStr(Val(Chiusura)), 4) & MyRight("0000" & CStr(Val(nScontrino)), 4) & "', TERM=145" & vbCrLf
        ComandoC &= "INP NUM=" & Format(DataAnnullo, "ddMMyy") & ", TERM=145" & vbCrLf
        ComandoC &= "CLEAR" & vbCrLf

        ' The row commands come from ScontrinoWinEcrCom in SoloStringa mode. That mode drops
        ' closure rows, so this function adds its own CHIUS afterwards.
        ComandoC &= ScontrinoWinEcrCom(Registratore, Conto, False, False, "", New ClienteStru, "", True).Dati

        ComandoC &= "CHIUS" & vbCrLf

        Esito = InviaWinECRCom(ComandoC)
        If Esito = ECRErrors.EsitoOK Then
            Ritorno.Esito = ECRErrors.EsitoOK
        End If
        'Lo posso fare solo se ricevevo .err!! Nello scontrino RT gli dico che è annullo e non wagerro lo scontrino nel file scontrino.DAT
        Return Ritorno
    End Function

End Module
