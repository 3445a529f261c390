<?xml version="1.0" encoding="utf-8"?>
<!-- The distributed basin model is written as the basin model is, with its grid cell file. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:import href="LumpedBasinModelToASCII.xsl"/>
</xsl:stylesheet>
