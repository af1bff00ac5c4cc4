Imports System.Diagnostics

''' <summary>
''' Stand-in for the serial port a register is reached by: a pseudo-terminal made by socat (Debian's
''' socat package) and bridged to the register's stand-in on 127.0.0.1 over TCP, so that a driver
''' set to ConnectionType.Seriale with PortaSeriale = Porta talks to the same stand-in as over TCP.
''' What Mono's SerialPort needs of a serial port and a pty lacks (modem lines, ReadExisting that
''' does not wait) comes from stubs/seriale/seriale.c, preloaded into the test run. Dispose closes
''' the link and the register.
''' </summary>
Public Class Seriale
    Implements IDisposable

    Public ReadOnly Registratore As DispositivoTcp
    ''' <summary>The path of the pty, for PortaSeriale.</summary>
    Public ReadOnly Porta As String = Path.Combine(Path.GetTempPath(), "seriale_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Socat As Process

    Public Sub New(Registratore As DispositivoTcp)
        Me.Registratore = Registratore
        Dim Avvio As New ProcessStartInfo("socat", "PTY,link=" & Porta & ",raw,echo=0 TCP:127.0.0.1:" & Registratore.Porta) With {.UseShellExecute = False}
        ' The preload is for Mono's SerialPort in the test host, not for socat.
        Avvio.EnvironmentVariables.Remove("LD_PRELOAD")
        Socat = Process.Start(Avvio)
        Dim Fine As Date = Now.AddSeconds(5)
        Do Until File.Exists(Porta) OrElse Now > Fine
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>The settings the port was last given, as stty -a shows them.</summary>
    Public Function Impostazioni() As String
        Using Stty = Process.Start(New ProcessStartInfo("stty", "-a -F " & Porta) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Return Stty.StandardOutput.ReadToEnd()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Socat.HasExited Then Socat.Kill()
        Socat.WaitForExit()
        Socat.Dispose()
        File.Delete(Porta)
        Registratore.Dispose()
    End Sub
End Class
