using System;
using System.Xml;
using System.Xml.Serialization;

// CFDI de Retenciones e información de pagos 2.0 (retencionpagov2.xsd): los miembros que usan
// el motor y el trabajo Factura de la parte VB (modCFD.Retenciones.vb), en el orden del esquema.
namespace TalriNex.Retenciones20
{
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/esquemas/retencionpago/2")]
    [XmlRoot(Namespace = "http://www.sat.gob.mx/esquemas/retencionpago/2", IsNullable = false)]
    public class Retenciones
    {
        public RetencionesCfdiRetenRelacionados CfdiRetenRelacionados { get; set; }
        public RetencionesEmisor Emisor { get; set; }
        public RetencionesReceptor Receptor { get; set; }
        public RetencionesPeriodo Periodo { get; set; }
        public RetencionesTotales Totales { get; set; }
        public RetencionesComplemento Complemento { get; set; }
        [XmlAttribute] public string Version { get; set; } = "2.0";
        [XmlAttribute] public string FolioInt { get; set; }
        [XmlAttribute] public string Sello { get; set; }
        [XmlAttribute] public string NoCertificado { get; set; }
        [XmlAttribute] public string Certificado { get; set; }
        [XmlAttribute] public string FechaExp { get; set; }
        [XmlAttribute] public string LugarExpRetenc { get; set; }
        [XmlAttribute] public string CveRetenc { get; set; }
        [XmlAttribute] public string DescRetenc { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/esquemas/retencionpago/2")]
    public class RetencionesCfdiRetenRelacionados
    {
        [XmlAttribute] public string TipoRelacion { get; set; }
        [XmlAttribute] public string UUID { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/esquemas/retencionpago/2")]
    public class RetencionesEmisor
    {
        [XmlAttribute] public string RfcE { get; set; }
        [XmlAttribute] public string NomDenRazSocE { get; set; }
        [XmlAttribute] public string RegimenFiscalE { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/esquemas/retencionpago/2")]
    public class RetencionesReceptor
    {
        [XmlElement("Extranjero", typeof(RetencionesReceptorExtranjero))]
        [XmlElement("Nacional", typeof(RetencionesReceptorNacional))]
        public object Item { get; set; }
        [XmlAttribute] public RetencionesReceptorNacionalidadR NacionalidadR { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/esquemas/retencionpago/2")]
    public enum RetencionesReceptorNacionalidadR
    {
        Nacional,
        Extranjero,
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/esquemas/retencionpago/2")]
    public class RetencionesReceptorNacional
    {
        [XmlAttribute] public string RfcR { get; set; }
        [XmlAttribute] public string NomDenRazSocR { get; set; }
        [XmlAttribute] public string CurpR { get; set; }
        [XmlAttribute] public string DomicilioFiscalR { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/esquemas/retencionpago/2")]
    public class RetencionesReceptorExtranjero
    {
        [XmlAttribute] public string NumRegIdTribR { get; set; }
        [XmlAttribute] public string NomDenRazSocR { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/esquemas/retencionpago/2")]
    public class RetencionesPeriodo
    {
        [XmlAttribute] public string MesIni { get; set; }
        [XmlAttribute] public string MesFin { get; set; }
        [XmlAttribute] public string Ejercicio { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/esquemas/retencionpago/2")]
    public class RetencionesTotales
    {
        [XmlElement("ImpRetenidos")] public RetencionesTotalesImpRetenidos[] ImpRetenidos { get; set; }
        [XmlAttribute] public decimal MontoTotOperacion { get; set; }
        [XmlAttribute] public decimal MontoTotGrav { get; set; }
        [XmlAttribute] public decimal MontoTotExent { get; set; }
        [XmlAttribute] public decimal MontoTotRet { get; set; }
        [XmlAttribute] public decimal UtilidadBimestral { get; set; }
        [XmlIgnore] public bool UtilidadBimestralSpecified { get; set; }
        [XmlAttribute] public decimal ISRCorrespondiente { get; set; }
        [XmlIgnore] public bool ISRCorrespondienteSpecified { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/esquemas/retencionpago/2")]
    public class RetencionesTotalesImpRetenidos
    {
        [XmlAttribute] public decimal BaseRet { get; set; }
        [XmlIgnore] public bool BaseRetSpecified { get; set; }
        [XmlAttribute] public string ImpuestoRet { get; set; }
        [XmlAttribute] public decimal MontoRet { get; set; }
        [XmlAttribute] public string TipoPagoRet { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/esquemas/retencionpago/2")]
    public class RetencionesComplemento
    {
        [XmlAnyElement]
        public XmlElement[] Any { get; set; }
    }

    public static class Timbrado
    {
        /// <summary>
        /// Complementos de un CFDI de Retenciones que el motor sabe declarar.
        /// </summary>
        [Flags]
        public enum ComplementosRetenciones
        {
            ninguno = 0,
            Dividendos = 1,
            Pagosaextranjeros = 2,
        }
    }
}
