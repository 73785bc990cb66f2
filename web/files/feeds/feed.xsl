<?xml version="1.0" encoding="utf-8"?>
<!-- The demo's feeds as HTML: an RSS channel as a list of links, the rows of a SQL feed as a table. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" omit-xml-declaration="yes"/>
  <xsl:param name="heading"/>
  <xsl:template match="/rss/channel">
    <div class="feed">
      <h3><xsl:value-of select="title"/></h3>
      <ul>
        <xsl:for-each select="item">
          <li><a href="{link}"><xsl:value-of select="title"/></a>: <xsl:value-of select="description"/></li>
        </xsl:for-each>
      </ul>
    </div>
  </xsl:template>
  <xsl:template match="/NewDataSet">
    <table class="feed">
      <caption><xsl:value-of select="$heading"/></caption>
      <tr><xsl:for-each select="*[1]/*"><th><xsl:value-of select="local-name()"/></th></xsl:for-each></tr>
      <xsl:for-each select="*">
        <tr><xsl:for-each select="*"><td><xsl:value-of select="."/></td></xsl:for-each></tr>
      </xsl:for-each>
    </table>
  </xsl:template>
</xsl:stylesheet>
