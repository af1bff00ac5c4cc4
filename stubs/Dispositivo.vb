''' <summary>
''' What every stand-in keeps: the journal of the commands it received, which a test can read, and
''' its own clock.
''' </summary>
Public MustInherit Class Dispositivo
    Private Scarto As TimeSpan
    ''' <summary>The commands received, in order.</summary>
    Public ReadOnly Giornale As New List(Of String)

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

    ''' <summary>The device's clock; setting it moves the clock, which then runs on.</summary>
    Public Property DataOra As Date
        Get
            Return Now + Scarto
        End Get
        Set(value As Date)
            Scarto = value - Now
        End Set
    End Property
End Class
