/*
 * Talks to a remote licensing API over HTTPS with JSON. One call validates a device for a given
 * ejercicio, and another reports how many stamps were used. Both post the device id with an
 * uppercase hex SHA-256 digest of the API key in place of the key itself. Each call blocks on the
 * HTTP task, turns a non-success response into the first message of its error body, and requires a
 * success body to echo the same device id. The outcome is a bool plus an out error string, and the
 * nested view-model classes are the request and response shapes serialized by Newtonsoft.Json.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Security.Cryptography;
using System.Net;

namespace EVVOLIO
{
    public static class NM_Timbrado
    {
        /// <summary>
        /// Base address shared by both calls; each one appends its own /licensing path to it.
        /// </summary>
        private static string url = "https://api.licensing.example/api";

        /// <summary>
        /// Returns true only when the POST succeeds and the response's DeviceId equals deviceId.
        /// error stays empty on success and otherwise holds the server message, the mismatch text
        /// or the exception text.
        /// </summary>
        public static bool NM_Timbrado_ValidaAsync(string deviceId, string apiKey, int ejercicio, out string error)
        {
            error = "";
            ValidateDeviceVm device = new ValidateDeviceVm()
            {
                DeviceId = deviceId,
                Secret = GetHashString(apiKey),
                EjercicioATimbrar = ejercicio
            };

            // HttpRequestHeader enum names are used as header names, so Accept goes out as
            // "Accept" and ContentType as a header literally named "ContentType". The body's
            // Content-Type comes from the StringContent, which sets application/json with UTF-8.
            var httpRequestMessage = new HttpRequestMessage
            {
                Method = HttpMethod.Post,
                RequestUri = new Uri(url + "/licensing/validate"),
                Headers = {
                    { HttpRequestHeader.Accept.ToString(), "application/json" },
                    { HttpRequestHeader.ContentType.ToString(), "application/json" },
                    {"Api-Version", "1.0" },
                },
                Content = new StringContent(JsonConvert.SerializeObject(device), Encoding.UTF8, "application/json")
            };
            try
            {
                var cliente = new HttpClient();
                var respTask = cliente.SendAsync(httpRequestMessage);
                // Wait blocks the calling thread until the response arrives. A failed task
                // surfaces as AggregateException, whose InnerException message the catch block
                // appends.
                respTask.Wait();
                var resultTask = respTask.Result.Content.ReadAsStringAsync();
                resultTask.Wait();
                if (!respTask.Result.IsSuccessStatusCode)
                {
                    // A failure body is read as a JSON object whose values are string arrays, and
                    // the first string of the first entry becomes error. A body of another shape,
                    // an empty object or a JSON null throws here and is reported by the catch
                    // block instead.
                    var resulta = JsonConvert.DeserializeObject<Dictionary<string, string[]>>(resultTask.Result);
                    error = resulta.Values.First().First();
                    return false;
                }
                else
                {
                    ActivationCodeVm acvm = JsonConvert.DeserializeObject<ActivationCodeVm>(resultTask.Result);
                    // A success status alone is not enough: the body must deserialize to an
                    // ActivationCodeVm whose DeviceId matches the one that was sent.
                    if(acvm.DeviceId != deviceId)
                    {
                        error = "No se puede localizar el dispositivo seleccionado";
                        return false;
                    }
                }
            }
            catch (Exception ex)
            {
                error = ex.Message;
                if (ex.InnerException != null)
                {
                    error += "\n Inner: " + ex.InnerException.Message;
                }
                return false;
            }
            return true;
        }
        
        
        /// <summary>
        /// Follows the same request and response flow as NM_Timbrado_ValidaAsync but posts the
        /// stamp count to /licensing/count. Success again requires the echoed DeviceId to match.
        /// </summary>
        public static bool NM_Timbrado_Escritorio_Agrega(string deviceId, string apiKey,int timbres, out string error)
        {
            error = "";
            TimbresConsumidosEscritotioVM device = new TimbresConsumidosEscritotioVM()
            {
                DeviceId = deviceId,
                Secret = GetHashString(apiKey),
                Timbres = timbres,
            };

            var httpRequestMessage = new HttpRequestMessage
            {
                Method = HttpMethod.Post,
                RequestUri = new Uri(url + "/licensing/count"),
                Headers = {
                    { HttpRequestHeader.Accept.ToString(), "application/json" },
                    { HttpRequestHeader.ContentType.ToString(), "application/json" },
                    {"Api-Version", "1.0" },
                },
                Content = new StringContent(JsonConvert.SerializeObject(device), Encoding.UTF8, "application/json")
            };
            try
            {
                var cliente = new HttpClient();
                var respTask = cliente.SendAsync(httpRequestMessage);
                respTask.Wait();
                var resultTask = respTask.Result.Content.ReadAsStringAsync();
                resultTask.Wait();
                if (!respTask.Result.IsSuccessStatusCode)
                {
                    var resulta = JsonConvert.DeserializeObject<Dictionary<string, string[]>>(resultTask.Result);
                    error = resulta.Values.First().First();
                    return false;
                }
                else
                {
                    ActivationCodeVm acvm = JsonConvert.DeserializeObject<ActivationCodeVm>(resultTask.Result);
                    if (acvm.DeviceId != deviceId)
                    {
                        error = "No se puede localizar el dispositivo seleccionado";
                        return false;
                    }
                }
            }
            catch (Exception ex)
            {
                error = ex.Message;
                if (ex.InnerException != null)
                {
                    error += "\n Inner: " + ex.InnerException.Message;
                }
                return false;
            }
            return true;
        }
        
        private static byte[] GetHash(string inputString)
        {
            // SHA-256 over the UTF-8 bytes of the input always yields 32 bytes. A null input makes
            // Encoding.GetBytes throw ArgumentNullException.
            using (HashAlgorithm algorithm = SHA256.Create())
                return algorithm.ComputeHash(Encoding.UTF8.GetBytes(inputString));
        }

        /// <summary>
        /// Renders the 32-byte digest as 64 uppercase hex characters, two per byte, so a byte 10
        /// becomes "0A". This string is what both requests send as Secret.
        /// </summary>
        public static string GetHashString(string inputString)
        {
            var sb = new StringBuilder();
            foreach (byte b in GetHash(inputString))
            {
                sb.Append(b.ToString("X2"));
            }

            return sb.ToString();
        }


        /// <summary>
        /// Request body for /licensing/validate: the device id, the hashed secret and the ejercicio
        /// to stamp.
        /// </summary>
        public class ValidateDeviceVm
        {
            public string DeviceId { get; set; }
            public string Secret { get; set; }
            public int EjercicioATimbrar { get; set; }
        }

        /// <summary>
        /// Request body for /licensing/count: the device id, the hashed secret and the number of
        /// stamps.
        /// </summary>
        public class TimbresConsumidosEscritotioVM
        {
            public string DeviceId { get; set; }
            public string Secret { get; set; }
            public int Timbres { get; set; }
        }

        /// <summary>
        /// Success response shape for both endpoints. Of its three properties, the methods above
        /// read only DeviceId.
        /// </summary>
        public class ActivationCodeVm
        {
            public string Id { get; set; }
            public string DeviceId { get; set; }
            public string ActivationCode { get; set; }
        }
    }
}
