<?xml version="1.0" encoding="utf-8"?>
<!--
  Dump of the map's layers (see BackgroundMapFileControl.xml) to the background map: one closed
  segment per polygon ring and one open segment per line part, with their points.
-->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" indent="yes"/>

  <xsl:template match="/Dump">
    <BackgroundMap>
      <xsl:for-each select="Layer/Row/Shape[@Type = 'esriGeometryPolygon' or @Type = 'esriGeometryPolyline']/Part">
        <Segment>
          <xsl:attribute name="Kind">
            <xsl:choose>
              <xsl:when test="../@Type = 'esriGeometryPolygon'">closed</xsl:when>
              <xsl:otherwise>open</xsl:otherwise>
            </xsl:choose>
          </xsl:attribute>
          <xsl:copy-of select="Point"/>
        </Segment>
      </xsl:for-each>
    </BackgroundMap>
  </xsl:template>

</xsl:stylesheet>
