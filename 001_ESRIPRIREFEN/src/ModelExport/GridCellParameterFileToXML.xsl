<?xml version="1.0" encoding="utf-8"?>
<!--
  Dump of the grid cell pieces (see GridCellParameterFileControl.xml) to the grid cells of each
  subbasin: a piece's cell (CELL_X, CELL_Y), its travel length to the outlet (FLOWLENGTH) and its
  area (MOD_AREA), grouped by the subbasin NAME it lies in.
-->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" indent="yes"/>
  <xsl:key name="subbasin" match="Layer[@Name='GridCellIntersect']/Row" use="NAME"/>

  <xsl:template match="/Dump">
    <GridCells>
      <xsl:for-each select="Layer[@Name='GridCellIntersect']/Row[generate-id() = generate-id(key('subbasin', NAME)[1])]">
        <Subbasin Name="{NAME}">
          <xsl:for-each select="key('subbasin', NAME)">
            <Cell X="{CELL_X}" Y="{CELL_Y}" TravelLength="{FLOWLENGTH}" Area="{MOD_AREA}"/>
          </xsl:for-each>
        </Subbasin>
      </xsl:for-each>
    </GridCells>
  </xsl:template>

</xsl:stylesheet>
