/*
 * Client calls to a stamping service and to a local service. One method times a GET as a
 * connectivity check, and two upload methods PUT user or company JSON to a path built from an id,
 * key and user name parsed from a second JSON string. Each method creates and disposes its own
 * HttpClient and blocks on the result, so callers wait for the full round trip and get back only a
 * status text or a bool. The file also holds the data shapes exchanged with the stamping service:
 * the full invoice payload, its per-concept complement carrier and the company import record.
 */
using System;
using System.Net.Http;
using System.Text;
using System.Xml.Serialization;
using Newtonsoft.Json;



namespace TalriNex
{

    public static class Exportacion
    {
        const string url_local = "https://localhost:44384/";
        const string url_fe = "http://api.stamping.example/";
        const string url_ne = "http://api.stamping.example/";

        /// <summary>
        /// Builds a readable report instead of throwing on an HTTP error status. It gives seconds
        /// elapsed since the request started, followed by either the success body or the status
        /// code and error body. Every timing is measured from the same start, so later figures
        /// include the time spent reading the body.
        /// </summary>
        public static string VerificarConexión()
        {
            String respuesta = "";
            using (HttpClient client = new HttpClient())
            {
                DateTime tActual = DateTime.Now;
                var url = url_fe;
                client.BaseAddress = new Uri(url);
                url = url + "api/timbrado";
                HttpResponseMessage response = client.GetAsync(url).Result;  // Blocking call!
                if (response.IsSuccessStatusCode)
                {
                    respuesta = string.Format("Respuesta recibida: {0}", (DateTime.Now - tActual).TotalSeconds);
                    var responseContent = response.Content.ReadAsStringAsync();
                    responseContent.Wait();
                    respuesta += ", " + responseContent.Result;
                }
                else
                {
                    respuesta = string.Format("Conexión fallida: {0} Status: {1}", (DateTime.Now - tActual).TotalSeconds, response.StatusCode);
                    var error = response.Content.ReadAsStringAsync();
                    error.Wait();
                    if (error != null)
                    {
                        respuesta += string.Format(", Respuesta convertida: {0}", (DateTime.Now - tActual).TotalSeconds);
                        respuesta += ", Error: " + error.Result;
                    }
                }
            }
            if (respuesta == "") respuesta = "No fue posible conectarse con el servidor";
            return respuesta;
        }
        /// <summary>
        /// Returns true only when the PUT succeeds. The GET of api/usuarios before it only writes
        /// its outcome to the console and does not affect the result. The us text is parsed as a
        /// UsuariosImportar array, so malformed JSON throws before any request is made, but it is
        /// sent as the body exactly as received.
        /// </summary>
        public static bool Usuarios(string datos, string us)
        {
            UsuariosImportar[] usuarios = JsonConvert.DeserializeObject<UsuariosImportar[]>(us);
            // datos must be a JSON object with id, key and usuario. A literal null yields a null
            // dat, and the URL building below then throws.
            DatosExportacion dat = JsonConvert.DeserializeObject<DatosExportacion>(datos);

            using (HttpClient client = new HttpClient())
            {
                var url = url_local;
                client.BaseAddress = new Uri(url);
                url = url + "api/usuarios";
                HttpResponseMessage response = client.GetAsync(url).Result;  // Blocking call!
                if (response.IsSuccessStatusCode)
                {
                    Console.Write("Success");
                }
                else
                {
                    Console.Write("Status: " + response.StatusCode + " Error: " + response.RequestMessage);
                }

                url = url_local;
                // For example, id 7, key "k1" and usuario "u1" give api/usuarios/7/k1/u1 under the
                // local base address.
                url += "api/usuarios/" + dat.id.ToString() + "/" + dat.key + "/" + dat.usuario;
                HttpContent content = new StringContent(us, Encoding.UTF8, "application/json");
                HttpResponseMessage response2 = client.PutAsync(url, content).Result;  // Blocking call!
                if (response2.IsSuccessStatusCode)
                {
                    Console.Write("Success");
                    return true;
                }
                else
                {
                    Console.Write("Status: " + response2.StatusCode + " Error: " + response2.RequestMessage);
                }
            }

            return false;
        }

        /// <summary>
        /// Same contract as Usuarios, but with a single PUT to api/empresas/{id}/{key}/{usuario}.
        /// The em text is parsed as an EmpresasImportar array and then sent verbatim as the body.
        /// </summary>
        public static bool Empresas(string datos, string em)
        {
            EmpresasImportar[] empresas = JsonConvert.DeserializeObject<EmpresasImportar[]>(em);
            DatosExportacion dat = JsonConvert.DeserializeObject<DatosExportacion>(datos);

            using (HttpClient client = new HttpClient())
            {
                var url = url_local;
                client.BaseAddress = new Uri(url);
                url = url + "api/empresas/" + dat.id.ToString() + "/" + dat.key + "/" + dat.usuario;
                HttpContent content = new StringContent(em, Encoding.UTF8, "application/json");
                HttpResponseMessage response2 = client.PutAsync(url, content).Result;  // Blocking call!
                if (response2.IsSuccessStatusCode)
                {
                    Console.Write("Success");
                    return true;
                }
                else
                {
                    Console.Write("Status: " + response2.StatusCode + " Error: " + response2.RequestMessage);
                }
            }

            return false;
        }

        /// <summary>
        /// Builds a 12-character code from single characters of the local time written as
        /// yyyy-MM-ddTHH:mm:ss. In that string, positions 0 to 3 hold the year, 5 and 6 the month,
        /// 8 and 9 the day, 11 and 12 the hour, and 14 and 15 the minutes. The code takes, in
        /// order: minute tens, day units, third year digit, hour tens, month tens, fourth year
        /// digit, day tens, hour units, first year digit, minute units, second year digit, month
        /// units. Seconds never contribute, so the value stays the same for a whole minute.
        /// </summary>
        static string Ct()
        {
            string fechaActual = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss");
            string codigo = fechaActual.Substring(14, 1) + fechaActual.Substring(9, 1) + fechaActual.Substring(2, 1) + fechaActual.Substring(11, 1);
            codigo += fechaActual.Substring(5, 1) + fechaActual.Substring(3, 1) + fechaActual.Substring(8, 1) + fechaActual.Substring(12, 1);
            codigo += fechaActual.Substring(0, 1) + fechaActual.Substring(15, 1) + fechaActual.Substring(1, 1) + fechaActual.Substring(6, 1);
            return codigo;
        }
    }

    /// <summary>
    /// Id, key and user name that Usuarios and Empresas place as the last three path segments of
    /// the PUT address.
    /// </summary>
    internal class DatosExportacion
    {
        public int id { get; set; }
        public string key { get; set; }
        public string usuario { get; set; }
    }

    /// <summary>
    /// Body posted by Timbrado.CFDI_CreaXML. It carries the comprobante, the sealed XML in
    /// xmlString, and complements moved out into JSON strings in ComprobanteComplementos and
    /// ConceptoComplementos.
    /// </summary>
    public class ComprobanteCompleto
    {
        public Comprobante Comprobante { get; set; }
        public IncluyeComplementos IncluyeComplementos { get; set; }
        public EVVOLIO.SeltaVia.Complementos Complementos { get; set; }
        public string xmlString { get; set; }
        public string RealizadoPor { get; set; }
        public System.Collections.Generic.List<string> ComprobanteComplementos { get; set; }
        public System.Collections.Generic.List<ComprobanteConceptoComplementos> ConceptoComplementos { get; set; }

        public Donatarias Donatarias { get; set; }
        public ImpuestosLocales ImpuestosLocales { get; set; }
        public LeyendasFiscales LeyendasFiscales { get; set; }
        public Nomina[] Nominas { get; set; }
        public NotariosPublicos NotariosPublicos { get; set; }
        public parcialesconstruccion ParcialesConstruccion { get; set; }

        public ComercioExterior ComercioExterior { get; set; }

        public ComercioExterior20.ComercioExterior ComercioExterior20 { get; set; }

        public INE Ine { get; set; }
    }
    public class ComprobanteCompleto2
    {
        public string Comprobante { get; set; }
        public IncluyeComplementos IncluyeComplementos { get; set; }
        public EVVOLIO.SeltaVia.Complementos Complementos { get; set; }
    }
    public class ComprobanteCompletoPagos
    {
        public Comprobante Comprobante { get; set; }
        public Pagos Pagos { get; set; }
    }
    /// <summary>
    /// One entry per concept. CFDI_CreaXML fills these in the same order as Comprobante.Conceptos,
    /// and ComprobanteConceptoComplementoConcepto holds the JSON of that concept's complement, or
    /// null when the concept has none.
    /// </summary>
    public class ComprobanteConceptoComplementos
    {
        public string ComprobanteConceptoComplementoConcepto { get; set; }
        public instEducativas Iedu { get; set; }
        public PorCuentadeTerceros Terceros { get; set; }
        public string claveProdServ { get; set; }
        public decimal importe { get; set; }
    }

    /// <summary>
    /// Element type of the array parsed from the em argument of Exportacion.Empresas. The service
    /// receives the original text, not a re-serialization of these objects.
    /// </summary>
    public class EmpresasImportar
    {
        public string IdPrograma { get; set; }
        public string Nombre { get; set; }
        public string Rfc { get; set; }
        public string Correo { get; set; }
        public int UltimoEjercicioPagado { get; set; }
        public string ActivadoPor { get; set; }
        public int IdAce { get; set; }
        public string PacId { get; set; }
        public int IdPac { get; set; }
        public string ApiKey { get; set; }
        public int TimbresTotales { get; set; }
        public string UltimaModificacion { get; set; }
    }
}
