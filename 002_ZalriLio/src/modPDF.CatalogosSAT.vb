Imports System.Data.OleDb
Imports System.IO
Imports IO = System.IO
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Partial Module modPDF
    ''' <summary>
    ''' Turns a payment-form code into "code - description" for the printout, e.g. "03" gives "03 -
    ''' Transferencia electrónica de fondos". Codes not listed, including gaps such as "07" or "09",
    ''' come back bare instead of raising an error.
    ''' </summary>
    Public Function pfcSAT_FormaPago(ByVal sFormaPago As String) As String
        '@ Descripción: Busca la referencia de SAT de la Forma de Pago del SAT
        ' Parámetros: 
        '   sFormaPago:    Clave de la forma de pago a buscar (Ej. 01)
        'Default: Regresa el mismo valor del parámetro
        '@ Fecha creación:   08/05/2012

        '_____________________________________________________________________
        Select Case sFormaPago
            ' Codes must match as exact two-digit text. "1" without the leading zero falls to Case
            ' Else.
            Case "01" : Return sFormaPago + " - Efectivo"
            Case "02" : Return sFormaPago + " - Cheque nominativo"
            Case "03" : Return sFormaPago + " - Transferencia electrónica de fondos"
            Case "04" : Return sFormaPago + " - Tarjeta de crédito"
            Case "05" : Return sFormaPago + " - Monedero electrónico"
            Case "06" : Return sFormaPago + " - Dinero electrónico"
            Case "08" : Return sFormaPago + " - Vales de despensa"
            Case "12" : Return sFormaPago + " - Dación en pago"
            Case "13" : Return sFormaPago + " - Pago por subrogación"
            Case "14" : Return sFormaPago + " - Pago por consignación"
            Case "15" : Return sFormaPago + " - Condonación"
            Case "17" : Return sFormaPago + " - Compensación"
            Case "23" : Return sFormaPago + " - Novación"
            Case "24" : Return sFormaPago + " - Confusión"
            Case "25" : Return sFormaPago + " - Remisión de deuda"
            Case "26" : Return sFormaPago + " - Prescripción o caducidad"
            Case "27" : Return sFormaPago + " - A satisfacción del acreedor"
            Case "28" : Return sFormaPago + " - Tarjeta de débito"
            Case "29" : Return sFormaPago + " - Tarjeta de servicios"
            Case "30" : Return sFormaPago + " - Aplicación de anticipo"
            Case "99" : Return sFormaPago + " - Por definir"
            Case Else
                Return sFormaPago
        End Select

    End Function

    ''' <summary>
    ''' Takes Object so a raw field value can be passed in. The unmatched branch converts it with
    ''' CStr, so the result is always typed as String.
    ''' </summary>
    Private Function pfcSAT_RegimenFiscal(ByVal sRegimen As Object) As String
        '@ Descripción: Busca la referencia de SAT de la Régimen Fiscal del SAT
        ' Parámetros: 
        '   sRegimen: (CA0036) Nombre o descripción de la Régimen Fiscal
        'Default: Regresa el mismo valor del parámetro
        '@ Fecha creación: 08/Octubre/2010
        'Última actualización: 15/Julio/2014

        '_____________________________________________________________________

        Select Case sRegimen
            ' Every branch prefixes the code it received, e.g. "626" gives "626 - Régimen
            ' Simplificado de Confianza".
            Case "601" : Return sRegimen & " - General de Ley Personas Morales"
            Case "603" : Return sRegimen & " - Personas Morales con Fines no Lucrativos"
            Case "605" : Return sRegimen & " - Sueldos y Salarios e Ingresos Asimilados a Salarios"
            Case "606" : Return sRegimen & " - Arrendamiento"
            Case "607" : Return sRegimen & " - Régimen de Enajenación o Adquisición de Bienes"
            Case "608" : Return sRegimen & " - Demás ingresos"
            Case "609" : Return sRegimen & " - Consolidación"
            Case "610" : Return sRegimen & " - Residentes en el Extranjero sin Establecimiento Permanente en México"
            Case "611" : Return sRegimen & " - Ingresos por Dividendos (socios y accionistas)"
            Case "612" : Return sRegimen & " - Personas Físicas con Actividades Empresariales y Profesionales"
            Case "614" : Return sRegimen & " - Ingresos por intereses"
            Case "615" : Return sRegimen & " - Régimen de los ingresos por obtención de premios"
            Case "616" : Return sRegimen & " - Sin obligaciones fiscales"
            Case "620" : Return sRegimen & " - Sociedades Cooperativas de Producción que optan por diferir sus ingresos"
            Case "621" : Return sRegimen & " - Incorporación Fiscal"
            Case "622" : Return sRegimen & " - Actividades Agrícolas, Ganaderas, Silvícolas y Pesqueras"
            Case "623" : Return sRegimen & " - Opcional para Grupos de Sociedades"
            Case "624" : Return sRegimen & " - Coordinados"
            Case "625" : Return sRegimen & " - Régimen de las Actividades Empresariales con ingresos a través de Plataformas Tecnológicas"
            Case "626" : Return sRegimen & " - Régimen Simplificado de Confianza"
            Case "628" : Return sRegimen & " - Hidrocarburos"
            Case "629" : Return sRegimen & " - De los Regímenes Fiscales Preferentes y de las Empresas Multinacionales"
            Case "630" : Return sRegimen & " - Enajenación de acciones en bolsa de valores"
            Case Else
                Return CStr(sRegimen)
        End Select

    End Function

    ''' <summary>
    ''' Same rule as the other lookups: an unknown export code is printed unchanged rather than
    ''' rejected.
    ''' </summary>
    Private Function pfcSAT_Exportación(ByVal sExportación As Object) As String
        '@ Descripción: Busca la referencia de SAT de la clave de Exportación del SAT
        ' Parámetros: 
        '   sExportación: Clave de exportación
        'Default: Regresa el mismo valor del parámetro
        '@ Fecha creación: 08/Octubre/2010
        'Última actualización: 15/Julio/2014

        '_____________________________________________________________________

        Select Case sExportación
            Case "01" : Return sExportación & " - No aplica"
            Case "02" : Return sExportación & " - Definitiva"
            Case "03" : Return sExportación & " - Temporal"
            Case Else
                Return CStr(sExportación)
        End Select

    End Function

    ''' <summary>
    ''' Codes "01" to "12" are single months and "13" to "18" are two-month pairs. The returned text
    ''' spells the code out literally instead of echoing the argument.
    ''' </summary>
    Private Function pfcSAT_InformacionGlobal_Meses(ByVal sMes As String) As String
        '@ Descripción: Busca la referencia de SAT de los Meses de la Información Global del SAT
        ' Parámetros: 
        '   sMes: Clave del mes o bimestre
        'Default: Regresa el mismo valor del parámetro
        '@ Fecha creación: 08/Octubre/2010
        'Última actualización: 15/Julio/2014

        '_____________________________________________________________________

        Select Case sMes
            Case "01" : Return "01 - Enero"
            Case "02" : Return "02 - Febrero"
            Case "03" : Return "03 - Marzo"
            Case "04" : Return "04 - Abril"
            Case "05" : Return "05 - Mayo"
            Case "06" : Return "06 - Junio"
            Case "07" : Return "07 - Julio"
            Case "08" : Return "08 - Agosto"
            Case "09" : Return "09 - Septiembre"
            Case "10" : Return "10 - Octubre"
            Case "11" : Return "11 - Noviembre"
            Case "12" : Return "12 - Diciembre"
            ' Each pair covers consecutive months, e.g. "14" gives "14 - Marzo-Abril".
            Case "13" : Return "13 - Enero-Febrero"
            Case "14" : Return "14 - Marzo-Abril"
            Case "15" : Return "15 - Mayo-Junio"
            Case "16" : Return "16 - Julio-Agosto"
            Case "17" : Return "17 - Septiembre-Octubre"
            Case "18" : Return "18 - Noviembre-Diciembre"
            Case Else
                Return CStr(sMes)
        End Select

    End Function

    ''' <summary>
    ''' Any code outside "01" to "05" is returned as received.
    ''' </summary>
    Private Function pfcSAT_InformacionGlobal_Periodicidad(ByVal sPeriodicidad As String) As String
        '@ Descripción: Busca la referencia de SAT de la Periodicidad de la Información Global del SAT
        ' Parámetros: 
        '   sPeriodicidad: Clave de la periodicidad
        'Default: Regresa el mismo valor del parámetro
        '@ Fecha creación: 08/Octubre/2010
        'Última actualización: 15/Julio/2014

        '_____________________________________________________________________

        Select Case sPeriodicidad
            Case "01" : Return "01 - Diario"
            Case "02" : Return "02 - Semanal"
            Case "03" : Return "03 - Quincenal"
            Case "04" : Return "04 - Mensual"
            Case "05" : Return "05 - Bimestral"
            Case Else
                Return CStr(sPeriodicidad)
        End Select

    End Function

    ''' <summary>
    ''' Maps the relation type of linked invoices, e.g. "04" gives "04 - Sustitución de los CFDI
    ''' previos". Unknown codes are returned unchanged.
    ''' </summary>
    Private Function pfcSAT_CfdiRelacionados(ByVal sRelacion As String) As String
        '@ Descripción: Busca la referencia de SAT del Tipo de Relación de los CFDI relacionados
        ' Parámetros: 
        '   sRelacion: Clave del tipo de relación
        'Default: Regresa el mismo valor del parámetro
        '@ Fecha creación: 08/Octubre/2010
        'Última actualización: 15/Julio/2014

        '_____________________________________________________________________

        Select Case sRelacion
            Case "01" : Return sRelacion + " - Nota de crédito de los documentos relacionados"
            Case "02" : Return sRelacion + " - Nota de débito de los documentos relacionados"
            Case "03" : Return sRelacion + " - Devolución de mercancía sobre facturas o traslados previos"
            Case "04" : Return sRelacion + " - Sustitución de los CFDI previos"
            Case "05" : Return sRelacion + " - Traslados de mercancías facturados previamente"
            Case "06" : Return sRelacion + " - Factura generada por los traslados previos"
            Case "07" : Return sRelacion + " - CFDI por aplicación de anticipo"
            Case "08" : Return sRelacion + " - Factura generada por pagos en parcialidades"
            Case "09" : Return sRelacion + " - Factura generada por pagos diferidos"
            Case Else
                Return CStr(sRelacion)
        End Select

    End Function

    ''' <summary>
    ''' Returns a PDF path in sDirectorio, creating the folder if needed. A free base name is
    ''' returned as is. If the name is taken, the existing file is first moved aside to
    ''' "&lt;name&gt;+.pdf". Only when that fails and boModificarNombre is True does a serial name
    ''' get built. With boModificarNombre False the returned path may still point at an existing
    ''' file.
    ''' </summary>
    Private Function pfPDF_NombreArchivo(ByVal sDirectorio As String, ByVal sArchivo As String, ByVal boModificarNombre As Boolean, ByRef iErrorGuardarPDF As Integer) As String
        '@ Descripción: Regresa el nombre del archivo PDF que se asignará (cuando no se proporciona nombre, se da un nombre seriado)

        ' Parámetros: 
        '   sDirectorio:    (EF0260) Ruta del directorio a utilizar
        '   sArchivo:       (EF0115) Nombre del archivo a buscar
        ' Variables:
        ' Valores default: 
        '@ Fecha creación: 18/Enero/2010 
        '@ Última modificación: 30/Julio/2018

        '_____________________________________________________________________

        If IO.Directory.Exists(sDirectorio) = False Then IO.Directory.CreateDirectory(sDirectorio) '@Fecha: 29/Julio/2013

        '2. Integra el PATH y nombre completo del archivo
        Dim sArchivoPFD As String = Path.Combine(sDirectorio, sArchivo & ".pdf")

        '3. Si no existe el archivo, lo retorna...
        If File.Exists(sArchivoPFD) = False Then Return sArchivoPFD

        'SÍ EXISTE, ENTONCES:
        '=============================================================================

        '@Fecha: 30/Noviembr(/2014
        'Ya que no detecta el caso del segundo PDF, indica que hay que cambiar el archivo que ya existe como PDF
        Try
            ' Moving the old file aside frees the base name, so the check below then returns it.
            ' If the "+" name is already taken, or the file cannot be moved, the old file stays
            ' and a serial name is needed.
            Rename(sArchivoPFD, Path.Combine(sDirectorio, sArchivo & "+.pdf"))
        Catch ex As Exception
            ' The key carries the running error count padded to three digits, e.g. 0 gives
            ' "ErrorGuardarPDF000". Because the counter is ByRef and goes up after each failure,
            ' later failures are written under new keys instead of overwriting earlier ones.
            pfwIni_Guardar(sArchivoIni, "ACE", String.Format("ErrorGuardarPDF{0}", CStr(Format(iErrorGuardarPDF, "000"))), $"PDF - Guardar PDF localmente ({sArchivoPFD}), {ex.Message}", True)
            iErrorGuardarPDF += 1
        End Try

        'Regresa el nombre sin modificar (MÁXIMO 3 VECES) [Fecha: 09/Octubre/2014]
        If (File.Exists(sArchivoPFD) = False) Or (boModificarNombre = False) Then Return sArchivoPFD

        '4. Se genera el siguiente nombre
        Dim iA As Integer = 0
        ' The body runs at least once, so the first candidate is always "_000". Example: with
        ' "Factura.pdf" and "Factura_000.pdf" both present, this returns "Factura_001.pdf".
        Do
            'Cambia el nombre y verifica si el archivo existe...
            sArchivoPFD = Path.Combine(sDirectorio, String.Format("{0}_{1}.pdf", sArchivo, iA.ToString("000")))
            ' The counter goes up after the name is built, so the returned name holds the value
            ' before the increment.
            iA += 1
        Loop While File.Exists(sArchivoPFD) = True And iA <= 1000

        Return sArchivoPFD

    End Function

End Module
