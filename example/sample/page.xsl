<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:param name="title"/>
  <xsl:template match="/list">
    <html>
      <h1><xsl:value-of select="$title"/></h1>
      <ul>
        <xsl:for-each select="item"><li><xsl:value-of select="."/></li></xsl:for-each>
      </ul>
    </html>
  </xsl:template>
</xsl:stylesheet>
