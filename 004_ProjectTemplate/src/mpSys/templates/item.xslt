<?xml version="1.0" encoding="utf-8"?>
<!-- One item (or product group) of an ITEM_LIST_DOCUMENT, with a link back to the list. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform" xmlns:th="urn:templateHelper" exclude-result-prefixes="th">
  <xsl:output method="html" />
  <xsl:template match="/*">
    <div class="item">
      <h3><xsl:value-of select="@name" /></h3>
      <p><xsl:value-of select="description" /></p>
      <xsl:call-template name="offer" />
      <xsl:for-each select="item">
        <p><b><xsl:value-of select="@name" /></b>: <xsl:value-of select="description" /><br /><xsl:call-template name="offer" /></p>
      </xsl:for-each>
      <p><a href="{@returnPath}">Back to the list</a></p>
    </div>
  </xsl:template>
  <xsl:template name="offer">
    <xsl:if test="self::item">
      Price: <xsl:value-of select="param[@label = 'price'] | price" />
      | <a onclick="{th:getPostbackRef('ADD_TO_BASKET', th:createCommandTarget(th:getSelectedBookUID(), th:getSelectedDocUID(), string(@uid)), '')}">Add to basket</a>
      <xsl:if test="@image">
        | <a onclick="{th:getPostbackRef('DISPLAY_IMAGE', '', string(@image))}">Picture</a>
      </xsl:if>
    </xsl:if>
  </xsl:template>
</xsl:stylesheet>
