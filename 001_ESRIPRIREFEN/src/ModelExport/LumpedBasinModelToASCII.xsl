<?xml version="1.0" encoding="utf-8"?>
<!--
  Basin model (LumpedBasinModelToXML.xsl) to the basin file: the basin's header, then one block
  per element with its canvas position, the element downstream and its parameters.
-->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" encoding="iso-8859-1"/>
  <xsl:variable name="nl" select="'&#10;'"/>

  <xsl:template match="/BasinModel">
    <xsl:value-of select="concat('Basin: ', @Name, $nl)"/>
    <xsl:value-of select="concat('     Description: Basin model of the map ', @Name, $nl)"/>
    <xsl:value-of select="concat('     Unit System: ', @UnitSystem, $nl)"/>
    <xsl:apply-templates select="@GridCellFile"/>
    <xsl:value-of select="concat('End:', $nl, $nl)"/>
    <xsl:apply-templates select="*"/>
  </xsl:template>

  <xsl:template match="@GridCellFile">
    <xsl:value-of select="concat('     Grid Cell File: ', ., $nl)"/>
  </xsl:template>

  <xsl:template match="*">
    <xsl:value-of select="concat(local-name(), ': ', @Name, $nl)"/>
    <xsl:value-of select="concat('     Canvas X: ', @CanvasX, $nl, '     Canvas Y: ', @CanvasY, $nl)"/>
    <xsl:if test="@FromCanvasX != ''">
      <xsl:value-of select="concat('     From Canvas X: ', @FromCanvasX, $nl, '     From Canvas Y: ', @FromCanvasY, $nl)"/>
    </xsl:if>
    <xsl:for-each select="Parameter">
      <xsl:value-of select="concat('     ', @Name, ': ', @Value, $nl)"/>
    </xsl:for-each>
    <xsl:if test="@Downstream != ''">
      <xsl:value-of select="concat('     Downstream: ', @Downstream, $nl)"/>
    </xsl:if>
    <xsl:value-of select="concat('End:', $nl, $nl)"/>
  </xsl:template>

</xsl:stylesheet>
