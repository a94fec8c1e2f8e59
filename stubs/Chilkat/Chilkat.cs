// Stand-in for the Chilkat .NET library (Chilkat.Cert, PublicKey, PrivateKey, Xml, Rsa): only the
// members that 002_ZalriLio/src/modChilkat.vb calls. The crypto is BouncyCastle's.
using System;
using System.IO;
using System.Text;
using System.Xml.Linq;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.OpenSsl;
using Org.BouncyCastle.Pkcs;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;

namespace Chilkat
{
    /// <summary>Error text of the last call, as Chilkat's objects keep it.</summary>
    public abstract class ChilkatObjeto : IDisposable
    {
        public string LastErrorText { get; protected set; } = "";
        public string LastErrorXml => new XElement("ChilkatLog", new XElement("Error", LastErrorText)).ToString(SaveOptions.DisableFormatting);
        public void Dispose() { }

        protected bool Intentar(Action accion)
        {
            LastErrorText = "";
            try { accion(); return true; }
            catch (Exception ex) { LastErrorText = ex.Message; return false; }
        }

        internal static string B64(BigInteger n) => Convert.ToBase64String(n.ToByteArrayUnsigned());
        internal static BigInteger Num(XElement e, string nombre) => new BigInteger(1, Convert.FromBase64String((string)e.Element(nombre)));

        /// <summary>The key as .NET's RSAKeyValue XML (Modulus, Exponent and, for a private key, the CRT parts).</summary>
        internal static string RsaXml(RsaKeyParameters k)
        {
            var x = new XElement("RSAKeyValue", new XElement("Modulus", B64(k.Modulus)), new XElement("Exponent", B64(k.Exponent)));
            if (k is RsaPrivateCrtKeyParameters p)
                x.Add(new XElement("P", B64(p.P)), new XElement("Q", B64(p.Q)), new XElement("DP", B64(p.DP)),
                      new XElement("DQ", B64(p.DQ)), new XElement("InverseQ", B64(p.QInv)), new XElement("D", B64(p.Exponent)));
            return x.ToString(SaveOptions.DisableFormatting);
        }
    }

    public class Cert : ChilkatObjeto
    {
        private X509Certificate cert;

        /// <summary>Loads a DER or PEM certificate.</summary>
        public bool LoadFromFile(string path) => Intentar(() =>
        {
            cert = new X509CertificateParser().ReadCertificate(File.ReadAllBytes(path));
            if (cert == null) throw new InvalidDataException("No es un certificado: " + path);
        });

        public bool ExportCertPemFile(string path) => Intentar(() =>
        {
            using (var w = new StreamWriter(path, false, new UTF8Encoding(false))) new PemWriter(w).WriteObject(cert);
        });

        public PublicKey ExportPublicKey() => cert == null ? null : new PublicKey((RsaKeyParameters)cert.GetPublicKey());
    }

    public class PublicKey : ChilkatObjeto
    {
        private readonly RsaKeyParameters key;
        internal PublicKey(RsaKeyParameters key) { this.key = key; }

        public bool SaveXmlFile(string path) => Intentar(() => File.WriteAllText(path, RsaXml(key)));
    }

    public class PrivateKey : ChilkatObjeto
    {
        private RsaPrivateCrtKeyParameters key;

        /// <summary>An encrypted PKCS#8 key (DER or PEM) opened with its password.</summary>
        public bool LoadPkcs8EncryptedFile(string path, string password) => Intentar(() =>
        {
            key = null;
            byte[] datos = File.ReadAllBytes(path);
            string texto = Encoding.ASCII.GetString(datos);
            if (texto.Contains("-----BEGIN")) datos = new PemReader(new StringReader(texto)).ReadPemObject().Content;
            key = (RsaPrivateCrtKeyParameters)PrivateKeyFactory.DecryptKey((password ?? "").ToCharArray(), datos);
        });

        /// <summary>An unencrypted PEM key: PKCS#8 (PRIVATE KEY) or PKCS#1 (RSA PRIVATE KEY).</summary>
        public bool LoadPemFile(string path) => Intentar(() =>
        {
            key = null;
            using (var r = File.OpenText(path))
            {
                object o = new PemReader(r).ReadObject();
                key = (RsaPrivateCrtKeyParameters)(o is AsymmetricCipherKeyPair par ? par.Private : o);
            }
        });

        public bool SavePkcs8PemFile(string path) => Intentar(() =>
        {
            using (var w = new StreamWriter(path, false, new UTF8Encoding(false)))
                new PemWriter(w).WriteObject(new Org.BouncyCastle.Utilities.IO.Pem.PemObject("PRIVATE KEY", PrivateKeyInfoFactory.CreatePrivateKeyInfo(key).GetEncoded()));
        });

        /// <summary>The key as RSAKeyValue XML; Nothing when no key is loaded.</summary>
        public string GetXml() => key == null ? null : RsaXml(key);

        public bool SaveXmlFile(string path) => Intentar(() => File.WriteAllText(path, GetXml() ?? throw new InvalidOperationException("No hay llave cargada")));
    }

    public class Xml : ChilkatObjeto
    {
        private XElement nodo;

        public bool LoadXml(string xml) => Intentar(() => nodo = XElement.Parse(xml));
        public bool LoadXmlFile(string path) => Intentar(() => nodo = XElement.Load(path));
        public Xml GetRoot() => new Xml { nodo = nodo?.Document?.Root ?? nodo };

        /// <summary>Text of the first child with that tag; "" when there is none.</summary>
        public string GetChildContent(string tag)
        {
            foreach (var e in nodo.Elements()) if (e.Name.LocalName == tag) return e.Value;
            return "";
        }
    }

    public class Rsa : ChilkatObjeto
    {
        private RsaPrivateCrtKeyParameters key;
        public bool LittleEndian { get; set; }
        public string Charset { get; set; } = "ANSI";
        public string EncodingMode { get; set; } = "base64";

        /// <summary>
        /// This stand-in has no locked components: any non-empty code is taken, as Chilkat's own
        /// trial does, and nothing else in it looks at the result.
        /// </summary>
        public bool UnlockComponent(string code) => !string.IsNullOrEmpty(code);

        public bool ImportPrivateKey(string xml) => Intentar(() =>
        {
            var x = XElement.Parse(xml);
            key = new RsaPrivateCrtKeyParameters(Num(x, "Modulus"), Num(x, "Exponent"), Num(x, "D"), Num(x, "P"),
                                                 Num(x, "Q"), Num(x, "DP"), Num(x, "DQ"), Num(x, "InverseQ"));
        });

        /// <summary>Signs the text (in Charset) with the imported key: PKCS#1 v1.5 over hashAlg ("sha1", "SHA-256" ...).</summary>
        public string SignStringENC(string text, string hashAlg)
        {
            string firma = null;
            Intentar(() =>
            {
                string h = hashAlg.ToUpperInvariant().Replace("-", "");
                ISigner s = SignerUtilities.GetSigner(h + "withRSA");
                s.Init(true, key);
                byte[] datos = Encoding.GetEncoding(Charset == "ANSI" ? "Windows-1252" : Charset).GetBytes(text);
                s.BlockUpdate(datos, 0, datos.Length);
                byte[] sig = s.GenerateSignature();
                if (LittleEndian) Array.Reverse(sig);
                firma = EncodingMode.Equals("hex", StringComparison.OrdinalIgnoreCase) ? BitConverter.ToString(sig).Replace("-", "") : Convert.ToBase64String(sig);
            });
            return firma;
        }
    }
}
