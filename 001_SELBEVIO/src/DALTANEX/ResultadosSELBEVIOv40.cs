using TalriNex.Retenciones20;

// Resultados de los pasos de SELBEVIOv40 (los de EVVOLIO, ACE_CFDI_Inicio.cs, van tipados
// para el CFDI 3.3).
namespace DALTANEX
{
    public class IResultadoSellado
    {
        public Comprobante comprobante { set; get; }
        public string archivoTemp { set; get; }
        public string advertencias { set; get; }
        public string xmlString { set; get; }
        public string xmlUbicTemp { set; get; }
        public string xmlTemp { set; get; }
    }
    public class IResultadoSellado_Retenciones
    {
        public Retenciones retenciones { set; get; }
        public string xmlString { set; get; }
        public string CadenaOriginal { set; get; }
    }
    public class IRespuestaCargarTimbreFiscalDigital
    {
        public Comprobante comprobante { set; get; }
        public TimbreFiscalDigital timbreFiscalDigital { set; get; }
        public string advertencias { set; get; }
        public bool timbrado { set; get; }
    }
    public class IRespuestaCargarTimbreFiscalDigital_Retenciones
    {
        public Retenciones retencion { set; get; }
        public TimbreFiscalDigital timbreFiscalDigital { set; get; }
        public string advertencias { set; get; }
        public bool timbrado { set; get; }
    }
    public class IRespuestaTimbradoAdvansAsync
    {
        public string advertencias { set; get; }
        public string timbre { set; get; }
        public bool timbrado { set; get; }
    }
}
