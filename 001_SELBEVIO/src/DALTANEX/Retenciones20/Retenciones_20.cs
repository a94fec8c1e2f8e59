using System;
using System.IO;
using System.Xml.Serialization;
using System.Xml;

namespace DALTANEX.Retenciones20
{

    /// <summary>
    /// Complemento de Retenciones 20
    /// </summary>
    public class CFDI_Retenciones_20
    {
        /// <summary>
        /// Deserializa un CFDI Retenciones v2.0 y lo regresa en un objeto de manejo
        /// </summary>
        /// <param name="archivoXML">Ruta donde se encuentra el archivo XML a procesar</param>
        /// <returns>Objeto para manejar un CFDI de Retenciones v2.0</returns>
        public static Retenciones_20 CFDI_Cargar_Retenciones(string archivoXML)
        {
            // The result object is always returned; any failure is reported through advertencias,
            // never thrown, so callers must check that property.
            Retenciones_20 oRetenciones20 = new Retenciones_20();

            TalriNex.Retenciones20.Retenciones oRetenciones = null;

            //Deserializar el CFDI de Retenciones
            try
            {
                // The reader is only closed on success; if Deserialize throws, the file handle
                // stays open until collected.
                StreamReader oStreamReader = new System.IO.StreamReader(archivoXML);
                XmlSerializer oRetencionesXML = new XmlSerializer(typeof(TalriNex.Retenciones20.Retenciones));

                oRetenciones = (TalriNex.Retenciones20.Retenciones)oRetencionesXML.Deserialize(oStreamReader);
                oStreamReader.Close();

                oRetenciones20.retención = oRetenciones;
            }
            catch (Exception er)
            {
                oRetenciones20.advertencias = "No fue posible deserializar el CFDI de Retenciones v 2.0, " + er.Message;
                return oRetenciones20;
            }

            if (oRetenciones == null)
            {
                oRetenciones20.advertencias = "No fue posible deserializar el CFDI de Retenciones v 2.0";
                return oRetenciones20;
            }

            // Any NacionalidadR other than Extranjero is treated as national, so Receptor.Item is
            // cast to the national type.
            if (oRetenciones.Receptor.NacionalidadR != TalriNex.Retenciones20.RetencionesReceptorNacionalidadR.Extranjero)
            {
                try
                {
                    oRetenciones20.receptorNacional = (TalriNex.Retenciones20.RetencionesReceptorNacional)oRetenciones.Receptor.Item;
                }
                catch (Exception er)
                {
                    oRetenciones20.advertencias = "No fue posible deserializar el CFDI de Retenciones Receptor Nacional. " + er.Message;
                    return oRetenciones20;
                }
            }
            else
            {
                try
                {
                    oRetenciones20.receptorExtranjero = (TalriNex.Retenciones20.RetencionesReceptorExtranjero)oRetenciones.Receptor.Item;
                }
                catch (Exception er)
                {
                    oRetenciones20.advertencias = "No fue posible deserializar el CFDI de Retenciones Receptor Extranjero. " + er.Message;
                    return oRetenciones20;
                }
            }

            // Each complement is written to its own temporary file and deserialized from there; a
            // Complemento with no Any elements yields no complements and no warning.
            if (oRetenciones.Complemento != null && oRetenciones.Complemento.Any != null)
            foreach (XmlElement oComplemento in oRetenciones.Complemento.Any)
            {
                int i = 0;
                // If the base name exists, numbered names are tried in order, e.g. _000, _001,
                // until one is free, so concurrent leftovers are not overwritten.
                string tempFile = @"C:\DalraVia\CFD\Temp33c\xmlComplementoRetenciones.xml";
                if (File.Exists(tempFile))
                    do
                    {
                        tempFile = @"C:\DalraVia\CFD\Temp33c\xmlComplementoRetenciones_" + i.ToString("000") + ".xml";
                        i++;
                    } while (File.Exists(tempFile));

                try
                {
                    XmlDocument doc = new XmlDocument();
                    doc.LoadXml(oComplemento.OuterXml);
                    doc.Save(tempFile);

                    StreamReader oStreamReader = new System.IO.StreamReader(tempFile);

                    XmlSerializer oXMLSerializer;

                    // Matching is on the qualified element name, so a complement using a different
                    // namespace prefix falls into the default branch.
                    switch (oComplemento.Name)
                    {
                        case "tfd:TimbreFiscalDigital":
                            oXMLSerializer = new XmlSerializer(typeof(TimbreFiscalDigital));
                            oRetenciones20.timbreFiscalDigital = (TimbreFiscalDigital)oXMLSerializer.Deserialize(oStreamReader);
                            break;
                        case "dividendos:Dividendos":
                            oXMLSerializer = new XmlSerializer(typeof(Dividendos));
                            oRetenciones20.dividendos = (Dividendos)oXMLSerializer.Deserialize(oStreamReader);
                            break;
                        case "pagosaextranjeros:Pagosaextranjeros":
                            oXMLSerializer = new XmlSerializer(typeof(Pagosaextranjeros));
                            oRetenciones20.pagosaextranjeros = (Pagosaextranjeros)oXMLSerializer.Deserialize(oStreamReader);
                            break;
                        default:
                            // Warnings are appended, so several unknown or failing complements
                            // accumulate in one message.
                            oRetenciones20.advertencias += "No fue posible deserializar el CFDI de Retenciones - Complemento: " +
                                oComplemento.Name + ". ";
                            break;
                    }
                    oStreamReader.Close();
                }
                catch (Exception er)
                {
                    oRetenciones20.advertencias += "No fue posible deserializar el CFDI de Retenciones v 2.0 - Complemento: " +
                        oComplemento.Name + ". " + er.Message + " ";
                }
                
                try
                {
                    // Deletion failures are swallowed; the temporary file then stays on disk and
                    // the next run picks a numbered name.
                    File.Delete(tempFile);
                }
                catch
                {
                    i++;
                }
            }

            return oRetenciones20;
        }
    }

    /// <summary>
    /// Clase para manejar una CFDI de Retenciones versión 2.0
    /// </summary>
    public class Retenciones_20
    {
        /// <summary>
        /// Obtiene o define el  comprobante fiscal de tipo retención e información de pagos
        /// </summary>
        public TalriNex.Retenciones20.Retenciones retención { get; set; }

        /// <summary>
        /// Obtiene o define el objeto de un receptor nacional
        /// </summary>
        public TalriNex.Retenciones20.RetencionesReceptorNacional receptorNacional { get; set; }

        /// <summary>
        /// Obtiene o define el objeto de un receptor extranjero
        /// </summary>
        public TalriNex.Retenciones20.RetencionesReceptorExtranjero receptorExtranjero { get; set; }

        /// <summary>
        /// Obtiene o define el objeto que contiene los datos de las utilidades percibidas.
        /// </summary>
        public Dividendos dividendos { get; set; }

        /// <summary>
        /// Obtiene o define el objeto del complemento de pagos a extranjeros
        /// </summary>
        public Pagosaextranjeros pagosaextranjeros { get; set; }

        /// <summary>
        /// Obtiene o define el objeto que contiene los atributos del Timbre Fiscal Digital
        /// </summary>
        public TimbreFiscalDigital timbreFiscalDigital { get; set; }

        /// <summary>
        /// Holds the accumulated warning text; null when loading raised no warning.
        /// </summary>
        public string advertencias { get; set; }
    }

}
