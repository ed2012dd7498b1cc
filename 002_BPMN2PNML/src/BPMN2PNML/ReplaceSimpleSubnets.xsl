<?xml version="1.0" encoding="utf-8"?>
<!-- Replaces each page that is a simple chain by its contents, joined in place: an arc into the
     page goes to the chain's first node and an arc out of it leaves from the chain's last node.
     A page is a simple chain when it holds no page and each of its nodes has at most one arc in
     and one arc out within the page, with exactly one node that no arc enters and one that no
     arc leaves. Other pages are copied unchanged. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:template match="@*|node()">
    <xsl:copy>
      <xsl:apply-templates select="@*|node()"/>
    </xsl:copy>
  </xsl:template>

  <!-- The first node (no arc enters it) and last node (no arc leaves it) of a page's chain. -->
  <xsl:template name="first">
    <xsl:param name="page"/>
    <xsl:value-of select="$page/*[@id and not(self::arc)][not(@id = $page/arc/@target)]/@id"/>
  </xsl:template>
  <xsl:template name="last">
    <xsl:param name="page"/>
    <xsl:value-of select="$page/*[@id and not(self::arc)][not(@id = $page/arc/@source)]/@id"/>
  </xsl:template>

  <xsl:template name="isSimple">
    <xsl:param name="page"/>
    <xsl:variable name="nodes" select="$page/*[@id and not(self::arc)]"/>
    <xsl:if test="not($page/page) and count($nodes[not(@id = $page/arc/@target)]) = 1
        and count($nodes[not(@id = $page/arc/@source)]) = 1
        and not($page/arc[@target = following-sibling::arc/@target] or $page/arc[@source = following-sibling::arc/@source])">yes</xsl:if>
  </xsl:template>

  <xsl:template match="page">
    <xsl:variable name="simple">
      <xsl:call-template name="isSimple"><xsl:with-param name="page" select="."/></xsl:call-template>
    </xsl:variable>
    <xsl:choose>
      <xsl:when test="$simple = 'yes'">
        <xsl:apply-templates select="*[not(self::name or self::graphics or self::description or self::toolspecific)]"/>
      </xsl:when>
      <xsl:otherwise>
        <xsl:copy><xsl:apply-templates select="@*|node()"/></xsl:copy>
      </xsl:otherwise>
    </xsl:choose>
  </xsl:template>

  <!-- An arc whose source or target is a simple page is joined to that page's chain. -->
  <xsl:template match="arc">
    <xsl:variable name="sourcePage" select="//page[@id = current()/@source]"/>
    <xsl:variable name="targetPage" select="//page[@id = current()/@target]"/>
    <xsl:variable name="sourceSimple">
      <xsl:if test="$sourcePage"><xsl:call-template name="isSimple"><xsl:with-param name="page" select="$sourcePage"/></xsl:call-template></xsl:if>
    </xsl:variable>
    <xsl:variable name="targetSimple">
      <xsl:if test="$targetPage"><xsl:call-template name="isSimple"><xsl:with-param name="page" select="$targetPage"/></xsl:call-template></xsl:if>
    </xsl:variable>
    <arc>
      <xsl:apply-templates select="@*"/>
      <xsl:if test="$sourceSimple = 'yes'">
        <xsl:attribute name="source"><xsl:call-template name="last"><xsl:with-param name="page" select="$sourcePage"/></xsl:call-template></xsl:attribute>
      </xsl:if>
      <xsl:if test="$targetSimple = 'yes'">
        <xsl:attribute name="target"><xsl:call-template name="first"><xsl:with-param name="page" select="$targetPage"/></xsl:call-template></xsl:attribute>
      </xsl:if>
      <xsl:apply-templates select="node()"/>
    </arc>
  </xsl:template>
</xsl:stylesheet>
