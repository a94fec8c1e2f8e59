Imports System.Xml

''' <summary>A retention document in the Factura job: a Retenciones 2.0 built from the ini, sealed, stamped by the PAC stand-in and reported in the ini.</summary>
<Collection("PAC")>
Public Class RetencionTests
    ''' <summary>
    ''' Shared, so every test in the class uses one CSD; its folder, .cer, .key, password, RFC and
    ''' certificate number feed both the ini and the assertions.
    ''' </summary>
    Private Shared ReadOnly oEmisor As New CSD("EKU9003173C9")

    ''' <summary>
    ''' Receives the collection's PacServidor fixture; the body keeps nothing from it and uses only
    ''' the shared ApiKey.
    ''' </summary>
    Public Sub New(ByVal oPAC As PacServidor)
    End Sub

    <Fact>
    Public Sub RetencionConDividendosSelladaYTimbrada()
        ' FechaExp lies five minutes in the past. A fresh GUID in NomArchivo keeps the .xml and
        ' .cad files that land in Carpeta apart between runs.
        Dim sIni As String = NuevoIni("[ACE]", "Operacion=Factura", "VersionCFDI=4.0", "NomArchivo=RET_" & Guid.NewGuid().ToString("N"),
            "[CFDI]", "API_KEY=" & PacServidor.ApiKey,
            "[Certificado]", "Ruta=" & oEmisor.Carpeta & "/", "Certificado=" & oEmisor.Cer, "Llave=" & oEmisor.Key, "Password=#" & oEmisor.Password & "#",
            "[Comprobante]", "TipoDeComprobante=R",
            "[DatosConstanciaRetenciones]", "FechaExp=" & Now.AddMinutes(-5).ToString("yyyy-MM-ddTHH:mm:ss"), "FolioInt=45", "CveRetenc=14",
            "[Emisor]", "nombre=ESCUELA KEMPER URGATE", "rfc=" & oEmisor.Rfc, "RegimenFiscal=601", "LugarExpedicion=42501",
            "[Receptor]", "nombre=XENON INDUSTRIAL ARTICLES", "Nacionalidad=Nacional", "RFCRecep=XIA190128J61", "codigoPostal=76343",
            "[Periodo]", "Ejerc=2025", "MesIni=1", "MesFin=12",
            "[Totales]", "montoTotOperacion=10000.00", "montoTotGrav=10000.00", "montoTotExent=0.00", "montoTotRet=1000.00",
            "[ImpRetenidos]", "Cantidad=1", "BaseRet1=10000.00", "Impuesto1=001 - ISR", "montoRet1=1000.00", "TipoPagoRet1=01",
            "[Complementos]", "Compl_Dividendos={""DividOUtil"":{""CveTipDivOUtil"":0,""MontISRAcredRetMexico"":1000.00,""MontISRAcredRetExtranjero"":0.00,""TipoSocDistrDiv"":0}}")
        ' SELBEVIOv40 reads the retention XSLT from C:\DalraVia\CFD\xslt\retenciones2_n.xslt, which under
        ' MONO_IOMAP=all lies below the working directory; nothing in the program extracts it there.
        Dim sXslt As String = Path.Combine(Path.GetDirectoryName(sIni), "C:", "DalraVia", "CFD", "xslt")
        ' A folder literally named "C:" inside the ini folder, which Ejecutar makes the working
        ' directory, so the program's absolute path resolves here.
        Directory.CreateDirectory(sXslt)
        ' The resource name must match exactly; an unknown name yields Nothing and CopyTo then
        ' throws.
        Using oRecurso As Stream = GetType(DALTANEX.SELBEVIOv40).Assembly.GetManifestResourceStream("EVVOLIO.xslt.retenciones2_n.xslt"),
              oArchivo As FileStream = File.Create(Path.Combine(sXslt, "retenciones2_n.xslt"))
            oRecurso.CopyTo(oArchivo)
        End Using

        ' The exit code is ignored; Ejecutar kills the process after two minutes, and the outcome
        ' is judged only from the ini.
        Ejecutar(sIni)
        ' Leer defaults to an empty string, so an absent ERR key passes just like an empty one.
        Assert.Equal("", Leer(sIni, "ACE", "ERR"))
        Assert.Equal("T", Leer(sIni, "CFDI", "Proceso"))
        Dim oXML As New XmlDocument()
        oXML.Load(Path.Combine(Carpeta, Leer(sIni, "ACE", "NomArchivo") & ".xml"))
        Dim oNs As New XmlNamespaceManager(oXML.NameTable)
        oNs.AddNamespace("retenciones", "http://www.sat.gob.mx/esquemas/retencionpago/2")
        oNs.AddNamespace("dividendos", "http://www.sat.gob.mx/esquemas/retencionpago/1/dividendos")
        oNs.AddNamespace("tfd", "http://www.sat.gob.mx/TimbreFiscalDigital")
        ' Matches only a root in the version 2 namespace with Version 2.0; otherwise oRet is
        ' Nothing and the next line throws.
        Dim oRet As XmlElement = CType(oXML.SelectSingleNode("/retenciones:Retenciones[@Version='2.0']", oNs), XmlElement)
        Assert.Equal(oEmisor.NoCertificado, oRet.GetAttribute("NoCertificado"))
        Assert.NotNull(oXML.SelectSingleNode("/retenciones:Retenciones/retenciones:Receptor[@NacionalidadR='Nacional']/retenciones:Nacional[@RfcR='XIA190128J61']", oNs))
        ' The ini gave "001 - ISR", so this expects only the code 001 in ImpuestoRet.
        Assert.NotNull(oXML.SelectSingleNode("//retenciones:ImpRetenidos[@ImpuestoRet='001'][@MontoRet='1000.00']", oNs))
        Assert.NotNull(oXML.SelectSingleNode("/retenciones:Retenciones/retenciones:Complemento/dividendos:Dividendos/dividendos:DividOUtil[@CveTipDivOUtil='01']", oNs))
        Dim oTimbre = CType(oXML.SelectSingleNode("/retenciones:Retenciones/retenciones:Complemento/tfd:TimbreFiscalDigital", oNs), XmlElement)
        ' The UUID reported in the ini must be the one inside the stamp.
        Assert.Equal(Leer(sIni, "CFDI", "UUID"), oTimbre.GetAttribute("UUID"))
        ' The stamp must carry the same seal the document carries.
        Assert.Equal(oRet.GetAttribute("Sello"), oTimbre.GetAttribute("SelloCFD"))
        ' The seal verifies against the original string the engine wrote (.cad).
        Dim sCadena As String = File.ReadAllText(Path.Combine(Carpeta, Leer(sIni, "ACE", "NomArchivo") & ".cad"))
        ' Expected start with the ini values: version 2.0, FolioInt 45, then the emitter's
        ' certificate number.
        Assert.StartsWith("||2.0|45|" & oEmisor.NoCertificado & "|", sCadena)
        Dim oFirma = Org.BouncyCastle.Security.SignerUtilities.GetSigner("SHA256withRSA")
        ' Verifies with the public key of the certificate embedded in the XML, not the .cer file.
        oFirma.Init(False, New Org.BouncyCastle.X509.X509CertificateParser().ReadCertificate(Convert.FromBase64String(oRet.GetAttribute("Certificado"))).GetPublicKey())
        ' The .cad text is hashed as UTF-8 exactly as read, so any extra or changed character
        ' makes verification fail.
        Dim bCadena As Byte() = Text.Encoding.UTF8.GetBytes(sCadena)
        oFirma.BlockUpdate(bCadena, 0, bCadena.Length)
        Assert.True(oFirma.VerifySignature(Convert.FromBase64String(oRet.GetAttribute("Sello"))))
    End Sub
End Class
