Imports System.Globalization

''' <summary>
''' Plain stand-in for CustomRT.exe, Custom's program that drives a Custom RT printer through
''' GP_DATI for H2000RT's clsCustomGpDati (printer type 4); built as CustomRT.exe by its own project
''' (CustomRT.vbproj). Like the real one it runs once per job: no argument prints CustomRT.txt, -S
''' opens the drawer, -K closes the day, -L reads it, -TC reports the state, -N:&lt;reference&gt;
''' voids and -O:&lt;reference&gt; refunds a receipt.
''' It reads CustomRT.ini from its own folder and CustomRT.txt from DIRDATI, checks both, keeps its
''' state (serial, last closure, receipt counter, and one line per receipt issued: its reference
''' "closure receipt ddMMyy" = Emesso or Annullato) in CustomRT.stato in its own folder and writes its
''' answer to Stato.log in the working folder: "00" and the data of the job's layout, or a two-digit
''' error code and the message, ended by one line feed. A journal line per job goes to
''' CustomRT.log in the ini's PathLog. Test hooks, keys of CustomRT.stato: InServizio=0 (out of
''' service: documents and closures refused) and Errore=&lt;text&gt; (the next job answers it).
''' </summary>
Public Class CustomRT
    ''' <summary>Record after the row code: description 30, price 8, quantity 6, "000", department 3, two spaces.</summary>
    Private Const LunghezzaRiga As Integer = 52
    ''' <summary>The row codes clsBillRow writes: the CONTODETTTYPE numbers of clsRtPrinter.</summary>
    Private Shared ReadOnly CodiciRiga As String() = {"1", "2", "3", "4", "5", "6", "7", "9", "-1", "-2", "-3"}

    Private ReadOnly Cartella As String
    Private ReadOnly Stato As New Dictionary(Of String, String) From {{"Matricola", "99CRT000001"}, {"Chiusura", "0"}, {"Scontrino", "0"}, {"InServizio", "1"}, {"Errore", ""}}
    Private Ini As Dictionary(Of String, String)

    Public Shared Function Main(args As String()) As Integer
        Dim Lavoro As New CustomRT(Path.GetDirectoryName(GetType(CustomRT).Assembly.Location))
        Return If(Lavoro.Esegui(If(args.Length > 0, args(0), "")).StartsWith("00"), 0, 1)
    End Function

    Private Sub New(Cartella As String)
        Me.Cartella = Cartella
        If File.Exists(Path.Combine(Cartella, "CustomRT.stato")) Then
            For Each Riga In File.ReadAllLines(Path.Combine(Cartella, "CustomRT.stato"))
                If Riga.Contains("=") Then Stato(Riga.Substring(0, Riga.IndexOf("="))) = Riga.Substring(Riga.IndexOf("=") + 1)
            Next
        End If
    End Sub

    ''' <summary>Runs one job, writes Stato.log, the journal and the state; returns the answer.</summary>
    Private Function Esegui(Comando As String) As String
        Dim Risposta As String, Totale As String = ""
        Try
            LeggiIni()
            If Stato("Errore") <> "" Then
                Risposta = "09" & Stato("Errore")
                Stato("Errore") = ""
            ElseIf Comando = "-S" Then
                Risposta = "00"
            ElseIf Comando = "-L" Then
                Risposta = "00" & (CInt(Stato("Chiusura")) + 1).ToString("0000") & CInt(Stato("Scontrino")).ToString("0000")
            ElseIf Comando = "-TC" Then
                ' Layout G: state 0, serial (11), date (10), three flags 0, in service (offset 27),
                ' receipts since the closure (6), four flags 0.
                Risposta = "000" & Stato("Matricola").PadRight(11).Substring(0, 11) & Date.Today.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) &
                    "000" & Stato("InServizio") & CInt(Stato("Scontrino")).ToString("000000") & "0000"
            ElseIf Stato("InServizio") <> "1" Then
                Risposta = "05Cassa fuori servizio"
            ElseIf Comando = "-K" Then
                Stato("Chiusura") = CInt(Stato("Chiusura")) + 1
                Stato("Scontrino") = 0
                Risposta = "00" & CInt(Stato("Chiusura")).ToString("0000")
            ElseIf Comando = "" OrElse Comando.StartsWith("-N:") OrElse Comando.StartsWith("-O:") Then
                Risposta = If(Comando = "", "", Riferimento(Comando.Substring(1, 1), Comando.Substring(3)))
                If Risposta = "" AndAlso Not Comando.StartsWith("-N:") Then
                    Dim Conto = LeggiConto()
                    Risposta = Conto.Item1
                    If Risposta = "" Then Totale = "totale=" & Conto.Item2
                End If
                If Risposta = "" Then
                    Stato("Scontrino") = CInt(Stato("Scontrino")) + 1
                    Risposta = "00" & (CInt(Stato("Chiusura")) + 1).ToString("0000") & CInt(Stato("Scontrino")).ToString("0000") &
                        Date.Today.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & Stato("Matricola")
                    If Comando = "" Then Stato(Risposta.Substring(2, 8) & Date.Today.ToString("ddMMyy", CultureInfo.InvariantCulture)) = "Emesso"
                    If Comando.StartsWith("-N:") Then Stato(Comando.Substring(3, 14)) = "Annullato"
                End If
            Else
                Risposta = "01Comando sconosciuto " & Comando
            End If
        Catch ex As Exception
            Risposta = "04" & ex.Message
        End Try
        File.WriteAllText(Path.Combine(Directory.GetCurrentDirectory(), "Stato.log"), Risposta & vbLf)
        File.WriteAllLines(Path.Combine(Cartella, "CustomRT.stato"), Stato.Select(Function(Voce) Voce.Key & "=" & Voce.Value))
        If Ini IsNot Nothing AndAlso Ini.ContainsKey("CFGLOG|AbilitaLog") AndAlso Ini("CFGLOG|AbilitaLog") = "1" Then
            Dim Registro As String = Percorso(Ini("CFGLOG|PathLog"))
            Directory.CreateDirectory(Registro)
            File.AppendAllText(Path.Combine(Registro, "CustomRT.log"), If(Comando = "", "STAMPA", Comando) & "|" & Risposta & If(Totale = "", "", "|" & Totale) & vbLf)
        End If
        Return Risposta
    End Function

    ''' <summary>Reads CustomRT.ini (keys as "SECTION|Key") and checks the connection and data folder.</summary>
    Private Sub LeggiIni()
        Dim Sezione As String = ""
        Ini = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each Riga In File.ReadAllLines(Path.Combine(Cartella, "CustomRT.ini"))
            If Riga.Trim.StartsWith("[") Then
                Sezione = Riga.Trim.Trim("["c, "]"c)
            ElseIf Riga.Contains("=") Then
                Ini(Sezione & "|" & Riga.Substring(0, Riga.IndexOf("=")).Trim) = Riga.Substring(Riga.IndexOf("=") + 1).Trim
            End If
        Next
        Dim Porta As Integer
        If Not Ini.ContainsKey("CFGCONNECTION|Type") Then Throw New Exception("CustomRT.ini senza CFGCONNECTION Type")
        If Ini("CFGCONNECTION|Type") = "T" AndAlso Not (Ini.ContainsKey("CFGTCPIP|IpAddress") AndAlso Ini("CFGTCPIP|IpAddress") <> "" AndAlso Ini.ContainsKey("CFGTCPIP|Port") AndAlso Integer.TryParse(Ini("CFGTCPIP|Port"), Porta) AndAlso Porta > 0) Then
            Throw New Exception("CustomRT.ini senza indirizzo o porta")
        End If
        If Not (Ini.ContainsKey("CFGDATI|DIRDATI") AndAlso Directory.Exists(Percorso(Ini("CFGDATI|DIRDATI")))) Then Throw New Exception("CustomRT.ini: DIRDATI mancante")
    End Sub

    ''' <summary>A folder written with Windows separators, as the ini holds it.</summary>
    Private Shared Function Percorso(Testo As String) As String
        Return Testo.Replace("\"c, Path.DirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' Checks a void (N) or refund (O) reference: closure 4 digits, receipt 4 digits, ddMMyy, then
    ''' for a void "*", the length and the serial. The receipt must have been issued here on that
    ''' date and not voided. Returns "" or the error answer.
    ''' </summary>
    Private Function Riferimento(Tipo As String, Testo As String) As String
        Dim Chiusura, Numero As Integer, Data As Date
        If Testo.Length < 14 OrElse Not (Integer.TryParse(Testo.Substring(0, 4), NumberStyles.None, CultureInfo.InvariantCulture, Chiusura) AndAlso
            Integer.TryParse(Testo.Substring(4, 4), NumberStyles.None, CultureInfo.InvariantCulture, Numero) AndAlso
            Date.TryParseExact(Testo.Substring(8, 6), "ddMMyy", CultureInfo.InvariantCulture, DateTimeStyles.None, Data)) Then
            Return "02Riferimento non valido " & Testo
        End If
        Dim Coda As String = Testo.Substring(14)
        If Tipo = "N" Then
            ' The length has as many digits as make it equal to what follows it ("*1199CRT000001").
            Dim Cifre As Integer = Enumerable.Range(1, Math.Max(Coda.Length - 1, 0)).FirstOrDefault(Function(k) Coda.Substring(1, k) = (Coda.Length - 1 - k).ToString)
            If Not Coda.StartsWith("*") OrElse Cifre = 0 Then Return "02Riferimento non valido " & Testo
            If Coda.Substring(1 + Cifre) <> Stato("Matricola") Then Return "03Matricola diversa " & Coda.Substring(1 + Cifre)
        ElseIf Coda <> "" Then
            Return "02Riferimento non valido " & Testo
        End If
        If Not Stato.ContainsKey(Testo.Substring(0, 14)) Then Return "03Documento inesistente " & Testo
        If Stato(Testo.Substring(0, 14)) = "Annullato" Then Return "03Documento annullato " & Testo
        Return ""
    End Function

    ''' <summary>
    ''' Reads and checks CustomRT.txt in DIRDATI. Returns the error answer ("" when the bill is good)
    ''' and the total in cents: sales and surcharges less allowances, discounts and refunds.
    ''' </summary>
    Private Function LeggiConto() As Tuple(Of String, Long)
        Dim Totale As Long, Vendite As Integer, Numero As Integer
        For Each Riga In File.ReadAllLines(Path.Combine(Percorso(Ini("CFGDATI|DIRDATI")), "CustomRT.txt"))
            Numero += 1
            Dim Codice As String = If(Riga.Length > LunghezzaRiga, Riga.Substring(0, Riga.Length - LunghezzaRiga), "")
            Dim Prezzo, Quantita, Reparto As Integer
            If Not (CodiciRiga.Contains(Codice) AndAlso Integer.TryParse(Riga.Substring(Codice.Length + 30, 8), Prezzo) AndAlso
                Integer.TryParse(Riga.Substring(Codice.Length + 38, 6), NumberStyles.None, CultureInfo.InvariantCulture, Quantita) AndAlso
                Riga.Substring(Codice.Length + 44, 3) = "000" AndAlso Integer.TryParse(Riga.Substring(Codice.Length + 47, 3), NumberStyles.None, CultureInfo.InvariantCulture, Reparto) AndAlso
                Riga.EndsWith("  ")) Then
                Return Tuple.Create("04Riga " & Numero & " non valida: " & Riga, 0L)
            End If
            Select Case Codice
                Case "1", "6"
                    Totale += CLng(Prezzo) * Quantita
                    If Codice = "1" Then Vendite += 1
                Case "4", "5", "9"
                    Totale -= CLng(Prezzo) * Quantita
            End Select
        Next
        If Vendite = 0 Then Return Tuple.Create("04Nessuna vendita nel conto", 0L)
        Return Tuple.Create("", Totale)
    End Function
End Class
