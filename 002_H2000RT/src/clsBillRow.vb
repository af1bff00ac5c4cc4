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
    ''' The row type code at the head of each CustomRT.txt record: the row's CONTODETTTYPE number
    ''' (1 sale, 2 text, 4 allowance, 5 discount, 6 surcharge, -2 payment, ...), as clsRtPrinter
    ''' keeps its enumerations in step with GP_DATI's (PAGTYPE). "" leaves out a row whose Tipo is no
    ''' CONTODETTTYPE member.
    ''' </summary>
    Public Function GetGpDatiRowType() As String
        If [Enum].IsDefined(GetType(clsRtPrinter.CONTODETTTYPE), CInt(m_objEcr.Tipo)) Then Return CInt(m_objEcr.Tipo).ToString
        Return ""
    End Function

    Public Overrides Function ToString() As String
        With m_objEcr
            Return "Tipo: " & .Tipo & " Descrizione: " & .Descrizione & " Quantita: " & .Quantita & " Prezzo: " & .Prezzo &
                " Importo: " & .Importo & " Reparto: " & .RepartoCassa & " NonRiscosso: " & m_bNonRiscosso & " PagEle: " & m_bPagEle
        End With
    End Function
End Class
