Imports System.IO
Imports System.Xml
Imports DALTANEX

''' <summary>
''' The Factura job: the CFDI 4.0 built from the job ini (the sections and keys modPDF reads for the
''' same data), sealed with the issuer's CSD, stamped by the PAC and written with its stamp to
''' gsPathApp &amp; sNomArchivo &amp; ".xml"; the stamp goes back to the ini's CFDI section.
''' </summary>
Partial Module modCFD
    ''' <summary>
    ''' The CONCEPTO section holds every concept's numbered keys and tax groups.
    ''' </summary>
    Private Const sINI_CONCEPTO As String = "CONCEPTO"

    ''' <summary>
    ''' Returns True when the job fails and leaves its message in sError; it returns False only
    ''' after the stamp has been saved.
    ''' </summary>
    Public Function pfCFD_Factura(ByRef sError As String) As Boolean
        Dim sTipo As String = pfwIni_Leer(sArchivoIni, "Comprobante", "TipoDeComprobante", "")
        ' Withholding documents, whose type is R or RE, are handed over whole to pfCFD_Retencion,
        ' and its result is returned as this job's result.
        If sTipo = "R" Or sTipo = "RE" Then Return pfCFD_Retencion(sError)
        ' sError is set to the message of each stage before that stage runs, so a stage that
        ' returns True leaves a message naming it unless the routine it calls writes its own.
        sError = "Error al crear el CFDI"
        ' The Proceso key tracks progress in the ini: "Creando CFDI", then "Sellando y timbrando
        ' CFDI", and "T" once pfCFD_GuardarTimbre runs.
        pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "Creando CFDI")
        Dim sXML As String = gsPathApp & sNomArchivo & ".xml"
        Dim oCertificado As SELBEVIO.Certificado = pfCFD_Certificado()
        Dim sApiKey As String = pfwIni_Leer(sArchivoIni, "CFDI", "API_KEY", "")
        Dim oTimbre As TimbreFiscalDigital = Nothing
        Dim sTimbre As String = "", sAdvertencias As String = ""
        Dim boCorrecto As Boolean

        sError = "Error al cargar los datos del CFDI"
        Dim oComprobante As Comprobante = pfCFD_Comprobante()
        ' The certificate number is read from the CSD file named in the Certificado section, after
        ' the Comprobante has been built from the ini.
        oComprobante.NoCertificado = pfCFD_NoCertificado(oCertificado)
        Dim complementoXML As New List(Of XmlElement)
        ' 0, not Complementos.ninguno: that one shares its value with pagos20.
        Dim complementos As SELBEVIOv40.Complementos = 0
        ' This schemaLocation value goes to each complement builder and then to CFDI_CreaXML with
        ' the complement elements.
        Dim schemaCFDI As String = "http://www.sat.gob.mx/cfd/4 http://www.sat.gob.mx/sitio_internet/cfd/4/cfdv40.xsd"
        ' The comercio exterior builder is called for every job; if it returns True, the job stops
        ' as failed.
        If pfrCFDI_ComercioExterior20(complementoXML, "", schemaCFDI, complementos, sError) Then Return True
        ' Only Carta Porte versions 3.0 and 3.1 build a complement; any other value of Version,
        ' blank included, adds none.
        Select Case pfwIni_Leer(sArchivoIni, "Compl_CartaPorte_DatosGenerales", "Version", "")
            Case "3.0"
                If pfrCFDI_Complementos_CartaPorte30(complementoXML, "", schemaCFDI, complementos, sError) Then Return True
            Case "3.1"
                If pfrCFDI_Complementos_CartaPorte31(complementoXML, "", schemaCFDI, complementos, sError) Then Return True
        End Select
        ' The Complemento node is set only when some builder added an element, so a CFDI without
        ' complements has no empty node.
        If complementoXML.Count > 0 Then oComprobante.Complemento = New ComprobanteComplemento With {.Any = complementoXML.ToArray()}

        ' The engine's working files (Temp33c, xslt) go beside the job's ini: its temporary names
        ' only tell jobs apart by the second.
        sError = "Error al sellar y timbrar el CFDI"
        pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "Sellando y timbrando CFDI")
        ' The flags and outputs are passed as CFDI_CreaXML expects them; oTimbre and sAdvertencias
        ' come back from it and are checked next.
        boCorrecto = SELBEVIOv40.CFDI_CreaXML(oComprobante, oCertificado, sXML, sApiKey, True, complementoXML, complementos,
                                              Path.GetDirectoryName(sArchivoIni), schemaCFDI, False, sArchivoIni, complementoXML.Count, "", False, True,
                                              New SELBEVIO.CFDI_Configuracion(), Nothing, oTimbre, sTimbre, sAdvertencias)
        ' A False result and a missing stamp both count as failure, and the engine's warnings are
        ' appended to the stage message.
        If Not boCorrecto OrElse oTimbre Is Nothing Then
            sError = sError & vbNewLine & sAdvertencias
            Return True
        End If
        ' The seal passed here is the Sello on the Comprobante after CFDI_CreaXML, together with
        ' the certificate number set above.
        pfCFD_GuardarTimbre(oTimbre, oComprobante.Sello, oComprobante.NoCertificado, sXML)
        Return False
    End Function

    ''' <summary>The issuer's CSD from the Certificado section (Password is kept between two marks, as modChilkat reads it).</summary>
    Private Function pfCFD_Certificado() As SELBEVIO.Certificado
        ' The stored password has one mark at each end; Mid keeps what lies between them, so
        ' "[abc]" gives "abc", while two characters or fewer give "".
        Dim sPassW As String = pfwIni_Leer(sArchivoIni, "Certificado", "Password", "")
        Return New SELBEVIO.Certificado With {
            .Ubic = pfwIni_Leer(sArchivoIni, "Certificado", "Ruta", ""),
            .Cer = pfwIni_Leer(sArchivoIni, "Certificado", "Certificado", ""),
            .Key = pfwIni_Leer(sArchivoIni, "Certificado", "Llave", ""),
            .Contraseña = If(sPassW.Length >= 2, Mid(sPassW, 2, sPassW.Length - 2), "")}
    End Function

    ''' <summary>The CSD's certificate number: the 20 digits its serial holds.</summary>
    Private Function pfCFD_NoCertificado(ByVal oCertificado As SELBEVIO.Certificado) As String
        Dim sInicio As String = "", sTerminacion As String = "", sSerie As String = "", sNumero As String = ""
        ' leerCER reads the .cer at folder Ruta joined with file Certificado and fills sNumero;
        ' the other outputs are not used here.
        GarleTia.SelloDigital.leerCER(Path.Combine(oCertificado.Ubic, oCertificado.Cer), sInicio, sTerminacion, sSerie, sNumero)
        Return sNumero
    End Function

    ''' <summary>The stamp's data into the CFDI section, as the PDF reads it, and the job's outcome.</summary>
    Private Sub pfCFD_GuardarTimbre(ByVal oTimbre As TimbreFiscalDigital, ByVal sSello As String, ByVal sNoCertificado As String, ByVal sXML As String)
        ' One string in the form yyyy-MM-ddTHH:mm:ss is used for both FechaTimbrado and CadenaSAT,
        ' so the two always agree.
        Dim sFecha As String = oTimbre.FechaTimbrado.ToString("yyyy-MM-ddTHH:mm:ss")
        pfwIni_Guardar(sArchivoIni, "CFDI", "UUID", oTimbre.UUID)
        pfwIni_Guardar(sArchivoIni, "CFDI", "FechaTimbrado", sFecha)
        pfwIni_Guardar(sArchivoIni, "CFDI", "noCertificado", sNoCertificado)
        pfwIni_Guardar(sArchivoIni, "CFDI", "noCertificadoSAT", oTimbre.NoCertificadoSAT)
        pfwIni_Guardar(sArchivoIni, "CFDI", "RfcProvCertif", oTimbre.RfcProvCertif)
        pfwIni_Guardar(sArchivoIni, "CFDI", "selloSAT", oTimbre.SelloSAT)
        ' SelloCFDI and CadenaSAT are written with pfwIni_GuardarGrupo and 1000, unlike the
        ' single-key values around them.
        pfwIni_GuardarGrupo(sArchivoIni, "CFDI", "SelloCFDI", sSello, 1000)
        ' CadenaSAT is built as
        ' ||Version|UUID|FechaTimbrado|RfcProvCertif|Sello|NoCertificadoSAT||, with the date
        ' string formatted above.
        pfwIni_GuardarGrupo(sArchivoIni, "CFDI", "CadenaSAT", String.Format("||{0}|{1}|{2}|{3}|{4}|{5}||", oTimbre.Version, oTimbre.UUID, sFecha,
                                                                            oTimbre.RfcProvCertif, sSello, oTimbre.NoCertificadoSAT), 1000)
        pfwIni_Guardar(sArchivoIni, "CFDI", "ArchivoXML", sXML)
        ' Code 200 and Proceso "T" in the CFDI section, plus the ACE keys below, mark the job as
        ' stamped for whoever reads the ini.
        pfwIni_Guardar(sArchivoIni, "CFDI", "Codigo", "200")
        pfwIni_Guardar(sArchivoIni, "CFDI", "Msj", "CFDI timbrado")
        pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "T")
        pfwIni_Guardar(sArchivoIni, "ACE", "CFDI_Generado", sXML)
        pfwIni_Guardar(sArchivoIni, "ACE", "Proceso", "T")
    End Sub

    ''' <summary>A text key of the ini, or Nothing when blank (the attribute is then left out).</summary>
    Private Function pfCFD_Texto(ByVal sSeccion As String, ByVal sClave As String) As String
        Dim sValor As String = pfwIni_Leer(sArchivoIni, sSeccion, sClave, "")
        ' Optional attributes use this reader; required ones call pfwIni_Leer directly, so a blank
        ' required value stays "" and is still written.
        Return If(sValor = "", Nothing, sValor)
    End Function

    ''' <summary>A number of the ini with the decimals it is written with (0.160000 stays 0.160000); blank is 0.</summary>
    Private Function pfCFD_Decimal(ByVal sSeccion As String, ByVal sClave As String) As Decimal
        Dim dValor As Decimal
        ' The number is parsed with the invariant culture, so only '.' is a decimal point; "1,5"
        ' or any text that does not parse fails, and the result stays 0. Decimal keeps the scale
        ' as written.
        Decimal.TryParse(pfwIni_Leer(sArchivoIni, sSeccion, sClave, ""), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dValor)
        Return dValor
    End Function

    ''' <summary>The Comprobante from the sections Comprobante, EMISOR, RECEPTOR, CONCEPTO, InformacionGlobal and CfdiRelacionados.</summary>
    Private Function pfCFD_Comprobante() As Comprobante
        Dim oComprobante As New Comprobante With {
            .Serie = pfCFD_Texto("Comprobante", "Serie"),
            .Folio = pfCFD_Texto("Comprobante", "Folio"),
            .Fecha = pfwIni_Leer(sArchivoIni, "Comprobante", "FechaT", ""),
            .FormaPago = pfCFD_Texto("Comprobante", "FormaPago"),
            .CondicionesDePago = pfCFD_Texto("Comprobante", "CondicionesDePago"),
            .SubTotal = pfCFD_Decimal("Comprobante", "subtotal"),
            .Descuento = pfCFD_Decimal("Comprobante", "descuento"),
            .Moneda = pfwIni_Leer(sArchivoIni, "Comprobante", "Moneda", "MXN"),
            .TipoCambio = pfCFD_Decimal("Comprobante", "TipoCambio"),
            .Total = pfCFD_Decimal("Comprobante", "total"),
            .TipoDeComprobante = pfwIni_Leer(sArchivoIni, "Comprobante", "TipoDeComprobante", "I"),
            .Exportacion = pfwIni_Leer(sArchivoIni, "Comprobante", "Exportacion", "01"),
            .MetodoPago = pfCFD_Texto("Comprobante", "MetodoPago"),
            .LugarExpedicion = pfwIni_Leer(sArchivoIni, "Comprobante", "LugarExpedicion", ""),
            .Confirmacion = pfCFD_Texto("Comprobante", "Confirmacion")}
        ' A zero Descuento or TipoCambio is left out of the XML; TipoCambio 1 is kept.
        oComprobante.DescuentoSpecified = oComprobante.Descuento <> 0
        oComprobante.TipoCambioSpecified = oComprobante.TipoCambio <> 0

        ' InformacionGlobal is built only when Periodicidad holds a value; Ejercicio becomes the
        ' Año as a Short.
        If pfwIni_Leer(sArchivoIni, "InformacionGlobal", "Periodicidad", "") <> "" Then
            oComprobante.InformacionGlobal = New ComprobanteInformacionGlobal With {
                .Periodicidad = pfwIni_Leer(sArchivoIni, "InformacionGlobal", "Periodicidad", ""),
                .Meses = pfwIni_Leer(sArchivoIni, "InformacionGlobal", "Meses", ""),
                .Año = CShort(CVDoble(pfwIni_Leer(sArchivoIni, "InformacionGlobal", "Ejercicio", "")))}
        End If

        ' The related UUIDs are keyed UUID00, UUID01 and so on, two digits from 0, and all of them
        ' go into one group that takes only TipoRelacion00.
        Dim iRelacionados As Integer = CVGrupoCantidad(sArchivoIni, "Comprobante", "CfdiRelacionados")
        If iRelacionados > 0 Then
            Dim lRelacionados As New List(Of ComprobanteCfdiRelacionadosCfdiRelacionado)
            For i As Integer = 0 To iRelacionados - 1
                lRelacionados.Add(New ComprobanteCfdiRelacionadosCfdiRelacionado With {.UUID = pfwIni_Leer(sArchivoIni, "CfdiRelacionados", "UUID" & Format(i, "00"), "")})
            Next
            oComprobante.CfdiRelacionados = {New ComprobanteCfdiRelacionados With {
                .TipoRelacion = pfwIni_Leer(sArchivoIni, "CfdiRelacionados", "TipoRelacion00", ""), .CfdiRelacionado = lRelacionados.ToArray()}}
        End If

        oComprobante.Emisor = New ComprobanteEmisor With {
            .Rfc = pfwIni_Leer(sArchivoIni, "EMISOR", "rfc", ""),
            .Nombre = pfwIni_Leer(sArchivoIni, "EMISOR", "nombre", ""),
            .RegimenFiscal = pfwIni_Leer(sArchivoIni, "EMISOR", "RegimenFiscal", ""),
            .FacAtrAdquirente = pfCFD_Texto("EMISOR", "FacAtrAdquirente")}
        ' DomicilioFiscalReceptor is read from key codigoPostal, and RegimenFiscalReceptor from
        ' key RegimenFiscal.
        oComprobante.Receptor = New ComprobanteReceptor With {
            .Rfc = pfwIni_Leer(sArchivoIni, "RECEPTOR", "rfc", ""),
            .Nombre = pfwIni_Leer(sArchivoIni, "RECEPTOR", "nombre", ""),
            .DomicilioFiscalReceptor = pfwIni_Leer(sArchivoIni, "RECEPTOR", "codigoPostal", ""),
            .ResidenciaFiscal = pfCFD_Texto("RECEPTOR", "ResidenciaFiscal"),
            .NumRegIdTrib = pfCFD_Texto("RECEPTOR", "NumRegIdTrib"),
            .RegimenFiscalReceptor = pfwIni_Leer(sArchivoIni, "RECEPTOR", "RegimenFiscal", ""),
            .UsoCFDI = pfwIni_Leer(sArchivoIni, "RECEPTOR", "UsoCFDI", "")}

        ' The concepts must be built first, because the document's taxes are summed from them.
        oComprobante.Conceptos = pfCFD_Conceptos()
        oComprobante.Impuestos = pfCFD_Impuestos(oComprobante.Conceptos)
        Return oComprobante
    End Function

    ''' <summary>
    ''' CONCEPTO: Conceptos (count) and numbered keys from 0 (cantidad0, descripcion0 ...); each
    ''' concept's taxes are TrasladoBase0_0, TrasladoImpuesto0_0, TrasladoFactor0_0,
    ''' TrasladoTasaOCuota0_0, TrasladoImporte0_0 (RetBase0_0 ... for withholdings), numbered
    ''' from 0 up to the first group without a Base, as modPDF prints them.
    ''' </summary>
    Private Function pfCFD_Conceptos() As ComprobanteConcepto()
        Dim lConceptos As New List(Of ComprobanteConcepto)
        ' Keys are numbered from 0 with no padding, so the tenth concept uses cantidad9 and the
        ' eleventh uses cantidad10.
        For i As Integer = 0 To CVGrupoCantidad(sArchivoIni, sINI_CONCEPTO, "Conceptos") - 1
            Dim n As String = Format(i, "0")
            ' ObjetoImp comes from key c_ObjetoImp and defaults to "01" when blank.
            Dim oConcepto As New ComprobanteConcepto With {
                .ClaveProdServ = pfwIni_Leer(sArchivoIni, sINI_CONCEPTO, "ClaveProdServ" & n, ""),
                .NoIdentificacion = pfCFD_Texto(sINI_CONCEPTO, "codigo" & n),
                .Cantidad = pfCFD_Decimal(sINI_CONCEPTO, "cantidad" & n),
                .ClaveUnidad = pfwIni_Leer(sArchivoIni, sINI_CONCEPTO, "ClaveUnidad" & n, ""),
                .Unidad = pfCFD_Texto(sINI_CONCEPTO, "unidad" & n),
                .Descripcion = pfwIni_Leer(sArchivoIni, sINI_CONCEPTO, "descripcion" & n, ""),
                .ValorUnitario = pfCFD_Decimal(sINI_CONCEPTO, "valorunitario" & n),
                .Importe = pfCFD_Decimal(sINI_CONCEPTO, "importe" & n),
                .Descuento = pfCFD_Decimal(sINI_CONCEPTO, "descuento" & n),
                .ObjetoImp = pfwIni_Leer(sArchivoIni, sINI_CONCEPTO, "c_ObjetoImp" & n, "01")}
            oConcepto.DescuentoSpecified = oConcepto.Descuento <> 0

            Dim lTraslados As New List(Of ComprobanteConceptoImpuestosTraslado)
            Dim lRetenciones As New List(Of ComprobanteConceptoImpuestosRetencion)
            Dim g As Integer = 0
            ' Tax groups are read from 0 until the first one with no Base; with TrasladoBase0_0
            ' and 0_1 set and 0_2 blank, two transfers are read and any 0_3 is never reached.
            Do While pfwIni_Leer(sArchivoIni, sINI_CONCEPTO, "TrasladoBase" & n & "_" & g, "") <> ""
                Dim sG As String = n & "_" & g
                Dim oTraslado As New ComprobanteConceptoImpuestosTraslado With {
                    .Base = pfCFD_Decimal(sINI_CONCEPTO, "TrasladoBase" & sG),
                    .Impuesto = pfwIni_Leer(sArchivoIni, sINI_CONCEPTO, "TrasladoImpuesto" & sG, ""),
                    .TipoFactor = pfwIni_Leer(sArchivoIni, sINI_CONCEPTO, "TrasladoFactor" & sG, ""),
                    .TasaOCuota = pfCFD_Decimal(sINI_CONCEPTO, "TrasladoTasaOCuota" & sG),
                    .Importe = pfCFD_Decimal(sINI_CONCEPTO, "TrasladoImporte" & sG)}
                ' An exempt transfer carries neither rate nor amount.
                oTraslado.TasaOCuotaSpecified = oTraslado.TipoFactor <> "Exento"
                ' Importe is written only when TasaOCuota is, so an Exento transfer carries only
                ' Base, Impuesto and TipoFactor.
                oTraslado.ImporteSpecified = oTraslado.TasaOCuotaSpecified
                lTraslados.Add(oTraslado)
                g += 1
            Loop
            g = 0
            Do While pfwIni_Leer(sArchivoIni, sINI_CONCEPTO, "RetBase" & n & "_" & g, "") <> ""
                Dim sG As String = n & "_" & g
                lRetenciones.Add(New ComprobanteConceptoImpuestosRetencion With {
                    .Base = pfCFD_Decimal(sINI_CONCEPTO, "RetBase" & sG),
                    .Impuesto = pfwIni_Leer(sArchivoIni, sINI_CONCEPTO, "RetImpuesto" & sG, ""),
                    .TipoFactor = pfwIni_Leer(sArchivoIni, sINI_CONCEPTO, "RetFactor" & sG, ""),
                    .TasaOCuota = pfCFD_Decimal(sINI_CONCEPTO, "RetTasaOCuota" & sG),
                    .Importe = pfCFD_Decimal(sINI_CONCEPTO, "RetImporte" & sG)})
                g += 1
            Loop
            ' An empty list becomes Nothing, so a concept with only transfers has no empty
            ' Retenciones node, and a concept with neither has no Impuestos node.
            If lTraslados.Count > 0 Or lRetenciones.Count > 0 Then
                oConcepto.Impuestos = New ComprobanteConceptoImpuestos With {
                    .Traslados = If(lTraslados.Count > 0, lTraslados.ToArray(), Nothing),
                    .Retenciones = If(lRetenciones.Count > 0, lRetenciones.ToArray(), Nothing)}
            End If
            lConceptos.Add(oConcepto)
        Next
        Return lConceptos.ToArray()
    End Function

    ''' <summary>The document's taxes: the concepts' transfers grouped by tax, factor and rate, and their withholdings by tax.</summary>
    Private Function pfCFD_Impuestos(ByVal aConceptos As ComprobanteConcepto()) As ComprobanteImpuestos
        ' Only concepts that carry taxes are used.
        Dim aImpuestos = aConceptos.Where(Function(c) c.Impuestos IsNot Nothing).Select(Function(c) c.Impuestos).ToList()
        ' Transfers are grouped by tax, factor and rate text. For example, two IVA transfers at
        ' 0.160000 with bases 100 and 50 and amounts 16 and 8 give one entry with Base 150 and
        ' Importe 24. Since the text keeps the decimal scale, 0.16 and 0.160000 fall into separate
        ' groups.
        Dim aTraslados = aImpuestos.Where(Function(i) i.Traslados IsNot Nothing).SelectMany(Function(i) i.Traslados) _
            .GroupBy(Function(t) t.Impuesto & "|" & t.TipoFactor & "|" & t.TasaOCuota.ToString()) _
            .Select(Function(gr) New ComprobanteImpuestosTraslado With {
                .Base = gr.Sum(Function(t) t.Base), .Impuesto = gr.First().Impuesto, .TipoFactor = gr.First().TipoFactor,
                .TasaOCuota = gr.First().TasaOCuota, .TasaOCuotaSpecified = gr.First().TasaOCuotaSpecified,
                .Importe = gr.Sum(Function(t) t.Importe), .ImporteSpecified = gr.First().ImporteSpecified}).ToArray()
        ' Withholdings are grouped by tax alone and carry only Impuesto and the summed Importe,
        ' without Base or rate.
        Dim aRetenciones = aImpuestos.Where(Function(i) i.Retenciones IsNot Nothing).SelectMany(Function(i) i.Retenciones) _
            .GroupBy(Function(r) r.Impuesto) _
            .Select(Function(gr) New ComprobanteImpuestosRetencion With {.Impuesto = gr.Key, .Importe = gr.Sum(Function(r) r.Importe)}).ToArray()
        ' With no taxes at all, the Comprobante gets no Impuestos node.
        If aTraslados.Length = 0 And aRetenciones.Length = 0 Then Return Nothing
        Dim oImpuestos As New ComprobanteImpuestos
        If aTraslados.Length > 0 Then
            oImpuestos.Traslados = aTraslados
            ' Only transfers with an Importe are summed; when every transfer is Exento, the total
            ' is left out of the XML.
            oImpuestos.TotalImpuestosTrasladados = aTraslados.Where(Function(t) t.ImporteSpecified).Sum(Function(t) t.Importe)
            oImpuestos.TotalImpuestosTrasladadosSpecified = aTraslados.Any(Function(t) t.ImporteSpecified)
        End If
        If aRetenciones.Length > 0 Then
            oImpuestos.Retenciones = aRetenciones
            ' The withheld total is always written when any withholding exists.
            oImpuestos.TotalImpuestosRetenidos = aRetenciones.Sum(Function(r) r.Importe)
            oImpuestos.TotalImpuestosRetenidosSpecified = True
        End If
        Return oImpuestos
    End Function
End Module
