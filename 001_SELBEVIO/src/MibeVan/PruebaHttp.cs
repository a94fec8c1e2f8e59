/*
 * Sends a caller-supplied JSON string by POST to an AuthDevices/Prueba endpoint and returns the
 * reply body as text. The two methods are twins: ProbarHttp uses the plain-HTTP base addresses and
 * ProbarHttps the HTTPS ones. In either method, AppId "NExp" switches to the second service
 * address. Base addresses come from appSettings with built-in fallbacks and are read once, when
 * the class is first used. Both methods block on their tasks, so they return only after the reply
 * has arrived.
 */
using System;
using System.Net.Http;
using System.Text;

namespace MibeVan
{
    public class PruebaHttp
    {
        /// <summary>
        /// The fallback applies only when the key is absent. Any configured value must end in a
        /// slash, because paths are appended by plain string concatenation.
        /// </summary>
        static readonly string url_ace_ns = System.Configuration.ConfigurationManager.AppSettings["MibeVan.UrlHttp"] ?? "http://licensing.example/";
        static readonly string url_ne_ns = System.Configuration.ConfigurationManager.AppSettings["MibeVan.UrlNEHttp"] ?? "http://api.payroll-service.example/api/";
        static readonly string url_ace = System.Configuration.ConfigurationManager.AppSettings["MibeVan.Url"] ?? "https://licensing.example/";
        static readonly string url_ne = System.Configuration.ConfigurationManager.AppSettings["MibeVan.UrlNE"] ?? "https://api.payroll-service.example/api/";

        public static string ProbarHttp(string AppId, string mensaje)
        {
            using (HttpClient client = new HttpClient())
            {
                DateTime tActual = DateTime.Now;
                var url = url_ace_ns;
                if (AppId == "NExp") url = url_ne_ns;
                client.BaseAddress = new Uri(url);
                // The request is posted to this full absolute address, so the BaseAddress set just
                // above does not change where it goes.
                url = url + "AuthDevices/Prueba";

                var datos = Encoding.Default.GetBytes(mensaje);
                HttpContent content = new StringContent(Encoding.UTF8.GetString(datos), Encoding.UTF8, "application/json");
                // Transport failures such as an unreachable host are not caught here. They surface
                // from .Result as an AggregateException.
                HttpResponseMessage response = client.PostAsync(url, content).Result;
                // A success status returns the body unchanged, while a failure status prefixes it
                // with "Error: ". Callers can tell the two outcomes apart only by that prefix.
                if (response.IsSuccessStatusCode)
                {
                    var responseContent = response.Content.ReadAsStringAsync();
                    responseContent.Wait();
                    return responseContent.Result;
                }
                else
                {
                    var error = response.Content.ReadAsStringAsync();
                    error.Wait();
                    if (error != null)
                    {
                        return "Error: " + error.Result;
                    }
                }
            }
            return "Error 99";
        }
        public static string ProbarHttps(string AppId, string mensaje)
        {
            using (HttpClient client = new HttpClient())
            {
                DateTime tActual = DateTime.Now;
                var url = url_ace;
                if (AppId == "NExp") url = url_ne;
                client.BaseAddress = new Uri(url);
                url = url + "AuthDevices/Prueba";

                var datos = Encoding.Default.GetBytes(mensaje);
                HttpContent content = new StringContent(Encoding.UTF8.GetString(datos), Encoding.UTF8, "application/json");
                // Identical flow to ProbarHttp; only the HTTPS base addresses differ.
                HttpResponseMessage response = client.PostAsync(url, content).Result;
                if (response.IsSuccessStatusCode)
                {
                    var responseContent = response.Content.ReadAsStringAsync();
                    responseContent.Wait();
                    return responseContent.Result;
                }
                else
                {
                    var error = response.Content.ReadAsStringAsync();
                    error.Wait();
                    if (error != null)
                    {
                        return "Error: " + error.Result;
                    }
                }
            }
            return "Error 99";
        }


    }
}
