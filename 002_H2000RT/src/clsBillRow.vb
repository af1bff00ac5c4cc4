Imports ECRDriver.ECRDriver

''' <summary>
''' One queued bill row: the ContoStru handed to the register and the payment flags it was added
''' with.
''' </summary>
Public Class clsBillRow
    Private ReadOnly m_objEcr As ContoStru
    Private ReadOnly m_bNonRiscosso As Boolean
    Private ReadOnly m_bPagEle As Boolean

    Public Sub New(objEcr As ContoStru, NonRiscosso As Boolean, PagEle As Boolean)
        m_objEcr = objEcr
        m_bNonRiscosso = NonRiscosso
        m_bPagEle = PagEle
    End Sub

    Public Function GetObjEcr() As ContoStru
        Return m_objEcr
    End Function

    Public Function IsNonRiscosso() As Boolean
        Return m_bNonRiscosso
    End Function

    Public Function IsPagEle() As Boolean
        Return m_bPagEle
    End Function

    ''' <summary>
    ''' The row type code at the head of each CustomRT.txt record. "" leaves the row out of the
    ''' file: subtotal, VAT number and change rows tell CustomRT nothing it prints.
    ''' </summary>
    Public Function GetGetGpDatiRowType() As String
        Select Case m_objEcr.Tipo
            Case 1
                Return "VE"
            Case 2
                Return "DE"
            Case 4
                Return "AB"
            Case 5
                Return "SC"
            Case 6
                Return "MG"
            Case -2
                Return "PA"
            Case Else
                Return ""
        End Select
    End Function

    Public Overrides Function ToString() As String
        With m_objEcr
            Return "Tipo: " & .Tipo & " Descrizione: " & .Descrizione & " Quantita: " & .Quantita & " Prezzo: " & .Prezzo &
                " Importo: " & .Importo & " Reparto: " & .RepartoCassa & " NonRiscosso: " & m_bNonRiscosso & " PagEle: " & m_bPagEle
        End With
    End Function
End Class
