using EVVOLIO.ws33Advans_2;
using System;

namespace SELBEVIO
{
    /// <summary>
    /// Synchronous stamping calls; each method throws on any non-success code and returns true only
    /// when stamping succeeded.
    /// </summary>
    class Advans
    {
        /// <summary>
        /// Timbrado de un CFDI 4.0 por medio del servicio advans 3
        /// </summary>
        /// <param name="rfcEmisor">RFC del emisor para bitacoras d sistema</param>
        /// <param name="API_KEY">Contraseña de acceso</param>
        /// <param name="sCFDI">String resultante de la corrida de los datos del CFDI 4.0 no timbrado</param>
        /// <param name="timbre">Salida de timbre fiscal</param>
        /// <param name="mensaje">Salida de los mensajes del resultado del timbrado</param>
        /// <returns></returns>
        public static bool Timbrar40(string rfcEmisor, string API_KEY, string sCFDI, out string timbre, out string mensaje)
        {
            timbre = "";
            mensaje = "";
            try
            {
                EVVOLIO.ws40Advans.advanswsdl serv = new EVVOLIO.ws40Advans.advanswsdl();
                serv.UserAgent = rfcEmisor;
                EVVOLIO.ws40Advans.RespuestaTimbre respTimbre = serv.timbrar(API_KEY, sCFDI);
                // 200 and 307 are both treated as success, and timbre takes the returned Timbre.
                if (respTimbre.Code == "200" || respTimbre.Code == "307")
                {
                    mensaje = respTimbre.Code + " - " + respTimbre.Message;
                    timbre = respTimbre.Timbre;
                }
                else
                {
                    mensaje = respTimbre.Code + " - " + respTimbre.Message;
                    // The message is set before throwing, but out values are not visible to the
                    // caller when an exception escapes.
                    throw new NullReferenceException("Error en el timbrado Advans 40, respuesta del servidor: "
                        + mensaje);
                }
            }
            catch (Exception er)
            {
                mensaje = er.Message;
                // Every failure, including the server rejection above, is rewrapped with this
                // prefix, so the message carries it twice.
                throw new NullReferenceException("Error en el timbrado Advans 40, " + er.Message);
            }
            return true;
        }

        /// <summary>
        /// Timbrado de un CFDI 4.0p por medio del servicio advans 3
        /// </summary>
        /// <param name="rfcEmisor">RFC del emisor para bitacoras d sistema</param>
        /// <param name="API_KEY">Contraseña de acceso</param>
        /// <param name="sCFDI">String resultante de la corrida de los datos del CFDI 4.0 no timbrado</param>
        /// <param name="timbre">Salida de timbre fiscal</param>
        /// <param name="mensaje">Salida de los mensajes del resultado del timbrado</param>
        /// <returns></returns>
        public static bool Timbrar40p(string rfcEmisor, string API_KEY, string sCFDI, out string timbre, out string mensaje)
        {
            timbre = "";
            mensaje = "";
            try
            {
                EVVOLIO.ws40pAdvans.advanswsdl serv = new EVVOLIO.ws40pAdvans.advanswsdl();
                serv.UserAgent = rfcEmisor;
                EVVOLIO.ws40pAdvans.RespuestaTimbre respTimbre = serv.timbrar(API_KEY, sCFDI);
                if (respTimbre.Code == "200" || respTimbre.Code == "307")
                {
                    mensaje = respTimbre.Code + " - " + respTimbre.Message;
                    timbre = respTimbre.Timbre;
                }
                else
                {
                    mensaje = respTimbre.Code + " - " + respTimbre.Message;
                    throw new NullReferenceException("Error en el timbrado Advans 40p, respuesta del servidor: "
                        + mensaje);
                }
            }
            catch (Exception er)
            {
                mensaje = er.Message;
                throw new NullReferenceException("Error en el timbrado Advans 40p, " + er.Message);
            }
            return true;
        }

        /// <summary>
        /// Timbrado de un CFDI 33 por medio del servidor 1 del servicio advans 3
        /// </summary>
        /// <param name="rfcEmisor">RFC del emisor para bitacoras d sistema</param>
        /// <param name="API_KEY">Contraseña de acceso</param>
        /// <param name="sCFDI">String resultante de la corrida de los datos del CFDI 3.3 no timbrado</param>
        /// <param name="timbre">Salida de timbre fiscal</param>
        /// <param name="mensaje">Salida de los mensajes del resultado del timbrado</param>
        /// <returns></returns>
        public static bool Timbrar_1(string rfcEmisor, string API_KEY, string sCFDI, out string timbre, out string mensaje)
        {
            timbre = "";
            mensaje = "";
            try
            {
                // Servers 1 and 2 use the same client type.
                EVVOLIO.ws33Advans_2.advanswsdl serv = new EVVOLIO.ws33Advans_2.advanswsdl();
                serv.UserAgent = rfcEmisor;
                RespuestaTimbre respTimbre = serv.timbrar(API_KEY, sCFDI);
                if (respTimbre.Code == "200" || respTimbre.Code == "307")
                {
                    mensaje = respTimbre.Code + " - " + respTimbre.Message;
                    timbre = respTimbre.Timbre;
                }
                else
                {
                    mensaje = respTimbre.Code + " - " + respTimbre.Message;
                    throw new NullReferenceException("Error en el timbrado Advans 33, respuesta del servidor: "
                        + respTimbre.Code + " - " + respTimbre.Message);
                }
            }
            catch (Exception er)
            {
                mensaje = er.Message;
                throw new NullReferenceException("Error en el timbrado Advans 33, " + er.Message);
            }
            return true;
        }

        /// <summary>
        /// Timbrado de un CFDI 33 por medio del servidor 2 del servicio advans 3
        /// </summary>
        /// <param name="rfcEmisor">RFC del emisor para bitacoras d sistema</param>
        /// <param name="API_KEY">Contraseña de acceso</param>
        /// <param name="sCFDI">String resultante de la corrida de los datos del CFDI 3.3 no timbrado</param>
        /// <param name="timbre">Salida de timbre fiscal</param>
        /// <param name="mensaje">Salida de los mensajes del resultado del timbrado</param>
        /// <returns></returns>
        public static bool Timbrar_2(string rfcEmisor, string API_KEY, string sCFDI, out string timbre, out string mensaje)
        {
            timbre = "";
            mensaje = "";
            try
            {
                EVVOLIO.ws33Advans_2.advanswsdl serv = new EVVOLIO.ws33Advans_2.advanswsdl();
                serv.UserAgent = rfcEmisor;
                EVVOLIO.ws33Advans_2.RespuestaTimbre respTimbre = serv.timbrar(API_KEY, sCFDI);
                if (respTimbre.Code == "200" || respTimbre.Code == "307")
                {
                    mensaje = respTimbre.Code + " - " + respTimbre.Message;
                    timbre = respTimbre.Timbre;
                }
                else
                {
                    mensaje = respTimbre.Code + " - " + respTimbre.Message;
                    throw new NullReferenceException("Error en el timbrado Advans 33 servidor 2, respuesta del servidor: "
                        + respTimbre.Code + " - " + respTimbre.Message);
                }
            }
            catch (Exception er)
            {
                mensaje = er.Message;
                throw new NullReferenceException("Error en el timbrado Advans 33 servidor 2, " + er.Message);
            }
            return true;
        }

        /// <summary>
        /// Timbrado de un CFDI 33 por medio del servidor 3 (desarrollo) del servicio advans 3
        /// </summary>
        /// <param name="rfcEmisor">RFC del emisor para bitacoras d sistema</param>
        /// <param name="API_KEY">Contraseña de acceso</param>
        /// <param name="sCFDI">String resultante de la corrida de los datos del CFDI 3.3 no timbrado</param>
        /// <param name="timbre">Salida de timbre fiscal</param>
        /// <param name="mensaje">Salida de los mensajes del resultado del timbrado</param>
        /// <returns></returns>
        public static bool Timbrar_3(string rfcEmisor, string API_KEY, string sCFDI, out string timbre, out string mensaje)
        {
            timbre = "";
            mensaje = "";
            try
            {
                // Despite the description, this uses the 4.0p service client.
                EVVOLIO.ws40pAdvans.advanswsdl servd = new EVVOLIO.ws40pAdvans.advanswsdl();
                servd.UserAgent = rfcEmisor;
                EVVOLIO.ws40pAdvans.RespuestaTimbre respTimbre = servd.timbrar(API_KEY, sCFDI);
                if (respTimbre.Code == "200" || respTimbre.Code == "307")
                {
                    mensaje = respTimbre.Code + " - " + respTimbre.Message;
                    timbre = respTimbre.Timbre;
                }
                else
                {
                    mensaje = respTimbre.Code + " - " + respTimbre.Message;
                    throw new NullReferenceException("Error en el timbrado Advans 33 servidor desarrollo, respuesta del servidor: "
                        + mensaje);
                }
            }
            catch (Exception er)
            {
                mensaje = er.Message;
                throw new NullReferenceException("Error en el timbrado Advans 33 servidor desarrollo, " + er.Message);
            }
            return true;
        }

        /// <summary>
        /// Timbrado de un CFDI 40 por medio del servicio advans 3
        /// </summary>
        /// <param name="rfcEmisor">RFC del emisor para bitacoras d sistema</param>
        /// <param name="API_KEY">Contraseña de acceso</param>
        /// <param name="sCFDI">String resultante de la corrida de los datos del CFDI 4.0 no timbrado</param>
        /// <param name="timbre">Salida de timbre fiscal</param>
        /// <returns></returns>
        public static bool Retenciones40(string rfcEmisor, string API_KEY, string sCFDI, out string timbre)
        {
            timbre = "";
            try
            {
                EVVOLIO.ws40Advans.advanswsdl serv = new EVVOLIO.ws40Advans.advanswsdl();
                serv.UserAgent = rfcEmisor;
                // Uses timbrarRetencion, the withholding-receipt operation, rather than timbrar.
                EVVOLIO.ws40Advans.RespuestaTimbre respTimbre = serv.timbrarRetencion(API_KEY, sCFDI);
                if (respTimbre.Code == "200" || respTimbre.Code == "307")
                {
                    timbre = respTimbre.Timbre;
                }
                else
                {
                    throw new NullReferenceException("Error en el timbrado retenciones Advans 40, respuesta del servidor: "
                        + respTimbre.Code + " - " + respTimbre.Message);
                }
            }
            catch (Exception er)
            {
                throw new NullReferenceException("Error en el timbrado retenciones Advans 40, " + er.Message);
            }
            return true;
        }

        /// <summary>
        /// Timbrado de un CFDI 40p por medio del servicio advans 3
        /// </summary>
        /// <param name="rfcEmisor">RFC del emisor para bitacoras d sistema</param>
        /// <param name="API_KEY">Contraseña de acceso</param>
        /// <param name="sCFDI">String resultante de la corrida de los datos del CFDI 4.0 no timbrado</param>
        /// <param name="timbre">Salida de timbre fiscal</param>
        /// <returns></returns>
        public static bool Retenciones40p(string rfcEmisor, string API_KEY, string sCFDI, out string timbre)
        {
            timbre = "";
            try
            {
                EVVOLIO.ws40pAdvans.advanswsdl serv = new EVVOLIO.ws40pAdvans.advanswsdl();
                serv.UserAgent = rfcEmisor;
                EVVOLIO.ws40pAdvans.RespuestaTimbre respTimbre = serv.timbrarRetencion(API_KEY, sCFDI);
                if (respTimbre.Code == "200" || respTimbre.Code == "307")
                {
                    timbre = respTimbre.Timbre;
                }
                else
                {
                    throw new NullReferenceException("Error en el timbrado retenciones Advans 40p, respuesta del servidor: "
                        + respTimbre.Code + " - " + respTimbre.Message);
                }
            }
            catch (Exception er)
            {
                throw new NullReferenceException("Error en el timbrado retenciones Advans 40p, " + er.Message);
            }
            return true;
        }

        /// <summary>
        /// Timbrado de un CFDI 33 por medio del servidor 1 del servicio advans 3
        /// </summary>
        /// <param name="rfcEmisor">RFC del emisor para bitacoras d sistema</param>
        /// <param name="API_KEY">Contraseña de acceso</param>
        /// <param name="sCFDI">String resultante de la corrida de los datos del CFDI 3.3 no timbrado</param>
        /// <param name="timbre">Salida de timbre fiscal</param>
        /// <returns></returns>
        public static bool Retenciones_1(string rfcEmisor, string API_KEY, string sCFDI, out string timbre)
        {
            timbre = "";
            try
            {
                EVVOLIO.ws33Advans_2.advanswsdl serv = new EVVOLIO.ws33Advans_2.advanswsdl();
                serv.UserAgent = rfcEmisor;
                EVVOLIO.ws33Advans_2.RespuestaTimbre respTimbre = serv.timbrarRetencion(API_KEY, sCFDI);
                if (respTimbre.Code == "200" || respTimbre.Code == "307")
                {
                    timbre = respTimbre.Timbre;
                }
                else
                {
                    throw new NullReferenceException("Error en el timbrado Advans 33, respuesta del servidor: "
                        + respTimbre.Code + " - " + respTimbre.Message);
                }
            }
            catch (Exception er)
            {
                throw new NullReferenceException("Error en el timbrado Advans 33, " + er.Message);
            }
            return true;
        }

        /// <summary>
        /// Timbrado de un CFDI 33 por medio del servidor 2 del servicio advans 3
        /// </summary>
        /// <param name="rfcEmisor">RFC del emisor para bitacoras d sistema</param>
        /// <param name="API_KEY">Contraseña de acceso</param>
        /// <param name="sCFDI">String resultante de la corrida de los datos del CFDI 3.3 no timbrado</param>
        /// <param name="timbre">Salida de timbre fiscal</param>
        /// <returns></returns>
        public static bool Retenciones_2(string rfcEmisor, string API_KEY, string sCFDI, out string timbre)
        {
            timbre = "";
            try
            {
                EVVOLIO.ws33Advans_2.advanswsdl serv = new EVVOLIO.ws33Advans_2.advanswsdl();
                serv.UserAgent = rfcEmisor;
                EVVOLIO.ws33Advans_2.RespuestaTimbre respTimbre = serv.timbrarRetencion(API_KEY, sCFDI);
                if (respTimbre.Code == "200" || respTimbre.Code == "307")
                {
                    timbre = respTimbre.Timbre;
                }
                else
                {
                    throw new NullReferenceException("Error en el timbrado Advans 33 servidor 2, respuesta del servidor: "
                        + respTimbre.Code + " - " + respTimbre.Message);
                }
            }
            catch (Exception er)
            {
                throw new NullReferenceException("Error en el timbrado Advans 33 servidor 2, " + er.Message);
            }
            return true;
        }

        /// <summary>
        /// Timbrado de un CFDI 33 por medio del servidor 3 (desarrollo) del servicio advans 3
        /// </summary>
        /// <param name="rfcEmisor">RFC del emisor para bitacoras d sistema</param>
        /// <param name="API_KEY">Contraseña de acceso</param>
        /// <param name="sCFDI">String resultante de la corrida de los datos del CFDI 3.3 no timbrado</param>
        /// <param name="timbre">Salida de timbre fiscal</param>
        /// <returns></returns>
        public static bool Retenciones_3(string rfcEmisor, string API_KEY, string sCFDI, out string timbre)
        {
            timbre = "";
            try
            {
                // Uses the 4.0p client for withholding receipts as well.
                EVVOLIO.ws40pAdvans.advanswsdl servd = new EVVOLIO.ws40pAdvans.advanswsdl();
                servd.UserAgent = rfcEmisor;
                EVVOLIO.ws40pAdvans.RespuestaTimbre respTimbre = servd.timbrarRetencion(API_KEY, sCFDI);
                if (respTimbre.Code == "200" || respTimbre.Code == "307")
                {
                    timbre = respTimbre.Timbre;
                }
                else
                {
                    throw new NullReferenceException("Error en el timbrado Advans 33 servidor desarrollo, respuesta del servidor: "
                        + respTimbre.Code + " - " + respTimbre.Message);
                }
            }
            catch (Exception er)
            {
                throw new NullReferenceException("Error en el timbrado Advans 33 servidor desarrollo, " + er.Message);
            }
            return true;
        }
    }
}
