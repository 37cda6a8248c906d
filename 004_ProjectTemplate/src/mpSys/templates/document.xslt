<?xml version="1.0" encoding="utf-8"?>
<!-- An XML_DOCUMENT article: a title and paragraphs. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform" xmlns:th="urn:templateHelper" exclude-result-prefixes="th">
  <xsl:output method="html" />
  <xsl:template match="/article">
    <h2><xsl:value-of select="title" /></h2>
    <xsl:for-each select="para"><p><xsl:value-of select="." /></p></xsl:for-each>
    <xsl:if test="th:vpSupport()">
      <p class="permalink"><a href="{th:getVPA(string(title))}">Link to this page</a></p>
    </xsl:if>
  </xsl:template>
</xsl:stylesheet>
