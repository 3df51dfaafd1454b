<?xml version="1.0"?>
<!-- Turns a parts list into a table of numbers with their revisions. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" indent="yes" omit-xml-declaration="yes" />
  <xsl:template match="/parts">
    <table count="{count(part)}">
      <xsl:for-each select="part">
        <row id="{@number}-{@revision}"><xsl:value-of select="." /></row>
      </xsl:for-each>
    </table>
  </xsl:template>
</xsl:stylesheet>
