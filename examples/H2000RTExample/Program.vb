''' <summary>
''' The host program's part, and no more: H2000RTExample TYPE TARGET
''' TYPE is the RTPRINTERTYPE code; TARGET the register stand-in's 127.0.0.1 port, or for the
''' file-driven types the folder with the driver's Driver and Tickets folders, or for type 4 the
''' folder of CustomRT.exe.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("uso: H2000RTExample TIPO PORTA|CARTELLA")
            Return 2
        End If
        Dim Tipo As Integer = CInt(args(0))
        Dim Cartella As String = If(IsNumeric(args(1)), "", Path.GetFullPath(args(1)))
        ' With a folder, 9100 is only the printer port written for CustomRT.exe (type 4).
        Dim Porta As String = If(Cartella = "", args(1), "9100")
        ' The host runs in its working folder, where CustomRT.exe leaves its answer.
        Dim Lavoro As String = Path.Combine(Path.GetTempPath(), "H2000RTExample")
        Directory.CreateDirectory(Lavoro)
        Directory.SetCurrentDirectory(Lavoro)

        Dim Stampante As New clsRtPrinter()
        Dim Init = Stampante.bInitPrinter("127.0.0.1", Porta, Tipo, Lavoro, Lavoro, Path.Combine(Cartella, "Driver"), Path.Combine(Cartella, "Tickets"),
                                          sGpDatiExePath:=Path.Combine(Cartella, "CustomRT.exe"), sLogPath:=Lavoro, bUsePing:=False)
        Console.WriteLine("bInitPrinter: " & Init)
        Stampante.bAddContoDett(1, "CAFFE", 2, 1.1, 1)
        Stampante.bAddContoDett(1, "ACQUA", 1, 1.5, 2)
        Stampante.bAddContoDett(-2, "CONTANTI", 1, 3.7, 0)
        Console.WriteLine("sStampaScontrino: " & Stampante.sStampaScontrino("", True, ""))
        Console.WriteLine("sStatoCassa: " & Stampante.sStatoCassa())

        Dim Corr As New clsRTCorr()
        Corr.Init(Path.Combine(Lavoro, "Corrispettivi"), "01234567890", "", "00001", Lavoro)
        Corr.bAddCorr(1, 0, Date.Today.ToString("yyyy-MM-dd"), 1.8, 0.4, 22, "")
        Corr.bAddCorr(1, 0, Date.Today.ToString("yyyy-MM-dd"), 1.36, 0.14, 10, "")
        Console.WriteLine("sCreaFileCorrispettivi: " & Corr.sCreaFileCorrispettivi(True, False))
        Return 0
    End Function
End Module
