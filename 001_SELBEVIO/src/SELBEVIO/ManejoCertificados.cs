/*
 * Plain data holders for certificate information, with no methods of their own. Certificado and
 * CertificadoVerificacion keep every value as a string, including dates and file data;
 * CertificadoBase carries the certificate and key as raw bytes with a password and RFC;
 * CertificadoValidacion stores check results with DateTime bounds. Whatever code fills these
 * objects decides the content and format of each field.
 */
using System;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace SELBEVIO
{
    /// <summary>
    /// Objeto de un certificado
    /// </summary>
    public class Certificado
    {
        public string Ubic { get; set; }

        public string Cer { get; set; }

        public string Key { get; set; }

        public string Contraseña { get; set; }

        public string Inicio { get; set; }

        public string Terminacion { get; set; }

        public string Serie { get; set; }

        public string Numero { get; set; }
    }

    /// <summary>
    /// Same string fields as Certificado plus type, usage and textual verification results, and
    /// four boolean outcomes that stay false until assigned.
    /// </summary>
    public class CertificadoVerificacion
    {
        public string Ubic { get; set; }

        public string Cer { get; set; }

        public string Key { get; set; }

        public string Contraseña { get; set; }

        public string TipoCertificado { get; set; }

        public string Serie { get; set; }

        public string Numero { get; set; }

        public string Inicio { get; set; }

        public string Terminacion { get; set; }

        public string UsoCertificado { get; set; }

        public string UsoExtendidoCertificado { get; set; }

        public string VerificacionCertificado { get; set; }

        public string CorrespondenciaCertificadoLLave { get; set; }

        public string VerificacionContraseña { get; set; }

        public bool ContraseñaValida { get; set; }

        public bool CertificadoValidoAlDia { get; set; }

        public bool CorresponenciaRFC { get; set; }

        public bool CertificadoCorrecto { get; set; }
    }

    /// <summary>
    /// Input form of a certificate: raw bytes for the certificate and key rather than paths or
    /// strings.
    /// </summary>
    public class CertificadoBase
    {
        public byte[] Cer { get; set; }

        public byte[] Key { get; set; }

        public string Contraseña { get; set; }

        public string RFC { get; set; }
    }

    public class CertificadoValidacion
    {
        public string Serie { get; set; }

        public string Numero { get; set; }

        public string RFC { get; set; }

        public string TipoCertificado { get; set; }

        /// <summary>
        /// An unset date keeps default(DateTime), the year 1.
        /// </summary>
        public DateTime Inicio { get; set; }

        public DateTime Terminacion { get; set; }

        public string UsoCertificado { get; set; }

        public string UsoExtendidoCertificado { get; set; }

        public string VerificacionCertificado { get; set; }

        public string CorrespondenciaCertificadoLLave { get; set; }

        public string VerificacionContraseña { get; set; }

        /// <summary>
        /// Each flag is false unless explicitly assigned.
        /// </summary>
        public bool ContraseñaValida { get; set; }

        public bool CertificadoValidoAlDia { get; set; }

        public bool CorresponenciaRFC { get; set; }

        public bool CertificadoCorrecto { get; set; }
    }
}
