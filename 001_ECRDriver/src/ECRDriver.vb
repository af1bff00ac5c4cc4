' Puts several fiscal cash-register back ends behind one public object. The caller builds an
' ECRStructure and passes it to Inizializza, then calls the methods for receipts, refunds, free
' text, readings, closures, display, drawer, status and cancellation; each picks a device routine
' by _Registratore.Tipo. All configuration lives in Shared fields, so every ECRDriver instance in
' the process works on the same register, key gate and refund data. Each operation first checks
' the _ABCDE gate, which only a matching Key opens; while it is closed every call returns Esito
' -999, the value of ECRErrors.NONAttivo. Results come back as ErroriECRStru or StatoRTStru, whose
' Esito holds ECRErrors codes.
Imports System.IO
Public Class ECRDriver
    ''' <summary>
    ''' Returned by Versione and shown by About.
    ''' </summary>
    Friend Const _Versione As String = "2.2.1"
    ''' <summary>
    ''' This refund flag and the four fields after it change together. ResoScontrino sets them, and
    ''' StampaScontrino and StampaComandoLibero reset them. Being Shared, they keep their last
    ''' values between calls and across instances.
    ''' </summary>
    Friend Shared ResoRT As Boolean
    Friend Shared ResoRT_Matricola As String
    Friend Shared ResoRT_Data As Date
    Friend Shared ResoRT_Chiusura As Integer
    Friend Shared ResoRT_nScontrino As Integer
    Public Shared StringaResult As String
    ''' <summary>
    ''' Gate checked by every device operation. It becomes True only when Inizializza_In matches the
    ''' key and calls SetA, and SetB clears it. The parameterless constructor calls SetB, so
    ''' creating another ECRDriver closes the gate for all instances until Inizializza runs again.
    ''' </summary>
    Friend Shared _ABCDE As Boolean
    ''' <summary>
    ''' Holds the very object passed to Inizializza, because ECRStructure is a class. Later changes
    ''' the caller makes to that object change what the driver does, with no new call to
    ''' Inizializza.
    ''' </summary>
    Friend Shared _Registratore As ECRStructure
    ''' <summary>
    ''' Refers to the same array the caller passed to StampaScontrino or ResoScontrino, since both
    ''' take it ByRef and assign the reference. It stays set after the call returns.
    ''' </summary>
    Friend Shared Comanda() As ContoStru
    Friend Shared _Appendice As String
    ''' <summary>
    ''' The instance properties below read and write these Shared fields, so a value set through one
    ''' instance applies to all instances.
    ''' </summary>
    Friend Shared _UsaPing As Boolean = True
    Friend Shared _Log As Boolean = True
    ''' <summary>
    ''' Starts as Nothing until the LogFile property sets it.
    ''' </summary>
    Friend Shared _LogFile As String

    ''' <summary>
    ''' Returns whatever AvanzaColonna returns; Inizializza_In appends that to a fixed prefix to
    ''' build the Key it expects.
    ''' </summary>
    Friend Shared Function AvanzaRiga() As String
        AvanzaRiga = AvanzaColonna()
    End Function
    Friend Shared Function AvanzaColonna() As String
        AvanzaColonna = "LICENSE_KEY_PLACEHOLDER"
    End Function
    ''' <summary>
    ''' Backed by the Shared _UsaPing, which defaults to True.
    ''' </summary>
    Public Property UsaPing() As Boolean
        Get
            Return _UsaPing
        End Get
        Set(value As Boolean)
            _UsaPing = value
        End Set
    End Property
    ''' <summary>
    ''' Backed by the Shared _Log, which defaults to True.
    ''' </summary>
    Public Property Log() As Boolean
        Get
            Return _Log
        End Get
        Set(value As Boolean)
            _Log = value
        End Set
    End Property
    Public Property LogFile() As String
        Get
            Return _LogFile
        End Get
        Set(value As String)
            _LogFile = value
        End Set
    End Property
    ''' <summary>
    ''' Closes the gate on creation, so no operation reaches a device until Inizializza succeeds.
    ''' </summary>
    Public Sub New()
        Call SetB()
    End Sub
    ''' <summary>
    ''' Order matters here. Inizializza_In sets _Registratore and the gate first, and the temp
    ''' folder is then chosen from _Registratore, not from the argument. A Nothing argument leaves a
    ''' blank ECRStructure whose paths are Nothing, which VB compares as equal to "". The folder
    ''' then falls through to TmpECRD under the system directory.
    ''' </summary>
    Public Sub Inizializza(Registratore As ECRStructure)
        Call Inizializza_In(Registratore)
        ' Priority is TicketsPath, then DriverPath, then the system directory. For example,
        ' TicketsPath "C:\Tickets" gives TmpDir "C:\Tickets\Temp", and DriverPath is not looked
        ' at.
        If _Registratore.TicketsPath <> "" Then
            TmpDir = _Registratore.TicketsPath + "\Temp"
        ElseIf _Registratore.DriverPath <> "" Then
            TmpDir = _Registratore.DriverPath & "\Temp"
        Else
            Dim winpath As String = System.Environment.SystemDirectory
            TmpDir = winpath & "\TmpECRD"
        End If
        If TmpDir <> "" Then
            ' Errors while creating the folder are dropped. CreateDirectory does nothing when the
            ' folder already exists, so calling Inizializza again needs no extra check.
            Try
                Directory.CreateDirectory(TmpDir)
            Catch ex As Exception

            End Try
        End If
    End Sub
    Public Sub New(Registratore As ECRStructure)
    End Sub
    ''' <summary>
    ''' Closes the gate first, so any path that does not reach SetA ends with _ABCDE False: a
    ''' Nothing argument, or a Key that does not match.
    ''' </summary>
    Friend Shared Sub Inizializza_In(Registratore As ECRStructure)
        Call SetB()
        _Registratore = New ECRStructure
        If IsNothing(Registratore) = False Then
            _Registratore = Registratore
            ' Key must equal a fixed prefix followed by AvanzaRiga's result, as one exact string
            ' comparison. Any other Key, including an empty one, leaves the gate closed.
            If _Registratore.Key = "Valnotia-Horeca-" & AvanzaRiga() Then
                Call SetA()
            Else
                Call SetB()
            End If
        End If
        ' Takes the decimal separator from the current culture. Format(0, "0.0") yields "0,0"
        ' under an Italian culture and "0.0" under an English one, and Mid(tmp, 2, 1) takes the
        ' second character: "," or "." respectively.
        Dim tmp As String = Format(0, "0.0")
        Virgola = Mid(tmp, 2, 1)

        ' SepDec and Virgola always hold the same character after this method.
        SepDec = Mid(tmp, 2, 1)
        ' Punto gets the other of the two symbols: with Virgola "," it becomes ".", and with
        ' Virgola "." it becomes ",".
        If Virgola = "," Then
            Punto = "."
        Else
            Punto = ","
        End If
    End Sub
    Public Function Versione() As String
        Versione = _Versione
    End Function
    ''' <summary>
    ''' Opens the gate; it is called only from Inizializza_In after a Key match.
    ''' </summary>
    Friend Shared Sub SetA()
        _ABCDE = True
    End Sub
    Friend Shared Sub SetB()
        _ABCDE = False
    End Sub
    ''' <summary>
    ''' Parses a flat text bill and hands it to StampaScontrino. Records are separated by ";" and
    ''' fields by ":", in the order Tipo, Descrizione, Quantita, Prezzo, Importo, RepartoCassa,
    ''' Aliquota. For example, "1:Water:2:1:2:1:22" gives Tipo 1, description Water and department
    ''' 1.
    ''' </summary>
    Public Function StampaScontrinoStringa(Conto As String, Optional Appendice As String = "", Optional Barcode As String = "", Optional LotteryCode As String = "") As ErroriECRStru
        Dim TmpStringa() As String
        TmpStringa = Split(Conto, ";")
        ' The array is sized to the number of ";" pieces. A trailing ";" therefore leaves a last
        ' slot that is never created and stays Nothing: "a;b;" splits into three pieces, and slot
        ' 2 is Nothing.
        Dim TmpConto(UBound(TmpStringa)) As ContoStru
        For x As Integer = 0 To UBound(TmpStringa)
            If TmpStringa(x) <> "" Then
                Dim TmpStringa3() As String
                ' Every non-empty record needs at least seven ":" fields. With fewer,
                ' TmpStringa3(n) throws IndexOutOfRangeException, and this method does not catch
                ' it.
                TmpStringa3 = Split(TmpStringa(x), ":")
                TmpConto(x) = New ContoStru
                With TmpConto(x)
                    ' Val reads the leading number with "." as the decimal point, whatever the
                    ' culture, and ignores the rest: "3x" gives 3 and plain text gives 0. A first
                    ' record whose Tipo comes out 0 makes StampaScontrino skip printing.
                    .Tipo = Val(TmpStringa3(0))
                    .Descrizione = TmpStringa3(1)
                    .Quantita = MyVal(TmpStringa3(2))
                    .Prezzo = MyVal(TmpStringa3(3))
                    .Importo = MyVal(TmpStringa3(4))
                    ' CInt rounds the Val result to the nearest integer, with halves going to the
                    ' even number, so "2.5" becomes department 2.
                    .RepartoCassa = CInt(Val(TmpStringa3(5)))
                    .Aliquota = MyVal(TmpStringa3(6))
                End With
            End If
        Next
        StampaScontrinoStringa = StampaScontrino(TmpConto, Appendice, Barcode, LotteryCode)
    End Function
    ''' <summary>
    ''' Prints a refund document. The original receipt's serial, date, closure number and receipt
    ''' number are stored in the Shared ResoRT fields before dispatch. ResoRT stays True after this
    ''' returns, until StampaScontrino or StampaComandoLibero clears it.
    ''' </summary>
    Public Function ResoScontrino(ByRef Conto() As ContoStru, ByVal Matricola As String, ByVal Data As Date, ByVal Chiusura As Integer, ByVal nScontrino As Integer) As ErroriECRStru
        ResoRT = True
        ResoRT_Matricola = Matricola
        ResoRT_Data = Data
        ResoRT_Chiusura = Chiusura
        ResoRT_nScontrino = nScontrino
        ResoScontrino = New ErroriECRStru
        ResoScontrino.Esito = ECRErrors.NONEseguito
        ResoScontrino.Dati = ""
        ' A Nothing Conto skips dispatch and returns NONEseguito. An empty array, or a Nothing
        ' first element, makes Conto(0) throw outside the Try.
        If IsNothing(Conto) = False Then
            Comanda = Conto
            ' A first line with Tipo 0 also skips dispatch and returns NONEseguito.
            If Conto(0).Tipo <> 0 Then
                ' Any exception from a device routine is swallowed. The result then keeps its last
                ' value: NONEseguito, because the failing call never assigned one.
                Try
                    ' For refunds, Appendice, Barcode and LotteryCode are always passed as empty
                    ' strings, whatever the device type.
                    If _ABCDE = True Then
                        Select Case _Registratore.Tipo
                            Case ECRType.Generic_XonXoff
                                ResoScontrino = ScontrinoXonXoff(_Registratore, 0, Comanda, False, False, 20, "", Nothing, "", 20, "")
                            Case ECRType.TreiFast_Easy
                                ResoScontrino = ScontrinoXonXoff(_Registratore, 2, Comanda, False, False, 20, "", Nothing, "", 20, "")
                            Case ECRType.AxonFP
                                ResoScontrino = ScontrinoAxonFP(_Registratore, Comanda, False, False, "", Nothing, "", "")
                            Case ECRType.CustomSR
                                ResoScontrino = ScontrinoXonXoff(_Registratore, 1, Comanda, False, False, 20, "", Nothing, "", 20, "")
                            Case ECRType.CustomKR
                                ResoScontrino = ScontrinoCustomKR(_Registratore, 0, Comanda, False, False, 20, "", Nothing, "", "")
                            Case ECRType.RCHPrintF
                                ResoScontrino = ScontrinoRCH(_Registratore, 0, Comanda, False, False, 20, "", Nothing, "", "")
                            Case ECRType.EpsonFP
                                ResoScontrino = ScontrinoEpsonFP(_Registratore, 0, Comanda, False, False, 20, "", Nothing, "", "")
                            Case ECRType.Ditron_WinECRCom
                                ResoScontrino = ScontrinoWinEcrCom(_Registratore, Comanda, False, False, "", Nothing, "", False, "")
                            Case ECRType.Olivetti_ELA
                                ResoScontrino = ScontrinoOlivetti(_Registratore, Comanda, False, False, "", Nothing, "", "")
                            Case ECRType.DTR_GO
                                ResoScontrino = ScontrinoXonXoff(_Registratore, 3, Comanda, False, False, 20, "", Nothing, "", 40, "")
                            Case Else
                                ' Nessuno and any number outside ECRType land here.
                                ResoScontrino.Esito = ECRErrors.TipoCassa_NONValido
                        End Select
                    Else
                        ' Same value as ECRErrors.NONAttivo; every gated method below returns it
                        ' while the key has not been accepted.
                        ResoScontrino.Esito = -999
                    End If
                Catch
                End Try
            End If
        End If
    End Function
    ''' <summary>
    ''' Sends a caller-supplied command string to the register. Like StampaScontrino, it first
    ''' clears the refund fields, so a later device call does not see values from an earlier
    ''' ResoScontrino. Four types share ComandoLiberoXonXoff.
    ''' </summary>
    Public Function StampaComandoLibero(ComandoLibero As String) As ErroriECRStru

        ResoRT = False
        ResoRT_Matricola = ""
        ResoRT_Data = Nothing
        ResoRT_Chiusura = 0
        ResoRT_nScontrino = 0
        StampaComandoLibero = New ErroriECRStru
        StampaComandoLibero.Esito = ECRErrors.NONEseguito
        StampaComandoLibero.Dati = ""
        ' Exceptions raised by the device routines are swallowed, and the result stays
        ' NONEseguito.
        Try
            If _ABCDE = True Then
                Select Case _Registratore.Tipo
                    Case ECRType.Generic_XonXoff
                        StampaComandoLibero = ComandoLiberoXonXoff(_Registratore, ComandoLibero)
                    Case ECRType.TreiFast_Easy
                        StampaComandoLibero = ComandoLiberoXonXoff(_Registratore, ComandoLibero)
                    Case ECRType.AxonFP
                        StampaComandoLibero = ComandoLiberoAxonFP(_Registratore, ComandoLibero)
                    Case ECRType.CustomSR
                        StampaComandoLibero = ComandoLiberoXonXoff(_Registratore, ComandoLibero)
                    Case ECRType.CustomKR
                        StampaComandoLibero = ComandoLiberoCustomKR(_Registratore, ComandoLibero)
                    Case ECRType.RCHPrintF
                        StampaComandoLibero = ComandoLiberoRCH(_Registratore, ComandoLibero)
                    Case ECRType.EpsonFP
                        StampaComandoLibero = ComandoLiberoEpson(_Registratore, ComandoLibero)
                    Case ECRType.Ditron_WinECRCom
                        StampaComandoLibero = ComandoLiberoWinECRCom(_Registratore, ComandoLibero)
                    Case ECRType.Olivetti_ELA
                        StampaComandoLibero = ComandoLiberoOlivetti(_Registratore, ComandoLibero)
                    Case ECRType.DTR_GO
                        StampaComandoLibero = ComandoLiberoXonXoff(_Registratore, ComandoLibero)
                    Case Else
                        StampaComandoLibero.Esito = ECRErrors.TipoCassa_NONValido
                End Select
            Else
                StampaComandoLibero.Esito = -999
            End If
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Main sale entry, also reached from StampaScontrinoStringa. It follows the same checks as
    ''' ResoScontrino but passes the caller's Appendice, Barcode and LotteryCode through to the
    ''' device routine.
    ''' </summary>
    Public Function StampaScontrino(ByRef Conto() As ContoStru, Optional Appendice As String = "", Optional Barcode As String = "", Optional LotteryCode As String = "") As ErroriECRStru
        ' Clears the refund fields an earlier ResoScontrino may have left, so this call runs with
        ' ResoRT False.
        ResoRT = False
        ResoRT_Matricola = ""
        ResoRT_Data = Nothing
        ResoRT_Chiusura = 0
        ResoRT_nScontrino = 0
        ' Barcode is upper-cased only here; StampaNONFiscale passes its barcode unchanged.
        Barcode = UCase(Barcode)
        StampaScontrino = New ErroriECRStru
        StampaScontrino.Esito = ECRErrors.NONEseguito
        StampaScontrino.Dati = ""
        If IsNothing(Conto) = False Then
            Comanda = Conto
            ' A Nothing Conto, or Tipo 0 on the first line, returns NONEseguito. An empty array,
            ' or a Nothing first element, throws here before the Try.
            If Conto(0).Tipo <> 0 Then
                Try
                    If _ABCDE = True Then
                        Select Case _Registratore.Tipo
                            ' The Generic_XonXoff case passes empty Appendice and Barcode and
                            ' keeps only LotteryCode. The XonXoff-family cases differ only in the
                            ' integer passed second and the one passed tenth, which is 40 only for
                            ' DTR_GO.
                            Case ECRType.Generic_XonXoff
                                StampaScontrino = ScontrinoXonXoff(_Registratore, 0, Comanda, False, False, 20, "", Nothing, "", 20, LotteryCode)
                            Case ECRType.TreiFast_Easy
                                StampaScontrino = ScontrinoXonXoff(_Registratore, 2, Comanda, False, False, 20, Appendice, Nothing, Barcode, 20, LotteryCode)
                            Case ECRType.AxonFP
                                StampaScontrino = ScontrinoAxonFP(_Registratore, Comanda, False, False, Appendice, Nothing, Barcode, LotteryCode)
                            Case ECRType.CustomSR
                                StampaScontrino = ScontrinoXonXoff(_Registratore, 1, Comanda, False, False, 20, Appendice, Nothing, Barcode, 20, LotteryCode)
                            Case ECRType.CustomKR
                                StampaScontrino = ScontrinoCustomKR(_Registratore, 0, Comanda, False, False, 20, Appendice, Nothing, Barcode, LotteryCode)
                            Case ECRType.RCHPrintF
                                StampaScontrino = ScontrinoRCH(_Registratore, 0, Comanda, False, False, 20, Appendice, Nothing, Barcode, LotteryCode)
                            Case ECRType.EpsonFP
                                StampaScontrino = ScontrinoEpsonFP(_Registratore, 0, Comanda, False, False, 20, Appendice, Nothing, Barcode, LotteryCode)
                            Case ECRType.Ditron_WinECRCom
                                StampaScontrino = ScontrinoWinEcrCom(_Registratore, Comanda, False, False, Appendice, Nothing, Barcode, False, LotteryCode)
                            Case ECRType.Olivetti_ELA
                                StampaScontrino = ScontrinoOlivetti(_Registratore, Comanda, False, False, Appendice, Nothing, Barcode, LotteryCode)
                            Case ECRType.DTR_GO
                                StampaScontrino = ScontrinoXonXoff(_Registratore, 1, Comanda, False, False, 20, Appendice, Nothing, Barcode, 40, LotteryCode)
                            Case Else
                                StampaScontrino.Esito = ECRErrors.TipoCassa_NONValido
                        End Select
                    Else
                        StampaScontrino.Esito = -999
                    End If
                Catch ex As Exception
                    ex.Message.ToString()
                End Try
            End If
        End If
    End Function

    ''' <summary>
    ''' Prints free text outside a fiscal receipt. An empty Stringa skips everything, including the
    ''' gate check, and returns the structure's default value: Esito 0, which reads as NONEseguito,
    ''' and Dati Nothing.
    ''' </summary>
    Public Function StampaNONFiscale(ByRef Stringa As String, ByVal Colonne As String, ByVal Barcode As String) As ErroriECRStru
        If Stringa <> "" Then
            StampaNONFiscale = New ErroriECRStru
            If _ABCDE = True Then
                Select Case _Registratore.Tipo
                    Case ECRType.Generic_XonXoff
                        ' CShort(Colonne) runs only in the cases that take a column count. A
                        ' non-numeric Colonne throws InvalidCastException, which is not caught
                        ' here. The AxonFP, WinECRCom and Olivetti routines never read Colonne,
                        ' and Generic_XonXoff also drops Barcode.
                        StampaNONFiscale = StampaSuECRXonXoff(_Registratore, Stringa, 0, CShort(Colonne), False, 0, 0, 0, False, "")
                    Case ECRType.TreiFast_Easy
                        StampaNONFiscale = StampaSuECRXonXoff(_Registratore, Stringa, 1, CShort(Colonne), False, 0, 0, 0, False, Barcode)
                    Case ECRType.AxonFP
                        StampaNONFiscale = StampaSuECRAxonFP(_Registratore, Stringa, Barcode)
                    Case ECRType.CustomSR
                        StampaNONFiscale = StampaSuECRXonXoff(_Registratore, Stringa, 0, CShort(Colonne), False, 0, 0, 0, False, Barcode)
                    Case ECRType.CustomKR
                        StampaNONFiscale = StampaSuECRCustomKR(_Registratore, Stringa, 0, CShort(Colonne), False, 0, 0, 0, False, Barcode)
                    Case ECRType.RCHPrintF
                        StampaNONFiscale = StampaSuECRRCH(_Registratore, Stringa, 0, CShort(Colonne), False, 0, 0, 0, False, Barcode)
                    Case ECRType.EpsonFP
                        StampaNONFiscale = StampaSuECREpsonFP(_Registratore, Stringa, 0, CShort(Colonne), False, 0, 0, 0, False, Barcode)
                    Case ECRType.Ditron_WinECRCom
                        StampaNONFiscale = StampaSuECRWinECRCom(_Registratore, Stringa, Barcode)
                    Case ECRType.Olivetti_ELA
                        StampaNONFiscale = StampaSuECROlivetti(_Registratore, Stringa)
                    Case ECRType.DTR_GO
                        StampaNONFiscale = StampaSuECRXonXoff(_Registratore, Stringa, 0, CShort(Colonne), False, 0, 0, 0, False, Barcode)
                    Case Else
                        StampaNONFiscale.Esito = ECRErrors.TipoCassa_NONValido
                End Select
            Else
                StampaNONFiscale.Esito = -999
            End If
        End If
    End Function
    ''' <summary>
    ''' Prints the fiscal memory between two dates. The Generic_XonXoff case is empty and returns
    ''' NONEseguito. AxonFP has no case, so it falls to Case Else and gets TipoCassa_NONValido.
    ''' </summary>
    Public Function StampaMemoriaFiscale(ByVal DataDal As Date, ByVal DataAl As Date) As ErroriECRStru
        StampaMemoriaFiscale = New ErroriECRStru
        If _ABCDE = True Then
            Select Case _Registratore.Tipo
                Case ECRType.Generic_XonXoff
                Case ECRType.TreiFast_Easy
                    StampaMemoriaFiscale = StampaMemoriaFiscaleXonXoff(_Registratore, 1, DataDal, DataAl)
                Case ECRType.CustomSR
                    StampaMemoriaFiscale = StampaMemoriaFiscaleXonXoff(_Registratore, 0, DataDal, DataAl)
                Case ECRType.CustomKR
                    StampaMemoriaFiscale = StampaMemoriaFiscaleCustomKR(_Registratore, 0, DataDal, DataAl)
                Case ECRType.RCHPrintF
                    StampaMemoriaFiscale = StampaMemoriaFiscaleRCH(_Registratore, 0, DataDal, DataAl)
                Case ECRType.EpsonFP
                    StampaMemoriaFiscale = StampaMemoriaFiscaleEpsonFP(_Registratore, 0, DataDal, DataAl)
                Case ECRType.Ditron_WinECRCom
                    StampaMemoriaFiscale.Esito = ECRErrors.NONDisponibile
                Case ECRType.Olivetti_ELA
                    StampaMemoriaFiscale.Esito = ECRErrors.NONDisponibile
                Case ECRType.DTR_GO
                    ' DTR_GO uses the same routine as StampaGiornaleDiFondo; the two calls differ
                    ' only in the last argument, "2w" here and "5w" there.
                    StampaMemoriaFiscale = StampeDaMemoriaDGFESarema(_Registratore, DataDal, DataAl, "2w")
                Case Else
                    StampaMemoriaFiscale.Esito = ECRErrors.TipoCassa_NONValido
            End Select
        Else
            StampaMemoriaFiscale.Esito = -999
        End If

    End Function
    ''' <summary>
    ''' Prints the journal between two dates. The branches are like StampaMemoriaFiscale's, except
    ''' that Generic_XonXoff answers NONDisponibile and AxonFP has a routine of its own.
    ''' </summary>
    Public Function StampaGiornaleDiFondo(ByVal DataDal As Date, ByVal DataAl As Date) As ErroriECRStru
        StampaGiornaleDiFondo = New ErroriECRStru
        If _ABCDE = True Then
            Select Case _Registratore.Tipo
                Case ECRType.Generic_XonXoff
                    StampaGiornaleDiFondo.Esito = ECRErrors.NONDisponibile
                Case ECRType.TreiFast_Easy
                    StampaGiornaleDiFondo = StampaGiornaleDiFondoXonXoff(_Registratore, 1, DataDal, DataAl)
                Case ECRType.AxonFP
                    StampaGiornaleDiFondo = StampaGiornaleDiFondoAxonFP(_Registratore, DataDal, DataAl)
                Case ECRType.CustomSR
                    StampaGiornaleDiFondo = StampaGiornaleDiFondoXonXoff(_Registratore, 0, DataDal, DataAl)
                Case ECRType.CustomKR
                    StampaGiornaleDiFondo = StampaGiornaleDiFondoCustomKR(_Registratore, 0, DataDal, DataAl)
                Case ECRType.RCHPrintF
                    StampaGiornaleDiFondo = StampaGiornaleDiFondoRCH(_Registratore, 0, DataDal, DataAl)
                Case ECRType.EpsonFP
                    StampaGiornaleDiFondo = StampaGiornaleDiFondoEpsonFP(_Registratore, 0, DataDal, DataAl)
                Case ECRType.Ditron_WinECRCom
                    StampaGiornaleDiFondo.Esito = ECRErrors.NONDisponibile
                Case ECRType.Olivetti_ELA
                    StampaGiornaleDiFondo.Esito = ECRErrors.NONDisponibile
                Case ECRType.DTR_GO
                    StampaGiornaleDiFondo = StampeDaMemoriaDGFESarema(_Registratore, DataDal, DataAl, "5w")
                Case Else
                    StampaGiornaleDiFondo.Esito = ECRErrors.TipoCassa_NONValido
            End Select
        Else
            StampaGiornaleDiFondo.Esito = -999
        End If
    End Function
    ''' <summary>
    ''' Reads the register's date and time. Only three types query the device; DTR_GO is not listed,
    ''' so it gets TipoCassa_NONValido.
    ''' </summary>
    Public Function LeggiDataOraCassa() As ErroriECRStru
        LeggiDataOraCassa = New ErroriECRStru
        If _ABCDE = True Then
            Select Case _Registratore.Tipo
                Case ECRType.Generic_XonXoff, ECRType.CustomSR, ECRType.TreiFast_Easy, ECRType.AxonFP
                    LeggiDataOraCassa.Esito = ECRErrors.NONDisponibile
                Case ECRType.CustomKR
                    LeggiDataOraCassa = LeggiDataCassaCustomKR(_Registratore, 0)
                Case ECRType.RCHPrintF
                    LeggiDataOraCassa = LeggiDataCassaRCH(_Registratore, 0)
                Case ECRType.EpsonFP
                    LeggiDataOraCassa = LeggiDataCassaEpsonFP(_Registratore, 0)
                Case ECRType.Ditron_WinECRCom
                    LeggiDataOraCassa.Esito = ECRErrors.NONDisponibile
                Case ECRType.Olivetti_ELA
                    LeggiDataOraCassa.Esito = ECRErrors.NONDisponibile
                Case Else
                    LeggiDataOraCassa.Esito = ECRErrors.TipoCassa_NONValido
            End Select
        Else
            LeggiDataOraCassa.Esito = -999
        End If
    End Function
    ''' <summary>
    ''' TipoLettura reaches only the CustomKR, WinECRCom and Olivetti routines. Every other type
    ''' gets a fixed 0 or 1, or no argument at all, whatever the caller passes.
    ''' </summary>
    Public Function LetturaFiscale(Optional ByVal TipoLettura As Short = 0) As ErroriECRStru
        LetturaFiscale = New ErroriECRStru
        If _ABCDE = True Then
            Select Case _Registratore.Tipo
                Case ECRType.Generic_XonXoff
                    LetturaFiscale = LetturaFiscaleXonXoff(_Registratore, 1)
                Case ECRType.TreiFast_Easy
                    LetturaFiscale = LetturaFiscaleXonXoff(_Registratore, 1)
                Case ECRType.AxonFP
                    LetturaFiscale = LetturaFiscaleAxonFP(_Registratore)
                Case ECRType.CustomSR
                    LetturaFiscale = LetturaFiscaleXonXoff(_Registratore, 0)
                Case ECRType.CustomKR
                    LetturaFiscale = LetturaFiscaleCustomKR(_Registratore, TipoLettura)
                Case ECRType.RCHPrintF
                    LetturaFiscale = LetturaFiscaleRCH(_Registratore, 0)
                Case ECRType.EpsonFP
                    LetturaFiscale = LetturaFiscaleEpsonFP(_Registratore, 0)
                Case ECRType.Ditron_WinECRCom
                    LetturaFiscale = LetturaFiscaleWinECRCom(_Registratore, TipoLettura)
                Case ECRType.Olivetti_ELA
                    LetturaFiscale = LetturaFiscaleOlivetti(_Registratore, TipoLettura)
                Case ECRType.DTR_GO
                    LetturaFiscale = LetturaFiscaleXonXoff(_Registratore, 0)
                Case Else
                    LetturaFiscale.Esito = ECRErrors.TipoCassa_NONValido
            End Select
        Else
            LetturaFiscale.Esito = -999
        End If
    End Function
    ''' <summary>
    ''' TipoChiusura is forwarded for most types. CustomSR and RCHPrintF always get 0, and the
    ''' AxonFP and Olivetti routines take no such argument.
    ''' </summary>
    Public Function ChiusuraFiscale(Optional ByVal TipoChiusura As Short = 0) As ErroriECRStru
        ChiusuraFiscale = New ErroriECRStru
        If _ABCDE = True Then
            Select Case _Registratore.Tipo
                Case ECRType.Generic_XonXoff
                    ChiusuraFiscale = ChiusuraFiscaleXonXoff(_Registratore, TipoChiusura)
                Case ECRType.TreiFast_Easy
                    ChiusuraFiscale = ChiusuraFiscaleXonXoff(_Registratore, TipoChiusura)
                Case ECRType.CustomSR
                    ChiusuraFiscale = ChiusuraFiscaleXonXoff(_Registratore, 0)
                Case ECRType.AxonFP
                    ChiusuraFiscale = ChiusuraFiscaleAxonFP(_Registratore)
                Case ECRType.CustomKR
                    ChiusuraFiscale = ChiusuraFiscaleCustomKR(_Registratore, TipoChiusura)
                Case ECRType.RCHPrintF
                    ChiusuraFiscale = ChiusuraFiscaleRCH(_Registratore, 0)
                Case ECRType.EpsonFP
                    ChiusuraFiscale = ChiusuraFiscaleEpsonFP(_Registratore, TipoChiusura)
                Case ECRType.Ditron_WinECRCom
                    ChiusuraFiscale = ChiusuraFiscaleWinECRCom(_Registratore, TipoChiusura)
                Case ECRType.Olivetti_ELA
                    ChiusuraFiscale = ChiusuraFiscaleOlivetti(_Registratore)
                Case ECRType.DTR_GO
                    ChiusuraFiscale = ChiusuraFiscaleXonXoff(_Registratore, TipoChiusura)
                Case Else
                    ChiusuraFiscale.Esito = ECRErrors.TipoCassa_NONValido
            End Select
        Else
            ChiusuraFiscale.Esito = -999
        End If
    End Function
    ''' <summary>
    ''' Writes two lines on the customer display. Generic_XonXoff has an empty case and returns
    ''' NONEseguito; DTR_GO is not listed and returns TipoCassa_NONValido. The two XonXoff-family
    ''' calls differ only in their last number, 16 or 20.
    ''' </summary>
    Public Function ScriviDisplay(Riga1 As String, Riga2 As String) As ErroriECRStru
        ScriviDisplay = New ErroriECRStru
        If _ABCDE = True Then
            Select Case _Registratore.Tipo
                Case ECRType.Generic_XonXoff
                Case ECRType.TreiFast_Easy
                    ScriviDisplay = ScriviDisplayXonXoff(_Registratore, Riga1, Riga2, 0, 16)
                Case ECRType.CustomSR
                    ScriviDisplay = ScriviDisplayXonXoff(_Registratore, Riga1, Riga2, 0, 20)
                Case ECRType.AxonFP
                    ScriviDisplay = ScriviDisplayAxonFP(_Registratore, Riga1, Riga2)
                Case ECRType.CustomKR
                    ScriviDisplay = ScriviDisplayCustomKR(_Registratore, Riga1, Riga2)
                Case ECRType.RCHPrintF
                    ScriviDisplay = ScriviDisplayRCH(_Registratore, Riga1, Riga2)
                Case ECRType.EpsonFP
                    ScriviDisplay = ScriviDisplayEpsonFP(_Registratore, Riga1, Riga2)
                Case ECRType.Ditron_WinECRCom
                    ScriviDisplay.Esito = ECRErrors.NONDisponibile
                Case ECRType.Olivetti_ELA
                    ScriviDisplay.Esito = ECRErrors.NONDisponibile
                Case Else
                    ScriviDisplay.Esito = ECRErrors.TipoCassa_NONValido
            End Select
        Else
            ScriviDisplay.Esito = -999
        End If
    End Function
    ''' <summary>
    ''' Four device types share ApriCassettoXonXoff; the other types each have a routine of their
    ''' own.
    ''' </summary>
    Public Function ApriCassetto() As ErroriECRStru
        ApriCassetto = New ErroriECRStru
        If _ABCDE = True Then
            Select Case _Registratore.Tipo
                Case ECRType.Generic_XonXoff, ECRType.CustomSR, ECRType.TreiFast_Easy, ECRType.DTR_GO
                    ApriCassetto = ApriCassettoXonXoff(_Registratore)
                Case ECRType.AxonFP
                    ApriCassetto = ApriCassettoAxonFP(_Registratore)
                Case ECRType.CustomKR
                    ApriCassetto = ApriCassettoCustomKR(_Registratore)
                Case ECRType.RCHPrintF
                    ApriCassetto = ApriCassettoRCH(_Registratore)
                Case ECRType.EpsonFP
                    ApriCassetto = ApriCassettoEpsonFP(_Registratore)
                Case ECRType.Ditron_WinECRCom
                    ApriCassetto = ApriCassettoWinECRCom(_Registratore)
                Case ECRType.Olivetti_ELA
                    ApriCassetto = ApriCassettoOlivetti(_Registratore)
                Case Else
                    ApriCassetto.Esito = ECRErrors.TipoCassa_NONValido
            End Select
        Else
            ApriCassetto.Esito = -999
        End If
    End Function
    ''' <summary>
    ''' Reads the device status into a StatoRTStru instead of an ErroriECRStru. Generic_XonXoff and
    ''' CustomSR answer NONDisponibile without contacting the device.
    ''' </summary>
    Public Function GetStatoCassa() As StatoRTStru
        GetStatoCassa = New StatoRTStru
        If _ABCDE = True Then
            Select Case _Registratore.Tipo
                Case ECRType.Generic_XonXoff, ECRType.CustomSR
                    GetStatoCassa.Esito = ECRErrors.NONDisponibile
                Case ECRType.TreiFast_Easy
                    GetStatoCassa = GetStatoRT_Treifasy(_Registratore)
                Case ECRType.AxonFP
                    GetStatoCassa = GetStatoRT_AxonFP(_Registratore)
                Case ECRType.CustomKR
                    GetStatoCassa = GetStatoRT_CustomKR(_Registratore)
                Case ECRType.RCHPrintF
                    GetStatoCassa = GetStatoRT_RCH(_Registratore)
                Case ECRType.EpsonFP
                    GetStatoCassa = GetStatoRT_EpsonFP(_Registratore)
                Case ECRType.Ditron_WinECRCom
                    GetStatoCassa = GetStatoRT_WinECRCom(_Registratore, False)
                Case ECRType.Olivetti_ELA
                    GetStatoCassa = GetStatoRT_Olivetti(_Registratore)
                Case ECRType.DTR_GO
                    GetStatoCassa = GetStatoRT_DTRGO(_Registratore)
                Case Else
                    GetStatoCassa.Esito = ECRErrors.TipoCassa_NONValido
            End Select
        Else
            GetStatoCassa.Esito = -999
        End If
        ' Runs on every path, including a closed gate or an unknown type. There IDStato stays 0,
        ' so Stato becomes "FUORI SERVIZIO".
        GetStatoCassa.Stato = GetDescrizioneStatoRT(GetStatoCassa.IDStato)
    End Function
    ''' <summary>
    ''' The string-date overloads convert with CDate under the current culture, so day and month
    ''' order follow the system settings. Text that is not a date throws InvalidCastException before
    ''' anything is printed.
    ''' </summary>
    Public Function AnnullaScontrinoManualeStringa(ByVal MatricolaAnnullo As String, ByVal sDataAnnullo As String, ByVal Chiusura As Integer, ByVal nScontrino As Integer, ByVal Conto As String) As ErroriECRStru
        AnnullaScontrinoManualeStringa = AnnullaScontrinoManualeStringa(MatricolaAnnullo, CDate(sDataAnnullo), Chiusura, nScontrino, Conto)
    End Function
    ''' <summary>
    ''' Parses Conto with exactly the rules of StampaScontrinoStringa, including a trailing ";"
    ''' leaving a Nothing slot and short records throwing.
    ''' </summary>
    Public Function AnnullaScontrinoManualeStringa(ByVal MatricolaAnnullo As String, ByVal DataAnnullo As Date, ByVal Chiusura As Integer, ByVal nScontrino As Integer, ByVal Conto As String) As ErroriECRStru
        Dim TmpStringa() As String
        TmpStringa = Split(Conto, ";")
        Dim TmpConto(UBound(TmpStringa)) As ContoStru
        For x As Integer = 0 To UBound(TmpStringa)
            If TmpStringa(x) <> "" Then
                Dim TmpStringa3() As String
                TmpStringa3 = Split(TmpStringa(x), ":")
                TmpConto(x) = New ContoStru
                With TmpConto(x)
                    .Tipo = Val(TmpStringa3(0))
                    .Descrizione = TmpStringa3(1)
                    .Quantita = MyVal(TmpStringa3(2))
                    .Prezzo = MyVal(TmpStringa3(3))
                    .Importo = MyVal(TmpStringa3(4))
                    .RepartoCassa = CInt(Val(TmpStringa3(5)))
                    .Aliquota = MyVal(TmpStringa3(6))
                End With
            End If
        Next
        AnnullaScontrinoManualeStringa = AnnullaScontrinoManuale(MatricolaAnnullo, DataAnnullo, Chiusura, nScontrino, TmpConto)
    End Function
    Public Function AnnullaScontrinoManuale(ByVal MatricolaAnnullo As String, ByVal sDataAnnullo As String, ByVal Chiusura As Integer, ByVal nScontrino As Integer, ByRef Conto() As ContoStru) As ErroriECRStru
        AnnullaScontrinoManuale = AnnullaScontrinoManuale(MatricolaAnnullo, CDate(sDataAnnullo), Chiusura, nScontrino, Conto)
    End Function
    ''' <summary>
    ''' Only the WinECRCom case calls a device routine. Every other type, listed or not, keeps the
    ''' initial NONEseguito, because this Select has no Case Else.
    ''' </summary>
    Public Function AnnullaScontrinoManuale(ByVal MatricolaAnnullo As String, ByVal DataAnnullo As Date, ByVal Chiusura As Integer, ByVal nScontrino As Integer, ByRef Conto() As ContoStru) As ErroriECRStru
        AnnullaScontrinoManuale = New ErroriECRStru
        If _ABCDE = True Then
            Select Case _Registratore.Tipo
                Case ECRType.Generic_XonXoff
                Case ECRType.CustomSR
                Case ECRType.TreiFast_Easy
                Case ECRType.AxonFP
                Case ECRType.CustomKR
                Case ECRType.RCHPrintF
                Case ECRType.EpsonFP
                Case ECRType.Olivetti_ELA
                Case ECRType.Ditron_WinECRCom
                    AnnullaScontrinoManuale = AnnulloManuale_WinECRCom(_Registratore, MatricolaAnnullo, DataAnnullo, Chiusura, nScontrino, Conto)
            End Select
        Else
            AnnullaScontrinoManuale.Esito = -999
        End If
    End Function
    Public Function AnnullaScontrino(ByVal MatricolaAnnullo As String, ByVal sDataAnnullo As String, ByVal Chiusura As Integer, ByVal nScontrino As Integer) As ErroriECRStru
        AnnullaScontrino = AnnullaScontrino(MatricolaAnnullo, CDate(sDataAnnullo), Chiusura, nScontrino)
    End Function
    ''' <summary>
    ''' Cancels a receipt already issued, identified by serial, date, closure and number. Each back
    ''' end takes a different subset: TreiFast_Easy gets closure and number as text and no date,
    ''' Olivetti gets no serial, and DTR_GO gets the numbers as text plus the date.
    ''' </summary>
    Public Function AnnullaScontrino(ByVal MatricolaAnnullo As String, ByVal DataAnnullo As Date, ByVal Chiusura As Integer, ByVal nScontrino As Integer) As ErroriECRStru
        AnnullaScontrino = New ErroriECRStru
        If _ABCDE = True Then
            Select Case _Registratore.Tipo
                Case ECRType.TreiFast_Easy
                    AnnullaScontrino = AnnulloRT_Treifasy(_Registratore, MatricolaAnnullo, Chiusura.ToString(), CStr(nScontrino))
                Case ECRType.Generic_XonXoff, ECRType.CustomSR
                    AnnullaScontrino.Esito = ECRErrors.NONDisponibile
                Case ECRType.AxonFP
                    AnnullaScontrino = Annullo_AxonFP(_Registratore, MatricolaAnnullo, DataAnnullo, Chiusura, nScontrino)
                Case ECRType.CustomKR
                    AnnullaScontrino = Annullo_CustomKR(_Registratore, MatricolaAnnullo, DataAnnullo, Chiusura, nScontrino)
                Case ECRType.RCHPrintF
                    AnnullaScontrino = Annullo_RCH(_Registratore, MatricolaAnnullo, DataAnnullo, Chiusura, nScontrino)
                Case ECRType.EpsonFP
                    AnnullaScontrino = Annullo_EpsonFP(_Registratore, MatricolaAnnullo, DataAnnullo, Chiusura, nScontrino)
                Case ECRType.Ditron_WinECRCom
                    AnnullaScontrino = Annullo_WinECRCom(_Registratore, MatricolaAnnullo, DataAnnullo, Chiusura, nScontrino)
                Case ECRType.Olivetti_ELA
                    AnnullaScontrino = Annullo_Olivetti(_Registratore, DataAnnullo, Chiusura, nScontrino)
                Case ECRType.DTR_GO
                    AnnullaScontrino = AnnulloRT_DTRGO(_Registratore, MatricolaAnnullo, CStr(Chiusura), CStr(nScontrino), DataAnnullo)
                Case Else
                    AnnullaScontrino.Esito = ECRErrors.TipoCassa_NONValido
            End Select
        Else
            AnnullaScontrino.Esito = -999
        End If
    End Function
    ''' <summary>
    ''' Maps state codes 1 to 6 to text. Any other value, including the 0 of a fresh StatoRTStru,
    ''' gives "FUORI SERVIZIO".
    ''' </summary>
    Friend Function GetDescrizioneStatoRT(IDStato As Integer) As String
        Select Case IDStato
            Case 1
                GetDescrizioneStatoRT = "IMMATRICOLATO"
            Case 2
                GetDescrizioneStatoRT = "CENSITO"
            Case 3
                GetDescrizioneStatoRT = "ATTIVATO"
            Case 4
                GetDescrizioneStatoRT = "IN SERVIZIO"
            Case 5
                GetDescrizioneStatoRT = "DISMESSA"
            Case 6
                GetDescrizioneStatoRT = "Effettuare Chiusura"
            Case Else
                GetDescrizioneStatoRT = "FUORI SERVIZIO"
        End Select

    End Function
    ''' <summary>
    ''' With OnlyString True it returns the version text; otherwise it shows that text in a message
    ''' box and returns "".
    ''' </summary>
    Public Function About(Optional OnlyString As Boolean = False) As String
        Dim risp As String
        risp = ""
        Dim s1 As String = "ECRDriver.dll Versione: " + Versione() + vbCrLf +
            "Copiright (C) 2018-2021 Valnotia Hospitality"
        If OnlyString = True Then
            risp = s1
        Else
            MsgBox(s1)
        End If
        Return risp
    End Function

    Public Structure ClienteStru
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public Cognome As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public Nome As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public Indirizzo As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public CAP As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public Citta As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public Provincia As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public PIVA As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public CF As String
        ''' <summary>
        ''' Called with an argument, this sets every text field to ""; the fields are Nothing
        ''' otherwise.
        ''' </summary>
        Public Sub New(Optional StatoIniziale As Short = 0)
            Me.Cognome = ""
            Me.Nome = ""
            Me.Indirizzo = ""
            Me.CAP = ""
            Me.Citta = ""
            Me.Provincia = ""
            Me.PIVA = ""
            Me.CF = ""
        End Sub
    End Structure
    ''' <summary>
    ''' Carries the connection settings and the Key that opens the gate. As a class, it is kept by
    ''' reference once passed to Inizializza. The MarshalAs attributes set how each field is
    ''' marshalled across a COM boundary.
    ''' </summary>
    Public Class ECRStructure
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I8)> Public Tipo As ECRType
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I8)> Public RT As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I8)> Public Connessione As ConnectionType
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public DriverPath As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public TicketsPath As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public PortaSeriale As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I8)> Public BaudaRate As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I8)> Public Parity As IO.Ports.Parity
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I8)> Public DataBits As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I8)> Public HadShaking As IO.Ports.Handshake
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I8)> Public StopBits As IO.Ports.StopBits
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public IPAddress As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I8)> Public SocketPort As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public Key As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I8)> Public Options As String

    End Class
    ''' <summary>
    ''' Result of GetStatoCassa. Stato is always overwritten from IDStato after dispatch.
    ''' </summary>
    Public Structure StatoRTStru
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public Matricola As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I4)> Public OccupazioneDGFE As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I4)> Public IDStato As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public Stato As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I4)> Public FilesPendenti As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I4)> Public Esito As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public UltimaChiusura As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public UltimoDocumento As String
        ''' <summary>
        ''' Leaves UltimaChiusura and UltimoDocumento as Nothing and starts Esito at NONEseguito.
        ''' </summary>
        Public Sub New(Optional StatoIniziale As Short = 0)
            Me.Matricola = ""
            Me.OccupazioneDGFE = 0
            Me.IDStato = 0
            Me.Stato = ""
            Me.FilesPendenti = 0
            Me.Esito = ECRErrors.NONEseguito
        End Sub
    End Structure
    ''' <summary>
    ''' Common result of every operation except GetStatoCassa. Esito holds an ECRErrors value, and
    ''' the text fields carry whatever the device routine fills in.
    ''' </summary>
    Public Structure ErroriECRStru
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I4)> Public Esito As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public Dati As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public Matricola As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public Chiusura As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public nDocumento As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I4)> Public FaseScontrino As Integer
        ''' <summary>
        ''' Leaves FaseScontrino at 0 and starts Esito at NONEseguito.
        ''' </summary>
        Public Sub New(Optional StatoIniziale As Short = 0)
            Me.Esito = ECRErrors.NONEseguito
            Me.Dati = ""
            Me.Matricola = ""
            Me.Chiusura = ""
            Me.nDocumento = ""
        End Sub

    End Structure
    ''' <summary>
    ''' One bill line. As a class, array slots the string parsers never fill remain Nothing rather
    ''' than holding a zeroed line.
    ''' </summary>
    Public Class ContoStru
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.R8)> Public Tipo As Double
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public Descrizione As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.R8)> Public Quantita As Double
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.R8)> Public Prezzo As Double
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.R8)> Public Importo As Double
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.R8)> Public Aliquota As Double
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.R8)> Public IdIVA As Double
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I8)> Public RepartoCassa As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I8)> Public NoIva As Integer
    End Class
    ''' <summary>
    ''' Values the Select Case blocks switch on. Nessuno has no case anywhere in this class, so it
    ''' ends in Case Else or, in AnnullaScontrinoManuale, in the initial NONEseguito.
    ''' </summary>
    Public Enum ECRType
        <ComponentModel.Description("Nessuno")> Nessuno = 0
        <ComponentModel.Description("Generic XonXoff")> Generic_XonXoff = 1
        <ComponentModel.Description("Custom KR")> CustomKR = 2
        <ComponentModel.Description("Custom SR")> CustomSR = 3
        <ComponentModel.Description("Epson FP")> EpsonFP = 4
        <ComponentModel.Description("RCH Print! F")> RCHPrintF = 5
        <ComponentModel.Description("3i Fast/Easy")> TreiFast_Easy = 6
        <ComponentModel.Description("DitronNetwork")> Ditron_WinECRCom = 7
        <ComponentModel.Description("Axon FP")> AxonFP = 8
        <ComponentModel.Description("Olivetti ELA Ex")> Olivetti_ELA = 9
        <ComponentModel.Description("DTR GO")> DTR_GO = 10
    End Enum
    ''' <summary>
    ''' EsitoOK is -1, so success is negative and 0 means nothing ran. NONAttivo equals the literal
    ''' -999 the methods return while the gate is closed.
    ''' </summary>
    Public Enum ECRErrors
        <ComponentModel.Description("Esito OK")> EsitoOK = -1
        <ComponentModel.Description("NON Eseguito")> NONEseguito = 0
        <ComponentModel.Description("Tipo Cassa NON Valido")> TipoCassa_NONValido = 1
        <ComponentModel.Description("Stampante in Errore")> StampanteInErrore = 2
        <ComponentModel.Description("Manca Carta")> MancaCarta = 3
        <ComponentModel.Description("Non In Rete")> NonInRete = 4
        <ComponentModel.Description("ECR in Errore")> ECRinErrore = 5
        <ComponentModel.Description("Porta Già Aperta")> PortaGiaAperta = 6
        <ComponentModel.Description("Porta NON Valida")> PortaNONValida = 7
        <ComponentModel.Description("ECR NON in Rete")> ECRNONinRete = 8
        <ComponentModel.Description("Stampante Aperta")> StampanteAperta = 9
        <ComponentModel.Description("Comando NON Disponibile")> NONDisponibile = 10
        <ComponentModel.Description("Effettuare Chiusura")> Effettuare_Chiusura = 11
        <ComponentModel.Description("TimeOut Risposta")> TimeOut_Risposta = 12
        <ComponentModel.Description("Documento Pendente")> DTRGODocPendente = 13
        <ComponentModel.Description("Funzione NON Abilitata")> ECR_ErroreFunzioneNonAbilitata = 1010
        <ComponentModel.Description("Stampante Occupata")> StampanteOccupata = 1099
        <ComponentModel.Description("NON Attivo")> NONAttivo = -999
    End Enum
    ''' <summary>
    ''' Numbered 0 to 12 in step order, with Pagamento set apart at 100.
    ''' </summary>
    Public Enum ECREFasi
        <ComponentModel.Description("Connessione")> Connessione = 0
        <ComponentModel.Description("Letura Stato")> Lettura_Stato = 1
        <ComponentModel.Description("Dati RT")> Dati_RT = 2
        <ComponentModel.Description("Cassetto")> Cassetto = 3
        <ComponentModel.Description("Righe Conto")> Righe_Conto = 4
        <ComponentModel.Description("Abbuono")> Abbuono = 5
        <ComponentModel.Description("Sconto")> Sconto = 6
        <ComponentModel.Description("Maggiorazione")> Maggiorazione = 7
        <ComponentModel.Description("Righe Descrittive")> Righe_Descrittive = 8
        <ComponentModel.Description("CF PIVA")> CF_PIVA = 9
        <ComponentModel.Description("Appendice")> Appendice = 10
        <ComponentModel.Description("Chiusura Documento")> ChiusuraDocumento = 11
        <ComponentModel.Description("Taglio Carta")> Taglio_Carta = 12
        <ComponentModel.Description("Pagamento")> Pagamento = 100
    End Enum
    Public Enum ConnectionType
        <ComponentModel.Description("Seriale")> Seriale = 0
        <ComponentModel.Description("Ethernet TCP")> Ethernet = 1
        <ComponentModel.Description("File")> File = 2
        <ComponentModel.Description("Ethernet UDP")> EthernetUDP = 3
    End Enum
End Class
