<?xml version="1.0" encoding="UTF-8"?>
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="UTF-8" indent="yes"/>
  <xsl:template match="/*">
    <html>
      <head><title>Corrispettivi <xsl:value-of select="DatiFatturaHeader/ProgressivoInvio"/></title></head>
      <body>
        <h1>Corrispettivi</h1>
        <p>Versione: <xsl:value-of select="@versione"/> - Progressivo invio: <xsl:value-of select="DatiFatturaHeader/ProgressivoInvio"/></p>
        <xsl:for-each select="DTE/CedentePrestatoreDTE/IdentificativiFiscali">
          <p>Cedente: <xsl:value-of select="IdFiscaleIVA/IdPaese"/><xsl:value-of select="IdFiscaleIVA/IdCodice"/>
            <xsl:if test="CodiceFiscale"> - Codice fiscale: <xsl:value-of select="CodiceFiscale"/></xsl:if></p>
        </xsl:for-each>
        <xsl:for-each select="DTE/CessionarioCommittenteDTE/DatiFatturaBodyDTE">
          <h2><xsl:value-of select="DatiGenerali/TipoDocumento"/> n. <xsl:value-of select="DatiGenerali/Numero"/> del <xsl:value-of select="DatiGenerali/Data"/></h2>
          <table border="1">
            <tr><th>Imponibile</th><th>Aliquota</th><th>Imposta</th><th>Natura</th></tr>
            <xsl:for-each select="DatiRiepilogo">
              <tr>
                <td><xsl:value-of select="ImponibileImporto"/></td>
                <td><xsl:value-of select="DatiIVA/Aliquota"/></td>
                <td><xsl:value-of select="DatiIVA/Imposta"/></td>
                <td><xsl:value-of select="Natura"/></td>
              </tr>
            </xsl:for-each>
          </table>
        </xsl:for-each>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
