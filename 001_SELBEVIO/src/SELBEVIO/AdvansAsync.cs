using EVVOLIO.ws33Advans_2;
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace SELBEVIO
{
    /// <summary>
    /// Manejo del timbre Advans en forma asyncrona
    /// </summary>
    public class AdvansAsync
    {
        /// <summary>
        /// Shared static state: concurrent calls to Timbrar_1 overwrite the same response and
        /// signal, so calls are serialized with oLlamadaTimbre1.
        /// </summary>
        static RespuestaTimbre2 respTimbre1;
        static ManualResetEvent oSignalEvent = new ManualResetEvent(false);
        static SemaphoreSlim oLlamadaTimbre1 = new SemaphoreSlim(1, 1);

        /// <summary>
        /// Timbrar un CFDI por medio del servidor 1, 2
        /// </summary>
        /// <param name="rfcEmisor">RFC del emisor para logs</param>
        /// <param name="API_KEY"> Contraseña de acceso</param>
        /// <param name="sCFDI">String de los datos contentivos del CFDI s no timbrado</param>
        /// <param name="i">no utilizadoo</param>
        /// <returns> Timbre</returns>
        public static async Task<string> Timbrar_1(string rfcEmisor, string API_KEY, string sCFDI, int i)
        {
            string timbre = "";
            await oLlamadaTimbre1.WaitAsync();
            try
            {

                // The signal is set only by the completion handler once the server replies.
                oSignalEvent.Reset();
                
                advanswsdl serv = new advanswsdl();

                serv.UserAgent = rfcEmisor;
                serv.timbrar2Completed += Serv_timbrar2Completed_1;

                await Task.Run(()=>serv.timbrar2Async(API_KEY, sCFDI));

                // Blocks the calling thread until the event is set; Reset readies it for the next
                // call.
                oSignalEvent.WaitOne();
                oSignalEvent.Reset();

                // Codes 200 and 307 are both accepted as a successful stamp.
                if (respTimbre1.Code == "200" || respTimbre1.Code == "307")
                    timbre = respTimbre1.CFDI;
                else
                    throw new NullReferenceException("Error en el timbrado Advans 33, respuesta del servidor: "
                        + respTimbre1.Code + " - " + respTimbre1.Message);
            }
            catch(Exception er)
            {
                throw new NullReferenceException("Error en el timbrado Advans 33, " + er.Message);
            }
            finally
            {
                oLlamadaTimbre1.Release();
            }
            return timbre;
        }

        /// <summary>
        /// Metodo vacio para no romper la secuencualidad del llamadao a X version del timbrado
        /// </summary>
        /// <param name="rfcEmisor"></param>
        /// <param name="API_KEY"></param>
        /// <param name="sCFDI"></param>
        /// <param name="i"></param>
        /// <returns></returns>
        public static async Task<string> Timbrar_2(string rfcEmisor, string API_KEY, string sCFDI, int i)
        {
            // Placeholder that waits one second and returns an empty string.
            await Task.Delay(1000);
            return "";
        }

        /// <summary>
        /// Timbrar un CFDI 33p por medio del servicio Advans 40p
        /// </summary>
        /// <param name="rfcEmisor"></param>
        /// <param name="API_KEY"></param>
        /// <param name="sCFDI"></param>
        /// <param name="i"></param>
        /// <returns></returns>
        public static async Task<string> Timbrar_3(string rfcEmisor, string API_KEY, string sCFDI, int i)
        {
            // Placeholder until the completed event supplies the stamp.
            string timbre = "EnEspera";
            try
            {
                EVVOLIO.ws40pAdvans.RespuestaTimbre2 respTimbre3 = new EVVOLIO.ws40pAdvans.RespuestaTimbre2();
                TaskCompletionSource<string> tcsTimbre3 = new TaskCompletionSource<string>();

                EVVOLIO.ws40pAdvans.advanswsdl serv = new EVVOLIO.ws40pAdvans.advanswsdl();
                serv.UserAgent = rfcEmisor;
                serv.timbrar2Completed += (object sender, EVVOLIO.ws40pAdvans.timbrar2CompletedEventArgs e) =>
                {
                    try
                    {
                        respTimbre3 = e.Result;
                        if (respTimbre3.Code == "200" || respTimbre3.Code == "307")
                        {
                            timbre = respTimbre3.CFDI;
                            tcsTimbre3.TrySetResult(respTimbre3.CFDI);
                        }
                        else
                            throw new NullReferenceException("Error en el timbrado Advans 33p, respuesta del servidor: "
                                + respTimbre3.Code + " - " + respTimbre3.Message);
                    }
                    catch (Exception er)
                    {
                        // Passed to the awaiting caller through the completion source.
                        tcsTimbre3.TrySetException(new NullReferenceException("Error en el timbrado Advans 33p, respuesta del servidor: "
                            + er.Message));
                    }
                };
                await Task.Run(() => serv.timbrar2Async(API_KEY, sCFDI));
                // Waits for the completion event to supply the stamp or the error.
                timbre = await tcsTimbre3.Task;
            }
            catch (Exception er)
            {
                throw new NullReferenceException("Error en el timbrado Advans 33, " + er.Message);
            }
            return timbre;
        }

        /// <summary>
        /// Metodo para Timbrar un CFDI 33p return objetos de manejo para el progamador
        /// </summary>
        /// <param name="rfcEmisor">RFC del emisor para logs</param>
        /// <param name="API_KEY"> Contraseña de acceso</param>
        /// <param name="sCFDI">String de los datos contentivos del CFDI s no timbrado</param>
        /// <returns></returns>
        public static TrabajoDeTimbradoAsync Timbrar_3(string rfcEmisor, string API_KEY, string sCFDI)
        {
            // Returns the job right away; attach the result callback with Then on the returned
            // object.
            TrabajoDeTimbradoAsync t = new TrabajoDeTimbradoAsync();
            t.Timbrar_3(rfcEmisor, API_KEY, sCFDI);
            return t;
        }

        /// <summary>
        ///  Metodo para Timbrar un CFDI 33p return objetos de manejo para el progamador
        /// </summary>
        /// <param name="rfcEmisor">RFC del emisor para logs</param>
        /// <param name="API_KEY"> Contraseña de acceso</param>
        /// <param name="sCFDI">String de los datos contentivos del CFDI s no timbrado</param>
        /// <returns></returns>
        public static TrabajoDeTimbradoAsync Timbrar_4(string rfcEmisor, string API_KEY, string sCFDI)
        {
            TrabajoDeTimbradoAsync t = new TrabajoDeTimbradoAsync();
            t.Timbrar_4(rfcEmisor, API_KEY, sCFDI);
            return t;
        }

        private static void Serv_timbrar2Completed_1(object sender, timbrar2CompletedEventArgs e)
        {
            // A failed call leaves no result; its error is handed on as the reply, so Timbrar_1
            // reports it instead of waiting.
            respTimbre1 = e.Error == null ? e.Result : new RespuestaTimbre2() { Code = "", Message = e.Error.Message };
            EventoTerminado();
        }

        private static void EventoTerminado()
        {
            oSignalEvent.Set();
        }
    }
}
