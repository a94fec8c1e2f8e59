/*
 * Wraps a remote service's AuthDevices and ACE_Manage routes in static, blocking calls. One set of
 * methods uses the url_ace/url_ne bases and a matching set whose names end in Http uses
 * url_ace_ns/url_ne_ns. Each call creates its own HttpClient, appends a route to a base address,
 * serializes the request with Json.NET, sends it and waits for the result. On a 2xx status the
 * body is deserialized into RespuestaDevices or AlreLor; otherwise a local result is returned with
 * Code 99 and error text in Response. Device calls first reorder the tax key through TaxKey, and
 * upload calls store the serialized request as bytes in adjuntos.Data0. The only shared data are
 * the readonly base addresses, but several methods write into the objects the caller passes in.
 */
using System;
using System.Net.Http;
using System.Text;
using Newtonsoft.Json;

namespace MibeVan
{
    /// <summary>
    /// Holds no instance state: every member is static, and the only shared data are the readonly
    /// base addresses, which are set once when the type is first used.
    /// </summary>
    public class Devices
    {
        const string url_local = "https://localhost:5000/";
        const string url_ne_local = "http://localhost:5001/api/";
        /// <summary>
        /// Read from app settings on first use of the type; AppSettings returns null for a missing
        /// key, so ?? then falls back to the literal. Routes are appended by plain string
        /// concatenation, so a configured value must end in "/": a base ending in "/api" would give
        /// ".../apiAuthDevices/Validar". A value that is not an absolute URI makes new Uri throw in
        /// every method that uses this base.
        /// </summary>
        static readonly string url_ace = System.Configuration.ConfigurationManager.AppSettings["MibeVan.Url"] ?? "https://invoicing-service.example/";
        /// <summary>
        /// Base for Validar and Enviar when the device's AppId is exactly "NExp". It has the same
        /// fallback and trailing-slash rules as url_ace.
        /// </summary>
        static readonly string url_ne = System.Configuration.ConfigurationManager.AppSettings["MibeVan.UrlNE"] ?? "https://payroll-service.example/api/";
        //Sin SSL Url
        static readonly string url_ace_ns = System.Configuration.ConfigurationManager.AppSettings["MibeVan.UrlHttp"] ?? "http://invoicing-service.example/";
        /// <summary>
        /// The two *_ns bases replace url_ace and url_ne in the methods whose names end in Http.
        /// Each is read from its own settings key, with the same fallback and trailing-slash rules.
        /// </summary>
        static readonly string url_ne_ns = System.Configuration.ConfigurationManager.AppSettings["MibeVan.UrlNEHttp"] ?? "http://payroll-service.example/api/";

        /// <summary>
        /// Posts the device as JSON to AuthDevices/Validar and returns either the service's
        /// RespuestaDevices or, on a non-2xx status, one built locally. Connection and timeout
        /// failures are not caught here: the blocking .Result rethrows them to the caller as
        /// AggregateException.
        /// </summary>
        public static RespuestaDevices Validar(DevicesViewModel device)
        {
            // Collects elapsed-time checkpoints as text. It reaches the caller only through
            // Response on the error path.
            var logTime = "";
            var deviceResponse = new RespuestaDevices();
            using (var cliente = new HttpClient())
            {
                // Each checkpoint is DateTime.Now minus this start time, in seconds, e.g. "Cargar
                // contenido: 0.0031".
                var timeStart = DateTime.Now;
                // The comparison is ordinal and case-sensitive: only "NExp" selects url_ne. Any
                // other value, including null or "nexp", selects url_ace.
                var url = device.AppId != "NExp" ? url_ace : url_ne;
                // The url passed to PostAsync below is absolute, so HttpClient does not resolve it
                // against BaseAddress. This line still throws UriFormatException if the configured
                // base is not a valid absolute URI.
                cliente.BaseAddress = new Uri(url);
                url += "AuthDevices/Validar";
                // A null or empty TaxKey is sent unchanged; any other value is replaced by its
                // reordered form. The new value is written into the caller's object, so passing
                // the same instance to a second call reorders the already reordered key again.
                // Keys shorter than 32 characters make TaxKey throw before anything is sent.
                if (!string.IsNullOrEmpty(device.TaxKey))
                {
                    device.TaxKey = TaxKey(device.TaxKey);
                }
                // Serialization happens after the TaxKey step, so the service receives the
                // reordered key.
                var deviceJson = JsonConvert.SerializeObject(device);
                var contentDevice = Encoding.Default.GetBytes(deviceJson);
                // The body is sent with media type application/json and charset utf-8.
                HttpContent dataDevice = new StringContent(Encoding.UTF8.GetString(contentDevice), Encoding.UTF8, "application/json");
                // First checkpoint: the time spent building the body, measured before the request
                // goes out.
                logTime = string.Format("Cargar contenido: {0}", (DateTime.Now - timeStart).TotalSeconds);
                // Blocks until the response, including its content, has been received. A refused
                // connection or a timeout surfaces here as an exception.
                var respuestaDevice = cliente.PostAsync(url, dataDevice).Result;
                // True only for status codes 200 through 299; every other status takes the error
                // path.
                if (respuestaDevice.IsSuccessStatusCode)
                {
                    logTime += string.Format(", Respuesta recibida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                    var resultado = respuestaDevice.Content.ReadAsStringAsync();
                    resultado.Wait();
                    // The deserialized object replaces the one created above, so on success every
                    // field, Code included, comes from the service's JSON.
                    deviceResponse = JsonConvert.DeserializeObject<RespuestaDevices>(resultado.Result);
                    logTime += string.Format(", Respuesta convertida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                }
                else
                {
                    // On the error path the response body is read and becomes the start of the
                    // error text.
                    var resultado = respuestaDevice.Content.ReadAsStringAsync();
                    resultado.Wait();
                    if (resultado != null)
                    {
                        logTime += string.Format(", Respuesta convertida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                        // The body comes first, then the checkpoints. For example, a 400 response
                        // with body "bad" gives "Error: bad, Cargar contenido: 0.002, Respuesta
                        // convertida: 0.41".
                        logTime = "Error: " + resultado.Result + ", " + logTime;
                    }
                    // Failure marker set locally: Code 99, the text above in Response and "-" in
                    // DeviceKey. Other fields keep the defaults of a new RespuestaDevices.
                    deviceResponse.Code = 99;
                    deviceResponse.Response = logTime;
                    deviceResponse.DeviceKey = "-";
                }
            }
            return deviceResponse;
        }

        /// <summary>
        /// Sends a GET with no body to AuthDevices/Valida on url_ace and returns a text summary
        /// rather than an object. On success it also writes "Success" to the console without a
        /// newline.
        /// </summary>
        public static string Valida()
        {
            var resultadoRespuesta = "";
            using (var cliente = new HttpClient())
            {
                var timeStart = DateTime.Now;
                var url = url_ace;
                cliente.BaseAddress = new Uri(url);
                url += "AuthDevices/Valida";
                // As in Validar, a connection failure here throws to the caller instead of
                // producing a summary string.
                var response = cliente.GetAsync(url).Result;
                if (response.IsSuccessStatusCode)
                {
                    // On success the result is the elapsed time followed by the raw body, e.g.
                    // "Respuesta recibida: 0.52, <body>".
                    resultadoRespuesta = string.Format("Respuesta recibida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                    var resultado = response.Content.ReadAsStringAsync();
                    resultado.Wait();
                    resultadoRespuesta += ", " + resultado.Result;
                    Console.Write("Success");
                }
                else
                {
                    // StatusCode prints as its enum name and RequestMessage as its text form
                    // (method, URI and headers), giving e.g. "Status: NotFound Error: Method: GET,
                    // RequestUri: ...". The response body is not read on this path.
                    resultadoRespuesta = "Status: " + response.StatusCode + " Error: " + response.RequestMessage;
                    Console.Write(resultadoRespuesta);
                }
            }
            return resultadoRespuesta;
        }

        /// <summary>
        /// Same shape and result text as Valida, but queries AuthDevices/Verificacion. It is built
        /// on url_ace like Valida.
        /// </summary>
        public static string ValidaNE()
        {
            var resultadoRespuesta = "";
            using (var cliente = new HttpClient())
            {
                var timeStart = DateTime.Now;
                var url = url_ace;
                cliente.BaseAddress = new Uri(url);
                url += "AuthDevices/Verificacion";
                var response = cliente.GetAsync(url).Result;
                if (response.IsSuccessStatusCode)
                {
                    resultadoRespuesta = string.Format("Respuesta recibida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                    var resultado = response.Content.ReadAsStringAsync();
                    resultado.Wait();
                    resultadoRespuesta += ", " + resultado.Result;
                    Console.Write("Success");
                }
                else
                {
                    resultadoRespuesta = "Status: " + response.StatusCode + " Error: " + response.RequestMessage;
                    Console.Write(resultadoRespuesta);
                }
            }
            return resultadoRespuesta;
        }

        /// <summary>
        /// Like Validar, but the device is sent inside adjuntos. The device's UTF-8 JSON bytes go
        /// into adjuntos.Data0, and adjuntos is what gets posted to AuthDevices/Enviar. Json.NET
        /// writes a byte[] as a base64 string, so the service receives the device JSON
        /// base64-encoded in the Data0 field.
        /// </summary>
        public static RespuestaDevices Enviar(DevicesViewModel device, DatosConAdjuntos adjuntos)
        {
            var logTime = "";
            var deviceResponse = new RespuestaDevices();
            using (var cliente = new HttpClient())
            {
                var timeStart = DateTime.Now;
                // Chooses the base the same way Validar does: only the exact AppId "NExp" selects
                // url_ne.
                var url = device.AppId != "NExp" ? url_ace : url_ne;
                cliente.BaseAddress = new Uri(url);
                url += "AuthDevices/Enviar";
                if (!string.IsNullOrEmpty(device.TaxKey))
                {
                    // The key must be reordered before the device is serialized, so that the
                    // nested copy carries the reordered key.
                    device.TaxKey = TaxKey(device.TaxKey);
                }
                Encoding enc = Encoding.UTF8;
                var deviceJson = JsonConvert.SerializeObject(device);
                var contentDevice = enc.GetBytes(deviceJson);
                // Overwrites Data0 on the caller's object, replacing whatever it held. A null
                // adjuntos throws NullReferenceException here, before any request is sent.
                adjuntos.Data0 = contentDevice;
                var xmlAdjuntoJson = JsonConvert.SerializeObject(adjuntos);
                var contentAdjunto = Encoding.Default.GetBytes(xmlAdjuntoJson);
                logTime = string.Format("Cargar contenido: {0}", (DateTime.Now - timeStart).TotalSeconds);
                // Only the outer adjuntos JSON is the HTTP body; the device exists in it only as
                // the Data0 bytes.
                HttpContent dataAdjunto = new StringContent(Encoding.UTF8.GetString(contentAdjunto), Encoding.UTF8, "application/json");
                var respuestaDevice = cliente.PostAsync(url, dataAdjunto).Result;
                if (respuestaDevice.IsSuccessStatusCode)
                {
                    logTime += string.Format(", Respuesta recibida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                    var resultado = respuestaDevice.Content.ReadAsStringAsync();
                    resultado.Wait();
                    deviceResponse = JsonConvert.DeserializeObject<RespuestaDevices>(resultado.Result);
                    logTime += string.Format(", Respuesta convertida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                }
                else
                {
                    var resultado = respuestaDevice.Content.ReadAsStringAsync();
                    resultado.Wait();
                    if (resultado != null)
                    {
                        // Unlike Validar, the error text is only the numeric status and the reason
                        // phrase, e.g. "500 - Internal Server Error". It replaces the build
                        // checkpoint, and the body that was read is not included.
                        logTime = string.Format("{0} - {1}", (int)respuestaDevice.StatusCode, respuestaDevice.ReasonPhrase);
                    }
                    deviceResponse.Code = 99;
                    deviceResponse.Response = logTime;
                    deviceResponse.DeviceKey = "-";
                }
            }
            return deviceResponse;
        }

        /// <summary>
        /// Posts a DatosAutorizacion to AuthDevices/EnvioSolicitud, nested in adjuntos.Data0 the
        /// same way Enviar nests the device. It always uses url_ace because there is no AppId
        /// choice, and it has no TaxKey step. Error text is built as in Validar.
        /// </summary>
        public static RespuestaDevices EnvioSolicitud(DatosAutorizacion solicitud, DatosConAdjuntos adjuntos)
        {
            var logTime = "";
            var deviceResponse = new RespuestaDevices();
            using (var cliente = new HttpClient())
            {
                var timeStart = DateTime.Now;
                var url = url_ace;
                cliente.BaseAddress = new Uri(url);
                url += "AuthDevices/EnvioSolicitud";
                Encoding enc = Encoding.UTF8;
                var solicitudJson = JsonConvert.SerializeObject(solicitud);
                var contentSolicitud = enc.GetBytes(solicitudJson);
                // The caller's adjuntos is modified: Data0 now holds the UTF-8 JSON of solicitud.
                adjuntos.Data0 = contentSolicitud;
                var xmlAdjuntoJson = JsonConvert.SerializeObject(adjuntos);
                var contentAdjunto = Encoding.Default.GetBytes(xmlAdjuntoJson);
                logTime = string.Format("Cargar contenido: {0}", (DateTime.Now - timeStart).TotalSeconds);
                HttpContent dataAdjunto = new StringContent(Encoding.UTF8.GetString(contentAdjunto), Encoding.UTF8, "application/json");
                var respuestaDevice = cliente.PostAsync(url, dataAdjunto).Result;
                if (respuestaDevice.IsSuccessStatusCode)
                {
                    logTime += string.Format(", Respuesta recibida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                    var resultado = respuestaDevice.Content.ReadAsStringAsync();
                    resultado.Wait();
                    deviceResponse = JsonConvert.DeserializeObject<RespuestaDevices>(resultado.Result);
                    logTime += string.Format(", Respuesta convertida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                }
                else
                {
                    var resultado = respuestaDevice.Content.ReadAsStringAsync();
                    resultado.Wait();
                    if (resultado != null)
                    {
                        logTime += string.Format(", Respuesta convertida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                        logTime = "Error: " + resultado.Result + ", " + logTime;
                    }
                    deviceResponse.Code = 99;
                    deviceResponse.Response = logTime;
                    deviceResponse.DeviceKey = "-";
                }
            }
            return deviceResponse;
        }

        /// <summary>
        /// Sends a DatosSolicitud nested in adjuntos.Data0, as EnvioSolicitud does. The verifica
        /// flag picks the route: true gives AuthDevices/SolicitaVerifica and false gives
        /// AuthDevices/Solicita. Both go to url_ace.
        /// </summary>
        public static RespuestaDevices Solicita(DatosSolicitud solicitud, DatosConAdjuntos adjuntos, bool verifica)
        {
            var logTime = "";
            var deviceResponse = new RespuestaDevices();
            using (var cliente = new HttpClient())
            {
                var timeStart = DateTime.Now;
                var url = url_ace;
                cliente.BaseAddress = new Uri(url);
                if (verifica)
                {
                    url += "AuthDevices/SolicitaVerifica";
                }
                else
                {
                    url += "AuthDevices/Solicita";
                }
                Encoding enc = Encoding.UTF8;
                var solicitudJson = JsonConvert.SerializeObject(solicitud);
                var contentSolicitud = enc.GetBytes(solicitudJson);
                // Data0 on the caller's adjuntos is replaced by the UTF-8 JSON bytes of solicitud.
                adjuntos.Data0 = contentSolicitud;
                var xmlAdjuntoJson = JsonConvert.SerializeObject(adjuntos);
                var contentAdjunto = Encoding.Default.GetBytes(xmlAdjuntoJson);
                logTime = string.Format("Cargar contenido: {0}", (DateTime.Now - timeStart).TotalSeconds);
                HttpContent dataAdjunto = new StringContent(Encoding.UTF8.GetString(contentAdjunto), Encoding.UTF8, "application/json");
                var respuestaDevice = cliente.PostAsync(url, dataAdjunto).Result;
                if (respuestaDevice.IsSuccessStatusCode)
                {
                    logTime += string.Format(", Respuesta recibida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                    var resultado = respuestaDevice.Content.ReadAsStringAsync();
                    resultado.Wait();
                    deviceResponse = JsonConvert.DeserializeObject<RespuestaDevices>(resultado.Result);
                    logTime += string.Format(", Respuesta convertida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                }
                else
                {
                    var resultado = respuestaDevice.Content.ReadAsStringAsync();
                    resultado.Wait();
                    if (resultado != null)
                    {
                        logTime += string.Format(", Respuesta convertida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                        logTime = "Error: " + resultado.Result + ", " + logTime;
                    }
                    deviceResponse.Code = 99;
                    deviceResponse.Response = logTime;
                    deviceResponse.DeviceKey = "-";
                }
            }
            return deviceResponse;
        }

        /// <summary>
        /// Sends a GET with every parameter in the query string and no body, so nothing is
        /// serialized and adjuntos is not involved. The response is handled as in Validar.
        /// </summary>
        public static RespuestaDevices SolicitaAutentica(DatosSolicitud solicitud)
        {
            var logTime = "";
            var deviceResponse = new RespuestaDevices();
            using (var cliente = new HttpClient())
            {
                var timeStart = DateTime.Now;
                var url = url_ace;
                cliente.BaseAddress = new Uri(url);
                // appIdVesion joins AppId and Version with a hyphen; for example, AppId "A1" and
                // Version "3" give "appIdVesion=A1-3". Only RegistradoA is trimmed, so " abc "
                // becomes "abc". A null RegistradoA throws NullReferenceException before any
                // request is made.
                url += string.Format("AuthDevices/AsignarSolicitud?appIdVesion={0}-{1}&solicitante={2}", solicitud.AppId, solicitud.Version, solicitud.RegistradoA.Trim());
                // String concatenation turns null into empty text, so a null DeviceIdS gives
                // "deviceId=" with an empty value instead of throwing.
                url += "&deviceId=" + solicitud.DeviceIdS + "&tipoMovimiento=" + solicitud.TipoSolicitud;
                // A failed connection throws to the caller here, as in Validar.
                var respuestaDevice = cliente.GetAsync(url).Result;
                if (respuestaDevice.IsSuccessStatusCode)
                {
                    // No build checkpoint was recorded, so logTime starts with a leading ", ".
                    logTime += string.Format(", Respuesta recibida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                    var resultado = respuestaDevice.Content.ReadAsStringAsync();
                    resultado.Wait();
                    deviceResponse = JsonConvert.DeserializeObject<RespuestaDevices>(resultado.Result);
                    logTime += string.Format(", Respuesta convertida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                }
                else
                {
                    var resultado = respuestaDevice.Content.ReadAsStringAsync();
                    resultado.Wait();
                    if (resultado != null)
                    {
                        logTime += string.Format(", Respuesta convertida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                        // Because logTime had no first checkpoint, a body "x" gives "Error: x, ,
                        // Respuesta convertida: 0.3", with two commas in a row.
                        logTime = "Error: " + resultado.Result + ", " + logTime;
                    }
                    deviceResponse.Code = 99;
                    deviceResponse.Response = logTime;
                    deviceResponse.DeviceKey = "-";
                }
            }
            return deviceResponse;
        }

        /// <summary>
        /// GET to ACE_Manage/Clie on url_ace. It returns the same kind of text summary as Valida:
        /// elapsed time and body on success, status name and request text otherwise.
        /// </summary>
        public static string Clie()
        {
            var resultadoRespuesta = "";
            using (var cliente = new HttpClient())
            {
                var timeStart = DateTime.Now;
                var url = url_ace;
                cliente.BaseAddress = new Uri(url);
                url += "ACE_Manage/Clie";
                var response = cliente.GetAsync(url).Result;
                if (response.IsSuccessStatusCode)
                {
                    resultadoRespuesta = string.Format("Respuesta recibida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                    var resultado = response.Content.ReadAsStringAsync();
                    resultado.Wait();
                    resultadoRespuesta += ", " + resultado.Result;
                    Console.Write("Success");
                }
                else
                {
                    resultadoRespuesta = "Status: " + response.StatusCode + " Error: " + response.RequestMessage;
                    Console.Write(resultadoRespuesta);
                }
            }
            return resultadoRespuesta;
        }

        /// <summary>
        /// Posts a DalmeRia to an ACE_Manage route taken from action and returns an AlreLor. On
        /// failure only Code and Response are set, because this result has no DeviceKey assignment.
        /// Connection failures are not caught.
        /// </summary>
        public static AlreLor ACE_Manage(DalmeRia request, string action)
        {
            var logTime = "";
            var deviceResponse = new AlreLor();
            using (var cliente = new HttpClient())
            {
                var timeStart = DateTime.Now;
                var url = url_ace;
                cliente.BaseAddress = new Uri(url);
                // The route is action without its first seven characters: "abcdefgXyz" posts to
                // "ACE_Manage/Xyz". An action of exactly seven characters leaves "ACE_Manage/", a
                // shorter one throws ArgumentOutOfRangeException, and null throws
                // NullReferenceException.
                url += "ACE_Manage/" + action.Substring(7);
                var deviceJson = JsonConvert.SerializeObject(request);
                var contentDevice = Encoding.Default.GetBytes(deviceJson);
                // The first checkpoint includes the full action, e.g. "Cargar contenido
                // abcdefgXyz: 0.001", so the error text shows which call failed.
                logTime = string.Format("Cargar contenido {0}: {1}", action, (DateTime.Now - timeStart).TotalSeconds);
                HttpContent dataDevice = new StringContent(Encoding.UTF8.GetString(contentDevice), Encoding.UTF8, "application/json");
                var respuestaDevice = cliente.PostAsync(url, dataDevice).Result;
                if (respuestaDevice.IsSuccessStatusCode)
                {
                    logTime += string.Format(", Respuesta recibida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                    var resultado = respuestaDevice.Content.ReadAsStringAsync();
                    resultado.Wait();
                    deviceResponse = JsonConvert.DeserializeObject<AlreLor>(resultado.Result);
                    logTime += string.Format(", Respuesta convertida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                }
                else
                {
                    var resultado = respuestaDevice.Content.ReadAsStringAsync();
                    resultado.Wait();
                    if (resultado != null)
                    {
                        logTime += string.Format(", Respuesta convertida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                        // As in Validar, the failure text starts with the response body and then
                        // lists the checkpoints.
                        logTime = "Error: " + resultado.Result + ", " + logTime;
                    }
                    deviceResponse.Code = 99;
                    deviceResponse.Response = logTime;
                }
            }
            return deviceResponse;
        }

        /// <summary>
        /// Builds a new 32-character string by taking one character from each of a fixed list of
        /// positions, in the order written. The list holds each position from 0 to 31 exactly once,
        /// so the first 32 characters are kept and only reordered, and anything past position 31 is
        /// dropped. The input must have at least 32 characters, or Substring throws
        /// ArgumentOutOfRangeException; null throws NullReferenceException.
        /// </summary>
        public static string TaxKey(string key)
        {
            // The first eight output characters come from positions 9, 14, 0, 30, 28, 4, 3 and 13.
            // For the input "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdef" they give "JOAecEDN".
            var taxKey = key.Substring(9, 1) + key.Substring(14, 1) + key.Substring(0, 1) + key.Substring(30, 1) + key.Substring(28, 1) + key.Substring(4, 1) + key.Substring(3, 1) + key.Substring(13, 1);
            taxKey += key.Substring(15, 1) + key.Substring(19, 1) + key.Substring(21, 1) + key.Substring(31, 1) + key.Substring(12, 1) + key.Substring(27, 1) + key.Substring(22, 1) + key.Substring(20, 1);
            taxKey += key.Substring(23, 1) + key.Substring(8, 1) + key.Substring(10, 1) + key.Substring(24, 1) + key.Substring(18, 1) + key.Substring(11, 1) + key.Substring(26, 1) + key.Substring(5, 1);
            taxKey += key.Substring(2, 1) + key.Substring(17, 1) + key.Substring(16, 1) + key.Substring(1, 1) + key.Substring(25, 1) + key.Substring(6, 1) + key.Substring(7, 1) + key.Substring(29, 1);
            // Applying the method twice does not restore the input, which matters to callers that
            // pass the same object more than once.
            return taxKey;
        }

        //http
        public static RespuestaDevices ValidarHttp(DevicesViewModel device)
        {
            var logTime = "";
            var deviceResponse = new RespuestaDevices();
            // Sends the same request as Validar, but to url_ace_ns or url_ne_ns. This is the only
            // method here wrapped in try: any exception, including a failed connection surfacing
            // through .Result or a tax key that is too short, becomes a Code 99 result instead of
            // reaching the caller.
            try
            {
                using (var cliente = new HttpClient())
                {
                    var timeStart = DateTime.Now;
                    // The "NExp" check matches Validar and only switches between the two *_ns
                    // bases.
                    var url = device.AppId != "NExp" ? url_ace_ns : url_ne_ns;
                    cliente.BaseAddress = new Uri(url);
                    url += "AuthDevices/Validar";
                    if (!string.IsNullOrEmpty(device.TaxKey))
                    {
                        // As in Validar, this reorders the key inside the caller's object.
                        device.TaxKey = TaxKey(device.TaxKey);
                    }
                    var deviceJson = JsonConvert.SerializeObject(device);
                    var contentDevice = Encoding.Default.GetBytes(deviceJson);
                    logTime = string.Format("Cargar contenido: {0}", (DateTime.Now - timeStart).TotalSeconds);
                    HttpContent dataDevice = new StringContent(Encoding.UTF8.GetString(contentDevice), Encoding.UTF8, "application/json");
                    var respuestaDevice = cliente.PostAsync(url, dataDevice).Result;
                    if (respuestaDevice.IsSuccessStatusCode)
                    {
                        logTime += string.Format(", Respuesta recibida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                        var resultado = respuestaDevice.Content.ReadAsStringAsync();
                        resultado.Wait();
                        deviceResponse = JsonConvert.DeserializeObject<RespuestaDevices>(resultado.Result);
                        logTime += string.Format(", Respuesta convertida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                    }
                    else
                    {
                        var resultado = respuestaDevice.Content.ReadAsStringAsync();
                        resultado.Wait();
                        if (resultado != null)
                        {
                            logTime += string.Format(", Respuesta convertida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                            // Builds the same "Error: body, checkpoints" text as Validar.
                            logTime = "Error: " + resultado.Result + ", " + logTime;
                        }
                        deviceResponse.Code = 99;
                        deviceResponse.Response = logTime;
                        deviceResponse.DeviceKey = "-";
                    }
                }
            }
            catch (Exception ex)
            {
                deviceResponse.Code = 99;
                // A failure under .Result usually arrives as AggregateException wrapping the
                // underlying error. The inner exception's message is therefore appended after a
                // comma when present; only one level of nesting is read.
                deviceResponse.Response = "Proceso en el envío HTTP, Error: " + ex.Message;
                deviceResponse.DeviceKey = "-";
                if (ex.InnerException != null)
                {
                    if (ex.InnerException.Message != null)
                    {
                        deviceResponse.Response += ", " + ex.InnerException.Message;
                    }
                }
            }
            return deviceResponse;
        }

        /// <summary>
        /// Valida against url_ace_ns: a GET to AuthDevices/Valida that returns the same text
        /// summary.
        /// </summary>
        public static string ValidaHttp()
        {
            var resultadoRespuesta = "";
            using (var cliente = new HttpClient())
            {
                var timeStart = DateTime.Now;
                var url = url_ace_ns;
                cliente.BaseAddress = new Uri(url);
                url += "AuthDevices/Valida";
                var response = cliente.GetAsync(url).Result;
                if (response.IsSuccessStatusCode)
                {
                    resultadoRespuesta = string.Format("Respuesta recibida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                    var resultado = response.Content.ReadAsStringAsync();
                    resultado.Wait();
                    resultadoRespuesta += ", " + resultado.Result;
                    Console.Write("Success");
                }
                else
                {
                    resultadoRespuesta = "Status: " + response.StatusCode + " Error: " + response.RequestMessage;
                    Console.Write(resultadoRespuesta);
                }
            }
            return resultadoRespuesta;
        }

        /// <summary>
        /// GET to AuthDevices/Verificacion on url_ne_ns, with the same text summary as ValidaNE.
        /// </summary>
        public static string ValidaNE_Http()
        {
            var resultadoRespuesta = "";
            using (var cliente = new HttpClient())
            {
                var timeStart = DateTime.Now;
                var url = url_ne_ns;
                cliente.BaseAddress = new Uri(url);
                url += "AuthDevices/Verificacion";
                var response = cliente.GetAsync(url).Result;
                if (response.IsSuccessStatusCode)
                {
                    resultadoRespuesta = string.Format("Respuesta recibida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                    var resultado = response.Content.ReadAsStringAsync();
                    resultado.Wait();
                    resultadoRespuesta += ", " + resultado.Result;
                    Console.Write("Success");
                }
                else
                {
                    resultadoRespuesta = "Status: " + response.StatusCode + " Error: " + response.RequestMessage;
                    Console.Write(resultadoRespuesta);
                }
            }
            return resultadoRespuesta;
        }

        /// <summary>
        /// Enviar over the *_ns bases, with the same nesting of the device in adjuntos.Data0 and
        /// the same TaxKey step. Its error text differs from Enviar's: it is "Error: body,
        /// checkpoints", as in Validar, rather than status number and reason phrase. Connection
        /// failures are not caught.
        /// </summary>
        public static RespuestaDevices EnviarHttp(DevicesViewModel device, DatosConAdjuntos adjuntos)
        {
            var logTime = "";
            var deviceResponse = new RespuestaDevices();
            using (var cliente = new HttpClient())
            {
                var timeStart = DateTime.Now;
                var url = device.AppId != "NExp" ? url_ace_ns : url_ne_ns;
                cliente.BaseAddress = new Uri(url);
                url += "AuthDevices/Enviar";
                if (!string.IsNullOrEmpty(device.TaxKey))
                {
                    device.TaxKey = TaxKey(device.TaxKey);
                }
                Encoding enc = Encoding.UTF8;
                var deviceJson = JsonConvert.SerializeObject(device);
                var contentDevice = enc.GetBytes(deviceJson);
                // The caller's adjuntos.Data0 is overwritten with the device's UTF-8 JSON bytes.
                adjuntos.Data0 = contentDevice;
                var xmlAdjuntoJson = JsonConvert.SerializeObject(adjuntos);
                var contentAdjunto = Encoding.Default.GetBytes(xmlAdjuntoJson);
                logTime = string.Format("Cargar contenido: {0}", (DateTime.Now - timeStart).TotalSeconds);
                HttpContent dataAdjunto = new StringContent(Encoding.UTF8.GetString(contentAdjunto), Encoding.UTF8, "application/json");
                var respuestaDevice = cliente.PostAsync(url, dataAdjunto).Result;
                if (respuestaDevice.IsSuccessStatusCode)
                {
                    logTime += string.Format(", Respuesta recibida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                    var resultado = respuestaDevice.Content.ReadAsStringAsync();
                    resultado.Wait();
                    deviceResponse = JsonConvert.DeserializeObject<RespuestaDevices>(resultado.Result);
                    logTime += string.Format(", Respuesta convertida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                }
                else
                {
                    var resultado = respuestaDevice.Content.ReadAsStringAsync();
                    resultado.Wait();
                    if (resultado != null)
                    {
                        logTime += string.Format(", Respuesta convertida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                        // The body text comes first, followed by the build checkpoint and the
                        // final one.
                        logTime = "Error: " + resultado.Result + ", " + logTime;
                    }
                    deviceResponse.Code = 99;
                    deviceResponse.Response = logTime;
                    deviceResponse.DeviceKey = "-";
                }
            }
            return deviceResponse;
        }

        /// <summary>
        /// EnvioSolicitud against url_ace_ns, with the same nesting in adjuntos.Data0 and the same
        /// error text.
        /// </summary>
        public static RespuestaDevices EnvioSolicitudHttp(DatosAutorizacion solicitud, DatosConAdjuntos adjuntos)
        {
            var logTime = "";
            var deviceResponse = new RespuestaDevices();
            using (var cliente = new HttpClient())
            {
                var timeStart = DateTime.Now;
                var url = url_ace_ns;
                cliente.BaseAddress = new Uri(url);
                url += "AuthDevices/EnvioSolicitud";
                Encoding enc = Encoding.UTF8;
                var solicitudJson = JsonConvert.SerializeObject(solicitud);
                var contentSolicitud = enc.GetBytes(solicitudJson);
                // Replaces Data0 on the caller's adjuntos, as EnvioSolicitud does.
                adjuntos.Data0 = contentSolicitud;
                var xmlAdjuntoJson = JsonConvert.SerializeObject(adjuntos);
                var contentAdjunto = Encoding.Default.GetBytes(xmlAdjuntoJson);
                logTime = string.Format("Cargar contenido: {0}", (DateTime.Now - timeStart).TotalSeconds);
                HttpContent dataAdjunto = new StringContent(Encoding.UTF8.GetString(contentAdjunto), Encoding.UTF8, "application/json");
                var respuestaDevice = cliente.PostAsync(url, dataAdjunto).Result;
                if (respuestaDevice.IsSuccessStatusCode)
                {
                    logTime += string.Format(", Respuesta recibida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                    var resultado = respuestaDevice.Content.ReadAsStringAsync();
                    resultado.Wait();
                    deviceResponse = JsonConvert.DeserializeObject<RespuestaDevices>(resultado.Result);
                    logTime += string.Format(", Respuesta convertida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                }
                else
                {
                    var resultado = respuestaDevice.Content.ReadAsStringAsync();
                    resultado.Wait();
                    if (resultado != null)
                    {
                        logTime += string.Format(", Respuesta convertida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                        logTime = "Error: " + resultado.Result + ", " + logTime;
                    }
                    deviceResponse.Code = 99;
                    deviceResponse.Response = logTime;
                    deviceResponse.DeviceKey = "-";
                }
            }
            return deviceResponse;
        }

        /// <summary>
        /// Solicita against url_ace_ns: verifica chooses between SolicitaVerifica and Solicita, and
        /// the request is nested in adjuntos.Data0.
        /// </summary>
        public static RespuestaDevices SolicitaHttp(DatosSolicitud solicitud, DatosConAdjuntos adjuntos, bool verifica)
        {
            var logTime = "";
            var deviceResponse = new RespuestaDevices();
            using (var cliente = new HttpClient())
            {
                var timeStart = DateTime.Now;
                var url = url_ace_ns;
                cliente.BaseAddress = new Uri(url);
                if (verifica)
                {
                    url += "AuthDevices/SolicitaVerifica";
                }
                else
                {
                    url += "AuthDevices/Solicita";
                }
                Encoding enc = Encoding.UTF8;
                var solicitudJson = JsonConvert.SerializeObject(solicitud);
                var contentSolicitud = enc.GetBytes(solicitudJson);
                // Data0 on the caller's object now holds solicitud's UTF-8 JSON.
                adjuntos.Data0 = contentSolicitud;
                var xmlAdjuntoJson = JsonConvert.SerializeObject(adjuntos);
                var contentAdjunto = Encoding.Default.GetBytes(xmlAdjuntoJson);
                logTime = string.Format("Cargar contenido: {0}", (DateTime.Now - timeStart).TotalSeconds);
                HttpContent dataAdjunto = new StringContent(Encoding.UTF8.GetString(contentAdjunto), Encoding.UTF8, "application/json");
                var respuestaDevice = cliente.PostAsync(url, dataAdjunto).Result;
                if (respuestaDevice.IsSuccessStatusCode)
                {
                    logTime += string.Format(", Respuesta recibida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                    var resultado = respuestaDevice.Content.ReadAsStringAsync();
                    resultado.Wait();
                    deviceResponse = JsonConvert.DeserializeObject<RespuestaDevices>(resultado.Result);
                    logTime += string.Format(", Respuesta convertida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                }
                else
                {
                    var resultado = respuestaDevice.Content.ReadAsStringAsync();
                    resultado.Wait();
                    if (resultado != null)
                    {
                        logTime += string.Format(", Respuesta convertida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                        logTime = "Error: " + resultado.Result + ", " + logTime;
                    }
                    deviceResponse.Code = 99;
                    deviceResponse.Response = logTime;
                    deviceResponse.DeviceKey = "-";
                }
            }
            return deviceResponse;
        }

        /// <summary>
        /// SolicitaAutentica against url_ace_ns, using the same query-string rules (only
        /// RegistradoA trimmed, null DeviceIdS sent as empty).
        /// </summary>
        public static RespuestaDevices SolicitaAutenticaHttp(DatosSolicitud solicitud)
        {
            var logTime = "";
            var deviceResponse = new RespuestaDevices();
            using (var cliente = new HttpClient())
            {
                var timeStart = DateTime.Now;
                var url = url_ace_ns;
                cliente.BaseAddress = new Uri(url);
                url += string.Format("AuthDevices/AsignarSolicitud?appIdVesion={0}-{1}&solicitante={2}", solicitud.AppId, solicitud.Version, solicitud.RegistradoA.Trim());
                url += "&deviceId=" + solicitud.DeviceIdS + "&tipoMovimiento=" + solicitud.TipoSolicitud;
                var respuestaDevice = cliente.GetAsync(url).Result;
                if (respuestaDevice.IsSuccessStatusCode)
                {
                    // As in SolicitaAutentica, logTime has no build checkpoint, so the error text
                    // gets the same doubled comma.
                    logTime += string.Format(", Respuesta recibida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                    var resultado = respuestaDevice.Content.ReadAsStringAsync();
                    resultado.Wait();
                    deviceResponse = JsonConvert.DeserializeObject<RespuestaDevices>(resultado.Result);
                    logTime += string.Format(", Respuesta convertida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                }
                else
                {
                    var resultado = respuestaDevice.Content.ReadAsStringAsync();
                    resultado.Wait();
                    if (resultado != null)
                    {
                        logTime += string.Format(", Respuesta convertida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                        logTime = "Error: " + resultado.Result + ", " + logTime;
                    }
                    deviceResponse.Code = 99;
                    deviceResponse.Response = logTime;
                    deviceResponse.DeviceKey = "-";
                }
            }
            return deviceResponse;
        }

        /// <summary>
        /// Clie against url_ace_ns: a GET to ACE_Manage/Clie that returns a text summary.
        /// </summary>
        public static string ClieHttp()
        {
            var resultadoRespuesta = "";
            using (var cliente = new HttpClient())
            {
                var timeStart = DateTime.Now;
                var url = url_ace_ns;
                cliente.BaseAddress = new Uri(url);
                url += "ACE_Manage/Clie";
                var response = cliente.GetAsync(url).Result;
                if (response.IsSuccessStatusCode)
                {
                    resultadoRespuesta = string.Format("Respuesta recibida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                    var resultado = response.Content.ReadAsStringAsync();
                    resultado.Wait();
                    resultadoRespuesta += ", " + resultado.Result;
                    Console.Write("Success");
                }
                else
                {
                    resultadoRespuesta = "Status: " + response.StatusCode + " Error: " + response.RequestMessage;
                    Console.Write(resultadoRespuesta);
                }
            }
            return resultadoRespuesta;
        }

        /// <summary>
        /// ACE_Manage against url_ace_ns, with the same route rule and AlreLor result. Only Code
        /// and Response are set on failure.
        /// </summary>
        public static AlreLor ACE_ManageHttp(DalmeRia request, string action)
        {
            var logTime = "";
            var deviceResponse = new AlreLor();
            using (var cliente = new HttpClient())
            {
                var timeStart = DateTime.Now;
                var url = url_ace_ns;
                cliente.BaseAddress = new Uri(url);
                // Drops the first seven characters of action, as ACE_Manage does; actions shorter
                // than seven characters throw.
                url += "ACE_Manage/" + action.Substring(7);
                var deviceJson = JsonConvert.SerializeObject(request);
                var contentDevice = Encoding.Default.GetBytes(deviceJson);
                logTime = string.Format("Cargar contenido {0}: {1}", action, (DateTime.Now - timeStart).TotalSeconds);
                HttpContent dataDevice = new StringContent(Encoding.UTF8.GetString(contentDevice), Encoding.UTF8, "application/json");
                var respuestaDevice = cliente.PostAsync(url, dataDevice).Result;
                if (respuestaDevice.IsSuccessStatusCode)
                {
                    logTime += string.Format(", Respuesta recibida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                    var resultado = respuestaDevice.Content.ReadAsStringAsync();
                    resultado.Wait();
                    deviceResponse = JsonConvert.DeserializeObject<AlreLor>(resultado.Result);
                    logTime += string.Format(", Respuesta convertida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                }
                else
                {
                    var resultado = respuestaDevice.Content.ReadAsStringAsync();
                    resultado.Wait();
                    if (resultado != null)
                    {
                        logTime += string.Format(", Respuesta convertida: {0}", (DateTime.Now - timeStart).TotalSeconds);
                        logTime = "Error: " + resultado.Result + ", " + logTime;
                    }
                    deviceResponse.Code = 99;
                    deviceResponse.Response = logTime;
                }
            }
            return deviceResponse;
        }
    }
}
