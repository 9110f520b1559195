<?xml version="1.0" encoding="utf-8"?>
<!-- Shows an RSS feed as a page: the channel's title, then each item's title (a link to it) and
     description. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:template match="/">
    <html>
      <head><title><xsl:value-of select="rss/channel/title" /></title></head>
      <body>
        <h1><xsl:value-of select="rss/channel/title" /></h1>
        <xsl:for-each select="rss/channel/item">
          <p><a href="{link}"><b><xsl:value-of select="title" /></b></a><br /><xsl:value-of select="description" /></p>
        </xsl:for-each>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
