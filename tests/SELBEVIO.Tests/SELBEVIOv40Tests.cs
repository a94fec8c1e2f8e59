/*
 * Tests CFDI 4.0 sealing and stamp loading through SELBEVIOv40 against a shared CsdPrueba fixture.
 * xUnit creates one fixture for the class, so all tests share one folder and use distinct file
 * names. Factura builds a fixed, internally consistent invoice. Sellar seals it, which leaves the
 * XML and a .cad file holding the original string beside it. The stamp tests pass Sellar's result
 * (XML text and temporary paths) to CFDI_CargarTimbreFiscalDigital and then inspect the final XML
 * file.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using DALTANEX;
using Xunit;

namespace SELBEVIO.Tests
{
    public class SELBEVIOv40Tests : IClassFixture<CsdPrueba>
    {
        const string Schema = "http://www.sat.gob.mx/cfd/4 http://www.sat.gob.mx/sitio_internet/cfd/4/cfdv40.xsd";
        readonly CsdPrueba csd;

        public SELBEVIOv40Tests(CsdPrueba csd)
        {
            this.csd = csd;
        }

        /// <summary>
        /// Amounts agree: 16% transfer on 100 gives 16, 4% withholding gives 4, so Total is 100 +
        /// 16 - 4 = 112. The Emisor name has a double space on purpose.
        /// </summary>
        static Comprobante Factura(string numeroCertificado)
        {
            return new Comprobante
            {
                Serie = "A", Folio = "7", Fecha = "2024-01-15T10:30:00", FormaPago = "01", NoCertificado = numeroCertificado,
                SubTotal = 100m, Moneda = "MXN", Total = 112m, TipoDeComprobante = "I", Exportacion = "01",
                MetodoPago = "PUE", LugarExpedicion = "20000",
                Emisor = new ComprobanteEmisor { Rfc = "EKU9003173C9", Nombre = "ESCUELA  KEMPER & URGATE", RegimenFiscal = "601" },
                Receptor = new ComprobanteReceptor { Rfc = "XAXX010101000", Nombre = "PUBLICO EN GENERAL", DomicilioFiscalReceptor = "20000", RegimenFiscalReceptor = "616", UsoCFDI = "S01" },
                Conceptos = new[] { new ComprobanteConcepto {
                    ClaveProdServ = "01010101", Cantidad = 1m, ClaveUnidad = "H87", Descripcion = "Pieza", ValorUnitario = 100m, Importe = 100m, ObjetoImp = "02",
                    Impuestos = new ComprobanteConceptoImpuestos { Traslados = new[] { new ComprobanteConceptoImpuestosTraslado {
                        Base = 100m, Impuesto = "002", TipoFactor = "Tasa", TasaOCuota = 0.160000m, TasaOCuotaSpecified = true, Importe = 16m, ImporteSpecified = true } },
                    Retenciones = new[] { new ComprobanteConceptoImpuestosRetencion { Base = 100m, Impuesto = "001", TipoFactor = "Tasa", TasaOCuota = 0.040000m, Importe = 4m } } } } },
                Impuestos = new ComprobanteImpuestos {
                    TotalImpuestosRetenidos = 4m, TotalImpuestosRetenidosSpecified = true, TotalImpuestosTrasladados = 16m, TotalImpuestosTrasladadosSpecified = true,
                    Retenciones = new[] { new ComprobanteImpuestosRetencion { Impuesto = "001", Importe = 4m } },
                    Traslados = new[] { new ComprobanteImpuestosTraslado { Base = 100m, Impuesto = "002", TipoFactor = "Tasa", TasaOCuota = 0.160000m, TasaOCuotaSpecified = true, Importe = 16m, ImporteSpecified = true } } },
            };
        }

        /// <summary>
        /// Ubic carries the folder while Cer and Key are bare file names, so swapping key chooses
        /// which key file is used.
        /// </summary>
        Certificado Csd(string key)
        {
            return new Certificado { Ubic = csd.Carpeta, Cer = Path.GetFileName(csd.Cer), Key = Path.GetFileName(key), Contraseña = CsdPrueba.Contraseña };
        }

        IResultadoSellado Sellar(Comprobante c, string key, string archivo)
        {
            // archivo becomes the output path inside the fixture folder; every other argument is
            // the same for all tests that call this.
            return SELBEVIOv40.CFDI_CreaSello(c, Csd(key), Path.Combine(csd.Carpeta, archivo), 0, csd.Carpeta, Schema, "", 0, "", false, new CFDI_Configuracion(), null);
        }

        [Fact]
        public void CadenaOriginal_SigueElAnexo20()
        {
            // Only the .cad file written next to cadena.xml is checked. The expected string shows
            // the double space in the Emisor name collapsed to one, amounts without decimals and
            // rates with six.
            Sellar(Factura(CsdPrueba.Numero), csd.Key, "cadena.xml");
            // Sin Sello ni Certificado; en los Impuestos del comprobante, retenciones y su total antes que traslados.
            Assert.Equal("||4.0|A|7|2024-01-15T10:30:00|01|" + CsdPrueba.Numero + "|100|MXN|112|I|01|PUE|20000" +
                "|EKU9003173C9|ESCUELA KEMPER & URGATE|601|XAXX010101000|PUBLICO EN GENERAL|20000|616|S01" +
                "|01010101|1|H87|Pieza|100|100|02|100|002|Tasa|0.160000|16|100|001|Tasa|0.040000|4" +
                "|001|4|4|100|002|Tasa|0.160000|16|16||",
                File.ReadAllText(Path.Combine(csd.Carpeta, "cadena.cad")));
        }

        [Fact]
        public void CreaSello_SellaConElCsd()
        {
            // The number is read back from the certificate rather than taken from
            // CsdPrueba.Numero, so the first assertion proves that the serial round-trips to the
            // 20-digit text.
            GarleTia.SelloDigital.leerCER(csd.Cer, out _, out _, out _, out string numero);
            var r = Sellar(Factura(numero), csd.Key, "sellado.xml");
            var doc = new XmlDocument();
            doc.LoadXml(r.xmlString);
            XmlElement raiz = doc.DocumentElement;
            Assert.Equal(CsdPrueba.Numero, raiz.GetAttribute("NoCertificado"));
            Assert.Equal(Convert.ToBase64String(csd.Certificado.GetEncoded()), raiz.GetAttribute("Certificado"));
            // The seal must be a SHA256withRSA signature over the exact .cad contents, made with
            // the fixture key.
            Assert.True(csd.Verifica(File.ReadAllText(Path.Combine(csd.Carpeta, "sellado.cad")), raiz.GetAttribute("Sello")));
        }

        /// <summary>
        /// Cases: a wrong password on the matching key, and null meaning the unrelated key with the
        /// correct password.
        /// </summary>
        [Theory]
        [InlineData("otra", "contraseña")]
        [InlineData(null, "no corresponde")]
        public void CreaSello_RechazaCsdInvalido(string contraseña, string motivo)
        {
            var certificado = Csd(contraseña == null ? csd.KeyAjena : csd.Key);
            if (contraseña != null)
                certificado.Contraseña = contraseña;
            // Both failures come out as NullReferenceException whose message carries a general
            // sealing error plus the specific reason checked next.
            var ex = Assert.Throws<NullReferenceException>(() => SELBEVIOv40.CFDI_CreaSello(Factura(CsdPrueba.Numero), certificado,
                Path.Combine(csd.Carpeta, "invalido.xml"), 0, csd.Carpeta, Schema, "", 0, "", false, new CFDI_Configuracion(), null));
            Assert.Contains("Error al crear el Sello Digital del CFDI", ex.Message);
            Assert.Contains(motivo, ex.Message);
        }

        [Fact]
        public void CargarTimbreFiscalDigital_IncrustaElTimbre()
        {
            Comprobante c = Factura(CsdPrueba.Numero);
            string xml = Path.Combine(csd.Carpeta, "timbrado.xml");
            var r = Sellar(c, csd.Key, "timbrado.xml");
            // SelloCFD repeats the invoice's own seal so the stamp belongs to this comprobante.
            string timbre = "<tfd:TimbreFiscalDigital xmlns:tfd=\"http://www.sat.gob.mx/TimbreFiscalDigital\" " +
                "xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xsi:schemaLocation=\"http://www.sat.gob.mx/TimbreFiscalDigital " +
                "http://www.sat.gob.mx/sitio_internet/cfd/TimbreFiscalDigital/TimbreFiscalDigitalv11.xsd\" Version=\"1.1\" " +
                "UUID=\"6F1C4C02-2E43-4E5A-9C57-0A3F1B2C3D4E\" FechaTimbrado=\"2024-01-15T10:31:05\" RfcProvCertif=\"SPR190613I52\" " +
                "SelloCFD=\"" + r.comprobante.Sello + "\" NoCertificadoSAT=\"30001000000500003456\" SelloSAT=\"c2VsbG8=\"/>";
            // The stamp file sits beside the final XML with the .CFDI extension, given as a full
            // path.
            string archivoTimbre = Path.ChangeExtension(xml, "CFDI");
            File.WriteAllText(archivoTimbre, timbre);

            // fTimbrado is filled from the stamp's FechaTimbrado attribute, as the following
            // assertion shows.
            var t = SELBEVIOv40.CFDI_CargarTimbreFiscalDigital(r.comprobante, timbre, Schema, 0, new List<XmlElement>(), r.xmlString, xml,
                archivoTimbre, r.xmlUbicTemp, r.xmlTemp, r.archivoTemp, "", true, null, out DateTime fTimbrado);

            Assert.True(t.timbrado);
            Assert.Equal(new DateTime(2024, 1, 15, 10, 31, 5), fTimbrado);
            var doc = new XmlDocument();
            doc.Load(xml);
            var ns = new XmlNamespaceManager(doc.NameTable);
            ns.AddNamespace("cfdi", "http://www.sat.gob.mx/cfd/4");
            ns.AddNamespace("tfd", "http://www.sat.gob.mx/TimbreFiscalDigital");
            // The stamp must end up inside cfdi:Complemento of the root, with both namespaces
            // bound for the XPath.
            var tfd = (XmlElement)doc.SelectSingleNode("/cfdi:Comprobante/cfdi:Complemento/tfd:TimbreFiscalDigital", ns);
            Assert.Equal("6F1C4C02-2E43-4E5A-9C57-0A3F1B2C3D4E", tfd.GetAttribute("UUID"));
            Assert.Equal(r.comprobante.Sello, doc.DocumentElement.GetAttribute("Sello"));
            // A successful load removes the temporary file produced by sealing.
            Assert.False(File.Exists(r.archivoTemp));
        }

        [Fact]
        public void CargarTimbreFiscalDigital_NombreRelativoSeLeeDeLaCarpetaTemporal()
        {
            Comprobante c = Factura(CsdPrueba.Numero);
            string xml = Path.Combine(csd.Carpeta, "relativo.xml");
            var r = Sellar(c, csd.Key, "relativo.xml");
            string timbre = "<tfd:TimbreFiscalDigital xmlns:tfd=\"http://www.sat.gob.mx/TimbreFiscalDigital\" Version=\"1.1\" " +
                "UUID=\"0B4D6E21-7A35-4C8F-9E10-2F3A4B5C6D7E\" FechaTimbrado=\"2024-01-15T10:31:05\" RfcProvCertif=\"SPR190613I52\" " +
                "SelloCFD=\"" + r.comprobante.Sello + "\" NoCertificadoSAT=\"30001000000500003456\" SelloSAT=\"c2VsbG8=\"/>";
            // The stamping calls write the stamp under the temporary folder.
            File.WriteAllText(Path.Combine(r.xmlUbicTemp, "relativo.CFDI"), timbre);

            // A bare file name is passed here; the call finds it only because the file was written
            // under r.xmlUbicTemp.
            var t = SELBEVIOv40.CFDI_CargarTimbreFiscalDigital(r.comprobante, timbre, Schema, 0, new List<XmlElement>(), r.xmlString, xml,
                "relativo.CFDI", r.xmlUbicTemp, r.xmlTemp, r.archivoTemp, "", true, null, out DateTime fTimbrado);

            Assert.True(t.timbrado);
            Assert.Contains("0B4D6E21-7A35-4C8F-9E10-2F3A4B5C6D7E", File.ReadAllText(xml));
        }

        [Fact]
        public void CargarTimbreFiscalDigital_TimbreIlegibleNoSeIncrusta()
        {
            string xml = Path.Combine(csd.Carpeta, "ilegible.xml");
            var r = Sellar(Factura(CsdPrueba.Numero), csd.Key, "ilegible.xml");
            string archivoTimbre = Path.ChangeExtension(xml, "CFDI");
            // Well-formed XML that is not a TimbreFiscalDigital, so it cannot be read as a stamp.
            File.WriteAllText(archivoTimbre, "<Error>Sin timbre</Error>");

            var t = SELBEVIOv40.CFDI_CargarTimbreFiscalDigital(r.comprobante, "<Error>Sin timbre</Error>", Schema, 0, new List<XmlElement>(), r.xmlString, xml,
                archivoTimbre, r.xmlUbicTemp, r.xmlTemp, r.archivoTemp, "", true, null, out DateTime fTimbrado);

            Assert.False(t.timbrado);
            Assert.Contains("No fue posible deserializar el Timbre Fiscal Digital", t.advertencias);
            // After a failed load, the final XML path holds no file.
            Assert.False(File.Exists(xml));
        }
    }
}
