<?xml version="1.0"?>
<!-- The Tune-Up report (Report.xml, as Printable.xml) for printing: plain text, smaller headings,
     a table per category of its tweaks and their properties. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:template match="/System">
    <html>
      <head><title>System Tune-Up for <xsl:value-of select="Name"/></title></head>
      <body>
        <h3>System Tune-Up for <xsl:value-of select="Name"/></h3>
        <p><xsl:value-of select="Date"/></p>
        <xsl:for-each select="Categories/Category">
          <h4><xsl:value-of select="Name"/></h4>
          <table border="1" cellspacing="0" cellpadding="2">
            <tr><th>Tweak</th><th>Property</th><th>Value</th></tr>
            <xsl:for-each select="Tweaks/Tweak/Properties/Property">
              <tr><td><xsl:value-of select="../../Name"/></td><td><xsl:value-of select="Name"/></td><td><xsl:value-of select="Value"/></td></tr>
            </xsl:for-each>
          </table>
        </xsl:for-each>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
