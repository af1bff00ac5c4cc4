' Reads and writes INI keys through the Windows profile functions in kernel32. IniRead passes the
' API a fixed buffer and cuts it to the length the API reports. IniWrite turns the API result into
' a Boolean. With bRaiseError set, a zero result throws, with a message that tells a missing file
' apart from other failures.
Imports System.Runtime.InteropServices

Module modIni

    Private Declare Auto Function GetPrivateProfileString Lib "kernel32.dll" ( _
ByVal lpApplicationName As String, _
ByVal lpKeyName As String, _
ByVal lpDefault As String, _
ByVal lpReturnedString As String, _
ByVal nSize As Int32, _
ByVal lpFileName As String) As Int32


    Private Declare Auto Function WritePrivateProfileString Lib "kernel32.dll" ( _
ByVal lpApplicationName As String, _
ByVal lpKeyName As String, _
ByVal lpString As String, _
ByVal lpFileName As String) As Int32


    Friend Function IniRead(ByVal Filename As String, ByVal Section As String, ByVal Key As String, Optional lpDefault As String = "", Optional ByVal bRaiseError As Boolean = False) As String
        Dim lReturnVal As Integer
        ' 255 characters hold values up to 254 long, because the API keeps one slot for the
        ' terminating null and truncates longer values.
        Dim sReturned As String = New String(" ", 255)   'creo una stringa vuota con lo spazio
        lReturnVal = GetPrivateProfileString(Section, Key, lpDefault, sReturned, sReturned.Length, Filename)
        ' Zero also comes back for a key whose value is empty, or for a missing key with the empty
        ' default, so with bRaiseError those cases throw too.
        If lReturnVal = 0 AndAlso bRaiseError Then
            Dim sError As String
            If Not IO.File.Exists(Filename) Then
                sError = "Impossibile aprire il file INI" & Filename
            Else
                sError = "La sezione o la chiave sono errate oppure l’accesso al file non è consentito"

            End If
            Throw New System.Exception(sError)
        End If
        ' The result is the count of characters copied, so a stored "COM3" returns 4 and yields
        ' "COM3".
        Return sReturned.Substring(0, lReturnVal)

    End Function

    Friend Function IniWrite(ByVal Filename As String, ByVal Section As String, ByVal Key As String, ByVal Value As String, Optional ByVal bRaiseError As Boolean = False) As Boolean
        Dim lReturnVal As Integer
        lReturnVal = WritePrivateProfileString(Section, Key, Value, Filename)
        If lReturnVal = 0 And bRaiseError Then
            Dim sError As String
            If Not IO.File.Exists(Filename) Then
                sError = "Impossibile aprire il file INI" & Filename
            Else
                sError = "Accesso al file non consentito"

            End If
            Throw New System.Exception(sError)
        End If
        Return IIf(lReturnVal = 0, False, True)
    End Function


End Module
