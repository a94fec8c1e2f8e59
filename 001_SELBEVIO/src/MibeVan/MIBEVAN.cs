/*
 * Plain property bags with no behavior: device and company authorization requests and replies, a
 * byte-array wrapper, a code/message pair, a five-slot attachment holder, and a licensing request.
 * The licensing request comes in two forms, one flattened into a single class and one split into
 * nested objects. Callers build instances and turn them into JSON, as PruebaJson.ProbarJson does
 * with DevicesViewModel, so property names are the JSON keys and renaming one changes the wire
 * format. No member validates or defaults its value, so unset strings stay null and unset numbers
 * stay zero.
 */
namespace MibeVan
{

    /// <summary>
    /// Request shape that holds a device block (AppId through DeviceKeySAnt) and a company block
    /// below it. Nothing enforces which fields are filled, so one instance can carry either block
    /// or both. ProbarJson serializes it whole, including null members, because Json.NET writes
    /// nulls by default.
    /// </summary>
    public class DevicesViewModel
    {
        public string UserId { get; set; }
        public string Usuario { get; set; }
        public string Solicitante { get; set; }
        public string AppId { get; set; }
        public string Version { get; set; }
        public string Aplicacion { get; set; }
        public string DeviceId { get; set; }
        public string DeviceAuth { get; set; }
        public string DeviceKey { get; set; }
        public string DeviceKeyS { get; set; }
        public string DeviceKeySAnt { get; set; }

        /// <summary>
        /// Company-level fields. Sender, Receiver, ReceiverId, Subject, Nomina and Mensaje share
        /// the object with the keys and auth values above them.
        /// </summary>
        public string CompanyId { get; set; }
        public string TaxId { get; set; }
        public string TaxKey { get; set; }
        public string CompanyKey { get; set; }
        public string CompanyAuth { get; set; }
        public string Sender { get; set; }
        public string Receiver { get; set; }
        public string ReceiverId { get; set; }
        public string Subject { get; set; }
        public string Nomina { get; set; }
        public string Mensaje { get; set; }
    }

    /// <summary>
    /// Reply shape with three independent code/message pairs: the unprefixed Code/Response, the EM_
    /// pair and the EN_ pair. Each pair has its own int code and nothing ties the pairs together,
    /// so one can be set while the others stay at zero or null.
    /// </summary>
    public class RespuestaDevices
    {
        public int Code { get; set; }
        public string Response { get; set; }
        public string DeviceKey { get; set; }
        public int EM_Code { get; set; }
        public string EM_Response { get; set; }

        public string CompanyId { get; set; }
        public string EM_CompanyId { get; set; }
        public int EN_Code { get; set; }
        public string EN_Response { get; set; }
    }

    /// <summary>
    /// Wrapper around a single byte array. Json.NET writes a byte[] as a Base64 string and reads it
    /// back the same way.
    /// </summary>
    public class DalmeRia
    {
        public byte[] Datos { get; set; }
    }
    /// <summary>
    /// Minimal code/message reply, the same pair as the first two members of RespuestaDevices.
    /// </summary>
    public class AlreLor
    {
        public int Code { get; set; }
        public string Response { get; set; }
    }
    /// <summary>
    /// Five fixed attachment slots addressed by position, Data0 to Data4. Slots that are not filled
    /// stay null.
    /// </summary>
    public class DatosConAdjuntos
    {
        public byte[] Data0 { get; set; }
        public byte[] Data1 { get; set; }
        public byte[] Data2 { get; set; }
        public byte[] Data3 { get; set; }
        public byte[] Data4 { get; set; }
    }
    /// <summary>
    /// Flat form of a licensing request: device credentials, then the applicant's fiscal and
    /// address data, then a Folios* group, a Compra* group and a FacturarA* group. Amounts such as
    /// CompraImporte are strings here, so any numeric parsing happens wherever they are read.
    /// </summary>
    public class DatosAutorizacion
    {
        public string AppId { get; set; }
        public string Version { get; set; }
        public string DeviceId { get; set; }
        public string DeviceAuth { get; set; }
        public string DeviceKey { get; set; }
        public string TipoSolicitud { get; set; }
        public string TipoRegistro { get; set; }
        public string Programa { get; set; }
        public string TipoTxt { get; set; }
        public string Nombre { get; set; }
        public string Rfc { get; set; }
        public string RegimenFiscal { get; set; }
        public string Calle { get; set; }
        public string NoExt { get; set; }
        public string NoInt { get; set; }
        public string Colonia { get; set; }
        public string Municipio { get; set; }
        public string Ciudad { get; set; }
        public string Estado { get; set; }
        public string Cp { get; set; }
        public string Telefono { get; set; }
        public string Correo { get; set; }
        public string Giro { get; set; }
        public string Contacto { get; set; }

        public string FoliosNombre { get; set; }
        public string FoliosRfc { get; set; }
        public string FoliosFolios { get; set; }
        public string FoliosSerie { get; set; }
        public string FoliosFolioInicial { get; set; }
        /// <summary>
        /// The only numeric member of this class. A payload that omits it leaves it at zero.
        /// </summary>
        public int FoliosCantidad { get; set; }

        public string CompraDistribuidor { get; set; }
        public string CompraFormaPago { get; set; }
        public string CompraFecha { get; set; }
        public string CompraFactura { get; set; }
        public string CompraBanco { get; set; }
        public string CompraReferencia { get; set; }
        public string CompraImporte { get; set; }
        public string CompraFoliosAdd { get; set; }
        public string CompraImporteFolios { get; set; }


        public string CodigoSolicitud { get; set; }
        public string CodigoAutirizacion { get; set; }
        public string ApiKey { get; set; }
        public string FacturarANombre { get; set; }
        public string FacturarARfc { get; set; }
        public string FacturarARegimenFiscal { get; set; }
        public string FacturarACp { get; set; }
        public string Data1Txt { get; set; }
        public string Data2Txt { get; set; }
    }

    /// <summary>
    /// Nested form of a request. Identity and device fields sit at the top, and address, payment
    /// and billing details move into the three child objects, any of which stays null when not
    /// supplied. Version is a double here but a string in DatosAutorizacion and DevicesViewModel.
    /// </summary>
    public class DatosSolicitud
    {
        public string RegistradoA { get; set; }
        public string Rfc { get; set; }
        public string RegimenFiscal { get; set; }
        public string Cp { get; set; }
        public string AppId { get; set; }
        public double Version { get; set; }
        public string DeviceId { get; set; }
        public string DeviceIdS { get; set; }
        public string DeviceIdSAnt { get; set; }
        public string TipoSolicitud { get; set; }
        public string Solicitud { get; set; }
        public string DatoSolicitud { get; set; }
        public string Mensaje { get; set; }
        public string Equipo { get; set; }

        public DatosSolicitaInfoAdd datosSolicitaInfoAdd { get; set; }
        public DatosSolicitaPago datosSolicitaPago { get; set; }
        public DatosSolicitaFacturarA datosSolicitaFacturarA { get; set; }
    }
    public class DatosSolicitaInfoAdd
    {
        public string Calle { get; set; }
        public string NoExt { get; set; }
        public string NoInt { get; set; }
        public string Colonia { get; set; }
        public string Municipio { get; set; }
        public string Ciudad { get; set; }
        public string Estado { get; set; }
        public string Cp { get; set; }
        public string Telefono { get; set; }
        public string Correo { get; set; }
        public string Giro { get; set; }
        public string Responsable { get; set; }
    }
    public class DatosSolicitaPago
    {
        public string Distribuidor { get; set; }
        public string FormaPago { get; set; }
        public string FechaFact { get; set; }
        public string NumeroFact { get; set; }
        /// <summary>
        /// Invoice amount as a double, unlike the string amounts in DatosAutorizacion.
        /// </summary>
        public double ImpFact { get; set; }
        public string TipoImagen { get; set; }
        public string TipoImagen2 { get; set; }
        public string TipoImagen3 { get; set; }
        public string TipoImagen4 { get; set; }
    }
    public class DatosSolicitaFacturarA
    {
        public string RegistradoA { get; set; }
        public string Rfc { get; set; }
        public string RegimenFiscal { get; set; }
        public string Cp { get; set; }
        public string Correo { get; set; }
    }
    public class DatosSolicitaDatosAdd
    {
        public string h1 { get; set; }
        public string h2 { get; set; }
        public string p { get; set; }
        public string f { get; set; }
    }

}
