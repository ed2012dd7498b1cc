<?xml version="1.0" encoding="utf-8"?>
<!-- BPMN process elements to PNML: each process becomes a net and each sub-process a page. Tasks
     and events become transitions, exclusive and event-based gateways XOR transitions, other
     gateways plain transitions. Each sequence flow becomes a place with an arc from the flow's
     source and an arc to its target. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform"
    xmlns:bpmn="http://www.omg.org/spec/BPMN/20100524/MODEL"
    xmlns:bpmndi="http://www.omg.org/spec/BPMN/20100524/DI"
    xmlns:dc="http://www.omg.org/spec/DD/20100524/DC"
    exclude-result-prefixes="bpmn bpmndi dc">

  <xsl:template match="/">
    <pnml>
      <xsl:apply-templates select="//bpmn:process"/>
    </pnml>
  </xsl:template>

  <xsl:template match="bpmn:process">
    <net id="{@id}">
      <xsl:call-template name="name"/>
      <xsl:call-template name="content"/>
    </net>
  </xsl:template>

  <xsl:template name="content">
    <xsl:apply-templates select="bpmn:*"/>
  </xsl:template>

  <xsl:template name="name">
    <xsl:if test="@name">
      <name><text><xsl:value-of select="@name"/></text></name>
    </xsl:if>
  </xsl:template>

  <xsl:template name="graphics">
    <xsl:variable name="bounds" select="//bpmndi:BPMNShape[@bpmnElement=current()/@id]/dc:Bounds"/>
    <xsl:if test="$bounds">
      <graphics>
        <position x="{round($bounds/@x + $bounds/@width div 2)}" y="{round($bounds/@y + $bounds/@height div 2)}"/>
        <dimension x="{round($bounds/@width)}" y="{round($bounds/@height)}"/>
      </graphics>
    </xsl:if>
  </xsl:template>

  <!-- Anything else (lanes, data, annotations) has no place in the net. -->
  <xsl:template match="bpmn:*"/>

  <xsl:template match="bpmn:task | bpmn:userTask | bpmn:serviceTask | bpmn:scriptTask | bpmn:manualTask
      | bpmn:sendTask | bpmn:receiveTask | bpmn:businessRuleTask | bpmn:callActivity
      | bpmn:startEvent | bpmn:endEvent | bpmn:intermediateCatchEvent | bpmn:intermediateThrowEvent
      | bpmn:parallelGateway | bpmn:inclusiveGateway | bpmn:complexGateway">
    <transition id="{@id}">
      <xsl:call-template name="name"/>
      <xsl:call-template name="graphics"/>
    </transition>
  </xsl:template>

  <xsl:template match="bpmn:exclusiveGateway | bpmn:eventBasedGateway">
    <transition id="{@id}">
      <xsl:call-template name="name"/>
      <xsl:call-template name="graphics"/>
      <type><text>XOR</text></type>
    </transition>
  </xsl:template>

  <xsl:template match="bpmn:subProcess">
    <page id="{@id}">
      <xsl:call-template name="name"/>
      <xsl:call-template name="graphics"/>
      <xsl:call-template name="content"/>
    </page>
  </xsl:template>

  <xsl:template match="bpmn:sequenceFlow">
    <place id="{@id}">
      <xsl:call-template name="name"/>
    </place>
    <arc id="{@id}-in" source="{@sourceRef}" target="{@id}"/>
    <arc id="{@id}-out" source="{@id}" target="{@targetRef}"/>
  </xsl:template>
</xsl:stylesheet>
