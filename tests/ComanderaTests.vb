Imports System.Text.RegularExpressions

''' <summary>Jobs 1-7, 12 and 13: sign-in, the display, its clicks through ComanderaWeb.asmx and the status bar.</summary>
Public Class ComanderaTests

    <Fact>
    Public Sub Ingreso_ConClaveValida_CreaLaConfiguracionYLlevaALaComandera()
        ' A new screen signs in with a valid key, which must leave exactly 33 configuration rows
        ' for its machine. The same count is used for a saved template in PantallasTests, which
        ' suggests one row per parameter.
        Dim p As New Pantalla("ingreso")
        p.Ingresa("1234")
        Assert.Equal("/Default.aspx", p.Url.AbsolutePath)
        Assert.Equal(33, CInt(Consulta("SELECT COUNT(*) FROM Comanderas_Configuracion WHERE Maquina = @p0", p.Id)))
        Assert.Contains(">ingreso</span>", p.Html)
    End Sub

    <Fact>
    Public Sub Ingreso_ConClaveIncorrectaODeEmpleadoInactivo_DiceClaveIncorrecta()
        ' Both keys must leave the browser on the sign-in page with the same message, so a wrong
        ' key and an inactive employee's key give identical feedback.
        For Each clave As String In {"0000", "9999"}
            Dim p As New Pantalla("clave" & clave)
            p.Ingresa(clave)
            Assert.Equal("/Ingreso.aspx", p.Url.AbsolutePath)
            Assert.Contains("Clave incorrecta !!!", p.Html)
        Next
    End Sub

    <Fact>
    Public Sub Ingreso_BorraLasComandasTerminadasMasViejasQueLaRetencion()
        Dim p As New Pantalla("purga")
        Dim mesa As Integer = NuevaMesa()
        p.Abre("Ingreso.aspx")
        ' The two finished orders are 13 hours and 1 hour old. After sign-in, SUM(NumComanda) = 2
        ' means only the newer row (number 2) survived. If both had stayed the sum would be 3, and
        ' if neither stayed the NULL result would make CInt throw.
        Consulta("INSERT INTO Comanderas_ComandasTerminadas VALUES (@p0, 1, @p1), (@p0, 2, @p2)", mesa, Now.AddHours(-13), Now.AddHours(-1))
        p.PonCookie()
        p.Envia("Password", "5678", "Adelante", "Adelante")
        Assert.Equal(2, CInt(Consulta("SELECT SUM(NumComanda) FROM Comanderas_ComandasTerminadas WHERE IdMesa = @p0", mesa)))
    End Sub

    <Fact>
    Public Sub PaginasDeLaComandera_SinSesion_VanAIngreso()
        Dim p As New Pantalla("sinsesion")
        p.PonCookie()
        ' Without a session, each display page must redirect to the sign-in page rather than
        ' render.
        For Each pagina As String In {"Default.aspx", "ComandasDeUnaMesa.aspx"}
            p.Abre(pagina)
            Assert.Equal("/Ingreso.aspx", p.Url.AbsolutePath)
        Next
    End Sub

    <Fact>
    Public Sub Comandera_MuestraLaComandaConSuEncabezadoYSusProductosPorTiempo()
        Dim mesa As Integer = NuevaMesa(2)
        ' The test assumes each product row's IdComanda follows the returned order number in
        ' sequence (num + 1, num + 2, ...). The assertions below address rows that way. The second
        ' argument appears as the order's age: 2 here renders "Lleva 2 min(s)".
        Dim num As Integer = NuevaComanda(mesa, 2, 1, 1, 4)
        ' The modifiers hold a CRLF and an angle-bracketed word. The expected output shows the
        ' line break turned into <br> and the brackets HTML-encoded after the product name.
        Consulta("UPDATE Comandas SET Modificadores = @p0, NumCheque = 77 WHERE IdComanda = @p1", "Sin cebolla" & vbCrLf & "Extra <salsa>", num + 1)
        ' The second product is moved to course 2 and marked served. It should therefore appear
        ' under its own "Tiempo 2" heading with the "servido" row class.
        Consulta("UPDATE Comandas SET Tiempo = 2, Servida = @p0 WHERE IdComanda = @p1", Now, num + 2)
        Dim p As Pantalla = PantallaDe("comandera", mesa)
        Assert.Equal("unaComanda", p.ClaseDeComanda(num))
        For Each texto As String In {"<h3>Mesa T" & mesa & "</h3>", "<h3>Comanda No. " & num & "</h3>", "<h4>Ana L&#243;pez</h4>", "Lleva 2 min(s)", "Cheque no. 77", "*** Pagada ***",
                                     "<h4 class=""tiempo"">Tiempo 1</h4>", "Tacos al pastor<br>Sin cebolla<br>Extra &lt;salsa&gt;", "<h4 class=""tiempo"">Tiempo 2</h4>",
                                     "<tr class=""servido""><td>1</td><td idComanda=""" & (num + 2) & """>Flan", ".servido td { background-color: #FFFFFF; color: #008000; font-size: 14px; }",
                                     "location.reload(); }, 15000);", "var cuantoFalta = 15;"}
            Assert.Contains(texto, p.Html)
        Next
        ' Parameter 15 set to "0" must drop the per-course headings. Unserved rows then render
        ' with an empty class attribute directly inside the table.
        Configura(p, 15, "0")
        p.Abre("Default.aspx")
        Assert.DoesNotContain("<h4 class=""tiempo"">", p.Html)
        Assert.Contains("<table class=""table""><tr class=""""><td>1</td><td idComanda=""" & (num + 1) & """>Tacos al pastor", p.Html)
    End Sub

    <Fact>
    Public Sub Comandera_ColoreaPorLosTiemposAmarilloYRojo()
        Dim mesa As Integer = NuevaMesa()
        ' The orders are 1, 8 and 20 minutes old. With the default thresholds these fall into no
        ' alert, the yellow "alerta" class and the red "tarde" class respectively. The red one
        ' also gets a red elapsed-time heading.
        Dim aTiempo As Integer = NuevaComanda(mesa, 1, 1, 1), amarilla As Integer = NuevaComanda(mesa, 8, 1, 1), roja As Integer = NuevaComanda(mesa, 20, 1, 1)
        Dim p As Pantalla = PantallaDe("colores", mesa)
        Assert.Equal("unaComanda", p.ClaseDeComanda(aTiempo))
        Assert.Equal("unaComanda alerta", p.ClaseDeComanda(amarilla))
        Assert.Equal("unaComanda tarde", p.ClaseDeComanda(roja))
        Assert.Contains("<h4 class=""rojo"">Lleva 20 min(s)</h4>", p.Html)
    End Sub

    <Fact>
    Public Sub Comandera_FiltraPorCajaGrupoYProducto()
        Dim mesa As Integer = NuevaMesa(), otraMesa As Integer = NuevaMesa()
        Dim num As Integer = NuevaComanda(mesa, 1, 1, 1, 3, 6)
        Dim otra As Integer = NuevaComanda(otraMesa, 1, 1, 1)
        ' Parameter 5 is the group list and 20 the product list, both in bracketed form as stored
        ' by the configuration page. The configuration page places Tacos al pastor in group 2 and
        ' lists Agua de horchata as product 3, so each passes one filter. The row after them must
        ' be hidden.
        Dim p As Pantalla = PantallaDe("filtros", mesa, 5, "[2]", 20, "[3]")
        Assert.Contains("idComanda=""" & (num + 1) & """>Tacos al pastor", p.Html)
        Assert.Contains("idComanda=""" & (num + 2) & """>Agua de horchata", p.Html)
        Assert.DoesNotContain("idComanda=""" & (num + 3) & """", p.Html)
        ' ClaseDeComanda returns Nothing when the order is not on the page. The other table's
        ' order must be filtered out here.
        Assert.Null(p.ClaseDeComanda(otra))
    End Sub

    <Fact>
    Public Sub Comandera_SoloEnviadasYParaLlevarSegunLaConfiguracion()
        Dim mesa As Integer = NuevaMesa()
        ' The orders differ only in the third argument, 0 versus 2. The default configuration
        ' shows the first and hides the second.
        Dim encabezada As Integer = NuevaComanda(mesa, 1, 0, 1), paraLlevar As Integer = NuevaComanda(mesa, 1, 2, 1)
        Dim p As Pantalla = PantallaDe("quehizo", mesa)
        Assert.NotNull(p.ClaseDeComanda(encabezada))
        Assert.Null(p.ClaseDeComanda(paraLlevar))
        ' Turning parameters 19 and 16 on swaps which of the two orders is visible.
        Configura(p, 19, "1", 16, "1")
        p.Abre("Default.aspx")
        Assert.Null(p.ClaseDeComanda(encabezada))
        Assert.NotNull(p.ClaseDeComanda(paraLlevar))
    End Sub

    <Fact>
    Public Sub Comandera_OtroServidor_ReescribeLaConexionYSigueLeyendo()
        Dim mesa As Integer = NuevaMesa()
        Dim num As Integer = NuevaComanda(mesa, 1, 1, 1)
        Dim p As Pantalla = PantallaDe("servidor", mesa)
        Dim sinSesion As New Pantalla("servidor-sinsesion")
        sinSesion.PonCookie()
        sinSesion.Abre("Default.aspx?Servidor=otro")
        p.Abre("Default.aspx?Servidor=127.0.0.1")
        p.Abre("Default.aspx")
        Assert.NotNull(p.ClaseDeComanda(num))
        Assert.Contains(">servidor</span> 127.0.0.1</p>", p.Html)
    End Sub

    <Fact>
    Public Sub Actualiza_UnProductoYLuegoLosPendientesDelEncabezado_LosSirveYTerminaLaComanda()
        Dim mesa As Integer = NuevaMesa()
        Dim num As Integer = NuevaComanda(mesa, 2, 0, 1, 2, 4)
        Dim p As Pantalla = PantallaDe("servir", mesa)
        ' Serving a single product returns an empty string serialized as JSON inside the "d"
        ' wrapper. The row's QueHizo becomes 6 and a ProductosListos row is added. The order is
        ' not finished because two products remain unserved.
        Assert.Contains("{""d"":""\""\""""}", p.Actualiza(num + 1, "", num, mesa))
        Assert.Equal(6, CInt(Consulta("SELECT QueHizo FROM Comandas WHERE IdComanda = @p0", num + 1)))
        Assert.Equal(1, CInt(Consulta("SELECT COUNT(*) FROM Comanderas_ProductosListos WHERE IdComanda = @p0", num + 1)))
        Assert.Equal(0, CInt(Consulta("SELECT COUNT(*) FROM Comanderas_ComandasTerminadas WHERE IdMesa = @p0", mesa)))
        p.Abre("Default.aspx")
        Assert.Contains("<tr class=""servido""><td>1</td><td idComanda=""" & (num + 1) & """>", p.Html)

        ' A zero product id with a comma-separated list serves exactly those rows. Once no row of
        ' the order has a NULL Servida, the order is recorded as finished for its table and
        ' disappears from the display.
        p.Actualiza(0, (num + 2) & "," & (num + 3), num, mesa)
        Assert.Equal(0, CInt(Consulta("SELECT COUNT(*) FROM Comandas WHERE NumComanda = @p0 AND Servida IS NULL", num)))
        Assert.Equal(1, CInt(Consulta("SELECT COUNT(*) FROM Comanderas_ComandasTerminadas WHERE IdMesa = @p0 AND NumComanda = @p1", mesa, num)))
        p.Abre("Default.aspx")
        Assert.Null(p.ClaseDeComanda(num))
    End Sub

    <Fact>
    Public Sub Actualiza_ConListaVacia_SirveLaComandaEnteraYSinComandaNoHaceNada()
        Dim mesa As Integer = NuevaMesa()
        Dim num As Integer = NuevaComanda(mesa, 2, 1, 1, 2)
        Dim p As New Pantalla("entera")
        ' An empty list with an order number serves the whole order: both products become listos
        ' and one finished row is written.
        p.Actualiza(0, "", num, mesa)
        Assert.Equal(0, CInt(Consulta("SELECT COUNT(*) FROM Comandas WHERE NumComanda = @p0 AND Servida IS NULL", num)))
        Assert.Equal(2, CInt(Consulta("SELECT COUNT(*) FROM Comanderas_ProductosListos WHERE IdComanda IN (@p0, @p1)", num + 1, num + 2)))
        Assert.Equal(1, CInt(Consulta("SELECT COUNT(*) FROM Comanderas_ComandasTerminadas WHERE IdMesa = @p0", mesa)))
        ' Order number 0 is the no-op case and answers "No hizo nada".
        Assert.Contains("No hizo nada", p.Actualiza(0, "", 0, mesa))
    End Sub

    <Fact>
    Public Sub Actualiza_AProduccion_MarcaLaComandaYQuitaElBoton()
        Dim mesa As Integer = NuevaMesa()
        Dim num As Integer = NuevaComanda(mesa, 1, 0, 1)
        ' Parameter 23 = "1" makes each unsent order show an "aProduccion" button in its header.
        Dim p As Pantalla = PantallaDe("produccion", mesa, 23, "1")
        Assert.Matches("comanda=""" & num & """ class=""unaComanda""><h4><button name=""aProduccion""", p.Html)
        ' After the send-to-production flag, rows get QueHizo 6 and an EnProduccion date. The
        ' order then carries the "enProduccion" class and loses its button.
        p.Actualiza(0, "", num, mesa, enviaAProduccion:=1)
        Assert.Equal(6, CInt(Consulta("SELECT QueHizo FROM Comandas WHERE NumComanda = @p0 AND EnProduccion IS NOT NULL", num)))
        p.Abre("Default.aspx")
        Assert.Equal("unaComanda enProduccion", p.ClaseDeComanda(num))
        Assert.DoesNotContain("aProduccion", p.Html)
    End Sub

    <Fact>
    Public Sub Comandera_FiltraEnProduccionONo()
        Dim mesa As Integer = NuevaMesa()
        Dim enProduccion As Integer = NuevaComanda(mesa, 1, 6, 1), sinProduccion As Integer = NuevaComanda(mesa, 1, 1, 1)
        Consulta("UPDATE Comandas SET EnProduccion = @p0 WHERE NumComanda = @p1", Now, enProduccion)
        ' Parameter 24 = "1" shows only orders already in production. Switching it off and setting
        ' 25 = "1" shows only those not yet in production.
        Dim p As Pantalla = PantallaDe("soloproduccion", mesa, 24, "1")
        Assert.NotNull(p.ClaseDeComanda(enProduccion))
        Assert.Null(p.ClaseDeComanda(sinProduccion))
        Configura(p, 24, "0", 25, "1")
        p.Abre("Default.aspx")
        Assert.Null(p.ClaseDeComanda(enProduccion))
        Assert.NotNull(p.ClaseDeComanda(sinProduccion))
    End Sub

    <Fact>
    Public Sub Actualiza_Terminar_QuitaLaComandaTerminadaYLasRetenidasDeMas()
        Dim mesa As Integer = NuevaMesa()
        Dim num As Integer = NuevaComanda(mesa, 3, 1, 1)
        ' With parameter 28 = "1", a fully served order stays on screen with a "Terminar" header
        ' instead of vanishing.
        Dim p As Pantalla = PantallaDe("terminar", mesa, 28, "1")
        p.Actualiza(0, "", num, mesa)
        ' An extra 20-hour-old finished row checks that terminating also removes old retained rows
        ' for the table, leaving a count of 0.
        Consulta("INSERT INTO Comanderas_ComandasTerminadas VALUES (@p0, 1, @p1)", mesa, Now.AddHours(-20))
        p.Abre("Default.aspx")
        Assert.Contains("<h4 class=""terminada"" name=""terminar"">Terminar</h4>", p.Html)
        p.Actualiza(0, "", num, mesa, terminaComanda:=1)
        Assert.Equal(0, CInt(Consulta("SELECT COUNT(*) FROM Comanderas_ComandasTerminadas WHERE IdMesa = @p0", mesa)))
        p.Abre("Default.aspx")
        Assert.Null(p.ClaseDeComanda(num))
    End Sub

    <Fact>
    Public Sub Actualiza_Aviso_LoMarcaLeido()
        Dim mesa As Integer = NuevaMesa()
        Dim aviso As Integer = Nuevo()
        Consulta("INSERT INTO AvisosAKDS VALUES (@p0, 'Falta la <salsa>', NULL)", aviso)
        Dim p As Pantalla = PantallaDe("aviso", mesa, 26, "1")
        Assert.Matches("idaviso=""" & aviso & """>\s*<h4>Falta la &lt;salsa&gt;</h4>", p.Html)
        ' The literal "Aviso" as the list argument marks the given notice as read by setting its
        ' Leido date. The notice, shown HTML-encoded, then leaves the page.
        p.Actualiza(aviso, "Aviso", 0, 0)
        Assert.IsType(Of DateTime)(Consulta("SELECT Leido FROM AvisosAKDS WHERE IdAvisoKDS = @p0", aviso))
        p.Abre("Default.aspx")
        Assert.DoesNotContain("idaviso=""" & aviso & """", p.Html)
    End Sub

    <Fact>
    Public Sub BarraDeEstado_MuestraVersionCuentaRegresivaTiemposYPantalla()
        ' Parameter 1 = "125" renders in the countdown as 02:05, that is 125 seconds = 2 minutes 5
        ' seconds. The default script shows 15 and 15000 ms.
        Dim p As Pantalla = PantallaDe("barra", NuevaMesa(), 1, "125")
        For Each texto As String In {"Versión: 1.23", " - " & Now.Year, "<span class=""text-info"" id=""falta"">02:05</span>", "Máximo: ", " mins", "href=""ComandasDeUnaMesa.aspx""", ">barra</span>"}
            Assert.Contains(texto, p.Html)
        Next
    End Sub

    <Fact>
    Public Sub BarraDeEstado_ColoreaElMaximoPorLosTiemposRojoYAmarillo()
        ' Parameter 2 is the yellow threshold and 3 the red one, per the configuration page's
        ' fields. With both at 0 the longest wait label is red. Raising red to 999999 turns it
        ' yellow, and then raising yellow too turns it green.
        Dim p As Pantalla = PantallaDe("barracolores", NuevaMesa(), 2, 0, 3, 0)
        Assert.Matches("id=""ctl00_maximoLbl"" style=""color:Red;"">Máximo: \d+ mins", p.Html)
        Configura(p, 3, 999999)
        p.Abre("Default.aspx")
        Assert.Matches("id=""ctl00_maximoLbl"" style=""color:#FFC107;"">", p.Html)
        Configura(p, 2, 999999)
        p.Abre("Default.aspx")
        Assert.Matches("id=""ctl00_maximoLbl"" style=""color:Green;"">", p.Html)
    End Sub

    <Fact>
    Public Sub ServicioWeb_HelloWorldYListaDeCochesResponden()
        Dim p As New Pantalla("servicio")
        ' A JSON call wraps the result in a "d" property, while the SOAP call at the service root
        ' returns a HelloWorldResult element.
        Assert.Equal("{""d"":""HelloWorld""}", p.Llama("ComanderaWeb.asmx/HelloWorld", "{}", "application/json"))
        Assert.Contains("Compañía 2", p.Llama("ComanderaWeb.asmx/ListaDeCoches", "{}", "application/json"))
        Dim soap As String = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><HelloWorld xmlns=""http://tempuri.org/"" /></soap:Body></soap:Envelope>"
        Assert.Contains("<HelloWorldResult>HelloWorld</HelloWorldResult>", p.Llama("ComanderaWeb.asmx", soap, "text/xml; charset=utf-8"))
    End Sub
End Class
