<?xml version="1.0" encoding="utf-8"?>
<!-- Renders ScoponeScoreDialog's XML (scores, set, ns/eo) as an HTML table. The dialog strips the word EuroWeb when victory points are shown. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" />
  <xsl:param name="nordSudLabel" select="'Nord - Sud'" />
  <xsl:param name="estOvestLabel" select="'Est - Ovest'" />

  <xsl:template match="/scores">
    <html>
      <head>
        <style type="text/css">
          body { font: normal 9pt Tahoma, Verdana, Arial, sans-serif; margin: 5px; }
          table { border-collapse: collapse; width: 100%; }
          td, th { border: solid 1px #999999; padding: 2px 4px; text-align: right; }
          th, td.label { text-align: left; }
          tr.total { font-weight: bold; }
        </style>
      </head>
      <body>
        <table>
          <tr><th></th><th><xsl:value-of select="$nordSudLabel" /></th><th><xsl:value-of select="$estOvestLabel" /></th></tr>
          <xsl:apply-templates select="set" />
          <tr class="total"><td class="label">Totale</td><td><xsl:value-of select="@nsGrandTotal" /></td><td><xsl:value-of select="@eoGrandTotal" /></td></tr>
          <tr class="total"><td class="label">Punti EuroWeb</td><td><xsl:value-of select="@nsEuroWeb" /></td><td><xsl:value-of select="@eoEuroWeb" /></td></tr>
        </table>
      </body>
    </html>
  </xsl:template>

  <xsl:template match="set">
    <tr><th colspan="3">Mano <xsl:value-of select="@number" /></th></tr>
    <tr><td class="label">Punti carte prese</td><td><xsl:value-of select="ns/cardsOnTableScore" /></td><td><xsl:value-of select="eo/cardsOnTableScore" /></td></tr>
    <tr><td class="label">Totale mano</td><td><xsl:value-of select="ns/totalScore" /></td><td><xsl:value-of select="eo/totalScore" /></td></tr>
    <tr><td class="label">Totale progressivo</td><td><xsl:value-of select="ns/grandTotal" /></td><td><xsl:value-of select="eo/grandTotal" /></td></tr>
  </xsl:template>
</xsl:stylesheet>
