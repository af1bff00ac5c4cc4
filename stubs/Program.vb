''' <summary>
''' Starts one device stand-in by name from the command line, for the examples:
''' Stubs.exe NAME [arguments...]. NAME is the class of the device (Epson, RCH, ...); its Shared
''' Avvia(arguments) starts it, and the process then serves until it is killed.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("uso: Stubs.exe NOME [argomenti...]")
            Return 2
        End If
        Dim Tipo As Type = GetType(Program).Assembly.GetTypes().FirstOrDefault(Function(t) String.Equals(t.Name, args(0), StringComparison.OrdinalIgnoreCase))
        Dim Avvia = If(Tipo Is Nothing, Nothing, Tipo.GetMethod("Avvia", Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static))
        If Avvia Is Nothing Then
            Console.Error.WriteLine("dispositivo sconosciuto: " & args(0))
            Return 2
        End If
        Dim Dispositivo = Avvia.Invoke(Nothing, New Object() {args.Skip(1).ToArray()})
        Console.WriteLine(args(0) & " avviato: " & Dispositivo.ToString())
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
        Return 0
    End Function
End Module
