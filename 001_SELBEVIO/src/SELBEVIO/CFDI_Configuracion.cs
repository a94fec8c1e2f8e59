using DALTANEX.Retenciones20;
using TalriNex.Retenciones20;
using Newtonsoft.Json;
using System.Xml;
using Xsl = System.Xml.Xsl;
using System.Xml.Xsl;
using System.Security.Cryptography;

namespace SELBEVIO
{
    /// <summary>
    /// Clase generica de referencias de las variables mas usuales
    /// </summary>
    public class CFDI_Configuracion
    {
        /// <summary>
        /// Obtiene o define el objeto para la manipulación de plantillas xslt
        /// </summary>
        public ManejoXslt Xlst { get; set; }
    }
}
