<?xml version="1.0" encoding="utf-8"?>
<!-- Sample cross-tab of the style editor: <TAB title=""><ROW type="h|r|t"><C>text</C>...</ROW>...</TAB> (h header, r row, t total). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" />
  <xsl:template match="/TAB">
    <table class="XTab"><caption class="Title"><xsl:value-of select="@title" /></caption>
      <xsl:for-each select="ROW"><tr class="{@type}">
        <xsl:for-each select="C"><xsl:choose>
          <xsl:when test="../@type='h' or position()=1"><th><xsl:value-of select="." /></th></xsl:when>
          <xsl:otherwise><td><xsl:value-of select="." /></td></xsl:otherwise>
        </xsl:choose></xsl:for-each></tr></xsl:for-each>
    </table>
  </xsl:template>
</xsl:stylesheet>
