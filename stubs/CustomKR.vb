Imports System.Net.Sockets

''' <summary>
''' Stand-in for a Custom KR fiscal printer reached over TCP (ECRType.CustomKR, CustomKRMod): it
''' replaces the register on 127.0.0.1. It reads the frames STX, two-digit counter, "0", command,
''' two checksum digits, ETX, skipping the ACK bytes between them. A frame whose checksum is wrong
''' gets NAK; every other one gets ACK and a reply frame STX "000" id data checksum ETX, with the
''' data CustomKRMod parses (status 1009 and 1012, serial and RT state 1511, last closure 1104,
''' last document 1004, DGFE use 8008, pending files 1510, date and time 1001, the refund or void
''' reference 7101, the remainder after a payment 3004-3006). A text whose declared length differs
''' from the text is refused with an ERR.
''' State: serial, last closure, last document, the documents issued and voided, and the receipt
''' under way (1012) with its total and what has been paid: a sale, payment or customer row opens
''' it, 3011 closes it and advances the document counter, 3013 ends it; a closure (2002) advances
''' the closure number and restarts the counter. A refund or void names a document issued here and
''' not voided; the void's last step (mode 1) carries it out, and it is a document too.
''' Test hooks: Stato (the 1009 answer), StatoRT, OccupazioneDGFE, FilePendenti, DataOra, and
''' Rifiuti (commands that start with a key are refused with ERR and the value).
''' Command line: Stubs.exe CustomKR [port] [serial].
''' </summary>
Public Class CustomKR
    Inherits DispositivoTcp

    Private Const STX As Byte = 2, ETX As Byte = 3, ACK As Byte = 6, NAK As Byte = 21
    ''' <summary>The ERR code of a malformed command: the driver reads any code but 16 as a plain refusal.</summary>
    Public Const ErroreFormato As String = "02"
    Private Shared ReadOnly Latino As Encoding = Encoding.GetEncoding(28591)
    ''' <summary>
    ''' Text fields sent with their length: command prefix, where the length digits start (from 0),
    ''' how many they are, and how many digits of amount follow the text.
    ''' </summary>
    Private Shared ReadOnly Campi As (Prefisso As String, Inizio As Integer, Cifre As Integer, Coda As Integer)() = {
        ("3101", 7, 2, 9), ("30012", 5, 2, 9), ("30013", 5, 2, 9), ("30021", 5, 2, 0), ("30121", 5, 2, 0),
        ("3010F", 5, 2, 0), ("3021", 6, 4, 0), ("40031", 5, 2, 0)}
    ''' <summary>Rows that open a receipt.</summary>
    Private Shared ReadOnly Righe As String() = {"3101", "3001", "3002", "3004", "3005", "3006", "3007", "3010", "3019"}

    Public ReadOnly Property Matricola As String
    Public Property UltimaChiusura As Integer
    Public Property UltimoDocumento As Integer
    ''' <summary>The 1009 answer: "00" ready, "10" paused, "01" fiscal document open, "11" busy.</summary>
    Public Property Stato As String = "00"
    ''' <summary>The RT state flagged in 1511: 1 registered, 2 censused, 3 activated, 4 in service.</summary>
    Public Property StatoRT As Integer = 4
    ''' <summary>DGFE use in tenths of a percent.</summary>
    Public Property OccupazioneDGFE As Integer = 100
    Public Property FilePendenti As Boolean
    ''' <summary>Commands that start with a key are refused with ERR followed by the value.</summary>
    Public ReadOnly Rifiuti As New Dictionary(Of String, String)
    ''' <summary>The receipt under way, as 1012 reports it: 0 none, 1 open, 5 closed and not yet ended.</summary>
    Public ReadOnly Property Fase As Integer
    ''' <summary>The documents issued and those voided, as closure(4) number(4) ddMMyy.</summary>
    Private ReadOnly Emessi As New List(Of String), Annullati As New List(Of String)
    Private Totale, Pagato As Long

    Public Sub New(Optional Porta As Integer = 0, Optional Matricola As String = "KRT00012345")
        MyBase.New(Porta)
        Me.Matricola = Matricola
    End Sub

    Public Shared Function Avvia(args As String()) As Object
        Return New CustomKR(If(args.Length > 0, CInt(args(0)), 0), If(args.Length > 1, args(1), "KRT00012345"))
    End Function

    Protected Overrides Sub Servi(Flusso As NetworkStream)
        ServiFrame(Flusso, Latino, AddressOf Rispondi)
    End Sub

    ''' <summary>Testo is what lies between STX and ETX: counter, "0", command, checksum.</summary>
    Private Function Rispondi(Testo As String) As Byte()
        If Testo.Length < 8 OrElse Testo(2) <> "0"c OrElse Somma100(Testo.Substring(0, Testo.Length - 2)) <> Right(Testo, 2) Then Return {NAK}
        Dim Comando As String = Testo.Substring(3, Testo.Length - 5)
        Registra(Comando)
        Dim Dati As String
        SyncLock Me
            Dati = Esegui(Comando)
        End SyncLock
        Dim Corpo As String = "000" & Left(Comando, 4) & Dati
        Return Latino.GetBytes(ChrW(ACK) & ChrW(STX) & Corpo & Somma100(Corpo) & ChrW(ETX))
    End Function


    ''' <summary>Carries out one command and returns the data of its reply.</summary>
    Private Function Esegui(Comando As String) As String
        For Each Rifiuto In Rifiuti
            If Comando.StartsWith(Rifiuto.Key) Then Return "ERR" & Rifiuto.Value
        Next
        If Not LunghezzaGiusta(Comando) Then Return "ERR" & ErroreFormato
        Dim Id As String = Left(Comando, 4)
        If Righe.Contains(Id) Then _Fase = 1
        Select Case Id
            Case "1001"
                Return DataOra.ToString("ddMMyyHHmm")
            Case "1004"
                Return UltimoDocumento.ToString("0000")
            Case "1009"
                Return Stato
            Case "1012"
                Return CStr(Fase)
            Case "1104"
                Return UltimaChiusura.ToString("0000")
            Case "1510"
                Return If(FilePendenti, "1", "0")
            Case "1511"
                Dim Flag As String = "0000"
                If StatoRT >= 1 AndAlso StatoRT <= 4 Then Mid(Flag, StatoRT, 1) = "1"
                Return "0" & Left(Matricola & Space(11), 11) & New String("0"c, 10) & Flag
            Case "8008"
                Return OccupazioneDGFE.ToString("0000")
            Case "7101"
                ' R (refund) or A (void), closure(4), number(4), ddMMyy, mode.
                Dim Riferimento As String = Mid(Comando, 6, 14)
                If Comando.Length <> 20 OrElse Not Emessi.Contains(Riferimento) OrElse Annullati.Contains(Riferimento) Then Return "0"
                If Comando(4) = "A"c AndAlso Comando(19) = "1"c Then
                    Annullati.Add(Riferimento)
                    UltimoDocumento += 1
                End If
                Return "1"
            Case "3101", "3001"
                ' 3101: kind 1 a sale, 2 a surcharge, 3 a discount; 3001: 2 or 3 the same on the
                ' subtotal (its F and G rows only mark the VAT). The amount is the last nine digits.
                Dim Tipo As String = Mid(Comando, 5, 1)
                If Id = "3101" OrElse Tipo = "2" OrElse Tipo = "3" Then Totale += If(Tipo = "3", -1, 1) * CLng(Val(Right(Comando, 9)))
            Case "3004", "3005", "3006", "3007"
                ' A payment without an amount, or of 0, pays the rest. 3004-3006 answer the remainder:
                ' "-" and what is still due, or "+" and the change.
                Dim Importo As Long = If(Comando.Length > 7, CLng(Val(Right(Comando, 9))), 0)
                Pagato += If(Importo > 0, Importo, Math.Max(Totale - Pagato, 0))
                If Id <> "3007" Then Return If(Pagato > Totale, "+", "-") & Math.Abs(Totale - Pagato).ToString("000000000")
            Case "2002"
                UltimaChiusura += 1
                UltimoDocumento = 0
            Case "3011"
                If Fase = 1 Then
                    UltimoDocumento += 1
                    Emessi.Add((UltimaChiusura + 1).ToString("0000") & UltimoDocumento.ToString("0000") & DataOra.ToString("ddMMyy"))
                    _Fase = 5
                End If
            Case "3013"
                _Fase = 0
                Totale = 0
                Pagato = 0
        End Select
        Return ""
    End Function

    Private Shared Function LunghezzaGiusta(Comando As String) As Boolean
        For Each Campo In Campi
            If Comando.StartsWith(Campo.Prefisso) Then
                Dim Lunghezza As Integer
                If Comando.Length < Campo.Inizio + Campo.Cifre OrElse Not Integer.TryParse(Comando.Substring(Campo.Inizio, Campo.Cifre), Lunghezza) Then Return False
                Return Comando.Length = Campo.Inizio + Campo.Cifre + Lunghezza + Campo.Coda AndAlso Right(Comando, Campo.Coda).All(AddressOf Char.IsDigit)
            End If
        Next
        Return True
    End Function
End Class
