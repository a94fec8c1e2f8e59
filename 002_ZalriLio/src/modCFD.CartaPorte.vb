Imports System.Collections.Generic

''' <summary>
''' The Carta Porte loaders: each reads one node of the complement from the job ini into dic (every field of
''' the node, for the XML builders of CFDI_Complementos) and, with boPDF, the fields that hold a value into
''' sTitulos/sValores (for the PDF). A node's fields stand in section Compl_CartaPorte_<Group> under the
''' field's name, followed by _iii for the node's 1-based index and _jjj for a child's (e.g. Compl_CartaPorte_Mercancias,
''' Pedimento_002_001). Carta Porte 2.0 and 3.x share these keys, so iVersion (2 or 3) changes none; a field
''' the ini leaves blank is not printed. They return True when the node holds no value.
''' </summary>
Partial Module modCFD

    ''' <summary>The count kept in the ini under sClave (blank is 0).</summary>
    Public Function CVGrupoCantidad(ByVal sIni As String, ByVal sSeccion As String, ByVal sClave As String) As Integer
        ' pfCFD_Comprobante and pfCFD_Conceptos size their loops with this count; for example,
        ' Conceptos = 3 makes them read entries 0, 1 and 2.
        Return CInt(CVDoble(pfwIni_Leer(sIni, sSeccion, sClave, "")))
    End Function

    ''' <summary>
    ''' Each loader below calls this shared reader. sSeccion is appended to "Compl_CartaPorte" to
    ''' name the section, sIndice is appended to every field name to form its key, and sCampos lists
    ''' the field names separated by single spaces.
    ''' </summary>
    Private Function pfCartaPorte_Cargar(ByVal sIni As String, ByVal sSeccion As String, ByVal sIndice As String, ByVal sCampos As String,
                                         ByRef sTitulos() As String, ByRef sValores() As String,
                                         ByRef dic As Dictionary(Of String, String), ByVal boPDF As Boolean) As Boolean
        ' Collects the printable title/value pairs, in the order the fields are listed in sCampos.
        Dim lTitulos As New List(Of String), lValores As New List(Of String)
        ' The caller gets a fresh dictionary on each call, so no key survives from an earlier
        ' node. Its keys are the bare field names without the index, and a blank field is stored
        ' as "".
        dic = New Dictionary(Of String, String)
        For Each sCampo As String In sCampos.Split(" "c)
            ' For example, section "_Mercancias" with index "_002" and field PesoEnKg reads key
            ' PesoEnKg_002 in section Compl_CartaPorte_Mercancias.
            Dim sValor As String = pfwIni_Leer(sIni, "Compl_CartaPorte" & sSeccion, sCampo & sIndice, "")
            dic(sCampo) = sValor
            ' A "-" counts as no value, like a blank: it is neither printed nor counted toward the
            ' return value, although dic still holds it as "-".
            If sValor <> "" And sValor <> "-" Then
                lTitulos.Add(sCampo)
                lValores.Add(sValor)
            End If
        Next
        ' Without boPDF, the ByRef arrays are left exactly as the caller passed them.
        If boPDF Then
            sTitulos = lTitulos.ToArray()
            sValores = lValores.ToArray()
        End If
        ' Returns True when every listed field is blank or "-"; a node with at least one real
        ' value returns False.
        Return lValores.Count = 0
    End Function

    Public Function pfCartaPorte_DatosGenerales(ByVal sIni As String, ByRef sTitulos() As String, ByRef sValores() As String, ByRef dic As Dictionary(Of String, String), ByVal boPDF As Boolean, Optional ByVal iVersion As Integer = 3) As Boolean
        ' There is one DatosGenerales node, so it has no index. Its Version key is the one
        ' pfCFD_Factura reads to choose between the 3.0 and 3.1 builders.
        Return pfCartaPorte_Cargar(sIni, "_DatosGenerales", "", "Version TranspInternac EntradaSalidaMerc PaisOrigenDestino ViaEntradaSalida TotalDistRec IdCCP RegimenAduanero RegistroISTMO UbicacionPoloOrigen UbicacionPoloDestino", sTitulos, sValores, dic, boPDF)
    End Function
    Public Function pfCartaPorte_Ubicaciones(ByVal sIni As String, ByVal i As Integer, ByRef sTitulos() As String, ByRef sValores() As String, ByRef dic As Dictionary(Of String, String), ByVal boPDF As Boolean, Optional ByVal iVersion As Integer = 3) As Boolean
        ' Index i is padded to three digits: 1 gives "_001" and 12 gives "_012"; larger numbers
        ' keep all their digits, so 1000 gives "_1000".
        Return pfCartaPorte_Cargar(sIni, "_Ubicaciones", "_" & Format(i, "000"), "TipoUbicacion IDUbicacion RFCRemitenteDestinatario NombreRemitenteDestinatario NumRegIdTrib ResidenciaFiscal NumEstacion NombreEstacion NavegacionTrafico FechaHoraSalidaLlegada TipoEstacion DistanciaRecorrida", sTitulos, sValores, dic, boPDF)
    End Function
    Public Function pfCartaPorte_Ubicaciones_Domicilio(ByVal sIni As String, ByVal i As Integer, ByRef sTitulos() As String, ByRef sValores() As String, ByRef dic As Dictionary(Of String, String), ByVal boPDF As Boolean, Optional ByVal iVersion As Integer = 3) As Boolean
        ' Reads the same section and index as pfCartaPorte_Ubicaciones but different field names,
        ' so a location's address keys, such as Calle_001, sit beside its other keys, such as
        ' TipoUbicacion_001.
        Return pfCartaPorte_Cargar(sIni, "_Ubicaciones", "_" & Format(i, "000"), "Calle NumeroExterior NumeroInterior Colonia Localidad Referencia Municipio Estado Pais CodigoPostal", sTitulos, sValores, dic, boPDF)
    End Function
    Public Function pfCartaPorte_MarcanciasTotales(ByVal sIni As String, ByRef sTitulos() As String, ByRef sValores() As String, ByRef dic As Dictionary(Of String, String), ByVal boPDF As Boolean, Optional ByVal iVersion As Integer = 3) As Boolean
        ' The totals have no index, so they share section Compl_CartaPorte_Mercancias with the
        ' indexed keys of each item without clashing.
        Return pfCartaPorte_Cargar(sIni, "_Mercancias", "", "PesoBrutoTotal UnidadPeso PesoNetoTotal NumTotalMercancias CargoPorTasacion LogisticaInversaRecoleccionDevolucion", sTitulos, sValores, dic, boPDF)
    End Function
    Public Function pfCartaPorte_Mercancias(ByVal sIni As String, ByVal i As Integer, ByRef sTitulos() As String, ByRef sValores() As String, ByRef dic As Dictionary(Of String, String), ByVal boPDF As Boolean, Optional ByVal iVersion As Integer = 3) As Boolean
        ' Both this node and CantTrans have a field named Cantidad; the item's own key is
        ' Cantidad_001 while CantTrans uses Cantidad_001_001, so the second index keeps them
        ' apart.
        Return pfCartaPorte_Cargar(sIni, "_Mercancias", "_" & Format(i, "000"), "BienesTransp ClaveSTCC Descripcion Cantidad ClaveUnidad Unidad Dimensiones MaterialPeligroso CveMaterialPeligroso Embalaje DescripEmbalaje PesoEnKg ValorMercancia Moneda FraccionArancelaria UUIDComercioExt SectorCOFEPRIS NombreIngredienteActivo NomQuimico DenominacionGenericaProd DenominacionDistintivaProd Fabricante FechaCaducidad LoteMedicamento FormaFarmaceutica CondicionesEspTransp RegistroSanitarioFolioAutorizacion PermisoImportacion FolioImpoVUCEM NumCAS RazonSocialEmpImp NumRegSanPlagCOFEPRIS DatosFabricante DatosFormulador DatosMaquilador UsoAutorizado TipoMateria DescripcionMateria", sTitulos, sValores, dic, boPDF)
    End Function
    Public Function pfCartaPorte_Mercancias_Pedimentos(ByVal sIni As String, ByVal i As Integer, ByVal j As Integer, ByRef sTitulos() As String, ByRef sValores() As String, ByRef dic As Dictionary(Of String, String), ByVal boPDF As Boolean, Optional ByVal iVersion As Integer = 3) As Boolean
        ' i is the goods item and j is the pedimento within it; for example, i = 2 and j = 1 read
        ' Pedimento_002_001.
        Return pfCartaPorte_Cargar(sIni, "_Mercancias", "_" & Format(i, "000") & "_" & Format(j, "000"), "Pedimento TipoDocumento IdentDocAduanero RFCImpo", sTitulos, sValores, dic, boPDF)
    End Function
    Public Function pfCartaPorte_Mercancias_GuiasIdentificacion(ByVal sIni As String, ByVal i As Integer, ByVal j As Integer, ByRef sTitulos() As String, ByRef sValores() As String, ByRef dic As Dictionary(Of String, String), ByVal boPDF As Boolean, Optional ByVal iVersion As Integer = 3) As Boolean
        ' Same two-level keys as the pedimentos, with item i and guide j, for example
        ' NumeroGuiaIdentificacion_001_002.
        Return pfCartaPorte_Cargar(sIni, "_Mercancias", "_" & Format(i, "000") & "_" & Format(j, "000"), "NumeroGuiaIdentificacion DescripGuiaIdentificacion PesoGuiaIdentificacion", sTitulos, sValores, dic, boPDF)
    End Function
    Public Function pfCartaPorte_Mercancias_CantTrans(ByVal sIni As String, ByVal i As Integer, ByVal j As Integer, ByRef sTitulos() As String, ByRef sValores() As String, ByRef dic As Dictionary(Of String, String), ByVal boPDF As Boolean, Optional ByVal iVersion As Integer = 3) As Boolean
        ' Each transported quantity j of item i names origin and destination locations through
        ' IDOrigen and IDDestino.
        Return pfCartaPorte_Cargar(sIni, "_Mercancias", "_" & Format(i, "000") & "_" & Format(j, "000"), "Cantidad IDOrigen IDDestino CvesTransporte", sTitulos, sValores, dic, boPDF)
    End Function
    Public Function pfCartaPorte_Mercancias_DetalleMercancia(ByVal sIni As String, ByVal i As Integer, ByVal j As Integer, ByRef sTitulos() As String, ByRef sValores() As String, ByRef dic As Dictionary(Of String, String), ByVal boPDF As Boolean, Optional ByVal iVersion As Integer = 3) As Boolean
        ' Read with a j index like the other Mercancias children; the dic keys stay the bare
        ' names, such as PesoBruto.
        Return pfCartaPorte_Cargar(sIni, "_Mercancias", "_" & Format(i, "000") & "_" & Format(j, "000"), "UnidadPesoMerc PesoBruto PesoNeto PesoTara NumPiezas", sTitulos, sValores, dic, boPDF)
    End Function
    Public Function pfCartaPorte_AutotransporteFederal(ByVal sIni As String, ByRef sTitulos() As String, ByRef sValores() As String, ByRef dic As Dictionary(Of String, String), ByVal boPDF As Boolean, Optional ByVal iVersion As Integer = 3) As Boolean
        ' This node, IdentificacionVehicular and Seguros all read section
        ' Compl_CartaPorte_AutotransporteFederal without an index; their field names differ, so
        ' the three do not overwrite one another.
        Return pfCartaPorte_Cargar(sIni, "_AutotransporteFederal", "", "PermSCT NumPermisoSCT", sTitulos, sValores, dic, boPDF)
    End Function
    Public Function pfCartaPorte_AutotransporteFederal_IdentificacionVehicular(ByVal sIni As String, ByRef sTitulos() As String, ByRef sValores() As String, ByRef dic As Dictionary(Of String, String), ByVal boPDF As Boolean, Optional ByVal iVersion As Integer = 3) As Boolean
        ' The vehicle keys have no index, so a job holds exactly one vehicle identification.
        Return pfCartaPorte_Cargar(sIni, "_AutotransporteFederal", "", "ConfigVehicular PlacaVM AnioModeloVM PesoBrutoVehicular", sTitulos, sValores, dic, boPDF)
    End Function
    Public Function pfCartaPorte_AutotransporteFederal_Seguros(ByVal sIni As String, ByRef sTitulos() As String, ByRef sValores() As String, ByRef dic As Dictionary(Of String, String), ByVal boPDF As Boolean, Optional ByVal iVersion As Integer = 3) As Boolean
        ' Read from the same unindexed section as the permit fields, under the insurer and policy
        ' names.
        Return pfCartaPorte_Cargar(sIni, "_AutotransporteFederal", "", "AseguraRespCivil PolizaRespCivil AseguraMedAmbiente PolizaMedAmbiente AseguraCarga PolizaCarga PrimaSeguro", sTitulos, sValores, dic, boPDF)
    End Function
    Public Function pfCartaPorte_AutotransporteFederal_Remolque(ByVal sIni As String, ByVal i As Integer, ByRef sTitulos() As String, ByRef sValores() As String, ByRef dic As Dictionary(Of String, String), ByVal boPDF As Boolean, Optional ByVal iVersion As Integer = 3) As Boolean
        ' Trailer i reads keys SubTipoRem_iii and Placa_iii; the maritime trailer uses other names
        ' in another section.
        Return pfCartaPorte_Cargar(sIni, "_AutotransporteFederal", "_" & Format(i, "000"), "SubTipoRem Placa", sTitulos, sValores, dic, boPDF)
    End Function
    Public Function pfCartaPorte_TransporteMaritimo(ByVal sIni As String, ByRef sTitulos() As String, ByRef sValores() As String, ByRef dic As Dictionary(Of String, String), ByVal boPDF As Boolean, Optional ByVal iVersion As Integer = 3) As Boolean
        ' Maritime transport has one unindexed node, and every field above is read from section
        ' Compl_CartaPorte_TransporteMaritimo.
        Return pfCartaPorte_Cargar(sIni, "_TransporteMaritimo", "", "PermSCT NumPermisoSCT NombreAseg NumPolizaSeguro TipoEmbarcacion Matricula NumeroOMI AnioEmbarcacion NombreEmbarc NacionalidadEmbarc UnidadesDeArqBruto TipoCarga Eslora Manga Calado LineaNaviera NombreAgenteNaviero NumAutorizacionNaviero NumViaje NumConocEmbarc PermisoTempNavegacion", sTitulos, sValores, dic, boPDF)
    End Function
    Public Function pfCartaPorte_TransporteMaritimo_Contenedor(ByVal sIni As String, ByVal i As Integer, ByRef sTitulos() As String, ByRef sValores() As String, ByRef dic As Dictionary(Of String, String), ByVal boPDF As Boolean, Optional ByVal iVersion As Integer = 3) As Boolean
        ' Container i of the vessel; the rail containers also use a TipoContenedor field, but in
        ' section _TransporteFerroviario.
        Return pfCartaPorte_Cargar(sIni, "_TransporteMaritimo", "_" & Format(i, "000"), "MatriculaContenedor TipoContenedor NumPrecinto IdCCPRelacionado PlacaVMCCP", sTitulos, sValores, dic, boPDF)
    End Function
    Public Function pfCartaPorte_TransporteMaritimo_Remolque(ByVal sIni As String, ByVal i As Integer, ByRef sTitulos() As String, ByRef sValores() As String, ByRef dic As Dictionary(Of String, String), ByVal boPDF As Boolean, Optional ByVal iVersion As Integer = 3) As Boolean
        ' Uses SubTipoRemCCP and PlacaCCP, so these keys cannot be confused with the autotransport
        ' trailer's SubTipoRem and Placa.
        Return pfCartaPorte_Cargar(sIni, "_TransporteMaritimo", "_" & Format(i, "000"), "SubTipoRemCCP PlacaCCP", sTitulos, sValores, dic, boPDF)
    End Function
    Public Function pfCartaPorte_TransporteAereo(ByVal sIni As String, ByRef sTitulos() As String, ByRef sValores() As String, ByRef dic As Dictionary(Of String, String), ByVal boPDF As Boolean, Optional ByVal iVersion As Integer = 3) As Boolean
        ' Air transport has one unindexed node, so only a single aircraft and guide can be
        ' described.
        Return pfCartaPorte_Cargar(sIni, "_TransporteAereo", "", "PermSCT NumPermisoSCT MatriculaAeronave NombreAseg NumPolizaSeguro NumeroGuia LugarContrato CodigoTransportista RFCEmbarcador NumRegIdTribEmbarc ResidenciaFiscalEmbarc NombreEmbarcador", sTitulos, sValores, dic, boPDF)
    End Function
    Public Function pfCartaPorte_TransporteFerroviario(ByVal sIni As String, ByRef sTitulos() As String, ByRef sValores() As String, ByRef dic As Dictionary(Of String, String), ByVal boPDF As Boolean, Optional ByVal iVersion As Integer = 3) As Boolean
        ' The rail node's own fields have no index and share their section with the indexed rights
        ' of way and cars.
        Return pfCartaPorte_Cargar(sIni, "_TransporteFerroviario", "", "TipoDeServicio TipoDeTrafico NombreAseg NumPolizaSeguro", sTitulos, sValores, dic, boPDF)
    End Function
    Public Function pfCartaPorte_TransporteFerroviario_DerechosDePaso(ByVal sIni As String, ByVal i As Integer, ByRef sTitulos() As String, ByRef sValores() As String, ByRef dic As Dictionary(Of String, String), ByVal boPDF As Boolean, Optional ByVal iVersion As Integer = 3) As Boolean
        ' Right of way i reads TipoDerechoDePaso_iii and KilometrajePagado_iii.
        Return pfCartaPorte_Cargar(sIni, "_TransporteFerroviario", "_" & Format(i, "000"), "TipoDerechoDePaso KilometrajePagado", sTitulos, sValores, dic, boPDF)
    End Function
    Public Function pfCartaPorte_TransporteFerroviario_Carro(ByVal sIni As String, ByVal i As Integer, ByRef sTitulos() As String, ByRef sValores() As String, ByRef dic As Dictionary(Of String, String), ByVal boPDF As Boolean, Optional ByVal iVersion As Integer = 3) As Boolean
        ' Car i reads keys such as MatriculaCarro_001; its containers add a second index below it.
        Return pfCartaPorte_Cargar(sIni, "_TransporteFerroviario", "_" & Format(i, "000"), "TipoCarro MatriculaCarro GuiaCarro ToneladasNetasCarro", sTitulos, sValores, dic, boPDF)
    End Function
    Public Function pfCartaPorte_TransporteFerroviario_Carro_Contenedor(ByVal sIni As String, ByVal i As Integer, ByVal j As Integer, ByRef sTitulos() As String, ByRef sValores() As String, ByRef dic As Dictionary(Of String, String), ByVal boPDF As Boolean, Optional ByVal iVersion As Integer = 3) As Boolean
        ' i is the car and j is the container within it; for example, TipoContenedor_001_002 is
        ' the second container of the first car.
        Return pfCartaPorte_Cargar(sIni, "_TransporteFerroviario", "_" & Format(i, "000") & "_" & Format(j, "000"), "TipoContenedor PesoContenedorVacio PesoNetoMercancia", sTitulos, sValores, dic, boPDF)
    End Function
    Public Function pfCartaPorte_FiguraTransporte(ByVal sIni As String, ByVal i As Integer, ByRef sTitulos() As String, ByRef sValores() As String, ByRef dic As Dictionary(Of String, String), ByVal boPDF As Boolean, Optional ByVal iVersion As Integer = 3) As Boolean
        ' Transport figure i reads keys such as RFCFigura_001 in section
        ' Compl_CartaPorte_FiguraTransporte.
        Return pfCartaPorte_Cargar(sIni, "_FiguraTransporte", "_" & Format(i, "000"), "TipoFigura RFCFigura NumLicencia NombreFigura NumRegIdTribFigura ResidenciaFiscalFigura", sTitulos, sValores, dic, boPDF)
    End Function
    Public Function pfCartaPorte_FiguraTransporte_ParteTransporte(ByVal sIni As String, ByVal i As Integer, ByVal j As Integer, ByRef sTitulos() As String, ByRef sValores() As String, ByRef dic As Dictionary(Of String, String), ByVal boPDF As Boolean, Optional ByVal iVersion As Integer = 3) As Boolean
        ' Each part j of figure i is a single field, ParteTransporte_iii_jjj.
        Return pfCartaPorte_Cargar(sIni, "_FiguraTransporte", "_" & Format(i, "000") & "_" & Format(j, "000"), "ParteTransporte", sTitulos, sValores, dic, boPDF)
    End Function
    Public Function pfCartaPorte_FiguraTransporte_Domicilio(ByVal sIni As String, ByVal i As Integer, ByRef sTitulos() As String, ByRef sValores() As String, ByRef dic As Dictionary(Of String, String), ByVal boPDF As Boolean, Optional ByVal iVersion As Integer = 3) As Boolean
        ' Uses the same field names as Ubicaciones_Domicilio but in section _FiguraTransporte, so
        ' Calle_001 here is the first figure's street and not the first location's.
        Return pfCartaPorte_Cargar(sIni, "_FiguraTransporte", "_" & Format(i, "000"), "Calle NumeroExterior NumeroInterior Colonia Localidad Referencia Municipio Estado Pais CodigoPostal", sTitulos, sValores, dic, boPDF)
    End Function
    Public Function pfCartaPorte_RegimenAduanero(ByVal sIni As String, ByVal i As Integer, ByRef sTitulos() As String, ByRef sValores() As String, ByRef dic As Dictionary(Of String, String), ByVal boPDF As Boolean, Optional ByVal iVersion As Integer = 3) As Boolean
        ' Reads RegimenAduanero_iii in its own section, apart from the unindexed RegimenAduanero
        ' key in _DatosGenerales.
        Return pfCartaPorte_Cargar(sIni, "_RegimenAduanero", "_" & Format(i, "000"), "RegimenAduanero", sTitulos, sValores, dic, boPDF)
    End Function
End Module
