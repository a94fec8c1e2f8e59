// Stand-in for the servers the program calls around a CFDI, all on one HttpListener at
// http://127.0.0.1:<port>/ (the path does not matter: the Body's first element names the operation):
//  - the PAC's (Advans) stamping service, RPC/encoded SOAP 1.1, urn:advanswsdl: timbrar, timbrar2,
//    timbrar3, timbrar4, timbrarRetencion, timbrarRetencion2, cancelar, cancelarRetencion,
//    consultar, consultar_cfdi, consultar_hora;
//  - the PAC's cancellation service, RPC/encoded, urn:advans-cfdi-cancelacion: Cancelar,
//    ConsultarEstado, ConsultarAutorizacionesPendientes, AutorizarCancelacion,
//    ConsultarDocumentosRelacionados;
//  - SAT's CFDI status service, document/literal, http://tempuri.org/: Consulta.
// It stamps for real (TimbreFiscalDigital 1.1 signed with a key and certificate it makes at start)
// and keeps what it stamped in memory and in <folder> (<UUID>.xml, the state in <UUID>.estado,
// its certificate in pac.cer); cancellations and queries act on those records.
// Usage: mono PAC.exe <port> <folder> <api key> [<api key> ...]
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml.Linq;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.OpenSsl;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;

namespace PAC
{
    /// <summary>A stamped CFDI and the state of its cancellation.</summary>
    class Registro
    {
        public string Uuid, Cfdi, Timbre, Sello, Emisor, Receptor, Total;
        public List<string> Relacionados;
        public string Estado = "Vigente", EstatusCancelacion = "", Acuse = "", IdSolicitud = "";
        /// <summary>As SAT: above 1,000 and not to the general public, the receptor must accept the cancellation.</summary>
        public bool ConAceptacion => Program.Num(Total) > 1000m && Receptor != "XAXX010101000";
    }

    static class Program
    {
        const string RfcPac = "AAA010101AAA";
        static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/", Xsi = "http://www.w3.org/2001/XMLSchema-instance",
            Tfd = "http://www.sat.gob.mx/TimbreFiscalDigital", Advans = "urn:advanswsdl", Cancela = "urn:advans-cfdi-cancelacion",
            Tempuri = "http://tempuri.org/", SatAcuse = "http://schemas.datacontract.org/2004/07/Sat.Cfdi.Negocio.ConsultaCfdi.Servicio";
        static readonly Dictionary<string, Registro> registros = new Dictionary<string, Registro>(StringComparer.OrdinalIgnoreCase);
        static readonly object candado = new object();
        static HashSet<string> apiKeys;
        static string carpeta, noCertificado;
        static AsymmetricKeyParameter llave;

        static void Main(string[] args)
        {
            if (args.Length < 3) { Console.Error.WriteLine("uso: PAC.exe <puerto> <carpeta> <api key> [<api key> ...]"); Environment.Exit(2); }
            carpeta = args[1];
            apiKeys = new HashSet<string>(args.Skip(2));
            Directory.CreateDirectory(carpeta);
            foreach (var f in Directory.GetFiles(carpeta, "*.xml"))
            {
                var r = Leer(File.ReadAllText(f));
                var estado = Path.ChangeExtension(f, ".estado");
                if (File.Exists(estado))
                {
                    var e = XElement.Load(estado);
                    r.Estado = (string)e.Attribute("Estado"); r.EstatusCancelacion = (string)e.Attribute("EstatusCancelacion");
                    r.IdSolicitud = (string)e.Attribute("IdSolicitud"); r.Acuse = e.Value;
                }
                registros[r.Uuid] = r;
            }
            CrearCertificado();
            var http = new HttpListener();
            http.Prefixes.Add("http://127.0.0.1:" + int.Parse(args[0]) + "/");
            http.Start();
            Console.WriteLine("PAC stand-in en http://127.0.0.1:" + args[0] + "/, certificado " + noCertificado);
            while (true)
            {
                var ctx = http.GetContext();
                ThreadPool.QueueUserWorkItem(_ => Atender(ctx));
            }
        }

        /// <summary>Its own certificate: RSA 2048, a 20-digit number as SAT's (the serial is the digits' ASCII).</summary>
        static void CrearCertificado()
        {
            var gen = new RsaKeyPairGenerator();
            gen.Init(new KeyGenerationParameters(new SecureRandom(), 2048));
            var par = gen.GenerateKeyPair();
            llave = par.Private;
            noCertificado = "3" + DateTime.Now.ToString("yyMMddHHmmss") + new Random().Next(1000000, 9999999);
            var c = new X509V3CertificateGenerator();
            var nombre = new X509Name("CN=PAC de pruebas, O=PAC de pruebas, 2.5.4.45=" + RfcPac);
            c.SetSerialNumber(new BigInteger(1, Encoding.ASCII.GetBytes(noCertificado)));
            c.SetIssuerDN(nombre); c.SetSubjectDN(nombre); c.SetPublicKey(par.Public);
            c.SetNotBefore(DateTime.UtcNow.AddDays(-1)); c.SetNotAfter(DateTime.UtcNow.AddYears(4));
            File.WriteAllBytes(Path.Combine(carpeta, "pac.cer"), c.Generate(new Asn1SignatureFactory("SHA256WITHRSA", llave)).GetEncoded());
        }

        static void Atender(HttpListenerContext ctx)
        {
            string respuesta; int status = 200;
            try
            {
                XDocument req;
                using (var r = new StreamReader(ctx.Request.InputStream, Encoding.UTF8)) req = XDocument.Parse(r.ReadToEnd());
                var body = req.Root.Element(Soap + "Body");
                var op = body.Elements().First();
                XElement Param(XElement e) // an RPC/encoded part may point (href="#id") to a sibling of the operation
                {
                    var href = (string)e.Attribute("href");
                    return href == null ? e : body.Elements().First(x => (string)x.Attribute("id") == href.Substring(1));
                }
                var p = op.Elements().ToDictionary(e => e.Name.LocalName, Param);
                lock (candado)
                {
                    if (op.Name.Namespace == Advans) respuesta = OpAdvans(op.Name.LocalName, k => p.TryGetValue(k, out var v) ? v.Value : "");
                    else if (op.Name.Namespace == Cancela) respuesta = OpCancelacion(op.Name.LocalName, p.Values.First());
                    else if (op.Name == Tempuri + "Consulta") respuesta = ConsultaSAT((string)op.Elements().First());
                    else throw new InvalidOperationException("Operación desconocida: " + op.Name);
                }
            }
            catch (Exception ex)
            {
                status = 500;
                respuesta = Sobre(new XElement(Soap + "Fault", new XElement("faultcode", "soap:Server"), new XElement("faultstring", ex.Message)), false);
            }
            var bytes = Encoding.UTF8.GetBytes(respuesta);
            ctx.Response.StatusCode = status;
            ctx.Response.ContentType = "text/xml; charset=utf-8";
            ctx.Response.ContentLength64 = bytes.Length;
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
            ctx.Response.Close();
        }

        static string Sobre(XElement contenido, bool encoded)
        {
            var b = new XElement(Soap + "Body", contenido);
            if (encoded) b.SetAttributeValue(Soap + "encodingStyle", "http://schemas.xmlsoap.org/soap/encoding/");
            var env = new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", Soap), new XAttribute(XNamespace.Xmlns + "xsi", Xsi),
                new XAttribute(XNamespace.Xmlns + "xsd", "http://www.w3.org/2001/XMLSchema"), b);
            return "<?xml version=\"1.0\" encoding=\"utf-8\"?>" + env.ToString(SaveOptions.DisableFormatting);
        }

        /// <summary>An RPC/encoded answer: &lt;op Response&gt;&lt;ret xsi:type="tns:tipo"&gt; with one member per field.</summary>
        static string Rpc(XNamespace ns, string op, string ret, string tipo, params (string, object)[] campos)
        {
            var r = new XElement(ret, new XAttribute(Xsi + "type", "tns:" + tipo));
            foreach (var (n, v) in campos)
                r.Add(new XElement(n, new XAttribute(Xsi + "type", v is int ? "xsd:int" : "xsd:string"), v ?? ""));
            return Sobre(new XElement(ns + (op + "Response"), new XAttribute(XNamespace.Xmlns + "tns", ns), r), true);
        }

        // ---------------------------------------------------------------- Advans stamping service
        static string OpAdvans(string op, Func<string, string> p)
        {
            if (op == "consultar_hora") return Rpc(Advans, op, "return", "RespuestaConsultaHora", ("Hora", Ahora()));
            bool timbrar = op.StartsWith("timbrar"), cancelar = op.StartsWith("cancelar");
            string tipo = timbrar ? "RespuestaTimbre" : cancelar ? "RespuestaCancelacion" : "RespuestaConsulta";
            string Res(string code, string msg, string dato = "", string cfdi = "") => timbrar
                ? Rpc(Advans, op, "return", tipo, ("Code", code), ("Message", msg), ("Timbre", dato), ("CFDI", cfdi))
                : Rpc(Advans, op, "return", tipo, ("Code", code), ("Message", msg), ("Acuse", dato));
            if (!apiKeys.Contains(p("credential"))) return Res("300", "Usuario o API key no válidos");
            if (timbrar)
            {
                var (code, msg, r) = Timbrar(p(op.StartsWith("timbrarRetencion") ? "xml" : "cfdi"));
                return Res(code, msg, r?.Timbre ?? "", r?.Cfdi ?? "");
            }
            Registro reg;
            if (cancelar)
            {
                if (!registros.TryGetValue(p("uuid"), out reg)) return Res("205", "UUID no encontrado");
                if (!string.Equals(p("rfc_emisor"), reg.Emisor, StringComparison.OrdinalIgnoreCase))
                    return Res("203", "El RFC emisor '" + p("rfc_emisor") + "' no corresponde al emisor del CFDI");
                var (c, m) = Cancelar(reg, p("key"), p("cer"), p("motivo"), p("folio_sustitucion"), null, null);
                return Res(c.ToString(), m, c == 201 ? reg.Acuse : "");
            }
            if (op == "consultar" || op == "consultar_cfdi")
                return registros.TryGetValue(p("uuid"), out reg) ? Res("206", "CFDI encontrado", reg.Cfdi) : Res("205", "UUID no encontrado");
            throw new InvalidOperationException("Operación no atendida: " + op);
        }

        static string Ahora() => DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss");
        internal static decimal Num(string s) => decimal.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, out var d) ? d : -1m;

        /// <summary>Checks and stamps a CFDI (or retention document): the answer's code and message, and the record.</summary>
        static (string, string, Registro) Timbrar(string xml)
        {
            XDocument d;
            try { d = XDocument.Parse(xml, LoadOptions.PreserveWhitespace); }
            catch (Exception ex) { return ("301", "XML mal formado: " + ex.Message, null); }
            var raiz = d.Root;
            string sello = (string)raiz.Attribute("Sello") ?? "";
            // Only checks that a Sello and a NoCertificado attribute are present. A PAC stamping
            // for SAT also verifies the seal against the issuer's certificate and the document's
            // original chain, but this stub never does, so any non-empty Sello passes.
            if (sello == "" || (string)raiz.Attribute("NoCertificado") == null) return ("302", "Sello mal formado o inválido", null);
            var previo = registros.Values.FirstOrDefault(x => x.Sello == sello);
            if (previo != null) return ("307", "El CFDI contiene un timbre previo", previo);
            if (raiz.Descendants(Tfd + "TimbreFiscalDigital").Any()) return ("307", "El CFDI contiene un timbre previo", null);
            string sFecha = (string)raiz.Attribute("Fecha") ?? (string)raiz.Attribute("FechaExp") ?? "";
            if (!DateTime.TryParseExact(sFecha.Length >= 19 ? sFecha.Substring(0, 19) : sFecha, "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, out var fecha)
                || fecha > DateTime.Now.AddMinutes(1) || fecha < DateTime.Now.AddHours(-72))
                return ("401", "Fecha y hora de generación fuera de rango: " + sFecha, null);

            string uuid = Guid.NewGuid().ToString().ToUpperInvariant(), fechaT = Ahora();
            var tfd = new XElement(Tfd + "TimbreFiscalDigital", new XAttribute(XNamespace.Xmlns + "tfd", Tfd),
                new XAttribute(Xsi + "schemaLocation", "http://www.sat.gob.mx/TimbreFiscalDigital http://www.sat.gob.mx/sitio_internet/cfd/TimbreFiscalDigital/TimbreFiscalDigitalv11.xsd"),
                new XAttribute("Version", "1.1"), new XAttribute("UUID", uuid), new XAttribute("FechaTimbrado", fechaT),
                new XAttribute("RfcProvCertif", RfcPac), new XAttribute("SelloCFD", sello), new XAttribute("NoCertificadoSAT", noCertificado),
                new XAttribute("SelloSAT", Firmar("||1.1|" + uuid + "|" + fechaT + "|" + RfcPac + "|" + sello + "|" + noCertificado + "||")));
            if (raiz.GetNamespaceOfPrefix("xsi") == null) tfd.Add(new XAttribute(XNamespace.Xmlns + "xsi", Xsi));
            var comp = raiz.Element(raiz.Name.Namespace + "Complemento");
            if (comp == null)
            {
                comp = new XElement(raiz.Name.Namespace + "Complemento");
                var addenda = raiz.Element(raiz.Name.Namespace + "Addenda");
                if (addenda != null) addenda.AddBeforeSelf(comp); else raiz.Add(comp);
            }
            comp.Add(tfd);
            var reg = Leer("<?xml version=\"1.0\" encoding=\"utf-8\"?>" + raiz.ToString(SaveOptions.DisableFormatting));
            registros[uuid] = reg;
            File.WriteAllText(Path.Combine(carpeta, uuid + ".xml"), reg.Cfdi);
            return ("200", "Comprobante timbrado satisfactoriamente", reg);
        }

        /// <summary>The record of a stamped CFDI (CFDI 3.3/4.0 or Retenciones 2.0).</summary>
        static Registro Leer(string cfdi)
        {
            var raiz = XDocument.Parse(cfdi, LoadOptions.PreserveWhitespace).Root;
            var ns = raiz.Name.Namespace;
            var tfd = raiz.Descendants(Tfd + "TimbreFiscalDigital").First();
            var rfcR = raiz.Element(ns + "Receptor")?.DescendantsAndSelf().Select(e => (string)e.Attribute("Rfc") ?? (string)e.Attribute("RfcR")).FirstOrDefault(v => v != null);
            return new Registro
            {
                Uuid = (string)tfd.Attribute("UUID"), Cfdi = cfdi, Timbre = tfd.ToString(SaveOptions.DisableFormatting),
                Sello = (string)raiz.Attribute("Sello"), Receptor = rfcR ?? "",
                Emisor = (string)raiz.Element(ns + "Emisor")?.Attribute("Rfc") ?? (string)raiz.Element(ns + "Emisor")?.Attribute("RfcE") ?? "",
                Total = (string)raiz.Attribute("Total") ?? (string)raiz.Element(ns + "Totales")?.Attribute("MontoTotOperacion") ?? "0",
                Relacionados = raiz.Descendants().Where(e => e.Name.LocalName.StartsWith("Cfdi") && e.Name.LocalName.Contains("Relacionado"))
                                   .Select(e => (string)e.Attribute("UUID")).Where(u => u != null).ToList()
            };
        }

        static string Firmar(string cadena)
        {
            var s = SignerUtilities.GetSigner("SHA256withRSA");
            s.Init(true, llave);
            var b = Encoding.UTF8.GetBytes(cadena);
            s.BlockUpdate(b, 0, b.Length);
            return Convert.ToBase64String(s.GenerateSignature());
        }

        static void Guardar(Registro r) => new XElement("Estado", new XAttribute("Estado", r.Estado), new XAttribute("EstatusCancelacion", r.EstatusCancelacion),
            new XAttribute("IdSolicitud", r.IdSolicitud), r.Acuse).Save(Path.Combine(carpeta, r.Uuid + ".estado"));

        /// <summary>The RFC of a CSD given as PEM certificate and PEM private key, or null when they are unreadable or do not match.</summary>
        static string RfcCsd(string keyPem, string cerPem)
        {
            try
            {
                var cert = new X509CertificateParser().ReadCertificate(Encoding.ASCII.GetBytes(cerPem));
                object o = new PemReader(new StringReader(keyPem)).ReadObject();
                var priv = (RsaKeyParameters)(o is AsymmetricCipherKeyPair par ? par.Private : o);
                if (!((RsaKeyParameters)cert.GetPublicKey()).Modulus.Equals(priv.Modulus)) return null;
                var rfc = cert.SubjectDN.GetValueList(new Org.BouncyCastle.Asn1.DerObjectIdentifier("2.5.4.45")).Cast<string>().FirstOrDefault() ?? "";
                return rfc.Split('/')[0].Trim().ToUpperInvariant();
            }
            catch { return null; }
        }

        /// <summary>A cancellation asked by the issuer with its CSD: 201 when taken, else the refusal.</summary>
        static (int, string) Cancelar(Registro r, string keyPem, string cerPem, string motivo, string folio, string rfcReceptor, string total)
        {
            var rfc = RfcCsd(keyPem, cerPem);
            if (rfc == null) return (305, "El certificado y la llave privada no son válidos o no corresponden");
            if (rfc != r.Emisor.ToUpperInvariant()) return (203, "El CSD no corresponde al emisor del CFDI");
            if (!string.IsNullOrEmpty(rfcReceptor) && !rfcReceptor.Equals(r.Receptor, StringComparison.OrdinalIgnoreCase)) return (205, "El RFC receptor no corresponde al CFDI");
            if (!string.IsNullOrEmpty(total) && Num(total) != Num(r.Total)) return (205, "El total no corresponde al CFDI");
            if (!new[] { "01", "02", "03", "04" }.Contains(motivo)) return (400, "Motivo de cancelación no válido: " + motivo);
            if (motivo == "01" && !registros.ContainsKey(folio ?? "")) return (400, "El folio de sustitución no es un CFDI timbrado");
            if (r.Estado == "Cancelado" || r.EstatusCancelacion == "En proceso") return (202, "UUID previamente cancelado o con solicitud de cancelación");
            r.IdSolicitud = Guid.NewGuid().ToString();
            // The acuse here is a plain, unsigned element that the stub builds itself, whereas
            // SAT's cancellation acknowledgment is an XML document that SAT signs.
            r.Acuse = new XElement("Acuse", new XAttribute("Fecha", Ahora()), new XAttribute("RfcEmisor", r.Emisor), new XAttribute("IdSolicitud", r.IdSolicitud),
                new XElement("Folios", new XElement("UUID", r.Uuid), new XElement("EstatusUUID", "201"), new XElement("Motivo", motivo))).ToString(SaveOptions.DisableFormatting);
            // A request that needs acceptance stays En proceso until AutorizarCancelacion answers
            // it. SAT treats a request that the receptor leaves unanswered for 72 hours as
            // accepted, but this stub never changes the state on its own.
            if (r.ConAceptacion) r.EstatusCancelacion = "En proceso";
            else { r.Estado = "Cancelado"; r.EstatusCancelacion = "Cancelado sin aceptación"; }
            Guardar(r);
            return (201, r.ConAceptacion ? "Solicitud de cancelación recibida, en espera de la aceptación del receptor" : "UUID cancelado");
        }

        // ---------------------------------------------------------------- Advans cancellation service
        static string OpCancelacion(string op, XElement req)
        {
            string P(string n) => (string)req.Elements().FirstOrDefault(e => e.Name.LocalName == n) ?? "";
            string apiKey = P("ApiKey"), keyPem = P("PrivateKeyPem"), cerPem = P("PublicKeyPem");
            string ret = op == "Cancelar" ? "CancelarResponse" : op == "AutorizarCancelacion" ? "SimpleResponse" : op + "Response";
            string Res(int code, string msg, params (string, object)[] mas) => Rpc(Cancela, op, ret, ret, new[] { ("Code", (object)code), ("Message", (object)msg) }.Concat(mas).ToArray());
            if (apiKey != "" ? !apiKeys.Contains(apiKey) : RfcCsd(keyPem, cerPem) == null) return Res(300, "API key o CSD no válidos");
            var rfc = RfcCsd(keyPem, cerPem);
            Registro r;
            switch (op)
            {
                case "Cancelar":
                    if (!registros.TryGetValue(P("Uuid"), out r)) return Res(205, "UUID no encontrado");
                    var (c, m) = Cancelar(r, keyPem, cerPem, P("Motivo"), P("FolioSustitucion"), P("RfcReceptor"), P("Total"));
                    return Res(c, m, ("Id", c == 201 ? r.IdSolicitud : ""), ("Detail", c == 201 ? r.EstatusCancelacion : ""));
                case "ConsultarEstado":
                    r = registros.Values.FirstOrDefault(x => x.Uuid.Equals(P("Id"), StringComparison.OrdinalIgnoreCase) || (x.IdSolicitud != "" && x.IdSolicitud == P("Id")));
                    if (r == null) return Res(205, "UUID o solicitud no encontrados");
                    return Res(200, r.Estado, ("AcuseSAT", r.Acuse), ("Detail", r.EstatusCancelacion == "" ? "Sin solicitud de cancelación" : r.EstatusCancelacion));
                case "ConsultarAutorizacionesPendientes":
                    if (rfc == null) return Res(305, "El certificado y la llave privada no son válidos o no corresponden");
                    var pendientes = registros.Values.Where(x => x.Receptor.Equals(rfc, StringComparison.OrdinalIgnoreCase) && x.EstatusCancelacion == "En proceso").Select(x => x.Uuid).ToList();
                    return Res(200, pendientes.Count == 0 ? "No hay solicitudes pendientes" : "Solicitudes pendientes: " + pendientes.Count, ("ListaFolios", string.Join("|", pendientes)));
                case "AutorizarCancelacion":
                    if (rfc == null) return Res(305, "El certificado y la llave privada no son válidos o no corresponden");
                    if (!registros.TryGetValue(P("Uuid"), out r)) return Res(205, "UUID no encontrado");
                    if (!rfc.Equals(r.Receptor, StringComparison.OrdinalIgnoreCase)) return Res(203, "Sólo el receptor del CFDI responde la solicitud");
                    if (r.EstatusCancelacion != "En proceso") return Res(404, "El CFDI no tiene una solicitud de cancelación pendiente");
                    if (P("Respuesta") == "Aceptacion") { r.Estado = "Cancelado"; r.EstatusCancelacion = "Cancelado con aceptación"; }
                    else if (P("Respuesta") == "Rechazo") r.EstatusCancelacion = "Solicitud rechazada";
                    else return Res(400, "Respuesta no válida (Aceptacion o Rechazo): " + P("Respuesta"));
                    Guardar(r);
                    return Res(200, "Respuesta registrada", ("Detail", r.EstatusCancelacion));
                case "ConsultarDocumentosRelacionados":
                    if (rfc == null) return Res(305, "El certificado y la llave privada no son válidos o no corresponden");
                    if (!registros.TryGetValue(P("Uuid"), out r)) return Res(205, "UUID no encontrado");
                    if (rfc != r.Emisor.ToUpperInvariant() && rfc != r.Receptor.ToUpperInvariant()) return Res(203, "El CSD no es del emisor ni del receptor del CFDI");
                    // Padre: the CFDIs that name this one among their related ones; hijo: those this one names.
                    var padres = registros.Values.Where(x => x.Relacionados.Contains(r.Uuid, StringComparer.OrdinalIgnoreCase)).Select(x => x.Uuid);
                    return Res(200, "Consulta de documentos relacionados", ("UuidPadre", string.Join("|", padres)), ("UuidHijo", string.Join("|", r.Relacionados)));
            }
            throw new InvalidOperationException("Operación no atendida: " + op);
        }

        // ---------------------------------------------------------------- SAT status service
        static string ConsultaSAT(string expresion)
        {
            var q = (expresion ?? "").TrimStart('?').Split('&').Select(s => s.Split(new[] { '=' }, 2)).Where(a => a.Length == 2)
                                     .ToDictionary(a => a[0].Trim().ToLowerInvariant(), a => a[1].Trim());
            string V(string k) => q.TryGetValue(k, out var v) ? v : "";
            registros.TryGetValue(V("id"), out var r);
            if (r != null && !(V("re").Equals(r.Emisor, StringComparison.OrdinalIgnoreCase) && V("rr").Equals(r.Receptor, StringComparison.OrdinalIgnoreCase) && Num(V("tt")) == Num(r.Total)))
                r = null;
            var acuse = new XElement(Tempuri + "ConsultaResult", new XAttribute(XNamespace.Xmlns + "a", SatAcuse),
                new XElement(SatAcuse + "CodigoEstatus", r == null ? "N - 602: Comprobante no encontrado." : "S - Comprobante obtenido satisfactoriamente."),
                new XElement(SatAcuse + "EsCancelable", r == null ? "" : r.ConAceptacion ? "Cancelable con aceptación" : "Cancelable sin aceptación"),
                new XElement(SatAcuse + "Estado", r == null ? "No Encontrado" : r.Estado),
                new XElement(SatAcuse + "EstatusCancelacion", r?.EstatusCancelacion ?? ""));
            return Sobre(new XElement(Tempuri + "ConsultaResponse", acuse), false);
        }
    }
}
