' Serialises lock and unlock requests for a printer, identified by IP, port and type, through an
' XML registry file that callers share. LockRtPrinter calls RtPrinterLockUnlock, which first takes
' an exclusive hold on a separate lock file through LockFile. It then loads the registry, adds or
' removes the matching RTPrinter element, saves the registry and releases the hold through
' UnlockFile. The HFile field carries the open file number from LockFile to UnlockFile, so the two
' calls must be paired on the same instance. When a request is refused or fails, a frmWait dialog
' can be shown, and its result becomes the answer.
Option Strict Off
Option Explicit On

<Microsoft.VisualBasic.ComClass("a0db8051-a8bf-4ffc-a3c5-1ceee944bd11", "11e6b1cf-02fd-4c35-8a69-c8d7ec5cc3bf", "ac6f63e4-d362-4bc3-a70c-4864d9c9d751")> _
Public Class clsLockRtPrinter

#Region "COM GUID"
    'These GUIDs provide the COM identity for this class 
    'and its COM interfaces. If you change them, existing 
    'clients will no longer be able to access the class.
    Public Const ClassId As String = "a0db8051-a8bf-4ffc-a3c5-1ceee944bd11"
    Public Const InterfaceId As String = "11e6b1cf-02fd-4c35-8a69-c8d7ec5cc3bf"
    Public Const EventsId As String = "ac6f63e4-d362-4bc3-a70c-4864d9c9d751" 
#End Region

    ''' <summary>
    ''' filePath is the XML registry; fileLock is a separate file that is kept open while the
    ''' registry is read and written.
    ''' </summary>
    Private filePath As String
    Private fileLock As String
    Private HFile As Integer

    Private WorkingPath As String
    Private Ip As String
    Private Port As String
    Private PrnType As Integer

    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Only this constructor sets the paths and the printer identity. After the parameterless one,
    ''' fileLock is Nothing, so LockFile fails and RtPrinterLockUnlock returns False.
    ''' </summary>
    Public Sub New(ByVal filePath As String, ByVal fileLock As String, ByVal WorkingPath As String, ByVal Ip As String, ByVal Port As String, PrnType As Integer)
        Me.filePath = filePath
        Me.fileLock = fileLock
        Me.WorkingPath = WorkingPath
        Me.Ip = Ip
        Me.Port = Port
        Me.PrnType = PrnType
    End Sub

    ''' <summary>
    ''' Returns True when the registry update succeeds on the first try. Otherwise, with bShowForm
    ''' set, frmWait receives this instance and the direction: an OK result gives True, while
    ''' Cancel, Abort or any other result leave False. With bShowForm False, a refusal returns False
    ''' at once.
    ''' </summary>
    Public Function LockRtPrinter(ByVal bLockUnlock As Boolean, Optional ByVal bShowForm As Boolean = True, Optional ByVal Force As Boolean = False)

        ' A Nothing result from a failed update or save converts to False here, so it is handled
        ' like a refusal.
        Dim bOk As Boolean = RtPrinterLockUnlock(bLockUnlock, WorkingPath, Ip, Port, PrnType, Force)
        If Not bOk Then
            If bShowForm Then
                Dim o As New frmWait(Me, bLockUnlock)
                Dim res As DialogResult = o.ShowDialog()
                Select Case res
                    Case DialogResult.OK
                        bOk = True
                    Case DialogResult.Cancel
                        bOk = False
                    Case DialogResult.Abort
                        bOk = False
                End Select

            End If
        End If
        Return bOk
    End Function

    ''' <summary>
    ''' Returns True when the change was written and False when the lock file could not be taken or
    ''' the printer is already registered. Returns Nothing when an exception occurs after the lock
    ''' is taken. PrnType arrives as a String, so it is compared with the attribute text: type 2
    ''' matches PrnType="2".
    ''' </summary>
    Private Function RtPrinterLockUnlock(ByVal bLock As Boolean, ByVal sWorkingPath As String, ByVal Ip As String, ByVal Port As String, ByVal PrnType As String, ByVal Force As Boolean)

        Dim xml As String = ""
        Dim xmlRtPrinters As New Xml.XmlDocument
        xmlRtPrinters.XmlResolver = Nothing
        Dim xeRtPrinter As Xml.XmlElement
        ' Starts at False, so a failed LockFile returns False without touching the registry.
        Dim blnResult As Nullable(Of Boolean) = False
        If LockFile() Then
            Try
                Try
                    ' A missing or unreadable registry leaves the document empty, and the code
                    ' below treats it as having no entries.
                    xmlRtPrinters.Load(filePath)
                Catch ex As Exception

                End Try
                blnResult = True
                If bLock Then

                    If xmlRtPrinters.ChildNodes.Count > 0 Then
                        ' An existing entry with the same IP, PORT and PrnType refuses the lock
                        ' and adds nothing. Example: with port 9100 and type 2 registered for an
                        ' IP, a request for that IP, 9100 and 2 returns False, while the same IP,
                        ' 9100 and 3 appends a second entry.
                        For Each one As Xml.XmlNode In xmlRtPrinters.SelectNodes("//node()[name() = 'RTPrinter']")
                            If one.Attributes("IP").InnerText.Equals(Ip) And one.Attributes("PORT").InnerText.Equals(Port) And one.Attributes("PrnType").InnerText.Equals(PrnType) Then
                                blnResult = False
                                Exit For
                            End If
                        Next
                        If blnResult Then
                            xeRtPrinter = xmlRtPrinters.CreateElement("RTPrinter")
                            xeRtPrinter.SetAttribute("WorkingPath", sWorkingPath)
                            xeRtPrinter.SetAttribute("IP", Ip)
                            xeRtPrinter.SetAttribute("PORT", Port)
                            xeRtPrinter.SetAttribute("PrnType", PrnType)
                            ' The new entry records the caller's working path as well as the three
                            ' identity values.
                            xmlRtPrinters.DocumentElement.AppendChild(xeRtPrinter)
                        End If
                    Else
                        ' With an empty document, a new registry is built whose RTPrinters root
                        ' holds just this printer, and the Save below writes it.
                        xml = "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""no"" ?>"
                        xml += "<RTPrinters>"
                        ' Values are escaped, so a quote, < or & in them stays text.
                        xml += "<RTPrinter WorkingPath = """ & Security.SecurityElement.Escape(sWorkingPath) & """ IP = """ & Security.SecurityElement.Escape(Ip) & """ PORT = """ & Security.SecurityElement.Escape(Port) & """ PrnType = """ & PrnType & """ /> "
                        xml += "</RTPrinters>"
                        xmlRtPrinters.LoadXml(xml)
                    End If
                Else
                    ' Unlocking reports True even when no matching entry exists.
                    If xmlRtPrinters.ChildNodes.Count > 0 Then

                        For Each one As Xml.XmlNode In xmlRtPrinters.SelectNodes("//node()[name() = 'RTPrinter']")
                            ' Without Force, only the first entry matching all three attributes is
                            ' removed; with Force, entries are removed whatever their attributes.
                            If Not Force Then
                                If one.Attributes("IP").InnerText.Equals(Ip) And one.Attributes("PORT").InnerText.Equals(Port) And one.Attributes("PrnType").InnerText.Equals(PrnType) Then
                                    xmlRtPrinters.DocumentElement.RemoveChild(one)
                                    Exit For
                                End If
                            Else
                                xmlRtPrinters.DocumentElement.RemoveChild(one)
                            End If
                        Next
                    End If
                End If
                Try
                    ' A failed save gives Nothing, as a failed update does.
                    xmlRtPrinters.Save(filePath)
                Catch ex As Exception
                    blnResult = Nothing
                End Try
            Catch ex As Exception
                ' An exception anywhere in the update releases the lock file and makes the result
                ' Nothing.
                UnlockFile()
                blnResult = Nothing
            End Try
            UnlockFile()
        End If
        Return blnResult

    End Function

    ''' <summary>
    ''' Opening with OpenShare.LockReadWrite denies other opens of the lock file. While one caller
    ''' holds it, another caller's FileOpen throws and this function returns False.
    ''' </summary>
    Private Function LockFile() As Boolean
        Try
            'Imposto la blocco in lettura, quindi modalità privata
            HFile = FreeFile()
            If Not IO.File.Exists(fileLock) Then
                ' The stream is closed straight away so that FileOpen can open the new, empty
                ' file.
                IO.File.Create(fileLock).Close()
            End If
            'Apro il solo per lettura ma con la modalità LockReadWrite, in modo che anche io posso leggere prima di acquisircirne reale possesso
            FileOpen(HFile, fileLock, OpenMode.Input, OpenAccess.Read, OpenShare.LockReadWrite)
            Return True
        Catch ex As Exception
            'Non deve succedere praticamente mai, nel caso ritorno falso e considero il mio XML comunque non disponibile 
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Closes the file number stored by LockFile, which lets the next caller take the lock.
    ''' </summary>
    Private Function UnlockFile() As Boolean
        Try
            FileClose(HFile)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
