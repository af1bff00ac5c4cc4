Imports System.Globalization
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

''' <summary>
''' Stand-in for an RCH Print! F fiscal printer on the network (ECRType.RCHPrintF, RCHMod in ECRDriver),
''' written from what RCHMod sends and parses. It replaces the printer on 127.0.0.1: it reads the
''' frames STX "01" LLL "N" payload seq CC ETX, answers NAK to a frame whose length or XOR checksum
''' is wrong, and otherwise ACK plus a reply frame: empty, an inquiry answer, or "E " and a state code
''' when it refuses the command. It keeps the serial number, the last closure, the document counter
''' of the day, the mode (C1 R, C2 X, C3 Z), the open document and the documents it issued, so the
''' answers come from what it was sent; its own clock (DataOra) answers the date query and dates the
''' documents; and the journal of the payloads it received.
''' </summary>
Public Class RCH
    Inherits DispositivoTcp

    Public ReadOnly Matricola As String
    ''' <summary>Number of the last fiscal closure (Z).</summary>
    Public UltimaChiusura As Integer
    ''' <summary>Number of the last document since the last closure.</summary>
    Public UltimoDocumento As Integer
    ''' <summary>Files still to send, reported by the RT-state inquiry.</summary>
    Public FilePendenti As Integer
    ''' <summary>Test hook: the four-character state the status reply carries ("0104" at total, "0103" in payment).</summary>
    Public StatoDocumento As String = "0000"

    Private Modo As Char = "R"c
    ' "" nothing open, "V" sale, "R" refund, "N" non-fiscal.
    Private Documento As String = ""
    Private Totale As Long
    Private Pagato As Long
    ' The documents issued, as "ddMMyy/Z/N", and those already voided.
    Private ReadOnly Emessi As New List(Of String)
    Private ReadOnly Annullati As New List(Of String)
    Private Rifiuto As String = ""
    Private CodiceRifiuto As String
    Private RifiutoDopo As Integer
    Private RifiutiRestanti As Integer
    Private Silenzio As String = ""
    Private Stacco As String = ""
    Private Staccare As Boolean

    Public Sub New(Porta As Integer, Optional Matricola As String = "99RCH000001")
        MyBase.New(Porta)
        Me.Matricola = Left(Matricola & Space(11), 11)
    End Sub

    ''' <summary>Command line: RCH [porta] [matricola].</summary>
    Public Shared Function Avvia(args As String()) As Object
        Return New RCH(If(args.Length > 0, CInt(args(0)), 0), If(args.Length > 1, args(1), "99RCH000001"))
    End Function

    ''' <summary>Test hook: after Dopo commands starting with Prefisso, the next Volte such commands are refused with the state Codice.</summary>
    Public Sub Rifiuta(Prefisso As String, Optional Codice As String = "0001", Optional Dopo As Integer = 0, Optional Volte As Integer = 1)
        SyncLock Me
            Rifiuto = Prefisso
            CodiceRifiuto = Codice
            RifiutoDopo = Dopo
            RifiutiRestanti = Volte
        End SyncLock
    End Sub

    ''' <summary>Test hook: the next command starting with Prefisso gets no answer, as from a printer that is off.</summary>
    Public Sub Tace(Prefisso As String)
        SyncLock Me
            Silenzio = Prefisso
        End SyncLock
    End Sub

    ''' <summary>Test hook: the next command starting with Prefisso is answered, then the printer drops the link.</summary>
    Public Sub Stacca(Prefisso As String)
        SyncLock Me
            Stacco = Prefisso
        End SyncLock
    End Sub

    Protected Overrides Sub Servi(Flusso As NetworkStream)
        ServiFrame(Flusso, Encoding.Default, Function(Corpo)
                                                 Dim Risposta As Byte() = Encoding.Default.GetBytes(Rispondi(Chr(2) & Corpo & Chr(3)))
                                                 If Not Staccare Then Return Risposta
                                                 Staccare = False
                                                 Flusso.Write(Risposta, 0, Risposta.Length)
                                                 Flusso.Close()
                                                 Return Nothing
                                             End Function)
    End Sub

    Private Function Rispondi(Frame As String) As String
        ' STX "01" LLL "N" payload seq CC ETX: the payload lies between "N" and the last four characters.
        If Frame.Length < 11 OrElse Mid(Frame, 2, 2) <> "01" OrElse Mid(Frame, 7, 1) <> "N" OrElse Not IsNumeric(Mid(Frame, 4, 3)) Then Return Chr(21)
        Dim Payload As String = Mid(Frame, 8, Frame.Length - 11)
        Dim Seq As String = Mid(Frame, Frame.Length - 3, 1)
        If Len(Payload) <> CInt(Mid(Frame, 4, 3)) OrElse Mid(Frame, Frame.Length - 2, 2) <> Somma(Left(Frame, Frame.Length - 3)) Then Return Chr(21)
        Registra(Payload)
        Dim Testo As String
        SyncLock Me
            Testo = Esegui(Payload)
        End SyncLock
        If Testo Is Nothing Then Return ""
        Dim Cornice As String = Chr(2) & "01" & Len(Testo).ToString("000") & "N" & Testo & Seq
        Return Chr(6) & Cornice & Somma(Cornice) & Chr(3)
    End Function

    Private Shared Function Somma(Testo As String) As String
        Dim X As Integer = 0
        For Each C As Char In Testo
            X = X Xor Asc(C)
        Next
        Return X.ToString("X2")
    End Function

    Private Function Esegui(C As String) As String
        If Silenzio <> "" AndAlso C.StartsWith(Silenzio) Then
            Silenzio = ""
            Return Nothing
        End If
        If Stacco <> "" AndAlso C.StartsWith(Stacco) Then
            Stacco = ""
            Staccare = True
        End If
        If Rifiuto <> "" AndAlso C.StartsWith(Rifiuto) Then
            If RifiutoDopo = 0 Then
                RifiutiRestanti -= 1
                If RifiutiRestanti = 0 Then Rifiuto = ""
                Return "E " & CodiceRifiuto
            End If
            RifiutoDopo -= 1
        End If
        Select Case C
            Case "<</?s"
                Dim Operazione As String = If(Documento = "", "00", If(Documento = "N", "07", "01"))
                Return "s" & StatoDocumento & Operazione & Modo & "RE" & UltimoDocumento.ToString("0000")
            Case "<</?m"
                Return "m " & Matricola
            Case "<</?7"
                Return "7" & UltimaChiusura.ToString("0000")
            Case "<</?d"
                Return "d" & DataOra.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture)
            Case "<</?i/*5"
                Return "i0 " & FilePendenti.ToString("00")
            Case "=C1", "=C2", "=C3"
                Modo = "RXZ"(CInt(Mid(C, 3)) - 1)
            Case "=C10"
                ' The daily report: a reading in mode X, the closure in mode Z.
                If Modo = "Z"c Then
                    UltimaChiusura += 1
                    UltimoDocumento = 0
                ElseIf Modo <> "X"c Then
                    Return "E 0001"
                End If
            Case "=o"
                If Documento <> "" Then Return "E 0001"
                Documento = "N"
            Case "=c"
                ' Closes a non-fiscal document; a sale in progress must be voided with "=k".
                If Documento = "V" OrElse Documento = "R" Then Return "E 0001"
                Documento = ""
            Case "=k"
                Documento = ""
            Case Else
                Return Fiscale(C)
        End Select
        Return ""
    End Function

    Private Function Fiscale(C As String) As String
        Dim Riferimento As Match = Regex.Match(C, "^=[rk]/&(\d{6})/\[(\d+)/\](\d+)$")
        If Riferimento.Success Then
            ' A refund or a void names a document this printer issued, by date, closure and number.
            Dim Chiave As String = Riferimento.Groups(1).Value & "/" & CInt(Riferimento.Groups(2).Value) & "/" & CInt(Riferimento.Groups(3).Value)
            If Modo <> "R"c OrElse Documento <> "" OrElse Not Emessi.Contains(Chiave) OrElse Annullati.Contains(Chiave) Then Return "E 0001"
            If C.StartsWith("=r") Then
                Apri("R")
            Else
                Annullati.Add(Chiave)
                Chiudi()
            End If
            Return ""
        End If
        Dim Importo As Match = Regex.Match(C, "/\$(\d+)")
        Dim Centesimi As Long = If(Importo.Success, CLng(Importo.Groups(1).Value), 0)
        If C.StartsWith("=R") Then
            ' An item: its amount, times the quantity when it is given with "*".
            If Modo <> "R"c OrElse Documento = "N" Then Return "E 0001"
            If Documento = "" Then Apri("V")
            Dim Quantita As Match = Regex.Match(C, "^[^(]*/\*([\d.]+)/")
            Totale += If(Quantita.Success, CLng(Centesimi * Val(Quantita.Groups(1).Value)), Centesimi)
        ElseIf C.StartsWith("=V") Then
            If Documento <> "V" AndAlso Documento <> "R" Then Return "E 0001"
            Dim Variazione As Long = CLng(Regex.Match(C, "/\*(\d+)").Groups(1).Value)
            Totale += If(C.StartsWith("=V-"), -Variazione, Variazione)
        ElseIf C.StartsWith("=T") Then
            ' A payment without an amount pays the rest; the document closes once it is paid.
            If Documento <> "V" AndAlso Documento <> "R" Then Return "E 0001"
            Pagato += If(Importo.Success, Centesimi, Math.Max(Totale - Pagato, 0))
            If Pagato >= Totale Then Chiudi()
        End If
        Return ""
    End Function

    Private Sub Apri(Tipo As String)
        Documento = Tipo
        Totale = 0
        Pagato = 0
    End Sub

    ''' <summary>A fiscal document is issued: the counter advances and the document is recorded.</summary>
    Private Sub Chiudi()
        Documento = ""
        UltimoDocumento += 1
        Emessi.Add(DataOra.ToString("ddMMyy") & "/" & (UltimaChiusura + 1) & "/" & UltimoDocumento)
    End Sub
End Class
