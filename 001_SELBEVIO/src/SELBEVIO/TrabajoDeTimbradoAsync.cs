using EVVOLIO.ws40pAdvans;
using System;

namespace SELBEVIO
{
    /// <summary>
    /// clase de soporte para manejor el timbrado mediante la llamada asincrona
    /// </summary>
    public class TrabajoDeTimbradoAsync
    {
        /// <summary>
        /// Set through Then; if it is set after the reply arrives, the stamp is not delivered.
        /// </summary>
        private Action<string> _onCompleted;
        /// <summary>
        /// Guards each instance so only one stamping call can be made per object.
        /// </summary>
        bool seguro;

        /// <summary>
        /// Metodo para Timbrar un CFDI 33p, usa el servicio de Advans para el timbrado
        /// </summary>
        /// <param name="rfcEmisor">RFC del emisor para logs</param>
        /// <param name="API_KEY"> Contraseña de acceso</param>
        /// <param name="sCFDI">String de los datos contentivos del CFDI s no timbrado</param>
        /// <returns></returns>
        public TrabajoDeTimbradoAsync Timbrar_3(string rfcEmisor, string API_KEY, string sCFDI)
        {
            if (seguro)
            {
                throw new Exception("Este metodo ya fue usado crea una nieva instancia..");
            }
            seguro = true;
            try
            {
                RespuestaTimbre2 respTimbre3 = new RespuestaTimbre2();

                advanswsdl serv = new advanswsdl();
                serv.UserAgent = rfcEmisor;
                timbrar2CompletedEventHandler manejador = null;
                manejador = delegate (object sender, timbrar2CompletedEventArgs e) {
                    Console.WriteLine(rfcEmisor);
                    // The handler unsubscribes itself so the service object does not keep invoking
                    // it.
                    serv.timbrar2Completed -= manejador;
                    try
                    {
                        respTimbre3 = e.Result;
                        if (respTimbre3.Code == "200" || respTimbre3.Code == "307")
                        {
                            _onCompleted?.Invoke(respTimbre3.CFDI);
                        }
                        else
                            throw new NullReferenceException("Error en el timbrado Advans 33p, respuesta del servidor: "
                                + respTimbre3.Code + " - " + respTimbre3.Message);
                    }
                    catch (Exception er)
                    {
                        // Reported on the completion thread; the callback receives null so the caller
                        // of Timbrar_3 learns of the failure.
                        Console.WriteLine("Error en el timbrado Advans 33p, respuesta del servidor: "
                            + er.Message);
                        _onCompleted?.Invoke(null);
                    }
                };
                serv.timbrar2Completed += manejador;
                serv.timbrar2Async(API_KEY, sCFDI);
            }
            catch (Exception er)
            {
                throw new NullReferenceException("Error en el timbrado Advans 33, " + er.Message);
            }
            return this;
        }

        /// <summary>
        /// Metodo para Timbrar un CFDI 33p, usa el servicio de Advans para el timbrado
        /// </summary>
        /// <param name="rfcEmisor">RFC del emisor para logs</param>
        /// <param name="API_KEY"> Contraseña de acceso</param>
        /// <param name="sCFDI">String de los datos contentivos del CFDI s no timbrado</param>
        /// <returns></returns>
        public TrabajoDeTimbradoAsync Timbrar_4(string rfcEmisor, string API_KEY, string sCFDI)
        {
            if (seguro)
            {
                throw new Exception("Este metodo ya fue usado crea una nieva instancia..");
            }
            seguro = true;
            try
            {
                RespuestaTimbre2 respTimbre3 = new RespuestaTimbre2();

                advanswsdl serv = new advanswsdl();
                serv.UserAgent = rfcEmisor;
                timbrar2CompletedEventHandler manejador = null;
                manejador = delegate (object sender, timbrar2CompletedEventArgs e) {
                    Console.WriteLine(rfcEmisor);
                    serv.timbrar2Completed -= manejador;
                    try
                    {
                        respTimbre3 = e.Result;
                        if (respTimbre3.Code == "200" || respTimbre3.Code == "307")
                        {
                            _onCompleted?.Invoke(respTimbre3.CFDI);
                        }
                        else
                            throw new NullReferenceException("Error en el timbrado Advans 33p, respuesta del servidor: "
                                + respTimbre3.Code + " - " + respTimbre3.Message);
                    }
                    catch (Exception er)
                    {
                        Console.WriteLine("Error en el timbrado Advans 33p, respuesta del servidor: "
                            + er.Message);
                        _onCompleted?.Invoke(null);
                    }
                };
                serv.timbrar2Completed += manejador;
                serv.timbrar2Async(API_KEY, sCFDI);
            }
            catch (Exception er)
            {
                throw new NullReferenceException("Error en el timbrado Advans 33, " + er.Message);
            }
            return this;
        }

        /// <summary>
        /// Registers the callback that receives the stamped CFDI on success, or null on failure.
        /// </summary>
        public void Then(Action<string> predicate)
        {
            _onCompleted = predicate;
        }
    }
}
