Imports System.ComponentModel
Imports System.Windows.Forms
Imports ZalriLio

''' <summary>
''' The SAT download screen, in-process under Xvfb. No test clicks Descargar with complete data:
''' that navigates to SAT's portal.
''' </summary>
<Collection("Globales de modCFD")>
Public Class DescargaTests
    Private Function Abrir(ByVal sIni As String) As frmUT_DescargaCFDIs
        modCFD.sArchivoIni = sIni
        modCFD.gsPathApp = Path.GetDirectoryName(sIni) & Path.DirectorySeparatorChar
        Dim f As New frmUT_DescargaCFDIs
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    Private Function Ctl(Of T As Control)(ByVal f As Form, ByVal sNombre As String) As T
        Return CType(f.Controls.Find(sNombre, True)(0), T)
    End Function

    <Fact>
    Public Sub CargaElIniYElPeriodoFijaLasFechas()
        Dim sIni As String = NuevoIni("[ACE]", "Operacion=CFDI-Descarga", "[Datos]", "RFC=aaa010101aaa", "Ejercicio=2024", "Periodo=2",
                                      "[Opciones]", "DescXML_TE=7", "gCIEC=Gua", "dCFDIver=vpro", "Ubic_DescargaCFDI=/tmp/cfdi/")
        Dim f = Abrir(sIni)
        Try
            Assert.Equal("AAA010101AAA", Ctl(Of TextBox)(f, "txRFC").Text)
            Assert.Equal(7, f.cbTiempoEspera.SelectedValue)
            Assert.Equal(2024, f.cbEjercicio.SelectedValue)
            Assert.Equal(0, f.cbTipoDescarga.SelectedIndex)
            Assert.True(f.chkGuardarContra.Checked)
            Assert.True(f.chkVerProceso.Checked)
            Assert.Equal("/tmp/cfdi/", Ctl(Of TextBox)(f, "txUbicDescarga").Text)
            Assert.Equal("1 de febrero de 2024", Ctl(Of TextBox)(f, "txInicio").Text)
            Assert.Equal("29 de febrero de 2024", Ctl(Of TextBox)(f, "txFinal").Text)

            f.cbPeriodo.SelectedValue = 4
            Assert.Equal("1 de abril de 2024", Ctl(Of TextBox)(f, "txInicio").Text)
            Assert.Equal("30 de abril de 2024", Ctl(Of TextBox)(f, "txFinal").Text)
            f.cbEjercicio.SelectedValue = 2023
            Assert.Equal(4, f.cbPeriodo.SelectedValue)
            Assert.Equal("30 de abril de 2023", Ctl(Of TextBox)(f, "txFinal").Text)
        Finally
            f.Close()
        End Try
        Assert.Equal("T", Leer(sIni, "ACE", "PROCESO"))
    End Sub

    <Fact>
    Public Sub SinContrasenyaNiRfcNoDescarga()
        Dim f = Abrir(NuevoIni("[ACE]", "Operacion=CFDI-Descarga", "[Datos]", "Ejercicio=2024", "Periodo=1"))
        Try
            Dim lbEstado = Ctl(Of Label)(f, "lbEstado")
            Ctl(Of Button)(f, "cmdDescargar").PerformClick()
            Assert.Equal("Debe de proporcionar la contraseña para conectarse al SAT", lbEstado.Text)
            Ctl(Of TextBox)(f, "txCIEC").Text = "clave"
            Ctl(Of Button)(f, "cmdDescargar").PerformClick()
            Assert.Equal("Debe de proporcionar el RFC de la empresa", lbEstado.Text)
            Assert.Equal("", Leer(modCFD.sArchivoIni, "ACE", "PROCESO"))
            Assert.True(Ctl(Of Button)(f, "cmdDescargar").Enabled)
        Finally
            f.Close()
        End Try
    End Sub

    <Fact>
    Public Sub InicioPosteriorAlFinalNoDescarga()
        Dim f = Abrir(NuevoIni("[ACE]", "Operacion=CFDI-Descarga", "[Datos]", "RFC=AAA010101AAA", "Ejercicio=2024", "Periodo=13",
                               "FechaInicio=2024-05-10", "FechaFinal=2024-05-01"))
        Try
            Assert.Equal("La fecha inicial (10 de mayo de 2024) es posterior a la final (1 de mayo de 2024)", Ctl(Of Label)(f, "lbEstado").Text)
            Assert.False(Ctl(Of Button)(f, "cmdDescargar").Enabled)
        Finally
            f.Close()
        End Try
    End Sub

    <Fact>
    Public Sub RangoDeFechasMueveElFinalTrasElInicio()
        Dim f = Abrir(NuevoIni("[ACE]", "Operacion=CFDI-Descarga", "[Datos]", "Ejercicio=2024", "Periodo=13",
                               "FechaInicio=2024-05-01", "FechaFinal=2024-05-10"))
        Try
            Dim txInicio = Ctl(Of TextBox)(f, "txInicio")
            Assert.True(Ctl(Of Button)(f, "cmdDescargar").Enabled)
            txInicio.Text = "20/05/2024"
            Dim e As New CancelEventArgs
            f.GetType().GetMethod("txCC_Num_Validating", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(f, {txInicio, e})
            Assert.False(e.Cancel)
            Assert.Equal("20 de mayo de 2024", txInicio.Text)
            Assert.Equal("20 de mayo de 2024", Ctl(Of TextBox)(f, "txFinal").Text)
        Finally
            f.Close()
        End Try
    End Sub

    <Fact>
    Public Sub SoloElRangoDeFechasSeEscribe()
        Dim f = Abrir(NuevoIni("[ACE]", "Operacion=CFDI-Descarga", "[Datos]", "Ejercicio=2024", "Periodo=13",
                               "FechaInicio=2024-05-01", "FechaFinal=2024-05-10"))
        Try
            Assert.False(Ctl(Of TextBox)(f, "txInicio").ReadOnly)
            Assert.False(Ctl(Of TextBox)(f, "txFinal").ReadOnly)
            f.cbPeriodo.SelectedValue = 4
            Assert.True(Ctl(Of TextBox)(f, "txInicio").ReadOnly)
            Assert.True(Ctl(Of TextBox)(f, "txFinal").ReadOnly)
        Finally
            f.Close()
        End Try
    End Sub
End Class
