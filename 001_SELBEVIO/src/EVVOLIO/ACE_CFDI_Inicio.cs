/*
 * Defines plain result and response holders for sealing, stamping and loading a
 * TimbreFiscalDigital, for both Comprobante invoices and TalriNex retention documents. It also
 * defines a static Windows Forms entry class that runs the stamping path on fixed test data. Main
 * sets up visual styles, builds the test payroll invoice and checks the test certificate and key
 * with GarleTia.SelloDigital.CSD_Verificar. timbrar builds the same data and hands it, with a
 * configuration from the caller, to SeltaVia.CreaXML. Each CargarDatosPrueba builder reads the
 * .cer file first, because the certificate number it yields becomes the invoice's NoCertificado,
 * so that file must exist before any invoice can be built.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace EVVOLIO
{
    /// <summary>
    /// Result of a stamping attempt: the Comprobante and its Nomina payroll complement together
    /// with the TimbreFiscalDigital and a timbrado flag for whether a stamp was obtained.
    /// </summary>
    public class IResultadoTimbrado
    {

        public Comprobante comprobante { set; get; }
        public Nomina nomina { set; get; }
        public TimbreFiscalDigital timbreFiscalDigital { get; set; }
        public bool timbrado { get; set; }

    }
    /// <summary>
    /// Stamp response that holds the stamp twice, as a TimbreFiscalDigital object and as the plain
    /// string timbre, next to the timbrado flag.
    /// </summary>
    public class IRespuestaTimbrado
    {
        public TimbreFiscalDigital timbreFiscalDigital { set; get; }
        public string timbre { set; get; }
        public bool timbrado { set; get; }
    }
    /// <summary>
    /// Output of sealing: the sealed Comprobante, its XML as text in xmlString, a warnings string,
    /// and three strings that name a temporary file, a temporary location and a temporary XML.
    /// </summary>
    public class IResultadoSellado
    {
        public Comprobante comprobante { set; get; }
        public string archivoTemp { set; get; }
        public string advertencias { set; get; }
        public string xmlString { set; get; }
        public string xmlUbicTemp { set; get; }
        public string xmlTemp { set; get; }
    }
    /// <summary>
    /// Retentions counterpart of IResultadoSellado: it carries a TalriNex.Retenciones.Retenciones
    /// document instead of a Comprobante, plus its XML text and the CadenaOriginal string, and has
    /// no temporary-file fields.
    /// </summary>
    public class IResultadoSellado_Retenciones
    {
        public TalriNex.Retenciones.Retenciones retenciones { set; get; }
        public string xmlString { set; get; }
        public string CadenaOriginal { set; get; }
    }

    /// <summary>
    /// Result of loading a TimbreFiscalDigital for a Comprobante, with warning text and the
    /// timbrado flag.
    /// </summary>
    public class IRespuestaCargarTimbreFiscalDigital
    {
        public Comprobante comprobante { set; get; }
        public TimbreFiscalDigital timbreFiscalDigital { set; get; }
        public string advertencias { set; get; }
        public bool timbrado { set; get; }

    }
    /// <summary>
    /// Same shape as IRespuestaCargarTimbreFiscalDigital, but the document is a retentions document
    /// held in retencion.
    /// </summary>
    public class IRespuestaCargarTimbreFiscalDigital_Retenciones
    {
        public TalriNex.Retenciones.Retenciones retencion { set; get; }
        public TimbreFiscalDigital timbreFiscalDigital { set; get; }
        public string advertencias { set; get; }
        public bool timbrado { set; get; }
    }
    /// <summary>
    /// Response of an asynchronous stamping request: warnings, the stamp as a string and the
    /// timbrado flag. Unlike IRespuestaTimbrado it has no parsed TimbreFiscalDigital.
    /// </summary>
    public class IRespuestaTimbradoAdvansAsync
    {
        public string advertencias { set; get; }
        public string timbre { set; get; }
        public bool timbrado { set; get; }
    }
    public static class ACE_CFDI_Inicio
    {
        /// <summary>
        /// Main entry point for the application.
        /// </summary>
        /// 
        [STAThread]
        static void Main()
        {
            // Both Windows Forms settings must run before any window or message box is created.
            // SetCompatibleTextRenderingDefault throws InvalidOperationException once a window
            // exists.
            System.Windows.Forms.Application.EnableVisualStyles();
            System.Windows.Forms.Application.SetCompatibleTextRenderingDefault(false);

            // These three instances are replaced or left as they are. The certificate and the
            // payroll complement are overwritten by the out arguments of CargarDatosPrueba3 on the
            // next statement.
            SELBEVIO.Certificado certificado = new SELBEVIO.Certificado();
            Nomina nomina = new Nomina();
            TimbreFiscalDigital timbreFiscalDigital = new TimbreFiscalDigital();

            // CargarDatosPrueba3 reads the .cer file from disk while it builds the data. This call
            // sits before the try block, so an exception raised here is not handled by the catch
            // below and ends Main.
            Comprobante comprobante = CargarDatosPrueba3(out certificado, out nomina);
            // The file name embeds the local time as yyyyMMddHHmmss. For example, 2019-05-15
            // 14:35:12 gives PruebaCFDI_20190515143512.xml. Runs in different seconds get
            // different names, but two runs in the same second produce the same path.
            string rutaArchivo = System.IO.Path.Combine("C:\\Facturas\\Pruebas", "PruebaCFDI_" + System.DateTime.Now.ToString("yyyyMMddHHmmss") + ".xml");
            
            try
            {
                // These assignments repeat the directory, file names and password that
                // CargarDatosPrueba3 already placed on the certificate.
                certificado.Ubic = @"C:\Facturas\Advans\csd";
                certificado.Cer = @"30001000000300023708.cer";
                certificado.Key = @"30001000000300023708.key";
                certificado.Contraseña = "12345678a";

                short tipo;
                string rfc;
                // CSD_Verificar receives the full .cer and .key paths plus the password and
                // returns an rfc string and a short tipo through out parameters. Any exception it
                // raises is shown in the error message box below.
                GarleTia.SelloDigital.CSD_Verificar(Path.Combine(certificado.Ubic, certificado.Cer), Path.Combine(certificado.Ubic, certificado.Key), certificado.Contraseña, out rfc, out tipo);


            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(ex.Message, "Generación de Comprobante Fiscal Digital a través de Internet", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Builds the same test payroll invoice as Main and passes it to SeltaVia.CreaXML together
        /// with the certificate, the payroll complement and the caller's configCFDI, receiving a
        /// TimbreFiscalDigital through the out argument. Failure is reported only through a message
        /// box, since the method returns nothing to its caller.
        /// </summary>
        public static void timbrar(SELBEVIO.CFDI_Configuracion configCFDI)
        {
            SELBEVIO.Certificado certificado = new SELBEVIO.Certificado();
            Nomina nomina = new Nomina();
            TimbreFiscalDigital timbreFiscalDigital = new TimbreFiscalDigital();
            // As in Main, the data builder runs outside the try block, so a missing or unreadable
            // certificate file throws out of timbrar instead of showing the message box.
            Comprobante comprobante = CargarDatosPrueba3(out certificado, out nomina);
            string rutaArchivo = System.IO.Path.Combine("C:\\Facturas\\Pruebas", "PruebaCFDI_" + System.DateTime.Now.ToString("yyyyMMddHHmmss") + ".xml");
            try
            {
                // CreaXML returns false to signal failure. Its literal arguments (0, the key
                // string, true and the empty string) are passed through unchanged, and their
                // meaning lies inside CreaXML.
                if (!SeltaVia.CreaXML(0, comprobante, certificado,
                    rutaArchivo, "API_KEY_PLACEHOLDER",
                    true, "", nomina, configCFDI, out timbreFiscalDigital))
                {
                    // The failure box shows an empty message text, so only its title and error
                    // icon tell the user that generation failed.
                    System.Windows.Forms.MessageBox.Show("",
                        "Generación de Comprobante Fiscal Digital a través de Internet",
                        System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                }

            }
            catch (Exception ex)
            {
                // Exceptions thrown by CreaXML are caught here and shown by their Message only.
                // The inner exception and the stack trace are not displayed.
                System.Windows.Forms.MessageBox.Show(ex.Message, "Generación de Comprobante Fiscal Digital a través de Internet", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Carga de datos de prueba 1
        /// </summary>
        private static Comprobante CargarDatosPrueba1(out SELBEVIO.Certificado certificado)
        {
            // Builds a one-concept income invoice with no payroll complement, so only the
            // certificate comes back through out. The certificate fields are filled before any
            // invoice field because the invoice needs the certificate number.
            certificado = new SELBEVIO.Certificado();
            certificado.Ubic = @"C:\Facturas\Advans\csd";
            certificado.Cer = @"30001000000300023708.cer";
            certificado.Key = @"30001000000300023708.key";
            certificado.Contraseña = "12345678a";

            string inicio, terminacion, serie, numero;
            // leerCER reads the .cer file at Ubic combined with Cer and returns four strings. All
            // four are copied onto the certificate, and numero also becomes c.NoCertificado, which
            // ties the invoice to this certificate.
            GarleTia.SelloDigital.leerCER(System.IO.Path.Combine(certificado.Ubic, certificado.Cer), out inicio, out terminacion, out serie, out numero);
            certificado.Inicio = inicio;
            certificado.Terminacion = terminacion;
            certificado.Serie = serie;
            certificado.Numero = numero;


            Comprobante c = new Comprobante();
            c.Version = "3.3";
            c.Serie = "FA";
            c.Folio = "79";
            // The fixed date and time 2019-05-13 14:35:12 go through GarleTia.fecha.fechaT, so
            // every run produces the same Fecha value.
            c.Fecha = GarleTia.fecha.fechaT(new DateTime(2019, 05, 13).Add(new TimeSpan(14, 35, 12)));
            c.FormaPago = "02";
            c.NoCertificado = numero;
            c.CondicionesDePago = null;
            // SubTotal 244 equals the single concept's Importe. Total 283.04 = 244 + 39.04 of
            // transferred tax, with Descuento 0.
            c.SubTotal = 244M;
            c.Descuento = 0M;
            c.Total = 283.04M;
            c.Moneda = "MXN";
            c.TipoCambio = 1M;
            c.TipoDeComprobante = "I";
            c.MetodoPago = "PUE";
            c.LugarExpedicion = "39300";
            c.Confirmacion = null;

            c.Emisor = new ComprobanteEmisor();
            c.Emisor.Nombre = "** -A- EMPRESA DE PRUEBA, SA DE CV";
            c.Emisor.RegimenFiscal = "603";
            c.Emisor.Rfc = "AAA010101AAA";


            c.Receptor = new ComprobanteReceptor();
            c.Receptor.Nombre = "csdc, csd csdcs";
            c.Receptor.Rfc = "XAXX010101000";
            c.Receptor.UsoCFDI = "P01";

            List<ComprobanteConcepto> conceptos = new List<ComprobanteConcepto>();
            ComprobanteConcepto c_001 = new ComprobanteConcepto();
            c_001.NoIdentificacion = "1449";
            c_001.Cantidad = 2;
            c_001.ValorUnitario = 122;
            // 244000000 × 0.000001m = 244.000000, which equals Cantidad 2 × ValorUnitario 122.
            // Multiplying by the six-decimal literal gives the decimal a scale of six places.
            c_001.Importe = 244000000 * .000001m;
            c_001.ClaveProdServ = "53111600";
            c_001.Descripcion = "PIEL SHEDRON";
            c_001.Unidad = "Pares";
            c_001.ClaveUnidad = "PR";

            ComprobanteConceptoImpuestos c_001_impuestos = new ComprobanteConceptoImpuestos();
            List<ComprobanteConceptoImpuestosTraslado> c_001_impuestos_traslados = new List<ComprobanteConceptoImpuestosTraslado>();
            // The transfer reuses the concept's Importe as Base. Its Importe 39040000 × 0.000001 =
            // 39.04 is 244 × 0.16, the rate given in TasaOCuota.
            c_001_impuestos_traslados.Add(new ComprobanteConceptoImpuestosTraslado()
            {
                Base = c_001.Importe, //Depende
                TipoFactor = "Tasa",
                Impuesto = "002",
                TasaOCuota = .160000M, //Depende
                Importe = 39040000 * .000001M
            });

            c_001_impuestos.Traslados = c_001_impuestos_traslados.ToArray();
            c_001.Impuestos = c_001_impuestos;
            conceptos.Add(c_001);
            c.Conceptos = conceptos.ToArray();

            ComprobanteImpuestos c_impuestos = new ComprobanteImpuestos();
            // The invoice-level tax totals repeat the single concept transfer, 39.04 at rate 0.16.
            // They have to change together with the concept amounts for the invoice to stay
            // internally consistent.
            c_impuestos.TotalImpuestosTrasladados = 39.04M;

            List<ComprobanteImpuestosTraslado> c_impuestos_traslados = new List<ComprobanteImpuestosTraslado>();
            c_impuestos_traslados.Add(new ComprobanteImpuestosTraslado()
            {
                TipoFactor = "Tasa",
                Impuesto = "002",
                TasaOCuota = .160000M, //depende
                Importe = 39.04M

            });

            c_impuestos.Traslados = c_impuestos_traslados.ToArray();
            c.Impuestos = c_impuestos;


            List<ComprobanteComplemento> complementos = new List<ComprobanteComplemento>();
            ComprobanteComplemento compleTimbre = new ComprobanteComplemento();

            return c;


        }

        /// <summary>
        /// Carga de datos de prueba 2
        /// </summary>
        private static Comprobante CargarDatosPrueba2(out SELBEVIO.Certificado certificado, out Nomina nomina)
        {
            // Builds a payroll invoice with one concept, and a payroll complement with one
            // perception and one deduction. The certificate is set up exactly as in
            // CargarDatosPrueba1.
            certificado = new SELBEVIO.Certificado();
            certificado.Ubic = @"C:\Facturas\Advans\csd";
            certificado.Cer = @"30001000000300023708.cer";
            certificado.Key = @"30001000000300023708.key";
            certificado.Contraseña = "12345678a";

            string inicio, terminacion, serie, numero;
            GarleTia.SelloDigital.leerCER(System.IO.Path.Combine(certificado.Ubic, certificado.Cer), out inicio, out terminacion, out serie, out numero);
            certificado.Inicio = inicio;
            certificado.Terminacion = terminacion;
            certificado.Serie = serie;
            certificado.Numero = numero;


            Comprobante c = new Comprobante();
            c.Version = "3.3";
            c.Serie = "NOM";
            c.Folio = "93";
            c.Fecha = GarleTia.fecha.fechaT(new DateTime(2019, 05, 15).Add(new TimeSpan(14, 35, 12)));
            c.FormaPago = "99";
            c.NoCertificado = numero;
            c.CondicionesDePago = null;
            // Descuento 208.07 is the single ISR deduction, and Total 2971.87 = SubTotal 3179.94 −
            // 208.07.
            c.SubTotal = 3179.94M;
            c.Descuento = 208.07M;
            c.Total = 2971.87M;
            c.Moneda = "MXN";
            c.TipoCambio = 1M;
            c.TipoDeComprobante = "N";
            c.MetodoPago = "PUE";
            c.LugarExpedicion = "67114";
            c.Confirmacion = null;

            c.Emisor = new ComprobanteEmisor();
            c.Emisor.Nombre = "[D] EMPRESA DE PRUEBA, SA DE CV";
            c.Emisor.RegimenFiscal = "601"; //Necesario Ejemplo 601,603
            c.Emisor.Rfc = "AAA010101AAA";

            c.Receptor = new ComprobanteReceptor();
            c.Receptor.Nombre = "lopez, maria";
            c.Receptor.Rfc = "BAJF541014RB3";
            c.Receptor.UsoCFDI = "P01";

            List<ComprobanteConcepto> conceptos = new List<ComprobanteConcepto>();
            ComprobanteConcepto c_001 = new ComprobanteConcepto();
            c_001.NoIdentificacion = null;
            c_001.Cantidad = 1;
            // The single concept carries the whole perceptions total as both ValorUnitario and
            // Importe, with Cantidad 1 and the deduction total as its Descuento.
            c_001.ValorUnitario = 3179.94M;
            c_001.Importe = 3179.94M;
            c_001.Descuento = 208.07M;
            c_001.ClaveProdServ = "84111505";
            c_001.Descripcion = "Pago de nómina";
            c_001.Unidad = null;
            c_001.ClaveUnidad = "ACT";
            conceptos.Add(c_001);

            c.Conceptos = conceptos.ToArray();

            // The payroll complement is returned to the caller through the out parameter. Nothing
            // here attaches it to the comprobante, so the caller must pass both along.
            nomina = new Nomina();

            nomina.Version = "1.2";
            nomina.TipoNomina = "O";
            nomina.FechaPago = "2019-03-01";
            nomina.FechaInicialPago = "2019-03-01";
            nomina.FechaFinalPago = "2019-03-01";
            nomina.NumDiasPagados = 194.170M;
            nomina.TotalPercepciones = 3179.94M;
            nomina.TotalDeducciones = 208.07M;
            nomina.TotalOtrosPagos = 0M;

            nomina.Emisor = new NominaEmisor();
            nomina.Emisor.Curp = null;
            nomina.Emisor.RegistroPatronal = "000000";
            nomina.Emisor.RfcPatronOrigen = null;

            nomina.Receptor = new NominaReceptor();
            nomina.Receptor.Curp = "MEGC721104HBSNRR09";
            nomina.Receptor.NumSeguridadSocial = "4210025587";
            nomina.Receptor.FechaInicioRelLaboral = "2015-11-23";
            nomina.Receptor.Antigüedad = "P170W";
            nomina.Receptor.TipoContrato = "03";
            nomina.Receptor.TipoJornada = "01";
            nomina.Receptor.TipoRegimen = "02";
            nomina.Receptor.NumEmpleado = "16";
            nomina.Receptor.Departamento = "SOPORTE";
            nomina.Receptor.Puesto = "ASESOR";
            nomina.Receptor.RiesgoPuesto = "99";
            nomina.Receptor.PeriodicidadPago = "10";
            nomina.Receptor.CuentaBancaria = null;
            nomina.Receptor.SalarioBaseCotApor = 0.00M;
            nomina.Receptor.SalarioDiarioIntegrado = 185.44M;
            nomina.Receptor.ClaveEntFed = "JAL";

            nomina.Percepciones = new NominaPercepciones();
            // TotalGravado 1912.59 + TotalExento 1267.35 = 3179.94. That sum matches TotalSueldos,
            // TotalPercepciones and the gravado and exento amounts of the single perception.
            nomina.Percepciones.TotalSueldos = 3179.94M;
            nomina.Percepciones.TotalSeparacionIndemnizacion = 0M;
            nomina.Percepciones.TotalJubilacionPensionRetiro = 0M;
            nomina.Percepciones.TotalGravado = 1912.59M;
            nomina.Percepciones.TotalExento = 1267.35M;

            List<NominaPercepcionesPercepcion> percepciones = new List<NominaPercepcionesPercepcion>();
            NominaPercepcionesPercepcion percepciones_1 = new NominaPercepcionesPercepcion();
            percepciones_1.TipoPercepcion = "003";
            percepciones_1.Clave = "015-0545-545444";
            percepciones_1.Concepto = "Participación de los Trabajadores en las Utilidades";
            percepciones_1.ImporteGravado = 1912.59M;
            percepciones_1.ImporteExento = 1267.35M;
            percepciones.Add(percepciones_1);

            nomina.Percepciones.Percepcion = percepciones.ToArray();


            nomina.Deducciones = new NominaDeducciones();
            // TotalImpuestosRetenidos, the single deduction's Importe and nomina.TotalDeducciones
            // are all 208.07. That is also the invoice Descuento.
            nomina.Deducciones.TotalImpuestosRetenidos = 208.07M;
            List<NominaDeduccionesDeduccion> deducciones = new List<NominaDeduccionesDeduccion>();
            NominaDeduccionesDeduccion deducciones_1 = new NominaDeduccionesDeduccion();
            deducciones_1.TipoDeduccion = "002";
            deducciones_1.Clave = "015-0545-545444";
            deducciones_1.Concepto = "ISR";
            deducciones_1.Importe = 208.07M;
            deducciones.Add(deducciones_1);

            nomina.Deducciones.Deduccion = deducciones.ToArray();
            return c;
        }

        /// <summary>
        /// Same base invoice and payroll data as CargarDatosPrueba2, with the other payment
        /// included in the invoice amounts. It adds EntidadSNCF,
        /// Sindicalizado, Banco, SubContratacion, AccionesOTitulos, HorasExtra,
        /// JubilacionPensionRetiro, SeparacionIndemnizacion, OtrosPagos and Incapacidades, so those
        /// optional nodes are populated. Main and timbrar both use this builder.
        /// </summary>
        private static Comprobante CargarDatosPrueba3(out SELBEVIO.Certificado certificado, out Nomina nomina)
        {
            certificado = new SELBEVIO.Certificado();
            certificado.Ubic = @"C:\Facturas\Advans\csd";
            certificado.Cer = @"30001000000300023708.cer";
            certificado.Key = @"30001000000300023708.key";
            certificado.Contraseña = "12345678a";

            string inicio, terminacion, serie, numero;
            // The certificate is read exactly as in the other builders, and numero again becomes
            // NoCertificado below.
            GarleTia.SelloDigital.leerCER(System.IO.Path.Combine(certificado.Ubic, certificado.Cer), out inicio, out terminacion, out serie, out numero);
            certificado.Inicio = inicio;
            certificado.Terminacion = terminacion;
            certificado.Serie = serie;
            certificado.Numero = numero;


            Comprobante c = new Comprobante();
            c.Version = "3.3";
            c.Serie = "NOM";
            c.Folio = "93";
            c.Fecha = GarleTia.fecha.fechaT(new DateTime(2019, 05, 15).Add(new TimeSpan(14, 35, 12)));
            c.FormaPago = "99";
            c.NoCertificado = numero;
            c.CondicionesDePago = null;
            c.SubTotal = 4725.53M;
            c.Descuento = 208.07M;
            // 3179.94 of perceptions plus 1545.59 of other payments gives 4725.53, and
            // 4725.53 − 208.07 = 4517.46, matching the payroll totals below.
            c.Total = 4517.46M;
            c.Moneda = "MXN";
            c.TipoCambio = 1M;
            c.TipoDeComprobante = "N";
            c.MetodoPago = "PUE";
            c.LugarExpedicion = "67114";
            c.Confirmacion = null;

            c.Emisor = new ComprobanteEmisor();
            c.Emisor.Nombre = "[D] EMPRESA DE PRUEBA, SA DE CV";
            c.Emisor.RegimenFiscal = "601"; //Necesario Ejemplo 601,603
            c.Emisor.Rfc = "AAA010101AAA";

            c.Receptor = new ComprobanteReceptor();
            c.Receptor.Nombre = "lopez, maria";
            c.Receptor.Rfc = "BAJF541014RB3";
            c.Receptor.UsoCFDI = "P01";

            List<ComprobanteConcepto> conceptos = new List<ComprobanteConcepto>();
            ComprobanteConcepto c_001 = new ComprobanteConcepto();
            c_001.NoIdentificacion = null;
            c_001.Cantidad = 1;
            // The concept value now includes other payments: 4725.53 = 3179.94 in perceptions +
            // 1545.59 from the single OtroPago.
            c_001.ValorUnitario = 4725.53M;
            c_001.Importe = 4725.53M;
            c_001.Descuento = 208.07M;
            c_001.ClaveProdServ = "84111505";
            c_001.Descripcion = "Pago de nómina";
            c_001.Unidad = null;
            c_001.ClaveUnidad = "ACT";
            conceptos.Add(c_001);

            c.Conceptos = conceptos.ToArray();

            nomina = new Nomina();

            nomina.Version = "1.2";
            nomina.TipoNomina = "O";
            nomina.FechaPago = "2019-03-01";
            nomina.FechaInicialPago = "2019-03-01";
            nomina.FechaFinalPago = "2019-03-01";
            nomina.NumDiasPagados = 194.170M;
            nomina.TotalPercepciones = 3179.94M;
            nomina.TotalDeducciones = 208.07M;
            // TotalOtrosPagos 1545.59 is the Importe of the only OtroPago built further down.
            // Changing one without the other breaks the SubTotal sum noted above.
            nomina.TotalOtrosPagos = 1545.59M;

            nomina.Emisor = new NominaEmisor();
            nomina.Emisor.Curp = null;
            nomina.Emisor.RegistroPatronal = "000000";
            nomina.Emisor.RfcPatronOrigen = null;
            // Fills the optional EntidadSNCF node with OrigenRecurso and MontoRecursoPropio.
            // Neither value enters any of the invoice or payroll totals.
            nomina.Emisor.EntidadSNCF = new NominaEmisorEntidadSNCF()
            {
                OrigenRecurso="IF",
                MontoRecursoPropio=25000.00M
            };

            nomina.Receptor = new NominaReceptor();
            nomina.Receptor.Curp = "MEGC721104HBSNRR09";
            nomina.Receptor.NumSeguridadSocial = "4210025587";
            nomina.Receptor.FechaInicioRelLaboral = "2015-11-23";
            nomina.Receptor.Antigüedad = "P170W";
            nomina.Receptor.TipoContrato = "03";
            nomina.Receptor.Sindicalizado = "Sí";
            nomina.Receptor.TipoJornada = "01";
            nomina.Receptor.TipoRegimen = "02";
            nomina.Receptor.NumEmpleado = "16";
            nomina.Receptor.Departamento = "SOPORTE";
            nomina.Receptor.Puesto = "ASESOR";
            nomina.Receptor.RiesgoPuesto = "99";
            nomina.Receptor.PeriodicidadPago = "10";
            nomina.Receptor.Banco = "072";
            nomina.Receptor.CuentaBancaria = null;
            nomina.Receptor.SalarioBaseCotApor = 0.00M;
            nomina.Receptor.SalarioDiarioIntegrado = 185.44M;
            nomina.Receptor.ClaveEntFed = "JAL";
            // The list is converted at once into a one-element SubContratacion array.
            // PorcentajeTiempo is stored as the decimal 0.85.
            nomina.Receptor.SubContratacion = new List<NominaReceptorSubContratacion>
                {
                    new NominaReceptorSubContratacion
                    {
                        RfcLabora= "XEXX010101000",
                        PorcentajeTiempo= .85M
                    }
                }.ToArray();

            nomina.Percepciones = new NominaPercepciones();
            nomina.Percepciones.TotalSueldos = 3179.94M;
            nomina.Percepciones.TotalSeparacionIndemnizacion = 0M;
            nomina.Percepciones.TotalJubilacionPensionRetiro = 0M;
            nomina.Percepciones.TotalGravado = 1912.59M;
            nomina.Percepciones.TotalExento = 1267.35M;

            List<NominaPercepcionesPercepcion> percepciones = new List<NominaPercepcionesPercepcion>();
            NominaPercepcionesPercepcion percepciones_1 = new NominaPercepcionesPercepcion();
            percepciones_1.TipoPercepcion = "003";
            percepciones_1.Clave = "015-0545-545444";
            percepciones_1.Concepto = "Participación de los Trabajadores en las Utilidades";
            percepciones_1.ImporteGravado = 1912.59M;
            percepciones_1.ImporteExento = 1267.35M;
            percepciones.Add(percepciones_1);

            // The stock and overtime details hang off percepciones_1, but their amounts do not
            // enter TotalSueldos, TotalGravado or TotalExento. Those totals still add up the
            // single perception only.
            NominaPercepcionesPercepcionAccionesOTitulos aot = new NominaPercepcionesPercepcionAccionesOTitulos();
            aot.PrecioAlOtorgarse = 12.12M;
            aot.ValorMercado = 18.55M;
            percepciones_1.AccionesOTitulos = aot;

            List<NominaPercepcionesPercepcionHorasExtra> horasExtras = new List<NominaPercepcionesPercepcionHorasExtra>();
            NominaPercepcionesPercepcionHorasExtra horasExtras_1 = new NominaPercepcionesPercepcionHorasExtra();
            horasExtras_1.Dias= 2;
            horasExtras_1.TipoHoras = "02";
            horasExtras_1.HorasExtra = 3;
            horasExtras_1.ImportePagado = 150.26M;
            horasExtras.Add(horasExtras_1);

            percepciones_1.HorasExtra = horasExtras.ToArray();
            // The perception array is built only after AccionesOTitulos and HorasExtra have been
            // set on percepciones_1.
            nomina.Percepciones.Percepcion = percepciones.ToArray();

            nomina.Percepciones.JubilacionPensionRetiro = new NominaPercepcionesJubilacionPensionRetiro()
            {
                TotalUnaExhibicion= 5484.56M,
                TotalParcialidad= 46546.54M,
                MontoDiario= 210.55M,
                IngresoAcumulable= 54.56M,
                IngresoNoAcumulable= 454.53M   
            };

            nomina.Percepciones.SeparacionIndemnizacion = new NominaPercepcionesSeparacionIndemnizacion()
            {
                TotalPagado= 35665.51M,
                NumAñosServicio=5,
                UltimoSueldoMensOrd=554.53M,
                IngresoAcumulable = 151.5M,
                IngresoNoAcumulable= 54654.54M
            };

            nomina.Deducciones = new NominaDeducciones();
            nomina.Deducciones.TotalImpuestosRetenidos = 208.07M;
            List<NominaDeduccionesDeduccion> deducciones = new List<NominaDeduccionesDeduccion>();
            NominaDeduccionesDeduccion deducciones_1 = new NominaDeduccionesDeduccion();
            deducciones_1.TipoDeduccion = "002";
            deducciones_1.Clave = "015-0545-545444";
            deducciones_1.Concepto = "ISR";
            deducciones_1.Importe = 208.07M;
            deducciones.Add(deducciones_1);

            nomina.Deducciones.Deduccion = deducciones.ToArray();

            // The single OtroPago of 1545.59 is the amount that TotalOtrosPagos and the extra part
            // of SubTotal both add up.
            List<NominaOtroPago> otrosPagos = new List<NominaOtroPago>();
            NominaOtroPago otrosPagos_1 = new NominaOtroPago();
            otrosPagos_1.TipoOtroPago = "002";
            otrosPagos_1.Clave = "00101";
            otrosPagos_1.Concepto = "xxxx";
            otrosPagos_1.Importe = 1545.59M;
            otrosPagos.Add(otrosPagos_1);

            // SubsidioAlEmpleo and CompensacionSaldosAFavor are both attached to that same
            // OtroPago, and none of their amounts feed any total.
            otrosPagos_1.SubsidioAlEmpleo = new NominaOtroPagoSubsidioAlEmpleo()
            {
                SubsidioCausado = 65456.64M
            };


            otrosPagos_1.CompensacionSaldosAFavor = new NominaOtroPagoCompensacionSaldosAFavor()
            {
                SaldoAFavor=5445.48M,
                Año=2018,
                RemanenteSalFav=0M
            };





            nomina.OtrosPagos = otrosPagos.ToArray();



            // A single Incapacidad of 12 days with ImporteMonetario 5454.51. It does not change
            // any of the totals set above.
            List<NominaIncapacidad> incapacidades = new List<NominaIncapacidad>();
            NominaIncapacidad incapacidades_1 = new NominaIncapacidad();
            incapacidades_1.DiasIncapacidad = 12;
            incapacidades_1.TipoIncapacidad = "02";
            incapacidades_1.ImporteMonetario = 5454.51M;
            incapacidades.Add(incapacidades_1);

            nomina.Incapacidades = incapacidades.ToArray();

            // Only the comprobante is returned. The certificate and the nomina reach the caller
            // through the out parameters, and both Main and timbrar take all three.
            return c;
        }
    }
}
