<?xml version="1.0" encoding="utf-8"?>
<!--
  Topic page for the VBForm document that Processor saves as xml\<name>.xml: the caption as title
  and heading, the form picture with an image map of the controls' HotSpot areas, then the menus,
  toolbars, controls and status bars, each item under an anchor named by its Bookmark.
  A control with its own picture (frame, toolbar, status bar, tab page) shows it too; the map of
  a picture holds the controls whose HotSpot is measured from it, those whose nearest ancestor
  with a PicFileName it belongs to.
-->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" indent="yes"/>

  <xsl:template match="/VBForm">
    <html>
      <head>
        <title><xsl:value-of select="@Text"/></title>
      </head>
      <body>
        <h1><xsl:value-of select="@Text"/></h1>
        <xsl:if test="string(@Description)">
          <p><xsl:value-of select="@Description"/></p>
        </xsl:if>
        <p><xsl:call-template name="picture"/></p>
        <xsl:apply-templates select="Menus"><xsl:with-param name="title">Menus</xsl:with-param></xsl:apply-templates>
        <xsl:apply-templates select="ToolBars"><xsl:with-param name="title">Toolbars</xsl:with-param></xsl:apply-templates>
        <xsl:apply-templates select="Controls"><xsl:with-param name="title">Controls</xsl:with-param></xsl:apply-templates>
        <xsl:apply-templates select="StatusBars"><xsl:with-param name="title">Status bars</xsl:with-param></xsl:apply-templates>
      </body>
    </html>
  </xsl:template>

  <xsl:template match="Menus|ToolBars|Controls|StatusBars">
    <xsl:param name="title"/>
    <xsl:if test="*">
      <h2><xsl:value-of select="$title"/></h2>
      <ul><xsl:apply-templates select="*" mode="item"/></ul>
    </xsl:if>
  </xsl:template>

  <!-- A control, menu (item), toolbar button, status bar panel or tab page, and its children. -->
  <xsl:template match="*" mode="item">
    <li>
      <a>
        <xsl:attribute name="name">
          <xsl:choose>
            <xsl:when test="@Bookmark"><xsl:value-of select="@Bookmark"/></xsl:when>
            <xsl:otherwise><xsl:value-of select="@Name"/></xsl:otherwise>
          </xsl:choose>
        </xsl:attribute>
        <b><xsl:value-of select="@Caption"/></b>
      </a>
      <xsl:if test="string(@Description)"> - <xsl:value-of select="@Description"/></xsl:if>
      <xsl:if test="@PicFileName"><br/><xsl:call-template name="picture"/></xsl:if>
      <xsl:if test="Controls/*|MenuItems/*">
        <ul><xsl:apply-templates select="Controls/*|MenuItems/*" mode="item"/></ul>
      </xsl:if>
    </li>
  </xsl:template>

  <xsl:template name="picture">
    <xsl:variable name="areas" select=".//*[@HotSpot][generate-id(ancestor::*[@PicFileName][1]) = generate-id(current())]"/>
    <img src="{translate(@PicFileName, '\', '/')}" alt="{@Caption}{@Text}" border="0">
      <xsl:if test="$areas">
        <xsl:attribute name="usemap">#<xsl:value-of select="generate-id()"/></xsl:attribute>
      </xsl:if>
    </img>
    <xsl:if test="$areas">
      <map name="{generate-id()}">
        <xsl:for-each select="$areas">
          <area shape="rect" coords="{@HotSpot}" href="#{@Bookmark}" alt="{@Caption}" title="{@Caption}"/>
        </xsl:for-each>
      </map>
    </xsl:if>
  </xsl:template>
</xsl:stylesheet>
