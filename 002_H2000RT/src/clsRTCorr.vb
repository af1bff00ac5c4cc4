' Collects rows of ElencoCorrispettiviStru through bAddCorr into an in-memory list.
' sCreaFileCorrispettivi hands the whole list to ECRDriver's Corrispettivi.CreaFileCorrispettivi.
' Init must run first, because it supplies the output folder, tax identifiers, progressive values
' and log settings that both other methods read. When logging is enabled, each step writes a line
' to the log path.
Option Strict Off
Option Explicit On
Imports ECRDriver

<Microsoft.VisualBasic.ComClass("3ad86f9a-8e73-422e-927e-b7348362e96c", "2057e4bb-b940-4468-8d27-5e08529ac94e", "cdaca568-efaa-4c3e-941f-c7cb1a814701")> _
Public Class clsRTCorr

#Region "COM GUID"
    'These GUIDs provide the COM identity for this class 
    'and its COM interfaces. If you change them, existing 
    'clients will no longer be able to access the class.
    Public Const ClassId As String = "3ad86f9a-8e73-422e-927e-b7348362e96c"
    Public Const InterfaceId As String = "2057e4bb-b940-4468-8d27-5e08529ac94e"
    Public Const EventsId As String = "cdaca568-efaa-4c3e-941f-c7cb1a814701" 
#End Region

    Private m_sFolderPath As String
    Private m_sPiva As String
    Private m_sCodFisc As String
    Private m_sProgInvio As String
    Private m_sProgFile As String
    Private m_bLog As Boolean
    Private m_sLogPath As String
    ''' <summary>
    ''' Rows are only appended, never cleared, so a second sCreaFileCorrispettivi call on the same
    ''' instance also sends the rows from the first.
    ''' </summary>
    Private m_lstDettCorr As List(Of ElencoCorrispettiviStru) = New List(Of ElencoCorrispettiviStru)

    ''' <summary>
    ''' Until Init runs, m_bLog is False and the paths are Nothing, so nothing is logged.
    ''' </summary>
    Public Sub Init(ByVal sFolderPath As String, ByVal sPiva As String, ByVal sCodFisc As String, ByVal sProgInvio As String, ByVal sLogPath As String, Optional ByVal sProgFile As String = "", Optional ByVal bLog As Boolean = True)
        m_sFolderPath = sFolderPath
        m_sPiva = sPiva
        m_sCodFisc = sCodFisc
        m_sProgInvio = sProgInvio
        m_sProgFile = sProgFile
        m_bLog = bLog
        m_sLogPath = sLogPath
    End Sub


    ''' <summary>
    ''' Returns False without adding a row when Data does not parse as a date under the current
    ''' culture, or when any exception occurs. Otherwise the row is appended and the function
    ''' returns True.
    ''' </summary>
    Public Function bAddCorr(ByVal Numero As Int32, ByVal tipoRiga As Int32, ByVal Data As String, ByVal Imponibile As Double, ByVal Imposta As Double, ByVal Aliq As Double, ByVal sNatura As String) As Boolean

        Try

            Dim dt As DateTime

            Dim e As New ElencoCorrispettiviStru

            With e
                .Numero = Numero
                .TipoRiga = tipoRiga
                If Not DateTime.TryParse(Data, dt) Then
                    If m_bLog Then WriteLog(m_sLogPath, "Errore bAddCorr : formato data errato!")
                    Return False
                End If
                ' The date is stored as an OLE Automation serial number, a Double counting days,
                ' which is the form the row's Data field holds.
                .Data = dt.ToOADate
                .ImponibileImporto = Imponibile
                .Aliquota = Aliq
                .Imposta = Imposta
                .Natura = sNatura
            End With

            m_lstDettCorr.Add(e)

            If m_bLog Then WriteLog(m_sLogPath, "RIGA " & Numero & " - DATA " & dt.ToString("dd/MM/yyyy") & " - TIPO " & tipoRiga & " - IMPONIBILE " & Imponibile & " - IMPOSTA " & Imposta & " - ALIQ " & Aliq & " - NAT " & sNatura)
            Return True

        Catch ex As Exception

            If m_bLog Then WriteLog(m_sLogPath, "Errore bAddCorr : " & ex.Message & " - STACKTRACE : " & ex.StackTrace)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Returns "OK|" followed by the created file name when Esito is True, and "KO|" followed by
    ''' the driver's message otherwise. An exception gives "KO|" plus the exception message.
    ''' </summary>
    Public Function sCreaFileCorrispettivi(ByVal bTrasformaXml As Boolean, ByVal bAnteprima As Boolean) As String

        Dim sRet As String

        Try

            Dim oCorr As New Corrispettivi
            Dim oRet As ResultCorrispettiviStru

            oRet = oCorr.CreaFileCorrispettivi(m_sFolderPath, m_lstDettCorr.ToArray, m_sPiva, m_sCodFisc, m_sProgInvio, m_sProgFile, bTrasformaXml, bAnteprima)
            ' IIf evaluates both branches, so NomeFile and Messaggio are both read whatever Esito
            ' is.
            sRet = IIf(oRet.Esito, "OK", "KO") & "|" & IIf(oRet.Esito, oRet.NomeFile, oRet.Messaggio)
            If m_bLog Then WriteLog(m_sLogPath, "CREAZIONE FILECORR : " & sRet)
            Return sRet

        Catch ex As Exception
            If m_bLog Then WriteLog(m_sLogPath, "Errore bAddCorr : " & ex.Message & " - STACKTRACE : " & ex.StackTrace)
            sRet = "KO|" & ex.Message
            Return sRet
        End Try

    End Function

End Class
