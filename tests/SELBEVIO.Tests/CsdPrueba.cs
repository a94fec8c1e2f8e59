/*
 * Builds a throwaway signing certificate and matching encrypted private key in a fresh temporary
 * folder, plus a second encrypted key that does not match the certificate. Construction generates
 * one RSA key pair, issues a self-signed certificate for it, and writes the certificate and both
 * keys as files. Verifica checks a signature against the certificate's public key. Dispose removes
 * the folder.
 */
using System;
using System.IO;
using System.Text;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Pkcs;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;

namespace SELBEVIO.Tests
{
    /// <summary>
    /// CSD de prueba hecho al vuelo: .cer X.509 (DER) con el número de certificado de 20 dígitos
    /// en la serie, como los del SAT, y .key PKCS#8 cifrado (DER). También una segunda llave que
    /// no corresponde al certificado.
    /// </summary>
    public sealed class CsdPrueba : IDisposable
    {
        public const string Numero = "30001000000500003416";
        public const string Contraseña = "12345678a";
        /// <summary>
        /// Each instance gets its own folder from a GUID in "N" format (32 hex digits, no hyphens),
        /// so instances never share files.
        /// </summary>
        public string Carpeta { get; } = Path.Combine(Path.GetTempPath(), "selbevio_" + Guid.NewGuid().ToString("N"));
        public string Cer => Path.Combine(Carpeta, "csd.cer");
        public string Key => Path.Combine(Carpeta, "csd.key");
        public string KeyAjena => Path.Combine(Carpeta, "ajena.key");
        public X509Certificate Certificado { get; }

        public CsdPrueba()
        {
            Directory.CreateDirectory(Carpeta);
            var gen = new RsaKeyPairGenerator();
            gen.Init(new Org.BouncyCastle.Crypto.KeyGenerationParameters(new SecureRandom(), 2048));
            AsymmetricCipherKeyPair par = gen.GenerateKeyPair();
            var nombre = new X509Name("CN=EMPRESA DE PRUEBA, 2.5.4.45=EKU9003173C9 / XIQB891116QE4");
            var cg = new X509V3CertificateGenerator();
            // Sign 1 makes the big-endian integer non-negative, so the serial's bytes are exactly
            // the ASCII bytes of Numero and read back as that 20-digit text.
            cg.SetSerialNumber(new BigInteger(1, Encoding.ASCII.GetBytes(Numero)));
            cg.SetIssuerDN(nombre);
            cg.SetSubjectDN(nombre);
            // Starting a day earlier means the certificate is already valid when used, even if
            // clocks differ slightly.
            cg.SetNotBefore(DateTime.UtcNow.AddDays(-1));
            cg.SetNotAfter(DateTime.UtcNow.AddYears(4));
            cg.SetPublicKey(par.Public);
            cg.AddExtension(X509Extensions.KeyUsage, true, new KeyUsage(KeyUsage.DigitalSignature | KeyUsage.NonRepudiation));
            Certificado = cg.Generate(new Asn1SignatureFactory("SHA256WITHRSA", par.Private));
            File.WriteAllBytes(Cer, Certificado.GetEncoded());
            File.WriteAllBytes(Key, Cifrar(par.Private));
            // A second pair from the same generator gives a well-formed key under the same
            // password whose public half differs from the certificate's.
            File.WriteAllBytes(KeyAjena, Cifrar(gen.GenerateKeyPair().Private));
        }

        static byte[] Cifrar(AsymmetricKeyParameter llave)
        {
            // PKCS#8 with password-based triple-DES, a fixed 8-byte salt and 2048 iterations;
            // Contraseña is the only password that opens it.
            return EncryptedPrivateKeyInfoFactory.CreateEncryptedPrivateKeyInfo(
                "PBEWITHSHAAND3-KEYTRIPLEDES-CBC", Contraseña.ToCharArray(), new byte[] { 1, 2, 3, 4, 5, 6, 7, 8 }, 2048, llave).GetEncoded();
        }

        /// <summary>
        /// Returns false when the signature does not match; Convert.FromBase64String throws
        /// FormatException if sello is not valid Base64.
        /// </summary>
        public bool Verifica(string cadena, string sello)
        {
            ISigner v = SignerUtilities.GetSigner("SHA256WITHRSA");
            v.Init(false, Certificado.GetPublicKey());
            byte[] datos = Encoding.UTF8.GetBytes(cadena);
            v.BlockUpdate(datos, 0, datos.Length);
            return v.VerifySignature(Convert.FromBase64String(sello));
        }

        public void Dispose()
        {
            // Only IOException is swallowed, so a locked file does not fail teardown; other
            // exceptions still propagate.
            try { Directory.Delete(Carpeta, true); } catch (IOException) { }
        }
    }
}
