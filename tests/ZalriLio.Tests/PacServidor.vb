Imports System.Net
Imports System.Text.RegularExpressions
Imports Org.BouncyCastle.Asn1.Pkcs
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509

''' <summary>
''' The PAC stand-in (stubs/PAC) for the tests of the collection "PAC": started under Mono on
''' 127.0.0.1:18460, where the program's app.config points its services, with the test API key;
''' stopped at the end.
''' </summary>
Public Class PacServidor
    Implements IDisposable
    Public Const ApiKey As String = "PRUEBAS-API-KEY"
    Public Const Puerto As Integer = 18460
    ''' <summary>The stand-in's folder: &lt;UUID&gt;.xml is each stamped CFDI, &lt;UUID&gt;.estado its cancellation.</summary>
    Public ReadOnly Carpeta As String = Path.Combine(Path.GetTempPath(), "pac-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly oProceso As Process

    Public Sub New()
        Dim oInfo As New ProcessStartInfo("mono", $"""{Path.Combine(Programa.Carpeta, "PAC.exe")}"" {Puerto} ""{Carpeta}"" {ApiKey}")
        oInfo.UseShellExecute = False : oInfo.RedirectStandardOutput = True
        oProceso = Process.Start(oInfo)
        oProceso.StandardOutput.ReadLine() ' its first line says it listens
    End Sub

    ''' <summary>Stamps a CFDI through the stand-in with the program's own proxy; returns its UUID.</summary>
    Public Function Timbrar(ByVal sCFDI As String) As String
        Dim oWS As New ZalriLio.ws40Advans.advanswsdl()
        oWS.Url = $"http://127.0.0.1:{Puerto}/"
        Dim oResp As ZalriLio.ws40Advans.RespuestaTimbre = oWS.timbrar(ApiKey, sCFDI)
        Assert.Equal("200", oResp.Code)
        Return Regex.Match(oResp.Timbre, "UUID=""([^""]+)""").Groups(1).Value
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not oProceso.HasExited Then oProceso.Kill()
        oProceso.Dispose()
    End Sub
End Class

<CollectionDefinition("PAC")>
Public Class PacColeccion
    Implements ICollectionFixture(Of PacServidor)
End Class

''' <summary>
''' A test CSD made at test time: RSA 2048, a 20-digit number as SAT's (the serial is its digits'
''' ASCII), the RFC in the subject (2.5.4.45); saved as DER .cer and encrypted PKCS#8 DER .key.
''' </summary>
Public Class CSD
    Public ReadOnly Rfc As String, Password As String = "12345678a"
    Public ReadOnly Carpeta As String = Path.Combine(Path.GetTempPath(), "csd-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Cer As String = "CSD_" & Guid.NewGuid().ToString("N") & ".cer", Key As String = "CSD_" & Guid.NewGuid().ToString("N") & ".key"
    Public ReadOnly NoCertificado As String, Certificado As String
    Private ReadOnly oLlave As AsymmetricKeyParameter

    Public Sub New(ByVal sRfc As String)
        Rfc = sRfc
        Dim oGen As New RsaKeyPairGenerator()
        oGen.Init(New KeyGenerationParameters(New SecureRandom(), 2048))
        Dim oPar As AsymmetricCipherKeyPair = oGen.GenerateKeyPair()
        oLlave = oPar.Private
        NoCertificado = "300010000005" & New Random().Next(10000000, 99999999)
        Dim oCert As New X509V3CertificateGenerator()
        Dim oNombre As New X509Name("CN=Contribuyente de prueba, 2.5.4.45=" & sRfc & " / ")
        oCert.SetSerialNumber(New BigInteger(1, Text.Encoding.ASCII.GetBytes(NoCertificado)))
        oCert.SetIssuerDN(oNombre) : oCert.SetSubjectDN(oNombre) : oCert.SetPublicKey(oPar.Public)
        oCert.SetNotBefore(Date.UtcNow.AddDays(-1)) : oCert.SetNotAfter(Date.UtcNow.AddYears(4))
        Dim bCer As Byte() = oCert.Generate(New Asn1SignatureFactory("SHA256WITHRSA", oLlave)).GetEncoded()
        Certificado = Convert.ToBase64String(bCer)
        Directory.CreateDirectory(Carpeta)
        File.WriteAllBytes(Path.Combine(Carpeta, Cer), bCer)
        File.WriteAllBytes(Path.Combine(Carpeta, Key), PrivateKeyFactory.EncryptKey(PkcsObjectIdentifiers.PbeWithShaAnd3KeyTripleDesCbc,
                                                                                     Password.ToCharArray(), New SecureRandom().GenerateSeed(8), 2048, oLlave))
    End Sub

    ''' <summary>A small CFDI 4.0 sealed with this CSD (SHA-256 over its own short original string).</summary>
    Public Function CFDI(ByVal sRfcReceptor As String, ByVal sTotal As String, Optional ByVal sRelacionado As String = "") As String
        Dim sFecha As String = Now.AddMinutes(-5).ToString("yyyy-MM-ddTHH:mm:ss")
        Dim oFirma As ISigner = SignerUtilities.GetSigner("SHA256withRSA")
        oFirma.Init(True, oLlave)
        Dim bCadena As Byte() = Text.Encoding.UTF8.GetBytes($"||4.0|{sFecha}|{NoCertificado}|{sTotal}|{Rfc}|{sRfcReceptor}|{sRelacionado}||")
        oFirma.BlockUpdate(bCadena, 0, bCadena.Length)
        Dim sRel As String = If(sRelacionado = "", "", $"<cfdi:CfdiRelacionados TipoRelacion=""04""><cfdi:CfdiRelacionado UUID=""{sRelacionado}""/></cfdi:CfdiRelacionados>")
        Return $"<?xml version=""1.0"" encoding=""utf-8""?><cfdi:Comprobante xmlns:cfdi=""http://www.sat.gob.mx/cfd/4"" Version=""4.0"" Fecha=""{sFecha}"" " &
               $"Sello=""{Convert.ToBase64String(oFirma.GenerateSignature())}"" NoCertificado=""{NoCertificado}"" Certificado=""{Certificado}"" SubTotal=""{sTotal}"" " &
               $"Moneda=""MXN"" Total=""{sTotal}"" TipoDeComprobante=""I"" Exportacion=""01"" LugarExpedicion=""64000"">{sRel}" &
               $"<cfdi:Emisor Rfc=""{Rfc}"" Nombre=""EMISOR DE PRUEBA"" RegimenFiscal=""601""/><cfdi:Receptor Rfc=""{sRfcReceptor}"" Nombre=""RECEPTOR"" " &
               $"DomicilioFiscalReceptor=""64000"" RegimenFiscalReceptor=""601"" UsoCFDI=""G03""/><cfdi:Conceptos><cfdi:Concepto ClaveProdServ=""01010101"" " &
               $"Cantidad=""1"" ClaveUnidad=""H87"" Descripcion=""Prueba"" ValorUnitario=""{sTotal}"" Importe=""{sTotal}"" ObjetoImp=""01""/></cfdi:Conceptos></cfdi:Comprobante>"
    End Function
End Class
