Imports ZalriLio

Public Class InicioTests
    <Fact>
    Public Sub OperacionDesconocidaSeReportaEnElIni()
        Dim sIni As String = NuevoIni("[ACE]", "Operacion=Inexistente")
        Ejecutar(sIni)
        Assert.Equal("No se reconoce la operación: ""Inexistente""", Leer(sIni, "ACE", "ERR"))
        Assert.Equal("E", Leer(sIni, "ACE", "Proceso"))
        Assert.Equal("EX", Leer(Path.Combine(Path.GetDirectoryName(sIni), "ACExpress.ini"), "Net400", "Inst"))
    End Sub

    <Fact>
    Public Sub OperacionVaciaSeReportaEnElIni()
        Dim sIni As String = NuevoIni("[ACE]", "NomArchivo=F1")
        Ejecutar(sIni)
        Assert.Equal("No se reconoce la operación: """"", Leer(sIni, "ACE", "ERR"))
    End Sub
End Class

Public Class IniTests
    <Fact>
    Public Sub ValorConAcentosSeLeeCompleto()
        Dim sIni As String = NuevoIni("; comentario", "[Otro]", "Clave=1")
        telviRex_Comun.pfwIni_Guardar(sIni, "Emisor", "Nombre", "Ñandú Técnica, S.A.")
        Assert.True(telviRex_Comun.pfwIni_Guardar(sIni, "Emisor", "Regimen", "601", True))
        Assert.Equal("Ñandú Técnica, S.A.", telviRex_Comun.pfwIni_Leer(sIni, "emisor", "NOMBRE"))
        Assert.Equal("1", telviRex_Comun.pfwIni_Leer(sIni, "Otro", "Clave"))
        Assert.StartsWith("; comentario", File.ReadAllText(sIni))
    End Sub

    <Fact>
    Public Sub ClaveFaltanteDaElValorPorOmision()
        Dim sIni As String = NuevoIni("[ACE]", "Operacion=PDF")
        Assert.Equal("Crea", telviRex_Comun.pfwIni_Leer(sIni, "ACE", "PDF", "Crea"))
        Assert.Equal("", telviRex_Comun.pfwIni_Leer(sIni, "Nada", "PDF"))
        Assert.Equal("x", telviRex_Comun.pfwIni_Leer(Path.Combine(Path.GetDirectoryName(sIni), "no.ini"), "ACE", "PDF", "x"))
    End Sub

    <Fact>
    Public Sub NothingBorraLaClave()
        Dim sIni As String = NuevoIni("[ACE]", "Operacion=PDF", "PDF=Crea")
        telviRex_Comun.pfwIni_Guardar(sIni, "ACE", "Operacion", Nothing)
        Assert.Equal("", telviRex_Comun.pfwIni_Leer(sIni, "ACE", "Operacion"))
        Assert.Equal("Crea", telviRex_Comun.pfwIni_Leer(sIni, "ACE", "PDF"))
    End Sub

    <Fact>
    Public Sub ValorLargoSeGuardaEnPartesYSeUne()
        Dim sIni As String = NuevoIni("[CFDI]")
        Dim sValor As String = String.Concat(Enumerable.Repeat("Sello€ñ0123456789", 150))
        Assert.True(telviRex_Comun.pfwIni_GuardarGrupo(sIni, "CFDI", "Sello", sValor, 1000))
        Assert.InRange(telviRex_Comun.pfwIni_Leer(sIni, "CFDI", "Sello").Length, 1, 1000)
        Assert.NotEqual("", telviRex_Comun.pfwIni_Leer(sIni, "CFDI", "Sello_2"))
        Assert.Equal(sValor, telviRex_Comun.pfwIni_LeerGrupo(sIni, "CFDI", "Sello"))
    End Sub

    <Fact>
    Public Sub ValorMasCortoNoArrastraLasPartesDelAnterior()
        Dim sIni As String = NuevoIni("[CFDI]")
        Assert.True(telviRex_Comun.pfwIni_GuardarGrupo(sIni, "CFDI", "Sello", New String("x"c, 3000), 1000))
        Assert.True(telviRex_Comun.pfwIni_GuardarGrupo(sIni, "CFDI", "Sello", "corto", 1000))
        Assert.Equal("corto", telviRex_Comun.pfwIni_LeerGrupo(sIni, "CFDI", "Sello"))
    End Sub
End Class
