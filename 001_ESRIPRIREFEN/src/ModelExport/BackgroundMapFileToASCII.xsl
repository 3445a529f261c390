<?xml version="1.0" encoding="utf-8"?>
<!-- Background map (BackgroundMapFileToXML.xsl) to the map file: one MapSegment per segment, a point a line. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" encoding="iso-8859-1"/>
  <xsl:variable name="nl" select="'&#10;'"/>

  <xsl:template match="/BackgroundMap">
    <xsl:value-of select="concat('MapGeo: MapShapes', $nl, $nl)"/>
    <xsl:for-each select="Segment">
      <xsl:value-of select="concat('MapSegment: ', @Kind, $nl)"/>
      <xsl:for-each select="Point">
        <xsl:value-of select="concat('     ', @X, ', ', @Y, $nl)"/>
      </xsl:for-each>
    </xsl:for-each>
    <xsl:value-of select="concat('End:', $nl)"/>
  </xsl:template>

</xsl:stylesheet>
