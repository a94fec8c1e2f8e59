Imports System.IO
Imports System.Xml
Imports DALTANEX
Imports Newtonsoft.Json
Imports TalriNex.Retenciones20

''' <summary>
''' A retention document (Comprobante/TipoDeComprobante "R" or "RE") in the Factura job: the
''' Retenciones 2.0 built from the keys the retention PDF reads (DatosConstanciaRetenciones, Emisor,
''' Receptor, Periodo, Totales, ImpRetenidos; Complementos/Compl_Dividendos and
''' Compl_PagoExtranjero as JSON), sealed and stamped through SELBEVIOv40.CFDI_CreaXML_Retenciones
''' and written to gsPathApp &amp; sNomArchivo &amp; ".xml"; the stamp goes back to the ini's CFDI section.
''' </summary>
Partial Module modCFD
    ''' <summary>
    ''' Returns True on failure with the reason in sError, and False once the stamp is saved. sError
    ''' is reset before each stage, so if a call throws, the caller's variable still names the stage
    ''' that was running.
    ''' </summary>
    Private Function pfCFD_Retencion(ByRef sError As String) As Boolean
        sError = "Error al crear el CFDI de Retenciones"
        ' The CFDI/Proceso key records the current step in the job ini, so the host can see how
        ' far the job got.
        pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "Creando CFDI de Retenciones")
        Dim sXML As String = gsPathApp & sNomArchivo & ".xml"
        Dim oCertificado As SELBEVIO.Certificado = pfCFD_Certificado()
        Dim sApiKey As String = pfwIni_Leer(sArchivoIni, "CFDI", "API_KEY", "")
        Dim oTimbre As TimbreFiscalDigital = Nothing
        Dim sTimbre As String = "", sAdvertencias As String = ""

        sError = "Error al cargar los datos del CFDI de Retenciones"
        ' pfCFD_Retenciones builds the whole document from the ini. Only the certificate number is
        ' added here, because it comes from the loaded certificate.
        Dim oRetencion As Retenciones = pfCFD_Retenciones()
        oRetencion.NoCertificado = pfCFD_NoCertificado(oCertificado)

        ' The complements as the PDF reads them: JSON of the global classes Dividendos and Pagosaextranjeros.
        Dim complementoXML As New List(Of XmlElement)
        ' The complements present are tracked as flags joined with Or. With both JSON keys filled,
        ' the value is Dividendos Or Pagosaextranjeros.
        Dim complementos As Timbrado.ComplementosRetenciones = Timbrado.ComplementosRetenciones.ninguno
        ' The schema location is a space-separated list of namespace and XSD pairs. It starts with
        ' the Retenciones 2.0 pair, and each complement added below appends the text left in
        ' sSchema after its call.
        Dim schemaCFDI As String = "http://www.sat.gob.mx/esquemas/retencionpago/2 http://www.sat.gob.mx/esquemas/retencionpago/2/retencionpagov2.xsd"
        Dim sSchema As String = ""
        Dim sJSON As String = pfwIni_Leer(sArchivoIni, "Complementos", "Compl_Dividendos", "")
        If sJSON <> "" Then
            ' The JSON is deserialized into the global Dividendos class and turned into an
            ' XmlElement. The same element goes both into the document's Complemento and into the
            ' stamping call.
            complementoXML.Add(SELBEVIOv40.CFDI_CreaComplemento(SELBEVIOv40.CFDI_Complementos.Dividendos, JsonConvert.DeserializeObject(Of Dividendos)(sJSON), sSchema))
            schemaCFDI &= " " & sSchema
            complementos = complementos Or Timbrado.ComplementosRetenciones.Dividendos
        End If
        sJSON = pfwIni_Leer(sArchivoIni, "Complementos", "Compl_PagoExtranjero", "")
        If sJSON <> "" Then
            complementoXML.Add(SELBEVIOv40.CFDI_CreaComplemento(SELBEVIOv40.CFDI_Complementos.Pagosaextranjeros, JsonConvert.DeserializeObject(Of Pagosaextranjeros)(sJSON), sSchema))
            schemaCFDI &= " " & sSchema
            complementos = complementos Or Timbrado.ComplementosRetenciones.Pagosaextranjeros
        End If
        ' Complemento is set only when at least one complement was read. With both keys blank it
        ' stays unset.
        If complementoXML.Count > 0 Then oRetencion.Complemento = New RetencionesComplemento With {.Any = complementoXML.ToArray()}

        sError = "Error al sellar y timbrar el CFDI de Retenciones"
        pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "Sellando y timbrando CFDI de Retenciones")
        ' This is treated as a failure either when the call returns False or when it returns
        ' without a TimbreFiscalDigital. Either way, the call's warnings are appended to the
        ' message.
        If Not SELBEVIOv40.CFDI_CreaXML_Retenciones(oRetencion, oCertificado, sXML, sApiKey, True, complementoXML, complementos, Path.GetDirectoryName(sArchivoIni),
                                                    schemaCFDI, False, sArchivoIni, Nothing, oTimbre, sTimbre, sAdvertencias) OrElse oTimbre Is Nothing Then
            sError = sError & vbNewLine & sAdvertencias
            Return True
        End If
        ' Sello is read from oRetencion after the call, so it holds the seal produced by sealing.
        ' The stamp, seal and certificate number are written back for the host.
        pfCFD_GuardarTimbre(oTimbre, oRetencion.Sello, oRetencion.NoCertificado, sXML)
        Return False
    End Function

    ''' <summary>A catalog key written as the PDF prints it, "001 - ISR": the key before " - "; blank is Nothing.</summary>
    Private Function pfCFD_Clave(ByVal sSeccion As String, ByVal sClave As String) As String
        ' pfCFD_Texto gives Nothing for a blank key, and that Nothing is passed through unchanged.
        Dim sValor As String = pfCFD_Texto(sSeccion, sClave)
        ' Only the part before the first " - " is kept, trimmed. "001 - ISR" gives "001", and a
        ' value with no separator is returned whole after trimming.
        Return If(sValor Is Nothing, Nothing, Split(sValor, " - ")(0).Trim())
    End Function

    ''' <summary>
    ''' The Retenciones from DatosConstanciaRetenciones (FolioInt, FechaExp, CveRetenc, DescRetenc),
    ''' CfdiRetenRelacionados (TipoRelacion, UUID), Emisor (rfc, nombre, RegimenFiscal,
    ''' LugarExpedicion), Receptor (Nacionalidad, RFCRecep, nombre, CURPR, codigoPostal,
    ''' NumRegIdTrib), Periodo (MesIni, MesFin, Ejerc), Totales and ImpRetenidos (Cantidad and
    ''' BaseRet1, Impuesto1, montoRet1, TipoPagoRet1 ... numbered from 1).
    ''' </summary>
    Private Function pfCFD_Retenciones() As Retenciones
        Dim oRetencion As New Retenciones With {
            .FolioInt = pfCFD_Texto("DatosConstanciaRetenciones", "FolioInt"),
            .FechaExp = pfwIni_Leer(sArchivoIni, "DatosConstanciaRetenciones", "FechaExp", ""),
            .LugarExpRetenc = pfwIni_Leer(sArchivoIni, "Emisor", "LugarExpedicion", ""),
            .CveRetenc = pfCFD_Clave("DatosConstanciaRetenciones", "CveRetenc"),
            .DescRetenc = pfCFD_Texto("DatosConstanciaRetenciones", "DescRetenc")}
        ' The related-CFDI block is added only when a UUID is given. A TipoRelacion without a UUID
        ' is ignored.
        If pfwIni_Leer(sArchivoIni, "CfdiRetenRelacionados", "UUID", "") <> "" Then
            oRetencion.CfdiRetenRelacionados = New RetencionesCfdiRetenRelacionados With {
                .TipoRelacion = pfwIni_Leer(sArchivoIni, "CfdiRetenRelacionados", "TipoRelacion", ""),
                .UUID = pfwIni_Leer(sArchivoIni, "CfdiRetenRelacionados", "UUID", "")}
        End If
        oRetencion.Emisor = New RetencionesEmisor With {
            .RfcE = pfwIni_Leer(sArchivoIni, "Emisor", "rfc", ""),
            .NomDenRazSocE = pfCFD_Texto("Emisor", "nombre"),
            .RegimenFiscalE = pfCFD_Clave("Emisor", "RegimenFiscal")}

        oRetencion.Receptor = New RetencionesReceptor
        ' The comparison is exact and case-sensitive, so any value other than "Extranjero", blank
        ' included, builds a national receptor with RFC, CURP and postal code.
        If pfwIni_Leer(sArchivoIni, "Receptor", "Nacionalidad", "") = "Extranjero" Then
            oRetencion.Receptor.NacionalidadR = RetencionesReceptorNacionalidadR.Extranjero
            oRetencion.Receptor.Item = New RetencionesReceptorExtranjero With {
                .NumRegIdTribR = pfCFD_Texto("Receptor", "NumRegIdTrib"),
                .NomDenRazSocR = pfwIni_Leer(sArchivoIni, "Receptor", "nombre", "")}
        Else
            oRetencion.Receptor.NacionalidadR = RetencionesReceptorNacionalidadR.Nacional
            oRetencion.Receptor.Item = New RetencionesReceptorNacional With {
                .RfcR = pfwIni_Leer(sArchivoIni, "Receptor", "RFCRecep", ""),
                .NomDenRazSocR = pfCFD_Texto("Receptor", "nombre"),
                .CurpR = pfCFD_Texto("Receptor", "CURPR"),
                .DomicilioFiscalR = pfwIni_Leer(sArchivoIni, "Receptor", "codigoPostal", "")}
        End If

        ' The months are SAT's keys 01 to 12; the PDF reads them as numbers.
        oRetencion.Periodo = New RetencionesPeriodo With {
            .MesIni = Format(CVDoble(pfwIni_Leer(sArchivoIni, "Periodo", "MesIni", "")), "00"),
            .MesFin = Format(CVDoble(pfwIni_Leer(sArchivoIni, "Periodo", "MesFin", "")), "00"),
            .Ejercicio = pfwIni_Leer(sArchivoIni, "Periodo", "Ejerc", "")}

        oRetencion.Totales = New RetencionesTotales With {
            .MontoTotOperacion = pfCFD_Decimal("Totales", "montoTotOperacion"),
            .MontoTotGrav = pfCFD_Decimal("Totales", "montoTotGrav"),
            .MontoTotExent = pfCFD_Decimal("Totales", "montoTotExent"),
            .MontoTotRet = pfCFD_Decimal("Totales", "montoTotRet"),
            .UtilidadBimestral = pfCFD_Decimal("Totales", "UtilidadBimestral"),
            .UtilidadBimestralSpecified = pfwIni_Leer(sArchivoIni, "Totales", "UtilidadBimestral", "") <> "",
            .ISRCorrespondiente = pfCFD_Decimal("Totales", "ISRCorrespondiente"),
            .ISRCorrespondienteSpecified = pfwIni_Leer(sArchivoIni, "Totales", "ISRCorrespondiente", "") <> ""}
        Dim lImpRetenidos As New List(Of RetencionesTotalesImpRetenidos)
        ' CVGrupoCantidad gives the number of withheld taxes, and each row reads keys ending in
        ' its number. For i = 2 the keys are BaseRet2, Impuesto2, montoRet2 and TipoPagoRet2.
        For i As Integer = 1 To CVGrupoCantidad(sArchivoIni, "ImpRetenidos", "Cantidad")
            Dim n As String = Format(i, "0")
            lImpRetenidos.Add(New RetencionesTotalesImpRetenidos With {
                .BaseRet = pfCFD_Decimal("ImpRetenidos", "BaseRet" & n),
                .BaseRetSpecified = pfwIni_Leer(sArchivoIni, "ImpRetenidos", "BaseRet" & n, "") <> "",
                .ImpuestoRet = pfCFD_Clave("ImpRetenidos", "Impuesto" & n),
                .MontoRet = pfCFD_Decimal("ImpRetenidos", "montoRet" & n),
                .TipoPagoRet = pfCFD_Clave("ImpRetenidos", "TipoPagoRet" & n)})
        Next
        ' ImpRetenidos is assigned only when at least one row was read. Otherwise it stays unset
        ' rather than becoming an empty array.
        If lImpRetenidos.Count > 0 Then oRetencion.Totales.ImpRetenidos = lImpRetenidos.ToArray()
        Return oRetencion
    End Function
End Module
