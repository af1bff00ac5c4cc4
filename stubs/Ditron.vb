Imports System.Text.RegularExpressions

''' <summary>
''' Plain stand-in for Ditron's WinECRCom driver program and the RT register behind it
''' (ECRType.Ditron_WinECRCom, WinEcrComMod.vb), replacing both without rebuilding either. It
''' watches the exchange folder (ECRStructure.TicketsPath) for the command files scontrinoNN.dat,
''' journals each command line, answers the INFO queries in the files the command names, and
''' replies with ScontrinoNN.err: empty when the file was accepted, a message when it was refused.
''' State: serial number, closure number z (from 1), documents n since the last closure (a document
''' does n+=1, an azzgio does z+=1 and n=0), and the documents issued, so a refund or a void must
''' name one of them (serial, closure and number, date).
''' Test hooks: Stato (the IDStato of INFO CODICE=19; any value but 4 refuses documents, 6 asks for
''' a closure and the closure clears it), Pendenti (INFO CODICE=20) and Rifiuta (the next command
''' line starting with it is refused).
''' From the command line: Stubs.exe Ditron FOLDER [SERIAL].
''' </summary>
Public Class Ditron
    Inherits DispositivoFile

    Public ReadOnly Cartella As String
    Public Matricola As String
    Public Chiusura As Integer = 1
    Public Documento As Integer
    Public Stato As Integer = 4
    Public Pendenti As Integer
    Public Rifiuta As String = ""
    ''' <summary>The documents issued: closure and number as CCCCNNNN, with the date as ddMMyy.</summary>
    Private ReadOnly Emessi As New Dictionary(Of String, String)

    Public Sub New(Cartella As String, Optional Matricola As String = "72DTR000123")
        Me.Cartella = Cartella
        Me.Matricola = Matricola
        Directory.CreateDirectory(Cartella)
        MyBase.Avvia()
    End Sub

    Public Overloads Shared Function Avvia(args As String()) As Object
        Return If(args.Length > 1, New Ditron(args(0), args(1)), New Ditron(args(0)))
    End Function

    Public Overrides Function ToString() As String
        Return "Ditron WinECRCom in " & Cartella & ", matricola " & Matricola
    End Function

    Protected Overrides Sub Controlla()
        For Each Nome In Directory.GetFiles(Cartella)
            Dim Trovato = Regex.Match(Path.GetFileName(Nome), "^scontrino(\d\d)\.dat$", RegexOptions.IgnoreCase)
            If Not Trovato.Success Then Continue For
            If Not Pronto(Nome) Then Continue For
            Dim Testo = File.ReadAllText(Nome)
            File.Delete(Nome)
            Dim Errore = Esegui(Testo.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries))
            Scrivi(Path.Combine(Cartella, "Scontrino" & Trovato.Groups(1).Value & ".err"), Errore)
        Next
    End Sub

    ''' <summary>Runs the lines of one command file; returns "" or the reason it was refused.</summary>
    Private Function Esegui(Righe As String()) As String
        Dim Documenti As Integer, Azzera As Boolean
        Dim Riferimento As List(Of String) = Nothing
        For Each Riga In Righe
            Registra(Riga)
            Dim Comando = Riga.Trim()
            If Rifiuta <> "" AndAlso Comando.StartsWith(Rifiuta, StringComparison.OrdinalIgnoreCase) Then
                Rifiuta = ""
                Return "COMANDO RIFIUTATO: " & Comando
            End If
            Dim Info = Regex.Match(Comando, "^INFO\s+CODICE=(\d+),\s*FILE='([^']*)'", RegexOptions.IgnoreCase)
            If Info.Success Then
                Select Case Info.Groups(1).Value
                    Case "1" : Scrivi(Info.Groups(2).Value, Matricola & vbCrLf)
                    Case "10" : Scrivi(Info.Groups(2).Value, Format(Chiusura, "0000") & Format(Documento, "0000") & vbCrLf)
                    Case "19" : Scrivi(Info.Groups(2).Value, Stato & vbCrLf)
                    Case "20" : Scrivi(Info.Groups(2).Value, Pendenti & vbCrLf)
                    Case Else : Return "INFO SCONOSCIUTA: " & Comando
                End Select
            ElseIf Regex.IsMatch(Comando, "^INP\s+TERM=(180|188)$", RegexOptions.IgnoreCase) Then
                ' A refund (180) or a manual void (188): serial, CCCCNNNN and ddMMyy follow.
                Riferimento = New List(Of String)
            ElseIf Riferimento IsNot Nothing AndAlso Regex.IsMatch(Comando, "^INP\s+(ALFA|NUM)\s*=", RegexOptions.IgnoreCase) Then
                Riferimento.Add(Regex.Match(Comando, "^INP\s+\w+\s*=\s*'?([^',]*)", RegexOptions.IgnoreCase).Groups(1).Value)
                If Riferimento.Count = 3 Then
                    If Not Esiste(Riferimento(0), Riferimento(1), Riferimento(2)) Then Return "DOCUMENTO DI RIFERIMENTO NON TROVATO"
                    Riferimento = Nothing
                End If
            ElseIf Comando.StartsWith("DOCANNULLO", StringComparison.OrdinalIgnoreCase) Then
                Dim Campo = Function(N As String) Regex.Match(Comando, N & "='?([^',]*)", RegexOptions.IgnoreCase).Groups(1).Value
                If Not Esiste(Campo("MATR"), Campo("ZNUMBER") & Campo("NUMSCO"), Campo("DATASCO")) Then Return "DOCUMENTO DA ANNULLARE NON TROVATO"
                Documenti += 1
            ElseIf Comando.StartsWith("chius", StringComparison.OrdinalIgnoreCase) Then
                Documenti += 1
            ElseIf Comando.StartsWith("azzgio", StringComparison.OrdinalIgnoreCase) Then
                Azzera = True
            End If
            If Documenti > 0 AndAlso Stato <> 4 Then Return "STATO RT " & Stato & ": DOCUMENTO NON AMMESSO"
        Next
        ' One file is at most one document, however many payment lines close it.
        If Documenti > 0 Then
            Documento += 1
            Emessi(Format(Chiusura, "0000") & Format(Documento, "0000")) = Format(Date.Today, "ddMMyy")
        End If
        If Azzera Then
            Chiusura += 1
            Documento = 0
            If Stato = 6 Then Stato = 4 ' the closure the register asked for
        End If
        Return ""
    End Function

    Private Function Esiste(Matr As String, Numero As String, Data As String) As Boolean
        Dim Giorno As String = Nothing
        Return Matr = Matricola AndAlso Emessi.TryGetValue(Numero, Giorno) AndAlso Giorno = Data
    End Function
End Class
