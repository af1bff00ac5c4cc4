''' <summary>
''' Shows the given text in a modal error box with OK.
''' </summary>
Module modUtility
    Public Sub ShowErrMsg(ByVal sErr As String)
        MessageBox.Show(sErr, "Attenzione Errore!", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub
End Module
