Imports System.Text.RegularExpressions

''' <summary>Jobs 8-11 and 14: one table's orders, the screen's configuration and its templates, products not monitored, WebForm1.</summary>
Public Class PantallasTests

    <Fact>
    Public Sub ComandasDeUnaMesa_ListaLasMesasAbiertasYMuestraLasComandasDeLaElegida()
        Dim mesa As Integer = NuevaMesa()
        ' The order is 9 minutes old with a second product, Flan, at num + 2.
        Dim num As Integer = NuevaComanda(mesa, 9, 1, 1, 4)
        Consulta("UPDATE Comandas SET Servida = @p0 WHERE IdComanda = @p1", Now.AddMinutes(-2), num + 2)
        Dim p As Pantalla = PantallaDe("unamesa", mesa)
        p.Abre("ComandasDeUnaMesa.aspx")
        Assert.Contains("<option value=""" & mesa & """>T" & mesa & "</option>", p.Html)
        ' The list must contain the new table and table 3 but not table 1.
        Assert.Contains("<option value=""3"">M3</option>", p.Html)
        Assert.DoesNotContain("<option value=""1"">M1</option>", p.Html)
        ' Posting __EVENTTARGET as the dropdown's name stands in for its auto-postback when a
        ' table is chosen.
        p.Envia("__EVENTTARGET", "ctl00$Contenido$MesasList", "ctl00$Contenido$MesasList", CStr(mesa))
        For Each texto As String In {"<h3>Comanda No. " & num & "</h3>", "Lleva 9 min(s)", "idComanda=""" & (num + 1) & """>Tacos al pastor", "<tr class=""servido""><td>1</td><td idComanda=""" & (num + 2) & """>Flan"}
            Assert.Contains(texto, p.Html)
        Next
        ' Only one order card may be rendered for the chosen table.
        Assert.Equal(1, Regex.Matches(p.Html, "col-md-4 col-lg-3""><").Count)
        Consulta("UPDATE Comandas SET Servida = @p0 WHERE IdComanda = @p1", Now.AddMinutes(-1), num + 1)
        p.Envia("__EVENTTARGET", "ctl00$Contenido$MesasList", "ctl00$Contenido$MesasList", CStr(mesa))
        ' With the order 9 minutes old and the tacos served 1 minute ago, the served time shows as
        ' 9 − 1 = 8 minutes.
        Assert.Contains("Tardó 8 min(s)", p.Html)

        Configura(p, 15, "0")
        p.Abre("Default.aspx")
        p.Abre("ComandasDeUnaMesa.aspx")
        p.Envia("__EVENTTARGET", "ctl00$Contenido$MesasList", "ctl00$Contenido$MesasList", CStr(mesa))
        ' Parameter 15 = "0" removes the course headings on this page too, as on the main display.
        Assert.DoesNotContain("<h4 class=""tiempo"">", p.Html)
        Assert.Contains("<table class=""table""><tr class=""", p.Html)
    End Sub

    <Fact>
    Public Sub Configuracion_GuardaLosParametrosDeLaPantalla()
        Dim p As New Pantalla("configuracion")
        p.Ingresa("1234")
        p.Abre("Configuracion.aspx")
        Assert.Contains("Nombre del Servidor de esta Comandera: configuracion", p.Html)
        Assert.Contains("idgrupo=""2""><div class=""checkbox""><label><input type=""checkbox"" name=""Productos"" value=""1"" />Tacos al pastor", p.Html)
        ' Repeated fields are posted once per value. The two Cajas values are stored as "[1][2]",
        ' the absent despliegaMesero as "0" and OrdenAscendente as "ASC".
        p.Envia("tiempoAmarillo", "120", "Cajas", "1", "Cajas", "2", "Grupos", "2", "Productos", "3", "despliegaMesero", Nothing, "Orden", "OrdenAscendente", "ParColorFondo", "#000000", "Guardar", "Guardar")
        Dim esperados As New Dictionary(Of Integer, String) From {{2, "120"}, {4, "[1][2]"}, {5, "[2]"}, {20, "[3]"}, {14, "0"}, {13, "1"}, {30, "#000000"}, {33, "ASC"}}
        For Each e As KeyValuePair(Of Integer, String) In esperados
            Assert.Equal(e.Value, Consulta("SELECT Valor FROM Comanderas_Configuracion WHERE Maquina = @p0 AND IdParametro = @p1", p.Id, e.Key))
        Next
        Assert.Contains("value=""1"" checked  />Caja Principal", p.Html)
        ' Once group 2 is selected, Tacos al pastor, listed under group 2 earlier on this page, is
        ' no longer offered among the individual products.
        Assert.DoesNotContain(">Tacos al pastor", p.Html)
        Assert.Contains("value=""3"" checked  />Agua de horchata", p.Html)
    End Sub

    <Fact>
    Public Sub Configuracion_GuardadaCambiaLoQueMuestraLaComandera()
        Dim mesa As Integer = NuevaMesa()
        Dim num As Integer = NuevaComanda(mesa, 1, 1, 1)
        Dim p As New Pantalla("configuraycomandera")
        p.Ingresa("1234")
        Assert.Null(p.ClaseDeComanda(num))
        p.Abre("Configuracion.aspx")
        ' Setting the caja to the table's id and the group to 2 makes the hidden order appear. The
        ' compact header renders it as one red line "M:T<table>,<waiter>,1m".
        p.Envia("Cajas", CStr(mesa), "Grupos", "2", "encabezadoCompacto", "on", "Guardar", "Guardar")
        p.Abre("Default.aspx")
        Assert.Contains("<p class=""rojo"">M:T" & mesa & ",Ana L&#243;pez,1m</p>", p.Html)
    End Sub

    <Fact>
    Public Sub ConfiguracionTipo_SeGuardaConNombreYSeCargaEnOtraPantalla()
        Dim nombre As String = "Plantilla " & Nuevo()
        Dim a As New Pantalla("plantilla-a")
        a.Ingresa("1234")
        a.Abre("Configuracion.aspx")
        a.Envia("tiempoRojo", "777", "nombreConfiguracion", nombre, "guardarConfiguracionTipo", "Guardar como")
        ' A named template also holds 33 rows.
        Assert.Equal(33, CInt(Consulta("SELECT COUNT(*) FROM Comanderas_Configuracion_Tipo WHERE Nombre = @p0", nombre)))
        Assert.Contains("<option value=""" & nombre & """>" & nombre & "</option>", a.Html)
        a.Envia("tiempoRojo", "888", "nombreConfiguracion", nombre, "guardarConfiguracionTipo", "Guardar como")
        ' Saving again under the same name must keep 33 rows, so the template is overwritten
        ' rather than duplicated.
        Assert.Equal(33, CInt(Consulta("SELECT COUNT(*) FROM Comanderas_Configuracion_Tipo WHERE Nombre = @p0", nombre)))

        Dim b As New Pantalla("plantilla-b")
        b.Ingresa("1234")
        b.Abre("Configuracion.aspx")
        ' Loading the template on another screen copies its values into that screen's
        ' configuration. Parameter 3 (tiempoRojo) becomes the last saved 888 and the form shows
        ' it.
        b.Envia("configuracionesTipo", nombre, "leerConfiguracionTipo", "Cargar")
        Assert.Equal("888", Consulta("SELECT Valor FROM Comanderas_Configuracion WHERE Maquina = @p0 AND IdParametro = 3", b.Id))
        Assert.Contains("value=""888"" name=""tiempoRojo""", b.Html)
    End Sub

    <Fact>
    Public Sub ConfiguracionTipo_SinNombreNoGuardaNadaYUnaInexistenteNoCambiaNada()
        Dim p As New Pantalla("plantilla-vacia")
        p.Ingresa("1234")
        p.Abre("Configuracion.aspx")
        Dim antes As Integer = CInt(Consulta("SELECT COUNT(*) FROM Comanderas_Configuracion_Tipo"))
        ' With an empty name nothing is saved: neither a template nor the posted tiempoRojo. The
        ' screen keeps the "-1" it had after sign-in.
        p.Envia("tiempoRojo", "555", "nombreConfiguracion", "", "guardarConfiguracionTipo", "Guardar como")
        Assert.Equal(antes, CInt(Consulta("SELECT COUNT(*) FROM Comanderas_Configuracion_Tipo")))
        Assert.Equal("-1", Consulta("SELECT Valor FROM Comanderas_Configuracion WHERE Maquina = @p0 AND IdParametro = 3", p.Id))
        ' Loading a template name that does not exist leaves the configuration unchanged.
        p.Envia("configuracionesTipo", "No existe", "leerConfiguracionTipo", "Cargar")
        Assert.Equal("-1", Consulta("SELECT Valor FROM Comanderas_Configuracion WHERE Maquina = @p0 AND IdParametro = 3", p.Id))
    End Sub

    <Fact>
    Public Sub ProductosNoMonitoreados_GuardaLaSeleccionYActualizaLosSirve()
        Dim producto As Integer = Nuevo()
        Consulta("INSERT INTO Productos VALUES (@p0, 'Tortillas', 2, 0)", producto)
        Dim p As New Pantalla("nomonitoreados")
        p.Abre("ProductosNoMonitoreados.aspx")
        Assert.Contains("value=""" & producto & """ />Tortillas", p.Html)
        Assert.DoesNotContain(">Enchiladas<", p.Html)
        p.Envia("Productos", CStr(producto), "GuardaPNM", "Guardar")
        Assert.Contains("Productos actualizados correctamente !!!", p.Html)
        ' After saving, the table must hold exactly one row, and it must be the new product.
        Assert.Equal(producto, CInt(Consulta("SELECT MIN(IdProducto) FROM Comanderas_ProductosNoMonitoreados")))
        Assert.Equal(1, CInt(Consulta("SELECT COUNT(*) FROM Comanderas_ProductosNoMonitoreados")))
        p.Abre("ProductosNoMonitoreados.aspx")
        Assert.Contains("value=""" & producto & """ checked  />Tortillas", p.Html)

        Dim mesa As Integer = NuevaMesa()
        Dim num As Integer = NuevaComanda(mesa, 1, 1, 1, producto)
        ' The "Aviso" call also serves the order's non-monitored product (num + 2). The monitored
        ' product (num + 1) stays unserved.
        p.Actualiza(0, "Aviso", 0, 0)
        Assert.IsType(Of DateTime)(Consulta("SELECT Servida FROM Comandas WHERE IdComanda = @p0", num + 2))
        Assert.IsType(Of DBNull)(Consulta("SELECT Servida FROM Comandas WHERE IdComanda = @p0", num + 1))
        p.Abre("ProductosNoMonitoreados.aspx")
        ' Posting no Productos value clears the list completely.
        p.Envia("Productos", Nothing, "GuardaPNM", "Guardar")
        Assert.Contains("Productos actualizados correctamente !!!", p.Html)
        Assert.Equal(0, CInt(Consulta("SELECT COUNT(*) FROM Comanderas_ProductosNoMonitoreados")))
    End Sub

    <Fact>
    Public Sub WebForm1_MuestraLaPaginaVacia()
        Dim p As New Pantalla("webform1")
        ' Abre returns the page's HTML. The body must hold only whitespace.
        Assert.Matches("<body>\s*</body>", p.Abre("WebForm1.aspx"))
    End Sub
End Class
