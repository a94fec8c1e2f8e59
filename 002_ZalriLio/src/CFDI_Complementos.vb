''' <summary>
''' Builders for the foreign-trade and bill-of-lading sections. All values come from the settings
''' file in sArchivoIni, where blank or "-" means no value.
''' </summary>
Module CFDI_Complementos

  ''' <summary>
  ''' Builds the Comercio Exterior 2.0 section from the settings sections Compl_CE20,
  ''' Compl_CE20_Emisor, Compl_CE20_Propietarios, Compl_CE20_Receptor, Compl_CE20_Destinatario_nn
  ''' and Compl_CE20_Mercancia_nn. On success it appends one element to complementoXML, ORs the
  ''' ComercioExterior20 flag into complementosCFDI40 and adds schemaActual to schemaCFDI. It
  ''' returns False on success. Conversion failures throw instead of setting sError.
  ''' </summary>
  Function pfrCFDI_ComercioExterior20(ByRef complementoXML As List(Of System.Xml.XmlElement),
                           schemaActual As String, ByRef schemaCFDI As String, ByRef complementosCFDI40 As DALTANEX.SELBEVIOv40.Complementos, ByRef sError As String) As Object

    ' sTmp holds the settings section for every read that follows. It is reassigned before each
    ' group, so a read placed after a reassignment takes its value from the new section, not the
    ' one its neighbours use.
    Dim sTmp As String

    ' Each step writes its label to ACE/Avance in the settings file before it runs. If a later
    ' step throws, the last label written shows the step reached.
    pfwIni_Guardar(modCFD.sArchivoIni, "ACE", "Avance", "Datos del Complemento de Comercio Exterior 2.0", True)
    '   Llenamos los valores para el Complement de Comercio Exterior

    Dim complementoCE20 As New ComercioExterior20.ComercioExterior,
          complementoCE20Emisor As ComercioExterior20.ComercioExteriorEmisor,
          complementoCE20EmisorDomicilio As ComercioExterior20.ComercioExteriorEmisorDomicilio,
          complementoCE20Propietario As ComercioExterior20.ComercioExteriorPropietario,
          complementoCE20Receptor As ComercioExterior20.ComercioExteriorReceptor,
          complementoCE20ReceptorDomicilio As ComercioExterior20.ComercioExteriorReceptorDomicilio,
          complementoCE20Destinatario As ComercioExterior20.ComercioExteriorDestinatario,
          complementoCE20DestinatarioDomicilio As ComercioExterior20.ComercioExteriorDestinatarioDomicilio,
          complementoCE20Mercancia As ComercioExterior20.ComercioExteriorMercancia

    ' Receives the element that CFDI_CreaComplemento builds from the filled object near the end.
    ' It is appended to complementoXML only after every section below has been read.
    Dim xmlComplemento As System.Xml.XmlElement

    complementoCE20.Version = "2.0"

    ' The text in parentheses tells the progress labels apart. The order is CE, EM, EM - Do, Pr,
    ' Re, De, Me, F and Fi, so the last label stored in ACE/Avance shows how far the build got.
    pfwIni_Guardar(modCFD.sArchivoIni, "ACE", "Avance", "Datos del Complemento de Comercio Exterior 2.0 (CE)", True)
    ' Compl_CE20 is the main section. It holds the header values and also the Destinatarios and
    ' Mercancias counts that are read further down.
    sTmp = "Compl_CE20"
    ' This read replaces the "2.0" set just above, so the settings file must say exactly "2.0" for
    ' the section to be built.
    complementoCE20.Version = pfwIni_Leer(sArchivoIni, sTmp, "Version", "")
    ' A Version other than "2.0", including a missing key, returns False with no element added and
    ' no flag set. Success also returns False, so the return value alone does not tell the two
    ' apart.
    If complementoCE20.Version <> "2.0" Then Return False

    ' A blank or "-" value becomes Nothing here, so the IsNullOrEmpty test on the next line only
    ' has to check the cleaned value.
    complementoCE20.MotivoTraslado = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "MotivoTraslado", ""))
    ' CVTextoCfdi already turned "-" into Nothing, so "-" also leaves MotivoTraslado unspecified.
    complementoCE20.MotivoTrasladoSpecified = Not String.IsNullOrEmpty(complementoCE20.MotivoTraslado)

    ' ClaveDePedimento has no Specified flag in this code. Blank or "-" leaves it Nothing, and any
    ' other text is copied as is.
    complementoCE20.ClaveDePedimento = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "ClaveDePedimento", ""))
    ' The key is read twice. A blank or "-" value gives 0. Any other value must convert with CInt,
    ' or the call throws.
    If CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "CertificadoOrigen", "")) IsNot Nothing Then
      ' CInt parses the text with the current culture and rounds halves to even. For example,
      ' "1.5" gives 2 and "2.5" gives 2 where "." is the decimal separator.
      complementoCE20.CertificadoOrigen = CInt(pfwIni_Leer(sArchivoIni, sTmp, "CertificadoOrigen", ""))
    Else
      ' The explicit 0 keeps CertificadoOrigen defined on the blank path, where calling CInt on
      ' blank text would throw.
      complementoCE20.CertificadoOrigen = 0
    End If

    ' NumCertificadoOrigen and NumeroExportadorConfiable have no Specified flags. A blank or "-"
    ' value only leaves them Nothing.
    complementoCE20.NumCertificadoOrigen = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "NumCertificadoOrigen", ""))
    complementoCE20.NumeroExportadorConfiable = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "NumeroExportadorConfiable", ""))
    ' Incoterm goes through CVTextoCfdi, so a "-" value leaves it unspecified, as with
    ' MotivoTraslado above.
    complementoCE20.Incoterm = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "Incoterm", ""))
    ' The test runs on the cleaned value, so the flag is True exactly when Incoterm holds text
    ' other than "-".
    complementoCE20.IncotermSpecified = Not String.IsNullOrEmpty(complementoCE20.Incoterm)

    ' These two values have no blank handling. CDec of an empty string throws, so TipoCambioUSD
    ' and TotalUSD must both hold numbers.
    complementoCE20.TipoCambioUSD = CDec(pfwIni_Leer(sArchivoIni, sTmp, "TipoCambioUSD", ""))
    ' CDec parses with the current culture's separators. For example, "1234.50" gives 1234.5 where
    ' "." is the decimal separator, and text in another culture's format can throw or give a
    ' different number.
    complementoCE20.TotalUSD = CDec(pfwIni_Leer(sArchivoIni, sTmp, "TotalUSD", ""))
    ' Observaciones is cleaned like the other optional text, so "-" leaves it Nothing.
    complementoCE20.Observaciones = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "Observaciones", ""))

    ' The issuer part has two progress steps, EM for the CURP and EM - Do for the address, so a
    ' failure can be traced to one of them.
    pfwIni_Guardar(modCFD.sArchivoIni, "ACE", "Avance", "Datos del Complemento de Comercio Exterior 2.0 (EM)", True)
    ' Compl_CE20_Emisor is used both for the issuer object and for its address below. sTmp is not
    ' changed between them.
    sTmp = "Compl_CE20_Emisor"
    ' The CURP and the address keys below share the section Compl_CE20_Emisor.
    complementoCE20Emisor = New ComercioExterior20.ComercioExteriorEmisor() With {
      .Curp = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "Curp", ""))
    }

    ' From here the issuer's address keys are read without a suffix, because the issuer has a
    ' single address.
    pfwIni_Guardar(modCFD.sArchivoIni, "ACE", "Avance", "Datos del Complemento de Comercio Exterior 2.0 (EM - Do)", True)
    ' A new address object is built each time the function runs, so nothing carries over from an
    ' earlier call.
    complementoCE20EmisorDomicilio = New ComercioExterior20.ComercioExteriorEmisorDomicilio()
    complementoCE20EmisorDomicilio.Calle = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "Calle", ""))
    complementoCE20EmisorDomicilio.NumeroExterior = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "NumeroExterior", ""))
    complementoCE20EmisorDomicilio.NumeroInterior = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "NumeroInterior", ""))
    complementoCE20EmisorDomicilio.Colonia = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "Colonia", ""))
    ' CVTextoCfdiEspecificado gets the value CVTextoCfdi already cleaned. The flag is therefore
    ' True exactly when Colonia is not Nothing. Localidad and Municipio below use the same
    ' pattern.
    complementoCE20EmisorDomicilio.ColoniaSpecified = CVTextoCfdiEspecificado(complementoCE20EmisorDomicilio.Colonia)
    complementoCE20EmisorDomicilio.Localidad = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "Localidad", ""))
    complementoCE20EmisorDomicilio.LocalidadSpecified = CVTextoCfdiEspecificado(complementoCE20EmisorDomicilio.Localidad)
    complementoCE20EmisorDomicilio.Referencia = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "Referencia", ""))
    complementoCE20EmisorDomicilio.Municipio = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "Municipio", ""))
    complementoCE20EmisorDomicilio.MunicipioSpecified = CVTextoCfdiEspecificado(complementoCE20EmisorDomicilio.Municipio)
    complementoCE20EmisorDomicilio.Estado = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "Estado", ""))
    complementoCE20EmisorDomicilio.Pais = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "Pais", ""))
    ' Calle, the two house numbers, Referencia, Estado, Pais and CodigoPostal have no Specified
    ' flags. Blank or "-" only leaves them Nothing.
    complementoCE20EmisorDomicilio.CodigoPostal = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "CodigoPostal", ""))
    ' The address hangs off the issuer, and the issuer is attached to the section on the next
    ' line. The issuer is attached even when every key in its section is blank.
    complementoCE20Emisor.Domicilio = complementoCE20EmisorDomicilio
    complementoCE20.Emisor = complementoCE20Emisor

    ' The owners step has its own label "(Pr)", so an exception in the owners loop leaves that
    ' label stored.
    pfwIni_Guardar(modCFD.sArchivoIni, "ACE", "Avance", "Datos del Complemento de Comercio Exterior 2.0 (Pr)", True)
    ' Owners are read from their own section, Compl_CE20_Propietarios, which holds the count as
    ' well as the suffixed keys.
    sTmp = "Compl_CE20_Propietarios"
    ' Owners are collected in a list so that dropped entries leave no gaps in the final array.
    Dim listaCE20Pr As New List(Of ComercioExterior20.ComercioExteriorPropietario)
    ' The owner count comes from the Propietarios key. Per-owner keys carry a zero-based two-digit
    ' suffix: NumRegIdTrib_00 and ResidenciaFiscal_00 for the first owner, _01 for the second. A
    ' count of 0 skips the loop.
    For i As Integer = 0 To CShort(CVDoble(pfwIni_Leer(sArchivoIni, sTmp, "Propietarios", ""))) - 1
      ' A fresh owner object is built for each suffix, so values from one owner never leak into
      ' the next.
      complementoCE20Propietario = New ComercioExterior20.ComercioExteriorPropietario() With {
        .NumRegIdTrib = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, String.Format("NumRegIdTrib_{0:00}", i), "")),
        .ResidenciaFiscal = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, String.Format("ResidenciaFiscal_{0:00}", i), ""))
      }
      ' An owner is kept when either value is present. An owner with both blank is dropped without
      ' shifting the later suffixes.
      If complementoCE20Propietario.NumRegIdTrib IsNot Nothing Or complementoCE20Propietario.ResidenciaFiscal IsNot Nothing Then
        ' Only kept owners are added. With Propietarios=3 and both values of _01 blank, the array
        ' holds owners _00 and _02.
        listaCE20Pr.Add(complementoCE20Propietario)
      End If
    Next
    ' Propietario stays unset, rather than an empty array, when no owner is kept.
    If listaCE20Pr.Count > 0 Then complementoCE20.Propietario = listaCE20Pr.ToArray()

    ' The receiver step has the single label "(Re)" for both its id and its address.
    pfwIni_Guardar(modCFD.sArchivoIni, "ACE", "Avance", "Datos del Complemento de Comercio Exterior 2.0 (Re)", True)
    ' Compl_CE20_Receptor holds the receiver's NumRegIdTrib and its single, unsuffixed address.
    sTmp = "Compl_CE20_Receptor"
    ' The receiver's id and address keys share the section Compl_CE20_Receptor.
    complementoCE20Receptor = New ComercioExterior20.ComercioExteriorReceptor() With {
      .NumRegIdTrib = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "NumRegIdTrib", ""))
    }
    ' The receiver's address has no Specified flags. Every field is only cleaned, so blank or "-"
    ' leaves it Nothing.
    complementoCE20ReceptorDomicilio = New ComercioExterior20.ComercioExteriorReceptorDomicilio() With {
      .Calle = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "Calle", "")),
      .NumeroExterior = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "NumeroExterior", "")),
      .NumeroInterior = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "NumeroInterior", "")),
      .Colonia = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "Colonia", "")),
      .Localidad = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "Localidad", "")),
      .Referencia = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "Referencia", "")),
      .Municipio = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "Municipio", "")),
      .Estado = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "Estado", "")),
      .Pais = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "Pais", "")),
      .CodigoPostal = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "CodigoPostal", ""))
    }
    ' The address and the receiver are always attached, even when every key is blank, because no
    ' presence test is made here.
    complementoCE20Receptor.Domicilio = complementoCE20ReceptorDomicilio
    ' After this line sTmp still names the receiver section, which is why it is reset before the
    ' Destinatarios count.
    complementoCE20.Receptor = complementoCE20Receptor
    ' The Destinatarios count lives in the main section Compl_CE20, so the section name is reset
    ' here before the count is read.
    sTmp = "Compl_CE20"

    '*** Destinatarios es una propiedad del CFDI en el complemento ComercioExterior, por lo que es importante proporcionar los valores de todas sus propiedades
    pfwIni_Guardar(modCFD.sArchivoIni, "ACE", "Avance", "Datos del Complemento de Comercio Exterior 2.0 (De)", True)
    ' CShort rounds a fractional count halves to even and throws for a count beyond the Short
    ' range. A missing or zero count gives no recipients.
    Dim Destinatarios As Short = CShort(CVDoble(pfwIni_Leer(sArchivoIni, sTmp, "Destinatarios", "")))
    ' Recipients are collected in a list and converted to an array once the loop is done.
    Dim listaCE20Destinatario As New List(Of ComercioExterior20.ComercioExteriorDestinatario)
    ' The loop is zero-based to match the two-digit section suffixes. Destinatarios=2 reads
    ' Compl_CE20_Destinatario_00 and _01.
    For i2 As Integer = 0 To Destinatarios - 1
      ' Each recipient has its own section, Compl_CE20_Destinatario_00, _01 and so on. Its
      ' addresses are keys suffixed _00, _01 inside that section, e.g. Calle_00.
      sTmp = String.Format("Compl_CE20_Destinatario_{0:00}", i2)
      ' Nombre and NumRegIdTrib come from the recipient's own section. Neither has a presence
      ' test, so every counted recipient is added, even one that is blank.
      complementoCE20Destinatario = New ComercioExterior20.ComercioExteriorDestinatario() With {
        .Nombre = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "Nombre", "")),
        .NumRegIdTrib = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "NumRegIdTrib", ""))
      }
      ' Each recipient's Domicilios count is read from that recipient's section, not from
      ' Compl_CE20. Recipients can therefore have different numbers of addresses.
      Dim Domicilios As Short = CShort(CVDoble(pfwIni_Leer(sArchivoIni, sTmp, "Domicilios", "")))
      ' A new list is made for each recipient, so addresses do not pile up across recipients.
      Dim listaCE20DestinatarioDomicilios As New List(Of ComercioExterior20.ComercioExteriorDestinatarioDomicilio)
      ' i3 is zero-based. Domicilios=2 reads Calle_00 and Calle_01, and so on, in the current
      ' recipient section.
      For i3 As Integer = 0 To Domicilios - 1
        ' Recipient addresses carry no Specified flags. A blank or "-" key only leaves the field
        ' Nothing.
        complementoCE20DestinatarioDomicilio = New ComercioExterior20.ComercioExteriorDestinatarioDomicilio() With {
          .Calle = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, String.Format("Calle_{0:00}", i3), "")),
          .NumeroExterior = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, String.Format("NumeroExterior_{0:00}", i3), "")),
          .NumeroInterior = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, String.Format("NumeroInterior_{0:00}", i3), "")),
          .Colonia = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, String.Format("Colonia_{0:00}", i3), "")),
          .Localidad = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, String.Format("Localidad_{0:00}", i3), "")),
          .Referencia = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, String.Format("Referencia_{0:00}", i3), "")),
          .Municipio = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, String.Format("Municipio_{0:00}", i3), "")),
          .Estado = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, String.Format("Estado_{0:00}", i3), "")),
          .Pais = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, String.Format("Pais_{0:00}", i3), "")),
          .CodigoPostal = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, String.Format("CodigoPostal_{0:00}", i3), ""))
        }
        ' Every counted address is added, even when all of its keys are blank. Unlike owners,
        ' there is no presence test.
        listaCE20DestinatarioDomicilios.Add(complementoCE20DestinatarioDomicilio)
      Next
      ' Domicilio stays unset when the recipient's count is 0.
      If Domicilios > 0 Then complementoCE20Destinatario.Domicilio = listaCE20DestinatarioDomicilios.ToArray()
      ' The recipient is added whether or not it has addresses, so the array length always equals
      ' the Destinatarios count.
      listaCE20Destinatario.Add(complementoCE20Destinatario)
    Next
    ' Destinatario is always assigned. With a count of 0 it is an empty array, not Nothing, unlike
    ' Propietario.
    complementoCE20.Destinatario = listaCE20Destinatario.ToArray()

    '*** Mercancias es una propiedad del CFDI en el complemento ComercioExterior
    '*** Compl_CE20_Mercancia_00
    ' El original se ha modificado para acomodarse al estándar del CCE2. Proporcionará los valores de todas las Mercancías
    sTmp = "Compl_CE20"
    ' The goods part writes its own labels per item, so an exception inside the loop leaves a
    ' label that names the item number.
    pfwIni_Guardar(modCFD.sArchivoIni, "ACE", "Avance", "Datos del Complemento de Comercio Exterior 2.0 (Me)", True)
    ' The goods count is read from the main section Compl_CE20.
    Dim Mercancias As Short = CShort(CVDoble(pfwIni_Leer(sArchivoIni, sTmp, "Mercancias", "")))
    ' Goods are collected in a list. Every counted item is added, with no presence test.
    Dim listaCE20Mercancias As New List(Of ComercioExterior20.ComercioExteriorMercancia)
    ' i4 is zero-based, so Mercancias=3 reads Compl_CE20_Mercancia_00, _01 and _02.
    For i4 As Integer = 0 To Mercancias - 1
      ' Progress labels count from 1 while section names count from 0. Item 0 is labelled "(Me1)"
      ' and read from Compl_CE20_Mercancia_00.
      pfwIni_Guardar(modCFD.sArchivoIni, "ACE", "Avance", String.Format("Datos del Complemento de Comercio Exterior 2.0 (Me{0})", i4 + 1), True)
      ' Each item has its own section. Its Descripciones count and description keys are read from
      ' it, not from Compl_CE20.
      sTmp = String.Format("Compl_CE20_Mercancia_{0:00}", i4)
      ' NoIdentificacion has no Specified flag. FraccionArancelaria gets its flag on the next line
      ' from the cleaned value.
      complementoCE20Mercancia = New ComercioExterior20.ComercioExteriorMercancia() With {
          .NoIdentificacion = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "NoIdentificacion", "")),
          .FraccionArancelaria = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "FraccionArancelaria", ""))
        }
      ' The flag is True exactly when FraccionArancelaria is not Nothing after cleaning.
      complementoCE20Mercancia.FraccionArancelariaSpecified = CVTextoCfdiEspecificado(complementoCE20Mercancia.FraccionArancelaria)

      ' The letters after the item number (a, ua, b, then c, c1, c2, c3, c5, c6) mark the step
      ' within the item, so the last stored label narrows a failure to one key group.
      pfwIni_Guardar(modCFD.sArchivoIni, "ACE", "Avance", String.Format("Datos del Complemento de Comercio Exterior 2.0 (Me{0})a", i4 + 1), True)
      ' CVTextoCfdi turns blank or "-" into Nothing, which CDec converts to 0. Any other text that
      ' is not a number makes CDec throw.
      complementoCE20Mercancia.CantidadAduana = CDec(CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "CantidadAduana", "")))
      ' CStr of a Decimal always gives digits such as "0", never blank or "-". So this flag comes
      ' out True every time, and a blank CantidadAduana is written as 0.
      complementoCE20Mercancia.CantidadAduanaSpecified = CVTextoCfdiEspecificado(CStr(complementoCE20Mercancia.CantidadAduana))

      ' The label "ua" marks the UnidadAduana step, so a failure there can be told apart from the
      ' quantity and value steps.
      pfwIni_Guardar(modCFD.sArchivoIni, "ACE", "Avance", String.Format("Datos del Complemento de Comercio Exterior 2.0 (Me{0})ua", i4 + 1), True)
      ' The raw value is kept in sUnidadAduana, so it can be shortened before it is cleaned.
      Dim sUnidadAduana As String = pfwIni_Leer(sArchivoIni, sTmp, "UnidadAduana", "")
      ' Only the first two characters are kept, e.g. "ABCD" becomes "AB". Shorter text is left as
      ' is.
      If Not String.IsNullOrEmpty(sUnidadAduana) AndAlso sUnidadAduana.Length > 2 Then sUnidadAduana = sUnidadAduana.Substring(0, 2)
      ' Shortening comes before cleaning, so a "-" value (one character) reaches CVTextoCfdi
      ' intact and still means no value.
      complementoCE20Mercancia.UnidadAduana = CVTextoCfdi(sUnidadAduana)
      ' The flag follows the cleaned text, so a blank or "-" UnidadAduana is left unspecified.
      complementoCE20Mercancia.UnidadAduanaSpecified = CVTextoCfdiEspecificado(complementoCE20Mercancia.UnidadAduana)

      ' The label "b" marks the unit value and dollar value step of the current item.
      pfwIni_Guardar(modCFD.sArchivoIni, "ACE", "Avance", String.Format("Datos del Complemento de Comercio Exterior 2.0 (Me{0})b", i4 + 1), True)
      ' A blank or "-" value becomes Nothing, and CDec turns it into 0. Other text is parsed with
      ' the current culture.
      complementoCE20Mercancia.ValorUnitarioAduana = CDec(CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "ValorUnitarioAduana", "")))
      ' As with CantidadAduana, the Decimal turned back into text is never blank, so this flag is
      ' always True.
      complementoCE20Mercancia.ValorUnitarioAduanaSpecified = CVTextoCfdiEspecificado(CStr(complementoCE20Mercancia.ValorUnitarioAduana))
      ' ValorDolares has no Specified flag. A blank or "-" value is written as 0.
      complementoCE20Mercancia.ValorDolares = CDec(CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, "ValorDolares", "")))

      ' The description count comes from the item's own section. CShort rounds and range-checks it
      ' like the other counts.
      Dim Descripciones As Short = CShort(CVDoble(pfwIni_Leer(sArchivoIni, sTmp, "Descripciones", "")))
      ' A new list is made for each item, so descriptions from one item never show up under
      ' another.
      Dim listaCE20DescripcionesEspecificas As New List(Of ComercioExterior20.ComercioExteriorMercanciaDescripcionesEspecificas)

      ' The label "c" marks the start of the description entries for this item.
      pfwIni_Guardar(modCFD.sArchivoIni, "ACE", "Avance", String.Format("Datos del Complemento de Comercio Exterior 2.0 (Me{0}c)", i4 + 1), True)
      Dim i5 As Short = 0
      ' Description entries are read from suffix 00 up to Descripciones-1. For example,
      ' Descripciones=3 reads Marca_00, Marca_01 and Marca_02 with their Modelo,
      ' SubModelo and NumeroSerie keys, so at most three entries are added.
      For i6 As Integer = 0 To Descripciones - 1
        ' A fresh entry object is made for each suffix, so a dropped entry leaves nothing behind
        ' in the next one.
        Dim complementoCE20DescripcionesEspecificas As New ComercioExterior20.ComercioExteriorMercanciaDescripcionesEspecificas()

        ' Labels c1, c2 and c3 mark the reads of Marca, Modelo and NumeroSerie. A failure can
        ' therefore be traced to one key of the current entry.
        pfwIni_Guardar(modCFD.sArchivoIni, "ACE", "Avance", String.Format("Datos del Complemento de Comercio Exterior 2.0 (Me{0}c1)", i4 + 1), True)
        ' All four description keys use the same two-digit suffix, i6, so Marca_01 pairs with
        ' Modelo_01, SubModelo_01 and NumeroSerie_01.
        complementoCE20DescripcionesEspecificas.Marca = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, String.Format("Marca_{0:00}", i6), ""))
        Dim b1 As Boolean = CVTextoCfdiEspecificado(complementoCE20DescripcionesEspecificas.Marca)

        ' Modelo is stored on the entry whether or not it is blank. Blank or "-" leaves it
        ' Nothing.
        complementoCE20DescripcionesEspecificas.Modelo = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, String.Format("Modelo_{0:00}", i6), ""))
        pfwIni_Guardar(modCFD.sArchivoIni, "ACE", "Avance", String.Format("Datos del Complemento de Comercio Exterior 2.0 (Me{0}c2)", i4 + 1), True)
        Dim b2 As Boolean = CVTextoCfdiEspecificado(complementoCE20DescripcionesEspecificas.Modelo)
        Dim b12 As Boolean = b1 Or b2

        ' SubModelo is cleaned the same way and is kept on the entry only if the entry itself is
        ' kept below.
        complementoCE20DescripcionesEspecificas.SubModelo = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, String.Format("SubModelo_{0:00}", i6), ""))
        b2 = CVTextoCfdiEspecificado(complementoCE20DescripcionesEspecificas.SubModelo)

        pfwIni_Guardar(modCFD.sArchivoIni, "ACE", "Avance", String.Format("Datos del Complemento de Comercio Exterior 2.0 (Me{0}c3)", i4 + 1), True)
        Dim b123 As Boolean = b12 Or b2
        ' NumeroSerie is read last because its presence is what the test below uses.
        complementoCE20DescripcionesEspecificas.NumeroSerie = CVTextoCfdi(pfwIni_Leer(sArchivoIni, sTmp, String.Format("NumeroSerie_{0:00}", i6), ""))
        b2 = CVTextoCfdiEspecificado(complementoCE20DescripcionesEspecificas.NumeroSerie)

        ' Only a non-blank NumeroSerie decides whether the entry is added. An entry with Marca,
        ' Modelo or SubModelo but no NumeroSerie is dropped.
        If b2 Then
          ' The label c5 appears only when an entry is kept, so it shows that the last entry read
          ' was accepted.
          pfwIni_Guardar(modCFD.sArchivoIni, "ACE", "Avance", String.Format("Datos del Complemento de Comercio Exterior 2.0 (Me{0}c5)", i4 + 1), True)
          ' Kept entries are appended in suffix order, so the array order follows the suffixes
          ' with dropped entries left out.
          listaCE20DescripcionesEspecificas.Add(complementoCE20DescripcionesEspecificas)
          i5 += 1S
        End If
      Next
      ' The array is assigned whenever the count is above zero. It can therefore be empty when no
      ' entry had a NumeroSerie.
      If Descripciones > 0 Then
        ' Label c6 marks the point where the item's description array is attached.
        pfwIni_Guardar(modCFD.sArchivoIni, "ACE", "Avance", String.Format("Datos del Complemento de Comercio Exterior 2.0 (Me{0}c6)", i4 + 1), True)
        ' The list is turned into an array here, after all suffixes for this item have been read.
        complementoCE20Mercancia.DescripcionesEspecificas = listaCE20DescripcionesEspecificas.ToArray()
      End If

      ' The item is added after its descriptions are attached, so each array entry is complete
      ' when it is stored.
      listaCE20Mercancias.Add(complementoCE20Mercancia)
    Next
    ' Label "(F)" shows that every goods item was read.
    pfwIni_Guardar(modCFD.sArchivoIni, "ACE", "Avance", "Datos del Complemento de Comercio Exterior 2.0 (F)", True)
    ' Mercancias is always assigned. With a count of 0 it is an empty array.
    complementoCE20.Mercancias = listaCE20Mercancias.ToArray()

    ' Label "(Fi)" is the last progress step. If the element build below throws, this label stays
    ' stored.
    pfwIni_Guardar(modCFD.sArchivoIni, "ACE", "Avance", "Datos del Complemento de Comercio Exterior 2.0 (Fi)", True)
    ' The flag is ORed in before the XML element is built.
    complementosCFDI40 = complementosCFDI40 Or DALTANEX.SELBEVIOv40.Complementos.ComercioExterior20
    ' Two different enumerations are used. CFDI_Complementos chooses the section passed to
    ' CFDI_CreaComplemento, while Complementos is the flag type ORed into complementosCFDI40.
    xmlComplemento = DALTANEX.SELBEVIOv40.CFDI_CreaComplemento(DALTANEX.SELBEVIOv40.CFDI_Complementos.ComercioExterior20, complementoCE20, schemaActual)
    ' Each successful call appends one more element. The list is not checked for an existing
    ' Comercio Exterior element.
    complementoXML.Add(xmlComplemento)
    ' schemaActual is added to the list only when it is not already there.
    schemaCFDI = CVTextoSchema(schemaCFDI, schemaActual)

    ' False is this function's success result.
    pfrCFDI_ComercioExterior20 = False

  End Function

  ''' <summary>
  ''' Builds the Carta Porte 3.0 section. It returns True with sError set at the first required
  ''' loader that fails, and False after appending the element. Every pfCartaPorte_* loader fills
  ''' complementoCartaPorteDatos, and the reads right after each call take their values from it.
  ''' Moving a read past another loader call makes it read that loader's values.
  ''' </summary>
  Function pfrCFDI_Complementos_CartaPorte30(ByRef complementoXML As List(Of System.Xml.XmlElement),
                           schemaActual As String, ByRef schemaCFDI As String,
                           ByRef complementosCFDI40 As DALTANEX.SELBEVIOv40.Complementos, ByRef sError As String) As Object

    ' Holds each loader's result. True means the loader failed, and it is overwritten by every
    ' call, so it only reflects the latest loader.
    Dim pfRet As Boolean

    ' The flag is set before any data is loaded, so it stays set even when a later step returns
    ' True with an error.
    complementosCFDI40 = complementosCFDI40 Or DALTANEX.SELBEVIOv40.Complementos.cartaDePorte30

    ' The same arrays and dictionary are passed to every loader below and reused across all parts.
    Dim complementoCartaPorte As New CartaPorte30.CartaPorte,
          complementoCartaPorteUbicaciones(0) As String, complementoCartaPorteCategorias(0) As String,
          complementoCartaPorteItems(0) As Integer,
          complementoCartaPorteDatos As New Dictionary(Of String, String),
          xmlComplemento As System.Xml.XmlElement

    '   Sacamos los datos generales
    pfRet = pfCartaPorte_DatosGenerales(sArchivoIni, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False, 3)
    ' Loaders return True on failure. For required parts the function stops here with sError. For
    ' optional parts it only skips the node: location address, vehicle identification, insurance,
    ' figure data and transport parts.
    If pfRet Then
      ' sError is written only on failure paths. A successful run leaves whatever the caller
      ' passed in, so callers must look at the return value, not at sError.
      sError = "Error al cargar los Datos Generales de la Carta de Porte"
      ' Returning here leaves complementoXML and schemaCFDI untouched, although complementosCFDI40
      ' already has the CartaPorte30 flag.
      Return True
    End If

    ' From here on, values come from complementoCartaPorteDatos as filled by the general-data
    ' loader just above.
    complementoCartaPorte.Version = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Version")

    ' TranspInternac and EntradaSalidaMerc have no Specified flags. A missing, blank or "-" key
    ' leaves them Nothing.
    complementoCartaPorte.TranspInternac = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TranspInternac")
    complementoCartaPorte.EntradaSalidaMerc = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "EntradaSalidaMerc")
    ' The Specified flag is passed ByRef. After the call it is True only when the dictionary held
    ' a value other than blank or "-".
    complementoCartaPorte.PaisOrigenDestino = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PaisOrigenDestino", complementoCartaPorte.PaisOrigenDestinoSpecified)
    complementoCartaPorte.ViaEntradaSalida = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "ViaEntradaSalida", complementoCartaPorte.ViaEntradaSalidaSpecified)
    ' TotalDistRec is assigned the text from the dictionary, and its flag follows the same rule as
    ' the other optional attributes.
    complementoCartaPorte.TotalDistRec = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TotalDistRec", complementoCartaPorte.TotalDistRecSpecified)
    ' IdCCP has no flag and comes from the general data, like the other header values.
    complementoCartaPorte.IdCCP = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "IdCCP")
    ' In this function the customs regime is a single attribute with its own Specified flag, read
    ' from the general data.
    complementoCartaPorte.RegimenAduanero = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "RegimenAduanero", complementoCartaPorte.RegimenAduaneroSpecified)
    ' This call sets RegistroISTMOSpecified from the presence of any value. The next statement
    ' narrows it to the exact "Sí" text.
    complementoCartaPorte.RegistroISTMO = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "RegistroISTMO", complementoCartaPorte.RegistroISTMOSpecified)
    ' RegistroISTMO is kept only when the value is exactly "Sí" with the accent. "Si", "No" or
    ' blank clear the flag, and both polo locations are then forced off below. The transport
    ' switches further down compare against "Si" without an accent.
    complementoCartaPorte.RegistroISTMOSpecified = complementoCartaPorte.RegistroISTMOSpecified And (complementoCartaPorte.RegistroISTMO = "Sí")
    ' The polo locations are read only when RegistroISTMO survived the check above. Their flags
    ' come from their own presence in the dictionary.
    If complementoCartaPorte.RegistroISTMOSpecified Then
      ' Both polo reads use the dictionary filled by the general-data loader, so they must stay
      ' before the locations loader runs.
      complementoCartaPorte.UbicacionPoloOrigen = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "UbicacionPoloOrigen", complementoCartaPorte.UbicacionPoloOrigenSpecified)
      complementoCartaPorte.UbicacionPoloDestino = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "UbicacionPoloDestino", complementoCartaPorte.UbicacionPoloDestinoSpecified)
    Else
      ' Forcing the flags to False drops the polo attributes even if the loader supplied values.
      ' The polo values themselves are not read on this path.
      complementoCartaPorte.UbicacionPoloOrigenSpecified = False
      complementoCartaPorte.UbicacionPoloDestinoSpecified = False
    End If

    '   Cargamos los datos de las Ubicaciones
    Dim complementoCartaPorteCantidad As Integer
    ' Locations are numbered from 1. With a count of 0, no Ubicaciones node is set.
    complementoCartaPorteCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Ubicaciones", "Ubicaciones")
    ' A count of 0 or less skips the whole block, and Ubicaciones keeps whatever default the
    ' CartaPorte object has.
    If complementoCartaPorteCantidad > 0 Then
      ' Locations are gathered in a list. Nothing is attached until every one has loaded.
      Dim listaCartaPorteUbicaciones As New List(Of CartaPorte30.CartaPorteUbicacion)
      ' i is the 1-based location number passed to each location loader, so location 1 is the
      ' first one read.
      For i = 1 To complementoCartaPorteCantidad
        ' A failing location loader ends the whole function. Locations already read are discarded
        ' because nothing has been attached yet.
        pfRet = pfCartaPorte_Ubicaciones(sArchivoIni, i, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
        If pfRet Then
          sError = "Error al cargar las Ubicaciones de la Carta de Porte"
          Return True
        End If

        ' A new location object is made for each index, so values do not carry over between
        ' locations.
        Dim complementoCartaPorteUbicacion As New CartaPorte30.CartaPorteUbicacion 'nodo is required
        ' Every read below takes the values the location loader put into the dictionary for index
        ' i.
        complementoCartaPorteUbicacion.TipoUbicacion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TipoUbicacion")
        ' IDUbicacion is taken as text. The goods CantidadTransporta rows later refer to locations
        ' through their IDOrigen and IDDestino values.
        complementoCartaPorteUbicacion.IDUbicacion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "IDUbicacion")
        complementoCartaPorteUbicacion.RFCRemitenteDestinatario = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "RFCRemitenteDestinatario")
        complementoCartaPorteUbicacion.NombreRemitenteDestinatario = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NombreRemitenteDestinatario")
        complementoCartaPorteUbicacion.NumRegIdTrib = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumRegIdTrib")
        ' ResidenciaFiscal, NumEstacion, NavegacionTrafico, TipoEstacion and DistanciaRecorrida
        ' get their Specified flags from this same ByRef pattern.
        complementoCartaPorteUbicacion.ResidenciaFiscal = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "ResidenciaFiscal", complementoCartaPorteUbicacion.ResidenciaFiscalSpecified)
        ' NumEstacionSpecified is False when the key is missing, so the attribute is left out for
        ' locations that have no station.
        complementoCartaPorteUbicacion.NumEstacion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumEstacion", complementoCartaPorteUbicacion.NumEstacionSpecified)
        complementoCartaPorteUbicacion.NombreEstacion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NombreEstacion")
        complementoCartaPorteUbicacion.NavegacionTrafico = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NavegacionTrafico", complementoCartaPorteUbicacion.NavegacionTraficoSpecified)
        ' CDate parses the text with the current culture's date rules, so the stored text must be
        ' a date that culture accepts, or CDate throws. Version 3.1 assigns the text without
        ' CDate.
        complementoCartaPorteUbicacion.FechaHoraSalidaLlegada = CDate(CVTextoCfdiDiccionario(complementoCartaPorteDatos, "FechaHoraSalidaLlegada"))
        complementoCartaPorteUbicacion.TipoEstacion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TipoEstacion", complementoCartaPorteUbicacion.TipoEstacionSpecified)
        ' DistanciaRecorrida is text from the dictionary, and its flag is True only for a
        ' non-blank value other than "-".
        complementoCartaPorteUbicacion.DistanciaRecorrida = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "DistanciaRecorrida", complementoCartaPorteUbicacion.DistanciaRecorridaSpecified)

        ' The address is optional. When this loader returns True, Domicilio stays unset and the
        ' location is still added.
        pfRet = pfCartaPorte_Ubicaciones_Domicilio(sArchivoIni, i, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
        ' The address loader refills the shared dictionary. Its values are read only when it
        ' reports success.
        If Not pfRet Then
          ' A new address object is made for each location, so one location's address cannot show
          ' up on another.
          Dim complementoCartaPorteUbicacionDomicilio As New CartaPorte30.CartaPorteUbicacionDomicilio
          complementoCartaPorteUbicacionDomicilio.Calle = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Calle")
          complementoCartaPorteUbicacionDomicilio.NumeroExterior = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumeroExterior")
          complementoCartaPorteUbicacionDomicilio.NumeroInterior = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumeroInterior")
          complementoCartaPorteUbicacionDomicilio.Colonia = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Colonia")
          complementoCartaPorteUbicacionDomicilio.Localidad = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Localidad")
          complementoCartaPorteUbicacionDomicilio.Referencia = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Referencia")
          complementoCartaPorteUbicacionDomicilio.Municipio = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Municipio")
          complementoCartaPorteUbicacionDomicilio.Estado = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Estado")
          complementoCartaPorteUbicacionDomicilio.Pais = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Pais")
          ' Address fields have no Specified flags. Missing, blank or "-" keys leave them Nothing.
          complementoCartaPorteUbicacionDomicilio.CodigoPostal = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "CodigoPostal")

          ' The address is attached only on the success path, so a location whose address failed
          ' has no Domicilio at all.
          complementoCartaPorteUbicacion.Domicilio = complementoCartaPorteUbicacionDomicilio

        End If

        ' The location is added after its optional address is settled, keeping array order equal
        ' to index order.
        listaCartaPorteUbicaciones.Add(complementoCartaPorteUbicacion)

      Next

      ' The array is built once all locations have loaded without error.
      complementoCartaPorte.Ubicaciones = listaCartaPorteUbicaciones.ToArray()

    End If

    '   Cargamos los datos de las Mercancias
    Dim complementoCartaPorteMercancias As New CartaPorte30.CartaPorteMercancias 'nodo is optional para Aerolíneas, Ferroviarias
    ' The totals loader refills complementoCartaPorteDatos, so the reads below take the totals,
    ' not location data.
    pfRet = pfCartaPorte_MarcanciasTotales(sArchivoIni, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False, 3)
    ' The totals are required, so a failing totals loader ends the function with sError set.
    If pfRet Then
      sError = "Error al cargar los Totales de Mercancías de la Carta de Porte"
      Return True
    End If

    ' PesoBrutoTotal, UnidadPeso and NumTotalMercancias have no flags. They are copied as text
    ' from the totals loader's values.
    complementoCartaPorteMercancias.PesoBrutoTotal = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PesoBrutoTotal")
    complementoCartaPorteMercancias.UnidadPeso = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "UnidadPeso")
    ' PesoNetoTotalSpecified is set by the call, so a blank value leaves the net total out.
    complementoCartaPorteMercancias.PesoNetoTotal = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PesoNetoTotal", complementoCartaPorteMercancias.PesoNetoTotalSpecified)
    ' NumTotalMercancias is taken from the dictionary as is. It is not compared with the number of
    ' goods items actually read below.
    complementoCartaPorteMercancias.NumTotalMercancias = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumTotalMercancias")
    ' CargoPorTasacion gets its flag from the ByRef pattern and has no further check.
    complementoCartaPorteMercancias.CargoPorTasacion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "CargoPorTasacion", complementoCartaPorteMercancias.CargoPorTasacionSpecified)
    complementoCartaPorteMercancias.LogisticaInversaRecoleccionDevolucion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "LogisticaInversaRecoleccionDevolucion", complementoCartaPorteMercancias.LogisticaInversaRecoleccionDevolucionSpecified)
    ' LogisticaInversaRecoleccionDevolucion is written only when the value is exactly "Sí" with
    ' the accent. Any other non-blank value is read but not written.
    complementoCartaPorteMercancias.LogisticaInversaRecoleccionDevolucionSpecified = complementoCartaPorteMercancias.LogisticaInversaRecoleccionDevolucionSpecified And (complementoCartaPorteMercancias.LogisticaInversaRecoleccionDevolucion = "Sí")

    ' The goods count is read from Compl_CartaPorte_Mercancias, the section whose suffixed keys
    ' are used for each item's sub-lists.
    complementoCartaPorteCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "Mercancias")
    ' At least one goods item is always read. A missing or zero Mercancias count is raised to 1,
    ' so goods item 1 must load or the whole section fails.
    If complementoCartaPorteCantidad < 1 Then complementoCartaPorteCantidad = 1

    ' Goods are gathered in a list and attached after the loop, so a failure on any item leaves
    ' Mercancia unset.
    Dim listaCartaPorteMercancias As New List(Of CartaPorte30.CartaPorteMercanciasMercancia)
    ' i is the 1-based goods number, passed to every goods loader and used in the three-digit
    ' sub-key suffixes.
    For i = 1 To complementoCartaPorteCantidad
      ' The goods loader refills the dictionary with item i's values. All reads up to the
      ' Pedimentos count take their data from it.
      pfRet = pfCartaPorte_Mercancias(sArchivoIni, i, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False, 3)
      If pfRet Then
        sError = String.Format("Error al cargar las Mercancías ({0}) de la Carta de Porte", i)
        Return True
      End If

      ' A new goods object is made for each item, so sub-lists and details from one item do not
      ' carry over.
      Dim complementoCartaPorteMercanciasMercancia As New CartaPorte30.CartaPorteMercanciasMercancia
      ' These keys are plain names without suffixes, because the loader has already picked item
      ' i's values.
      complementoCartaPorteMercanciasMercancia.BienesTransp = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "BienesTransp")
      complementoCartaPorteMercanciasMercancia.ClaveSTCC = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "ClaveSTCC")
      complementoCartaPorteMercanciasMercancia.Descripcion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Descripcion")
      complementoCartaPorteMercanciasMercancia.Cantidad = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Cantidad")
      complementoCartaPorteMercanciasMercancia.ClaveUnidad = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "ClaveUnidad")
      complementoCartaPorteMercanciasMercancia.Unidad = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Unidad")
      complementoCartaPorteMercanciasMercancia.Dimensiones = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Dimensiones")
      ' MaterialPeligrosoSpecified follows the ByRef pattern. CveMaterialPeligroso gets its own
      ' flag on the next line, independent of it.
      complementoCartaPorteMercanciasMercancia.MaterialPeligroso = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "MaterialPeligroso", complementoCartaPorteMercanciasMercancia.MaterialPeligrosoSpecified)
      complementoCartaPorteMercanciasMercancia.CveMaterialPeligroso = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "CveMaterialPeligroso", complementoCartaPorteMercanciasMercancia.CveMaterialPeligrosoSpecified)
      complementoCartaPorteMercanciasMercancia.Embalaje = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Embalaje", complementoCartaPorteMercanciasMercancia.EmbalajeSpecified)
      complementoCartaPorteMercanciasMercancia.DescripEmbalaje = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "DescripEmbalaje")
      complementoCartaPorteMercanciasMercancia.PesoEnKg = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PesoEnKg")
      ' ValorMercancia and Moneda each have their own flag, so either one can be present without
      ' the other.
      complementoCartaPorteMercanciasMercancia.ValorMercancia = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "ValorMercancia", complementoCartaPorteMercanciasMercancia.ValorMercanciaSpecified)
      complementoCartaPorteMercanciasMercancia.Moneda = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Moneda", complementoCartaPorteMercanciasMercancia.MonedaSpecified)
      complementoCartaPorteMercanciasMercancia.FraccionArancelaria = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "FraccionArancelaria", complementoCartaPorteMercanciasMercancia.FraccionArancelariaSpecified)
      ' UUIDComercioExt has no flag. A blank value leaves it Nothing.
      complementoCartaPorteMercanciasMercancia.UUIDComercioExt = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "UUIDComercioExt")
      complementoCartaPorteMercanciasMercancia.SectorCOFEPRIS = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "SectorCOFEPRIS", complementoCartaPorteMercanciasMercancia.SectorCOFEPRISSpecified)
      complementoCartaPorteMercanciasMercancia.NombreIngredienteActivo = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NombreIngredienteActivo")
      complementoCartaPorteMercanciasMercancia.NomQuimico = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NomQuimico")
      complementoCartaPorteMercanciasMercancia.DenominacionGenericaProd = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "DenominacionGenericaProd")
      complementoCartaPorteMercanciasMercancia.DenominacionDistintivaProd = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "DenominacionDistintivaProd")
      complementoCartaPorteMercanciasMercancia.Fabricante = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Fabricante")
      ' FechaCaducidad is assigned the text as read, and its flag comes from the same call.
      complementoCartaPorteMercanciasMercancia.FechaCaducidad = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "FechaCaducidad", complementoCartaPorteMercanciasMercancia.FechaCaducidadSpecified)
      complementoCartaPorteMercanciasMercancia.LoteMedicamento = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "LoteMedicamento")
      complementoCartaPorteMercanciasMercancia.FormaFarmaceutica = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "FormaFarmaceutica", complementoCartaPorteMercanciasMercancia.FormaFarmaceuticaSpecified)
      complementoCartaPorteMercanciasMercancia.CondicionesEspTransp = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "CondicionesEspTransp", complementoCartaPorteMercanciasMercancia.CondicionesEspTranspSpecified)
      complementoCartaPorteMercanciasMercancia.RegistroSanitarioFolioAutorizacion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "RegistroSanitarioFolioAutorizacion")
      complementoCartaPorteMercanciasMercancia.PermisoImportacion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PermisoImportacion")
      complementoCartaPorteMercanciasMercancia.FolioImpoVUCEM = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "FolioImpoVUCEM")
      complementoCartaPorteMercanciasMercancia.NumCAS = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumCAS")
      complementoCartaPorteMercanciasMercancia.RazonSocialEmpImp = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "RazonSocialEmpImp")
      complementoCartaPorteMercanciasMercancia.NumRegSanPlagCOFEPRIS = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumRegSanPlagCOFEPRIS")
      complementoCartaPorteMercanciasMercancia.DatosFabricante = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "DatosFabricante")
      complementoCartaPorteMercanciasMercancia.DatosFormulador = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "DatosFormulador")
      complementoCartaPorteMercanciasMercancia.DatosMaquilador = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "DatosMaquilador")
      complementoCartaPorteMercanciasMercancia.UsoAutorizado = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "UsoAutorizado")
      complementoCartaPorteMercanciasMercancia.TipoMateria = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TipoMateria", complementoCartaPorteMercanciasMercancia.TipoMateriaSpecified)
      complementoCartaPorteMercanciasMercancia.DescripcionMateria = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "DescripcionMateria")

      ' This reuses the counter that bounded the outer For. VB evaluates a For end value once, on
      ' entry, so overwriting it here with per-item sub-counts does not change how many goods are
      ' read. Sub-keys carry the 1-based goods number padded to three digits, e.g. Pedimentos_001
      ' for the first item.
      complementoCartaPorteCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "Pedimentos_" & Format(i, "000"))
      ' With a count of 0, DocumentacionAduanera is not assigned for this item.
      If complementoCartaPorteCantidad > 0 Then
        Dim listaCartaPorteMercanciasMercanciaDocumentacionAduaneras As New List(Of CartaPorte30.CartaPorteMercanciasMercanciaDocumentacionAduanera)
        ' j is the 1-based document number within item i.
        For j = 1 To complementoCartaPorteCantidad
          ' The loader gets both the item and document numbers. A failure ends the function with
          ' both numbers in sError.
          pfRet = pfCartaPorte_Mercancias_Pedimentos(sArchivoIni, i, j, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False, 3)
          If pfRet Then
            sError = String.Format("Error al cargar las Mercancías Pedimentos ({0}-{1}) de la Carta de Porte", i, j)
            Return True
          End If
          Dim complementoCartaPorteMercanciasMercanciaDocumentacionAduanera As New CartaPorte30.CartaPorteMercanciasMercanciaDocumentacionAduanera
          ' NumPedimento is filled from the key "Pedimento", not "NumPedimento". A key renamed to
          ' match the property would be missed.
          complementoCartaPorteMercanciasMercanciaDocumentacionAduanera.NumPedimento = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Pedimento")
          complementoCartaPorteMercanciasMercanciaDocumentacionAduanera.TipoDocumento = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TipoDocumento")
          complementoCartaPorteMercanciasMercanciaDocumentacionAduanera.IdentDocAduanero = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "IdentDocAduanero")
          ' RFCImpo has no flag and is read in the same pass as the other document fields.
          complementoCartaPorteMercanciasMercanciaDocumentacionAduanera.RFCImpo = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "RFCImpo")
          listaCartaPorteMercanciasMercanciaDocumentacionAduaneras.Add(complementoCartaPorteMercanciasMercanciaDocumentacionAduanera)
        Next
        ' The list is converted once all documents for item i have loaded.
        complementoCartaPorteMercanciasMercancia.DocumentacionAduanera = listaCartaPorteMercanciasMercanciaDocumentacionAduaneras.ToArray()
      End If

      ' The identification-guide count uses the same three-digit item suffix.
      ' GuiasIdentificacion_002, for example, belongs to the second item.
      complementoCartaPorteCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "GuiasIdentificacion_" & Format(i, "000"))
      If complementoCartaPorteCantidad > 0 Then
        Dim listaCartaPorteMercanciasMercanciaGuiasIdentificacion As New List(Of CartaPorte30.CartaPorteMercanciasMercanciaGuiasIdentificacion)
        ' Guides are numbered from 1 within each item.
        For j = 1 To complementoCartaPorteCantidad
          ' The guide loader refills the dictionary, so the three reads after it take that guide's
          ' values.
          pfRet = pfCartaPorte_Mercancias_GuiasIdentificacion(sArchivoIni, i, j, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
          If pfRet Then
            sError = String.Format("Error al cargar las Mercancías Guias de Identificación ({0}-{1}) de la Carta de Porte", i, j)
            Return True
          End If
          Dim complementoCartaPorteMercanciasMercanciaGuiasIdentificacion As New CartaPorte30.CartaPorteMercanciasMercanciaGuiasIdentificacion
          ' None of the three guide fields has a Specified flag.
          complementoCartaPorteMercanciasMercanciaGuiasIdentificacion.NumeroGuiaIdentificacion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumeroGuiaIdentificacion")
          complementoCartaPorteMercanciasMercanciaGuiasIdentificacion.DescripGuiaIdentificacion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "DescripGuiaIdentificacion")
          complementoCartaPorteMercanciasMercanciaGuiasIdentificacion.PesoGuiaIdentificacion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PesoGuiaIdentificacion")
          listaCartaPorteMercanciasMercanciaGuiasIdentificacion.Add(complementoCartaPorteMercanciasMercanciaGuiasIdentificacion)
        Next
        ' GuiasIdentificacion is assigned only when the count for item i is above zero.
        complementoCartaPorteMercanciasMercancia.GuiasIdentificacion = listaCartaPorteMercanciasMercanciaGuiasIdentificacion.ToArray()
      End If

      ' CantTrans_nnn gives how many quantity rows item i has.
      complementoCartaPorteCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "CantTrans_" & Format(i, "000"))
      If complementoCartaPorteCantidad > 0 Then
        Dim listaCartaPorteMercanciasMercanciaCantidadTransporta As New List(Of CartaPorte30.CartaPorteMercanciasMercanciaCantidadTransporta)
        ' j numbers the quantity rows from 1 within the item.
        For j = 1 To complementoCartaPorteCantidad
          ' The quantity loader refills the dictionary, replacing the goods values read above.
          pfRet = pfCartaPorte_Mercancias_CantTrans(sArchivoIni, i, j, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
          If pfRet Then
            sError = String.Format("Error al cargar las Mercancías Cantidad Transporte ({0}-{1}) de la Carta de Porte", i, j)
            Return True
          End If
          Dim complementoCartaPorteMercanciasMercanciaCantidadTransporta1 As New CartaPorte30.CartaPorteMercanciasMercanciaCantidadTransporta
          ' The key "Cantidad" is also read for the goods item. Here it returns the quantity
          ' loader's value because that loader ran last.
          complementoCartaPorteMercanciasMercanciaCantidadTransporta1.Cantidad = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Cantidad")
          complementoCartaPorteMercanciasMercanciaCantidadTransporta1.IDOrigen = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "IDOrigen")
          complementoCartaPorteMercanciasMercanciaCantidadTransporta1.IDDestino = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "IDDestino")
          ' CvesTransporte is the only quantity field with a Specified flag.
          complementoCartaPorteMercanciasMercanciaCantidadTransporta1.CvesTransporte = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "CvesTransporte", complementoCartaPorteMercanciasMercanciaCantidadTransporta1.CvesTransporteSpecified)
          listaCartaPorteMercanciasMercanciaCantidadTransporta.Add(complementoCartaPorteMercanciasMercanciaCantidadTransporta1)
        Next
        ' The rows are attached after the loop, so a failing row leaves none of them on the item.
        complementoCartaPorteMercanciasMercancia.CantidadTransporta = listaCartaPorteMercanciasMercanciaCantidadTransporta.ToArray()
      End If

      complementoCartaPorteCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "DetalleMercancia_" & Format(i, "000"))
      If complementoCartaPorteCantidad > 0 Then
        ' j only counts the single pass of the Do loop below. It is not passed to the loader.
        Dim j As Integer = 1
        ' The body runs exactly once. j starts at 1 and is 2 after the first pass, so the While
        ' test fails. DetalleMercancia is a single node, so the DetalleMercancia_nnn count only
        ' decides whether it is built. That count, not j, is passed to the loader as its index.
        Do
          ' Passing the count as the index means DetalleMercancia_001=1 loads detail index 1 for
          ' item 1, and a count of 2 loads index 2.
          pfRet = pfCartaPorte_Mercancias_DetalleMercancia(sArchivoIni, i, complementoCartaPorteCantidad, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
          If pfRet Then
            sError = String.Format("Error al cargar las Mercancías Detalle Mercancías ({0}-{1}) de la Carta de Porte", i, complementoCartaPorteCantidad)
            Return True
          End If
          Dim complementoCartaPorteMercanciasMercanciaDetalleMercancia As New CartaPorte30.CartaPorteMercanciasMercanciaDetalleMercancia
          ' The detail reads follow the detail loader, so they take its values, not the goods
          ' item's.
          complementoCartaPorteMercanciasMercanciaDetalleMercancia.UnidadPesoMerc = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "UnidadPesoMerc")
          complementoCartaPorteMercanciasMercanciaDetalleMercancia.PesoBruto = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PesoBruto")
          complementoCartaPorteMercanciasMercanciaDetalleMercancia.PesoNeto = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PesoNeto")
          complementoCartaPorteMercanciasMercanciaDetalleMercancia.PesoTara = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PesoTara")
          ' NumPiezas is the only detail field with a Specified flag.
          complementoCartaPorteMercanciasMercanciaDetalleMercancia.NumPiezas = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumPiezas", complementoCartaPorteMercanciasMercanciaDetalleMercancia.NumPiezasSpecified)
          ' A single detail object is attached directly, not as an array.
          complementoCartaPorteMercanciasMercancia.DetalleMercancia = complementoCartaPorteMercanciasMercanciaDetalleMercancia
          ' After this increment j is 2, which ends the loop after one pass.
          j += 1
        Loop While j <= 1
      End If

      ' The item is added only after all four sub-parts succeeded or were skipped for a zero
      ' count.
      listaCartaPorteMercancias.Add(complementoCartaPorteMercanciasMercancia)
    Next
    ' Mercancia always holds at least one item, because of the minimum of 1 above.
    complementoCartaPorteMercancias.Mercancia = listaCartaPorteMercancias.ToArray()

    '   Cargamos los datos del Autotransporte Federal
    If pfwIni_Leer(sArchivoIni, "Compl_CartaPorte_AutotransporteFederal", "AutotransporteFederal", "0") = "Si" Then
      ' A missing key reads as "0", which does not match "Si", so the road-transport node is left
      ' out by default.
      pfRet = pfCartaPorte_AutotransporteFederal(sArchivoIni, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
      If pfRet Then
        sError = "Error al cargar Autotransporte Federal de la Carta de Porte"
        Return True
      End If

      ' A new road-transport object is made only when the switch is on.
      Dim complementoCartaPorteMercanciasAutotransporte As New CartaPorte30.CartaPorteMercanciasAutotransporte()
      ' Here PermSCT has no Specified flag, while the maritime block gives its PermSCT one.
      complementoCartaPorteMercanciasAutotransporte.PermSCT = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PermSCT")
      complementoCartaPorteMercanciasAutotransporte.NumPermisoSCT = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumPermisoSCT")
      'IdentificacionVehicular
      pfRet = pfCartaPorte_AutotransporteFederal_IdentificacionVehicular(sArchivoIni, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False, 3)
      ' When this loader returns True, vehicle identification is left out without an error and
      ' loading continues.
      If Not pfRet Then
        ' Vehicle identification is built only after a successful loader call. Its values come
        ' from that loader's refill of the dictionary.
        Dim complementoCartaPorteMercanciasAutotransporteIdentificacionVehicular As New CartaPorte30.CartaPorteMercanciasAutotransporteIdentificacionVehicular
        complementoCartaPorteMercanciasAutotransporteIdentificacionVehicular.ConfigVehicular = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "ConfigVehicular")
        complementoCartaPorteMercanciasAutotransporteIdentificacionVehicular.PlacaVM = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PlacaVM")
        complementoCartaPorteMercanciasAutotransporteIdentificacionVehicular.AnioModeloVM = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "AnioModeloVM")
        complementoCartaPorteMercanciasAutotransporteIdentificacionVehicular.PesoBrutoVehicular = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PesoBrutoVehicular")
        ' IdentificacionVehicular stays unset when its loader failed, and the road-transport node
        ' is still attached.
        complementoCartaPorteMercanciasAutotransporte.IdentificacionVehicular = complementoCartaPorteMercanciasAutotransporteIdentificacionVehicular
      End If
      'Seguros
      pfRet = pfCartaPorte_AutotransporteFederal_Seguros(sArchivoIni, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
      ' Insurance is optional in the same way: a True result skips the node.
      If Not pfRet Then
        ' Insurance is read from the insurance loader's values, which replace the vehicle values
        ' in the dictionary.
        Dim complementoCartaPorteMercanciasAutotransporteSeguros As New CartaPorte30.CartaPorteMercanciasAutotransporteSeguros
        complementoCartaPorteMercanciasAutotransporteSeguros.AseguraRespCivil = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "AseguraRespCivil")
        complementoCartaPorteMercanciasAutotransporteSeguros.PolizaRespCivil = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PolizaRespCivil")
        complementoCartaPorteMercanciasAutotransporteSeguros.AseguraMedAmbiente = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "AseguraMedAmbiente")
        complementoCartaPorteMercanciasAutotransporteSeguros.PolizaMedAmbiente = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PolizaMedAmbiente")
        complementoCartaPorteMercanciasAutotransporteSeguros.AseguraCarga = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "AseguraCarga")
        complementoCartaPorteMercanciasAutotransporteSeguros.PolizaCarga = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PolizaCarga")
        ' PrimaSeguro is the only insurance field with a Specified flag.
        complementoCartaPorteMercanciasAutotransporteSeguros.PrimaSeguro = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PrimaSeguro", complementoCartaPorteMercanciasAutotransporteSeguros.PrimaSeguroSpecified)
        ' Seguros is attached only on the success path of the insurance loader.
        complementoCartaPorteMercanciasAutotransporte.Seguros = complementoCartaPorteMercanciasAutotransporteSeguros
      End If

      'Remolques
      complementoCartaPorteCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_AutotransporteFederal", "Remolque")
      ' The trailer count is read from Compl_CartaPorte_AutotransporteFederal, and trailers are
      ' numbered from 1.
      If complementoCartaPorteCantidad > 0 Then
        ' Trailers are collected in a list, and a failing trailer ends the whole function.
        Dim listaCartaPorteMercanciasAutotransporteRemolques As New List(Of CartaPorte30.CartaPorteMercanciasAutotransporteRemolque)
        ' This loop reuses i, which no longer counts goods. The goods loop has already finished.
        For i = 1 To complementoCartaPorteCantidad
          ' Each trailer loader call refills the dictionary with trailer i's values.
          pfRet = pfCartaPorte_AutotransporteFederal_Remolque(sArchivoIni, i, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
          If pfRet Then
            sError = "Error al cargar Autotransporte Federal Remolque de la Carta de Porte"
            Return True
          End If
          Dim complementoCartaPorteMercanciasAutotransporteRemolque As New CartaPorte30.CartaPorteMercanciasAutotransporteRemolque()
          ' SubTipoRem and Placa have no flags.
          complementoCartaPorteMercanciasAutotransporteRemolque.SubTipoRem = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "SubTipoRem")
          complementoCartaPorteMercanciasAutotransporteRemolque.Placa = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Placa")
          listaCartaPorteMercanciasAutotransporteRemolques.Add(complementoCartaPorteMercanciasAutotransporteRemolque)
        Next
        ' Remolques is assigned only when the count is above zero.
        complementoCartaPorteMercanciasAutotransporte.Remolques = listaCartaPorteMercanciasAutotransporteRemolques.ToArray()
      End If
      ' Autotransporte is attached only when the switch above reads "Si".
      complementoCartaPorteMercancias.Autotransporte = complementoCartaPorteMercanciasAutotransporte
    End If

    '   Cargamos los datos del Transporte Maritimo
    If pfwIni_Leer(sArchivoIni, "Compl_CartaPorte_TransporteMaritimo", "TransporteMaritimo", "0") = "Si" Then
      ' The maritime switch uses the same rule as road transport: only "Si" turns it on.
      pfRet = pfCartaPorte_TransporteMaritimo(sArchivoIni, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False, 3)
      If pfRet Then
        sError = "Error al cargar Transporte Marítimo de la Carta de Porte"
        Return True
      End If

      ' The maritime node is built only when the switch is on and its loader succeeds.
      Dim complementoCartaPorteMercanciasTransporteMaritimo As New CartaPorte30.CartaPorteMercanciasTransporteMaritimo()
      ' PermSCT gets a Specified flag here, so a blank value is left out of the maritime node.
      complementoCartaPorteMercanciasTransporteMaritimo.PermSCT = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PermSCT", complementoCartaPorteMercanciasTransporteMaritimo.PermSCTSpecified)
      complementoCartaPorteMercanciasTransporteMaritimo.NumPermisoSCT = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumPermisoSCT")
      complementoCartaPorteMercanciasTransporteMaritimo.NombreAseg = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NombreAseg")
      complementoCartaPorteMercanciasTransporteMaritimo.NumPolizaSeguro = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumPolizaSeguro")
      complementoCartaPorteMercanciasTransporteMaritimo.TipoEmbarcacion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TipoEmbarcacion")
      complementoCartaPorteMercanciasTransporteMaritimo.Matricula = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Matricula")
      complementoCartaPorteMercanciasTransporteMaritimo.NumeroOMI = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumeroOMI")
      ' AnioEmbarcacion, Eslora, Manga and Calado are the maritime fields with Specified flags.
      complementoCartaPorteMercanciasTransporteMaritimo.AnioEmbarcacion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "AnioEmbarcacion", complementoCartaPorteMercanciasTransporteMaritimo.AnioEmbarcacionSpecified)
      complementoCartaPorteMercanciasTransporteMaritimo.NombreEmbarc = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NombreEmbarc")
      complementoCartaPorteMercanciasTransporteMaritimo.NacionalidadEmbarc = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NacionalidadEmbarc")
      ' UnidadesDeArqBruto and TipoCarga have no flags.
      complementoCartaPorteMercanciasTransporteMaritimo.UnidadesDeArqBruto = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "UnidadesDeArqBruto")
      complementoCartaPorteMercanciasTransporteMaritimo.TipoCarga = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TipoCarga")
      complementoCartaPorteMercanciasTransporteMaritimo.Eslora = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Eslora", complementoCartaPorteMercanciasTransporteMaritimo.EsloraSpecified)
      complementoCartaPorteMercanciasTransporteMaritimo.Manga = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Manga", complementoCartaPorteMercanciasTransporteMaritimo.MangaSpecified)
      complementoCartaPorteMercanciasTransporteMaritimo.Calado = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Calado", complementoCartaPorteMercanciasTransporteMaritimo.CaladoSpecified)
      complementoCartaPorteMercanciasTransporteMaritimo.LineaNaviera = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "LineaNaviera")
      complementoCartaPorteMercanciasTransporteMaritimo.NombreAgenteNaviero = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NombreAgenteNaviero")
      complementoCartaPorteMercanciasTransporteMaritimo.NumAutorizacionNaviero = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumAutorizacionNaviero")
      complementoCartaPorteMercanciasTransporteMaritimo.NumViaje = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumViaje")
      complementoCartaPorteMercanciasTransporteMaritimo.NumConocEmbarc = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumConocEmbarc")
      ' PermisoTempNavegacion is the last read taken from the maritime loader's values. The
      ' container loader below replaces them.
      complementoCartaPorteMercanciasTransporteMaritimo.PermisoTempNavegacion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PermisoTempNavegacion")

      'Contenedor
      complementoCartaPorteCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_TransporteMaritimo", "Contenedor")
      ' Containers are numbered from 1. A count of 0 leaves Contenedor unset.
      If complementoCartaPorteCantidad > 0 Then
        Dim listaCartaPorteMercanciasTransporteMaritimoContenedores As New List(Of CartaPorte30.CartaPorteMercanciasTransporteMaritimoContenedor)
        For i = 1 To complementoCartaPorteCantidad
          ' Each container loader call refills the dictionary, and any failure ends the whole
          ' function.
          pfRet = pfCartaPorte_TransporteMaritimo_Contenedor(sArchivoIni, i, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False, 3)
          If pfRet Then
            sError = "Error al cargar Transporte Marítimo Remolque de la Carta de Porte"
            Return True
          End If
          Dim complementoCartaPorteMercanciasAutotransporteContenedor As New CartaPorte30.CartaPorteMercanciasTransporteMaritimoContenedor()
          ' All five container fields are copied as text without flags.
          complementoCartaPorteMercanciasAutotransporteContenedor.MatriculaContenedor = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "MatriculaContenedor")
          complementoCartaPorteMercanciasAutotransporteContenedor.TipoContenedor = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TipoContenedor")
          complementoCartaPorteMercanciasAutotransporteContenedor.NumPrecinto = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumPrecinto")
          complementoCartaPorteMercanciasAutotransporteContenedor.IdCCPRelacionado = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "IdCCPRelacionado")
          complementoCartaPorteMercanciasAutotransporteContenedor.PlacaVMCCP = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PlacaVMCCP")
          listaCartaPorteMercanciasTransporteMaritimoContenedores.Add(complementoCartaPorteMercanciasAutotransporteContenedor)
        Next
        ' The container array is attached after the loop.
        complementoCartaPorteMercanciasTransporteMaritimo.Contenedor = listaCartaPorteMercanciasTransporteMaritimoContenedores.ToArray()
      End If

      'RemolqueMaritimo
      complementoCartaPorteCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_TransporteMaritimo", "Remolque")
      ' In this function sea trailers form a separate list on the maritime node, counted by the
      ' Remolque key of Compl_CartaPorte_TransporteMaritimo.
      If complementoCartaPorteCantidad > 0 Then
        ' The trailer list is separate from the containers, so trailers are not linked to any one
        ' container here.
        Dim listaCartaPorteMercanciasTransporteMaritimoRemolqueCCP As New List(Of CartaPorte30.CartaPorteMercanciasTransporteMaritimoRemolqueCCP)
        For i = 1 To complementoCartaPorteCantidad
          ' A failing trailer loader ends the whole function.
          pfRet = pfCartaPorte_TransporteMaritimo_Remolque(sArchivoIni, i, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False, 3)
          If pfRet Then
            sError = "Error al cargar Transporte Marítimo Remolque de la Carta de Porte"
            Return True
          End If
          Dim complementoCartaPorteMercanciasAutotransporteRemolqueCCP As New CartaPorte30.CartaPorteMercanciasTransporteMaritimoRemolqueCCP()
          ' SubTipoRemCCP and PlacaCCP are read without flags.
          complementoCartaPorteMercanciasAutotransporteRemolqueCCP.SubTipoRemCCP = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "SubTipoRemCCP")
          complementoCartaPorteMercanciasAutotransporteRemolqueCCP.PlacaCCP = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PlacaCCP")
          listaCartaPorteMercanciasTransporteMaritimoRemolqueCCP.Add(complementoCartaPorteMercanciasAutotransporteRemolqueCCP)
        Next
        ' RemolquesCCP is assigned only when the trailer count is above zero.
        complementoCartaPorteMercanciasTransporteMaritimo.RemolquesCCP = listaCartaPorteMercanciasTransporteMaritimoRemolqueCCP.ToArray()
      End If
      ' The maritime node is attached only inside the switch, so it stays unset when the switch is
      ' off.
      complementoCartaPorteMercancias.TransporteMaritimo = complementoCartaPorteMercanciasTransporteMaritimo
    End If

    '   Cargamos los Datos de Transporte Aereo
    If pfwIni_Leer(sArchivoIni, "Compl_CartaPorte_TransporteAereo", "TransporteAereo", "0") = "Si" Then
      ' The air block has no numbered sub-lists. One loader call fills every field it reads.
      pfRet = pfCartaPorte_TransporteAereo(sArchivoIni, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
      If pfRet Then
        sError = "Error al cargar Transporte Aereo de la Carta de Porte"
        Return True
      End If

      ' A new air-transport object is made only when the switch is on.
      Dim complementoCartaPorteMercanciasTransporteAereo As New CartaPorte30.CartaPorteMercanciasTransporteAereo()
      complementoCartaPorteMercanciasTransporteAereo.PermSCT = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PermSCT")
      complementoCartaPorteMercanciasTransporteAereo.NumPermisoSCT = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumPermisoSCT")
      complementoCartaPorteMercanciasTransporteAereo.MatriculaAeronave = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "MatriculaAeronave")
      complementoCartaPorteMercanciasTransporteAereo.NombreAseg = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NombreAseg")
      complementoCartaPorteMercanciasTransporteAereo.NumPolizaSeguro = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumPolizaSeguro")
      complementoCartaPorteMercanciasTransporteAereo.NumeroGuia = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumeroGuia")
      complementoCartaPorteMercanciasTransporteAereo.LugarContrato = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "LugarContrato")
      complementoCartaPorteMercanciasTransporteAereo.CodigoTransportista = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "CodigoTransportista")
      complementoCartaPorteMercanciasTransporteAereo.RFCEmbarcador = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "RFCEmbarcador")
      complementoCartaPorteMercanciasTransporteAereo.NumRegIdTribEmbarc = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumRegIdTribEmbarc")
      ' ResidenciaFiscalEmbarc is the only air field with a Specified flag.
      complementoCartaPorteMercanciasTransporteAereo.ResidenciaFiscalEmbarc = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "ResidenciaFiscalEmbarc", complementoCartaPorteMercanciasTransporteAereo.ResidenciaFiscalEmbarcSpecified)
      complementoCartaPorteMercanciasTransporteAereo.NombreEmbarcador = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NombreEmbarcador")
      ' TransporteAereo is attached only when the switch reads "Si" and the loader succeeded.
      complementoCartaPorteMercancias.TransporteAereo = complementoCartaPorteMercanciasTransporteAereo
    End If

    '   Cargamos el Transporte Ferroviario
    If pfwIni_Leer(sArchivoIni, "Compl_CartaPorte_TransporteFerroviario", "TransporteFerroviario", "0") = "Si" Then
      ' The rail loader must succeed before any rail field or sub-list is read.
      pfRet = pfCartaPorte_TransporteFerroviario(sArchivoIni, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
      If pfRet Then
        sError = "Error al cargar Transporte Ferroviario de la Carta de Porte"
        Return True
      End If

      Dim complementoCartaPorteMercanciasTransporteFerroviario As New CartaPorte30.CartaPorteMercanciasTransporteFerroviario()
      ' TipoDeServicio, TipoDeTrafico and the insurance fields have no flags.
      complementoCartaPorteMercanciasTransporteFerroviario.TipoDeServicio = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TipoDeServicio")
      complementoCartaPorteMercanciasTransporteFerroviario.TipoDeTrafico = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TipoDeTrafico")
      complementoCartaPorteMercanciasTransporteFerroviario.NombreAseg = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NombreAseg")
      complementoCartaPorteMercanciasTransporteFerroviario.NumPolizaSeguro = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumPolizaSeguro")
      'DerechosDePaso
      complementoCartaPorteCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_TransporteFerroviario", "DerechosDePaso")
      ' Rights of way are counted by the DerechosDePaso key and numbered from 1.
      If complementoCartaPorteCantidad > 0 Then
        Dim listaCartaPorteMercanciasTransporteFerroviarioDerechosDePaso As New List(Of CartaPorte30.CartaPorteMercanciasTransporteFerroviarioDerechosDePaso)
        For i = 1 To complementoCartaPorteCantidad
          ' Each rights-of-way loader call refills the dictionary with entry i's values.
          pfRet = pfCartaPorte_TransporteFerroviario_DerechosDePaso(sArchivoIni, i, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
          If pfRet Then
            sError = "Error al cargar Transporte Ferroviario Derechos de Paso de la Carta de Porte"
            Return True
          End If
          Dim complementoCartaPorteMercanciasAutotransporteDPaso As New CartaPorte30.CartaPorteMercanciasTransporteFerroviarioDerechosDePaso()
          ' Both fields are copied as text without flags.
          complementoCartaPorteMercanciasAutotransporteDPaso.TipoDerechoDePaso = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TipoDerechoDePaso")
          complementoCartaPorteMercanciasAutotransporteDPaso.KilometrajePagado = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "KilometrajePagado")
          listaCartaPorteMercanciasTransporteFerroviarioDerechosDePaso.Add(complementoCartaPorteMercanciasAutotransporteDPaso)
        Next
        ' DerechosDePaso is assigned only when its count is above zero.
        complementoCartaPorteMercanciasTransporteFerroviario.DerechosDePaso = listaCartaPorteMercanciasTransporteFerroviarioDerechosDePaso.ToArray()
      End If
      'Carro
      complementoCartaPorteCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_TransporteFerroviario", "Carro")
      ' Rail cars are counted by the Carro key. Each car may have its own list of containers.
      If complementoCartaPorteCantidad > 0 Then
        Dim listaCartaPorteMercanciasTransporteFerroviarioCarro As New List(Of CartaPorte30.CartaPorteMercanciasTransporteFerroviarioCarro)
        For i = 1 To complementoCartaPorteCantidad
          ' The car loader refills the dictionary, and the four car reads below take its values.
          pfRet = pfCartaPorte_TransporteFerroviario_Carro(sArchivoIni, i, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
          If pfRet Then
            sError = "Error al cargar Transporte Ferroviario Carro de la Carta de Porte"
            Return True
          End If
          Dim complementoCartaPorteMercanciasTransporteFerroviarioCarro1 As New CartaPorte30.CartaPorteMercanciasTransporteFerroviarioCarro()
          complementoCartaPorteMercanciasTransporteFerroviarioCarro1.TipoCarro = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TipoCarro")
          complementoCartaPorteMercanciasTransporteFerroviarioCarro1.MatriculaCarro = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "MatriculaCarro")
          complementoCartaPorteMercanciasTransporteFerroviarioCarro1.GuiaCarro = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "GuiaCarro")
          ' ToneladasNetasCarro is the last car read. It must stay before the container loader,
          ' which replaces the dictionary's values.
          complementoCartaPorteMercanciasTransporteFerroviarioCarro1.ToneladasNetasCarro = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "ToneladasNetasCarro")

          'Carro Contenedor
          Dim ComplementoCartaPorteCantidad1 As Integer = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_TransporteFerroviario", "Contenedor_" & Format(i, "000"))
          ' The container count for car i comes from Contenedor_nnn. For example, Contenedor_002
          ' counts the containers of car 2.
          If ComplementoCartaPorteCantidad1 > 0 Then
            Dim listaCartaPorteMercanciasTransporteFerroviarioCarroContenedor As New List(Of CartaPorte30.CartaPorteMercanciasTransporteFerroviarioCarroContenedor)
            ' j numbers the containers from 1 within car i.
            For j = 1 To ComplementoCartaPorteCantidad1
              ' Car and container numbers are both passed. A failure ends the whole function.
              pfRet = pfCartaPorte_TransporteFerroviario_Carro_Contenedor(sArchivoIni, i, j, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
              If pfRet Then
                sError = "Error al cargar Transporte Ferroviario Contenedor de la Carta de Porte"
                Return True
              End If
              Dim complementoCartaPorteMercanciasTransporteFerroviarioCarroContenedor1 As New CartaPorte30.CartaPorteMercanciasTransporteFerroviarioCarroContenedor()
              ' The three container fields have no flags.
              complementoCartaPorteMercanciasTransporteFerroviarioCarroContenedor1.TipoContenedor = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TipoContenedor")
              complementoCartaPorteMercanciasTransporteFerroviarioCarroContenedor1.PesoContenedorVacio = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PesoContenedorVacio")
              complementoCartaPorteMercanciasTransporteFerroviarioCarroContenedor1.PesoNetoMercancia = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PesoNetoMercancia")
              listaCartaPorteMercanciasTransporteFerroviarioCarroContenedor.Add(complementoCartaPorteMercanciasTransporteFerroviarioCarroContenedor1)
            Next
            ' A car's Contenedor is set only when its count is above zero.
            complementoCartaPorteMercanciasTransporteFerroviarioCarro1.Contenedor = listaCartaPorteMercanciasTransporteFerroviarioCarroContenedor.ToArray()
          End If
          ' The car is added whether or not it has containers.
          listaCartaPorteMercanciasTransporteFerroviarioCarro.Add(complementoCartaPorteMercanciasTransporteFerroviarioCarro1)
        Next
        ' The car array is built after all cars loaded.
        complementoCartaPorteMercanciasTransporteFerroviario.Carro = listaCartaPorteMercanciasTransporteFerroviarioCarro.ToArray()
      End If
      ' TransporteFerroviario is attached only when its switch reads "Si".
      complementoCartaPorteMercancias.TransporteFerroviario = complementoCartaPorteMercanciasTransporteFerroviario
    End If

    ' Mercancias is always assigned, even when no transport switch is on.
    complementoCartaPorte.Mercancias = complementoCartaPorteMercancias

    '   Cargamos los datos de Figuras Transporte
    complementoCartaPorteCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_FiguraTransporte", "FiguraTransporte")
    ' A figure count of 0 leaves FiguraTransporte unset.
    If complementoCartaPorteCantidad > 0 Then
      Dim listaCartaPorteFigurasTransporte As New List(Of CartaPorte30.CartaPorteTiposFigura)
      ' indexFT is the 1-based figure number, used for the loader and for the three-digit sub-key
      ' suffixes.
      For indexFT = 1 To complementoCartaPorteCantidad
        ' The figure object is created before its loader runs, so it exists even when the loader
        ' fails.
        Dim complementoCartaPorteFiguraTransporte As New CartaPorte30.CartaPorteTiposFigura
        ' The figure loader refills the dictionary with figure indexFT's values.
        pfRet = pfCartaPorte_FiguraTransporte(sArchivoIni, indexFT, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
        ' A figure is added even when its loader returns True. In that case its own fields stay
        ' unset and only parts or an address may be filled.
        If Not pfRet Then
          ' These reads take the figure loader's values. They happen only when that loader
          ' succeeded.
          complementoCartaPorteFiguraTransporte.TipoFigura = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TipoFigura")
          complementoCartaPorteFiguraTransporte.RFCFigura = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "RFCFigura")
          complementoCartaPorteFiguraTransporte.NumLicencia = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumLicencia")
          complementoCartaPorteFiguraTransporte.NombreFigura = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NombreFigura")
          complementoCartaPorteFiguraTransporte.NumRegIdTribFigura = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumRegIdTribFigura")
          ' ResidenciaFiscalFigura is the only figure field with a Specified flag.
          complementoCartaPorteFiguraTransporte.ResidenciaFiscalFigura = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "ResidenciaFiscalFigura", complementoCartaPorteFiguraTransporte.ResidenciaFiscalFiguraSpecified)
        End If

        ' PartesTransporte_nnn counts the parts of figure indexFT. For example,
        ' PartesTransporte_001 belongs to the first figure.
        Dim ComplementoCartaPorteCantidad1 As Integer = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_FiguraTransporte", "PartesTransporte_" & Format(indexFT, "000"))
        If ComplementoCartaPorteCantidad1 > 0 Then
          Dim listaCartaPorteFiguraTransPT As New List(Of CartaPorte30.CartaPorteTiposFiguraPartesTransporte)
          ' j numbers the parts from 1 within the figure.
          For j = 1 To ComplementoCartaPorteCantidad1
            ' A failing part loader does not end the function. That part is skipped instead.
            pfRet = pfCartaPorte_FiguraTransporte_ParteTransporte(sArchivoIni, indexFT, j, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
            ' A part whose loader returns True is skipped. PartesTransporte is still assigned and
            ' can be an empty array.
            If Not pfRet Then
              Dim complementoCartaPorteFiguraTransportePartesTransporte As New CartaPorte30.CartaPorteTiposFiguraPartesTransporte
              ' ParteTransporte is the only field read for each part.
              complementoCartaPorteFiguraTransportePartesTransporte.ParteTransporte = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "ParteTransporte")
              listaCartaPorteFiguraTransPT.Add(complementoCartaPorteFiguraTransportePartesTransporte)
            End If
          Next
          ' The array holds only the parts that loaded, so its length can be below the count.
          complementoCartaPorteFiguraTransporte.PartesTransporte = listaCartaPorteFiguraTransPT.ToArray()
        End If

        ' Domicilio_nnn is read from the figure section with the same three-digit figure number.
        ComplementoCartaPorteCantidad1 = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_FiguraTransporte", "Domicilio_" & Format(indexFT, "000"))
        ' The Domicilio_nnn count only decides whether an address is read. Each figure gets one
        ' address, loaded with the figure's index.
        If ComplementoCartaPorteCantidad1 > 0 Then
          ' Unlike a location's address, a figure's address is required once its count is above
          ' zero. A failing loader ends the function.
          pfRet = pfCartaPorte_FiguraTransporte_Domicilio(sArchivoIni, indexFT, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
          ' sError gives no figure number, so the message is the same for every figure.
          If pfRet Then
            sError = "Error al cargar Figuras Transporte Domicilio de la Carta de Porte"
            Return True
          End If
          ' A new address object is made per figure, and its fields have no flags.
          Dim complementoCartaPorteFiguraTransporteDomicilio As New CartaPorte30.CartaPorteTiposFiguraDomicilio
          complementoCartaPorteFiguraTransporteDomicilio.Calle = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Calle")
          complementoCartaPorteFiguraTransporteDomicilio.NumeroExterior = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumeroExterior")
          complementoCartaPorteFiguraTransporteDomicilio.NumeroInterior = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumeroInterior")
          complementoCartaPorteFiguraTransporteDomicilio.Colonia = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Colonia")
          complementoCartaPorteFiguraTransporteDomicilio.Localidad = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Localidad")
          complementoCartaPorteFiguraTransporteDomicilio.Referencia = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Referencia")
          complementoCartaPorteFiguraTransporteDomicilio.Municipio = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Municipio")
          complementoCartaPorteFiguraTransporteDomicilio.Estado = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Estado")
          complementoCartaPorteFiguraTransporteDomicilio.Pais = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Pais")
          complementoCartaPorteFiguraTransporteDomicilio.CodigoPostal = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "CodigoPostal")
          ' The address is attached to the current figure only.
          complementoCartaPorteFiguraTransporte.Domicilio = complementoCartaPorteFiguraTransporteDomicilio
        End If

        ' Each figure is added whatever its loader returned, so the array length always equals the
        ' figure count.
        listaCartaPorteFigurasTransporte.Add(complementoCartaPorteFiguraTransporte)
      Next
      ' FiguraTransporte is assigned after all figures are processed.
      complementoCartaPorte.FiguraTransporte = listaCartaPorteFigurasTransporte.ToArray()
    End If


    ' The CartaPorte30 value of CFDI_Complementos chooses the section kind for
    ' CFDI_CreaComplemento, separate from the flag set at the start.
    xmlComplemento = DALTANEX.SELBEVIOv40.CFDI_CreaComplemento(DALTANEX.SELBEVIOv40.CFDI_Complementos.CartaPorte30, complementoCartaPorte, schemaActual)
    ' The element is appended only here. Every earlier Return True leaves the list unchanged.
    complementoXML.Add(xmlComplemento)
    ' schemaActual is added to the schema list only after the element has been appended.
    schemaCFDI = CVTextoSchema(schemaCFDI, schemaActual)

    ' False is the success result.
    Return False

  End Function

  ''' <summary>
  ''' Builds the Carta Porte 3.1 section with the same loaders, keys and return rules as version
  ''' 3.0. It differs in three ways: customs regimes are a repeatable list, FechaHoraSalidaLlegada
  ''' is assigned as text, and sea trailers sit inside each container.
  ''' </summary>
  Function pfrCFDI_Complementos_CartaPorte31(ByRef complementoXML As List(Of System.Xml.XmlElement),
                           schemaActual As String, ByRef schemaCFDI As String,
                           ByRef complementosCFDI40 As DALTANEX.SELBEVIOv40.Complementos, ByRef sError As String) As Object

    ' Holds the latest loader result, with the same meaning as in
    ' pfrCFDI_Complementos_CartaPorte30: True is a failure.
    Dim pfRet As Boolean

    ' Set before loading, so the CartaPorte31 flag stays set even when a later step returns True.
    complementosCFDI40 = complementosCFDI40 Or DALTANEX.SELBEVIOv40.Complementos.cartaDePorte31

    '   Sacamos los datos generales
    Dim complementoCartaPorte As New CartaPorte31.CartaPorte,
          complementoCartaPorteUbicaciones(0) As String, complementoCartaPorteCategorias(0) As String,
          complementoCartaPorteItems(0) As Integer,
          complementoCartaPorteDatos As New Dictionary(Of String, String),
          xmlComplemento As System.Xml.XmlElement

    ' The general-data loader is required. Failure ends the function with sError set and nothing
    ' appended.
    pfRet = pfCartaPorte_DatosGenerales(sArchivoIni, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False, 3)
    If pfRet Then
      sError = "Error al cargar los Datos Generales de la Carta de Porte"
      Return True
    End If

    ' Version comes from the loader's dictionary, not from a fixed value in this function.
    complementoCartaPorte.Version = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Version")

    complementoCartaPorte.TranspInternac = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TranspInternac")
    complementoCartaPorte.EntradaSalidaMerc = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "EntradaSalidaMerc")
    complementoCartaPorte.PaisOrigenDestino = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PaisOrigenDestino", complementoCartaPorte.PaisOrigenDestinoSpecified)
    complementoCartaPorte.ViaEntradaSalida = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "ViaEntradaSalida", complementoCartaPorte.ViaEntradaSalidaSpecified)
    complementoCartaPorte.TotalDistRec = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TotalDistRec", complementoCartaPorte.TotalDistRecSpecified)
    complementoCartaPorte.IdCCP = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "IdCCP")
    ' RegistroISTMO is read with its flag and then narrowed on the next line.
    complementoCartaPorte.RegistroISTMO = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "RegistroISTMO", complementoCartaPorte.RegistroISTMOSpecified)
    ' Same rule as version 3.0: only "Sí" with the accent keeps RegistroISTMO and the polo
    ' locations.
    complementoCartaPorte.RegistroISTMOSpecified = complementoCartaPorte.RegistroISTMOSpecified And (complementoCartaPorte.RegistroISTMO = "Sí")
    ' The polo locations depend on the narrowed flag and are read from the general-data
    ' dictionary.
    If complementoCartaPorte.RegistroISTMOSpecified Then
      complementoCartaPorte.UbicacionPoloOrigen = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "UbicacionPoloOrigen", complementoCartaPorte.UbicacionPoloOrigenSpecified)
      complementoCartaPorte.UbicacionPoloDestino = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "UbicacionPoloDestino", complementoCartaPorte.UbicacionPoloDestinoSpecified)
    Else
      ' Both polo flags are cleared together whenever RegistroISTMO is left out.
      complementoCartaPorte.UbicacionPoloOrigenSpecified = False
      complementoCartaPorte.UbicacionPoloDestinoSpecified = False
    End If


    Dim complementoCartaPorteCantidad As Integer
    ' In 3.1 the customs regime is a list counted in Compl_CartaPorte_RegimenAduanero, with one
    ' loader call per 1-based index. Version 3.0 reads a single RegimenAduanero from the general
    ' data.
    complementoCartaPorteCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_RegimenAduanero", "RegimenAduanero")
    ' A count of 0 leaves RegimenesAduaneros unset.
    If complementoCartaPorteCantidad > 0 Then
      ' Regimes are collected in a list and attached after the loop.
      Dim listaCartaPorteRegimenAduanero As New List(Of CartaPorte31.CartaPorteRegimenAduaneroCCP)
      ' i numbers the regimes from 1 and is passed to the regime loader.
      For i = 1 To complementoCartaPorteCantidad
        ' Each regime loader call refills the dictionary. A failure ends the whole function.
        pfRet = pfCartaPorte_RegimenAduanero(sArchivoIni, i, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
        If pfRet Then
          sError = "Error al cargar las Regimen Aduanero de la Carta de Porte"
          Return True
        End If

        Dim complementoCartaPorteRegimenAduane As New CartaPorte31.CartaPorteRegimenAduaneroCCP 'nodo is required
        ' RegimenAduanero is the only field read for each regime entry.
        complementoCartaPorteRegimenAduane.RegimenAduanero = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "RegimenAduanero")
        listaCartaPorteRegimenAduanero.Add(complementoCartaPorteRegimenAduane)

      Next

      ' RegimenesAduaneros stays unset when the count is 0.
      complementoCartaPorte.RegimenesAduaneros = listaCartaPorteRegimenAduanero.ToArray()

    End If

    '   Cargamos los datos de las Ubicaciones
    complementoCartaPorteCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Ubicaciones", "Ubicaciones")
    ' Location handling follows pfrCFDI_Complementos_CartaPorte30, using the CartaPorte31 types.
    If complementoCartaPorteCantidad > 0 Then
      Dim listaCartaPorteUbicaciones As New List(Of CartaPorte31.CartaPorteUbicacion)
      For i = 1 To complementoCartaPorteCantidad
        ' A failing location loader ends the function before any location is attached.
        pfRet = pfCartaPorte_Ubicaciones(sArchivoIni, i, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
        If pfRet Then
          sError = "Error al cargar las Ubicaciones de la Carta de Porte"
          Return True
        End If

        Dim complementoCartaPorteUbicacion As New CartaPorte31.CartaPorteUbicacion 'nodo is required
        complementoCartaPorteUbicacion.TipoUbicacion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TipoUbicacion")
        complementoCartaPorteUbicacion.IDUbicacion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "IDUbicacion")
        complementoCartaPorteUbicacion.RFCRemitenteDestinatario = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "RFCRemitenteDestinatario")
        complementoCartaPorteUbicacion.NombreRemitenteDestinatario = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NombreRemitenteDestinatario")
        complementoCartaPorteUbicacion.NumRegIdTrib = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumRegIdTrib")
        complementoCartaPorteUbicacion.ResidenciaFiscal = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "ResidenciaFiscal", complementoCartaPorteUbicacion.ResidenciaFiscalSpecified)
        complementoCartaPorteUbicacion.NumEstacion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumEstacion", complementoCartaPorteUbicacion.NumEstacionSpecified)
        complementoCartaPorteUbicacion.NombreEstacion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NombreEstacion")
        complementoCartaPorteUbicacion.NavegacionTrafico = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NavegacionTrafico", complementoCartaPorteUbicacion.NavegacionTraficoSpecified)
        ' Unlike version 3.0, the text is assigned without CDate.
        complementoCartaPorteUbicacion.FechaHoraSalidaLlegada = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "FechaHoraSalidaLlegada")
        complementoCartaPorteUbicacion.TipoEstacion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TipoEstacion", complementoCartaPorteUbicacion.TipoEstacionSpecified)
        complementoCartaPorteUbicacion.DistanciaRecorrida = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "DistanciaRecorrida", complementoCartaPorteUbicacion.DistanciaRecorridaSpecified)

        ' The address loader refills the dictionary after the location fields have been read, so
        ' those reads must stay above this call.
        pfRet = pfCartaPorte_Ubicaciones_Domicilio(sArchivoIni, i, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
        ' A failed address loader only leaves Domicilio unset. The location is still added.
        If Not pfRet Then
          Dim complementoCartaPorteUbicacionDomicilio As New CartaPorte31.CartaPorteUbicacionDomicilio
          complementoCartaPorteUbicacionDomicilio.Calle = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Calle")
          complementoCartaPorteUbicacionDomicilio.NumeroExterior = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumeroExterior")
          complementoCartaPorteUbicacionDomicilio.NumeroInterior = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumeroInterior")
          complementoCartaPorteUbicacionDomicilio.Colonia = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Colonia")
          complementoCartaPorteUbicacionDomicilio.Localidad = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Localidad")
          complementoCartaPorteUbicacionDomicilio.Referencia = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Referencia")
          complementoCartaPorteUbicacionDomicilio.Municipio = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Municipio")
          complementoCartaPorteUbicacionDomicilio.Estado = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Estado")
          complementoCartaPorteUbicacionDomicilio.Pais = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Pais")
          complementoCartaPorteUbicacionDomicilio.CodigoPostal = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "CodigoPostal")

          complementoCartaPorteUbicacion.Domicilio = complementoCartaPorteUbicacionDomicilio

        End If

        ' Locations are added in index order, whether or not they have an address.
        listaCartaPorteUbicaciones.Add(complementoCartaPorteUbicacion)

      Next

      ' Ubicaciones is assigned after every location loaded.
      complementoCartaPorte.Ubicaciones = listaCartaPorteUbicaciones.ToArray()

    End If

    '   Cargamos los datos de las Mercancias
    Dim complementoCartaPorteMercancias As New CartaPorte31.CartaPorteMercancias 'nodo is optional para Aerolíneas, Ferroviarias
    ' The totals loader is required and refills the dictionary with goods totals.
    pfRet = pfCartaPorte_MarcanciasTotales(sArchivoIni, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False, 3)
    If pfRet Then
      sError = "Error al cargar los Totales de Mercancías de la Carta de Porte"
      Return True
    End If

    ' Totals are copied as text. Only PesoNetoTotal, CargoPorTasacion and the reverse-logistics
    ' value have flags.
    complementoCartaPorteMercancias.PesoBrutoTotal = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PesoBrutoTotal")
    complementoCartaPorteMercancias.UnidadPeso = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "UnidadPeso")
    complementoCartaPorteMercancias.PesoNetoTotal = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PesoNetoTotal", complementoCartaPorteMercancias.PesoNetoTotalSpecified)
    complementoCartaPorteMercancias.NumTotalMercancias = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumTotalMercancias")
    complementoCartaPorteMercancias.CargoPorTasacion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "CargoPorTasacion", complementoCartaPorteMercancias.CargoPorTasacionSpecified)
    ' The flag set here is narrowed on the next line to the exact "Sí" value.
    complementoCartaPorteMercancias.LogisticaInversaRecoleccionDevolucion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "LogisticaInversaRecoleccionDevolucion", complementoCartaPorteMercancias.LogisticaInversaRecoleccionDevolucionSpecified)
    ' Only "Sí" with the accent keeps LogisticaInversaRecoleccionDevolucion, as in version 3.0.
    complementoCartaPorteMercancias.LogisticaInversaRecoleccionDevolucionSpecified = complementoCartaPorteMercancias.LogisticaInversaRecoleccionDevolucionSpecified And (complementoCartaPorteMercancias.LogisticaInversaRecoleccionDevolucion = "Sí")

    ' The goods count uses the same section and key as in pfrCFDI_Complementos_CartaPorte30.
    complementoCartaPorteCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "Mercancias")
    ' At least one goods item is always read, as in version 3.0, so item 1 must load.
    If complementoCartaPorteCantidad < 1 Then complementoCartaPorteCantidad = 1

    Dim listaCartaPorteMercancias As New List(Of CartaPorte31.CartaPorteMercanciasMercancia)
    ' i is the 1-based goods number, used for the loader and the sub-key suffixes.
    For i = 1 To complementoCartaPorteCantidad
      pfRet = pfCartaPorte_Mercancias(sArchivoIni, i, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False, 3)
      If pfRet Then
        sError = String.Format("Error al cargar las Mercancías ({0}) de la Carta de Porte", i)
        Return True
      End If

      ' A new goods object is made per item, so sub-parts do not carry over between items.
      Dim complementoCartaPorteMercanciasMercancia As New CartaPorte31.CartaPorteMercanciasMercancia
      complementoCartaPorteMercanciasMercancia.BienesTransp = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "BienesTransp")
      complementoCartaPorteMercanciasMercancia.ClaveSTCC = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "ClaveSTCC")
      complementoCartaPorteMercanciasMercancia.Descripcion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Descripcion")
      complementoCartaPorteMercanciasMercancia.Cantidad = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Cantidad")
      complementoCartaPorteMercanciasMercancia.ClaveUnidad = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "ClaveUnidad")
      complementoCartaPorteMercanciasMercancia.Unidad = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Unidad")
      complementoCartaPorteMercanciasMercancia.Dimensiones = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Dimensiones")
      complementoCartaPorteMercanciasMercancia.MaterialPeligroso = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "MaterialPeligroso", complementoCartaPorteMercanciasMercancia.MaterialPeligrosoSpecified)
      complementoCartaPorteMercanciasMercancia.CveMaterialPeligroso = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "CveMaterialPeligroso", complementoCartaPorteMercanciasMercancia.CveMaterialPeligrosoSpecified)
      complementoCartaPorteMercanciasMercancia.PesoEnKg = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PesoEnKg")
      complementoCartaPorteMercanciasMercancia.ValorMercancia = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "ValorMercancia", complementoCartaPorteMercanciasMercancia.ValorMercanciaSpecified)
      complementoCartaPorteMercanciasMercancia.Moneda = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Moneda", complementoCartaPorteMercanciasMercancia.MonedaSpecified)
      complementoCartaPorteMercanciasMercancia.FraccionArancelaria = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "FraccionArancelaria", complementoCartaPorteMercanciasMercancia.FraccionArancelariaSpecified)
      complementoCartaPorteMercanciasMercancia.UUIDComercioExt = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "UUIDComercioExt")
      ' Embalaje and DescripEmbalaje are read here, after UUIDComercioExt, but they still come
      ' from the same goods loader values.
      complementoCartaPorteMercanciasMercancia.Embalaje = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Embalaje", complementoCartaPorteMercanciasMercancia.EmbalajeSpecified)
      complementoCartaPorteMercanciasMercancia.DescripEmbalaje = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "DescripEmbalaje")
      complementoCartaPorteMercanciasMercancia.SectorCOFEPRIS = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "SectorCOFEPRIS", complementoCartaPorteMercanciasMercancia.SectorCOFEPRISSpecified)
      complementoCartaPorteMercanciasMercancia.NombreIngredienteActivo = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NombreIngredienteActivo")
      complementoCartaPorteMercanciasMercancia.NomQuimico = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NomQuimico")
      ' VB names are case-insensitive, so these lower-case names set the same members as
      ' DenominacionGenericaProd, DenominacionDistintivaProd and Fabricante.
      complementoCartaPorteMercanciasMercancia.denominaciongenericaprod = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "DenominacionGenericaProd")
      complementoCartaPorteMercanciasMercancia.denominaciondistintivaprod = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "DenominacionDistintivaProd")
      complementoCartaPorteMercanciasMercancia.fabricante = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Fabricante")
      ' FechaCaducidad is assigned as text, with its flag set by the ByRef pattern.
      complementoCartaPorteMercanciasMercancia.FechaCaducidad = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "FechaCaducidad", complementoCartaPorteMercanciasMercancia.FechaCaducidadSpecified)
      complementoCartaPorteMercanciasMercancia.LoteMedicamento = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "LoteMedicamento")
      complementoCartaPorteMercanciasMercancia.FormaFarmaceutica = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "FormaFarmaceutica", complementoCartaPorteMercanciasMercancia.FormaFarmaceuticaSpecified)
      complementoCartaPorteMercanciasMercancia.CondicionesEspTransp = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "CondicionesEspTransp", complementoCartaPorteMercanciasMercancia.CondicionesEspTranspSpecified)
      complementoCartaPorteMercanciasMercancia.RegistroSanitarioFolioAutorizacion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "RegistroSanitarioFolioAutorizacion")
      complementoCartaPorteMercanciasMercancia.PermisoImportacion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PermisoImportacion")
      complementoCartaPorteMercanciasMercancia.FolioImpoVUCEM = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "FolioImpoVUCEM")
      complementoCartaPorteMercanciasMercancia.NumCAS = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumCAS")
      complementoCartaPorteMercanciasMercancia.RazonSocialEmpImp = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "RazonSocialEmpImp")
      complementoCartaPorteMercanciasMercancia.NumRegSanPlagCOFEPRIS = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumRegSanPlagCOFEPRIS")
      complementoCartaPorteMercanciasMercancia.DatosFabricante = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "DatosFabricante")
      complementoCartaPorteMercanciasMercancia.DatosFormulador = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "DatosFormulador")
      complementoCartaPorteMercanciasMercancia.DatosMaquilador = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "DatosMaquilador")
      complementoCartaPorteMercanciasMercancia.UsoAutorizado = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "UsoAutorizado")
      complementoCartaPorteMercanciasMercancia.TipoMateria = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TipoMateria", complementoCartaPorteMercanciasMercancia.TipoMateriaSpecified)
      complementoCartaPorteMercanciasMercancia.DescripcionMateria = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "DescripcionMateria")

      ' Same reuse of the outer counter as in version 3.0. The For bound was fixed on entry, so
      ' the goods loop still runs its original count. Keys look like Pedimentos_001.
      complementoCartaPorteCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "Pedimentos_" & Format(i, "000"))
      ' With a count of 0, DocumentacionAduanera is left unset for this item.
      If complementoCartaPorteCantidad > 0 Then
        Dim listaCartaPorteMercanciasMercanciaDocumentacionAduaneras As New List(Of CartaPorte31.CartaPorteMercanciasMercanciaDocumentacionAduanera)
        For j = 1 To complementoCartaPorteCantidad
          pfRet = pfCartaPorte_Mercancias_Pedimentos(sArchivoIni, i, j, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False, 3)
          If pfRet Then
            sError = String.Format("Error al cargar las Mercancías Pedimentos ({0}-{1}) de la Carta de Porte", i, j)
            Return True
          End If
          Dim complementoCartaPorteMercanciasMercanciaDocumentacionAduanera As New CartaPorte31.CartaPorteMercanciasMercanciaDocumentacionAduanera
          ' As in pfrCFDI_Complementos_CartaPorte30, NumPedimento is read from the key
          ' "Pedimento".
          complementoCartaPorteMercanciasMercanciaDocumentacionAduanera.NumPedimento = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Pedimento")
          complementoCartaPorteMercanciasMercanciaDocumentacionAduanera.TipoDocumento = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TipoDocumento")
          complementoCartaPorteMercanciasMercanciaDocumentacionAduanera.IdentDocAduanero = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "IdentDocAduanero")
          complementoCartaPorteMercanciasMercanciaDocumentacionAduanera.RFCImpo = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "RFCImpo")
          listaCartaPorteMercanciasMercanciaDocumentacionAduaneras.Add(complementoCartaPorteMercanciasMercanciaDocumentacionAduanera)
        Next
        complementoCartaPorteMercanciasMercancia.DocumentacionAduanera = listaCartaPorteMercanciasMercanciaDocumentacionAduaneras.ToArray()
      End If

      ' Guide counts use the item's three-digit suffix, for example GuiasIdentificacion_001.
      complementoCartaPorteCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "GuiasIdentificacion_" & Format(i, "000"))
      If complementoCartaPorteCantidad > 0 Then
        Dim listaCartaPorteMercanciasMercanciaGuiasIdentificacion As New List(Of CartaPorte31.CartaPorteMercanciasMercanciaGuiasIdentificacion)
        For j = 1 To complementoCartaPorteCantidad
          pfRet = pfCartaPorte_Mercancias_GuiasIdentificacion(sArchivoIni, i, j, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
          If pfRet Then
            sError = String.Format("Error al cargar las Mercancías Guias de Identificación ({0}-{1}) de la Carta de Porte", i, complementoCartaPorteCantidad)
            Return True
          End If
          Dim complementoCartaPorteMercanciasMercanciaGuiasIdentificacion As New CartaPorte31.CartaPorteMercanciasMercanciaGuiasIdentificacion
          complementoCartaPorteMercanciasMercanciaGuiasIdentificacion.NumeroGuiaIdentificacion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumeroGuiaIdentificacion")
          complementoCartaPorteMercanciasMercanciaGuiasIdentificacion.DescripGuiaIdentificacion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "DescripGuiaIdentificacion")
          complementoCartaPorteMercanciasMercanciaGuiasIdentificacion.PesoGuiaIdentificacion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PesoGuiaIdentificacion")
          listaCartaPorteMercanciasMercanciaGuiasIdentificacion.Add(complementoCartaPorteMercanciasMercanciaGuiasIdentificacion)
        Next
        complementoCartaPorteMercanciasMercancia.GuiasIdentificacion = listaCartaPorteMercanciasMercanciaGuiasIdentificacion.ToArray()
      End If

      ' Quantity rows are counted per item by CantTrans_nnn.
      complementoCartaPorteCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "CantTrans_" & Format(i, "000"))
      If complementoCartaPorteCantidad > 0 Then
        Dim listaCartaPorteMercanciasMercanciaCantidadTransporta As New List(Of CartaPorte31.CartaPorteMercanciasMercanciaCantidadTransporta)
        For j = 1 To complementoCartaPorteCantidad
          pfRet = pfCartaPorte_Mercancias_CantTrans(sArchivoIni, i, j, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
          If pfRet Then
            sError = String.Format("Error al cargar las Mercancías Cantidad Transporte ({0}-{1}) de la Carta de Porte", i, j)
            Return True
          End If
          Dim complementoCartaPorteMercanciasMercanciaCantidadTransporta1 As New CartaPorte31.CartaPorteMercanciasMercanciaCantidadTransporta
          ' "Cantidad" here returns the quantity loader's value, because that loader ran last.
          complementoCartaPorteMercanciasMercanciaCantidadTransporta1.Cantidad = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Cantidad")
          complementoCartaPorteMercanciasMercanciaCantidadTransporta1.IDOrigen = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "IDOrigen")
          complementoCartaPorteMercanciasMercanciaCantidadTransporta1.IDDestino = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "IDDestino")
          complementoCartaPorteMercanciasMercanciaCantidadTransporta1.CvesTransporte = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "CvesTransporte", complementoCartaPorteMercanciasMercanciaCantidadTransporta1.CvesTransporteSpecified)
          listaCartaPorteMercanciasMercanciaCantidadTransporta.Add(complementoCartaPorteMercanciasMercanciaCantidadTransporta1)
        Next
        complementoCartaPorteMercanciasMercancia.CantidadTransporta = listaCartaPorteMercanciasMercanciaCantidadTransporta.ToArray()
      End If

      ' Runs exactly once, as in version 3.0. The DetalleMercancia_nnn count only decides whether
      ' the single DetalleMercancia node is built, and that count is passed to the loader.
      complementoCartaPorteCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "DetalleMercancia_" & Format(i, "000"))
      ' Only a positive count builds the single detail node.
      If complementoCartaPorteCantidad > 0 Then
        Dim j As Integer = 1
        Do
          ' The count, not j, is passed as the detail index.
          pfRet = pfCartaPorte_Mercancias_DetalleMercancia(sArchivoIni, i, complementoCartaPorteCantidad, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
          If pfRet Then
            sError = String.Format("Error al cargar las Mercancías Detalle Mercancías ({0}-{1}) de la Carta de Porte", i, complementoCartaPorteCantidad)
            Return True
          End If
          Dim complementoCartaPorteMercanciasMercanciaDetalleMercancia As New CartaPorte31.CartaPorteMercanciasMercanciaDetalleMercancia
          complementoCartaPorteMercanciasMercanciaDetalleMercancia.UnidadPesoMerc = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "UnidadPesoMerc")
          complementoCartaPorteMercanciasMercanciaDetalleMercancia.PesoBruto = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PesoBruto")
          complementoCartaPorteMercanciasMercanciaDetalleMercancia.PesoNeto = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PesoNeto")
          complementoCartaPorteMercanciasMercanciaDetalleMercancia.PesoTara = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PesoTara")
          complementoCartaPorteMercanciasMercanciaDetalleMercancia.NumPiezas = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumPiezas", complementoCartaPorteMercanciasMercanciaDetalleMercancia.NumPiezasSpecified)
          ' DetalleMercancia is a single object, replaced on each pass. There is only ever one
          ' pass.
          complementoCartaPorteMercanciasMercancia.DetalleMercancia = complementoCartaPorteMercanciasMercanciaDetalleMercancia
          j += 1
        Loop While j <= 1
      End If

      ' The item is added after all its sub-parts are settled.
      listaCartaPorteMercancias.Add(complementoCartaPorteMercanciasMercancia)
    Next
    ' Mercancia always has at least one element, because of the minimum of 1.
    complementoCartaPorteMercancias.Mercancia = listaCartaPorteMercancias.ToArray()

    '   Cargamos los datos del Autotransporte Federal
    If pfwIni_Leer(sArchivoIni, "Compl_CartaPorte_AutotransporteFederal", "AutotransporteFederal", "0") = "Si" Then
      ' The road-transport loader is required once the switch reads "Si".
      pfRet = pfCartaPorte_AutotransporteFederal(sArchivoIni, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
      If pfRet Then
        sError = "Error al cargar Autotransporte Federal de la Carta de Porte"
        Return True
      End If

      ' The road-transport object is built only inside the switch.
      Dim complementoCartaPorteMercanciasAutotransporte As New CartaPorte31.CartaPorteMercanciasAutotransporte()
      complementoCartaPorteMercanciasAutotransporte.PermSCT = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PermSCT")
      complementoCartaPorteMercanciasAutotransporte.NumPermisoSCT = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumPermisoSCT")
      'IdentificacionVehicular
      pfRet = pfCartaPorte_AutotransporteFederal_IdentificacionVehicular(sArchivoIni, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False, 3)
      ' Vehicle identification is optional. A failed loader only leaves it unset.
      If Not pfRet Then
        Dim complementoCartaPorteMercanciasAutotransporteIdentificacionVehicular As New CartaPorte31.CartaPorteMercanciasAutotransporteIdentificacionVehicular
        complementoCartaPorteMercanciasAutotransporteIdentificacionVehicular.ConfigVehicular = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "ConfigVehicular")
        complementoCartaPorteMercanciasAutotransporteIdentificacionVehicular.PlacaVM = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PlacaVM")
        complementoCartaPorteMercanciasAutotransporteIdentificacionVehicular.AnioModeloVM = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "AnioModeloVM")
        complementoCartaPorteMercanciasAutotransporteIdentificacionVehicular.PesoBrutoVehicular = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PesoBrutoVehicular")
        complementoCartaPorteMercanciasAutotransporte.IdentificacionVehicular = complementoCartaPorteMercanciasAutotransporteIdentificacionVehicular
      End If
      'Seguros
      pfRet = pfCartaPorte_AutotransporteFederal_Seguros(sArchivoIni, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
      ' Insurance is optional in the same way.
      If Not pfRet Then
        Dim complementoCartaPorteMercanciasAutotransporteSeguros As New CartaPorte31.CartaPorteMercanciasAutotransporteSeguros
        complementoCartaPorteMercanciasAutotransporteSeguros.AseguraRespCivil = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "AseguraRespCivil")
        complementoCartaPorteMercanciasAutotransporteSeguros.PolizaRespCivil = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PolizaRespCivil")
        complementoCartaPorteMercanciasAutotransporteSeguros.AseguraMedAmbiente = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "AseguraMedAmbiente")
        complementoCartaPorteMercanciasAutotransporteSeguros.PolizaMedAmbiente = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PolizaMedAmbiente")
        complementoCartaPorteMercanciasAutotransporteSeguros.AseguraCarga = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "AseguraCarga")
        complementoCartaPorteMercanciasAutotransporteSeguros.PolizaCarga = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PolizaCarga")
        complementoCartaPorteMercanciasAutotransporteSeguros.PrimaSeguro = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PrimaSeguro", complementoCartaPorteMercanciasAutotransporteSeguros.PrimaSeguroSpecified)
        complementoCartaPorteMercanciasAutotransporte.Seguros = complementoCartaPorteMercanciasAutotransporteSeguros
      End If
      'Remolques
      complementoCartaPorteCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_AutotransporteFederal", "Remolque")
      ' Trailers are counted from Compl_CartaPorte_AutotransporteFederal and numbered from 1.
      If complementoCartaPorteCantidad > 0 Then
        Dim listaCartaPorteMercanciasAutotransporteRemolques As New List(Of CartaPorte31.CartaPorteMercanciasAutotransporteRemolque)
        For i = 1 To complementoCartaPorteCantidad
          pfRet = pfCartaPorte_AutotransporteFederal_Remolque(sArchivoIni, i, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
          If pfRet Then
            sError = "Error al cargar Autotransporte Federal Remolque de la Carta de Porte"
            Return True
          End If
          Dim complementoCartaPorteMercanciasAutotransporteRemolque As New CartaPorte31.CartaPorteMercanciasAutotransporteRemolque()
          complementoCartaPorteMercanciasAutotransporteRemolque.SubTipoRem = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "SubTipoRem")
          complementoCartaPorteMercanciasAutotransporteRemolque.Placa = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Placa")
          listaCartaPorteMercanciasAutotransporteRemolques.Add(complementoCartaPorteMercanciasAutotransporteRemolque)
        Next
        complementoCartaPorteMercanciasAutotransporte.Remolques = listaCartaPorteMercanciasAutotransporteRemolques.ToArray()
      End If
      ' Autotransporte is attached only when the switch is on.
      complementoCartaPorteMercancias.Autotransporte = complementoCartaPorteMercanciasAutotransporte
    End If

    '   Cargamos los datos del Transporte Maritimo
    If pfwIni_Leer(sArchivoIni, "Compl_CartaPorte_TransporteMaritimo", "TransporteMaritimo", "0") = "Si" Then
      ' The maritime loader must succeed before any maritime field is read.
      pfRet = pfCartaPorte_TransporteMaritimo(sArchivoIni, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False, 3)
      If pfRet Then
        sError = "Error al cargar Transporte Marítimo de la Carta de Porte"
        Return True
      End If
      ' A new maritime object is made only when the switch is on.
      Dim complementoCartaPorteMercanciasTransporteMaritimo As New CartaPorte31.CartaPorteMercanciasTransporteMaritimo()
      ' PermSCT has a Specified flag in the maritime node, unlike in the road and air nodes.
      complementoCartaPorteMercanciasTransporteMaritimo.PermSCT = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PermSCT", complementoCartaPorteMercanciasTransporteMaritimo.PermSCTSpecified)
      complementoCartaPorteMercanciasTransporteMaritimo.NumPermisoSCT = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumPermisoSCT")
      complementoCartaPorteMercanciasTransporteMaritimo.NombreAseg = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NombreAseg")
      complementoCartaPorteMercanciasTransporteMaritimo.NumPolizaSeguro = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumPolizaSeguro")
      complementoCartaPorteMercanciasTransporteMaritimo.TipoEmbarcacion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TipoEmbarcacion")
      complementoCartaPorteMercanciasTransporteMaritimo.Matricula = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Matricula")
      complementoCartaPorteMercanciasTransporteMaritimo.NumeroOMI = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumeroOMI")
      complementoCartaPorteMercanciasTransporteMaritimo.AnioEmbarcacion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "AnioEmbarcacion", complementoCartaPorteMercanciasTransporteMaritimo.AnioEmbarcacionSpecified)
      complementoCartaPorteMercanciasTransporteMaritimo.NombreEmbarc = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NombreEmbarc")
      complementoCartaPorteMercanciasTransporteMaritimo.NacionalidadEmbarc = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NacionalidadEmbarc")
      complementoCartaPorteMercanciasTransporteMaritimo.UnidadesDeArqBruto = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "UnidadesDeArqBruto")
      complementoCartaPorteMercanciasTransporteMaritimo.TipoCarga = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TipoCarga")
      complementoCartaPorteMercanciasTransporteMaritimo.Eslora = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Eslora", complementoCartaPorteMercanciasTransporteMaritimo.EsloraSpecified)
      complementoCartaPorteMercanciasTransporteMaritimo.Manga = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Manga", complementoCartaPorteMercanciasTransporteMaritimo.MangaSpecified)
      complementoCartaPorteMercanciasTransporteMaritimo.Calado = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Calado", complementoCartaPorteMercanciasTransporteMaritimo.CaladoSpecified)
      complementoCartaPorteMercanciasTransporteMaritimo.LineaNaviera = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "LineaNaviera")
      complementoCartaPorteMercanciasTransporteMaritimo.NombreAgenteNaviero = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NombreAgenteNaviero")
      complementoCartaPorteMercanciasTransporteMaritimo.NumAutorizacionNaviero = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumAutorizacionNaviero")
      complementoCartaPorteMercanciasTransporteMaritimo.NumViaje = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumViaje")
      complementoCartaPorteMercanciasTransporteMaritimo.NumConocEmbarc = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumConocEmbarc")
      complementoCartaPorteMercanciasTransporteMaritimo.PermisoTempNavegacion = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PermisoTempNavegacion")

      'Contenedor
      complementoCartaPorteCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_TransporteMaritimo", "Contenedor")
      ' A container count of 0 leaves Contenedor unset and also skips every sea-trailer read,
      ' since trailers are loaded only inside this loop.
      If complementoCartaPorteCantidad > 0 Then
        Dim listaCartaPorteMercanciasTransporteMaritimoContenedores As New List(Of CartaPorte31.CartaPorteMercanciasTransporteMaritimoContenedor)
        ' i numbers the containers from 1. The same number is then used for that container's
        ' trailer.
        For i = 1 To complementoCartaPorteCantidad
          ' A failing container loader ends the whole function.
          pfRet = pfCartaPorte_TransporteMaritimo_Contenedor(sArchivoIni, i, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False, 3)
          If pfRet Then
            sError = "Error al cargar Transporte Marítimo Remolque de la Carta de Porte"
            Return True
          End If
          ' The container fields are read before the trailer loader below refills the dictionary.
          Dim complementoCartaPorteMercanciasAutotransporteContenedor As New CartaPorte31.CartaPorteMercanciasTransporteMaritimoContenedor()
          complementoCartaPorteMercanciasAutotransporteContenedor.MatriculaContenedor = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "MatriculaContenedor")
          complementoCartaPorteMercanciasAutotransporteContenedor.TipoContenedor = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TipoContenedor")
          complementoCartaPorteMercanciasAutotransporteContenedor.NumPrecinto = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumPrecinto")
          complementoCartaPorteMercanciasAutotransporteContenedor.IdCCPRelacionado = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "IdCCPRelacionado")
          ' PlacaVMCCP is the last container read. It must stay above the trailer call.
          complementoCartaPorteMercanciasAutotransporteContenedor.PlacaVMCCP = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PlacaVMCCP")

          'RemolqueMaritimo
          pfRet = pfCartaPorte_TransporteMaritimo_Remolque(sArchivoIni, i, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False, 3)
          ' A failed trailer loader leaves this container without RemolquesCCP and raises no
          ' error.
          If Not pfRet Then
            ' The list is created per container and gets at most one entry, so each container
            ' holds zero or one trailer.
            Dim listaCartaPorteMercanciasTransporteMaritimoRemolqueCCP As New List(Of CartaPorte31.CartaPorteMercanciasTransporteMaritimoContenedorRemolqueCCP)
            'Para cada remolque, hay datos
            Dim complementoCartaPorteMercanciasAutotransporteRemolque As New CartaPorte31.CartaPorteMercanciasTransporteMaritimoContenedorRemolqueCCP()
            ' The trailer fields come from the trailer loader called with the container's number.
            complementoCartaPorteMercanciasAutotransporteRemolque.SubTipoRemCCP = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "SubTipoRemCCP")
            complementoCartaPorteMercanciasAutotransporteRemolque.PlacaCCP = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PlacaCCP")
            'Ve agregando los datos al array
            listaCartaPorteMercanciasTransporteMaritimoRemolqueCCP.Add(complementoCartaPorteMercanciasAutotransporteRemolque)
            ' RemolquesCCP is assigned only on the success path, so it is never an empty array.
            complementoCartaPorteMercanciasAutotransporteContenedor.RemolquesCCP = listaCartaPorteMercanciasTransporteMaritimoRemolqueCCP.ToArray()
          End If
          ' The container is added whether or not it got a trailer.
          listaCartaPorteMercanciasTransporteMaritimoContenedores.Add(complementoCartaPorteMercanciasAutotransporteContenedor)
        Next
        ' The container array is attached after all containers loaded.
        complementoCartaPorteMercanciasTransporteMaritimo.Contenedor = listaCartaPorteMercanciasTransporteMaritimoContenedores.ToArray()
      End If
      ' TransporteMaritimo is attached only when its switch reads "Si".
      complementoCartaPorteMercancias.TransporteMaritimo = complementoCartaPorteMercanciasTransporteMaritimo
    End If

    '   Cargamos los Datos de Transporte Aereo
    If pfwIni_Leer(sArchivoIni, "Compl_CartaPorte_TransporteAereo", "TransporteAereo", "0") = "Si" Then
      ' The air loader is required once its switch is on.
      pfRet = pfCartaPorte_TransporteAereo(sArchivoIni, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
      If pfRet Then
        sError = "Error al cargar Transporte Aereo de la Carta de Porte"
        Return True
      End If

      ' A new air-transport object is built and filled from the air loader's values.
      Dim complementoCartaPorteMercanciasTransporteAereo As New CartaPorte31.CartaPorteMercanciasTransporteAereo()
      complementoCartaPorteMercanciasTransporteAereo.PermSCT = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PermSCT")
      complementoCartaPorteMercanciasTransporteAereo.NumPermisoSCT = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumPermisoSCT")
      complementoCartaPorteMercanciasTransporteAereo.MatriculaAeronave = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "MatriculaAeronave")
      complementoCartaPorteMercanciasTransporteAereo.NombreAseg = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NombreAseg")
      complementoCartaPorteMercanciasTransporteAereo.NumPolizaSeguro = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumPolizaSeguro")
      complementoCartaPorteMercanciasTransporteAereo.NumeroGuia = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumeroGuia")
      complementoCartaPorteMercanciasTransporteAereo.LugarContrato = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "LugarContrato")
      complementoCartaPorteMercanciasTransporteAereo.CodigoTransportista = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "CodigoTransportista")
      complementoCartaPorteMercanciasTransporteAereo.RFCEmbarcador = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "RFCEmbarcador")
      complementoCartaPorteMercanciasTransporteAereo.NumRegIdTribEmbarc = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumRegIdTribEmbarc")
      complementoCartaPorteMercanciasTransporteAereo.ResidenciaFiscalEmbarc = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "ResidenciaFiscalEmbarc", complementoCartaPorteMercanciasTransporteAereo.ResidenciaFiscalEmbarcSpecified)
      complementoCartaPorteMercanciasTransporteAereo.NombreEmbarcador = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NombreEmbarcador")
      ' TransporteAereo stays unset when its switch is off.
      complementoCartaPorteMercancias.TransporteAereo = complementoCartaPorteMercanciasTransporteAereo
    End If

    '   Cargamos el Transporte Ferroviario
    If pfwIni_Leer(sArchivoIni, "Compl_CartaPorte_TransporteFerroviario", "TransporteFerroviario", "0") = "Si" Then
      ' The rail loader is required once its switch is on.
      pfRet = pfCartaPorte_TransporteFerroviario(sArchivoIni, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
      If pfRet Then
        sError = "Error al cargar Transporte Ferroviario de la Carta de Porte"
        Return True
      End If

      ' The rail fields below have no Specified flags.
      Dim complementoCartaPorteMercanciasTransporteFerroviario As New CartaPorte31.CartaPorteMercanciasTransporteFerroviario()
      complementoCartaPorteMercanciasTransporteFerroviario.TipoDeServicio = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TipoDeServicio")
      complementoCartaPorteMercanciasTransporteFerroviario.TipoDeTrafico = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TipoDeTrafico")
      complementoCartaPorteMercanciasTransporteFerroviario.NombreAseg = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NombreAseg")
      complementoCartaPorteMercanciasTransporteFerroviario.NumPolizaSeguro = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumPolizaSeguro")
      'DerechosDePaso
      complementoCartaPorteCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_TransporteFerroviario", "DerechosDePaso")
      ' Rights of way are numbered from 1, and a failing entry ends the function.
      If complementoCartaPorteCantidad > 0 Then
        Dim listaCartaPorteMercanciasTransporteFerroviarioDerechosDePaso As New List(Of CartaPorte31.CartaPorteMercanciasTransporteFerroviarioDerechosDePaso)
        For i = 1 To complementoCartaPorteCantidad
          pfRet = pfCartaPorte_TransporteFerroviario_DerechosDePaso(sArchivoIni, i, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
          If pfRet Then
            sError = "Error al cargar Transporte Ferroviario Derechos de Paso de la Carta de Porte"
            Return True
          End If
          Dim complementoCartaPorteMercanciasAutotransporteDPaso As New CartaPorte31.CartaPorteMercanciasTransporteFerroviarioDerechosDePaso()
          complementoCartaPorteMercanciasAutotransporteDPaso.TipoDerechoDePaso = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TipoDerechoDePaso")
          complementoCartaPorteMercanciasAutotransporteDPaso.KilometrajePagado = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "KilometrajePagado")
          listaCartaPorteMercanciasTransporteFerroviarioDerechosDePaso.Add(complementoCartaPorteMercanciasAutotransporteDPaso)
        Next
        complementoCartaPorteMercanciasTransporteFerroviario.DerechosDePaso = listaCartaPorteMercanciasTransporteFerroviarioDerechosDePaso.ToArray()
      End If
      'Carro
      complementoCartaPorteCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_TransporteFerroviario", "Carro")
      ' Rail cars are numbered from 1. Each car can carry its own containers, counted by
      ' Contenedor_nnn.
      If complementoCartaPorteCantidad > 0 Then
        Dim listaCartaPorteMercanciasTransporteFerroviarioCarro As New List(Of CartaPorte31.CartaPorteMercanciasTransporteFerroviarioCarro)
        For i = 1 To complementoCartaPorteCantidad
          pfRet = pfCartaPorte_TransporteFerroviario_Carro(sArchivoIni, i, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
          If pfRet Then
            sError = "Error al cargar Transporte Ferroviario Carro de la Carta de Porte"
            Return True
          End If
          Dim complementoCartaPorteMercanciasTransporteFerroviarioCarro1 As New CartaPorte31.CartaPorteMercanciasTransporteFerroviarioCarro()
          complementoCartaPorteMercanciasTransporteFerroviarioCarro1.TipoCarro = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TipoCarro")
          complementoCartaPorteMercanciasTransporteFerroviarioCarro1.MatriculaCarro = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "MatriculaCarro")
          complementoCartaPorteMercanciasTransporteFerroviarioCarro1.GuiaCarro = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "GuiaCarro")
          complementoCartaPorteMercanciasTransporteFerroviarioCarro1.ToneladasNetasCarro = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "ToneladasNetasCarro")

          'Carro Contenedor
          Dim ComplementoCartaPorteCantidad1 As Integer = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_TransporteFerroviario", "Contenedor_" & Format(i, "000"))
          ' A car's containers are read only when its own count is above zero.
          If ComplementoCartaPorteCantidad1 > 0 Then
            Dim listaCartaPorteMercanciasTransporteFerroviarioCarroContenedor As New List(Of CartaPorte31.CartaPorteMercanciasTransporteFerroviarioCarroContenedor)
            For j = 1 To ComplementoCartaPorteCantidad1
              ' Car and container numbers are both passed to the loader.
              pfRet = pfCartaPorte_TransporteFerroviario_Carro_Contenedor(sArchivoIni, i, j, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
              If pfRet Then
                sError = "Error al cargar Transporte Ferroviario Contenedor de la Carta de Porte"
                Return True
              End If
              Dim complementoCartaPorteMercanciasTransporteFerroviarioCarroContenedor1 As New CartaPorte31.CartaPorteMercanciasTransporteFerroviarioCarroContenedor()
              complementoCartaPorteMercanciasTransporteFerroviarioCarroContenedor1.TipoContenedor = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TipoContenedor")
              complementoCartaPorteMercanciasTransporteFerroviarioCarroContenedor1.PesoContenedorVacio = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PesoContenedorVacio")
              complementoCartaPorteMercanciasTransporteFerroviarioCarroContenedor1.PesoNetoMercancia = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "PesoNetoMercancia")
              listaCartaPorteMercanciasTransporteFerroviarioCarroContenedor.Add(complementoCartaPorteMercanciasTransporteFerroviarioCarroContenedor1)
            Next
            ' Contenedor is attached to the current car only.
            complementoCartaPorteMercanciasTransporteFerroviarioCarro1.Contenedor = listaCartaPorteMercanciasTransporteFerroviarioCarroContenedor.ToArray()
          End If
          listaCartaPorteMercanciasTransporteFerroviarioCarro.Add(complementoCartaPorteMercanciasTransporteFerroviarioCarro1)
        Next
        complementoCartaPorteMercanciasTransporteFerroviario.Carro = listaCartaPorteMercanciasTransporteFerroviarioCarro.ToArray()
      End If
      ' TransporteFerroviario is attached only inside its switch.
      complementoCartaPorteMercancias.TransporteFerroviario = complementoCartaPorteMercanciasTransporteFerroviario
    End If

    ' Mercancias is always assigned, as in version 3.0.
    complementoCartaPorte.Mercancias = complementoCartaPorteMercancias

    '   Cargamos los datos de Figuras Transporte
    complementoCartaPorteCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_FiguraTransporte", "FiguraTransporte")
    ' A figure count of 0 leaves FiguraTransporte unset.
    If complementoCartaPorteCantidad > 0 Then
      Dim listaCartaPorteFigurasTransporte As New List(Of CartaPorte31.CartaPorteTiposFigura)
      For indexFT = 1 To complementoCartaPorteCantidad
        ' The figure object exists before its loader runs, so a failed loader still leaves an
        ' entry.
        Dim complementoCartaPorteFiguraTransporte As New CartaPorte31.CartaPorteTiposFigura
        ' The figure loader refills the dictionary with figure indexFT's values.
        pfRet = pfCartaPorte_FiguraTransporte(sArchivoIni, indexFT, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
        ' As in version 3.0, the figure is added even when this loader returns True, with its
        ' fields left unset.
        If Not pfRet Then
          complementoCartaPorteFiguraTransporte.TipoFigura = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "TipoFigura")
          complementoCartaPorteFiguraTransporte.RFCFigura = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "RFCFigura")
          complementoCartaPorteFiguraTransporte.NumLicencia = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumLicencia")
          complementoCartaPorteFiguraTransporte.NombreFigura = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NombreFigura")
          complementoCartaPorteFiguraTransporte.NumRegIdTribFigura = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumRegIdTribFigura")
          complementoCartaPorteFiguraTransporte.ResidenciaFiscalFigura = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "ResidenciaFiscalFigura", complementoCartaPorteFiguraTransporte.ResidenciaFiscalFiguraSpecified)
        End If


        ' Parts are counted per figure with the three-digit figure number.
        Dim ComplementoCartaPorteCantidad1 As Integer = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_FiguraTransporte", "PartesTransporte_" & Format(indexFT, "000"))
        If ComplementoCartaPorteCantidad1 > 0 Then
          Dim listaCartaPorteFiguraTransPT As New List(Of CartaPorte31.CartaPorteTiposFiguraPartesTransporte)
          For j = 1 To ComplementoCartaPorteCantidad1
            ' Part loader failures do not end the function. The part is skipped.
            pfRet = pfCartaPorte_FiguraTransporte_ParteTransporte(sArchivoIni, indexFT, j, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
            ' Failed parts are skipped, and the array is still assigned even when empty.
            If Not pfRet Then
              Dim complementoCartaPorteFiguraTransportePartesTransporte As New CartaPorte31.CartaPorteTiposFiguraPartesTransporte
              complementoCartaPorteFiguraTransportePartesTransporte.ParteTransporte = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "ParteTransporte")
              listaCartaPorteFiguraTransPT.Add(complementoCartaPorteFiguraTransportePartesTransporte)
            End If
          Next
          ' The array holds only the parts that loaded.
          complementoCartaPorteFiguraTransporte.PartesTransporte = listaCartaPorteFiguraTransPT.ToArray()
        End If

        ' The address count uses the same figure number as the parts count.
        ComplementoCartaPorteCantidad1 = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_FiguraTransporte", "Domicilio_" & Format(indexFT, "000"))
        ' The Domicilio_nnn count only decides whether an address is read. Each figure gets one
        ' address, loaded with the figure's index.
        If ComplementoCartaPorteCantidad1 > 0 Then
          ' A failing figure address loader ends the whole function.
          pfRet = pfCartaPorte_FiguraTransporte_Domicilio(sArchivoIni, indexFT, complementoCartaPorteUbicaciones, complementoCartaPorteCategorias, complementoCartaPorteDatos, False)
          If pfRet Then
            sError = "Error al cargar Figuras Transporte Domicilio de la Carta de Porte"
            Return True
          End If
          Dim complementoCartaPorteFiguraTransporteDomicilio As New CartaPorte31.CartaPorteTiposFiguraDomicilio
          complementoCartaPorteFiguraTransporteDomicilio.Calle = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Calle")
          complementoCartaPorteFiguraTransporteDomicilio.NumeroExterior = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumeroExterior")
          complementoCartaPorteFiguraTransporteDomicilio.NumeroInterior = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "NumeroInterior")
          complementoCartaPorteFiguraTransporteDomicilio.Colonia = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Colonia")
          complementoCartaPorteFiguraTransporteDomicilio.Localidad = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Localidad")
          complementoCartaPorteFiguraTransporteDomicilio.Referencia = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Referencia")
          complementoCartaPorteFiguraTransporteDomicilio.Municipio = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Municipio")
          complementoCartaPorteFiguraTransporteDomicilio.Estado = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Estado")
          complementoCartaPorteFiguraTransporteDomicilio.Pais = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "Pais")
          complementoCartaPorteFiguraTransporteDomicilio.CodigoPostal = CVTextoCfdiDiccionario(complementoCartaPorteDatos, "CodigoPostal")
          ' The address is attached to the current figure only.
          complementoCartaPorteFiguraTransporte.Domicilio = complementoCartaPorteFiguraTransporteDomicilio
        End If

        ' Each counted figure is added, so the array length equals the figure count.
        listaCartaPorteFigurasTransporte.Add(complementoCartaPorteFiguraTransporte)
      Next
      ' FiguraTransporte is assigned after the loop finishes.
      complementoCartaPorte.FiguraTransporte = listaCartaPorteFigurasTransporte.ToArray()
    End If

    ' The CartaPorte31 value chooses the section kind passed to CFDI_CreaComplemento.
    xmlComplemento = DALTANEX.SELBEVIOv40.CFDI_CreaComplemento(DALTANEX.SELBEVIOv40.CFDI_Complementos.CartaPorte31, complementoCartaPorte, schemaActual)
    ' This is the only place the Carta Porte 3.1 element is appended. Every earlier Return True
    ' skips it.
    complementoXML.Add(xmlComplemento)
    ' schemaActual is merged into the schema list only on success.
    schemaCFDI = CVTextoSchema(schemaCFDI, schemaActual)

    ' False is the success result.
    Return False

  End Function

  ''' <summary>
  ''' VB string comparison treats Nothing as equal to "". So Nothing, "" and "-" all give Nothing,
  ''' and the settings file can use "-" to mean no value. Anything else is returned unchanged, with
  ''' no trimming, so a single space passes through.
  ''' </summary>
  Private Function CVTextoCfdi(sTexto As String) As String
    '   Si es un texto Nulo o blanco o con solo un guión, regresamos NOTHING
    Dim sNuevo As String

    ' And evaluates both sides. Because Nothing compares equal to "", a Nothing input fails the
    ' first test and takes the Nothing branch.
    If sTexto <> "" And sTexto <> "-" Then
      ' Text passes through unchanged, so surrounding spaces or other formatting reach the CFDI
      ' object as read.
      sNuevo = sTexto
    Else
      ' Returning Nothing rather than blank text is what lets callers treat the value as absent,
      ' through IsNot Nothing and IsNullOrEmpty tests.
      sNuevo = Nothing
    End If
    ' The result is Nothing or the input itself. The function never builds new text.
    Return sNuevo
  End Function

  ''' <summary>
  ''' "", "-", "0" and "0.00" give 0 without parsing. Other text goes through Decimal.TryParse with
  ''' the current culture, and text that fails to parse also gives 0, because TryParse sets the
  ''' result to 0. For example, "12.5" gives 12.5 where "." is the decimal separator.
  ''' </summary>
  Private Function CVTextoCfdiDecimal(sTexto As String) As Decimal

    '   Si es un texto Nulo o blanco, con solo un guión o en cero, regresamos 0
    Dim dNuevo As Decimal

    ' The zero tests are exact text matches. "0.0" or "0,00" skip them, but parsing still turns
    ' them into 0.
    If sTexto <> "" And sTexto <> "-" And sTexto <> "0" And sTexto <> "0.00" Then
      ' dTmp receives the parsed result through TryParse's output argument.
      Dim dTmp As New Decimal
      ' The Boolean result of TryParse is not checked. The value in dTmp is used either way.
      Decimal.TryParse(sTexto, dTmp)
      dNuevo = dTmp
    Else
      ' Blank, "-", "0" and "0.00" all return 0 without parsing.
      dNuevo = 0
    End If
    Return dNuevo
  End Function

  ''' <summary>
  ''' True exactly when CVTextoCfdi would return the text itself, and False for Nothing, "" and "-".
  ''' This keeps a value and its Specified flag consistent when both come from the same text.
  ''' </summary>
  Private Function CVTextoCfdiEspecificado(sTexto As String) As Boolean

    '   Si es un texto Nulo o blanco o con solo un guión, regresamos False
    Dim bNuevo As Boolean

    ' AndAlso checks for Nothing first. The remaining tests then match the blank and "-" rules of
    ' CVTextoCfdi.
    If sTexto IsNot Nothing AndAlso sTexto <> "" And sTexto <> "-" Then
      bNuevo = True
    Else
      ' False means the optional attribute should be left out.
      bNuevo = False
    End If
    Return bNuevo
  End Function

  ''' <summary>
  ''' Appends schemaActual to the space-separated list unless IndexOf finds it past position 0.
  ''' Example: "A B" plus "C" gives "A B C", and "A B C" plus "C" stays "A B C". A match at position
  ''' 0 counts as absent, and a match inside a longer entry counts as present.
  ''' </summary>
  Private Function CVTextoSchema(schemaCFDI As String, schemaActual As String) As String

    ' IndexOf here is an ordinal, case-sensitive substring test.
    If schemaCFDI.IndexOf(schemaActual) > 0 Then
      ' The list is returned unchanged when schemaActual is already found past position 0.
      Return schemaCFDI
    End If
    ' New entries go at the end with one space before them, so entries stay in the order they were
    ' first added.
    Return String.Format("{0} {1}", schemaCFDI, schemaActual)

  End Function

  ''' <summary>
  ''' Returns the value for sCampo, or Nothing when the key is missing or holds "" or "-". Callers
  ''' pass a ...Specified property as tieneDatos. VB copies a property passed ByRef back after the
  ''' call, so the call itself sets the flag that decides whether the optional attribute is written.
  ''' </summary>
  Private Function CVTextoCfdiDiccionario(dDiccionario As Dictionary(Of String, String),
                                       sCampo As String, Optional ByRef tieneDatos As Boolean = False) As String

    '   Si es un texto Nulo o blanco o con solo un guión, regresamos NOTHING
    tieneDatos = False
    ' A missing key returns Nothing and leaves tieneDatos False, the value it was reset to above.
    If dDiccionario.ContainsKey(sCampo) Then
      ' The value is read only after ContainsKey confirmed the key, so the indexer does not throw
      ' for a missing key.
      Dim sValor As String = dDiccionario(sCampo), sNuevo As String
      ' Because Nothing compares equal to "", a key stored with a Nothing value is handled as
      ' blank.
      If sValor <> "" And sValor <> "-" Then
        tieneDatos = True
        sNuevo = sValor
      Else
        ' Blank or "-" gives Nothing and leaves tieneDatos False.
        sNuevo = Nothing
      End If
      Return sNuevo
    End If
    ' Reached only when the key is absent.
    Return Nothing

  End Function

End Module
