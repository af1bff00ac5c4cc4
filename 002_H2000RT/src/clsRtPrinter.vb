' Wraps the ECRDriver library, or a clsCustomGpDati object for the CUSTOMGPDATI type, behind one
' COM-visible class that prints receipts and non-fiscal slips, voids and refunds receipts, runs
' closures and readings, writes the display, opens the drawer and reads the register state.
' bInitPrinter must run first: it builds m_objConfig, the driver or the clsCustomGpDati object,
' and objLock, and every later call reads them. A receipt is built in steps: each bAddContoDett
' call queues one row in lstConto, and a print, refund or void then consumes the queue and sets it
' back to Nothing. Each printer operation takes the lock through objLock first, releases it at the
' end and releases it again in its catch. Most results come back as pipe-joined strings built by
' sFormatResEcr, and each step can also be written to a text log and an XML log.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports System.Xml
Imports ECRDriver.ECRDriver
Imports System.Text

''' <summary>
''' Exposes the class to COM; the three ids are repeated as ClassId, InterfaceId and EventsId below,
''' and each must match its constant.
''' </summary>
<ComClass("4d2a7087-47d6-4e13-8aa5-8b8981241245", "56f2af90-a870-4849-adba-7c91aa545628", "de1f2979-a5ff-4a45-9fda-326591879b0b")>
Public Class clsRtPrinter
    Implements IDisposable

    ''' <summary>
    ''' Created by bInitPrinter from the RTUSE.xml and RTUSE.lck files. Every printer call wraps its
    ''' work between LockRtPrinter(True, True, False) and LockRtPrinter(False, True, False).
    ''' </summary>
    Private objLock As clsLockRtPrinter
#Disable Warning IDE1006 ' Stili di denominazione
    ''' <summary>
    ''' Created only for types other than CUSTOMGPDATI. With CUSTOMGPDATI it stays Nothing, so only
    ''' the branches that test the printer type keep away from it.
    ''' </summary>
    Private ECR As ECRDriver.ECRDriver
#Enable Warning IDE1006 ' Stili di denominazione
    ''' <summary>
    ''' Set only when the type is CUSTOMGPDATI; the GP_DATI branches of the public methods forward
    ''' their work to it.
    ''' </summary>
    Private ECRGPDATI As clsCustomGpDati

    ''' <summary>
    ''' Pending rows for the next print. Nothing until the first bAddContoDett and again after each
    ''' print, refund or void that takes them.
    ''' </summary>
    Private lstConto As List(Of clsBillRow)                 'lista righe scontrino
    ''' <summary>
    ''' Built once in bInitPrinter. Printer type, ECR type, log path and IP/port are all read back
    ''' from it, so almost every method depends on it being set.
    ''' </summary>
    Private m_objConfig As clsRtPrinterConfig               'configurazione buono
    ''' <summary>
    ''' Copied from bInitPrinter's bLog; every WriteLog and LogXml-independent text log line is
    ''' guarded by it.
    ''' </summary>
    Private m_bLog As Boolean                               'log
    ''' <summary>
    ''' When True, iPrinterPagDep and sPrinterPagFromDep use the three departments below instead of
    ''' the per-type defaults.
    ''' </summary>
    Private m_bForcePag As Boolean
    ''' <summary>
    ''' Together with m_lRepPagEle and m_lRepNoPag, set only by bInitPag; they matter only while
    ''' m_bForcePag is True.
    ''' </summary>
    Private m_lRepPagCont As Long                           'pag contante
    Private m_lRepPagEle As Long                            'pag elettronico
    Private m_lRepNoPag As Long                             'pag non riscosso

    'stringhe usate per scrivere il log xml
    Private m_sECRType As String                            'tipo ecr driver
    ''' <summary>
    ''' Together with m_sECRType, these hold the names of the chosen driver type and connection and
    ''' the options string, set in bInitPrinter and written as attributes of every XML log record.
    ''' </summary>
    Private m_sECRConnection As String                      'tipo connessione ecr driver
    Private m_sECROption As String                          'opzioni ecr driver
#Disable Warning IDE1006 ' Stili di denominazione
    ''' <summary>
    ''' Same value as the first id in the ComClass attribute; the two must stay equal.
    ''' </summary>
    Public Const ClassId As String = "4d2a7087-47d6-4e13-8aa5-8b8981241245"
#Enable Warning IDE1006 ' Stili di denominazione
#Disable Warning IDE1006 ' Stili di denominazione
    Public Const InterfaceId As String = "56f2af90-a870-4849-adba-7c91aa545628"
#Enable Warning IDE1006 ' Stili di denominazione
#Disable Warning IDE1006 ' Stili di denominazione
    Public Const EventsId As String = "de1f2979-a5ff-4a45-9fda-326591879b0b"
#Enable Warning IDE1006 ' Stili di denominazione
#Region "COSTRUTTORE"
    ''' <summary>
    ''' Leaves every field unset; bInitPrinter has to be called before any other method.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Drops only the driver reference; objLock, the config and any queued rows are left as they
    ''' are.
    ''' </summary>
    Private Sub Dispose() Implements IDisposable.Dispose
        ECR = Nothing
    End Sub
#End Region

#Region "AZIONI"
    ''' <summary>
    ''' Validates and normalizes the options, fills an ECRStructure for the driver according to
    ''' iRtType and its connection kind, initializes the driver, then builds the config and the lock
    ''' object. Returns True on success; any exception shows a message, is logged when the config
    ''' already exists, and returns False with the object partly set up.
    ''' </summary>
    Public Function bInitPrinter(sIp As String, sPort As String, iRtType As Integer, sWorkingPath As String, sDbPath As String,
                                 sDriverPath As String, sTicketPath As String,
                                 Optional sGpDatiExePath As String = "", Optional sSerialPort As String = "", Optional iBaudRate As Integer = 9600,
                                 Optional iParity As Integer = 0, Optional iDataBits As Integer = 8, Optional iStopBits As Integer = 1,
                                 Optional iHandShaking As Integer = 0, Optional bLog As Boolean = True, Optional sLogPath As String = "",
                                 Optional sSemaphorePath As String = "", Optional bIgnoreAddZero As Boolean = False, Optional bUsePing As Boolean = True,
                                 Optional bUseLogEcrDriver As Boolean = False, Optional sLogEcrDriverPath As String = "", Optional bPrintLeg As Boolean = False,
                                 Optional bApriCassetto As Boolean = True, Optional iBuffer As Integer = 0, Optional iLenDesc As Integer = 0,
                                 Optional iWaitFCms As Integer = 0, Optional iTOutms As Integer = 2000) As Boolean
        ' Any buffer mode other than 0, 1 or 2 falls back to 0.
        If iBuffer <> 0 And iBuffer <> 1 And iBuffer <> 2 Then iBuffer = 0
        ' The three AXON types get floors on both timings: a 2000 ms timeout becomes 10000 and a 0
        ' wait becomes 2000, while larger values pass through unchanged.
        If iRtType = RTPRINTERTYPE.AXON Or iRtType = RTPRINTERTYPE.AXONTCP Or iRtType = RTPRINTERTYPE.AXONUDP Then      'Axon gestione risposta asincrona
            iTOutms = CInt(IIf(iTOutms < 10000, 10000, iTOutms))
            iWaitFCms = CInt(IIf(iWaitFCms < 2000, 2000, iWaitFCms))
        End If
        Try
            m_bLog = bLog
            If iRtType <> RTPRINTERTYPE.CUSTOMGPDATI Then
                Dim iPort As Integer
                Dim ECRStru As New ECRStructure
                ' Six semicolon-separated fields: leg flag, drawer flag, buffer, description
                ' length (kept only in 18..44, else 0), wait and timeout (raised to 2000 if
                ' lower). With all defaults this gives "0;1;0;0;0;2000"; for an AXON type the
                ' floors above make it "0;1;0;0;2000;10000".
                ECRStru.Options = IIf(bPrintLeg = False, "0", "1") & ";" & IIf(bApriCassetto = False, "0", "1") & ";" & iBuffer.ToString & ";" &
                    IIf(iLenDesc >= 18 And iLenDesc <= 44, iLenDesc.ToString, "0") & ";" & iWaitFCms.ToString & ";" & IIf(iTOutms < 2000, "2000", iTOutms.ToString)

                m_sECROption = ECRStru.Options

                'inizializzazione comune a tutte le rt da nativa
                ECRStru.Key = "YOUR-ECRDRIVER-LICENSE-KEY"
                ' Maps the caller's type onto an ECRDriver type and connection kind and records
                ' both names for the XML log. Serial variants differ from their network siblings
                ' only in the connection kind. CUSTOMGPDATI cannot reach here, and every other
                ' RTPRINTERTYPE member has a case.
                Select Case iRtType
                    Case RTPRINTERTYPE.RCH      'RCH
                        ECRStru.Tipo = ECRType.RCHPrintF
                        ECRStru.Connessione = ConnectionType.Ethernet
                        m_sECRType = ECRType.RCHPrintF.ToString
                        m_sECRConnection = ConnectionType.Ethernet.ToString
                    Case RTPRINTERTYPE.RCHSERIALE      'RCH SERIALE
                        ECRStru.Tipo = ECRType.RCHPrintF
                        ECRStru.Connessione = ConnectionType.Seriale
                        m_sECRType = ECRType.RCHPrintF.ToString
                        m_sECRConnection = ConnectionType.Seriale.ToString

                    Case RTPRINTERTYPE.EPSON      'EPSON FP
                        ECRStru.Tipo = ECRType.EpsonFP
                        ECRStru.Connessione = ConnectionType.Ethernet
                        m_sECRType = ECRType.EpsonFP.ToString
                        m_sECRConnection = ConnectionType.Ethernet.ToString

                    Case RTPRINTERTYPE.DITRON, RTPRINTERTYPE.DITRONNONNATIVA      'DITRON
                        ECRStru.Tipo = ECRType.Ditron_WinECRCom
                        ECRStru.Connessione = ConnectionType.File
                        m_sECRType = ECRType.Ditron_WinECRCom.ToString
                        m_sECRConnection = ConnectionType.File.ToString

                    Case RTPRINTERTYPE.AXON      'AXON
                        ECRStru.Tipo = ECRType.AxonFP
                        ECRStru.Connessione = ConnectionType.File
                        m_sECRType = ECRType.AxonFP.ToString
                        m_sECRConnection = ConnectionType.File.ToString

                    Case RTPRINTERTYPE.CUSTOM      'CUSTOM
                        ECRStru.Tipo = ECRType.CustomKR
                        ECRStru.Connessione = ConnectionType.Ethernet
                        m_sECRType = ECRType.CustomKR.ToString
                        m_sECRConnection = ConnectionType.Ethernet.ToString

                    Case RTPRINTERTYPE.CUSTOMSERIALE      'CUSTOM SERIALE
                        ECRStru.Tipo = ECRType.CustomKR
                        ECRStru.Connessione = ConnectionType.Seriale
                        m_sECRType = ECRType.CustomKR.ToString
                        m_sECRConnection = ConnectionType.Seriale.ToString

                    Case RTPRINTERTYPE.EPSONSERIALE      'EPSON FP SERIALE
                        ECRStru.Tipo = ECRType.EpsonFP
                        ECRStru.Connessione = ConnectionType.Seriale
                        m_sECRType = ECRType.EpsonFP.ToString
                        m_sECRConnection = ConnectionType.Seriale.ToString

                    Case RTPRINTERTYPE.AXONTCP      'AXON TCP/IP
                        ECRStru.Tipo = ECRType.AxonFP
                        ECRStru.Connessione = ConnectionType.Ethernet
                        m_sECRType = ECRType.AxonFP.ToString
                        m_sECRConnection = ConnectionType.Ethernet.ToString

                    Case RTPRINTERTYPE.AXONUDP     'AXON UDP
                        ECRStru.Tipo = ECRType.AxonFP
                        ECRStru.Connessione = ConnectionType.EthernetUDP
                        m_sECRType = ECRType.AxonFP.ToString
                        m_sECRConnection = ConnectionType.EthernetUDP.ToString

                    Case RTPRINTERTYPE.OLIVETTI     'OLIVETTI
                        ECRStru.Tipo = ECRType.Olivetti_ELA
                        ECRStru.Connessione = ConnectionType.File
                        m_sECRType = ECRType.Olivetti_ELA.ToString
                        m_sECRConnection = ConnectionType.File.ToString

                    Case RTPRINTERTYPE.DTRGO     'DTR GO
                        ECRStru.Tipo = ECRType.DTR_GO
                        ECRStru.Connessione = ConnectionType.Ethernet
                        m_sECRType = ECRType.DTR_GO.ToString
                        m_sECRConnection = ConnectionType.Ethernet.ToString
                End Select

                ' Only the fields of the chosen connection kind are filled: serial settings, IP
                ' and port, or driver and tickets paths.
                Select Case ECRStru.Connessione
                    Case ConnectionType.Seriale
                        ECRStru.PortaSeriale = sSerialPort
                        ECRStru.BaudaRate = iBaudRate
                        ECRStru.Parity = iParity
                        ECRStru.DataBits = iDataBits
                        ECRStru.StopBits = iStopBits
                        ECRStru.HadShaking = iHandShaking

                    Case ConnectionType.Ethernet, ConnectionType.EthernetUDP
                        ECRStru.IPAddress = sIp
                        ' A port that does not parse leaves iPort at 0 and is passed on as 0
                        ' without an error.
                        Integer.TryParse(sPort, iPort)
                        ECRStru.SocketPort = iPort

                    Case ConnectionType.File

                        ECRStru.DriverPath = sDriverPath

                        ' For the AXONFP driver the tickets path may be given as a file; its
                        ' folder is used instead. If reading the attributes fails, the last path
                        ' segment is dropped anyway.
                        If ECRStru.Tipo = ECRType.AxonFP Then   'se anche ticketspath contiene il file dell'ecr, lo toglie (per facilitare la configurazione)
                            Try
                                Dim attr As System.IO.FileAttributes = System.IO.File.GetAttributes(sTicketPath)
                                If Not attr.HasFlag(FileAttributes.Directory) Then
                                    sTicketPath = System.IO.Path.GetDirectoryName(sTicketPath)
                                End If
                            Catch ex As Exception
                                sTicketPath = System.IO.Path.GetDirectoryName(sTicketPath)
                            End Try
                        End If

                        ECRStru.TicketsPath = sTicketPath
                End Select

                'inizializzazione check temporale rt in uso
                ECRStru.RT = 1
                'Fine inizializzazione check temporale
                If String.IsNullOrEmpty(sLogEcrDriverPath) Then     'se c'è una specifica per il log dell'ecr driver usa quella, altrimenti mette il log nell'ecrdriver dentro il log
                    ' The driver log goes to sLogEcrDriverPath if given, else to sLogPath, else to
                    ' the working folder.
                    If Len(sLogPath) > 0 Then
                        sLogEcrDriverPath = sLogPath
                    Else
                        sLogEcrDriverPath = sWorkingPath
                    End If
                End If

                ' Same 18..44 rule as in the options string, applied to the value passed to the
                ' config.
                If iLenDesc < 18 Or iLenDesc > 44 Then iLenDesc = 0
                ' Inizializza runs before UsaPing, Log and LogFile are set, and the config below
                ' is built from the driver's values read back after that, so the config holds what
                ' the driver actually has.
                ECR = New ECRDriver.ECRDriver
                ECR.Inizializza(ECRStru)

                'inizializzazione ecr driver
                ECR.UsaPing = bUsePing
                ECR.Log = bUseLogEcrDriver
                ' The log folder is created when missing; a failure here ends the whole init
                ' through the catch.
                If Not Directory.Exists(sLogEcrDriverPath) Then
                    Directory.CreateDirectory(sLogEcrDriverPath)
                End If
                ' The driver log file always has the name Log_ECRDriver.txt in that folder. The
                ' config built next receives the ECRStructure and every normalized timing and
                ' length value.
                ECR.LogFile = Path.Combine(sLogEcrDriverPath, "Log_ECRDriver.txt")

                'oggetto per la configurazione della stampante
                m_objConfig = New clsRtPrinterConfig(iRtType, ECRStru, sWorkingPath, sDbPath, sGpDatiExePath, sLogPath, bIgnoreAddZero, ECR.UsaPing, ECR.Log, ECR.LogFile, bPrintLeg, iBuffer, iLenDesc, iWaitFCms, iTOutms)
            Else        'CUSTOM GP_DATI

                ' The GP_DATI path builds a different config from the raw connection values and
                ' never touches the ECRDriver library.
                m_objConfig = New clsRtPrinterConfig(sIp, sPort, iRtType, sWorkingPath, sDbPath, sGpDatiExePath, sSerialPort, iBaudRate, iParity, iStopBits, iHandShaking, sLogPath, bIgnoreAddZero)
                ECRGPDATI = New clsCustomGpDati(m_objConfig)
            End If
            ' A semaphore folder that does not exist, or that cannot be checked, is cleared so the
            ' lock falls back to the database folder.
            If sSemaphorePath.Length > 0 Then
                Try
                    If Not Directory.Exists(sSemaphorePath) Then sSemaphorePath = ""
                Catch ex As Exception
                    sSemaphorePath = ""
                End Try
            End If
            ' The lock files are RTUSE.xml and RTUSE.lck in the chosen folder; the lock also gets
            ' the working path, IP, port and printer type.
            If sSemaphorePath.Length > 0 Then
                objLock = New clsLockRtPrinter(Path.Combine(sSemaphorePath, "RTUSE.xml"), Path.Combine(sSemaphorePath, "RTUSE.lck"), sWorkingPath, sIp, sPort, iRtType)
            Else
                objLock = New clsLockRtPrinter(Path.Combine(sDbPath, "RTUSE.xml"), Path.Combine(sDbPath, "RTUSE.lck"), sWorkingPath, sIp, sPort, iRtType)
            End If

            ' The init line records the whole config through its ToString.
            If m_bLog Then WriteLog(m_objConfig.GetPrinterLogPath, "INIZIALIZZAZIONE - " & m_objConfig.ToString)
            bInitPrinter = True
        Catch ex As Exception
            ShowErrMsg(ex.Message)
            ' The config may not be built yet when the failure came before it.
            If m_bLog And Not IsNothing(m_objConfig) Then WriteLog(m_objConfig.GetPrinterLogPath, "ERRORE INIZIALIZZAZIONE - " & ex.Message)
            bInitPrinter = False
        End Try
    End Function

    ''' <summary>
    ''' Sets the forced payment departments used by iPrinterPagDep and sPrinterPagFromDep. It should
    ''' precede the bAddContoDett calls whose payment rows rely on those departments, since the
    ''' department is computed when a row is added. The Integer arguments are widened into the Long
    ''' fields.
    ''' </summary>
    Public Function bInitPag(bForcePag As Boolean, iRepPag As Integer, iRepEle As Integer,
                             iNoPag As Integer) As Boolean
        Try
            m_bForcePag = bForcePag
            m_lRepPagCont = iRepPag
            m_lRepPagEle = iRepEle
            m_lRepNoPag = iNoPag

            bInitPag = True
        Catch ex As Exception
            ShowErrMsg(ex.Message)
            If m_bLog Then WriteLog(m_objConfig.GetPrinterLogPath, "ERRORE INIZIALIZZAZIONE - " & ex.Message)
            bInitPag = False
        End Try
    End Function

    ''' <summary>
    ''' Returns the driver's version string, or an empty string after showing and logging an error.
    ''' </summary>
    Public Function sVer() As String
        Try
            Dim sVersione As String = ""

            sVersione = ECR.Versione

            'scrittura log
            If m_bLog Then WriteLog(m_objConfig.GetPrinterLogPath, "VERSIONE - " & sVersione)

            Return sVersione
        Catch ex As Exception

            ShowErrMsg(ex.Message)

            'scrittura log
            If m_bLog Then WriteLog(m_objConfig.GetPrinterLogPath, "ERRORE VERSIONE - " & ex.Message)

            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds one ContoStru row from the arguments and queues it in lstConto, creating the list on
    ''' first use. Returns True when the row is queued or deliberately skipped, False on any
    ''' exception. The row is not sent anywhere yet: a later print, refund or void takes the whole
    ''' queue.
    ''' </summary>
    Public Function bAddContoDett(tp As Integer, Desc As String, Qta As Integer, SinglePrice As Double,
                                 PrinterDep As Integer, Optional totImp As Double = 0, Optional NonRiscosso As Boolean = False,
                                 Optional bPagEle As Boolean = False, Optional rtType As Integer = -1,
                                 Optional dblAliq As Double = -1, Optional bNoFormatDesc As Boolean = False, Optional iNoIva As Integer = 0) As Boolean
        Try
            Dim ECRStru As New ContoStru, NewRow As clsBillRow, iRepartoConfig As Integer

            ECRStru.Tipo = tp

            ' Sanitized descriptions lose accents and turn each run of non-alphanumeric characters
            ' into one space, so "Caffè & latte" becomes "Caffe latte".
            If bNoFormatDesc = False Then       'formatta la descrizione se necessario
                ECRStru.Descrizione = sFormatDescPrinter(Desc)
            Else
                ECRStru.Descrizione = Desc
            End If

            ECRStru.Quantita = Qta
            ECRStru.Prezzo = SinglePrice

            ' A nonzero total overrides the product, so a line can carry a rounded or discounted
            ' total; otherwise 3 × 1.50 gives 4.50.
            If totImp <> 0 Then     'se passato il totale riga
                ECRStru.Importo = totImp
            Else
                ECRStru.Importo = ECRStru.Quantita * ECRStru.Prezzo
            End If

            ' For Olivetti_ELA the department number is stored as IdIVA instead of RepartoCassa;
            ' sContoDettToString mirrors the same swap in its log line.
            If Not (tp = CONTODETTTYPE.RIGAPAGAMENTO) Then       'se non è una riga di pagamento
                If Not m_objConfig.GetPrinterEcrType = ECRType.Olivetti_ELA Then
                    ECRStru.RepartoCassa = PrinterDep
                    iRepartoConfig = PrinterDep
                Else
                    ECRStru.IdIVA = PrinterDep
                    iRepartoConfig = PrinterDep
                End If
            Else                    'se è una riga di pagamento gestisce gli eventuali reparti custom
                ' A payment row with department 0 gets the default department for its kind from
                ' iPrinterPagDep; any other value is taken as given.
                If PrinterDep = 0 Then
                    ECRStru.RepartoCassa = iPrinterPagDep(NonRiscosso, bPagEle, m_objConfig, rtType)
                    iRepartoConfig = iPrinterPagDep(NonRiscosso, bPagEle, m_objConfig, rtType)
                Else
                    ECRStru.RepartoCassa = PrinterDep
                    iRepartoConfig = PrinterDep
                End If
            End If

            ' Negative means "not passed", so a 0 rate is still set explicitly.
            If dblAliq >= 0 Then ECRStru.Aliquota = dblAliq     'se passata aliquota

            ' An Integer can never be Nothing, so every RIGAADDEBITO row gets NoIva set, to 0 when
            ' the argument was omitted.
            If tp = CONTODETTTYPE.RIGAADDEBITO Then      'no iva
                If Not (IsNothing(iNoIva)) Then
                    ECRStru.NoIva = iNoIva
                End If
            End If

            'scrittura log
            If m_bLog Then WriteLog(m_objConfig.GetPrinterLogPath, "INSERIMENTO RIGA - " & sContoDettToString(tp, Desc, Qta, SinglePrice, iRepartoConfig, totImp, NonRiscosso, bPagEle, rtType,
                                                                                                             dblAliq, bNoFormatDesc, iNoIva))

            'scarta le righe di addebito a prezzo zero se richiesto dalla configurazione
            If IsNothing(lstConto) Then lstConto = New List(Of clsBillRow)
            NewRow = New clsBillRow(ECRStru, NonRiscosso, bPagEle)
            ' Only a charge row whose amount is exactly 0 is dropped, and only when the config
            ' asks for it. The list has already been created, so lstConto is non-Nothing even if
            ' the first row is dropped.
            If tp = CONTODETTTYPE.RIGAADDEBITO _
                And (NewRow.GetObjEcr.Importo = 0 And CBool(m_objConfig.GetIgnoreZero)) Then
                'scrittura log
                If m_bLog Then WriteLog(m_objConfig.GetPrinterLogPath, "RIGA ZERO SCARTATA - " & NewRow.ToString)

                Return True
            End If

            ' Rows keep their arrival order, and that order is passed unchanged to the printer by
            ' sStampaScontrino.
            lstConto.Add(NewRow)        'aggiunge la nuova riga

            'scrittura log
            If m_bLog Then WriteLog(m_objConfig.GetPrinterLogPath, "RIGA - " & NewRow.ToString)

            Return True
        Catch ex As Exception
            ' ShowErrMsg gets its own try so that a failure showing the message still lets the
            ' original error be logged.
            Try
                ShowErrMsg(ex.Message)
            Catch exi As Exception
                'scrittura log
                If m_bLog Then WriteLog(m_objConfig.GetPrinterLogPath, "ERRORE CONTODETT MESSAGE - " & exi.Message)
            End Try

            'scrittura log
            If m_bLog Then WriteLog(m_objConfig.GetPrinterLogPath, "ERRORE CONTODETT - " & ex.Message)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the one-line text used in the insert log, with the arguments in a fixed order; a
    ''' failure yields an ERROR TOSTRING line instead of an exception.
    ''' </summary>
    Private Function sContoDettToString(tp As Integer, Desc As String, Qta As Integer, SinglePrice As Double,
                                        PrinterDep As Integer, Optional totImp As Double = 0, Optional NonRiscosso As Boolean = False,
                                        Optional bPagEle As Boolean = False, Optional rtType As Integer = -1,
                                        Optional dblAliq As Double = -1, Optional bNoFormatDesc As Boolean = False,
                                        Optional iNoIVA As Integer = 0) As String

        Try
            Dim sb As New StringBuilder

            sb.Append("TIPO: ")
            sb.Append(tp)

            sb.Append(" - DESC: ")
            sb.Append(Desc)

            sb.Append(" - QTA: ")
            sb.Append(Qta)

            sb.Append(" - PRICE: ")
            sb.Append(SinglePrice)

            sb.Append(" - TOTAL: ")
            sb.Append(totImp)

            ' Shows the department under REP, or under IDIVA for Olivetti_ELA, with 0 in the other
            ' field, matching where bAddContoDett stored it.
            If Not m_objConfig.GetPrinterEcrType = ECRType.Olivetti_ELA Then
                sb.Append(" - IDIVA: ")
                sb.Append("0")
                sb.Append(" - REP: ")
                sb.Append(PrinterDep)

            Else
                sb.Append(" - IDIVA: ")
                sb.Append(PrinterDep)
                sb.Append(" - REP: ")
                sb.Append("0")
            End If

            sb.Append(" - IVA: ")
            sb.Append(dblAliq)

            sb.Append(" - NONRISC: ")
            sb.Append(NonRiscosso)

            sb.Append(" - PAGELE: ")
            sb.Append(bPagEle)

            sb.Append(" - RTTYPE: ")
            sb.Append(rtType)

            sb.Append(" - NOFORMATDESC: ")
            sb.Append(bNoFormatDesc)

            sb.Append(" - NoIva: ")
            sb.Append(iNoIVA)

            Return sb.ToString

        Catch ex As Exception
            Return "ERROR TOSTRING: " & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Returns the register's date and time as "OK|data" or a "KO|..." string built by
    ''' sFormatResEcr with bDataCassa set.
    ''' </summary>
    Public Function sDataCassa() As String
        Dim dataCassa As String = ""
        Dim ECRData As ErroriECRStru

        Try
            ' Same lock bracket as every other printer call; the catch below releases it again.
            objLock.LockRtPrinter(True, True, False)

            If Not (m_objConfig.GetPrinterType = RTPRINTERTYPE.CUSTOMGPDATI) Then
                ECRData = ECR.LeggiDataOraCassa()
                dataCassa = sFormatResEcr(ECRData, "sDataCassa", bDataCassa:=True)
            Else
                ' The GP_DATI type has no such call; the forced-error path returns "KO|FUNZIONE
                ' NON DISPONIBILE" and also writes an ERRORE log line.
                dataCassa = sFormatResEcr(ECRData, "sDataCassa", True, "FUNZIONE NON DISPONIBILE")
            End If

            'scrittura log
            If m_bLog Then WriteLog(m_objConfig.GetPrinterLogPath, "DATACASSA - " & dataCassa)

            objLock.LockRtPrinter(False, True, False)

            Return dataCassa
        Catch ex As Exception
            Try
                'togli lock su semaforo
                objLock.LockRtPrinter(False, True, False)
            Catch
            End Try
            ' On exception the result is "KO|message", with the stack trace logged.
            Return sFormatResEcr(ECRData, "sDataCassa", True, ex.Message, ex.StackTrace)
        End Try

    End Function

    ''' <summary>
    ''' Prints the queued rows as a fiscal receipt, or as a non-fiscal slip when Fiscale is False,
    ''' and returns the sFormatResEcr string. After a normal run the queue is cleared whatever the
    ''' outcome; when an exception reaches the catch, the queue is kept.
    ''' </summary>
    Public Function sStampaScontrino(BarCode As String, Fiscale As Boolean, Appendice As String, Optional bCustomRows As Boolean = False, Optional LotteryCode As String = "", Optional bGestisciContoZero As Boolean = False) As String
        Dim res As String = ""
        Dim lstEcrData As List(Of ContoStru)
        Dim ECRData As ErroriECRStru

        Try
            objLock.LockRtPrinter(True, True, False)

            If Fiscale Then
                If Not (m_objConfig.GetPrinterType = RTPRINTERTYPE.CUSTOMGPDATI) Then

#Region "Fiscale"
                    Try
                        ' First checks that at least one RIGAADDEBITO row exists. If lstConto is
                        ' Nothing the query throws and the empty list sends the call to the
                        ' no-charges branch.
                        lstEcrData = (From billRow In lstConto Where billRow.GetObjEcr.Tipo = CONTODETTTYPE.RIGAADDEBITO Select billRow.GetObjEcr).ToList
                    Catch ex As Exception
                        lstEcrData = New List(Of ContoStru)
                    End Try

                    If lstEcrData.Count > 0 Then
                        Try
                            ' The printer gets every queued row, payments and free lines included,
                            ' not only the charges found above.
                            lstEcrData = (From billRow In lstConto Select billRow.GetObjEcr).ToList
                        Catch ex As Exception
                            lstEcrData = New List(Of ContoStru)
                        End Try

                        If lstEcrData.Count > 0 Then
                            ' The lottery code is always sent upper-cased.
                            If Not IsNothing(LotteryCode) Then LotteryCode = LotteryCode.ToUpper
                            ECRData = ECR.StampaScontrino(lstEcrData.ToArray, Appendice, BarCode, LotteryCode)

                            ' The XML log is written only when the receipt was actually sent to
                            ' the driver.
                            Call LogXml(lstEcrData, Appendice, BarCode, LotteryCode, ECRData, CONTOTYPE.STAMPASCONTRINO)

                        Else
                            ECRData = New ErroriECRStru
                            ECRData.Esito = 81
                            ECRData.Dati = "Non ci sono righe da stampare!"
                        End If

                    Else
                        ' With no charge rows, the AXON types and callers passing
                        ' bGestisciContoZero get code 81; the others get code 80. sGetErrDesc
                        ' names these codes.
                        If m_objConfig.GetPrinterType = RTPRINTERTYPE.AXON Or m_objConfig.GetPrinterType = RTPRINTERTYPE.AXONUDP Or m_objConfig.GetPrinterType = RTPRINTERTYPE.AXONTCP Or bGestisciContoZero Then
                            ECRData = New ErroriECRStru
                            ECRData.Esito = 81
                            ECRData.Dati = "Nessun documento commerciale stampato!"
                        Else
                            ECRData = New ErroriECRStru
                            ECRData.Esito = 80
                            ECRData.Dati = "Non ci sono addebiti!"
                        End If
                    End If
                    ' Either way, the code becomes "KO|80|..." or "KO|81|..." because neither code
                    ' is -1.
                    res = sFormatResEcr(ECRData, "sStampaScontrino")
#End Region
                Else        'CUSTOM GP_DATI
                    ' For GP_DATI the row objects themselves are handed over, including their
                    ' non-collected and electronic flags.
                    res = ECRGPDATI.sStampaScontrino(lstConto)
                End If

            Else
                'scontrino verde
                ECRData = StampaScontrinoNonFiscale(BarCode, bCustomRows)
                ' The non-fiscal result goes through the same formatter, so a printed slip with no
                ' document data comes back as "OK||||".
                res = sFormatResEcr(ECRData, "sStampaScontrino")
            End If

            ' Clears the queue after fiscal, non-fiscal and GP_DATI prints alike, so the next
            ' receipt starts empty.
            lstConto = Nothing

            'scrittura log
            If m_bLog Then WriteLog(m_objConfig.GetPrinterLogPath, "SCONTRINO" & IIf(Not Fiscale, "DG", "") & " - BARCODE: " & BarCode & " - APPENDICE: " & Appendice & " - CODICE LOTTERIA:" & LotteryCode & " - RES - " & res)

            'togli lock su semaforo
            objLock.LockRtPrinter(False, True, False)
        Catch ex As Exception
            Try
                'togli lock su semaforo
                objLock.LockRtPrinter(False, True, False)
            Catch
            End Try

            ' ECRData may still be unset when the exception came early; the forced-error flag
            ' means only the message is used.
            res = sFormatResEcr(ECRData, "sStampaScontrino", True, ex.Message, ex.StackTrace)
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Lays out a text slip from the queued rows and sends it to the driver's non-fiscal print at
    ''' 50 columns. Each layout line is exactly maxdesc characters wide. Returns the driver's
    ''' result, or a NONEseguito result when there is nothing to print.
    ''' </summary>
    Private Function StampaScontrinoNonFiscale(BarCode As String, Optional bCustomRows As Boolean = False) As ErroriECRStru
        Dim lstBillRow As New List(Of clsBillRow)
        Dim lstRows As New List(Of String)
        Dim dctTotEnr As New Dictionary(Of Double, Double)
        Dim dctTotPag As New Dictionary(Of String, Double)
        Dim ECRData As ContoStru
        Dim dblTotalBill As Double, dblTotPag As Double, dblTot As Double, sRep As String
        ' Width depends on the printer type, from 32 to 48 characters.
        Dim maxdesc As Integer = iGetMaxDesc(m_objConfig)

        ' Custom rows mode prints only the descriptions of RIGALIBERA rows (type 2), verbatim and
        ' without header or totals.
        If bCustomRows = True Then
            lstBillRow = (From AddDett In lstConto Where AddDett.GetObjEcr.Tipo.Equals(2) Select AddDett).ToList()
            For i As Integer = 0 To lstBillRow.Count - 1
                ECRData = lstBillRow(i).GetObjEcr
                lstRows.Add(ECRData.Descrizione)
            Next
        Else
            If lstConto.Count > 0 Then

                'desc, iva, prezzo
                lstRows.Add(sFormatRow("", 0, 0, maxdesc, True)) 'desc(X) - iva(6) - prezzo(14)

                'desc, iva, prezzo
                lstBillRow = (From AddDett In lstConto
                              Where AddDett.GetObjEcr.Tipo.Equals(1) _
                                Or AddDett.GetObjEcr.Tipo.Equals(4) _
                                Or AddDett.GetObjEcr.Tipo.Equals(5) _
                                Or AddDett.GetObjEcr.Tipo.Equals(2)
                              Select AddDett).ToList()
                ' Charges (1), allowances (4), discounts (5) and free lines (2) are laid out in
                ' queue order; payment rows are handled later.
                For i As Integer = 0 To lstBillRow.Count - 1
                    ECRData = lstBillRow(i).GetObjEcr
                    dblTot = ECRData.Importo
                    ' Allowances and discounts subtract from the totals, but their printed line
                    ' still shows the positive amount.
                    If ECRData.Tipo.Equals(4) _
                        Or ECRData.Tipo.Equals(5) Then
                        dblTot = dblTot * -1
                    End If
                    If ECRData.Tipo.Equals(2) Then
                        lstRows.Add(sFormatDescRow(ECRData.Descrizione, maxdesc))
                    Else
                        ' Charge-type lines show description, VAT rate and amount; free lines show
                        ' only the padded description.
                        lstRows.Add(sFormatRow(ECRData.Descrizione, ECRData.Aliquota, ECRData.Importo, maxdesc))
                    End If
                    If ECRData.Tipo.Equals(1) _
                        Or ECRData.Tipo.Equals(4) _
                        Or ECRData.Tipo.Equals(5) Then
                        ' Totals are grouped by VAT rate, so rows with equal rates add up in one
                        ' entry.
                        If Not dctTotEnr.ContainsKey(ECRData.Aliquota) Then
                            dctTotEnr.Add(ECRData.Aliquota, dblTot)
                        Else
                            dctTotEnr(ECRData.Aliquota) += dblTot
                        End If
                    End If
                Next

                'Totale Complessivo
                dblTot = 0
                ' The VAT included in each rate group is amount minus amount/(100+rate)×100.
                ' Groups of 12.20 at 22 and 11.00 at 10 give a total of 23.20 with VAT 2.20 + 1.00
                ' = 3.20.
                dblTotalBill = 0
                For Each dctRow As KeyValuePair(Of Double, Double) In dctTotEnr
                    dblTotalBill += dctRow.Value
                    dblTot = dblTot + (dctRow.Value - (dctRow.Value / (100 + dctRow.Key) * 100))
                Next
                lstRows.Add("") 'riga vuota
                lstRows.Add(sFormat2PartRows("TOTALE COMPLESSIVO", dblTotalBill, maxdesc))
                lstRows.Add(sFormat2PartRows("di cui IVA", dblTot, maxdesc))
                lstRows.Add("") 'riga vuota

                'cerca totale pagato
                lstBillRow = (From AddDett In lstConto
                              Where AddDett.GetObjEcr.Tipo.Equals(-2) _
                                Select AddDett).ToList()
                ' Payment rows (type -2) are summed overall and per kind; the kind name comes back
                ' from the row's department.
                dblTotPag = 0
                For i As Integer = 0 To lstBillRow.Count - 1
                    ECRData = lstBillRow(i).GetObjEcr
                    dblTotPag += ECRData.Importo
                    ' A department that matches none of the three kinds is summed under a key that
                    ' none of the summary lines below reads, so it shows only in Importo Pagato
                    ' and in the detail.
                    sRep = sPrinterPagFromDep(ECRData.RepartoCassa, m_objConfig)
                    If Not dctTotPag.ContainsKey(sRep) Then 'non c'è la chiave CONTANTI nel dictionary ok
                        dctTotPag.Add(sRep, ECRData.Importo)
                    Else
                        dctTotPag(sRep) += ECRData.Importo
                    End If
                Next
                ' With no payment rows, the whole bill is treated as cash, so Importo Pagato
                ' equals TOTALE COMPLESSIVO.
                If dctTotPag.Keys.Count <= 0 Then
                    dblTotPag = dblTotalBill
                    dctTotPag.Add("Pagamento Contante", dblTotPag)
                End If
                ' Overpayment adds change as total minus paid: paid 20 on a total of 10 gives
                ' Resto −10.
                If dblTotPag > dblTotalBill Then
                    dctTotPag.Add("Resto", dblTotalBill - dblTotPag)
                End If

                'cerca contante
                dblTot = 0
                ' The four summary lines always print, at 0.00 when their kind is absent, in the
                ' order cash, electronic, not collected, change.
                If dctTotPag.ContainsKey("Pagamento Contante") Then
                    dblTot = dctTotPag("Pagamento Contante")
                End If
                lstRows.Add(sFormat2PartRows("Pagamento Contante", dblTot, maxdesc))

                'cerca elettronico
                dblTot = 0
                If dctTotPag.ContainsKey("Pagamento Elettronico") Then
                    dblTot = dctTotPag("Pagamento Elettronico")
                End If
                lstRows.Add(sFormat2PartRows("Pagamento Elettronico", dblTot, maxdesc))

                'cerca non riscosso
                dblTot = 0
                If dctTotPag.ContainsKey("Non Riscosso") Then
                    dblTot = dctTotPag("Non Riscosso")
                End If
                lstRows.Add(sFormat2PartRows("Non Riscosso", dblTot, maxdesc))

                'cerca resto
                dblTot = 0
                If dctTotPag.ContainsKey("Resto") Then
                    dblTot = dctTotPag("Resto")
                End If
                lstRows.Add(sFormat2PartRows("Resto", dblTot, maxdesc))

                'Importo Pagato
                lstRows.Add(sFormat2PartRows("Importo Pagato", dblTotPag, maxdesc))
                lstRows.Add("")     'riga vuota

                'DETTAGLIO FORME di PAGAMENTO
                If lstBillRow.Count > 0 Then
                    ' The centred header and one line per payment row appear only when payment
                    ' rows exist.
                    lstRows.Add(sFormatDescRow("DETTAGLIO FORME di PAGAMENTO", maxdesc, True))
                    For i As Integer = 0 To lstBillRow.Count - 1
                        ECRData = lstBillRow(i).GetObjEcr
                        lstRows.Add(sFormat2PartRows(ECRData.Descrizione, ECRData.Importo, maxdesc))
                    Next
                End If

            End If
        End If

        ' When nothing was laid out, the result is built here and the driver is never called.
        Dim ECREsito As New ErroriECRStru
        If lstRows.Count > 0 Then
            ' Lines are joined with CR LF and printed at 50 columns together with the barcode.
            ECREsito = ECR.StampaNONFiscale(String.Join(vbCrLf, lstRows), 50, BarCode)
        Else
            ECREsito.Esito = ECRErrors.NONEseguito
            ECREsito.Dati = "Non sono state trovate righe da stampare!"
        End If
        ' The non-fiscal XML record is written whether or not anything was printed.
        Call LogXml(Nothing, "", BarCode, "", ECREsito, CONTOTYPE.STAMPANONFISCALE, lstRows, 50)

        Return ECREsito
    End Function

    ''' <summary>
    ''' Returns the slip width for the configured printer type. Every RTPRINTERTYPE member has a
    ''' value, so 0 comes back only when no config exists.
    ''' </summary>
    Private Function iGetMaxDesc(objPrinterConfig As clsRtPrinterConfig) As Integer
        Dim maxdesc As Integer
        If Not (IsNothing(objPrinterConfig)) Then
            Select Case objPrinterConfig.GetPrinterType
                Case RTPRINTERTYPE.CUSTOM, RTPRINTERTYPE.CUSTOMGPDATI, RTPRINTERTYPE.CUSTOMSERIALE      'CUSTOM, CUSTOMGPDATI, CUSTOMSERIALE
                    maxdesc = 32
                Case RTPRINTERTYPE.AXON, RTPRINTERTYPE.AXONTCP, RTPRINTERTYPE.AXONUDP      'AXON, AXONTCP, AXONUDP
                    maxdesc = 48
                Case RTPRINTERTYPE.DITRON, RTPRINTERTYPE.DITRONNONNATIVA      'DITRON, DITRONNONNATIVA
                    maxdesc = 36
                Case RTPRINTERTYPE.EPSON, RTPRINTERTYPE.EPSONSERIALE      'EPSON FP, EPSON FP SERIALE
                    maxdesc = 40
                Case RTPRINTERTYPE.RCH, RTPRINTERTYPE.RCHSERIALE      'RCH, RCH SERIALE
                    maxdesc = 32
                Case RTPRINTERTYPE.OLIVETTI     'OLIVETTI
                    maxdesc = 32
                Case RTPRINTERTYPE.DTRGO     'DTR GO
                    maxdesc = 38
            End Select
        End If
        Return maxdesc
    End Function

    ''' <summary>
    ''' Builds a line of description, a 6-character VAT column and a 14-character amount column. The
    ''' description takes iMaxDesc − 20, for example 12 of 32, so the line is exactly iMaxDesc wide;
    ''' longer text is cut, never wrapped.
    ''' </summary>
    Private Function sFormatRow(sDesc As String, dblIva As Double, dblPrezzo As Double, iMaxDesc As Integer, Optional bHeader As Boolean = False) As String  'formato: desc - iva(6) - prezzo(14)
        Dim sBufTmp As String, lstBuf As New List(Of String)
        ' The description width is what remains after the 6-character rate column and the
        ' 14-character amount column.
        Dim iTmpDesc As Integer = iMaxDesc - 20

        If bHeader = True Then sDesc = "DESCRIZIONE"
        If sDesc.Length < iTmpDesc Then
            lstBuf.Add(sDesc.PadRight(iTmpDesc))
        Else
            lstBuf.Add(sDesc.Substring(0, iTmpDesc))
        End If

        If bHeader = True Then
            sBufTmp = "IVA"
        Else
            If dblIva <> 0 Then
                ' The rate is shown as a percentage in the current culture's format and cut to its
                ' first 6 characters. A 0 rate shows as "ES*".
                sBufTmp = (dblIva / 100).ToString("p")
            Else
                sBufTmp = "ES*"
            End If
        End If
        If sBufTmp.Length < 6 Then
            lstBuf.Add(sBufTmp.PadLeft(6))
        Else
            lstBuf.Add(sBufTmp.Substring(0, 6))
        End If

        If bHeader = True Then
            sBufTmp = "Prezzo(E)"
        Else
            ' Amounts always have two decimals and are right-aligned in 14 characters; longer
            ' values are cut from the right.
            sBufTmp = String.Format("{0:0.00}", Convert.ToDecimal(dblPrezzo))
        End If
        If sBufTmp.Length < 14 Then
            lstBuf.Add(sBufTmp.PadLeft(14))
        Else
            lstBuf.Add(sBufTmp.Substring(0, 14))
        End If

        Return String.Join("", lstBuf)
    End Function

    ''' <summary>
    ''' Builds a label/amount line: the label padded or cut to iMaxDesc − 14 (26 of 40), the amount
    ''' right-aligned in 14 with two decimals.
    ''' </summary>
    Private Function sFormat2PartRows(sDesc As String, dblValue As Double, iMaxDesc As Integer) As String       'desc - importo(14)
        Dim sBufTmp As String, lstBuf As New List(Of String)
        Dim iTmpDesc As Integer = iMaxDesc - 14

        If sDesc.Length < iTmpDesc Then
            lstBuf.Add(sDesc.PadRight(iTmpDesc))
        Else
            lstBuf.Add(sDesc.Substring(0, iTmpDesc))
        End If

        sBufTmp = String.Format("{0:0.00}", Convert.ToDecimal(dblValue))
        If sBufTmp.Length < 14 Then
            lstBuf.Add(sBufTmp.PadLeft(14))
        Else
            lstBuf.Add(sBufTmp.Substring(0, 14))
        End If

        Return String.Join("", lstBuf)
    End Function

    ''' <summary>
    ''' Pads or cuts a description to exactly iMaxDesc characters, left-aligned or centred.
    ''' </summary>
    Private Function sFormatDescRow(sDesc As String, iMaxDesc As Integer, Optional bMiddle As Boolean = False) As String
        Dim iLenSpace As Integer

        If sDesc.Length < iMaxDesc Then
            If bMiddle = True Then
                ' Centring puts the smaller half on the left after CInt rounding: 28 characters in
                ' 32 give 2 + 2, while a gap of 5 gives 2.5, which rounds to even, so 2 left and 3
                ' right.
                iLenSpace = CInt((iMaxDesc - sDesc.Length) / 2)
                Return Space(iLenSpace) & sDesc & Space(iMaxDesc - iLenSpace - sDesc.Length)
            Else
                Return sDesc.PadRight(iMaxDesc)
            End If
        Else
            Return sDesc.Substring(0, iMaxDesc)
        End If

    End Function

    ''' <summary>
    ''' Writes two lines on the display and returns True only when the driver result is -1. No
    ''' GP_DATI branch exists here, so this always calls the ECRDriver object.
    ''' </summary>
    Public Function bScriviDisplay(FirstRow As String, SecondRow As String) As Boolean
        Dim res As String = ""
        Dim ECRData As ErroriECRStru
        Try

            objLock.LockRtPrinter(True, True, False)

            ECRData = ECR.ScriviDisplay(FirstRow, SecondRow)

            res = ECRData.Esito.ToString

            'scrittura log
            If m_bLog Then WriteLog(m_objConfig.GetPrinterLogPath, "DISPLAY - RIGA1: " & FirstRow & " RIGA2: " & SecondRow & " - RES - " & res)

            'togli lock su semaforo
            objLock.LockRtPrinter(False, True, False)
        Catch ex As Exception
            Try
                'togli lock su semaforo
                objLock.LockRtPrinter(False, True, False)
            Catch
            End Try

            ShowErrMsg(ex.Message)
            ECRData = New ErroriECRStru
            res = sFormatResEcr(ECRData, "bScriviDisplay", True, ex.Message, ex.StackTrace)
        End Try

        ' The catch leaves a "KO|..." string in res, so any exception ends as False.
        Return res.Equals("-1")
    End Function
#Disable Warning IDE0060 ' Rimuovi il parametro inutilizzato
    ''' <summary>
    ''' Opens the cash drawer through the driver or GP_DATI; True only on a -1 result.
    ''' </summary>
    Public Function bApriCassetto() As Boolean
#Enable Warning IDE0060 ' Rimuovi il parametro inutilizzato
        Dim res As String = ""
        Dim ECRData As ErroriECRStru
        Try
            objLock.LockRtPrinter(True, True, False)

            If Not (m_objConfig.GetPrinterType = RTPRINTERTYPE.CUSTOMGPDATI) Then

#Region "Fiscale"
                ECRData = ECR.ApriCassetto()
                res = ECRData.Esito.ToString
#End Region

            Else        'CUSTOM GP_DATI
                ' GP_DATI reports success as a Boolean, turned into the same "-1" the driver path
                ' yields.
                If ECRGPDATI.bApriCassetto Then
                    res = "-1"
                End If
            End If

            'scrittura log
            If m_bLog Then WriteLog(m_objConfig.GetPrinterLogPath, "APRICASSETTO - " & res)

            'togli lock su semaforo
            objLock.LockRtPrinter(False, True, False)
        Catch ex As Exception
            Try
                'togli lock su semaforo
                objLock.LockRtPrinter(False, True, False)
            Catch
            End Try

            ShowErrMsg(ex.Message)
            ECRData = New ErroriECRStru
            res = sFormatResEcr(ECRData, "bApriCassetto", True, ex.Message, ex.StackTrace)
        End Try

        Return res.Equals("-1")
    End Function

    ''' <summary>
    ''' Voids a receipt. Receipt number, closure and date arrive as strings and are parsed with
    ''' TryParse, so unparsable values become 0 or Date.MinValue without an error. Pending rows taken
    ''' as its detail (AddContoDett or type 11) are cleared after it.
    ''' </summary>
    Public Function sAnnullaScontrino(Scontrino As String, Chiusura As String, DataScontrino As String, Matricola As String, AddContoDett As Boolean) As String
        ' ECRData starts as a new object so the catch always has one to pass to sFormatResEcr.
        Dim res As String = ""
        Dim ECRData As New ErroriECRStru
        Dim iScontrino, iChiusura As Integer, dDataScontrino As Date, bAddCntOk As Boolean, lstConto2 As List(Of ContoStru) = Nothing

        Try
            objLock.LockRtPrinter(True, True, False)

            'non fiscale apri cassetto non deve leggere, ma scrive solo su RTUSE
            If Not (m_objConfig.GetPrinterType = RTPRINTERTYPE.CUSTOMGPDATI) Then

#Region "Fiscale"
                Integer.TryParse(Scontrino, iScontrino)
                Integer.TryParse(Chiusura, iChiusura)
                Date.TryParse(DataScontrino, dDataScontrino)
                ' Rows are required when the caller says so, and always for DITRONNONNATIVA;
                ' without a queue the call stops with code 80 and nothing is sent.
                bAddCntOk = True

                'verifica se ha passato un contodett
                If AddContoDett = True Or m_objConfig.GetPrinterType = RTPRINTERTYPE.DITRONNONNATIVA Then
                    ' A queue that exists but is empty still counts as passed here;
                    ' DITRONNONNATIVA then checks the count itself.
                    If Not (lstConto Is Nothing) Then
                        lstConto2 = (From x In lstConto Select x.GetObjEcr).ToList
                    End If
                    If lstConto2 Is Nothing Then
                        bAddCntOk = False
                        ECRData = New ErroriECRStru
                        ECRData.Esito = 80
                        ECRData.Dati = "Inserire dettaglio addebiti da annullare!"
                    End If
                End If

                If bAddCntOk Then

                    Select Case m_objConfig.GetPrinterType
                        ' DITRONNONNATIVA voids by sending the queued rows as the detail of a
                        ' manual void, and needs at least one row.
                        Case RTPRINTERTYPE.DITRONNONNATIVA     'Ditron non nativa ha la stampa di annullo scontrino tutta manuale (come reso)
                            'Messo qui invece dove riscontra il tipo di rt del Dll messo nativo ed ecr type 11
                            bAddCntOk = False
                            If Not IsNothing(lstConto2) Then
                                If lstConto2.Count > 0 Then bAddCntOk = True
                            End If

                            If bAddCntOk Then
                                ECRData = ECR.AnnullaScontrinoManuale(Matricola, dDataScontrino, iChiusura, iScontrino, lstConto2.ToArray)
                            Else
                                ECRData = New ErroriECRStru
                                ECRData.Esito = 80
                                ECRData.Dati = "Inserire dettaglio addebiti da annullare!"
                            End If

                        Case Else       'le altre

                            ' Other types void by receipt identity only; any queued rows taken
                            ' above are not sent but are still cleared below.
                            ECRData = ECR.AnnullaScontrino(Matricola, dDataScontrino, iChiusura, iScontrino)

                    End Select
                End If

                res = sFormatResEcr(ECRData, "sAnnullaScontrino")
                ' Rows taken as the void's detail go with it, as after a print.
                If Not IsNothing(lstConto2) Then lstConto = Nothing
#End Region
            Else        'CUSTOM GP_DATI
                ' GP_DATI gets the queue only when AddContoDett is True and a queue exists;
                ' otherwise the queue stays for later calls.
                If AddContoDett = True And Not (IsNothing(lstConto)) Then
                    res = ECRGPDATI.sAnullaScontrino(Scontrino, Chiusura, DataScontrino, Matricola, lstConto)
                    lstConto = Nothing
                Else
                    res = ECRGPDATI.sAnullaScontrino(Scontrino, Chiusura, DataScontrino, Matricola, Nothing)
                End If
            End If

            'scrittura log
            If m_bLog Then WriteLog(m_objConfig.GetPrinterLogPath, "ANNULLO - SCONTRINO: " & Scontrino & " - CHIUSURA: " & Chiusura & " - DATA: " & DataScontrino & " - MATR: " & Matricola & " - ADDCONTODETT: " & AddContoDett & " - RES: " & res)

            'togli lock su semaforo
            objLock.LockRtPrinter(False, True, False)
        Catch ex As Exception
            Try
                'togli lock su semaforo
                objLock.LockRtPrinter(False, True, False)
            Catch
            End Try

            res = sFormatResEcr(ECRData, "sAnnullaScontrino", True, ex.Message, ex.StackTrace)
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Refunds a receipt by sending the queued rows with its serial, date, closure and number;
    ''' number, closure and date are parsed as in the void, with unparsable values becoming 0 or
    ''' Date.MinValue. Returns the sFormatResEcr string.
    ''' </summary>
    Public Function sResoScontrino(Scontrino As String, Chiusura As String, DataScontrino As String, Matricola As String, Optional AddContoDett As Boolean = False, Optional BarCode As String = "", Optional Appendice As String = "") As String
        Dim res As String = ""
        Dim ECRData As ErroriECRStru = Nothing
        Dim iScontrino, iChiusura As Integer, dDataScontrino As Date, bAddCntOk As Boolean, lstConto2 As List(Of ContoStru) = Nothing

        Try
            objLock.LockRtPrinter(True, True, False)

            'non fiscale apri cassetto non deve leggere, ma scrive solo su RTUSE
            If Not (m_objConfig.GetPrinterType = RTPRINTERTYPE.CUSTOMGPDATI) Then

#Region "Fiscale"
                Integer.TryParse(Scontrino, iScontrino)
                Integer.TryParse(Chiusura, iChiusura)
                Date.TryParse(DataScontrino, dDataScontrino)
                ' For driver types the refund always needs queued rows; AddContoDett does not
                ' change that and only appears in the log.
                bAddCntOk = False

                'verifica se ha passato un contodett
                If Not (lstConto Is Nothing) Then
                    lstConto2 = (From x In lstConto Select x.GetObjEcr).ToList
                End If
                If Not (lstConto2 Is Nothing) Then
                    If lstConto2.Count > 0 Then
                        bAddCntOk = True
                    End If
                End If

                ' Without rows the result is code 80 and nothing reaches the printer, but the
                ' queue is still cleared just below.
                If bAddCntOk Then
                    ECRData = ECR.ResoScontrino(lstConto2.ToArray, Matricola, dDataScontrino, iChiusura, iScontrino)
                Else
                    ECRData = New ErroriECRStru
                    ECRData.Esito = 80
                    ECRData.Dati = "Inserire dettaglio addebiti da annullare!"
                End If

                res = sFormatResEcr(ECRData, "sResoScontrino")
                ' The refunded rows go, as after a print; the log and the unlock follow below.
                lstConto = Nothing
#End Region
            Else        'CUSTOM GP_DATI
                ' GP_DATI is given the queue only when AddContoDett is True, and the serial number
                ' is not passed to it.
                If AddContoDett = True And Not (IsNothing(lstConto)) Then
                    res = ECRGPDATI.sResoScontrino(Scontrino, Chiusura, DataScontrino, lstConto)
                    lstConto = Nothing
                Else
                    res = ECRGPDATI.sResoScontrino(Scontrino, Chiusura, DataScontrino, Nothing)
                End If
            End If

            'scrittura log
            If m_bLog Then WriteLog(m_objConfig.GetPrinterLogPath, "RESO - SCONTRINO: " & Scontrino & "CHIUSURA: " & Chiusura & "DATA: " & DataScontrino & "MATR: " & Matricola & AddContoDett & res)


            'togli lock su semaforo
            objLock.LockRtPrinter(False, True, False)
        Catch ex As Exception
            Try
                'togli lock su semaforo
                objLock.LockRtPrinter(False, True, False)
            Catch
            End Try

            res = sFormatResEcr(ECRData, "sResoScontrino", True, ex.Message, ex.StackTrace)
        End Try

        Return res
    End Function
#Disable Warning IDE0060 ' Rimuovi il parametro inutilizzato
    ''' <summary>
    ''' Runs the closure and returns True only on a -1 result. Only the five types listed pass the
    ''' caller's detail level; every other type always gets CHIUSDETT.NODETT.
    ''' </summary>
    Public Function bChiusuraFiscale(Optional iTipoDettaglio As Integer = 0) As Boolean
#Enable Warning IDE0060 ' Rimuovi il parametro inutilizzato
        Dim res As String = ""
        Dim ECRData As ErroriECRStru
        Try
            objLock.LockRtPrinter(True, True, False)

            'non fiscale apri cassetto non deve leggere, ma scrive solo su RTUSE
            If Not (m_objConfig.GetPrinterType = RTPRINTERTYPE.CUSTOMGPDATI) Then

#Region "Fiscale"
                ' The detail argument is ignored for every type outside the listed ones.
                Select Case m_objConfig.GetPrinterType
                    Case RTPRINTERTYPE.DITRON, RTPRINTERTYPE.EPSON, RTPRINTERTYPE.CUSTOM, RTPRINTERTYPE.CUSTOMSERIALE, RTPRINTERTYPE.EPSONSERIALE  'DITRON, EPSON, CUSTOM, CUSTOMSERIALE, EPSONSERIALE
                        ECRData = ECR.ChiusuraFiscale(iTipoDettaglio)
                        res = ECRData.Esito.ToString
                    Case Else
                        ECRData = ECR.ChiusuraFiscale(CHIUSDETT.NODETT)
                        res = ECRData.Esito.ToString
                End Select
#End Region

            Else        'GP_DATI
                ' GP_DATI success is mapped to "-1" as on the driver path.
                If ECRGPDATI.bChiusuraCassa Then
                    res = "-1"
                End If
            End If

            'scrittura log
            If m_bLog Then WriteLog(m_objConfig.GetPrinterLogPath, "CHIUSURA - " & res)

            'togli lock su semaforo
            objLock.LockRtPrinter(False, True, False)
        Catch ex As Exception
            Try
                'togli lock su semaforo
                objLock.LockRtPrinter(False, True, False)
            Catch
            End Try

            ShowErrMsg(ex.Message)
            ECRData = New ErroriECRStru
            res = sFormatResEcr(ECRData, "bChiusuraFiscale", True, ex.Message, ex.StackTrace)
        End Try

        Return res.Equals("-1")
    End Function
#Disable Warning IDE0060 ' Rimuovi il parametro inutilizzato
    ''' <summary>
    ''' Runs the fiscal reading with the same detail rule and result handling as bChiusuraFiscale,
    ''' using LETTFISCDETT instead.
    ''' </summary>
    Public Function bLetturaFiscale(Optional iTipoDettaglio As Integer = 0) As Boolean
#Enable Warning IDE0060 ' Rimuovi il parametro inutilizzato
        Dim res As String = ""
        Dim ECRData As ErroriECRStru
        Try
            objLock.LockRtPrinter(True, True, False)

            'non fiscale apri cassetto non deve leggere, ma scrive solo su RTUSE
            If Not (m_objConfig.GetPrinterType = RTPRINTERTYPE.CUSTOMGPDATI) Then

#Region "Fiscale"

                Select Case m_objConfig.GetPrinterType
                    Case RTPRINTERTYPE.DITRON, RTPRINTERTYPE.EPSON, RTPRINTERTYPE.CUSTOM, RTPRINTERTYPE.CUSTOMSERIALE, RTPRINTERTYPE.EPSONSERIALE       'DITRON, EPSON, CUSTOM, CUSTOMSERIALE, EPSONSERIALE
                        ECRData = ECR.LetturaFiscale(iTipoDettaglio)
                        res = ECRData.Esito.ToString
                    Case Else
                        ECRData = ECR.LetturaFiscale(LETTFISCDETT.NODETT)
                        res = ECRData.Esito.ToString
                End Select
#End Region

            Else        'CUSTOM GPDATI
                If ECRGPDATI.bLetturaFiscale Then
                    res = "-1"
                End If
            End If

            'scrittura log
            If m_bLog Then WriteLog(m_objConfig.GetPrinterLogPath, "LETTURA - " & res)

            'togli lock su semaforo
            objLock.LockRtPrinter(False, True, False)
        Catch ex As Exception
            Try
                'togli lock su semaforo
                objLock.LockRtPrinter(False, True, False)
            Catch
            End Try

            ShowErrMsg(ex.Message)
            ECRData = New ErroriECRStru
            res = sFormatResEcr(ECRData, "bLetturaFiscale", True, ex.Message, ex.StackTrace)
        End Try

        Return res.Equals("-1")
    End Function

    ''' <summary>
    ''' True when the register reports itself in service, tested in a different way for each path.
    ''' </summary>
    Public Function bCassaInServizio() As Boolean
        Dim res As String = ""

        Try
            objLock.LockRtPrinter(True, True, False)

            'non fiscale apri cassetto non deve leggere, ma scrive solo su RTUSE
            If Not (m_objConfig.GetPrinterType = RTPRINTERTYPE.CUSTOMGPDATI) Then

#Region "Fiscale"
                ' For driver types only state id 4 counts as in service.
                res = IIf(ECR.GetStatoCassa.IDStato = 4, "-1", "")
#End Region

            Else        'GP_DATI
                ' For GP_DATI the status must start with "OK" and its eighth pipe field (index 7)
                ' must be "1"; a missing field counts as not in service. A status shorter than two
                ' characters throws, and the catch turns that into False.
                Dim s As String = ECRGPDATI.sStatoCassa
                If s.Substring(0, 2) = "OK" Then
                    Try
                        If s.Split("|")(7) = "1" Then res = "-1"
                    Catch
                    End Try
                End If

            End If

            'scrittura log
            If m_bLog Then WriteLog(m_objConfig.GetPrinterLogPath, "CASSAINSERV - " & res)

            'togli lock su semaforo
            objLock.LockRtPrinter(False, True, False)
        Catch ex As Exception
            Try
                'togli lock su semaforo
                objLock.LockRtPrinter(False, True, False)
            Catch
            End Try

            ShowErrMsg(ex.Message)
            Dim ECRData As New ErroriECRStru
            res = sFormatResEcr(ECRData, "bCassaInServizio", True, ex.Message, ex.StackTrace)
        End Try

        Return res.Equals("-1")
    End Function

    ''' <summary>
    ''' Returns the driver's state id. The value -1 comes back both for GP_DATI and on any error, so
    ''' callers cannot tell the two apart.
    ''' </summary>
    Public Function iStatoCassa() As Integer
        Dim stato As Integer
        Try
            objLock.LockRtPrinter(True, True, False)

            If Not (m_objConfig.GetPrinterType = RTPRINTERTYPE.CUSTOMGPDATI) Then
                stato = ECR.GetStatoCassa.IDStato
            Else
                stato = -1
            End If

            'scrittura log
            If m_bLog Then WriteLog(m_objConfig.GetPrinterLogPath, "STATOCASSA - " & stato)

            'togli lock su semaforo
            objLock.LockRtPrinter(False, True, False)
        Catch ex As Exception
            Try
                'togli lock su semaforo
                objLock.LockRtPrinter(False, True, False)
            Catch
            End Try

            ShowErrMsg(ex.Message)
            stato = -1
        End Try

        Return stato
    End Function

    ''' <summary>
    ''' Returns "OK|state id|serial" or "KO|..." through the status branch of sFormatResEcr. GP_DATI
    ''' always gets "KO|NON IMPLEMENTATO".
    ''' </summary>
    Public Function sStatoCassa() As String
#Disable Warning IDE0017 ' Semplifica la dichiarazione di oggetto
        Dim sRes As String
        Dim RTStato As StatoRTStru
#Enable Warning IDE0017 ' Semplifica la dichiarazione di oggetto
        Dim ECRData As ErroriECRStru
        Try
            objLock.LockRtPrinter(True, True, False)

            If Not (m_objConfig.GetPrinterType = RTPRINTERTYPE.CUSTOMGPDATI) Then
                RTStato = ECR.GetStatoCassa
                ECRData = New ErroriECRStru
                sRes = sFormatResEcr(ECRData, "sStatoCassa", objRetStato:=RTStato, bStatoCassa:=True)
            Else
                ECRData = New ErroriECRStru
                sRes = sFormatResEcr(ECRData, "sStatoCassa", True, "NON IMPLEMENTATO")
            End If

            'scrittura log
            If m_bLog Then WriteLog(m_objConfig.GetPrinterLogPath, "STATOCASSA - " & sRes)

            'togli lock su semaforo
            objLock.LockRtPrinter(False, True, False)
        Catch ex As Exception
            Try
                'togli lock su semaforo
                objLock.LockRtPrinter(False, True, False)
            Catch
            End Try

            ECRData = New ErroriECRStru
            sRes = sFormatResEcr(ECRData, "sStatoCassa", True, ex.Message, ex.StackTrace)
        End Try

        Return sRes
    End Function

    ''' <summary>
    ''' Turns a driver result into the pipe-joined string returned to callers. Shapes are
    ''' "OK|document|closure|date|serial", "OK||||", "OK|data" for the date call, "OK|state|serial"
    ''' for status, and "KO|code|text" or "KO|message" for failures. Because objEcrErr is ByRef, the
    ''' caller's object gets its Nothing strings replaced by empty strings.
    ''' </summary>
    Private Function sFormatResEcr(ByRef objEcrErr As ErroriECRStru, sFunc As String, Optional bForceErr As Boolean = False,
                                   Optional sErr As String = "", Optional sStackTrace As String = "", Optional bDataCassa As Boolean = False,
                                   Optional objRetStato As StatoRTStru = Nothing, Optional bStatoCassa As Boolean = False) As String
        Dim lstResECR As New List(Of String)
        Dim iPrinterType As Integer = 0

        ' Without a config the type is 0, which never matches the type-specific checks below.
        If Not IsNothing(m_objConfig) Then
            iPrinterType = m_objConfig.GetPrinterType
        End If

        Try
            If bForceErr = False Then
                If bStatoCassa = True Then      'risposta stato cassa
                    If Not IsNothing(objRetStato.Esito) Then
                        ' And binds tighter than Or, so the status is OK when the result is 0 on
                        ' printer type 2 (EPSON), or when it is -1 on any type.
                        lstResECR.Add(IIf(objRetStato.Esito.Equals(0) And iPrinterType.Equals(2) Or objRetStato.Esito.Equals(-1), "OK", "KO")) 'tolto CC perchè manda ok con esito 0 anche se init non ok, stato cassa
                    Else
                        lstResECR.Add("KO")
                    End If
                    lstResECR.Add(objRetStato.IDStato)
                    lstResECR.Add(objRetStato.Matricola)
                Else        'endelse risposta stato cassa
                    If Not IsNothing(objEcrErr) Then
                        ' Empty strings replace Nothing so the Length tests below cannot throw.
                        If IsNothing(objEcrErr.nDocumento) Then objEcrErr.nDocumento = ""
                        If IsNothing(objEcrErr.Chiusura) Then objEcrErr.Chiusura = ""
                        If IsNothing(objEcrErr.Matricola) Then objEcrErr.Matricola = ""
                        ' Result -1 is success. Result 3 on types 3 and 5 (CUSTOM, CUSTOMSERIALE)
                        ' also enters this branch, but it yields OK only if document, closure and
                        ' serial are all present.
                        If objEcrErr.Esito.Equals(-1) _
                            Or (objEcrErr.Esito.Equals(3) _
                                    And (iPrinterType.Equals(5) _
                                        Or iPrinterType.Equals(3))) Then    'gestisce ritorno positivo dierrore per la datacassa in sFormatResEcr
                            If bDataCassa Then
                                lstResECR.Add("OK")
                                lstResECR.Add(objEcrErr.Dati)
                            Else
                                ' The date reported with a receipt is the PC's current date, not
                                ' one read from the printer.
                                If objEcrErr.nDocumento.Length > 0 And objEcrErr.Chiusura.Length > 0 And objEcrErr.Matricola.Length > 0 Then 'esito scontrino
                                    lstResECR.Add("OK")
                                    lstResECR.Add(objEcrErr.nDocumento)
                                    lstResECR.Add(objEcrErr.Chiusura)
                                    lstResECR.Add(Now.ToString("dd/MM/yyyy"))
                                    lstResECR.Add(objEcrErr.Matricola)
                                Else        'esito generico
                                    ' Result 3 on types 3 and 5 without document data is reported
                                    ' as "KO|3|text".
                                    If objEcrErr.Esito.Equals(3) _
                                        And (iPrinterType.Equals(5) _
                                            Or iPrinterType.Equals(3)) Then             'custom e customeseriale che parte morta e bisogna restituire una nuova connessione
                                        lstResECR.Add("KO")
                                        lstResECR.Add(objEcrErr.Esito)
                                        lstResECR.Add(objEcrErr.Dati)
                                    Else
                                        lstResECR.Add("OK")
                                        lstResECR.Add("")
                                        lstResECR.Add("")
                                        lstResECR.Add("")
                                        lstResECR.Add("")
                                    End If
                                End If
                            End If
                        Else        'gestione esiti errore
                            lstResECR.Add("KO")
                            lstResECR.Add(objEcrErr.Esito)
                            lstResECR.Add(objEcrErr.Dati)
                        End If

                    Else
                        lstResECR.Add("KO")
                        lstResECR.Add("Oggetto Esito vuoto!")
                    End If
                End If      'endif risposta stato cassa

            Else                'gestione errore comunicazione fra bottoneria e H2000
                ' Forced errors return only "KO|message", with the function name and stack trace
                ' going to the log.
                lstResECR.Add("KO")
                lstResECR.Add(sErr)
                If m_bLog Then WriteLog(m_objConfig.GetPrinterLogPath, "ERRORE - FUNC: " & sFunc & " ERR: " & sErr & " STACKTRACE: " & sStackTrace)
            End If

        Catch ex As Exception
            ' A failure while formatting becomes "KO|message" itself, so callers always get a
            ' string back.
            lstResECR.Add("KO")
            lstResECR.Add(ex.Message)
            If m_bLog Then WriteLog(m_objConfig.GetPrinterLogPath, "ERRORE - FUNC: sFormatResEcr ERR: " & ex.Message & " STACKTRACE: " & ex.StackTrace)
        End Try

        ' An empty list would give an empty string, but each branch above adds at least one field.
        Return String.Join("|", lstResECR)
    End Function

    ''' <summary>
    ''' Returns the default department of a payment kind. Not collected takes priority over
    ''' electronic, and cash is the fallback.
    ''' </summary>
    Private Function iPrinterPagDep(bNonPagato As Boolean, bPagEle As Boolean, objConfig As clsRtPrinterConfig, rtType As Integer) As Integer
        Dim iPrinterType As Integer

        If Not (IsNothing(objConfig)) Then
            iPrinterType = objConfig.GetPrinterType
        Else
            iPrinterType = rtType
        End If

        ' Forced departments apply to every printer type and skip the table below.
        If m_bForcePag Then
            If bNonPagato Then Return m_lRepNoPag
            If bPagEle Then Return m_lRepPagEle
            Return m_lRepPagCont
        End If

        ' Not collected is 2 for every type except OLIVETTI, where it is 5. Electronic is 3, 5 or
        ' 4 depending on the family, and cash is always 1.
        Select Case iPrinterType
            Case RTPRINTERTYPE.EPSON, RTPRINTERTYPE.CUSTOM, RTPRINTERTYPE.CUSTOMGPDATI, RTPRINTERTYPE.CUSTOMSERIALE, RTPRINTERTYPE.EPSONSERIALE, RTPRINTERTYPE.DTRGO      'EPSON-CUSTOM-CUSTOMGPDATI-CUSTOMSERIALE-EPSONSERIALE-GO
                If bNonPagato Then Return 2   'nonpagato
                If bPagEle Then Return 3  'pagamento elettronico
                Return 1    'contante
            Case RTPRINTERTYPE.DITRON, RTPRINTERTYPE.DITRONNONNATIVA      'DITRON
                If bNonPagato Then Return 2   'nonpagato
                If bPagEle Then Return 5  'pagamento elettronico
                Return 1    'contante
            Case RTPRINTERTYPE.RCH, RTPRINTERTYPE.AXON, RTPRINTERTYPE.RCHSERIALE, RTPRINTERTYPE.AXONTCP, RTPRINTERTYPE.AXONUDP     'RCH-AXON-RCHSERIALE-AXONTCP-AXONUDP
                If bNonPagato Then Return 2   'nonpagato
                If bPagEle Then Return 4  'pagamento elettronico
                Return 1    'contante

            Case RTPRINTERTYPE.OLIVETTI     'OLIVETTI
                If bNonPagato Then Return 5   'nonpagato
                If bPagEle Then Return 4  'pagamento elettronico
                Return 1    'contante

        End Select

        ' Every RTPRINTERTYPE member is covered above, so -1 comes back only for a type value
        ' outside the enum.
        Return -1           'errore
    End Function

    ''' <summary>
    ''' Reverses iPrinterPagDep: maps a department number back to the kind name used by the
    ''' non-fiscal slip. Unmatched departments return an empty string.
    ''' </summary>
    Private Function sPrinterPagFromDep(iRep As Integer, objConfig As clsRtPrinterConfig) As String
        Dim res As String = ""
        Dim replNoPag As Long, replEle As Long, replCont As Long, iPrinterType As Integer

        ' Without a config the type stays 0 and DITRON's table is used.
        If Not (IsNothing(objConfig)) Then
            iPrinterType = objConfig.GetPrinterType
        End If

        If m_bForcePag Then
            replNoPag = m_lRepNoPag
            replEle = m_lRepPagEle
            replCont = m_lRepPagCont
        Else
            Select Case iPrinterType
                Case RTPRINTERTYPE.EPSON, RTPRINTERTYPE.CUSTOM, RTPRINTERTYPE.CUSTOMGPDATI, RTPRINTERTYPE.CUSTOMSERIALE, RTPRINTERTYPE.EPSONSERIALE, RTPRINTERTYPE.DTRGO      'EPSON-CUSTOM-CUSTOMGPDATI-CUSTOMSERIALE-EPSONSERIALE-GO
                    replNoPag = 2
                    replEle = 3
                    replCont = 1
                Case RTPRINTERTYPE.DITRON, RTPRINTERTYPE.DITRONNONNATIVA      'DITRON-DITRONNONNATIVA
                    replNoPag = 2
                    replEle = 5
                    replCont = 1
                Case RTPRINTERTYPE.RCH, RTPRINTERTYPE.AXON, RTPRINTERTYPE.RCHSERIALE, RTPRINTERTYPE.AXONTCP, RTPRINTERTYPE.AXONUDP     'RCH-AXON-RCHSERIALE-AXTCP-AXUDP
                    replNoPag = 2
                    replEle = 4
                    replCont = 1
                Case RTPRINTERTYPE.OLIVETTI     'OLIVETTI
                    replNoPag = 5
                    replEle = 4
                    replCont = 1
            End Select
        End If

        ' The first matching case wins, so if forced departments share a number, not collected
        ' beats electronic, which beats cash.
        Select Case iRep
            Case replNoPag
                res = "Non Riscosso"
            Case replEle
                res = "Pagamento Elettronico"
            Case replCont
                res = "Pagamento Contante"
        End Select

        Return res
    End Function

    ''' <summary>
    ''' Returns the bill total of the queue: charges added, allowances and discounts subtracted,
    ''' every other row type ignored. A Nothing or empty queue, or any error, gives 0. Charges of 10
    ''' and 5 with a 2 discount give 13.
    ''' </summary>
    Public Function GetTotConto() As Decimal
        Dim lstEcrData As New List(Of ContoStru)
        Dim totEcr As New Decimal()
        Try
            If Not (IsNothing(lstConto)) Then
                If lstConto.Count > 0 Then
                    lstEcrData = (From billRow In lstConto Select billRow.GetObjEcr).ToList

                    For Each Conto As ContoStru In lstEcrData
                        ' The Double amounts are converted to Decimal as they are added.
                        Select Case Conto.Tipo
                            Case CONTODETTTYPE.RIGAADDEBITO
                                totEcr += Conto.Importo
                            Case CONTODETTTYPE.RIGAABBUONO, CONTODETTTYPE.RIGASCONTO
                                totEcr -= Conto.Importo
                        End Select
                    Next
                End If
            End If
            Return totEcr
        Catch ex As Exception
            Return New Decimal
        End Try
    End Function

    ''' <summary>
    ''' Sums the queued payment rows of one kind, or of all kinds with the default PAGTYPENONE; no
    ''' queue or an error gives 0.
    ''' </summary>
    Public Function GetTotPagato(Optional Pag As PAGTYPE = PAGTYPE.PAGTYPENONE) As Decimal
        Dim lstEcrData As New List(Of clsBillRow)
        Dim totEcr As New Decimal()
        Try
            If Not (IsNothing(lstConto)) Then
                If lstConto.Count > 0 Then
                    Select Case Pag
                        ' Cash means neither flag is set. The electronic and not-collected filters
                        ' each test only their own flag, so a row with both flags counts in both.
                        Case PAGTYPE.PAGTYPECONTANTE
                            lstEcrData = (
                        From billRow In lstConto Select billRow
                        Where billRow.GetObjEcr.Tipo = CONTODETTTYPE.RIGAPAGAMENTO And billRow.IsNonRiscosso = False _
                        And billRow.IsPagEle = False
                        ).ToList

                        Case PAGTYPE.PAGTYPEELETT
                            lstEcrData = (
                        From billRow In lstConto Select billRow
                        Where billRow.GetObjEcr.Tipo = CONTODETTTYPE.RIGAPAGAMENTO And billRow.IsPagEle = True
                        ).ToList

                        Case PAGTYPE.PAGTYPEENONRISC
                            lstEcrData = (
                        From billRow In lstConto Select billRow
                        Where billRow.GetObjEcr.Tipo = CONTODETTTYPE.RIGAPAGAMENTO And billRow.IsNonRiscosso = True
                        ).ToList

                        Case Else
                            lstEcrData = (
                        From billRow In lstConto Select billRow
                        Where billRow.GetObjEcr.Tipo = CONTODETTTYPE.RIGAPAGAMENTO
                        ).ToList
                    End Select

                    For Each Conto As clsBillRow In lstEcrData
                        With Conto.GetObjEcr
                            totEcr += .Importo
                        End With
                    Next
                End If
            End If
            Return totEcr
        Catch ex As Exception
            Return New Decimal
        End Try
    End Function

    ''' <summary>
    ''' Maps a driver result code to a fixed name; -1 maps to an empty string and unknown codes to
    ''' DescrizioneNonPervenuta.
    ''' </summary>
    Public Function sGetErrDesc(iErr As Integer) As String
        Select Case iErr
            Case -999
                Return "NONAttivo"
            Case -1
                Return ""
            Case 0
                Return "NONEseguito"
            Case 1
                Return "TipoCassa_NONValido"
            Case 2
                Return "StampanteInErrore"
            Case 3
                Return "MancaCarta"
            Case 4
                Return "NonInRete"
            Case 5
                Return "ECRinErrore"
            Case 6
                Return "PortaGiaAperta"
            Case 7
                Return "PortaNONValida"
            Case 8
                Return "ECRNONinRete"
            Case 9
                Return "StampanteAperta"
            Case 10
                Return "NONDisponibile"
            Case 11
                Return "Effettuare_Chiusura"
            Case 80
                Return "Nessun_Addebito"
            Case 81
                Return "Nessuna_Riga"
            Case 1099
                Return "StampanteOccupata"
            Case Else
                Return "DescrizioneNonPervenuta"
        End Select
    End Function

    ''' <summary>
    ''' Returns the number of RTPRINTERTYPE members, 14, boxed as Object, so callers can loop over
    ''' sFindPrinter.
    ''' </summary>
    Public Function lGetPrinterTipeCount() As Object
        Try
            Return System.Enum.GetNames(GetType(RTPRINTERTYPE)).Length     'numero di elementi nella enum
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns "name|value" for the enum member at the given position, for example index 9 giving
    ''' "AXON TCP/IP|9". CUSTOMGPDATI, CUSTOMSERIALE, EPSONSERIALE and RCHSERIALE, and any
    ''' out-of-range index, return an empty string.
    ''' </summary>
    Public Function sFindPrinter(lIndex As Integer) As String
        Try
            Select Case CInt(System.Enum.GetValues(GetType(RTPRINTERTYPE))(lIndex))
                Case RTPRINTERTYPE.DITRON
                    Return "DITRON|" & RTPRINTERTYPE.DITRON
                Case RTPRINTERTYPE.CUSTOM
                    Return "CUSTOM|" & RTPRINTERTYPE.CUSTOM
                Case RTPRINTERTYPE.EPSON
                    Return "EPSON|" & RTPRINTERTYPE.EPSON
                Case RTPRINTERTYPE.RCH
                    Return "RCH|" & RTPRINTERTYPE.RCH
                Case RTPRINTERTYPE.AXON
                    Return "AXON|" & RTPRINTERTYPE.AXON
                Case RTPRINTERTYPE.AXONTCP
                    Return "AXON TCP/IP|" & RTPRINTERTYPE.AXONTCP
                Case RTPRINTERTYPE.AXONUDP
                    Return "AXON UDP|" & RTPRINTERTYPE.AXONUDP
                Case RTPRINTERTYPE.DITRONNONNATIVA
                    Return "DITRON NON NATIVA|" & RTPRINTERTYPE.DITRONNONNATIVA
                Case RTPRINTERTYPE.OLIVETTI
                    Return "OLIVETTI|" & RTPRINTERTYPE.OLIVETTI
                Case RTPRINTERTYPE.DTRGO
                    Return "DTR GO|" & RTPRINTERTYPE.DTRGO
                Case Else
                    Return ""
            End Select
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' This and the properties below read through to the config and return -1 or an empty string
    ''' before bInitPrinter has built it.
    ''' </summary>
    Public ReadOnly Property GetPrinterType As Integer
        Get
            If Not IsNothing(m_objConfig) Then
                Return m_objConfig.GetPrinterType
            End If
            Return -1
        End Get
    End Property

    Public ReadOnly Property GetPrinterEcrType As Integer
        Get
            If Not IsNothing(m_objConfig) Then
                Return m_objConfig.GetPrinterEcrType
            End If
            Return -1
        End Get
    End Property

    Public ReadOnly Property GetPrinterEcrConnection As Integer
        Get
            If Not IsNothing(m_objConfig) Then
                Return m_objConfig.GetPrinterEcrConnection
            End If
            Return -1
        End Get
    End Property

    Public ReadOnly Property GetPrinterIp As String
        Get
            If Not IsNothing(m_objConfig) Then
                Return m_objConfig.GetPrinterIp
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property GetPrinterPort As String
        Get
            If Not IsNothing(m_objConfig) Then
                Return m_objConfig.GetPrinterPort
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property GetPrinterWorkingPath As String
        Get
            If Not IsNothing(m_objConfig) Then
                Return m_objConfig.GetPrinterWorkingPath
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property GetPrinterDbPath As String
        Get
            If Not IsNothing(m_objConfig) Then
                Return m_objConfig.GetPrinterDbPath
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Strips accents, then replaces each run of characters other than ASCII letters and digits
    ''' with one space. On error the input comes back unchanged after the error is logged.
    ''' </summary>
    Private Function sFormatDescPrinter(sInput As String) As String
        Dim retStr As String
        Try
            retStr = sInput

            retStr = RemoveDiacritics(retStr)
            Dim reg As New Text.RegularExpressions.Regex("[^0-9a-zA-Z]+")
            retStr = reg.Replace(retStr, " ")

            Return retStr
        Catch ex As Exception
            Dim ECRData As New ErroriECRStru
            sFormatResEcr(ECRData, "sFormatDescPrinter", True, ex.Message, ex.StackTrace)
            Return sInput
        End Try
    End Function

    ''' <summary>
    ''' FormD splits accented letters into base and combining mark; dropping the marks and
    ''' recomposing with FormC leaves the bare letters.
    ''' </summary>
    Private Function RemoveDiacritics(sInput As String) As String
        Dim normalizedString As String = sInput.Normalize(NormalizationForm.FormD)
        Dim stringBuilder As New Text.StringBuilder()

        For Each c As Char In normalizedString
            If Globalization.CharUnicodeInfo.GetUnicodeCategory(c) <> Globalization.UnicodeCategory.NonSpacingMark Then
                stringBuilder.Append(c)
            End If
        Next

        Return stringBuilder.ToString().Normalize(NormalizationForm.FormC)
    End Function

    ''' <summary>
    ''' Reports whether a TCP connection to the configured IP and port can be opened; the connection
    ''' is closed at once. The port string is converted to a number implicitly, so a non-numeric
    ''' port fails like an unreachable host and returns False.
    ''' </summary>
    Public Function bPingRT() As Boolean
        Try
            Using myTcpClient As New TcpClient(m_objConfig.GetPrinterIp, m_objConfig.GetPrinterPort)

                Return True

            End Using
        Catch ex As Exception
            Dim ECRData As New ErroriECRStru
            sFormatResEcr(ECRData, "bPingRT", True, ex.Message, ex.StackTrace)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one XML record per receipt or non-fiscal print with the driver type, connection,
    ''' options and version, the content sent and the full driver result. Every failure is swallowed
    ''' so logging never changes a print's outcome. Only STAMPASCONTRINO and STAMPANONFISCALE
    ''' produce a record.
    ''' </summary>
    Private Sub LogXml(lstConto As List(Of ContoStru), sAppendice As String, sBarcode As String, sLotteryCode As String, result As ErroriECRStru, ContoType As CONTOTYPE, Optional lstNonFiscale As List(Of String) = Nothing, Optional sColonne As String = "50")
        Dim sVer As String
        ' The version is read separately so a driver error still yields a record, marked with an
        ' unknown version.
        Try
            sVer = ECR.Versione()
        Catch ex As Exception
            sVer = "Ver.Sconosciuta"
        End Try

        Try
            Select Case ContoType
                Case CONTOTYPE.STAMPASCONTRINO
                    ' Each queued row becomes a Line element, with quantity, price, amount and
                    ' rate formatted with two decimals.
                    Dim doc As New XDocument(
                        <Operazione data=<%= DateTime.Now.ToString %> Modello=<%= m_sECRType %> Connessione=<%= m_sECRConnection %> RT="1" Opzioni=<%= m_sECROption %> EcrDriverVersion=<%= sVer %>>
                            <StampaScontrino>
                                <ContoStru>
                                    <%= From Conto In lstConto
                                        Select
                                    New XElement("Line",
                                                New XElement("Tipo", Conto.Tipo),
                                                New XElement("Descrizione", Conto.Descrizione),
                                                New XElement("Quantita", Conto.Quantita.ToString("0.00")),
                                                New XElement("Prezzo", Conto.Prezzo.ToString("0.00")),
                                                New XElement("Importo", Conto.Importo.ToString("0.00")),
                                                New XElement("Aliquota", Conto.Aliquota.ToString("0.00")),
                                                New XElement("IdIVA", Conto.IdIVA),
                                                New XElement("RepartoCassa", Conto.RepartoCassa)
                                                )
                                    %>
                                </ContoStru>
                                <Appendice><%= sAppendice %></Appendice>
                                <Barcode><%= sBarcode %></Barcode>
                                <LotteryCode><%= sLotteryCode %></LotteryCode>
                            </StampaScontrino>
                            <ErroriECRStru>
                                <Esito><%= result.Esito %></Esito>
                                <Dati><%= result.Dati %></Dati>
                                <Matricola><%= result.Matricola %></Matricola>
                                <Chiusura><%= result.Chiusura %></Chiusura>
                                <nDocumento><%= result.nDocumento %></nDocumento>
                                <FaseScontrino><%= result.FaseScontrino %></FaseScontrino>
                            </ErroriECRStru>
                        </Operazione>)
                    WriteLogXml(m_objConfig.GetPrinterLogPath, doc.ToString())

                ' Without the slip's lines no record is written.
                Case CONTOTYPE.STAMPANONFISCALE
                    If Not (IsNothing(lstNonFiscale)) Then
                        Dim doc As New XDocument(
                                              <Operazione data=<%= DateTime.Now.ToString %> Modello=<%= m_sECRType %> Connessione=<%= m_sECRConnection %> RT="1" Opzioni=<%= m_sECROption %> EcrDriverVersion=<%= sVer %>>
                                                  <StampaNONFiscale>
                                                      <Stringa><%= String.Join(Environment.NewLine, lstNonFiscale) %></Stringa>
                                                      <Colonne><%= sColonne %></Colonne>
                                                  </StampaNONFiscale>
                                                  <ErroriECRStru>
                                                      <Esito><%= result.Esito %></Esito>
                                                      <Dati><%= result.Dati %></Dati>
                                                      <Matricola><%= result.Matricola %></Matricola>
                                                      <Chiusura><%= result.Chiusura %></Chiusura>
                                                      <nDocumento><%= result.nDocumento %></nDocumento>
                                                      <FaseScontrino><%= result.FaseScontrino %></FaseScontrino>
                                                  </ErroriECRStru>
                                              </Operazione>)
                        WriteLogXml(m_objConfig.GetPrinterLogPath, doc.ToString())
                    End If
            End Select
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "ENUM"
    ''' <summary>
    ''' Values run 0 to 13 in declaration order; sFormatResEcr compares against 2, 3 and 5 and
    ''' sFindPrinter indexes by position, so members must not be reordered or inserted.
    ''' </summary>
    Enum RTPRINTERTYPE
        DITRON              'SYCHRON
        RCH
        EPSON
        CUSTOM
        CUSTOMGPDATI        'su gp_dati
        CUSTOMSERIALE       'su seriali
        AXON
        EPSONSERIALE
        RCHSERIALE
        AXONTCP
        AXONUDP
        DITRONNONNATIVA     'stampa degli annullamenti manuale(come reso...)
        OLIVETTI
        DTRGO
    End Enum 'RTPRINTERTYPE

    ''' <summary>
    ''' PAGTYPENONE is the default of GetTotPagato and selects all payment rows.
    ''' </summary>
    Enum PAGTYPE            'coerente a relative enumerazioni in custom gp dati
        PAGTYPENONE
        PAGTYPEENONRISC
        PAGTYPECONTANTE
        PAGTYPEELETT
    End Enum 'PAGTYPE

    ''' <summary>
    ''' StampaScontrinoNonFiscale compares row types against the raw numbers 1, 2, 4, 5 and -2, so
    ''' these values must stay fixed.
    ''' </summary>
    Enum CONTODETTTYPE
        RIGAADDEBITO = 1
        RIGALIBERA
        RIGASUBTOTALE
        RIGAABBUONO
        RIGASCONTO
        RIGAMAGGIORAZIONE
        RIGABUONOPASTO

        RIGARESO = 9

        RIGAPIVA = -1           'non dare all'utente la possibilita di inserire una riga piva
        RIGAPAGAMENTO = -2
        RIGARESTO = -3           'non dare all'utente la possibilita di gestire il resto con una riga resto

    End Enum

    ''' <summary>
    ''' NODETT, value 0, is what bLetturaFiscale sends for types that ignore the caller's detail
    ''' level.
    ''' </summary>
    Private Enum LETTFISCDETT
        NODETT
        CONRAPPFIN
    End Enum 'LETTFISCDETT

    ''' <summary>
    ''' LogXml handles only STAMPASCONTRINO and STAMPANONFISCALE; the other members produce no
    ''' record.
    ''' </summary>
    Private Enum CONTOTYPE
        STAMPASCONTRINO
        ANNULLAMENTOSCONTRINO
        APERTURACCASSETTO
        CHIUSURAFISCALE
        STATOCASSA
        STAMPANONFISCALE
    End Enum

    ''' <summary>
    ''' NODETT, value 0, is what bChiusuraFiscale sends for types that ignore the caller's detail
    ''' level.
    ''' </summary>
    Private Enum CHIUSDETT
        NODETT
        CONRAPPFIN
    End Enum 'ChiusDett
#End Region

    ''' <summary>
    ''' Releases the semaphore from outside a printer call, passing True as the third argument where
    ''' every other release passes False. Returns False, doing nothing, before bInitPrinter has
    ''' built the config and the lock.
    ''' </summary>
    Public Function bUnlockRTUse() As Boolean
        If IsNothing(m_objConfig) Then Return False
        If IsNothing(objLock) Then Return False

        'sblocco semaforo rtuse
        objLock.LockRtPrinter(False, True, True)
        Return True
    End Function

End Class 'clsRtPrinter 
