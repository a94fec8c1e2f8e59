using System.IO;
using System.Text;

namespace SELBEVIO
{
    /// <summary>
    /// StringWriter que declara la codificación dada (XmlWriter la escribe en la declaración).
    /// </summary>
    public class StringWriterEncoding : StringWriter
    {
        private readonly Encoding encoding;

        public StringWriterEncoding(Encoding encoding)
        {
            this.encoding = encoding;
        }

        public override Encoding Encoding => encoding;
    }

    /// <summary>
    /// De dónde se toma la plantilla XSLT de la cadena original: de los recursos del ensamblado o
    /// de la carpeta xslt local.
    /// </summary>
    public enum ManejoXslt
    {
        Ensamblado,
        Local,
    }
}
