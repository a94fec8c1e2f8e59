Imports System.IO

''' <summary>
''' Start of a job: the host writes the job ini, starts the program with its path as the first
''' argument and reads the outcome back from the same ini.
''' </summary>
Module modCFD
    ''' <summary>Path of the job ini (first command-line argument).</summary>
    Public sArchivoIni As String = ""
    ''' <summary>The program's folder, ending in a separator.</summary>
    Public gsPathApp As String = ""
    ''' <summary>ACE/NomArchivo: the base name of the files the job writes.</summary>
    Public sNomArchivo As String = ""
    Public boMostrarProceso As Boolean = False
    ''' <summary>Progress already reached before the current routine, added to its own share.</summary>
    Public dTPorc As Double = 0
    Public AP_EjercicioMax As Integer = Year(Now)

    Private frmProceso As frmUTC_Proceso

    ''' <summary>
    ''' Reads ACE/Operacion and runs it. Returns True on failure; the error text goes to ACE/ERR.
    ''' </summary>
    Public Function pfCFD_Crea(ByVal cNetVer As Double, ByVal cWin64 As Boolean) As Boolean
        Dim sError As String = ""
        Dim boError As Boolean = False
        Dim sArgs() As String = Environment.GetCommandLineArgs()

        If sArgs.Length > 1 Then sArchivoIni = sArgs(1)
        gsPathApp = AppDomain.CurrentDomain.BaseDirectory
        If Not gsPathApp.EndsWith(Path.DirectorySeparatorChar) Then gsPathApp &= Path.DirectorySeparatorChar
        If sArchivoIni = "" OrElse Not File.Exists(sArchivoIni) Then
            MsgBox("No se encontró el archivo de datos: " & sArchivoIni, MsgBoxStyle.Critical, "CFDI v 4.0")
            Return True
        End If

        sNomArchivo = pfwIni_Leer(sArchivoIni, "ACE", "NomArchivo", "")
        boMostrarProceso = pfwIni_Leer(sArchivoIni, "ACE", "MostrarProceso", "No") = "Si"
        dTPorc = 0
        pfrACE_VerifEXE(cNetVer, cWin64)

        Dim sOperacion As String = pfwIni_Leer(sArchivoIni, "ACE", "Operacion", "")
        pfwIni_Guardar(sArchivoIni, "ACE", "ProcesoAct", sOperacion)
        pfwIni_Guardar(sArchivoIni, "ACE", "ERR", "")
        pfaProceso("CFDI v 4.0", "Operación: " & sOperacion, 0, True)

        Try
            Select Case sOperacion
                Case "MIBEVAN_Valida", "MIBEVAN_ValidaNE", "MIBEVAN_Clie", "MIBEVAN_Clientes", "MIBEVAN_Distribuidores", "MIBEVAN_Auth_Devices", "MIBEVAN_Auth_Companies"
                    boError = pfMIBEVAN2(sOperacion, sError)
                Case "MIBEVAN_Validar", "MIBEVAN_Enviar", "MIBEVAN_Solicitud"
                    boError = pfMIBEVAN(sOperacion, sError)
                Case "MIBEVAN_Solicita", "MIBEVAN_VerificaSolicitud"
                    Dim enProceso As Boolean
                    boError = pfACE_WSs(sOperacion, sError, enProceso)
                Case "Factura"
                    boError = pfCFD_Factura(sError)
                    If Not boError And pfwIni_Leer(sArchivoIni, "ACE", "PDF", "") = "Crea" Then boError = pfPDF_CreaFactura(sError)
                Case "PDF"
                    boError = pfPDF_CreaFactura(sError)
                Case "ConstanciaRetencion"
                    boError = pfPDF_ConstanciaRetencion(sError)
                Case "Solicitud"
                    boError = pfPDF_Solicitud(sError)
                Case "Cancelar", "Consulta"
                    boError = pfwsAdvans40(sOperacion, gsPathApp & sNomArchivo & ".xml", 0, 100, 100, "", sError)
                Case "CancelarCFDI33", "CancelarConsultarEstado", "CancelarConsultarAutorizacionesPendientes"
                    boError = pfwsAdvansCancelaCFDIv40(sOperacion, gsPathApp & sNomArchivo & ".xml", 0, 100, 100, "", sError)
                Case "AutorizarCancelacion", "CancelarConsultarDocumentosRelacionados"
                    boError = pfwsAdvans33CancelaCFDI(sOperacion, gsPathApp & sNomArchivo & ".xml", 0, 100, 100, "", sError)
                Case "CFDI_Estado"
                    boError = pfwsSAT_ConsultaCFDI(sOperacion, 0, 100, 100, sError)
                Case "CFDI-Descarga"
                    Using frmDescarga As New frmUT_DescargaCFDIs
                        frmDescarga.ShowDialog()
                    End Using
                Case Else
                    sError = "No se reconoce la operación: """ & sOperacion & """"
                    boError = True
            End Select
        Catch ex As Exception
            sError = sError & vbNewLine & ex.Message
            boError = True
        End Try

        If boError Then
            ' An ini value holds one line.
            pfwIni_Guardar(sArchivoIni, "ACE", "ERR", sError.Replace(vbCrLf, " ").Replace(vbLf, " "))
            pfwIni_Guardar(sArchivoIni, "ACE", "Proceso", "E")
        End If
        pfaProcesoCerrar()
        Return boError
    End Function

    ''' <summary>A number written in the ini; blank or not a number is 0.</summary>
    Public Function CVDoble(ByVal sValor As String) As Double
        Dim dValor As Double
        If Not Double.TryParse(sValor, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, dValor) Then dValor = 0
        Return dValor
    End Function

    ''' <summary>Reads (boGuardar False) or stores (True) a folder of the program under Opciones/sClave.</summary>
    Public Sub pfaUbic(ByVal sClave As String, ByRef sUbic As String, ByVal boGuardar As Boolean)
        If boGuardar Then
            pfwIni_Guardar(sArchivoIni, "Opciones", sClave, sUbic)
        Else
            sUbic = pfwIni_Leer(sArchivoIni, "Opciones", sClave, gsPathApp & sClave)
        End If
    End Sub

#Region "Ventana de avance"
    Private Function pfaProcesoForma() As frmUTC_Proceso
        If frmProceso Is Nothing OrElse frmProceso.IsDisposed Then
            frmProceso = New frmUTC_Proceso
            frmProceso.Show()
        End If
        Return frmProceso
    End Function

    Public Sub pfaProceso(ByVal dPorc As Double)
        If Not boMostrarProceso Then Return
        pfaProcesoForma().Progreso1.Value = CInt(Math.Max(0, Math.Min(100, dPorc)))
        Application.DoEvents()
    End Sub

    Public Sub pfaProceso(ByVal sTexto As String, ByVal dPorc As Double)
        If Not boMostrarProceso Then Return
        pfaProcesoForma().lbEstado.Text = sTexto
        pfaProceso(dPorc)
    End Sub

    ''' <summary>Shows sTexto as the window's title; with boTitulo False it goes to the status line.</summary>
    Public Sub pfaProceso(ByVal sTexto As String, ByVal boTitulo As Boolean)
        If Not boMostrarProceso Then Return
        If boTitulo Then pfaProcesoForma().Text = sTexto Else pfaProcesoForma().lbEstado.Text = sTexto
        Application.DoEvents()
    End Sub

    ''' <summary>As (sTexto, dPorc), with sTexto also as the window's title when boTitulo is set.</summary>
    Public Sub pfaProceso(ByVal sTexto As String, ByVal dPorc As Double, ByVal boTitulo As Boolean)
        If boTitulo Then pfaProceso(sTexto, True)
        pfaProceso(sTexto, dPorc)
    End Sub

    ''' <summary>As (sTexto, dPorc), adding the line to sArchivoLog when bLog is set.</summary>
    Public Sub pfaProceso(ByVal sTexto As String, ByVal dPorc As Double, ByVal boTitulo As Boolean, ByVal bLog As Boolean, ByVal sArchivoLog As String)
        If bLog AndAlso sArchivoLog <> "" Then File.AppendAllLines(sArchivoLog, {Format(Now, "yyyy-MM-dd HH:mm:ss") & " " & sTexto})
        pfaProceso(sTexto, dPorc, boTitulo)
    End Sub

    ''' <summary>sDetalle goes to the window's title and sProceso to the status line.</summary>
    Public Sub pfaProceso(ByVal sDetalle As String, ByVal sProceso As String, ByVal dPorc As Double, ByVal boTitulo As Boolean)
        If Not boMostrarProceso Then Return
        If boTitulo Then pfaProcesoForma().Text = sDetalle
        pfaProceso(sProceso, dPorc)
    End Sub

    Public Sub pfaProcesoCerrar()
        If frmProceso Is Nothing Then Return
        gsTexto = "Progreso||Descargar"
        frmProceso.Close()
        frmProceso = Nothing
    End Sub
#End Region
End Module
