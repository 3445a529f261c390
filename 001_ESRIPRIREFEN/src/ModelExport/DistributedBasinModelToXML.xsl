<?xml version="1.0" encoding="utf-8"?>
<!-- The distributed basin model is the basin model whose dump also holds the grid cells. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:import href="LumpedBasinModelToXML.xsl"/>
</xsl:stylesheet>
