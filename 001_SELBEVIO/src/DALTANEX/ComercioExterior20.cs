// Complemento de Comercio Exterior 2.0 (ComercioExterior20.xsd) al estilo de xsd.exe, con los miembros que llena 002_ZalriLio/src/CFDI_Complementos.vb;
// los atributos van en el orden del esquema del SAT (el de la cadena original).
using System;
using System.Xml.Serialization;

namespace ComercioExterior20
{
    /// <summary>
    /// Root of the foreign-trade complement. XmlSerializer writes it as a ComercioExterior element
    /// in the ComercioExterior20 namespace, with the object properties as child elements and the
    /// scalar properties as attributes.
    /// </summary>
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/ComercioExterior20")]
    [XmlRoot(Namespace = "http://www.sat.gob.mx/ComercioExterior20", IsNullable = false)]
    public class ComercioExterior
    {
        /// <summary>
        /// Child elements are written in declaration order: Emisor, Propietario, Receptor,
        /// Destinatario, Mercancias. A null single element is left out entirely.
        /// </summary>
        public ComercioExteriorEmisor Emisor { get; set; }
        /// <summary>
        /// With XmlElement the array has no wrapper: each item becomes its own Propietario sibling,
        /// and a null or empty array writes nothing.
        /// </summary>
        [XmlElement("Propietario")] public ComercioExteriorPropietario[] Propietario { get; set; }
        public ComercioExteriorReceptor Receptor { get; set; }
        [XmlElement("Destinatario")] public ComercioExteriorDestinatario[] Destinatario { get; set; }
        /// <summary>
        /// Unlike the arrays above, this one gets a Mercancias wrapper holding one Mercancia child
        /// per item. Null omits the wrapper, but an empty array still writes an empty Mercancias
        /// element.
        /// </summary>
        [XmlArrayItem("Mercancia", IsNullable = false)] public ComercioExteriorMercancia[] Mercancias { get; set; }
        /// <summary>
        /// Initialised so a newly built object writes 2.0; deserialising overwrites it with
        /// whatever the document holds.
        /// </summary>
        [XmlAttribute] public string Version { get; set; } = "2.0";
        [XmlAttribute] public string MotivoTraslado { get; set; }
        /// <summary>
        /// XmlSerializer writes MotivoTraslado only while this flag is true, even though the value
        /// is a string, so assigning the text without setting the flag drops the attribute. Reading
        /// a document sets the flag when the attribute is present.
        /// </summary>
        [XmlIgnore] public bool MotivoTrasladoSpecified { get; set; }
        [XmlAttribute] public string ClaveDePedimento { get; set; }
        /// <summary>
        /// An int with no Specified flag is always written, so an unset value appears as
        /// CertificadoOrigen="0".
        /// </summary>
        [XmlAttribute] public int CertificadoOrigen { get; set; }
        [XmlAttribute] public string NumCertificadoOrigen { get; set; }
        [XmlAttribute] public string NumeroExportadorConfiable { get; set; }
        [XmlAttribute] public string Incoterm { get; set; }
        [XmlIgnore] public bool IncotermSpecified { get; set; }
        [XmlAttribute] public string Observaciones { get; set; }
        /// <summary>
        /// Decimals are written in invariant culture with the scale they carry and no rounding, so
        /// 17.5m gives "17.5" and 17.5000m gives "17.5000". Any rounding has to happen before
        /// assigning, and with no flag both of these attributes always appear.
        /// </summary>
        [XmlAttribute] public decimal TipoCambioUSD { get; set; }
        [XmlAttribute] public decimal TotalUSD { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/ComercioExterior20")]
    public class ComercioExteriorEmisor
    {
        public ComercioExteriorEmisorDomicilio Domicilio { get; set; }
        [XmlAttribute] public string Curp { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/ComercioExterior20")]
    public class ComercioExteriorEmisorDomicilio
    {
        [XmlAttribute] public string Calle { get; set; }
        [XmlAttribute] public string NumeroExterior { get; set; }
        [XmlAttribute] public string NumeroInterior { get; set; }
        [XmlAttribute] public string Colonia { get; set; }
        /// <summary>
        /// Colonia, Localidad and Municipio each go out only when their flag is true; the other
        /// address strings appear whenever they are non-null.
        /// </summary>
        [XmlIgnore] public bool ColoniaSpecified { get; set; }
        [XmlAttribute] public string Localidad { get; set; }
        [XmlIgnore] public bool LocalidadSpecified { get; set; }
        [XmlAttribute] public string Referencia { get; set; }
        [XmlAttribute] public string Municipio { get; set; }
        [XmlIgnore] public bool MunicipioSpecified { get; set; }
        [XmlAttribute] public string Estado { get; set; }
        [XmlAttribute] public string Pais { get; set; }
        [XmlAttribute] public string CodigoPostal { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/ComercioExterior20")]
    public class ComercioExteriorPropietario
    {
        [XmlAttribute] public string NumRegIdTrib { get; set; }
        [XmlAttribute] public string ResidenciaFiscal { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/ComercioExterior20")]
    public class ComercioExteriorReceptor
    {
        public ComercioExteriorReceptorDomicilio Domicilio { get; set; }
        [XmlAttribute] public string NumRegIdTrib { get; set; }
    }

    /// <summary>
    /// This address type and the Destinatario one have no Specified flags, so each attribute is
    /// controlled only by being null or not.
    /// </summary>
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/ComercioExterior20")]
    public class ComercioExteriorReceptorDomicilio
    {
        [XmlAttribute] public string Calle { get; set; }
        [XmlAttribute] public string NumeroExterior { get; set; }
        [XmlAttribute] public string NumeroInterior { get; set; }
        [XmlAttribute] public string Colonia { get; set; }
        [XmlAttribute] public string Localidad { get; set; }
        [XmlAttribute] public string Referencia { get; set; }
        [XmlAttribute] public string Municipio { get; set; }
        [XmlAttribute] public string Estado { get; set; }
        [XmlAttribute] public string Pais { get; set; }
        [XmlAttribute] public string CodigoPostal { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/ComercioExterior20")]
    public class ComercioExteriorDestinatario
    {
        /// <summary>
        /// A destinatario can carry several addresses, each written as a separate Domicilio element
        /// with no wrapper.
        /// </summary>
        [XmlElement("Domicilio")] public ComercioExteriorDestinatarioDomicilio[] Domicilio { get; set; }
        [XmlAttribute] public string NumRegIdTrib { get; set; }
        [XmlAttribute] public string Nombre { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/ComercioExterior20")]
    public class ComercioExteriorDestinatarioDomicilio
    {
        [XmlAttribute] public string Calle { get; set; }
        [XmlAttribute] public string NumeroExterior { get; set; }
        [XmlAttribute] public string NumeroInterior { get; set; }
        [XmlAttribute] public string Colonia { get; set; }
        [XmlAttribute] public string Localidad { get; set; }
        [XmlAttribute] public string Referencia { get; set; }
        [XmlAttribute] public string Municipio { get; set; }
        [XmlAttribute] public string Estado { get; set; }
        [XmlAttribute] public string Pais { get; set; }
        [XmlAttribute] public string CodigoPostal { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/ComercioExterior20")]
    public class ComercioExteriorMercancia
    {
        /// <summary>
        /// Written as repeated DescripcionesEspecificas children of Mercancia with no wrapper; null
        /// or empty writes none.
        /// </summary>
        [XmlElement("DescripcionesEspecificas")] public ComercioExteriorMercanciaDescripcionesEspecificas[] DescripcionesEspecificas { get; set; }
        [XmlAttribute] public string NoIdentificacion { get; set; }
        [XmlAttribute] public string FraccionArancelaria { get; set; }
        /// <summary>
        /// FraccionArancelaria, CantidadAduana, UnidadAduana and ValorUnitarioAduana each need
        /// their flag set to appear. CantidadAduana set to 0 with the flag true still writes "0".
        /// </summary>
        [XmlIgnore] public bool FraccionArancelariaSpecified { get; set; }
        [XmlAttribute] public decimal CantidadAduana { get; set; }
        [XmlIgnore] public bool CantidadAduanaSpecified { get; set; }
        [XmlAttribute] public string UnidadAduana { get; set; }
        [XmlIgnore] public bool UnidadAduanaSpecified { get; set; }
        [XmlAttribute] public decimal ValorUnitarioAduana { get; set; }
        [XmlIgnore] public bool ValorUnitarioAduanaSpecified { get; set; }
        /// <summary>
        /// ValorDolares has no flag and is always written, as 0 when never assigned.
        /// </summary>
        [XmlAttribute] public decimal ValorDolares { get; set; }
    }

    /// <summary>
    /// All four attributes are plain strings, so each is written exactly when non-null.
    /// </summary>
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/ComercioExterior20")]
    public class ComercioExteriorMercanciaDescripcionesEspecificas
    {
        [XmlAttribute] public string Marca { get; set; }
        [XmlAttribute] public string Modelo { get; set; }
        [XmlAttribute] public string SubModelo { get; set; }
        [XmlAttribute] public string NumeroSerie { get; set; }
    }
}
