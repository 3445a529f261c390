<?xml version="1.0" encoding="utf-8"?>
<!-- Grid cells (GridCellParameterFileToXML.xsl) to the grid cell file: a block per subbasin, a cell a line. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" encoding="iso-8859-1"/>
  <xsl:variable name="nl" select="'&#10;'"/>

  <xsl:template match="/GridCells">
    <xsl:value-of select="concat('Parameter Order: Xcoord Ycoord TravelLength Area', $nl, 'End:', $nl, $nl)"/>
    <xsl:for-each select="Subbasin">
      <xsl:value-of select="concat('Subbasin: ', @Name, $nl)"/>
      <xsl:for-each select="Cell">
        <xsl:value-of select="concat('     Grid Cell: ', @X, ' ', @Y, ' ', @TravelLength, ' ', @Area, $nl)"/>
      </xsl:for-each>
      <xsl:value-of select="concat('End:', $nl, $nl)"/>
    </xsl:for-each>
  </xsl:template>

</xsl:stylesheet>
