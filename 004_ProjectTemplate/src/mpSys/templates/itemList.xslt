<?xml version="1.0" encoding="utf-8"?>
<!-- One row of an ITEM_LIST_DOCUMENT page: the items of one <items> group. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform" xmlns:th="urn:templateHelper" exclude-result-prefixes="th">
  <xsl:output method="html" />
  <xsl:template match="/items">
    <table class="itemRow"><tr>
      <xsl:for-each select="*">
        <td class="item" width="250" valign="top">
          <b><xsl:value-of select="@name" /></b><br />
          <xsl:value-of select="description" /><br />
          <a onclick="{th:getPostbackRef('NAV', th:createCommandTarget(th:getSelectedBookUID(), th:getSelectedDocUID(), string(@uid)), '')}">Details</a>
          <xsl:if test="self::item">
            | <a onclick="{th:getPostbackRef('ADD_TO_BASKET', th:createCommandTarget(th:getSelectedBookUID(), th:getSelectedDocUID(), string(@uid)), '')}">Add to basket</a>
          </xsl:if>
        </td>
      </xsl:for-each>
    </tr></table>
  </xsl:template>
</xsl:stylesheet>
