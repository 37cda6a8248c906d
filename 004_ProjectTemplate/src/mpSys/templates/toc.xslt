<?xml version="1.0" encoding="utf-8"?>
<!-- The book's table of contents (SiteNavigator): each visible tocItem posts its command. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform" xmlns:th="urn:templateHelper" exclude-result-prefixes="th">
  <xsl:output method="html" />
  <xsl:template match="/">
    <xsl:apply-templates select="//book[@uid = th:getSelectedBookUID()]" />
  </xsl:template>
  <xsl:template match="book">
    <div class="toc"><xsl:apply-templates select="toc/tocItem[@visible = 'true']" /></div>
  </xsl:template>
  <xsl:template match="tocItem">
    <div class="tocItem">
      <a onclick="{th:getPostbackRef(string(@cmdName), string(@cmdTarget), string(@cmdParams))}">
        <xsl:if test="doc/@uid = th:getSelectedDocUID()"><xsl:attribute name="class">selected</xsl:attribute></xsl:if>
        <xsl:value-of select="@name" />
      </a>
      <xsl:apply-templates select="tocItem[@visible = 'true']" />
    </div>
  </xsl:template>
</xsl:stylesheet>
