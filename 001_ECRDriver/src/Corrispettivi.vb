' Converts an array of COM-marshalled receipt rows into an XML summary document and, optionally,
' an HTML preview. CreaFileCorrispettivi first validates the progressive codes. It then builds a
' DatiFattura object graph in which consecutive rows sharing a date and number become one body,
' with one summary entry per row. It hands the graph to _WriteFileDTE, which serializes it and
' rewrites the root element into a prefixed namespace. Outcome and error text come back in a
' ResultCorrispettiviStru rather than as exceptions. When requested, the written XML is turned
' into HTML with an XSL stylesheet and opened.
Imports System.Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml

''' <summary>
''' ElencoCorrispettiviStru
''' </summary>
Public Class ElencoCorrispettiviStru
    ''' <summary>
    ''' Selects how a row is summarised: values matching TipoRigaCorrispettivi.Standard or
    ''' Ventilazione add a summary entry, and any other value adds nothing, though it can still
    ''' start a new body.
    ''' </summary>
    <MarshalAs(UnmanagedType.I4)> _
    Public TipoRiga As Integer
    ''' <summary>
    ''' OLE Automation date stored as a double; it is read back with Date.FromOADate, and the row
    ''' counts only if it falls after a fixed cutoff date.
    ''' </summary>
    <MarshalAs(UnmanagedType.R8)> _
    Public Data As Double
    ''' <summary>
    ''' Together with Data, this decides which consecutive rows are grouped into one body.
    ''' </summary>
    <MarshalAs(UnmanagedType.BStr)> _
    Public Numero As String
    <MarshalAs(UnmanagedType.R8)> _
    Public ImponibileImporto As Double
    <MarshalAs(UnmanagedType.R8)> _
    Public Imposta As Double
    ''' <summary>
    ''' A rate below 0.005 is treated as zero, which makes Natura mandatory for Standard rows.
    ''' </summary>
    <MarshalAs(UnmanagedType.R8)> _
    Public Aliquota As Double
    <MarshalAs(UnmanagedType.BStr)> _
    Public Natura As String
End Class

Public Class Corrispettivi
    ''' <summary>
    ''' CreaFileCorrispettivi - Genera il file XML dei Fatture corrispettivi
    ''' </summary>
    ''' <param name="Percorso">Percorso destinazione</param>
    ''' <param name="Elenco">Elenco delle Operazione</param>
    ''' <param name="PartitaIVA">Partita IVA dell'emittente</param>
    ''' <param name="CodiceFiscale">Codice Fiscale dell'emittente</param>
    ''' <param name="ProgressivoInvio">Progressivo univoco</param>
    ''' <param name="ProgressivoFile">Progressivo da aggiungere al nome del file. Se non specificato assume il valore di ProgressivoInvio</param>
    ''' <returns>Esito, messaggio e nome del file XML generato</returns>
    Public Function CreaFileCorrispettivi(Percorso As String, ByRef Elenco() As ElencoCorrispettiviStru, PartitaIVA As String, CodiceFiscale As String, ProgressivoInvio As String, Optional ProgressivoFile As String = "", Optional ByVal TransformXML As Boolean = False, Optional ShellAnteprima As Boolean = False) As ResultCorrispettiviStru
        ' Result starts as a failure with an empty message and file name, and every early return
        ' hands back this state with only Messaggio filled.
        Dim Result As ResultCorrispettiviStru = Nothing
        Result = New ResultCorrispettiviStru
        Result.Esito = False
        Result.Messaggio = ""
        Result.NomeFile = ""
        ProgressivoInvio = Trim(ProgressivoInvio)
        ProgressivoFile = Trim(ProgressivoFile)
        ' LungPro is the allowed length of ProgressivoInvio: 10 when a separate file progressive
        ' is given, but only 5 when ProgressivoInvio must also serve as the file progressive. For
        ' example, ProgressivoInvio "1234567" passes with ProgressivoFile "A1" but fails when
        ' ProgressivoFile is blank.
        Dim LungPro As Short = 10
        If ProgressivoFile = "" Then
            ProgressivoFile = ProgressivoInvio
            LungPro = 5
        Else
            If Len(ProgressivoFile) > 5 Then
                Result.Messaggio = "Progressivo File NON Valido, Max 5 Caratteri: 0-9;A-Z"
                Return Result
            End If
        End If
        If ProgressivoInvio = "" OrElse Len(ProgressivoInvio) > LungPro Then
            Result.Messaggio = "Progressivo Invio NON Valido, Max " & LungPro & " Caratteri: 0-9;A-Z"
            Return Result
        End If

        ' The seller is identified by country IT and the given VAT number, with the tax code
        ' upper-cased and set only when non-blank, while the buyer always carries the fixed
        ' placeholder identifiers below.
        Dim DG = New DatiFattura()
        DG.DatiFatturaHeader = New DatiFatturaHeader()
        DG.DatiFatturaHeader.ProgressivoInvio = ProgressivoInvio

        DG.DTE = New DTE()
        DG.DTE.CedentePrestatoreDTE = New CedentePrestatoreDTE()
        DG.DTE.CedentePrestatoreDTE.IdentificativiFiscali = New IdentificativiFiscali()
        DG.DTE.CedentePrestatoreDTE.IdentificativiFiscali.IdFiscaleIVA = New IdFiscaleIVA()
        DG.DTE.CedentePrestatoreDTE.IdentificativiFiscali.IdFiscaleIVA.IdPaese = "IT"
        DG.DTE.CedentePrestatoreDTE.IdentificativiFiscali.IdFiscaleIVA.IdCodice = PartitaIVA
        If Trim(CodiceFiscale) <> "" Then DG.DTE.CedentePrestatoreDTE.IdentificativiFiscali.CodiceFiscale = UCase(CodiceFiscale)
        DG.DTE.CessionarioCommittenteDTE = New CessionarioCommittenteDTE()
        DG.DTE.CessionarioCommittenteDTE.IdentificativiFiscali = New IdentificativiFiscali()
        DG.DTE.CessionarioCommittenteDTE.IdentificativiFiscali.IdFiscaleIVA = New IdFiscaleIVA()
        DG.DTE.CessionarioCommittenteDTE.IdentificativiFiscali.IdFiscaleIVA.IdPaese = "XX"
        DG.DTE.CessionarioCommittenteDTE.IdentificativiFiscali.IdFiscaleIVA.IdCodice = "COR10"
        DG.DTE.CessionarioCommittenteDTE.DatiFatturaBodyDTE = New List(Of DatiFatturaBodyDTE)()

        ' Loop state: ImponibileImporto flags whether the current body has received at least one
        ' summary entry, and DataTmp/NumeroTmp hold the key of the body being filled, so a body is
        ' flushed only when the key changes or the loop ends.
        Dim ImponibileImporto As Boolean = False
        Dim NumFat As Short = 0
        Dim DataTmp As Date = Date.FromOADate(0)
        Dim NumeroTmp As String = ""
        Dim BodyFat As DatiFatturaBodyDTE = Nothing

        For Each Riga In Elenco
            ' Skips null rows, rows dated on or before the fixed cutoff, and rows whose taxable
            ' amount is within 0.005 of zero, e.g. 0.004 or -0.003.
            If Not IsNothing(Riga) AndAlso Riga.Data > CDate("01/01/2019").ToOADate AndAlso Math.Abs(Riga.ImponibileImporto) > 0.005 Then
                ' Grouping looks only at the previous accepted row, so keys arriving as A, A, B, A
                ' produce three bodies, not two.
                If DataTmp <> Date.FromOADate(Riga.Data) OrElse NumeroTmp <> Riga.Numero Then
                    ' The previous body is kept only if at least one of its rows was of a
                    ' recognized type; otherwise it is dropped when replaced.
                    If Not IsNothing(BodyFat) AndAlso ImponibileImporto Then
                        DG.DTE.CessionarioCommittenteDTE.DatiFatturaBodyDTE.Add(BodyFat)
                        NumFat = NumFat + 1
                    End If
                    ImponibileImporto = False
                    BodyFat = New DatiFatturaBodyDTE()
                    With BodyFat
                        .DatiGenerali = New DatiGenerali()
                        .DatiGenerali.TipoDocumento = "TD12"
                        .DatiGenerali.Data = Format(Date.FromOADate(Riga.Data), "yyyy-MM-dd")
                        .DatiGenerali.Numero = Riga.Numero

                        .DatiRiepilogo = New List(Of DatiRiepilogo)()
                    End With
                    DataTmp = Date.FromOADate(Riga.Data)
                    NumeroTmp = Riga.Numero
                End If
                Dim Riep = New DatiRiepilogo()
                Select Case Riga.TipoRiga
                    Case TipoRigaCorrispettivi.Standard
                        With Riep
                            ' Amounts get two decimals and any comma becomes a dot, so under a
                            ' decimal-comma culture 12.5 turns into "12,50" and then "12.50".
                            .ImponibileImporto = Replace(Format(Riga.ImponibileImporto, "0.00"), ",", ".")
                            .DatiIVA = New DatiIVA()
                            .DatiIVA.Aliquota = Replace(Format(Riga.Aliquota, "0.00"), ",", ".")
                            .DatiIVA.Imposta = Replace(Format(Riga.Imposta, "0.00"), ",", ".")
                            ' A zero rate needs a Natura code: a blank code or N7 aborts the whole
                            ' call before anything is written. Natura is trimmed on the caller's
                            ' array element itself.
                            If Riga.Aliquota < 0.005 Then
                                Riga.Natura = Trim(Riga.Natura)
                                If Riga.Natura = "N7" Then
                                    Result.Messaggio = "Natura N7 non ammessa"
                                    Return Result
                                ElseIf Riga.Natura = "" Then
                                    Result.Messaggio = "Natura NON Indicata"
                                    Return Result
                                Else
                                    .Natura = Riga.Natura
                                End If
                            End If
                        End With
                        BodyFat.DatiRiepilogo.Add(Riep)
                        ImponibileImporto = True
                    ' These rows ignore their own rate and tax, always writing zeros and Natura
                    ' N7, a code the Standard branch rejects.
                    Case TipoRigaCorrispettivi.Ventilazione
                        With Riep
                            .ImponibileImporto = Replace(Format(Riga.ImponibileImporto, "0.00"), ",", ".")
                            .DatiIVA = New DatiIVA()
                            .DatiIVA.Aliquota = Replace(Format(0, "0.00"), ",", ".")
                            .DatiIVA.Imposta = Replace(Format(0, "0.00"), ",", ".")
                            .Natura = "N7"
                        End With
                        BodyFat.DatiRiepilogo.Add(Riep)
                        ImponibileImporto = True
                End Select
            End If
        Next
        ' Flushes the last body, which the loop adds only when a later row changes the key.
        If Not IsNothing(BodyFat) AndAlso ImponibileImporto Then
            DG.DTE.CessionarioCommittenteDTE.DatiFatturaBodyDTE.Add(BodyFat)
            NumFat = NumFat + 1
        End If

        ' NumFat counts only bodies actually added, so input whose rows were all filtered out or
        ' of unrecognized type ends with "Nessun Dato Valido".
        If NumFat > 0 Then
            'Controllo che il percorso sia corretto e creo la cartella se non esiste
            Percorso = Trim(Percorso)
            If Percorso <> "" Then
                ' A trailing backslash lets the file name be concatenated; an empty path stays
                ' empty, so the file lands in the current directory.
                If Right(Percorso, 1) <> "\" Then Percorso = Percorso & "\"
            End If
            ' For example, PartitaIVA "P" and ProgressivoFile "A1" give "ITP_DF_A1.xml".
            Dim NomeFile = "IT" & PartitaIVA & "_DF_" & ProgressivoFile & ".xml"
            ' Directory creation errors are ignored; a path that cannot be written shows up as the
            ' save failure message below.
            Try
                System.IO.Directory.CreateDirectory(Percorso)
            Catch ex As Exception
            End Try
            If _WriteFileDTE(Percorso & NomeFile, DG) Then
                Result.NomeFile = (Percorso & NomeFile)
                If TransformXML Then
                    Try
                        System.IO.Directory.CreateDirectory(Percorso & "HTML")
                    Catch ex As Exception
                    End Try
                    Try
                        System.IO.File.Delete(Percorso & "HTML\" & Replace(NomeFile, ".xml", ".html"))
                    Catch ex As Exception
                    End Try
                    ' The stylesheet is looked up in the current working directory and, when
                    ' absent, extracted there from the embedded resource; if that fails too, the
                    ' HTML step is skipped and the call still succeeds.
                    If Not File.Exists("datifattura_corr_vDAT20.xsl") Then
                        Try
                            Dim sStyle As String = My.Resources.RisorseDLL.ResourceManager.GetObject("datifattura_corr_vDAT20")
                            File.WriteAllText("datifattura_corr_vDAT20.xsl", sStyle)
                        Catch ex As Exception
                        End Try
                    End If
                    If File.Exists("datifattura_corr_vDAT20.xsl") Then
                        Dim pXslTransform As New System.Xml.Xsl.XslCompiledTransform()
                        pXslTransform.Load("datifattura_corr_vDAT20.xsl") '--> your XSL file name
                        ' Exceptions from loading or transforming are not caught here, so they
                        ' propagate out of CreaFileCorrispettivi after the XML file already
                        ' exists.
                        pXslTransform.Transform((Percorso & NomeFile), Percorso & "HTML\" & Replace(NomeFile, ".xml", ".html")) '--> your XML and HTML file name
                        If ShellAnteprima Then
                            Try
                                Dim proc As New System.Diagnostics.Process()
                                Dim procInfo As New System.Diagnostics.ProcessStartInfo()
                                With procInfo
                                    .FileName = "iexplore.exe"
                                    .Arguments = Chr(34) & Percorso & "HTML\" & Replace(NomeFile, ".xml", ".html") & Chr(34)
                                    ' The runas verb requests elevation for the preview; any
                                    ' launch failure is ignored.
                                    .Verb = "runas"
                                    .WindowStyle = System.Diagnostics.ProcessWindowStyle.Maximized
                                    .UseShellExecute = True
                                End With
                                With proc
                                    .StartInfo = procInfo
                                    .Start()
                                End With
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                End If
                ' Esito turns true once the XML is written, whatever happened in the optional HTML
                ' steps.
                Result.Esito = True
            Else
                Result.Messaggio = "Impossibile salvare il file XML " & NomeFile
            End If
        Else
            Result.Messaggio = "Nessun Dato Valido"
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Serializes the graph to UTF-8 in memory, patches the root tag by text replacement and writes
    ''' the text to Nomefile; returns False on any exception after printing its message to the debug
    ''' output.
    ''' </summary>
    Friend Function _WriteFileDTE(Nomefile As String, ByRef Dati As DatiFattura) As Boolean
        Try
            ' Sets versione on the passed object, so the caller's graph is changed too.
            Dati.versione = "DAT20"

            Try
                ' Deleting first matters because the text is written with AppendAllText, which
                ' would otherwise add to an existing file.
                File.Delete(Nomefile)
            Catch ex As Exception
            End Try

            Dim xml As New System.Xml.Serialization.XmlSerializer(GetType(DatiFattura))
            Dim nss As New System.Xml.Serialization.XmlSerializerNamespaces()
            ' An empty prefix and namespace pair stops the serializer from emitting its default
            ' xsi and xsd namespace declarations.
            nss.Add("", "")

            Dim xmlWtrSett As New XmlWriterSettings()
            xmlWtrSett.Encoding = Encoding.UTF8
            xmlWtrSett.Indent = True

            Dim ms As New System.IO.MemoryStream()
            Dim xmlWriter As XmlWriter = XmlWriter.Create(ms, xmlWtrSett)
            Dim sr As New StreamReader(ms)

            ' WriteStartDocument(True) emits the XML declaration with standalone set to yes.
            xmlWriter.WriteStartDocument(True)

            xml.Serialize(xmlWriter, Dati, nss)

            ms.Position = 0
            Dim ss As String = sr.ReadToEnd()
            ' The serializer writes an unprefixed root, so both root tags are rewritten as text to
            ' place only the root in the ns2 namespace while child elements stay unqualified. The
            ' match relies on versione being the root's first attribute.
            ss = ss.Replace("<DatiFattura versione", "<ns2:DatiFattura xmlns:ns2=""http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v2.0"" versione")
            ss = ss.Replace("</DatiFattura>", "</ns2:DatiFattura>")

            File.AppendAllText(Nomefile, ss)

            ms.Close()
            ms = Nothing
            sr.Close()
            sr = Nothing
            xmlWriter = Nothing

            Return True
        Catch ex As Exception
            Debug.Print(ex.Message)
            Return False
        End Try
    End Function
End Class
