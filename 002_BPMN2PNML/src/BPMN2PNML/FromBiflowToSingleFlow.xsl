<?xml version="1.0" encoding="utf-8"?>
<!-- Copies its input and turns each biflow arc into one inflow arc (place to transition) and one
     outflow arc (transition to place); any other input passes unchanged. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:template match="@*|node()">
    <xsl:copy>
      <xsl:apply-templates select="@*|node()"/>
    </xsl:copy>
  </xsl:template>

  <xsl:template match="arc[normalize-space(type/text)='biflow']">
    <xsl:variable name="sourceIsPlace" select="boolean(//place[@id=current()/@source] | //referencePlace[@id=current()/@source])"/>
    <xsl:variable name="place" select="@source[$sourceIsPlace] | @target[not($sourceIsPlace)]"/>
    <xsl:variable name="transition" select="@target[$sourceIsPlace] | @source[not($sourceIsPlace)]"/>
    <arc id="{@id}" source="{$place}" target="{$transition}">
      <xsl:apply-templates select="node()[not(self::type)]"/>
    </arc>
    <arc id="{@id}-out" source="{$transition}" target="{$place}">
      <xsl:apply-templates select="node()[not(self::type)]"/>
    </arc>
  </xsl:template>
</xsl:stylesheet>
