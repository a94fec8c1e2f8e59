using System;
using System.IO;
using System.Net;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;

namespace GarleTia
{
    /// <summary>
    /// Sello digital del CFDI con el CSD: la llave .key del SAT es un PKCS#8 cifrado (DER) y el
    /// .cer un X.509 (DER) cuyo número de serie guarda en ASCII los 20 dígitos del número de
    /// certificado.
    /// </summary>
    public class SelloDigital
    {
        /// <summary>
        /// Firma la cadena original (UTF-8) con RSA-SHA256 y regresa la firma en base 64.
        /// </summary>
        public string Sellar(string cadenaOriginal, string archivoKey, string contraseña)
        {
            return Firmar(cadenaOriginal, LeerKey(archivoKey, contraseña), "SHA256withRSA");
        }

        /// <summary>
        /// El .cer en base 64; con secuencia de escape el texto lleva saltos de línea cada 76
        /// caracteres.
        /// </summary>
        public string Certificado(string archivoCer, bool conSecuenciaEscape)
        {
            return Convert.ToBase64String(File.ReadAllBytes(archivoCer),
                conSecuenciaEscape ? Base64FormattingOptions.InsertLineBreaks : Base64FormattingOptions.None);
        }

        /// <summary>
        /// Verifica que la contraseña abra la llave y que la llave corresponda al certificado.
        /// Lanza una excepción si no es así. rfc recibe el RFC del titular y tipo 1 para un CSD
        /// (sello) o 2 para una e.firma.
        /// </summary>
        public static void CSD_Verificar(string archivoCer, string archivoKey, string contraseña, out string rfc, out short tipo)
        {
            X509Certificate cer = new X509CertificateParser().ReadCertificate(File.ReadAllBytes(archivoCer));
            AsymmetricKeyParameter llave = LeerKey(archivoKey, contraseña);
            var publica = (RsaKeyParameters)cer.GetPublicKey();
            var privada = llave as RsaKeyParameters;
            if (privada == null || !publica.Modulus.Equals(privada.Modulus))
                throw new CryptographicException("La llave privada no corresponde al certificado " + Numero(cer));
            // x500UniqueIdentifier (2.5.4.45) guarda "RFC / CURP" del titular.
            var rfcs = cer.SubjectDN.GetValueList(new Org.BouncyCastle.Asn1.DerObjectIdentifier("2.5.4.45"));
            rfc = rfcs.Count > 0 ? rfcs[0].ToString().Split('/')[0].Trim() : "";
            bool[] uso = cer.GetKeyUsage();
            // La e.firma permite además cifrar datos y acordar llaves; el CSD sólo firma.
            tipo = (short)(uso != null && uso.Length > 4 && (uso[3] || uso[4]) ? 2 : 1);
        }

        /// <summary>
        /// Datos del .cer: vigencia (yyyy-MM-ddTHH:mm:ss), serie en hexadecimal y número de
        /// certificado (20 dígitos).
        /// </summary>
        public static void leerCER(string archivoCer, out string inicio, out string terminacion, out string serie, out string numero)
        {
            X509Certificate cer = new X509CertificateParser().ReadCertificate(File.ReadAllBytes(archivoCer));
            inicio = fecha.fechaT(cer.NotBefore.ToLocalTime());
            terminacion = fecha.fechaT(cer.NotAfter.ToLocalTime());
            serie = cer.SerialNumber.ToString(16).ToUpperInvariant();
            numero = Numero(cer);
        }

        static string Numero(X509Certificate cer)
        {
            return Encoding.ASCII.GetString(cer.SerialNumber.ToByteArrayUnsigned());
        }

        static AsymmetricKeyParameter LeerKey(string archivoKey, string contraseña)
        {
            try
            {
                return PrivateKeyFactory.DecryptKey((contraseña ?? "").ToCharArray(), File.ReadAllBytes(archivoKey));
            }
            catch (Exception ex) when (!(ex is IOException) && !(ex is UnauthorizedAccessException))
            {
                throw new CryptographicException("La contraseña de la llave privada no es correcta o la llave no es válida: " + ex.Message);
            }
        }

        static string Firmar(string cadena, AsymmetricKeyParameter llave, string algoritmo)
        {
            ISigner firma = SignerUtilities.GetSigner(algoritmo);
            firma.Init(true, llave);
            byte[] datos = Encoding.UTF8.GetBytes(cadena);
            firma.BlockUpdate(datos, 0, datos.Length);
            return Convert.ToBase64String(firma.GenerateSignature());
        }
    }

    public static class timbrado
    {
        /// <summary>
        /// Deja fuera SSL3 (quitarSsl3) y activa TLS 1.2 (usarTls12) para las llamadas al PAC;
        /// advertencias dice los protocolos que quedan. Si el marco no admite el protocolo lanza
        /// la excepción que el llamador reconoce. El ini no se usa.
        /// </summary>
        public static void verificarProtocoloSeguridadSSL3(bool quitarSsl3, bool usarTls12, string ini, out string advertencias)
        {
            try
            {
                SecurityProtocolType p = ServicePointManager.SecurityProtocol;
#pragma warning disable CS0618
                if (quitarSsl3)
                    p &= ~SecurityProtocolType.Ssl3;
#pragma warning restore CS0618
                if (usarTls12)
                    p |= SecurityProtocolType.Tls12;
                ServicePointManager.SecurityProtocol = p;
                advertencias = "Protocolos de seguridad: " + ServicePointManager.SecurityProtocol;
            }
            catch (NotSupportedException ex)
            {
                throw new NotSupportedException("El protocolo de seguridad solicitado no es compatible. " + ex.Message, ex);
            }
        }
    }

    /// <summary>
    /// El mismo ini que la parte VB, por las mismas entradas (kernel32 o su sustituto).
    /// </summary>
    public static class ArchivosINI
    {
        [DllImport("kernel32", CharSet = CharSet.Unicode, EntryPoint = "WritePrivateProfileStringW")]
        static extern int WritePrivateProfileString(string grupo, string clave, string valor, string archivo);

        [DllImport("kernel32", CharSet = CharSet.Unicode, EntryPoint = "GetPrivateProfileStringW")]
        static extern int GetPrivateProfileString(string grupo, string clave, string omision, StringBuilder valor, int tamaño, string archivo);

        /// <summary>
        /// Guarda el valor; con verificar regresa si se lee igual, sin él regresa false.
        /// </summary>
        public static bool pfwIni_Guardar(string ini, string grupo, string clave, string valor, bool verificar)
        {
            WritePrivateProfileString(grupo, clave, valor, ini);
            if (!verificar)
                return false;
            var leido = new StringBuilder(32767);
            GetPrivateProfileString(grupo, clave, "", leido, leido.Capacity, ini);
            return leido.ToString() == valor;
        }
    }

    public static class fecha
    {
        /// <summary>
        /// Fecha en el formato del CFDI, sin fracciones ni zona: 2019-05-13T14:35:12.
        /// </summary>
        public static string fechaT(DateTime f)
        {
            return f.ToString("yyyy-MM-dd'T'HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture);
        }
    }
}
