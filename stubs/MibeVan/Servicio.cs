// Stand-in for the device-licensing and usage-authorization web service that MibeVan.Devices and
// MibeVan.PruebaHttp (001_SELBEVIO/src/MibeVan) call: AuthDevices/Validar, Valida, Verificacion,
// Enviar, EnvioSolicitud, Solicita, SolicitaVerifica, Prueba and ACE_Manage/Clie, _Clientes,
// _Distribuidores, _Auth_Devices, _Auth_Companies (the client takes these names from the 8th
// character of the operation, "MIBEVAN_Clientes", so they keep the underscore). It reads the
// requests the client sends and answers in the service's JSON shape (RespuestaDevices / AlreLor:
// a Code and a Response), and it ALWAYS refuses: no device, company or request is ever
// authorized, whatever key, setting or date is sent.
// Usage: mono MibeVanStub.exe <port>   (http://127.0.0.1:<port>/ only; runs until its process is ended)
using System;
using System.IO;
using System.Net;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace MibeVanStub
{
    public static class Servicio
    {
        const int NoAutorizado = 403;
        const int DatosInvalidos = 400;

        public static int Main(string[] args)
        {
            int puerto;
            if (args.Length < 1 || !int.TryParse(args[0], out puerto))
            {
                Console.Error.WriteLine("Uso: MibeVanStub.exe <puerto>");
                return 2;
            }
            var listener = new HttpListener();
            listener.Prefixes.Add(string.Format("http://127.0.0.1:{0}/", puerto));
            listener.Start();
            Console.WriteLine("MibeVan stand-in on http://127.0.0.1:{0}/", puerto);
            while (true)
            {
                var contexto = listener.GetContext();
                try { Atender(contexto); }
                catch (Exception ex) { Console.Error.WriteLine(ex); }
                finally { contexto.Response.Close(); }
            }
        }

        static void Atender(HttpListenerContext contexto)
        {
            // The client joins its base address (which may end in api/) with Controller/Action.
            var partes = contexto.Request.Url.AbsolutePath.Trim('/').Split('/');
            var ruta = partes.Length >= 2 ? partes[partes.Length - 2] + "/" + partes[partes.Length - 1] : "";
            string cuerpo;
            using (var lector = new StreamReader(contexto.Request.InputStream, Encoding.UTF8))
                cuerpo = lector.ReadToEnd();
            JObject respuesta;
            int estado = 200;
            try
            {
                respuesta = Responder(ruta, contexto.Request.HttpMethod, cuerpo);
                if (respuesta == null)
                {
                    estado = 404;
                    respuesta = Respuesta(404, "No existe el recurso: " + contexto.Request.Url.AbsolutePath);
                }
            }
            catch (JsonException ex)
            {
                respuesta = Respuesta(DatosInvalidos, "Solicitud no válida: " + ex.Message);
            }
            catch (FormatException ex)
            {
                respuesta = Respuesta(DatosInvalidos, "Solicitud no válida: " + ex.Message);
            }
            var datos = Encoding.UTF8.GetBytes(respuesta.ToString(Formatting.None));
            contexto.Response.StatusCode = estado;
            contexto.Response.ContentType = "application/json; charset=utf-8";
            contexto.Response.ContentLength64 = datos.Length;
            contexto.Response.OutputStream.Write(datos, 0, datos.Length);
        }

        static JObject Responder(string ruta, string metodo, string cuerpo)
        {
            bool get = metodo == "GET";
            switch (ruta)
            {
                case "AuthDevices/Valida":
                case "AuthDevices/Verificacion":
                case "ACE_Manage/Clie":
                    return get ? Respuesta(NoAutorizado, string.Format("{0}: el servicio no autoriza dispositivos ({1:yyyy-MM-dd HH:mm:ss})", ruta, DateTime.Now)) : null;
                case "AuthDevices/Prueba":
                    return get ? null : Respuesta(NoAutorizado, string.Format("Prueba recibida ({0} caracteres); el servicio no autoriza dispositivos", cuerpo.Length));
            }
            if (get) return null;
            var solicitud = JObject.Parse(cuerpo);
            switch (ruta)
            {
                case "AuthDevices/Validar":
                    return Dispositivo(solicitud);
                case "AuthDevices/Enviar":
                    var correo = Adjunto(solicitud);
                    var enviar = Dispositivo(correo);
                    enviar["EN_Code"] = NoAutorizado;
                    enviar["EN_Response"] = "Correo no enviado a " + Texto(correo, "ReceiverId") + ": dispositivo no autorizado";
                    return enviar;
                case "AuthDevices/EnvioSolicitud":
                    var aut = Adjunto(solicitud);
                    var envio = Respuesta(NoAutorizado, string.Format("Solicitud{0} de {1} ({2}) no autorizada", Tipo(aut), Texto(aut, "Nombre"), Texto(aut, "Rfc")));
                    envio["EN_Code"] = NoAutorizado;
                    envio["EN_Response"] = "Solicitud no enviada";
                    return envio;
                case "AuthDevices/Solicita":
                case "AuthDevices/SolicitaVerifica":
                    var sol = Adjunto(solicitud);
                    if (Texto(sol, "AppId") == "" || Texto(sol, "DeviceIdS") == "" || Texto(sol, "RegistradoA") == "")
                        return Respuesta(DatosInvalidos, "Datos incompletos: AppId, DeviceIdS y RegistradoA son obligatorios");
                    var resp = Respuesta(NoAutorizado, ruta.EndsWith("Verifica")
                        ? string.Format("El equipo {0} no tiene solicitud autorizada", Texto(sol, "DeviceIdS"))
                        : string.Format("Solicitud{0} de {1} ({2}) rechazada para el equipo {3}", Tipo(sol), Texto(sol, "RegistradoA"), Texto(sol, "Rfc"), Texto(sol, "DeviceIdS")));
                    resp["DeviceKey"] = "-";
                    return resp;
                case "ACE_Manage/_Clientes":
                case "ACE_Manage/_Distribuidores":
                case "ACE_Manage/_Auth_Devices":
                case "ACE_Manage/_Auth_Companies":
                    var bytes = Bytes(solicitud, "Datos");
                    if (bytes == null || bytes.Length == 0) return Respuesta(DatosInvalidos, "Sin datos para " + ruta);
                    return Respuesta(NoAutorizado, string.Format("{0}: consulta no autorizada ({1} bytes recibidos)", ruta, bytes.Length));
            }
            return null;
        }

        // RespuestaDevices of a device (and its company, if one is named) that is not authorized.
        static JObject Dispositivo(JObject d)
        {
            if (Texto(d, "AppId") == "" || Texto(d, "DeviceId") == "")
                return Respuesta(DatosInvalidos, "Datos incompletos: AppId y DeviceId son obligatorios");
            var r = Respuesta(NoAutorizado, string.Format("Dispositivo no autorizado: {0} ({1} {2})", Texto(d, "DeviceId"), Texto(d, "AppId"), Texto(d, "Version")));
            r["DeviceKey"] = "-";
            var empresa = Texto(d, "TaxId") != "" ? Texto(d, "TaxId") : Texto(d, "CompanyId");
            if (empresa != "")
            {
                r["EM_Code"] = NoAutorizado;
                r["EM_Response"] = "Empresa no autorizada: " + empresa;
                r["EM_CompanyId"] = "-";
            }
            return r;
        }

        // Data0 of DatosConAdjuntos carries the request itself as UTF-8 JSON.
        static JObject Adjunto(JObject adjuntos)
        {
            var data0 = Bytes(adjuntos, "Data0");
            if (data0 == null) throw new FormatException("falta Data0");
            return JObject.Parse(Encoding.UTF8.GetString(data0));
        }

        static byte[] Bytes(JObject o, string campo)
        {
            var v = o[campo];
            return v == null || v.Type == JTokenType.Null ? null : Convert.FromBase64String((string)v);
        }

        static string Texto(JObject o, string campo)
        {
            var v = o[campo];
            return v == null || v.Type == JTokenType.Null ? "" : v.ToString().Trim();
        }

        static string Tipo(JObject o)
        {
            var tipo = Texto(o, "TipoSolicitud");
            return tipo == "" ? "" : " " + tipo;
        }

        static JObject Respuesta(int code, string response)
        {
            return new JObject { ["Code"] = code, ["Response"] = response };
        }
    }
}
