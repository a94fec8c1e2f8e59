using System;
using System.Xml;
using System.Xml.Serialization;

// CFDI de Retenciones e información de pagos 2.0 (retencionpagov2.xsd): los miembros que usa
// el motor.
namespace TalriNex.Retenciones20
{
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/esquemas/retencionpago/2")]
    [XmlRoot(Namespace = "http://www.sat.gob.mx/esquemas/retencionpago/2", IsNullable = false)]
    public class Retenciones
    {
        public RetencionesEmisor Emisor { get; set; }
        public RetencionesReceptor Receptor { get; set; }
        public RetencionesComplemento Complemento { get; set; }
        [XmlAttribute] public string Sello { get; set; }
        [XmlAttribute] public string Certificado { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/esquemas/retencionpago/2")]
    public class RetencionesEmisor
    {
        [XmlAttribute] public string RfcE { get; set; }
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
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/esquemas/retencionpago/2")]
    public class RetencionesReceptorExtranjero
    {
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
