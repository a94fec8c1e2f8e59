// Complemento Carta Porte 3.1 (CartaPorte31.xsd) al estilo de xsd.exe, con los miembros que llena 002_ZalriLio/src/CFDI_Complementos.vb;
// los atributos van en el orden del esquema del SAT (el de la cadena original).
using System;
using System.Xml.Serialization;

namespace CartaPorte31
{
    /// <summary>
    /// Models the Carta Porte 3.1 complement for XmlSerializer in the CartaPorte31 XML namespace,
    /// with the same root-to-leaf layout as the classes in the CartaPorte30 namespace. The models
    /// differ in two places. The customs regime moves from a single root attribute to a
    /// RegimenesAduaneros list of RegimenAduaneroCCP entries, and the RemolquesCCP list moves from
    /// the maritime section into each maritime container. Optional attributes are written only when
    /// their paired Specified flag is true, and reading sets that flag when the attribute is
    /// present. Value-type attributes without a flag always appear, as 0 when unset.
    /// </summary>
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/CartaPorte31")]
    [XmlRoot(Namespace = "http://www.sat.gob.mx/CartaPorte31", IsNullable = false)]
    public class CartaPorte
    {
        /// <summary>
        /// Replaces the single RegimenAduanero attribute of 3.0. It is written as a
        /// RegimenesAduaneros wrapper with one RegimenAduaneroCCP child per entry, and a null array
        /// leaves the wrapper out.
        /// </summary>
        [XmlArrayItem("RegimenAduaneroCCP", IsNullable = false)] public CartaPorteRegimenAduaneroCCP[] RegimenesAduaneros { get; set; }
        /// <summary>
        /// Ubicaciones wrapper with Ubicacion children. Null omits the wrapper, while an empty
        /// non-null array still writes an empty one.
        /// </summary>
        [XmlArrayItem("Ubicacion", IsNullable = false)] public CartaPorteUbicacion[] Ubicaciones { get; set; }
        /// <summary>
        /// Child element named Mercancias; nothing is written while it is null.
        /// </summary>
        public CartaPorteMercancias Mercancias { get; set; }
        /// <summary>
        /// FiguraTransporte wrapper whose items are named TiposFigura.
        /// </summary>
        [XmlArrayItem("TiposFigura", IsNullable = false)] public CartaPorteTiposFigura[] FiguraTransporte { get; set; }
        /// <summary>
        /// Preset to 3.1 by the initializer. A document read without the attribute keeps this
        /// value, since attributes are only applied when present.
        /// </summary>
        [XmlAttribute] public string Version { get; set; } = "3.1";
        /// <summary>
        /// Plain string attribute written whenever non-null, including as an empty value for an
        /// empty string.
        /// </summary>
        [XmlAttribute] public string IdCCP { get; set; }
        [XmlAttribute] public string TranspInternac { get; set; }
        [XmlAttribute] public string EntradaSalidaMerc { get; set; }
        [XmlAttribute] public string PaisOrigenDestino { get; set; }
        /// <summary>
        /// PaisOrigenDestino is omitted while this is false, even when the string is set.
        /// </summary>
        [XmlIgnore] public bool PaisOrigenDestinoSpecified { get; set; }
        [XmlAttribute] public string ViaEntradaSalida { get; set; }
        [XmlIgnore] public bool ViaEntradaSalidaSpecified { get; set; }
        /// <summary>
        /// Decimals are formatted in invariant culture with their scale kept: 80m gives 80, while
        /// 80.00m gives 80.00.
        /// </summary>
        [XmlAttribute] public decimal TotalDistRec { get; set; }
        /// <summary>
        /// The only way to omit TotalDistRec, since a decimal is never null; with the flag false, a
        /// distance of 80 still writes nothing.
        /// </summary>
        [XmlIgnore] public bool TotalDistRecSpecified { get; set; }
        [XmlAttribute] public string RegistroISTMO { get; set; }
        [XmlIgnore] public bool RegistroISTMOSpecified { get; set; }
        [XmlAttribute] public string UbicacionPoloOrigen { get; set; }
        [XmlIgnore] public bool UbicacionPoloOrigenSpecified { get; set; }
        [XmlAttribute] public string UbicacionPoloDestino { get; set; }
        /// <summary>
        /// Each of the last three root attributes has its own flag, so setting a polo location
        /// without its flag leaves it out of the output.
        /// </summary>
        [XmlIgnore] public bool UbicacionPoloDestinoSpecified { get; set; }
    }

    /// <summary>
    /// One customs regime entry, written as a RegimenAduaneroCCP element inside RegimenesAduaneros.
    /// </summary>
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/CartaPorte31")]
    public class CartaPorteRegimenAduaneroCCP
    {
        /// <summary>
        /// Written whenever non-null; this class has no flag for it.
        /// </summary>
        [XmlAttribute] public string RegimenAduanero { get; set; }
    }

    /// <summary>
    /// One stop of the trip, written as an Ubicacion element in the root's Ubicaciones wrapper.
    /// </summary>
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/CartaPorte31")]
    public class CartaPorteUbicacion
    {
        /// <summary>
        /// Optional address child; null omits it.
        /// </summary>
        public CartaPorteUbicacionDomicilio Domicilio { get; set; }
        [XmlAttribute] public string TipoUbicacion { get; set; }
        [XmlAttribute] public string IDUbicacion { get; set; }
        [XmlAttribute] public string RFCRemitenteDestinatario { get; set; }
        [XmlAttribute] public string NombreRemitenteDestinatario { get; set; }
        [XmlAttribute] public string NumRegIdTrib { get; set; }
        [XmlAttribute] public string ResidenciaFiscal { get; set; }
        /// <summary>
        /// While false, ResidenciaFiscal is left out regardless of its value.
        /// </summary>
        [XmlIgnore] public bool ResidenciaFiscalSpecified { get; set; }
        [XmlAttribute] public string NumEstacion { get; set; }
        [XmlIgnore] public bool NumEstacionSpecified { get; set; }
        [XmlAttribute] public string NombreEstacion { get; set; }
        [XmlAttribute] public string NavegacionTrafico { get; set; }
        [XmlIgnore] public bool NavegacionTraficoSpecified { get; set; }
        /// <summary>
        /// Always written because it has no flag, so an unset value comes out as DateTime.MinValue.
        /// The value's Kind controls any zone suffix, and non-zero fractional seconds are printed.
        /// </summary>
        [XmlAttribute] public DateTime FechaHoraSalidaLlegada { get; set; }
        [XmlAttribute] public string TipoEstacion { get; set; }
        [XmlIgnore] public bool TipoEstacionSpecified { get; set; }
        [XmlAttribute] public decimal DistanciaRecorrida { get; set; }
        /// <summary>
        /// DistanciaRecorrida reaches the output only when this is true.
        /// </summary>
        [XmlIgnore] public bool DistanciaRecorridaSpecified { get; set; }
    }

    /// <summary>
    /// Address of a stop. Its string attributes appear exactly when non-null, and none of them need
    /// flags.
    /// </summary>
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/CartaPorte31")]
    public class CartaPorteUbicacionDomicilio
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

    /// <summary>
    /// Goods section. It holds the repeated Mercancia entries and one optional element per
    /// transport mode, each written only when non-null.
    /// </summary>
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/CartaPorte31")]
    public class CartaPorteMercancias
    {
        /// <summary>
        /// Entries are written as sibling Mercancia elements with no wrapper; a null or empty array
        /// writes none.
        /// </summary>
        [XmlElement("Mercancia")] public CartaPorteMercanciasMercancia[] Mercancia { get; set; }
        /// <summary>
        /// The transport sections are independent; this class does not restrict how many are set,
        /// so every non-null one is serialized.
        /// </summary>
        public CartaPorteMercanciasAutotransporte Autotransporte { get; set; }
        public CartaPorteMercanciasTransporteMaritimo TransporteMaritimo { get; set; }
        public CartaPorteMercanciasTransporteAereo TransporteAereo { get; set; }
        public CartaPorteMercanciasTransporteFerroviario TransporteFerroviario { get; set; }
        /// <summary>
        /// No flag, so an unset total is written as 0.
        /// </summary>
        [XmlAttribute] public decimal PesoBrutoTotal { get; set; }
        [XmlAttribute] public string UnidadPeso { get; set; }
        [XmlAttribute] public decimal PesoNetoTotal { get; set; }
        [XmlIgnore] public bool PesoNetoTotalSpecified { get; set; }
        /// <summary>
        /// Set by the caller rather than counted from Mercancia, so keep it equal to the array
        /// length; an unset value appears as 0.
        /// </summary>
        [XmlAttribute] public int NumTotalMercancias { get; set; }
        [XmlAttribute] public decimal CargoPorTasacion { get; set; }
        [XmlIgnore] public bool CargoPorTasacionSpecified { get; set; }
        [XmlAttribute] public string LogisticaInversaRecoleccionDevolucion { get; set; }
        [XmlIgnore] public bool LogisticaInversaRecoleccionDevolucionSpecified { get; set; }
    }

    /// <summary>
    /// One transported item. Its customs documents, guides and quantities become unwrapped repeated
    /// children, and its optional attributes rely on Specified flags.
    /// </summary>
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/CartaPorte31")]
    public class CartaPorteMercanciasMercancia
    {
        /// <summary>
        /// Each entry becomes its own DocumentacionAduanera element directly under the Mercancia.
        /// </summary>
        [XmlElement("DocumentacionAduanera")] public CartaPorteMercanciasMercanciaDocumentacionAduanera[] DocumentacionAduanera { get; set; }
        [XmlElement("GuiasIdentificacion")] public CartaPorteMercanciasMercanciaGuiasIdentificacion[] GuiasIdentificacion { get; set; }
        [XmlElement("CantidadTransporta")] public CartaPorteMercanciasMercanciaCantidadTransporta[] CantidadTransporta { get; set; }
        /// <summary>
        /// Optional; null omits the whole DetalleMercancia element.
        /// </summary>
        public CartaPorteMercanciasMercanciaDetalleMercancia DetalleMercancia { get; set; }
        [XmlAttribute] public string BienesTransp { get; set; }
        [XmlAttribute] public string ClaveSTCC { get; set; }
        [XmlAttribute] public string Descripcion { get; set; }
        /// <summary>
        /// Always written, 0 when unset.
        /// </summary>
        [XmlAttribute] public decimal Cantidad { get; set; }
        [XmlAttribute] public string ClaveUnidad { get; set; }
        [XmlAttribute] public string Unidad { get; set; }
        [XmlAttribute] public string Dimensiones { get; set; }
        [XmlAttribute] public string MaterialPeligroso { get; set; }
        /// <summary>
        /// MaterialPeligroso and CveMaterialPeligroso are gated by separate flags, so each one must
        /// be enabled on its own.
        /// </summary>
        [XmlIgnore] public bool MaterialPeligrosoSpecified { get; set; }
        [XmlAttribute] public string CveMaterialPeligroso { get; set; }
        [XmlIgnore] public bool CveMaterialPeligrosoSpecified { get; set; }
        [XmlAttribute] public string Embalaje { get; set; }
        [XmlIgnore] public bool EmbalajeSpecified { get; set; }
        [XmlAttribute] public string DescripEmbalaje { get; set; }
        [XmlAttribute] public string SectorCOFEPRIS { get; set; }
        [XmlIgnore] public bool SectorCOFEPRISSpecified { get; set; }
        [XmlAttribute] public string NombreIngredienteActivo { get; set; }
        [XmlAttribute] public string NomQuimico { get; set; }
        [XmlAttribute] public string DenominacionGenericaProd { get; set; }
        [XmlAttribute] public string DenominacionDistintivaProd { get; set; }
        [XmlAttribute] public string Fabricante { get; set; }
        /// <summary>
        /// A string, not a DateTime, so the date text is emitted exactly as assigned with no time
        /// or zone added.
        /// </summary>
        [XmlAttribute] public string FechaCaducidad { get; set; }
        [XmlIgnore] public bool FechaCaducidadSpecified { get; set; }
        [XmlAttribute] public string LoteMedicamento { get; set; }
        [XmlAttribute] public string FormaFarmaceutica { get; set; }
        [XmlIgnore] public bool FormaFarmaceuticaSpecified { get; set; }
        [XmlAttribute] public string CondicionesEspTransp { get; set; }
        [XmlIgnore] public bool CondicionesEspTranspSpecified { get; set; }
        [XmlAttribute] public string RegistroSanitarioFolioAutorizacion { get; set; }
        [XmlAttribute] public string PermisoImportacion { get; set; }
        [XmlAttribute] public string FolioImpoVUCEM { get; set; }
        [XmlAttribute] public string NumCAS { get; set; }
        [XmlAttribute] public string RazonSocialEmpImp { get; set; }
        [XmlAttribute] public string NumRegSanPlagCOFEPRIS { get; set; }
        [XmlAttribute] public string DatosFabricante { get; set; }
        [XmlAttribute] public string DatosFormulador { get; set; }
        [XmlAttribute] public string DatosMaquilador { get; set; }
        [XmlAttribute] public string UsoAutorizado { get; set; }
        /// <summary>
        /// No flag, so every Mercancia writes a weight, 0 by default.
        /// </summary>
        [XmlAttribute] public decimal PesoEnKg { get; set; }
        [XmlAttribute] public decimal ValorMercancia { get; set; }
        /// <summary>
        /// ValorMercancia stays out while this is false; Moneda needs its own flag as well.
        /// </summary>
        [XmlIgnore] public bool ValorMercanciaSpecified { get; set; }
        [XmlAttribute] public string Moneda { get; set; }
        [XmlIgnore] public bool MonedaSpecified { get; set; }
        [XmlAttribute] public string FraccionArancelaria { get; set; }
        [XmlIgnore] public bool FraccionArancelariaSpecified { get; set; }
        [XmlAttribute] public string UUIDComercioExt { get; set; }
        [XmlAttribute] public string TipoMateria { get; set; }
        [XmlIgnore] public bool TipoMateriaSpecified { get; set; }
        [XmlAttribute] public string DescripcionMateria { get; set; }
    }

    /// <summary>
    /// Customs document, written as a DocumentacionAduanera element with each attribute present
    /// when non-null.
    /// </summary>
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/CartaPorte31")]
    public class CartaPorteMercanciasMercanciaDocumentacionAduanera
    {
        [XmlAttribute] public string TipoDocumento { get; set; }
        [XmlAttribute] public string NumPedimento { get; set; }
        [XmlAttribute] public string IdentDocAduanero { get; set; }
        [XmlAttribute] public string RFCImpo { get; set; }
    }

    /// <summary>
    /// Identification guide, written as a GuiasIdentificacion element under its Mercancia.
    /// </summary>
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/CartaPorte31")]
    public class CartaPorteMercanciasMercanciaGuiasIdentificacion
    {
        [XmlAttribute] public string NumeroGuiaIdentificacion { get; set; }
        [XmlAttribute] public string DescripGuiaIdentificacion { get; set; }
        /// <summary>
        /// Always written; unset means 0 in the output.
        /// </summary>
        [XmlAttribute] public decimal PesoGuiaIdentificacion { get; set; }
    }

    /// <summary>
    /// Quantity entry, written as a CantidadTransporta element. Its decimal quantity is always
    /// written, while CvesTransporte is optional.
    /// </summary>
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/CartaPorte31")]
    public class CartaPorteMercanciasMercanciaCantidadTransporta
    {
        [XmlAttribute] public decimal Cantidad { get; set; }
        [XmlAttribute] public string IDOrigen { get; set; }
        [XmlAttribute] public string IDDestino { get; set; }
        [XmlAttribute] public string CvesTransporte { get; set; }
        [XmlIgnore] public bool CvesTransporteSpecified { get; set; }
    }

    /// <summary>
    /// Weight breakdown; the three decimal weights have no flag and appear as 0 when unset.
    /// </summary>
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/CartaPorte31")]
    public class CartaPorteMercanciasMercanciaDetalleMercancia
    {
        [XmlAttribute] public string UnidadPesoMerc { get; set; }
        [XmlAttribute] public decimal PesoBruto { get; set; }
        [XmlAttribute] public decimal PesoNeto { get; set; }
        [XmlAttribute] public decimal PesoTara { get; set; }
        [XmlAttribute] public int NumPiezas { get; set; }
        /// <summary>
        /// NumPiezas is an int, so only this flag can keep it out of the output.
        /// </summary>
        [XmlIgnore] public bool NumPiezasSpecified { get; set; }
    }

    /// <summary>
    /// Road transport section, with vehicle, insurance and trailers as children that are omitted
    /// when null.
    /// </summary>
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/CartaPorte31")]
    public class CartaPorteMercanciasAutotransporte
    {
        public CartaPorteMercanciasAutotransporteIdentificacionVehicular IdentificacionVehicular { get; set; }
        public CartaPorteMercanciasAutotransporteSeguros Seguros { get; set; }
        /// <summary>
        /// Remolques wrapper with Remolque children; an empty non-null array writes an empty
        /// wrapper.
        /// </summary>
        [XmlArrayItem("Remolque", IsNullable = false)] public CartaPorteMercanciasAutotransporteRemolque[] Remolques { get; set; }
        [XmlAttribute] public string PermSCT { get; set; }
        [XmlAttribute] public string NumPermisoSCT { get; set; }
    }

    /// <summary>
    /// Vehicle identification. PesoBrutoVehicular and AnioModeloVM have no flags, so both are
    /// always written.
    /// </summary>
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/CartaPorte31")]
    public class CartaPorteMercanciasAutotransporteIdentificacionVehicular
    {
        [XmlAttribute] public string ConfigVehicular { get; set; }
        [XmlAttribute] public decimal PesoBrutoVehicular { get; set; }
        [XmlAttribute] public string PlacaVM { get; set; }
        /// <summary>
        /// Written as 0 if never set.
        /// </summary>
        [XmlAttribute] public int AnioModeloVM { get; set; }
    }

    /// <summary>
    /// Insurance data where the strings are independent and PrimaSeguro alone is gated.
    /// </summary>
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/CartaPorte31")]
    public class CartaPorteMercanciasAutotransporteSeguros
    {
        [XmlAttribute] public string AseguraRespCivil { get; set; }
        [XmlAttribute] public string PolizaRespCivil { get; set; }
        [XmlAttribute] public string AseguraMedAmbiente { get; set; }
        [XmlAttribute] public string PolizaMedAmbiente { get; set; }
        [XmlAttribute] public string AseguraCarga { get; set; }
        [XmlAttribute] public string PolizaCarga { get; set; }
        [XmlAttribute] public decimal PrimaSeguro { get; set; }
        /// <summary>
        /// PrimaSeguro is written only while this is true.
        /// </summary>
        [XmlIgnore] public bool PrimaSeguroSpecified { get; set; }
    }

    /// <summary>
    /// Trailer entry inside the Remolques wrapper.
    /// </summary>
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/CartaPorte31")]
    public class CartaPorteMercanciasAutotransporteRemolque
    {
        [XmlAttribute] public string SubTipoRem { get; set; }
        [XmlAttribute] public string Placa { get; set; }
    }

    /// <summary>
    /// Maritime transport section. Unlike 3.0, it has no trailer list of its own; trailers now
    /// belong to each container.
    /// </summary>
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/CartaPorte31")]
    public class CartaPorteMercanciasTransporteMaritimo
    {
        /// <summary>
        /// Containers are written as unwrapped sibling Contenedor elements.
        /// </summary>
        [XmlElement("Contenedor")] public CartaPorteMercanciasTransporteMaritimoContenedor[] Contenedor { get; set; }
        [XmlAttribute] public string PermSCT { get; set; }
        /// <summary>
        /// PermSCT is optional in this section and needs this flag to be written.
        /// </summary>
        [XmlIgnore] public bool PermSCTSpecified { get; set; }
        [XmlAttribute] public string NumPermisoSCT { get; set; }
        [XmlAttribute] public string NombreAseg { get; set; }
        [XmlAttribute] public string NumPolizaSeguro { get; set; }
        [XmlAttribute] public string TipoEmbarcacion { get; set; }
        [XmlAttribute] public string Matricula { get; set; }
        [XmlAttribute] public string NumeroOMI { get; set; }
        [XmlAttribute] public int AnioEmbarcacion { get; set; }
        /// <summary>
        /// Keeps an unset int year out of the output while false.
        /// </summary>
        [XmlIgnore] public bool AnioEmbarcacionSpecified { get; set; }
        [XmlAttribute] public string NombreEmbarc { get; set; }
        [XmlAttribute] public string NacionalidadEmbarc { get; set; }
        /// <summary>
        /// Always written, even at 0.
        /// </summary>
        [XmlAttribute] public decimal UnidadesDeArqBruto { get; set; }
        [XmlAttribute] public string TipoCarga { get; set; }
        [XmlAttribute] public decimal Eslora { get; set; }
        /// <summary>
        /// Eslora, Manga and Calado are gated one by one, so each dimension needs its own flag.
        /// </summary>
        [XmlIgnore] public bool EsloraSpecified { get; set; }
        [XmlAttribute] public decimal Manga { get; set; }
        [XmlIgnore] public bool MangaSpecified { get; set; }
        [XmlAttribute] public decimal Calado { get; set; }
        [XmlIgnore] public bool CaladoSpecified { get; set; }
        [XmlAttribute] public string LineaNaviera { get; set; }
        [XmlAttribute] public string NombreAgenteNaviero { get; set; }
        [XmlAttribute] public string NumAutorizacionNaviero { get; set; }
        [XmlAttribute] public string NumViaje { get; set; }
        [XmlAttribute] public string NumConocEmbarc { get; set; }
        [XmlAttribute] public string PermisoTempNavegacion { get; set; }
    }

    /// <summary>
    /// One container on the vessel, which in this version also carries its own trailer list.
    /// </summary>
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/CartaPorte31")]
    public class CartaPorteMercanciasTransporteMaritimoContenedor
    {
        /// <summary>
        /// RemolquesCCP wrapper with RemolqueCCP children, nested in this container; null omits it.
        /// </summary>
        [XmlArrayItem("RemolqueCCP", IsNullable = false)] public CartaPorteMercanciasTransporteMaritimoContenedorRemolqueCCP[] RemolquesCCP { get; set; }
        [XmlAttribute] public string TipoContenedor { get; set; }
        [XmlAttribute] public string MatriculaContenedor { get; set; }
        [XmlAttribute] public string NumPrecinto { get; set; }
        [XmlAttribute] public string IdCCPRelacionado { get; set; }
        [XmlAttribute] public string PlacaVMCCP { get; set; }
    }

    /// <summary>
    /// Trailer entry inside a container's RemolquesCCP wrapper.
    /// </summary>
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/CartaPorte31")]
    public class CartaPorteMercanciasTransporteMaritimoContenedorRemolqueCCP
    {
        [XmlAttribute] public string SubTipoRemCCP { get; set; }
        [XmlAttribute] public string PlacaCCP { get; set; }
    }

    /// <summary>
    /// Air transport section made of attributes only; only ResidenciaFiscalEmbarc has a flag.
    /// </summary>
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/CartaPorte31")]
    public class CartaPorteMercanciasTransporteAereo
    {
        [XmlAttribute] public string PermSCT { get; set; }
        [XmlAttribute] public string NumPermisoSCT { get; set; }
        [XmlAttribute] public string MatriculaAeronave { get; set; }
        [XmlAttribute] public string NombreAseg { get; set; }
        [XmlAttribute] public string NumPolizaSeguro { get; set; }
        [XmlAttribute] public string NumeroGuia { get; set; }
        [XmlAttribute] public string LugarContrato { get; set; }
        [XmlAttribute] public string CodigoTransportista { get; set; }
        [XmlAttribute] public string RFCEmbarcador { get; set; }
        [XmlAttribute] public string NumRegIdTribEmbarc { get; set; }
        [XmlAttribute] public string ResidenciaFiscalEmbarc { get; set; }
        [XmlIgnore] public bool ResidenciaFiscalEmbarcSpecified { get; set; }
        [XmlAttribute] public string NombreEmbarcador { get; set; }
    }

    /// <summary>
    /// Rail transport section with unwrapped repeated DerechosDePaso and Carro children.
    /// </summary>
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/CartaPorte31")]
    public class CartaPorteMercanciasTransporteFerroviario
    {
        [XmlElement("DerechosDePaso")] public CartaPorteMercanciasTransporteFerroviarioDerechosDePaso[] DerechosDePaso { get; set; }
        [XmlElement("Carro")] public CartaPorteMercanciasTransporteFerroviarioCarro[] Carro { get; set; }
        [XmlAttribute] public string TipoDeServicio { get; set; }
        [XmlAttribute] public string TipoDeTrafico { get; set; }
        [XmlAttribute] public string NombreAseg { get; set; }
        [XmlAttribute] public string NumPolizaSeguro { get; set; }
    }

    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/CartaPorte31")]
    public class CartaPorteMercanciasTransporteFerroviarioDerechosDePaso
    {
        [XmlAttribute] public string TipoDerechoDePaso { get; set; }
        /// <summary>
        /// Always written, 0 when unset.
        /// </summary>
        [XmlAttribute] public decimal KilometrajePagado { get; set; }
    }

    /// <summary>
    /// One rail car. Its containers repeat without a wrapper, and ToneladasNetasCarro is always
    /// written.
    /// </summary>
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/CartaPorte31")]
    public class CartaPorteMercanciasTransporteFerroviarioCarro
    {
        [XmlElement("Contenedor")] public CartaPorteMercanciasTransporteFerroviarioCarroContenedor[] Contenedor { get; set; }
        [XmlAttribute] public string TipoCarro { get; set; }
        [XmlAttribute] public string MatriculaCarro { get; set; }
        [XmlAttribute] public string GuiaCarro { get; set; }
        [XmlAttribute] public decimal ToneladasNetasCarro { get; set; }
    }

    /// <summary>
    /// Container on a rail car; its two weights have no flags and are always written.
    /// </summary>
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/CartaPorte31")]
    public class CartaPorteMercanciasTransporteFerroviarioCarroContenedor
    {
        [XmlAttribute] public string TipoContenedor { get; set; }
        [XmlAttribute] public decimal PesoContenedorVacio { get; set; }
        [XmlAttribute] public decimal PesoNetoMercancia { get; set; }
    }

    /// <summary>
    /// Transport figure, written as a TiposFigura element. PartesTransporte repeats unwrapped, and
    /// Domicilio is omitted when null.
    /// </summary>
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/CartaPorte31")]
    public class CartaPorteTiposFigura
    {
        [XmlElement("PartesTransporte")] public CartaPorteTiposFiguraPartesTransporte[] PartesTransporte { get; set; }
        public CartaPorteTiposFiguraDomicilio Domicilio { get; set; }
        [XmlAttribute] public string TipoFigura { get; set; }
        [XmlAttribute] public string RFCFigura { get; set; }
        [XmlAttribute] public string NumLicencia { get; set; }
        [XmlAttribute] public string NombreFigura { get; set; }
        [XmlAttribute] public string NumRegIdTribFigura { get; set; }
        [XmlAttribute] public string ResidenciaFiscalFigura { get; set; }
        /// <summary>
        /// ResidenciaFiscalFigura is dropped while this is false, whatever the string holds.
        /// </summary>
        [XmlIgnore] public bool ResidenciaFiscalFiguraSpecified { get; set; }
    }

    /// <summary>
    /// One PartesTransporte element with a single attribute.
    /// </summary>
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/CartaPorte31")]
    public class CartaPorteTiposFiguraPartesTransporte
    {
        [XmlAttribute] public string ParteTransporte { get; set; }
    }

    /// <summary>
    /// Address of a figure; it is a separate type from the stop address despite sharing the same
    /// attributes.
    /// </summary>
    [XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/CartaPorte31")]
    public class CartaPorteTiposFiguraDomicilio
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
}
