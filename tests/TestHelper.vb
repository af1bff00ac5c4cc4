Imports System.Reflection

''' <summary>
''' Test-only entry behind the licence check: after Inizializza has refused the key, the test
''' switches the driver on through its internal SetA.
''' </summary>
Module TestHelper
    Public Function AvviaDriver(Registratore As ECRStructure) As ECRDriver.ECRDriver
        Dim Driver As New ECRDriver.ECRDriver()
        Driver.UsaPing = False
        Driver.Inizializza(Registratore)
        Attiva()
        Return Driver
    End Function

    Public Sub Attiva()
        GetType(ECRDriver.ECRDriver).GetMethod("SetA", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing)
    End Sub

    ''' <summary>Waits for what the stand-in sees after the driver has already returned.</summary>
    Public Sub Attendi(Condizione As Func(Of Boolean))
        Dim Fine As Date = Now.AddSeconds(3)
        Do Until Condizione() OrElse Now > Fine
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    Public Function CartellaTemp() As String
        Dim Cartella As String = Path.Combine(Path.GetTempPath(), "ecrtest_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Cartella)
        Return Cartella
    End Function
End Module
