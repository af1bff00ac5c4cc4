' Lets COM callers drive an external fiscal printer program by exchanging files with it and
' launching it hidden. Each public operation rewrites CustomRT.ini beside the configured
' executable and, where bill rows are given, writes them to CustomRT.txt as fixed-width lines. It
' then runs the executable with an operation switch, waits for it to exit, reads Stato.log from
' the configured working path, and turns its status into a pipe-separated "OK|..." or "KO|..."
' string or a Boolean. The file writes and the read retry up to ten times with 100 ms pauses. The
' config object given to the constructor supplies every path and connection value. A second COM
' class returns a fixed version string.
Option Explicit On

<ComClass(clsCustomGpDati.ClassId, clsCustomGpDati.InterfaceId, clsCustomGpDati.EventsId)>
Public Class clsCustomGpDati

    ''' <summary>
    ''' The ComClass attribute uses these three identifiers to register the class, its interface and
    ''' its events interface for COM, so changing any of them breaks the registration that existing
    ''' COM clients rely on.
    ''' </summary>
    Public Const ClassId As String = "08d4c6da-d2b1-47a2-8105-79b39d7b8d2d"
    Public Const InterfaceId As String = "d7d3b43f-e087-410a-9116-e8411f486eae"
    Public Const EventsId As String = "dba16ec2-e988-437e-9063-51f7a6b08dfb"

    ''' <summary>
    ''' Supplies the executable path, working path, IP address and port; every public method reads
    ''' it.
    ''' </summary>
    Private m_objConfig As clsRtPrinterConfig

    ''' <summary>
    ''' Leaves m_objConfig unset, so the config-taking constructor must be used before any public
    ''' method is called.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(objConfig As clsRtPrinterConfig)
        m_objConfig = objConfig
    End Sub

    ''' <summary>
    ''' Writes the ini and the bill file, runs the executable with no switch, and returns the "B"
    ''' parse of Stato.log; it returns an empty string if a file write gives up or the executable is
    ''' missing.
    ''' </summary>
    Public Function sStampaScontrino(lstContoDett As List(Of clsBillRow)) As String
        Dim sOut As String = ""
        Try
            If bWriteIniFIle(10) Then
                If bWriteContoFile(lstContoDett) Then
                    If IO.File.Exists(m_objConfig.GetPrinterGpDatiExePath) Then
                        ' Shell with Wait set to True blocks until the process exits, so Stato.log
                        ' is read only after the printer program has finished writing it.
                        Shell($"""{m_objConfig.GetPrinterGpDatiExePath}""", AppWinStyle.Hide, True)
                        sOut = sReadOut()
                        sOut = sFormatPrinterOut(sOut, "B")
                    Else
                        ' Only this method warns when the executable is missing; the other
                        ' operations just return their empty or False default.
                        ShowErrMsg("Attenzione CustomRT.exe mancante!")
                    End If
                End If
            End If
        Catch ex As Exception
            ' Exceptions are turned into a "KO|message" string, so callers never see a thrown
            ' error.
            sOut = sFormatPrinterOut(ex.Message, "", True)
        End Try
        Return sOut
    End Function

    ''' <summary>
    ''' Runs the executable with -S; the result is True only when Stato.log starts with "00",
    ''' because the "A" parse yields exactly "OK" just then.
    ''' </summary>
    Public Function bApriCassetto() As Boolean
        Dim bOut As Boolean
        Try
            If bWriteIniFIle(10) Then
                If IO.File.Exists(m_objConfig.GetPrinterGpDatiExePath) Then
                    Shell($"""{m_objConfig.GetPrinterGpDatiExePath}"" -S", AppWinStyle.Hide, True)
                    Dim sScontrino As String = sReadOut()
                    bOut = sFormatPrinterOut(sScontrino, "A") = "OK"
                End If
            End If
        Catch ex As Exception
            sFormatPrinterOut(ex.Message, "", True)
        End Try
        Return bOut
    End Function

    ''' <summary>
    ''' Same flow as bApriCassetto, with the -K switch.
    ''' </summary>
    Public Function bChiusuraCassa() As Boolean
        Dim bOut As Boolean
        Try
            If bWriteIniFIle(10) Then
                If IO.File.Exists(m_objConfig.GetPrinterGpDatiExePath) Then
                    Shell($"""{m_objConfig.GetPrinterGpDatiExePath}"" -K", AppWinStyle.Hide, True)
                    Dim sScontrino As String = sReadOut()
                    bOut = sFormatPrinterOut(sScontrino, "A") = "OK"
                End If
            End If
        Catch ex As Exception
            sFormatPrinterOut(ex.Message, "", True)
        End Try
        Return bOut
    End Function

    ''' <summary>
    ''' Same flow as bApriCassetto, with the -L switch.
    ''' </summary>
    Public Function bLetturaFiscale() As Boolean
        Dim bOut As Boolean
        Try
            If bWriteIniFIle(10) Then
                If IO.File.Exists(m_objConfig.GetPrinterGpDatiExePath) Then
                    Shell($"""{m_objConfig.GetPrinterGpDatiExePath}"" -L", AppWinStyle.Hide, True)
                    Dim sScontrino As String = sReadOut()
                    bOut = sFormatPrinterOut(sScontrino, "A") = "OK"
                End If
            End If
        Catch ex As Exception
            sFormatPrinterOut(ex.Message, "", True)
        End Try
        Return bOut
    End Function

    ''' <summary>
    ''' Runs the executable with -TC and returns the "G" parse, which needs at least 38 characters
    ''' in Stato.log or it becomes a "KO" string.
    ''' </summary>
    Public Function sStatoCassa() As String
        Dim sOut As String = ""
        Try
            If bWriteIniFIle(10) Then
                If IO.File.Exists(m_objConfig.GetPrinterGpDatiExePath) Then
                    Shell($"""{m_objConfig.GetPrinterGpDatiExePath}"" -TC", AppWinStyle.Hide, True)
                    sOut = sReadOut()
                    sOut = sFormatPrinterOut(sOut, "G")
                End If
            End If
        Catch ex As Exception
            sOut = sFormatPrinterOut(ex.Message, "", True)
        End Try
        Return sOut
    End Function

    ''' <summary>
    ''' Builds the argument text through bFormatAnnulloStorno with the matricola, so it carries the
    ''' "*" suffix, and passes it after -N:.
    ''' </summary>
    Public Function sAnullaScontrino(sScontrino As String, sChiusura As String, sDataScontrino As String, sMatricola As String, Optional lstContoDett As List(Of clsBillRow) = Nothing) As String
        Dim sOut As String = ""
        Dim Info As String = ""
        Dim bOk As Boolean = True
        Try
            If bFormatAnnulloStorno(Info, sScontrino, sChiusura, sDataScontrino, sMatricola) Then
                ' The bill file is rewritten only for a non-empty list; otherwise whatever
                ' CustomRT.txt is already in the directory stays in place.
                If Not IsNothing(lstContoDett) Then
                    If lstContoDett.Count > 0 Then
                        If Not bWriteContoFile(lstContoDett) Then
                            bOk = False
                        End If
                    End If
                End If
                If bOk Then
                    If bWriteIniFIle(10) Then
                        If IO.File.Exists(m_objConfig.GetPrinterGpDatiExePath) Then
                            ' Info holds only digits and the matricola text, with no spaces or
                            ' quotes around it, so it follows the switch directly.
                            Shell($"""{m_objConfig.GetPrinterGpDatiExePath}"" -N:" & Info, AppWinStyle.Hide, True)
                            sOut = sReadOut()
                            sOut = sFormatPrinterOut(sOut, "B")
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            sOut = sFormatPrinterOut(ex.Message, "", True)
        End Try
        Return sOut
    End Function

    ''' <summary>
    ''' Same flow as sAnullaScontrino, but with no matricola and the -O: switch.
    ''' </summary>
    Public Function sResoScontrino(sScontrino As String, sChiusura As String, sDataScontrino As String, Optional lstContoDett As List(Of clsBillRow) = Nothing) As String
        Dim sOut As String = ""
        Dim Info As String = ""
        Dim bOk As Boolean = True
        Try
            If bFormatAnnulloStorno(Info, sScontrino, sChiusura, sDataScontrino) Then
                If Not IsNothing(lstContoDett) Then
                    If lstContoDett.Count > 0 Then
                        If Not bWriteContoFile(lstContoDett) Then
                            bOk = False
                        End If
                    End If
                End If
                If bOk Then
                    If bWriteIniFIle(10) Then
                        If IO.File.Exists(m_objConfig.GetPrinterGpDatiExePath) Then
                            Shell($"""{m_objConfig.GetPrinterGpDatiExePath}"" -O:" & Info, AppWinStyle.Hide, True)
                            sOut = sReadOut()
                            sOut = sFormatPrinterOut(sOut, "B")
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            sOut = sFormatPrinterOut(ex.Message, "", True)
        End Try
        Return sOut
    End Function

#Region "Private Method"

    ''' <summary>
    ''' Regenerates the printer program's settings from m_objConfig on every call.
    ''' </summary>
    Private Function bWriteIniFIle(Optional iTry As Integer = 10) As Boolean
        Try
            Const SectionCfgDat As String = "CFGDATI"
            Dim sDirPrinter As String = IO.Path.GetDirectoryName(m_objConfig.GetPrinterGpDatiExePath)
            Dim sIniPath As String = sDirPrinter & "\" & "CustomRT.ini"
            ' Deleting first means no stale keys from an earlier configuration survive.
            If IO.File.Exists(sIniPath) Then
                IO.File.Delete(sIniPath)
            End If
            'ABILITO GESTIONE SEMAFORO PER CHIUSURA
            Try
                ' Errors while creating the semaphore file are ignored, so a failure here never
                ' stops the ini from being written.
                If Not (IO.File.Exists(sDirPrinter & "\" & "SEMAFORORTGPDATI.TXT")) Then
                    IO.File.Create(sDirPrinter & "\" & "SEMAFORORTGPDATI.TXT").Close()
                End If
            Catch ex As Exception
            End Try

            IniWrite(sIniPath, "CFGCONNECTION", "Type", "T")

            IniWrite(sIniPath, "CFGTCPIP", "IpAddress", m_objConfig.GetPrinterIp)
            IniWrite(sIniPath, "CFGTCPIP", "Port", m_objConfig.GetPrinterPort)

            'DIRECTORY
            IniWrite(sIniPath, SectionCfgDat, "DIRDATI", sDirPrinter)

            'timer dialogo
            IniWrite(sIniPath, "CFGTIMER", "TimerApertura", 5000)
            IniWrite(sIniPath, "CFGTIMER", "TimerRitrasmetti", 10000)
            IniWrite(sIniPath, "CFGTIMER", "TimerChiusura", 30000)
            IniWrite(sIniPath, "CFGTIMER", "TimerRisposta", 18000)

            'CFGDEVICE
            IniWrite(sIniPath, "CFGDEVICE", "RistampaTuttoFineCarta", "NO")
            IniWrite(sIniPath, "CFGDEVICE", "AbilitaVisore", "NO")
            IniWrite(sIniPath, "CFGDEVICE", "AllScreen", "SI")
            IniWrite(sIniPath, "CFGDEVICE", "CashDrawer", 0)

            'LOG
            IniWrite(sIniPath, "CFGLOG", "AbilitaLog", 1)
            IniWrite(sIniPath, "CFGLOG", "PathLog", sDirPrinter & "\" & "LOGGPDATI")
            IniWrite(sIniPath, "CFGLOG", "maxDayLog", 30)

            'CFGFATTURA
            IniWrite(sIniPath, "CFGFATTURA", "StampaIntestazione", "NO")
            IniWrite(sIniPath, "CFGFATTURA", "StampaCopiaFattura", "SI")

            'CFGCHECK
            IniWrite(sIniPath, "CFGCHECK", "AbilitaCheck", "SI")

            'SEMAFORO STAMPANTE
            IniWrite(sIniPath, "CFGSEMAFORO", "NomeFile", sDirPrinter & "\" & "SEMAFORORTGPDATI.TXT")
            IniWrite(sIniPath, "CFGSEMAFORO", "TimerChiusura", 1000)

            Return True
        Catch ex As Exception
            ' With the default of 10 there are at most ten attempts: the attempt made with iTry at
            ' 1 decrements it to 0 and returns False, after nine 100 ms pauses.
            iTry -= 1
            If iTry > 0 Then
                Threading.Thread.Sleep(100)
                Return bWriteIniFIle(iTry)
            Else
                Return False
            End If
        End Try
    End Function

    ''' <summary>
    ''' Recreates CustomRT.txt with one formatted line per bill row and retries up to iTry times on
    ''' any error.
    ''' </summary>
    Private Function bWriteContoFile(lstContoDett As List(Of clsBillRow), Optional iTry As Integer = 10) As Boolean
        Dim stWriter As IO.StreamWriter
        Try
            Dim sDirPrinter As String = IO.Path.GetDirectoryName(m_objConfig.GetPrinterGpDatiExePath)
            Dim sFilePath As String = sDirPrinter & "\" & "CustomRT.txt"

            If IO.File.Exists(sFilePath) Then
                IO.File.Delete(sFilePath)
            End If
            Try
                stWriter = New IO.StreamWriter(sFilePath)
                For i = 0 To lstContoDett.Count - 1
                    ' Rows with an empty GpDatiRowType are left out of the file.
                    If lstContoDett(i).GetGpDatiRowType.Length > 0 Then
                        stWriter.WriteLine(sFormatLine(lstContoDett(i)))
                    End If

                Next
                stWriter.Close()
            Catch ex As Exception
                ' The writer is closed before retrying so the recursive call can delete and reopen
                ' the same file.
                If Not IsNothing(stWriter) Then stWriter.Close()
                iTry -= 1
                If iTry > 0 Then
                    Threading.Thread.Sleep(100)
                    Return bWriteContoFile(lstContoDett, iTry)
                Else
                    Return False
                End If
            End Try

            Return True
        Catch ex As Exception
            ' Catches failures of the directory lookup or delete, with the same countdown as the
            ' inner handler.
            iTry -= 1
            If iTry > 0 Then
                Threading.Thread.Sleep(100)
                Return bWriteContoFile(lstContoDett, iTry)
            Else
                Return False
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds one fixed-width row: type, description padded right to 30, price in hundredths padded
    ''' left to 8, quantity as 6 digits, "000", department as 3 digits, two spaces. For example,
    ''' price 12.50 gives "12.50", then 1250, then "    1250"; quantity 2 gives "000002"; department
    ''' 1 gives "001".
    ''' </summary>
    Private Function sFormatLine(objRow As clsBillRow) As String
        Dim builder As New System.Text.StringBuilder
        Try
            builder.Append(objRow.GetGpDatiRowType)
            builder.Append(sFormatString(objRow.GetObjEcr.Descrizione, 30, True))
            Dim dPrice As Double
            ' Rounds to two decimals through text before scaling; ToString and TryParse both use
            ' the current culture, so the decimal separator matches.
            Double.TryParse(objRow.GetObjEcr.Prezzo.ToString("#.00"), dPrice)
            dPrice *= 100
            builder.Append(sFormatString(dPrice.ToString, 8))
            builder.Append(sFormatString(objRow.GetObjEcr.Quantita.ToString("000000"), 6))
            builder.Append(sFormatString("000", 3))
            builder.Append(sFormatString(objRow.GetObjEcr.RepartoCassa.ToString("000"), 3))
            builder.Append(sFormatString("", 2))
            Return builder.ToString
        Catch ex As Exception
            ' On any error the row becomes an empty string, which bWriteContoFile still writes as
            ' a blank line.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Cuts the input to iTotChar characters or pads it to that width: "ABCDEFGHIJ" at 8 gives
    ''' "ABCDEFGH", and "42" at 8 gives "      42". A Nothing input makes PadLeft or PadRight throw,
    ''' and the empty handler then returns "".
    ''' </summary>
    Private Function sFormatString(sInput As String, iTotChar As Integer, Optional bPadRight As Boolean = False) As String
        Dim sOut As String = ""
        Try
            If Len(sInput) > iTotChar Then
                sOut = sInput.Substring(0, iTotChar)
            Else
                If bPadRight Then
                    sOut = sInput.PadRight(iTotChar)
                Else
                    sOut = sInput.PadLeft(iTotChar)
                End If
            End If
        Catch ex As Exception
        End Try
        Return sOut
    End Function

    ''' <summary>
    ''' Reads all of Stato.log from the working path, retrying on a failed open or read.
    ''' </summary>
    Private Function sReadOut(Optional iTry As Integer = 10) As String
        Dim sContent As String = ""
        Dim stReader As IO.StreamReader
        Try
            stReader = New IO.StreamReader(m_objConfig.GetPrinterWorkingPath & "\" & "Stato.log")
            sContent = stReader.ReadToEnd
            stReader.Close()
        Catch ex As Exception
            If Not IsNothing(stReader) Then stReader.Close()
            ' A retry happens only when nothing was read before the failure.
            If Not (Len(sContent) > 0) Then
                iTry -= 1
                If iTry > 0 Then
                    Threading.Thread.Sleep(100)
                    sContent = sReadOut(iTry)
                Else
                    ' The "--" prefix fails the "00" check in sFormatPrinterOut, so the message
                    ' comes out as "KO|" plus the message without its final character.
                    sContent = "--" & ex.Message
                End If
            End If
        End Try
        Return sContent
    End Function

    ''' <summary>
    ''' Produces chiusura and scontrino as four digits each, then the date as ddMMyy, then
    ''' optionally "*", the matricola length and the matricola. For example, "12", "345" and
    ''' matricola "ABC123" give "0012", then "0345", then the six date digits, then "*6ABC123".
    ''' </summary>
    Private Function bFormatAnnulloStorno(ByRef sOut As String, sScontrino As String, sChiusura As String, sDataScontrino As String, Optional sMatricola As String = Nothing) As Boolean
        Dim builder As New System.Text.StringBuilder
        Dim dDate As Date
        Dim iTemp As Integer
        ' Inputs longer than four characters or not parsable as integers are rejected with a
        ' message and a False result, leaving sOut untouched.
        If sChiusura.Length > 4 Or Not Integer.TryParse(sChiusura, iTemp) Then
            ShowErrMsg("Attenzione numerazione chiusura non valida!")
            Return False
        Else
            builder.Append(Format(iTemp, "0000"))
        End If

        If sScontrino.Length > 4 Or Not Integer.TryParse(sScontrino, iTemp) Then
            ShowErrMsg("Attenzione numerazione scontrino non valido!")
            Return False
        Else
            builder.Append(Format(iTemp, "0000"))
        End If

        ' Date.TryParse follows the current culture, so the accepted day and month order depends
        ' on the machine settings.
        If Not Date.TryParse(sDataScontrino, dDate) Then
            ShowErrMsg("Attenzione data scontrino non valida!")
            Return False
        Else
            builder.Append(dDate.ToString("ddMMyy"))
        End If

        ' Nothing omits the suffix entirely, while an empty string still adds "*0".
        If Not IsNothing(sMatricola) Then
            builder.Append("*")
            builder.Append(sMatricola.Length)
            builder.Append(sMatricola)
        End If

        sOut = builder.ToString
        Return True
    End Function

    ''' <summary>
    ''' Turns printer status text into "OK|..." or "KO|..." joined with "|". A missing field throws
    ''' inside Substring and is reported as "KO" with the exception message and the raw input.
    ''' </summary>
    Private Function sFormatPrinterOut(sInput As String, sCode As String, Optional bForceErr As Boolean = False) As String
        Dim iInt As Integer
        Dim lst As New List(Of String)
        Try
            If Not bForceErr Then
                ' An input shorter than two characters throws here and ends in the catch as "KO".
                If sInput.Substring(0, 2) = "00" Then
                    Select Case sCode
                        Case "A"
                            lst.Add("OK")
                        Case "B"
                            lst.Add("OK")
                            ' Layout "B": positions 2-5 hold the chiusura number, 6-9 the
                            ' scontrino number, 10-13 the year, 14-15 the month and 16-17 the day.
                            ' Input "0000120345" followed by the date yields
                            ' "OK|345|12|dd/mm/yyyy".
                            Integer.TryParse(sInput.Substring(6, 4), iInt)
                            lst.Add((iInt))
                            Integer.TryParse(sInput.Substring(2, 4), iInt)
                            lst.Add((iInt)) 'numchiusura
                            lst.Add(sInput.Substring(16, 2) & "/" & sInput.Substring(14, 2) & "/" & sInput.Substring(10, 4)) 'data chiusura
                            ' Any text after position 18 is appended without its final character;
                            ' an input of exactly 19 characters adds an empty field.
                            If sInput.Length > 18 Then lst.Add(sInput.Substring(18, sInput.Length - 1 - 18))
                        Case "C", "D"
                            lst.Add("OK")
                            lst.Add(sInput.Substring(2, sInput.Length - 1 - 2))
                        Case "G"
                            lst.Add("OK")

                            ' Layout "G" takes fixed-width fields at offsets 2, 3, 14 and 24 to
                            ' 37, so the input needs at least 38 characters.
                            lst.Add(sInput.Substring(2, 1))
                            lst.Add(sInput.Substring(3, 11))
                            lst.Add(sInput.Substring(14, 10))
                            lst.Add(sInput.Substring(24, 1))
                            lst.Add(sInput.Substring(25, 1))
                            lst.Add(sInput.Substring(26, 1))
                            lst.Add(sInput.Substring(27, 1))
                            lst.Add(sInput.Substring(28, 6))
                            lst.Add(sInput.Substring(34, 1))
                            lst.Add(sInput.Substring(35, 1))
                            lst.Add(sInput.Substring(36, 1))
                            lst.Add(sInput.Substring(37, 1))

                    End Select
                Else
                    ' The error text starts at position 2 and leaves out the last character of the
                    ' input.
                    lst.Add("KO")
                    If sInput.Length > 2 Then
                        lst.Add(sInput.Substring(2, sInput.Length - 1 - 2))
                    Else
                        lst.Add("Attenzione errore cassa RT!")
                    End If
                End If
            Else
                lst.Add("KO")
                lst.Add(sInput)
            End If
        Catch ex As Exception
            lst.Add("KO")
            lst.Add(ex.Message & " " & sInput)
        End Try
        Return String.Join("|", lst)
    End Function

    ''' <summary>
    ''' Starts sExe directly without the shell, with no window and redirected standard input, and
    ''' blocks until the process exits.
    ''' </summary>
    Private Sub GpDatiShellExe(sExe As String, sCommands As String)
        Dim process As New Process
        process.StartInfo = New ProcessStartInfo(sExe)
        If sCommands.Length > 0 Then
            process.StartInfo.Arguments = sCommands
        End If
        process.StartInfo.RedirectStandardInput = True
        process.StartInfo.RedirectStandardOutput = False
        process.StartInfo.UseShellExecute = False
        process.StartInfo.CreateNoWindow = True
        process.Start()
        process.WaitForExit()
    End Sub
#End Region

End Class

''' <summary>
''' Exposes a version query to COM clients.
''' </summary>
<ComClass(clsGen.ClassId, clsGen.InterfaceId, clsGen.EventsId)>
Public Class clsGen

    Public Const ClassId As String = "8191d113-bd66-495b-86fb-2ed76bb65130"
    Public Const InterfaceId As String = "0f8d73f9-dbf3-46fd-9fa4-b6aed3bb7d6b"
    Public Const EventsId As String = "29cb4105-1d27-4d9a-a58e-28af828c6f4d"

    Public Sub New()
    End Sub

    Public Function sVersione() As String
        ' The version text is fixed in code rather than read from the assembly.
        Return "9.9.1"
    End Function

End Class
