<?xml version="1.0" encoding="utf-8"?>
<!-- Shows a result log or a merged result (a Search document) as a plain HTML page. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" />
  <xsl:template match="/Search">
    <html>
      <head><title>Placer result</title></head>
      <body>
        <h1><xsl:value-of select="Action" /></h1>
        <xsl:for-each select="Location">
          <h2><xsl:value-of select="Base/OriginalPath" /></h2>
          <xsl:if test="Base/Path != ''">
            <p>Now at <xsl:value-of select="Base/Path" /></p>
          </xsl:if>
          <p>Find: <xsl:value-of select="Base/SearchContent" /></p>
          <p>Replace with: <xsl:value-of select="Base/ReplacementContent" /></p>
          <table border="1" cellpadding="3">
            <tr><th>Type</th><th>Position</th><th>Message</th></tr>
            <xsl:for-each select="SearchResult/Result">
              <tr>
                <td><xsl:value-of select="Type" /></td>
                <td><xsl:value-of select="Position" /></td>
                <td><xsl:value-of select="Message" /></td>
              </tr>
            </xsl:for-each>
          </table>
        </xsl:for-each>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
