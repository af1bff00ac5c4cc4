' Shared helpers for the driver. They clean text for printing and the serial line, parse numbers,
' pad receipt lines to a fixed width, wait on the tick counter, and read enum descriptions. MyVal
' depends on SepDec being set first. MyPing and ScriviLOG follow switches read from ECRDriver.
' Aspetta and TimeGet work on the same milliseconds-of-day scale.
Imports System.IO
Imports System.Net
Imports System.ComponentModel
Imports System.Reflection

Friend Module FunzioniMod

    ''' <summary>
    ''' MyVal puts this separator in place of both comma and dot, so it must match the separator
    ''' CDbl expects in the current culture.
    ''' </summary>
    Public SepDec As String
    Public Virgola As String
    Public Punto As String
    Public TmpDir As String

    Public Function MyVal(ByVal S As String) As Double
        S = Replace(Trim(S), ",", SepDec)
        S = Replace(S, ".", SepDec)
        ' Text is kept from the first minus onward, so "12-5" parses as -5. Empty or non-numeric
        ' text yields 0 instead of an error.
        If InStr(S, "-") > 0 Then
            S = Mid(S, InStr(S, "-"))
        End If
        Try
            If S <> "" And IsNumeric(S) Then
                MyVal = CDbl(S)
            Else
                MyVal = 0
            End If
        Catch
            MyVal = 0
        End Try
    End Function

    Public Function MyRight(ByVal str As String, ByVal length As Integer) As String
        Return Right(str, length)
    End Function

    Public Function MyLeft(ByVal str As String, ByVal length As Integer) As String
        Return Left(str, length)
    End Function

    Public Sub Aspetta(ByVal tempo As Integer)
        Dim tt As Integer
        Dim tt1 As Integer
        System.Windows.Forms.Application.DoEvents()
        ' The start and target times are both folded into milliseconds of the day, the scale
        ' TimeGet returns. The loop pumps Windows messages so the UI keeps responding while it
        ' waits.
        tt = Environment.TickCount Mod 86400000
        tt1 = (tt + tempo) Mod 86400000
        Do While tt1 > (Environment.TickCount Mod 86400000)
            System.Windows.Forms.Application.DoEvents()
        Loop
    End Sub
    Public Function TimeGet() As Integer
        Return Environment.TickCount Mod 86400000
    End Function

    Public Function GetData(Url As String) As System.IO.Stream
        Dim wrq As WebRequest = WebRequest.Create(Url)
        Dim wrp As HttpWebResponse
        ' Only the response is opened and then closed. Any request error is swallowed, and the
        ' function returns Nothing in every case.
        Try
            wrp = wrq.GetResponse()
            wrp.Close()
        Catch
        End Try
        Return Nothing
    End Function

    Function PulisciStr(ByVal st As String) As String
        'Sostituisce caratteri pericolosi
        Dim tmp As String
        ' Empty input comes back unchanged. Only accents, currency signs and double quotes are
        ' replaced; parentheses and slashes stay.
        PulisciStr = st
        If st = "" Then Exit Function
        tmp = st
        tmp = Replace(tmp, "è", "e")
        tmp = Replace(tmp, "é", "e")
        tmp = Replace(tmp, "à", "a")
        tmp = Replace(tmp, "ò", "o")
        tmp = Replace(tmp, "ì", "i")
        tmp = Replace(tmp, "ù", "u")
        tmp = Replace(tmp, "è", "e")
        tmp = Replace(tmp, "$", "_")
        tmp = Replace(tmp, "£", "_")
        tmp = Replace(tmp, """", " ")
        PulisciStr = tmp
    End Function
    Public Function AllineaImporti(ByVal Stringa1 As String, ByVal Stringa2 As String, ByVal Caratteri As Int16) As String
        Dim Spazi As Int16
        Dim Stringa3 As String
        'Accorcia la stringa se necessario in modo che sia comprensiva del minimo spazio tra subtotale e descrizione
        Stringa1 = RTrim(Stringa1)
        Stringa2 = Trim(Stringa2)
        'Spazio tra le due stringhe
        Spazi = Caratteri - Stringa1.Length - Stringa2.Length
        ' With "Pane", "1,50" and 12, Spazi is 4, giving "Pane    1,50". With "Descrizione lunga",
        ' Spazi is negative, so the text is cut to 12-4-1=7 characters, giving "Descriz 1,50".
        ' Stringa2 must be shorter than Caratteri, or Left$ gets a negative length and throws.
        If Spazi <= 0 Then
            Stringa1 = Left$(Stringa1, Caratteri - Stringa2.Length - 1)
            Spazi = 1
        End If
        Stringa3 = Space$(Spazi)
        AllineaImporti = Stringa1 & Stringa3 & Stringa2
    End Function

    'Sostituisce caratteri "strani" per la seriale
    Public Function PulisciStringa(ByVal Stringa As String, Optional ByVal ClienteFattura As Boolean = False) As String
        Dim Posizione As Integer
        Dim Filtro As String
        Filtro = Replace(Stringa, "è", "e")
        Filtro = Replace(Filtro, "é", "e")
        Filtro = Replace(Filtro, "À", "A")
        Filtro = Replace(Filtro, vbLf, " ")
        Filtro = Replace(Filtro, vbCr, " ")

        Filtro = Replace(Filtro, "à", "a")
        Filtro = Replace(Filtro, "ò", "o")
        Filtro = Replace(Filtro, "ì", "i")
        Filtro = Replace(Filtro, "ù", "u")
        Filtro = Replace(Filtro, "ü", "u")

        Filtro = Replace(Filtro, "è", "e")
        Filtro = Replace(Filtro, "$", "_")
        Filtro = Replace(Filtro, "£", "_")
        Filtro = Replace(Filtro, "&", "e")

        Filtro = Replace(Filtro, "^", "")
        Filtro = Replace(Filtro, "{", "(")
        Filtro = Replace(Filtro, "}", ")")
        Filtro = Replace(Filtro, "[", "(")
        Filtro = Replace(Filtro, "]", ")")
        Filtro = Replace(Filtro, ";", "")

        Filtro = Replace(Filtro, "°", ".")
        Filtro = Replace(Filtro, "`", "'")
        Filtro = Replace(Filtro, "’", "'")

        ' With ClienteFattura the apostrophe survives, including those converted from backticks
        ' and typographic quotes just above. Double quotes are always dropped.
        If ClienteFattura = False Then Filtro = Replace(Filtro, "'", "")
        Filtro = Replace(Filtro, """", "")

        ' The replace repeats until no pair remains, so any run of exclamation marks shrinks to
        ' one: "!!!!" becomes "!!", then "!".
        Posizione = InStr(Filtro, "!!")
        Do While Posizione > 0
            Filtro = Replace(Filtro, "!!", "!")
            Posizione = InStr(Filtro, "!!")
        Loop

        PulisciStringa = Filtro
    End Function

    ' Restituisce la descrizione di una enum
    ' accoppiata all'attributo DescriptionAttribute accoppiato.
    ' Viene quindi fatto il cast PRIMA di passarla alla funzione: GetEnumDescription(CType(funzione, enumerazione))
    ' quindi in questo caso: Messaggio = GetEnumDescription(TipiAllarme.DEVICE_TROPPI_SCARTI)
    Public Function GetEnumDescription(Of TEnum)(ByVal enumObj As TEnum) As String
        ' The enum field is found by the value's name. Its first DescriptionAttribute text is
        ' returned, or the name itself when none is attached.
        Dim fieldInfo As FieldInfo = enumObj.GetType().GetField(enumObj.ToString())
        Dim attArray() As DescriptionAttribute = fieldInfo.GetCustomAttributes(GetType(DescriptionAttribute), False)

        If Not attArray Is Nothing AndAlso attArray.Length > 0 Then
            Return attArray(0).Description
        Else
            Return enumObj.ToString()
        End If
    End Function

    Public Function MyPing(ByVal IPAddress As String, Optional ByVal TimeOut As Integer = 500) As Boolean
        ' When pinging is disabled, every address counts as reachable.
        If ECRDriver._UsaPing Then
            Return My.Computer.Network.Ping(IPAddress, TimeOut)
        Else
            Return True
        End If
    End Function

    Public Sub ScriviLOG(ByVal Stringa As String)
        Dim FileLog As String
        If ECRDriver._Log Then
            FileLog = ""
            ' With no file configured, lines go to Log_ECRDriver.txt in the application folder.
            ' Each call appends one CRLF-terminated line.
            If ECRDriver._LogFile = "" Then
                FileLog = System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "\Log_ECRDriver.txt"
            Else
                FileLog = ECRDriver._LogFile
            End If
            File.AppendAllText(FileLog, Stringa & vbCrLf)
        End If
    End Sub

End Module
