<?xml version="1.0" encoding="utf-8"?>
<!-- Used by GetItem.GetItemConfig (bin/GetItemConfig.xslt): turns the FOR XML AUTO rows of the
     configuration query into an AML result. Input: /root/Info/ITs/Tn (@name = ItemType name,
     @typeId), /root/Info/Props/Fn (@name = property name, @nts = alias of the Item under that
     property, @knp = its keyed_name field), /root/AML/T1/Fn values with nested Tn: @r='1' marks a
     relationship, otherwise the Item of an item property; @k='1' marks one fetched for its keyed_name
     alone, which answers as the plain get does (id as text, keyed_name and type attributes).
     Output: Envelope/Body/Result/Item with properties and Relationships. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" omit-xml-declaration="yes"/>
  <xsl:key name="it" match="/root/Info/ITs/*" use="local-name()"/>
  <xsl:key name="prop" match="/root/Info/Props/*" use="local-name()"/>
  <xsl:key name="nts" match="/root/Info/Props/*" use="@nts"/>

  <xsl:template match="/">
    <Envelope>
      <Body>
        <Result>
          <xsl:apply-templates select="root/AML/*" mode="item"/>
        </Result>
      </Body>
    </Envelope>
  </xsl:template>

  <xsl:template match="*" mode="item">
    <xsl:variable name="it" select="key('it', local-name())"/>
    <xsl:variable name="idField" select="*[key('prop', local-name())/@name = 'id']"/>
    <Item type="{$it/@name}" typeId="{$it/@typeId}">
      <xsl:if test="$idField">
        <xsl:attribute name="id"><xsl:value-of select="$idField"/></xsl:attribute>
      </xsl:if>
      <xsl:for-each select="*[key('prop', local-name())]">
        <xsl:variable name="p" select="key('prop', local-name())"/>
        <xsl:variable name="sub" select="../*[local-name() = $p/@nts]"/>
        <xsl:element name="{$p/@name}">
          <xsl:choose>
            <xsl:when test="$p/@nts and $sub/@k = '1'">
              <xsl:attribute name="keyed_name"><xsl:value-of select="$sub/*[local-name() = $p/@knp]"/></xsl:attribute>
              <xsl:attribute name="type"><xsl:value-of select="key('it', $p/@nts)/@name"/></xsl:attribute>
              <xsl:value-of select="."/>
            </xsl:when>
            <xsl:when test="$p/@nts and $sub">
              <xsl:apply-templates select="$sub" mode="item"/>
            </xsl:when>
            <xsl:otherwise>
              <xsl:value-of select="."/>
            </xsl:otherwise>
          </xsl:choose>
        </xsl:element>
      </xsl:for-each>
      <xsl:if test="*[@r = '1']">
        <Relationships>
          <xsl:apply-templates select="*[@r = '1']" mode="item"/>
        </Relationships>
      </xsl:if>
    </Item>
  </xsl:template>
</xsl:stylesheet>
