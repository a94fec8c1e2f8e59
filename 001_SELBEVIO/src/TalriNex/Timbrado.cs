/*
 * Seals a comprobante, posts it to the stamping service as JSON, and on success writes the
 * returned stamped CFDI to disk. The outcome comes back as a bool plus three out values. Before
 * posting, CFDI_CreaXML moves document-level and, for some flags, concept-level complements out of
 * the comprobante into JSON strings, so the service receives them apart from the serialized
 * object. RespuestaTimbrado, RespuestaPac and EstadoTimbrado describe the reply. A separate path
 * checks a CFDI's cancellation status with the SAT consultation web service: it wraps the
 * service's event-based call in a task and offers both an awaitable and a blocking form.
 */
using System;
using System.Net.Http;
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using Newtonsoft.Json;
using System.Net.Http.Headers;
using System.Threading.Tasks;
using System.Collections.Generic;
using System.Windows.Forms;

using EVVOLIO;

using System.Security;
using System.Security.Cryptography.X509Certificates;

namespace TalriNex
{
    public static class Timbrado
    {
        const string url_local = "https://localhost:44384/";
        const string url_fe = "http://api.stamping.example/";
        const string url_ne = "http://api.stamping.example/";

        /// <summary>
        /// Genera un XML CDFI factura electrónica
        /// </summary>
        /// <param name="certificado">Certificado con la llave privada deltimbrador</param>
        /// <param name="xmlNomArchivo">Nombre con el que se guardara el archivo en la ruta indicada</param>
        public static bool CFDI_CreaXML(Comprobante comprobante, SELBEVIO.Certificado certificado, string xmlNomArchivo, string API_KEY, bool boTimbrado, List<XmlElement> complementoXML, 
            EVVOLIO.SeltaVia.Complementos complementos, string ubicTemporal, string schemaCFDI, Programas programa, string realizadoPor, string ini, SELBEVIO.CFDI_Configuracion configCFDI, SELBEVIO.frmProceso fProceso,
            out TimbreFiscalDigital timbreFiscalDigital, out string timbre, out string advertencias)
        {
            ///////////////TIMBRAR///////////
            DateTime tActual = DateTime.Now;
            // Sealing comes first. A null result ends the method with all three out values set,
            // before any network call is made.
            EVVOLIO.IResultadoSellado resultadoSellado = SeltaVia.CFDI_CreaSello(comprobante, certificado, xmlNomArchivo, complementos,
                ubicTemporal, schemaCFDI, ini, configCFDI, fProceso);
            if (resultadoSellado == null)
            {
                timbreFiscalDigital = null;
                timbre = null;
                advertencias = "No ha sido posible crear el sello del comprobante";
                return false;
            }

            DateTime tActual2 = DateTime.Now;
            string respuesta = string.Format("Sellado: {0}", (tActual2 - tActual).TotalSeconds);

            using (HttpClient client = new HttpClient())
            {
                var url = url_fe;
                // NomiExpress stops here with an error message, so only the other programs reach
                // the request.
                if (programa == Programas.NomiExpress)
                {
                    timbreFiscalDigital = null;
                    timbre = null;
                    advertencias = "Error en la implementación";
                    return false;
                }
                client.BaseAddress = new Uri(url);
                // The program's numeric value, the API key and the issuer's RFC become path
                // segments. For example, a program with enum value 2, key "K" and RFC "R1" gives
                // api/Timbrado/2/K/R1.
                url = url + string.Format("api/Timbrado/{0}/{1}/{2}", (int)programa, API_KEY, comprobante.Emisor.Rfc);

                ComprobanteCompleto completo = new ComprobanteCompleto();
                completo.Comprobante = comprobante;
                completo.Complementos = complementos;
                completo.IncluyeComplementos = IncluyeComplementos.IncuyeSello;

                // The sealed XML travels as text alongside the object form, so the service
                // receives both.
                completo.xmlString = resultadoSellado.xmlString;

                ////////////COMPLEMENTOS////////////
                if (comprobante.Complemento != null)
                {
                    List<string> jsons = new List<string>();
                    foreach (var c in comprobante.Complemento)
                    {
                        // Each complement's Any content becomes one JSON string, kept in the
                        // comprobante's complement order.
                        string json = JsonConvert.SerializeObject(c.Any);
                        jsons.Add(json);
                    }
                    completo.ComprobanteComplementos = jsons;

                    // Clearing Complemento after copying stops the complements from being
                    // serialized twice: once inside Comprobante and again in
                    // ComprobanteComplementos.
                    completo.Comprobante.Complemento = null;
                }

                // Concept-level complements are moved out only when the iedu or terceros11 flag is
                // set. Otherwise ConceptoComplementos stays null and concept complements remain
                // inside the comprobante.
                if (complementos.HasFlag(SeltaVia.Complementos.iedu) || complementos.HasFlag(SeltaVia.Complementos.terceros11))
                {
                    completo.ConceptoComplementos = new List<ComprobanteConceptoComplementos>();

                    for (int i = 0; i < completo.Comprobante.Conceptos.Length; i++)
                    {
                        var con = completo.Comprobante.Conceptos[i];
                        var comC = new ComprobanteConceptoComplementos();
                        comC.claveProdServ = con.ClaveProdServ;
                        comC.importe = con.Importe;
                        var jsonC = con.ComplementoConcepto != null ? JsonConvert.SerializeObject(con.ComplementoConcepto.Any) : null;
                        comC.ComprobanteConceptoComplementoConcepto = jsonC;
                        completo.ConceptoComplementos.Add(comC);
                        // The concept's complement is cleared once its JSON has been taken, for
                        // the same reason as at document level. Entries are added by index, so
                        // they line up with Conceptos by position.
                        con.ComplementoConcepto = null;
                    }
                }

                ComprobanteCompleto2 completo2 = new ComprobanteCompleto2();
                completo2.Comprobante = JsonConvert.SerializeObject(completo.Comprobante);
                completo2.Complementos = complementos;
                completo2.IncluyeComplementos = IncluyeComplementos.IncuyeSello;

                // The request body is this serialization of completo.
                var datos = JsonConvert.SerializeObject(completo);
                respuesta += string.Format("/n Cargar contenido: {0}", (DateTime.Now - tActual).TotalSeconds);

                HttpContent content = new StringContent(datos, Encoding.UTF8, "application/json");

                HttpResponseMessage response = client.PostAsync(url, content).Result;  // Blocking call!
                if (response.IsSuccessStatusCode)
                {
                    respuesta += string.Format("/n Respuesta recibida: {0}", (DateTime.Now - tActual).TotalSeconds);
                    var responseContent = response.Content.ReadAsStringAsync();
                    responseContent.Wait();

                    // Success is decided by the HTTP status alone; the reply's Estado is not
                    // checked. The out values are set, and the CFDI text is written to
                    // xmlNomArchivo, replacing any file already there.
                    var respuestaTimbradoFE = JsonConvert.DeserializeObject<Timbrado.RespuestaTimbrado>(responseContent.Result);
                    respuesta += string.Format("/n Respuesta convertida: {0}", (DateTime.Now - tActual).TotalSeconds);

                    timbreFiscalDigital = respuestaTimbradoFE.TimbreFiscalDigital;
                    timbre = respuestaTimbradoFE.CFDI;
                    advertencias = "";

                    System.IO.File.WriteAllText(xmlNomArchivo, respuestaTimbradoFE.CFDI);
                }
                else
                {
                    // On an error status, the out values are an empty TimbreFiscalDigital and an
                    // empty timbre, not nulls as in the earlier failures. advertencias carries the
                    // elapsed time, the status code and the error body.
                    timbreFiscalDigital = new TimbreFiscalDigital();
                    timbre = "";
                    advertencias = string.Format("Conexión fallida: {0} Status: {1}", (DateTime.Now - tActual).TotalSeconds, response.StatusCode);

                    var error = response.Content.ReadAsStringAsync();
                    error.Wait();
                    if (error != null)
                    {
                        advertencias += string.Format("/n Respuesta convertida: {0}", (DateTime.Now - tActual).TotalSeconds);
                        advertencias += "/n Error: " + error.Result;
                    }

                    respuesta += "/n " + advertencias;
                    Console.Write(advertencias);
                    return false;
                }
            }
            Console.Write(respuesta);
            return true;
        }

        /// <summary>
        /// Code, Origen and Message fields shared by service replies. Code is text, not a number.
        /// </summary>
        public abstract class RespuestaPac
        {
            public string Code { get; set; }
            public string Origen { get; set; }
            public string Message { get; set; }
        }

        /// <summary>
        /// Deserialized from the success body of the stamping POST. CFDI is the stamped XML that
        /// gets written to disk, and TimbreFiscalDigital is handed to the caller as received.
        /// </summary>
        public class RespuestaTimbrado : RespuestaPac
        {
            public EstadoTimbrado Estado { get; set; }
            public string CFDI { get; set; }
            public string CadenaOriginal { get; set; }
            public TimbreFiscalDigital TimbreFiscalDigital { get; set; }
            public System.Exception Exception { get; set; }
        }

        /// <summary>
        /// The numbers are set explicitly, so an integer state in reply JSON keeps mapping to the
        /// same member even if members are reordered. Note the jump from 5 to 99.
        /// </summary>
        public enum EstadoTimbrado
        {
            Timbrado = 0,
            PreviamenteTimbrada = 1,
            Fallido = 2,
            CreditoInsuficiente = 3,
            EnProceso = 4,
            TimbradoExterno = 5,
            ErrorEnTimbrado = 99,
        }

        /// <summary>
        /// Blocking wrapper. It sets TLS 1.2 as the only protocol in a process-wide setting,
        /// replacing rather than extending the current value, then waits on the async query. The
        /// async method turns failures inside its try block into an Acuse, so those do not reach
        /// Wait as exceptions.
        /// </summary>
        public static EVVOLIO.wsSAT_ConsultaCFDI.Acuse VerificaEstadoDeCancelacion(string expresionImpresa)
        {
            EVVOLIO.wsSAT_ConsultaCFDI.Acuse acuse = new EVVOLIO.wsSAT_ConsultaCFDI.Acuse();

            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12;
            var consultaAcuse = VerificaEstadoDeCancelacionAsync(expresionImpresa);
            consultaAcuse.Wait();
            if (consultaAcuse != null)
            {
                acuse = consultaAcuse.Result;
            }

            return acuse;
        }
        /// <summary>
        /// Adapts the service's event-based ConsultaAsync to a task: the completion handler
        /// completes a TaskCompletionSource, and that task is awaited. The handler is attached
        /// before the call starts, so a fast completion cannot be missed.
        /// </summary>
        public static async Task<EVVOLIO.wsSAT_ConsultaCFDI.Acuse> VerificaEstadoDeCancelacionAsync(string expresionImpresa)
        {
            EVVOLIO.wsSAT_ConsultaCFDI.Acuse acuse = new EVVOLIO.wsSAT_ConsultaCFDI.Acuse();

            EVVOLIO.wsSAT_ConsultaCFDI.ConsultaCFDIService satService = new EVVOLIO.wsSAT_ConsultaCFDI.ConsultaCFDIService();
            var tcs = new TaskCompletionSource<EVVOLIO.wsSAT_ConsultaCFDI.Acuse>();
            try
            {
                satService.ConsultaCompleted += (sender, e) =>
                {
                    try
                    {
                        // Reading e.Result throws when the call failed. That exception lands in
                        // the catch and faults the task instead of completing it.
                        acuse = e.Result;
                        tcs.TrySetResult(acuse);
                    }
                    catch (Exception ex)
                    {
                        tcs.TrySetException(new NullReferenceException("Error en el timbrado Advans 33p, respuesta del servidor: " + ex.Message));
                    }
                };
                // ConsultaAsync only starts the call. Starting it on a pool thread means the
                // completion event is not posted back to a UI thread, and ConfigureAwait(false)
                // keeps the continuations off that thread as well. This matters because
                // VerificaEstadoDeCancelacion blocks its caller with Wait.
                await Task.Run(() => { satService.ConsultaAsync(expresionImpresa); }).ConfigureAwait(false);
                acuse = await tcs.Task.ConfigureAwait(false);
                return acuse;
            }
            catch (Exception ex)
            {
                // Any failure in the try block, including a faulted completion, becomes an Acuse
                // with CodigoEstatus "-1" and the exception message appended to Estado. Callers
                // therefore test CodigoEstatus rather than catch an exception.
                return new EVVOLIO.wsSAT_ConsultaCFDI.Acuse() { CodigoEstatus = "-1", EsCancelable = "", EstatusCancelacion = "", Estado = "No ha sido posible verificar, intente más tarde. " + ex.Message };
            }
        }
    }
    
    /// <summary>
    /// Element type of the array parsed from the us argument of Exportacion.Usuarios. Unlike
    /// EmpresasImportar it has no Rfc, and it adds stamp and mail counters.
    /// </summary>
    public class UsuariosImportar
    {
        public string IdPrograma { get; set; }
        public string Nombre { get; set; }
        public string Correo { get; set; }
        public int UltimoEjercicioPagado { get; set; }
        public string ActivadoPor { get; set; }
        public int IdAce { get; set; }
        public string PacId { get; set; }
        public int IdPac { get; set; }
        public string ApiKey { get; set; }
        public int TimbresTotales { get; set; }
        public int TimbresEnProceso { get; set; }
        public int TimbresUsados { get; set; }
        public int TimbresConsumidosEscritorio { get; set; }
        public int CorreosEnviados { get; set; }
        public string UltimaModificacion { get; set; }
    }
}
