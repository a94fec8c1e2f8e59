using System.Collections.Generic;
using System.Xml;
using System;
using System.Runtime.InteropServices;
using System.Xml.Xsl;
using System.Linq;
using System.Xml.Linq;
using System.Xml.Serialization;
using System.IO;
using System.Reflection;
using System.Text;
using System.Threading.Tasks;
using System.Text.RegularExpressions;
using GarleTia;
using TalriNex.Retenciones20;
using M = System.IO.Path;
using SELBEVIO;

namespace DALTANEX
{    
    public static class SELBEVIOv40
    {
		/// <summary>
		/// Seals the invoice, optionally stamps it, and embeds the stamp into the final file at
		/// xmlNomArchivo. It returns false if stamping or embedding reports failure. Exceptions
		/// from the steps propagate as they are. The progress form is closed and disposed only on
		/// the success path.
		/// </summary>
		public static bool CFDI_CreaXML(Comprobante comprobante, Certificado certificado, string xmlNomArchivo, string API_KEY, bool TimbrarCFDI, List<XmlElement> complementoXML,  Complementos complementos, string ubicTemporal, string schemaCFDI, bool advansServidor2, string ini, int iCantComplementos, string CSD64, bool CSDconSecuenciaEscape, bool agregarTFD, CFDI_Configuracion configCFDI, frmProceso fProceso, out TimbreFiscalDigital timbreFiscalDigital, out string timbre, out string advertencias)
        {
            timbreFiscalDigital = null;
            timbre = "";
            // CFDI_CreaSello can return null when the signing string is empty. That case ends here
            // with a warning.
            var resultado = CFDI_CreaSello(comprobante, certificado, xmlNomArchivo, complementos, ubicTemporal, schemaCFDI, ini, iCantComplementos, CSD64, CSDconSecuenciaEscape, configCFDI, fProceso);
            if (resultado == null)
            {
                advertencias = "No ha sido posible crear el sello del comprobante";
                return false;
            }
            comprobante = resultado.comprobante;
            advertencias = resultado.advertencias;
            string xmlString = resultado.xmlString;
            string archivoTemp = resultado.archivoTemp;
            string xmlUbicTemp = resultado.xmlUbicTemp;
            string xmlTemp = resultado.xmlTemp;
            proceso(fProceso, ini, 70, "Creando Timbrado");
            // Se debe hacer el timbrado del comprobante
            if (TimbrarCFDI)
            {
                // The stamp file name is the output name with extension ".CFDI". CFDI_Timbrado
                // writes it with Path.Combine(xmlUbicTemp, name). When the name is rooted, Combine
                // returns it unchanged, which is the path CFDI_CargarTimbreFiscalDigital reads
                // back.
                string timbreNomArchivo = M.ChangeExtension(xmlNomArchivo, "CFDI");
                string advertenciasTimbrado;
                // On failure this call moves the temp XML to "<xmlTemp>_error.xml". File.Move
                // throws if that file already exists.
                bool blnTimbrado = CFDI_Timbrado(comprobante, API_KEY, advansServidor2, xmlString, timbreNomArchivo, xmlUbicTemp, xmlTemp, archivoTemp, out advertenciasTimbrado, out timbre);
                if (advertencias != "")
                    advertencias += " " + advertenciasTimbrado;
                else
                    advertencias = advertenciasTimbrado;
                // Si no se pudo timbrar salir inmediatamente
                if (blnTimbrado == false)
                {
                    return false;
                }
                // Ahora se carga el timbre dentro del CFDI
                DateTime fTimbrado;
                // Passing complementoXML lets the stamp be appended to the caller's list. The list
                // then holds the stamp too after the call.
                var result = CFDI_CargarTimbreFiscalDigital(comprobante, timbre, schemaCFDI, complementos, complementoXML, xmlString, xmlNomArchivo, timbreNomArchivo, xmlUbicTemp, xmlTemp, archivoTemp, ini, agregarTFD, fProceso, out fTimbrado);
                comprobante = result.comprobante;
                timbreFiscalDigital = result.timbreFiscalDigital;
                // advertenciasTimbrado is appended again here. The embedding result's own warnings
                // in result.advertencias are not merged.
                if (advertencias != "")
                    advertencias += " " + advertenciasTimbrado;
                else
                    advertencias = advertenciasTimbrado;
                if (result.timbrado == false)
                {
                    return false;
                }

            }
            
            // The progress form is closed and disposed only here, so the early returns above leave
            // it open.
            proceso(fProceso, ini, 100, "Timbrado creado");
            if (fProceso != null)
                fProceso.Close();
            if (fProceso != null)
                fProceso.Dispose();
            return true;
        }

		/// <summary>
		/// Retention counterpart of CFDI_CreaXML. It seals, writes the .cad file, stamps when
		/// asked, and embeds the stamp through CFDI_CargarTimbreFiscalDigital_Retenciones.
		/// </summary>
		public static bool CFDI_CreaXML_Retenciones(Retenciones retencion, Certificado certificado, string xmlNomArchivo, string API_KEY, bool TimbrarCFDI, List<XmlElement> complementoXML,  Timbrado.ComplementosRetenciones complementos, string ubicTemporal, string schemaCFDI, bool advansServidor2, string ini,  frmProceso fProceso, out TimbreFiscalDigital timbreFiscalDigital, out string timbre, out string advertencias)
        {
            timbreFiscalDigital = null;
            timbre = "";
            proceso(fProceso, ini, 70, "Creando sello de Retenciones");
            var resultado = CFDI_CreaSello_Retenciones(retencion, certificado, xmlNomArchivo, complementos, schemaCFDI, ubicTemporal);
            if (resultado == null)
            {
                advertencias = "No ha sido posible crear el sello de la retención";
                return false;
            }
            proceso(fProceso, ini, 74, "Creando sello de Retenciones (paso 2)");
            retencion = resultado.retenciones;
            advertencias = "";
            string xmlString = resultado.xmlString;
            if (string.IsNullOrEmpty(xmlString))
            {
                advertencias = "No ha sido posible crear el sello de la retención, no datos del xml";
                return false;
            }
            // This folder is only named here, never created. Stamping writes its files into it.
            string xmlUbicTemp = @"C:\DalraVia\CFD\Temp33c";
            if (ubicTemporal != null && ubicTemporal != "")
                xmlUbicTemp = M.Combine(ubicTemporal, "Temp33c");
            else
                ubicTemporal = @"C:\DalraVia\CFD";
            // Retention temp names use the issuer RFC (RfcE) plus a second-resolution timestamp.
            string xmlTemp = retencion.Emisor.RfcE + "_" + DateTime.Now.ToString("yyyyMMddHHmmss");
            string archivoTemp = M.Combine(xmlUbicTemp, xmlTemp + "_1.xml");
            // Writing the .cad file requires xmlNomArchivo to have a writable folder. An exception
            // here is not caught.
            System.IO.File.WriteAllText(M.ChangeExtension(xmlNomArchivo, "cad"), resultado.CadenaOriginal);
            proceso(fProceso, ini, 75, "Creando Timbrado Retenciones");
            // Se debe hacer el timbrado del comprobante
            if (TimbrarCFDI)
            {
                string timbreNomArchivo = M.ChangeExtension(xmlNomArchivo, "CFDI");
                string advertenciasTimbrado;
                bool blnTimbrado = CFDI_Timbrado_Retenciones(retencion, API_KEY, advansServidor2, xmlString, timbreNomArchivo, xmlUbicTemp, xmlTemp,
                                                                archivoTemp, out advertenciasTimbrado, out timbre);
                if (advertencias != "")
                    advertencias += " " + advertenciasTimbrado;
                else
                    advertencias = advertenciasTimbrado;
                // Si no se pudo timbrar salir inmediatamente
                if (blnTimbrado == false)
                {
                    return false;
                }
                // Ahora se carga el timbre dentro del CFDI
                DateTime fTimbrado;
                var result = CFDI_CargarTimbreFiscalDigital_Retenciones(retencion, timbre, schemaCFDI, complementos, complementoXML, xmlString, xmlNomArchivo, timbreNomArchivo, xmlUbicTemp, xmlTemp, archivoTemp, ini, fProceso, out fTimbrado);
                retencion = result.retencion;
                timbreFiscalDigital = result.timbreFiscalDigital;
                if (advertencias != "")
                    advertencias += " " + advertenciasTimbrado;
                else
                    advertencias = advertenciasTimbrado;
                if (result.timbrado == false)
                {
                    return false;
                }

            }
            
            proceso(fProceso, ini, 100, "Timbrado de retenciones creado");
            if (fProceso != null)
                fProceso.Close();
            if (fProceso != null)
                fProceso.Dispose();
            return true;
        }
		/// <summary>
		/// Builds a payroll invoice and starts stamping without waiting. estadoCfdi only reports
		/// whether stamping was requested, never its result. The output name is RFC + "_" + Serie +
		/// Folio, with the folio left-padded with '0' to 3 characters: folio "7" gives "007", and
		/// "1234" stays as is. It is placed in ubicaciónArchivos when one is given.
		/// </summary>
		public static void CFDI_CreaXML_Async(int IdCFDI, Comprobante comprobante, Nomina nomina, Certificado certificado, string ubicaciónArchivos, string API_KEY, bool timbrarCFDI, bool servidor1, CFDI_Configuracion configCFDI, int iCantComplementos, string CSD64, bool CSDconSecuenciaEscape, bool agregarTFD, out string xmlNomArchivo, out EstadoCfdi estadoCfdi)
        {
            string ini = "";
            estadoCfdi = timbrarCFDI ? EstadoCfdi.EnProceso : EstadoCfdi.PreVer;
			xmlNomArchivo = comprobante.Emisor.Rfc + "_";
			if (comprobante.Serie != null && comprobante.Serie != "")
			    xmlNomArchivo += comprobante.Serie;
			xmlNomArchivo += comprobante.Folio.PadLeft(3, '0');
			if (ubicaciónArchivos != null && ubicaciónArchivos != "")
			    xmlNomArchivo = M.Combine(ubicaciónArchivos, xmlNomArchivo);
			List<XmlElement> complementoXML = new List<XmlElement>();
			Complementos complementos = Complementos.nomina12;
            // The CFDI 4.0 pair is kept in NuevoSchema, because CFDI_CreaComplemento overwrites
            // schemaCFDI with the nómina pair. Both are then joined with a space.
            string schemaCFDI = "http://www.sat.gob.mx/cfd/4 http://www.sat.gob.mx/sitio_internet/cfd/4/cfdv40.xsd";
            string NuevoSchema = schemaCFDI;
            // Returns null when the complement has no serializer. The list would then hold a null
            // entry.
            var xElement = CFDI_CreaComplemento(CFDI_Complementos.nomina12, nomina, out schemaCFDI);
            complementoXML.Add(xElement);
            ComprobanteComplemento complnomina = new ComprobanteComplemento();
            complnomina.Any = complementoXML.ToArray();
            comprobante.Complemento = complnomina;
			NuevoSchema += " " + schemaCFDI;
			// Progress and the INI trace are off here (null form, empty ini), so this path reports
			// nothing while running.
			var resultado = CFDI_CreaSello(comprobante, certificado, xmlNomArchivo, complementos, "", NuevoSchema, "", iCantComplementos, CSD64, CSDconSecuenciaEscape, configCFDI, null);
			comprobante = resultado.comprobante;
			string xmlString = resultado.xmlString;
			string archivoTemp = resultado.archivoTemp;
			string xmlUbicTemp = resultado.xmlUbicTemp;
			string xmlTemp = resultado.xmlTemp;
			if (timbrarCFDI)
			{
				string timbreNomArchivo = M.ChangeExtension(xmlNomArchivo, "CFDI");
                CFDI_Timbrado_Async(IdCFDI, comprobante, API_KEY, servidor1, xmlString, timbreNomArchivo, xmlUbicTemp, xmlTemp,
                                                  archivoTemp, NuevoSchema, complementos, complementoXML, xmlNomArchivo, ini, agregarTFD, null);
			}
		}
		/// <summary>
		/// Builds an invoice with an optional nómina complement using a visible progress form.
		/// Unlike CFDI_CreaSello, it uses ubicTemporal itself as the temp folder, not a Temp33c
		/// subfolder. With stamping it returns true as soon as the request is started.
		/// </summary>
		public static bool CreaXML(int IdCFDI, Comprobante comprobante, Certificado certificado, string xmlNomArchivo, string API_KEY, bool TimbrarCFDI, bool agregarTFD, string ubicTemporal, Nomina nomina, CFDI_Configuracion configCFDI, out TimbreFiscalDigital timbreFiscalDigital)
        {
            string ini = null;
            string advertencias = "";
            timbreFiscalDigital = null;
            string schemaCFDI = "http://www.sat.gob.mx/cfd/4 http://www.sat.gob.mx/sitio_internet/cfd/4/cfdv40.xsd";
            string xmlUbicTemp = @"C:\DalraVia\CFD\Temp33c";
            if (ubicTemporal != null && ubicTemporal != "")
                xmlUbicTemp = ubicTemporal;
            // Temp names are issuer RFC + "_" + timestamp to the second. See the RFC rules below.
            string xmlTemp = "_" + DateTime.Now.ToString("yyyyMMddHHmmss");
            string archivoTemp = M.Combine(xmlUbicTemp, xmlTemp + "_1.xml");
            string xmlString = "";
            string CadenaOriginal = null;
            // The form is shown before any work starts. Every path closes it before it returns or
            // throws; the stamping path closes it once the request is started.
            var proceso = new frmProceso();
            proceso.Show();
            proceso.Text = "Generación de Comprobante Fiscal Digital a través de Internet";
            DALTANEX.SELBEVIOv40.proceso(proceso, CadenaOriginal, 0, "Creación de carpeta temporal");
            if (comprobante.Emisor.Rfc == null || comprobante.Emisor.Rfc == "")
                xmlTemp = "XXX" + xmlTemp;
            xmlTemp = comprobante.Emisor.Rfc + xmlTemp;
            List<XmlElement> complementoXML = new List<XmlElement>();
            // No flags set: HasFlag on any nonzero member is false until nómina is added below.
            Complementos complementos = 0;
            DALTANEX.SELBEVIOv40.proceso(proceso, CadenaOriginal, 5, "Creación de carpeta temporal");
            // Creo la carpeta temporal donde se creará el XML
            try
            {
                DirectoryInfo dir = new DirectoryInfo(xmlUbicTemp);
                if (!Directory.Exists(xmlUbicTemp))
                    dir.Create();
                if ((dir.Attributes & FileAttributes.Hidden) != FileAttributes.Hidden)
                    dir.Attributes |= FileAttributes.Hidden;
            }
            catch (Exception ex2)
            {
                advertencias = (advertencias == "" ? advertencias + "\n" : "") + "Creación del archivo temporal en: " + xmlUbicTemp + ", error: " + ex2.Message;
            }
			DALTANEX.SELBEVIOv40.proceso(proceso, CadenaOriginal, 10, "Carga de complementos preregistrados");
			try
			{
				// Existing complement elements are copied first so that the nómina element can be
				// appended after them. The whole list then replaces Comprobante.Complemento.
				if (comprobante.Complemento != null)
				    complementoXML = comprobante.Complemento.Any.ToList();
			}
			catch (Exception ex2)
			{
				string showmessage = "Error al copiar los complementos del CFDI" + "\n" + "Error: "  + ex2.Message;
			    // Complemento is dereferenced in the message. If the failure came from a null Any,
			    // this line throws a NullReferenceException of its own.
			    advertencias = showmessage + "\n" + comprobante.Complemento.ToString();
			    archivoTemp = M.Combine(xmlUbicTemp, xmlTemp + "_error.txt");
			    System.IO.File.WriteAllText(archivoTemp, advertencias);
			    proceso.Close();
			    proceso.Dispose();
			    throw new NullReferenceException(showmessage);
			}
			DALTANEX.SELBEVIOv40.proceso(proceso, CadenaOriginal, 15, "Carga de complementos");
			// Proceso de los complementos antes de hacer la serialización
			if (nomina != null)
			{
				// Serializo el complemento nomina por separado por un problema con el atributo xmlns:xsi
				try
				{
					complementos |= Complementos.nomina12;
					string strCfdiAddendaSchemaLocation = "http://www.sat.gob.mx/nomina12 http://www.sat.gob.mx/sitio_internet/cfd/nomina/nomina12.xsd";
					schemaCFDI += " " + strCfdiAddendaSchemaLocation;
					XmlDocument xmlDoc = new XmlDocument();
					MemoryStream ms = new MemoryStream();
					XmlSerializer serializer = new XmlSerializer(typeof(Nomina));
					XmlSerializerNamespaces ns = new XmlSerializerNamespaces();
					ns.Add("nomina12", "http://www.sat.gob.mx/nomina12");
					string outputString = "";
					using (var sw = new StringWriterEncoding(Encoding.UTF8)) // Use UTF8 encoding
					{
						using (XmlWriter writer = XmlWriter.Create(sw))
						{
							serializer.Serialize(writer, nomina, ns); // Serialize
							outputString = sw.ToString();
						}
					}
					// Strips the fragment's own xsi declarations before it is appended, so that
					// after nesting only the root carries them.
					xmlDoc.LoadXml(subQuitarNameSpacesEnComplementos(outputString, strCfdiAddendaSchemaLocation, " xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\""));
					var tempocfdine = xmlDoc.ImportNode(xmlDoc.DocumentElement, true) as XmlElement;
					complementoXML.Add(tempocfdine);
					ComprobanteComplemento complnomina = new ComprobanteComplemento();
					complnomina.Any = complementoXML.ToArray();
					comprobante.Complemento = complnomina;
				}
				catch (Exception ex2)
				{
					string showmessage = "Error al crear el complemento de Nómina 1.2 del CFDI" + "\n" + "Error: " + ex2.Message;
				    advertencias = showmessage + "\n" + nomina.ToString();
				    archivoTemp = M.Combine(xmlUbicTemp, xmlTemp + "_error.txt");
				    System.IO.File.WriteAllText(archivoTemp, advertencias);
				    proceso.Close();
				    proceso.Dispose();
				    throw new NullReferenceException(showmessage);
				}
			}
			DALTANEX.SELBEVIOv40.proceso(proceso, CadenaOriginal, 40, "Ensamblando complementos");
			// Realizar la serialización del XML
			try
			{
				archivoTemp = M.Combine(xmlUbicTemp, xmlTemp + "_1.xml");
				DALTANEX.SELBEVIOv40.proceso(proceso, CadenaOriginal, 41, "Ensamblando complementos - Eliminado archivos");
				// The first serialization file is deleted before being written, so an older file
				// with the same second-resolution name is not reused.
				subEliminarArchio(archivoTemp);
				int iComplementosInc;
				List<string> strComplementos;
				SerializarXML(comprobante, archivoTemp, complementos, schemaCFDI, ini, proceso, 42, "Ensamblando complementos (1)", false, out xmlString, out iComplementosInc, out strComplementos);
			}
			catch (Exception ex2)
			{
				string showmessage = "Error al ensamblar el CFDI con los complementos seleccionados";
				showmessage += "\n" + "Error: " + ex2.Message;
				if (ex2.InnerException != null)
				    showmessage += ", " + ex2.InnerException.Message;
				advertencias = showmessage + "\n" + complementos.ToString();
				archivoTemp = M.Combine(xmlUbicTemp, xmlTemp + "_error.txt");
				System.IO.File.WriteAllText(archivoTemp, advertencias);
				proceso.Close();
				proceso.Dispose();
				throw new NullReferenceException(showmessage);
			}
			// Crear la cadena original
			DALTANEX.SELBEVIOv40.proceso(proceso, CadenaOriginal, 49, "Creando Cadena Original. Datos del ensamblado");
			// CFDI_CreaCadenaOriginal throws when no XSLT can be loaded. An empty string comes
			// back only when the transform itself produced nothing.
			string resultado = CFDI_CreaCadenaOriginal(archivoTemp, xmlTemp, xmlUbicTemp, ubicTemporal, xmlNomArchivo, ini, configCFDI, proceso, out advertencias);
			// Verificar si se obtuvo la cadena original, sino terminar aquí
			if (resultado == "")
			{
				proceso.Close();
				proceso.Dispose();
				return false;
			}
            // Creación del sello digital
            DALTANEX.SELBEVIOv40.proceso(proceso, CadenaOriginal, 60, "Creando Sello Digital");
            var selloDigital = new SelloDigital();
			try
			{
			    // The .cer and .key files are looked up as Ubic combined with each name. Both must
			    // exist before signing starts.
			    if (File.Exists(M.Combine(certificado.Ubic, certificado.Cer)) == false)
			        throw new NullReferenceException("No se puede localizar el archivo del Certificado Digital (CSD)");
			    if (File.Exists(M.Combine(certificado.Ubic, certificado.Key)) == false)
			        throw new NullReferenceException("No se puede localizar el archivo de la llave privada del Certificado Digital");				
				DALTANEX.SELBEVIOv40.proceso(proceso, CadenaOriginal, 62, "Creando Sello Digital");
				comprobante.Sello = selloDigital.Sellar(resultado, M.Combine(certificado.Ubic, certificado.Key), certificado.Contraseña);
				DALTANEX.SELBEVIOv40.proceso(proceso, CadenaOriginal, 64, "Creando Sello Digital - Carga de Certificado");
				// Here the certificate is always read without escape sequences, and no "b64"
				// trimming is applied, unlike CFDI_CreaSello.
				comprobante.Certificado = selloDigital.Certificado(M.Combine(certificado.Ubic, certificado.Cer), false);
				// Proceso de serializar el CFDI nuevamente
				string temp = archivoTemp;
				// The second file holds the sealed document. It is the one sent for stamping and
				// later replaced by the "_3" file.
				archivoTemp = M.Combine(xmlUbicTemp, xmlTemp + "_2.xml");
				DALTANEX.SELBEVIOv40.proceso(proceso, CadenaOriginal, 68, "Creando Sello Digital - Cargando Certificado");
				int iComplementosInc;
				List<string> strComplementos;
				SerializarXML(comprobante, archivoTemp, complementos, schemaCFDI, ini, proceso, 68, "Creando Sello Digital - Cargando Certificado", false, out xmlString, out iComplementosInc, out strComplementos);
				subEliminarArchio(temp);
				DALTANEX.SELBEVIOv40.proceso(proceso, CadenaOriginal, 69, "Verificando Protocolos de Seguridad");
				string advertenciasSSL3;
				GarleTia.timbrado.verificarProtocoloSeguridadSSL3(true, true, ini, out advertenciasSSL3);
			}
			catch (Exception ex2)
			{
				string showmessage = "Error al crear el Sello Digital del CFDI";
				showmessage += " " + "\n" + "Error: " + ex2.Message;
                // This text check matches the message thrown by the protocol verification and adds
                // a hint about the framework install.
                if (ex2.Message.Contains("El protocolo de seguridad solicitado no es compatible"))
                    showmessage += " " + "\n" + "Verifique la instalación del complemento .NET Framework 4.6.2";
                if (comprobante.Certificado != null)
					advertencias = showmessage + "\n" + comprobante.Certificado.ToString();
				if (comprobante.Sello != null)
					advertencias = showmessage + "\n" + comprobante.Sello.ToString();
				archivoTemp = M.Combine(xmlUbicTemp, xmlTemp + "_error.txt");
				System.IO.File.WriteAllText(archivoTemp, advertencias);
				proceso.Close();
				proceso.Dispose();
				throw new NullReferenceException(showmessage);
			}
			// Se debe hacer el timbrado del comprobante
			DALTANEX.SELBEVIOv40.proceso(proceso, CadenaOriginal, 70, "Creando Timbrado");
			if (TimbrarCFDI)
			{
				string advertenciasTmbr = "";
				string timbreNomArchivo = M.ChangeExtension(xmlNomArchivo, "CFDI");
				try
				{
                    // Stamping runs asynchronously and this method returns true right away.
                    // Exceptions raised later inside the callback do not reach this try block.
                    CFDI_Timbrado_Async(IdCFDI, comprobante, API_KEY, true, xmlString, timbreNomArchivo, xmlUbicTemp, xmlTemp,
                                                      archivoTemp, schemaCFDI, complementos, complementoXML, xmlNomArchivo, ini, agregarTFD, null);
                    proceso.Close();
                    proceso.Dispose();
                    return true;                    
				}
				catch (Exception ex2)
				{
					string showmessage = "Error al generar el Timbrado del CFDI";
					showmessage += "\n" + "Error: " + ex2.Message;
					advertencias = showmessage + "\n" + advertenciasTmbr;
					archivoTemp = M.Combine(xmlUbicTemp, xmlTemp + "_error.txt");
					System.IO.File.WriteAllText(archivoTemp, advertencias);
					proceso.Close();
					proceso.Dispose();
					throw new NullReferenceException(showmessage);
				}
			}
            else
			{
			    //Archivo XML correcto
                DALTANEX.SELBEVIOv40.proceso(proceso, CadenaOriginal, 95, "Creando Timbrado");
                // Without stamping, the sealed document becomes the final file with duplicate
                // namespace declarations removed. The temp file is deleted afterwards.
                subQuitarNameSpacesDuplicados(archivoTemp, xmlNomArchivo);
                subEliminarArchio(archivoTemp);
                DALTANEX.SELBEVIOv40.proceso(proceso, CadenaOriginal, 100, "Creando Timbrado");
                proceso.Close();
                proceso.Dispose();
                return true;
			}
        }

		/// <summary>
		/// Serializes and seals a retention document. It throws on serialization or signing errors
		/// and returns null only when the signing string is empty. The error files go to
		/// xmlUbicTemp, which must already exist.
		/// </summary>
		public static IResultadoSellado_Retenciones CFDI_CreaSello_Retenciones(Retenciones retenciones, Certificado certificado, string xmlNomArchivo, Timbrado.ComplementosRetenciones complementos, string schemaCFDI, string xmlUbicTemp)
        {
            string xmlString;
            try
            {
                xmlString = SerializarXML_Retenciones(retenciones, complementos, schemaCFDI, false, 42, "Ensamblando complementos");
            }
            catch (Exception ex2)
            {
                string showmessage = "Error al ensamblar el CFDI con los complementos seleccionados";
                showmessage += "\n" + "Error: " + ex2.Message;
                if (ex2.InnerException != null)
                    showmessage += ", " + ex2.InnerException.Message;
                showmessage += "\n" + complementos.ToString();
                // The error file name drops the last 4 characters of xmlNomArchivo, meant to be an
                // extension like ".xml", and adds a timestamp. A name shorter than 4 characters
                // makes Substring throw here.
                System.IO.File.WriteAllText(M.Combine(xmlUbicTemp, xmlNomArchivo.Substring(0, xmlNomArchivo.Length - 4) + DateTime.Now.ToString("yyyyMMddHHmmss") + "_error.txt"), showmessage);
                throw new Exception(showmessage);
            }
            // Crear la cadena original
            string cadenaOriginal = Transform_Retenciones(xmlString);
            // An empty signing string ends the sealing with null. CFDI_CreaXML_Retenciones turns
            // that into a warning and false.
            if (string.IsNullOrEmpty(cadenaOriginal))
                return null;
            // Creación del sello digital
            var selloDigital = new SelloDigital();
            try
            {
                if (File.Exists(M.Combine(certificado.Ubic, certificado.Cer)) == false)
                    throw new Exception("No se puede localizar el archivo del Certificado Digital (CSD)");
                if (File.Exists(M.Combine(certificado.Ubic, certificado.Key)) == false)
                    throw new Exception("No se puede localizar el archivo de la llave privada del Certificado Digital");
                retenciones.Sello = selloDigital.Sellar(cadenaOriginal, M.Combine(certificado.Ubic, certificado.Key), certificado.Contraseña);
                retenciones.Certificado = selloDigital.Certificado(M.Combine(certificado.Ubic, certificado.Cer), false);
                // Proceso de serializar el CFDI nuevamente
                xmlString = SerializarXML_Retenciones(retenciones, complementos, schemaCFDI, false, 68, "Creando Sello Digital - Cargando Certificado");
                // Verificar el proceso SSL3
                string advertenciasSSL3;
                // Called with an empty INI name, so its progress is not traced.
                GarleTia.timbrado.verificarProtocoloSeguridadSSL3(true, true, "", out advertenciasSSL3);
            }
            catch (Exception ex2)
            {
                string showmessage = "Error al crear el Sello Digital del CFDI. Cadena original: " + cadenaOriginal;
                showmessage += "\n" + "Error: " + ex2.Message;
                showmessage += "\n" + xmlString;
                if (retenciones.Certificado != null)
                    showmessage += "\n" + retenciones.Certificado.ToString();
                if (retenciones.Sello != null)
                    showmessage += "\n" + retenciones.Sello.ToString();
                System.IO.File.WriteAllText(M.Combine(xmlUbicTemp, xmlNomArchivo.Substring(0, xmlNomArchivo.Length - 4) + DateTime.Now.ToString("yyyyMMddHHmmss") + "_error.txt"), showmessage);
                throw new NullReferenceException(showmessage);
            }
            return new IResultadoSellado_Retenciones() { retenciones = retenciones, xmlString = xmlString, CadenaOriginal = cadenaOriginal };
        }
        /// <summary>
        /// Builds the retention XML only as a string. Nothing is written to disk here, unlike
        /// SerializarXML.
        /// </summary>
        private static string SerializarXML_Retenciones(Retenciones comprobante, Timbrado.ComplementosRetenciones complementos, string nuevoSchema, bool agregarTFD, int avance, string procesoAct)
        {
            string strCfdiAddendaSchemaLocation = "";
            string strCfdiImplementacion = "";
            string prefixApp = "";
            Dictionary<string, string> references;
            XmlSerializer xmlSerializer;
            // Ensamblado de complementos.
            references = new Dictionary<string, string>() { { "retenciones", "http://www.sat.gob.mx/esquemas/retencionpago/2" } };
            XmlSerializerNamespaces ns = new XmlSerializerNamespaces();
            ns.Add("retenciones", "http://www.sat.gob.mx/esquemas/retencionpago/2");
            // Only Dividendos and Pagosaextranjeros are supported as retention complements here.
            // Each one adds its prefix and namespace.
            if (complementos.HasFlag(Timbrado.ComplementosRetenciones.Dividendos))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.Dividendos, out strCfdiAddendaSchemaLocation, out strCfdiImplementacion,
                                                out prefixApp, out xmlSerializer);
                ns.Add(prefixApp, strCfdiImplementacion);
                references.Add(prefixApp, strCfdiImplementacion);
            }
            if (complementos.HasFlag(Timbrado.ComplementosRetenciones.Pagosaextranjeros))
            {
                subCFDI_Complemento_Esquema(CFDI_Complementos.Pagosaextranjeros, out strCfdiAddendaSchemaLocation, out strCfdiImplementacion,
                                                out prefixApp, out xmlSerializer);
                ns.Add(prefixApp, strCfdiImplementacion);
                references.Add(prefixApp, strCfdiImplementacion);
            }
            
            if (agregarTFD)
            {
                // Retention documents use the TimbreFiscalDigitalv11 namespace for the stamp
                // prefix, not the one used by SerializarXML for invoices.
                ns.Add("tfd", "http://www.sat.gob.mx/TimbreFiscalDigitalv11");
                references.Add("tfd", "http://www.sat.gob.mx/TimbreFiscalDigitalv11");
            }
            ns.Add("xsi", "http://www.w3.org/2001/XMLSchema-instance");
            // Registered as a namespace only so the serializer writes it on the root element. It
            // is renamed to xsi:schemaLocation below.
            ns.Add("schemaLocation", nuevoSchema);

            System.Xml.Serialization.XmlSerializer serializer = new System.Xml.Serialization.XmlSerializer(typeof(Retenciones));
            string outputString = "";
            using (var sw = new StringWriterEncoding(Encoding.UTF8)) // Use UTF8 encoding
            {
                using (XmlWriter writer = XmlWriter.Create(sw))
                {
                    serializer.Serialize(writer, comprobante, ns); // Serialize
                    outputString = sw.ToString();
                }
            }
            string xmlString = outputString;
            foreach (var refe in references)
            {
                string ns2 = "xmlns:" + refe.Key + "=\"" + refe.Value + "\" ";
                int found = -1;
                Regex.Replace(xmlString, ns2, x =>
                {
                    found++;
                    if (found > 1)
                        return "";
                    return x.Value;
                });
            }
            // Same rename as in SerializarXML. The pseudo-namespace "schemaLocation" added at 451
            // becomes xsi:schemaLocation.
            xmlString = xmlString.Replace("xmlns:schemaLocation", "xsi:schemaLocation");
            return xmlString;
        }
        
		public static Comprobante CFDIv40_Importar()
        {
            return null;
		}
        public static int ComplementoToInt(Complementos complemento)
        {
            return (int)(Complementos.ninguno | Complementos.pagos20);
        }
		/// <summary>
        /// Creación de los complementos dependiendo. Los necesarios para el timbrado y los que pueden llegar de forma opcional
        /// </summary>
        /// <param name="iComplemento">Identificador del complemento, todos los disponibles</param>
        /// <returns></returns>
        public static XmlElement CFDI_CreaComplemento(CFDI_Complementos iComplemento, object claseComplemento, out string schemaActual)
        {
            // The helper returns true both for unknown complements and for complements with an
            // empty namespace. In those cases nothing is serialized and null is returned, so
            // callers must handle a null element.
            if (subCFDI_Complemento_Esquema(iComplemento, out schemaActual, out string sNamespace, out string prefijo, out XmlSerializer xmlSerializer))
                return null;
            XmlDocument xmlDoc = new XmlDocument();
            MemoryStream ms = new MemoryStream();
            XmlSerializerNamespaces ns = new XmlSerializerNamespaces();
            ns.Add(prefijo, sNamespace);
            string outputString = "";
            using (var sw = new StringWriterEncoding(Encoding.UTF8)) // Use UTF8 encoding
            {
                using (XmlWriter writer = XmlWriter.Create(sw))
                {
                    xmlSerializer.Serialize(writer, claseComplemento, ns); // Serialize
                    outputString = sw.ToString();
                }
            }
            xmlDoc.LoadXml(subQuitarNameSpacesEnComplementos(outputString, schemaActual, " xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\""));
            return xmlDoc.ImportNode(xmlDoc.DocumentElement, true) as XmlElement;
        }
        /// <summary>
        /// Datos de cada complemento
        /// </summary>
        /// <param name="iComplemento">Complemento</param>
        /// <param name="schemaActual">Schema del complemento</param>
        /// <param name="sNamespace">NameSpace del XML</param>
        /// <param name="prefijo">Prefijo que va asociado al NameSpace del XML</param>
        /// <param name="xmlSerializer">XmlSerializer que utilizará para la serialización</param>
        /// <returns>En caso de error regresa True</returns>
        private static bool subCFDI_Complemento_Esquema(CFDI_Complementos iComplemento, out string schemaActual, out string sNamespace, out string prefijo, out XmlSerializer xmlSerializer)
        {
            // Each case yields the namespace, the "namespace xsd" pair used in schemaLocation, the
            // serializer type and the prefix. Cases with an empty namespace have no serializer.
            switch (iComplemento)
            {
                case CFDI_Complementos.utilerias:
                    sNamespace = "";
                    schemaActual = sNamespace + " " + "";
                    xmlSerializer = null;
                    prefijo = "";
                    break;
                case CFDI_Complementos.ecc11:
                    sNamespace = "";
                    schemaActual = sNamespace + " " + "";
                    xmlSerializer = null;
                    prefijo = "";
                    break;
                case CFDI_Complementos.donat11:
                    sNamespace = "http://www.sat.gob.mx/donat";
                    schemaActual = sNamespace + " " + "http://www.sat.gob.mx/sitio_internet/cfd/donat/donat11.xsd";
                    xmlSerializer = new XmlSerializer(typeof(Donatarias));
                    prefijo = "donat";
                    break;
                case CFDI_Complementos.divisas:
                    sNamespace = "";
                    schemaActual = sNamespace + " " + "";
                    xmlSerializer = null;
                    prefijo = "";
                    break;
                case CFDI_Complementos.implocal:
                    sNamespace = "http://www.sat.gob.mx/implocal";
                    schemaActual = sNamespace + " " + "http://www.sat.gob.mx/sitio_internet/cfd/implocal/implocal.xsd";
                    xmlSerializer = new XmlSerializer(typeof(ImpuestosLocales));
                    prefijo = "implocal";
                    break;
                case CFDI_Complementos.leyendasFisc:
                    sNamespace = "http://www.sat.gob.mx/leyendasFiscales";
                    schemaActual = sNamespace + " " + "http://www.sat.gob.mx/sitio_internet/cfd/leyendasFiscales/leyendasFisc.xsd";
                    xmlSerializer = new XmlSerializer(typeof(LeyendasFiscales));
                    prefijo = "leyendasFisc";
                    break;
                case CFDI_Complementos.pfic:
                    sNamespace = "";
                    schemaActual = sNamespace + " " + "";
                    xmlSerializer = null;
                    prefijo = "";
                    break;
                case CFDI_Complementos.TuristaPasajeroExtranjero:
                    sNamespace = "";
                    schemaActual = sNamespace + " " + "";
                    xmlSerializer = null;
                    prefijo = "";
                    break;
                case CFDI_Complementos.nomina12:
                    sNamespace = "http://www.sat.gob.mx/nomina12";
                    schemaActual = sNamespace + " " + "http://www.sat.gob.mx/sitio_internet/cfd/nomina/nomina12.xsd";
                    xmlSerializer = new XmlSerializer(typeof(Nomina));
                    prefijo = "nomina12";
                    break;
                case CFDI_Complementos.cfdiregistrofiscal:
                    sNamespace = "";
                    schemaActual = sNamespace + " " + "";
                    xmlSerializer = null;
                    prefijo = "";
                    break;
                case CFDI_Complementos.pagoenespecie:
                    sNamespace = "";
                    schemaActual = sNamespace + " " + "";
                    xmlSerializer = null;
                    prefijo = "";
                    break;
                case CFDI_Complementos.aerolineas:
                    sNamespace = "";
                    schemaActual = sNamespace + " " + "";
                    xmlSerializer = null;
                    prefijo = "";
                    break;
                case CFDI_Complementos.valesdedespensa:
                    sNamespace = "";
                    schemaActual = sNamespace + " " + "";
                    xmlSerializer = null;
                    prefijo = "";
                    break;
                case CFDI_Complementos.consumodecombustibles:
                    sNamespace = "";
                    schemaActual = sNamespace + " " + "";
                    xmlSerializer = null;
                    prefijo = "";
                    break;
                case CFDI_Complementos.notariospublicos:
                    sNamespace = "http://www.sat.gob.mx/notariospublicos";
                    schemaActual = sNamespace + " " + "http://www.sat.gob.mx/sitio_internet/cfd/notariospublicos/notariospublicos.xsd";
                    xmlSerializer = new XmlSerializer(typeof(NotariosPublicos));
                    prefijo = "notariospublicos";
                    break;
                case CFDI_Complementos.vehiculousado:
                    sNamespace = "http://www.sat.gob.mx/vehiculousado";
                    schemaActual = sNamespace + " " + "http://www.sat.gob.mx/sitio_internet/cfd/vehiculousado/vehiculousado.xsd";
                    xmlSerializer = new XmlSerializer(typeof(VehiculoUsado));
                    prefijo = "vehiculousado";
                    break;
                case CFDI_Complementos.servicioparcialconstruccion:
                    sNamespace = "http://www.sat.gob.mx/servicioparcialconstruccion";
                    schemaActual = sNamespace + " " + "http://www.sat.gob.mx/sitio_internet/cfd/servicioparcialconstruccion/servicioparcialconstruccion.xsd";
                    xmlSerializer = new XmlSerializer(typeof(parcialesconstruccion));
                    prefijo = "servicioparcial";
                    break;
                case CFDI_Complementos.renovacionysustitucionvehiculos:
                    sNamespace = "";
                    schemaActual = sNamespace + " " + "";
                    xmlSerializer = null;
                    prefijo = "";
                    break;
                case CFDI_Complementos.certificadodedestruccion:
                    sNamespace = "";
                    schemaActual = sNamespace + " " + "";
                    xmlSerializer = null;
                    prefijo = "";
                    break;
                case CFDI_Complementos.obrasarteantiguedades:
                    sNamespace = "";
                    schemaActual = sNamespace + " " + "";
                    xmlSerializer = null;
                    prefijo = "";
                    break;
                case CFDI_Complementos.ComercioExterior11:
                    sNamespace = "http://www.sat.gob.mx/ComercioExterior11";
                    schemaActual = sNamespace + " " + "http://www.sat.gob.mx/sitio_internet/cfd/ComercioExterior11/ComercioExterior11.xsd";
                    xmlSerializer = new XmlSerializer(typeof(ComercioExterior));
                    prefijo = "cce11";
                    break;
                case CFDI_Complementos.ine11:
                    sNamespace = "http://www.sat.gob.mx/ine";
                    schemaActual = sNamespace + " " + "http://www.sat.gob.mx/sitio_internet/cfd/ine/ine11.xsd";
                    xmlSerializer = new XmlSerializer(typeof(INE));
                    prefijo = "ine";
                    break;
                case CFDI_Complementos.iedu:
                    sNamespace = "http://www.sat.gob.mx/iedu";
                    schemaActual = sNamespace + " " + "http://www.sat.gob.mx/sitio_internet/cfd/iedu/iedu.xsd";
                    xmlSerializer = new XmlSerializer(typeof(instEducativas));
                    prefijo = "iedu";
                    break;
                case CFDI_Complementos.ventavehiculos11:
                    sNamespace = "";
                    schemaActual = sNamespace + " " + "";
                    xmlSerializer = null;
                    prefijo = "";
                    break;
                case CFDI_Complementos.terceros11:
                    sNamespace = "http://www.sat.gob.mx/terceros";
                    schemaActual = sNamespace + " " + "http://www.sat.gob.mx/sitio_internet/cfd/terceros/terceros11.xsd";
                    xmlSerializer = new XmlSerializer(typeof(PorCuentadeTerceros));
                    prefijo = "terceros";
                    break;
                case CFDI_Complementos.Pagos10:
                    sNamespace = "http://www.sat.gob.mx/Pagos";
                    schemaActual = sNamespace + " " + "http://www.sat.gob.mx/sitio_internet/cfd/Pagos/Pagos10.xsd";
                    xmlSerializer = new XmlSerializer(typeof(Pagos));
                    prefijo = "pago10";
                    break;
                case CFDI_Complementos.detallista:
                    sNamespace = "";
                    schemaActual = sNamespace + " " + "";
                    xmlSerializer = null;
                    prefijo = "";
                    break;
                case CFDI_Complementos.ecc12:
                    sNamespace = "";
                    schemaActual = sNamespace + " " + "";
                    xmlSerializer = null;
                    prefijo = "";
                    break;
                case CFDI_Complementos.consumodeCombustibles11:
                    sNamespace = "";
                    schemaActual = sNamespace + " " + "";
                    xmlSerializer = null;
                    prefijo = "";
                    break;
                case CFDI_Complementos.GastosHidrocarburos10:
                    sNamespace = "";
                    schemaActual = sNamespace + " " + "";
                    xmlSerializer = null;
                    prefijo = "";
                    break;
                case CFDI_Complementos.IngresosHidrocarburos:
                    sNamespace = "";
                    schemaActual = sNamespace + " " + "";
                    xmlSerializer = null;
                    prefijo = "";
                    break;
                case CFDI_Complementos.InformacionAduanera:
                    sNamespace = "";
                    schemaActual = sNamespace + " " + "";
                    xmlSerializer = null;
                    prefijo = "";
                    break;
                case CFDI_Complementos.Dividendos:
                    sNamespace = "http://www.sat.gob.mx/esquemas/retencionpago/1/dividendos";
                    schemaActual = sNamespace + " " + "http://www.sat.gob.mx/esquemas/retencionpago/1/dividendos/dividendos.xsd";
                    xmlSerializer = new XmlSerializer(typeof(Dividendos));
                    prefijo = "dividendos";
                    break;
                case CFDI_Complementos.Pagosaextranjeros:
                    sNamespace = "http://www.sat.gob.mx/esquemas/retencionpago/1/pagosaextranjeros";
                    schemaActual = sNamespace + " " + "http://www.sat.gob.mx/esquemas/retencionpago/1/pagosaextranjeros/pagosaextranjeros.xsd";
                    xmlSerializer = new XmlSerializer(typeof(Pagosaextranjeros));
                    prefijo = "pagosaextranjeros";
                    break;
                case CFDI_Complementos.CartaPorte20:
                    sNamespace = "http://www.sat.gob.mx/CartaPorte20";
                    schemaActual = sNamespace + " " + "http://www.sat.gob.mx/sitio_internet/cfd/CartaPorte/CartaPorte20.xsd";
                    xmlSerializer = new XmlSerializer(typeof(CartaPorte20.CartaPorte));
                    prefijo = "cartaporte20";
                    break;
				case CFDI_Complementos.Pagos20:
					sNamespace = "http://www.sat.gob.mx/Pagos20";
					schemaActual = sNamespace + " " + "http://www.sat.gob.mx/sitio_internet/cfd/Pagos/Pagos20.xsd";
					xmlSerializer = new XmlSerializer(typeof(Pagos));
					prefijo = "pago20";
					break;
				case CFDI_Complementos.ComercioExterior20:
					sNamespace = "http://www.sat.gob.mx/ComercioExterior20";
					schemaActual = sNamespace + " " + "http://www.sat.gob.mx/sitio_internet/cfd/ComercioExterior20/ComercioExterior20.xsd";
					xmlSerializer = new XmlSerializer(typeof(ComercioExterior20.ComercioExterior));
					prefijo = "cce20";
					break;
				case CFDI_Complementos.CartaPorte30:
					sNamespace = "http://www.sat.gob.mx/CartaPorte30";
					schemaActual = sNamespace + " " + "http://www.sat.gob.mx/sitio_internet/cfd/CartaPorte/CartaPorte30.xsd";
					xmlSerializer = new XmlSerializer(typeof(CartaPorte30.CartaPorte));
					prefijo = "cartaporte30";
					break;
				case CFDI_Complementos.CartaPorte31:
					sNamespace = "http://www.sat.gob.mx/CartaPorte31";
					schemaActual = sNamespace + " " + "http://www.sat.gob.mx/sitio_internet/cfd/CartaPorte/CartaPorte31.xsd";
					xmlSerializer = new XmlSerializer(typeof(CartaPorte31.CartaPorte));
					prefijo = "cartaporte31";
					break;
				default:
                    sNamespace = "";
                    schemaActual = "";
                    xmlSerializer = null;
                    prefijo = "";
                    return true;
            }
            // True means "no usable data". It covers every case above whose namespace is left
            // empty, and it also makes callers that ignore the return value get empty prefixes.
            return (sNamespace == "");
        }
        /// <summary>
        /// Serializes the invoice with one prefix per complement flag and writes the text to
        /// nombreAchivoXML, creating its folder if needed. iComplementosInc and complementosTtx
        /// report which complements were declared, and callers compare that count against what they
        /// expected.
        /// </summary>
        private static void SerializarXML(Comprobante comprobante, string nombreAchivoXML, Complementos complementos, string nuevoSchema, string ini, frmProceso fProceso, int avance, string procesoAct, bool agregarTFD, out string xmlString, out int iComplementosInc, out List<string> complementosTtx)
        {
            string strCfdiAddendaSchemaLocation = "";
            string strCfdiImplementacion = "";
            string prefixApp = "";
            Dictionary<string, string> references;
            XmlSerializer xmlSerializer;
			iComplementosInc = 0;
			complementosTtx = new List<string>();
			// Cargar los namespaces
			references = new Dictionary<string, string>() { { "retenciones", "http://www.sat.gob.mx/esquemas/retencionpago/2" } };
			proceso(fProceso, ini, avance, procesoAct + " - Inicio de Serialización");
			XmlSerializerNamespaces ns = new XmlSerializerNamespaces();
			ns.Add("cfdi", "http://www.sat.gob.mx/cfd/4");
			proceso(fProceso, ini, avance, procesoAct + " - Carga de Complementos");
			// Ensamblado de complementos.
			if (complementos.HasFlag(Complementos.nomina12))
			{
				subCFDI_Complemento_Esquema(CFDI_Complementos.nomina12, out strCfdiAddendaSchemaLocation, out strCfdiImplementacion,
				                                out prefixApp, out xmlSerializer);
				ns.Add(prefixApp, strCfdiImplementacion);
				references.Add(prefixApp, strCfdiImplementacion);
				complementosTtx.Add("Nómina");
				iComplementosInc++;
			}
			if (complementos.HasFlag(Complementos.terceros11))
			{
				subCFDI_Complemento_Esquema(CFDI_Complementos.terceros11, out strCfdiAddendaSchemaLocation, out strCfdiImplementacion,
				                                out prefixApp, out xmlSerializer);
				ns.Add(prefixApp, strCfdiImplementacion);
				references.Add(prefixApp, strCfdiImplementacion);
				complementosTtx.Add("Terceros");
				iComplementosInc++;
			}
			// Unlike the other complements, iedu adds its namespace but is neither listed nor
			// counted in iComplementosInc. The count check in CFDI_CreaSello does not include it.
			if (complementos.HasFlag(Complementos.iedu))
			{
				subCFDI_Complemento_Esquema(CFDI_Complementos.iedu, out strCfdiAddendaSchemaLocation, out strCfdiImplementacion,
				                                out prefixApp, out xmlSerializer);
				ns.Add(prefixApp, strCfdiImplementacion);
				references.Add(prefixApp, strCfdiImplementacion);
			}
			if (complementos.HasFlag(Complementos.vehiculousado))
			{
				subCFDI_Complemento_Esquema(CFDI_Complementos.vehiculousado, out strCfdiAddendaSchemaLocation, out strCfdiImplementacion,
				                                out prefixApp, out xmlSerializer);
				ns.Add(prefixApp, strCfdiImplementacion);
				references.Add(prefixApp, strCfdiImplementacion);
				complementosTtx.Add("Vehículos usados");
				iComplementosInc++;
			}
			// Impuestos locales is declared only if the flag is set and the document already holds
			// an element literally named "implocal:ImpuestosLocales". Without that element no
			// namespace is added and it does not count.
			if (complementos.HasFlag(Complementos.implocal)
			    && comprobante.Complemento != null
			    && comprobante.Complemento.Any.FirstOrDefault(x => x.Name == "implocal:ImpuestosLocales") != null)
			{
				subCFDI_Complemento_Esquema(CFDI_Complementos.implocal, out strCfdiAddendaSchemaLocation, out strCfdiImplementacion,
				                                out prefixApp, out xmlSerializer);
				ns.Add(prefixApp, strCfdiImplementacion);
				references.Add(prefixApp, strCfdiImplementacion);
				complementosTtx.Add("Impuestos locales");
				iComplementosInc++;
			}
			if (complementos.HasFlag(Complementos.notariospublicos))
			{
				subCFDI_Complemento_Esquema(CFDI_Complementos.notariospublicos, out strCfdiAddendaSchemaLocation, out strCfdiImplementacion,
				                                out prefixApp, out xmlSerializer);
				ns.Add(prefixApp, strCfdiImplementacion);
				references.Add(prefixApp, strCfdiImplementacion);
				complementosTtx.Add("Notarios Públicos");
				iComplementosInc++;
			}
			if (complementos.HasFlag(Complementos.ine11))
			{
				subCFDI_Complemento_Esquema(CFDI_Complementos.ine11, out strCfdiAddendaSchemaLocation, out strCfdiImplementacion,
				                                out prefixApp, out xmlSerializer);
				ns.Add(prefixApp, strCfdiImplementacion);
				references.Add(prefixApp, strCfdiImplementacion);
				complementosTtx.Add("INE v 1.1");
				iComplementosInc++;
			}
			if (complementos.HasFlag(Complementos.ComercioExterior11))
			{
				subCFDI_Complemento_Esquema(CFDI_Complementos.ComercioExterior11, out strCfdiAddendaSchemaLocation, out strCfdiImplementacion,
				                                out prefixApp, out xmlSerializer);
				ns.Add(prefixApp, strCfdiImplementacion);
				references.Add(prefixApp, strCfdiImplementacion);
				complementosTtx.Add("Comercio Exterior v 1.1");
				iComplementosInc++;
			}
			if (complementos.HasFlag(Complementos.servicioparcialconstruccion))
			{
				subCFDI_Complemento_Esquema(CFDI_Complementos.servicioparcialconstruccion, out strCfdiAddendaSchemaLocation, out strCfdiImplementacion,
				                                out prefixApp, out xmlSerializer);
				ns.Add(prefixApp, strCfdiImplementacion);
				references.Add(prefixApp, strCfdiImplementacion);
				complementosTtx.Add("Servicio Parcial Construcción");
				iComplementosInc++;
			}
			// Same rule as implocal. The flag alone is not enough, and an element named
			// "leyendasFisc:LeyendasFiscales" must already be present.
			if (complementos.HasFlag(Complementos.leyendasFisc)
			    && comprobante.Complemento != null
			    && comprobante.Complemento.Any.FirstOrDefault(x => x.Name == "leyendasFisc:LeyendasFiscales") != null)
			{
				subCFDI_Complemento_Esquema(CFDI_Complementos.leyendasFisc, out strCfdiAddendaSchemaLocation, out strCfdiImplementacion,
				                                out prefixApp, out xmlSerializer);
				ns.Add(prefixApp, strCfdiImplementacion);
				references.Add(prefixApp, strCfdiImplementacion);
				complementosTtx.Add("Leyendas fiscales");
				iComplementosInc++;
			}
			// This block tests the implocal flag but looks for a "donat:Donatarias" element.
			// Donatarias is counted only when both hold, and it then adds 1 to iComplementosInc
			// next to implocal.
			if (complementos.HasFlag(Complementos.implocal)
			    && comprobante.Complemento != null
			    && comprobante.Complemento.Any.FirstOrDefault(x => x.Name == "donat:Donatarias") != null)
			{
				subCFDI_Complemento_Esquema(CFDI_Complementos.donat11, out strCfdiAddendaSchemaLocation, out strCfdiImplementacion,
				                                out prefixApp, out xmlSerializer);
				ns.Add(prefixApp, strCfdiImplementacion);
				references.Add(prefixApp, strCfdiImplementacion);
				complementosTtx.Add("Donatarias");
				iComplementosInc++;
			}
			if (complementos.HasFlag(Complementos.Pagos10))
			{
				subCFDI_Complemento_Esquema(CFDI_Complementos.Pagos10, out strCfdiAddendaSchemaLocation, out strCfdiImplementacion,
				                                out prefixApp, out xmlSerializer);
				ns.Add(prefixApp, strCfdiImplementacion);
				references.Add(prefixApp, strCfdiImplementacion);
				complementosTtx.Add("Pago v 1.0");
				iComplementosInc++;
			}
			if (complementos.HasFlag(Complementos.cartaDePorte20))
			{
				subCFDI_Complemento_Esquema(CFDI_Complementos.CartaPorte20, out strCfdiAddendaSchemaLocation, out strCfdiImplementacion,
				                                out prefixApp, out xmlSerializer);
				ns.Add(prefixApp, strCfdiImplementacion);
				references.Add(prefixApp, strCfdiImplementacion);
				complementosTtx.Add("Carta de Porte v 2.0");
				iComplementosInc++;
			}
			if (complementos.HasFlag(Complementos.pagos20))
			{
				subCFDI_Complemento_Esquema(CFDI_Complementos.Pagos20, out strCfdiAddendaSchemaLocation, out strCfdiImplementacion,
				                                out prefixApp, out xmlSerializer);
				ns.Add(prefixApp, strCfdiImplementacion);
				references.Add(prefixApp, strCfdiImplementacion);
				complementosTtx.Add("Pago v 2.0");
				iComplementosInc++;
			}
			else if (comprobante.TipoDeComprobante == "P")
			{
				xmlString = "";
                throw new Exception("No se registraron pagos en el Comprobante de Pago (SPA)");
			}
			if (complementos.HasFlag(Complementos.ComercioExterior20))
			{
				subCFDI_Complemento_Esquema(CFDI_Complementos.ComercioExterior20, out strCfdiAddendaSchemaLocation, out strCfdiImplementacion,
				                                out prefixApp, out xmlSerializer);
				ns.Add(prefixApp, strCfdiImplementacion);
				references.Add(prefixApp, strCfdiImplementacion);
				complementosTtx.Add("Comercio Exterior v 2.0");
				iComplementosInc++;
			}
			if (complementos.HasFlag(Complementos.cartaDePorte30))
			{
				subCFDI_Complemento_Esquema(CFDI_Complementos.CartaPorte30, out strCfdiAddendaSchemaLocation, out strCfdiImplementacion,
				                                out prefixApp, out xmlSerializer);
				ns.Add(prefixApp, strCfdiImplementacion);
				references.Add(prefixApp, strCfdiImplementacion);
				complementosTtx.Add("Carta de Porte v 3.0");
				iComplementosInc++;
			}
			if (complementos.HasFlag(Complementos.cartaDePorte31))
			{
				subCFDI_Complemento_Esquema(CFDI_Complementos.CartaPorte31, out strCfdiAddendaSchemaLocation, out strCfdiImplementacion,
				                                out prefixApp, out xmlSerializer);
				ns.Add(prefixApp, strCfdiImplementacion);
				references.Add(prefixApp, strCfdiImplementacion);
				complementosTtx.Add("Carta de Porte v 3.1");
				iComplementosInc++;
			}

			proceso(fProceso, ini, avance, procesoAct + " - Carga de Nombres de Espacio");
			if (agregarTFD)
			    ns.Add("tfd", "http://www.sat.gob.mx/TimbreFiscalDigital");
			ns.Add("xsi", "http://www.w3.org/2001/XMLSchema-instance");
			// Registered as a namespace only so that it lands on the root element. See the rename
			// after serialization.
			ns.Add("schemaLocation", nuevoSchema);

			System.Xml.Serialization.XmlSerializer serializer = new System.Xml.Serialization.XmlSerializer(typeof(Comprobante));
			proceso(fProceso, ini, avance, procesoAct + " - Serialización");
			xmlString = "";
			string outputString = "";
			using (var sw = new StringWriterEncoding(Encoding.UTF8)) // Use UTF8 encoding
			{
				using (XmlWriter writer = XmlWriter.Create(sw))
				{
					serializer.Serialize(writer, comprobante, ns); // Serialize
					outputString = sw.ToString();
				}
			}
			proceso(fProceso, ini, avance, procesoAct + " - Serialización generación de archivos");
			if (!Directory.Exists(Path.GetDirectoryName(nombreAchivoXML)))
			{
				Directory.CreateDirectory(Path.GetDirectoryName(nombreAchivoXML));
			}
			xmlString = outputString;
			foreach (var refe in references)
			{
				string ns2 = "xmlns:" + refe.Key + "=\"" + refe.Value + "\" ";
				int found = -1;
				Regex.Replace(xmlString, ns2, x =>
				{
					found++;
					if (found > 1)
						return "";
					return x.Value;
				});
			}
			// The serializer emits the schema list as the pseudo-namespace declaration
			// xmlns:schemaLocation="..." added at 952. This rename turns it into the
			// xsi:schemaLocation attribute. It needs the "xsi" prefix declared at 951 to stay in
			// the namespace set.
			xmlString = xmlString.Replace("xmlns:schemaLocation", "xsi:schemaLocation");
			// This file is the input of the XSLT in CFDI_CreaCadenaOriginal. It must be written
			// before that step runs.
			System.IO.File.WriteAllText(nombreAchivoXML, xmlString);
		}
		private static void subQuitarNameSpacesDuplicados(string archioXML, string xmlNomArchivoSalida)
        {
            XDocument xdoc = XDocument.Load(archioXML);
            xdoc.Save(xmlNomArchivoSalida, SaveOptions.OmitDuplicateNamespaces);            
        }
        private static void subQuitarNameSpacesDuplicadosXML(string xmlString, string xmlNomArchivoSalida)
        {
            XDocument xdoc = XDocument.Parse(xmlString);
            xdoc.Save(xmlNomArchivoSalida, SaveOptions.OmitDuplicateNamespaces);
        }
        /// <summary>
        /// Removes the xsi namespace declaration and this complement's own xsi:schemaLocation from
        /// a serialized fragment. The fragment can then sit under the document root, which already
        /// declares xsi and lists the schema. The match is exact text, so a different spacing or
        /// quote style leaves the attribute in place.
        /// </summary>
        private static string subQuitarNameSpacesEnComplementos(string xmlString, string schemaActual, string schemaLocation)
        {
            string strXMLTemp = xmlString.Replace(schemaLocation, "");
            string strSchemaLocation = " xsi:schemaLocation=\"" + schemaActual + "\"";
            strXMLTemp = strXMLTemp.Replace(strSchemaLocation, "");
            return strXMLTemp;
        }
		public static string TimbreFiscalDigital_GetVersion(string cfdi)
        {
            // The first pattern reads Version="..." with plain quotes. The second reads the same
            // attribute when the quotes are escaped with a backslash, as when the stamp arrives
            // inside an escaped string. With Singleline the greedy ".*" takes the last "Version"
            // after the tag opening. An empty result means the attribute was not found.
            var myRegx = new Regex("<tfd:TimbreFiscalDigital.*Version[ ]*=[ ]*\\\"([^\"]*)\\\"", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
            var myMatch = myRegx.Matches(cfdi);
            if (myMatch == null || myMatch.Count == 0)
            {
                myRegx = new Regex("<tfd:TimbreFiscalDigital.*Version[ ]*=[ ]*\\\\\\\"([^\"]*)\\\\\\\"", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
                MatchCollection myMatch2;
                myMatch2 = myRegx.Matches(cfdi);
                if (myMatch2 == null || myMatch2.Count == 0)
                {
                    return "";
                }
                else
                    return myMatch2[0].Groups[1].Value;
            }
            else
                return myMatch[0].Groups[1].Value;
        }
        public static string TimbreFiscalDigital_GetFolioFiscal(string cfdi)
        {
            // Same two-pattern lookup as for Version, for UUID. Here a missing value throws
            // instead of returning "".
            var myRegx = new Regex("<tfd:TimbreFiscalDigital.*UUID[ ]*=[ ]*\\\"([^\"]*)\\\"", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
            var myMatch = myRegx.Matches(cfdi);
            if (myMatch == null || myMatch.Count == 0)
            {
                myRegx = new Regex("<tfd:TimbreFiscalDigital.*UUID[ ]*=[ ]*\\\\\\\"([^\"]*)\\\\\\\"", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
                MatchCollection myMatch2;
                myMatch2 = myRegx.Matches(cfdi);
                if (myMatch2 == null || myMatch2.Count == 0)
                {
                    throw new Exception("no se encontró el folio fiscal");
                }
                else
                    return myMatch2[0].Groups[1].Value;
            }
            else
                return myMatch[0].Groups[1].Value;
        }
        public static DateTime TimbreFiscalDigital_GetFechaTimbrado(string cfdi)
        {
            // Same lookup for FechaTimbrado. The text is parsed by fechaCT, which requires fixed
            // positions.
            var myRegx = new Regex("<tfd:TimbreFiscalDigital.*FechaTimbrado[ ]*=[ ]*\\\"([^\"]*)\\\"", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
            var myMatch = myRegx.Matches(cfdi);
            if (myMatch == null || myMatch.Count == 0)
            {
                myRegx = new Regex("<tfd:TimbreFiscalDigital.*FechaTimbrado[ ]*=[ ]*\\\\\\\"([^\"]*)\\\\\\\"", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
                MatchCollection myMatch2;
                myMatch2 = myRegx.Matches(cfdi);
                if (myMatch2 == null || myMatch2.Count == 0)
                {
                    throw new Exception("no se encontró el Fecha Timbrado");
                }
                else
                    return fechaCT(myMatch2[0].Groups[1].Value);
            }
            else
                return fechaCT(myMatch[0].Groups[1].Value);
        }
        public static string TimbreFiscalDigital_GetRfcProvCertif(string cfdi)
        {
            // Same lookup for RfcProvCertif. A missing value returns "".
            var myRegx = new Regex("<tfd:TimbreFiscalDigital.*RfcProvCertif[ ]*=[ ]*\\\"([^\"]*)\\\"", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
            var myMatch = myRegx.Matches(cfdi);
            if (myMatch == null || myMatch.Count == 0)
            {
                myRegx = new Regex("<tfd:TimbreFiscalDigital.*RfcProvCertif[ ]*=[ ]*\\\\\\\"([^\"]*)\\\\\\\"", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
                MatchCollection myMatch2;
                myMatch2 = myRegx.Matches(cfdi);
                if (myMatch2 == null || myMatch2.Count == 0)
                {
                    return "";
                }
                else
                    return myMatch2[0].Groups[1].Value;
            }
            else
                return myMatch[0].Groups[1].Value;
        }
        public static string TimbreFiscalDigital_GetLeyenda(string cfdi)
        {
            // Same lookup for Leyenda. A missing value returns "", because the attribute is
            // optional in the stamp.
            var myRegx = new Regex("<tfd:TimbreFiscalDigital.*Leyenda[ ]*=[ ]*\\\"([^\"]*)\\\"", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
            var myMatch = myRegx.Matches(cfdi);
            if (myMatch == null || myMatch.Count == 0)
            {
                myRegx = new Regex("<tfd:TimbreFiscalDigital.*Leyenda[ ]*=[ ]*\\\\\\\"([^\"]*)\\\\\\\"", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
                MatchCollection myMatch2;
                myMatch2 = myRegx.Matches(cfdi);
                if (myMatch2 == null || myMatch2.Count == 0)
                {
                    return "";
                }
                else
                    return myMatch2[0].Groups[1].Value;
            }
            else
                return myMatch[0].Groups[1].Value;
        }
        public static string TimbreFiscalDigital_GetSelloCFD(string cfdi)
        {
            // Same lookup for SelloCFD. A missing value throws.
            var myRegx = new Regex("<tfd:TimbreFiscalDigital.*SelloCFD[ ]*=[ ]*\\\"([^\"]*)\\\"", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
            var myMatch = myRegx.Matches(cfdi);
            if (myMatch == null || myMatch.Count == 0)
            {
                myRegx = new Regex("<tfd:TimbreFiscalDigital.*SelloCFD[ ]*=[ ]*\\\\\\\"([^\"]*)\\\\\\\"", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
                MatchCollection myMatch2;
                myMatch2 = myRegx.Matches(cfdi);
                if (myMatch2 == null || myMatch2.Count == 0)
                {
                    throw new Exception("no se encontró el Sello CFD");
                }
                else
                    return myMatch2[0].Groups[1].Value;
            }
            else
                return myMatch[0].Groups[1].Value;
        }
        public static string TimbreFiscalDigital_GetNoCertificadoSAT(string cfdi)
        {
            // Same lookup for NoCertificadoSAT. A missing value throws.
            var myRegx = new Regex("<tfd:TimbreFiscalDigital.*NoCertificadoSAT[ ]*=[ ]*\\\"([^\"]*)\\\"", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
            var myMatch = myRegx.Matches(cfdi);
            if (myMatch == null || myMatch.Count == 0)
            {
                myRegx = new Regex("<tfd:TimbreFiscalDigital.*NoCertificadoSAT[ ]*=[ ]*\\\\\\\"([^\"]*)\\\\\\\"", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
                MatchCollection myMatch2;
                myMatch2 = myRegx.Matches(cfdi);
                if (myMatch2 == null || myMatch2.Count == 0)
                {
                    throw new Exception("no se encontró el NoCertificadoSAT");
                }
                else
                    return myMatch2[0].Groups[1].Value;
            }
            else
                return myMatch[0].Groups[1].Value;
        }
        public static string TimbreFiscalDigital_GetSelloSAT(string cfdi)
        {
            // Same lookup for SelloSAT. A missing value throws. "SelloSAT" does not also match
            // "SelloCFD", so the two stay separate.
            var myRegx = new Regex("<tfd:TimbreFiscalDigital.*SelloSAT[ ]*=[ ]*\\\"([^\"]*)\\\"", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
            var myMatch = myRegx.Matches(cfdi);
            if (myMatch == null || myMatch.Count == 0)
            {
                myRegx = new Regex("<tfd:TimbreFiscalDigital.*SelloSAT[ ]*=[ ]*\\\\\\\"([^\"]*)\\\\\\\"", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
                MatchCollection myMatch2;
                myMatch2 = myRegx.Matches(cfdi);
                if (myMatch2 == null || myMatch2.Count == 0)
                {
                    throw new Exception("no se encontró el Sello SAT");
                }
                else
                    return myMatch2[0].Groups[1].Value;
            }
            else
                return myMatch[0].Groups[1].Value;
        }
		/// <summary>
		/// Parses a date and time by fixed position: year at 0-3, month at 5-6, day at 8-9, hour at
		/// 11-12, minute at 14-15 and second at 17-18, so the separators may be any single
		/// character. A string shorter than 19 characters or with non-digits in those places
		/// throws. Fractions and time zone are ignored. null yields 1900-01-01 00:00:01 as a marker
		/// value.
		/// </summary>
		public static DateTime fechaCT(string fecha)
        {
            if (fecha == null)
            {
                return new DateTime(1900, 1, 1, 0, 0, 1);
            }
            int anio = int.Parse(fecha.Substring(0, 4));
            int mes = int.Parse(fecha.Substring(5, 2));
            int dia = int.Parse(fecha.Substring(8, 2));
            int hora = int.Parse(fecha.Substring(11, 2));
            int minuto = int.Parse(fecha.Substring(14, 2));
            int segundo = int.Parse(fecha.Substring(17, 2));
            return new DateTime(anio, mes, dia, hora, minuto, segundo);
        }
		/// <summary>
        /// Crea el sello digital dentro del comprobante de CFDI
        /// </summary>
        /// <param name="comprobante">Comprobante</param>
        /// <param name="xmlNomArchivo">Nombre del archivo XML</param>
        /// <param name="complementos">Complementos del CFDI</param>
        /// <param name="ubicTemporal">Ubicación de los complementos XSLT</param>
        /// <param name="schemaCFDI">Namespaces CFDI</param>
        /// <returns>Comprobante</returns>
		public static IResultadoSellado CFDI_CreaSello(
			 Comprobante comprobante, Certificado certificado, string xmlNomArchivo, Complementos complementos,
			 string ubicTemporal, string schemaCFDI, string ini, int iCantComplementos, string CSD64, bool CSDconSecuenciaEscape,
			 CFDI_Configuracion configCFDI, frmProceso fProceso)
        {
            string xmlUbicTemp = "C:\\DalraVia\\CFD\\Temp33c";
			if (ubicTemporal != null && ubicTemporal != "")
			    xmlUbicTemp = M.Combine(ubicTemporal, "Temp33c");
			else
			    ubicTemporal = "C:\\DalraVia\\CFD";
			// Temporary names are RFC + "_" + second-resolution timestamp. Two calls for the same
			// issuer within one second share the same names; the delete before serialization then
			// removes the other call's file.
			string xmlTemp = "_" + DateTime.Now.ToString("yyyyMMddHHmmss");
			string archivoTemp = M.Combine(xmlUbicTemp, xmlTemp + "_1.xml");
			string xmlString = "";
			string advertencias = "";
			proceso(fProceso, ini, 40, "Creación de carpeta temporal");
			// An empty RFC gives "XXX_yyyyMMddHHmmss". A null RFC concatenates as empty, so the
			// "XXX" prefix stays in both cases.
			if (comprobante.Emisor.Rfc == null || comprobante.Emisor.Rfc == "")
			    xmlTemp = "XXX" + xmlTemp;
			xmlTemp = comprobante.Emisor.Rfc + xmlTemp;
			proceso(fProceso, ini, 41, "Creación de carpeta temporal");
			// Creo la carpeta temporal donde se creará el XML
			try
			{
				DirectoryInfo dir = new DirectoryInfo(xmlUbicTemp);
				if (!Directory.Exists(xmlUbicTemp))
				    dir.Create();
				// The temp folder is marked hidden every time. A failure here only adds a warning
				// and does not stop the process.
				if ((dir.Attributes & FileAttributes.Hidden) != FileAttributes.Hidden)
				    dir.Attributes |= FileAttributes.Hidden;
			}
			catch (Exception ex2)
			{
				advertencias = (advertencias == "" ? advertencias + "\n" : "") + "Creación del archivo temporal en: " + xmlUbicTemp + ", error: " + ex2.Message;
			}
			proceso(fProceso, ini, 42, "Ensamblando complementos");
			// Realizar la serialización del XML
			try
			{
				archivoTemp = M.Combine(xmlUbicTemp, xmlTemp + "_1.xml");
				// A file left from a run in the same second is removed so that it cannot be
				// reused.
				subEliminarArchio(archivoTemp);
				int iComplementosInc;
				List<string> strComplementos;
				SerializarXML(comprobante, archivoTemp, complementos, schemaCFDI, ini, fProceso, 42, "Ensamblando complementos", false, out xmlString, out iComplementosInc, out strComplementos);
				// Both counts must agree. The only other accepted case is exactly one extra
				// complement with the implocal flag set. For example, with iCantComplementos = 2,
				// three included complements pass only if implocal is in the flags, and four never
				// pass.
				if (iCantComplementos != iComplementosInc)
				{
					if (iCantComplementos + 1 != iComplementosInc || complementos.HasFlag(Complementos.implocal) == false)
					    throw new Exception($"No se registraron todos los complementos (A1) {iCantComplementos} - {iComplementosInc} ==> {string.Join(",", strComplementos)}");
				}
			}
			catch (Exception ex2)
			{
				string showmessage = "Error al ensamblar el CFDI con los complementos seleccionados (A1)";
				showmessage += "\n" + "Error: " + ex2.Message;
				if (ex2.InnerException != null)
				showmessage += ", " + ex2.InnerException.Message;
				int icc = 0;
				if (comprobante.Complemento != null && comprobante.Complemento.Any != null)
				    icc = comprobante.Complemento.Any.Length;
				advertencias = showmessage + "\n" + complementos.ToString() + " cc => " + iCantComplementos.ToString() + " c => " + icc.ToString();
				archivoTemp = M.Combine(xmlUbicTemp, xmlTemp + "_error.txt");
				File.WriteAllText(archivoTemp, advertencias);
				throw new NullReferenceException(showmessage);
			}
			// Crear la cadena original
			proceso(fProceso, ini, 49, "Creando Cadena Original. Datos del ensamblado. Inicio Procedimiento.");
			string resultado = CFDI_CreaCadenaOriginal(archivoTemp, xmlTemp, xmlUbicTemp, ubicTemporal, xmlNomArchivo, ini, configCFDI, fProceso, out advertencias);
			// Verificar si se obtuvo la cadena original, sino terminar aquí
			if (resultado == "")
			{
			    // An empty signing string stops before signing. CFDI_CreaXML turns that into a
			    // warning and false.
			    return null;
			}
			// Creación del sello digital
			proceso(fProceso, ini, 60, "Creando Sello Digital");
			var selloDigital = new SelloDigital();
			try
			{
				if (File.Exists(M.Combine(certificado.Ubic, certificado.Cer)) == false)
				    throw new NullReferenceException("No se puede localizar el archivo del Certificado Digital (CSD)");
				if (File.Exists(M.Combine(certificado.Ubic, certificado.Key)) == false)
				    throw new NullReferenceException("No se puede localizar el archivo de la llave privada del Certificado Digital");
				proceso(fProceso, ini, 62, "Creando Sello Digital");
				// The seal is computed over the signing string taken from the first file, which
				// has no Sello or Certificado yet. Only then is the document serialized again with
				// both.
				comprobante.Sello = selloDigital.Sellar(resultado, M.Combine(certificado.Ubic, certificado.Key), certificado.Contraseña);
				proceso(fProceso, ini, 64, "Creando Sello Digital - Carga de Certificado");
				comprobante.Certificado = selloDigital.Certificado(M.Combine(certificado.Ubic, certificado.Cer), CSDconSecuenciaEscape);
				// With "b64", trailing '=' padding is cut from the certificate text. The "==" test
				// runs first and the "=" test then runs on the shortened string. For example,
				// "abc==" becomes "abc", and "abcd=" becomes "abcd".
				if (CSD64 == "b64" && comprobante.Certificado.EndsWith("=="))
				    comprobante.Certificado = comprobante.Certificado.Substring(0, comprobante.Certificado.Length - 2);
				if (CSD64 == "b64" && comprobante.Certificado.EndsWith("="))
				    comprobante.Certificado = comprobante.Certificado.Substring(0, comprobante.Certificado.Length - 1);
				proceso(fProceso, ini, 66, "Creando Sello Digital - Verificando Certificado");
				// The verification's message and result code are not used. The signing itself does
				// not depend on them.
				SelloDigital.CSD_Verificar(M.Combine(certificado.Ubic, certificado.Cer), M.Combine(certificado.Ubic, certificado.Key),
				                                 certificado.Contraseña, out string msgAdverCSD, out short resultCSD);
				// Proceso de serializar el CFDI nuevamente
				string temp = archivoTemp;
				archivoTemp = M.Combine(xmlUbicTemp, xmlTemp + "_2.xml");
				proceso(fProceso, ini, 68, "Creando Sello Digital - Cargando Certificado");
				int iComplementosInc;
				List<string> strComplementos;
				SerializarXML(comprobante, archivoTemp, complementos, schemaCFDI, ini, fProceso, 68, "Creando Sello Digital - Cargando Certificado", false, out xmlString, out iComplementosInc, out strComplementos);
				// Same count rule as after the first serialization. It is checked again because
				// the second pass rebuilds the namespace list from the same flags and document.
				if (iCantComplementos != iComplementosInc)
				{
				    if (iCantComplementos + 1 != iComplementosInc || complementos.HasFlag(Complementos.implocal) == false)
				        throw new Exception($"No se registraron todos los complementos (A2) {iCantComplementos} - {iComplementosInc} ==> {string.Join(",", strComplementos)}");
				}
				// The first file is removed only after the second one has been written
				// successfully.
				subEliminarArchio(temp);
				proceso(fProceso, ini, 68, "Verificando Protocolos de Seguridad");
				// Called before any stamping request is sent. The warnings it returns are
				// discarded.
				GarleTia.timbrado.verificarProtocoloSeguridadSSL3(true, true, ini, out string advertenciasSSL3);
			}
			catch (Exception ex2)
			{
				string showmessage = "Error al crear el Sello Digital del CFDI (A2)";
				showmessage += "\n" + "Error: " + ex2.Message;
				// Each assignment overwrites the previous one, and the one at 1295 overwrites
				// both. Only the flags and counts reach the error file.
				if (comprobante.Certificado != null)
				    advertencias = showmessage + "\n" + comprobante.Certificado.ToString();
				if (comprobante.Sello != null)
				    advertencias = showmessage + "\n" + comprobante.Sello.ToString();
				int icc = 0;
				if (comprobante.Complemento != null && comprobante.Complemento.Any != null)
				    icc = comprobante.Complemento.Any.Length;
				advertencias = showmessage + "\n" + complementos.ToString() + " cc => " + iCantComplementos.ToString() + " c => " + icc.ToString();
				archivoTemp = M.Combine(xmlUbicTemp, xmlTemp + "_error.txt");
				File.WriteAllText(archivoTemp, advertencias);
				throw new NullReferenceException(showmessage);
			}
			proceso(fProceso, ini, 68, "Cargando datos del resultado del sello");
			return new IResultadoSellado() { comprobante = comprobante, advertencias = advertencias, archivoTemp = archivoTemp, xmlString = xmlString, xmlUbicTemp = xmlUbicTemp, xmlTemp = xmlTemp };
        }
		/// <summary>
		/// Loads the signing-string XSLT through a chain of fallbacks. The first attempt uses the
		/// embedded "total" sheet, or the file under ubicTemporal\xslt when configured as Local.
		/// Next come the embedded cadenaoriginal_4_0, or _4_0c when the helper sheets could not be
		/// extracted; the same resource again; the file under xmlUbicTemp\xslt; and the _4_0c file
		/// under ubicTemporal\xslt. Only when every step fails is an error file written and an
		/// exception thrown. Each step appends its message to the warnings.
		/// </summary>
		private static string CFDI_CreaCadenaOriginal(string archivoTemp, string xmlTemp, string xmlUbicTemp, string ubicTemporal, string xmlNomArchivo, string ini, CFDI_Configuracion configCFDI, frmProceso fProceso, out string advertencias)
        {
            advertencias = "";
            proceso(fProceso, ini, 50, "Creando Cadena Original. Datos del ensamblado. Inicializando Ensamblado.");
            Assembly assembly = Assembly.GetExecutingAssembly();
            proceso(fProceso, ini, 50, "Creando Cadena Original. Datos del ensamblado, obtener nombre de los recursos");
            string cadena = "";
            string strArchivoXSLT = "EVVOLIO.xslt.cadenaoriginal_4_0_total.xslt";
            string accionAdvertencia = "Creando Cadena Original. Cargar xslt total.";
            XslCompiledTransform xslt = new XslCompiledTransform(true);
            try
            {
                DALTANEX.SELBEVIOv40.proceso(fProceso, ini, 50, accionAdvertencia);
                // Any value other than Local uses the embedded resource, so the local files are
                // read only when explicitly configured.
                if (configCFDI.Xlst != ManejoXslt.Local)
                {
                    xslt.Load(XmlReader.Create(assembly.GetManifestResourceStream(strArchivoXSLT)));
                }
                else
                {
                    accionAdvertencia = "Creando Cadena Original. Cargar stream 1a";
                    DALTANEX.SELBEVIOv40.proceso(null, ini, 50, accionAdvertencia);
                    strArchivoXSLT = "cadenaoriginal_4_0.xslt";
                    FileStream s1 = File.OpenRead(M.Combine(ubicTemporal, "xslt", "cadenaoriginal_4_0.xslt"));
                    //Load the XSL file (XML formatted) with the transformations to be applied to the XML file
                    accionAdvertencia = "Creando Cadena Original. Cargar xml desde xslt (1a)";
                    DALTANEX.SELBEVIOv40.proceso(null, ini, 55, accionAdvertencia);
                    XmlReader xmlReader = XmlReader.Create(s1);
                    accionAdvertencia = "Creando Cadena Original. Cargar xslt (1a)";
                    DALTANEX.SELBEVIOv40.proceso(null, ini, 55, accionAdvertencia);
                    xslt.Load(xmlReader);
                }
            }
            catch (Exception ex)
            {
                string strAdvertencias = "Error al crear la Cadena Original del CFDI. ";
                strAdvertencias += "\n" + $" Proceso: {accionAdvertencia} -> {ex.Message}";
                accionAdvertencia = "Creando Cadena Original. Verificando xslt.";
                DALTANEX.SELBEVIOv40.proceso(fProceso, ini, 50, accionAdvertencia);
                strArchivoXSLT = "EVVOLIO.xslt.cadenaoriginal_4_0.xslt";
                // Extracting the helper sheets also decides the fallback. If extraction fails, the
                // "c" variant of the embedded sheet is tried instead.
                if (subVerificarXslt(ubicTemporal, false) == false)
                    strArchivoXSLT = "EVVOLIO.xslt.cadenaoriginal_4_0c.xslt";
                accionAdvertencia = "Creando Cadena Original. Cargar xslt.";
                DALTANEX.SELBEVIOv40.proceso(fProceso, ini, 50, accionAdvertencia);
                try
                {
                    xslt.Load(XmlReader.Create(assembly.GetManifestResourceStream(strArchivoXSLT)));
                }
                catch (Exception ex2)
                {
                    strAdvertencias += "\n" + $" Proceso: {accionAdvertencia} -> {ex2.Message}";
                    accionAdvertencia = "Creando Cadena Original. Cargar stream";
                    DALTANEX.SELBEVIOv40.proceso(fProceso, ini, 50, accionAdvertencia);
                    try
                    {
                        Stream s2 = assembly.GetManifestResourceStream(strArchivoXSLT);
                        //Load the XSL file (XML formatted) with the transformations to be applied to the XML file
                        accionAdvertencia = "Creando Cadena Original. Cargar xml desde xslt (2)";
                        DALTANEX.SELBEVIOv40.proceso(fProceso, ini, 50, accionAdvertencia);
                        var xmlReader2 = XmlReader.Create(s2);
                        accionAdvertencia = "Creando Cadena Original. Cargar transformador (2)";
                        DALTANEX.SELBEVIOv40.proceso(fProceso, ini, 50, accionAdvertencia);
                        xslt.Load(xmlReader2);
                    }
                    catch (Exception ex3)
                    {
                        strAdvertencias += "\n" + $" Proceso: {accionAdvertencia} -> {ex3.Message}";
                        try
                        {
                            accionAdvertencia = "Creando Cadena Original. Cargar stream 2";
                            DALTANEX.SELBEVIOv40.proceso(fProceso, ini, 50, accionAdvertencia);
                            strArchivoXSLT = "cadenaoriginal_4_0.xslt";
                            FileStream s3 = File.OpenRead(M.Combine(xmlUbicTemp, "xslt", "cadenaoriginal_4_0.xslt"));
                            //Load the XSL file (XML formatted) with the transformations to be applied to the XML file
                            accionAdvertencia = "Creando Cadena Original. Cargar xml desde xslt (3)";
                            DALTANEX.SELBEVIOv40.proceso(fProceso, ini, 50, accionAdvertencia);
                            var xmlReader3 = XmlReader.Create(s3);
                            accionAdvertencia = "Creando Cadena Original. Cargar xslt (3)";
                            DALTANEX.SELBEVIOv40.proceso(fProceso, ini, 50, accionAdvertencia);
                            xslt.Load(xmlReader3);
                        }
                        catch (Exception ex4)
                        {
                            strAdvertencias += "\n" + $" Proceso: {accionAdvertencia} -> {ex4.Message}";
                            try
                            {
                                accionAdvertencia = "Creando Cadena Original. Cargar stream 3";
                                DALTANEX.SELBEVIOv40.proceso(fProceso, ini, 50, accionAdvertencia);
                                strArchivoXSLT = "cadenaoriginal_4_0c.xslt";
                                FileStream s4 = File.OpenRead(M.Combine(ubicTemporal, "xslt", "cadenaoriginal_4_0c.xslt"));
                                //Load the XSL file (XML formatted) with the transformations to be applied to the XML file
                                accionAdvertencia = "Creando Cadena Original. Cargar xml desde xslt (4)";
                                DALTANEX.SELBEVIOv40.proceso(fProceso, ini, 50, accionAdvertencia);
                                var xmlReader4 = XmlReader.Create(s4);
                                accionAdvertencia = "Creando Cadena Original. Cargar xslt (4)";
                                DALTANEX.SELBEVIOv40.proceso(fProceso, ini, 50, accionAdvertencia);
                                xslt.Load(xmlReader4);
                            }
                            catch (Exception ex5)
                            {
                                strAdvertencias += "\n" + $" Proceso: {accionAdvertencia} -> {ex5.Message}";
                                strAdvertencias += " " + "\n" + "Archivo XSLT: " + strArchivoXSLT;
                                advertencias = strAdvertencias + " " + "\n";
                                archivoTemp = M.Combine(xmlUbicTemp, xmlTemp + "_error.txt");
                                File.WriteAllText(archivoTemp, advertencias);
                                throw new NullReferenceException(strAdvertencias);
                            }
                        }
                    }
                }
            }
            using (var writer = new StringWriter())
            {
                using (XmlWriter xwriter = XmlTextWriter.Create(writer, xslt.OutputSettings))
                {
                    accionAdvertencia = "Creando Cadena Original. Transformar";
                    DALTANEX.SELBEVIOv40.proceso(fProceso, ini, 50, accionAdvertencia);
                    // The transform reads the file written by the last serialization. The signing
                    // string therefore reflects the document without Sello and Certificado.
                    xslt.Transform(archivoTemp, xwriter);
                    accionAdvertencia = "Creando Cadena Original. Copiar datos a cadena";
                    DALTANEX.SELBEVIOv40.proceso(fProceso, ini, 50, accionAdvertencia);
                    cadena = writer.ToString();
                }
            }
            accionAdvertencia = "Creando Cadena Original. Copiar datos de cadena a archivo";
            DALTANEX.SELBEVIOv40.proceso(fProceso, ini, 50, accionAdvertencia);
            // The signing string is also saved beside the output, with a .cad extension, on every
            // successful call.
            System.IO.File.WriteAllText(System.IO.Path.ChangeExtension(xmlNomArchivo, "cad"), cadena);
            return cadena;
        }

		/// <summary>
		/// Reads the retention XSLT from a fixed path on drive C, with no fallback. If the file is
		/// missing the exception reaches CFDI_CreaSello_Retenciones outside its try blocks.
		/// </summary>
		private static string Transform_Retenciones(string xml)
        {
            // You can read your XSLT from file as follows:
            var xslt1 = File.ReadAllText( @"C:\DalraVia\CFD\xslt\retenciones2_n.xslt");
            XmlReader xrXslt = XmlReader.Create(new StringReader(xslt1));

            // Load the style sheet.
            XslCompiledTransform xslt = new XslCompiledTransform();
            xslt.Load(xrXslt);

            // Execute the transform and output the results to a file.
            StringWriter swOut = new StringWriter();
            XmlReader xrXml = XmlReader.Create(new StringReader(xml));

            xslt.Transform(xrXml, null, swOut);

            return swOut.ToString();
        }
		/// <summary>
        /// Realizar el timbrado
        /// </summary>
        /// <param name="comprobante">Comprobante a timbrar</param>
        /// <param name="advansServidor2">Servidor de Advan 2 o default 1</param>
        /// <param name="xmlString">Comprobante en cadena</param>
        /// <param name="timbreNomArchivo">Nombre del archivo donde se guardará el timbre</param>
        /// <param name="xmlUbicTemp">Ubicación de archivos temporales</param>
        /// <param name="xmlTemp">Archivo XML temporal 1</param>
        /// <param name="archivoTemp">Archivo XML temporal 2</param>
        /// <param name="advertencias">Mensajes al utilerista que manda a llamar</param>
        /// <param name="timbre">Timbre generacdo por el timbrador</param>
        /// <returns>Verdadero si todo es correcto, falso en caso contrario</returns>
        private static bool CFDI_Timbrado(Comprobante comprobante, string API_KEY, bool advansServidor2, string xmlString, string timbreNomArchivo, string xmlUbicTemp, string xmlTemp, string archivoTemp, out string advertencias, out string timbre)
        {
            // Sends the sealed XML, writes the returned stamp to the stamp file, and returns
            // whether the service accepted it. Any exception is rethrown as NullReferenceException
            // after the temp XML is moved to "_error.xml".
            bool blnResultado = false;
            timbre = "";
            try
            {
                // The literal key selects Timbrar40p; any other key goes to Timbrar40.
                // advansServidor2 is not used in this method.
                if (API_KEY == "YOUR_API_KEY")
                {
                    blnResultado = SELBEVIO.Advans.Timbrar40p(comprobante.Emisor.Rfc, API_KEY, xmlString, out timbre, out advertencias);
                }
                else
                {
                    blnResultado = SELBEVIO.Advans.Timbrar40(comprobante.Emisor.Rfc, API_KEY, xmlString, out timbre, out advertencias);
                }
                if (blnResultado == false)
                {
                    string archivoXmlTemp = M.Combine(xmlUbicTemp, xmlTemp + "_error" + ".xml");
                    // Moving the file to the "_error" name keeps the rejected XML. The delete that
                    // follows then has nothing left at the old path.
                    File.Move(archivoTemp, archivoXmlTemp);
                    subEliminarArchio(archivoTemp);
                    advertencias += "No fue posible realizar el timbrado";
                    return false;
                }
                // Combine returns timbreNomArchivo unchanged when it is rooted, so the stamp lands
                // where CFDI_CargarTimbreFiscalDigital reads it.
                System.IO.File.WriteAllText(M.Combine(xmlUbicTemp, timbreNomArchivo), timbre);
            }
            catch (Exception ex)
            {
                string showmessage = "Error al generar el Timbrado del CFDI";
                showmessage += "\n" + "Error: " + ex.Message;
                advertencias = showmessage + "\n" + timbre;
                Console.WriteLine(advertencias);
                string archivoXmlTemp = M.Combine(xmlUbicTemp, xmlTemp + "_error" + ".xml");
                File.Move(archivoTemp, archivoXmlTemp);
                // The error text is written at the old temp path after the move and then deleted
                // on the next line. Only the "_error.xml" copy remains.
                File.WriteAllText(archivoTemp, advertencias);
                subEliminarArchio(archivoTemp);
                throw new NullReferenceException(showmessage);
            }
            return blnResultado;
        }

		private static bool CFDI_Timbrado_Retenciones(Retenciones retenciones, string API_KEY, bool advansServidor2, string xmlString, string timbreNomArchivo, string xmlUbicTemp, string xmlTemp, string archivoTemp, out string advertencias, out string timbre)
        {
            bool blnResultado = false;
            timbre = "";
            try
            {
                // Same key selection as for invoices. The retention calls return no warning text,
                // so advertencias is set here.
                if (API_KEY == "YOUR_API_KEY")
                {
                    blnResultado = SELBEVIO.Advans.Retenciones40p(retenciones.Emisor.RfcE, API_KEY, xmlString, out timbre);
                }
                else
                {
                    blnResultado = SELBEVIO.Advans.Retenciones40(retenciones.Emisor.RfcE, API_KEY, xmlString, out timbre);
                }

                if (blnResultado == false)
                {
                    // For retentions the XML is kept by writing the string, because no temp file
                    // was created for it.
                    File.WriteAllText(M.Combine(xmlUbicTemp, xmlTemp + "_error" + ".xml"), xmlString);
                    subEliminarArchio(archivoTemp);
                    advertencias = "" + "No fue posible realizar el timbrado";
                    return false;
                }
                else
                {
                    advertencias = "";
                }
                System.IO.File.WriteAllText(M.Combine(xmlUbicTemp, timbreNomArchivo), timbre);
            }
            catch (Exception ex)
            {
                string showmessage = "Error al generar el Timbrado del CFDI";
                showmessage += "\n" + "Error: " + ex.Message;
                advertencias = showmessage + "\n" + timbre;
                Console.WriteLine(advertencias);
                string archivoXmlTemp = M.Combine(xmlUbicTemp, xmlTemp + "_error" + ".xml");
                // The temp file may not exist on the retention path. Then the XML string is saved
                // under the error name instead.
                if (File.Exists(archivoTemp))
                    File.Move(archivoTemp, archivoXmlTemp);
                else
                    File.WriteAllText(archivoXmlTemp, xmlString);

                File.WriteAllText(archivoTemp, advertencias);

                subEliminarArchio(archivoTemp);
                throw new NullReferenceException(showmessage);
            }
            return blnResultado;
        }

		/// <summary>
		/// Fire-and-forget stamping. When the returned task completes, the callback writes the
		/// stamp and embeds it into the final file. An exception in the callback is not observed by
		/// this method's catch.
		/// </summary>
		private static void CFDI_Timbrado_Async(int IdCFDI, Comprobante comprobante, string API_KEY, bool servidor1, string xmlString, string timbreNomArchivo, string xmlUbicTemp, string xmlTemp, string archivoTemp, string schemaCFDI, Complementos complementos, List<XmlElement> complementoXML, string xmlNomArchivo, string ini, bool agregarTFD, frmProceso fProceso)
        {
            try
            {
                // This key stamps through Timbrar_3 and any other key through Timbrar_4.
                (API_KEY == "YOUR_API_KEY" ? SELBEVIO.AdvansAsync.Timbrar_3(comprobante.Emisor.Rfc, API_KEY, xmlString)
                                           : SELBEVIO.AdvansAsync.Timbrar_4(comprobante.Emisor.Rfc, API_KEY, xmlString))
                        .Then((timbre) =>
                        {
                            File.WriteAllText(M.Combine(xmlUbicTemp, timbreNomArchivo), timbre);
                            DateTime fTimbrado;
                            CFDI_CargarTimbreFiscalDigital(comprobante, timbre, schemaCFDI, complementos, complementoXML, xmlString, xmlNomArchivo, timbreNomArchivo, xmlUbicTemp, xmlTemp, archivoTemp, ini, agregarTFD, fProceso, out fTimbrado);
                        });
            }
            catch (Exception ex)
            {
                string showmessage = "Error al generar el Timbrado del CFDI";
                showmessage += "\n" + "Error: " + ex.Message;
                string advertenciasTmbr = showmessage;
                string archivoXmlTemp = M.Combine(xmlUbicTemp, xmlTemp + "_error" + ".xml");
                File.Move(archivoTemp, archivoXmlTemp);
                File.WriteAllText(archivoTemp, advertenciasTmbr);
                subEliminarArchio(archivoTemp);
                throw new NullReferenceException(showmessage);
            }
        }

		/// <summary>
		/// Picks the stamping call by key and server flag: the literal key uses Timbrar_3,
		/// advansServidor2 uses Timbrar_2, and otherwise Timbrar_1. An empty stamp counts as
		/// failure.
		/// </summary>
		private static async Task<IRespuestaTimbradoAdvansAsync> CFDI_TimbradoAsync(Comprobante comprobante, string API_KEY, bool advansServidor2, string xmlString, string timbreNomArchivo, string xmlUbicTemp, string xmlTemp, string archivoTemp)
        {
            IRespuestaTimbradoAdvansAsync resultado = new IRespuestaTimbradoAdvansAsync();
            resultado.timbrado = false;
            resultado.advertencias = "";
            resultado.timbre = "";
            try
            {
                if (API_KEY == "YOUR_API_KEY")
                {
                    resultado.timbre = await SELBEVIO.AdvansAsync.Timbrar_3(comprobante.Emisor.Rfc, API_KEY, xmlString, 0);
                }
                else if (advansServidor2)
                {
                    resultado.timbre = await SELBEVIO.AdvansAsync.Timbrar_2(comprobante.Emisor.Rfc, API_KEY, xmlString, 0);
                }
                else
                {
                    resultado.timbre = await SELBEVIO.AdvansAsync.Timbrar_1(comprobante.Emisor.Rfc, API_KEY, xmlString, 0);
                }
                // An empty reply is the only failure signal here. Any non-empty text counts as
                // stamped.
                resultado.timbrado = resultado.timbre != "";
                if (resultado.timbrado == false)
                {
                    string archivoXmlTemp = M.Combine(xmlUbicTemp, xmlTemp + "_error" + ".xml");
                    File.Move(archivoTemp, archivoXmlTemp);
                    subEliminarArchio(archivoTemp);
                    resultado.advertencias = "" + "No fue posible realizar el timbrado";
                    return resultado;
                }
                else
                {
                    resultado.advertencias = "";
                }
                System.IO.File.WriteAllText(M.Combine(xmlUbicTemp, timbreNomArchivo), resultado.timbre);
            }
            catch (Exception ex)
            {
                string showmessage = "Error al generar el Timbrado del CFDI";
                showmessage += "\n" + "Error: " + ex.Message;
                resultado.advertencias = showmessage + "\n" + resultado.timbre;
                string archivoXmlTemp = M.Combine(xmlUbicTemp, xmlTemp + "_error" + ".xml");
                File.Move(archivoTemp, archivoXmlTemp);
                File.WriteAllText(archivoTemp, resultado.advertencias);
                subEliminarArchio(archivoTemp);
                throw new NullReferenceException(showmessage);
            }
            return resultado;
        }
		/// <summary>
        /// Realizar la carga del timbrado dentro del comprobante
        /// </summary>
        /// <param name="comprobante">Comprobante a timbrar</param>
        /// <param name="timbre">Timbre que regresa del servidor</param>
        /// <param name="schemaCFDI">Namespaces</param>
        /// <param name="complementos">Complementos que se van a cargar</param>
        /// <param name="complementoXML">Complementos pre cargados</param>
        /// <param name="xmlString">Versión en cadena del comprobante</param>
        /// <param name="xmlNomArchivo">Nombre del archivo en el que se guardará</param>
        /// <param name="timbreNomArchivo">NOmbre del archivo considerado el timbre</param>
        /// <param name="xmlUbicTemp">Ubicación temporal donde se tendrán los procesos</param>
        /// <param name="xmlTemp">Nombre del archivo temporal</param>
        /// <param name="archivoTemp">Nombre del archivo temporal completo</param>
        /// <param name="ini">Proceso (No se usa) en Ini</param>
        /// <returns>Verdadero si todo es correcto, falso en caso contrario</returns>
		public static IRespuestaCargarTimbreFiscalDigital CFDI_CargarTimbreFiscalDigital(
			 Comprobante comprobante, string timbre, string schemaCFDI, Complementos complementos, List<XmlElement> complementoXML,
			 string xmlString, string xmlNomArchivo, string timbreNomArchivo, string xmlUbicTemp, string xmlTemp, string archivoTemp,
			 string ini, bool agregarTFD, frmProceso fProceso, out DateTime fTimbrado)
        {
            bool blnComprobado = true;
			TimbreFiscalDigital timbreFiscalDigital = null;
			string advertencias = "";
			fTimbrado = new DateTime(1900, 1, 1);
			proceso(fProceso, ini, 90, "Creando Timbrado");
			try
			{
				// The stamp is read from timbreNomArchivo combined with xmlUbicTemp, the same path
				// the stamping calls write it to.
				StreamReader st1 = new StreamReader(M.Combine(xmlUbicTemp, timbreNomArchivo));
				XmlSerializer deserializer = new XmlSerializer(typeof(TimbreFiscalDigital));
				timbreFiscalDigital = (TimbreFiscalDigital)deserializer.Deserialize(st1);
				st1.Close();
			}
			catch (Exception ex)
			{
				blnComprobado = false;
				advertencias = "No fue posible deserializar el Timbre Fiscal Digital. " + ex.Message;
			}
			// timbreFiscalDigital stays null when deserialization failed. The failure is then
			// reported without embedding the stamp.
			if (timbreFiscalDigital == null)
			    return new IRespuestaCargarTimbreFiscalDigital() { comprobante = comprobante, timbreFiscalDigital = timbreFiscalDigital, advertencias = advertencias, timbrado = false };
			fTimbrado = timbreFiscalDigital.FechaTimbrado;
			proceso(fProceso, ini, 91, "Creando Timbrado");
			//Carga del fecha/hora de timbrado
			ComprobanteComplemento complementoTimbre = new ComprobanteComplemento();
			try
			{
				string strTimbreSchemaLocation = "http://www.sat.gob.mx/TimbreFiscalDigital http://www.sat.gob.mx/sitio_internet/cfd/TimbreFiscalDigital/TimbreFiscalDigitalv11.xsd";
				XmlDocument xmlDoc = new XmlDocument();
				xmlDoc.LoadXml(subQuitarNameSpacesEnComplementos(timbre, strTimbreSchemaLocation, " xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\""));
				// This adds to the caller's list. Calling again with the same list would add a
				// second stamp element.
				complementoXML.Add(xmlDoc.DocumentElement);
				complementoTimbre.Any = complementoXML.ToArray();
				comprobante.Complemento = complementoTimbre;
				string temp = archivoTemp;
				archivoTemp = M.Combine(xmlUbicTemp, xmlTemp + "_3.xml");
				// The stamp schema pair is appended so that the final root lists it in
				// xsi:schemaLocation.
				schemaCFDI = schemaCFDI + " " + strTimbreSchemaLocation;
				int iComplementosInc;
				List<string> strComplementos;
				// agregarTFD decides whether the root declares the tfd prefix. The stamp element
				// brings its own namespace either way.
				SerializarXML(comprobante, archivoTemp, complementos, schemaCFDI, ini, fProceso, 92, "Cargando Timbre Fiscal Digital", agregarTFD, out xmlString, out iComplementosInc, out strComplementos);
				// The sealed file is removed only after the stamped "_3" file exists.
				subEliminarArchio(temp);
			}
			catch (Exception ex2)
			{
				blnComprobado = false;
				string showmessage = "Error al cargar el Timbrado al CFDI (2)";
				showmessage += "\n" + "Error: " + ex2.Message;
				advertencias += showmessage + "\n" + timbre;
				if (complementoTimbre != null)
				    advertencias = showmessage + "\n" + complementoTimbre.ToString();
				archivoTemp = M.Combine(xmlUbicTemp, xmlTemp + "_error.txt");
				File.WriteAllText(archivoTemp, advertencias);
				throw new NullReferenceException(showmessage);
			}
			proceso(fProceso, ini, 95, "Creando Timbrado");
			// The final file is rewritten from "_3.xml" with repeated namespace declarations on
			// child elements removed. The temp file is then deleted.
			subQuitarNameSpacesDuplicados(archivoTemp, xmlNomArchivo);
			subEliminarArchio(archivoTemp);
			return new IRespuestaCargarTimbreFiscalDigital() { comprobante = comprobante, timbreFiscalDigital = timbreFiscalDigital, advertencias = advertencias, timbrado = blnComprobado };
        }

		/// <summary>
		/// Retention counterpart of CFDI_CargarTimbreFiscalDigital. It tolerates a stamp that does
		/// not deserialize by reading the attributes directly. It writes the final file straight
		/// from the XML string.
		/// </summary>
		public static IRespuestaCargarTimbreFiscalDigital_Retenciones CFDI_CargarTimbreFiscalDigital_Retenciones(
			Retenciones retencion,
			string timbre, string schemaCFDI, Timbrado.ComplementosRetenciones complementos,
			List<XmlElement> complementoXML, string xmlString, string xmlNomArchivo, string timbreNomArchivo, string xmlUbicTemp,
			string xmlTemp, string archivoTemp, string ini, frmProceso fProceso, out DateTime fTimbrado)
        {
            bool blnComprobado = true;
			TimbreFiscalDigital timbreFiscalDigital = null;
			string advertencias = "";
			fTimbrado = new DateTime(1900, 1, 1);
			proceso(fProceso, ini, 90, "Creando Timbrado Retenciones");
			try
			{
				StreamReader st1 = new StreamReader(timbreNomArchivo);
				XmlSerializer deserializer = new XmlSerializer(typeof(TimbreFiscalDigital));
				timbreFiscalDigital = (TimbreFiscalDigital)deserializer.Deserialize(st1);
				st1.Close();
			}
			catch (Exception ex)
			{
				blnComprobado = false;
				advertencias = "No fue posible deserializar el Timbre Fiscal Digital Retenciones. " + ex.Message;
			}
			// Fallback order when deserialization fails. First the root element is read in the
			// TimbreFiscalDigitalv11 namespace, with attributes in three spellings. If there is no
			// such root, the regex lookups run on the raw stamp text. If those throw, the result
			// becomes null.
			if (timbreFiscalDigital == null)
			{
				timbreFiscalDigital = new TimbreFiscalDigital();
				try
				{
					XNamespace tfd = "http://www.sat.gob.mx/TimbreFiscalDigitalv11";

					// This finds the stamp only when it is the document root in that exact
					// namespace. Any other layout yields null and goes to the regex branch.
					XElement timbreFiscaldigital = XDocument.Load(timbreNomArchivo).Element(tfd + "TimbreFiscalDigital");
					if (timbreFiscaldigital != null)
					{
						timbreFiscalDigital.Version = SELBEVIOv40.XML_Atributo_Valor(timbreFiscaldigital, "Version");
						timbreFiscalDigital.UUID = SELBEVIOv40.XML_Atributo_Valor(timbreFiscaldigital, "UUID");
						timbreFiscalDigital.FechaTimbrado = fechaCT(SELBEVIOv40.XML_Atributo_Valor(timbreFiscaldigital, "FechaTimbrado"));
						timbreFiscalDigital.RfcProvCertif = SELBEVIOv40.XML_Atributo_Valor(timbreFiscaldigital, "RfcProvCertif");
						timbreFiscalDigital.Leyenda = SELBEVIOv40.XML_Atributo_Valor(timbreFiscaldigital, "Leyenda");
						timbreFiscalDigital.SelloCFD = SELBEVIOv40.XML_Atributo_Valor(timbreFiscaldigital, "SelloCFD");
						timbreFiscalDigital.NoCertificadoSAT = SELBEVIOv40.XML_Atributo_Valor(timbreFiscaldigital, "NoCertificadoSAT");
						timbreFiscalDigital.SelloSAT = SELBEVIOv40.XML_Atributo_Valor(timbreFiscaldigital, "SelloSAT");
						// Finding the element counts as success even though deserialization failed
						// above.
						blnComprobado = true;
					}
					else
					{
						timbreFiscalDigital.Version = SELBEVIOv40.TimbreFiscalDigital_GetVersion(timbre);
						timbreFiscalDigital.UUID = SELBEVIOv40.TimbreFiscalDigital_GetFolioFiscal(timbre);
						timbreFiscalDigital.FechaTimbrado = SELBEVIOv40.TimbreFiscalDigital_GetFechaTimbrado(timbre);
						timbreFiscalDigital.RfcProvCertif = SELBEVIOv40.TimbreFiscalDigital_GetRfcProvCertif(timbre);
						timbreFiscalDigital.Leyenda = SELBEVIOv40.TimbreFiscalDigital_GetLeyenda(timbre);
						timbreFiscalDigital.SelloCFD = SELBEVIOv40.TimbreFiscalDigital_GetSelloCFD(timbre);
						timbreFiscalDigital.NoCertificadoSAT = SELBEVIOv40.TimbreFiscalDigital_GetNoCertificadoSAT(timbre);
						timbreFiscalDigital.SelloSAT = SELBEVIOv40.TimbreFiscalDigital_GetSelloSAT(timbre);
					}
				}
				catch (Exception)
				{
					try
					{
						timbreFiscalDigital.Version = SELBEVIOv40.TimbreFiscalDigital_GetVersion(timbre);
						timbreFiscalDigital.UUID = SELBEVIOv40.TimbreFiscalDigital_GetFolioFiscal(timbre);
						timbreFiscalDigital.FechaTimbrado = SELBEVIOv40.TimbreFiscalDigital_GetFechaTimbrado(timbre);
						timbreFiscalDigital.RfcProvCertif = SELBEVIOv40.TimbreFiscalDigital_GetRfcProvCertif(timbre);
						timbreFiscalDigital.Leyenda = SELBEVIOv40.TimbreFiscalDigital_GetLeyenda(timbre);
						timbreFiscalDigital.SelloCFD = SELBEVIOv40.TimbreFiscalDigital_GetSelloCFD(timbre);
						timbreFiscalDigital.NoCertificadoSAT = SELBEVIOv40.TimbreFiscalDigital_GetNoCertificadoSAT(timbre);
						timbreFiscalDigital.SelloSAT = SELBEVIOv40.TimbreFiscalDigital_GetSelloSAT(timbre);
					}
					catch (Exception)
					{
						// Required attributes such as UUID throw in their lookups, and this sets
						// the result to null.
						timbreFiscalDigital = null;
					}
				}
			}
			if (timbreFiscalDigital == null)
			    return new IRespuestaCargarTimbreFiscalDigital_Retenciones() { retencion = retencion, timbreFiscalDigital = timbreFiscalDigital, advertencias = advertencias, timbrado = false };
			fTimbrado = timbreFiscalDigital.FechaTimbrado;
			proceso(fProceso, ini, 91, "Creando Timbrado Retenciones");
			//Carga del fecha/hora de timbrado
			RetencionesComplemento complementoTimbre = new RetencionesComplemento();
			try
			{
				string strTimbreSchemaLocation = "http://www.sat.gob.mx/TimbreFiscalDigital http://www.sat.gob.mx/sitio_internet/cfd/TimbreFiscalDigital/TimbreFiscalDigitalv11.xsd";
				XmlDocument xmlDoc = new XmlDocument();
				xmlDoc.LoadXml(subQuitarNameSpacesEnComplementos(timbre, strTimbreSchemaLocation, " xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\""));
				complementoXML.Add(xmlDoc.DocumentElement);
				complementoTimbre.Any = complementoXML.ToArray();
				// Any existing complement is replaced by the caller's list plus the stamp.
				retencion.Complemento = null;
				retencion.Complemento = complementoTimbre;
				string temp = archivoTemp;
				archivoTemp = M.Combine(xmlUbicTemp, xmlTemp + "_3.xml");
				schemaCFDI = schemaCFDI + " " + strTimbreSchemaLocation;
				// The retention XML is rebuilt in memory with the stamp namespace declared
				// (agregarTFD = true). No "_3" file is written.
				xmlString = SerializarXML_Retenciones(retencion, complementos, schemaCFDI, true, 92, "Cargando Timbre Fiscal Digital Retenciones");
				subEliminarArchio(temp);
			}
			catch (Exception ex2)
			{
				blnComprobado = false;
				string showmessage = "Error al cargar el Timbrado al CFDI (2)";
				showmessage += "\n" + "Error: " + ex2.Message;
				advertencias += showmessage + "\n" + timbre;
				if (complementoTimbre != null)
				    advertencias = showmessage + "\n" + complementoTimbre.ToString();
				archivoTemp = M.Combine(xmlUbicTemp, xmlTemp + "_error.txt");
				File.WriteAllText(archivoTemp, advertencias);
				throw new NullReferenceException(showmessage);
			}
			proceso(fProceso, ini, 95, "Creando Timbrado Retenciones");

			// The final retention file is produced from the string with duplicate namespaces
			// removed.
			subQuitarNameSpacesDuplicadosXML(xmlString, xmlNomArchivo);

			return new IRespuestaCargarTimbreFiscalDigital_Retenciones() { retencion = retencion, timbreFiscalDigital = timbreFiscalDigital, advertencias = advertencias, timbrado = blnComprobado };
        }
		/// <summary>
        /// Cargar del form o de un archivo el resultado del timbrado de forma deserializada.
        /// </summary>
        /// <param name="bytes">XML de timbrado a cifrar</param>
        /// <returns>Regresa la clase timbre</returns>
        public static TimbreFiscalDigital LeerTimbre(byte[] bytes)
        {
            XmlSerializer deserializer = new XmlSerializer(typeof(TimbreFiscalDigital));
            TimbreFiscalDigital timbre = new TimbreFiscalDigital();
            System.IO.Stream memStream = new System.IO.MemoryStream(bytes);
            timbre = (TimbreFiscalDigital)deserializer.Deserialize(memStream);
            return timbre;
        }
		/// <summary>
		/// Returns the attribute in three spellings: as given, all lowercase, or with only the
		/// first letter lowercase. For example, "FechaTimbrado" is tried as "FechaTimbrado",
		/// "fechatimbrado" and "fechaTimbrado". It returns "" when none exists, and an empty name
		/// makes Substring throw.
		/// </summary>
		private static string XML_Atributo_Valor(XElement elt, string atributo)
        {
            if ((string)elt.Attribute((XName)atributo) != null)
            {
                return elt.Attribute((XName)atributo).Value;
            }
            else
            {
                string atributo2 = atributo.ToLower();
                if ((string)elt.Attribute((XName)atributo2) != null)
                {
                    return elt.Attribute((XName)atributo2).Value;
                }
                else
                {
                    atributo2 = atributo.Substring(0, 1).ToLower() + atributo.Substring(1, atributo.Length - 1);
                    if ((string)elt.Attribute((XName)atributo2) != null)
                    {
                        return elt.Attribute((XName)atributo2).Value;
                    }
                    else
                    {
                        return "";
                    }
                }
            }
        }
		/// <summary>
		/// Reports progress to the form when one is given. When an INI name is given, it also
		/// stores the step text under section "ACE", key "Avance33", so another process can follow
		/// the step. The percentage is not stored.
		/// </summary>
		private static void proceso(frmProceso fProceso, string ini, int avance, string valor)
        {
            if (fProceso != null)
                fProceso.ActualizarProgreso(avance, valor);
            if (ini != null && ini != "")
                ArchivosINI.pfwIni_Guardar(ini, "ACE", "Avance33", valor, false);
        }
		/// <summary>
		/// Makes sure the helper XSLT files exist in the xslt folder, copying any missing one from
		/// the embedded resources "EVVOLIO.xslt.&lt;name&gt;". Existing files are never
		/// overwritten. The folder is hidden unless netCore, in which case read-only and hidden are
		/// cleared. It returns false at the first file that cannot be copied.
		/// </summary>
		private static bool subVerificarXslt(string ubicTemporal, bool netCore)
        {
            string archivoXSLT = "nomina12.xslt";
            string xsltUbic = netCore ? @"C:\DalraVia\CFD\xsltCore" : @"C:\DalraVia\CFD\xslt";
            if (ubicTemporal != null && ubicTemporal != "")
                xsltUbic = M.Combine(ubicTemporal, "xslt");
            try
            {
                DirectoryInfo dir = new DirectoryInfo(xsltUbic);
                if (!Directory.Exists(xsltUbic))
                    dir.Create();
                if ((dir.Attributes & FileAttributes.Hidden) != FileAttributes.Hidden)
                {
                    if (netCore == false)
                        dir.Attributes |= FileAttributes.Hidden;
                }
                else
                {
                    if (netCore)
                        dir.Attributes &= ~(FileAttributes.ReadOnly | FileAttributes.Hidden);
                }
            }
            catch (Exception ex2)
            {
                System.Console.WriteLine("Error al crear la carpeta de los archivos XSLT: " + xsltUbic + "\n" + ex2.Message);
            }

            var assembly = Assembly.GetExecutingAssembly();
            // The indexes 0 to 32 cover exactly the cases below, so the default branch is never
            // reached inside the loop.
            for (int i = 0; i <= 32; i++)
            {
                switch (i)
                {
                    case 0: archivoXSLT = "utilerias.xslt"; break;
                    case 1: archivoXSLT = "ecc11.xslt"; break;
                    case 2: archivoXSLT = "donat11.xslt"; break;
                    case 3: archivoXSLT = "divisas.xslt"; break;
                    case 4: archivoXSLT = "implocal.xslt"; break;
                    case 5: archivoXSLT = "leyendasFisc.xslt"; break;
                    case 6: archivoXSLT = "pfic.xslt"; break;
                    case 7: archivoXSLT = "TuristaPasajeroExtranjero.xslt"; break;
                    case 8: archivoXSLT = "nomina12.xslt"; break;
                    case 9: archivoXSLT = "cfdiregistrofiscal.xslt"; break;
                    case 10: archivoXSLT = "pagoenespecie.xslt"; break;
                    case 11: archivoXSLT = "aerolineas.xslt"; break;
                    case 12: archivoXSLT = "valesdedespensa.xslt"; break;
                    case 13: archivoXSLT = "consumodecombustibles.xslt"; break;
                    case 14: archivoXSLT = "notariospublicos.xslt"; break;
                    case 15: archivoXSLT = "vehiculousado.xslt"; break;
                    case 16: archivoXSLT = "servicioparcialconstruccion.xslt"; break;
                    case 17: archivoXSLT = "renovacionysustitucionvehiculos.xslt"; break;
                    case 18: archivoXSLT = "certificadodedestruccion.xslt"; break;
                    case 19: archivoXSLT = "obrasarteantiguedades.xslt"; break;
                    case 20: archivoXSLT = "ComercioExterior11.xslt"; break;
                    case 21: archivoXSLT = "ine11.xslt"; break;
                    case 22: archivoXSLT = "iedu.xslt"; break;
                    case 23: archivoXSLT = "ventavehiculos11.xslt"; break;
                    case 24: archivoXSLT = "terceros11.xslt"; break;
                    case 25: archivoXSLT = "Pagos10.xslt"; break;
                    case 26: archivoXSLT = "detallista.xslt"; break;
                    case 27: archivoXSLT = "ecc12.xslt"; break;
                    case 28: archivoXSLT = "consumodeCombustibles11.xslt"; break;
                    case 29: archivoXSLT = "GastosHidrocarburos10.xslt"; break;
                    case 30: archivoXSLT = "IngresosHidrocarburos.xslt"; break;
                    case 31: archivoXSLT = "cadenaoriginal_3_3.xslt"; break;
                    case 32: archivoXSLT = "cadenaoriginal_3_3c.xslt"; break;
                    default: return true;
                }

                // Si no existe el archivo XLST se crea con informacion leida del ensamblado
                if (!System.IO.File.Exists(M.Combine(xsltUbic, archivoXSLT)))
                {
                    try
                    {
                        using (Stream input1 = new FileStream(M.Combine(xsltUbic, archivoXSLT), FileMode.Create))
                        {
                            // A missing resource yields a null stream. CopyTo then throws and the
                            // method returns false, after an empty file has been created by
                            // FileMode.Create.
                            Stream input = assembly.GetManifestResourceStream("EVVOLIO.xslt." + archivoXSLT);
                            input.CopyTo(input1);
                        }
                    }
                    catch (Exception ex5)
                    {
                        System.Console.WriteLine("Error al crear el archivo XSLT: " + M.Combine(xsltUbic, archivoXSLT) + "\n" + ex5.Message);
                        return false;
                    }
                }
            }
            return true;
        }
		/// <summary>
        /// Eliminar archivos
        /// </summary>
        /// <param name="archivoEliminar">Archivo a borrar</param>
        /// <returns>True en caso de que sea eliminado, falso en caso contrario.</returns>
        private static bool subEliminarArchio(string archivoEliminar)
        {
            try
            {
                File.Delete(archivoEliminar);
                return true;
            }
            catch (Exception ex)
            {
                System.Console.WriteLine("No fue posible eliminar el archivo: " + archivoEliminar + "\n" + ex.Message);
            }
            return false;
        }
		/// <summary>
		/// Only ASCII and other Unicode decimal digits pass. An empty string returns false through
		/// Any.
		/// </summary>
		static bool IsNumber(string s)
        {
            foreach (char c in s)
            {
                if (char.IsDigit(c) == false)
                {
                    return false;
                }
            }
            return s.Any();
        }
		/// <summary>
        /// Creación de nombres de los recursos del ensamblado
        /// </summary>
        /// <param name="assembly">Ensamblado actual</param>
        /// <param name="advertencias">Mensajes</param>
        /// <returns>Cadena de nombres de recursos</returns>
        private static string[] GetEnsambladoNombresDeLosRecursos(Assembly assembly, [In] [Out] string advertencias)
        {
            try
            {
                string[] arrNames = assembly.GetManifestResourceNames();
                return arrNames;
            }
            catch (Exception ex)
            {
                advertencias = "Error al cargar los datos del ensamblado. " + ex.Message;
                return new string[] { "ACE.CFDI.xslt.cadenaoriginal_3_3.xslt" };
            }
        }
        /// <summary>
        /// Sequential identifiers for invoice complements, starting at 0 with utilerias. The
        /// retention complements start at 101, so new invoice members added before Dividendos do
        /// not shift the retention values.
        /// </summary>
        public enum CFDI_Complementos
        {
            /// <summary>
            /// Utilerias
            /// </summary>
            utilerias,
            /// <summary>
            /// Estado de cuenta combustible 1.1
            /// </summary>
            ecc11,
            /// <summary>
            /// Donatarias 1.1
            /// </summary>
            donat11,
            /// <summary>
            /// Divisas
            /// </summary>
            divisas,
            /// <summary>
            /// Impuestos Locales
            /// </summary>
            implocal,
            /// <summary>
            /// Leyendas Fiscales
            /// </summary>
            leyendasFisc,
            /// <summary>
            /// Plataformas que ofrecen financiamiento colectivo
            /// </summary>
            pfic,
            /// <summary>
            /// Turista o pasajero extranjero
            /// </summary>
            TuristaPasajeroExtranjero,
            /// <summary>
            /// Nómina
            /// </summary>
            nomina12,
            /// <summary>
            /// Comprobantes emitidos por instituciones que componen el sistema financiero y organismos gubernamentales
            /// </summary>
            cfdiregistrofiscal,
            /// <summary>
            /// Pago en especie
            /// </summary>
            pagoenespecie,
            /// <summary>
            /// Aerolíneas
            /// </summary>
            aerolineas,
            /// <summary>
            /// Vales De despensa
            /// </summary>
            valesdedespensa,
            /// <summary>
            /// Consumo de combustibles
            /// </summary>
            consumodecombustibles,
            /// <summary>
            /// Notarios públicos
            /// </summary>
            notariospublicos,
            /// <summary>
            /// Vehículo usado
            /// </summary>
            vehiculousado,
            /// <summary>
            /// Servicios parciales construcción
            /// </summary>
            servicioparcialconstruccion,
            /// <summary>
            /// "Renovación y sustitución de vehículos vehículo que se adquiere
            /// </summary>
            renovacionysustitucionvehiculos,
            /// <summary>
            /// Certificado de destrucción
            /// </summary>
            certificadodedestruccion,
            /// <summary>
            /// Obras de artes y antigüedades
            /// </summary>
            obrasarteantiguedades,
            /// <summary>
            /// Comercio exterior 1.1
            /// </summary>
            ComercioExterior11,
            /// <summary>
            /// Ine 1.1
            /// </summary>
            ine11,
            /// <summary>
            /// Instituciones educativas 1.1
            /// </summary>
            iedu,
            /// <summary>
            /// venta de vehículos 1.1
            /// </summary>
            ventavehiculos11,
            /// <summary>
            /// Por cuenta de terceros 1.1
            /// </summary>
            terceros11,
            /// <summary>
            /// Recepción de pagos 1.0
            /// </summary>
            Pagos10,
            detallista,
            /// <summary>
            /// Estado de cuenta combustible 1.2
            /// </summary>
            ecc12,
            /// <summary>
            /// Consumo de combustibles 1.1
            /// </summary>
            consumodeCombustibles11,
            /// <summary>
            /// Gastos en hidrocarburos 1.0
            /// </summary>
            GastosHidrocarburos10,
            /// <summary>
            /// Ingresos en hidrocarburos 1.0
            /// </summary>
            IngresosHidrocarburos,
            /// <summary>
            /// Información aduanera
            /// </summary>
            InformacionAduanera,
            /// <summary>
            /// Carta Porte 2.0
            /// </summary>
            CartaPorte20,
			Pagos20,
			ComercioExterior20,
			CartaPorte30,
			CartaPorte31,
			/// <summary>
			/// The explicit 101 sets the retention range. Members after it continue 102, 103 and so
			/// on, and Pagosaextranjeros is 108.
			/// </summary>
			Dividendos = 101, EnajenacionAcciones, Arrendamientoenfideicomiso, Fideicomisonoempresarial,
			Intereses, Intereseshipotecarios, Operacionesconderivados, Pagosaextranjeros, PlanesDeRetiro11,
			Premios, SectorFinanciero, ServiciosPlataformasTecnologicas
		}
		/// <summary>
		/// Bit flags for the complements of one document. Several later members reuse values of
		/// earlier ones: pagos20 = 1 = ninguno, ComercioExterior20 = 2 = donat10, cartaDePorte30 =
		/// 4 = divisas, donat11 = 8 = implocal, cartaDePorte31 = 16 = leyendasFisc. HasFlag cannot
		/// tell the members of each pair apart. For example, a value built from ninguno reports
		/// HasFlag(pagos20) as true. cartaDePorte20 = 1 &lt;&lt; 31 is the sign bit of int, so the
		/// enum value is negative.
		/// </summary>
		[Flags]
        public enum Complementos
        {
            /// <summary>
            /// Ninguno
            /// </summary>
            ninguno = 1,
            /// <summary>
            /// Donatarias 1.0
            /// http://www.sat.gob.mx/donat
            /// http://www.sat.gob.mx/sitio_internet/cfd/donat/donat10.xsd
            /// </summary>
            donat10 = 2,
            /// <summary>
            /// Divisas
            /// http://www.sat.gob.mx/divisas
            /// http://www.sat.gob.mx/sitio_internet/cfd/divisas/divisas.xsd
            /// </summary>
            divisas = 4,
            /// <summary>
            /// Impuestos locales
            /// implocal:ImpuestosLocales
            /// http://www.sat.gob.mx/implocal
            /// http://www.sat.gob.mx/sitio_internet/cfd/implocal/implocal.xsd
            /// </summary>
            implocal = 8,
            /// <summary>
            /// Leyendas fiscales
            /// leyendasFisc:LeyendasFiscales
            /// http://www.sat.gob.mx/leyendasFiscales
            /// http://www.sat.gob.mx/sitio_internet/cfd/leyendasFiscales/leyendasFisc.xsd
            /// </summary>
            leyendasFisc = 16,
            /// <summary>
            /// Plataformas financiamiento colectivo
            /// http://www.sat.gob.mx/pfic
            /// http://www.sat.gob.mx/sitio_internet/cfd/pfic/pfic.xsd
            /// </summary>
            pfic = 32,
            /// <summary>
            /// Turista / pasajero extranjero
            /// http://www.sat.gob.mx/TuristaPasajeroExtranjero
            /// http://www.sat.gob.mx/sitio_internet/cfd/TuristaPasajeroExtranjero/TuristaPasajeroExtranjero.xsd
            /// </summary>
            TuristaPasajeroExtranjero = 64,
            /// <summary>
            /// Nómina
            /// nomina12:Nomina
            /// http://www.sat.gob.mx/nomina12
            /// http://www.sat.gob.mx/sitio_internet/cfd/nomina/nomina12.xsd
            /// </summary>
            nomina12 = 128,
            /// <summary>
            /// Comprobantes emitidos por entidades financieras y otros
            /// http://www.sat.gob.mx/cfdiregistrofiscal
            /// http://www.sat.gob.mx/sitio_internet/cfd/cfdiregistrofiscal/cfdiregistrofiscal.xsd
            /// </summary>
            cfdiregistrofiscal = 256,
            /// <summary>
            /// Pago en especie
            /// http://www.sat.gob.mx/pagoenespecie
            /// http://www.sat.gob.mx/sitio_internet/cfd/pagoenespecie/pagoenespecie.xsd
            /// </summary>
            pagoenespecie = 512,
            /// <summary>
            /// Aerolíneas
            /// http://www.sat.gob.mx/aerolineas
            /// http://www.sat.gob.mx/sitio_internet/cfd/aerolineas/aerolineas.xsd
            /// </summary>
            aerolineas = 1024,
            /// <summary>
            /// Vales de despensa
            /// http://www.sat.gob.mx/valesdedespensa
            /// http://www.sat.gob.mx/sitio_internet/cfd/valesdedespensa/valesdedespensa.xsd
            /// </summary>
            valesdedespensa = 2048,
            /// <summary>
            /// Consumo de combustibles
            /// http://www.sat.gob.mx/consumodecombustibles
            /// http://www.sat.gob.mx/sitio_internet/cfd/consumodecombustibles/consumodecombustibles.xsd
            /// </summary>
            consumodecombustibles = 4096,
            /// <summary>
            /// Notarios públicos
            /// notariospublicos:NotariosPublicos
            /// http://www.sat.gob.mx/notariospublicos
            /// http://www.sat.gob.mx/sitio_internet/cfd/notariospublicos/notariospublicos.xsd
            /// </summary>
            notariospublicos = 8192,
            /// <summary>
            /// Vehículo usado
            /// vehiculousado:VehiculoUsado
            /// http://www.sat.gob.mx/vehiculousado
            /// http://www.sat.gob.mx/sitio_internet/cfd/vehiculousado/vehiculousado.xsd
            /// </summary>
            vehiculousado = 16384,
            /// <summary>
            /// Servicio parcial de construcción
            /// servicioparcial:parcialesconstruccion
            /// http://www.sat.gob.mx/servicioparcialconstruccion
            /// http://www.sat.gob.mx/sitio_internet/cfd/servicioparcialconstruccion/servicioparcialconstruccion.xsd
            /// </summary>
            servicioparcialconstruccion = 32768,
            /// <summary>
            /// Renovación y sustitución de vehículos
            /// http://www.sat.gob.mx/renovacionysustitucionvehiculos
            /// http://www.sat.gob.mx/sitio_internet/cfd/renovacionysustitucionvehiculos/renovacionysustitucionvehiculos.xsd
            /// </summary>
            renovacionysustitucionvehiculos = 65536,
            /// <summary>
            /// Certificado de destrucción
            /// http://www.sat.gob.mx/certificadodedestruccion
            /// http://www.sat.gob.mx/sitio_internet/cfd/certificadodedestruccion/certificadodedestruccion.xsd
            /// </summary>
            certificadodedestruccion = 131072,
            /// <summary>
            /// Obras de artes y antigüedades
            /// http://www.sat.gob.mx/obrasarteantiguedades
            /// http://www.sat.gob.mx/sitio_internet/cfd/obrasarteantiguedades/obrasarteantiguedades.xsd
            /// </summary>
            obrasarteantiguedades = 262144,
            /// <summary>
            /// Comercio exterior
            /// cce11:ComercioExterior
            /// http://www.sat.gob.mx/ComercioExterior11
            /// http://www.sat.gob.mx/sitio_internet/cfd/ComercioExterior11/ComercioExterior11.xsd
            /// </summary>
            ComercioExterior11 = 524288,
            /// <summary>
            /// INE
            /// ine:INE
            /// http://www.sat.gob.mx/ine
            /// http://www.sat.gob.mx/sitio_internet/cfd/ine/ine11.xsd
            /// </summary>
            ine11 = 1048576,
            /// <summary>
            /// Instituciones educativas
            /// iedu:instEducativas
            /// http://www.sat.gob.mx/iedu
            /// http://www.sat.gob.mx/sitio_internet/cfd/iedu/iedu.xsd
            /// </summary>
            iedu = 2097152,
            /// <summary>
            /// Venta de vehículos
            /// http://www.sat.gob.mx/ventavehiculos
            /// http://www.sat.gob.mx/sitio_internet/cfd/ventavehiculos/ventavehiculos.xsd
            /// </summary>
            ventavehiculos11 = 4194304,
            /// <summary>
            /// Por cuenta de terceros
            /// terceros:PorCuentadeTerceros
            /// http://www.sat.gob.mx/terceros
            /// http://www.sat.gob.mx/sitio_internet/cfd/terceros/terceros11.xsd
            /// </summary>
            terceros11 = 8388608,
            /// <summary>
            /// Recepción de pagos
            /// pago10:Pagos
            /// http://www.sat.gob.mx/Pagos
            /// http://www.sat.gob.mx/sitio_internet/cfd/Pagos/Pagos10.xsd
            /// </summary>
            Pagos10 = 16777216,
            detallista = 33554432,
            /// <summary>
            /// Estado de cuenta combustibles
            /// ecc12:EstadoDeCuentaCombustible
            /// http://www.sat.gob.mx/EstadoDeCuentaCombustible12
            /// http://www.sat.gob.mx/sitio_internet/cfd/EstadoDeCuentaCombustible/ecc12.xsd
            /// </summary>
            ecc12 = 67108864,
            /// <summary>
            /// Consumo de combustibles
            /// cfc:ConsumoDeCombustibles
            /// http://www.sat.gob.mx/ConsumoDeCombustibles11
            /// http://www.sat.gob.mx/sitio_internet/cfd/ConsumoDeCombustibles11/ConsumoDeCombustibles11.xsd
            /// </summary>
            consumodeCombustibles11 = 134217728,
            /// <summary>
            /// Gastos en hidrocarburos
            /// http://www.sat.gob.mx/GastosHidrocarburos10
            /// http://www.sat.gob.mx/sitio_internet/cfd/GastosHidrocarburos10/GastosHidrocarburos10.xsd
            /// </summary>
            GastosHidrocarburos10 = 268435456,
            /// <summary>
            /// Ingresos en hidrocarburos
            /// ih:IngresosHidrocarburos
            /// http://www.sat.gob.mx/IngresosHidrocarburos10
            /// http://www.sat.gob.mx/sitio_internet/cfd/IngresosHidrocarburos10/IngresosHidrocarburos10.xsd
            /// </summary>
            IngresosHidrocarburos = 536870912,
            /// <summary>
            /// Estado de cuenta de combustibles CFDI 1.1
            /// ecc:EstadoDeCuentaCombustible
            /// http://www.sat.gob.mx/EstadoDeCuentaCombustible
            /// http://www.sat.gob.mx/sitio_internet/cfd/EstadoDeCuentaCombustible/ecc11.xsd
            /// </summary>
            ecc11 = 1073741824,
            /// <summary>
            /// CartaPorte 2.0
            /// cartaporte20:CartaPorte
            /// http://www.sat.gob.mx/CartaPorte20
            /// http://www.sat.gob.mx/sitio_internet/cfd/CartaPorte/CartaPorte20.xsd
            /// </summary>
            cartaDePorte20 = 1 << 31,
			/// <summary>
            /// Pagos
            /// pago20:Pagos
            /// http://www.sat.gob.mx/Pagos20
            /// http://www.sat.gob.mx/sitio_internet/cfd/Pagos/Pagos20.xsd
            /// </summary>
            pagos20 = 1,
			/// <summary>
            /// Comercio exterior 2.0
            /// cce20:ComercioExterior
            /// http://www.sat.gob.mx/ComercioExterior20
            /// http://www.sat.gob.mx/sitio_internet/cfd/ComercioExterior20/ComercioExterior20.xsd
            /// </summary>
            ComercioExterior20 = 2,
			/// <summary>
            /// CartaPorte 3.0
            /// cartaporte30:CartaPorte
            /// http://www.sat.gob.mx/CartaPorte30
            /// http://www.sat.gob.mx/sitio_internet/cfd/CartaPorte/CartaPorte30.xsd
            /// </summary>
            cartaDePorte30 = 4,
			/// <summary>
            /// Donatarias 1.1
            /// donat:Donatarias
            /// http://www.sat.gob.mx/donat
            /// http://www.sat.gob.mx/sitio_internet/cfd/donat/donat11.xsd
            /// </summary>
            donat11 = 8,
			/// <summary>
            /// CartaPorte 3.1
            /// cartaporte31:CartaPorte
            /// http://www.sat.gob.mx/CartaPorte31
            /// http://www.sat.gob.mx/sitio_internet/cfd/CartaPorte/CartaPorte31.xsd
            /// </summary>
            cartaDePorte31 = 16,

        }
        /// <summary>
        /// Estado del perfil de seleccion del CFDI
        /// </summary>
        public enum EstadoCfdi
        {
            /// <summary>
            /// Pre-Verificar
            /// </summary>
            PreVer,
            /// <summary>
            /// Enviar por timbrar
            /// </summary>
            EnProceso,
            /// <summary>
            /// Ya está timbrado
            /// </summary>
            Timbrado,
            /// <summary>
            /// No se procesó
            /// </summary>
            Rechazado,
            /// <summary>
            /// Cancelado por SAT
            /// </summary>
            Cancelado,
            /// <summary>
            /// Cancelación pendiente
            /// </summary>
            EnCancelación,
            /// <summary>
            /// Cancelación de SAT motivo rechazo
            /// </summary>
            CancelaciónRechazada
        }
    }
}
