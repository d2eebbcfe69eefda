<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:param name="minyear" select="0"/>
  <xsl:template match="/books">
    <list>
      <xsl:for-each select="book[@year &gt;= $minyear]">
        <item><xsl:value-of select="."/> (<xsl:value-of select="@year"/>)</item>
      </xsl:for-each>
    </list>
  </xsl:template>
</xsl:stylesheet>
