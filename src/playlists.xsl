<?xml version="1.0" encoding="utf-8"?>
<!-- Turns the library's "Playlists" array into one <playlist Name="..."> per playlist, with
     one <SongID> per entry of its "Playlist Items", in the playlist's order. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" indent="yes"/>
  <xsl:template match="/">
    <playlists>
      <xsl:for-each select="/plist/dict/key[.='Playlists']/following-sibling::array[1]/dict">
        <playlist Name="{key[.='Name']/following-sibling::*[1]}">
          <songs>
            <xsl:for-each select="key[.='Playlist Items']/following-sibling::array[1]/dict">
              <SongID>
                <xsl:value-of select="key[.='Track ID']/following-sibling::*[1]"/>
              </SongID>
            </xsl:for-each>
          </songs>
        </playlist>
      </xsl:for-each>
    </playlists>
  </xsl:template>
</xsl:stylesheet>
