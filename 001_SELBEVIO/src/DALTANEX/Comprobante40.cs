/*
 * Maps an electronic invoice to XML through XmlSerializer. Comprobante is the root, with global
 * information, related documents, issuer, receiver, line items, taxes and a complement slot as
 * child elements in that order, and scalar data as attributes. Optional numeric attributes follow
 * the XxxSpecified pattern: a bool flag marked XmlIgnore decides whether the attribute is written
 * and is set on read when the attribute is present. The complement slot holds raw XmlElement
 * nodes, so complements with their own XmlRoot can be serialized separately and attached there.
 * TimbreFiscalDigital is a separate root in its own namespace.
 */
using System.Xml;
using System.Xml.Serialization;

// Clases del CFDI 4.0 (cfdv40.xsd) al estilo de xsd.exe; los atributos van en el orden del
// esquema, que es el orden de la cadena original. Los catálogos del SAT son texto.
namespace DALTANEX
{
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/cfd/4")]
    [XmlRoot(Namespace = "http://www.sat.gob.mx/cfd/4", IsNullable = false)]
    public class Comprobante
    {
        /// <summary>
        /// Null leaves InformacionGlobal out; the same holds for each single child element below.
        /// </summary>
        public ComprobanteInformacionGlobal InformacionGlobal { get; set; }
        /// <summary>
        /// Each group becomes its own CfdiRelacionados element with no wrapper, so several relation
        /// types can sit side by side.
        /// </summary>
        [XmlElement("CfdiRelacionados")]
        public ComprobanteCfdiRelacionados[] CfdiRelacionados { get; set; }
        public ComprobanteEmisor Emisor { get; set; }
        public ComprobanteReceptor Receptor { get; set; }
        /// <summary>
        /// Written as a Conceptos wrapper with one Concepto per item. An empty array still produces
        /// an empty Conceptos element, while null omits it.
        /// </summary>
        [XmlArrayItem("Concepto", IsNullable = false)]
        public ComprobanteConcepto[] Conceptos { get; set; }
        public ComprobanteImpuestos Impuestos { get; set; }
        public ComprobanteComplemento Complemento { get; set; }

        [XmlAttribute] public string Version { get; set; } = "4.0";
        [XmlAttribute] public string Serie { get; set; }
        [XmlAttribute] public string Folio { get; set; }
        /// <summary>
        /// Fecha is a string, so the caller supplies the exact text; the serializer does no date
        /// formatting for it.
        /// </summary>
        [XmlAttribute] public string Fecha { get; set; }
        /// <summary>
        /// Sello, NoCertificado and Certificado are omitted while null, so an object serialized
        /// before they are assigned has none of them.
        /// </summary>
        [XmlAttribute] public string Sello { get; set; }
        [XmlAttribute] public string FormaPago { get; set; }
        [XmlAttribute] public string NoCertificado { get; set; }
        [XmlAttribute] public string Certificado { get; set; }
        [XmlAttribute] public string CondicionesDePago { get; set; }
        /// <summary>
        /// SubTotal and Total have no flags and are always written with the decimal's own scale:
        /// 100m gives "100" and 100.00m gives "100.00".
        /// </summary>
        [XmlAttribute] public decimal SubTotal { get; set; }
        [XmlAttribute] public decimal Descuento { get; set; }
        /// <summary>
        /// Descuento appears only while this is true; with the flag false a non-zero Descuento is
        /// silently dropped.
        /// </summary>
        [XmlIgnore] public bool DescuentoSpecified { get; set; }
        [XmlAttribute] public string Moneda { get; set; }
        [XmlAttribute] public decimal TipoCambio { get; set; }
        [XmlIgnore] public bool TipoCambioSpecified { get; set; }
        [XmlAttribute] public decimal Total { get; set; }
        [XmlAttribute] public string TipoDeComprobante { get; set; }
        [XmlAttribute] public string Exportacion { get; set; }
        [XmlAttribute] public string MetodoPago { get; set; }
        [XmlAttribute] public string LugarExpedicion { get; set; }
        [XmlAttribute] public string Confirmacion { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/cfd/4")]
    public class ComprobanteInformacionGlobal
    {
        [XmlAttribute] public string Periodicidad { get; set; }
        [XmlAttribute] public string Meses { get; set; }
        /// <summary>
        /// A short, so any year up to 32767 fits; it is always written because it has no flag.
        /// </summary>
        [XmlAttribute] public short Año { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/cfd/4")]
    public class ComprobanteCfdiRelacionados
    {
        [XmlElement("CfdiRelacionado")]
        public ComprobanteCfdiRelacionadosCfdiRelacionado[] CfdiRelacionado { get; set; }
        [XmlAttribute] public string TipoRelacion { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/cfd/4")]
    public class ComprobanteCfdiRelacionadosCfdiRelacionado
    {
        [XmlAttribute] public string UUID { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/cfd/4")]
    public class ComprobanteEmisor
    {
        [XmlAttribute] public string Rfc { get; set; }
        [XmlAttribute] public string Nombre { get; set; }
        [XmlAttribute] public string RegimenFiscal { get; set; }
        [XmlAttribute] public string FacAtrAdquirente { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/cfd/4")]
    public class ComprobanteReceptor
    {
        [XmlAttribute] public string Rfc { get; set; }
        [XmlAttribute] public string Nombre { get; set; }
        [XmlAttribute] public string DomicilioFiscalReceptor { get; set; }
        [XmlAttribute] public string ResidenciaFiscal { get; set; }
        [XmlAttribute] public string NumRegIdTrib { get; set; }
        [XmlAttribute] public string RegimenFiscalReceptor { get; set; }
        [XmlAttribute] public string UsoCFDI { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/cfd/4")]
    public class ComprobanteConcepto
    {
        public ComprobanteConceptoImpuestos Impuestos { get; set; }

        [XmlAttribute] public string ClaveProdServ { get; set; }
        [XmlAttribute] public string NoIdentificacion { get; set; }
        [XmlAttribute] public decimal Cantidad { get; set; }
        [XmlAttribute] public string ClaveUnidad { get; set; }
        [XmlAttribute] public string Unidad { get; set; }
        [XmlAttribute] public string Descripcion { get; set; }
        [XmlAttribute] public decimal ValorUnitario { get; set; }
        [XmlAttribute] public decimal Importe { get; set; }
        /// <summary>
        /// The concept-level Descuento follows the same flag rule as the one on Comprobante.
        /// </summary>
        [XmlAttribute] public decimal Descuento { get; set; }
        [XmlIgnore] public bool DescuentoSpecified { get; set; }
        [XmlAttribute] public string ObjetoImp { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/cfd/4")]
    public class ComprobanteConceptoImpuestos
    {
        /// <summary>
        /// Within a concept, Traslados is written before Retenciones, the reverse of the order in
        /// ComprobanteImpuestos. Element order follows declaration order, so swapping the
        /// properties changes the output.
        /// </summary>
        [XmlArrayItem("Traslado", IsNullable = false)]
        public ComprobanteConceptoImpuestosTraslado[] Traslados { get; set; }
        [XmlArrayItem("Retencion", IsNullable = false)]
        public ComprobanteConceptoImpuestosRetencion[] Retenciones { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/cfd/4")]
    public class ComprobanteConceptoImpuestosTraslado
    {
        [XmlAttribute] public decimal Base { get; set; }
        [XmlAttribute] public string Impuesto { get; set; }
        [XmlAttribute] public string TipoFactor { get; set; }
        [XmlAttribute] public decimal TasaOCuota { get; set; }
        /// <summary>
        /// The rate and the amount of a transfer are each optional: leave a flag false to omit that
        /// attribute. Base is always written, and Impuesto and TipoFactor whenever non-null.
        /// </summary>
        [XmlIgnore] public bool TasaOCuotaSpecified { get; set; }
        [XmlAttribute] public decimal Importe { get; set; }
        [XmlIgnore] public bool ImporteSpecified { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/cfd/4")]
    public class ComprobanteConceptoImpuestosRetencion
    {
        /// <summary>
        /// Retention lines have no flags, so the decimals are always written and the strings
        /// whenever non-null.
        /// </summary>
        [XmlAttribute] public decimal Base { get; set; }
        [XmlAttribute] public string Impuesto { get; set; }
        [XmlAttribute] public string TipoFactor { get; set; }
        [XmlAttribute] public decimal TasaOCuota { get; set; }
        [XmlAttribute] public decimal Importe { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/cfd/4")]
    public class ComprobanteImpuestos
    {
        /// <summary>
        /// At document level, retentions come before transfers, each in its own wrapper.
        /// </summary>
        [XmlArrayItem("Retencion", IsNullable = false)]
        public ComprobanteImpuestosRetencion[] Retenciones { get; set; }
        [XmlArrayItem("Traslado", IsNullable = false)]
        public ComprobanteImpuestosTraslado[] Traslados { get; set; }
        [XmlAttribute] public decimal TotalImpuestosRetenidos { get; set; }
        /// <summary>
        /// Each total is written only with its flag set, which lets a document carry only transfers
        /// or only retentions.
        /// </summary>
        [XmlIgnore] public bool TotalImpuestosRetenidosSpecified { get; set; }
        [XmlAttribute] public decimal TotalImpuestosTrasladados { get; set; }
        [XmlIgnore] public bool TotalImpuestosTrasladadosSpecified { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/cfd/4")]
    public class ComprobanteImpuestosRetencion
    {
        [XmlAttribute] public string Impuesto { get; set; }
        [XmlAttribute] public decimal Importe { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/cfd/4")]
    public class ComprobanteImpuestosTraslado
    {
        [XmlAttribute] public decimal Base { get; set; }
        [XmlAttribute] public string Impuesto { get; set; }
        [XmlAttribute] public string TipoFactor { get; set; }
        [XmlAttribute] public decimal TasaOCuota { get; set; }
        [XmlIgnore] public bool TasaOCuotaSpecified { get; set; }
        [XmlAttribute] public decimal Importe { get; set; }
        [XmlIgnore] public bool ImporteSpecified { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/cfd/4")]
    public class ComprobanteComplemento
    {
        /// <summary>
        /// XmlAnyElement collects every child of Complemento as an unparsed XmlElement on read and
        /// writes the stored elements back as they are; nothing here checks what they contain.
        /// </summary>
        [XmlAnyElement]
        public XmlElement[] Any { get; set; }
    }

    /// <summary>
    /// Timbre Fiscal Digital 1.1 que regresa el PAC.
    /// </summary>
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/TimbreFiscalDigital")]
    [XmlRoot(Namespace = "http://www.sat.gob.mx/TimbreFiscalDigital", IsNullable = false)]
    public class TimbreFiscalDigital
    {
        /// <summary>
        /// Defaults to 1.1 for newly built stamps; a parsed stamp takes the document's value.
        /// </summary>
        [XmlAttribute] public string Version { get; set; } = "1.1";
        [XmlAttribute] public string UUID { get; set; }
        /// <summary>
        /// Unlike Fecha on Comprobante, this is a DateTime, so the serializer produces the
        /// xs:dateTime text itself, and the value's DateTimeKind affects whether a zone suffix is
        /// added.
        /// </summary>
        [XmlAttribute] public System.DateTime FechaTimbrado { get; set; }
        [XmlAttribute] public string RfcProvCertif { get; set; }
        [XmlAttribute] public string Leyenda { get; set; }
        [XmlAttribute] public string SelloCFD { get; set; }
        [XmlAttribute] public string NoCertificadoSAT { get; set; }
        [XmlAttribute] public string SelloSAT { get; set; }
    }
}
