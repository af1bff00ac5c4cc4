' Declares the object graph that XmlSerializer turns into the summary document: each public field
' becomes a child element of the same name, and nesting follows the field types. Fields left
' Nothing are omitted, which is how unused optional parts such as AltriDatiIdentificativi, Natura
' and EsigibilitaIVA disappear from the output.
Imports System.Xml.Serialization

<Serializable()> _
Public Class DatiFattura
    ''' <summary>
    ''' Written as an attribute on the root rather than as a child element.
    ''' </summary>
    <XmlAttribute("versione")> _
    Public versione As String
    Public DatiFatturaHeader As DatiFatturaHeader
    Public DTE As DTE
End Class
Public Class DatiFatturaHeader
    Public ProgressivoInvio As String
End Class
Public Class DTE
    Public CedentePrestatoreDTE As CedentePrestatoreDTE
    Public CessionarioCommittenteDTE As CessionarioCommittenteDTE
End Class
Public Class IdFiscaleIVA
    Public IdPaese As String
    Public IdCodice As String
End Class
Public Class IdentificativiFiscali
    Public IdFiscaleIVA As IdFiscaleIVA
    Public CodiceFiscale As String
End Class
Public Class AltriDatiIdentificativi
    Public Denominazione As String
    Public Sede As Sede
End Class
Public Class Sede
    Public Indirizzo As String
    Public CAP As String
    Public Comune As String
    Public Provincia As String
    Public Nazione As String
End Class
Public Class CedentePrestatoreDTE
    Public IdentificativiFiscali As IdentificativiFiscali
    Public AltriDatiIdentificativi As AltriDatiIdentificativi
End Class
Public Class CessionarioCommittenteDTE
    Public IdentificativiFiscali As IdentificativiFiscali
    ''' <summary>
    ''' XmlElement on a list makes each item a repeated DatiFatturaBodyDTE element directly under
    ''' its parent, with no wrapping element.
    ''' </summary>
    <XmlElement> _
    Public DatiFatturaBodyDTE As List(Of DatiFatturaBodyDTE)
End Class
Public Class DatiFatturaBodyDTE
    Public DatiGenerali As DatiGenerali
    ''' <summary>
    ''' Same flattening: one DatiRiepilogo element per summary line, directly inside the body.
    ''' </summary>
    <XmlElement> _
    Public DatiRiepilogo As List(Of DatiRiepilogo)
End Class
Public Class DatiGenerali
    Public TipoDocumento As String
    Public Data As String
    Public Numero As String
End Class
Public Class DatiRiepilogo
    Public ImponibileImporto As String
    Public DatiIVA As DatiIVA
    Public Natura As String
    Public EsigibilitaIVA As String
End Class
Public Class DatiIVA
    Public Imposta As String
    Public Aliquota As String
End Class
