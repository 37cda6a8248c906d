<?xml version="1.0" encoding="utf-8"?>
<!-- The Transformer panel's news list. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" />
  <xsl:template match="/news">
    <ul class="news"><xsl:for-each select="entry"><li><xsl:value-of select="." /></li></xsl:for-each></ul>
  </xsl:template>
</xsl:stylesheet>
