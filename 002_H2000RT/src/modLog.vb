' Appends logs under a given folder. WriteLog adds a timestamped line to LogRT.txt and ignores any
' failure. WriteLogXml writes a raw payload to a per-day file in an XmlRT subfolder, and prunes
' old daily files on each call.
Imports System.IO

Module modLog
    Public Sub WriteLog(ByVal sPath As String, ByVal sMessage As String)
        Try
            Dim LogFile As New StreamWriter(Path.Combine(sPath, "LogRT.txt"), True)
            LogFile.WriteLine(DateTime.Now.ToString("dd/MM/yyyyTHH:mm:ss") & " - " & sMessage)
            LogFile.Close()
        Catch ex As Exception


        End Try
    End Sub

    Public Sub WriteLogXml(ByVal sPath As String, ByVal sXml As String)
        Dim sDir As String
        Dim bAppend As Boolean
        Dim sFileName As String
        Dim LogFile As StreamWriter

        ' A separator is added only when missing, so "C:\Logs" and "C:\Logs\" both give
        ' "C:\Logs\XmlRT\".
        sDir = IIf(Strings.Right(sPath, 1) = Path.DirectorySeparatorChar.ToString, sPath, sPath & Path.DirectorySeparatorChar.ToString) & "XmlRT\"
        If Not Directory.Exists(sDir) Then
            Directory.CreateDirectory(sDir)
        End If

        sFileName = Path.Combine(sDir, String.Format("EcrDriver_H2000_{0:yyyyMMdd}.log", Date.Now))

        ' This is checked before the writer creates the file, so the blank separating line goes
        ' only into a file that already held entries.
        If IO.File.Exists(sFileName) Then
            bAppend = True
        End If

        LogFile = New StreamWriter(sFileName, True)

        Dim currentDir As New IO.DirectoryInfo(sDir)
        ' Only pruning and writing are silenced here. Failures creating the folder or opening the
        ' file reach the caller. A failed pruning still lets the entry be written and the file closed.
        Try
            Try
                For Each fi2 As IO.FileInfo In currentDir.EnumerateFiles("EcrDriver_H2000_*.log")
                    ' Whole days are compared, so a file aged 7 days and 20 hours is kept and one
                    ' aged 8 days is deleted.
                    If (Date.Now - fi2.CreationTime).Days > 7 Then
                        fi2.Delete()
                    End If
                Next
            Catch ex As Exception
            End Try


            If bAppend Then
                LogFile.Write(vbCrLf)

            End If
            LogFile.WriteLine(sXml)
            LogFile.Close()
        Catch ex As Exception


        End Try
    End Sub
End Module
