' Automates downloading CFDI XML files for one taxpayer from the SAT web portal, driving an
' embedded WebBrowser through login, the received or issued query page and each result row.
' Options and job data are read from and written back to the ini file sArchivoIni. A download
' click validates input, locks the form and starts Timer1 as a login watchdog; subAutenticar then
' navigates, and wbSAT_DocumentCompleted acts on whichever known page has loaded. The query
' routines fill the page's search fields, poll it with Application.DoEvents until results appear,
' and hand off to subProcessResult, which saves and analyses each XML. boCancelar, boEnProceso and
' sUrl are shared across these steps, and subCerrarSesion always ends a run and unlocks the form.
Option Explicit On

Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions

Public Class frmUT_DescargaCFDIs
    ''' <summary>
    ''' WithEvents is what lets the Handles clause on wbSAT_DocumentCompleted work, and it rewires
    ''' that handler when subAutenticar assigns a new browser.
    ''' </summary>
    Private WithEvents wbSAT As WebBrowser
    ''' <summary>
    ''' Last URL the browser settled on, stored at the end of wbSAT_DocumentCompleted; it stops a
    ''' query page from starting a second download when later postbacks on the same page complete.
    ''' </summary>
    Private sUrl As String
    Private fInicio As DateTime
    Private fFin As DateTime
    Private boDescargadoCFDIs As Boolean = False
    ''' <summary>
    ''' Reentrancy guard: set while code changes combo values or date text so that the change
    ''' handlers it fires return at once.
    ''' </summary>
    Private boEnProceso As Boolean
    ''' <summary>
    ''' Period code from the period list: 1 to 12 are calendar months of the exercise, and higher
    ''' values use the editable start and end dates.
    ''' </summary>
    Private iCB_Periodo As Integer
    Private iArchivosDescargados As Integer
    ''' <summary>
    ''' Checked by every polling loop; set by Cancel and by closing the form, and cleared only when
    ''' a new download starts.
    ''' </summary>
    Private boCancelar As Boolean = False
    ''' <summary>
    ''' True once the user asked to watch the browser; it stays on the form for the rest of the
    ''' session.
    ''' </summary>
    Private boWB_Activo As Boolean = False
    Private dtInicio As DateTime
    ''' <summary>
    ''' True while the browser is shown for the login page.
    ''' </summary>
    Private boWB_Captcha As Boolean = False
    ''' <summary>
    ''' Placeholder exercise, replaced in subCargarDatos from the ini file.
    ''' </summary>
    Private AP_Ejercicio As Integer = 2018
    Private AP_Ejercicio_PerInicio As DateTime = DateSerial(2018, 1, 1)
    Private AP_Ejercicio_PerFin As DateTime = DateSerial(2018, 12, 31)
    ''' <summary>
    ''' Job type from the ini file: "R" received, "E" issued, "NM" payroll.
    ''' </summary>
    Private sTipoDescarga As String = ""
    Private sArchivo_DBCFDI As String
    ''' <summary>
    ''' Timestamp taken at load and passed with every payroll record to pfrCFDI_NM_GuardarXML.
    ''' </summary>
    Private fVerif As DateTime
    Private sURL_inicio As String = "https://cfdiau.sat.gob.mx/nidp/wsfed/ep?id=SATUPCFDiCon&sid=0&option=credential&sid=0"
    Private sURL_portal As String = "https://portalcfdi.facturaelectronica.sat.gob.mx/"

    '-----------------------------------
    ' Events
    '-----------------------------------

    Private Sub cb_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles cbEjercicio.GotFocus, cbPeriodo.GotFocus, cbTipoDescarga.GotFocus
        ' The matching label is named "lb" plus the combo name after its two-letter prefix, so
        ' cbPeriodo pairs with lbPeriodo.
        Dim CB As ComboBox = CType(sender, ComboBox)
        Dim sLB As String = "lb" & Mid(CB.Name, 3)

        ' A trailing 1 or 2 is dropped so that two numbered controls share one label.
        If Mid$(sLB, sLB.Length) = "1" Or Mid$(sLB, sLB.Length) = "2" Then sLB = Mid$(sLB, 1, sLB.Length - 1)

        ' pfcTx_Foco gets the "Az2" style on focus; cb_LostFocus sends "Neg" to undo it.
        pfcTx_Foco(CType(CB.Parent.Controls(sLB), Label), "Az2", False, Nothing, False, Nothing, 0, 0)
    End Sub

    Private Sub cb_KeyDown(sender As Object, e As KeyEventArgs) Handles cbEjercicio.KeyDown, cbPeriodo.KeyDown, cbTipoDescarga.KeyDown
        ':Objetivo: Pasarse al siguiente control
        If e.KeyCode = Keys.Enter Then
            ' Enter moves forward; Shift+Enter moves backward, because the forward argument is Not
            ' boShift.
            Dim boShift = ((e.KeyCode And Keys.KeyCode) = Keys.Enter) AndAlso (e.Modifiers = Keys.Shift)
            SelectNextControl(CType(ActiveControl, ComboBox), Not boShift, True, True, True)
            e.Handled = True
            ' Suppressing the key press keeps the Enter from reaching the combo after focus has
            ' moved.
            e.SuppressKeyPress = True
        End If
    End Sub

    Private Sub cb_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles cbEjercicio.LostFocus, cbPeriodo.LostFocus, cbTipoDescarga.LostFocus
        Dim CB As ComboBox = CType(sender, ComboBox)
        Dim sLB As String = "lb" & Mid$(CB.Name, 3)

        If Mid$(sLB, sLB.Length) = "1" Or Mid$(sLB, sLB.Length) = "2" Then sLB = Mid$(sLB, 1, sLB.Length - 1)
        pfcTx_Foco(CType(CB.Parent.Controls(sLB), Label), "Neg", False, Nothing, False, Nothing, 0, 0)
    End Sub

    Private Sub cb_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbEjercicio.SelectedIndexChanged, cbPeriodo.SelectedIndexChanged
        ':Objetivo: Detectar si se seleccionó un nuevo elemento en la lista
        Dim CB As ComboBox = CType(sender, ComboBox)
        If boEnProceso Then Exit Sub
        If CB.Items.Count < 0 Then Exit Sub
        If CB.SelectedIndex < 0 Then Exit Sub
        If CB.SelectedIndex < 0 Then Exit Sub
        ' Held until the end so that setting cbPeriodo.SelectedValue below does not re-enter this
        ' handler.
        boEnProceso = True

        If CB.Name = cbPeriodo.Name Then
            ' The date range is recalculated only when the period really changes.
            If iCB_Periodo <> cbPeriodo.SelectedValue Then
                iCB_Periodo = CInt(cbPeriodo.SelectedValue)
                subCambiarPeriodo()
            End If

        ElseIf CB.Name = cbEjercicio.Name Then
            If cbEjercicio.SelectedValue Is Nothing Then
                MsgBox("No se puede localizar el ejercicio seleccionado", MsgBoxStyle.Critical, Me.Text)
            Else
                Dim lEjer As Long = CLng(cbEjercicio.SelectedValue)
                ' A new exercise refills the period list, restores the previous period in it and
                ' recomputes the dates for the new year.
                pfaCB_Periodo(cbPeriodo, lEjer, 3)
                cbPeriodo.SelectedValue = iCB_Periodo
                subCambiarPeriodo()
            End If
        End If

        boEnProceso = False
    End Sub

    Private Sub chkVerProceso_Click(sender As Object, e As EventArgs) Handles chkVerProceso.Click
        If boEnProceso Then Exit Sub
        If chkVerProceso.Checked Then subVerProceso()
    End Sub

    Private Sub cmdCancelar_Click(sender As Object, e As EventArgs) Handles cmdCancelar.Click
        boCancelar = True
    End Sub

    Private Sub cmdDescargar_Click(sender As Object, e As EventArgs) Handles cmdDescargar.Click
        Try
            lbEstado.ForeColor = Color.Black
            ' With no folder chosen, files go under a default folder plus the RFC; subCerrarSesion
            ' strips the RFC part again before saving the location.
            If txUbicDescarga.Text = "" Then txUbicDescarga.Text = "C:\DalraVia\SAT_Descarga\" & txRFC.Text & "\"

#If Not Debug Then
            If Not Internet.IsConnectedToInternet Then
                subMensaje("Se requiere conexión a Internet para utilizar esta aplicación.")
                Exit Sub
            End If
#End If

            '   Validar contraseña
            If txCIEC.Text.Trim = "" Then
                txCIEC.Select()
                subMensaje("Debe de proporcionar la contraseña para conectarse al SAT")
                Exit Sub
            End If

            '   Validar RFC
            If txRFC.Text.Trim = "" Then
                txRFC.Select()
                subMensaje("Debe de proporcionar el RFC de la empresa")
                Exit Sub
            End If

            If Not pfwPath_Valido(txUbicDescarga.Text) Then
                txUbicDescarga.Select()
                subMensaje("La ruta de guardado de los archivos de los CFDIs no es válida")
                Exit Sub
            End If

            iArchivosDescargados = 0
            boCancelar = False
            ' Marks in the ini file that the download process is running; form closing writes "T"
            ' in the same key.
            pfwIni_Guardar(sArchivoIni, "ACE", "PROCESO", "CFDI-Descarga", False)
            pfwIni_Guardar(sArchivoIni, "Opciones", "dCFDIver", If(chkVerProceso.Checked, "vpro", "npro"), False)
            pfwIni_Guardar(sArchivoIni, "Opciones", "DescXML_TE", cbTiempoEspera.SelectedValue.ToString, False)

            If chkGuardarContra.Checked Then
                Dim sCodif As String = ""
                If txCIEC.Text <> "" Then
                    ' The password is stored only in the form returned by pfcAP_CodificarLinea,
                    ' wrapped in "|" delimiters; an empty password stores an empty value.
                    sCodif = pfcAP_CodificarLinea(txCIEC.Text, 20L, 2L)
                    sCodif = "|" & sCodif & "|"
                End If
                pfwIni_Guardar(sArchivoIni, "Datos", "CIEC", sCodif, False)
                pfwIni_Guardar(sArchivoIni, "Opciones", "gCIEC", "Gua", False)
            Else
                ' "no_guardar" is written over any stored value when the option is off.
                pfwIni_Guardar(sArchivoIni, "Datos", "CIEC", "no_guardar", False)
                pfwIni_Guardar(sArchivoIni, "Opciones", "gCIEC", "NGua", False)
            End If

            ' Input is locked for the whole run; subCerrarSesion restores each of these controls.
            cmdDescargar.Enabled = False
            txCIEC.ReadOnly = True
            cbTipoDescarga.Enabled = False
            cbEjercicio.Enabled = False
            cbPeriodo.Enabled = False
            txInicio.ReadOnly = True
            txFinal.ReadOnly = True
            txUbicDescarga.ReadOnly = True
            cmdUbicDescarga.Enabled = False
            cmdCancelar.Visible = True
            cbTiempoEspera.Enabled = False
            chkVerProceso.Enabled = False

            boDescargadoCFDIs = False
            dtInicio = Now
            ' The timer fires every 10 seconds and acts as a login watchdog measured from
            ' dtInicio.
            Timer1.Interval = 10000
            Timer1.Enabled = True

            boWB_Captcha = False

            ' A fixed log width leaves room on the right for the browser when it is shown.
            If txLog.Width <> 723 Then txLog.Width = 723
            If wbSAT IsNot Nothing Then
                wbSAT.Width = Panel1.Width - wbSAT.Left - txLog.Left
                wbSAT.Height = Panel1.Top - wbSAT.Top - 5
            End If

            ' Any exception before this point is shown in the log and the form stays unlocked.
            subAutenticar()
        Catch ex As Exception
            subMensaje(ex.Message)
        End Try
    End Sub

    Private Sub UbicDescarga_Click(sender As Object, e As EventArgs) Handles cmdUbicDescarga.Click
        Dim fdb As FolderBrowserDialog = New FolderBrowserDialog With {.Description = "Selecciona la carpeta para guardar los archivos CFDIs", .ShowNewFolderButton = True}
        Dim out As String = txUbicDescarga.Text
        fdb.SelectedPath = out

        If fdb.ShowDialog() = DialogResult.OK Then
            out = fdb.SelectedPath
            If out <> "" Then txUbicDescarga.Text = out
        End If
    End Sub

    Private Sub frmUT_DescargaCFDIs_Closing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing
        ' Setting the flag lets any polling loop still pumping messages stop and close the
        ' session.
        boCancelar = True
        pfwIni_Guardar(sArchivoIni, "Opciones", "DescXML_TE", CStr(cbTiempoEspera.SelectedValue), False)
        pfwIni_Guardar(sArchivoIni, "ACE", "PROCESO", "T", False)
    End Sub

    Private Sub frmUT_DescargaCFDIs_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' subCargarDatos returns True when the job cannot start, so the download button stays
        ' disabled.
        If subCargarDatos() Then cmdDescargar.Enabled = False
    End Sub

    Private Sub frmUT_DescargaCFDIs_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' The log always stretches down to the top of Panel1 with a 5-pixel gap.
        txLog.Height = Panel1.Top - txLog.Top - 5

        If boWB_Activo Or boWB_Captcha Then
            If txLog.Width <> 723 Then txLog.Width = 723

            If wbSAT IsNot Nothing Then
                wbSAT.Width = Panel1.Width - wbSAT.Left - txLog.Left
                wbSAT.Height = Panel1.Top - wbSAT.Top - 5
            End If
        Else
            ' With no browser showing, the log spans the panel width, keeping the same margin on
            ' both sides.
            txLog.Width = Panel1.Width - txLog.Left * 2
        End If
    End Sub

    Private Sub gbContrib_DoubleClick(sender As Object, e As EventArgs) Handles gbContrib.DoubleClick
        subVerProceso()
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Dim tsTabla As TimeSpan
        ' Ticks can still arrive during message pumping after the timer was switched off, so the
        ' flag is rechecked.
        If Not Timer1.Enabled Then Exit Sub

        ' After a wrong-password result the status stays frozen and the watchdog does nothing
        ' further.
        If lbEstado.Text = "Clave incorrecta, favor de verificar RFC y Clave." Then Exit Sub

#If Not Debug Then
        If Not Internet.IsConnectedToInternet Then
            subMensaje("Se requiere conexión a Internet para utilizar esta aplicación.")
            subCerrarSesion()
            Exit Sub
        End If
#End If

        ' Seconds below is only the seconds part of the elapsed time, so 75 seconds shows as 15.
        tsTabla = Now.Subtract(dtInicio)

        If Not lbEstado.Text = "Proceso terminado" Then If wbSAT IsNot Nothing Then lbEstado.Text = String.Format("Esperando respuesta del servidor ({0})", tsTabla.Seconds.ToString("0"))

        If boCancelar Then
            subCancelar()
            Exit Sub
        End If

        Dim sUrlL As String

        ' Fires once the elapsed time reaches 59 seconds or one whole minute; for example 75
        ' seconds gives Minutes 1 and trips it.
        If tsTabla.Minutes >= 1 OrElse tsTabla.Seconds >= 59 Then
            ' sURL_inicio has no placeholders, so sUrlL is the login URL itself; a match means the
            ' browser last settled on the login page.
            sUrlL = String.Format(sURL_inicio, txRFC.Text.Trim.ToUpper, txCIEC.Text.Trim)

            If sUrl = sUrlL Then
                Timer1.Enabled = False

                txCIEC.Focus()
                txCIEC.SelectionStart = 0
                txCIEC.SelectionLength = txCIEC.Text.Length
                subCerrarSesion()
                subMensaje("Clave CIEC incorrecta, favor de verificar RFC y Clave.")
                lbEstado.Text = "Clave incorrecta, favor de verificar RFC y Clave."
                lbEstado.ForeColor = Color.Red
            Else
                If MsgBox("No ha sido posible conectarse con el servidor ¿ Desea intentarlo nuevamente ?" & vbCrLf & "Es posible que el RFC o la clave sean incorrectos", MsgBoxStyle.Critical Or MsgBoxStyle.YesNo, Me.Text) = MsgBoxResult.Yes Then
                    ' Retrying only restarts the clock; the browser keeps whatever page it has.
                    dtInicio = Now
                Else
                    Timer1.Enabled = False

                    txCIEC.Focus()
                    txCIEC.SelectionStart = 0
                    txCIEC.SelectionLength = txCIEC.Text.Length
                    subCerrarSesion()
                    subMensaje("No ha sido posible conectarse con el servidor")
                    lbEstado.Text = "No ha sido posible conectarse con el servidor"
                    lbEstado.ForeColor = Color.Red
                End If
            End If
        End If
    End Sub

    Private Sub tx_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles txInicio.GotFocus, txFinal.GotFocus, txUbicDescarga.GotFocus, txRFC.GotFocus, txCIEC.GotFocus, txLog.GotFocus
        Dim tx As TextBox = CType(sender, TextBox)
        Dim sLB As String = "lb" & Mid$(tx.Name, 3)
        If Mid$(sLB, sLB.Length) = "1" Or Mid$(sLB, sLB.Length) = "2" Then sLB = Mid$(sLB, 1, sLB.Length - 1)

        pfcTx_Foco(CType(tx.Parent.Controls(sLB), Label), "Az2", True, tx, False, Nothing, 0, 0)
    End Sub

    Private Sub tx_KeyDown(sender As Object, e As KeyEventArgs) Handles txInicio.KeyDown, txFinal.KeyDown, txUbicDescarga.KeyDown, txRFC.KeyDown, txCIEC.KeyDown, txLog.KeyDown
        ':Objetivo: Pasarse al siguiente control
        If e.KeyCode = Keys.Enter Then
            Dim boShift = ((e.KeyCode And Keys.KeyCode) = Keys.Enter) AndAlso (e.Modifiers = Keys.Shift)
            SelectNextControl(CType(ActiveControl, TextBox), Not boShift, True, True, True)
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

    Private Sub tx_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles txInicio.LostFocus, txFinal.LostFocus, txUbicDescarga.LostFocus, txRFC.LostFocus, txCIEC.LostFocus, txLog.LostFocus
        Dim Tx As TextBox = CType(sender, TextBox)

        Dim sLB As String = "lb" & Mid$(Tx.Name, 3)
        If Mid$(sLB, sLB.Length) = "1" Or Mid$(sLB, sLB.Length) = "2" Then sLB = Mid$(sLB, 1, sLB.Length - 1)

        pfcTx_Foco(CType(Tx.Parent.Controls(sLB), Label), "Neg", False, Nothing, False, Nothing, 0, 0)
    End Sub

    Private Sub txCC_Num_Validating(sender As Object, e As CancelEventArgs) Handles txInicio.Validating, txFinal.Validating
        If boEnProceso Then Exit Sub
        If iCB_Periodo <= 12 Then Exit Sub

        ',Variables
        Dim Tx As TextBox = CType(sender, TextBox)
        Dim boCancel, boEnvMsg As Boolean
        ' Each box edits its own stored date: fInicio for txInicio, fFin for txFinal.
        Dim fLocal As DateTime = If(Tx.Name = txInicio.Name, fInicio, fFin)

        ' Accepted dates run from one year before the exercise start to one year after its end; a
        ' rejected value can cancel leaving the box.
        pfcTB_Fecha_Validar(Tx, fLocal, "FSL", AP_Ejercicio_PerFin.AddDays(365),
                            AP_Ejercicio_PerInicio.AddDays(-365),
                            "La fecha máxima del periodo es " & pffFecha(AP_Ejercicio_PerFin.AddDays(365), "FSL", True),
                            "La fecha mínima del período " & pffFecha(AP_Ejercicio_PerInicio.AddDays(-365), "FSL", True),
                            Me.Text, boCancel, boEnvMsg, fLocal, boEnProceso, False)

        If boEnvMsg Or boCancel Then
            e.Cancel = boCancel
            boEnProceso = False
            Exit Sub
        End If

        boEnProceso = True

        ' Keeps start no later than end by moving the other date; for example, start set to 15/03
        ' while end is 10/03 sets end to 15/03.
        If Tx.Name = txInicio.Name Then
            fInicio = fLocal
            If fInicio > fFin Then
                fFin = fInicio
                txFinal.Text = pffFecha(fFin, "FSL", True)
            End If

        ElseIf Tx.Name = txFinal.Name Then
            fFin = fLocal
            If fInicio > fFin Then
                fInicio = fFin
                txInicio.Text = pffFecha(fInicio, "FSL", True)
            End If
        End If

        boEnProceso = False
    End Sub

    '-----------------------------------
    ' Subs
    '-----------------------------------

    Private Sub subCambiarPeriodo()
        Dim iAnyo As Integer = CInt(cbEjercicio.SelectedValue)

        ' Monthly periods span the whole month; period 2 of 2024 gives 01/02/2024 to 29/02/2024,
        ' because DaysInMonth returns 29.
        If iCB_Periodo <= 12 Then
            fInicio = DateSerial(iAnyo, iCB_Periodo, 1)
            Dim iDias As Integer = Date.DaysInMonth(fInicio.Year, fInicio.Month)
            fFin = DateSerial(fInicio.Year, fInicio.Month, iDias)

            txInicio.Text = pffFecha(fInicio, "FSL", True)
            txFinal.Text = pffFecha(fFin, "FSL", True)
        End If

        ' Dates can be typed only for periods above 12; month periods show read-only in AliceBlue.
        txInicio.ReadOnly = iCB_Periodo <= 12
        txFinal.ReadOnly = iCB_Periodo <= 12
        txInicio.BackColor = If(iCB_Periodo <= 12, Color.AliceBlue, Color.White)
        txFinal.BackColor = If(iCB_Periodo <= 12, Color.AliceBlue, Color.White)
    End Sub

    ''' <summary>
    ''' Loads the job's data (Datos: RFC, Ejercicio, Periodo, FechaInicio/FechaFinal for a period over
    ''' 12, TipoDescarga R/E/NM, ArchivoDBCFDI) and the saved choices (Opciones: gCIEC, dCFDIver,
    ''' DescXML_TE, Ubic_DescargaCFDI). Returns True, with the reason in the status line, when the
    ''' download cannot start.
    ''' </summary>
    Private Function subCargarDatos() As Boolean
        Try
            ' Set so the combo handlers ignore the values assigned while the lists are filled; the
            ' Finally block clears it on every path.
            boEnProceso = True
            cmdCancelar.Visible = False
            txRFC.Text = pfwIni_Leer(sArchivoIni, "Datos", "RFC", "").Trim.ToUpper
            chkGuardarContra.Checked = pfwIni_Leer(sArchivoIni, "Opciones", "gCIEC", "NGua") = "Gua"
            chkVerProceso.Checked = pfwIni_Leer(sArchivoIni, "Opciones", "dCFDIver", "npro") = "vpro"
            Dim sUbic As String = ""
            pfaUbic("Ubic_DescargaCFDI", sUbic, False)
            txUbicDescarga.Text = sUbic
            sTipoDescarga = pfwIni_Leer(sArchivoIni, "Datos", "TipoDescarga", "R").ToUpper
            sArchivo_DBCFDI = pfwIni_Leer(sArchivoIni, "Datos", "ArchivoDBCFDI", sArchivoIni)
            fVerif = Now

            ' Val turns a non-numeric ini value into 0, which then fails the list checks further
            ' down and stops the load with a message.
            AP_Ejercicio = CInt(Val(pfwIni_Leer(sArchivoIni, "Datos", "Ejercicio", CStr(AP_EjercicioMax))))
            AP_Ejercicio_PerInicio = DateSerial(AP_Ejercicio, 1, 1)
            AP_Ejercicio_PerFin = DateSerial(AP_Ejercicio, 12, 31)
            ' With no stored period, the current month is used.
            iCB_Periodo = CInt(Val(pfwIni_Leer(sArchivoIni, "Datos", "Periodo", CStr(Month(Now)))))

            If pfrEMS_Ejercicios(cbEjercicio) Then Return True
            cbEjercicio.SelectedValue = AP_Ejercicio
            If pfaCB_Periodo(cbPeriodo, AP_Ejercicio, 3) Then Return True
            cbPeriodo.SelectedValue = iCB_Periodo
            cbTipoDescarga.DataSource = New List(Of ComboList) From {New ComboList(0, "CFDIs Recibidos"), New ComboList(1, "CFDIs Emitidos")}
            cbTipoDescarga.DisplayMember = "Name"
            cbTipoDescarga.ValueMember = "ID"
            ' Payroll ("NM") keeps the CFDIs the taxpayer issued, so it downloads the issued ones.
            cbTipoDescarga.SelectedIndex = If(sTipoDescarga = "R", 0, 1)
            cbTipoDescarga.Enabled = sTipoDescarga <> "NM"
            If pfc_CB_Numeros(cbTiempoEspera, 1, 10) Then Return True
            cbTiempoEspera.SelectedValue = CInt(Val(pfwIni_Leer(sArchivoIni, "Opciones", "DescXML_TE", "3")))

            ' Assigning SelectedValue leaves nothing selected when the value is not in the list,
            ' so each assignment is checked here.
            If cbEjercicio.SelectedValue Is Nothing OrElse CInt(cbEjercicio.SelectedValue) <> AP_Ejercicio Then
                subMensaje("El ejercicio " & AP_Ejercicio & " no está en la lista de ejercicios")
                Return True
            End If
            If cbPeriodo.SelectedValue Is Nothing OrElse CInt(cbPeriodo.SelectedValue) <> iCB_Periodo Then
                subMensaje("El período " & iCB_Periodo & " no está en la lista de períodos")
                Return True
            End If
            If iCB_Periodo > 12 Then
                ' Custom periods read their dates from the ini file; subCambiarPeriodo then leaves
                ' them unchanged and makes them editable.
                fInicio = CVFechaAMD(pfwIni_Leer(sArchivoIni, "Datos", "FechaInicio", ""))
                fFin = CVFechaAMD(pfwIni_Leer(sArchivoIni, "Datos", "FechaFinal", ""))
                txInicio.Text = pffFecha(fInicio, "FSL", True)
                txFinal.Text = pffFecha(fFin, "FSL", True)
            End If
            subCambiarPeriodo()

            ' A stored range with start after end blocks the download.
            If fInicio > fFin Then
                subMensaje("La fecha inicial (" & txInicio.Text & ") es posterior a la final (" & txFinal.Text & ")")
                Return True
            End If
            Return False
        Catch ex As Exception
            subMensaje(ex.Message)
            Return True
        Finally
            boEnProceso = False
        End Try
    End Function

    ''' <summary>
    ''' Ends a run after Cancel (or closing the form): stops the timer and closes the session, once
    ''' per run. boCancelar stays set so the outer loops stop too; the next download clears it.
    ''' </summary>
    Private Sub subCancelar()
        ' Only subCerrarSesion re-enables the download button, so an enabled button means this run
        ' has already ended and a repeat call does nothing.
        If cmdDescargar.Enabled Then Exit Sub
        Timer1.Enabled = False
        subMensaje("Proceso cancelado por el usuario")
        subCerrarSesion()
    End Sub

    Private Sub subAutenticar()
        Try
            Dim uri As New Uri(sURL_portal)
            Dim sMsgD As String = "Iniciando sesion del usuario " & txRFC.Text
            ' The login message is skipped only when the log ends exactly with it; any text after
            ' it, including the line feed that subMensaje appends, sets slen to -1 and logs it.
            Dim slen As Integer = txLog.Text.LastIndexOf(sMsgD)
            If slen >= 0 Then
                If txLog.Text.Length - sMsgD.Length - slen > 0 Then
                    slen = -1
                Else
                    slen += 1
                End If
            End If

            If slen = -1 Then
                subMensaje(sMsgD)
            End If

            ' One browser is created and then reused for later runs.
            If wbSAT Is Nothing Then wbSAT = New WebBrowser()

            wbSAT.ScriptErrorsSuppressed = True
            wbSAT.Navigate(uri)
        Catch ex As Exception
            subMensaje(ex.Message)
        End Try
    End Sub

    Private Sub wbSAT_DocumentCompleted(ByVal sender As Object, ByVal e As WebBrowserDocumentCompletedEventArgs) Handles wbSAT.DocumentCompleted
        ' Each completed page is matched by URL; several of the blocks below can act on the same
        ' event.
        Dim iAnyo As Integer = CInt(cbEjercicio.SelectedValue)
        Dim tsTabla As TimeSpan
        tsTabla = Now.Subtract(dtInicio)

        If wbSAT IsNot Nothing Then lbEstado.Text = String.Format("Esperando respuesta del servidor ({0})", tsTabla.Seconds.ToString("0"))
        If wbSAT Is Nothing Then Exit Sub
        If wbSAT.Document Is Nothing Then Exit Sub

        ' Reaching the portal home means login succeeded, so the watchdog stops and the query page
        ' for the selected type is requested.
        If wbSAT.Url = New Uri(sURL_portal) Then
            If lbEstado.Text <> "Usuario " & txRFC.Text & " Autentificado correctamente" Then
                subMensaje("Usuario " & txRFC.Text & " Autentificado correctamente")
            End If

            If cbTipoDescarga.SelectedIndex <> 1 Then wbSAT.Navigate("https://portalcfdi.facturaelectronica.sat.gob.mx/ConsultaReceptor.aspx")
            If cbTipoDescarga.SelectedIndex = 1 Then wbSAT.Navigate("https://portalcfdi.facturaelectronica.sat.gob.mx/ConsultaEmisor.aspx")
            Timer1.Enabled = False
        End If

        ' On either login page URL the user ID and password are filled, but the form is not
        ' submitted; the browser is shown so the user can finish the login.
        If wbSAT.Url = New Uri(sURL_inicio) Or wbSAT.Url = New Uri("https://cfdiau.sat.gob.mx/nidp/app/login?sid=0&sid=0") Then

            Dim hlKey As HtmlElement = wbSAT.Document.All("Ecom_User_ID")

            ' A login page without the user field counts as a failed connection and ends the
            ' session.
            If hlKey Is Nothing Then
                Timer1.Enabled = False

                txCIEC.Focus()
                txCIEC.SelectionStart = 0
                txCIEC.SelectionLength = txCIEC.Text.Length
                subCerrarSesion()
                subMensaje("No ha sido posible conectarse con el servidor")
                lbEstado.Text = "No ha sido posible conectarse con el servidor"
                lbEstado.ForeColor = Color.Red
                Exit Sub
            End If

            hlKey = wbSAT.Document.GetElementById("Ecom_User_ID")
            hlKey.SetAttribute("value", txRFC.Text.Trim.ToUpper)
            hlKey = wbSAT.Document.GetElementById("Ecom_Password")
            hlKey.SetAttribute("value", txCIEC.Text)

            boWB_Captcha = True

            If txLog.Width <> 723 Then txLog.Width = 723
            ' The form grows so that the 930-pixel browser fits beside the controls.
            If Width < cmdDescargar.Left + cmdDescargar.Width + 950 Then Width = cmdDescargar.Left + cmdDescargar.Width + 950

            Controls.Add(wbSAT)

            wbSAT.Left = cmdDescargar.Left + cmdDescargar.Width + 20
            wbSAT.Top = cmdDescargar.Top
            wbSAT.Width = 930
            wbSAT.Height = Panel1.Top - wbSAT.Top - 5
            wbSAT.Visible = True

        Else
            ' Any other page after the login page hides the browser again, unless the user asked
            ' to watch it.
            If boWB_Captcha Then
                If Not boWB_Activo Then
                    Width = cmdDescargar.Left + cmdDescargar.Width + 10
                    wbSAT.Visible = False
                End If
                boWB_Captcha = False
            End If
        End If

        ' Received CFDIs are queried one day at a time; the sUrl check runs this only on the first
        ' arrival at the page.
        If wbSAT.Url = New Uri("https://portalcfdi.facturaelectronica.sat.gob.mx/ConsultaReceptor.aspx") AndAlso wbSAT.Url <> New Uri(sUrl) Then
            Timer1.Enabled = False
            Dim iDia As Integer
            ' For period values up to 100 the days are padded by three on each side: 01/01 to
            ' 31/01 gives a day count of 30 and iDia 33, so positions -3 to 33 cover 29/12 to
            ' 03/02.
            If cbPeriodo.SelectedValue <= 100 Then
                ',Mandar mensaje para descargar los recibidos
                Dim iMesIni As Integer = fInicio.Month
                Dim iMesFin As Integer = fFin.Month
                iDia = (fFin - fInicio).Days + 3
                Dim iPos As Integer
                For iPos = -3 To iDia
                    Dim fLocal As DateTime = fInicio.AddDays(iPos)
                    If boCancelar Then
                        subCancelar()
                        Exit Sub
                    End If
                    subMensaje("Validando datos emitidos del día " & pffFecha(fLocal, "FSL", True))
                    subDescargarRecibidos(fLocal.Year, fLocal.Month, fLocal.Day)
                Next
            Else
                ',Mandar mensaje para descargar los recibidos
                iDia = (fFin - fInicio).Days
                Dim iPos As Integer
                For iPos = 0 To iDia
                    Dim fLocal As DateTime = fInicio.AddDays(iPos)
                    subMensaje("Validando datos recibidos del día " & pffFecha(fLocal, "FSL", True))
                    subDescargarRecibidos(fLocal.Year, fLocal.Month, fLocal.Day)
                Next
            End If
            ' The session ends after the last day, and the form is unlocked.
            subCerrarSesion()
        End If

        ' Re-checked because the loops above pump messages and the browser reference can be
        ' cleared by the error path at the end of this handler.
        If wbSAT Is Nothing Then Exit Sub
        If wbSAT.Url = New Uri("https://portalcfdi.facturaelectronica.sat.gob.mx/ConsultaEmisor.aspx") AndAlso wbSAT.Url <> New Uri(sUrl) Then
            Timer1.Enabled = False
            ' Issued CFDIs are queried once for the whole range, padded three days each side;
            ' 01/03 to 31/03 becomes 26/02 to 03/04.
            Dim fIni As DateTime = fInicio.AddDays(-3)
            Dim fFinL As DateTime = fFin.AddDays(3)
            subMensaje("Validando datos emitidos del día " & pffPeriodo(fIni, fFinL, "FSL", 5, " al "))
            subDescargarEmitidos(fIni, fFinL)
            subCerrarSesion()
        End If

        If wbSAT Is Nothing Then Exit Sub

        Try
            ' Waits for the browser to go idle, pumping messages, before recording its URL in sUrl
            ' for the next event.
            While wbSAT.IsBusy
                If boCancelar Then Exit While
                Application.DoEvents()
            End While
            sUrl = wbSAT.Url.ToString
        Catch ex As Exception
            ' Losing the browser here makes later events and the code above exit early, because
            ' they check wbSAT for Nothing.
            wbSAT = Nothing
        End Try
    End Sub

    Private Sub subDescargarRecibidos(iAnyo As Integer, iMes As Integer, iDia As Integer)
        Dim tsTabla As TimeSpan
        Dim iTiempoEspera As Integer

        Try
            ' The wait time is minutes from the list, clamped to between 1 and 10.
            iTiempoEspera = CInt(cbTiempoEspera.SelectedValue)
            If iTiempoEspera <= 0 Then iTiempoEspera = 1 ' Estableciendo een 1 minuto
            If iTiempoEspera > 10 Then iTiempoEspera = 10 ' Estableciendo máximo de 10 minutos

            If wbSAT.Document Is Nothing Then Exit Sub
            subMensaje("Esperando datos de descarga")

            Dim ele As HtmlElement = wbSAT.Document.GetElementById("ctl00_MainContent_RdoFechas")
            ' Switches the page to a date search before the date fields are set.
            If ele IsNot Nothing Then ele.InvokeMember("click")
            Dim boBlucle As Boolean = True

            ' This loop ends when the year list exists and is not disabled, or when boCancelar is
            ' set.
            While boBlucle
                Application.DoEvents()
                If boCancelar Then
                    subCancelar()
                    Exit Sub
                End If
                Dim Fecha As HtmlElement = wbSAT.Document.GetElementById("DdlAnio")
                boBlucle = (Fecha Is Nothing) OrElse Fecha.GetAttribute("disabled") = "disabled"
            End While

            ele = wbSAT.Document.GetElementById("DdlAnio")
            ' The year, month and day are written as the values of the page's selectors, and a day
            ' of 0 leaves the day as it is.
            If ele IsNot Nothing Then ele.SetAttribute("value", iAnyo.ToString(CultureInfo.InvariantCulture))
            ele = wbSAT.Document.GetElementById("ctl00_MainContent_CldFecha_DdlMes")
            If ele IsNot Nothing Then ele.SetAttribute("value", iMes.ToString("0"))

            If iDia > 0 Then
                Dim elDia As HtmlElement = wbSAT.Document.GetElementById("ctl00_MainContent_CldFecha_DdlDia")
                If elDia IsNot Nothing Then elDia.SetAttribute("value", iDia.ToString("0"))
            End If

            ele = wbSAT.Document.GetElementById("ctl00_MainContent_BtnBusqueda")
            ' The search is clicked only after all three values are set.
            If ele IsNot Nothing Then ele.InvokeMember("click")

            Dim liPos As Integer = 0
            ' This local shadows the form field fInicio and marks when the search started.
            Dim fInicio As DateTime = Now
            boBlucle = True
            While boBlucle
                Application.DoEvents()

                ele = wbSAT.Document.GetElementById("ctl00_MainContent_UpdateProgress1")
                If ele IsNot Nothing Then
                    ' The counter bounds the loop while the progress element exists: it stops only
                    ' when the element is hidden and more than 100000 iterations have run.
                    boBlucle = ele.Style <> "display: none;" OrElse liPos <= 100000
                    liPos += 1
                End If

                Dim elTabla As HtmlElement = wbSAT.Document.GetElementById("ctl00_MainContent_PnlNoResultados")
                ' A visible no-results panel ends the wait.
                If Not elTabla.Style.Contains("none") Then
                    Dim elTabla2 As HtmlElement = wbSAT.Document.GetElementById("ctl00_MainContent_PnlResultados")
                    If Not elTabla.Style.Contains("none") Then
                        boBlucle = False
                    End If
                End If

                ' Timing and status updates run only until the first file of the run is saved.
                If iArchivosDescargados = 0 And Not boDescargadoCFDIs Then
                    tsTabla = Now.Subtract(fInicio)
                    Dim sEstado As String = String.Format("Esperando datos de descarga ({0})", tsTabla.Seconds.ToString("0"))
                    If tsTabla.Minutes > 0 Then
                        ' After a minute the elapsed time is shown as HH:mm:ss through a Date
                        ' built from its ticks, so 90 seconds shows 00:01:30, followed by the
                        ' progress element's style.
                        sEstado = String.Format("Esperando datos de descarga ({0:HH:mm:ss})  -  {1}", New Date(tsTabla.Ticks), ele.Style.ToString)
                        ' Minutes is the minutes part of the elapsed time, which matches the total
                        ' because the wait never reaches an hour.
                        If tsTabla.Minutes >= iTiempoEspera Then
                            boBlucle = False
                        End If

                        If lbEstado.Text <> sEstado Then
                            ' The first 34 characters hold the text up to the hours and minutes,
                            ' such as "Esperando datos de descarga (00:01", so the label updates
                            ' in place within a minute and a new log line is added each minute.
                            If lbEstado.Text.StartsWith(Mid$(sEstado, 1, 34)) Then
                                lbEstado.Text = sEstado
                            Else
                                subMensaje(sEstado)
                            End If
                        End If

                    Else
                        If lbEstado.Text <> sEstado Then lbEstado.Text = sEstado
                    End If
                End If

                If boCancelar Then
                    subCancelar()
                    Exit Sub
                End If
            End While

            ele = wbSAT.Document.GetElementById("ctl00_MainContent_PnlLimiteRegistros")

            ' A visible record-limit panel means the portal returned at most 500 rows, so the user
            ' is told to download by day.
            If ele IsNot Nothing Then subMensaje("Solo es posible descargar los primeros 500 CFDIs, será necesario que realize una descarga por día")

            ' Whatever rows the page shows are processed, even after a timeout.
            subProcessResult()
        Catch ex As Exception
            subMensaje(ex.Message)
        End Try
    End Sub

    Private Sub subDescargarEmitidos(ByVal fInicial As DateTime, ByVal fFinal As DateTime)
        Dim tsTabla As TimeSpan
        Dim iTiempoEspera As Integer

        Try
            iTiempoEspera = CInt(cbTiempoEspera.SelectedValue)
            If iTiempoEspera <= 0 Then iTiempoEspera = 1 ' Estableciendo een 1 minuto
            If iTiempoEspera > 10 Then iTiempoEspera = 10 ' Estableciendo máximo de 10 minutos

            If wbSAT.Document Is Nothing Then Exit Sub
            subMensaje("Esperando datos de descarga")

            Dim ele As HtmlElement = wbSAT.Document.GetElementById("ctl00_MainContent_RdoFechas")
            If ele IsNot Nothing Then ele.InvokeMember("click")


            Dim boBlucle As Boolean = True
            While boBlucle
                Application.DoEvents()
                If boCancelar Then
                    subCancelar()
                    Exit Sub
                End If
                ' The page is taken as ready when the receiver RFC field exists and is enabled.
                Dim Fecha As HtmlElement = wbSAT.Document.GetElementById("ctl00_MainContent_TxtRfcReceptor")
                boBlucle = (Fecha Is Nothing) OrElse Fecha.GetAttribute("disabled") = "disabled"
            End While

            Dim TxFechaI As HtmlElement = wbSAT.Document.GetElementById("ctl00_MainContent_CldFechaInicial2_Calendario_text")
            ' Dates are typed in dd/MM/yyyy form into the calendar text fields.
            If TxFechaI IsNot Nothing Then TxFechaI.SetAttribute("value", fInicial.ToString("dd/MM/yyyy"))

            Dim TxFechaF As HtmlElement = wbSAT.Document.GetElementById("ctl00_MainContent_CldFechaFinal2_Calendario_text")
            If TxFechaF IsNot Nothing Then TxFechaF.SetAttribute("value", fFinal.ToString("dd/MM/yyyy"))

            Dim btnFecha As HtmlElement = wbSAT.Document.GetElementById("ctl00_MainContent_CldFechaInicial2_BtnFecha2")
            ' The date button and the search are clicked here and again after the datepicker wait
            ' below.
            If btnFecha IsNot Nothing Then btnFecha.InvokeMember("click")

            btnFecha = wbSAT.Document.GetElementById("ctl00_MainContent_BtnBusqueda")
            If btnFecha IsNot Nothing Then btnFecha.InvokeMember("click")

            Dim liPos As Integer = 0
            Dim fInicio As DateTime = Now
            boBlucle = True
            While boBlucle
                Application.DoEvents()
                ele = wbSAT.Document.GetElementById("datepicker")
                ' Stops once the datepicker is visible, or when the counter passes 200000 while it
                ' is hidden.
                If ele IsNot Nothing Then boBlucle = CBool(IIf(ele.Style.Contains("visibility: visible"), False, (liPos <= 200000)))
                liPos += 1
                If boCancelar Then
                    subCancelar()
                    Exit Sub
                End If
            End While

            btnFecha = wbSAT.Document.GetElementById("ctl00_MainContent_CldFechaInicial2_BtnFecha2")
            If btnFecha IsNot Nothing Then btnFecha.InvokeMember("click")

            btnFecha = wbSAT.Document.GetElementById("ctl00_MainContent_BtnBusqueda")
            If btnFecha IsNot Nothing Then btnFecha.InvokeMember("click")

            liPos = 0
            boBlucle = True
            While boBlucle
                Application.DoEvents()
                ele = wbSAT.Document.GetElementById("ctl00_MainContent_UpdateProgress1")
                If ele IsNot Nothing Then boBlucle = ele.Style <> "display: none;" OrElse liPos <= 100000
                liPos += 1
            End While

            liPos = 0
            boBlucle = True
            While boBlucle
                Application.DoEvents()
                ele = wbSAT.Document.GetElementById("ctl00_MainContent_PnlResultados")

                If ele IsNot Nothing Then
                    ' Waits while the results panel is hidden, in either style spelling, up to
                    ' 300000 iterations.
                    boBlucle = (ele.Style.Contains("display: none;") Or ele.Style.Contains("display:none;")) AndAlso liPos <= 300000
                    liPos += 1
                End If

                Dim elTabla As HtmlElement = wbSAT.Document.GetElementById("ctl00_MainContent_PnlNoResultados")
                If Not elTabla.Style.Contains("none") Then
                    Dim elTabla2 As HtmlElement = wbSAT.Document.GetElementById("ctl00_MainContent_PnlResultados")
                    If Not elTabla.Style.Contains("none") Then
                        boBlucle = False
                    End If
                End If

                If iArchivosDescargados = 0 And Not boDescargadoCFDIs Then
                    tsTabla = Now.Subtract(fInicio)
                    Dim sEstado As String = String.Format("Esperando datos de descarga ({0})", tsTabla.Seconds.ToString("0"))
                    If tsTabla.Minutes > 0 Then
                        sEstado = String.Format("Esperando datos de descarga ({0:HH:mm:ss})  -  {1}", New Date(tsTabla.Ticks), ele.Style.ToString)
                        If tsTabla.Minutes >= iTiempoEspera Then
                            boBlucle = False
                        End If

                        If lbEstado.Text <> sEstado Then
                            If lbEstado.Text.StartsWith(Mid$(sEstado, 1, 34)) Then
                                lbEstado.Text = sEstado
                            Else
                                subMensaje(sEstado)
                            End If
                        End If

                    Else
                        If lbEstado.Text <> sEstado Then lbEstado.Text = sEstado
                    End If
                End If

                If boCancelar Then
                    subCancelar()
                    Exit Sub
                End If
            End While

            ' As for received CFDIs, a visible limit panel means only the first 500 rows were
            ' returned.
            ele = wbSAT.Document.GetElementById("ctl00_MainContent_PnlLimiteRegistros")
            If ele IsNot Nothing Then subMensaje("Solo es posible descargar los primeros 500 CFDIs, será necesario que realize una descarga por día")

            subProcessResult()
        Catch ex As Exception
            subMensaje(ex.Message)
        End Try
    End Sub

    Private Sub subProcessResult()
        Try
            ' Matches the first single-quoted text in the download image's HTML, which becomes the
            ' file path relative to the portal root.
            Dim regex As New Regex("'.*?'")
            ' Rows are XML fields and columns are CFDIs, because ReDim Preserve can only grow the
            ' last dimension.
            Dim aDatosCFDI(13, 0) As String
            Dim iPos As Integer = -1
            Dim aCertificado() As String = {"0"}
            Dim iCert As Integer = -1
            If wbSAT.Document Is Nothing Then Exit Sub

            Dim lista As HtmlElementCollection = wbSAT.Document.GetElementsByTagName("table")
            For Each header As HtmlElement In lista
                For Each row As HtmlElement In header.GetElementsByTagName("tr")
                    If boCancelar Then
                        subCancelar()
                        Exit Sub
                    End If

                    ' Only rows with exactly one image named BtnDescarga are treated as CFDI rows.
                    Dim Imagen As HtmlElementCollection = row.GetElementsByTagName("img").GetElementsByName("BtnDescarga")
                    If Imagen.Count = 1 Then
                        Dim sUrlDe As String = String.Format("https://portalcfdi.facturaelectronica.sat.gob.mx/{0}", regex.Match(Imagen(0).OuterHtml).Value.Replace("'", ""))

                        ' Non-empty span texts are joined with "|", so the split gives the fields
                        ' in order plus an empty last element.
                        Dim sTitle As String = row.GetElementsByTagName("span").
                            Cast(Of HtmlElement)().
                            Where(Function(span As HtmlElement) span.InnerText <> "").
                            Aggregate("", Function(current As String, span As HtmlElement) current & (span.InnerText & "|"))

                        Dim aTitle() As String = sTitle.Split(CChar("|"))
                        Dim fDato As Date

                        ' Field 5 holds the date; a failed parse leaves the default date, whose
                        ' year is 1.
                        Date.TryParse(aTitle(5), fDato)

                        If fDato.Year = 1 Then
                            ' With exactly 10 fields everything from index 0 is shifted up by two
                            ' into a 12-element array so that the fields line up; entries 0 and 1
                            ' keep their values, and the date is parsed again.
                            If aTitle.Length = 10 Then
                                ReDim Preserve aTitle(11)
                                For iMover As Integer = 11 To 2 Step -1
                                    aTitle(iMover) = aTitle(iMover - 2)
                                Next
                            End If
                            'Aqui cachar la fecha, la cual está en la coordenada 5 de aTitle
                            Date.TryParse(aTitle(5), fDato)
                        End If

                        Dim dsDescargaXML(4) As String
                        dsDescargaXML = {txUbicDescarga.Text, txRFC.Text.ToString, Nothing, Nothing, Nothing}
                        Dim iCar As Integer = 2

                        ' The RFC folder is skipped when the chosen folder already contains the
                        ' RFC, case-insensitively.
                        If InStr(dsDescargaXML(0), dsDescargaXML(1), CompareMethod.Text) > 0 Then iCar = 1

                        dsDescargaXML(iCar) = If(cbTipoDescarga.SelectedIndex <> 1, "Recibidos", "Enviados")
                        iCar += 1
                        dsDescargaXML(iCar) = fDato.Year.ToString("0000")
                        iCar += 1
                        dsDescargaXML(iCar) = fDato.Month.ToString("00")
                        ' Trims the unused last slot so that Path.Combine gets no Nothing entry;
                        ' for a folder containing the RFC the parts are folder, "Recibidos",
                        ' "2024", "03".
                        ReDim Preserve dsDescargaXML(iCar)

                        Dim bValido As Boolean = sTipoDescarga <> "NM"
                        ' Payroll jobs keep only rows whose field 1 equals the RFC and whose field
                        ' 9 is "Egreso" or "Nómina"; other jobs keep every row.
                        If sTipoDescarga = "NM" And aTitle(1) = txRFC.Text And (aTitle(9) = "Egreso" Or aTitle(9) = "Nómina") Then bValido = True

                        If bValido Then
                            Dim sRutaD As String = Path.Combine(dsDescargaXML)
                            Dim sArchivo As String

                            If Not Directory.Exists(sRutaD) Then Directory.CreateDirectory(sRutaD)
                            ' Field 0 of the row becomes the file name.
                            sArchivo = Path.Combine(sRutaD, aTitle(0) & ".xml")
                            subDescargarArchivo(sUrlDe, sArchivo)

                            ' Existing files are analysed too, each getting the next column of
                            ' aDatosCFDI.
                            If File.Exists(sArchivo) Then
                                iPos += 1
                                ReDim Preserve aDatosCFDI(13, iPos)
                                lbEstado.Text = String.Format("Analizando información del CFDI: {0}", aTitle(0))
                                pfrCFDI_DatosXML2(sArchivo, aDatosCFDI, iPos)
                            End If

                            ' Rows whose field 10 is not "Vigente" are collected, quoted, in
                            ' aCertificado.
                            If aTitle(10) <> "Vigente" Then
                                iCert += 1
                                ReDim Preserve aCertificado(iCert)
                                aCertificado(iCert) = "'" & aTitle(0) & "'"
                            End If
                            ' Setting this flag stops the wait-time limit in the query loops and
                            ' makes subCerrarSesion save the options.
                            boDescargadoCFDIs = True
                        End If
                    End If
                Next row

                ' After each table the payroll records are stored, and the column count starts
                ' again for the next table.
                If iPos >= 0 Then
                    For iX As Integer = 0 To iPos
                        If sTipoDescarga = "NM" Then pfrCFDI_NM_GuardarXML(aDatosCFDI, iX, sArchivo_DBCFDI, fVerif)
                    Next
                    iPos = -1
                End If
            Next
        Catch ex As Exception
            subMensaje(ex.Message)
        End Try
    End Sub

    Private Sub subDescargarArchivo(sDireccion As String, sArchivo As String)
        Try
            ' The browser's cookies for the current page are sent with the download, so it runs in
            ' the logged-in portal session.
            Dim sCookieString As String = CookieReader.GetCookie(wbSAT.Url.ToString)
            Using wc As New WebClient()

                ' Existing files are never overwritten or counted. They are still analysed by
                ' subProcessResult.
                If File.Exists(sArchivo) Then
                    subMensaje("El archivo " & sArchivo & " ya existe")
                Else
                    wc.Headers.Add(HttpRequestHeader.Cookie, sCookieString)
                    wc.DownloadFile(sDireccion, sArchivo)
                    ' Only new downloads are counted; iArchivosDescargados also switches off the
                    ' wait-time status in the query loops.
                    iArchivosDescargados += 1
                    subMensaje("Descargando archivo - " & iArchivosDescargados & " - " & sArchivo)
                End If
            End Using

        Catch ex As Exception
            ' A failed download is logged and not counted; subProcessResult still checks whether
            ' the file exists.
            subMensaje(ex.Message)
        End Try
    End Sub

    Private Sub subCerrarSesion()
        Dim sVal As String
        Try
            ' The watchdog stops first so that it cannot report a login failure while the session
            ' is closing.
            Timer1.Enabled = False

            If boDescargadoCFDIs Then
                ' The options and the stored password are written only after a run that saved at
                ' least one CFDI.
                pfwIni_Guardar(sArchivoIni, "Opciones", "Desc_XML", CStr(IIf(chkGuardarContra.Checked, "Guar", "NGua")), False)

                If chkGuardarContra.Checked Then
                    Dim sCodif As String = ""
                    If txCIEC.Text <> "" Then
                        sCodif = pfcAP_CodificarLinea(txCIEC.Text, 20L, 2L)
                        sCodif = "|" & sCodif & "|"
                    End If
                    pfwIni_Guardar(sArchivoIni, "Opciones", "CIEC", sCodif, False)
                End If

                sVal = txUbicDescarga.Text
                Dim iPos As Integer = InStr(sVal, txRFC.Text, CompareMethod.Text)
                ' The location is saved without the RFC part: "C:\Dl\ABC\" with RFC "ABC" saves
                ' "C:\Dl\", and the next run adds the RFC folder again.
                If iPos > 0 Then sVal = Mid(sVal, 1, iPos - 1)

                pfaUbic("Ubic_DescargaCFDI", sVal, True)
            End If

            If wbSAT IsNot Nothing Then
                subMensaje("Cerrando sesion del usuario " & txRFC.Text)
                ' Logout is requested by navigation and not awaited; "Proceso terminado" is the
                ' status Timer1_Tick keeps unchanged.
                wbSAT.Navigate(New Uri("https://portalcfdi.facturaelectronica.sat.gob.mx/logout.aspx?salir=y"))
                subMensaje("Proceso terminado")
            End If

            cmdDescargar.Enabled = True
            txCIEC.ReadOnly = False
            ' Unlocking mirrors cmdDescargar_Click, except that the type list stays locked for
            ' payroll jobs and the date boxes stay read-only for month periods.
            cbTipoDescarga.Enabled = sTipoDescarga <> "NM"
            cbEjercicio.Enabled = True
            cbPeriodo.Enabled = True
            txInicio.ReadOnly = iCB_Periodo <= 12
            txFinal.ReadOnly = iCB_Periodo <= 12
            txUbicDescarga.ReadOnly = False
            cmdUbicDescarga.Enabled = True
            cmdCancelar.Visible = False
            cbTiempoEspera.Enabled = True
            chkVerProceso.Enabled = True

        Catch ex As Exception
            subMensaje(ex.Message)
        End Try
    End Sub

    Private Sub subMensaje(sMensaje As String)
        Try
            lbEstado.Text = sMensaje
            lbEstado.Visible = True
            ' Each message becomes one log line ending in a line feed.
            txLog.AppendText(String.Concat(sMensaje, vbLf))
            ' Pumping messages here repaints the form during long loops, but it also lets clicks,
            ' timer ticks and page events run inside whichever routine called it.
            Application.DoEvents()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub subVerProceso()
        ' Runs once per session; after that the browser stays shown.
        If boWB_Activo Then Exit Sub
        If wbSAT Is Nothing Then Exit Sub

        If txLog.Width <> 723 Then txLog.Width = 723

        If Width < cmdDescargar.Left + cmdDescargar.Width + 950 Then Width = cmdDescargar.Left + cmdDescargar.Width + 950

        ' The browser is added to the form's controls so it appears beside the log, to the right
        ' of the download button.
        Controls.Add(wbSAT)

        wbSAT.Left = cmdDescargar.Left + cmdDescargar.Width + 20
        wbSAT.Top = cmdDescargar.Top
        wbSAT.Width = 930
        wbSAT.Height = txLog.Top + wbSAT.Height
        wbSAT.Visible = True

        ' Clearing the flag stops the post-login step in wbSAT_DocumentCompleted from hiding the
        ' browser.
        boWB_Captcha = False
        boWB_Activo = True
    End Sub
End Class
