/*
 * Builds, seals and stamps CFDI 3.3 invoices and retention documents as XML files, and can send
 * progress to a frmProceso form and to an INI key. The main path runs in three steps.
 * CFDI_CreaSello serializes to a temp _1.xml, derives the cadena original by XSLT, signs it and
 * serializes again to _2.xml. CFDI_Timbrado sends the signed text out and saves the returned
 * timbre as a .CFDI file. CFDI_CargarTimbreFiscalDigital attaches the timbre and saves the final
 * file. Temp files share a name base of RFC plus the time, and each step deletes the file before
 * it. Most failures write an _error file and are rethrown as NullReferenceException.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Schema;
using System.Xml.Serialization;
using System.Xml.Xsl;

using SELBEVIO;
using GarleTia;

using TalriNex.Retenciones;
using TalriNex.Retenciones.Timbrado;

namespace EVVOLIO
{
    /// <summary>
    /// The class has no fields. Every method takes its paths, names and XML text as arguments, so
    /// the only state shared between steps is on disk: temp XML files, .cad and .CFDI files, and
    /// extracted XSLT sheets. The INI progress key written by proceso is the other shared item.
    /// </summary>
    public static class SeltaVia
    {
        /// <summary>
        /// Seals comprobante and, when TimbrarCFDI is set, stamps it. It returns false when the
        /// seal cannot be made, or when stamping or loading the timbre fails, and gives the reason
        /// in advertencias. complementoXML must already hold every complement element that sits in
        /// comprobante.Complemento, because the timbre step rebuilds Complemento from that list
        /// plus the TFD. Exceptions from the inner steps are not caught here. fProceso is closed
        /// and disposed only when true is returned; after a false return the caller still owns it.
        /// </summary>
        public static bool CFDI_CreaXML(Comprobante comprobante, Certificado certificado, string xmlNomArchivo,
                                        string API_KEY, bool TimbrarCFDI, List<XmlElement> complementoXML, Complementos complementos,
                                        string ubicTemporal, string schemaCFDI, bool advansServidor2, string ini, CFDI_Configuracion configCFDI, frmProceso fProceso,
                                        out TimbreFiscalDigital timbreFiscalDigital, out string timbre, out string advertencias)
        {
            // The outs are set first so every early return leaves them defined. A null TFD and an
            // empty timbre mean that no stamping took place.
            timbreFiscalDigital = null;
            timbre = "";

            // A null result from an empty cadena original ends here with a warning.
            IResultadoSellado resultadoSellado = CFDI_CreaSello(comprobante, certificado, xmlNomArchivo, complementos, ubicTemporal, schemaCFDI, ini, configCFDI, fProceso);
            if (resultadoSellado == null)
            {
                advertencias = "No ha sido posible crear el sello del comprobante";
                return false;
            }
            // CFDI_CreaSello sets Sello and Certificado on the object it was given and returns
            // that same reference, so this reassignment does not swap instances.
            comprobante = resultadoSellado.comprobante;
            // On success this text is empty. CFDI_CreaSello takes its warnings from the out
            // argument of the cadena-original step, which only fills it right before throwing.
            advertencias = resultadoSellado.advertencias;

            // These four values link the steps. xmlString is the signed XML sent for stamping.
            // archivoTemp is the _2.xml file, which stamping moves to _error.xml on failure and
            // the timbre step deletes on success. xmlUbicTemp is the Temp33c folder, and xmlTemp
            // is the RFC-plus-time base of every temp name.
            string xmlString = resultadoSellado.xmlString;
            string archivoTemp = resultadoSellado.archivoTemp;
            string xmlUbicTemp = resultadoSellado.xmlUbicTemp;
            string xmlTemp = resultadoSellado.xmlTemp;

            // Generar Timbrado
            proceso(fProceso, ini, 70, "Creando Timbrado");
            // Without stamping, control goes straight to 100%. The signed XML then remains only in
            // the _2.xml temp file and in memory, and only the .cad file has been written next to
            // xmlNomArchivo.
            if (TimbrarCFDI)
            {
                IRespuestaCargarTimbreFiscalDigital respuestaCargaTimbre;
                // Example: C:\out\ABC_F007.xml gives C:\out\ABC_F007.CFDI, and a name with no
                // extension just gains .CFDI. The stamping step writes the timbre under this name
                // and the timbre step reads it back.
                string timbreNomArchivo = Path.ChangeExtension(xmlNomArchivo, "CFDI");
                bool timbrado = CFDI_Timbrado(comprobante, API_KEY, advansServidor2, xmlString, timbreNomArchivo, xmlUbicTemp, xmlTemp, archivoTemp,
                                              out string advertenciasTimbre, out timbre);
                // The two warnings are joined with a space only when the sealing warning has text,
                // so an empty one adds no leading separator.
                if (advertencias != "")
                    advertencias = advertencias + " " + advertenciasTimbre;
                else
                    advertencias = advertenciasTimbre;
                // A failed stamp returns before the timbre is loaded. By then CFDI_Timbrado has
                // already moved the _2.xml file to _error.xml.
                if (!timbrado)
                    return false;

                // Attaches the saved timbre to comprobante as a complement, writes the final XML
                // to xmlNomArchivo and removes the _2.xml and _3.xml temp files.
                respuestaCargaTimbre = CFDI_CargarTimbreFiscalDigital(comprobante, timbre, schemaCFDI, complementos, complementoXML, xmlString, xmlNomArchivo, timbreNomArchivo,
                                        xmlUbicTemp, xmlTemp, archivoTemp, ini, fProceso, out DateTime fechaTimbrado);
                comprobante = respuestaCargaTimbre.comprobante;
                timbreFiscalDigital = respuestaCargaTimbre.timbreFiscalDigital;

                // This warning is appended with no separator, unlike the join above.
                advertencias += respuestaCargaTimbre.advertencias;
                // When the TFD cannot be deserialized, the timbre step still writes xmlNomArchivo
                // but sets timbrado false. The method then returns false even though the final
                // file exists.
                if (!respuestaCargaTimbre.timbrado)
                    return false;
            }
           
            // The form is reported at 100% and released only here. The ?. operator lets callers
            // pass null to run without a form.
            proceso(fProceso, ini, 100, "Timbrado creado");
            fProceso?.Close();
            fProceso?.Dispose();
            return true;
        }

        /// <summary>
        /// Runs the same seal-then-stamp sequence for a Retenciones document, but sealing works in
        /// memory. The sealed XML lives only in xmlString, and the temp names are computed here
        /// instead of being returned by the seal step. ubicTemporal reaches the seal step only as
        /// the folder for its error files. Exceptions from the inner steps are not caught, and the
        /// form is closed only on a true return.
        /// </summary>
        public static bool CFDI_CreaXML_Retenciones(TalriNex.Retenciones.Retenciones retencion, Certificado certificado, string xmlNomArchivo,
                                                    string API_KEY, bool TimbrarCFDI, List<XmlElement> complementoXML, ComplementosRetenciones complementos,
                                                    string ubicTemporal, string schemaCFDI, bool advansServidor2, string ini, frmProceso fProceso,
                                                    out TimbreFiscalDigital timbreFiscalDigital, out string timbre, out string advertencias)
        {
            timbreFiscalDigital = null;
            timbre = "";

            // Leer y Modificar CFDI
            IResultadoSellado_Retenciones resultadoSellado = CFDI_CreaSello_Retenciones(retencion, certificado, xmlNomArchivo, complementos, schemaCFDI, ubicTemporal);
            // The seal step signs retencion in place and returns it, together with the sealed XML
            // text and the cadena original that was signed.
            retencion = resultadoSellado.retenciones;
            // Warnings start empty because the retention seal step has no warning output and
            // reports problems by throwing.
            advertencias = "";

            string xmlString = resultadoSellado.xmlString;
            // The temp folder is Temp33c under ubicTemporal, or the fixed default when none is
            // given. The names built below follow the same RFC_time pattern that CFDI_CreaSello
            // uses, here taken from RFCEmisor.
            string ubicTemp = @"C:\DalraVia\CFD\Temp33c";
            if (ubicTemporal != null && ubicTemporal != "")
                ubicTemp = Path.Combine(ubicTemporal, "Temp33c");
            else
                ubicTemporal = @"C:\DalraVia\CFD";
            // Example: RFCEmisor ABC gives ABC_ followed by the 14-digit yyyyMMddHHmmss time.
            // arTemp is then that base plus _1.xml inside ubicTemp. Runs for the same RFC within
            // one second share these names.
            string xmlTemp = retencion.Emisor.RFCEmisor + "_" + DateTime.Now.ToString("yyyyMMddHHmmss");
            string arTemp = Path.Combine(ubicTemp, xmlTemp + "_1.xml");
            // The signed cadena is saved beside the output as a .cad file; for example,
            // C:\out\R1.xml gives C:\out\R1.cad.
            File.WriteAllText(Path.ChangeExtension(xmlNomArchivo, "cad"), resultadoSellado.CadenaOriginal);

            // Generar Timbrado
            proceso(fProceso, ini, 70, "Creando Timbrado");
            if (TimbrarCFDI)
            {
                string timbreNomArchivo = Path.ChangeExtension(xmlNomArchivo, "CFDI");
                // On a false result the stamping warning is appended and false is returned.
                // Exceptions from the stamping call arrive as NullReferenceException and pass
                // through uncaught.
                if (!CFDI_Timbrado_Retenciones(retencion, API_KEY, advansServidor2, xmlString, timbreNomArchivo, ubicTemp, xmlTemp, arTemp,
                                               out string advertenciasTimbre, out timbre))
                {
                    advertencias += advertenciasTimbre;                   
                    return false;
                }
                advertencias += advertenciasTimbre;

                // Obtener el Timbre sellado
                IRespuestaCargarTimbreFiscalDigital_Retenciones respuestaCargaTimbre = CFDI_CargarTimbreFiscalDigital_Retenciones(
                                        retencion, timbre, schemaCFDI, complementos, complementoXML, xmlString, xmlNomArchivo, timbreNomArchivo,
                                        ubicTemp, xmlTemp, arTemp, ini, fProceso, out DateTime fechaTimbrado);
                // The retention timbre step opens timbreNomArchivo as given, while
                // CFDI_Timbrado_Retenciones saved it under ubicTemp. With a rooted xmlNomArchivo
                // both name the same file.
                retencion = respuestaCargaTimbre.retencion;
                timbreFiscalDigital = respuestaCargaTimbre.timbreFiscalDigital;

                advertencias += respuestaCargaTimbre.advertencias;
                // timbrado is false only when neither deserialization nor the attribute read of
                // the timbre file succeeded. Even then the final file has already been saved.
                if (!respuestaCargaTimbre.timbrado)
                    return false;
            }
            
            proceso(fProceso, ini, 100, "Timbrado creado");
            fProceso?.Close();
            fProceso?.Dispose();
            return true;
        }

        #region CFDI_Asincrono

        /// <summary>
        /// Builds a payroll (nomina 1.2) CFDI without a progress form or INI output. It seals the
        /// document synchronously and, if timbrarCFDI is set, starts stamping whose result is
        /// written later by a continuation. xmlNomArchivo and estadoCfdi are set before any other
        /// work and are all the caller gets back. EnProceso only says that stamping was requested,
        /// and the output file appears when the continuation finishes. Seal errors propagate as
        /// exceptions.
        /// </summary>
        public static void CFDI_CreaXML_Async(int IdCFDI, Comprobante comprobante, Nomina nomina, Certificado certificado,
                                              string ubicaciónArchivos, string API_KEY, bool timbrarCFDI, bool servidor1, CFDI_Configuracion configCFDI,
                                              out string xmlNomArchivo, out EstadoCfdi estadoCfdi)
        {
            // An empty ini makes proceso skip INI writes. An empty ubicTemporal makes
            // CFDI_CreaSello fall back to its fixed default folders.
            string ini = "";
            string ubicTemporal = "";
            string advertencias;

            // Llenar los datos necesarios del Comprobante
            estadoCfdi = timbrarCFDI ? EstadoCfdi.EnProceso : EstadoCfdi.PreVer;
            // The name has no extension; it is placed in ubicaciónArchivos when one is given.
            xmlNomArchivo = comprobante.Emisor.Rfc + "_";
            // Example: Rfc ABC, Serie F and Folio 7 give ABC_F007; with no Serie the name is
            // ABC_007. PadLeft only pads up to three characters, so Folio 1234 gives ABC_F1234.
            // Folio must not be null.
            if (comprobante.Serie != null && comprobante.Serie != "")
                xmlNomArchivo += comprobante.Serie;
            xmlNomArchivo += comprobante.Folio.PadLeft(3, '0');
            // Without ubicaciónArchivos the name stays relative and resolves against the process's
            // current directory.
            if (ubicaciónArchivos != null && ubicaciónArchivos != "")
                xmlNomArchivo = Path.Combine(ubicaciónArchivos, xmlNomArchivo);
            List<XmlElement> complementoXML = new List<XmlElement>();
            // Only the nomina12 flag is set, so SerializarXML declares just the cfdi, nomina12 and
            // xsi prefixes, and tfd later when the timbre is attached.
            Complementos complementos = Complementos.nomina12;
            // This is the base schemaLocation pair for CFDI 3.3. Each complement adds its own
            // namespace-and-XSD pair after a space.
            string schemaCFDI = "http://www.sat.gob.mx/cfd/3 http://www.sat.gob.mx/sitio_internet/cfd/3/cfdv33.xsd";

            // Agregar Complemento
            string schemaActual;
            // CFDI_CreaComplemento returns null only for complements without a namespace. nomina12
            // always has one, so an element comes back unless serialization throws.
            XmlElement complementoActual = CFDI_CreaComplemento(CFDI_Complementos.nomina12, nomina, out schemaActual);
            complementoXML.Add(complementoActual);
            // The element goes both into comprobante.Complemento, so that it is sealed, and into
            // complementoXML, so that the timbre step can rebuild Complemento with it next to the
            // TFD.
            comprobante.Complemento = new ComprobanteComplemento[] { new ComprobanteComplemento() { Any = complementoXML.ToArray() } };

            // The result is the cfd/3 pair, a space, then the nomina12 pair. SerializarXML later
            // emits this whole list as the root's xsi:schemaLocation.
            schemaCFDI += " " + schemaActual;

            // A null form and an empty ini mean that proceso reports nothing during this run.
            IResultadoSellado resultadoSellado = CFDI_CreaSello(comprobante, certificado, xmlNomArchivo, complementos, ubicTemporal, schemaCFDI,
                                                               ini, configCFDI, null);
            comprobante = resultadoSellado.comprobante;
            advertencias = resultadoSellado.advertencias;

            string xmlString = resultadoSellado.xmlString;
            string archivoTemp = resultadoSellado.archivoTemp;
            string xmlUbicTemp = resultadoSellado.xmlUbicTemp;
            string xmlTemp = resultadoSellado.xmlTemp;

            if (timbrarCFDI)
            {
                // Generar Timbrado
                string timbreNomArchivo = Path.ChangeExtension(xmlNomArchivo, "CFDI");
                // The call returns as soon as the request is started. The .CFDI file, the _3.xml
                // file and the final xmlNomArchivo are written later by the continuation, which
                // reuses complementoXML and schemaCFDI.
                CFDI_Timbrado_Async(IdCFDI, comprobante, API_KEY, servidor1, xmlString, timbreNomArchivo, xmlUbicTemp, xmlTemp, archivoTemp,
                                    schemaCFDI, complementos, complementoXML, xmlNomArchivo, ini, null);
            }

        }

        #endregion

        #region Funciones Sincronas

        #region Crear CFD´s

        /// <summary>
        /// Synchronous flow with its own progress form. It creates the temp folder, optionally adds
        /// the nomina 1.2 complement, serializes, builds the cadena original and seals. Then it
        /// either starts asynchronous stamping or writes xmlNomArchivo directly. The catch blocks
        /// close the form, write &lt;xmlTemp&gt;_error.txt in the temp folder and throw
        /// NullReferenceException with the message, while an empty cadena returns false instead.
        /// timbreFiscalDigital is null on every return.
        /// </summary>
        public static bool CreaXML(int IdCFDI, Comprobante comprobante, Certificado certificado, string xmlNomArchivo,
                                   string API_KEY, bool TimbrarCFDI, string ubicTemporal, Nomina nomina, CFDI_Configuracion configCFDI,
                                   out TimbreFiscalDigital timbreFiscalDigital)
        {
            string schemaCFDI = "http://www.sat.gob.mx/cfd/3 http://www.sat.gob.mx/sitio_internet/cfd/3/cfdv33.xsd";
            timbreFiscalDigital = null;

            // Unlike CFDI_CreaSello, a given ubicTemporal is used as the temp folder itself, not
            // as the parent of a Temp33c folder.
            string ubicTemp = @"C:\DalraVia\CFD\Temp33c";
            if (ubicTemporal != null && ubicTemporal != "")
                ubicTemp = ubicTemporal;

            // Example: with Rfc ABC the base becomes ABC_ plus the yyyyMMddHHmmss time, and the
            // temp files are that base plus _1.xml, _2.xml or _error.txt. Names have one-second
            // resolution.
            string xmlTemp = "_" + DateTime.Now.ToString("yyyyMMddHHmmss");
            string arTemp = Path.Combine(ubicTemp, xmlTemp + "_1.xml");
            string TimbreStemp = "";
            string xmlString = "";

            // This method creates and shows the form and owns it. Each catch below closes and
            // disposes it before throwing.
            frmProceso fProceso = new frmProceso();
            fProceso.Show();
            fProceso.Text = "Generación de Comprobante Fiscal Digital a través de Internet";
            proceso(fProceso, null, 0, "Creación de carpeta temporal");

            // An empty or null Rfc gives XXX_<time>. The concatenation that follows then adds the
            // empty or null Rfc, which contributes nothing.
            if (comprobante.Emisor.Rfc == null || comprobante.Emisor.Rfc == "")
            {
                xmlTemp = "XXX" + xmlTemp;
            }
            xmlTemp = comprobante.Emisor.Rfc + xmlTemp;

            List<ComprobanteComplemento> listaComplementos = new List<ComprobanteComplemento>();
            // Zero means no flag is set. HasFlag is false for every nonzero member, so only cfdi
            // and xsi are declared unless the nomina branch sets nomina12.
            Complementos complementos = 0;

            // Crear el folder temporal
            proceso(fProceso, null, 5, "Creación de carpeta temporal");
            try
            {
                // The folder is created if missing and marked Hidden. A failure here is only
                // recorded, and SerializarXML creates the folder again if it is still missing.
                DirectoryInfo directorio = new DirectoryInfo(ubicTemp);
                if (!Directory.Exists(ubicTemp))
                    directorio.Create();
                if ((directorio.Attributes & FileAttributes.Hidden) != FileAttributes.Hidden)
                    directorio.Attributes |= FileAttributes.Hidden;
            }
            catch (Exception excep)
            {
                // TimbreStemp is still empty at this point, so the conditional adds a newline and
                // the recorded text starts with it. The value is replaced later by the out
                // argument of CFDI_CreaCadenaOriginal.
                TimbreStemp += (TimbreStemp == "" ? TimbreStemp + "\n" : "") +
                               "Creación del archivo temporal en: " + ubicTemp + ", error: " + excep.Message;
            }

            proceso(fProceso, null, 10, "Carga de complementos preregistrados");
            try
            {
                // obtener todos los complementos incorporados
                if (comprobante.Complemento != null)
                    listaComplementos = comprobante.Complemento.ToList();
            }
            catch (Exception excep)
            {
                // Every error path in this method follows one pattern. It builds a message with
                // the exception text, closes the form, writes the message plus some context to
                // <xmlTemp>_error.txt, and throws NullReferenceException with the message.
                string mensaje = "Error al copiar los complementos del CFDI" +
                                    "\nError: " + excep.Message;
                fProceso.Close();
                fProceso.Dispose();
                TimbreStemp = mensaje + "\n" + comprobante.Complemento.ToString();
                arTemp = Path.Combine(ubicTemp, xmlTemp + "_error.txt");
                File.WriteAllText(arTemp, TimbreStemp);
                throw new NullReferenceException(mensaje);
            }

            // Agregar de Nómina
            proceso(fProceso, null, 15, "Carga de complementos");
            if (nomina != null)
            {
                try
                {
                    // Setting the nomina12 bit makes SerializarXML declare the nomina12 prefix on
                    // the root. The schema pair is added to schemaCFDI by hand on the next line.
                    complementos |= Complementos.nomina12;

                    // Agregar en el XSI:SchemaLocatrion
                    schemaCFDI += " " + @"http://www.sat.gob.mx/nomina12 http://www.sat.gob.mx/sitio_internet/cfd/nomina/nomina12.xsd";

                    // Agregar el complemento a los complementos del CFDI
                    ComprobanteComplemento complementoCFDI = new ComprobanteComplemento();

                    XmlDocument miXML = new XmlDocument();
                    MemoryStream buffer = new MemoryStream();
                    // The payroll object is serialized on its own with the nomina12 prefix, so
                    // that its root element can be imported as a complement.
                    XmlSerializer xmlSerializer = new XmlSerializer(typeof(Nomina));
                    XmlSerializerNamespaces xmlNameSpace = new XmlSerializerNamespaces();
                    xmlNameSpace.Add("nomina12", @"http://www.sat.gob.mx/nomina12");

                    // Eliminar el Schema de Standar e insertar el del Complemento
                    string nuevoSchema = schemaCFDI.Replace("http://www.sat.gob.mx/cfd/3 http://www.sat.gob.mx/sitio_internet/cfd/3/cfdv33.xsd ", "");

                    // nuevoSchema is schemaCFDI with the cfd/3 pair and its trailing space
                    // removed, which leaves just the nomina12 pair. That exact text is the
                    // xsi:schemaLocation value stripped from the serialized payroll below.
                    xmlString = "";
                    using (StringWriterEncoding stringWriter = new StringWriterEncoding(Encoding.UTF8))
                    {
                        using (XmlWriter xmlWriter = XmlWriter.Create(stringWriter))
                        {
                            xmlSerializer.Serialize(xmlWriter, nomina, xmlNameSpace);
                            xmlString = stringWriter.ToString();
                        }
                    }

                    // Strips the xmlns:xsi declaration and the matching xsi:schemaLocation, so the
                    // complement carries only its own namespace. The CFDI root declares xsi and
                    // the schema list itself.
                    miXML.LoadXml(subQuitarNameSpacesEnComplementos(xmlString, nuevoSchema, @" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"""));
                    // ImportNode into the same document yields a detached deep copy. It is added
                    // after any complements already present, and Complemento is then rebuilt from
                    // the whole list.
                    complementoCFDI.Any = new XmlElement[] { miXML.ImportNode(miXML.DocumentElement, true) as XmlElement };
                    listaComplementos.Add(complementoCFDI);
                    comprobante.Complemento = listaComplementos.ToArray();
                }
                catch (Exception excep)
                {
                    // InnerException is appended because XmlSerializer wraps the underlying cause
                    // in an outer InvalidOperationException whose own message is generic.
                    string mensaje = "Error al crear el complemento de Nómina 1.2 del CFDI" +
                                     "\nError: " + excep.Message;
                    if (excep.InnerException != null)
                        mensaje += ", " + excep.InnerException.Message;
                    fProceso.Close();
                    fProceso.Dispose();
                    TimbreStemp = mensaje + "\n" + nomina.ToString();
                    arTemp = Path.Combine(ubicTemp, xmlTemp + "_error.txt");
                    File.WriteAllText(arTemp, TimbreStemp);
                    throw new NullReferenceException(mensaje);
                }
            }

            // Serializar el XML con el Complemento
            proceso(fProceso, null, 40, "Ensamblando complementos");
            try
            {
                // A leftover _1.xml from a run in the same second is removed first.
                // subEliminarArchio does not throw when the file is absent.
                arTemp = Path.Combine(ubicTemp, xmlTemp + "_1.xml");
                proceso(fProceso, null, 41, "Ensamblando complementos - Eliminado archivos");
                subEliminarArchio(arTemp);

                // Ensamblar el XML con los complementos
                SerializarXML(comprobante, arTemp, complementos, schemaCFDI, null, false, fProceso, 42, "Ensamblando complementos (1)", out xmlString);
            }
            catch (Exception excep)
            {
                string mensaje = "Error al ensamblar el CFDI con los complementos seleccionados";
                mensaje += "\nError: " + excep.Message;
                if (excep.InnerException != null)
                    mensaje += ", " + excep.InnerException.Message;
                fProceso.Close();
                fProceso.Dispose();
                TimbreStemp = mensaje + "\n" + complementos.ToString();
                arTemp = Path.Combine(ubicTemp, xmlTemp + "_error.txt");
                File.WriteAllText(arTemp, TimbreStemp);
                throw new NullReferenceException(mensaje);
            }

            // Leer y Modificar CFDI
            proceso(fProceso, null, 49, "Creando Cadena Original. Datos del ensamblado");
            // Transforms _1.xml with the cadena-original XSLT and writes the .cad file next to
            // xmlNomArchivo. Exceptions thrown inside this call are not caught here.
            string CadenaOrigenal = CFDI_CreaCadenaOriginal(arTemp, xmlTemp, ubicTemp, ubicTemporal, xmlNomArchivo, null, configCFDI, fProceso, out TimbreStemp);
            // An empty cadena original closes the progress form and returns false.
            if (CadenaOrigenal == "")
            {
                fProceso.Close();
                fProceso.Dispose();
                return false;
            }

            // Crear Sello Digital
            proceso(fProceso, null, 60, "Creando Sello Digital");
            // The seal is computed over the cadena of _1.xml, which was serialized before this
            // method set Sello and Certificado. The second serialization to _2.xml then carries
            // both.
            SelloDigital sCadenaOrigenal = new SelloDigital();
            try
            {
                // A missing .cer or key file throws here with its own message, which the catch
                // below wraps with the seal-error prefix.
                if (!File.Exists(Path.Combine(certificado.Ubic, certificado.Cer)))
                {
                    throw new NullReferenceException("No se puede localizar el archivo del Certificado Digital (CSD)");
                }
                if (!File.Exists(Path.Combine(certificado.Ubic, certificado.Key)))
                {
                    throw new NullReferenceException("No se puede localizar el archivo de la llave privada del Certificado Digital");
                }

                proceso(fProceso, null, 62, "Creando Sello Digital");
                // Sellar signs the cadena text with the key file and password. The Certificado
                // attribute then receives what SelloDigital.Certificado returns for the .cer file.
                comprobante.Sello = sCadenaOrigenal.Sellar(CadenaOrigenal, Path.Combine(certificado.Ubic, certificado.Key), certificado.Contraseña);

                proceso(fProceso, null, 64, "Creando Sello Digital - Carga de Certificado");
                comprobante.Certificado = sCadenaOrigenal.Certificado(Path.Combine(certificado.Ubic, certificado.Cer), false);

                // _1.xml is deleted only after _2.xml has been written, so a failure in between
                // leaves the earlier file in the temp folder.
                string xmlTempAnterior = arTemp;
                arTemp = Path.Combine(ubicTemp, xmlTemp + "_2.xml");

                // Ensamblar el XML con el Certificado
                proceso(fProceso, null, 68, "Creando Sello Digital - Cargando Certificado");
                SerializarXML(comprobante, arTemp, complementos, schemaCFDI, null, false, fProceso, 68, "Creando Sello Digital - Cargando Certificado",
                              out xmlString);
                subEliminarArchio(xmlTempAnterior);

                // Verificar los protocolos de seguridad
                proceso(fProceso, null, 69, "Verificando Protocolos de Seguridad");
                // A thrown failure of the protocol check lands in the catch below as a seal error.
                // That catch adds a framework hint when the exception text matches.
                GarleTia.timbrado.verificarProtocoloSeguridadSSL3(true, true, null, out string _);
            }
            catch (Exception excep)
            {
                string mensaje = "Error al crear el Sello Digital del CFDI";
                mensaje += " \nError: " + excep.Message;
                if (excep.InnerException != null)
                    mensaje += ", " + excep.InnerException.Message;
                // The hint is added only when the exception message contains this exact Spanish
                // phrase.
                if (excep.Message.Contains("El protocolo de seguridad solicitado no es compatible"))
                    mensaje += (" \n" + "Verifique la instalación del complemento .NET Framework 4.6.2");
                fProceso.Close();
                fProceso.Dispose();
                // When both Sello and Certificado are set, the Sello text is written because it is
                // assigned last. When neither is set, TimbreStemp keeps its earlier value.
                if (comprobante.Certificado != null)
                    TimbreStemp = mensaje + "\n" + comprobante.Certificado.ToString();
                if (comprobante.Sello != null)
                    TimbreStemp = mensaje + "\n" + comprobante.Sello.ToString();
                arTemp = Path.Combine(ubicTemp, xmlTemp + "_error.txt");
                File.WriteAllText(arTemp, TimbreStemp);
                throw new NullReferenceException(mensaje);
            }

            // Generar Timbrado
            proceso(fProceso, null, 70, "Creando Timbrado");
            if (TimbrarCFDI)
            {
                // TimbreFiscal stays empty and appears only in the error text below.
                string TimbreFiscal = "";
                string timbreNomArchivo = Path.ChangeExtension(xmlNomArchivo, "CFDI");

                try
                {
                    // The request always goes to the asynchronous path with servidor1 = true. The
                    // complement elements already in the CFDI are passed so the continuation keeps
                    // them next to the TFD; the progress form is not passed, as it is closed here.
                    CFDI_Timbrado_Async(IdCFDI, comprobante, API_KEY, true, xmlString, timbreNomArchivo, ubicTemp, xmlTemp, arTemp, schemaCFDI, complementos, 
                                        (comprobante.Complemento ?? new ComprobanteComplemento[0]).Where(c => c != null && c.Any != null).SelectMany(c => c.Any).ToList(),
                                        xmlNomArchivo, null, null);
                }
                catch (Exception excep)
                {
                    // CFDI_Timbrado_Async already wraps its own failures in NullReferenceException
                    // with this same prefix, so such a failure reaches the file with the prefix
                    // twice.
                    string mensaje = "Error al generar el Timbrado del CFDI";
                    mensaje += "\nError: " + excep.Message;
                    if (excep.InnerException != null)
                        mensaje += ", " + excep.InnerException.Message;
                    fProceso.Close();
                    fProceso.Dispose();
                    TimbreStemp = mensaje + "\n" + TimbreFiscal;
                    arTemp = Path.Combine(ubicTemp, xmlTemp + "_error.txt");
                    File.WriteAllText(arTemp, TimbreStemp);
                    throw new NullReferenceException(mensaje);
                }
            }
            else
            {
                // Without stamping, the signed _2.xml is rewritten to xmlNomArchivo with repeated
                // namespace declarations removed from the imported complement elements, and then
                // deleted.
                proceso(fProceso, null, 95, "Creando Timbrado");
                subQuitarNameSpacesDuplicados(arTemp, xmlNomArchivo);
                subEliminarArchio(arTemp);
                proceso(fProceso, null, 100, "Creando Timbrado");

                fProceso.Close();
                fProceso.Dispose();
                return true;
            }

            // Reached only on the stamping path, which returns before the stamped file exists; the
            // progress form is closed here.
            fProceso.Close();
            fProceso.Dispose();
            return true;
        }

        #endregion

        #region Complemento

        /// <summary>
        /// Crear más complementos para CFDI 
        /// </summary>
        /// <param name="iComplemento"></param>
        /// <param name="claseComplemento"></param>
        /// <returns>Elemento que agrega el complemento indicado</returns>
        public static XmlElement CFDI_CreaComplemento(CFDI_Complementos iComplemento, object claseComplemento, out string schemaActual)
        {
            // Identificar el schema y los prefijos
            if (subCFDI_Complemento_Esquema(iComplemento, out schemaActual, out string sNamespace, out string prefijo, out XmlSerializer xmlSerializer))
                return null;

            // Returns null for complements without a namespace, leaving schemaActual as the lookup
            // set it. Otherwise it serializes claseComplemento under its prefix and returns the
            // root as an element for ComprobanteComplemento.Any. claseComplemento must be an
            // instance of the type the lookup's serializer was built for, or Serialize throws
            // InvalidOperationException. Example: nomina12 with a Nomina object gives an element
            // in the nomina12 namespace, and schemaActual is set to the nomina12 pair.
            XmlDocument miXML = new XmlDocument();
            MemoryStream buffer = new MemoryStream();
            XmlSerializerNamespaces xmlNameSpace = new XmlSerializerNamespaces();
            xmlNameSpace.Add(prefijo, sNamespace);

            string xmlString = "";
            using (StringWriterEncoding stringWriter = new StringWriterEncoding(Encoding.UTF8))
            {
                using (XmlWriter xmlWriter = XmlWriter.Create(stringWriter))
                {
                    xmlSerializer.Serialize(xmlWriter, claseComplemento, xmlNameSpace);
                    xmlString = stringWriter.ToString();
                }
            }

            // Despite its name, nuevoSchema holds the whole serialized complement, with the
            // xmlns:xsi declaration and the xsi:schemaLocation matching schemaActual removed.
            string nuevoSchema = subQuitarNameSpacesEnComplementos(xmlString, schemaActual, @" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance""");
            miXML.LoadXml(nuevoSchema);

            // crear el envoltorio del XML y regresar respuesta
            return miXML.ImportNode(miXML.DocumentElement, true) as XmlElement;
        }

        /// <summary>
        /// Obtener el esquema, espacio de nombre, prefijo y serializador del complemento
        /// </summary>
        /// <param name="iComplemento"></param>
        /// <returns>Verdadero si el complemento no tiene espacio de nombre</returns>
        private static bool subCFDI_Complemento_Esquema(CFDI_Complementos iComplemento, out string schemaActual, out string sNamespace,
                                                         out string prefijo, out XmlSerializer xmlSerializer)
        {
            // Maps one complement to its schemaLocation pair, namespace, prefix and XmlSerializer,
            // and returns true when it cannot be serialized here. Cases with a namespace return
            // false. Listed cases with empty values set schemaActual to a single space and return
            // true. Pagos20, CartaPorte30, CartaPorte31 and the retention codes other than
            // Dividendos and Pagosaextranjeros reach default, which sets schemaActual empty and
            // returns true. Each call builds a new serializer.
            switch (iComplemento)
            {
                case CFDI_Complementos.utilerias:
                    schemaActual = " ";
                    sNamespace = "";
                    xmlSerializer = null;
                    prefijo = "";
                    break;
                case CFDI_Complementos.ecc11:
                    schemaActual = " ";
                    sNamespace = "";
                    xmlSerializer = null;
                    prefijo = "";
                    break;
                case CFDI_Complementos.donat11:
                    schemaActual = @"http://www.sat.gob.mx/donat http://www.sat.gob.mx/sitio_internet/cfd/donat/donat11.xsd";
                    sNamespace = "http://www.sat.gob.mx/donat";
                    xmlSerializer = new XmlSerializer(typeof(Donatarias));
                    prefijo = "donat";
                    break;
                case CFDI_Complementos.divisas:
                    schemaActual = " ";
                    sNamespace = "";
                    xmlSerializer = null;
                    prefijo = "";
                    break;
                case CFDI_Complementos.implocal:
                    schemaActual = @"http://www.sat.gob.mx/implocal http://www.sat.gob.mx/sitio_internet/cfd/implocal/implocal.xsd";
                    sNamespace = "http://www.sat.gob.mx/implocal";
                    xmlSerializer = new XmlSerializer(typeof(ImpuestosLocales));
                    prefijo = "implocal";
                    break;
                case CFDI_Complementos.leyendasFisc:
                    schemaActual = @"http://www.sat.gob.mx/leyendasFiscales http://www.sat.gob.mx/sitio_internet/cfd/leyendasFiscales/leyendasFisc.xsd";
                    sNamespace = "http://www.sat.gob.mx/leyendasFiscales";
                    xmlSerializer = new XmlSerializer(typeof(LeyendasFiscales));
                    prefijo = "leyendasFisc";
                    break;
                case CFDI_Complementos.pfic:
                    schemaActual = " ";
                    sNamespace = "";
                    xmlSerializer = null;
                    prefijo = "";
                    break;
                case CFDI_Complementos.TuristaPasajeroExtranjero:
                    schemaActual = " ";
                    sNamespace = "";
                    xmlSerializer = null;
                    prefijo = "";
                    break;
                case CFDI_Complementos.nomina12:
                    schemaActual = @"http://www.sat.gob.mx/nomina12 http://www.sat.gob.mx/sitio_internet/cfd/nomina/nomina12.xsd";
                    sNamespace = "http://www.sat.gob.mx/nomina12";
                    xmlSerializer = new XmlSerializer(typeof(Nomina));
                    prefijo = "nomina12";
                    break;
                case CFDI_Complementos.cfdiregistrofiscal:
                    schemaActual = " ";
                    sNamespace = ""; 
                    xmlSerializer = null; 
                    prefijo = "";
                    break;
                case CFDI_Complementos.pagoenespecie:
                    schemaActual = " ";
                    sNamespace = ""; 
                    xmlSerializer = null; 
                    prefijo = "";
                    break;
                case CFDI_Complementos.aerolineas:
                    schemaActual = " ";
                    sNamespace = ""; 
                    xmlSerializer = null; 
                    prefijo = "";
                    break;
                case CFDI_Complementos.valesdedespensa:
                    schemaActual = " ";
                    sNamespace = ""; 
                    xmlSerializer = null; 
                    prefijo = "";
                    break;
                case CFDI_Complementos.consumodecombustibles:
                    schemaActual = " ";
                    sNamespace = ""; 
                    xmlSerializer = null; 
                    prefijo = "";
                    break;
                case CFDI_Complementos.notariospublicos:
                    schemaActual = @"http://www.sat.gob.mx/notariospublicos http://www.sat.gob.mx/sitio_internet/cfd/notariospublicos/notariospublicos.xsd";
                    sNamespace = "http://www.sat.gob.mx/notariospublicos";
                    xmlSerializer = new XmlSerializer(typeof(NotariosPublicos));
                    prefijo = "notariospublicos";
                    break;
                case CFDI_Complementos.vehiculousado:
                    schemaActual = @"http://www.sat.gob.mx/vehiculousado http://www.sat.gob.mx/sitio_internet/cfd/vehiculousado/vehiculousado.xsd";
                    sNamespace = "http://www.sat.gob.mx/vehiculousado";
                    xmlSerializer = new XmlSerializer(typeof(VehiculoUsado));
                    prefijo = "vehiculousado";
                    break;
                case CFDI_Complementos.servicioparcialconstruccion:
                    schemaActual = @"http://www.sat.gob.mx/servicioparcialconstruccion http://www.sat.gob.mx/sitio_internet/cfd/servicioparcialconstruccion/servicioparcialconstruccion.xsd";
                    sNamespace = "http://www.sat.gob.mx/servicioparcialconstruccion";
                    xmlSerializer = new XmlSerializer(typeof(parcialesconstruccion));
                    // The prefix here, servicioparcial, is not the last segment of the namespace.
                    // Only the prefix affects the element names in the output.
                    prefijo = "servicioparcial";
                    break;
                case CFDI_Complementos.renovacionysustitucionvehiculos:
                    schemaActual = " ";
                    sNamespace = ""; 
                    xmlSerializer = null; 
                    prefijo = "";
                    break;
                case CFDI_Complementos.certificadodedestruccion:
                    schemaActual = " ";
                    sNamespace = ""; 
                    xmlSerializer = null; 
                    prefijo = "";
                    break;
                case CFDI_Complementos.obrasarteantiguedades:
                    schemaActual = " ";
                    sNamespace = ""; 
                    xmlSerializer = null; 
                    prefijo = "";
                    break;
                case CFDI_Complementos.ComercioExterior11:
                    schemaActual = @"http://www.sat.gob.mx/ComercioExterior11 http://www.sat.gob.mx/sitio_internet/cfd/ComercioExterior11/ComercioExterior11.xsd";
                    sNamespace = "http://www.sat.gob.mx/ComercioExterior11";
                    xmlSerializer = new XmlSerializer(typeof(ComercioExterior));
                    // Prefixes need not match the namespace name: ComercioExterior11 uses cce11
                    // and ComercioExterior20 uses cce20.
                    prefijo = "cce11";
                    break;
                case CFDI_Complementos.ine11:
                    schemaActual = @"http://www.sat.gob.mx/ine http://www.sat.gob.mx/sitio_internet/cfd/ine/ine11.xsd";
                    sNamespace = "http://www.sat.gob.mx/ine";
                    xmlSerializer = new XmlSerializer(typeof(INE));
                    prefijo = "ine";
                    break;
                case CFDI_Complementos.iedu:
                    schemaActual = @"http://www.sat.gob.mx/iedu http://www.sat.gob.mx/sitio_internet/cfd/iedu/iedu.xsd";
                    sNamespace = "http://www.sat.gob.mx/iedu";
                    xmlSerializer = new XmlSerializer(typeof(instEducativas));
                    prefijo = "iedu";
                    break;
                case CFDI_Complementos.ventavehiculos11:
                    schemaActual = " ";
                    sNamespace = ""; 
                    xmlSerializer = null; 
                    prefijo = "";
                    break;
                case CFDI_Complementos.terceros11:
                    schemaActual = @"http://www.sat.gob.mx/terceros http://www.sat.gob.mx/sitio_internet/cfd/terceros/terceros11.xsd";
                    sNamespace = "http://www.sat.gob.mx/terceros";
                    xmlSerializer = new XmlSerializer(typeof(PorCuentadeTerceros));
                    prefijo = "terceros";
                    break;
                case CFDI_Complementos.Pagos10:
                    schemaActual = @"http://www.sat.gob.mx/Pagos http://www.sat.gob.mx/sitio_internet/cfd/Pagos/Pagos10.xsd";
                    sNamespace = "http://www.sat.gob.mx/Pagos";
                    xmlSerializer = new XmlSerializer(typeof(Pagos));
                    prefijo = "pago10";
                    break;
                case CFDI_Complementos.detallista:
                    schemaActual = " ";
                    sNamespace = ""; 
                    xmlSerializer = null; 
                    prefijo = "";
                    break;
                case CFDI_Complementos.ecc12:
                    schemaActual = " ";
                    sNamespace = ""; 
                    xmlSerializer = null; 
                    prefijo = "";
                    break;
                case CFDI_Complementos.consumodeCombustibles11:
                    schemaActual = " ";
                    sNamespace = ""; 
                    xmlSerializer = null; 
                    prefijo = "";
                    break;
                case CFDI_Complementos.GastosHidrocarburos10:
                    schemaActual = " ";
                    sNamespace = ""; 
                    xmlSerializer = null; 
                    prefijo = "";
                    break;
                case CFDI_Complementos.IngresosHidrocarburos:
                    schemaActual = " ";
                    sNamespace = ""; 
                    xmlSerializer = null; 
                    prefijo = "";
                    break;
                case CFDI_Complementos.InformacionAduanera:
                    schemaActual = " ";
                    sNamespace = ""; 
                    xmlSerializer = null; 
                    prefijo = "";
                    break;
                case CFDI_Complementos.Dividendos:
                    // The two retention complements use the retencionpago namespaces.
                    // SerializarXML_Retenciones looks up Dividendos through this same switch.
                    schemaActual = @"http://www.sat.gob.mx/esquemas/retencionpago/1/dividendos http://www.sat.gob.mx/esquemas/retencionpago/1/dividendos/dividendos.xsd";
                    sNamespace = "http://www.sat.gob.mx/esquemas/retencionpago/1/dividendos";
                    xmlSerializer = new XmlSerializer(typeof(Dividendos));
                    prefijo = "dividendos";
                    break;
                case CFDI_Complementos.Pagosaextranjeros:
                    schemaActual = @"http://www.sat.gob.mx/esquemas/retencionpago/1/pagosaextranjeros http://www.sat.gob.mx/esquemas/retencionpago/1/pagosaextranjeros/pagosaextranjeros.xsd";
                    sNamespace = "http://www.sat.gob.mx/esquemas/retencionpago/1/pagosaextranjeros";
                    xmlSerializer = new XmlSerializer(typeof(Pagosaextranjeros));
                    prefijo = "pagosaextranjeros";
                    break;
                case CFDI_Complementos.CartaPorte20:
                    schemaActual = @"http://www.sat.gob.mx/CartaPorte20 http://www.sat.gob.mx/sitio_internet/cfd/CartaPorte/CartaPorte20.xsd";
                    sNamespace = "http://www.sat.gob.mx/CartaPorte20";
                    // The qualified type names select the CartaPorte20 and ComercioExterior20
                    // versions of these classes for the serializer.
                    xmlSerializer = new XmlSerializer(typeof(CartaPorte20.CartaPorte));
                    prefijo = "cartaporte20";
                    break;
                case CFDI_Complementos.ComercioExterior20:
                    schemaActual = @"http://www.sat.gob.mx/ComercioExterior20 http://www.sat.gob.mx/sitio_internet/cfd/ComercioExterior20/ComercioExterior20.xsd";
                    sNamespace = "http://www.sat.gob.mx/ComercioExterior20";
                    xmlSerializer = new XmlSerializer(typeof(ComercioExterior20.ComercioExterior));
                    prefijo = "cce20";
                    break;
                default:
                    schemaActual = "";
                    sNamespace = "";
                    xmlSerializer = null;
                    prefijo = "";
                    return true;
            }

            // Every listed case leaves through here, so the result depends only on whether a
            // namespace was set.
            return sNamespace == "";
        }

        #endregion

        #region Serialización del CFDv33

        /// <summary>
        /// Serializar el XML del CFD V3.3
        /// </summary>
        /// <param name="comprobante"></param>
        /// <param name="nombreAchivoXML"></param>
        /// <param name="nuevoSchema"></param>
        /// <param name="agregarTFD"></param>
        private static void SerializarXML(Comprobante comprobante, string nombreAchivoXML, Complementos complementos, string nuevoSchema,  
                                          string ini, bool agregarTFD, frmProceso fProceso, int avance, string procesoAct, out string xmlString)
        {
            // Serializes comprobante and declares these prefixes on the root: cfdi, the flagged
            // complements' prefixes, tfd when agregarTFD is set, and xsi. It writes the text to
            // nombreAchivoXML and also returns it in xmlString. Only the prefixes and namespaces
            // from each lookup are used, so nuevoSchema must already list every pair, because it
            // alone becomes xsi:schemaLocation. Example: the nomina12 flag with agregarTFD gives a
            // root declaring cfdi, nomina12, tfd and xsi.
            string sNamespace = "";
            string prefijo = "";
            string schemaActual = "";
            proceso(fProceso, ini, avance, procesoAct + " - Inicio de Serialización");
            XmlSerializer xmlSerializer;
            XmlSerializerNamespaces xmlNameSpace = new XmlSerializerNamespaces();
            xmlNameSpace.Add("cfdi", @"http://www.sat.gob.mx/cfd/3");

            proceso(fProceso, ini, avance, procesoAct + " - Carga de Complementos");
            // A flag contributes only a namespace declaration on the root. The complement elements
            // come from comprobante.Complemento, so an element whose flag is missing declares its
            // namespace on itself.
            if (complementos.HasFlag(Complementos.nomina12))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.nomina12, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }
            if (complementos.HasFlag(Complementos.terceros11))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.terceros11, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }
            if (complementos.HasFlag(Complementos.iedu))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.iedu, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }
            if (complementos.HasFlag(Complementos.vehiculousado))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.vehiculousado, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }
            if (complementos.HasFlag(Complementos.implocal))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.implocal, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }
            if (complementos.HasFlag(Complementos.notariospublicos))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.notariospublicos, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }
            if (complementos.HasFlag(Complementos.ine11))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.ine11, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }
            if (complementos.HasFlag(Complementos.ComercioExterior11))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.ComercioExterior11, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }
            if (complementos.HasFlag(Complementos.servicioparcialconstruccion))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.servicioparcialconstruccion, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }
            if (complementos.HasFlag(Complementos.leyendasFisc))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.leyendasFisc, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }
            if (complementos.HasFlag(Complementos.implocal))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.donat11, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }
            if (complementos.HasFlag(Complementos.Pagos10))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.Pagos10, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }
            if (complementos.HasFlag(Complementos.cartaDePorte20))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.CartaPorte20, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }
            if (complementos.HasFlag(Complementos.cartaDePorte30))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.CartaPorte30, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }
            if (complementos.HasFlag(Complementos.cartaDePorte31))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.CartaPorte31, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }

            proceso(fProceso, ini, avance, procesoAct + " - Carga de Nombres de Espacio");
            // tfd is declared only for the final serialization, after the timbre element has been
            // added as a complement.
            if (agregarTFD)
                xmlNameSpace.Add("tfd", @"http://www.sat.gob.mx/TimbreFiscalDigital");
            xmlNameSpace.Add("xsi", @"http://www.w3.org/2001/XMLSchema-instance");
            // XmlSerializerNamespaces can only declare prefixes, so schemaLocation is registered
            // as a prefix whose namespace is the schema list. The serializer writes
            // xmlns:schemaLocation="..." on the root, and the Replace below renames it to
            // xsi:schemaLocation, which resolves through the xsi declaration just above.
            xmlNameSpace.Add("schemaLocation", nuevoSchema);

            XmlSerializer xmlSerializer_cfd = new XmlSerializer(typeof(Comprobante));
            proceso(fProceso, ini, avance, procesoAct + " - Serialización");
            xmlString = "";
            using (StringWriterEncoding stringWriter = new StringWriterEncoding(Encoding.UTF8))
            {
                using (XmlWriter xmlWriter = XmlWriter.Create(stringWriter))
                {
                    xmlSerializer_cfd.Serialize(xmlWriter, comprobante, xmlNameSpace);
                    xmlString = stringWriter.ToString();
                }
            }
            proceso(fProceso, ini, avance, procesoAct + " - Serialización generación de archivos");
            // The output folder is created when missing, so callers do not have to prepare it.
            if (!Directory.Exists(Path.GetDirectoryName(nombreAchivoXML)))
                Directory.CreateDirectory(Path.GetDirectoryName(nombreAchivoXML));
            // This plain text replacement runs after serialization because the serializer cannot
            // emit the attribute itself. Example: xmlns:schemaLocation="A B" becomes
            // xsi:schemaLocation="A B".
            xmlString = xmlString.Replace("xmlns:schemaLocation", "xsi:schemaLocation");

            // File.WriteAllText without an encoding writes UTF-8 without a byte-order mark.
            // xmlString holds the same text.
            File.WriteAllText(nombreAchivoXML, xmlString);
        }

        /// <summary>
        /// Serializar CFD basado en Retenciónes CFDI V3.3
        /// </summary>
        /// <param name="comprobante"></param>
        private static string SerializarXML_Retenciones(TalriNex.Retenciones.Retenciones comprobante, ComplementosRetenciones complementos, string nuevoSchema, bool agregarTFD,
                                                       int avance, string procesoAct)
        {
            // Uses the same pseudo-prefix technique as SerializarXML for a Retenciones document.
            // Only the Dividendos flag is tested, and the result is returned as a string instead
            // of being written to a file.
            string sNamespace = "";
            string prefijo = "";
            string schemaActual = "";
            XmlSerializer xmlSerializer;
            XmlSerializerNamespaces xmlNameSpace = new XmlSerializerNamespaces();
            // The root prefix is retenciones, bound to the retencionpago/1 namespace.
            xmlNameSpace.Add("retenciones", @"http://www.sat.gob.mx/esquemas/retencionpago/1");

            if (complementos.HasFlag(ComplementosRetenciones.Dividendos))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.Dividendos, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }

            if (agregarTFD)
                xmlNameSpace.Add("tfd", @"http://www.sat.gob.mx/TimbreFiscalDigital");
            xmlNameSpace.Add("xsi", @"http://www.w3.org/2001/XMLSchema-instance");
            xmlNameSpace.Add("schemaLocation", nuevoSchema);

            XmlSerializer xmlSerializer_cfd = new XmlSerializer(typeof(TalriNex.Retenciones.Retenciones));
            string xmlString = "";
            using (StringWriterEncoding stringWriter = new StringWriterEncoding(Encoding.UTF8))
            {
                using (XmlWriter xmlWriter = XmlWriter.Create(stringWriter))
                {
                    xmlSerializer_cfd.Serialize(xmlWriter, comprobante, xmlNameSpace);
                    xmlString = stringWriter.ToString();
                }
            }
            xmlString = xmlString.Replace("xmlns:schemaLocation", "xsi:schemaLocation");

            return xmlString;
        }

        #endregion

        #region Leer archivos CFDI / Timbres

        /// <summary>
        /// Quitar espacios de nombre duplicados y copiar el archivo temporal al final
        /// </summary>
        /// <param name="archioXML"></param>
        /// <param name="xmlNomArchivoSalida"></param>
        private static void subQuitarNameSpacesDuplicados(string archioXML, string xmlNomArchivoSalida)
        {
            // Round-trips the file through XDocument. OmitDuplicateNamespaces drops any xmlns
            // declaration on a descendant that repeats one already in scope, which removes the
            // declarations that imported complements carry. The source file is left in place, and
            // the callers delete it afterwards.
            XDocument doc = XDocument.Load(archioXML);
            doc.Save(xmlNomArchivoSalida, SaveOptions.OmitDuplicateNamespaces);
        }

        private static void subQuitarNameSpacesDuplicadosXML(string xmlString, string xmlNomArchivoSalida)
        {
            // Same as above for an in-memory string. The retention flow uses it because it keeps
            // the final document only as text before saving.
            XDocument doc = XDocument.Parse(xmlString);
            doc.Save(xmlNomArchivoSalida, SaveOptions.OmitDuplicateNamespaces);
        }

        /// <summary>
        /// Quitar del XML los espacios de nombre ya dclarados en el complemento
        /// </summary>
        /// <param name="xmlString"></param>
        /// <param name="schemaActual"></param>
        /// <param name="schemaLocation"></param>
        /// <returns></returns>
        private static string subQuitarNameSpacesEnComplementos(string xmlString, string schemaActual, string schemaLocation)
        {
            // Removes every occurrence of the third argument's text, which callers pass as the
            // xmlns:xsi declaration. It then removes the exact text
            // xsi:schemaLocation="<schemaActual>" with its leading space. Matching is literal: if
            // a different schema list was emitted, that attribute stays while its xsi declaration
            // is gone, and a later LoadXml fails on the undeclared prefix. Example: schemaActual
            // "A B" removes  xsi:schemaLocation="A B".
            string nuevoSchema = xmlString.Replace(schemaLocation, "");

            return nuevoSchema.Replace(" xsi:schemaLocation=\"" + schemaActual + "\"", "");
        }

        #endregion

        #region Timbre Fiscal Digital

        /// <summary>
        /// obtiene la versión del timbre de un cfdi en formato xml (utf8)
        /// </summary>
        /// <param name="cfdi">xml del CFD</param>
        /// <returns></returns>
        public static string TimbreFiscalDigital_GetVersion(string cfdi)
        {
            // Reads the TFD Version attribute with a regex instead of an XML parser, so it also
            // works on fragments. Singleline lets .* cross lines and the match is greedy, so the
            // last Version= after the first <tfd:TimbreFiscalDigital is captured. IgnoreCase also
            // accepts version=. This first pattern expects plain double quotes.
            var regMV33 = new Regex(@"<tfd:TimbreFiscalDigital.*Version[ ]*=[ ]*\""([^\""]*)\""", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
            var mcV33 = regMV33.Matches(cfdi);
            if (mcV33 == null || mcV33.Count == 0)
            {
                // This fallback handles text whose quotes are escaped with a backslash, as in
                // Version=\"1.1\". The capture stops before the backslash and gives 1.1. A value
                // missing in both forms returns an empty string.
                var regM33 = new Regex(@"<tfd:TimbreFiscalDigital.*Version[ ]*=[ ]*\\\""([^\""]*)\\\""", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
                var mc33 = regM33.Matches(cfdi);
                if (mc33 == null || mc33.Count == 0) return "";
                else return mc33[0].Groups[1].Value;
            }
            else return mcV33[0].Groups[1].Value;
        }

        /// <summary>
        /// obtiene el folio fiscal de un cfdi en formato xml (utf8)
        /// </summary>
        /// <param name="cfdi">xml del CFD</param>
        /// <returns></returns>
        public static string TimbreFiscalDigital_GetFolioFiscal(string cfdi)
        {
            // Uses the same two-pattern lookup for UUID, but a value missing in both forms throws
            // instead of returning an empty string.
            var regMUUID33 = new Regex(@"<tfd:TimbreFiscalDigital.*UUID[ ]*=[ ]*\""([^\""]*)\""", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
            var mcUUID33 = regMUUID33.Matches(cfdi);
            if (mcUUID33 == null || mcUUID33.Count == 0)
            {
                var regM33 = new Regex(@"<tfd:TimbreFiscalDigital.*UUID[ ]*=[ ]*\\\""([^\""]*)\\\""", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
                var mc33 = regM33.Matches(cfdi);
                if (mc33 == null || mc33.Count == 0) throw new Exception("no se encontró el folio fiscal");
                else return mc33[0].Groups[1].Value;
            }
            else
                return mcUUID33[0].Groups[1].Value;
        }

        /// <summary>
        /// obtiene la fecha de timbrado de un cfdi en formato xml (utf8)
        /// </summary>
        /// <param name="cfdi">xml del CFD</param>
        /// <returns></returns>
        public static DateTime TimbreFiscalDigital_GetFechaTimbrado(string cfdi)
        {
            // Uses the same lookup for FechaTimbrado and converts the text with fechaCT. A
            // captured value shorter than 19 characters throws from Substring.
            var regMFT = new Regex(@"<tfd:TimbreFiscalDigital.*FechaTimbrado[ ]*=[ ]*\""([^\""]*)\""", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
            var mcFT = regMFT.Matches(cfdi);
            if (mcFT == null || mcFT.Count == 0)
            {
                var regM = new Regex(@"<tfd:TimbreFiscalDigital.*FechaTimbrado[ ]*=[ ]*\\\""([^\""]*)\\\""", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
                var mc = regM.Matches(cfdi);
                if (mc == null || mc.Count == 0) throw new Exception("no se encontró el Fecha Timbrado");
                else return fechaCT(mc[0].Groups[1].Value);
            }
            else return fechaCT(mcFT[0].Groups[1].Value);
        }

        /// <summary>
        /// obtiene el rfc del provedor de certificación de un cfdi en formato xml (utf8)
        /// </summary>
        /// <param name="cfdi">xml del CFD</param>
        /// <returns></returns>
        public static string TimbreFiscalDigital_GetRfcProvCertif(string cfdi)
        {
            // A missing RfcProvCertif returns an empty string, as Version and Leyenda do.
            var regMRPC = new Regex(@"<tfd:TimbreFiscalDigital.*RfcProvCertif[ ]*=[ ]*\""([^\""]*)\""", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
            var mcRPC = regMRPC.Matches(cfdi);
            if (mcRPC == null || mcRPC.Count == 0)
            {
                var regM = new Regex(@"<tfd:TimbreFiscalDigital.*RfcProvCertif[ ]*=[ ]*\\\""([^\""]*)\\\""", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
                var mc = regM.Matches(cfdi);
                if (mc == null || mc.Count == 0) return "";
                else return mc[0].Groups[1].Value;
            }
            else return mcRPC[0].Groups[1].Value;
        }

        /// <summary>
        /// obtiene la leyenda del timbre de un cfdi en formato xml (utf8)
        /// </summary>
        /// <param name="cfdi">xml del CFD</param>
        /// <returns></returns>
        public static string TimbreFiscalDigital_GetLeyenda(string cfdi)
        {
            // A missing Leyenda returns an empty string instead of throwing.
            var regML = new Regex(@"<tfd:TimbreFiscalDigital.*Leyenda[ ]*=[ ]*\""([^\""]*)\""", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
            var mcL = regML.Matches(cfdi);
            if (mcL == null || mcL.Count == 0)
            {
                var regM = new Regex(@"<tfd:TimbreFiscalDigital.*Leyenda[ ]*=[ ]*\\\""([^\""]*)\\\""", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
                var mc = regM.Matches(cfdi);
                if (mc == null || mc.Count == 0) return "";
                else return mc[0].Groups[1].Value;
            }
            else return mcL[0].Groups[1].Value;
        }

        /// <summary>
        /// obtiene el sello digital de un cfdi en formato xml (utf8)
        /// </summary>
        /// <param name="cfdi">xml del CFD</param>
        /// <returns></returns>
        public static string TimbreFiscalDigital_GetSelloCFD(string cfdi)
        {
            // Because the match is greedy from the TFD tag, the last SelloCFD= in the text is
            // taken. A missing value throws.
            var regMSC = new Regex(@"<tfd:TimbreFiscalDigital.*SelloCFD[ ]*=[ ]*\""([^\""]*)\""", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
            var mcSC = regMSC.Matches(cfdi);
            if (mcSC == null || mcSC.Count == 0)
            {
                var regM = new Regex(@"<tfd:TimbreFiscalDigital.*SelloCFD[ ]*=[ ]*\\\""([^\""]*)\\\""", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
                var mc = regM.Matches(cfdi);
                if (mc == null || mc.Count == 0) throw new Exception("no se encontró el Sello CFD");
                else return mc[0].Groups[1].Value;
            }
            else return mcSC[0].Groups[1].Value;
        }

        /// <summary>
        /// obtiene No Certificado SAT de un cfdi en formato xml (utf8)
        /// </summary>
        /// <param name="cfdi">xml del CFD</param>
        /// <returns></returns>
        public static string TimbreFiscalDigital_GetNoCertificadoSAT(string cfdi)
        {
            // A missing NoCertificadoSAT throws, as a missing UUID, FechaTimbrado, SelloCFD or
            // SelloSAT does.
            var regMNC = new Regex(@"<tfd:TimbreFiscalDigital.*NoCertificadoSAT[ ]*=[ ]*\""([^\""]*)\""", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
            var mcNC = regMNC.Matches(cfdi);
            if (mcNC == null || mcNC.Count == 0)
            {
                var regM = new Regex(@"<tfd:TimbreFiscalDigital.*NoCertificadoSAT[ ]*=[ ]*\\\""([^\""]*)\\\""", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
                var mc = regM.Matches(cfdi);
                if (mc == null || mc.Count == 0) throw new Exception("no se encontró el NoCertificadoSAT");
                else return mc[0].Groups[1].Value;
            }
            else return mcNC[0].Groups[1].Value;
        }

        /// <summary>
        /// obtiene el sello digital del sat de un cfdi en formato xml (utf8)
        /// </summary>
        /// <param name="cfdi">xml del CFD</param>
        /// <returns></returns>
        public static string TimbreFiscalDigital_GetSelloSAT(string cfdi)
        {
            // IgnoreCase and the greedy .* make this take the last SelloSAT= after the TFD tag, in
            // either quote form. A missing value throws.
            var regMSSAT = new Regex(@"<tfd:TimbreFiscalDigital.*SelloSAT[ ]*=[ ]*\""([^\""]*)\""", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
            var mcSSAT = regMSSAT.Matches(cfdi);
            if (mcSSAT == null || mcSSAT.Count == 0)
            {
                var regM = new Regex(@"<tfd:TimbreFiscalDigital.*SelloSAT[ ]*=[ ]*\\\""([^\""]*)\\\""", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
                var mc = regM.Matches(cfdi);
                if (mc == null || mc.Count == 0) throw new Exception("no se encontró el Sello SAT");
                else return mc[0].Groups[1].Value;
            }
            else return mcSSAT[0].Groups[1].Value;
        }

        /// <summary>
        /// Combierte la fecha de los CFDI a DateTime
        /// </summary>
        /// <param name="fecha"></param>
        /// <returns></returns>
        public static DateTime fechaCT(string fecha)
        { //2015-06-17T21:43:20
            // A null input returns the fixed DateTime built below instead of throwing. An empty or
            // short string still throws from Substring.
            if (fecha == null)
                return new DateTime(1900, 1, 1, 0, 0, 1);
            else
            {
                // Fields are read at fixed offsets: 0–3 year, 5–6 month, 8–9 day, 11–12 hour,
                // 14–15 minute and 17–18 second. Separators are not checked. Anything after index
                // 18, such as fractional seconds or a zone, is ignored.
                var aaaa = int.Parse(fecha.Substring(0, 4));
                var mm = int.Parse(fecha.Substring(5, 2));
                var dd = int.Parse(fecha.Substring(8, 2));
                var hh = int.Parse(fecha.Substring(11, 2));
                var mi = int.Parse(fecha.Substring(14, 2));
                var ss = int.Parse(fecha.Substring(17, 2));
                // Out-of-range parts, such as month 13, throw ArgumentOutOfRangeException.
                // Non-digit parts throw FormatException from int.Parse. The result has
                // DateTimeKind.Unspecified.
                return new DateTime(aaaa, mm, dd, hh, mi, ss);
            }
        }

        #endregion

        #endregion

        #region Funciones No Usadas Actualmente

        /// <summary>
        /// Awaitable variant of the payroll flow. It seals, awaits CFDI_TimbradoAsync, then loads
        /// the timbre and returns the TFD, the raw timbre and a timbrado flag. It returns null when
        /// stamping or loading the timbre fails. Unlike the public overload, the nomina element is
        /// kept only in complementoXML. It reaches comprobante.Complemento when
        /// CFDI_CargarTimbreFiscalDigital rebuilds Complemento from that list together with the
        /// TFD.
        /// </summary>
        private static async Task<IRespuestaTimbrado> CFDI_CreaXML_Async(Comprobante comprobante, Nomina nomina, Certificado certificado,
                                                    string ubicaciónArchivos, string API_KEY, bool TimbrarCFDI, CFDI_Configuracion configCFDI)
        {
            string ubicTemporal = "";
            string advertencias;

            // Llenar los datos necesarios del Comprobante
            string xmlNomArchivo = comprobante.Emisor.Rfc + "_";
            // The name is built as in the public overload, for example ABC_F007, but without a
            // folder, so it resolves against the current directory.
            if (comprobante.Serie != null && comprobante.Serie != "")
                xmlNomArchivo += comprobante.Serie;
            xmlNomArchivo += comprobante.Folio.PadLeft(3, '0');
            List<XmlElement> complementoXML = new List<XmlElement>();
            Complementos complementos = Complementos.nomina12;
            string schemaCFDI = "http://www.sat.gob.mx/cfd/3 http://www.sat.gob.mx/sitio_internet/cfd/3/cfdv33.xsd";

            // Agregar Complemento
            string schemaActual;
            XmlElement complementoActual = CFDI_CreaComplemento(CFDI_Complementos.nomina12, nomina, out schemaActual);
            complementoXML.Add(complementoActual);

            schemaCFDI += " " + schemaActual;

            // Sealing runs with a null ini and a null form, so no progress is reported.
            IResultadoSellado resultadoSellado = CFDI_CreaSello(comprobante, certificado, xmlNomArchivo, complementos, ubicTemporal, schemaCFDI, 
                                                                null, configCFDI, null);
            comprobante = resultadoSellado.comprobante;
            advertencias = resultadoSellado.advertencias;

            string xmlString = resultadoSellado.xmlString;
            string archivoTemp = resultadoSellado.archivoTemp;
            string xmlUbicTemp = resultadoSellado.xmlUbicTemp;
            string xmlTemp = resultadoSellado.xmlTemp;

            string timbre = "";
            TimbreFiscalDigital timbreFiscalDigital = null;
            bool timbrado = false;
            if (TimbrarCFDI)
            {
                // Generar Timbrado
                string timbreNomArchivo = Path.ChangeExtension(xmlNomArchivo, "CFDI");
                // Here the second-server branch is always chosen, unless the key itself selects
                // Timbrar_3.
                bool advansServidor2 = true;
                IRespuestaTimbradoAdvansAsync respuestaTimbrado = await CFDI_TimbradoAsync(comprobante, API_KEY, advansServidor2, xmlString, timbreNomArchivo, 
                                                                                          xmlUbicTemp, xmlTemp, archivoTemp);
                if (advertencias != "")
                    advertencias = advertencias + " " + respuestaTimbrado.advertencias;
                else
                    advertencias = respuestaTimbrado.advertencias;
                // On failure CFDI_TimbradoAsync has already moved the _2.xml temp file to
                // _error.xml.
                if (!respuestaTimbrado.timbrado)
                    return null;

                timbre = respuestaTimbrado.timbre;

                // Obtener el Timbre sellado
                IRespuestaCargarTimbreFiscalDigital respuestaCargaTimbre = CFDI_CargarTimbreFiscalDigital(comprobante, timbre, schemaCFDI, complementos, complementoXML, xmlString,
                                        xmlNomArchivo, timbreNomArchivo, xmlUbicTemp, xmlTemp, archivoTemp, null, null, out DateTime fechaTimbrado);
                // comprobante now carries the payroll element and the TFD together in one
                // Complemento entry.
                comprobante = respuestaCargaTimbre.comprobante;
                timbreFiscalDigital = respuestaCargaTimbre.timbreFiscalDigital;

                if (advertencias != "")
                    advertencias = advertencias + " " + respuestaCargaTimbre.advertencias;
                else
                    advertencias = respuestaCargaTimbre.advertencias;
                if (!respuestaCargaTimbre.timbrado)
                    return null;

                // La respuesta
                timbrado = true;
            }
            // When stamping is off, timbrado stays false, timbre is empty and the TFD is null.
            return new IRespuestaTimbrado() { timbreFiscalDigital = timbreFiscalDigital, timbre = timbre, timbrado = timbrado };
        }

        /// <summary>
        /// Cadena-original builder with the longest fallback chain. It finds resource names by a
        /// fragment match against the assembly's resource list and tries the total sheet first. If
        /// loading fails, it tries the per-file sheets as resources and then as disk copies. A
        /// failed load or transform writes &lt;xmlTemp&gt;_error.txt in xmlUbicTemp and throws
        /// NullReferenceException.
        /// </summary>
        private static string CFDI_CreaCadenaOriginal1(string archivoTemp, string xmlTemp, string xmlUbicTemp, string ubicTemporal, string xmlNomArchivo, string ini, CFDI_Configuracion configCFDI,
                                                       frmProceso fProceso, out string advertencias)
        {
            string procesoPadre = "Creando Cadena Original. Datos del ensamblado";
            proceso(fProceso, ini, 50, procesoPadre);
            Assembly assembly = Assembly.GetExecutingAssembly();
            procesoPadre = "Creando Cadena Original. Datos del ensamblado, obtener nombre de los recursos";
            proceso(fProceso, ini, 50, procesoPadre);
            advertencias = "";
            string[] nombreensambladolista = GetEnsambladoNombresDeLosRecursos(assembly, advertencias);
            procesoPadre = "Creando Cadena Original. Datos del ensamblado, obtener nombre de los recursos (2)";
            proceso(fProceso, ini, 50, procesoPadre);
            // netCore is true when the first resource name contains .Core. It only decides whether
            // the disk attempts read the xsltCore folder or the xslt folder.
            bool netCore = nombreensambladolista[0].Contains(".Core");

            string xsltCFDIv33 = "xslt.cadenaoriginal_3_3_total.xslt";
            // FindIndex with Contains takes the full name from the list whatever its prefix. When
            // nothing matches, a fixed full name is used. If no resource has that name,
            // GetManifestResourceStream returns null, XmlReader.Create throws, and the fallbacks
            // below run.
            int intXSLT = Array.FindIndex(nombreensambladolista, s => s.Contains(xsltCFDIv33));
            if (intXSLT >= 0)
                xsltCFDIv33 = nombreensambladolista[intXSLT];
            else
                xsltCFDIv33 = "ACE.CFDI.xslt.cadenaoriginal_3_3.xslt";

            procesoPadre = "Creando Cadena Original. Cargar transformador";
            proceso(fProceso, ini, 50, procesoPadre);
            System.Xml.Xsl.XslCompiledTransform xct = new System.Xml.Xsl.XslCompiledTransform(true);
            try
            {
                proceso(fProceso, ini, 50, "Creando Cadena Original. Cargar xslt total.");
                // Any Xlst setting other than Local loads the embedded total sheet. Local reads
                // cadenaoriginal_3_3t.xslt from the xslt or xsltCore folder under ubicTemporal.
                if (configCFDI.Xlst != ManejoXslt.Local)
                    xct.Load(XmlReader.Create(assembly.GetManifestResourceStream(xsltCFDIv33)));
                else
                {
                    procesoPadre = "Creando Cadena Original. Cargar stream 1a";
                    // Progress inside the fallbacks goes to the INI only, since the form argument
                    // is null, so the form keeps its last message while they run.
                    proceso(null, ini, 50, procesoPadre);
                    xsltCFDIv33 = "cadenaoriginal_3_3t.xslt";
                    FileStream fileXlst1 = File.OpenRead(Path.Combine(ubicTemporal, netCore ? "xsltCore" : "xslt", "cadenaoriginal_3_3t.xslt"));

                    procesoPadre = "Creando Cadena Original. Cargar xml desde xslt (1a)";
                    proceso(null, ini, 55, procesoPadre);
                    XmlReader Xml1 = XmlReader.Create(fileXlst1);
                    
                    procesoPadre = "Creando Cadena Original. Cargar xslt (1a)";
                    proceso(null, ini, 55, procesoPadre);
                    xct.Load(Xml1);
                }
            }
            catch (Exception excep)
            {
                string msg = "Error al crear la Cadena Original del CFDI (0). ";
                msg += "\n Proceso: " + procesoPadre + " -> " + excep.Message;

                // The first fallback is the per-file 3.3 sheet. subVerificarXslt also copies every
                // XSLT resource to disk, and when that copying fails the cadenaoriginal_3_3c
                // resource is used instead.
                xsltCFDIv33 = "xslt.cadenaoriginal_3_3.xslt";
                intXSLT = Array.FindIndex(nombreensambladolista, s => s.Contains(xsltCFDIv33));
                if (intXSLT >= 0)
                    xsltCFDIv33 = nombreensambladolista[intXSLT];
                else
                    xsltCFDIv33 = "ACE.CFDI.xslt.cadenaoriginal_3_3.xslt";
                
                if (!subVerificarXslt(ubicTemporal, netCore))
                {
                    xsltCFDIv33 = "xslt.cadenaoriginal_3_3c.xslt";
                    intXSLT = Array.FindIndex(nombreensambladolista, s => s.Contains(xsltCFDIv33));
                    if (intXSLT >= 0)
                        xsltCFDIv33 = nombreensambladolista[intXSLT];
                    else
                        xsltCFDIv33 = "EVVOLIO.xslt.cadenaoriginal_3_3c.xslt";
                }

                proceso(fProceso, ini, 51, "Creando Cadena Original");
                try
                {
                    procesoPadre = "Creando Cadena Original. Cargar transformador (1)";
                    proceso(null, ini, 52, procesoPadre);
                    // A new XslCompiledTransform replaces the one whose Load failed. The true
                    // argument enables debugging in the compiled sheet.
                    xct = new System.Xml.Xsl.XslCompiledTransform(true);
                    try
                    {
                        procesoPadre = "Creando Cadena Original. Cargar xslt (1)";
                        proceso(null, ini, 52, procesoPadre);
                        // Three resource attempts in a row open the same name: directly, through a
                        // stream variable, and through a fresh GetExecutingAssembly call. Only the
                        // text collected in msg differs between them.
                        xct.Load(XmlReader.Create(assembly.GetManifestResourceStream(xsltCFDIv33)));
                    }
                    catch (Exception ex)
                    {
                        msg += "Error al crear la Cadena Original del CFDI. ";
                        msg += "\n Proceso: " + procesoPadre + " -> " + ex.Message;
                        procesoPadre = "Creando Cadena Original. Cargar stream";
                        proceso(null, ini, 53, procesoPadre);
                        try
                        {
                            Stream xlstStream2 = assembly.GetManifestResourceStream(xsltCFDIv33);

                            procesoPadre = "Creando Cadena Original. Cargar xml desde xslt (2)";
                            proceso(null, ini, 53, procesoPadre);
                            XmlReader xlstXmlReader2 = XmlReader.Create(xlstStream2);

                            procesoPadre = "Creando Cadena Original. Cargar xslt (2)";
                            proceso(null, ini, 53, procesoPadre);
                            xct.Load(xlstXmlReader2);
                        }
                        catch (Exception exep)
                        {
                            msg += "\n Proceso: " + procesoPadre + " -> " + exep.Message;
                            try
                            {
                                Stream xlstStream3 = Assembly.GetExecutingAssembly().GetManifestResourceStream(xsltCFDIv33);

                                procesoPadre = "Creando Cadena Original. Cargar xml desde xslt (3)";
                                proceso(null, ini, 54, procesoPadre);
                                XmlReader xlstXmlReader3 = XmlReader.Create(xlstStream3);

                                procesoPadre = "Creando Cadena Original. Cargar xslt (3)";
                                proceso(null, ini, 54, procesoPadre);
                                xct.Load(xlstXmlReader3);
                            }
                            catch (Exception exep3)
                            {
                                msg += "\n Proceso: " + procesoPadre + " -> " + exep3.Message;
                                try
                                {
                                    procesoPadre = "Creando Cadena Original. Cargar stream 3";
                                    proceso(null, ini, 55, procesoPadre);
                                    xsltCFDIv33 = "cadenaoriginal_3_3c.xslt";
                                    // Disk attempts follow: cadenaoriginal_3_3c.xslt under
                                    // ubicTemporal, then cadenaoriginal_3_3.xslt under
                                    // xmlUbicTemp. Each failure's text is added to msg before the
                                    // next attempt.
                                    FileStream fileXlst3 = File.OpenRead(Path.Combine(ubicTemporal, netCore ? "xsltCore" : "xslt", "cadenaoriginal_3_3c.xslt"));

                                    procesoPadre = "Creando Cadena Original. Cargar xml desde xslt (4)";
                                    proceso(null, ini, 55, procesoPadre);
                                    XmlReader Xml3 = XmlReader.Create(fileXlst3);

                                    procesoPadre = "Creando Cadena Original. Cargar xslt (4)";
                                    proceso(null, ini, 55, procesoPadre);
                                    xct.Load(Xml3);
                                }
                                catch (Exception exep1)
                                {
                                    msg += "\n Proceso: " + procesoPadre + " -> " + exep1.Message;
                                    try
                                    {
                                        procesoPadre = "Creando Cadena Original. Cargar stream 5";
                                        proceso(null, ini, 56, procesoPadre);
                                        xsltCFDIv33 = "cadenaoriginal_3_3.xslt";
                                        FileStream fileXlst5 = File.OpenRead(Path.Combine(xmlUbicTemp, netCore ? "xsltCore" : "xslt", "cadenaoriginal_3_3.xslt"));

                                        procesoPadre = "Creando Cadena Original. Cargar xml desde xslt (5)";
                                        proceso(null, ini, 56, procesoPadre);
                                        XmlReader Xml5 = XmlReader.Create(fileXlst5);

                                        procesoPadre = "Creando Cadena Original. Cargar xslt (5)";
                                        proceso(null, ini, 56, procesoPadre);
                                        xct.Load(Xml5);
                                    }
                                    catch (Exception excep5)
                                    {
                                        // When every attempt has failed, the collected messages
                                        // and the last sheet name tried go to advertencias and to
                                        // <xmlTemp>_error.txt in xmlUbicTemp, and a
                                        // NullReferenceException is thrown.
                                        msg += "\n Proceso: " + procesoPadre + " -> " + excep5.Message;
                                        msg += " \n" + "Archivo XSLT: " + xsltCFDIv33;
                                        advertencias = msg;
                                        File.WriteAllText(Path.Combine(xmlUbicTemp, xmlTemp + "_error.txt"), advertencias);
                                        throw new NullReferenceException(msg);
                                    }
                                }
                            }
                        }
                    }
                }
                catch (Exception exep)
                {
                    // The outer catch receives the NullReferenceException thrown above, so the
                    // collected text is appended to msg a second time before the file is rewritten
                    // and the exception thrown again.
                    msg += "Error al crear la Cadena Original del CFDI. ";
                    msg += " \n" + "Proceso: " + procesoPadre + " \n" + "Error: " + exep.Message;
                    msg += " \n" + "Archivo XSLT: " + xsltCFDIv33;
                    advertencias = msg;
                    File.WriteAllText(Path.Combine(xmlUbicTemp, xmlTemp + "_error.txt"), advertencias);
                    throw new NullReferenceException(msg);
                }
            }

            string cadenaOriginal = "";
            try
            {
                using (StringWriter sw = new StringWriter())
                {
                    // The writer takes the stylesheet's OutputSettings, so the output follows the
                    // sheet's own xsl:output method, and sw ends up holding the cadena original.
                    using (XmlWriter xwo = XmlWriter.Create(sw, xct.OutputSettings))
                    {
                        procesoPadre = "Creando Cadena Original. Transformar";
                        proceso(fProceso, ini, 57, procesoPadre);
                        xct.Transform(archivoTemp, xwo);

                        procesoPadre = "Creando Cadena Original. Copiar datos a cadena";
                        proceso(null, ini, 58, procesoPadre);
                        cadenaOriginal = sw.ToString();
                    }
                }
            }
            catch (Exception excep)
            {
                string msg = "Error al transformar la Cadena Original del CFDI. ";

                msg += " \n" + "Proceso: " + procesoPadre + " \n" + "Error: " + excep.Message;
                advertencias = msg;
                File.WriteAllText(Path.Combine(xmlUbicTemp, xmlTemp + "_error.txt"), advertencias);
                throw new NullReferenceException(msg);
            }

            procesoPadre = "Creando Cadena Original. Copiar datos de cadena a archivo";
            proceso(null, ini, 59, procesoPadre);
            // The .cad file is skipped when xmlNomArchivo is empty.
            if (xmlNomArchivo != "")
                File.WriteAllText(Path.ChangeExtension(xmlNomArchivo, "cad"), cadenaOriginal);
            return cadenaOriginal;
        }

        /// <summary>
        /// Runs the same chain as CFDI_CreaCadenaOriginal1 with two differences. The resource list
        /// is read inline, and a failure is logged to the INI. With the Local option the first
        /// attempt reads only the xslt folder, never xsltCore.
        /// </summary>
        private static string CFDI_CreaCadenaOriginal2(string archivoTemp, string xmlTemp, string xmlUbicTemp, string ubicTemporal, string xmlNomArchivo, string ini, CFDI_Configuracion configCFDI,
                                                       frmProceso fProceso, out string advertencias)
        {
            string procesoPadre = "Creando Cadena Original. Datos del ensamblado";
            proceso(fProceso, ini, 50, procesoPadre);
            Assembly assembly = Assembly.GetExecutingAssembly();
            procesoPadre = "Creando Cadena Original. Datos del ensamblado, obtener nombre de los recursos";
            proceso(fProceso, ini, 50, procesoPadre);
            advertencias = "";
            string[] nombreensambladolista;
            try
            {
                nombreensambladolista = assembly.GetManifestResourceNames();
            }
            catch (Exception excep)
            {
                advertencias = "Error al cargar los datos del ensamblado. " + excep.Message;
                // On failure the text goes to section ACE, key Avance33err of the INI file, and
                // the single fixed resource name is used as the list.
                GarleTia.ArchivosINI.pfwIni_Guardar(ini, "ACE", "Avance33err", advertencias, false);
                nombreensambladolista = new string[] { "ACE.CFDI.xslt.cadenaoriginal_3_3.xslt" };
            }
            procesoPadre = "Creando Cadena Original. Datos del ensamblado, obtener nombre de los recursos (2)";
            proceso(fProceso, ini, 50, procesoPadre);
            bool netCore = nombreensambladolista[0].Contains(".Core");

            string xsltCFDIv33 = "xslt.cadenaoriginal_3_3_total.xslt";
            int intXSLT = Array.FindIndex(nombreensambladolista, s => s.Contains(xsltCFDIv33));
            if (intXSLT >= 0)
                xsltCFDIv33 = nombreensambladolista[intXSLT];
            else
                xsltCFDIv33 = "ACE.CFDI.xslt.cadenaoriginal_3_3.xslt";

            procesoPadre = "Creando Cadena Original. Cargar transformador";
            proceso(fProceso, ini, 50, procesoPadre);
            System.Xml.Xsl.XslCompiledTransform xct = new System.Xml.Xsl.XslCompiledTransform(true);
            try
            {
                procesoPadre = "Creando Cadena Original. Cargar xslt";
                proceso(fProceso, ini, 50, procesoPadre);
                // Any setting other than Local loads the embedded total sheet. Local reads
                // ubicTemporal\xslt\cadenaoriginal_3_3t.xslt.
                if (configCFDI.Xlst != ManejoXslt.Local)
                    xct.Load(XmlReader.Create(assembly.GetManifestResourceStream(xsltCFDIv33)));
                else
                {
                    procesoPadre = "Creando Cadena Original. Cargar stream 1a";
                    proceso(null, ini, 50, procesoPadre);
                    xsltCFDIv33 = "cadenaoriginal_3_3t.xslt";
                    FileStream fileXlst1 = File.OpenRead(Path.Combine(ubicTemporal, "xslt", "cadenaoriginal_3_3t.xslt"));

                    procesoPadre = "Creando Cadena Original. Cargar xml desde xslt (1a)";
                    proceso(null, ini, 55, procesoPadre);
                    XmlReader Xml1 = XmlReader.Create(fileXlst1);
                    
                    procesoPadre = "Creando Cadena Original. Cargar xslt (1a)";
                    proceso(null, ini, 55, procesoPadre);
                    xct.Load(Xml1);
                }
            }
            catch (Exception excep)
            {
                string msg = "Error al crear la Cadena Original del CFDI (0). ";
                msg += "\n Proceso: " + procesoPadre + " -> " + excep.Message;

                xsltCFDIv33 = "xslt.cadenaoriginal_3_3.xslt";
                intXSLT = Array.FindIndex(nombreensambladolista, s => s.Contains(xsltCFDIv33));
                if (intXSLT >= 0)
                    xsltCFDIv33 = nombreensambladolista[intXSLT];
                else
                    xsltCFDIv33 = "ACE.CFDI.xslt.cadenaoriginal_3_3.xslt";
                
                // When copying the XSLT files to disk fails, the cadenaoriginal_3_3c resource is
                // chosen in place of the 3.3 one.
                if (!subVerificarXslt(ubicTemporal, netCore))
                {
                    xsltCFDIv33 = "xslt.cadenaoriginal_3_3c.xslt";
                    intXSLT = Array.FindIndex(nombreensambladolista, s => s.Contains(xsltCFDIv33));
                    if (intXSLT >= 0)
                        xsltCFDIv33 = nombreensambladolista[intXSLT];
                    else
                        xsltCFDIv33 = "EVVOLIO.xslt.cadenaoriginal_3_3c.xslt";
                }

                proceso(fProceso, ini, 51, "Creando Cadena Original");
                try
                {
                    procesoPadre = "Creando Cadena Original. Cargar transformador (1)";
                    proceso(null, ini, 52, procesoPadre);
                    xct = new System.Xml.Xsl.XslCompiledTransform(true);
                    try
                    {
                        procesoPadre = "Creando Cadena Original. Cargar xslt (1)";
                        proceso(null, ini, 52, procesoPadre);
                        xct.Load(XmlReader.Create(assembly.GetManifestResourceStream(xsltCFDIv33)));
                    }
                    catch (Exception ex)
                    {
                        msg += "Error al crear la Cadena Original del CFDI. ";
                        msg += "\n Proceso: " + procesoPadre + " -> " + ex.Message;
                        procesoPadre = "Creando Cadena Original. Cargar stream";
                        proceso(null, ini, 53, procesoPadre);
                        try
                        {
                            Stream xlstStream2 = assembly.GetManifestResourceStream(xsltCFDIv33);

                            procesoPadre = "Creando Cadena Original. Cargar xml desde xslt (2)";
                            proceso(null, ini, 53, procesoPadre);
                            XmlReader xlstXmlReader2 = XmlReader.Create(xlstStream2);

                            procesoPadre = "Creando Cadena Original. Cargar xslt (2)";
                            proceso(null, ini, 53, procesoPadre);
                            xct.Load(xlstXmlReader2);
                        }
                        catch (Exception exep)
                        {
                            msg += "\n Proceso: " + procesoPadre + " -> " + exep.Message;
                            try
                            {
                                Stream xlstStream3 = Assembly.GetExecutingAssembly().GetManifestResourceStream(xsltCFDIv33);

                                procesoPadre = "Creando Cadena Original. Cargar xml desde xslt (3)";
                                proceso(null, ini, 54, procesoPadre);
                                XmlReader xlstXmlReader3 = XmlReader.Create(xlstStream3);

                                procesoPadre = "Creando Cadena Original. Cargar xslt (3)";
                                proceso(null, ini, 54, procesoPadre);
                                xct.Load(xlstXmlReader3);
                            }
                            catch (Exception exep3)
                            {
                                msg += "\n Proceso: " + procesoPadre + " -> " + exep3.Message;
                                try
                                {
                                    procesoPadre = "Creando Cadena Original. Cargar stream 3";
                                    proceso(null, ini, 55, procesoPadre);
                                    xsltCFDIv33 = "cadenaoriginal_3_3c.xslt";
                                    // The first disk attempt reads cadenaoriginal_3_3c.xslt under
                                    // ubicTemporal, in the folder chosen by netCore.
                                    FileStream fileXlst3 = File.OpenRead(Path.Combine(ubicTemporal, netCore ? "xsltCore" : "xslt", "cadenaoriginal_3_3c.xslt"));

                                    procesoPadre = "Creando Cadena Original. Cargar xml desde xslt (4)";
                                    proceso(null, ini, 55, procesoPadre);
                                    XmlReader Xml3 = XmlReader.Create(fileXlst3);

                                    procesoPadre = "Creando Cadena Original. Cargar xslt (4)";
                                    proceso(null, ini, 55, procesoPadre);
                                    xct.Load(Xml3);
                                }
                                catch (Exception exep1)
                                {
                                    msg += "\n Proceso: " + procesoPadre + " -> " + exep1.Message;
                                    try
                                    {
                                        procesoPadre = "Creando Cadena Original. Cargar stream 5";
                                        proceso(null, ini, 56, procesoPadre);
                                        xsltCFDIv33 = "cadenaoriginal_3_3.xslt";
                                        // The last attempt reads cadenaoriginal_3_3.xslt under
                                        // xmlUbicTemp. If it fails, everything collected is
                                        // written to the error file and thrown.
                                        FileStream fileXlst5 = File.OpenRead(Path.Combine(xmlUbicTemp, netCore ? "xsltCore" : "xslt", "cadenaoriginal_3_3.xslt"));

                                        procesoPadre = "Creando Cadena Original. Cargar xml desde xslt (5)";
                                        proceso(null, ini, 56, procesoPadre);
                                        XmlReader Xml5 = XmlReader.Create(fileXlst5);

                                        procesoPadre = "Creando Cadena Original. Cargar xslt (5)";
                                        proceso(null, ini, 56, procesoPadre);
                                        xct.Load(Xml5);
                                    }
                                    catch (Exception excep5)
                                    {
                                        msg += "\n Proceso: " + procesoPadre + " -> " + excep5.Message;
                                        msg += " \n" + "Archivo XSLT: " + xsltCFDIv33;
                                        advertencias = msg;
                                        File.WriteAllText(Path.Combine(xmlUbicTemp, xmlTemp + "_error.txt"), advertencias);
                                        throw new NullReferenceException(msg);
                                    }
                                }
                            }
                        }
                    }
                }
                catch (Exception exep)
                {
                    // Reached with the NullReferenceException from the innermost catch, whose text
                    // is appended again before the final throw.
                    msg += "Error al crear la Cadena Original del CFDI. ";
                    msg += " \n" + "Proceso: " + procesoPadre + " \n" + "Error: " + exep.Message;
                    msg += " \n" + "Archivo XSLT: " + xsltCFDIv33;
                    advertencias = msg;
                    File.WriteAllText(Path.Combine(xmlUbicTemp, xmlTemp + "_error.txt"), advertencias);
                    throw new NullReferenceException(msg);
                }
            }

            string cadenaOriginal = "";
            try
            {
                using (StringWriter sw = new StringWriter())
                {
                    using (XmlWriter xwo = XmlWriter.Create(sw, xct.OutputSettings))
                    {
                        procesoPadre = "Creando Cadena Original. Transformar";
                        proceso(fProceso, ini, 57, procesoPadre);
                        xct.Transform(archivoTemp, xwo);

                        procesoPadre = "Creando Cadena Original. Copiar datos a cadena";
                        proceso(null, ini, 58, procesoPadre);
                        cadenaOriginal = sw.ToString();
                    }
                }
            }
            catch (Exception excep)
            {
                string msg = "Error al transformar la Cadena Original del CFDI. ";

                msg += " \n" + "Proceso: " + procesoPadre + " \n" + "Error: " + excep.Message;
                advertencias = msg;
                File.WriteAllText(Path.Combine(xmlUbicTemp, xmlTemp + "_error.txt"), advertencias);
                throw new NullReferenceException(msg);
            }

            procesoPadre = "Creando Cadena Original. Copiar datos de cadena a archivo";
            proceso(null, ini, 59, procesoPadre);
            if (xmlNomArchivo != "")
                File.WriteAllText(Path.ChangeExtension(xmlNomArchivo, "cad"), cadenaOriginal);
            return cadenaOriginal;
        }

        /// <summary>
        /// Builds a CertificadoVerificacion from the file names and password. Inicio, Terminacion,
        /// Serie and Numero are filled from SelloDigital.leerCER, run on ubicacion combined with
        /// cer. The key file name is only stored, not opened.
        /// </summary>
        public static CertificadoVerificacion CFDI_Certificado1(string ubicacion, string cer, string key, string contraseña)
        {

            CertificadoVerificacion certificado = new CertificadoVerificacion();
            SelloDigital.leerCER(Path.Combine(ubicacion, cer), out string Inicio, out string Terminacion, out string Serie, out string Numero);

            certificado.Ubic = ubicacion;
            certificado.Cer = cer;
            certificado.Key = key;
            certificado.Contraseña = contraseña;
            certificado.Inicio = Inicio;
            certificado.Terminacion = Terminacion;
            certificado.Serie = Serie;
            certificado.Numero = Numero;

            return certificado;
        }

        #endregion

        #region Crear Complemento Flexible

        /// <summary>
        /// Serializes a whole ComprobanteComplementoCompleto with the flagged prefixes declared and
        /// returns its root as a one-element array; xmlString receives the text. Only the nomina12
        /// branch adds its pair to nuevoSchema, which is registered under the schemaLocation
        /// pseudo-prefix. No xsi prefix is declared and no rename is done here, so the text keeps
        /// the xmlns:schemaLocation declaration.
        /// </summary>
        public static XmlElement[] SerializarXML_Complemento(ComprobanteComplementoCompleto complemento, Complementos complementos, out string xmlString)
        {
            string sNamespace = "";
            string prefijo = "";
            string schemaActual = "";
            string nuevoSchema = "";

            XmlSerializer xmlSerializer;
            XmlSerializerNamespaces xmlNameSpace = new XmlSerializerNamespaces();
            if (complementos.HasFlag(Complementos.nomina12))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.nomina12, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
                // Trim drops the leading space of the first pair: "" plus " " plus the pair gives
                // just the pair.
                nuevoSchema = (nuevoSchema + " " + schemaActual).Trim();
            }
            if (complementos.HasFlag(Complementos.terceros11))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.terceros11, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }
            if (complementos.HasFlag(Complementos.iedu))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.iedu, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }
            if (complementos.HasFlag(Complementos.vehiculousado))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.vehiculousado, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }
            if (complementos.HasFlag(Complementos.implocal))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.implocal, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }
            if (complementos.HasFlag(Complementos.notariospublicos))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.notariospublicos, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }
            if (complementos.HasFlag(Complementos.ine11))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.ine11, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }
            if (complementos.HasFlag(Complementos.ComercioExterior11))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.ComercioExterior11, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }
            if (complementos.HasFlag(Complementos.servicioparcialconstruccion))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.servicioparcialconstruccion, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }
            if (complementos.HasFlag(Complementos.leyendasFisc))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.leyendasFisc, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }
            if (complementos.HasFlag(Complementos.implocal))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.donat11, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }
            if (complementos.HasFlag(Complementos.Pagos10))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.Pagos10, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }
            if (complementos.HasFlag(Complementos.donat10))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.ComercioExterior20, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }
            if (complementos.HasFlag(Complementos.divisas))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.CartaPorte30, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }
            if (complementos.HasFlag(Complementos.leyendasFisc))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.CartaPorte31, out schemaActual, out sNamespace, out prefijo, out xmlSerializer);
                xmlNameSpace.Add(prefijo, sNamespace);
            }
            // nuevoSchema is still empty here unless the nomina12 flag was set.
            xmlNameSpace.Add("schemaLocation", nuevoSchema);

            XmlSerializer xmlSerializer_cfd = new XmlSerializer(typeof(ComprobanteComplementoCompleto));
            xmlString = "";
            using (StringWriterEncoding stringWriter = new StringWriterEncoding(Encoding.UTF8))
            {
                using (XmlWriter xmlWriter = XmlWriter.Create(stringWriter))
                {
                    xmlSerializer_cfd.Serialize(xmlWriter, complemento, xmlNameSpace);
                    xmlString = stringWriter.ToString();
                }
            }

            // Every occurrence of the text ComprobanteComplementoCompleto becomes Complemento
            // before the XML is parsed. The returned element therefore uses the Complemento name.
            xmlString = xmlString.Replace("ComprobanteComplementoCompleto", "Complemento");
            XmlDocument miXML = new XmlDocument();
            miXML.LoadXml(xmlString);

            return new XmlElement[] { miXML.ImportNode(miXML.DocumentElement, true) as XmlElement };
        }

        #endregion

        #region Leer CFDI Creado

        /// <summary>
        /// Deserializes a whole Comprobante from the given bytes, replacing the instance created
        /// first. Bytes that are not a matching Comprobante document make XmlSerializer throw
        /// InvalidOperationException.
        /// </summary>
        public static Comprobante LeerCFDI(byte[] bytes)
        {
            XmlSerializer xmlSerializer_cfd = new XmlSerializer(typeof(Comprobante));
            Comprobante comp = new Comprobante();
            System.IO.Stream stream = new System.IO.MemoryStream(bytes);
            comp = (Comprobante)xmlSerializer_cfd.Deserialize(stream);
            return comp;
        }

        #endregion

        #region CFDI Complementos
        /// <summary>
        /// Text version of the complement builder. It returns "" for complements without a
        /// namespace. With an empty xmlActual it returns the stripped complement text; otherwise it
        /// appends the complement as the last child of xmlActual's root and returns the whole
        /// document as text. Example: a &lt;Complemento/&gt; document and a Nomina object give a
        /// Complemento element that holds the payroll element.
        /// </summary>
        public static string CFDI_CreaComplemento(string xmlActual, CFDI_Complementos iComplemento, object claseComplemento, out string schemaActual)
        {
            // Identificar el schema y los prefijos
            if (subCFDI_Complemento_Esquema(iComplemento, out schemaActual, out string sNamespace, out string prefijo, out XmlSerializer xmlSerializer))
                return "";

            XmlDocument miXML = new XmlDocument();
            MemoryStream buffer = new MemoryStream();
            XmlSerializerNamespaces xmlNameSpace = new XmlSerializerNamespaces();
            xmlNameSpace.Add(prefijo, sNamespace);

            string xmlString = "";
            using (StringWriterEncoding stringWriter = new StringWriterEncoding(Encoding.UTF8))
            {
                using (XmlWriter xmlWriter = XmlWriter.Create(stringWriter))
                {
                    xmlSerializer.Serialize(xmlWriter, claseComplemento, xmlNameSpace);
                    xmlString = stringWriter.ToString();
                }
            }

            // agregar el complmento al XML actual
            if (xmlActual == "")
                return subQuitarNameSpacesEnComplementos(xmlString, schemaActual,
                                                         @" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance""");
            // The complement is parsed into a document of its own first, then imported into
            // xmlActual's document so that it can be appended there.
            miXML.LoadXml(subQuitarNameSpacesEnComplementos(xmlString, schemaActual,
                                                            @" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"""));

            XmlDocument node1 = new XmlDocument();
            node1.LoadXml(xmlActual);
            // The complement element is imported and appended to the root of xmlActual, and the
            // returned string is the combined document.
            node1.DocumentElement.AppendChild(node1.ImportNode(miXML.DocumentElement, true));

            // The document is written through a plain StringWriter. Flush pushes the writer's
            // buffered output before the text is read.
            System.IO.StringWriter sw = new System.IO.StringWriter();
            System.Xml.XmlWriter xw = System.Xml.XmlWriter.Create(sw);
            node1.WriteTo(xw);
            xw.Flush();
            return sw.GetStringBuilder().ToString();
        }

        /// <summary>
        /// Element-array version. With an empty xmlActual it returns a detached copy of
        /// xmlComplemento's root. Otherwise it appends that root to xmlActual's root and returns a
        /// copy of the result. The xmlComplemento document is not modified in either case.
        /// </summary>
        public static XmlElement[] CFDI_CreaComplemento(string xmlActual, XmlDocument xmlComplemento)
        {
            if (xmlActual == "")
                return new XmlElement[] { xmlComplemento.ImportNode(xmlComplemento.DocumentElement, true) as XmlElement };

            XmlDocument miXML = new XmlDocument();
            miXML.LoadXml(xmlActual);
            // The imported complement is appended to xmlActual's root before it is returned.
            miXML.DocumentElement.AppendChild(miXML.ImportNode(xmlComplemento.DocumentElement, true));
            return new XmlElement[] { miXML.ImportNode(miXML.DocumentElement, true) as XmlElement };
        }

        /// <summary>
        /// Parses complement text that has already been serialized, after removing the xsi
        /// declaration and the schemaLocation equal to schemaActual. The root is returned as a
        /// one-element array for ComprobanteComplemento.Any.
        /// </summary>
        public static XmlElement[] CFDI_CreaComplemento(string xmlString, string schemaActual)
        {
            XmlDocument miXML = new XmlDocument();
            miXML.LoadXml(subQuitarNameSpacesEnComplementos(xmlString, schemaActual,
                                                            @" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"""));
            return new XmlElement[] { miXML.ImportNode(miXML.DocumentElement, true) as XmlElement };
        }
        #endregion
        #region Delegado del proceso
        /// <summary>
        /// Reports progress to either of two sinks. The form receives the percent and the text. A
        /// non-empty INI path receives only the text, in section ACE, key Avance33. With a null
        /// form and an empty ini nothing happens, which is how the form-less flows run silently.
        /// </summary>
        private static void proceso(frmProceso fProceso, string ini, int avance, string valor)
        {
            if (fProceso != null)
                fProceso.ActualizarProgreso(avance, valor);
            if (ini != null && ini != "")
                GarleTia.ArchivosINI.pfwIni_Guardar(ini, "ACE", "Avance33", valor, false);
        }

        #endregion

        #region Extraer Archivos XSLT

        /// <summary>
        /// Copies the 33 embedded XSLT sheets to disk and returns false at the first file that
        /// cannot be written. Files already present are kept, so a changed embedded sheet does not
        /// replace a copy already on disk. The folder is ubicTemporal\xslt whenever ubicTemporal is
        /// given, for both values of netCore; otherwise it is the fixed xslt or xsltCore folder.
        /// </summary>
        private static bool subVerificarXslt(string ubicTemporal, bool netCore)
        {
            string nomArchivo = "nomina12.xslt";
            // netCore chooses xsltCore over xslt only when ubicTemporal is empty.
            string ubicXSLT = netCore ? @"C:\DalraVia\CFD\xsltCore" : @"C:\DalraVia\CFD\xslt";
            if (ubicTemporal != null && ubicTemporal != "")
                ubicXSLT = Path.Combine(ubicTemporal, "xslt");
            try
            {
                DirectoryInfo directorio = new DirectoryInfo(ubicXSLT);
                if (!Directory.Exists(ubicXSLT))
                    directorio.Create();
                // Non-Core folders are made Hidden. For Core, a hidden folder has both Hidden and
                // ReadOnly cleared, and a visible one is left as it is.
                if ((directorio.Attributes & FileAttributes.Hidden) != FileAttributes.Hidden)
                {
                    if (!netCore)
                        directorio.Attributes |= FileAttributes.Hidden;
                }
                else
                    if (netCore)
                    directorio.Attributes &= ~(FileAttributes.Hidden | FileAttributes.ReadOnly);
            }
            catch (Exception excep)
            {
                // Folder problems are only printed. The copy loop still runs and reports failure
                // at the first file it cannot write.
                Console.WriteLine("Error al crear la carpeta de los archivos XSLT: " + ubicXSLT + "\n" + excep.Message);
            }
            Assembly assembly_to_examine = Assembly.GetExecutingAssembly();
            // i runs from 0 through 32, one sheet per case, so default is never reached. Cases 0
            // to 30 follow the CFDI_Complementos values in order, and the last two are the
            // cadena-original sheets.
            for (int i = 0; i <= 32; i++)
            {
                switch (i)
                {
                    case 0:
                        nomArchivo = "utilerias.xslt";
                        break;
                    case 1:
                        nomArchivo = "ecc11.xslt";
                        break;
                    case 2:
                        nomArchivo = "donat11.xslt";
                        break;
                    case 3:
                        nomArchivo = "divisas.xslt";
                        break;
                    case 4:
                        nomArchivo = "implocal.xslt";
                        break;
                    case 5:
                        nomArchivo = "leyendasFisc.xslt";
                        break;
                    case 6:
                        nomArchivo = "pfic.xslt";
                        break;
                    case 7:
                        nomArchivo = "TuristaPasajeroExtranjero.xslt";
                        break;
                    case 8:
                        nomArchivo = "nomina12.xslt";
                        break;
                    case 9:
                        nomArchivo = "cfdiregistrofiscal.xslt";
                        break;
                    case 10:
                        nomArchivo = "pagoenespecie.xslt";
                        break;
                    case 11:
                        nomArchivo = "aerolineas.xslt";
                        break;
                    case 12:
                        nomArchivo = "valesdedespensa.xslt";
                        break;
                    case 13:
                        nomArchivo = "consumodecombustibles.xslt";
                        break;
                    case 14:
                        nomArchivo = "notariospublicos.xslt";
                        break;
                    case 15:
                        nomArchivo = "vehiculousado.xslt";
                        break;
                    case 16:
                        nomArchivo = "servicioparcialconstruccion.xslt";
                        break;
                    case 17:
                        nomArchivo = "renovacionysustitucionvehiculos.xslt";
                        break;
                    case 18:
                        nomArchivo = "certificadodedestruccion.xslt";
                        break;
                    case 19:
                        nomArchivo = "obrasarteantiguedades.xslt";
                        break;
                    case 20:
                        nomArchivo = "ComercioExterior11.xslt";
                        break;
                    case 21:
                        nomArchivo = "ine11.xslt";
                        break;
                    case 22:
                        nomArchivo = "iedu.xslt";
                        break;
                    case 23:
                        nomArchivo = "ventavehiculos11.xslt";
                        break;
                    case 24:
                        nomArchivo = "terceros11.xslt";
                        break;
                    case 25:
                        nomArchivo = "Pagos10.xslt";
                        break;
                    case 26:
                        nomArchivo = "detallista.xslt";
                        break;
                    case 27:
                        nomArchivo = "ecc12.xslt";
                        break;
                    case 28:
                        nomArchivo = "consumodeCombustibles11.xslt";
                        break;
                    case 29:
                        nomArchivo = "GastosHidrocarburos10.xslt";
                        break;
                    case 30:
                        nomArchivo = "IngresosHidrocarburos.xslt";
                        break;
                    case 31:
                        nomArchivo = "cadenaoriginal_3_3.xslt";
                        break;
                    case 32:
                        nomArchivo = "cadenaoriginal_3_3c.xslt";
                        break;
                    default: return true;
                }

                // Only missing files are copied; existing ones are left as they are.
                if (!File.Exists(Path.Combine(ubicXSLT, nomArchivo)))
                {
                    try
                    {
                        using (Stream fileToSave = new FileStream(Path.Combine(ubicXSLT, nomArchivo), FileMode.Create))
                        {
                            // The resource name is EVVOLIO.xslt. plus the file name. If it is
                            // missing, GetManifestResourceStream returns null, CopyTo throws
                            // NullReferenceException, and the catch returns false.
                            assembly_to_examine.GetManifestResourceStream("EVVOLIO.xslt." + nomArchivo).CopyTo(fileToSave);
                        }
                    }
                    catch (Exception excep)
                    {
                        Console.WriteLine("Error al crear el archivo XSLT: " + Path.Combine(ubicXSLT, nomArchivo) + "\n" +
                                          excep.Message);
                        return false;
                    }
                }
            }
            return true;
        }

        #endregion

        #region EliminararchivoTemporal

        /// <summary>
        /// This delete never throws. File.Delete does not treat a missing file as an error, and
        /// other failures, such as a locked file or a bad path, are printed to the console and
        /// returned as false.
        /// </summary>
        private static bool subEliminarArchio(string archivoEliminar)
        {
            try
            {
                File.Delete(archivoEliminar);
                return true;
            }
            catch (Exception excep)
            {
                Console.WriteLine("No fue posible eliminar el archio: " + archivoEliminar + "\n" + excep.Message);
                return false;
            }
        }
        #endregion

        /// <summary>
        /// True only for a non-empty string whose every character satisfies char.IsDigit, which
        /// also accepts non-ASCII decimal digits. "123" is true, while "" and "12a" are false. A
        /// null string throws.
        /// </summary>
        private static bool IsNumber(string s)
        {
            string value = s;
            for (int x = 0; x < value.Length; x++)
            {
                if (!char.IsDigit(value[x]))
                    return false;
            }
            // The loop accepts an empty string without checking anything, so s.Any() is what makes
            // "" false.
            return (s.Any());
        }

        /// <summary>
        /// Returns the assembly's manifest resource names. If reading them throws, it returns a
        /// one-element array with the fixed cadena-original resource name.
        /// </summary>
        private static string[] GetEnsambladoNombresDeLosRecursos(Assembly assembly, string advertencias)
        {
            try
            {
                return assembly.GetManifestResourceNames();
            }
            catch (Exception excep)
            {
                advertencias = "Error al cargar los datos del ensamblado. " + excep.Message;
                return new string[] { "ACE.CFDI.xslt.cadenaoriginal_3_3.xslt" };
            }
        }

        #region CFDIVariasFunciones
        /// <summary>
        /// Metodo para Generar CFDI V3.3
        /// </summary>
        /// <param name="comprobante"></param>
        /// <param name="certificado"></param>
        /// <param name="xmlNomArchivo"></param>
        /// <param name="complementos"></param>
        /// <param name="configCFDI"></param>
        /// <param name="fProceso"></param>
        /// <returns></returns>
        public static IResultadoSellado CFDI_CreaSello(Comprobante comprobante, Certificado certificado, string xmlNomArchivo, Complementos complementos,
                                                       string ubicTemporal, string schemaCFDI, string ini, CFDI_Configuracion configCFDI, frmProceso fProceso)
        {
            // Seals a Comprobante in eight steps: serialize to <xmlTemp>_1.xml, build the cadena
            // original and write it as .cad next to xmlNomArchivo, sign it, check the certificate
            // pair, serialize to _2.xml, and delete _1.xml. It returns the comprobante, the signed
            // text, the _2.xml path, the temp folder and the name base. An empty ubicTemporal is
            // set to the fixed default, which the cadena step also uses to find the XSLT sheets.
            string ubicTemp = @"C:\DalraVia\CFD\Temp33c";
            if (ubicTemporal != null && ubicTemporal != "")
                ubicTemp = Path.Combine(ubicTemporal, "Temp33c");
            else
                ubicTemporal = @"C:\DalraVia\CFD";

            // Crear archivos Temporales
            string xmlTemp = "_" + DateTime.Now.ToString("yyyyMMddHHmmss");
            string arTemp = Path.Combine(ubicTemp, xmlTemp + "_1.xml");
            string TimbreStemp = "";
            string xmlString = "";

            // Creación de carpeta temporal
            proceso(fProceso, ini, 40, "Creación de carpeta temporal");
            // An empty or null Rfc gives XXX_<time>; otherwise the base is Rfc_<time>, for example
            // ABC_ followed by the 14-digit time.
            if (comprobante.Emisor.Rfc == null || comprobante.Emisor.Rfc == "")
            {
                xmlTemp = "XXX" + xmlTemp;
            }
            xmlTemp = comprobante.Emisor.Rfc + xmlTemp;

            // Crear el folder temporal
            proceso(fProceso, ini, 41, "Creación de carpeta temporal");
            try
            {
                DirectoryInfo directorio = new DirectoryInfo(ubicTemp);
                if (!Directory.Exists(ubicTemp))
                    directorio.Create();
                if ((directorio.Attributes & FileAttributes.Hidden) != FileAttributes.Hidden)
                    directorio.Attributes |= FileAttributes.Hidden;
            }
            catch (Exception excep)
            {
                // This text is only recorded, and the out argument of the cadena step replaces
                // TimbreStemp later.
                TimbreStemp += (TimbreStemp == "" ? TimbreStemp + "\n" : "") +
                               "Creación del archivo temporal en: " + ubicTemp + ", error: " + excep.Message;
            }

            // Serializar el XML con el Complemento
            proceso(fProceso, ini, 42, "Ensamblando complementos");
            try
            {
                // A file with this name from a run in the same second is removed before writing.
                arTemp = Path.Combine(ubicTemp, xmlTemp + "_1.xml");
                subEliminarArchio(arTemp);

                // Ensamblar el XML con los complementos
                SerializarXML(comprobante, arTemp, complementos, schemaCFDI, ini, false, fProceso, 42, "Ensamblando complementos", out xmlString);
            }
            catch (Exception excep)
            {
                string mensaje = "Error al ensamblar el CFDI con los complementos seleccionados";
                mensaje += "\nError: " + excep.Message;
                if (excep.InnerException != null)
                    mensaje += ", " + excep.InnerException.Message;
                TimbreStemp = mensaje + "\n" + complementos.ToString();
                arTemp = Path.Combine(ubicTemp, xmlTemp + "_error.txt");
                File.WriteAllText(arTemp, TimbreStemp);
                throw new NullReferenceException(mensaje);
            }

            // Leer y Modificar CFDI
            proceso(fProceso, ini, 49, "Creando Cadena Original. Datos del ensamblado. Inicio Procedimiento.");
            // Both folders are passed. The Local sheet and one disk fallback are read under
            // ubicTemporal\xslt, while another fallback reads the xslt folder inside ubicTemp
            // (Temp33c).
            string CadenaOrigenal = CFDI_CreaCadenaOriginal(arTemp, xmlTemp, ubicTemp, ubicTemporal, xmlNomArchivo, ini, configCFDI, fProceso,
                                                            out TimbreStemp);
            // An empty cadena original returns null; CFDI_CreaXML turns that into a warning and
            // false.
            if (CadenaOrigenal == "")
                return null;

            // Crear Sello Digital
            proceso(fProceso, ini, 60, "Creando Sello Digital");
            SelloDigital sCadenaOrigenal = new SelloDigital();
            try
            {
                if (!File.Exists(Path.Combine(certificado.Ubic, certificado.Cer)))
                {
                    throw new NullReferenceException("No se puede localizar el archivo del Certificado Digital (CSD)");
                }
                if (!File.Exists(Path.Combine(certificado.Ubic, certificado.Key)))
                {
                    throw new NullReferenceException("No se puede localizar el archivo de la llave privada del Certificado Digital");
                }

                proceso(fProceso, ini, 62, "Creando Sello Digital");
                // The seal covers the cadena of _1.xml, which was serialized before Sello and
                // Certificado are set on the following lines.
                comprobante.Sello = sCadenaOrigenal.Sellar(CadenaOrigenal, Path.Combine(certificado.Ubic, certificado.Key), certificado.Contraseña);

                proceso(fProceso, ini, 64, "Creando Sello Digital - Carga de Certificado");
                comprobante.Certificado = sCadenaOrigenal.Certificado(Path.Combine(certificado.Ubic, certificado.Cer), false);

                proceso(fProceso, ini, 66, "Creando Sello Digital - Verificando Certificado");
                SelloDigital.CSD_Verificar(Path.Combine(certificado.Ubic, certificado.Cer), Path.Combine(certificado.Ubic, certificado.Key),
                                                       certificado.Contraseña, out string resultado, out short alerta);

                // _2.xml now carries Sello and Certificado. _1.xml is deleted only after _2.xml
                // has been written, and the xmlString returned below comes from this second
                // serialization.
                string xmlTempAnterior = arTemp;
                arTemp = Path.Combine(ubicTemp, xmlTemp + "_2.xml");

                // Ensamblar el XML con el Certificado
                proceso(fProceso, ini, 68, "Creando Sello Digital - Cargando Certificado");
                SerializarXML(comprobante, arTemp, complementos, schemaCFDI, ini, false, fProceso, 68, "Creando Sello Digital - Cargando Certificado", out xmlString);
                subEliminarArchio(xmlTempAnterior);

                // Verificar los protocolos de seguridad
                proceso(fProceso, ini, 68, "Verificando Protocolos de Seguridad");
                // The INI path is passed through to the check. A thrown failure is reported by the
                // catch below as a seal error, after both temp files have been handled.
                GarleTia.timbrado.verificarProtocoloSeguridadSSL3(true, true, ini, out string _);
            }
            catch (Exception excep)
            {
                string mensaje = "Error al crear el Sello Digital del CFDI";
                mensaje += "\nError: " + excep.Message;
                if (excep.InnerException != null)
                    mensaje += ", " + excep.InnerException.Message;
                if (comprobante.Certificado != null)
                    TimbreStemp = mensaje + "\n" + comprobante.Certificado.ToString();
                if (comprobante.Sello != null)
                    TimbreStemp = mensaje + "\n" + comprobante.Sello.ToString();
                arTemp = Path.Combine(ubicTemp, xmlTemp + "_error.txt");
                File.WriteAllText(arTemp, TimbreStemp);
                throw new NullReferenceException(mensaje);
            }

            proceso(fProceso, ini, 68, "Cargando datos del resultado del sello");
            // advertencias is TimbreStemp, which the cadena step left empty on its successful
            // return.
            return new IResultadoSellado() { comprobante = comprobante, advertencias = TimbreStemp, archivoTemp = arTemp, 
                                             xmlString = xmlString, xmlUbicTemp = ubicTemp, xmlTemp = xmlTemp };
        }

        /// <summary>
        /// Metodo para Generar CFDI V3.3 basado en Comprobante de Retenciones para Dividendos V1.0
        /// </summary>
        /// <param name="retenciones"></param>
        /// <param name="certificado"></param>
        /// <param name="xmlNomArchivo"></param>
        /// <param name="complementos"></param>
        /// <returns></returns>
        public static IResultadoSellado_Retenciones CFDI_CreaSello_Retenciones(TalriNex.Retenciones.Retenciones retenciones, Certificado certificado, string xmlNomArchivo,
                                        ComplementosRetenciones complementos, string schemaCFDI, string xmlUbicTemp)
        {
            // Entender el Comprobante actual includo sus complementos
            string xmlString;
            // Seals a Retenciones document in memory. It serializes to a string, gets the cadena
            // from the fixed retention sheet, signs with Sellar_sha1, sets Sello and Cert, and
            // serializes again; it returns null when the cadena is empty. Error files are named
            // from xmlNomArchivo minus its last four characters plus the time. When xmlNomArchivo
            // is rooted, Path.Combine ignores xmlUbicTemp, so C:\out\R1.xml gives
            // C:\out\R1<time>_error.txt.
            try
            {
                xmlString = SerializarXML_Retenciones(retenciones, complementos, schemaCFDI, false, 42, "Ensamblando complementos");
            }
            catch (Exception excep)
            {
                string mensaje = "Error al ensamblar el CFDI con los complementos seleccionados";
                mensaje += "\nError: " + excep.Message;
                if (excep.InnerException != null)
                    mensaje += ", " + excep.InnerException.Message;
                mensaje += "\n" + complementos.ToString();
                File.WriteAllText(Path.Combine(xmlUbicTemp, xmlNomArchivo.Substring(0, xmlNomArchivo.Length - 4) + 
                                  DateTime.Now.ToString("yyyyMMddHHmmss") + "_error.txt"), mensaje);
                // This path throws a plain Exception, while a seal failure below is thrown as
                // NullReferenceException.
                throw new Exception(mensaje);
            }

            // Obtener la cadena Original del comprobante
            var CadenaOrigenal = Transform_Retenciones(xmlString);
            // Transform_Retenciones is called outside any try, so a missing sheet or a transform
            // error propagates without the error file.
            if (CadenaOrigenal == "")
                return null;

            // Crear el sello
            var sCadenaOrigenal = new SelloDigital();

            try
            {
                if (!File.Exists(Path.Combine(certificado.Ubic, certificado.Cer)))
                {
                    // A missing file throws a plain Exception here, which the catch below turns
                    // into NullReferenceException with the seal-error prefix.
                    throw new Exception("No se puede localizar el archivo del Certificado Digital (CSD)");
                }
                if (!File.Exists(Path.Combine(certificado.Ubic, certificado.Key)))
                {
                    throw new Exception("No se puede localizar el archivo de la llave privada del Certificado Digital");
                }
                // Both values are set before the second serialization, so the returned XML carries
                // them. The cadena returned is the one the seal was made from.
                retenciones.Sello = sCadenaOrigenal.Sellar_sha1(CadenaOrigenal, Path.Combine(certificado.Ubic, certificado.Key), certificado.Contraseña);
                retenciones.Cert = sCadenaOrigenal.Certificado(Path.Combine(certificado.Ubic, certificado.Cer), false);

                xmlString = SerializarXML_Retenciones(retenciones, complementos, schemaCFDI, false, 68, "Creando Sello Digital - Cargando Certificado");
                GarleTia.timbrado.verificarProtocoloSeguridadSSL3(true, true, "", out string _);
            }
            catch (Exception excep)
            {
                string mensaje = "Error al crear el Sello Digital del CFDI";
                mensaje += "\nError: " + excep.Message;
                // The error text includes the XML serialized before sealing, and the certificate
                // and seal when they were already set.
                mensaje += "\n" + xmlString;
                if (retenciones.Cert != null)
                    mensaje += "\n" + retenciones.Cert.ToString();
                if (retenciones.Sello != null)
                    mensaje += "\n" + retenciones.Sello.ToString();
                File.WriteAllText(Path.Combine(xmlUbicTemp, xmlNomArchivo.Substring(0, xmlNomArchivo.Length - 4) +
                                               DateTime.Now.ToString("yyyyMMddHHmmss") + "_error.txt"), mensaje);
                throw new NullReferenceException(mensaje);
            }

            return new IResultadoSellado_Retenciones() { retenciones = retenciones, xmlString = xmlString, CadenaOriginal = CadenaOrigenal };
        }

        /// <summary>
        /// Creación de la cadena original
        /// </summary>
        /// <param name="archivoTemp"></param>
        /// <param name="xmlTemp"></param>
        /// <param name="xmlUbicTemp"></param>
        /// <param name="ubicTemporal"></param>
        /// <param name="xmlNomArchivo"></param>
        /// <param name="ini"></param>
        /// <param name="configCFDI"></param>
        /// <param name="fProceso"></param>
        /// <param name="advertencias"></param>
        /// <returns></returns>
        private static string CFDI_CreaCadenaOriginal(string archivoTemp, string xmlTemp, string xmlUbicTemp, string ubicTemporal, string xmlNomArchivo, string ini,
                                                      CFDI_Configuracion configCFDI, frmProceso fProceso, out string advertencias)
        {
            // Produces the cadena original of the CFDI stored in archivoTemp. It loads the
            // embedded total sheet, or the local file when configCFDI.Xlst is Local, and falls
            // back through embedded and disk copies if loading fails. It then transforms, writes
            // <xmlNomArchivo>.cad and returns the text. advertencias is empty on return and is set
            // only right before the final throw. Only the loading is inside try blocks, so a
            // failing transform or .cad write throws its own exception type.
            advertencias = "";
            proceso(fProceso, ini, 50, "Creando Cadena Original. Datos del ensamblado. Inicializando Ensamblado.");
            Assembly assembly = Assembly.GetExecutingAssembly();

            proceso(fProceso, ini, 50, "Creando Cadena Original. Datos del ensamblado, obtener nombre de los recursos");
            string cadenaOriginal = "";
            // The embedded resource name is the default namespace "EVVOLIO" plus the folder
            // "xslt" plus the file name; renaming the project namespace or the folder breaks every
            // GetManifestResourceStream lookup below.
            string xsltCFDIv33 = "EVVOLIO.xslt.cadenaoriginal_3_3_total.xslt";
            string actProceso = "Creando Cadena Original. Cargar xslt total.";

            // Cargar las reglas de transformación
            XslCompiledTransform xct = new System.Xml.Xsl.XslCompiledTransform(true);
            try
            {
                proceso(fProceso, ini, 50, actProceso);
                // Any setting other than Local loads the sheet from the assembly. Local reads
                // ubicTemporal\xslt\cadenaoriginal_3_3t.xslt, and CFDI_CreaSello has already given
                // ubicTemporal its default when it was empty.
                if (configCFDI.Xlst != ManejoXslt.Local)
                {
                    xct.Load(XmlReader.Create(assembly.GetManifestResourceStream(xsltCFDIv33)));
                }
                else
                {
                    actProceso = "Creando Cadena Original. Cargar stream 1a";
                    proceso(null, ini, 50, actProceso);
                    xsltCFDIv33 = "cadenaoriginal_3_3t.xslt";
                    FileStream fileXlst1 = File.OpenRead(Path.Combine(ubicTemporal, "xslt", "cadenaoriginal_3_3t.xslt"));

                    actProceso = "Creando Cadena Original. Cargar xml desde xslt (1a)";
                    proceso(null, ini, 55, actProceso);
                    XmlReader Xml1 = XmlReader.Create(fileXlst1);
                    
                    actProceso = "Creando Cadena Original. Cargar xslt (1a)";
                    proceso(null, ini, 55, actProceso);
                    xct.Load(Xml1);
                }
            }
            catch (Exception excep)
            {
                string msg = "Error al crear la Cadena Original del CFDI. ";
                msg += "\n Proceso: " + actProceso + " -> " + excep.Message;

                actProceso = "Creando Cadena Original. Verificando xslt.";
                proceso(fProceso, ini, 50, actProceso);
                // The fallbacks run in this order. First the per-file 3.3 resource, or 3_3c when
                // copying sheets to ubicTemporal\xslt fails. Then that resource twice more, then
                // xmlUbicTemp\xslt\cadenaoriginal_3_3.xslt, then
                // ubicTemporal\xslt\cadenaoriginal_3_3c.xslt. netCore is passed as false.
                xsltCFDIv33 = "EVVOLIO.xslt.cadenaoriginal_3_3.xslt";
                if (!subVerificarXslt(ubicTemporal, false))
                    xsltCFDIv33 = "EVVOLIO.xslt.cadenaoriginal_3_3c.xslt";

                actProceso = "Creando Cadena Original. Cargar xslt.";
                proceso(fProceso, ini, 50, actProceso);
                try
                {
                    xct.Load(XmlReader.Create(assembly.GetManifestResourceStream(xsltCFDIv33)));
                }
                catch (Exception ex)
                {
                    msg += "\n Proceso: " + actProceso + " -> " + ex.Message;
                    actProceso = "Creando Cadena Original. Cargar stream";
                    proceso(fProceso, ini, 50, actProceso);
                    try
                    {
                        // This retries the same resource name as the try above, through a separate
                        // stream variable.
                        Stream xlstStream2 = assembly.GetManifestResourceStream(xsltCFDIv33);

                        actProceso = "Creando Cadena Original. Cargar xml desde xslt (2)";
                        proceso(fProceso, ini, 50, actProceso);
                        XmlReader xlstXmlReader2 = XmlReader.Create(xlstStream2);

                        actProceso = "Creando Cadena Original. Cargar transformador (2)";
                        proceso(fProceso, ini, 50, actProceso);
                        xct.Load(xlstXmlReader2);
                    }
                    catch (Exception exep)
                    {
                        msg += "\n Proceso: " + actProceso + " -> " + exep.Message;
                        try
                        {
                            actProceso = "Creando Cadena Original. Cargar stream 2";
                            proceso(fProceso, ini, 50, actProceso);
                            xsltCFDIv33 = "cadenaoriginal_3_3.xslt";
                            // This attempt reads the xslt subfolder of xmlUbicTemp, the Temp33c
                            // folder.
                            FileStream fileXlst2 = File.OpenRead(Path.Combine(xmlUbicTemp, "xslt", "cadenaoriginal_3_3.xslt"));

                            actProceso = "Creando Cadena Original. Cargar xml desde xslt (3)";
                            proceso(fProceso, ini, 50, actProceso);
                            XmlReader Xml2 = XmlReader.Create(fileXlst2);

                            actProceso = "Creando Cadena Original. Cargar xslt (3)";
                            proceso(fProceso, ini, 50, actProceso);
                            xct.Load(Xml2);
                        }
                        catch (Exception exep2)
                        {
                            msg += "\n Proceso: " + actProceso + " -> " + exep2.Message;
                            try
                            {
                                actProceso = "Creando Cadena Original. Cargar stream 3";
                                proceso(fProceso, ini, 50, actProceso);
                                xsltCFDIv33 = "cadenaoriginal_3_3c.xslt";
                                FileStream fileXlst3 = File.OpenRead(Path.Combine(ubicTemporal, "xslt", "cadenaoriginal_3_3c.xslt"));

                                actProceso = "Creando Cadena Original. Cargar xml desde xslt (4)";
                                proceso(fProceso, ini, 50, actProceso);
                                XmlReader Xml3 = XmlReader.Create(fileXlst3);

                                actProceso = "Creando Cadena Original. Cargar xslt (4)";
                                proceso(fProceso, ini, 50, actProceso);
                                xct.Load(Xml3);
                            }
                            catch (Exception exep3)
                            {
                                msg += "\n Proceso: " + actProceso + " -> " + exep3.Message;
                                msg += " \n" + "Archivo XSLT: " + xsltCFDIv33;
                                // All the failure text collected in msg, plus the last sheet name
                                // tried, is saved to <xmlTemp>_error.txt in xmlUbicTemp before the
                                // throw.
                                advertencias = msg + " \n";
                                archivoTemp = Path.Combine(xmlUbicTemp, xmlTemp + "_error.txt");
                                File.WriteAllText(archivoTemp, advertencias);
                                throw new NullReferenceException(msg);
                            }
                        }
                    }
                }
            }

            // Transformación y resultado
            using (StringWriter sw = new StringWriter())
            {
                // The writer uses the sheet's OutputSettings, so the text comes out in the sheet's
                // own output method.
                using (XmlWriter xwo = XmlWriter.Create(sw, xct.OutputSettings))
                {
                    actProceso = "Creando Cadena Original. Transformar";
                    proceso(fProceso, ini, 50, actProceso);
                    xct.Transform(archivoTemp, xwo);

                    actProceso = "Creando Cadena Original. Copiar datos a cadena";
                    proceso(fProceso, ini, 50, actProceso);
                    cadenaOriginal = sw.ToString();
                }
            }

            actProceso = "Creando Cadena Original. Copiar datos de cadena a archivo";
            proceso(fProceso, ini, 50, actProceso);
            // For example, C:\out\ABC_F007 and C:\out\ABC_F007.xml both give C:\out\ABC_F007.cad,
            // and an existing file is overwritten.
            File.WriteAllText(Path.ChangeExtension(xmlNomArchivo, "cad"), cadenaOriginal);
            return cadenaOriginal;
        }

        /// <summary>
        /// Generar información de la cadena original basado el Apéndice 1 del anexo 20 versión 3.3
        /// </summary>
        /// <param name="xml"></param>
        /// <returns></returns>
        private static string Transform_Retenciones(string xml)
        {
            // Cargar las reglas de transformación
            XmlReader xr = XmlReader.Create(new StringReader(System.IO.File.ReadAllText(@"C:\DalraVia\CFD\xslt\retenciones_n.xslt")));
            // The sheet text was read from the fixed path on the line above, on every call and
            // with no fallback. A missing file throws FileNotFoundException to the caller.
            XslCompiledTransform xt = new XslCompiledTransform();
            xt.Load(xr);

            // Transformación y resultado
            StringWriter sw = new StringWriter();
            XmlReader xmr = XmlReader.Create(new StringReader(xml));
            // With no XSLT arguments, the transform writes straight into sw, so the returned text
            // is the cadena original.
            xt.Transform(xmr, null, sw);
            return sw.ToString();
        }

        /// <summary>
        /// Timbrado del CFD
        /// </summary>
        /// <param name="comprobante"></param>
        /// <param name="API_KEY"></param>
        /// <param name="advansServidor2"></param>
        /// <param name="xmlString"></param>
        /// <param name="timbreNomArchivo"></param>
        /// <param name="xmlUbicTemp"></param>
        /// <param name="xmlTemp"></param>
        /// <param name="archivoTemp"></param>
        /// <param name="advertencias"></param>
        /// <param name="timbre"></param>
        /// <returns></returns>
        private static bool CFDI_Timbrado(Comprobante comprobante, string API_KEY, bool advansServidor2, string xmlString,
                                         string timbreNomArchivo, string xmlUbicTemp, string xmlTemp, string archivoTemp,
                                         out string advertencias, out string timbre)
        {
            // Sends the signed XML for stamping and saves the returned timbre under xmlUbicTemp
            // combined with timbreNomArchivo. A key equal to the literal tested below selects
            // Timbrar_3; otherwise advansServidor2 picks Timbrar_2 over Timbrar_1. A false result
            // moves archivoTemp to <xmlTemp>_error.xml and returns false with a message appended.
            // An exception is rethrown as NullReferenceException.
            var dlgtimbrado = false;
            timbre = "";

            try
            {
                // The comparison is an exact, case-sensitive match on the whole key string.
                if (API_KEY == "<API_KEY_SERVIDOR_3>")
                {
                    // Each Timbrar_* call sets timbre and advertencias through its out parameters,
                    // so advertencias already has a value when the failure text is appended below.
                    dlgtimbrado = Advans.Timbrar_3(comprobante.Emisor.Rfc, API_KEY, xmlString, out timbre, out advertencias);
                }
                else if (advansServidor2)
                {
                    dlgtimbrado = Advans.Timbrar_2(comprobante.Emisor.Rfc, API_KEY, xmlString, out timbre, out advertencias);
                }
                else
                {
                    dlgtimbrado = Advans.Timbrar_1(comprobante.Emisor.Rfc, API_KEY, xmlString, out timbre, out advertencias);
                }
                if (!dlgtimbrado)
                {
                    string xmlErrorTemp = Path.Combine(xmlUbicTemp, xmlTemp + "_error.xml");
                    // After the move the delete finds no file, and File.Delete does not treat that
                    // as an error.
                    File.Move(archivoTemp, xmlErrorTemp);
                    subEliminarArchio(archivoTemp);
                    advertencias += "No fue posible realizar el timbrado";
                    return false;
                }

                // Guardar el timbre fiscal digital del XML
                File.WriteAllText(Path.Combine(xmlUbicTemp, timbreNomArchivo), timbre);
            }
            catch (Exception excep)
            {
                string mensaje = "Error al generar el Timbrado del CFDI";
                mensaje += "\nError: " + excep.Message;
                advertencias = mensaje + "\n" + timbre;
                Console.WriteLine(advertencias);
                string xmlErrorTemp = Path.Combine(xmlUbicTemp, xmlTemp + "_error.xml");
                File.Move(archivoTemp, xmlErrorTemp);
                File.WriteAllText(archivoTemp, advertencias);
                subEliminarArchio(archivoTemp);
                throw new NullReferenceException(mensaje);
            }
            return dlgtimbrado;
        }

        /// <summary>
        /// Timbrar del CFD basado en CFD de retención V1.0 para Dividendos
        /// </summary>
        /// <param name="retenciones"></param>
        /// <param name="API_KEY"></param>
        /// <param name="advansServidor2"></param>
        /// <param name="xmlString"></param>
        /// <param name="timbreNomArchivo"></param>
        /// <param name="xmlUbicTemp"></param>
        /// <param name="xmlTemp"></param>
        /// <param name="archivoTemp"></param>
        /// <param name="advertencias"></param>
        /// <param name="timbre"></param>
        /// <returns></returns>
        private static bool CFDI_Timbrado_Retenciones(TalriNex.Retenciones.Retenciones retenciones, string API_KEY,  bool advansServidor2, string xmlString, 
                                                     string timbreNomArchivo, string xmlUbicTemp, string xmlTemp, string archivoTemp, 
                                                     out string advertencias, out string timbre)
        {
            // Uses the same server choice with the Retenciones_* calls, which return only the
            // timbre. advertencias is therefore assigned here on every path instead of being
            // appended to.
            bool dlgtimbrado = false;
            timbre = "";
            try
            {
                if (API_KEY == "<API_KEY_SERVIDOR_3>")
                {
                    dlgtimbrado = Advans.Retenciones_3(retenciones.Emisor.RFCEmisor, API_KEY, xmlString, out timbre);
                }
                else if (advansServidor2)
                {
                    dlgtimbrado = Advans.Retenciones_2(retenciones.Emisor.RFCEmisor, API_KEY, xmlString, out timbre);
                }
                else
                {
                    dlgtimbrado = Advans.Retenciones_1(retenciones.Emisor.RFCEmisor, API_KEY, xmlString, out timbre);
                }
                if (!dlgtimbrado)
                {
                    string xmlErrorTemp = Path.Combine(xmlUbicTemp, xmlTemp + "_error.xml");
                    // In the retentions flow archivoTemp (the _1 path) is never written, so the
                    // move is guarded.
                    if (File.Exists(archivoTemp))
                        File.Move(archivoTemp, xmlErrorTemp);
                    subEliminarArchio(archivoTemp);
                    advertencias = "No fue posible realizar el timbrado";
                    return false;
                }

                // On success the warning is empty, and the caller appends it to its own text.
                advertencias = "";

                // Guardar el timbre fiscal digital del XML
                File.WriteAllText(Path.Combine(xmlUbicTemp, timbreNomArchivo), timbre);
            }
            catch (Exception excep)
            {
                string mensaje = "Error al generar el Timbrado del CFDI";
                mensaje += "\nError: " + excep.Message;
                advertencias = mensaje + "\n" + timbre;
                Console.WriteLine(advertencias); 
                string xmlErrorTemp = Path.Combine(xmlUbicTemp, xmlTemp + "_error.xml");
                if (File.Exists(archivoTemp))
                {
                    File.Move(archivoTemp, xmlErrorTemp);
                }
                File.WriteAllText(archivoTemp, advertencias);
                subEliminarArchio(archivoTemp);
                throw new NullReferenceException(mensaje);
            }
            return dlgtimbrado;
        }

        /// <summary>
        /// Starts stamping and returns without waiting. ini and fProceso are handed to the
        /// continuation, which saves the .CFDI file and then runs CFDI_CargarTimbreFiscalDigital.
        /// That step produces _3.xml and the final xmlNomArchivo and deletes archivoTemp.
        /// </summary>
        private static void CFDI_Timbrado_Async(int IdCFDI, Comprobante comprobante, string API_KEY, bool servidor1, string xmlString, string timbreNomArchivo, 
                                                string xmlUbicTemp, string xmlTemp, string archivoTemp, string schemaCFDI, Complementos complementos, 
                                                List<XmlElement> complementoXML, string xmlNomArchivo, string ini, frmProceso fProceso)
        {
            try
            {
                // This key stamps through Timbrar_3 and any other key through Timbrar_4. The
                // continuation runs when the request completes, after this method has returned.
                // Exceptions raised inside it are not caught by the catch below, and IdCFDI is
                // not used.
                (API_KEY == "<API_KEY_SERVIDOR_3>" ? AdvansAsync.Timbrar_3(comprobante.Emisor.Rfc, API_KEY, xmlString)
                                                   : AdvansAsync.Timbrar_4(comprobante.Emisor.Rfc, API_KEY, xmlString))
                        .Then(timbre =>
                             {
                                 // Saves the timbre at the same path that
                                 // CFDI_CargarTimbreFiscalDigital reads back on the next call.
                                 File.WriteAllText(Path.Combine(xmlUbicTemp, timbreNomArchivo), timbre);

                                 // Obtener el Timbre sellado
                                 CFDI_CargarTimbreFiscalDigital(comprobante, timbre, schemaCFDI, complementos, complementoXML, xmlString,
                                                                xmlNomArchivo, timbreNomArchivo, xmlUbicTemp, xmlTemp, archivoTemp, ini, fProceso,
                                                                out DateTime fechaTimbrado);
                             });
            }
            catch (Exception excep)
            {
                // Reached only when starting the request throws. archivoTemp is moved to
                // _error.xml and the message is rethrown as NullReferenceException.
                string mensaje = "Error al generar el Timbrado del CFDI" +
                                 "\nError: " + excep.Message;
                string TimbreStemp = mensaje;
                string xmlErrorTemp = Path.Combine(xmlUbicTemp, xmlTemp + "_error.xml");
                File.Move(archivoTemp, xmlErrorTemp);
                File.WriteAllText(archivoTemp, TimbreStemp);
                subEliminarArchio(archivoTemp);
                throw new NullReferenceException(mensaje);
            }
        }

        /// <summary>
        /// Timbrado del CFD
        /// </summary>
        /// <param name="comprobante"></param>
        /// <param name="API_KEY"></param>
        /// <param name="advansServidor2"></param>
        /// <param name="xmlString"></param>
        /// <param name="timbreNomArchivo"></param>
        /// <param name="xmlUbicTemp"></param>
        /// <param name="xmlTemp"></param>
        /// <param name="archivoTemp"></param>
        /// <returns></returns>
        private static async Task<IRespuestaTimbradoAdvansAsync> CFDI_TimbradoAsync(Comprobante comprobante, string API_KEY, bool advansServidor2, string xmlString, 
                                                                           string timbreNomArchivo, string xmlUbicTemp, string xmlTemp, string archivoTemp)
        {
            // Awaitable stamping. Success means a non-empty timbre, because the async calls return
            // only the text. An empty timbre turns the temp XML into _error.xml and returns
            // timbrado false. An exception is rethrown as NullReferenceException after the same
            // move.
            IRespuestaTimbradoAdvansAsync respuestaTimbradoAdvansAsync = new IRespuestaTimbradoAdvansAsync();
            respuestaTimbradoAdvansAsync.timbrado = false;
            respuestaTimbradoAdvansAsync.advertencias = "";
            respuestaTimbradoAdvansAsync.timbre = "";
            try
            {
                // The server choice matches CFDI_Timbrado: the key literal selects Timbrar_3, then
                // advansServidor2 chooses Timbrar_2 over Timbrar_1.
                if (API_KEY == "<API_KEY_SERVIDOR_3>")
                    respuestaTimbradoAdvansAsync.timbre = await AdvansAsync.Timbrar_3(comprobante.Emisor.Rfc, API_KEY, xmlString, 0);
                else if (advansServidor2)
                    respuestaTimbradoAdvansAsync.timbre = await AdvansAsync.Timbrar_2(comprobante.Emisor.Rfc, API_KEY, xmlString, 0);
                else
                    respuestaTimbradoAdvansAsync.timbre = await AdvansAsync.Timbrar_1(comprobante.Emisor.Rfc, API_KEY, xmlString, 0);

                respuestaTimbradoAdvansAsync.timbrado = respuestaTimbradoAdvansAsync.timbre != "";
                if (!respuestaTimbradoAdvansAsync.timbrado)
                {
                    string xmlErrorTemp = Path.Combine(xmlUbicTemp, xmlTemp + "_error.xml");
                    File.Move(archivoTemp, xmlErrorTemp);
                    subEliminarArchio(archivoTemp);
                    respuestaTimbradoAdvansAsync.advertencias = "No fue posible realizar el timbrado";
                    return respuestaTimbradoAdvansAsync ;
                }

                respuestaTimbradoAdvansAsync.advertencias = "";

                // Guardar el timbre fiscal digital del XML
                File.WriteAllText(Path.Combine(xmlUbicTemp, timbreNomArchivo), respuestaTimbradoAdvansAsync.timbre);
            }
            catch (Exception excep)
            {
                string mensaje = "Error al generar el Timbrado del CFDI";
                mensaje += "\nError: " + excep.Message;
                respuestaTimbradoAdvansAsync.advertencias = mensaje + "\n" + respuestaTimbradoAdvansAsync.timbre;
                string xmlErrorTemp = Path.Combine(xmlUbicTemp, xmlTemp + "_error.xml");
                File.Move(archivoTemp, xmlErrorTemp);
                File.WriteAllText(archivoTemp, respuestaTimbradoAdvansAsync.advertencias);
                subEliminarArchio(archivoTemp);
                throw new NullReferenceException(mensaje);
            }

            return respuestaTimbradoAdvansAsync;
        }

        /// <summary>
        /// Cargar la información de la timbre al comprobante. Dejar el comprobante Base.
        /// </summary>
        /// <param name="comprobante"></param>
        /// <param name="timbre"></param>
        /// <param name="schemaCFDI"></param>
        /// <param name="complementos"></param>
        /// <param name="complementoXML"></param>
        /// <param name="xmlString"></param>
        /// <param name="xmlNomArchivo"></param>
        /// <param name="timbreNomArchivo"></param>
        /// <param name="xmlUbicTemp"></param>
        /// <param name="xmlTemp"></param>
        /// <param name="archivoTemp"></param>
        /// <param name="ini"></param>
        /// <param name="fProceso"></param>
        /// <param name="fTimbrado"></param>
        /// <returns></returns>
        public static IRespuestaCargarTimbreFiscalDigital CFDI_CargarTimbreFiscalDigital(Comprobante comprobante, string timbre, string schemaCFDI, Complementos complementos, 
                                                List<XmlElement> complementoXML, string xmlString, string xmlNomArchivo, string timbreNomArchivo, 
                                                string xmlUbicTemp, string xmlTemp, string archivoTemp, string ini, frmProceso fProceso, out DateTime fTimbrado)
        {
            // Cargar los giros del complemento TimbreFiscalDigital al Comprobante
            bool timbrado = true;
            // Turns the saved timbre into the final CFDI in three steps. It deserializes the .CFDI
            // file for the TFD and its date. It adds the timbre's root to complementoXML and makes
            // that list the single Complemento entry. It serializes to _3.xml with tfd, deletes
            // the previous temp file, and saves xmlNomArchivo without duplicate namespace
            // declarations. A deserialization failure only sets timbrado false, while a later
            // failure writes _error.txt and throws.
            TimbreFiscalDigital timbreFiscalDigital = null;
            string advertencias = "";
            // fTimbrado keeps this fixed value when the TFD cannot be read.
            fTimbrado = new DateTime(1900, 1, 1);

            proceso(fProceso, ini, 90, "Creando Timbrado");
            try
            {
                // Read from Path.Combine(xmlUbicTemp, timbreNomArchivo), the path the timbrado step
                // wrote; a rooted timbreNomArchivo is returned unchanged by Path.Combine.
                System.IO.StreamReader reader = new System.IO.StreamReader(Path.Combine(xmlUbicTemp, timbreNomArchivo));
                XmlSerializer xmlSerializer_tfd = new XmlSerializer(typeof(TimbreFiscalDigital));
                timbreFiscalDigital = (TimbreFiscalDigital)xmlSerializer_tfd.Deserialize(reader);
                reader.Close();
            }
            catch
            {
                // The bare catch lets the method continue, so the timbre text is still attached
                // even when it does not fit the TimbreFiscalDigital type.
                timbrado = false;
                advertencias = "No fue posible deserializar el Timbre Fiscal Digital. ";
            }
            if (timbreFiscalDigital != null)
                fTimbrado = timbreFiscalDigital.FechaTimbrado;
            
            // Cargar el Timbrado del SAT
            proceso(fProceso, ini, 91, "Creando Timbrado");
            ComprobanteComplemento timbreSAT = new ComprobanteComplemento();
            try
            {
                // Agregar las modificaciones para el software final
                string schema_tfd = @"http://www.sat.gob.mx/TimbreFiscalDigital http://www.sat.gob.mx/sitio_internet/cfd/TimbreFiscalDigital/TimbreFiscalDigitalv11.xsd";
                XmlDocument miXML = new XmlDocument();
                miXML.LoadXml(subQuitarNameSpacesEnComplementos(timbre, schema_tfd, @" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"""));
                // complementoXML is the caller's list and is changed here: the TFD element is
                // appended, so two calls with the same list attach two TFDs. Complements that were
                // in comprobante.Complemento but not in this list are dropped by the next lines.
                complementoXML.Add(miXML.DocumentElement);
                timbreSAT.Any = complementoXML.ToArray();

                // Asignar el complemento "tfd"
                List<ComprobanteComplemento> listaComplementos = new List<ComprobanteComplemento>();
                listaComplementos.Add(timbreSAT);
                comprobante.Complemento = null;
                comprobante.Complemento = listaComplementos.ToArray();

                // Serializar el XML
                string archioTemp = archivoTemp;
                // Example: a base ABC_<time> gives ABC_<time>_3.xml. The schema list gains the
                // TimbreFiscalDigitalv11 pair, so the root's xsi:schemaLocation lists it.
                archivoTemp = Path.Combine(xmlUbicTemp, xmlTemp + "_3.xml");
                schemaCFDI += " " + schema_tfd;
                SerializarXML(comprobante, archivoTemp, complementos, schemaCFDI, ini, true, fProceso, 92, "Cargando Timbre Fiscal Digital", out xmlString);
                // archioTemp is the _2.xml file from sealing, and it is deleted only once _3.xml
                // exists.
                subEliminarArchio(archioTemp);
            }
            catch (Exception excep)
            {
                timbrado = false;
                string mensaje = "Error al cargar el Timbrado al CFDI (2)";
                mensaje += "\nError: " + excep.Message;
                advertencias += mensaje + "\n" + timbre;
                // timbreSAT is always set here, so the error file receives the message followed by
                // timbreSAT.ToString().
                if (timbreSAT != null)
                    advertencias = mensaje + "\n" + timbreSAT.ToString();
                archivoTemp = Path.Combine(xmlUbicTemp, xmlTemp + "_error.txt");
                File.WriteAllText(archivoTemp, advertencias);
                throw new NullReferenceException(mensaje);
            }

            // Eliminar espacios de nombre duplicará el comprobante
            proceso(fProceso, ini, 95, "Creando Timbrado");
            // The final file is produced from _3.xml, and then _3.xml is deleted. If the save
            // throws, _3.xml stays in the temp folder.
            subQuitarNameSpacesDuplicados(archivoTemp, xmlNomArchivo);
            subEliminarArchio(archivoTemp);

            return new IRespuestaCargarTimbreFiscalDigital() { comprobante = comprobante, timbreFiscalDigital = timbreFiscalDigital, advertencias = advertencias, timbrado = timbrado };
        }

        /// <summary>
        /// Cargar la información de la timbre al comprobante de retenciones
        /// </summary>
        /// <param name="retencion"></param>
        /// <param name="timbre"></param>
        /// <param name="schemaCFDI"></param>
        /// <param name="complementos"></param>
        /// <param name="complementoXML"></param>
        /// <param name="xmlString"></param>
        /// <param name="xmlNomArchivo"></param>
        /// <param name="timbreNomArchivo"></param>
        /// <param name="xmlUbicTemp"></param>
        /// <param name="xmlTemp"></param>
        /// <param name="archivoTemp"></param>
        /// <param name="fTimbrado"></param>
        /// <returns></returns>
        public static IRespuestaCargarTimbreFiscalDigital_Retenciones CFDI_CargarTimbreFiscalDigital_Retenciones(TalriNex.Retenciones.Retenciones retencion, string timbre, string schemaCFDI,
                                            ComplementosRetenciones complementos,  List<XmlElement> complementoXML, string xmlString, string xmlNomArchivo, 
                                            string timbreNomArchivo, string xmlUbicTemp, string xmlTemp ,string archivoTemp, string ini, frmProceso fProceso,
                                            out DateTime fTimbrado)
        {
            // Cargar los giros del complemento TimbreFiscalDigital al Comprobante
            bool timbrado = true;
            // Retention counterpart of the timbre step. It reads the TFD from timbreNomArchivo as
            // given, trying in turn the Retenciones10 type, the attributes of a root
            // TimbreFiscalDigital element, and the regex readers on the timbre text. The result is
            // copied into a CFDI TimbreFiscalDigital for the caller. The timbre is then attached
            // in a RetencionesComplemento with complementoXML's elements, and the document is
            // serialized to a string and saved to xmlNomArchivo.
            EVVOLIO.Retenciones10.TimbreFiscalDigital timbreFiscalDigital = null;
            // The response object is created up front and filled by whichever route succeeds. It
            // becomes null only when the last regex attempt throws.
            TimbreFiscalDigital timbreFiscalDigital_Resp = new TimbreFiscalDigital();
            string advertencias = "";
            fTimbrado = new DateTime(1900, 1, 1);

            proceso(fProceso, ini, 90, "Creando Timbrado");
            try
            {
                var reader = new System.IO.StreamReader(timbreNomArchivo);
                XmlSerializer xmlSerializer_tfd = new XmlSerializer(typeof(EVVOLIO.Retenciones10.TimbreFiscalDigital));
                timbreFiscalDigital = (EVVOLIO.Retenciones10.TimbreFiscalDigital)xmlSerializer_tfd.Deserialize(reader);
                reader.Close();
            }
            catch (Exception excep)
            {
                timbrado = false;
                advertencias = "No fue posible deserializar el Timbre Fiscal Digital. " + excep.Message;
            }

            if (timbreFiscalDigital == null)
            {
                try
                {
                    XNamespace ns2 = (XNamespace)"http://www.sat.gob.mx/esquemas/retencionpago/1";
                    XNamespace ns3 = (XNamespace)"http://www.sat.gob.mx/TimbreFiscalDigital";
                    XDocument doc = XDocument.Load(timbreNomArchivo);
                    // doc.Element looks only at the document's root, so this route applies when
                    // the whole file is a TimbreFiscalDigital element in the tfd namespace.
                    XElement timbreSATXml = doc.Element(ns3 + "TimbreFiscalDigital");

                    if (timbreSATXml != null)
                    {
                        // XML_Atributo_Valor accepts several spellings of each name. A missing
                        // FechaTimbrado gives an empty string, fechaCT throws on it, and the catch
                        // below then runs the regex route instead.
                        timbreFiscalDigital_Resp.Version = XML_Atributo_Valor(timbreSATXml, "Version");
                        timbreFiscalDigital_Resp.UUID = XML_Atributo_Valor(timbreSATXml, "UUID");
                        timbreFiscalDigital_Resp.FechaTimbrado = fechaCT(XML_Atributo_Valor(timbreSATXml, "FechaTimbrado"));
                        timbreFiscalDigital_Resp.RfcProvCertif = XML_Atributo_Valor(timbreSATXml, "RfcProvCertif");
                        timbreFiscalDigital_Resp.Leyenda = XML_Atributo_Valor(timbreSATXml, "Leyenda");
                        timbreFiscalDigital_Resp.SelloCFD = XML_Atributo_Valor(timbreSATXml, "SelloCFD");
                        timbreFiscalDigital_Resp.NoCertificadoSAT = XML_Atributo_Valor(timbreSATXml, "NoCertificadoSAT");
                        timbreFiscalDigital_Resp.SelloSAT = XML_Atributo_Valor(timbreSATXml, "SelloSAT");
                        // Only this route sets timbrado back to true after the failed
                        // deserialization; the regex routes leave it false.
                        timbrado = true;
                    }
                    else
                    {
                        // Without a root TFD element the regex readers run on the timbre text. Any
                        // reader that throws on a missing value sends control to the catch, which
                        // runs the same readers once more.
                        timbreFiscalDigital_Resp.Version = TimbreFiscalDigital_GetVersion(timbre);
                        timbreFiscalDigital_Resp.UUID = TimbreFiscalDigital_GetFolioFiscal(timbre);
                        timbreFiscalDigital_Resp.FechaTimbrado = TimbreFiscalDigital_GetFechaTimbrado(timbre);
                        timbreFiscalDigital_Resp.RfcProvCertif = TimbreFiscalDigital_GetRfcProvCertif(timbre);
                        timbreFiscalDigital_Resp.Leyenda = TimbreFiscalDigital_GetLeyenda(timbre);
                        timbreFiscalDigital_Resp.SelloCFD = TimbreFiscalDigital_GetSelloCFD(timbre);
                        timbreFiscalDigital_Resp.NoCertificadoSAT = TimbreFiscalDigital_GetNoCertificadoSAT(timbre);
                        timbreFiscalDigital_Resp.SelloSAT = TimbreFiscalDigital_GetSelloSAT(timbre);
                    }
                }
                catch (Exception)
                {
                    try
                    {
                        timbreFiscalDigital_Resp.Version = TimbreFiscalDigital_GetVersion(timbre);
                        timbreFiscalDigital_Resp.UUID = TimbreFiscalDigital_GetFolioFiscal(timbre);
                        timbreFiscalDigital_Resp.FechaTimbrado = TimbreFiscalDigital_GetFechaTimbrado(timbre);
                        timbreFiscalDigital_Resp.RfcProvCertif = TimbreFiscalDigital_GetRfcProvCertif(timbre);
                        timbreFiscalDigital_Resp.Leyenda = TimbreFiscalDigital_GetLeyenda(timbre);
                        timbreFiscalDigital_Resp.SelloCFD = TimbreFiscalDigital_GetSelloCFD(timbre);
                        timbreFiscalDigital_Resp.NoCertificadoSAT = TimbreFiscalDigital_GetNoCertificadoSAT(timbre);
                        timbreFiscalDigital_Resp.SelloSAT = TimbreFiscalDigital_GetSelloSAT(timbre);
                    }
                    catch (Exception)
                    {
                        // Both routes failed, so no TFD is returned and fTimbrado keeps its fixed
                        // value.
                        timbreFiscalDigital_Resp = null;
                    }
                }
            }
            else
            {
                // Leyenda and RfcProvCertif are set to empty strings instead of being read. The
                // other fields are copied from the Retenciones10 object's members.
                timbreFiscalDigital_Resp.FechaTimbrado = timbreFiscalDigital.FechaTimbrado;
                timbreFiscalDigital_Resp.Leyenda = "";
                timbreFiscalDigital_Resp.NoCertificadoSAT = timbreFiscalDigital.noCertificadoSAT;
                timbreFiscalDigital_Resp.RfcProvCertif = "";
                timbreFiscalDigital_Resp.SelloCFD = timbreFiscalDigital.selloCFD;
                timbreFiscalDigital_Resp.SelloSAT = timbreFiscalDigital.selloSAT;
                timbreFiscalDigital_Resp.UUID = timbreFiscalDigital.UUID;
                timbreFiscalDigital_Resp.Version = timbreFiscalDigital.version;
            }
            if (timbreFiscalDigital_Resp != null)
                fTimbrado = timbreFiscalDigital_Resp.FechaTimbrado;

            // Cargar el Timbrado del SAT
            proceso(fProceso, ini, 91, "Creando Timbrado");
            RetencionesComplemento timbreSAT = new RetencionesComplemento();
            try
            {
                // Agregar las modificaciones para el software final
                string schema_tfd = @"http://www.sat.gob.mx/TimbreFiscalDigital http://www.sat.gob.mx/sitio_internet/cfd/TimbreFiscalDigital/TimbreFiscalDigital.xsd";
                // This flow uses the TimbreFiscalDigital.xsd pair, while the CFDI 3.3 flow uses
                // the TimbreFiscalDigitalv11 pair.
                XmlDocument miXML = new XmlDocument();
                miXML.LoadXml(subQuitarNameSpacesEnComplementos(timbre, schema_tfd, @" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"""));
                // complementoXML is changed in place, as in the CFDI version. The retention
                // complement is a single object whose Any holds all of its elements.
                complementoXML.Add(miXML.DocumentElement);
                timbreSAT.Any = complementoXML.ToArray();

                // Asignar el complemento "tfd"
                retencion.Complemento = null;
                retencion.Complemento = timbreSAT;

                // Serializar el XML
                string archivoTemporal = archivoTemp;
                archivoTemp = Path.Combine(xmlUbicTemp, xmlTemp + "_3.xml");
                schemaCFDI += " " + schema_tfd;
                // The document is serialized to a string only. archivoTemp is pointed at a _3.xml
                // name without writing to it, and the earlier temp path is deleted if it exists.
                xmlString = SerializarXML_Retenciones(retencion, complementos, schemaCFDI, true, 92, "Cargando Timbre Fiscal Digital");
                subEliminarArchio(archivoTemporal);
            }
            catch (Exception excep)
            {
                timbrado = false;
                string mensaje = "Error al cargar el Timbrado al CFDI (2)";
                mensaje += "\nError: " + excep.Message;
                advertencias += mensaje + "\n" + timbre;
                if (timbreSAT != null)
                    advertencias = mensaje + "\n" + timbreSAT.ToString();
                archivoTemp = Path.Combine(xmlUbicTemp, xmlTemp + "_error.txt");
                File.WriteAllText(archivoTemp, advertencias);
                throw new NullReferenceException(mensaje);
            }

            // Guardar el documento
            proceso(fProceso, ini, 95, "Creando Timbrado");
            // The final document is saved from the string with repeated namespace declarations
            // dropped, and an existing file is overwritten.
            subQuitarNameSpacesDuplicadosXML(xmlString, xmlNomArchivo);

            return new IRespuestaCargarTimbreFiscalDigital_Retenciones() { retencion = retencion, timbreFiscalDigital = timbreFiscalDigital_Resp, advertencias = advertencias, timbrado = timbrado };
        }

        #endregion

        #region TimbreFiscalDigital
        /// <summary>
        /// deserializa un timbre fiscal digital de un xml en forma de bytes
        /// </summary>
        /// <param name="bytes">arreglo de bytes con los datos del xml</param>
        /// <returns>objeto TimbreFiscalDigital del xml</returns>
        public static TimbreFiscalDigital LeerTimbre(byte[] bytes)
        {
            // Deserializes a TimbreFiscalDigital from raw bytes, replacing the instance created
            // first. Bytes that are not a matching TFD document make XmlSerializer throw
            // InvalidOperationException.
            var ser = new XmlSerializer(typeof(TimbreFiscalDigital));
            var tfd = new TimbreFiscalDigital();

            System.IO.Stream stream = new System.IO.MemoryStream(bytes);
            tfd = (TimbreFiscalDigital)ser.Deserialize(stream);

            return tfd;
        }

        #endregion

        #region Leer Atributos indistintos XML
        /// <summary>
        /// Devuelve el atributo consultado en el XML, se elimina Timbre Fiscal Digital del Atributo
        /// </summary>
        /// <param name="elt">XML Elemento</param>
        /// <param name="atributo">Atributo en forma CamelCase</param>
        /// <returns></returns>
        private static string XML_Atributo_Valor(XElement elt, string atributo)
        {
            // Tries three spellings of the attribute name in order: as given, all lowercase, then
            // with only the first letter lowercased. Example: NoCertificadoSAT tries
            // NoCertificadoSAT, nocertificadosat and noCertificadoSAT. It returns an empty string
            // when none is present.
            if (elt.Attribute(atributo) != null)
                return elt.Attribute(atributo).Value;
            else
            {
                string atriboComoJava = atributo.ToLower();
                if (elt.Attribute(atriboComoJava) != null)
                    return elt.Attribute(atriboComoJava).Value;

                atriboComoJava = atributo.Substring(0, 1).ToLower() + atributo.Substring(1, atributo.Length - 1);
                if (elt.Attribute(atriboComoJava) != null)
                    return elt.Attribute(atriboComoJava).Value;
            }

            return "";
        }

        #endregion

        #region Enumeraciones

        /// <summary>
        /// Names one complement for subCFDI_Complemento_Esquema and for the XSLT file list. CFDI
        /// complements are numbered 0 to 36 and retention complements 101 to 112. These values are
        /// single codes, not bits to combine, unlike Complementos below.
        /// </summary>
        public enum CFDI_Complementos : int
        {
            utilerias = 0,
            ecc11 = 1,
            donat11 = 2,
            divisas = 3,
            implocal = 4,
            leyendasFisc = 5,
            pfic = 6,
            TuristaPasajeroExtranjero = 7,
            nomina12 = 8,
            cfdiregistrofiscal = 9,
            pagoenespecie = 10,
            aerolineas = 11,
            valesdedespensa = 12,
            consumodecombustibles = 13,
            notariospublicos = 14,
            vehiculousado = 15,
            servicioparcialconstruccion = 16,
            renovacionysustitucionvehiculos = 17,
            certificadodedestruccion = 18,
            obrasarteantiguedades = 19,
            ComercioExterior11 = 20,
            ine11 = 21,
            iedu = 22,
            ventavehiculos11 = 23,
            terceros11 = 24,
            Pagos10 = 25,
            detallista = 26,
            ecc12 = 27,
            consumodeCombustibles11 = 28,
            GastosHidrocarburos10 = 29,
            IngresosHidrocarburos = 30,
            InformacionAduanera = 31,
            CartaPorte20 = 32,
            Pagos20 = 33,
            ComercioExterior20 = 34,
            CartaPorte30 = 35,
            CartaPorte31 = 36,
            Dividendos = 101,
            EnajenacionAcciones = 102,
            Arrendamientoenfideicomiso = 103,
            Fideicomisonoempresarial = 104,
            Intereses = 105,
            Intereseshipotecarios = 106,
            Operacionesconderivados = 107,
            Pagosaextranjeros = 108,
            PlanesDeRetiro11 = 109,
            Premios = 110,
            SectorFinanciero = 111,
            ServiciosPlataformasTecnologicas = 112,
        }

        /// <summary>
        /// A set of complement flags that SerializarXML and SerializarXML_Complemento test with
        /// HasFlag to choose which prefixes the root declares; callers combine members with | or
        /// |=. The members from ninguno through ecc11 are the powers of two from 1 to 2^30, and
        /// cartaDePorte20 takes the sign bit, int.MinValue. ninguno is 1, not 0. A value of 0, as
        /// CreaXML starts with, declares no complement prefix.
        /// </summary>
        [Flags]
        public enum Complementos : int
        {
            ninguno = 1,
            donat10 = 2,
            divisas = 4,
            implocal = 8,
            leyendasFisc = 16,
            pfic = 32,
            TuristaPasajeroExtranjero = 64,
            nomina12 = 128,
            cfdiregistrofiscal = 256,
            pagoenespecie = 512,
            aerolineas = 1024,
            valesdedespensa = 2048,
            consumodecombustibles = 4096,
            notariospublicos = 8192,
            vehiculousado = 16384,
            servicioparcialconstruccion = 32768,
            renovacionysustitucionvehiculos = 65536,
            certificadodedestruccion = 131072,
            obrasarteantiguedades = 262144,
            ComercioExterior11 = 524288,
            ine11 = 1048576,
            iedu = 2097152,
            ventavehiculos11 = 4194304,
            terceros11 = 8388608,
            Pagos10 = 16777216,
            detallista = 33554432,
            ecc12 = 67108864,
            consumodeCombustibles11 = 134217728,
            GastosHidrocarburos10 = 268435456,
            IngresosHidrocarburos = 536870912,
            ecc11 = 1073741824,
            cartaDePorte20 = -2147483648,
            pagos20 = 1,
            ComercioExterior20 = 2,
            cartaDePorte30 = 4,
            donat11 = 8,
            cartaDePorte31 = 16,
        }

        /// <summary>
        /// Processing state of a CFDI. In this class only PreVer and EnProceso are assigned, by the
        /// public CFDI_CreaXML_Async according to timbrarCFDI.
        /// </summary>
        public enum EstadoCfdi : int
        {
            PreVer = 0,
            EnProceso = 1,
            Timbrado = 2,
            Rechazado = 3,
            Cancelado = 4,
            EnCancelación = 5,
            CancelaciónRechazada = 6,
        }

        #endregion
    }
}
