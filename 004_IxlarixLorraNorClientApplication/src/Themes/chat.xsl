<?xml version="1.0" encoding="utf-8"?>
<!-- Renders ChatPanel's XML (chat: chatmessage, systemmessage, sponsor; emo and link inside a message) as HTML.
     An emoticon <emo id="X"/> is the image X.gif in emoticonsFolder. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" />
  <xsl:param name="emoticonsFolder" />
  <xsl:param name="fontName" select="'Tahoma'" />
  <xsl:param name="fontColor" select="'#000000'" />
  <xsl:param name="fontSize" select="11.25" />
  <xsl:param name="backgroundImageTag" />
  <xsl:param name="header" />
  <xsl:param name="excludeChat" />

  <xsl:template match="/chat">
    <html>
      <head>
        <title>chat</title>
        <style type="text/css">
          body { margin: 5px; padding: 0px; line-height: 1.8em; border: solid 1px #333333;
          font: normal <xsl:value-of select="$fontSize" />pt "<xsl:value-of select="$fontName" />", Verdana, Arial, Helvetica, sans-serif;
          color: <xsl:value-of select="$fontColor" />; <xsl:value-of select="$backgroundImageTag" /> }
          p { margin: 0px; }
          .time { color: #808080; }
          .user { font-weight: bold; }
          .system { color: #800000; font-style: italic; }
        </style>
      </head>
      <body>
        <xsl:if test="$header != ''"><h3><xsl:value-of select="$header" /></h3></xsl:if>
        <xsl:apply-templates />
        <a id="bottom"></a>
      </body>
    </html>
  </xsl:template>

  <xsl:template match="chatmessage">
    <xsl:if test="$excludeChat != 'true'">
      <p><span class="time">[<xsl:value-of select="@timestamp" />]</span><xsl:text> </xsl:text><span class="user"><xsl:value-of select="@user" />:</span><xsl:text> </xsl:text><xsl:apply-templates /></p>
    </xsl:if>
  </xsl:template>

  <xsl:template match="systemmessage">
    <p class="system"><span class="time">[<xsl:value-of select="@timestamp" />]</span><xsl:text> </xsl:text><xsl:apply-templates /></p>
  </xsl:template>

  <xsl:template match="sponsor">
    <p class="sponsor"><a href="{@websiteLink}" target="_blank"><img src="{@filename}" alt="{@description}" border="0" /></a><br /><xsl:value-of select="@description" /></p>
  </xsl:template>

  <xsl:template match="emo">
    <xsl:choose>
      <!-- '#' would start a URL fragment -->
      <xsl:when test="contains(@id, '#')"><img src="{$emoticonsFolder}{substring-before(@id, '#')}%23{substring-after(@id, '#')}.gif" alt="{@id}" /></xsl:when>
      <xsl:otherwise><img src="{$emoticonsFolder}{@id}.gif" alt="{@id}" /></xsl:otherwise>
    </xsl:choose>
  </xsl:template>

  <xsl:template match="link">
    <xsl:choose>
      <xsl:when test="contains(@url, '://')"><a href="{@url}" target="_blank"><xsl:value-of select="@url" /></a></xsl:when>
      <xsl:otherwise><a href="http://{@url}" target="_blank"><xsl:value-of select="@url" /></a></xsl:otherwise>
    </xsl:choose>
  </xsl:template>
</xsl:stylesheet>
