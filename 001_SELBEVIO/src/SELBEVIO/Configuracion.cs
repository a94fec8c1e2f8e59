using System.Configuration;

namespace SELBEVIO
{
    /// <summary>
    /// Ajustes de la biblioteca. La biblioteca corre dentro del programa que la carga, así que los
    /// valores se leen de appSettings del .config de ese programa.
    /// </summary>
    public static class Configuracion
    {
        /// <summary>
        /// URL del servicio de timbrado Advans (clave appSettings "SELBEVIO.AdvansUrl").
        /// </summary>
        public static string AdvansUrl { get; set; } =
            ConfigurationManager.AppSettings["SELBEVIO.AdvansUrl"] ?? "http://127.0.0.1/advanswsdl";
    }
}
