' Holds the settings of one printer connection for other code to read through read-only
' properties: printer type, network address, serial settings, paths and driver tuning values. One
' constructor takes the network and serial values directly. Another copies them from an ECRDriver
' ECRStructure and adds logging, ping, legacy and timing settings. Fields a constructor does not
' set keep their initial values, -1 for the numeric type and tuning fields. ToString renders the
' settings plus the library version as one line, and two properties fall back to the working path
' when their own path is empty.
Option Strict Off
Option Explicit On
Imports System.Text

<Microsoft.VisualBasic.ComClass("91a669ca-a949-44ac-81d0-256d2b935b3b", "ebec6354-f88e-47f7-9e86-85d089b7555f", "ea1255c4-654e-4352-a035-c4deb6c92233")> _
Public Class clsRtPrinterConfig

#Region "COM GUID"
    'These GUIDs provide the COM identity for this class 
    'and its COM interfaces. If you change them, existing 
    'clients will no longer be able to access the class.
    Public Const ClassId As String = "91a669ca-a949-44ac-81d0-256d2b935b3b"
    Public Const InterfaceId As String = "ebec6354-f88e-47f7-9e86-85d089b7555f"
    Public Const EventsId As String = "ea1255c4-654e-4352-a035-c4deb6c92233" 
#End Region

    ''' <summary>
    ''' -1 marks a type that was not given; both constructors with parameters replace it.
    ''' </summary>
    Private m_rtPrinterType As Integer = -1

    ''' <summary>
    ''' Set only by the ECRStructure constructor; otherwise both values stay at -1.
    ''' </summary>
    Private m_iRtEcrType As Integer = -1
    Private m_iRtEcrConnectionType As Integer = -1

    Private m_sRtEcrDriverPath As String
    Private m_sRtEcrTicketPath As String
    Private m_sRtIp As String
    Private m_sRtPort As String

    Private m_sWorkingPath As String
    Private m_sDbPath As String
    Private m_sExePath As String


    'nuovi campi per gruppo
    Private m_sSerialPort As String
    Private m_iBaudRate As Integer
    Private m_iParity As Integer
    Private m_iStopBits As Integer
    Private m_iHandShaking As Integer

    Private m_sPathLog As String
    Private m_bIgnoreAddZero As Boolean

    Private m_bUseLogEcrDriver As Boolean
    Private m_sLogEcrDriverPath As String
    Private m_UsePing As Boolean

    Private m_bLegacy As Boolean = False
    ''' <summary>
    ''' These values stay at their initial values unless the ECRStructure constructor supplies them.
    ''' ToString maps m_iBuffer values 0, 1 and 2 to labels.
    ''' </summary>
    Private m_iBuffer As Integer = -1
    Private m_iLenDesc As Integer = -1
    Private m_iWaitFCms As Integer = -1

    Private m_bApriCassetto As Boolean = True

    ''' <summary>
    ''' Timeout in milliseconds; only the ECRStructure constructor replaces the 2000 default.
    ''' </summary>
    Private m_iTimeOutms As Integer = 2000

    'costruttore vuoto
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Leaves the ECR type and connection at -1, the driver and ticket paths Nothing, ping and
    ''' driver logging off, and the timeout at 2000.
    ''' </summary>
    Public Sub New(ByVal Ip As String, ByVal Port As String, ByVal rtType As Integer, ByVal WorkingPath As String, ByVal DbPath As String, ByVal sGpDatiExePath As String, ByVal sSerialPort As String, ByVal iBaudRate As Integer, ByVal iParity As Integer, ByVal iStopBits As Integer, ByVal iHandShaking As Integer, ByVal sLogPath As String, ByVal bIgnoreZero As Boolean)
        m_sRtIp = Ip
        m_sRtPort = Port
        m_rtPrinterType = rtType

        m_sWorkingPath = WorkingPath
        m_sDbPath = DbPath
        m_sExePath = sGpDatiExePath

        m_sSerialPort = sSerialPort
        m_iBaudRate = iBaudRate
        m_iParity = iParity
        m_iStopBits = iStopBits
        m_iHandShaking = iHandShaking

        m_sPathLog = sLogPath
        m_bIgnoreAddZero = bIgnoreZero
    End Sub


    ''' <summary>
    ''' Registratore's fields are copied as they stand, and the serial settings come from the
    ''' structure rather than from separate arguments.
    ''' </summary>
    Public Sub New(ByVal rtType As Integer, ByVal Registratore As ECRDriver.ECRDriver.ECRStructure, ByVal WorkingPath As String, ByVal DbPath As String, ByVal sGpDatiExePath As String, ByVal sLogPath As String, ByVal bIgnoreZero As Boolean, ByVal bUsePing As Boolean, ByVal bUseEcrLog As Boolean, ByVal sEcrLogPath As String, ByVal bLegacy As Boolean, ByVal iBuffer As Integer, ByVal iLenDesc As Integer, ByVal iWaitFCms As Integer, ByVal iTimeOutms As Integer)

        m_rtPrinterType = rtType

        m_iRtEcrType = Registratore.Tipo
        m_iRtEcrConnectionType = Registratore.Connessione

        m_sRtEcrDriverPath = Registratore.DriverPath
        m_sRtEcrTicketPath = Registratore.TicketsPath

        m_sRtIp = Registratore.IPAddress
        m_sRtPort = Registratore.SocketPort

        m_sWorkingPath = WorkingPath
        m_sDbPath = DbPath
        m_sExePath = sGpDatiExePath

        m_sSerialPort = Registratore.PortaSeriale
        m_iBaudRate = Registratore.BaudaRate
        m_iParity = Registratore.Parity
        m_iStopBits = Registratore.StopBits
        m_iHandShaking = Registratore.HadShaking

        m_sPathLog = sLogPath
        m_bIgnoreAddZero = bIgnoreZero
        m_UsePing = bUsePing

        m_bUseLogEcrDriver = bUseEcrLog
        m_sLogEcrDriverPath = sEcrLogPath

        m_bLegacy = bLegacy
        m_iBuffer = iBuffer
        m_iLenDesc = iLenDesc
        m_iWaitFCms = iWaitFCms

        m_iTimeOutms = iTimeOutms 

    End Sub

    ''' <summary>
    ''' Each label is fixed text followed by the raw value, so a Nothing string field leaves its
    ''' label with nothing after it.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim cgen As New clsGen
        Dim sb As New StringBuilder
        sb.Append("RTTYPE: ")
        sb.Append(m_rtPrinterType)
        sb.Append(" - RTECRTYPE: ")
        sb.Append(m_iRtEcrType)
        sb.Append(" - RTECRCONNECTIONTYPE: ")
        sb.Append(m_iRtEcrConnectionType)
        sb.Append(" - RTDRIVERPATH: ")
        sb.Append(m_sRtEcrDriverPath)
        sb.Append(" - RTTICKETPATH: ")
        sb.Append(m_sRtEcrTicketPath)

        sb.Append(" - RTIP: ")
        sb.Append(m_sRtIp)
        sb.Append(" - RTPORT: ")
        sb.Append(m_sRtPort)
        sb.Append(" - RTWORKINGPATH: ")
        sb.Append(m_sWorkingPath)
        sb.Append(" - RTDBPATH: ")
        sb.Append(m_sDbPath)
        sb.Append(" - RTEXEPATH: ")
        sb.Append(m_sExePath)
        sb.Append(" - RTSERTIALPORT: ")
        sb.Append(m_sSerialPort)
        sb.Append(" - RTIBAUDRATE: ")
        sb.Append(m_iBaudRate)
        sb.Append(" - RTPARITY: ")
        sb.Append(m_iParity)
        sb.Append(" - RTSTOPBITS: ")
        sb.Append(m_iStopBits)
        sb.Append(" - RTHANDSHAKING: ")
        sb.Append(m_iHandShaking)

        sb.Append(" - RTCUSTOMLEGACY:")
        sb.Append(m_bLegacy)
        sb.Append(" - RTCUSTOMBUFFER:")
        ' Only 0, 1 and 2 get a word; any other buffer value, such as the initial -1, leaves the
        ' label empty.
        Select Case m_iBuffer
            Case 0
                sb.Append("NOMODIF")
            Case 1
                sb.Append("ATTIVAZIONE")
            Case 2
                sb.Append("DISATTIVAZIONE")
        End Select

        sb.Append(" - RTCUSTOMWAITFCMS:")
        sb.Append(m_iWaitFCms)

        sb.Append(" - RTTOUTMS:")
        sb.Append(m_iTimeOutms)

        sb.Append(" - RTCUSTOMLENDESC:")
        sb.Append(m_iLenDesc)

        sb.Append(" - IGNOREZERO: ")
        sb.Append(m_bIgnoreAddZero)

        sb.Append(" - USEPING: ")
        sb.Append(m_UsePing)

        sb.Append(" - ECRLOG: ")
        sb.Append(m_bUseLogEcrDriver)

        sb.Append(" - ECRLOGPATH: ")
        sb.Append(m_sLogEcrDriverPath)

        sb.Append(" - VER: ")
        ' The version text comes from a new clsGen on each call.
        sb.Append(cgen.sVersione)

        Return sb.ToString
    End Function

    Public ReadOnly Property GetPrinterType() As Integer
        Get
            Return m_rtPrinterType
        End Get
    End Property

    Public ReadOnly Property GetPrinterEcrType() As Integer
        Get
            Return m_iRtEcrType
        End Get
    End Property

    Public ReadOnly Property GetPrinterEcrConnection() As Integer
        Get
            Return m_iRtEcrConnectionType
        End Get
    End Property


    Public ReadOnly Property GetPrinterIp() As String
        Get
            Return m_sRtIp
        End Get
    End Property

    Public ReadOnly Property GetPrinterPort() As String
        Get
            Return m_sRtPort
        End Get
    End Property

    Public ReadOnly Property GetPrinterWorkingPath() As String
        Get
            Return m_sWorkingPath
        End Get
    End Property

    Public ReadOnly Property GetPrinterLogPath() As String
        Get
            ' A Nothing or empty path (as after the parameterless constructor) falls back to the
            ' working path.
            If Len(m_sPathLog) > 0 Then
                Return m_sPathLog
            Else
                Return m_sWorkingPath
            End If
        End Get
    End Property


    Public ReadOnly Property GetPrinterDbPath() As String
        Get
            Return m_sDbPath
        End Get
    End Property

    ''' <summary>
    ''' Uses m_sExePath when it is non-empty, otherwise the working path plus "\CustomRT.exe". For
    ''' example, an empty path with working path C:\RT gives C:\RT\CustomRT.exe, and a Nothing
    ''' working path gives "\CustomRT.exe" alone.
    ''' </summary>
    Public ReadOnly Property GetPrinterGpDatiExePath() As String
        Get
            Dim sGpExePath As String = ""
            If Not IsNothing(m_sExePath) Then
                If m_sExePath.Length > 0 Then
                    sGpExePath = m_sExePath
                End If
            End If
            If sGpExePath.Length <= 0 Then
                sGpExePath = m_sWorkingPath & "\CustomRT.exe"
            End If
            Return sGpExePath
        End Get
    End Property

    ''' <summary>
    ''' The Boolean field is returned as a String under Option Strict Off, so callers receive "True"
    ''' or "False".
    ''' </summary>
    Public ReadOnly Property GetIgnoreZero() As String
        Get
            Return m_bIgnoreAddZero
        End Get
    End Property

End Class
