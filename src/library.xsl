<?xml version="1.0" encoding="utf-8"?>
<!-- Turns the library's plist into one <track> per track; each key becomes an attribute
     (spaces turned into underscores) holding the text of the value that follows it. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" indent="yes"/>
  <xsl:template match="/">
    <library>
      <xsl:for-each select="/plist/dict/key[.='Tracks']/following-sibling::dict[1]/dict">
        <track>
          <xsl:for-each select="key">
            <xsl:attribute name="{translate(., ' ', '_')}">
              <xsl:value-of select="following-sibling::*[1]"/>
            </xsl:attribute>
          </xsl:for-each>
        </track>
      </xsl:for-each>
    </library>
  </xsl:template>
</xsl:stylesheet>
