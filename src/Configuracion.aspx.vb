Imports System.Web.UI.WebControls.ListItem

''' <summary>
''' Page that lets one machine edit its stored display parameters and manage named template
''' configurations. Every request reads the machine id from the WBUUID cookie. On the first request
''' the page loads the template list and fills the controls. Each postback handler writes to the
''' database, then calls Refresca and TraeConfiguracionesTipo so the page shows what is now stored.
''' </summary>
Public Class Configuracion
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Filled from the WBUUID cookie on every request in Page_Load, and stays empty when the cookie
    ''' is absent. Refresca, the product query and both template handlers use it as the machine id.
    ''' </summary>
    Private WBUUID As String = ""
    ''' <summary>
    ''' Holds ready-made HTML option tags, one per template name. Only TraeConfiguracionesTipo
    ''' builds it, and it lives only for this page instance, so every request path that renders the
    ''' page calls that method again.
    ''' </summary>
    Public ConfiguracionesTipo As List(Of String)

    ''' <summary>
    ''' This and the next two fields are set only by Refresca, from parameters 30, 31 and 32, and
    ''' are otherwise empty.
    ''' </summary>
    Public ColorFondo As String = ""
    Public ColorTexto As String = ""
    Public PuntosTexto As String = ""
    Public laVersion As String = My.MySettings.Default.Version
    ''' <summary>
    ''' Inline CSS built by Refresca from the color and size parameters, already attribute-encoded.
    ''' </summary>
    Public EstiloServido As String = ""

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Request.Cookies("WBUUID") IsNot Nothing Then WBUUID = Request.Cookies("WBUUID").Value
        ' The controls are filled only on the first request, so posted values survive into the
        ' click handlers instead of being overwritten by stored ones.
        If Not IsPostBack Then
            TraeConfiguracionesTipo()
            Refresca()
        End If
    End Sub

    Protected Sub Guardar_Click(sender As Object, e As EventArgs) Handles Guardar.Click
        ' When there is no cookie, the machine's own name is used as the key for saving, while
        ' Refresca still reads with WBUUID.
        Dim LaMaquina As String = WBUUID
        If LaMaquina.Length = 0 Then
            LaMaquina = My.Computer.Name
        End If
        ' The default is a single space so that a missing field trims to an empty string. An empty
        ' string gets no brackets below and is stored as empty.
        Dim CajasSelecc As String = " "
        If Request.Form("Cajas") IsNot Nothing Then
            CajasSelecc = Request.Form("Cajas")
        End If
        Dim GruposSelecc As String = " "
        If Request.Form("Grupos") IsNot Nothing Then
            GruposSelecc = Request.Form("Grupos")
        End If
        Dim ProductosSelecc As String = " "
        If Request.Form("Productos") IsNot Nothing Then
            ProductosSelecc = Request.Form("Productos")
        End If

        ' A multi-checkbox post arrives comma separated. For example, "3,7" becomes "3][7" here
        ' and "[3][7]" after wrapping. Refresca then tests membership by searching for "[id]".
        CajasSelecc = Replace(CajasSelecc, ",", "][").Trim
        GruposSelecc = Replace(GruposSelecc, ",", "][").Trim
        ProductosSelecc = Replace(ProductosSelecc, ",", "][").Trim

        If CajasSelecc.Length > 0 Then CajasSelecc = "[" & CajasSelecc & "]"
        If GruposSelecc.Length > 0 Then GruposSelecc = "[" & GruposSelecc & "]"
        If ProductosSelecc.Length > 0 Then ProductosSelecc = "[" & ProductosSelecc & "]"

        ' Each adapter in this page gets its connection string the same way: "Provider=SQLOLEDB;"
        ' is prefixed, and "Integrated Security=True" is rewritten as "Integrated Security=SSPI",
        ' the form the OLE DB provider accepts.
        Dim TacConfiguracion As New ComanderaDataSetTableAdapters.Comanderas_ConfiguracionTableAdapter
        Dim DtConfiguracion As New ComanderaDataSet.Comanderas_ConfiguracionDataTable

        TacConfiguracion.Connection.ConnectionString = "Provider=SQLOLEDB;" & My.MySettings.Default.InfocajaConnectionString.Replace("Integrated Security=True", "Integrated Security=SSPI")

        ' Only existing rows are edited. Each FindByMaquinaIdParametro call below needs a row for
        ' this machine and that parameter id, because a typed-dataset Find returns Nothing when
        ' the key is missing.
        TacConfiguracion.FillByMaquina(DtConfiguracion, LaMaquina)

        'Traemos la informaciond e la máquina con la consulta
        DtConfiguracion.FindByMaquinaIdParametro(LaMaquina, 1).Valor = tiempoActualizacion.Text
        DtConfiguracion.FindByMaquinaIdParametro(LaMaquina, 2).Valor = tiempoAmarillo.Text
        DtConfiguracion.FindByMaquinaIdParametro(LaMaquina, 3).Valor = tiempoRojo.Text
        DtConfiguracion.FindByMaquinaIdParametro(LaMaquina, 4).Valor = CajasSelecc
        DtConfiguracion.FindByMaquinaIdParametro(LaMaquina, 5).Valor = GruposSelecc
        ' Flags are stored as "1" or "0". Refresca turns them back into checkbox state by
        ' comparing with "1".
        DtConfiguracion.FindByMaquinaIdParametro(LaMaquina, 12).Valor = IIf(despliegaMesa.Checked, "1", "0")
        DtConfiguracion.FindByMaquinaIdParametro(LaMaquina, 13).Valor = IIf(despliegaComanda.Checked, "1", "0")
        DtConfiguracion.FindByMaquinaIdParametro(LaMaquina, 14).Valor = IIf(despliegaMesero.Checked, "1", "0")
        DtConfiguracion.FindByMaquinaIdParametro(LaMaquina, 15).Valor = IIf(despliegaTiempo.Checked, "1", "0")
        DtConfiguracion.FindByMaquinaIdParametro(LaMaquina, 16).Valor = IIf(mesasPagadas.Checked, "1", "0")
        DtConfiguracion.FindByMaquinaIdParametro(LaMaquina, 17).Valor = IIf(productosServidos.Checked, "1", "0")
        DtConfiguracion.FindByMaquinaIdParametro(LaMaquina, 18).Valor = IIf(enviarMensaje.Checked, "1", "0")
        DtConfiguracion.FindByMaquinaIdParametro(LaMaquina, 19).Valor = IIf(soloComandasImpresas.Checked, "1", "0")
        DtConfiguracion.FindByMaquinaIdParametro(LaMaquina, 20).Valor = ProductosSelecc
        DtConfiguracion.FindByMaquinaIdParametro(LaMaquina, 21).Valor = IIf(comandasMismoTamanio.Checked, "1", "0")
        DtConfiguracion.FindByMaquinaIdParametro(LaMaquina, 22).Valor = comandasPorRenglon.Text
        DtConfiguracion.FindByMaquinaIdParametro(LaMaquina, 23).Valor = IIf(botonPreparacion.Checked, "1", "0")
        DtConfiguracion.FindByMaquinaIdParametro(LaMaquina, 24).Valor = IIf(soloComandasEnProduccion.Checked, "1", "0")
        DtConfiguracion.FindByMaquinaIdParametro(LaMaquina, 25).Valor = IIf(noComandasEnProduccion.Checked, "1", "0")
        DtConfiguracion.FindByMaquinaIdParametro(LaMaquina, 26).Valor = IIf(avisosDeTiempos.Checked, "1", "0")
        DtConfiguracion.FindByMaquinaIdParametro(LaMaquina, 27).Valor = IIf(encabezadoCompacto.Checked, "1", "0")
        DtConfiguracion.FindByMaquinaIdParametro(LaMaquina, 28).Valor = IIf(comandasTerminadas.Checked, "1", "0")
        DtConfiguracion.FindByMaquinaIdParametro(LaMaquina, 29).Valor = tiempoRetener.Text
        DtConfiguracion.FindByMaquinaIdParametro(LaMaquina, 30).Valor = ParColorFondo.Value
        DtConfiguracion.FindByMaquinaIdParametro(LaMaquina, 31).Valor = ParColorTexto.Value
        DtConfiguracion.FindByMaquinaIdParametro(LaMaquina, 32).Valor = ParPuntosTexto.Value
        ' Stored as "DESC" or "ASC". Refresca checks only for "DESC", so any other value shows as
        ' ascending.
        DtConfiguracion.FindByMaquinaIdParametro(LaMaquina, 33).Valor = IIf(OrdenDescendente.Checked, "DESC", "ASC")

        Response.Write(Server.HtmlEncode(LaMaquina) & "<br>" & Server.HtmlEncode(ParColorTexto.Value) & "</br>")
        ' Only the rows changed above are written back. The page is then rebuilt from the stored
        ' values.
        TacConfiguracion.Update(DtConfiguracion)
        Refresca()
        TraeConfiguracionesTipo()
    End Sub

    Private Sub Refresca()
        Dim Laconfig As New ComanderaClass
        ' The returned array is indexed by the same parameter ids that Guardar_Click uses with
        ' FindByMaquinaIdParametro, so index 1 matches parameter 1, and so on.
        Dim aParmsSrv = Laconfig.LeeConfiguracion(WBUUID)

        nombreMaquina.InnerText = "Nombre del Servidor de esta Comandera: " & WBUUID
        tiempoActualizacion.Text = aParmsSrv(1)
        tiempoAmarillo.Text = aParmsSrv(2)
        tiempoRojo.Text = aParmsSrv(3)

        despliegaMesa.Checked = aParmsSrv(12) = "1"
        despliegaComanda.Checked = aParmsSrv(13) = "1"
        despliegaMesero.Checked = aParmsSrv(14) = "1"
        despliegaTiempo.Checked = aParmsSrv(15) = "1"
        mesasPagadas.Checked = aParmsSrv(16) = "1"
        productosServidos.Checked = aParmsSrv(17) = "1"
        enviarMensaje.Checked = aParmsSrv(18) = "1"
        soloComandasImpresas.Checked = aParmsSrv(19) = "1"
        comandasMismoTamanio.Checked = aParmsSrv(21) = "1"
        comandasPorRenglon.Text = aParmsSrv(22)
        botonPreparacion.Checked = aParmsSrv(23) = "1"
        soloComandasEnProduccion.Checked = aParmsSrv(24) = "1"
        noComandasEnProduccion.Checked = aParmsSrv(25) = "1"
        avisosDeTiempos.Checked = aParmsSrv(26) = "1"
        encabezadoCompacto.Checked = aParmsSrv(27) = "1"
        comandasTerminadas.Checked = aParmsSrv(28) = "1"
        tiempoRetener.Text = aParmsSrv(29)

        ColorFondo = aParmsSrv(30)
        ColorTexto = aParmsSrv(31)
        PuntosTexto = aParmsSrv(32)

        ParColorFondo.Value = aParmsSrv(30)
        ParColorTexto.Value = aParmsSrv(31)
        ParPuntosTexto.Value = aParmsSrv(32)

        ' Exactly one of the two order radio buttons is set, and anything other than "DESC",
        ' including an empty value, selects ascending.
        If aParmsSrv(33) = "DESC" Then
            OrdenDescendente.Checked = True
        Else
            OrdenAscendente.Checked = True
        End If

        ' For example, "#fff", "#000" and "14" give "background-color: #fff; color: #000;
        ' font-size: 14px;" before encoding.
        EstiloServido = HttpUtility.HtmlAttributeEncode("background-color: " & aParmsSrv(30) & "; color: " & aParmsSrv(31) & "; font-size: " & aParmsSrv(32) & "px;")

        Dim TacCajas As New ComanderaDataSetTableAdapters.CajasTableAdapter
        Dim DtCajas As New ComanderaDataSet.CajasDataTable

        TacCajas.Connection.ConnectionString = "Provider=SQLOLEDB;" & My.MySettings.Default.InfocajaConnectionString.Replace("Integrated Security=True", "Integrated Security=SSPI")

        TacCajas.Fill(DtCajas)

        Dim SalidaCadena As String = ""
        ' Parameter 4 is the bracketed list of selected cash-box ids written by Guardar_Click.
        Dim Cadena As String = aParmsSrv(4)
        For Each miRegistro As ComanderaDataSet.CajasRow In DtCajas
            SalidaCadena &= "<div class=""col-sm-12 col-md-3 col-lg-3""><div class=""checkbox""><label><input type=""checkbox"" name=""Cajas"" value=""" & miRegistro.IdCaja & """"
            ' Searching for the id wrapped in brackets keeps id 1 from matching inside "[12]".
            If InStr(Cadena, "[" & miRegistro.IdCaja & "]") > 0 Then SalidaCadena &= " checked "
            SalidaCadena &= " />" & Server.HtmlEncode(miRegistro.Descripcion) & "</label></div></div>"
        Next
        Cajas.InnerHtml = SalidaCadena


        Dim TacGPro As New ComanderaDataSetTableAdapters.GrupoProductosTableAdapter
        Dim DtGPro As New ComanderaDataSet.GrupoProductosDataTable

        TacGPro.Connection.ConnectionString = "Provider=SQLOLEDB;" & My.MySettings.Default.InfocajaConnectionString.Replace("Integrated Security=True", "Integrated Security=SSPI")

        TacGPro.FillByOrdenado(DtGPro)

        Cadena = aParmsSrv(5)
        SalidaCadena = ""
        Dim SalidaConOption As String = "<option value=""0"">Todos</option>"
        For Each miRegistro As ComanderaDataSet.GrupoProductosRow In DtGPro
            SalidaCadena &= "<div class=""col-sm-12 col-md-3 col-lg-3""><div class=""checkbox""><label><input type=""checkbox"" name=""Grupos"" value=""" & miRegistro.IdGrupo & """"
            If InStr(Cadena, "[" & miRegistro.IdGrupo & "]") > 0 Or Cadena = "[Todos]" Then SalidaCadena &= " checked "
            SalidaCadena &= " />" & Server.HtmlEncode(miRegistro.NomGrupo) & "</label></div></div>"
            SalidaConOption &= "<option value=""" & miRegistro.IdGrupo & """>" & Server.HtmlEncode(miRegistro.NomGrupo) & "</option>"
        Next
        Grupos.InnerHtml = SalidaCadena

        FiltraGrupos.InnerHtml = "<label class=""control-label"">Filtra Grupo: </label><select id=""elGrupo"" class=""form-control"">" & SalidaConOption & "</select>"


        SalidaCadena = ""
        Dim TacProd As New ComanderaDataSetTableAdapters.productosTableAdapter
        Dim DtProd As New ComanderaDataSet.productosDataTable

        TacProd.Connection.ConnectionString = "Provider=SQLOLEDB;" & My.MySettings.Default.InfocajaConnectionString.Replace("Integrated Security=True", "Integrated Security=SSPI")

        ' The machine id is passed for both query parameters.
        TacProd.FillByGrupoNoTotal(DtProd, WBUUID, WBUUID)

        Cadena = aParmsSrv(20)
        For Each Mireg As ComanderaDataSet.productosRow In DtProd
            ' Each product box carries an idgrupo attribute holding its group id, the same value
            ' used by the options of the elGrupo select.
            SalidaCadena &= "<div class=""col-sm-12 col-md-3 col-lg-3"" name=""losProductos"" idgrupo=""" & Mireg.IdGrupo & """><div class=""checkbox""><label><input type=""checkbox"" name=""Productos"" value=""" & Mireg.IdProducto & """"
            If InStr(Cadena, "[" & Mireg.IdProducto & "]") > 0 Then SalidaCadena &= " checked "
            SalidaCadena &= " />" & Server.HtmlEncode(Mireg.NomProducto) & "</label></div></div>"
        Next
        Productos.InnerHtml = SalidaCadena
    End Sub

    Protected Sub guardarConfiguracionTipo_Click(sender As Object, e As EventArgs) Handles guardarConfiguracionTipo.Click
        ' With no template name given, nothing is saved, and only the template list is rebuilt for
        ' rendering.
        If nombreConfiguracion.Text.Length = 0 Then
            TraeConfiguracionesTipo()
            Exit Sub
        End If
        ' First stores the current form into the machine's own rows, so the template insert or
        ' update below works from up-to-date values for WBUUID. That call also refreshes the
        ' controls and the template list.
        Guardar_Click(Nothing, Nothing)
        Dim TacConfig As New ComanderaDataSetTableAdapters.Comanderas_Configuracion_TipoTableAdapter
        Dim DtConfig As New ComanderaDataSet.Comanderas_Configuracion_TipoDataTable

        TacConfig.Connection.ConnectionString = "Provider=SQLOLEDB;" & My.MySettings.Default.InfocajaConnectionString.Replace("Integrated Security=True", "Integrated Security=SSPI")

        ' Inserts the template when no template with this name exists. Otherwise the existing
        ' template is updated from this machine.
        If TacConfig.ScalarQueryExiste(nombreConfiguracion.Text) = 0 Then
            TacConfig.InsertQuery(nombreConfiguracion.Text, WBUUID)
        Else
            TacConfig.UpdateQuery(WBUUID, nombreConfiguracion.Text)
        End If


        TraeConfiguracionesTipo()
    End Sub

    Protected Sub TraeConfiguracionesTipo()
        Dim TacConfigTipo As New ComanderaDataSetTableAdapters.Comanderas_Configuracion_TipoTableAdapter
        Dim DtConfigTipo As New ComanderaDataSet.Comanderas_Configuracion_TipoDataTable

        TacConfigTipo.Connection.ConnectionString = "Provider=SQLOLEDB;" & My.MySettings.Default.InfocajaConnectionString.Replace("Integrated Security=True", "Integrated Security=SSPI")

        TacConfigTipo.FillByNombres(DtConfigTipo)

        ConfiguracionesTipo = New List(Of String)

        For Each renglon As ComanderaDataSet.Comanderas_Configuracion_TipoRow In DtConfigTipo.Rows
            ' The name is HTML-encoded both as the option value and as its text. The browser
            ' decodes the value, so the posted name matches the stored one.
            ConfiguracionesTipo.Add("<option value=""" & Server.HtmlEncode(renglon.Nombre) & """>" & Server.HtmlEncode(renglon.Nombre) & "</option>")
        Next

    End Sub

    Protected Sub leerConfiguracionTipo_Click(sender As Object, e As EventArgs) Handles leerConfiguracionTipo.Click
        ' Starts as a space so that a missing form field is caught by the trimmed length check
        ' below.
        Dim nombreConfiguracionTipo As String = " "
        If Request.Form("configuracionesTipo") IsNot Nothing Then
            nombreConfiguracionTipo = Request.Form("configuracionesTipo")
        End If
        If nombreConfiguracionTipo.Trim.Length = 0 Then
            TraeConfiguracionesTipo()
            Exit Sub
        End If
        Dim TacConfig As New ComanderaDataSetTableAdapters.Comanderas_Configuracion_TipoTableAdapter
        Dim DtConfig As New ComanderaDataSet.Comanderas_Configuracion_TipoDataTable

        TacConfig.Connection.ConnectionString = "Provider=SQLOLEDB;" & My.MySettings.Default.InfocajaConnectionString.Replace("Integrated Security=True", "Integrated Security=SSPI")

        ' Applies the chosen template to this machine's configuration. Refresca then reloads the
        ' controls from the stored result.
        TacConfig.UpdateQueryDesdeConfTipo(nombreConfiguracionTipo.Trim, WBUUID)
        Refresca()
        TraeConfiguracionesTipo()
    End Sub
End Class
