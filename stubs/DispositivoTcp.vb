Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Base of the register stand-ins reached over TCP: listens on 127.0.0.1 (port 0 takes a free
''' one), serves each connection on its own thread, and keeps the journal of the commands a test
''' can read. A device reads its own frames in Servi.
''' </summary>
Public MustInherit Class DispositivoTcp
    Inherits Dispositivo
    Implements IDisposable

    Private ReadOnly Ascolto As TcpListener
    Private ReadOnly Connessioni As New List(Of TcpClient)
    Private Chiuso As Boolean
    Private Aperti As Integer

    Protected Sub New(Porta As Integer)
        Ascolto = New TcpListener(IPAddress.Loopback, Porta)
        Ascolto.Start()
        Dim Accetta As New Thread(AddressOf CicloAccetta) With {.IsBackground = True}
        Accetta.Start()
    End Sub

    Public ReadOnly Property Porta As Integer
        Get
            Return CType(Ascolto.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>The links the driver holds open.</summary>
    Public ReadOnly Property Collegamenti As Integer
        Get
            Return Aperti
        End Get
    End Property

    ''' <summary>Reads and answers one connection until the client closes it.</summary>
    Protected MustOverride Sub Servi(Flusso As NetworkStream)

    ''' <summary>
    ''' Serves the frames STX ... ETX of one connection: bytes outside a frame (the driver's ACKs)
    ''' are skipped, Rispondi gets the text between STX and ETX and gives the bytes to send back
    ''' (Nothing sends nothing).
    ''' </summary>
    Protected Shared Sub ServiFrame(Flusso As NetworkStream, Codifica As Encoding, Rispondi As Func(Of String, Byte()))
        Dim Frame As List(Of Byte) = Nothing
        Do
            Dim b As Integer = Flusso.ReadByte()
            If b < 0 Then Exit Sub
            If b = 2 Then
                Frame = New List(Of Byte)
            ElseIf b = 3 AndAlso Frame IsNot Nothing Then
                Dim Risposta As Byte() = Rispondi(Codifica.GetString(Frame.ToArray()))
                Frame = Nothing
                If Risposta IsNot Nothing Then Flusso.Write(Risposta, 0, Risposta.Length)
            ElseIf Frame IsNot Nothing Then
                Frame.Add(CByte(b))
            End If
        Loop
    End Sub

    ''' <summary>The checksum of Epson and Custom frames: the sum of the character codes, modulo 100, in two digits.</summary>
    Protected Shared Function Somma100(Testo As String) As String
        Return (Testo.Sum(Function(c) AscW(c)) Mod 100).ToString("00")
    End Function

    Private Sub CicloAccetta()
        Do
            Dim Client As TcpClient
            Try
                Client = Ascolto.AcceptTcpClient()
            Catch ex As Exception
                Exit Sub
            End Try
            SyncLock Connessioni
                Connessioni.Add(Client)
            End SyncLock
            Dim Lavoro As New Thread(Sub()
                                         Interlocked.Increment(Aperti)
                                         Try
                                             Servi(Client.GetStream())
                                         Catch ex As Exception
                                         Finally
                                             Client.Close()
                                             Interlocked.Decrement(Aperti)
                                         End Try
                                     End Sub) With {.IsBackground = True}
            Lavoro.Start()
        Loop Until Chiuso
    End Sub

    Public Overrides Function ToString() As String
        Return "127.0.0.1:" & Porta
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Chiuso = True
        Ascolto.Stop()
        SyncLock Connessioni
            For Each Client In Connessioni
                Client.Close()
            Next
        End SyncLock
    End Sub
End Class
