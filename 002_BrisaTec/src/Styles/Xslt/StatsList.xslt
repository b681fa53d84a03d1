<?xml version="1.0" encoding="utf-8"?>
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" />
  <xsl:template match="/ROOT">
    <table border="1"><tr><th>Hour</th><th>Survey</th><th>User</th><th>Time (s)</th><th>Rows</th><th>Columns</th><th>Edges</th><th>Interviews</th></tr>
      <xsl:for-each select="STAT"><tr><td><xsl:value-of select="@HOUR" /></td><td><xsl:value-of select="@SURVEY" /></td><td><xsl:value-of select="@USER" /></td><td><xsl:value-of select="@TIME" /></td><td><xsl:value-of select="@QROW" /></td><td><xsl:value-of select="@QCOL" /></td><td><xsl:value-of select="@QEDGE" /></td><td><xsl:value-of select="@INTER" /></td></tr></xsl:for-each>
    </table>
  </xsl:template>
</xsl:stylesheet>
