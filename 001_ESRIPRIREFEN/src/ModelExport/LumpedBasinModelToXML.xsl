<?xml version="1.0" encoding="utf-8"?>
<!--
  Dump of the map's layers (see LumpedBasinModelControl.xml) to the basin model: one element per
  schematic node and reach (HMSNode, HMSLink), each with its canvas position, the name of the
  element it drains to and its parameters. A subbasin's area and methods come from its Subbasin
  feature (HMSNode FEATUREID = HYDROID), a reach's method from its River feature; the method's
  parameters come from the row of the method's model table whose FEATUREID is the feature's
  HYDROID (Prepare Data for Model Export).
-->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" indent="yes"/>

  <xsl:key name="node" match="Layer[@Name='HMSNode']/Row" use="HYDROID"/>
  <xsl:key name="linkFrom" match="Layer[@Name='HMSLink']/Row" use="FROMNODEID"/>
  <xsl:key name="feature" match="Layer[@Name='Subbasin' or @Name='River']/Row" use="concat(../@Name, ':', HYDROID)"/>
  <xsl:key name="parameters" match="Layer/Row" use="concat(../@Name, ':', FEATUREID)"/>

  <xsl:template match="/Dump">
    <BasinModel Name="{@Map}">
      <xsl:attribute name="UnitSystem">
        <xsl:choose>
          <xsl:when test="Layer[@Name='BasinHeader']/Row[1]/PROJUNIT != ''">
            <xsl:value-of select="Layer[@Name='BasinHeader']/Row[1]/PROJUNIT"/>
          </xsl:when>
          <xsl:otherwise>English</xsl:otherwise>
        </xsl:choose>
      </xsl:attribute>
      <!-- With grid cells (the distributed model), the grid cell file written beside the basin file. -->
      <xsl:if test="Layer[@Name='GridCellIntersect']/Row">
        <xsl:attribute name="GridCellFile"><xsl:value-of select="concat(translate(@Map, ' ', '_'), '.mod')"/></xsl:attribute>
      </xsl:if>
      <xsl:apply-templates select="Layer[@Name='HMSNode']/Row[SCHEMAROLE = 1]"/>
      <xsl:apply-templates select="Layer[@Name='HMSLink']/Row[LINKTYPE = 2]"/>
      <xsl:apply-templates select="Layer[@Name='HMSNode']/Row[SCHEMAROLE != 1]"/>
    </BasinModel>
  </xsl:template>

  <!-- A subbasin drains along its basin link to the node at the link's end. -->
  <xsl:template match="Layer[@Name='HMSNode']/Row[SCHEMAROLE = 1]" priority="1">
    <xsl:variable name="basin" select="key('feature', concat('Subbasin:', FEATUREID))"/>
    <Subbasin Name="{NAME}" CanvasX="{CANVASX}" CanvasY="{CANVASY}" Downstream="{key('node', key('linkFrom', HYDROID)[LINKTYPE = 1]/TONODEID)/NAME}">
      <xsl:call-template name="parameter">
        <xsl:with-param name="name">Area</xsl:with-param>
        <xsl:with-param name="value" select="$basin/Area_HMS"/>
      </xsl:call-template>
      <xsl:call-template name="method">
        <xsl:with-param name="name">LossRate</xsl:with-param>
        <xsl:with-param name="method" select="$basin/LOSSMET"/>
        <xsl:with-param name="id" select="FEATUREID"/>
      </xsl:call-template>
      <xsl:call-template name="method">
        <xsl:with-param name="name">Transform</xsl:with-param>
        <xsl:with-param name="method" select="$basin/TRANSMET"/>
        <xsl:with-param name="id" select="FEATUREID"/>
      </xsl:call-template>
      <xsl:call-template name="method">
        <xsl:with-param name="name">Baseflow</xsl:with-param>
        <xsl:with-param name="method" select="$basin/BASEMET"/>
        <xsl:with-param name="id" select="FEATUREID"/>
      </xsl:call-template>
    </Subbasin>
  </xsl:template>

  <!-- A reach runs from its upstream node to the node at its end. -->
  <xsl:template match="Layer[@Name='HMSLink']/Row">
    <Reach Name="{NAME}" CanvasX="{CANVASX}" CanvasY="{CANVASY}" FromCanvasX="{FROMCANVASX}" FromCanvasY="{FROMCANVASY}" Downstream="{key('node', TONODEID)/NAME}">
      <xsl:call-template name="method">
        <xsl:with-param name="name">Route</xsl:with-param>
        <xsl:with-param name="method" select="key('feature', concat('River:', FEATUREID))/ROUTEMET"/>
        <xsl:with-param name="id" select="FEATUREID"/>
      </xsl:call-template>
    </Reach>
  </xsl:template>

  <!-- A junction, sink, source, reservoir or diversion drains into the reach that leaves it. -->
  <xsl:template match="Layer[@Name='HMSNode']/Row">
    <xsl:element name="{SRCTYPE}">
      <xsl:attribute name="Name"><xsl:value-of select="NAME"/></xsl:attribute>
      <xsl:attribute name="CanvasX"><xsl:value-of select="CANVASX"/></xsl:attribute>
      <xsl:attribute name="CanvasY"><xsl:value-of select="CANVASY"/></xsl:attribute>
      <xsl:attribute name="Downstream"><xsl:value-of select="key('linkFrom', HYDROID)[LINKTYPE = 2]/NAME"/></xsl:attribute>
    </xsl:element>
  </xsl:template>

  <xsl:template name="parameter">
    <xsl:param name="name"/>
    <xsl:param name="value"/>
    <xsl:if test="string($value) != ''">
      <Parameter Name="{$name}" Value="{$value}"/>
    </xsl:if>
  </xsl:template>

  <!-- The method and the parameters its model table holds for the feature. -->
  <xsl:template name="method">
    <xsl:param name="name"/>
    <xsl:param name="method"/>
    <xsl:param name="id"/>
    <xsl:if test="string($method) != ''">
      <Parameter Name="{$name}" Value="{$method}"/>
      <xsl:variable name="table">
        <xsl:choose>
          <xsl:when test="$name = 'LossRate' and $method = 'SCS'">LossRate_SCS</xsl:when>
          <xsl:when test="$name = 'LossRate' and $method = 'Initial+Constant'">LossRate_InitialConstant</xsl:when>
          <xsl:when test="$name = 'Transform' and $method = 'Clark'">Transform_Clark</xsl:when>
          <xsl:when test="$name = 'Transform' and $method = 'Modified Clark'">Transform_ModClark</xsl:when>
          <xsl:when test="$name = 'Transform' and $method = 'SCS'">Transform_SCS</xsl:when>
          <xsl:when test="$name = 'Baseflow' and $method = 'Recession'">Baseflow_Recession</xsl:when>
          <xsl:when test="$name = 'Route' and $method = 'Lag'">Route_Lag</xsl:when>
          <xsl:when test="$name = 'Route' and $method = 'Muskingum Cunge'">Route_MuskingumCunge</xsl:when>
          <xsl:when test="$name = 'Route' and $method = 'Kinematic Wave'">Route_KinematicWave</xsl:when>
          <xsl:when test="$name = 'Route' and $method = 'Muskingum'">Route_Muskingum</xsl:when>
        </xsl:choose>
      </xsl:variable>
      <xsl:apply-templates select="key('parameters', concat($table, ':', $id))[1]" mode="parameters">
        <xsl:with-param name="table" select="$table"/>
      </xsl:apply-templates>
    </xsl:if>
  </xsl:template>

  <!-- The model table fields under their names in the basin file (lags in minutes). -->
  <xsl:template match="Row" mode="parameters">
    <xsl:param name="table"/>
    <xsl:for-each select="PctImp | InitAbst | BasinCN | ILoss | ConstLoss | Tc | StoreCoeff | BasinLag | Recession | InitialFlo | Threshold | ChnShape | ReachLen | EnergySlp | ChnWidth | ChnSdSlp | ChnManN | MuskingumK | MuskingumX | MuskingumS">
      <xsl:variable name="key" select="local-name()"/>
      <xsl:call-template name="parameter">
        <xsl:with-param name="name">
          <xsl:choose>
            <xsl:when test="$key = 'PctImp'">Percent Impervious Area</xsl:when>
            <xsl:when test="$key = 'InitAbst'">Initial Abstraction</xsl:when>
            <xsl:when test="$key = 'BasinCN'">Curve Number</xsl:when>
            <xsl:when test="$key = 'ILoss'">Initial Loss</xsl:when>
            <xsl:when test="$key = 'ConstLoss'">Constant Loss Rate</xsl:when>
            <xsl:when test="$key = 'Tc'">Time of Concentration</xsl:when>
            <xsl:when test="$key = 'StoreCoeff'">Storage Coefficient</xsl:when>
            <xsl:when test="$key = 'BasinLag'">Lag</xsl:when>
            <xsl:when test="$key = 'Recession'">Recession Factor</xsl:when>
            <xsl:when test="$key = 'InitialFlo'">Initial Flow</xsl:when>
            <xsl:when test="$key = 'Threshold'">Threshold Flow</xsl:when>
            <xsl:when test="$key = 'ChnShape'">Channel</xsl:when>
            <xsl:when test="$key = 'ReachLen'">Length</xsl:when>
            <xsl:when test="$key = 'EnergySlp'">Energy Slope</xsl:when>
            <xsl:when test="$key = 'ChnWidth'">Width</xsl:when>
            <xsl:when test="$key = 'ChnSdSlp'">Side Slope</xsl:when>
            <xsl:when test="$key = 'ChnManN'">Mannings n</xsl:when>
            <xsl:when test="$key = 'MuskingumK'">Muskingum K</xsl:when>
            <xsl:when test="$key = 'MuskingumX'">Muskingum X</xsl:when>
            <xsl:when test="$key = 'MuskingumS'">Muskingum Steps</xsl:when>
          </xsl:choose>
        </xsl:with-param>
        <xsl:with-param name="value">
          <xsl:choose>
            <xsl:when test="$key = 'BasinLag' and $table = 'Transform_SCS'"><xsl:value-of select=". * 60"/></xsl:when>
            <xsl:otherwise><xsl:value-of select="."/></xsl:otherwise>
          </xsl:choose>
        </xsl:with-param>
      </xsl:call-template>
    </xsl:for-each>
  </xsl:template>

</xsl:stylesheet>
