Imports System.Threading

''' <summary>
''' Base of the stand-ins for vendor driver programs that talk through exchange files: a thread
''' looks at the folders every few milliseconds and the device answers what it finds in Controlla.
''' Keeps the journal of the commands a test can read.
''' </summary>
Public MustInherit Class DispositivoFile
    Implements IDisposable

    Private ReadOnly Ciclo As Thread
    Private Chiuso As Boolean
    ''' <summary>The commands received, in order.</summary>
    Public ReadOnly Giornale As New List(Of String)

    Protected Sub New()
        Ciclo = New Thread(AddressOf Guarda) With {.IsBackground = True}
    End Sub

    ''' <summary>Starts watching; a device calls it at the end of its constructor.</summary>
    Protected Sub Avvia()
        Ciclo.Start()
    End Sub

    Protected Sub Registra(Comando As String)
        SyncLock Giornale
            Giornale.Add(Comando)
        End SyncLock
    End Sub

    ''' <summary>A copy of the journal, safe to read while the device serves.</summary>
    Public Function Comandi() As List(Of String)
        SyncLock Giornale
            Return New List(Of String)(Giornale)
        End SyncLock
    End Function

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
