''' <summary>
''' Reduces a string to plain characters for the converter: listed accented vowels become bare
''' letters; currency signs, parentheses and slashes become underscores; quotes become spaces.
''' </summary>
Module Funzioni

    'Sostituisce caratteri pericolosi nel convertitore
    Function PulisciStrECR(st As String) As String
        Dim tmp As String
        Dim i As Integer
        Dim lunghezza As Integer
        Dim PrtSt As String
        PulisciStrECR = ""
        PrtSt = ""
        ' Empty input returns an empty string.
        If st = "" Then Exit Function
        tmp = st
        tmp = Replace(tmp, "è", "e")
        tmp = Replace(tmp, "é", "e")
        tmp = Replace(tmp, "à", "a")
        tmp = Replace(tmp, "ò", "o")
        tmp = Replace(tmp, "ì", "i")
        tmp = Replace(tmp, "ù", "u")
        tmp = Replace(tmp, "$", "_")
        tmp = Replace(tmp, "(", "_")
        tmp = Replace(tmp, ")", "_")
        tmp = Replace(tmp, "£", "_")
        tmp = Replace(tmp, "/", "_")
        tmp = Replace(tmp, "\", "_")
        tmp = Replace(tmp, "(", "<")
        tmp = Replace(tmp, ")", ">")
        tmp = Replace(tmp, """", " ")
        tmp = Replace(tmp, "'", " ")
        lunghezza = Len(tmp)
        ' This runs after the accent mapping, so only unlisted characters above code 127 become
        ' underscores: "Città" gives "Citta", but "Müller" gives "M_ller".
        For i = 1 To lunghezza Step 1
            PrtSt = PrtSt & IIf(Asc(Mid(tmp, i, 1)) > 127, "_", Mid(tmp, i, 1))
        Next
        PulisciStrECR = PrtSt
    End Function


End Module
