Imports System.Threading

''' <summary>
''' Base of the stand-ins for vendor driver programs that talk through exchange files: a thread
''' looks at the folders every few milliseconds and the device answers what it finds in Controlla.
''' Keeps the journal of the commands a test can read.
''' </summary>
Public MustInherit Class DispositivoFile
    Inherits Dispositivo
    Implements IDisposable

    Private ReadOnly Ciclo As Thread
    Private Chiuso As Boolean

    Protected Sub New()
        Ciclo = New Thread(AddressOf Guarda) With {.IsBackground = True}
    End Sub

    ''' <summary>Starts watching; a device calls it at the end of its constructor.</summary>
    Protected Sub Avvia()
        Ciclo.Start()
    End Sub

    Private ReadOnly Dimensioni As New Dictionary(Of String, Long)

    ''' <summary>
    ''' True once a command file's size has stayed the same, and not zero, over one look: the driver
    ''' has finished writing it.
    ''' </summary>
    Protected Function Pronto(Nome As String) As Boolean
        Dim Dimensione As Long = New FileInfo(Nome).Length
        Dim Prima As Long
        If Not Dimensioni.TryGetValue(Nome, Prima) OrElse Prima <> Dimensione OrElse Dimensione = 0 Then
            Dimensioni(Nome) = Dimensione
            Return False
        End If
        Dimensioni.Remove(Nome)
        Return True
    End Function

    ''' <summary>
    ''' Writes a reply (a Windows path as the driver names it) under a temporary name and renames
    ''' it, so the driver never reads it half written.
    ''' </summary>
    Protected Shared Sub Scrivi(Nome As String, Testo As String)
        Nome = Nome.Replace("\"c, Path.DirectorySeparatorChar)
        Directory.CreateDirectory(Path.GetDirectoryName(Nome))
        File.WriteAllText(Nome & ".tmp", Testo)
        File.Delete(Nome)
        File.Move(Nome & ".tmp", Nome)
    End Sub

    ''' <summary>Answers every command file found since the last look.</summary>
    Protected MustOverride Sub Controlla()

    Private Sub Guarda()
        Do Until Chiuso
            Try
                Controlla()
            Catch ex As IOException
                ' The driver is still writing the file: it is read on the next look.
            End Try
            Thread.Sleep(20)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Chiuso = True
        Ciclo.Join(1000)
    End Sub
End Class
