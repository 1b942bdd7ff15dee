Option Strict On
Option Explicit On


Partial Public Class Configuracion

    '''<summary>
    '''Form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''leerConfiguracionTipo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents leerConfiguracionTipo As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''nombreConfiguracion control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents nombreConfiguracion As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''guardarConfiguracionTipo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents guardarConfiguracionTipo As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''configuracion control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents configuracion As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''nombreMaquina control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents nombreMaquina As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''Guardar control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Guardar As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''tiempoActualizacion control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tiempoActualizacion As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tiempoAmarillo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tiempoAmarillo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tiempoRojo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tiempoRojo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''despliegaMesa control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents despliegaMesa As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''despliegaComanda control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents despliegaComanda As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''despliegaMesero control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents despliegaMesero As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''despliegaTiempo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents despliegaTiempo As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''encabezadoCompacto control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents encabezadoCompacto As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''botonPreparacion control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents botonPreparacion As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''mesasPagadas control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents mesasPagadas As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''avisosDeTiempos control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents avisosDeTiempos As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''soloComandasImpresas control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents soloComandasImpresas As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''soloComandasEnProduccion control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents soloComandasEnProduccion As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''noComandasEnProduccion control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents noComandasEnProduccion As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''productosServidos control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents productosServidos As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''comandasTerminadas control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents comandasTerminadas As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''tiempoRetener control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tiempoRetener As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''enviarMensaje control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents enviarMensaje As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''comandasMismoTamanio control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents comandasMismoTamanio As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''comandasPorRenglon control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents comandasPorRenglon As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''OrdenDescendente control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents OrdenDescendente As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''OrdenAscendente control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents OrdenAscendente As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''Cajas control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Cajas As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''Grupos control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Grupos As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''productosAMonitorear control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents productosAMonitorear As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''FiltraGrupos control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents FiltraGrupos As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''Productos control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Productos As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''ParColorFondo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ParColorFondo As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''ParColorTexto control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ParColorTexto As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''ParPuntosTexto control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ParPuntosTexto As Global.System.Web.UI.WebControls.HiddenField
End Class
