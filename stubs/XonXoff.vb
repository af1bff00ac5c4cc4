Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' Plain stand-in for an XON/XOFF register reached over TCP, as XonXoffMod drives it: it replaces
''' the Generic XON/XOFF, Custom SR, 3i Fast/Easy or DTR GO register at IPAddress:SocketPort (the
''' model is the constructor's first argument, named as in ECRType). It cuts the byte stream into
''' the text commands the driver writes, keeps them in the journal, sends nothing to commands that
''' are not queries and answers the queries of its model in the layouts the driver parses. Its
''' state: serial number, last closure, document counter, the documents issued (for the refund and
''' void references), the receipt in progress, DGFE use, pending files and paper end. A refund
''' (104M, 51F) or void (105M, 52F) must name a document issued here and not voided; the DTR GO
''' answers a refused 104M with NAK and carries out none of that refund's rows.
''' Command line: Stubs.exe XonXoff MODEL [port]
''' </summary>
Public Class XonXoff
    Inherits DispositivoTcp

    Public Enum Modelli
        Generic_XonXoff
        CustomSR
        TreiFast_Easy
        DTR_GO
    End Enum

    ''' <summary>One command: optional "text", optional =, number (digits . *), optional H number, code.</summary>
    Private Shared ReadOnly Comando As New Regex("^(?:""([^""]*)"")?(?:(@(?:38|41|42)F)|(=?)([0-9.*]*)(?:H([0-9]+))?([A-GI-Za-z%?@]))")
    Private Const ACK As Char = ChrW(6), NAK As Char = ChrW(21), NUL As Char = ChrW(0)

    Public ReadOnly Modello As Modelli
    Public Matricola As String = "99MEY012345"
    ''' <summary>Number of the last closure; the documents of the open period carry Chiusura + 1.</summary>
    Public Chiusura As Integer
    ''' <summary>Number of the last fiscal document of the open period.</summary>
    Public Documento As Integer
    ''' <summary>Test hooks: DTR GO status code and error flag in 2X; the next command equal to
    ''' Rifiuta (e.g. "88F") is not carried out and gets a lone NAK.</summary>
    Public StatoDTR As String = "000"
    Public ErroreDTR As Boolean
    Public Rifiuta As String
    ''' <summary>The DTR GO answers 2X late: the driver throws away what it reads in the first ~200 ms.</summary>
    Public Ritardo2X As Integer = 400
    ''' <summary>DGFE use in percent, files not yet sent and paper end, as the status replies report them.</summary>
    Public OccupazioneDGFE As Integer
    Public FilesPendenti As Integer
    Public FineCarta As Boolean
    ''' <summary>The 3i's phase after its 3C mark in 88F and 89F: PF, IS, SA or AM.</summary>
    Public Fase As String = "PF"

    Private ReadOnly Emessi As New List(Of String)      ' "CCCC-NNNN-ddMMyyyy" of each fiscal document
    Private ReadOnly Annullati As New List(Of String)
    Private Aperto As Boolean, NonFiscale As Boolean, Respinto As Boolean
    Private Totale As Long, Pagato As Long
    Private Precedente As String = ""

    Public Sub New(Modello As String, Optional Porta As Integer = 0)
        MyBase.New(Porta)
        Me.Modello = CType([Enum].Parse(GetType(Modelli), Modello, True), Modelli)
    End Sub

    Public Shared Function Avvia(args As String()) As Object
        Return New XonXoff(args(0), If(args.Length > 1, CInt(args(1)), 0))
    End Function

    Public Overrides Function ToString() As String
        Return Modello.ToString() & " " & MyBase.ToString()
    End Function

    Protected Overrides Sub Servi(Flusso As NetworkStream)
        Dim Buffer As String = ""
        Dim Dati(4095) As Byte
        Precedente = ""
        Do
            Dim Letti As Integer = Flusso.Read(Dati, 0, Dati.Length)
            If Letti = 0 Then Exit Do
            Buffer &= Encoding.GetEncoding(28591).GetString(Dati, 0, Letti)
            Do While Buffer <> ""
                Dim m As Match = Comando.Match(Buffer)
                If Not m.Success Then
                    ' An unfinished command waits for its end; a byte that starts none is dropped.
                    If Buffer.StartsWith("""") OrElse "=0123456789.*".Contains(Buffer(0)) Then Exit Do
                    Registra("?" & Buffer(0))
                    Buffer = Buffer.Substring(1)
                    Continue Do
                End If
                Buffer = Buffer.Substring(m.Length)
                Registra(m.Value)
                Dim Risposta As String = NAK
                If m.Value = Rifiuta Then
                    Rifiuta = Nothing
                Else
                    SyncLock Emessi
                        Risposta = Esegui(m)
                    End SyncLock
                End If
                If Risposta <> "" Then
                    If m.Value = "2X" Then Thread.Sleep(Ritardo2X)
                    Dim Uscita As Byte() = Encoding.ASCII.GetBytes(Risposta)
                    Flusso.Write(Uscita, 0, Uscita.Length)
                End If
            Loop
        Loop
    End Sub

    ''' <summary>Applies one command to the state and returns the reply ("" for none).</summary>
    Private Function Esegui(m As Match) As String
        Dim Testo As String = m.Groups(1).Value
        Dim Numero As String = m.Groups(4).Value
        Dim H As String = m.Groups(5).Value
        Dim Codice As String = If(m.Groups(2).Success, m.Groups(2).Value, m.Groups(6).Value)
        Dim Prima As String = Precedente
        Precedente = Codice
        If Respinto AndAlso Codice <> "X" AndAlso Codice <> "?" Then
            ' The rows of a refused refund are not carried out; its payment or k ends it.
            Respinto = Codice <> "T" AndAlso Codice <> "k"
            Return NAK
        End If
        Dim Tre As Boolean = Modello = Modelli.TreiFast_Easy, DTR As Boolean = Modello = Modelli.DTR_GO
        Select Case Codice
            Case "R"
                Aperto = True
                Dim Parti As String() = Numero.Split("*"c)
                Totale += If(Parti.Length = 2, CLng(Math.Round(Val(Parti(0)) * Val(Parti(1)))), CLng(Val(Numero)))
            Case "M"
                Select Case If(H <> "", H, Numero)
                    Case "3", "4" : Totale -= CLng(Val(Numero))
                    Case "7", "8" : Totale += CLng(Val(Numero))
                    Case "104"
                        ' "CCCC-NNNN-ddMMyyyy-serial": a document issued here, on this register.
                        Dim Doc As String = Trovato(Left(Testo, 18))
                        If Doc = "" OrElse Testo <> Doc & "-" & Matricola Then
                            Respinto = True
                            Return NAK
                        End If
                        Aperto = True
                    Case "105" : Annulla(Testo)
                End Select
            Case "T"
                ' A payment with an amount closes the document once the total is paid; one without
                ' closes it at once. The end of the document is marked with 1F.
                If Not Aperto Then Return ""
                Pagato += If(H <> "", CLng(Val(Numero)), Totale - Pagato)
                If Pagato >= Totale Then
                    Emetti()
                    Return "1F"
                End If
            Case "k"
                Aperto = False : Totale = 0 : Pagato = 0
            Case "j" : NonFiscale = True
            Case "J" : NonFiscale = False
            Case "@38F" : If Tre Then Return ACK
            Case "X" : If DTR AndAlso Numero = "2" Then Return "2X" & Stato2X()
            Case "?"
                If DTR Then
                    Select Case Numero
                        ' Document open, non-fiscal open, error, paper end, and the document's phase
                        ' (1 open, 2 in payment: k no longer cancels it).
                        Case "" : Return "[ " & String.Join(" ", Bit(Aperto), Bit(NonFiscale), Bit(ErroreDTR), Bit(FineCarta), If(Not Aperto, 0, If(Pagato > 0, 2, 1))) & " ]"
                        Case "1" : Return "[" & Bit(OccupazioneDGFE >= 95) & Bit(OccupazioneDGFE >= 100) & "]"
                        ' Flags 4 paper end and 5 error, then the pending files in one digit.
                        Case "2" : Return "[000" & Bit(FineCarta) & Bit(ErroreDTR) & "000" & Math.Min(FilesPendenti, 9) & "]"
                    End Select
                End If
            Case "F"
                Select Case Numero
                    Case "1", "2"
                        ' 1F alone or after z is a closure, after x a reading; the 3i answers both with the same code.
                        If Prima <> "x" Then
                            Chiusura += 1
                            Documento = 0
                        End If
                        If Tre Then Return Numero & "F"
                    Case "88" : If Tre Then Return String.Join("#", Matricola, Bit(Aperto), Bit(NonFiscale), Format(Documento, "0000"), Format(Chiusura + 1, "0000"), FilesPendenti, "3C", Fase)
                    Case "89" : If Tre Then Return String.Join(NUL, {"3C", Fase, "-", "0" & If(Aperto, "A", "C") & "0" & Format(Documento, "000000") & "000000" & Format(OccupazioneDGFE, "000"), "-", If(FineCarta, "O", "N")})
                    Case "50" : If Tre Then Return If(Trovato(Testo) <> "", "0@@", "1@@")
                    Case "51"
                        If Tre AndAlso Trovato(Testo) <> "" Then
                            Aperto = True
                            Return "3F"
                        End If
                    Case "52" : If Tre AndAlso Annulla(Testo) Then Return "3F"
                End Select
        End Select
        Return ""
    End Function

    ''' <summary>Closes the document in progress: the counter goes up and the reference is kept.</summary>
    Private Sub Emetti()
        Documento += 1
        Emessi.Add(Format(Chiusura + 1, "0000") & "-" & Format(Documento, "0000") & "-" & Format(DataOra, "ddMMyyyy"))
        Aperto = False : Totale = 0 : Pagato = 0
    End Sub

    ''' <summary>The document a reference "CCCC-NNNN[-ddMMyyyy]" names, if issued and not voided.</summary>
    Private Function Trovato(Riferimento As String) As String
        Dim Doc As String = Emessi.FirstOrDefault(Function(e) e.StartsWith(Riferimento))
        If Doc Is Nothing OrElse Annullati.Contains(Doc) Then Return ""
        Return Doc
    End Function

    ''' <summary>Voids the referenced document with a void document of its own.</summary>
    Private Function Annulla(Riferimento As String) As Boolean
        Dim Doc As String = Trovato(Riferimento)
        If Doc = "" Then Return False
        Annullati.Add(Doc)
        Aperto = True
        Emetti()
        Return True
    End Function

    ''' <summary>The DTR GO status block, offsets from the 9 of 9H.</summary>
    Private Function Stato2X() As String
        Return "9H" & Left(Matricola & Space(11), 11) & "." & Bit(Aperto) & "." & Bit(NonFiscale) & "..." &
            StatoDTR & "." & Bit(ErroreDTR) & New String("."c, 13) & Format(Documento, "0000") & "." & Format(Chiusura, "0000")
    End Function

    Private Shared Function Bit(Vero As Boolean) As String
        Return If(Vero, "1", "0")
    End Function
End Class
