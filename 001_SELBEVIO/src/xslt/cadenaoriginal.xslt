<?xml version="1.0" encoding="UTF-8"?>
<!--
  Cadena original (Anexo 20 del SAT): "||" + los valores de los atributos en el orden del
  documento, separados por "|", con los espacios normalizados, + "||". Un atributo opcional que
  no está no aparece. No entran el Sello y el Certificado del nodo raíz, el SelloSAT, la Addenda,
  los atributos calificados (xsi:schemaLocation) ni el Timbre Fiscal Digital dentro del
  Complemento, que tiene su propia cadena. En los Impuestos del comprobante van primero las
  retenciones y su total, luego los traslados y su total.
  La misma hoja sirve para el CFDI 4.0 y sus complementos, para Retenciones 2.0 y para el Timbre
  Fiscal Digital 1.1.
-->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" version="1.0" encoding="UTF-8" indent="no"/>

  <xsl:template match="/">|<xsl:apply-templates select="*"/>||</xsl:template>

  <xsl:template match="/*">
    <xsl:apply-templates select="@*[local-name() != 'Sello' and local-name() != 'Certificado' and local-name() != 'SelloSAT']"/>
    <xsl:apply-templates select="*[local-name() != 'Addenda']"/>
  </xsl:template>

  <xsl:template match="/*/*[local-name() = 'Impuestos']">
    <xsl:apply-templates select="*[local-name() = 'Retenciones']"/>
    <xsl:apply-templates select="@TotalImpuestosRetenidos"/>
    <xsl:apply-templates select="*[local-name() = 'Traslados']"/>
    <xsl:apply-templates select="@TotalImpuestosTrasladados"/>
  </xsl:template>

  <xsl:template match="*[local-name() = 'Complemento']/*[local-name() = 'TimbreFiscalDigital']"/>

  <xsl:template match="*">
    <xsl:apply-templates select="@*"/>
    <xsl:apply-templates select="*"/>
  </xsl:template>

  <xsl:template match="@*">
    <xsl:if test="namespace-uri() = ''">|<xsl:value-of select="normalize-space(.)"/></xsl:if>
  </xsl:template>
</xsl:stylesheet>
