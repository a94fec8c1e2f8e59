/*
 * Maps the payment complement to XML. A Pagos root holds one Totales element and any number of
 * Pago elements; each Pago lists the documents it settles and the taxes it carries, and each
 * settled document carries its own tax breakdown. Optional amounts use XxxSpecified flags that
 * gate whether the attribute is written, while decimals without a flag are always written. Arrays
 * marked XmlArrayItem get a wrapper element, while those marked XmlElement repeat without one.
 */
using System.Xml.Serialization;

// Complemento para recepción de pagos 2.0 (Pagos20.xsd), junto a PagosPagoImpuestosPTrasladoP.
namespace DALTANEX
{
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/Pagos20")]
    [XmlRoot(Namespace = "http://www.sat.gob.mx/Pagos20", IsNullable = false)]
    public class Pagos
    {
        /// <summary>
        /// Totales is written before the Pago elements because of declaration order.
        /// </summary>
        public PagosTotales Totales { get; set; }
        [XmlElement("Pago")]
        public PagosPago[] Pago { get; set; }
        [XmlAttribute] public string Version { get; set; } = "2.0";
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/Pagos20")]
    public class PagosTotales
    {
        /// <summary>
        /// Every total except MontoTotalPagos needs its flag. For example, TotalTrasladosBaseIVA16
        /// = 1000.00m with the flag left false writes nothing, whereas MontoTotalPagos is always
        /// written, as "0" if never set.
        /// </summary>
        [XmlAttribute] public decimal TotalRetencionesIVA { get; set; }
        [XmlIgnore] public bool TotalRetencionesIVASpecified { get; set; }
        [XmlAttribute] public decimal TotalRetencionesISR { get; set; }
        [XmlIgnore] public bool TotalRetencionesISRSpecified { get; set; }
        [XmlAttribute] public decimal TotalRetencionesIEPS { get; set; }
        [XmlIgnore] public bool TotalRetencionesIEPSSpecified { get; set; }
        [XmlAttribute] public decimal TotalTrasladosBaseIVA16 { get; set; }
        [XmlIgnore] public bool TotalTrasladosBaseIVA16Specified { get; set; }
        [XmlAttribute] public decimal TotalTrasladosImpuestoIVA16 { get; set; }
        [XmlIgnore] public bool TotalTrasladosImpuestoIVA16Specified { get; set; }
        [XmlAttribute] public decimal TotalTrasladosBaseIVA8 { get; set; }
        [XmlIgnore] public bool TotalTrasladosBaseIVA8Specified { get; set; }
        [XmlAttribute] public decimal TotalTrasladosImpuestoIVA8 { get; set; }
        [XmlIgnore] public bool TotalTrasladosImpuestoIVA8Specified { get; set; }
        [XmlAttribute] public decimal TotalTrasladosBaseIVA0 { get; set; }
        [XmlIgnore] public bool TotalTrasladosBaseIVA0Specified { get; set; }
        [XmlAttribute] public decimal TotalTrasladosImpuestoIVA0 { get; set; }
        [XmlIgnore] public bool TotalTrasladosImpuestoIVA0Specified { get; set; }
        [XmlAttribute] public decimal TotalTrasladosBaseIVAExento { get; set; }
        [XmlIgnore] public bool TotalTrasladosBaseIVAExentoSpecified { get; set; }
        [XmlAttribute] public decimal MontoTotalPagos { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/Pagos20")]
    public class PagosPago
    {
        [XmlElement("DoctoRelacionado")]
        public PagosPagoDoctoRelacionado[] DoctoRelacionado { get; set; }
        /// <summary>
        /// Follows the DoctoRelacionado elements in the output; null omits it.
        /// </summary>
        public PagosPagoImpuestosP ImpuestosP { get; set; }
        /// <summary>
        /// FechaPago is text supplied by the caller, not formatted by the serializer.
        /// </summary>
        [XmlAttribute] public string FechaPago { get; set; }
        [XmlAttribute] public string FormaDePagoP { get; set; }
        [XmlAttribute] public string MonedaP { get; set; }
        [XmlAttribute] public decimal TipoCambioP { get; set; }
        /// <summary>
        /// TipoCambioP appears only with this flag set; Monto below has none and is always written.
        /// </summary>
        [XmlIgnore] public bool TipoCambioPSpecified { get; set; }
        [XmlAttribute] public decimal Monto { get; set; }
        /// <summary>
        /// The bank and payment-chain strings are each omitted while null, so unused ones can
        /// simply be left unset.
        /// </summary>
        [XmlAttribute] public string NumOperacion { get; set; }
        [XmlAttribute] public string RfcEmisorCtaOrd { get; set; }
        [XmlAttribute] public string NomBancoOrdExt { get; set; }
        [XmlAttribute] public string CtaOrdenante { get; set; }
        [XmlAttribute] public string RfcEmisorCtaBen { get; set; }
        [XmlAttribute] public string CtaBeneficiario { get; set; }
        [XmlAttribute] public string TipoCadPago { get; set; }
        [XmlAttribute] public string CertPago { get; set; }
        [XmlAttribute] public string CadPago { get; set; }
        [XmlAttribute] public string SelloPago { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/Pagos20")]
    public class PagosPagoDoctoRelacionado
    {
        public PagosPagoDoctoRelacionadoImpuestosDR ImpuestosDR { get; set; }
        [XmlAttribute] public string IdDocumento { get; set; }
        [XmlAttribute] public string Serie { get; set; }
        [XmlAttribute] public string Folio { get; set; }
        [XmlAttribute] public string MonedaDR { get; set; }
        [XmlAttribute] public decimal EquivalenciaDR { get; set; }
        /// <summary>
        /// EquivalenciaDR needs this flag to appear, while ImpSaldoAnt, ImpPagado and
        /// ImpSaldoInsoluto have none and are always written.
        /// </summary>
        [XmlIgnore] public bool EquivalenciaDRSpecified { get; set; }
        /// <summary>
        /// Held as a string typed xs:integer, so its digits are assigned as text rather than as a
        /// number.
        /// </summary>
        [XmlAttribute(DataType = "integer")] public string NumParcialidad { get; set; }
        [XmlAttribute] public decimal ImpSaldoAnt { get; set; }
        [XmlAttribute] public decimal ImpPagado { get; set; }
        [XmlAttribute] public decimal ImpSaldoInsoluto { get; set; }
        [XmlAttribute] public string ObjetoImpDR { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/Pagos20")]
    public class PagosPagoDoctoRelacionadoImpuestosDR
    {
        /// <summary>
        /// An empty array still writes an empty RetencionesDR or TrasladosDR wrapper; leave the
        /// array null to omit the wrapper.
        /// </summary>
        [XmlArrayItem("RetencionDR", IsNullable = false)]
        public PagosPagoDoctoRelacionadoImpuestosDRRetencionDR[] RetencionesDR { get; set; }
        [XmlArrayItem("TrasladoDR", IsNullable = false)]
        public PagosPagoDoctoRelacionadoImpuestosDRTrasladoDR[] TrasladosDR { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/Pagos20")]
    public class PagosPagoDoctoRelacionadoImpuestosDRRetencionDR
    {
        /// <summary>
        /// Retention lines have no flags: both decimals are always written and the strings whenever
        /// non-null.
        /// </summary>
        [XmlAttribute] public decimal BaseDR { get; set; }
        [XmlAttribute] public string ImpuestoDR { get; set; }
        [XmlAttribute] public string TipoFactorDR { get; set; }
        [XmlAttribute] public decimal TasaOCuotaDR { get; set; }
        [XmlAttribute] public decimal ImporteDR { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/Pagos20")]
    public class PagosPagoDoctoRelacionadoImpuestosDRTrasladoDR
    {
        [XmlAttribute] public decimal BaseDR { get; set; }
        [XmlAttribute] public string ImpuestoDR { get; set; }
        [XmlAttribute] public string TipoFactorDR { get; set; }
        [XmlAttribute] public decimal TasaOCuotaDR { get; set; }
        /// <summary>
        /// TasaOCuotaDR and ImporteDR each need their flag to appear, so a transfer line can carry
        /// just base, tax and factor.
        /// </summary>
        [XmlIgnore] public bool TasaOCuotaDRSpecified { get; set; }
        [XmlAttribute] public decimal ImporteDR { get; set; }
        [XmlIgnore] public bool ImporteDRSpecified { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/Pagos20")]
    public class PagosPagoImpuestosP
    {
        /// <summary>
        /// Payment-level taxes list retentions before transfers, each in its own RetencionesP or
        /// TrasladosP wrapper of RetencionP or TrasladoP items.
        /// </summary>
        [XmlArrayItem("RetencionP", IsNullable = false)]
        public PagosPagoImpuestosPRetencionP[] RetencionesP { get; set; }
        [XmlArrayItem("TrasladoP", IsNullable = false)]
        public PagosPagoImpuestosPTrasladoP[] TrasladosP { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/Pagos20")]
    public class PagosPagoImpuestosPRetencionP
    {
        /// <summary>
        /// Neither attribute has a flag: ImporteP is always written, and ImpuestoP whenever
        /// non-null.
        /// </summary>
        [XmlAttribute] public string ImpuestoP { get; set; }
        [XmlAttribute] public decimal ImporteP { get; set; }
    }
}
